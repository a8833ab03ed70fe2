#Region "Imports"
Imports System.Net.Sockets
#End Region

Partial Public Class ProcessMessage


#Region "Query Functions"
    ''' <summary>
    ''' Returns True only when HomeSeer already knows the device. A missing device, or any
    ''' exception, returns the default False, even when a query is sent.
    ''' </summary>
    Private Function xapDeviceExists(ByVal sDevice As String) As Boolean
        Try

            Dim index As Integer = hsCommon.hsDeviceExists(sDevice)


            If index > -1 Then
                Return True
            Else
                If Len(sDevice) > 1 Then ' Only query the device list if more than 1 character is passed in.  We dont want to query when a wild card is defined
                    ' The query only asks the network for the device. This call still returns
                    ' False, so the device can exist on a later check at the earliest. Chr(1)
                    ' separates the field name from its value.
                    xapGlobal.SendXap(sSourceCase, "Homeseer.Device", "Device.Query", "Device" & Chr(1) & sDevice, "", "")
                End If
            End If

        Catch ex As Exception
            xapGlobal.hsWritelog("draviNor", "xapDeviceExists")
        End Try
    End Function
#End Region

#Region "SetProperty"
    Private Sub SetProperty(ByVal dv As Object, ByVal sProperty As String, ByVal sValue As String)


        Dim sResults As String
        Try

            ' Matching is case-insensitive. Unknown properties and "customstatus" are accepted and
            ' silently ignored.
            Select Case LCase(sProperty)
                Case "buttons"
                    dv.buttons = sValue
                Case "can_dim"
                    dv.can_dim = CBool(sValue)
                Case "customstatus"
                Case "dc" ' Command issued to a Devices device code
                    dv.DC = sValue
                Case "dev_type_string" ' Homeseer Type i.e. Incadecent Light, or Thermostat
                    dv.dev_type_string = sValue
                Case "hc"
                    If dv.interface <> "" Then ' If it is definesd as something, we are trying to redefine it to something and we need to see if another xH device owns it.  If the interface is blank, then this is the last command necessary to define the interface device
                        ' The INI key is the character code of the first letter, upper-cased, so
                        ' "a" and "A" both use key "65". An empty value makes Asc throw, which is
                        ' only logged.
                        sResults = hs.GetIniSetting("Interface", CStr(Asc(UCase(sValue))), "", "draviNorSettings.ini")
                        If LCase(sResults) = "" Then ' No Interface currentlys owns it
                            hs.SaveIniSetting("Interface", CStr(Asc(UCase(sValue))), dv.interface, "draviNorSettings.ini")
                            dv.hc = UCase(sValue)
                        Else
                            ' A code recorded under this plug-in's own name counts as free, the
                            ' same as one owned by this interface.
                            If (LCase(sResults) <> LCase(dv.interface)) And (LCase(sResults) <> LCase("draviNor")) Then ' If another device owns it
                                xapGlobal.hsWritelog("draviNor", "House Code " & UCase(sValue) & " already belongs to " & sResults & " and cannot be used by " & dv.interface)
                            Else
                                dv.hc = UCase(sValue)
                            End If
                        End If
                    Else
                        dv.hc = UCase(sValue)
                    End If
                Case "interface"
                    If dv.hc <> "" Then
                        ' House code ownership is checked against the requested interface name
                        ' before the interface is replaced.
                        sResults = hs.GetIniSetting("Interface", CStr(Asc(UCase(dv.hc))), "", "draviNorSettings.ini")
                        If LCase(sResults) <> "" Then ' Not Blank
                            If (LCase(sResults) <> LCase(sValue)) And (LCase(sResults) <> LCase("draviNor")) Then
                                xapGlobal.hsWritelog("draviNor", "Interface for House Code " & UCase(dv.hc) & " already belongs to " & sResults & " and cannot be used by " & sValue)
                            Else
                                ' The device interface is always stored as "draviNor", while
                                ' the INI keeps the requested interface name as the owner.
                                dv.interface = "draviNor"
                            End If
                        Else
                            hs.SaveIniSetting("Interface", CStr(Asc(UCase(dv.hc))), sValue, "draviNorSettings.ini")
                            dv.interface = "draviNor"
                        End If
                    Else
                        dv.interface = "draviNor"
                    End If
                Case "iomisc"
                    dv.iomisc = sValue
                Case "iotype"
                    ' Val reads leading digits and gives 0 for text ("12ab" gives 12). CShort
                    ' throws above 32767, and the exception is only logged.
                    dv.iotype = CShort(Val(sValue))
                Case "location"
                    dv.Location = sValue
                Case "misc"
                    dv.misc = CInt(Val(sValue))
                Case "name" ' name
                    dv.Name = sValue
                Case "ref" 'Refereence
                    dv.ref = CInt(Val(sValue))
                Case "res1" 'Res1
                    dv.res1 = CInt(Val(sValue))
                Case "sldim" 'Dim Status
                    dv.sldim = CShort(Val(sValue))
                Case "status" 'Status
                    dv.Status = CShort(Val(sValue))
                Case "status_support"
                    dv.status_support = CBool(sValue)
                Case "supports_cool_setpoint"
                    dv.status_cool_setpoint = CBool(sValue)
                Case "tag" 'Tag
                    dv.Tag = CShort(Val(sValue))
                Case "tag1" 'Tag1
                    dv.tag1 = CShort(Val(sValue))
                Case "time_off" ' Time Off - Time since the device has been off until it has been turned on
                    dv.time_off = CInt(Val(sValue))
                Case "time_on" 'Time On - Time since the device has been on until it has been turned off
                    dv.time_on = CInt(Val(sValue))
                Case "ui_action"
                    dv.ui_action = sValue
                Case "values"
                    dv.values = sValue
                Case "zwave_nodeid"
                    dv.zwave_nodeid = CShort(Val(sValue))
                Case "zwave_nodetype"
                    dv.zwave_nodetype = CShort(Val(sValue))
                Case "zwave_pollrate"
                    dv.zwave_pollrate = CShort(Val(sValue))
                Case "zwave_polltimer"
                    dv.zwave_polltimer = CShort(Val(sValue))
                Case Else ' Unknown
            End Select

            ' This clears only the local reference. The caller's device object keeps the values
            ' set above.
            dv = Nothing
        Catch ex As Exception
            xapGlobal.hsWritelog("draviNor", "Set Property")
        End Try
    End Sub
#End Region


End Class
