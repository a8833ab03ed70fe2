Option Strict Off
Option Explicit On

Partial Public Class ProcessMessage

	Private Sub SetRawData(ByVal sData As String, ByVal sDC As String)

		Dim iData As Integer

		Try

			If XapAppModule.gEnableStatus = True Then
				hsCommon.hs.SetDeviceStatus(sDC, hsCommon.UON)
				SyncLock (hsCommon.DeviceOffCollection.SyncRoot)
					If hsCommon.DeviceOffCollection.ContainsKey(sDC) = False Then
						' Only adds when absent, so a device already waiting to switch off keeps
						' its first deadline, ten seconds after it was queued.
						hsCommon.DeviceOffCollection.Add(sDC, DateAdd(DateInterval.Second, 10, Now))
					End If
				End SyncLock
				hsCommon.gXap.EnableOffTimer()
			End If

			' Val reads only the leading number and gives 0 when there is none, so "21.7C" stores
			' 22 after rounding to Integer.
			iData = Val(sData)  'convert string representation to integer

			If hsCommon.hs.devicevalue(sDC) <> iData Then
				hsCommon.hs.SetDeviceValue(sDC, iData)
			End If

			' The last-change time moves only when the text changes, not when only the value
			' changes.
			If hsCommon.hs.DeviceString(sDC) <> sData Then
				hsCommon.hs.SetDeviceString(sDC, sData)
				hsCommon.hs.SetDeviceLastChange(sDC, Now)
			End If

		Catch ex As Exception
			hsWritelogEx("draviNor", "SetRawData", ex.Message)
		End Try
	End Sub

	Private Sub SetHeartbeat(ByVal sDC As String)

		Dim iData As Integer
		Dim sdata As String
		Try
			If XapAppModule.gEnableStatus = True Then
				hsCommon.hs.SetDeviceStatus(sDC, hsCommon.UON)
				SyncLock (hsCommon.DeviceOffCollection.SyncRoot)
					If Not hsCommon.DeviceOffCollection.ContainsKey(sDC) Then hsCommon.DeviceOffCollection.Add(sDC, DateAdd(DateInterval.Second, 10, Now))
				End SyncLock
				hsCommon.gXap.EnableOffTimer()
			End If

			' The value counts heartbeats, rising by one for each message.
			iData = hsCommon.hs.DeviceValue(sDC) + 1
			hsCommon.hs.SetDeviceValue(sDC, iData)

			sdata = "Interval = " + sInterval
			If hsCommon.hs.DeviceString(sDC) <> sdata Then
				hsCommon.hs.SetDeviceString(sDC, sdata)
			End If

			' Stamped on every heartbeat, even when the interval text is unchanged.
			hsCommon.hs.SetDeviceLastChange(sDC, Now)


		Catch ex As Exception
			hsWritelogEx("draviNor", "SetHeartbeat", ex.Message)
		End Try
	End Sub

	Private Function ActOnX10() As Boolean
		'xap-x10 messages use the device name as a part of the message header, so we don't look for a specific device

		'returns true if handled a x10 message class

		Dim i As Integer
		Dim sValue As String
		Dim sDataVariable1, sDataVariable2, sCount As String
		Dim j As Integer
		Dim k As Short
		Dim sHC As String
		Dim sUnit As String

		Try
			ActOnX10 = False  'set to true as soon as we find that this is an x10 message
			Dim cookie As Object

			'we want to allow an xap-x10.request to turn on a device even if device control is disabled
			If XapAppModule.gX10Receive Then
				If LCase(sClass) = "xap-x10.event" Then
					ActOnX10 = True
					For i = 0 To iSectionUbound
						If SectionName(i) = "xap-x10.event" Then
							sUnit = SectionDictionary(i)("device")
							sHC = Left(sUnit, 1)
							' For device "A1,A2" the house code is "A" and the unit becomes "1+2".
							sUnit = Replace(Replace(Mid(sUnit, 2), ",", "+"), sHC, "")  'replace commas with +, delete HC

							If SectionDictionary(i).ContainsKey("count") Then
								sCount = SectionDictionary(i)("count")
							Else : sCount = "0"
							End If

							If SectionDictionary(i).ContainsKey("data1") Then
								sDataVariable1 = SectionDictionary(i)("data1")
							Else : sDataVariable1 = "0"
							End If

							' k stays -1 for an event not found in gArrX10Command, and that
							' section is skipped; the table entries must be lowercase to match.
							k = -1
							sValue = LCase(SectionDictionary(i)("event"))
							For j = 0 To UBound(hsCommon.gArrX10Command)
								If hsCommon.gArrX10Command(j) = sValue Then
									k = j
									Exit For
								End If
							Next j

							If k >= 0 Then
								hsCommon.gCallback.X10Event(sHC & sUnit, sHC, k, sCount, sDataVariable1)
							End If

						End If
					Next
				End If
			End If

			' This amounts to gX10Enabled Or gX10ReceiveRequest.
			If hsCommon.gX10Enabled Or (XapAppModule.gX10ReceiveRequest And Not hsCommon.gX10Enabled) Then
				If LCase(sClass) = "xap-x10.request" Then
					ActOnX10 = True
					For i = 0 To iSectionUbound
					If SectionName(i) = "xap-x10.request" Then
						sUnit = SectionDictionary(i)("device")
						sHC = Left(sUnit, 1)
						sUnit = Replace(Replace(Mid(sUnit, 2), ",", "+"), sHC, "")  'replace commas with +, delete HC

						If SectionDictionary(i).ContainsKey("count") Then
							sCount = SectionDictionary(i)("count")
						Else : sCount = "0"
						End If

						If SectionDictionary(i).ContainsKey("data1") Then
							sDataVariable1 = SectionDictionary(i)("data1")
						Else : sDataVariable1 = "0"
						End If

						If SectionDictionary(i).ContainsKey("data2") Then
							sDataVariable2 = SectionDictionary(i)("data2")
						Else : sDataVariable2 = "0"
						End If

						k = -1
						sValue = LCase(SectionDictionary(i)("command"))
						For j = 0 To UBound(hsCommon.gArrX10Command)
							If hsCommon.gArrX10Command(j) = sValue Then
								k = j
								Exit For
							End If
						Next j

						If k >= 0 Then
							'If the X10 commands are being passed to us, send this to the interface module for processing first
							If XapAppModule.gX10PassthroughObject IsNot Nothing Then
								Dim sDevRef As String = sHC & sUnit
								Dim iDevice As Integer = hsCommon.hsDeviceExists(sDevRef)
								If iDevice > -1 Then
									cookie = hsCommon.hsGetDevice(iDevice)
								Else
									cookie = Nothing
								End If

								' The pass-through is called only for house codes listed in
								' gX10PassthroughHC, compared without case, and cookie is Nothing
								' when no device has that address.
								If InStr(1, XapAppModule.gX10PassthroughHC, sHC, vbTextCompare) > 0 Then
									' A count or data value outside the Short range throws, and
									' the message is only logged.
									XapAppModule.gX10PassthroughObject.exec(cookie, sHC, sUnit, k, CShort(Val(sCount)), CShort(Val(sDataVariable1)), CShort(Val(sDataVariable2)))
								End If
								cookie = Nothing
							End If

							' This runs after the pass-through, so both can act on the same
							' request.
							If hsCommon.gX10Enabled = True Then
								'so now we fire the gX10Callback event with all the details
								hsCommon.gCallback.X10Event(sHC & sUnit, sHC, k, sCount, sDataVariable1)
							Else
								'we can't change the device state, so just push the X10 command to the device
								If SectionDictionary(i).ContainsKey("count") Then
									sCount = SectionDictionary(i)("count")
									If SectionDictionary(i).ContainsKey("data1") Then
										sDataVariable1 = SectionDictionary(i)("data1")
										hsCommon.hs.ExecX10(sHC & sUnit, sValue, Val(sCount), Val(sDataVariable1))
									Else
										hsCommon.hs.ExecX10(sHC & sUnit, sValue, Val(sCount))
									End If
								Else
									hsCommon.hs.ExecX10(sHC & sUnit, sValue)
								End If
							End If
						End If
					End If
					Next
				End If
			End If

		Catch ex As Exception
			hsWritelogEx("draviNor", "ActOnX10", ex.Message)
		End Try
	End Function

End Class
