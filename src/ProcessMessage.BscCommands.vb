' Handles incoming xAPBSC messages for the plugin: commands that switch or dim HomeSeer devices,
' and reports that rebuild a device's value list or button list. BSCCmd finds devices in
' BSCSendDictionary by UID and by dotted name segments, then drives them through the hs object.
' BSCValues and BSCButtons find one device through xAPReportingDictionary by message source. All
' three read the message's per-section key/value pairs from the shared SectionDictionary, and the
' report handlers loop over sections 0 to iSectionUbound.
Partial Public Class ProcessMessage
    ''' <summary>
    ''' Process xAPBSC.cmd - Turn on/off device. Send command to matching devices.
    ''' </summary>
    Private Function BSCCmd(ByVal sTarget As String, ByVal sUID As String, ByVal iSection As Integer) As Boolean
        ' Matches the target against each accepted device and applies the section's state, level,
        ' text and display text. The result becomes True once any device passes the UID filter,
        ' even if its name then fails to match. Any exception is logged and ends processing, and
        ' the function returns whatever result it had reached.
        Try

            If gDebugLog Then
                xapGlobal.hsWritelog("draviNor Debug", "BSCCmd Target=" & sTarget & ",UID=" & sUID & ",Section=" & iSection)
            End If
            BSCCmd = False
            Dim sTargetQuery() As String
            ' The query starts as all wildcards and is resized to the number of name segments, so
            ' positions the target does not give stay "*".
            sTargetQuery = "* * * * * * * * * * *".Split(" ")
            Dim sTargetMask() As String
            ReDim Preserve sTargetQuery(UBound(gBSCNameSegment))
            Dim myDevice As Object
            Dim sMask As String
            Dim i As Integer
            Dim j As Integer
            Dim n As Integer
            Dim DC As Integer
            Dim State As Short
            Dim bDeviceFound As Boolean
            Dim hsDisplayText As String
            Dim sSubaddress As String
            Dim sLevel As String
            Dim lLevel As Integer
            Dim bProcessed As Boolean
            Dim sState As String
            Dim sText As String
            Dim sID As String
            Dim sDeviceContainer As String
            Dim sDeviceIndex As String
            Dim sSourceParts() As String
            Dim hsLevel As Integer
            ' A target without ":" exits with False. For a target of "x:Kitchen.Lamp", the query
            ' becomes "kitchen", "lamp", then "*" for the remaining positions. An empty subaddress
            ' leaves every position as a wildcard.
            j = InStr(sTarget, ":")
            If j > 0 Then
                sSubaddress = Mid(sTarget, j + 1)
                If sSubaddress <> "" Then
                    sTargetMask = sSubaddress.Split(".")
                    ' Extra target segments beyond the query size are dropped before copying.
                    If UBound(sTargetMask) > UBound(sTargetQuery) Then
                        ReDim Preserve sTargetMask(UBound(sTargetQuery))
                    End If
                    For i = 0 To UBound(sTargetMask)
                        ' A ">" segment stops the copy, so it and every later position match
                        ' anything.
                        If sTargetMask(i) = ">" Then Exit For
                        sTargetQuery(i) = LCase(sTargetMask(i))
                    Next
                End If
            Else
                'something wrong with the syntax of the message
                Exit Function
            End If
            With SectionDictionary(iSection)
                If .ContainsKey("state") Then
                    sState = LCase(SectionDictionary(iSection)("state"))
                Else
                    sState = ""
                End If
                If .ContainsKey("level") Then
                    sLevel = SectionDictionary(iSection)("level")
                Else
                    sLevel = ""
                End If
                If .ContainsKey("text") Then
                    sText = DeMux(SectionDictionary(iSection)("text"))
                Else
                    sText = ""
                End If
                If .ContainsKey("DisplayText") Then
                    hsDisplayText = SectionDictionary(iSection)("displaytext")
                Else
                    hsDisplayText = ""
                End If
            End With
            If gDebugLog Then
                xapGlobal.hsWritelog("draviNor Debug", "BSCCmd State=" & sState & ", Level=" & sLevel & ", Text=" & sText & ", Display=" & hsDisplayText)
            End If
            ' The command as received; each matching device starts from it.
            Dim sStateCmd As String = sState, sLevelCmd As String = sLevel, sTextCmd As String = sText
            ' A UID of "*" leaves sID empty, which selects every accepted device instead of one.
            If sUID <> "*" Then
                sID = LCase(sUID)
            Else
                sID = ""
            End If

            If gDebugLog Then
                xapGlobal.hsWritelog("draviNor Debug", "BSCCmd sID=" & sID)
            End If
            For Each BSCDevice In BSCSendDictionary
                With BSCDevice.Value
                    If .Accept = True Then
                        ' Only entries marked Accept whose device container still exists in
                        ' HomeSeer are considered.
                        sDeviceContainer = .DC
                        DC = hsDeviceExists(sDeviceContainer)
                        If DC > -1 Then
                            If gDebugLog Then
                                xapGlobal.hsWritelog("draviNor Debug", "BSCCmd Accept Key=" & BSCDevice.Key & ", sDC=" & sDeviceContainer & ", UID=" & LCase(xapGlobal.UID(sDeviceContainer)))
                            End If
                            If sID = "" Then
                                bProcessed = True
                            Else
                                ' The device index is the text after the last ":" of the device's
                                ' UID, or its last two characters if it has no colon. For example,
                                ' "abc:12" gives "12", which must equal the lowercased UID from
                                ' the message.
                                sDeviceIndex = LCase(xapGlobal.UID(sDeviceContainer))
                                j = InStrRev(sDeviceIndex, ":")
                                If j > 0 Then
                                    sDeviceIndex = Mid(sDeviceIndex, j + 1)
                                Else
                                    sDeviceIndex = Right(sDeviceIndex, 2)
                                End If
                                If sID = sDeviceIndex Then
                                    bProcessed = True
                                Else
                                    bProcessed = False
                                End If
                            End If
                            If bProcessed Then

                                myDevice = hsGetDevice(DC)
                                'get source parts
                                sSourceParts = Split(LCase(BSCName(myDevice)), ".")
                                n = UBound(sSourceParts)
                                BSCCmd = True
                                If gDebugLog Then
                                    sMask = ""
                                    For i = 0 To n
                                        sMask = sMask & sSourceParts(i) & ","
                                    Next i
                                    xapGlobal.hsWritelog("draviNor Debug", "BSCCmd Mask=" & sMask)
                                End If
                                For i = 0 To n
                                    If gDebugLog Then
                                        xapGlobal.hsWritelog("draviNor Debug", "BSCCmd Subaddress Verify Level=" & i & ", Query=" & sTargetQuery(i) & ",Mask=" & sSourceParts(i))
                                    End If

                                    'compare filter to target address
                                    If sTargetQuery(i) <> "*" And sSourceParts(i) <> sTargetQuery(i) Then
                                        bProcessed = False
                                        Exit For
                                    End If
                                Next

                                'now do what we mean to do
                                If gDebugLog Then
                                    xapGlobal.hsWritelog("draviNor Debug", "BSCCmd Match=" & bProcessed & ", DC=" & sDeviceContainer)
                                End If
                                If bProcessed Then
                                    ' The command values are restored here because toggle handling
                                    ' and the clearing of sLevel or sText below change these
                                    ' variables for the previous device.
                                    sState = sStateCmd : sLevel = sLevelCmd : sText = sTextCmd
                                    bDeviceFound = False 'reset this to use it to determine if something has changed
                                    ' The display string is written for every matching device,
                                    ' even when no state is given and nothing else changes.
                                    hs.SetDeviceString(sDeviceContainer, hsDisplayText)
                                    hsLevel = hs.DeviceValue(sDeviceContainer)
                                    ' With no state in the section, only the display string is
                                    ' updated. Level and text are then ignored.
                                    If sState <> "" Then
                                        ' "toggle" is turned into the opposite of the device's
                                        ' current on/off condition before it is converted to a
                                        ' status.
                                        If sState = "toggle" Then
                                            If hs.isOn(sDeviceContainer) Then
                                                sState = "off"
                                            Else
                                                sState = "on"
                                            End If
                                        End If
                                        State = XapAppModule.OnOffToStatus(sState)
                                        ' bDeviceFound now means "status differs". From here on it
                                        ' also marks whether anything changed, for the last-change
                                        ' time below.
                                        bDeviceFound = hs.DeviceStatus(sDeviceContainer) <> State
                                        If sLevel <> "" Then
                                            'change level and state
                                            lLevel = Val(sLevel)
                                            ' Example: the device is off at 50 and the command is
                                            ' on with level 80. The status differs, so ExecX10
                                            ' runs and sLevel is cleared, which skips
                                            ' SetDeviceValue. If the device were already on at 50,
                                            ' ExecX10 still runs but sLevel is kept, so the value
                                            ' is written as 80. If it were on at 80, nothing is
                                            ' sent and no last-change time is recorded.
                                            If hsLevel <> lLevel Or bDeviceFound Then
                                                hs.ExecX10(sDeviceContainer, sState, lLevel)
                                                If bDeviceFound Then
                                                    sLevel = ""
                                                Else
                                                    bDeviceFound = True
                                                End If
                                            End If
                                        ElseIf sText <> "" Then
                                            'change dim value and state
                                            lLevel = Val(sText)
                                            If lLevel <> hsLevel Or bDeviceFound Then
                                                hs.ExecX10(sDeviceContainer, sState, lLevel)
                                                If bDeviceFound Then
                                                    sText = ""
                                                Else
                                                    bDeviceFound = True
                                                End If
                                            End If
                                        Else
                                            'change state only
                                            If bDeviceFound Then
                                                hs.ExecX10(sDeviceContainer, sState)
                                            End If
                                        End If
                                        ' Text takes priority over level for the stored value. It
                                        ' is written even when ExecX10 was skipped, so the stored
                                        ' value follows the command.
                                        If sText <> "" Then
                                            lLevel = Val(sText)
                                            hs.SetDeviceValue(sDeviceContainer, lLevel)
                                        Else
                                            If sLevel <> "" Then
                                                lLevel = Val(sLevel)
                                                If gDebugLog Then
                                                    xapGlobal.hsWritelog("draviNor Debug", "BSCCmd Level=" & lLevel & ", hsLevel=" & hs.DeviceValue(sDeviceContainer))
                                                End If
                                                hs.SetDeviceValue(sDeviceContainer, lLevel) 'we set this value in case Level=0 where the ExecX10 will be skipped
                                            End If
                                        End If
                                        ' The last-change time is stamped only when the status
                                        ' differed or a level/text command was sent.
                                        If bDeviceFound Then
                                            hs.SetDeviceLastChange(sDeviceContainer, Now)
                                        End If
                                        ' A specific UID targets one device, so the search ends at
                                        ' the first device that fully matches. A wildcard UID
                                        ' keeps going through all entries.
                                        If sID <> "" Then
                                            Exit For
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End With
            Next
        Catch ex As Exception
            xapGlobal.hsWritelogEx("draviNor", "BSCCmd", ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Text starting with "!" is read as hex pairs from position 2, and each pair goes through
    ''' FromHex and then Chr. For example, "!4142" is read as the pairs "41" and "42". Any other
    ''' text is returned unchanged.
    ''' </summary>
    Private Function DeMux(ByVal sHex As String) As String
        If Left(sHex, 1) = "!" Then
            'demuxed ascii
            DeMux = ""
            Dim i As Short
            Dim j As Short
            i = 2
            j = Len(sHex)
            For i = i To j Step 2
                DeMux = DeMux & Chr(FromHex(Mid(sHex, i, 2)))
            Next i
            Exit Function
        Else
            DeMux = sHex
        End If
    End Function
    ''' <summary>
    ''' Rebuilds the HomeSeer value list of the device tied to this message source, but only when
    ''' its report entry is accepted and the device exists.
    ''' </summary>
    Private Sub BSCValues(ByVal sSource As String, ByVal sUID As String)
        Dim BSCValuesBuilder As New System.Text.StringBuilder
        Try
            Dim DC As Integer
            Dim i As Short
            Dim MyReport As xAPReport
            Dim sDeviceContainer As String
            Dim sHSValue As String
            Dim sText As String
            If xAPReportingDictionary.ContainsKey(sSource) Then
                MyReport = xAPReportingDictionary(sSource)
                If MyReport.Accept Then
                    ' The stored index is made to follow the UID in the message, and the mismatch
                    ' is logged first so the change can be traced.
                    If sUID <> MyReport.index Then
                        Call xapGlobal.hsWritelog("draviNor", sSource & " Values has an UID index of " & MyReport.index & ", but message UID is " & sUID)
                        MyReport.index = sUID
                    End If
                    sDeviceContainer = MyReport.DC
                    DC = hsDeviceExists(sDeviceContainer)
                    If DC > -1 Then
                        With hsGetDevice(DC) 'get the device from Homeseer
                            ' The device is given IOTYPE_CONTROL and bit 16 of misc is cleared
                            ' before its values are replaced.
                            .iotype = IOTYPE_CONTROL
                            .misc = .misc And Not 16S
                            For i = 0 To iSectionUbound
                                ' Each section adds Chr(1), its text, Chr(2) and its numeric
                                ' level. For example, sections "On"/100 and "Off"/0 give "On"
                                ' Chr(2) "100" Chr(1) "Off" Chr(2) "0" once the leading separator
                                ' is removed.
                                sHSValue = Val(SectionDictionary(i)("level"))
                                sText = SectionDictionary(i)("text")
                                BSCValuesBuilder.Append(Chr(1))
                                BSCValuesBuilder.Append(sText)
                                BSCValuesBuilder.Append(Chr(2))
                                BSCValuesBuilder.Append(sHSValue)
                            Next i
                        End With
                        ' Mid from position 2 drops the Chr(1) that comes before the first entry,
                        ' so Chr(1) only separates entries.
                        hs.DeviceValuesAdd(sDeviceContainer, Mid(BSCValuesBuilder.ToString, 2), True)
                    End If
                End If
            End If
            BSCValuesBuilder = Nothing
        Catch ex As Exception
            xapGlobal.hsWritelogEx("draviNor", "BSCValues", ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Rebuilds the button list of the device tied to this message source, with the same accept,
    ''' UID-resync and device-existence checks as BSCValues.
    ''' </summary>
    Private Sub BSCButtons(ByVal sSource As String, ByVal sUID As String)
        Dim BSCButtonsBuilder As New System.Text.StringBuilder
        Try
            Dim DC As Integer
            Dim i As Short
            Dim MyReport As xAPReport
            Dim sDeviceContainer As String
            If xAPReportingDictionary.ContainsKey(sSource) Then
                MyReport = xAPReportingDictionary(sSource)
                If MyReport.Accept Then
                    ' As in BSCValues, the report's index is replaced by the message UID after
                    ' logging the mismatch.
                    If sUID <> MyReport.index Then
                        Call xapGlobal.hsWritelog("draviNor", sSource & " Buttons has an UID index of " & MyReport.index & ", but message UID is " & sUID)
                        MyReport.index = sUID
                    End If
                    sDeviceContainer = MyReport.DC
                    DC = hsDeviceExists(sDeviceContainer)
                    If DC > -1 Then
                        With hsGetDevice(DC) 'get the device from Homeseer
                            For i = 0 To iSectionUbound
                                ' Each button is Chr(1), then "draviNor", text and numeric
                                ' level, separated by Chr(2). A non-numeric level becomes 0.
                                BSCButtonsBuilder.Append(Chr(1))
                                BSCButtonsBuilder.Append("draviNor")
                                BSCButtonsBuilder.Append(Chr(2))
                                BSCButtonsBuilder.Append(SectionDictionary(i)("text"))
                                BSCButtonsBuilder.Append(Chr(2))
                                BSCButtonsBuilder.Append(CStr(Val(SectionDictionary(i)("level"))))
                            Next i
                            ' Mid from position 2 removes the Chr(1) before the first button,
                            ' leaving Chr(1) only between buttons. The device is then given
                            ' IOTYPE_CONTROL and bit 16 of misc is cleared, as in BSCValues.
                            .buttons = Mid(BSCButtonsBuilder.ToString, 2)
                            .iotype = IOTYPE_CONTROL
                            .misc = .misc And Not 16S
                        End With
                    End If
                End If
            End If
            BSCButtonsBuilder = Nothing

        Catch ex As Exception
            xapGlobal.hsWritelogEx("draviNor", "BSCButtons", ex.Message)
        End Try
    End Sub
End Class
