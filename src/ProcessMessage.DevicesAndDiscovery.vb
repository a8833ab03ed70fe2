#Region "Imports"
Imports HSPI_DRAVINOR.xapGlobal
Imports HSPI_DRAVINOR.xAPReport
Imports HSPI_DRAVINOR.HSCommon
#End Region

Partial Public Class ProcessMessage

#Region "Basic or Simple Control"
    ''' <summary>
    ''' Returns True for any homeseer.event message whose first section is event.log, whether or not
    ''' anything is written, so the caller treats it as handled. Every other message returns False
    ''' at once.
    ''' </summary>
    Private Function ActOnWritelog() As Boolean

        Dim sTypeLocal As String
        Dim sDataLocal As String

        Try

            If sClass = "homeseer.event" And SectionName(0) = "event.log" Then
                ActOnWritelog = True
            Else
                ActOnWritelog = False
                Exit Function
            End If

            ' When forwarding is turned off, the message still counts as handled but is dropped.
            If gToWritelog = False Then
                Exit Function
            End If

            sTypeLocal = ""
            sDataLocal = ""

            ' A missing type or data key leaves an empty string, and both values are lowercased
            ' before use.
            If SectionDictionary(0).ContainsKey("type") Then
                sTypeLocal = LCase(SectionDictionary(0)("type"))
            End If
            If SectionDictionary(0).ContainsKey("data") Then
                sDataLocal = LCase(SectionDictionary(0)("data"))
            End If

            ' Entries whose type begins with sXapSourceLC are skipped. Any other entry is written
            ' under a heading of the sender's source, a >, and the type, so sender a.b.c with type
            ' x.y gives a.b.c>x.y.
            If Not Left(sTypeLocal, Len(sXapSourceLC)) = sXapSourceLC Then
                ' gDontSendWritelog is raised only for this one hsWritelog call and lowered right
                ' after it.
                gDontSendWritelog = True
                hsWritelog(sSourceCase & ">" & sTypeLocal, sDataLocal)
                gDontSendWritelog = False
            End If

        Catch ex As Exception
            Call hsWritelogEx("draviNor", "ActOnWritelog", ex.Message)
        End Try

    End Function

    '**************************************************************************
    '           Heartbeat
    '**************************************************************************
    ' Heartbeat
    '.tag=event
    '.class=homeseer.event
    '[0]
    '.inifile=hsevent.ini
    '.section=8334ad00.my_staircase.hbeat
    '
    Private Function ActOnHeartbeat() As Boolean

        Dim iSenderSection As Short
        Dim sSourceLocal As String
        Dim xHBTemp As xAPReport

        Try

            'We want data in the CASE that the sender gave, but the source is case sensitive
            sSourceLocal = sSourceCase & ":" & sClass & ":hbeat"

            'check if source in raw data
            If xAPRawDictionary.ContainsKey(sSourceLocal) Then
                ' The lookup key joins the sender's source, the class and hbeat with colons, so a
                ' sender that sends heartbeats under two classes gets two entries.
                xHBTemp = xAPRawDictionary.Item(sSourceLocal)
                'If accepted device then update the heartbeat
                If xHBTemp.Accept = True Then
                    ' Only an entry marked Accept updates a device, through the device code stored
                    ' in its DC; a known but unaccepted sender is ignored.
                    Call SetHeartbeat(xHBTemp.DC)
                End If

                xHBTemp = Nothing

            Else
                ' not in raw data so add heartbeat to raw data
                If gDisableNewDevices = False Then
                    ' An unknown sender is recorded as a new entry unless gDisableNewDevices is
                    ' set; in that case its heartbeat is dropped.
                    Call AddHeartbeat(sSourceLocal)
                End If

            End If

            ' True is returned on every path that does not throw, including an ignored or
            ' unrecorded sender.
            ActOnHeartbeat = True

        Catch ex As Exception
            Call hsWritelogEx("draviNor", "ActOnHeartbeat " & _
                "Section=" & CStr(iSenderSection) & _
                ", UboundSection=" & CStr(UBound(SectionDictionary)), ex.Message)

            ActOnHeartbeat = False
        End Try

    End Function


    '**************************************************************************
    '           Device Stuff
    '**************************************************************************
    Private Function ActOnDevice() As Boolean

        Dim bBadSectionName As Boolean
        Dim sAction As String
        Dim sRef As String
        Dim hsDevice As Object = Nothing
        Dim dvref As Object
        Dim iIndex As Integer
        Dim sCommand As String
        Dim sProperty As String
        Dim sValue As String
        Dim index As Integer
        Dim kvp As KeyValuePair(Of String, String)
        Dim sxKey As String

        Try

            sAction = ""
            sRef = ""
            bBadSectionName = False

            hsDevice = Nothing

            ' Any homeseer.device message returns True. The loop then visits every section and
            ' acts on device.action, device.state and device.notification, ignoring other
            ' sections. An exception in one section ends the loop, so later sections are not
            ' processed.
            If sClass = "homeseer.device" Then
                ActOnDevice = True
            Else
                ActOnDevice = False
                Exit Function
            End If

            For index = 0 To UBound(SectionDictionary)

                If SectionName(index) = "device.action" Then

                    sAction = ""
                    sRef = ""
                    If SectionDictionary(index).ContainsKey("action") Then
                        sAction = LCase(SectionDictionary(index).Item("action"))
                    End If
                    If SectionDictionary(index).ContainsKey("device") Then
                        sRef = LCase(SectionDictionary(index).Item("device"))
                    End If

                    If sAction <> "" And sRef <> "" Then

                        ' Every action, add included, runs only when sRef is already known. For an
                        ' unknown address, xapDeviceExists sends a Device.Query and this section
                        ' does nothing more.
                        If xapDeviceExists(sRef) = True Then
                            If sAction = "add" Then
                                ' A missing value key leaves sValue as Nothing, which names the
                                ' new device just New followed by a space.
                                SectionDictionary(index).TryGetValue("value", sValue)
                                hsDevice = hs.NewDeviceEx("New " & (sValue))
                            ElseIf sAction = "delete" Then

                                iIndex = hsDeviceExists(sRef)
                                If iIndex > -1 Then
                                    ' The device is deleted by its ref, which is found from the
                                    ' address in sRef.
                                    hs.DeleteDevice(hsGetDevice(iIndex).ref)
                                End If

                            ElseIf sAction = "edit" Then
                                iIndex = hsDeviceExists(sRef)
                                If iIndex > -1 Then
                                    ' Edit only fetches the device; the change itself is the
                                    ' property and value pair applied below.
                                    hsDevice = hsGetDevice(iIndex)
                                End If

                            ElseIf sAction = "devicecode" Then

                                iIndex = hsDeviceExists(sRef)

                                If iIndex > -1 Then
                                    ' Item throws when the value key is missing, and that ends the
                                    ' whole message. A value of B12 sets hc to B and DC to 12.
                                    sValue = SectionDictionary(index).Item("value")

                                    dvref = hsGetDevice(iIndex)

                                    dvref.hc = UCase(Left(sValue, 1))
                                    dvref.DC = Mid(sValue, 2)

                                    dvref = Nothing

                                End If

                            End If


                        End If  'xapdeviceexists




                    End If

                    ' Only add and edit leave a device here, so a property and value pair is
                    ' applied only for those actions. hsDevice is then cleared so the next section
                    ' starts without one.
                    If hsDevice IsNot Nothing Then

                        If SectionDictionary(index).ContainsKey("property") And _
                            SectionDictionary(index).ContainsKey("value") Then

                            sProperty = SectionDictionary(index).Item("property")
                            sValue = SectionDictionary(index).Item("value")
                            ' SetProperty logs its own failures, so a rejected property does not
                            ' stop the loop.
                            Call SetProperty(hsDevice, sProperty, sValue)

                        End If

                        hsDevice = Nothing

                    End If

                ElseIf SectionName(index) = "device.state" Then

                    ' The address is used as sent, not lowercased as in device.action, and a
                    ' missing key leaves it Nothing.
                    SectionDictionary(index).TryGetValue("device", sRef)

                    If xapDeviceExists(sRef) = True Then
                        SectionDictionary(index).TryGetValue("property", sCommand)
                        sCommand = LCase(sCommand)
                        SectionDictionary(index).TryGetValue("value", sValue)

                        ' lastchange sets the given date when it parses. Status, string and value
                        ' stamp the current time instead, and time stamps nothing.
                        If sCommand = "lastchange" Then
                            If IsDate(sValue) = True Then
                                hs.SetDeviceLastChange(sRef, CDate(sValue))
                            End If

                        ElseIf sCommand = "status" Then
                            If IsNumeric(sValue) = True Then
                                ' IsNumeric accepts values such as 40000 or 1.5, but CShort throws
                                ' above 32767, which ends the message. A value of 1.5 rounds to 2.
                                hs.SetDeviceStatus(sRef, CShort(sValue))
                                hs.SetDeviceLastChange(sRef, Now())
                            End If

                        ElseIf sCommand = "string" Then
                            hs.SetDeviceString(sRef, sValue)
                            hs.SetDeviceLastChange(sRef, Now())

                        ElseIf sCommand = "value" Then
                            ' Unlike status, value has no numeric check: Val turns text without a
                            ' leading number into 0, and that 0 is reported as the device's value.
                            gCallback.ValueChangeEvent(sRef, CInt(Val(sValue)))
                            hs.SetDeviceLastChange(sRef, Now())

                        ElseIf sCommand = "time" Then

                            If IsNumeric(sValue) = True Then
                                hs.SetDeviceTime(sRef, CInt(sValue))
                            End If

                        End If


                    End If


                ElseIf SectionName(index) = "device.notification" Then

                    If SectionDictionary(index).ContainsKey("device") Then

                        ' The address is uppercased. A missing device is created under the name
                        ' xapTemp before its address is set from sRef, so a notification for an
                        ' unknown address creates a device.
                        sRef = UCase(SectionDictionary(index).Item("device"))
                        iIndex = hsDeviceExists(sRef)
                        If iIndex = -1 Then
                            iIndex = hsNewDevice("xapTemp")
                        End If

                        hsDevice = hsGetDevice(iIndex)

                        ' For A5 the house code is A and the device code is 5.
                        hsDevice.hc = Left(sRef, 1)
                        hsDevice.DC = Mid(sRef, 2)

                        ' Keys are applied in the dictionary's order. device is skipped;
                        ' devicestring, devicestatus, devicevalue and devicelastchange act through
                        ' the address; any other key goes to SetProperty as a property name, where
                        ' unknown names are ignored.
                        For Each kvp In SectionDictionary(index)
                            sxKey = LCase(kvp.Key)

                            If sxKey = "device" Then
                            ElseIf sxKey = "devicestring" Then
                                hs.SetDeviceString(sRef, kvp.Value)
                            ElseIf sxKey = "devicestatus" Then
                                ' Val gives 0 for non-numeric text, and a number outside the Short
                                ' range throws and ends the message.
                                hs.SetDeviceStatus(sRef, CShort(Val(kvp.Value)))
                            ElseIf sxKey = "devicevalue" Then
                                gCallback.ValueChangeEvent(sRef, CInt(Val(kvp.Value)))
                            ElseIf sxKey = "devicelastchange" Then

                                If IsDate(kvp.Value) = True Then
                                    hs.SetDeviceLastChange(sRef, CDate(kvp.Value))
                                End If

                            Else

                                Try
                                    Call SetProperty(hsDevice, kvp.Key, kvp.Value)
                                Catch
                                End Try

                            End If

                        Next
                        hsDevice = Nothing


                    End If

                End If  'device.state

            Next



        Catch ex As Exception
            Call hsWritelogEx("draviNor", "ActOnDevice", ex.Message)
        End Try

    End Function
#End Region

    ''' <summary>
    ''' Records a heartbeat sender once, keyed by the full source string. The name is the part
    ''' before the first colon with dots turned into underscores, so a.b.c:x.y:hbeat is named a_b_c.
    ''' Accept starts False, so ActOnHeartbeat updates no device until Accept is set.
    ''' </summary>
    Private Sub AddHeartbeat(ByVal sSourceLocal As String)

        Dim xTemp As xAPReport
        Dim idot As Integer
        Dim sJustDevice As String

        Try

            If xAPRawDictionary.ContainsKey(sSourceLocal) = True Then
                Exit Sub
            End If

            xTemp = New xAPReport

            With xTemp
                idot = InStr(sSourceLocal, ":")
                If idot = 0 Then
                    sJustDevice = sSourceLocal
                Else
                    sJustDevice = Left(sSourceLocal, idot - 1)
                End If

                .Source = sSourceLocal
                .Location = "heartbeat"
                .Name = Replace(sJustDevice, ".", "_")
                .FunctionType = "hbeat"
                .Channel = ""
                .Subaddress = ""
                .Controllable = False
                .index = sUniqueIdentifier
                .DC = ""
                .Reject = False
                .Accept = False
                .DetectedDate = Now()

            End With

            ' Add throws on a key that is already present, and that failure is only logged.
            xAPRawDictionary.Add(sSourceLocal, xTemp)

            Call UpdateDatabase(xTemp, "xAP_OTHER")

            If gDebugLog = True Then
                Call hsWritelog("draviNor Debug", "AddHeartbeat " & _
                    "Source=" & sSourceLocal)
            End If

        Catch ex As Exception
            Call hsWritelogEx("draviNor", "AddHeartbeat", ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Records a source of the form sender:subaddress and stores nothing when there is no colon.
    ''' The subaddress is split on dots into location, name, function type and channel.
    ''' </summary>
    Private Sub AddRaw(ByVal sSourceLocal As String, ByVal sUID As String, ByVal bControllable As Boolean)

        Dim xTemp As xAPReport
        Dim sItem() As String
        Dim idot As Integer

        Try

            If xAPRawDictionary.ContainsKey(sSourceLocal) = True Then
                Exit Sub
            End If

            idot = InStr(sSourceLocal, ":")
            If idot = 0 Then
                Exit Sub
            End If

            xTemp = New xAPReport

            With xTemp
                .Source = Left(sSourceLocal, idot - 1)
                sItem = Mid(sSourceLocal, idot + 1).Split(New Char() {"."c})
                ' ReDim Preserve fixes four slots. Missing parts become Nothing, and parts past
                ' the fourth are dropped and survive only in Subaddress. For room.lamp.level the
                ' Channel is Nothing; for a.b.c.d.e it is d.
                ReDim Preserve sItem(3)

                .Location = sItem(0)
                .Name = sItem(1)
                .FunctionType = sItem(2)
                .Channel = sItem(3)
                .Subaddress = Mid(sSourceLocal, idot + 1)
                .Controllable = bControllable
                .index = sUID
                .DC = ""
                .Reject = False
                .Accept = False
                .DetectedDate = Now()

            End With

            ' Messages from one new source can arrive on overlapping receive threads.
            SyncLock xAPRawDictionary
                ' The key is checked again inside the lock because another thread may have added
                ' it after the first check.
                If xAPRawDictionary.ContainsKey(sSourceLocal) = True Then Exit Sub
                xAPRawDictionary.Add(sSourceLocal, xTemp)
            End SyncLock

            ' The database update runs outside the lock and only for the thread that added the
            ' entry, since any other thread has already left at the check above.
            Call UpdateDatabase(xTemp, "xAP_OTHER")

            If gDebugLog = True Then
                Call hsWritelog("draviNor Debug", "AddRaw " & _
                    "Source=" & sSourceLocal)
            End If

        Catch ex As Exception
            Call hsWritelogEx("draviNor", "AddRaw", ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Uses the same parsing as AddRaw, but the entry goes to xAPReportingDictionary with the given
    ''' maximum level and is stored under the xAPBSC category. Each source is added once, and a
    ''' source without a colon is ignored.
    ''' </summary>
    Private Sub AddBSC(ByVal sSourceLocal As String, _
    ByVal sUID As String, _
    ByVal bControllable As Boolean, _
    ByVal sMaxLevel As String)

        Dim sItem() As String
        Dim idot As Integer
        Dim xTemp As xAPReport

        Try

            If xAPReportingDictionary.ContainsKey(sSourceLocal) = True Then
                Exit Sub
            End If

            idot = InStr(sSourceLocal, ":")
            If idot = 0 Then
                Exit Sub
            End If

            xTemp = New xAPReport

            With xTemp
                .Source = Left(sSourceLocal, idot - 1)
                sItem = Mid(sSourceLocal, idot + 1).Split(New Char() {"."c})
                ReDim Preserve sItem(3)
                .Location = sItem(0)
                .Name = sItem(1)
                .FunctionType = sItem(2)
                .Channel = sItem(3)
                .Subaddress = Mid(sSourceLocal, idot + 1)
                .Controllable = bControllable
                .index = sUID
                .MaxLevel = sMaxLevel
                .DC = ""
                .Reject = False
                .Accept = False
                .DetectedDate = Now()

            End With

            xAPReportingDictionary.Add(sSourceLocal, xTemp)

            If gDebugLog = True Then
                Call hsWritelog("draviNor Debug", "AddBSC " & _
                    "Source=" & sSourceLocal)
            End If

            ' Here the debug line is written before the database update, the reverse of the order
            ' in AddRaw and AddHeartbeat.
            Call UpdateDatabase(xTemp, "xAPBSC")

        Catch ex As Exception
            Call hsWritelogEx("draviNor", "AddBSC", ex.Message)
        End Try

    End Sub

End Class
