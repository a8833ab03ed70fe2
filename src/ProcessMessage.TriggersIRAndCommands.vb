Imports System.Timers
Imports System.IO.Ports
Imports System.Text.RegularExpressions
Partial Public Class ProcessMessage

    ''' <summary>
    ''' Runs once per received message. First it refreshes the receive state of matching message
    ''' triggers. Then it records any identifier values not seen before. Last, it fires plug-in
    ''' triggers whose filters all match this message.
    ''' </summary>
    Private Sub ActOnMessageForTrigger()
        Dim iSection As Integer
        Dim iTrigger As Integer
        Try
            Try
                ' Node takes precedence over source. If any entries are keyed by sNode, the
                ' entries keyed by sSource are left alone for this message.
                If hsCommon.TriggerSourceDictionary.ContainsKey(sNode) Then
                    Dim triggerEvent As MessageTriggerEvent
                    For Each triggerEvent In hsCommon.TriggerSourceDictionary(sNode)
                        ' Every event under the matched key gets a new receive time and has
                        ' EventRaised cleared, so each one counts as freshly heard and not yet
                        ' raised.
                        triggerEvent.LastReceivedDate = Now()
                        triggerEvent.EventRaised = False
                    Next
                ElseIf hsCommon.TriggerSourceDictionary.ContainsKey(sSource) Then
                    Dim triggerEvent As MessageTriggerEvent
                    For Each triggerEvent In hsCommon.TriggerSourceDictionary(sSource)
                        triggerEvent.LastReceivedDate = Now()
                        triggerEvent.EventRaised = False
                    Next
                End If
                ' Entries under ">" are refreshed by every message, whether or not the node or
                ' source matched above.
                If hsCommon.TriggerSourceDictionary.ContainsKey(">") Then
                    Dim triggerEvent As MessageTriggerEvent
                    For Each triggerEvent In hsCommon.TriggerSourceDictionary(">")
                        triggerEvent.LastReceivedDate = Now()
                        triggerEvent.EventRaised = False
                    Next
                End If
            Catch ex1 As Exception
                ' Any exception in the lookups above rebuilds gXapTriggers and is logged only in
                ' debug mode. Processing then continues with the cataloguing below rather than
                ' returning.
                gXapTriggers = GetPluginTriggers()
                If gDebugLog Then xapGlobal.hsWritelogEx("draviNor", "ActOnMessageFor Trigger rebuilt trigger dictionary on receipt of " & sSource, ex1.Message)

            End Try




            ' Each new non-empty source is kept in memory and written to draviNorDevices.ini as an
            ' empty-valued key under Source. The dictionary check limits the ini write to once per
            ' value per run. Target, UID, section and key follow the same pattern.
            If sSource <> "" Then
                If Not SourceDictionary.ContainsKey(sSource) Then
                    SourceDictionary.Add(sSource, sSource)
                    hs.SaveIniSetting("Source", sSource, "", "draviNorDevices.ini")
                End If
            End If
            If sTarget <> "" Then
                If Not TargetDictionary.ContainsKey(sTarget) Then
                    TargetDictionary.Add(sTarget, sTarget)
                    hs.SaveIniSetting("Target", sTarget, "", "draviNorDevices.ini")
                End If
            End If
            If sUniqueIdentifier <> "" Then
                If Not PUIDDictionary.ContainsKey(sUniqueIdentifier) Then
                    PUIDDictionary.Add(sUniqueIdentifier, sUniqueIdentifier)
                    hs.SaveIniSetting("UID", sUniqueIdentifier, "", "draviNorDevices.ini")
                End If
            End If
            ' Classes are only kept in memory; unlike the other identifiers, they are never
            ' written to the ini file.
            If sClass <> "" Then
                If Not ClassDictionary.ContainsKey(sClass) Then
                    ClassDictionary.Add(sClass, sClass)
                End If
            End If
            If Not SectionName Is Nothing Then
                ' An empty first section name is treated as no sections at all. Entries 0 to
                ' iSectionUbound of SectionName are read alongside the same indexes of
                ' SectionDictionary.
                If SectionName(0) <> "" Then
                    For iSection = 0 To iSectionUbound
                        If Not SectionNameDictionary.ContainsKey(SectionName(iSection)) Then
                            SectionNameDictionary.Add(SectionName(iSection), SectionName(iSection))
                            hs.SaveIniSetting("Section", SectionName(iSection), "", "draviNorDevices.ini")
                        End If
                        ' All key names go into one dictionary regardless of section, so a key
                        ' that appears under two sections is stored once.
                        For Each sectionKey As KeyValuePair(Of String, String) In SectionDictionary(iSection)

                            If Not SectionKeyDictionary.ContainsKey(sectionKey.Key) Then
                                SectionKeyDictionary.Add(sectionKey.Key, sectionKey.Key)
                                hs.SaveIniSetting("Key", sectionKey.Key, "", "draviNorDevices.ini")
                            End If
                        Next

                    Next
                End If
            End If

            ' Matching runs only while gXapTriggers is true. The Trigger arrays are parallel, and
            ' the upper bound of TriggerPUID governs them all.
            If gXapTriggers Then
                For iTrigger = 0 To UBound(TriggerPUID)
                    Dim bValue As Boolean = False
                    Dim sTemp As String = TriggerPUID(iTrigger)
                    ' The UID, target, source and class filters each pass when the trigger's value
                    ' is empty or equal to the message's value. For example, a trigger with only
                    ' source "abc" set fires on every message from "abc".
                    If sTemp = "" Or sTemp = sUniqueIdentifier Then
                        sTemp = TriggerTarget(iTrigger)
                        If sTemp = "" Or sTemp = sTarget Then
                            sTemp = TriggerSource(iTrigger)
                            If sTemp = "" Or sTemp = sSource Then
                                sTemp = TriggerClass(iTrigger)
                                If sTemp = "" Or sTemp = sClass Then

                                    ' With no section filter, passing the four header filters is
                                    ' enough to fire the callback.
                                    If TriggerSection(iTrigger) = "" Then
                                        gCallback.CheckTrigger(TriggerCallback(iTrigger))
                                    Else
                                        For iSection = 0 To iSectionUbound
                                            If TriggerSection(iTrigger) = SectionName(iSection) Then
                                                ' With a section filter but no key filter, the
                                                ' trigger fires on the first section of that name
                                                ' and the section scan stops. A trigger therefore
                                                ' fires at most once per message.
                                                If TriggerKey(iTrigger) = "" Then
                                                    gCallback.CheckTrigger(TriggerCallback(iTrigger))
                                                    Exit For
                                                Else
                                                    If SectionDictionary(iSection).Count > 0 Then
                                                        For Each keyValuePair As Collections.Generic.KeyValuePair(Of String, String) In SectionDictionary(iSection)
                                                            ' The message's key and value are lowercased, but
                                                            ' the trigger's key and value are compared as
                                                            ' stored. A match therefore needs the trigger's key
                                                            ' and value to be held in lower case. An empty
                                                            ' TriggerValue accepts any value.
                                                            If LCase(keyValuePair.Key) = TriggerKey(iTrigger) And (LCase(keyValuePair.Value) = TriggerValue(iTrigger) Or TriggerValue(iTrigger) = "") Then
                                                                gCallback.CheckTrigger(TriggerCallback(iTrigger))
                                                                bValue = True
                                                                Exit For
                                                            End If
                                                        Next
                                                    End If
                                                    ' bValue is reset for each trigger. It ends the
                                                    ' section scan after the first key/value hit so the
                                                    ' callback is not called twice.
                                                    If bValue Then Exit For
                                                End If
                                            End If
                                        Next
                                    End If

                                End If
                                End If
                            End If
                        End If
                Next
            End If


        Catch ex As Exception
            ' The indexes are logged to locate the failure. An exception here also skips every
            ' trigger after the failing one.
            xapGlobal.hsWritelogEx("draviNor", "ActOnMessageForTrigger Section=" & CStr(iSection) & ", Ubound=" & CStr(iSectionUbound) & ", Trigger=" & CStr(iTrigger) & ", TrigUbound=" & CStr(UBound(TriggerPUID)) & ",Node=" & sNode, ex.Message)
        End Try



    End Sub

    ''' <summary>
    ''' Returns True when the class is one of the two IR classes handled here, so the message counts
    ''' as handled; other classes return False. Side effects are IREvent calls and updates to the IR
    ''' capability globals.
    ''' </summary>
    Private Function ActOnIR() As Boolean
        Try
            ActOnIR = False
            If sClass = "homeseer.ir" Then
                ActOnIR = True
                For iSection = 0 To iSectionUbound
                    If SectionName(iSection) = "ir.match" Then
                        ' If a lookup throws for a missing key, the catch below logs it and the
                        ' remaining sections are not processed.
                        Dim sMatch As String = SectionDictionary(iSection).Item("match")
                        If IsNumeric(sMatch) Then gCallback.IREvent(CInt(sMatch))
                    ElseIf SectionName(iSection) = "ir.notification" Then
                        Dim sTemp = SectionDictionary(iSection).Item("zones")
                        ' A non-numeric value leaves the previous global unchanged. A number above
                        ' the Short range throws into the catch.
                        If IsNumeric(sTemp) Then gIRZones = CShort(sTemp)
                        sTemp = SectionDictionary(iSection).Item("devices")
                        If IsNumeric(sTemp) Then gIRMaxDevices = CShort(sTemp)
                        sTemp = SectionDictionary(iSection).Item("keys")
                        If IsNumeric(sTemp) Then gIRMaxKeys = CShort(sTemp)
                        sTemp = SectionDictionary(iSection).Item("irmatch")
                        ' Only the text "true", in any letter case, sets the flag; any other value
                        ' clears it.
                        gIRMatchSupport = (LCase(sTemp) = "true")
                        sTemp = SectionDictionary(iSection).Item("options")
                        gIRHasOptions = (LCase(sTemp) = "true")
                    End If

                Next
            ElseIf sClass = "ir.receive" Then
                ' For ir.receive, the device and signal are joined with a space to form the lookup
                ' key. For example, device "tv" with signal "power" gives "tv power".
                ActOnIR = True
                For iSection = 0 To iSectionUbound
                    If SectionName(iSection) = "ir.signal" Then
                        Dim sTemp As String
                        Dim sTemp2 As String
                        sTemp = SectionDictionary(iSection).Item("device")
                        sTemp = sTemp & " " & SectionDictionary(iSection).Item("signal")
                        If gIRDictionaryReverse.ContainsKey(sTemp) Then
                            sTemp2 = gIRDictionaryReverse(sTemp)
                            ' A numeric mapped value is used as the IR location. Otherwise the
                            ' message's own location field is used, if it is numeric.
                            If IsNumeric(sTemp2) Then
                                gCallback.IREvent(CInt(sTemp2))
                            Else
                                sTemp = SectionDictionary(iSection).Item("location")
                                If IsNumeric(sTemp) Then gCallback.IREvent(CInt(sTemp))
                            End If
                        Else
                            ' For unmapped signals the location field is tried directly. If it is
                            ' not numeric, the log shows the combined device and signal text held
                            ' in sTemp.
                            sTemp2 = SectionDictionary(iSection).Item("location")
                            If IsNumeric(sTemp2) Then
                                gCallback.IREvent(CInt(sTemp2))
                            Else
                                xapGlobal.hsWritelog("draviNor", "IR Receive " & sTemp & "/Loc " & sTemp2 & " not recognized as Homeseer IR device")
                            End If
                        End If

                    End If

                Next
            End If

        Catch ex As Exception
            xapGlobal.hsWritelogEx("draviNor", "ActOnIR", ex.Message)
        End Try

    End Function
    ''' <summary>
    ''' Returns True for class homeseer.command. It calls the method named in "command" on a new
    ''' HSApplication through late binding, passing data1, data2 and so on as string arguments until
    ''' the first empty one. gHomeseerCommand records a readable form of that call.
    ''' </summary>
    Private Function ActOnHomeseerCommand() As Boolean
        Try
            If sClass = "homeseer.command" Then
                ActOnHomeseerCommand = True
                For iSection = 0 To iSectionUbound
                    If SectionName(iSection) = "homeseer.command" Then
                        Dim sCommand As String
                        Dim sData(8) As String
                        Dim a As Short
                        sCommand = SectionDictionary(iSection).Item("command")
                        ' The call text starts as the bare command name, and arguments are
                        ' appended as they are read.
                        gHomeseerCommand = sCommand
                        If sCommand <> "" Then
                            ' If a key is missing, TryGetValue leaves sData(a) as Nothing. In VB,
                            ' Nothing = "" is True, so a missing key ends the argument list just
                            ' as an empty value does.
                            For a = 0 To 8
                                SectionDictionary(iSection).TryGetValue("data" & CStr(a + 1), sData(a))
                                If sData(a) = "" Then
                                    Dim hsa As HSApplication
                                    hsa = New HSApplication
                                    ' The closing parenthesis is added only when at least one
                                    ' argument was appended. For example, with command "Foo",
                                    ' data1 "x", data2 "y" and data3 absent, the text grows
                                    ' "Foo(x" then "Foo(x,y", and at a=2 it becomes "Foo(x,y)" and
                                    ' the call is made with two arguments.
                                    If Not a = 0 Then gHomeseerCommand = gHomeseerCommand & ")"
                                    ' At this point a equals the number of arguments collected.
                                    ' Each case builds an array of exactly that length, so the
                                    ' late-bound call sees the right argument count.
                                    Select Case a
                                        Case 0
                                            ' An unknown method or a mismatched argument list
                                            ' throws into the catch, which logs it and skips any
                                            ' later sections.
                                            CallByName(hsa, sCommand, CallType.Method)
                                        Case 1
                                            CallByName(hsa, sCommand, CallType.Method, New Object() {sData(0)})
                                        Case 2
                                            CallByName(hsa, sCommand, CallType.Method, New Object() {sData(0), sData(1)})
                                        Case 3
                                            CallByName(hsa, sCommand, CallType.Method, New Object() {sData(0), sData(1), sData(2)})
                                        Case 4
                                            CallByName(hsa, sCommand, CallType.Method, New Object() {sData(0), sData(1), sData(2), sData(3)})
                                        Case 5
                                            CallByName(hsa, sCommand, CallType.Method, New Object() {sData(0), sData(1), sData(2), sData(3), sData(4)})
                                        Case 6
                                            CallByName(hsa, sCommand, CallType.Method, New Object() {sData(0), sData(1), sData(2), sData(3), sData(4), sData(5)})

                                        Case 7
                                            CallByName(hsa, sCommand, CallType.Method, New Object() {sData(0), sData(1), sData(2), sData(3), sData(4), sData(5), sData(6)})
                                        ' This case is reached only with a = 8, which means eight
                                        ' arguments.
                                        Case Else
                                            CallByName(hsa, sCommand, CallType.Method, New Object() {sData(0), sData(1), sData(2), sData(3), sData(4), sData(5), sData(6), sData(7)})
                                    End Select
                                    hsa = Nothing
                                    Exit For
                                End If
                                If a = 0 Then
                                    gHomeseerCommand = gHomeseerCommand & "(" & sData(a)
                                Else
                                    gHomeseerCommand = gHomeseerCommand & "," & sData(a)
                                End If
                            Next
                        End If
                    End If
                Next
            Else
                ' Only other classes return False. In the branch above, True is set before the
                ' loop, so an exception there still returns True.
                ActOnHomeseerCommand = False
            End If
        Catch ex As Exception
            xapGlobal.hsWritelogEx("draviNor", "ActOnHomeseerCommand", ex.Message)
        End Try

    End Function

End Class
