' Routes parsed incoming messages of class pc.status and xapbsc.* to device updates, walking the
' parsed sections held in SectionName and SectionDictionary from 0 to iSectionUbound. The Act
' functions return True once the class matches, whether or not any device changed. For each
' section they look up a known device in xAPReportingDictionary by a key built from the message
' source. They then either push the section's values into that device through SetPCStatus or
' SetBSCData, or register a new one through AddBSC. Each update compares against the hs device's
' current status, value and string, writes only what differs, and stamps the last-change time when
' anything did; exceptions are logged and swallowed, so a failure mid-loop skips the remaining
' sections.
Imports System.Collections.Generic

Partial Public Class ProcessMessage

#Region " Device-specific processing "


    ''' <summary>
    ''' Returns False for any class other than pc.status; otherwise True, even when no section
    ''' matches or an exception is logged. Each section carrying an id maps to one device whose key
    ''' combines the source, a padded section name and the id.
    ''' </summary>
    Private Function ActOnPCStatus() As Boolean
        Try
            ActOnPCStatus = False

            If LCase(sClass) <> "pc.status" Then Exit Function
            ActOnPCStatus = True
            Dim sKey As String
            Dim xRep As xAPReport
            ' An empty first section name skips all sections.
            If SectionName(0) <> "" Then
                For iCtr As Integer = 0 To iSectionUbound
                    If SectionDictionary(iCtr).ContainsKey("id") Then
                        ' The key pads the dot-stripped section name to exactly 5 characters and
                        ' the space-stripped id to exactly 11, both with underscores, then appends
                        ' the raw section name. For source S, section "temp" and id "Temp 1" the
                        ' parts are "temp_" and "______Temp1", giving
                        ' "S:Speedfan.temp_______Temp1.temp". Longer names are cut to their first
                        ' 5 characters and longer ids keep only their last 11.
                        sKey = sSourceCase & ":Speedfan." & Left(Replace(SectionName(iCtr), ".", "") & "_____", 5) & Right("___________" & Replace(SectionDictionary(iCtr)("id"), " ", ""), 11) & "." & SectionName(iCtr)
                        If xAPReportingDictionary.ContainsKey(sKey) Then
                            xRep = xAPReportingDictionary(sKey)
                            If gDebugLog Then
                                hsWritelog("draviNor Debug", "pc.status Accept=" & xRep.Accept)
                            End If
                            If xRep.Accept Then
                                SetPCStatus(iCtr, xRep.DC)
                                ' The index joins the first 6 characters of the unique identifier
                                ' with ToHex of the one-based section number, the same index
                                ' handed to AddBSC below for unknown keys.
                                xRep.index = Left(sUniqueIdentifier, 6) & ToHex(iCtr + 1)
                            End If
                            xRep = Nothing
                        Else
                            ' Unknown keys are registered here without checking
                            ' gDisableNewDevices, with False and an empty level.
                            AddBSC(sKey, Left(sUniqueIdentifier, 6) & ToHex(iCtr + 1), False, "")

                        End If

                    End If


                Next
            End If
        Catch ex As Exception
            hsWritelogEx("draviNor", "ActOnPCStatus", ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns False unless the class starts with "xapbsc." in any case; for every such class it
    ''' returns True, including when gBSCRx is False and nothing is done.
    ''' </summary>
    Private Function ActOnBSC() As Boolean
        'check for and process any incoming bsc message
        Try
            ActOnBSC = False
            Dim sClassLC = LCase(sClass)
            If Left(sClassLC, 7) <> "xapbsc." Then Exit Function
            ActOnBSC = True
            If gBSCRx = False Then Exit Function

            ' Values and buttons messages are handed off whole, once, rather than per section.
            If sClassLC = "xapbsc.values" Then
                'on receipt of a values message clear stale devices from xAPInfo

                BSCValues(sSourceCase, sUniqueIdentifier)
                Exit Function
            End If

            If sClassLC = "xapbsc.buttons" Then
                'on receipt of a buttons message clear stale devices from xAPInfo
                BSCButtons(sSourceCase, sUniqueIdentifier)
                Exit Function
            End If

            ' Every section is handled under the same class; for info and event each section is
            ' applied to the one device found by sSource, so with several sections the last one
            ' applied leaves the final state.
            For iCtr As Integer = 0 To iSectionUbound

                If sClassLC = "xapbsc.info" Then
                    'process all bsc info messages (on/off, all in one)
                    If gDebugLog Then
                        hsWritelog("draviNor Debug", "xapbsc.info Source=" & sSource & ",Exists=" & xAPReportingDictionary.ContainsKey(sSource))
                    End If
                    ' A known source is updated only when its report accepts input; an unknown one
                    ' is added unless new devices are disabled. The third AddBSC argument is True
                    ' when the section name contains "output.state" in any case, and the level
                    ' passed is the part after the slash returned by GetLevel.
                    If xAPReportingDictionary.ContainsKey(sSource) Then
                        Dim xRep As xAPReport
                        xRep = xAPReportingDictionary(sSource)
                        If gDebugLog Then
                            hsWritelog("draviNor Debug", "xapbsc.info Accept=" & xRep.Accept)
                        End If
                        If xRep.Accept Then
                            SetBSCData(iCtr, xRep.DC, LCase(xRep.FunctionType))
                            xRep.index = sUniqueIdentifier
                        End If
                        xRep = Nothing
                    Else
                        If (Not gDisableNewDevices) Then
                            AddBSC(sSourceCase, sUniqueIdentifier, InStr(1, SectionName(iCtr), "output.state", CompareMethod.Text) > 0, GetLevel(iCtr))
                        End If
                    End If

                ElseIf sClassLC = "xapbsc.event" Then
                    If gDebugLog Then
                        hsWritelog("draviNor Debug", "xapbsc.event Source=" & sSource & ",Exists=" & xAPReportingDictionary.ContainsKey(sSource))
                    End If
                    If xAPReportingDictionary.ContainsKey(sSource) Then
                        Dim xRep As xAPReport
                        xRep = xAPReportingDictionary(sSource)
                        If xRep.Accept Then
                            ' Passing True makes SetBSCData write the status even when it is
                            ' unchanged.
                            SetBSCData(iCtr, xRep.DC, LCase(xRep.FunctionType), True)
                            xRep.index = sUniqueIdentifier
                        End If
                        xRep = Nothing

                    Else
                        If (Not gDisableNewDevices) Then
                            AddBSC(sSourceCase, sUniqueIdentifier, InStr(1, SectionName(iCtr), "output.state", CompareMethod.Text) > 0, GetLevel(iCtr))
                        End If
                    End If

                ElseIf sClassLC = "xapbsc.cmd" Then
                    'process all bsc command messages (on/off, all in one)

                    If (SectionName(iCtr) = "output.state") Or (SectionName(iCtr) = "output.state." & (iCtr + 1)) Then
                        Dim sId = SectionDictionary(iCtr)("id")
                        BSCCmd(sTarget, sId, iCtr)
                    End If

                ElseIf sClassLC = "xapbsc.query" Then
                    'process all bsc query messages
                    Dim sID As String = If(SectionDictionary(iCtr).ContainsKey("id"), SectionDictionary(iCtr)("id"), "")
                    ' An empty or missing id is passed on as the wildcard "*".
                    If sID = "" Then
                        sID = "*"
                    End If
                    ' A query is issued once per section, each with that section's id or the
                    ' wildcard.
                    BSCQuery(sTarget, sID)
                End If

            Next

        Catch ex As Exception
            hsWritelogEx("draviNor", "ActOnBSC", ex.Message)
        End Try

    End Function


    ''' <summary>
    ''' Returns the trimmed text after the first slash of the section's level, e.g. "128/255" gives
    ''' "255" and "50 / 100" gives "100". It returns Nothing when there is no level key, no slash,
    ''' or an exception.
    ''' </summary>
    Private Function GetLevel(ByVal iSection As Integer) As String
        Try
            If SectionDictionary(iSection).ContainsKey("level") = False Then Return Nothing

            Dim sTemp As String
            Dim iPos As Integer

            sTemp = SectionDictionary(iSection)("level")

            iPos = InStr(sTemp, "/")
            If iPos > 0 Then
                Return Trim(Mid(sTemp, iPos + 1))
            End If
            Return Nothing

        Catch ex As Exception
            hsWritelogEx("draviNor", "GetLevel", ex.Message)
            Return Nothing

        End Try
    End Function

    ''' <summary>
    ''' Derives the on/off status, value and string of device sDC from the section's "curr" entry. A
    ''' section without "curr" makes the lookup throw, which is logged and leaves the device
    ''' untouched.
    ''' </summary>
    Private Sub SetPCStatus(ByVal iSection As Integer, ByVal sDC As String)

        Try
            If gDebugLog Then
                hsWritelog("draviNor Debug", "SetPCStatus Section=" & iSection & ", DC=" & sDC & ", State=" & SectionDictionary(iSection)("curr"))
            End If
            Dim bChanged As Boolean
            Dim bIsActive As Boolean
            Dim iStatus As Integer
            Dim iValue As Long
            Dim sTemp As String

            bChanged = False

            sTemp = SectionDictionary(iSection)("curr")

            ' With a "want" entry the device is on while curr is at or below want, e.g. curr "45"
            ' and want "50" gives on while curr "55" gives off. Without it, any curr above 0 is
            ' on. Val reads non-numeric text as 0.
            If SectionDictionary(iSection).ContainsKey("want") = True Then
                bIsActive = (Val(sTemp) <= Val(SectionDictionary(iSection)("want")))
            Else
                bIsActive = (Val(sTemp) > 0)
            End If

            If bIsActive = True Then
                iStatus = UON
            Else
                iStatus = UOFF
            End If

            If hs.DeviceStatus(sDC) <> iStatus Then
                bChanged = True
                hs.SetDeviceStatus(sDC, iStatus)
            End If

            ' CInt rounds halves to even, so "45.5" gives 46 and "44.5" gives 44. A curr beyond
            ' the Integer range throws, which is logged and skips the string and last-change
            ' updates.
            iValue = CInt(Val(sTemp))

            If hs.DeviceValue(sDC) <> iValue Then
                ' The value change goes through gCallback.ValueChangeEvent rather than a direct
                ' set, and is raised only when the value differs.
                gCallback.ValueChangeEvent(sDC, iValue)
                bChanged = True
            End If

            If sTemp <> hs.DeviceString(sDC) Then
                bChanged = True
                hs.SetDeviceString(sDC, sTemp)
            End If

            ' The last-change time moves only when status, value or string actually changed.
            If bChanged = True Then hs.SetDeviceLastChange(sDC, Now)

        Catch ex As Exception
            hsWritelogEx("draviNor", "SetPCStatus", ex.Message)

        End Try

    End Sub

    ''' <summary>
    ''' Updates device sDC from a BSC section's state, text, level and displaytext; a section
    ''' without a state entry is ignored. bIsEvent forces the status write. sFunctionType is
    ''' compared in lower case, as both callers pass it.
    ''' </summary>
    Private Sub SetBSCData(ByVal iSection As Integer, ByVal sDC As String, ByVal sFunctionType As String, Optional ByVal bIsEvent As Boolean = False)
        Dim sValue As String
        Dim sNumeric As String
        Dim iValue As Integer
        Dim bChanged As Boolean
        Dim sLevel As String
        Dim sDisplayText As String
        Dim sText As String
        Dim iStatus As Short
        Dim iTemp As Integer
        Dim dTemp As Double
        Dim bSetValueAndString As Boolean
        Dim dvCurr As Object
        Dim iDevice As Integer

        Try
            If SectionDictionary(iSection).ContainsKey("state") = False Then Exit Sub

            'Get a local copy of the device values from the XAP packet.
            'Just to simply the following logic a little.
            Dim DevDict As New Dictionary(Of String, String)(StringComparer.CurrentCultureIgnoreCase)
            ' DevDict ends up as the section's own dictionary, not a copy; the dictionary created
            ' on the line above is replaced, so lookups use the section dictionary's comparer.
            ' Setting DevDict to Nothing later clears only this reference.
            DevDict = SectionDictionary(iSection)

            If gDebugLog Then
                hsWritelog("draviNor Debug", "SetBSCData Section=" & iSection & ", DC=" & sDC & ", State=" & DevDict("state") & ", Status=" & OnOffToStatus(DevDict("state")))
            End If

            bChanged = False
            'set status
            iStatus = OnOffToStatus((DevDict("state")))
            If bIsEvent Then
                'on an event message always set the device status
                bChanged = True
                hs.SetDeviceStatus(sDC, iStatus)  ' needed to update trigger names
            Else
                If hs.DeviceStatus(sDC) <> iStatus Then
                    bChanged = True
                    hs.SetDeviceStatus(sDC, iStatus)
                End If
            End If

            'set value
            If DevDict.ContainsKey("text") Then
                sText = DevDict("text")
            Else
                sText = ""
            End If

            sValue = sText ' Set the default

            If DevDict.ContainsKey("level") Then
                sLevel = DevDict("level")
            Else
                sLevel = ""
            End If

            sValue = sText ' Set the default

            If DevDict.ContainsKey("displaytext") Then
                sDisplayText = DevDict("displaytext") ' v2.1.5
            Else
                sDisplayText = ""
            End If

            DevDict = Nothing

            bSetValueAndString = False
            ' With neither level nor text, only relay and switch devices get a value: 1 when the
            ' status is UON and 0 otherwise. Other types keep their value. Any level or text
            ' enables the value update.
            If sLevel = "" And sText = "" Then
                If sFunctionType = "relay" Or sFunctionType = "switch" Then 'ON/OFF type devices only
                    bSetValueAndString = True
                    If iStatus = UON Then sValue = "1" Else sValue = "0"
                End If
            Else
                bSetValueAndString = True
            End If

            ' The device string is written whenever displaytext or text is present, but counts as
            ' a change only when it differs. With neither, the string is left as it was.
            If (sDisplayText <> "") Then
                'Display text takes precedence
                If sDisplayText <> hs.DeviceString(sDC) Then bChanged = True
                hs.SetDeviceString(sDC, sDisplayText)
            ElseIf (sText <> "") Then
                'Follow with text
                If sText <> hs.DeviceString(sDC) Then bChanged = True
                hs.SetDeviceString(sDC, sText)
            End If

            If bSetValueAndString Then

                ' An empty sValue means there was no text, so the value comes from the level. For
                ' IOTYPE_OUTPUT devices a "n/max" level becomes a percentage, e.g. "128/255" gives
                ' 50.19..., stored as 50. Otherwise Val stops at the slash, so "128/255" gives
                ' 128. A missing device, no slash or a max of 0 or less leaves the level unscaled.
                If sValue = "" Then
                    sNumeric = sLevel
                    iDevice = hsDeviceExists(sDC)
                    If iDevice <> -1 Then
                        dvCurr = hsGetDevice(iDevice)
                        If dvCurr.iotype = IOTYPE_OUTPUT Then
                            iTemp = InStr(sNumeric, "/")
                            If iTemp > 0 Then
                                dTemp = Val(Mid(sNumeric, iTemp + 1))
                                If dTemp > 0 Then
                                    sNumeric = Val(Left(sNumeric, iTemp - 1)) * 100 / dTemp
                                End If
                            End If

                        End If
                        dvCurr = Nothing

                    End If
                Else
                    ' Text takes precedence over level for the value: text "75" with level
                    ' "128/255" gives 75, and non-numeric text such as "On" gives 0.
                    sNumeric = sValue
                End If

                ' Val returns a Double, and the assignment to Integer rounds halves to even, so
                ' "21.5" gives 22. A number outside the Integer range, such as "1e20", throws and
                ' the value becomes 0.
                Try
                    iValue = Val(sNumeric)
                Catch ex As Exception
                    iValue = 0
                End Try

                If hs.DeviceValue(sDC) <> iValue Then
                    gCallback.ValueChangeEvent(sDC, iValue)
                    bChanged = True
                End If

            End If

            If bChanged = True Then hs.SetDeviceLastChange(sDC, Now)

        Catch ex As Exception
            hsWritelogEx("draviNor", "SetBSCData", ex.Message)

        End Try

    End Sub

#End Region

End Class
