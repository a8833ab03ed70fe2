' Builds and parses xAP text messages, and holds module-wide xAP send queueing, logging, folder
' and UID helpers. An outgoing message is written into XapMessage's StringBuilder by AddHeader and
' then AddSection and AddItem pairs, and ToXap appends the final closing brace; Init or
' Reset_Renamed start a new buffer. FromXap instead splits a received message into header
' properties and numbered per-section Collections, which GetItem, MsgSection and the default
' msgCollection property read back. The xapGlobal module queues outgoing sends until gXAPReady is
' set, and routes log lines either to the host log or to a trace file. The remaining classes are
' plain property holders.
Option Explicit On 
Imports System.Text
Imports System.Net


''' <summary>
''' The ProgId attribute sets the COM name under which this class is created when it is exposed to
''' COM.
''' </summary>
<System.Runtime.InteropServices.ProgId("XapMessage_NET.XapMessage")>
Public Class XapMessage

    ''' <summary>
    ''' Outgoing message text. AddHeader, AddSection and AddItem append to it in call order and
    ''' ToXap reads it, so earlier text is never rewritten.
    ''' </summary>
    Private fs As StringBuilder
    ''' <summary>
    ''' Header values: FromXap fills them from a received header and AddHeader writes them out.
    ''' </summary>
    Private sMsgClass As String
    Private sMsgTarget As String
    Private sMsgSource As String
    Private sMsgUID As String
    ''' <summary>
    ''' Parsed sections by position, where the position comes from SectionNameDictionary. Each
    ''' Collection holds the section's whole "name=value" lines, keyed by the lower-cased name. It
    ''' stays Nothing until FromXap meets the first section.
    ''' </summary>
    Private SectionCollection() As Collection
    ''' <summary>
    ''' Maps each lower-cased section name to its SectionCollection index, kept as text and turned
    ''' back into a number with CShort in GetItem.
    ''' </summary>
    Private SectionNameDictionary As Dictionary(Of String, String)
    ''' <summary>
    ''' True while a section block is open in fs, so the next AddSection first writes its closing
    ''' brace; AddHeader clears it.
    ''' </summary>
    Private bSectionAdded As Boolean
    ''' <summary>
    ''' Set by FromXap once a section exists; Terminate only walks SectionCollection when it is set.
    ''' </summary>
    Private bReceivedMessage As Boolean

    Private Sub Initialize()
        Try
            ' Ignoring case here lets GetItem find a section whatever case the caller uses, though
            ' FromXap already stores the names lower-cased.
            SectionNameDictionary = New Dictionary(Of String, String)(StringComparer.CurrentCultureIgnoreCase)
            ' Unset header fields read as "Unknown". AddHeader drops the target line only for an
            ' empty MsgTarget, so this default is written out as "target=Unknown".
            sMsgTarget = "Unknown"
            sMsgSource = "Unknown"
            sMsgUID = "Unknown"
            sMsgClass = "Unknown"
            bReceivedMessage = False
        Catch ex As Exception
            xapGlobal.hsWritelogEx("draviNor", "xAPMessage Initialize", ex.Message)
        End Try
    End Sub

    Public Sub New()
        MyBase.New()
        fs = New StringBuilder
        Initialize()
    End Sub

    Private Sub Terminate()
        Try
            ' SectionCollection stays Nothing until a section is parsed, and UBound of Nothing
            ' throws, so the clear-out is limited to parsed messages.
            If bReceivedMessage Then
                SectionNameDictionary = Nothing
                For iCounter As Short = 0 To UBound(SectionCollection)
                    For Each keyValue As Object In SectionCollection(iCounter)
                        SectionCollection(iCounter).Remove(1)
                    Next
                    SectionCollection(iCounter) = Nothing
                Next
            End If
            fs = Nothing
        Catch ex As Exception
            xapGlobal.hsWritelogEx("draviNor", "xapMessage Terminate", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Writes the header block from the current property values and closes it with a lone brace, so
    ''' call it before any AddSection. xapGlobal.sHead1 supplies the opening text ahead of the UID.
    ''' Returns 0 whether or not the appends fail.
    ''' </summary>
    Public Function AddHeader() As Short
        Try
            With fs
                .Append(xapGlobal.sHead1)
                .Append(sMsgUID)
                .Append(ControlChars.Lf)
                .Append("class=")
                .Append(sMsgClass)
                .Append(ControlChars.Lf)
                .Append("source=")
                .Append(sMsgSource)
                .Append(ControlChars.Lf)
                If sMsgTarget <> "" Then
                    .Append("target=")
                    .Append(sMsgTarget)
                    .Append(ControlChars.Lf)
                End If
                .Append("}")
                .Append(ControlChars.Lf)
                ' The header's own brace is already written, so the first AddSection must not add
                ' another.
                bSectionAdded = False
            End With
            Return 0
        Catch ex As Exception
            xapGlobal.hsWritelogEx("draviNor", "xapMessage AddHeader", ex.Message)
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Appends one "item=value" line to whatever block is open. sSection is not read, so AddSection
    ''' must come first for the line to land inside that section. Returns the Short default of 0.
    ''' </summary>
    Public Function AddItem(ByRef sSection As String, ByRef sItem As String, ByRef sValue As String) As Short
        With fs
            .Append(sItem)
            .Append("=")
            .Append(sValue)
            .Append(ControlChars.Lf)
        End With
    End Function

    ''' <summary>
    ''' Opens a new block: the section name, then "{". A block left open by an earlier AddSection is
    ''' closed first, and ToXap closes the last one. Example: AddHeader, AddSection("output.state"),
    ''' AddItem(.., "state", "on") and then ToXap end with "}", "output.state", "{", "state=on",
    ''' "}", each on its own line.
    ''' </summary>
    Public Function AddSection(ByRef sSection As String) As Short
        With fs
            If bSectionAdded Then
                .Append("}")
                .Append(ControlChars.Lf)
            End If
            .Append(sSection)
            .Append(ControlChars.Lf)
            .Append("{")
            .Append(ControlChars.Lf)
            bSectionAdded = True
        End With
    End Function

    ''' <summary>
    ''' Parses a received message into the header properties and section Collections. Lines must be
    ''' split by LF alone, because a CR left at the end of a line stops "}" from matching. The
    ''' result is 0 on every path, including rejection and errors, so callers judge the outcome by
    ''' the properties or by GetItem.
    ''' </summary>
    Public Function FromXap(ByRef sRawMessage As String) As Short
        Try
            If sRawMessage = "" Then Exit Function
            Dim s() As String = sRawMessage.Split(ControlChars.Lf)
            ' These are Short, so a message of more than 32767 lines, or an "=" past position
            ' 32767 in a line, overflows and ends in the Catch.
            Dim l As Short, lSection As Short, sData As String, lEqual As Short, sName As String, sValue As String
            ' The first line only has to contain "xap-header", in any case. Any other first line
            ' leaves every field as it was.
            If InStr(1, s(0), "xap-header", CompareMethod.Text) = 0 Then Exit Function
            ' Index 0 is the header name and index 1 is taken to be its "{", so reading starts at
            ' index 2 without checking them.
            l = 2
            ' -1 means the loop is still in the header block. Example: "xap-header", "{",
            ' "uid=U1", "class=c", "}", "Block", "{", "A=1", "}" sets UID and class, makes section
            ' 0 named "block" at the first "}", drops the second "{", stores "A=1" under the key
            ' "a", and the closing "}" opens nothing.
            lSection = -1
            Do While l <= UBound(s)
                ' A line that is exactly "}" closes the current block, and the line after it
                ' becomes the next section's name. The "{" that follows has no "=", so the
                ' code below drops it. The last "}", with no name after it, opens nothing.
                If s(l) = "}" AndAlso l < UBound(s) AndAlso s(l + 1) <> "" Then
                    lSection += 1
                    l = l + 1

                    ' A repeated section name, in any case, makes Add throw. The Catch logs it and
                    ' parsing stops, so later sections are not stored.
                    SectionNameDictionary.Add(LCase(s(l)), CStr(lSection))
                    ' The array grows by one per section and keeps the earlier Collections.
                    ReDim Preserve SectionCollection(lSection)
                    SectionCollection(lSection) = New Collection
                    bReceivedMessage = True
                Else
                    sData = s(l)
                    lEqual = InStr(sData, "=")
                    ' Only uid, class, source and target are taken from the header; other header
                    ' lines are ignored.
                    If lSection < 0 Then
                        If lEqual > 0 Then
                            sName = LCase(Trim(Left(sData, lEqual - 1)))
                            ' Header values are trimmed; section values below are not.
                            sValue = Trim(Mid(sData, lEqual + 1))
                            If sName = "uid" Then
                                sMsgUID = sValue
                            ElseIf sName = "class" Then
                                sMsgClass = sValue
                            ElseIf sName = "source" Then
                                sMsgSource = sValue
                            ElseIf sName = "target" Then
                                sMsgTarget = sValue
                            End If
                        End If
                    Else
                        If lEqual > 0 Then
                            sName = LCase(Trim(Left(sData, lEqual - 1)))
                            ' The whole line is kept, not just the value, and GetItem cuts it at
                            ' the first "=". A second item with the same name makes Add throw into
                            ' the Catch, which ends the parse.
                            sValue = sData
                            SectionCollection(lSection).Add(sValue, sName, Nothing, Nothing)
                        End If
                    End If
                End If
                l = l + 1
            Loop
            Return 0
        Catch ex As Exception
            xapGlobal.hsWritelogEx("draviNor", "xapMessage FromXap", ex.Message)
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Returns the text after the first "=" of the stored line, untrimmed, or "Unknown" when the
    ''' section or item is missing, so a real value of "Unknown" cannot be told apart. Example: a
    ''' stored "Text=a=b" gives "a=b", and a stored "level= 5" gives " 5". A Nothing section name
    ''' throws inside ContainsKey and is logged to the trace file.
    ''' </summary>
    Public Function GetItem(ByRef sSection As String, ByRef sItem As String) As String
        Try

            If SectionNameDictionary.ContainsKey(sSection) Then
                Dim lSection As Short = CShort(SectionNameDictionary.Item(sSection))
                Dim sData As String = ""
                Try
                    sData = CStr(SectionCollection(lSection).Item(LCase(sItem)))

                    Return Mid(sData, InStr(sData, "=") + 1)

                Catch
                    ' Collection.Item throws for a missing key, and that is turned into "Unknown"
                    ' here.
                    Return "Unknown"
                End Try
            Else
                Return "Unknown"
            End If
        Catch ex As Exception
            xapGlobal.hsWritelogFile("draviNor", "xapMessage GetItem " & ex.Message)
            Return "Unknown"
        End Try

    End Function

    ''' <summary>
    ''' Only starts a new output buffer. sMessage is not read, and the header properties and parsed
    ''' sections keep their values.
    ''' </summary>
    Public Function Init(ByRef sMessage As String) As Short
        fs = New StringBuilder
    End Function
    Public Property MsgClass() As String
        Get
            Return sMsgClass
        End Get
        Set(ByVal Value As String)
            sMsgClass = Value
        End Set
    End Property
    Public Property msgSource() As String
        Get
            Return sMsgSource
        End Get
        Set(ByVal Value As String)
            sMsgSource = Value
        End Set
    End Property
    Public Property MsgTarget() As String
        Get
            Return sMsgTarget
        End Get
        Set(ByVal Value As String)
            sMsgTarget = Value
        End Set
    End Property
    Public Property MsgUID() As String
        Get
            Return sMsgUID
        End Get
        Set(ByVal Value As String)
            sMsgUID = Value
        End Set
    End Property

    Public ReadOnly Property MsgSection As String()
        ' Get all the sections in this message (dictionary list)
        Get
            Dim ss As String()
            ' Maybe an empty array
            Dim l As Short = 0
            ' An empty message yields a one-element array holding "" rather than a zero-length
            ' array, so callers must test for "" instead of Length 0.
            If SectionNameDictionary.Count = 0 Then
                ReDim ss(0)
                ss(0) = ""
            Else
                ReDim ss(SectionNameDictionary.Count - 1)
                ' With two type arguments this names the dictionary's generic pair, not the
                ' KeyValuePair class declared further down. Keys come out lower-cased, as FromXap
                ' stored them.
                For Each kvp As KeyValuePair(Of String, String) In SectionNameDictionary
                    ss(l) = kvp.Key
                    l += 1
                Next
            End If
            Return ss
        End Get
    End Property

    ''' <summary>
    ''' The index is the 0-based section position set by FromXap. The returned Collection holds
    ''' whole "name=value" lines and is itself indexed from 1.
    ''' </summary>
    Default Public ReadOnly Property msgCollection(ByVal index As Short) As Collection

        Get
            ' Get the section for this collection if there is one and if not
            '  return nothing
            Dim m As Collection
            Try
                ' Catch error if the index is invalid
                m = SectionCollection(index)
            Catch
                ' Reached both when no section was parsed, because the array is then Nothing, and
                ' when the index is out of range.
                m = Nothing
            End Try
            Return m
        End Get

    End Property

    ''' <summary>
    ''' Same effect as Init: a new buffer, with all other state unchanged.
    ''' </summary>
    Public Sub Reset_Renamed() 'In the event of the same object being resued
        fs = New StringBuilder
    End Sub

    ''' <summary>
    ''' Adds the brace that closes the last block opened by AddSection. fs itself is not changed, so
    ''' repeated calls return the same text until more is appended.
    ''' </summary>
    Public Function ToXap() As String
        Return fs.ToString & "}" & ControlChars.Lf
    End Function

End Class


''' <summary>
''' Plain property bag for a device report. No property checks or converts its value, so DeviceValue
''' is not held to the 0-100 range noted on its field.
''' </summary>
Class xAPReport
    Private bAccept As Boolean
    Private bReject As Boolean
    Private sIndex As String
    Private sDC As String
    Private sFunctionType As String
    Private sName As String
    Private sSource As String
    Private sLocation As String
    Private bControllable As Boolean
    Private dDetectedDate As DateTime
    Private sChannel As String
    Private sSubaddress As String
    Private iDeviceStatus As Short               ' True/False/Dim/Other
    Private iDeviceValue As Integer                  ' Dim 0-100
    Private sDeviceString As String              ' Display status
    Private sMaxLevel As String                  ' Max Brightness

    Public Property Source() As String
        Get
            Return sSource
        End Get
        Set(ByVal Value As String)
            sSource = Value
        End Set
    End Property
    Public Property Channel() As String
        Get
            Return sChannel
        End Get
        Set(ByVal Value As String)
            sChannel = Value
        End Set
    End Property
    Public Property MaxLevel() As String
        Get
            Return sMaxLevel
        End Get
        Set(ByVal Value As String)
            sMaxLevel = Value
        End Set
    End Property
    Public Property Subaddress() As String
        Get
            Return sSubaddress
        End Get
        Set(ByVal Value As String)
            sSubaddress = Value
        End Set
    End Property
    Public Property DetectedDate() As DateTime
        Get
            Return dDetectedDate
        End Get
        Set(ByVal Value As DateTime)
            dDetectedDate = Value
        End Set
    End Property
    Public Property Accept() As Boolean
        Get
            Return bAccept
        End Get
        Set(ByVal Value As Boolean)
            bAccept = Value
        End Set
    End Property
    Public Property Reject() As Boolean
        Get
            Return bReject
        End Get
        Set(ByVal Value As Boolean)
            bReject = Value
        End Set
    End Property
    Public Property Controllable() As Boolean
        Get
            Return bControllable
        End Get
        Set(ByVal Value As Boolean)
            bControllable = Value
        End Set
    End Property
    Public Property index() As String
        Get
            Return sIndex
        End Get
        Set(ByVal Value As String)
            sIndex = Value
        End Set
    End Property
    Public Property DC() As String
        Get
            Return sDC
        End Get
        Set(ByVal Value As String)
            sDC = Value
        End Set
    End Property
    Public Property Location() As String
        Get
            Return sLocation
        End Get
        Set(ByVal Value As String)
            sLocation = Value
        End Set
    End Property
    Public Property Name() As String
        Get
            Return sName
        End Get
        Set(ByVal Value As String)
            sName = Value
        End Set
    End Property
    Public Property FunctionType() As String
        Get
            Return sFunctionType
        End Get
        Set(ByVal Value As String)
            sFunctionType = Value
        End Set
    End Property
    Public Property DeviceString() As String
        Get
            Return sDeviceString
        End Get
        Set(ByVal Value As String)
            sDeviceString = Value
        End Set
    End Property
    Public Property DeviceValue() As Integer
        Get
            Return iDeviceValue
        End Get
        Set(ByVal Value As Integer)
            iDeviceValue = Value
        End Set
    End Property
    Public Property DeviceStatus() As Short
        Get
            Return iDeviceStatus
        End Get
        Set(ByVal Value As Short)
            iDeviceStatus = Value
        End Set
    End Property


End Class

Module xapGlobal

    ''' <summary>
    ''' Opening header text that AddHeader writes before the UID.
    ''' </summary>
    Public sHead1 As String
    ''' <summary>
    ''' Gates SendXap: while false, outgoing messages are queued; once true, the queue is flushed
    ''' and sends go out directly.
    ''' </summary>
    Public gXAPReady As Boolean
    Public gThisComputer As String
    Public gBroadcastAddress As String
    Public gInterfaceAddress As String
    Public gAppPath As String
    Public gHomeseerPath As String
    Public gXapUID As String

    Public gHeartbeatCount As Long
    ''' <summary>
    ''' Set by the first hsWritelogFile call so that the trace is started only once.
    ''' </summary>
    Public gTraceFileOpened As Boolean

    ''' <summary>
    ''' A one-character string holding a double-quote, for building quoted text.
    ''' </summary>
    Public Const q As String = """"

    ''' <summary>
    ''' Messages held by SendXap while gXAPReady is false, in arrival order, each as a
    ''' xapQueuedMessage.
    ''' </summary>
    Private XapSendCollection As New Collection

    'To get computer name for XAP heartbeats
    '  The XAP protocol masks the IP address
    '  Note that the computer name has to be 13 characters or less.
    '  Just truncate before loading in ini file
    Declare Function GetComputerName Lib "kernel32" Alias "GetComputerNameA" (ByVal _
       lpBuffer As String, ByRef nSize As Integer) As Integer

    ''' <summary>
    ''' Sets up paths, folders and interface settings. The two addresses fall back to the literal
    ''' "Default" when the ini file lacks them. Any failure is logged and the rest of the setup is
    ''' skipped, so later globals may stay empty.
    ''' </summary>
    Sub InitXap()

        ' Set the default UID for this (temporarily) to "FF.000E:0000"
        ' update to real value when plugin run option recieved
        Try
            ' Gets the HS path
            gHomeseerPath = My.Application.Info.DirectoryPath

            ' Collect the path/com port address for the XAP interface application

            CreateFolders(gHomeseerPath & slash & "Data" & slash & "x")
            gInterfaceAddress = hs.GetIniSetting("Interface", "InterfaceAddress", "Default", "draviNor.ini")
            gBroadcastAddress = hs.GetIniSetting("Interface", "BroadcastAddress", "Default", "draviNor.ini")

            gXapUID = PLUGIN_XAP_UID
            gThisComputer = GetThisComputerName()

        Catch ex As Exception
            hsWritelogEx("draviNor", "InitXap", ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' No length cut is applied to the DNS host name. Any exception yields the fixed name "Debian".
    ''' </summary>
    Function GetThisComputerName() As String

        Try
            Return Dns.GetHostName()
        Catch ex As Exception
            Return "Debian"
        End Try

    End Function


    ''' <summary>
    ''' Sends through gXap when gXAPReady is set, first handing over every queued message in order
    ''' and then clearing the queue; otherwise it stores the call in XapSendCollection. An empty
    ''' sUIDIn means gXapUID, resolved at queue time, so a queued message keeps the UID that was
    ''' current when it was stored.
    ''' </summary>
    Sub SendXap(ByRef sTarget As String, ByRef sClass As String, ByRef sSection As String, ByRef sData As String, Optional ByRef sSubaddress As String = "", Optional ByRef sUIDIn As String = "")
        ' Need to check to see if xap is enabled and ready
        ' Otherwise save the messages in an array until enabled
        Try

            Dim sThisUID As String
            If sUIDIn = "" Then sThisUID = gXapUID Else sThisUID = sUIDIn

            If gXAPReady Then
                ' If a queued hand-off throws, Clear and the current send are skipped, and the
                ' whole queue, including items already handed over, stays for the next call.
                If XapSendCollection.Count > 0 Then
                    Dim s As xapQueuedMessage
                    For Each s In XapSendCollection
                        gXap.SendXap(s.MsgTarget, s.MsgClass, s.MsgSection, s.MsgData, s.MsgSubAddress, s.MsgUID)
                    Next
                    s = Nothing
                    XapSendCollection.Clear()
                End If
                gXap.SendXap(sTarget, sClass, sSection, sData, sSubaddress, sThisUID)
            Else
                Dim s As New xapQueuedMessage
                With s
                    .MsgTarget = sTarget
                    .MsgClass = sClass
                    .MsgSection = sSection
                    .MsgData = sData
                    .MsgUID = sThisUID
                    .MsgSubAddress = sSubaddress
                End With
                XapSendCollection.Add(s)
            End If
        Catch ex As Exception
            hsWritelogEx("draviNor", "SendXap", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Writes one line to the trace, starting the trace on first use. The line joins sName, sName2,
    ''' an always-empty field and any pending Err text with single spaces, so hsWritelogFile("a")
    ''' writes "a" followed by three spaces. Any exception is swallowed.
    ''' </summary>
    Sub hsWritelogFile(ByRef sName As String, Optional ByRef sName2 As String = "")

        Dim sSubValue As String
        Dim sErrorTxt As String

        Try

            If Err.Number = 0 Then
                sErrorTxt = ""
            Else
                sErrorTxt = Erl() & " " & Err.Description
            End If

            If Not gTraceFileOpened Then
                gTraceFileOpened = True
                WritelogFile.EnableTrace = True
                WritelogFile.StartTrace()
            End If
            sSubValue = ""

            WritelogFile.WriteTrace(sName & " " & sName2 & " " & sSubValue & " " & sErrorTxt)

        Catch
        End Try

    End Sub


    ''' <summary>
    ''' Logs s2 with s3 appended as " Line ", the Erl() value and then s3; an empty s3 appends
    ''' nothing. When the line is routed to the trace file, s1 is dropped and the combined text
    ''' becomes the trace's first field.
    ''' </summary>
    Sub hsWritelogEx(ByVal s1 As String, ByVal s2 As String, ByVal s3 As String)

        'Forces writelog even if log limit reached
        Dim s4 As String

        If s3 <> "" Then
            'And display.
            s4 = " Line " & Erl() & " " & s3
        Else
            s4 = ""

        End If

        Try
            ' "draviNor Debug" goes to the trace file instead of the host log. A host log
            ' failure is ignored.
            If s1 = "draviNor Debug" Then
                hsWritelogFile(s2 & s4)
            Else
                hs.Writelog(s1, s2 & s4)
            End If
        Catch
            'API interface not ready to receive ....
        End Try

    End Sub

    ''' <summary>
    ''' Works like hsWritelogEx but takes its error text from the pending Err state. It has no Try,
    ''' so a failing hs.Writelog reaches the caller.
    ''' </summary>
    Sub hsWritelog(ByRef s1 As String, ByRef s2 As String)

        'Forces writelog even of log limit reached
        Dim s4 As String

        If Err.Number <> 0 Then
            'Concantinate any error number and description and clear out.
            s4 = " Line " & Erl() & " " & Err.Description
            ' Clearing stops the same error from being appended again by later log calls.
            Err.Clear()
        Else
            s4 = ""

        End If

        If s1 = "draviNor Debug" Then
            hsWritelogFile(s2 & s4)
        Else
            hs.Writelog(s1, s2 & s4)

        End If

    End Sub

    ''' <summary>
    ''' Creates every folder on the path except the last segment, which is taken as a file name.
    ''' Example, with slash as a backslash: "C:\HS\Data\x" splits after "C:" into "", "HS", "Data",
    ''' "x", so the loop makes C:\HS and C:\HS\Data but not x. For "\\srv\share\dir\file" the root
    ''' kept is "\\srv\share", and only "\\srv\share\dir" is made.
    ''' </summary>
    Sub CreateFolders(ByRef s As String)

        Dim sPath As String
        Dim sDirs() As String
        Dim i As Short

        Try
            i = InStr(s, ":")

            If i = 0 Then
                'No disk  - is it a network file.
                i = InStr(s, "\\")

                If i = 0 Then
                    'Not a good file name
                    Exit Sub
                Else
                    'Is probably a network address
                    i = InStr(i + 2, s, slash, CompareMethod.Binary)

                    If i = 0 Then Exit Sub 'Not good address

                    i = InStr(i + 1, s, slash, CompareMethod.Binary)

                    If i = 0 Then Exit Sub 'Not good address

                    ' Stepping back makes Left keep the server and share without the slash after
                    ' them, so the split then starts with that slash.
                    i = i - 1

                End If
            End If

            sPath = Left(s, i)
            sDirs = Mid(s, i + 1).Split(CChar(slash))

            ' Index 0 is the empty text before the leading slash and the last index is the file
            ' name, so both are skipped.
            For i = 1 To UBound(sDirs) - 1

                sPath = sPath & slash & sDirs(i)

                If Not System.IO.Directory.Exists(sPath) Then
                    System.IO.Directory.CreateDirectory(sPath)
                End If

            Next

        Catch ex As Exception
            hsWritelogEx("draviNor", "CreateFolders", ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Keeps all of gXapUID except its last 4 characters and puts a 4-character instance there. For
    ''' sDC "A5" the tail is the last two characters of "00" plus ToHex of the code of "A", followed
    ''' by "05"; "A123" ends in "23", because only the last two digits survive. A gXapUID shorter
    ''' than 4 characters makes Left throw to the caller.
    ''' </summary>
    Function UID(ByVal sDC As String) As String

        ' Return plugin UID
        ' DC is Device Channel 
        ' Extract os/category/version and just change the instance value  in the left 4 
        ' chars of the right most part of UID

        If sDC = "" Then
            Return Left(gXapUID, Len(gXapUID) - 4) & "FFFE"
        Else
            ' convert to hex, just in case numbers go above 99 in future
            Return Left(gXapUID, Len(gXapUID) - 4) & Right("00" & ToHex(Asc(Left(sDC, 1))), 2) & Right("00" & Mid(sDC, 2), 2)
        End If

    End Function

    ''' <summary>
    ''' Returns the text after the last ":", so "AB:0102" gives "0102". Without a colon only the
    ''' last two characters are kept, so "ABCD" gives "CD".
    ''' </summary>
    Function UIDPoint(ByVal sUID As String) As String

        Dim i As Integer

        ' Gets the end device number of UID

        i = InStrRev(sUID, ":")
        If i = 0 Then
            UIDPoint = Right(sUID, 2)
        Else
            UIDPoint = Mid(sUID, i + 1)
        End If

    End Function

End Module

''' <summary>
''' Holds the arguments of one deferred SendXap call, which are replayed unchanged once gXAPReady is
''' set.
''' </summary>
Class xapQueuedMessage

    Private sTarget As String
    Private sClass As String
    Private sSection As String
    Private sData As String
    Private sSubaddress As String
    Private sUID As String

    Public Property MsgTarget() As String
        Get
            Return sTarget
        End Get
        Set(ByVal Value As String)
            sTarget = Value
        End Set
    End Property
    Public Property MsgUID() As String
        Get
            Return sUID
        End Get
        Set(ByVal Value As String)
            sUID = Value
        End Set
    End Property
    Public Property MsgClass() As String
        Get
            Return sClass
        End Get
        Set(ByVal Value As String)
            sClass = Value
        End Set
    End Property
    Public Property MsgSection() As String
        Get
            Return sSection
        End Get
        Set(ByVal Value As String)
            sSection = Value
        End Set
    End Property
    Public Property MsgData() As String
        Get
            Return sData
        End Get
        Set(ByVal Value As String)
            sData = Value
        End Set
    End Property
    Public Property MsgSubAddress() As String
        Get
            Return sSubaddress
        End Get
        Set(value As String)
            sSubaddress = value
        End Set
    End Property
End Class

''' <summary>
''' Holds one "Xap Event Trigger": the event's trigger string is handed to CheckTrigger when no
''' message has come from Source for Timeout minutes since LastReceivedDate.
''' </summary>
Class MessageTriggerEvent
    Private dTimeout As Double
    Private sSource As String
    Private sTriggerEvent As String
    Private bEventRaised As Boolean
    Private dLastReceivedDate As DateTime

    Public Property Timeout() As Double
        Get
            Return dTimeout
        End Get
        Set(ByVal Value As Double)
            dTimeout = Value
        End Set
    End Property
    Public Property Source() As String
        Get
            Return sSource
        End Get
        Set(ByVal Value As String)
            sSource = Value
        End Set
    End Property
    Public Property TriggerEvent() As String
        Get
            Return sTriggerEvent
        End Get
        Set(ByVal Value As String)
            sTriggerEvent = Value
        End Set
    End Property
    Public Property EventRaised() As Boolean
        Get
            Return bEventRaised
        End Get
        Set(ByVal Value As Boolean)
            bEventRaised = Value
        End Set
    End Property
    Public Property LastReceivedDate() As DateTime
        Get
            Return dLastReceivedDate
        End Get
        Set(ByVal Value As DateTime)
            dLastReceivedDate = Value
        End Set
    End Property
End Class

''' <summary>
''' One posted name and value of a Request.
''' </summary>
Class KeyValuePair
    Private sKey As String
    Private sValue As String

    Public Property Key() As String
        Get
            Return sKey
        End Get
        Set(ByVal Value As String)
            sKey = Value
        End Set
    End Property
    Public Property Value() As String
        Get
            Return sValue
        End Get
        Set(ByVal Value As String)
            sValue = Value
        End Set
    End Property
End Class
