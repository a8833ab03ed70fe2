Option Strict Off
Option Explicit On

Partial Public Class ProcessMessage


#Region "xAP Message Actions"

    ''' <summary>
    ''' Returns True for the classes xap.voice and tts.speak, even when no action follows.
    ''' voice.event sections go through the listen-mode and wake logic, then run either a device
    ''' on/off command (id 50000) or a HomeSeer event by number. Speak sections are voiced locally
    ''' when gSpeakHS is on.
    ''' </summary>
    Private Function ActOnVoice() As Boolean

        Try

            Dim bMatch As Boolean
            Dim iPos As Integer
            Dim sLocation As String
            Dim sCommand As String
            Dim dev As Object
            Dim eventID As Integer
            Dim listenMode As Short
            Dim abortThisEvent As Boolean
            Dim i As Integer

            ActOnVoice = False

            If sClass = "xap.voice" Then

                ActOnVoice = True

                ' Exit Try leaves ActOnVoice True, so the message is still claimed while
                ' recognition is switched off.
                If gVR = False Then
                    Exit Try
                End If

                For i = 0 To UBound(SectionName)
                    If SectionName(i) = "voice.event" And gXapSpeak = True Then

                        If SectionDictionary(i).ContainsKey("id") Then
                            ' Val reads the leading number of the id, so an id with no leading
                            ' number becomes 0.
                            eventID = CInt(Val(SectionDictionary(i).Item("id")))

                            listenMode = CShort(hs.ListenMode())
                            ' When abortThisEvent is True, the command below is carried out. When
                            ' it stays False, nothing is run.
                            abortThisEvent = False
                            ' Commands are acted on only when listen mode is above 1.
                            If listenMode > 1 Then
                                If gAlwaysListenForCommands = True Then
                                    abortThisEvent = True
                                Else
                                    ' Without always-listen there is a two-step flow. Id -99 is
                                    ' the wake phrase, -98 cancels, and any other id runs only
                                    ' while a command is awaited.
                                    If gVRWaitingForCommand = True Then
                                        If eventID = -99 Then
                                            'do nothing - repeat the command - since VR already knows it's waiting for a command (we were able to wake it up)
                                        ElseIf eventID = -98 Then
                                            ' Cancelling clears the waiting state and, if
                                            ' gIgnore_String is set, speaks it back to the sender.
                                            gVRWaitingForCommand = False

                                            If gIgnore_String <> "" Then
                                                ' Message bodies pair each name and value with
                                                ' Chr(1). Several pairs are joined with vbNullChar,
                                                ' as in the event reports below.
                                                xapGlobal.SendXap(sSourceCase, "xAP.Voice", "Voice.speak", "Say" & Chr(1) & gIgnore_String, "", "")
                                            End If
                                        Else
                                            abortThisEvent = True
                                        End If
                                    Else
                                        ' When not yet waiting, the wake phrase sets the waiting
                                        ' state, starts the VR timer and speaks the
                                        ' acknowledgement if one is set. Other ids are ignored.
                                        If eventID = -99 Then
                                            gVRWaitingForCommand = True
                                            gXap.StartVRTimer()

                                            If gVR_Ack_String <> "" Then
                                                xapGlobal.SendXap(sSourceCase, "xAP.Voice", "Voice.speak", "Say" & Chr(1) & gVR_Ack_String, "", "")
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                            If abortThisEvent = True Then
                                ' Running a command clears the waiting state, so each wake phrase
                                ' admits one command.
                                gVRWaitingForCommand = False

                                ' Id 50000 parses the result text as first word = location, last
                                ' word = command, and the words between = device name. For
                                ' example, "Kitchen ceiling light on" gives location "kitchen",
                                ' command "on" and name "ceiling light".
                                If eventID = 50000 Then 'handle device control commands

                                    Dim voiceString As String
                                    Dim deviceEnumerator As Object

                                    voiceString = Trim(SectionDictionary(i).Item("result"))
                                    iPos = InStr(voiceString, " ")
                                    If iPos > 0 Then
                                        sLocation = LCase(Left(voiceString, iPos - 1))
                                        voiceString = Mid(voiceString, iPos + 1)
                                        iPos = InStrRev(voiceString, " ")
                                        If iPos > 0 Then
                                            sCommand = Trim(LCase(Mid(voiceString, iPos + 1)))
                                            voiceString = LCase(Left(voiceString, iPos - 1))

                                            Dim devices As New Collection
                                            deviceEnumerator = hs.GetDeviceEnumerator
                                            If IsReference(deviceEnumerator) Then

                                                Dim flgOK As Boolean = True
                                                ' A pass that sees CountChanged sets flgOK, which
                                                ' runs the outer loop again. A pass without a change
                                                ' ends it.
                                                While (flgOK)
                                                    flgOK = False
                                                    While Not deviceEnumerator.Finished

                                                        If deviceEnumerator.CountChanged Then flgOK = True

                                                        dev = deviceEnumerator.GetNext
                                                        If Not dev Is Nothing Then
                                                            devices.Add(dev)
                                                        End If
                                                    End While
                                                End While
                                            End If

                                            deviceEnumerator = Nothing
                                            bMatch = False
                                            For Each dev In devices
                                                ' Location and name are compared in lower case, and
                                                ' the first device that matches ends the search.
                                                If LCase(dev.Location) = sLocation And LCase(dev.Name) = voiceString Then 'match
                                                    ' Only "on" and "off" are sent. They go to
                                                    ' ExecX10ByName with the location and name joined by
                                                    ' a space. The last-command globals keep the
                                                    ' original result text.
                                                    If sCommand = "on" Or sCommand = "off" Then
                                                        hs.ExecX10ByName(sLocation & " " & voiceString, sCommand)
                                                        gLastVoiceCommand = SectionDictionary(i).Item("result")
                                                        gLastVoiceEvent = SectionDictionary(i).Item("event")
                                                        gLastCommandSelected = sLocation & " " & voiceString
                                                        If gSpeakCommands = True Then
                                                            xapGlobal.SendXap(sSourceCase, "xap.Voice", "Voice.speak", "Say" & Chr(1) & gLastVoiceCommand, "", "")
                                                        End If
                                                    Else
                                                        xapGlobal.hsWritelog("draviNor", "Device Change Voice Command " & SectionDictionary(i).Item("result") & " does not contain ON or OFF, but is " & sCommand)
                                                    End If
                                                    bMatch = True
                                                    Exit For
                                                End If
                                            Next
                                            dev = Nothing
                                            devices = Nothing

                                            If bMatch = False Then
                                                xapGlobal.hsWritelog("draviNor", "Device Change Voice Command " & SectionDictionary(i).Item("result") & " does not contain a recognized device location and name")
                                            End If


                                        Else
                                            ' Reached when the text has a location and one more
                                            ' word but no separate command word.
                                            xapGlobal.hsWritelog("draviNor", "Device Change Voice Command " & SectionDictionary(i).Item("result") & " does not contain a recognized device location, name and ON/OFF")
                                        End If
                                    Else
                                        ' Reached when the trimmed result has no space, so it is a
                                        ' single word.
                                        xapGlobal.hsWritelog("draviNor", "Device Change Voice Command " & SectionDictionary(i).Item("result") & " does not contain a recognized device location, name and ON/OFF")
                                    End If
                                Else 'handle macros and events

                                    Dim oEvent As Object

                                    ' Any other id is taken as a HomeSeer event number. An id
                                    ' outside the Short range throws into the catch. The TypeName
                                    ' check ignores lookups that return no EventClass.
                                    oEvent = hs.GetEvent(CShort(eventID))
                                    If TypeName(oEvent) = "EventClass" Then
                                        gLastVoiceCommand = SectionDictionary(i).Item("result")
                                        gLastVoiceEvent = SectionDictionary(i).Item("event")
                                        gLastCommandSelected = oEvent.Name

                                        hs.TriggerEvent(oEvent.Name)
                                        If gSpeakCommands = True Then
                                            xapGlobal.SendXap(sSourceCase, "xap.Voice", "Voice.speak", "Say" & Chr(1) & gLastVoiceCommand, "", "")
                                        End If
                                    End If
                                    oEvent = Nothing
                                End If
                            End If
                        End If
                    Else
                        If sClass = "xap.voice" Then
                            ActOnVoice = True

                            ' Sections that are not voice.event, or voice.event while gXapSpeak is
                            ' off, are spoken locally only if they are voice.speak with a "say"
                            ' value and gSpeakHS is on.
                            If gSpeakHS = True Then

                                If SectionName(i) = "voice.speak" Then

                                    If SectionDictionary(i).ContainsKey("say") Then
                                        hs.Speak(SectionDictionary(i).Item("say"), False)
                                    End If
                                End If
                            End If
                        End If
                    End If
                Next

            Else
                ' Every tts.speak section with a "say" value is spoken locally while gSpeakHS is
                ' on.
                If sClass = "tts.speak" Then
                    ActOnVoice = True

                    If gSpeakHS = True Then

                        For i = 0 To UBound(SectionName)
                            If SectionName(i) = "tts.speak" Then

                                If SectionDictionary(i).ContainsKey("say") Then
                                    hs.Speak(SectionDictionary(i).Item("say"), False)
                                End If
                            End If
                        Next
                    End If

                End If
            End If

        Catch ex As Exception
            xapGlobal.hsWritelogEx("draviNor", "ActOnVoice", ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Returns True for wdt.echo. Each echo.query section with a non-empty query is answered to the
    ''' sender with an Echo.Response carrying the same text.
    ''' </summary>
    Private Function ActOnWDT() As Boolean

        ActOnWDT = False

        If sClass = "wdt.echo" Then

            ActOnWDT = True

            For i = 0 To UBound(SectionDictionary)
                Dim ResponseString As String

                If SectionName(i) = "echo.query" Then

                    If SectionDictionary(i).ContainsKey("query") Then
                        ResponseString = SectionDictionary(i).Item("query")
                        If Not ResponseString = "" Then
                            xapGlobal.SendXap(sSourceCase, "WDT.Echo", "Echo.Response", "Response" & Chr(1) & ResponseString, "", "")
                        End If
                    End If
                End If
            Next
        End If
    End Function

    ''' <summary>
    ''' A time.today message records its arrival time and clears gBackupTimeActive. A time.query is
    ''' answered by TimeReport only while that flag is set. Both classes return True.
    ''' </summary>
    Private Function ActOnTime() As Boolean

        ActOnTime = False

        If sClass = "time.today" Then

            ActOnTime = True

            gLastTimeReceived = Now

            gBackupTimeActive = False

        ElseIf sClass = "time.query" Then
            ActOnTime = True

            If gBackupTimeActive = True Then
                TimeReport()
            End If
        End If
    End Function


    ''' <summary>
    ''' For homeseer.role, a role.query asking for exactly "any" or "master" is answered with a
    ''' broadcast (empty target) claiming Master, along with the application path. Exit For limits
    ''' this to one reply per message.
    ''' </summary>
    Private Function ActOnRole() As Boolean

        ActOnRole = False

        If sClass = "homeseer.role" Then

            ActOnRole = True

            For i = 0 To UBound(SectionDictionary)
                Dim sRoleName As String

                If SectionName(i) = "role.query" Then
                    If SectionDictionary(i).ContainsKey("role") Then
                        sRoleName = SectionDictionary(i).Item("role")

                        If sRoleName = "any" Or sRoleName = "master" Then
                            xapGlobal.SendXap("", "Homeseer.Role", "Role.Notification", "Role" & Chr(1) & "Master" & vbNullChar & "Path" & Chr(1) & xapGlobal.gAppPath, "", "")
                            Exit For
                        End If
                    End If
                End If
            Next

        End If
    End Function


    ''' <summary>
    ''' For each event.trigger section, looks up the named HomeSeer event. Only when its pi_trigger
    ''' contains "Xap Event Trigger", in any letter case, is that trigger string passed to
    ''' CheckTrigger. Returns True for homeseer.event whatever the lookup finds.
    ''' </summary>
    Private Function ActOnEventTrigger() As Boolean
        Dim EventName As String
        Dim objEvent As Object

        ActOnEventTrigger = False

        If sClass = "homeseer.event" Then

            ActOnEventTrigger = True

            For i = 0 To UBound(SectionDictionary)
                If SectionName(i) = "event.trigger" Then
                    If SectionDictionary(i).ContainsKey("event") Then
                        EventName = SectionDictionary(i).Item("event")

                        objEvent = hs.GetEventEx(EventName)

                        If TypeName(objEvent) = "EventClass" Then
                            If InStr(1, objEvent.pi_trigger, "Xap Event Trigger", vbTextCompare) > 0 Then
                                gCallback.CheckTrigger(objEvent.pi_trigger)
                            End If
                        End If
                        objEvent = Nothing

                    End If
                End If
            Next

        End If

    End Function

#End Region 'XAP Message Actions


#Region "Event Reporting"

    ''' <summary>
    ''' Each reporter below broadcasts, with an empty target, a Homeseer.Event message whose section
    ''' is named after the event type.
    ''' </summary>
    Private Sub ActOnStatusEvent(ByVal sDevice As String, ByVal sStatus As String)
        xapGlobal.SendXap("", "Homeseer.Event", "Event.Status", "Device" & Chr(1) & sDevice & vbNullChar & "Value" & Chr(1) & sStatus, "", "")
    End Sub

    Private Sub ActOnValueEvent(ByVal sDevice As String, ByVal sStatus As String)
        xapGlobal.SendXap("", "Homeseer.Event", "Event.Value", "Device" & Chr(1) & sDevice & vbNullChar & "Value" & Chr(1) & sStatus, "", "")
    End Sub

    ''' <summary>
    ''' Log reports are skipped while gDontSendWritelog is set. Line breaks are escaped so the data
    ''' stays on one line. LF is replaced before CR, so "a" CR LF "b" becomes
    ''' "a&lt;cr&gt;&lt;lf&gt;b".
    ''' </summary>
    Private Sub ActOnLogEvent(ByVal sCol1 As String, ByVal sCol2 As String, ByVal sCol3 As String)
        If gDontSendWritelog = True Then
            Exit Sub
        End If
        xapGlobal.SendXap("", "Homeseer.Event", "Event.Log", "Time" & Chr(1) & sCol1 & vbNullChar & "Type" & Chr(1) & sCol2 & vbNullChar & "Data" & Chr(1) & Replace(Replace(sCol3, vbLf, "<lf>"), vbCr, "<cr>"), "", "")
    End Sub

    ''' <summary>
    ''' The Device field is p2 followed directly by p1 with no separator. For example, p2 "A" and p1
    ''' "5" give "A5". Transmit reports build it the same way.
    ''' </summary>
    Private Sub ActOnReceiveEvent(ByVal p1 As String, ByVal p2 As String, ByVal p3 As String, ByVal p4 As String, ByVal p5 As String)
        xapGlobal.SendXap("", "Homeseer.Event", "Event.Receive", "Device" & Chr(1) & p2 & p1 & vbNullChar & "Command" & Chr(1) & p3 & vbNullChar & "Value" & Chr(1) & p4 & vbNullChar & "Extended" & Chr(1) & p5, "", "")
    End Sub

    Private Sub ActOnTransmitEvent(ByVal p1 As String, ByVal p2 As String, ByVal p3 As String, ByVal p4 As String, ByVal p5 As String)
        xapGlobal.SendXap("", "Homeseer.Event", "Event.Transmit", "Device" & Chr(1) & p2 & p1 & vbNullChar & "Command" & Chr(1) & p3 & vbNullChar & "Value" & Chr(1) & p4 & vbNullChar & "Extended" & Chr(1) & p5, "", "")
    End Sub

    Private Sub ActOnAudioEvent(ByVal sCol1 As String, ByVal sCol2 As String)
        xapGlobal.SendXap("", "Homeseer.Event", "Event.Audio", "State" & Chr(1) & sCol1 & vbNullChar & "AudioDevice" & Chr(1) & sCol2, "", "")
    End Sub

    Private Sub ActOnEventConfiguration(ByVal sType As String, ByVal sIndex As String)
        xapGlobal.SendXap("", "Homeseer.Event", "Event.Configuration", "Type" & Chr(1) & sType & vbNullChar & "Index" & Chr(1) & sIndex, "", "")
    End Sub

    Private Sub ActOnStringEvent(ByVal sDevice As String, ByVal sText As String)
        xapGlobal.SendXap("", "Homeseer.Event", "Event.String", "Device" & Chr(1) & sDevice & vbNullChar & "Text" & Chr(1) & sText, "", "")
    End Sub

    Private Sub ActOnSpeakerConnectEvent(ByVal sHost As String, ByVal sInstance As String, ByVal sIP As String)
        xapGlobal.SendXap("", "Homeseer.Event", "Event.SpeakerConnect", "Host" & Chr(1) & sHost & vbNullChar & "Instance" & Chr(1) & sInstance & vbNullChar & "IP" & Chr(1) & sIP, "", "")
    End Sub

    ''' <summary>
    ''' sName is sent under the field name TelcoName, and the other caller ID parts keep matching
    ''' names.
    ''' </summary>
    Private Sub ActOnCIDEvent(ByVal sCID As String, ByVal sName As String, ByVal sLastName As String, ByVal sFirstName As String, ByVal sCompany As String, ByVal sline As String)
        xapGlobal.SendXap("", "Homeseer.Event", "Event.CID", "Number" & Chr(1) & sCID & vbNullChar & "TelcoName" & Chr(1) & sName & vbNullChar & "LastName" & Chr(1) & sLastName & vbNullChar & "FirstName" & Chr(1) & sFirstName & vbNullChar & "Company" & Chr(1) & sCompany & vbNullChar & "Line" & Chr(1) & sline, "", "")
    End Sub

#End Region 'Event Reporting

End Class
