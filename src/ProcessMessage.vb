Option Strict Off
Option Explicit On

Partial Public Class ProcessMessage
    ''' <summary>
    ''' Holds a message string; nothing in the code shown here reads or writes it.
    ''' </summary>
    Private sMessage As String
    Private bManagingReceiveCollection As Boolean = False
    ''' <summary>
    ''' SectionName and SectionDictionary are parallel arrays indexed by section number: entry n
    ''' holds the lowercased block name and the key/value pairs of the n-th body block of a header
    ''' message.
    ''' </summary>
    Private SectionName() As String
    ''' <summary>
    ''' Upper bound of SectionName once parsing ends. The loops in ActOnOthers and ActOnSETIO walk
    ''' sections 0 through this value.
    ''' </summary>
    Private iSectionUbound As Integer
    Private sXapSourceLC As String
    Private sHeaderKeyword As String
    Private lVersion As Integer
    Private lHopCount As Integer
    Private sUniqueIdentifier As String
    Private sSourceCase As String
    Private sNode As String
    Private sInterval As String
    Private sPort As String
    Private sPID As String

    Private SectionDictionary() As Dictionary(Of String, String)

    Private XapSendCollection As New Collection

    Private Const MESSAGE_INFO As Boolean = False
    Private Const MESSAGE_EVENT As Boolean = True

    Private bBusyWithReceivedMessage As Boolean
    ''' <summary>
    ''' Return codes of MessageProcess that choose the branch taken in the constructor. MESSAGE_NONE
    ''' covers unrecognised text, a missing source and parse errors.
    ''' </summary>
    Private Const MESSAGE_NONE As Short = 0
    Private Const MESSAGE_HEAD As Short = 1
    Private Const MESSAGE_HBEAT As Short = 2

    ''' <summary>
    ''' Parses the message and dispatches it, but only while gDisconnect is False. A header message
    ''' not from this node first goes to ActOnMessageForTrigger. It is then offered to the ActOn
    ''' handlers in a fixed order only if it is untargeted or addressed to this node. Any exception
    ''' is logged and not rethrown, so a bad packet never escapes the constructor.
    ''' </summary>
    Public Sub New(ByVal sMessage As String)
        Try

            If (gDisconnect = False) Then
                ' Lowercased because MessageProcess stores sSource in lowercase, so the prefix
                ' test below is case-insensitive.
                sXapSourceLC = LCase(gXap.XapSource)
                Select Case Me.MessageProcess(sMessage)
                    Case MESSAGE_HEAD
                        ' Drops this node's own messages by prefix, so sub-addresses are caught
                        ' too. For example, with XapSource "vendor.app.host", sources
                        ' "vendor.app.host" and "vendor.app.host:lamp" both match the first 15
                        ' characters and are ignored.
                        If Left(Me.sSource, Len(sXapSourceLC)) = sXapSourceLC Then Exit Sub
                        ActOnMessageForTrigger()
                        ' An empty target counts as addressed to every node.
                        If (sTarget = "") Or CompareAddress(gXap.XapSource, sTarget) Then
                            ' Order matters: the first handler that returns True claims the
                            ' message, fires ActOnEventTrigger and ends processing, so later
                            ' handlers never see it.
                            If ActOnX10() Then ActOnEventTrigger() : Exit Sub
                            If ActOnBSC() Then ActOnEventTrigger() : Exit Sub
                            If ActOnPCStatus() Then ActOnEventTrigger() : Exit Sub
                            If ActOnSETIO() Then ActOnEventTrigger() : Exit Sub
                            If ActOnRole() Then ActOnEventTrigger() : Exit Sub
                            If ActOnTime() Then ActOnEventTrigger() : Exit Sub
                            If ActOnWDT() Then ActOnEventTrigger() : Exit Sub
                            If ActOnIR() Then ActOnEventTrigger() : Exit Sub
                            If ActOnDevice() Then ActOnEventTrigger() : Exit Sub
                            If ActOnHomeseerCommand() Then ActOnEventTrigger() : Exit Sub

                            If ActOnVoice() Then ActOnEventTrigger() : Exit Sub
                            If ActOnWritelog() Then ActOnEventTrigger() : Exit Sub

                            ' This code can be used to add raw devices and activate triggers
                            ActOnOthers()
                            ' Reached only when no handler claimed the message. ActOnOthers'
                            ' result is ignored, and ActOnEventTrigger runs whether or not any raw
                            ' value matched.
                            ActOnEventTrigger()
                        End If

                    ' For a heartbeat, ActOnMessageForTrigger runs for every source, including
                    ' this node's own. Its own heartbeat then goes to gXap.HeartbeatReceived, and
                    ' any other source's heartbeat goes to ActOnHeartbeat.
                    Case MESSAGE_HBEAT
                        ActOnMessageForTrigger()
                        If LCase(Left(Me.sSource, Len(sXapSourceLC))) = sXapSourceLC Then
                            gXap.HeartbeatReceived()
                        Else
                            If ActOnHeartbeat() Then ActOnEventTrigger() : Exit Sub
                        End If

                    Case Else
                End Select
            End If
        Catch ex As Exception
            hsWritelogEx("draviNor", "ProcessMessage New", ex.Message)
        End Try
    End Sub

    '************************************************************************************
    ' Populates UDTs and collection from xAP text packet
    '
    '
    '************************************************************************************
    Private Function MessageProcess(ByVal sRawMessage As String) As Short
        Dim iSection As Integer
        Dim iFirst As Integer
        Dim iPosn As Integer
        Dim iColon As Integer

        Try

            ' Selects on the first 8 characters in lowercase, so "xap-hbeat" arrives as
            ' "xap-hbea". Any other text matches no case and returns the Short default of 0, which
            ' is MESSAGE_NONE.
            Select Case LCase(Left(sRawMessage, 8))
                Case "xap-head"
                    ' Starts with one empty placeholder section. If the body has no blocks,
                    ' SectionName(0) stays "", which ActOnOthers uses to skip the message.
                    ReDim SectionDictionary(0)
                    SectionDictionary(0) = New Dictionary(Of String, String)(StringComparer.CurrentCultureIgnoreCase)
                    ReDim SectionName(0)
                    SectionName(0) = ""

                    sClass = ""
                    sSource = ""
                    sSourceCase = ""
                    sTarget = ""
                    sUniqueIdentifier = ""

                    Dim sMessageLeft As String = sRawMessage

                    iFirst = InStr(1, sMessageLeft, "{")

                    ' The header keyword is the text before the first "{", minus one trailing
                    ' linefeed.
                    sHeaderKeyword = Mid(sMessageLeft, 1, iFirst - 1)

                    If Mid(sHeaderKeyword, Len(sHeaderKeyword), 1) = vbLf Then
                        sHeaderKeyword = Mid(sHeaderKeyword, 1, Len(sHeaderKeyword) - 1)
                    End If

                    ' Skips the "{" and the linefeed after it, so the text now starts at the first
                    ' header line.
                    sMessageLeft = Mid(sMessageLeft, iFirst + 2, Len(sMessageLeft))

                    iFirst = InStr(1, sMessageLeft, vbLf)

                    ' Header lines are read by position, not by key, in the order v, hop, uid,
                    ' class, source. Each value starts after a fixed prefix length: "v=" gives 3,
                    ' "hop=" gives 5, "uid=" 5, "class=" 7, "source=" 8. For example, "v=12"
                    ' followed by a linefeed gives iFirst=5 and Mid(…,3,2)="12". Lines in another
                    ' order yield wrong values or make CInt throw, which the outer Catch turns
                    ' into MESSAGE_NONE.
                    lVersion = CInt(Mid(sMessageLeft, 3, iFirst - 3))

                    sMessageLeft = Mid(sMessageLeft, iFirst + 1, Len(sMessageLeft))

                    iFirst = InStr(1, sMessageLeft, vbLf)

                    lHopCount = CInt(Mid(sMessageLeft, 5, iFirst - 5))

                    sMessageLeft = Mid(sMessageLeft, iFirst + 1, Len(sMessageLeft))

                    iFirst = InStr(1, sMessageLeft, vbLf)

                    sUniqueIdentifier = UCase(Mid(sMessageLeft, 5, iFirst - 5))

                    sMessageLeft = Mid(sMessageLeft, iFirst + 1, Len(sMessageLeft))

                    iFirst = InStr(1, sMessageLeft, vbLf)

                    sClass = LCase(Mid(sMessageLeft, 7, iFirst - 7))

                    sMessageLeft = Mid(sMessageLeft, iFirst + 1, Len(sMessageLeft))

                    iFirst = InStr(1, sMessageLeft, vbLf)

                    sSourceCase = Mid(sMessageLeft, 8, iFirst - 8)

                    ' A header without a source value is not processed further.
                    If sSourceCase = "" Then MessageProcess = MESSAGE_NONE : GoTo ExitThisFunction

                    sSource = LCase(sSourceCase)
                    ' If we are working with a device, it may be Manufacturer:Device
                    ' Only the first part is used for the Node field
                    iColon = InStr(sSource, ":")
                    ' Node is the part before the first colon. For example, "vendor.app.host:lamp"
                    ' gives "vendor.app.host".
                    If Not iColon = 0 Then
                        sNode = Left(sSource, iColon - 1)
                    Else
                        sNode = sSource
                    End If

                    sMessageLeft = Mid(sMessageLeft, iFirst + 1, Len(sMessageLeft))

                    iFirst = InStr(1, sMessageLeft, "}")

                    ' iFirst=1 means the header closed right after the source line, so there is no
                    ' target. Otherwise the length iFirst-9 drops "target=" and the linefeed
                    ' before "}". For example, "target=a.b.c", a linefeed and then "}" gives
                    ' iFirst=14 and Mid(…,8,5)="a.b.c".
                    If iFirst <> 1 Then
                        If LCase(Left(sMessageLeft, 6)) = "target" Then
                            sTarget = LCase(Mid(sMessageLeft, 8, iFirst - 9))
                        End If
                    End If

                    sMessageLeft = Mid(sMessageLeft, iFirst + 1)

                    iSection = 0
                    iFirst = 1
                    ' Each pass stores one "name{...}" block. The name is the text before "{" with
                    ' linefeeds removed, trimmed and lowercased, and the body between the braces
                    ' goes to BuildSection. The loop ends when no "{" remains or no "}" follows
                    ' it. iSection also advances on that final pass, but the arrays only grow when
                    ' a block is stored. The first stored block replaces the empty placeholder at
                    ' index 0.
                    Do While iFirst <> 0
                        iFirst = InStr(1, sMessageLeft, "{")
                        If iFirst > 0 Then
                            iPosn = InStr(iFirst, sMessageLeft, "}")
                            If iPosn > 0 Then
                                ReDim Preserve SectionDictionary(iSection)
                                SectionDictionary(iSection) = New Dictionary(Of String, String)(StringComparer.CurrentCultureIgnoreCase)
                                ReDim Preserve SectionName(iSection)
                                SectionName(iSection) = LCase(Trim(Replace(Left(sMessageLeft, iFirst - 1), vbLf, "")))

                                BuildSection(iSection, Mid(sMessageLeft, iFirst + 1, iPosn - iFirst - 1))
                                sMessageLeft = Mid(sMessageLeft, iPosn + 1)
                            Else
                                iFirst = 0
                            End If
                        End If
                        iSection = iSection + 1
                    Loop

                    ' With no blocks found, this stays 0 and points at the empty placeholder
                    ' section.
                    iSectionUbound = UBound(SectionName)
                    MessageProcess = MESSAGE_HEAD
                    GoTo ExitThisFunction

                ' Heartbeat fields are found anywhere in the text with a case-insensitive search,
                ' and each value runs to the next linefeed. Only source= is required. uid,
                ' interval and class stay empty when absent. Unlike the header path, the uid is
                ' not uppercased and the node is the whole source with no colon split. If source=
                ' has no linefeed after it, the source stays empty but MESSAGE_HBEAT is still
                ' returned.
                Case "xap-hbea"
                    Try
                        sClass = ""
                        sSource = ""
                        sSourceCase = ""
                        sInterval = ""
                        sPort = ""
                        sPID = ""

                        iFirst = InStr(1, sRawMessage, "source=", CompareMethod.Text)
                        If iFirst = 0 Then
                            MessageProcess = MESSAGE_NONE
                            GoTo ExitThisFunction
                        Else
                            iFirst = iFirst + 7
                            iPosn = InStr(iFirst, sRawMessage, vbLf)
                            If iPosn > 0 Then
                                sSourceCase = Mid(sRawMessage, iFirst, iPosn - iFirst)
                            End If
                            sSource = LCase(sSourceCase)
                            sNode = sSource
                        End If

                        iFirst = InStr(1, sRawMessage, "uid=", CompareMethod.Text)
                        If iFirst > 0 Then
                            iFirst = iFirst + 4
                            iPosn = InStr(iFirst, sRawMessage, vbLf)
                            If iPosn > 0 Then
                                sUniqueIdentifier = Mid(sRawMessage, iFirst, iPosn - iFirst)
                            End If
                        End If

                        iFirst = InStr(1, sRawMessage, "interval=", CompareMethod.Text)
                        If iFirst > 0 Then
                            iFirst = iFirst + 9
                            iPosn = InStr(iFirst, sRawMessage, vbLf)
                            If iPosn > 0 Then
                                sInterval = Mid(sRawMessage, iFirst, iPosn - iFirst)
                            End If
                        End If

                        iFirst = InStr(1, sRawMessage, "class=", CompareMethod.Text)
                        If iFirst > 0 Then
                            iFirst = iFirst + 6
                            iPosn = InStr(iFirst, sRawMessage, vbLf)
                            If iPosn > 0 Then
                                sClass = Mid(sRawMessage, iFirst, iPosn - iFirst)
                            End If
                        End If
                        MessageProcess = MESSAGE_HBEAT
                        GoTo ExitThisFunction
                    Catch ex As Exception
                        ' Heartbeat parse failures are logged only when gDebugLog is set, and
                        ' yield MESSAGE_NONE.
                        If gDebugLog Then hsWritelogEx("draviNor", "ProcessMessage  " & sRawMessage, ex.Message)
                        MessageProcess = MESSAGE_NONE
                        GoTo ExitThisFunction
                    End Try
            End Select

        Catch e As Exception
            hsWritelogEx("draviNor", "ProcessMessage  " & sRawMessage, e.Message)
            MessageProcess = MESSAGE_NONE
        End Try
ExitThisFunction:
        Exit Function

    End Function

    ''' <summary>
    ''' Fills SectionDictionary(iSection) from a block body. Each linefeed-separated line that
    ''' contains "=" becomes a pair. The key is the trimmed text before the first "=", and the value
    ''' is everything after it, untrimmed. For example, "Level = 50" gives key "Level" and value "
    ''' 50". Keys compare case-insensitively, so on a duplicate the first occurrence wins. Lines
    ''' without "=" and lines with an empty key are skipped.
    ''' </summary>
    Private Sub BuildSection(ByVal iSection As Integer, ByVal sSection As String)

        Dim RefLine() As String
        Dim iRefLine As Integer
        Dim Key As String
        Dim TempPosn As Integer

        Try
            RefLine = sSection.Split(vbLf)

            For iRefLine = 0 To UBound(RefLine)
                TempPosn = InStr(RefLine(iRefLine), "=")
                If TempPosn > 0 Then

                    Key = Trim(Left(RefLine(iRefLine), TempPosn - 1))

                    If Not SectionDictionary(iSection).ContainsKey(Key) Then
                        ' Allow for a linefeed at the end
                        If Key <> "" Then
                            SectionDictionary(iSection).Add(Key, Mid(RefLine(iRefLine), TempPosn + 1))
                        End If

                    End If
                End If
            Next

        Catch e As Exception
            hsWritelogEx("draviNor", "BuildSection " & iSection & "  " & Replace(sSection, vbLf, "|"), e.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Fallback for messages that no specific handler claimed. Each pair becomes a key of the form
    ''' source:class:section:key, using the original-case source. For example,
    ''' "Vendor.App.Host:xapbsc.event:output.state.1:level". A known key whose entry accepts data
    ''' gets the value through SetRawData. An unknown key is registered with AddRaw unless
    ''' gDisableNewDevices is set. Returns True as soon as any pair has been seen.
    ''' </summary>
    Private Function ActOnOthers() As Boolean
        ActOnOthers = False
        Dim Section As Integer
        Dim Key As String
        Dim valueKey As System.Collections.Generic.KeyValuePair(Of String, String)
        Try
            ' Skips messages whose first section name is empty, which covers the no-block
            ' placeholder.
            If Not SectionName(0) = "" Then
                For Section = 0 To iSectionUbound
                    For Each valueKey In SectionDictionary(Section)

                        Key = sSourceCase & ":" & sClass & ":" & SectionName(Section) & ":" & valueKey.Key

                        If xAPRawDictionary.ContainsKey(Key) Then

                            With xAPRawDictionary(Key)
                                If .Accept Then SetRawData(valueKey.Value, .DC)
                            End With
                        Else
                            If Not gDisableNewDevices Then
                                AddRaw(Key, sUniqueIdentifier, False)
                            End If

                        End If
                        ActOnOthers = True
                    Next
                Next
            End If
        Catch ex As Exception
            hsWritelogEx("draviNor", "ActOnOthers Section=" & Section & ", UboundSection=" & UBound(SectionDictionary) & ", SectionName=" & SectionName(Section) & ", Source=" & sSourceCase & ", Class=" & sClass, ex.Message)
        End Try
    End Function

    ' Add a state to the HA device
    Private Function ActOnSETIO() As Boolean
        ActOnSETIO = False
        Dim Section As Integer
        Try

            If LCase(sClass) = "homeseer.io" Then
                ActOnSETIO = True

                If Not gSetIORx Then Exit Function

                For Section = 0 To iSectionUbound
                    If SectionName(Section) = "x10.receive" Then
                        Dim Device As String = SectionDictionary(Section)("device")

                        ' The device field holds house and unit together. For "A12", the house is
                        ' "A" and the rest is "12". Because "12" starts with a digit, the house is
                        ' put back to give "A12". A non-numeric remainder is used without the
                        ' house letter.
                        Dim House As String = Left(Device, 1)
                        Dim DeviceNr As String = Mid(Device, 2)

                        If IsNumeric(Left(DeviceNr, 1)) Then
                            DeviceNr = House & DeviceNr
                        End If
                        If xapDeviceExists(DeviceNr) Then
                            Dim sCommand As String = SectionDictionary(Section)("command")
                            Dim sValue As String = SectionDictionary(Section)("value")
                            Dim sData1 As String = SectionDictionary(Section)("data1")

                            gCallback.X10Event(DeviceNr, House, CShort(Val(sCommand)), sValue, sData1)
                        End If

                    ElseIf SectionName(Section) = "x10.transmit" Then
                        Dim House As String = SectionDictionary(Section)("house")
                        Dim Device As String = SectionDictionary(Section)("device")

                        ' Here house and device arrive separately. A device starting with a digit
                        ' is prefixed with the house, so house "B" and device "3" give "B3".
                        If IsNumeric(Left(Device, 1)) Then
                            Device = House & Device
                        End If
                        If xapDeviceExists(Device) Then

                            Dim sCommand As String = SectionDictionary(Section)("command")
                            Dim sValue As String = SectionDictionary(Section)("value")
                            Dim sData1 As String = SectionDictionary(Section)("data1")

                            ' Call to the X10 PassThrough Plug-in to turn it on and set the state
                            If gX10PassthroughObject IsNot Nothing Then
                                ' Device names longer than 2 characters, such as "B12", reach the
                                ' passthrough with no device object. Shorter ones look up the
                                ' device object first.
                                If Len(Device) > 2 Then
                                    gX10PassthroughObject.exec(Nothing, House, Device, Val(sCommand), Val(sValue), Val(sData1), 0)
                                Else
                                    gX10PassthroughObject.exec(hsCommon.hsGetDevice(hsDeviceExists(Device)), House, Device, CShort(Val(sCommand)), CShort(Val(sValue)), CShort(Val(sData1)), 0)
                                End If
                            End If

                            hs.SetDeviceStatus(Device, Val(sCommand))

                            ' Dim and bright commands also report the new level through
                            ' ValueChangeEvent, after the status has been set.
                            If Val(sCommand) = UBRIGHT Or Val(sCommand) = UDIM Then
                                gCallback.ValueChangeEvent(Device, CInt(Val(sValue)))
                            End If

                        End If

                    ElseIf SectionName(Section) = "value.receive" Then
                        Dim Device As String = SectionDictionary(Section)("device")
                        If xapDeviceExists(Device) Then

                            Dim sValue As String = SectionDictionary(Section)("value")

                            gCallback.ValueChangeEvent(Device, CInt(Val(sValue)))

                        End If

                    ElseIf SectionName(Section) = "setio.transmit" Then
                        Dim Device As String = SectionDictionary(Section)("device")
                        If xapDeviceExists(Device) Then

                            Dim sCommand As String = SectionDictionary(Section)("command")
                            Dim sValue As String = SectionDictionary(Section)("value")

                            ' A UIO command reports the value as a level change. Any other command
                            ' sets the device status to the command code.
                            If Val(sCommand) = UIO Then
                                gCallback.ValueChangeEvent(Device, CInt(Val(sValue)))
                            Else
                                hs.SetDeviceStatus(Device, CShort(Val(sCommand)))
                            End If

                            ' Stops at the first setio.transmit section whose device exists, so
                            ' sections after it in the same message are not processed.
                            Exit Function

                        End If
                    End If

                Next

            End If
        Catch ex As Exception
            hsWritelogEx("draviNor", "ActOnSETIO", ex.Message)
        End Try
    End Function


End Class
