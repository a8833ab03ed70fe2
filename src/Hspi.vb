' Exposes a plug-in object, HSPI, whose public members a host calls to start X10, IR and IO
' support, run device commands, build trigger and action screens, and deliver events. Almost every
' path ends in a SendXap call that carries a class, a section and a body of name/value pairs, with
' Chr(1) between a name and its value and Chr(0) between pairs. Device commands flow from exec,
' ExecWait or SetIO, through the optional passthrough objects, and then into ExecXAP or into
' per-report xapBSC.Cmd messages. RegisterCallback has to run first, because it stores gCallback
' and hs, which many later members use without checking. Shared state lives in module-level
' globals: the enable flags, the dictionaries that ShutdownIO clears, and the script callback
' list, which is guarded by SyncLock.
Imports System.Net.Sockets
Imports System.Text
Imports System.IO


''' <summary>
''' Because the class inherits MarshalByRefObject, a caller in another application domain reaches
''' this instance through a proxy rather than through a copy.
''' </summary>
<Serializable()> _
Public Class HSPI
    Inherits MarshalByRefObject

#Region "Declarations and Class-Level variables"
    ''' <summary>
    ''' These are port type codes for IRPortType, which reports IRC_SERIAL.
    ''' </summary>
    Const IRC_SERIAL As Short = 1
    Const IRC_LPT As Short = 2
    Const IRC_OTHER As Short = 3
    ''' <summary>
    ''' Whichever of InitX10, InitIO or InitIR runs first sets these fields to fixed values, and
    ''' page_title comes from xapASP.PageTitle.
    ''' </summary>
    Public link As String
    Public linktext As String
    Public page_title As String
    ''' <summary>
    ''' Holds the zone from the last SetZone call. InitIR resets it to 0, and PlayIR adds a Zone
    ''' field to the message only when it is non-zero.
    ''' </summary>
    Dim iLastSetZone As Integer
    ''' <summary>
    ''' Script callbacks are stored here as "file~procedure" strings. Every access takes SyncLock on
    ''' this collection, and ShutdownIO sets it to Nothing.
    ''' </summary>
    Private xapCallbackCollection As New Collection
    Private bBusyWithReceivedMessage As Boolean


#End Region

    ''' <summary>
    ''' Calling this clears gInitializationComplete, which HSEvent checks before it forwards any
    ''' event. The level returned is always 1.
    ''' </summary>
    Public Shadows Function AccessLevel() As Integer
        gInitializationComplete = False
        AccessLevel = 1
    End Function

    ''' <summary>
    ''' The three capability flags are combined with a bitwise Or, so a single value reports X10, IR
    ''' and IO support together.
    ''' </summary>
    Public Shadows Function Capabilities() As Integer

        Return CA_X10 Or CA_IR Or CA_IO

    End Function

    Public ReadOnly Property Name() As String
        Get
            Name = "draviNor"
        End Get
    End Property

    Public Shadows Function InterfaceStatus() As Short
        InterfaceStatus = 0
    End Function

    ''' <summary>
    ''' Configuration opens a browser page through SelectMenu, and ConfigIO does the same.
    ''' </summary>
    Public Shadows Sub ConfigX10()
        SelectMenu("Browser Setup")
    End Sub

    Public Shadows Function ShutDownX10()
        Return Nothing
    End Function

    ''' <summary>
    ''' The first of InitX10, InitIO and InitIR to run does the shared setup: InitHW, the link
    ''' fields and RegisterLinkEx. Later calls only set their own enable flag. The X10 passthrough
    ''' is registered and initialised only on that first path. gX10Enabled is set even when the
    ''' setup was skipped, and any exception is logged and gives an empty string.
    ''' </summary>
    Public Shadows Function InitX10(ByRef port As Integer) As String
        Dim sInitResult As String

        Try
            sInitResult = ""
            If gX10Enabled = False And gIREnabled = False And gIOEnabled = False Then
                sInitResult = InitHW(port)
                link = "xAP"
                linktext = "draviNor"
                page_title = xapASP.PageTitle
                hs.RegisterLinkEx(Me, "draviNor")
                If Not gX10PassthroughObject Is Nothing Then
                    gX10PassthroughObject.RegisterCallback(gCallback)
                    InitX10 = gX10PassthroughObject.InitX10(port)
                End If
            End If
            gX10Enabled = True
            Return sInitResult

        Catch ex As Exception
            hsWritelogEx("draviNor", "InitX10", ex.Message)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' The command goes to the passthrough object only when housecode occurs in gX10PassthroughHC,
    ''' and then ExecXAP is always tried. Exceptions from either call are swallowed, so a failure in
    ''' one does not stop the other.
    ''' </summary>
    Public Shadows Sub exec(ByRef dv As Object, ByRef housecode As String, ByRef devicecode As String, ByRef command As Short, ByRef brightness As Short, ByRef data1 As Short, ByRef data2 As Short)

        If Not gX10PassthroughObject Is Nothing Then
            ' The test is a case-insensitive substring match. For example, gX10PassthroughHC "ABC"
            ' with housecode "b" gives InStr 2, so the passthrough runs. An empty housecode makes
            ' InStr return 1, so it passes too.
            If InStr(1, gX10PassthroughHC, housecode, CompareMethod.Text) > 0 Then
                Try
                    gX10PassthroughObject.exec(dv, housecode, devicecode, command, brightness, data1, data2)
                Catch ex As Exception

                End Try
            End If
        End If

        Try
            ExecXAP(dv, housecode, devicecode, command, brightness, data1, data2)
        Catch
        End Try


    End Sub

    ''' <summary>
    ''' Routes the command the same way exec does, but calls the passthrough's ExecWait. The result
    ''' is always Nothing.
    ''' </summary>
    Public Shadows Function ExecWait(ByRef dv As Object, ByRef housecode As String, ByRef devicecode As String, ByRef command As Short, ByRef brightness As Short, ByRef data1 As Short, ByRef data2 As Short)

        If Not gX10PassthroughObject Is Nothing Then
            If InStr(1, gX10PassthroughHC, housecode, CompareMethod.Text) > 0 Then
                Try
                    gX10PassthroughObject.ExecWait(dv, housecode, devicecode, command, brightness, data1, data2)
                Catch ex As Exception

                End Try
            End If
        End If
        Try
            ExecXAP(dv, housecode, devicecode, command, brightness, data1, data2)
        Catch
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Builds an xap-x10.request body from the command and sends it to gX10TargetAddress. This
    ''' happens only when gX10Transmit is set and command is a valid index into gArrX10Command. Any
    ''' exception is swallowed, and the result is always Nothing.
    ''' </summary>
    Public Function ExecXAP(ByRef dv As Object, ByRef housecode As String, ByRef devicecode As String, ByRef command As Short, ByRef brightness As Short, ByRef data1 As Short, ByRef data2 As Short)
        Dim S As System.Text.StringBuilder
        Dim X10arr() As String
        Dim x10index As Short
        Try
            If gX10Transmit = True Then
                ' A command outside 0 to UBound(gArrX10Command) is not sent and causes no log
                ' entry.
                If command >= 0 And command <= UBound(gArrX10Command) Then
                    S = New System.Text.StringBuilder
                    S.Append("Device")
                    S.Append(Chr(1))
                    ' devicecode may list several units joined by "+", and each unit is prefixed
                    ' with the trimmed housecode. For example, housecode "A" with devicecode "1+3"
                    ' gives Device A1,A3.
                    X10arr = Trim(devicecode).Split("+"c)
                    For x10index = 0 To UBound(X10arr)
                        If x10index > 0 Then S.Append(",")
                        S.Append(Trim(housecode))
                        S.Append(X10arr(x10index))
                    Next
                    S.Append(Chr(0))
                    S.Append("Command")
                    S.Append(Chr(1))
                    S.Append(gArrX10Command(command))

                    ' Count carries the brightness for UDIM and UBRIGHT, and whenever extra data
                    ' is present. Data1 and Data2 are both left out when their sum is zero, which
                    ' also covers pairs such as 3 and -3.
                    If command = UDIM Or command = UBRIGHT Or ((data1 + data2) <> 0) Then
                        S.Append(Chr(0))
                        S.Append("Count")
                        S.Append(Chr(1))
                        S.Append(CStr(brightness))
                    End If
                    ' For example, data1 5 and data2 0 sum to 5, so Count, Data1 and Data2 are all
                    ' appended after Command.
                    If (data1 + data2) <> 0 Then
                        S.Append(Chr(0))
                        S.Append("Data1")
                        S.Append(Chr(1))
                        S.Append(CStr(data1))
                        S.Append(Chr(0))
                        S.Append("Data2")
                        S.Append(Chr(1))
                        S.Append(CStr(data2))
                    End If

                    SendXap(gX10TargetAddress, "xap-x10.request", "xap-x10.request", S.ToString, "", "")
                    S = Nothing
                End If
            End If
        Catch
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Shares the first-init guard with InitX10 and InitIR. Unlike them it also sets gInitComplete.
    ''' Any exception is swallowed without logging, which leaves the result empty.
    ''' </summary>
    Public Shadows Function InitIO(ByRef port As Integer) As String
        InitIO = ""
        Try
            If gX10Enabled = False And gIREnabled = False And gIOEnabled = False Then
                InitIO = InitHW(port)
                link = "xAP"
                linktext = "draviNor"
                page_title = xapASP.PageTitle
                hs.RegisterLinkEx(Me, "draviNor")
            End If
            gIOEnabled = True
            gInitComplete = True


        Catch
        End Try
    End Function

    ''' <summary>
    ''' Tears down shared state: the debug TCP writer, the xAP dictionaries, the callback and
    ''' passthrough references, the database, tracing and the TCP client. hs and oMe are cleared
    ''' last, so any later member that calls into hs throws. An exception at any step skips all the
    ''' steps after it.
    ''' </summary>
    Public Shadows Sub ShutdownIO()

        Try


            If TCPtso IsNot Nothing Then
                If bTCPDebug = True Then TCPtsoWriteLine("TCPServer_Shutdown for Listen")
                TCPtso.Close()

                TCPtso = Nothing
            End If
            ' SaveXAPDictionary runs while the dictionaries are still set, and they are cleared
            ' only after it returns.
            SaveXAPDictionary()
            PUIDDictionary = Nothing
            TargetDictionary = Nothing
            SourceDictionary = Nothing
            ClassDictionary = Nothing
            SectionNameDictionary = Nothing
            SectionKeyDictionary = Nothing

            gCallback = Nothing

            gX10PassthroughObject = Nothing

            gIRPassthroughObject = Nothing
            xapCallbackCollection = Nothing
            gIRDictionary = Nothing
            gIRDictionaryReverse = Nothing
            setIODictionary = Nothing
            gBSCCollection = Nothing
            BSCSendDeviceDictionary = Nothing
            BSCSendDictionary = Nothing
            ShutdownDatabase()
            oRequest = Nothing

            If gTraceFileOpened = True Then StopTrace()

            ' The null-conditional call skips Close when SendTCP never created a client.
            oTCPClient?.Close()
            oTCPClient = Nothing
            hs = Nothing
            oMe = Nothing

        Catch
        End Try

    End Sub

    Public Shadows Sub ConfigIO()
        SelectMenu("Browser Setup")
    End Sub

    ''' <summary>
    ''' Sends a device change out in up to three ways. Each xAPReportingDictionary entry whose DC
    ''' matches housecode &amp; devicecode gets a xapBSC.Cmd. A BSC notification goes out when
    ''' gBSCTx is set. A SetIO.Transmit message goes out when gSetIOTx is set and the value changed.
    ''' Errors are caught and logged with the method name only.
    ''' </summary>
    Public Shadows Sub SetIO(ByRef dv As Object, ByRef housecode As String, ByRef devicecode As String, ByRef command As Short, ByRef brightness As Short, ByRef data1 As Short, ByRef data2 As Short)
        Dim history As History
        Try
            If gDebugLog Then hsWritelog("draviNor Debug", "SETIO Object=" & TypeName(dv) & ",HC=" & housecode & devicecode & ",Command=" & command & ",Value=" & brightness & ",Data1=" & data1 & ",Data2=" & data2)
            Dim StateText As String
            Dim LevelText As String
            Dim sTarget As String

            ' Dc is the lookup key for every branch below. For example, housecode "A" with
            ' devicecode "5" gives "A5".
            Dim Dc As String = housecode & devicecode
            If xAPReportingDictionary.Count > 0 Then
                For Each kvp As KeyValuePair(Of String, xAPReport) In xAPReportingDictionary
                    Dim xAPRep As xAPReport = kvp.Value
                    If xAPRep.DC = Dc Then
                        StateText = "ON"
                        ' Messages are addressed to the report's Source joined to its Subaddress
                        ' with a colon.
                        sTarget = xAPRep.Source & ":" & xAPRep.Subaddress
                        ' C-Bus lighting sends a Level with every state. UON keeps ON,
                        ' UOFF sends OFF, and other commands take the state from hs.isOff.
                        If dv.dev_type_string = "C-Bus Lighting" Then
                            If command = UON Then
                            ElseIf command = UOFF Then
                                StateText = "OFF"
                            ElseIf hs.isOff(Dc) Then
                                StateText = "OFF"
                            End If


                            If xAPRep.MaxLevel <> "" Then

                                ' brightness runs from 0 to 31 and is mapped onto MaxLevel. For
                                ' example, brightness 16 with MaxLevel "255" gives
                                ' Round(16*255/31) = Round(131.6) = 132, which is sent as Level
                                ' 132/255.
                                LevelText = "Level" & Chr(1) & System.Math.Round((Val(brightness) * Val(xAPRep.MaxLevel)) / 31) & "/" & xAPRep.MaxLevel & Chr(0)
                            Else

                                LevelText = ""
                            End If

                            ' When the Level pair is present it already ends in Chr(0), so it can
                            ' go directly in front of State.
                            SendXap(sTarget, "xapBSC.Cmd", "output.state.1", LevelText & "State" & Chr(1) & StateText & Chr(0) & "ID" & Chr(1) & UIDPoint(xAPRep.index), "", "")
                        ElseIf command = UON Then

                            'This is a very dangerous game..Sending it twice. Given that the X10 lights only send one message even though 
                            'some send it multiple times there is not dup send but this will really cause problems if we start honoring repeats

                            SendXap(sTarget, "xapBSC.Cmd", "output.state.1", "State" & Chr(1) & StateText & Chr(0) & "ID" & Chr(1) & UIDPoint(xAPRep.index), "", "")

                        ElseIf command = UOFF Then
                            StateText = "OFF"
                            SendXap(sTarget, "xapBSC.Cmd", "output.state.1", "State" & Chr(1) & StateText & Chr(0) & "ID" & Chr(1) & UIDPoint(xAPRep.index), "", "")

                        ElseIf command = UDIM Or command = UBRIGHT Then
                            ' State stays ON unless hs.isOff(Dc) is true.
                            If hs.isOff(Dc) Then StateText = "OFF"

                            If xAPRep.MaxLevel <> "" Then
                                ' For UDIM and UBRIGHT the brightness is sent unscaled, against
                                ' MaxLevel.
                                LevelText = "Level" & Chr(1) & brightness & "/" & xAPRep.MaxLevel & Chr(0)
                            Else
                                LevelText = ""
                            End If
                            SendXap(sTarget, "xapBSC.Cmd", "output.state.1", LevelText & "State" & Chr(1) & StateText & Chr(0) & "ID" & Chr(1) & UIDPoint(xAPRep.index), "", "")
                        Else
                            If command = PRESET_DIM_1 Then
                                '20161027  Move from SetLevel to SetText
                                'This needs to be cleaned up so that the client canlook at devices State or  Value but value should equal
                                'State if it is != to 10%
                                'Client may interpret value to be state when it is not
                                'special handling for 1-10% Level rather than treating it as State + Level
                                'Known Issue
                                If hs.isOff(Dc) Then StateText = "OFF"
                                ' Sends a percentage in steps of ten, as Round(brightness*10/31)
                                ' followed by "0%". For example, brightness 16 gives Round(5.16) =
                                ' 5, sent as 50%, and brightness 31 gives 100%.
                                SendXap(sTarget, "xapBSC.Cmd", "output.state.1", "Level" & Chr(1) & System.Math.Round((brightness * 10) / 31) & "0%" & Chr(0) & "State" & Chr(1) & StateText & Chr(0) & "ID" & Chr(1) & UIDPoint(xAPRep.index), "", "")

                            ElseIf command = UIO Then
                                ' When MaxLevel is set the value goes out as Level
                                ' brightness/MaxLevel, and otherwise as a Text pair. In both cases
                                ' State comes first.
                                If (xAPRep.MaxLevel <> "") Then
                                    '20161027 Move from SetLevel to SetText
                                    'This needs to be cleaned up so that the client canlook at devices State or  Value but value should equal
                                    'State if it is != to 10%
                                    'Client may interpret value to be state when it is not
                                    'special handling for 1-10% Level rather than treating it as State + Level
                                    'Known Issue
                                    LevelText = "Level" & Chr(1) & brightness & "/" & xAPRep.MaxLevel
                                Else
                                    LevelText = "Text" & Chr(1) & brightness

                                End If
                                SendXap(sTarget, "xapBSC.Cmd", "output.state.1", "State" & Chr(1) & StateText & Chr(0) & LevelText & Chr(0) & "ID" & Chr(1) & UIDPoint(xAPRep.index), "", "")

                            End If

                        End If
                    End If
                    xAPRep = Nothing
                Next

            End If
            If gBSCTx Then
                ' SetText (UIO) forwards its text as a value change. Every other command
                ' sends the command number as the state.
                If command = UIO Then
                    'We need to set Value when the command is SETTEXT so that the Text is forwarded as it does not get passed to Value
                    NotifyBSC(Dc, BSC_NOTIFY_VALUE, CStr(brightness))

                Else
                    'Except for the SetText case brightness does not have the value we want.  ON is 0 and Off is 1

                    NotifyBSC(Dc, BSC_NOTIFY_STATUS, CStr(command))

                End If 'Send State and Value
            End If 'If gBSCTx Then

            If gSetIOTx Then

                ' The first call for a device only records brightness + command and sends nothing,
                ' because the comparison below then finds the stored value equal.
                If Not setIODictionary.ContainsKey(Dc) Then
                    'In the history record we haven't seen the first command so be careful about resetting
                    'but first command should reset any way but we ususally don't get trigger values 
                    history = New History
                    history.Last = brightness + command
                    setIODictionary.Add(Dc, history)
                    history = Nothing
                End If

                ' A message is sent only when the sum brightness + command changes. For example,
                ' command 2 with brightness 0 stores 2; a later command 3 with brightness 0 stores
                ' 3 and sends.
                If (setIODictionary.Item(Dc).Last <> (brightness + command)) Then
                    setIODictionary.Item(Dc).Last = brightness + command
                    Dim xAPMessage As System.Text.StringBuilder = New System.Text.StringBuilder
                    xAPMessage.Append("Device")
                    xAPMessage.Append(Chr(1))
                    xAPMessage.Append(housecode)
                    xAPMessage.Append(devicecode)
                    xAPMessage.Append(Chr(0))
                    xAPMessage.Append("Command")
                    xAPMessage.Append(Chr(1))
                    xAPMessage.Append(CStr(command))
                    xAPMessage.Append(Chr(0))
                    xAPMessage.Append("Value")
                    xAPMessage.Append(Chr(1))
                    xAPMessage.Append(CStr(brightness))
                    xAPMessage.Append(Chr(0))
                    xAPMessage.Append("Data1")
                    xAPMessage.Append(Chr(1))
                    xAPMessage.Append(CStr(data1))
                    xAPMessage.Append(Chr(0))
                    xAPMessage.Append("Data2")
                    xAPMessage.Append(Chr(1))
                    xAPMessage.Append(CStr(data2))

                    ' This message is sent with an empty target, like the event, voice and IR
                    ' query messages elsewhere in this class.
                    SendXap("", "Homeseer.IO", "SetIO.Transmit", xAPMessage.ToString, "", "")


                    xAPMessage = Nothing
                End If

            End If
        Catch
            hsWritelog("draviNor", "SETIO")
        End Try
    End Sub

    Public Shadows Function IRPortType() As Integer
        IRPortType = IRC_SERIAL
    End Function

    ''' <summary>
    ''' Resets the remembered zone, then shares the first-init guard with InitX10 and InitIO. The IR
    ''' passthrough is registered and initialised only on that first path. This method has no Try,
    ''' so exceptions reach the caller.
    ''' </summary>
    Public Shadows Function InitIR(ByRef port As Integer) As String
        InitIR = ""
        iLastSetZone = 0
        If gX10Enabled = False And gIREnabled = False And gIOEnabled = False Then
            InitIR = InitHW(port)
            link = "xAP"
            linktext = "draviNor"
            page_title = xapASP.PageTitle
            hs.RegisterLinkEx(Me, "draviNor")
            If Not gIRPassthroughObject Is Nothing Then
                gIRPassthroughObject.RegisterCallback(gCallback)
                gIRPassthroughObject.InitIR(port)
            End If
        End If
        gIREnabled = True
    End Function

    Public Shadows Function ShutDownIR()
        Return Nothing
    End Function

    ''' <summary>
    ''' Starts from gIRMaxKeys and uses the passthrough's value instead when a passthrough exists.
    ''' Errors give 0. MaxDevices, HasOptions and SupportsIRMatch follow the same pattern with their
    ''' own globals.
    ''' </summary>
    Public Shadows ReadOnly Property MaxKeys() As Short
        Get
            Try
                Dim v As Short
                v = gIRMaxKeys
                If Not gIRPassthroughObject Is Nothing Then

                    v = gIRPassthroughObject.MaxKeys
                End If
                Return v
            Catch ex As Exception
                hsWritelogEx("draviNor", "MaxKeys", ex.Message)
                Return 0
            End Try
        End Get
    End Property

    Public Shadows ReadOnly Property MaxDevices() As Short
        Get
            Try
                Dim v As Short
                v = gIRMaxDevices
                If Not gIRPassthroughObject Is Nothing Then

                    v = gIRPassthroughObject.MaxDevices
                End If
                Return v
            Catch ex As Exception
                hsWritelogEx("draviNor", "MaxDevices", ex.Message)
                Return 0
            End Try
        End Get
    End Property

    Public Shadows ReadOnly Property HasOptions() As Boolean

        Get
            Try
                Dim v As Boolean
                v = gIRHasOptions
                If Not gIRPassthroughObject Is Nothing Then

                    v = gIRPassthroughObject.HasOptions
                End If
                Return v
            Catch ex As Exception
                hsWritelogEx("draviNor", "HasOptions", ex.Message)
                Return False
            End Try
        End Get
    End Property
    Public Shadows ReadOnly Property SupportsIRMatch() As Boolean
        Get
            Try
                Dim v As Boolean
                v = gIRMatchSupport
                If Not gIRPassthroughObject Is Nothing Then

                    v = gIRPassthroughObject.SupportsIRMatch
                End If
                Return v
            Catch ex As Exception
                hsWritelogEx("draviNor", "SupportsIRMatch", ex.Message)
                Return False
            End Try
        End Get
    End Property
    ''' <summary>
    ''' The result is the IRZones entry of draviNorSettings.ini, default "1". The gIRZones and
    ''' passthrough values read earlier are replaced by it.
    ''' </summary>
    Public Shadows ReadOnly Property MaxZones() As Short
        Get
            Try
                Dim v As Short

                v = gIRZones
                If Not gIRPassthroughObject Is Nothing Then

                    v = gIRPassthroughObject.MaxZones
                End If
                ' Val reads only the leading number, so "4 zones" gives 4 and a non-numeric entry
                ' gives 0.
                v = Val(hs.GetIniSetting("General", "IRZones", "1", "draviNorSettings.ini"))


                Return v
            Catch ex As Exception
                hsWritelogEx("draviNor", "MaxZones", ex.Message)
                Return 0
            End Try
        End Get
    End Property

    Public Shadows ReadOnly Property Version As String
        Get
            Try
                Return My.Application.Info.Version.Major & "." & My.Application.Info.Version.Minor & "." & My.Application.Info.Version.Revision
            Catch ex As Exception
                hsWritelogEx("draviNor", "Version", ex.Message)
                Return ""
            End Try
        End Get
    End Property

    ''' <summary>
    ''' These properties wrap module globals, so every instance sees the same values.
    ''' </summary>
    Public Property LastVoiceCommand As String
        Get
            LastVoiceCommand = gLastVoiceCommand
        End Get
        Set(value As String)
            gLastVoiceCommand = value
        End Set
    End Property
    Public Property LastVoiceEvent As String
        Get
            LastVoiceEvent = gLastVoiceEvent
        End Get
        Set(value As String)
            gLastVoiceEvent = value
        End Set
    End Property
    Public ReadOnly Property LastCommandSelected As String
        Get
            LastCommandSelected = gLastCommandSelected
        End Get
    End Property

    ''' <summary>
    ''' Asks the passthrough when there is one. Without a passthrough, or when the call throws,
    ''' gIRMatchSupport is returned.
    ''' </summary>
    Public Shadows Function IRMatchSupport() As Boolean
        Try
            If Not gIRPassthroughObject Is Nothing Then
                Return gIRPassthroughObject.IRMatchSupport
            End If
        Catch ex As Exception
            hsWritelogEx("draviNor", "IRMatchSupport", ex.Message)
        End Try
        Return gIRMatchSupport
    End Function

    ''' <summary>
    ''' Without a passthrough, or on an exception, the answer is False.
    ''' </summary>
    Public Shadows Function IsMatchable(ByRef loc As Integer)
        Try
            If Not gIRPassthroughObject Is Nothing Then
                Return gIRPassthroughObject.IsMatchable(loc)
            End If
        Catch ex As Exception
            hsWritelogEx("draviNor", "IsMatchable", ex.Message)
        End Try
        Return False
    End Function

    Public Shadows Sub ConfigIR()
        Try
            If Not gIRPassthroughObject Is Nothing Then
                gIRPassthroughObject.ConfigIR()
            ElseIf gIRInterface Then
                SendXap("", "Homeseer.IR", "IR.Query", "", "", "")
            End If
            SelectMenu("Browser Setup")
        Catch ex As Exception
            hsWritelogEx("draviNor", "ConfigIR", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' The passthrough's KeyColor is read without loc. With no passthrough the color is 0. There is
    ''' no Try here, so errors reach the caller.
    ''' </summary>
    Public Shadows Function KeyColor(ByRef loc As Integer) As Integer
        If Not gIRPassthroughObject Is Nothing Then
            Return gIRPassthroughObject.KeyColor
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Without a passthrough every key is learnable. False comes back only when the passthrough
    ''' call throws.
    ''' </summary>
    Public Shadows Function KeyLearnable(ByRef loc As Integer) As Boolean
        Try
            If Not gIRPassthroughObject Is Nothing Then
                Return gIRPassthroughObject.KeyLearnable
            End If
            Return True
        Catch ex As Exception
            hsWritelogEx("draviNor", "KeyLearnable", ex.Message)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' The zone is stored before it is forwarded, so PlayIR uses it even if the passthrough call
    ''' fails.
    ''' </summary>
    Public Shadows Sub SetZone(ByRef Zone As Integer)
        Try
            iLastSetZone = Zone
            If Not gIRPassthroughObject Is Nothing Then
                gIRPassthroughObject.SetZone(Zone)
            End If
        Catch ex As Exception
            hsWritelogEx("draviNor", "SetZone", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Looks up the stored signal for this location and zone and sends it as an IR.Transmit message
    ''' to gIRTargetAddress. Any IR passthrough then plays the location as well.
    ''' </summary>
    Public Shadows Function PlayIR(ByRef loc As Integer)
        'Transmit IR Command Here

        Try
            Dim lastSignal As String
            Dim ZoneArg As String
            Dim index As Short

            If iLastSetZone <> 0 Then
                ZoneArg = "Zone" & Chr(1) & iLastSetZone & Chr(0)
            Else
                ZoneArg = ""
            End If
            ' Keys have the form "loc,zone". For example, location 5 after SetZone(2) looks up
            ' "5,2", and with no zone set it looks up "5,0".
            lastSignal = loc & "," & iLastSetZone
            If gIRDictionary.ContainsKey(lastSignal) Then
                lastSignal = gIRDictionary.Item(lastSignal)
                ' A stored value is split at its first space: the part before the space goes out
                ' as Device and the rest as Signal. With no space, Device is "Unknown" and the
                ' whole value is the Signal.
                index = InStr(lastSignal, " ")
                If index > 0 Then
                    SendXap(gIRTargetAddress, "IR.Transmit", "IR.Signal", "Device" & Chr(1) & Left(lastSignal, index - 1) & Chr(0) & ZoneArg & "Location" & Chr(1) & loc & Chr(0) & "Signal" & Chr(1) & Mid(lastSignal, index + 1), "", "")
                Else
                    SendXap(gIRTargetAddress, "IR.Transmit", "IR.Signal", "Device" & Chr(1) & "Unknown" & Chr(0) & ZoneArg & "Location" & Chr(1) & loc & Chr(0) & "Signal" & Chr(1) & lastSignal, "", "")
                End If

            Else
                ' Locations with no stored signal are still sent, with Device and Signal both set
                ' to "Unknown".
                SendXap(gIRTargetAddress, "IR.Transmit", "IR.Signal", "Device" & Chr(1) & "Unknown" & Chr(0) & ZoneArg & "Location" & Chr(1) & loc & Chr(0) & "Signal" & Chr(1) & "Unknown", "", "")
            End If
            If Not gIRPassthroughObject Is Nothing Then
                gIRPassthroughObject.PlayIR(loc)
            End If
            Return Nothing
        Catch ex As Exception
            hsWritelogEx("draviNor", "PlayIR", ex.Message)
            Return Nothing
        End Try
    End Function

    Public Shadows Function LearnIR(ByRef loc As Integer)
        'Not Implemented
        Return Nothing
    End Function

    ''' <summary>
    ''' Walks the device enumerator looking for a device whose interface is "draviNor", ignoring
    ''' case, and whose buttons text contains ButtonName. It sends Button.Press to the address in
    ''' that device's iomisc. The match is a case-insensitive substring, so "Up" also matches a
    ''' device listing "Upstairs". Only the first match is sent.
    ''' </summary>
    Public Shadows Sub ButtonPress(ByRef ButtonName As String)
        Dim done As Boolean
        Dim looponce As Boolean
        Try
            done = False
            Dim IODevs
            IODevs = hs.GetDeviceEnumerator
            If IsReference(IODevs) Then
                Dim IODev
                looponce = True
                ' looponce repeats the walk when the enumerator reports CountChanged during a
                ' pass, and a match clears it so the walk ends.
                While looponce
                    looponce = False
                    Do While Not IODevs.Finished
                        If IODevs.CountChanged = True Then
                            looponce = True
                        End If
                        IODev = IODevs.GetNext
                        If Not IODev Is Nothing Then
                            If LCase(IODev.interface) = LCase("draviNor") Then
                                If InStr(1, IODev.buttons, ButtonName, CompareMethod.Text) > 0 Then
                                    SendXap(IODev.iomisc, "Homeseer.Control", "Button.Press", "Button" & Chr(1) & ButtonName, "", "")
                                    done = True
                                    looponce = False
                                    Exit Do
                                End If
                            End If
                        End If
                    Loop
                End While
            End If
            IODevs = Nothing
        Catch ex As Exception
            hsWritelogEx("draviNor", "ButtonPress", ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Reads EnableTrigger, default "1", on every call and stores it in gEnableTrigger. The string
    ''' converts to Boolean, so "1" gives True and "0" gives False.
    ''' </summary>
    Public Function SupportsTriggerUI() As Boolean

        'Returns True if this Hspi supports a custom Trigger user interface
        gEnableTrigger = hs.GetIniSetting("General", "EnableTrigger", "1", "draviNorSettings.ini")
        SupportsTriggerUI = gEnableTrigger

    End Function

    ''' <summary>
    ''' Works like SupportsTriggerUI but uses the EnableAction setting and gEnableAction.
    ''' </summary>
    Public Function SupportsActionUI() As Boolean

        'Returns True if this Hspi supports a custom Action user interface 
        gEnableAction = hs.GetIniSetting("General", "EnableAction", "1", "draviNorSettings.ini")
        SupportsActionUI = gEnableAction

    End Function

    '
    '
    'Beginning of Trigger UI Methods
    Public Shadows Function TriggerUI(ByRef trigger_String As String) As String


        '
        '   trigger_string is a string created previously by this HSPI that represents an prior Trigger
        '   return the user interface which prompts for trigger parameters.  If this trigger has no 
        '   parameters return "".  If the user interface contains html select or text controls, give them this name:
        '   name="t~mytrig~paramid" 
        ' 'mytrig' is the trigger name (given in TriggerOptions) and 'paramid' is the name you 'give to this paramater.
        '   At trigger save time, these names will have the trigger index number inserted after the 'mytrig"
        '   At trigger render time, the trigger_string will be returned to the HSPI, parsed, and values inserted as 'selected' values 
        '   in html selects or text fields
        '
        Try
            ' Each field here is written as type, "0", label and, for drop lists, the choices, and
            ' is ended by Chr(13). Two tabs come before the next field.
            Dim sb As System.Text.StringBuilder = New StringBuilder

            sb.Append("Xap Message")
            sb.Append(Chr(9))
            sb.Append(UI_DROP_LIST)
            sb.Append(Chr(9))
            sb.Append("0")
            sb.Append(Chr(9))
            sb.Append("UniqueID")
            sb.Append(Chr(9))
            ' Each drop list offers the sorted keys of one dictionary, so the only choices are the
            ' IDs, sources, targets, classes, sections and keys that dictionary currently holds.
            sb.Append(AddSortedList(PUIDDictionary))
            sb.Append(Chr(13))
            sb.Append(Chr(9))
            sb.Append(Chr(9))
            sb.Append(UI_DROP_LIST)
            sb.Append(Chr(9))
            sb.Append("0")
            sb.Append(Chr(9))
            sb.Append("Source")
            sb.Append(Chr(9))
            sb.Append(AddSortedList(SourceDictionary))
            sb.Append(Chr(13))
            sb.Append(Chr(9))
            sb.Append(Chr(9))
            sb.Append(UI_DROP_LIST)
            sb.Append(Chr(9))
            sb.Append("0")
            sb.Append(Chr(9))
            sb.Append("Target")
            sb.Append(Chr(9))
            sb.Append(AddSortedList(TargetDictionary))
            sb.Append(Chr(13))
            sb.Append(Chr(9))
            sb.Append(Chr(9))
            sb.Append(UI_DROP_LIST)
            sb.Append(Chr(9))
            sb.Append("0")
            sb.Append(Chr(9))
            sb.Append("Class")
            sb.Append(Chr(9))
            sb.Append(AddSortedList(ClassDictionary))
            sb.Append(Chr(13))
            sb.Append(Chr(9))
            sb.Append(Chr(9))
            sb.Append(UI_DROP_LIST)
            sb.Append(Chr(9))
            sb.Append("0")
            sb.Append(Chr(9))
            sb.Append("Section")
            sb.Append(Chr(9))
            sb.Append(AddSortedList(SectionNameDictionary))
            sb.Append(Chr(13))
            sb.Append(Chr(9))
            sb.Append(Chr(9))
            sb.Append(UI_DROP_LIST)
            sb.Append(Chr(9))
            sb.Append("0")
            sb.Append(Chr(9))
            sb.Append("Key")
            sb.Append(Chr(9))
            sb.Append(AddSortedList(SectionKeyDictionary))
            sb.Append(Chr(13))
            sb.Append(Chr(9))
            sb.Append(Chr(9))
            sb.Append(UI_TEXT_BOX)
            sb.Append(Chr(9))
            sb.Append("0")
            sb.Append(Chr(9))
            sb.Append("Value")
            sb.Append(Chr(9))
            ' The Value text box is not ended by Chr(13). A Chr(1) follows it, then "draviNor" and
            ' the second trigger, "Xap Event Trigger", with its two text boxes.
            sb.Append(Chr(1))
            sb.Append("draviNor")
            sb.Append(Chr(9))
            sb.Append("Xap Event Trigger")
            sb.Append(Chr(9))
            sb.Append(UI_TEXT_BOX)
            sb.Append(Chr(9))
            sb.Append("0")
            sb.Append(Chr(9))
            sb.Append("Minutes since last xAP Received is more than")
            sb.Append(Chr(13))
            sb.Append(Chr(9))
            sb.Append(Chr(9))
            sb.Append(UI_TEXT_BOX)
            sb.Append(Chr(9))
            sb.Append("0")
            sb.Append(Chr(9))
            sb.Append("From xAP Source Address, End Point Address, or > for from any source")
            sb.Append(Chr(13))
            TriggerUI = sb.ToString

        Catch ex As Exception
            hsWritelogEx("draviNor", "TriggerUI", ex.Message)
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Sorts the dictionary's keys through a one-column DataTable and its DataView, and returns
    ''' each key preceded by a tab. For example, keys "b" and "a" give Chr(9) &amp; "a" &amp; Chr(9)
    ''' &amp; "b". The sort uses the table's comparison, which by default ignores case. An empty
    ''' dictionary gives an empty string, and an exception is logged and also gives an empty string.
    ''' </summary>
    Private Function AddSortedList(ByRef oDictionary As Dictionary(Of String, String)) As String
        Dim oDataSet As DataSet = New DataSet("ListSorter")
        Dim oDataTable As DataTable = oDataSet.Tables.Add("Items")
        Dim oDataRow As DataRow
        Dim oDataView As DataView
        Dim oDataRowView As DataRowView

        Try

            oDataTable.Columns.Add("s", Type.GetType("System.String"))

            Dim items As System.Text.StringBuilder = New StringBuilder
            If oDictionary.Count > 0 Then
                For Each kvp As KeyValuePair(Of String, String) In oDictionary
                    oDataRow = oDataTable.NewRow
                    oDataRow("s") = kvp.Key
                    oDataTable.Rows.Add(oDataRow)
                Next
                oDataView = oDataTable.DefaultView
                oDataView.Sort = "s"

                For Each oDataRowView In oDataView
                    items.Append(Chr(9))
                    items.Append(oDataRowView("s").ToString())
                Next
            End If

            oDataView = Nothing
            oDataRowView = Nothing
            oDataRow = Nothing
            oDataSet = Nothing
            oDataTable = Nothing

            Return items.ToString
        Catch ex As Exception
            hsWritelogEx("draviNor", "AddSortedList", ex.Message)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Turns a saved trigger string, split on Chr(2), into readable text, with parts(1) naming the
    ''' trigger. For "Xap Message", parts(2) to parts(8) hold ID, Source, Target, Class, Section,
    ''' Key and Value, and only the non-empty ones are joined with " and ". For example, Source "a"
    ''' and Class "c" with the rest blank give "Source=a and Class=c". A string with no Chr(2) fails
    ''' on parts(1) and ends in the Catch with an empty result.
    ''' </summary>
    Public Function TriggerUIFormat(ByRef trig As String) As String
        Dim parts() As String
        Dim sep As String
        Try
            sep = ""
            parts = Split(trig, Chr(2))
            Dim sb As System.Text.StringBuilder = New StringBuilder
            If parts(1) = "Xap Message" Then
                ' With fewer than nine parts the reads below would fail, so such a trigger is
                ' logged, with Chr(2) shown as |, and reported as Invalid Trigger.
                If UBound(parts) < 8 Then
                    hsWritelog("draviNor", "TriggerUIFormat trigger contains insufficient parameters: " & Replace(trig, Chr(2), "|"))
                    Return "Invalid Trigger"
                End If

                If parts(2) <> "" Then
                    sb.Append("ID=")
                    sb.Append(parts(2))
                    sep = " and "
                End If
                If parts(3) <> "" Then
                    sb.Append(sep)
                    sb.Append("Source=")
                    sb.Append(parts(3))
                    sep = " and "
                End If
                If parts(4) <> "" Then
                    sb.Append(sep)
                    sb.Append("Target=")
                    sb.Append(parts(4))
                    sep = " and "
                End If
                If parts(5) <> "" Then
                    sb.Append(sep)
                    sb.Append("Class=")
                    sb.Append(parts(5))
                    sep = " and "
                End If
                If parts(6) <> "" Then
                    sb.Append(sep)
                    sb.Append("Section=")
                    sb.Append(parts(6))
                    sep = " and "
                End If
                If parts(7) <> "" Then
                    sb.Append(sep)
                    sb.Append("Key=")
                    sb.Append(parts(7))
                    sep = " and "
                End If
                If parts(8) <> "" Then
                    sb.Append(sep)
                    sb.Append("Value=")
                    sb.Append(parts(8))
                    sep = " and "
                End If

            ElseIf parts(1) = "Xap Event Trigger" Then
                ' For example, parts(2) "15" with parts(3) blank or "*.*.*" gives "More than 15
                ' minutes since last xAP message received from any source". A blank parts(2)
                ' leaves the result empty, and so does any other trigger name.
                If parts(2) <> "" Then
                    sb.Append("More than ")
                    sb.Append(parts(2))
                    sb.Append(" minutes since last xAP message received")
                    If parts(3) <> "" And parts(3) <> "*.*.*" Then
                        sb.Append(" from source ")
                        sb.Append(parts(3))
                    Else
                        sb.Append(" from any source")
                    End If

                End If
            End If
            Return sb.ToString
        Catch ex As Exception
            hsWritelogEx("draviNor", "TriggerUIFormat", ex.Message)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Lays the controls out two per row, all 3800 wide. The first of each pair goes at left 50 and
    ''' the second at 750, and after each pair the top moves down 375. So controls 1 and 2 sit at
    ''' top 200, and 3 and 4 at 575. Only Top, Left and Width are set, and the collection itself is
    ''' left unchanged.
    ''' </summary>
    Public Sub ModifyTriggerUI(ByRef controls As Collection)
        '
        ' If the trigger wants to modify the user interface (show/hide/enable/disable) controls
        ' It can modify the provided collection here.
        ' Controls is a collection of control objects.  Each has properties Name, and Value.
        ' Value is purely html text as in <input name="myname" value="true"></input>
        ' You can modify Value as you see fit.
        '
        ' do not add or delete controls from the collection.  This will crash HS
        '
        Try
            Dim c As Object
            Dim t As Short
            Dim l As Short
            Dim w As Short
            t = 200
            l = 50
            w = 3800
            Dim side As Short
            side = 0
            Dim row As Short
            row = 0
            For Each c In controls
                c.Top = t
                c.Left = l
                c.Width = w
                side = (side + 1) Mod 2
                If side = 0 Then
                    t = t + 375
                    l = 50
                    row = row + 1
                Else
                    l = 750
                End If
            Next
        Catch ex As Exception
            hsWritelogEx("draviNor", "ModifyTriggerUI", ex.Message)
        End Try
    End Sub
    'End of Trigger UI Methods
    '
    'Beginning of Action UI Methods

    Public Function CustomActionDialogUI(ByRef action_string As Object) As String
        Return ""
    End Function

    ''' <summary>
    ''' Debounces trigger reloads. Each call restarts a 2000 ms timer, so several validations within
    ''' two seconds lead to a single GetPluginTriggers call. It always returns an empty string.
    ''' </summary>
    Public Function ValidateTriggerUI(ByRef trigstr As String)

        Try
            ' The timer is created on the first validation and reused after that.
            If TriggerSetupTimer Is Nothing Then
                TriggerSetupTimer = New System.Timers.Timer
            End If
            With TriggerSetupTimer
                .Stop()
                .Interval = 2000
                .Start()
            End With
        Catch ex As Exception
            hs.writelog("draviNor", "ValidateTriggerUI " & ex.Message)
        End Try

        Return ""
    End Function


    Private WithEvents TriggerSetupTimer As System.Timers.Timer
    ''' <summary>
    ''' System.Timers.Timer repeats by default, so stopping it here turns each restart into a single
    ''' reload. The handler runs on a thread-pool thread.
    ''' </summary>
    Private Sub TriggerSetupTimer_Tick(ByVal Sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles TriggerSetupTimer.Elapsed
        TriggerSetupTimer.Stop()
        gXapTriggers = GetPluginTriggers()
    End Sub

    '
    '
    'Beginning of Action UI Methods
    Public Shadows Function ValidateActionUI(ByRef trigstr As String)

        Return ""

    End Function

    '
    Public Shadows Function SupportsConditionUI() As Boolean

        Return False

    End Function

    Public Shadows Function ConditionUI(ByRef cond_num As Short) As String

        Return ""

    End Function

    Public Shadows Function ConditionUIFormat(ByRef cond_str) As String

        Return ""

    End Function

    Public Shadows Function ConditionCheck(ByRef cond_str) As String

        Return ""

    End Function

    '
    '
    'Beginning of Action UI Methods

    Public Shadows Function ActionUI(ByRef trigger_String As String) As String
        ' Describes the action screen in the same tab-separated form as TriggerUI: Class and
        ' Target text boxes, one Section box, then eleven Key/Value text box pairs. trigger_String
        ' is not read. Errors are logged and give an empty string.
        Try
            Dim page_str As System.Text.StringBuilder = New StringBuilder
            page_str.Append("Xap Message")
            page_str.Append(Chr(9))
            page_str.Append(UI_TEXT_BOX)
            page_str.Append(Chr(9))
            page_str.Append("0")
            page_str.Append(Chr(9))
            page_str.Append("Class")
            page_str.Append(Chr(9))
            page_str.Append(Chr(13))
            page_str.Append(Chr(9))
            page_str.Append(Chr(9))
            page_str.Append(UI_TEXT_BOX)
            page_str.Append(Chr(9))
            page_str.Append("0")
            page_str.Append(Chr(9))
            page_str.Append("Target")
            page_str.Append(Chr(9))
            page_str.Append(Chr(13))
            Dim sub1 As Short
            For sub1 = 1 To 1
                page_str.Append(Chr(9))
                page_str.Append(Chr(9))
                page_str.Append(UI_TEXT_BOX)
                page_str.Append(Chr(9))
                page_str.Append("0")
                page_str.Append(Chr(9))
                page_str.Append("Section")
                page_str.Append(Chr(9))
                page_str.Append(Chr(13))
                Dim sub2 As Short
                For sub2 = 1 To 11
                    page_str.Append(Chr(9))
                    page_str.Append(Chr(9))
                    page_str.Append(UI_TEXT_BOX)
                    page_str.Append(Chr(9))
                    page_str.Append("0")
                    page_str.Append(Chr(9))
                    page_str.Append("Key")
                    page_str.Append(Chr(9))
                    page_str.Append(Chr(13))
                    page_str.Append(Chr(9))
                    page_str.Append(Chr(9))
                    page_str.Append(UI_TEXT_BOX)
                    page_str.Append(Chr(9))
                    page_str.Append("0")
                    page_str.Append(Chr(9))
                    page_str.Append("Value")
                    page_str.Append(Chr(9))
                    page_str.Append(Chr(13))
                Next
            Next
            ' Dropping the last character removes the final Chr(13), so the description ends with
            ' the last Value label and its tab.
            ActionUI = Left(page_str.ToString, Len(page_str.ToString) - 1)
        Catch ex As Exception
            hsWritelogEx("draviNor", "ActionUI", ex.Message)
            Return ""
        End Try
    End Function

    '
    Public Shadows Sub ModifyActionUI(ByRef controls As Collection)
        ' Positions the controls as label/box pairs. Within a pair the second control sits at left
        ' 750 instead of 50. Whole pairs alternate between a left column and a right column
        ' shifted by coloffset 4400, and the top advances 375 only after a right-column pair. With
        ' ActionUI's layout, Class and Target share the first row at 200, and each Key shares its
        ' row with its Value.
        Dim c As Object
        Dim t As Short = 200
        Dim l As Short = 50
        Dim w As Short = 3400
        Dim side As Short = 0
        Dim row As Short = 0
        Dim col As Short = 0
        Dim coloffset As Short = 0
        Dim countPerSection As Short = 20
        Try
            For Each c In controls
                c.Top = t
                c.Left = l + coloffset
                c.Width = w
                side = (side + 1) Mod 2
                If side = 0 Then
                    l = 50
                    row = row + 1
                    ' countPerSection starts at 20. The second pair takes it to 22, which adds a
                    ' 100 gap, so Section lands at 675. The third pair takes it to 0, which sets
                    ' col so that the toggle below ends the row, leaving Section alone and
                    ' starting the first Key at 1050. The 25th pair reaches 22 again.
                    countPerSection = (countPerSection + 1) Mod 23
                    If countPerSection = 0 Then
                        col = 1
                    ElseIf countPerSection = 22 Then
                        t = t + 100
                    End If

                    col = (col + 1) Mod 2
                    If col = 0 Then
                        t = t + 375
                        coloffset = 0
                    Else
                        coloffset = 4400
                    End If
                Else
                    l = 750
                End If
            Next
        Catch ex As Exception
            hsWritelogEx("draviNor", "ModifyActionUI", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Renders a saved action for display only when it starts with "draviNor". It shows Class and
    ''' Target, then for each of up to three sections "[name]{ " followed by key=value pairs joined
    ''' by ", ". Any other string gives an empty result.
    ''' </summary>
    Public Shadows Function ActionUIFormat(ByRef action As String) As String
        Dim parts() As String
        Try
            Dim sb As System.Text.StringBuilder = New StringBuilder
            Dim sep As String
            If Left(action, Len("draviNor")) = "draviNor" Then
                sep = ""
                Dim index As Short = 2
                ' parts(2) is the class and parts(3) the target, as SendXapAction reads them. They
                ' are followed by up to three sections, each a name and up to three key/value pairs.
                ' An array too short for this ends in the Catch with an empty string.
                parts = Split(action, Chr(2))
                If parts(index) <> "" Then
                    sb.Append("Class=")
                    sb.Append(parts(index))
                    sep = ", "
                End If
                index = index + 1
                If parts(index) <> "" Then
                    sb.Append(sep)
                    sb.Append("Target=")
                    sb.Append(parts(index))
                End If
                index = index + 1
                Dim i As Short = 0
                While i <= 2
                    ' Section names and pairs are read from consecutive Chr(2) fields. index moves
                    ' past a key and its value only when the key is non-empty, so an empty key
                    ' leaves index on that same field for the passes that follow.
                    If parts(index) <> "" Then
                        sb.Append("[")
                        sb.Append(parts(index))
                        sb.Append("]{ ")
                    End If
                    sep = ""
                    index = index + 1
                    Dim j As Short = 0
                    While j <= 2
                        If parts(index) <> "" Then
                            sb.Append(sep)
                            sb.Append(parts(index))
                            sb.Append("=")
                            sb.Append(parts(index + 1))
                            sep = ", "
                            index = index + 2
                        End If
                        j = j + 1
                    End While
                    i = i + 1
                End While
            End If
            ActionUIFormat = sb.ToString
        Catch ex As Exception
            hsWritelogEx("draviNor", "ActionUIFormat", ex.Message)
            Return ""
        End Try

    End Function

    '
    Public Sub TriggerAction(ByRef actionStr As String)
        ' Runs a saved action by passing its string unchanged to SendXapAction.
        SendXapAction(actionStr)
    End Sub

    '
    '
    Public Shadows Function RegisterCallback(ByRef frm As Object)

        ' Picks the path separator, stores the callback object and the interface it returns, reads
        ' the flags in draviNorSettings.ini, and registers speech and the menu entry when they are
        ' enabled. Errors are logged, and an empty string is returned either way.
        Try
            Dim s As String
            ' An application path with no backslash is treated as Unix-style, so slash becomes "/"
            ' and gLinux is set. slash is reused in the file paths below and in SelectMenu.
            If InStr(My.Application.Info.DirectoryPath, "\") = 0 Then
                slash = "/"
                gLinux = True
            Else
                slash = "\"
                gLinux = False
            End If
            gCallback = frm

            hs = frm.GetHSIface()
            oMe = Me

            If hs Is Nothing Then
                MsgBox("Unable to access HS interface")
            Else
                hsWritelog("draviNor", "Version " & My.Application.Info.Version.Major & "." & My.Application.Info.Version.Minor & "." & My.Application.Info.Version.Revision & " Registered with Homeseer")
            End If
            s = hs.GetAppPath & slash & "Config" & slash
            ' An older draviNor.ini is copied to draviNorSettings.ini only when the new file
            ' does not exist yet. An existing settings file is therefore never overwritten.
            If Not File.Exists(s & "draviNorSettings.ini") Then
                If File.Exists(s & "draviNor.ini") Then File.Copy(s & "draviNor.ini", s & "draviNorSettings.ini")
            End If
            ' Settings are read as strings and count as on only when they are exactly "1".
            gDebugLog = (hs.GetIniSetting("General", "DebugLog", "0", "draviNorSettings.ini") = "1")
            gDisableNewDevices = (hs.GetIniSetting("General", "DisableNewDevices", "0", "draviNorSettings.ini") = "1")

            gHostIP = GetIP()

            Dim sp As Boolean
            sp = (hs.GetIniSetting("General", "Speak", "0", "draviNorSettings.ini") = "1")
            If sp Then
                gCallback.RegisterProxySpeakPlug("draviNor", Me)
            End If

            ' This runs only when neither settings file existed, because otherwise the copy above
            ' would already have created the file.
            If Not File.Exists(s & "draviNorSettings.ini") Then
                hs.SaveIniSetting("General", "draviNorDebugLog", gDebugLog, "draviNorSettings.ini")
            End If


            Dim inMnu As Boolean
            inMnu = (hs.GetIniSetting("General", "InMenu", "1", "draviNorSettings.ini") = "1")

            If (inMnu) Then
                gCallback.RegisterMenu("draviNor", "Browser Setup")
            End If


            hsWritelogFile("draviNor", "Start Event Trace ")
            bTCPDebug = False
            If bTCPDebug And TCPtso Is Nothing Then
                s = hs.GetAppPath & slash & "Data" & slash & "draviNor" & slash & "x"
                CreateFolders(s)

                Dim sDebugFileName As String
                sDebugFileName = hs.GetAppPath & slash & "Data" & slash & "draviNor" & slash & "draviNor" & "_TCPServerDebug" & Replace(Replace(Replace(Now(), "/", "_"), ":", "_"), ",", "") & ".txt"
                If File.Exists(sDebugFileName) Then File.Delete(sDebugFileName)

                TCPtso = New tsoNet(sDebugFileName)

            End If
            RegisterCallback = ""
        Catch ex As Exception
            hsWritelogEx("draviNor", "RegisterCallback", ex.Message)
            Return ""
        End Try
    End Function

    Public Shadows Function SelectMenu(ByRef strMenu As String)
        Try

            Dim svrPort As String
            Dim svrAddress As String

            svrPort = Replace(hs.GetIniSetting("Settings", "svrport", "", "settings.ini"), """", "")

            'Startup browser with new link
            svrAddress = "http://" & Replace(hs.GetIniSetting("General", "Server", "localhost", "draviNorSettings.ini"), """", "") & ":" & svrPort

            ShellExecute(0, vbNullString, "Iexplore", svrAddress & slash & "xAP", vbNullString, 1)

            Return Nothing
        Catch ex As Exception
            hsWritelogEx("draviNor", "SelectMenu", ex.Message)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Only sCommand is used. Its backslashes become forward slashes, so a "\" slash inside the URL
    ''' becomes "/".
    ''' </summary>
    Private Sub ShellExecute(i As Integer, s As String, sBrowser As String, sCommand As String, s2 As String, iFocus As Integer)
        LaunchBrowser(Replace(sCommand, "\", "/"))

    End Sub

    Private Sub LaunchBrowser(ByVal sCommand As String)
        ' Process.Start receives the URL itself rather than a program name.
        Process.Start(sCommand)
    End Sub

    ''' <summary>
    ''' Every call sends the text as a Voice.speak message. It is also passed to hs.SpeakProxy only
    ''' when gSpeakHS is set.
    ''' </summary>
    Public Sub SpeakIn(ByRef device As Short, ByRef txt As String, ByRef Wait As Boolean, ByRef sHost As String)
        Try
            XapSpeak(device, txt)
            If gSpeakHS Then

                hs.SpeakProxy(device, txt, Wait, sHost)
            End If
        Catch ex As Exception
            hsWritelogEx("draviNor", "SpeakIn", ex.Message)

        End Try
    End Sub

    ''' <summary>
    ''' device is not used, and the message carries only the Say text.
    ''' </summary>
    Private Sub XapSpeak(ByRef device As Short, ByRef txt As String)

        SendXap("", "xAP.Voice", "Voice.speak", "Say" & Chr(1) & txt, "", "")
    End Sub

    ''' <summary>
    ''' Gives scripts direct access to SendXap, with empty defaults for the subaddress and the UID.
    ''' </summary>
    Public Sub SendXapMessage(ByRef sTarget As String, ByRef sClass As String, ByRef sSection As String, ByRef sData As String, Optional ByRef sSubaddress As String = "", Optional ByRef sUIDIn As String = "")
        SendXap(sTarget, sClass, sSection, sData, sSubaddress, sUIDIn)
    End Sub

    ''' <summary>
    ''' Stores the callback as "file~procedure" and skips exact duplicates, so the same file and
    ''' procedure registered twice remain one entry. It holds the collection's lock, so a walk in
    ''' XapMessageReceived never sees the collection change.
    ''' </summary>
    Public Sub RegisterXapCallback(ByRef sFile As String, ByRef sProcedure As String)
        Dim found As Boolean
        Dim sRegTo As String
        Try
            found = False
            sRegTo = sFile & "~" & sProcedure
            SyncLock xapCallbackCollection
                If xapCallbackCollection.Count > 0 Then
                    For Each ocallback As Object In xapCallbackCollection
                        If ocallback = sRegTo Then found = True : Exit For
                    Next
                End If
                If Not found Then xapCallbackCollection.Add(sRegTo)
            End SyncLock
        Catch ex As Exception
            hsWritelogEx("draviNor", "RegisterXapCallback", ex.Message)

        End Try
    End Sub

    ''' <summary>
    ''' Collection is 1-based, so i counts positions from 1 during the walk. Exit For right after
    ''' Remove stops the For Each from continuing over a changed collection. Only the first matching
    ''' entry is removed.
    ''' </summary>
    Public Sub UnRegisterXapCallback(ByRef sFile As String, ByRef sProcedure As String)
        Dim i As Short
        Dim sRegTo As String
        Try
            sRegTo = sFile & "~" & sProcedure
            i = 0
            SyncLock xapCallbackCollection
                If xapCallbackCollection.Count > 0 Then
                    For Each ocallback As Object In xapCallbackCollection
                        i = i + 1
                        If ocallback = sRegTo Then xapCallbackCollection.Remove(i) : Exit For
                    Next
                End If
            End SyncLock
        Catch ex As Exception
            hsWritelogEx("draviNor", "UnRegisterXapCallback", ex.Message)

        End Try
    End Sub

    ''' <summary>
    ''' Hands a received message to each script procedure registered with RegisterXapCallback. It
    ''' runs on each receive thread, so calls overlap: the walk holds the collection's lock.
    ''' </summary>
    Public Sub XapMessageReceived(ByRef sMessage As String)
        Try
            SyncLock xapCallbackCollection
                For Each ocallback As Object In xapCallbackCollection
                    ' File names must not contain "~", because the first "~" marks where the
                    ' procedure name begins.
                    Dim parts() As String = Split(ocallback, "~")
                    hs.RunEx(parts(0), parts(1), sMessage)
                Next
            End SyncLock
        Catch ex As Exception
            hsWritelogEx("draviNor", "XapMessageReceived", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Routes a host event by the bit flags in parms(0). The flag tests are independent, so one
    ''' event can take several paths. A non-array argument is only logged, and nothing is forwarded
    ''' until gInitializationComplete is set.
    ''' </summary>
    Public Shadows Sub HSEvent(ByRef parms As Object)
        Dim flags As Integer
        Dim key As String
        Try
            If IsArray(parms) Then
                ' Val reads the leading number of parms(0). Each path below rebuilds key before it
                ' uses it.
                flags = Val(parms(0))
                key = ""
                For i As Integer = 0 To UBound(parms)
                    key = key & "|" & parms(i)
                Next
            Else
                hsWritelogFile("draviNor", "HS Event Performed " & parms)
                Exit Sub

            End If

            If (parms(0) And EV_TYPE_LOG) = 0 And gDebugLog Then hsWritelog("draviNor Debug EVentCB", parms(0) & "," & parms(1) & "," & parms(2))
            If gInitializationComplete Then 'It becomes complete as soon as it is registered so that means env is set for events
                'Handle the Event Logs
                If ((flags And EV_TYPE_LOG) <> 0) Then
                    'There is no real need to do this any more
                    If gDontSendWritelog = False Then

                        ' Line feeds and carriage returns in the log text become <lf> and <cr>,
                        ' which keeps Chr(10) and Chr(13) out of the message body.
                        SendXap("", "Homeseer.Event", "Event.Log", "Time" & Chr(1) & parms(1) & Chr(0) & "Type" & Chr(1) & parms(2) & Chr(0) & "Data" & Chr(1) & Replace(Replace(parms(3), Chr(10), "<lf>"), Chr(13), "<cr>"), "", "")

                    End If

                End If 'End of Log Events
                If ((flags And EV_TYPE_STATUS) <> 0) Then
                    'This path applies to both Event Values and Event Status
                    key = parms(2) & parms(1)
                    If gBSCTx Then
                        If (parms(3) = "19") Or (parms(3) = "17") Then
                            'State change event includes a value change so we don't need to respond to value change of this type 
                            NotifyBSC(key, BSC_NOTIFY_VALUE, hs.DeviceValue(key))
                        Else
                            NotifyBSC(key, BSC_NOTIFY_STATUS, parms(3))
                        End If
                    End If
                    If gCallbackEnable(2) Then
                        If (parms(3) = "19") Or (parms(3) = "17") Then
                            SendXap("", "Homeseer.Event", "Event.Value", "Device" & Chr(1) & key & Chr(0) & "Value" & Chr(1) & hs.DeviceValue(key), "", "")
                        Else
                            SendXap("", "Homeseer.Event", "Event.Status", "Device" & Chr(1) & key & Chr(0) & "Value" & Chr(1) & parms(3), "", "")
                        End If
                    End If
                End If
                If ((flags And &H400) <> 0) Then
                    ' As in the EV_TYPE_STATUS path, the key is parms(2) followed by parms(1).
                    key = parms(2) & parms(1)
                    ' This NotifyBSC call is made whether or not gBSCTx is set, unlike the calls
                    ' in the status path.
                    NotifyBSC(key, BSC_NOTIFY_VALUE, parms(3))
                    If gCallbackEnable(9) Then
                        SendXap("", "Homeseer.Event", "Event.Value", "Device" & Chr(1) & key & Chr(0) & "Value" & Chr(1) & parms(3), "", "")
                    End If

                End If
                '
                If ((flags And EV_TYPE_STRING) <> 0) Then
                    key = parms(1)
                    If gDebugLog Then hsWritelog("draviNor Debug", "HSEVENT String " & key & ", Current= " & hs.DeviceString(key) & ",  New= " & parms(2))
                    If BSCSendDeviceDictionary.ContainsKey(key) Then
                        ' Only devices listed in BSCSendDeviceDictionary are notified. Their text
                        ' is cut to 500 characters and passed through HexEncode.
                        NotifyBSC(key, BSC_NOTIFY_STRING, HexEncode(Left(parms(2), 500)))
                    End If
                    If gCallbackEnable(6) Then
                        SendXap("", "Homeseer.Event", "Event.String", "Device" & Chr(1) & key & Chr(0) & "Text" & Chr(1) & parms(2), "", "")
                    End If
                End If
                '
                If ((flags And EV_TYPE_CID) <> 0) Then
                    ' The fields TelcoName, LastName, FirstName, Company and Line come from
                    ' parms(1) to parms(5), in that order.
                    SendXap("", "Homeseer.Event", "Event.CID", "TelcoName" & Chr(1) & parms(1) & Chr(0) & "LastName" & Chr(1) & parms(2) & Chr(0) & "FirstName" & Chr(1) & parms(3) & Chr(0) & "Company" & Chr(1) & parms(4) & Chr(0) & "Line" & Chr(1) & parms(5), "", "")
                End If

            End If

        Catch ex As Exception
            hsWritelogEx("draviNor", "HSEvent", ex.Message)

        End Try
    End Sub

    ''' <summary>
    ''' Returns s unchanged unless it contains a character below space. In that case the whole
    ''' string, not just those characters, becomes "!" followed by XapAppModule.ToHex of each
    ''' character code. For example, "A" &amp; Chr(10) gives "!" &amp; ToHex(65) &amp; ToHex(10). An
    ''' empty string comes back empty.
    ''' </summary>
    Private Function HexEncode(ByRef s As String) As String
        Dim i As Short
        Dim s1 As String
        Try
            For i = 1 To Len(s)
                If (Mid(s, i, 1) < Chr(32)) Then
                    s1 = "!"
                    For j As Short = 1 To Len(s)
                        s1 = s1 & XapAppModule.ToHex(Asc(Mid(s, j, 1)))
                    Next
                    Return s1
                End If
            Next
            Return s
        Catch ex As Exception
            hsWritelogEx("draviNor", "HexEncode " & s, ex.Message)
            Return ""

        End Try
    End Function


    ''' <summary>
    ''' The page is built from the request alone, and ResponseObject is not used. Errors are logged
    ''' and give an empty page.
    ''' </summary>
    Function draviNorAsp(ByRef RequestObject As Request, ByRef ResponseObject As Object) As String
        Try
            draviNorAsp = xapASP.xAPPage(RequestObject)

        Catch ex As Exception
            hsWritelogEx("draviNor", "draviNorAsp", ex.Message)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Opens a fresh connection on each call: a connected client is closed and replaced, because a
    ''' closed TcpClient cannot connect again. The text goes out as ASCII, so characters outside
    ''' ASCII become "?". The stream is left open until the next call or ShutdownIO. Connection and
    ''' write errors reach the caller.
    ''' </summary>
    Public Sub SendTCP(ByRef sIP As String, ByRef iPort As Integer, ByRef sData As String)
        Dim bytes As Byte()
        Dim objstream As NetworkStream

        If oTCPClient Is Nothing Then
            oTCPClient = New TcpClient
        End If

        If oTCPClient.Connected Then
            oTCPClient.Close()
            oTCPClient = New TcpClient
        End If
        oTCPClient.Connect(sIP, iPort)
        bytes = System.Text.Encoding.ASCII.GetBytes(sData)
        objstream = oTCPClient.GetStream()
        objstream.Write(bytes, 0, bytes.Length)

    End Sub

    Private WithEvents oTCPClient As TcpClient
    ''' <summary>
    ''' Always returns 0, while the other two counts come from gXap.
    ''' </summary>
    Public Function XapReceiveCollectionCount() As Long
        Return 0
    End Function

    Public Function XapReceiveMessagesCount() As Long
        Return gXap.ReceiveMessagesCount
    End Function

    Public Function XapProcessedMesssagesCount() As Long
        Return gXap.ProcessedMessagesCount
    End Function

    ''' <summary>
    ''' lnk is ignored, and the page is built from an empty post.
    ''' </summary>
    Function GenPage(Optional ByRef lnk As String = "") As String
        Return PagePut("")
    End Function

    Function PagePut(ByRef data As String) As String
        Dim draviNorRequest As Request

        draviNorRequest = New Request
        ' The first four characters of data are dropped before it is posted. For example,
        ' "abcdx=1" posts "x=1", and a shorter string posts nothing.
        draviNorRequest.AddPostData(Mid(data, 5))
        draviNorRequest.FlushRequest()
        PagePut = xapASP.xAPPage(draviNorRequest)

        draviNorRequest = Nothing

    End Function

End Class
