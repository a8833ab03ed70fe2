' Shared globals and helpers: module fields hold the host object (hs), the xAP stack and the
' case-insensitive lookup dictionaries, which InitHW creates, so InitHW must run before anything
' reads them. InitHW resets state, brings up xAP and the database only when the X10, IR and IO
' flags are all off, registers the link pages listed in the settings file, then registers events.
' Device helpers wrap host calls so that a failure becomes a log entry plus a sentinel (-1,
' Nothing or an empty string) instead of an exception. The create functions build codes from a
' house-code character and a unit number from 1 to 99, and mark new devices virtual.
Imports System.IO
Imports System.Text
Module hsCommon
	
	' flags for which direction to search for an unused device
	Public Const FORWARD As Boolean = False
	Public Const BACKWARD As Boolean = True
	
	Public gHouseCodeString As String ' string of all house codes this interface uses (example  ABCDEFGHIJKLMNOP)
	Public gBaseCode As String
    ''' <summary>
    ''' InitHW starts xAP only while all three of these flags are False, then sets gIOEnabled to
    ''' True itself, so a later InitHW call skips the xAP block.
    ''' </summary>
    Public gX10Enabled As Boolean
    Public gIREnabled As Boolean
    Public gIOEnabled As Boolean
    ''' <summary>
    ''' GetNewHouseCode calls GetNextFreeIOCode on this object and treats the result as a character
    ''' code.
    ''' </summary>
    Public gCallback As Object ' reference to the callback object
	
	''' <summary>
	''' When True, hsDeviceExists logs every lookup together with the reference it got.
	''' </summary>
	Public gDebugLog As Boolean
	''' <summary>
	''' The create functions compare against this: only devices in this house code get the plugin's
	''' interface name, and all others get an empty interface.
	''' </summary>
	Public gHouseCode As String ' plugin house code
	''' <summary>
	''' InitHW sets this once its xAP block finishes, whether or not the xAP port opened.
	''' </summary>
	Public gInitializationComplete As Boolean
	
    ' homeseer object references
    Public hs As Object
    Public mm As Object
    ''' <summary>
    ''' InitHW registers this object as the xAP new-message callback.
    ''' </summary>
    Public oMe As Object
	
	Public Const ERR_NONE As Short = 0
	Public Const ERR_SEND As Short = 1
	Public Const ERR_INIT As Short = 2
	
	
	' system level constants used for various HS functions
	Public Const ForAppending As Short = 8
	Public Const ForReading As Short = 1
	Public hsVersion As Integer

	' rTriggerEnable Flags
	Public gTriggerEnable As Integer

    Public gPageBuilder As StringBuilder

    Public gWaitForBSCQuery As Boolean

	''' <summary>
	''' Maps a value from 0 to 15 to its uppercase hex digit, e.g. gArrHex(11) is "B"; any other
	''' index is out of range.
	''' </summary>
	Public gArrHex() As String = {"0", "1", "2", "3", "4", "5", "6", "7", "8", "9", "A", "B", "C", "D", "E", "F"}
	Public gLastTimeReceived As Date
	Public gBackupTime As Boolean
	Public gBackupTimeActive As Boolean
	Public gHomeseerCommand As String
	Public gBSCShortName As Boolean
	''' <summary>
	''' InitHW fills these from comma lists, six segment names with a "0" or "1" default at the same
	''' index.
	''' </summary>
	Public arrBSCSegmentName As Object
	Public arrBSCSegmentDefault As Object
	Public gBSCNameSegment() As Boolean
	
    ''' <summary>
    ''' The values are distinct bits, so they combine with Or: X10 plus IO gives 5.
    ''' </summary>
    Public Const CA_NONE As Short = 0
    Public Const CA_X10 As Short = 1
    Public Const CA_IR As Short = 2
    Public Const CA_IO As Short = 4

    ''' <summary>
    ''' Each value is a single bit from 1 to 256, so several event types fit in one mask.
    ''' </summary>
    Public Const EV_TYPE_X10 As Short = &H1S
    Public Const EV_TYPE_LOG As Short = &H2S
    Public Const EV_TYPE_STATUS As Short = &H4S
    Public Const EV_TYPE_AUDIO As Short = &H8S
    Public Const EV_TYPE_TRANSMIT As Short = &H10S
    Public Const EV_TYPE_PROPERTY As Short = &H20S
    Public Const EV_TYPE_STRING As Short = &H40S
    Public Const EV_TYPE_SPEAKER_CONNECT As Short = &H80S
    Public Const EV_TYPE_CID As Short = &H100S

    ''' <summary>
    ''' Codes 0 to 15 match, in order, the names in gArrX10Command; codes 16 to 19 have no name
    ''' there.
    ''' </summary>
    Public Const ALL_UNITS_OFF As Short = 0
    Public Const ALL_LIGHTS_ON As Short = 1
    Public Const UON As Short = 2
    Public Const UOFF As Short = 3
    Public Const UDIM As Short = 4
    Public Const UBRIGHT As Short = 5
    Public Const ALL_LIGHTS_OFF As Short = 6
    Public Const EXTENDED_CODE As Short = 7
    Public Const HAIL_REQUEST As Short = 8
    Public Const HAIL_ACK As Short = 9
    Public Const PRESET_DIM_1 As Short = 10
    Public Const PRESET_DIM_2 As Short = 11
    Public Const X_DATA_XFER As Short = 12
    Public Const STATUS_ON As Short = 13
    Public Const STATUS_OFF As Short = 14
    Public Const STATUS_REQUEST As Short = 15
    Public Const DIM_TO_OFF As Short = 16
    Public Const UFAIL As Short = 17
    Public Const X10_ANY As Short = 18
    Public Const UIO As Short = 19

	' BSCNotify flags
	Public Const BSC_NOTIFY_NONE As Short = 0
	Public Const BSC_NOTIFY_STATUS As Short = 1
	Public Const BSC_NOTIFY_VALUE As Short = 2
	Public Const BSC_NOTIFY_STRING As Short = 3
	
	'IO constants
	Public Const IOTYPE_INPUT As Short = 0
	Public Const IOTYPE_OUTPUT As Short = 1
	Public Const IOTYPE_ANALOG_INPUT As Short = 2
	Public Const IOTYPE_VARIABLE As Short = 3
	Public Const IOTYPE_CONTROL As Short = 4
	
	' UI Controls Constants
	Public Const UI_DROP_LIST As Short = 1
	Public Const UI_TEXT_BOX As Short = 2
	Public Const UI_CHECK_BOX As Short = 3
	Public Const UI_BUTTON As Short = 4
	Public Const UI_LABEL As Short = 5
	

	' IRZones()
	' IRMaxDevices()
	' IRMaxKeys()
	Public gIRZones As Short
	Public gIRMaxDevices As Short
	Public gIRMaxKeys As Short
	Public gIRMatchSupport As Boolean
	Public gIRHasOptions As Boolean
	''' <summary>
	''' The index is the command code, so gArrX10Command(UDIM) is "dim". Only 16 names exist, so
	''' DIM_TO_OFF through UIO (16 to 19) would index past the end.
	''' </summary>
	Public gArrX10Command() As String = {"all_units_off", "all_lights_on", "on", "off", "dim", "bright", "all_lights_off", "extended", "hail_request", "hail_ack", "preset_dim_1", "preset_dim_2", "data_xfer", "status_on", "status_off", "status_request"}

	' HS Device Types-for accessing SetStatus in HSI_IO
	Public Const DigitalType As Short = 0
	Public Const OutputType As Short = 1
	Public Const AnalogType As Short = 2
	Public Const VariableType As Short = 3
	
	Public gInitComplete As Boolean
	Public bTCPDebug As Boolean

	''' <summary>
	''' TCPtsoWriteLine writes through this, so it must be assigned before that is called.
	''' </summary>
	Public TCPtso As tsoNet
    Public gXapX10Target As String

	''' <summary>
	''' These stay Nothing until InitHW creates them, each with a current-culture case-insensitive
	''' comparer, so "abc" and "ABC" address the same entry.
	''' </summary>
	Public setIODictionary As Dictionary(Of String, History)
    Public BSCSendDictionary As Dictionary(Of String, xAPReport)
    Public BSCSendDeviceDictionary As Dictionary(Of String, xAPReport)
    Public DeviceOffCollection As DateDictionary
	Public gXap As xAP3
	''' <summary>
	''' InitHW rebuilds this from the HSLinkN settings; it always has at least one slot, which stays
	''' Nothing when no link is configured.
	''' </summary>
	Public gHSLink() As HSLink
	Public gDisableNewDevices As Boolean
	Public oReceivedTimeoutCollection As Collection
	Public TriggerSourceDictionary As Dictionary(Of String, Collection)
    Public xAPRawDictionary As Dictionary(Of String, xAPReport)

	''' <summary>
	''' Declares the ANSI entry point of the Windows shell's ShellExecute; the library is resolved
	''' only when the function is first called.
	''' </summary>
	Public Declare Function ShellExecute Lib "shell32.dll" Alias "ShellExecuteA" ( _
		 ByVal hwnd As Integer, _
		 ByVal lpOperation As String, _
		 ByVal lpFile As String, _
		 ByVal lpParameters As String, _
		 ByVal lpDirectory As String, _
		 ByVal nShowCmd As Integer) As Integer

	Public Const XapTypeEvent As String = "Xap Message"
	Public Const XapTriggerEvent As String = "Xap Event Trigger"
	Public slash As String
	Public gRestartOnNoHeartbeat As Boolean
	Public gLinux As Boolean

	''' <summary>
	''' Returns an empty string on success or the exception message on failure. An exception stops
	''' the sequence where it occurs, so later steps such as link registration and RegisterEvents
	''' are then skipped.
	''' </summary>
	Public Function InitHW(ByRef port As Integer) As String

        Dim iPort As Integer

		Dim sLink As String
		Dim sLinkText As String
        Dim count As Integer

		Try

            ' Every collection is recreated below, so a repeated call discards whatever earlier
            ' calls collected.
            xapGlobal.gTraceFileOpened = False
			gWaitForBSCQuery = False
			xapASP.InitDevices()
			xapGlobal.gXAPReady = False
			oReceivedTimeoutCollection = New Collection
			TriggerSourceDictionary = New Dictionary(Of String, Collection)(StringComparer.CurrentCultureIgnoreCase)
			xAPRawDictionary = New Dictionary(Of String, xAPReport)(StringComparer.CurrentCultureIgnoreCase)
			xAPReportingDictionary = New Dictionary(Of String, xAPReport)(StringComparer.CurrentCultureIgnoreCase)
			PUIDDictionary = New Dictionary(Of String, String)(StringComparer.CurrentCultureIgnoreCase)
            TargetDictionary = New Dictionary(Of String, String)(StringComparer.CurrentCultureIgnoreCase)
			SourceDictionary = New Dictionary(Of String, String)(StringComparer.CurrentCultureIgnoreCase)
			ClassDictionary = New Dictionary(Of String, String)(StringComparer.CurrentCultureIgnoreCase)
            SectionNameDictionary = New Dictionary(Of String, String)(StringComparer.CurrentCultureIgnoreCase)
            SectionKeyDictionary = New Dictionary(Of String, String)(StringComparer.CurrentCultureIgnoreCase)
			BSCSendDictionary = New Dictionary(Of String, xAPReport)(StringComparer.CurrentCultureIgnoreCase)
			BSCSendDeviceDictionary = New Dictionary(Of String, xAPReport)(StringComparer.CurrentCultureIgnoreCase)
			DeviceOffCollection = New DateDictionary
			gIRDictionary = New Dictionary(Of String, String)(StringComparer.CurrentCultureIgnoreCase)
			gIRDictionaryReverse = New Dictionary(Of String, String)(StringComparer.CurrentCultureIgnoreCase)
            setIODictionary = New Dictionary(Of String, History)(StringComparer.CurrentCultureIgnoreCase)
			gBSCCollection = New Queue(Of xapQueuedMessage)
			gLastTimeReceived = Now
			gBackupTimeActive = False
			
			arrBSCSegmentName = Split("Interface,Location,Location2,Name,DeviceCode,DeviceType", ",")
			arrBSCSegmentDefault = Split("0,1,0,1,1,1", ",")
			' UBound of the six names is 5, so this gives indexes 0 to 5, one flag per segment
			' name, and all flags start False.
			ReDim gBSCNameSegment(UBound(arrBSCSegmentName))

			' This is the only path that starts xAP and the database. When any flag is on, they
			' stay unset and gInitializationComplete is not touched here.
			If gIOEnabled = False And gX10Enabled = False And gIREnabled = False Then
				' xAP starts only when X10 disabled
				xapGlobal.InitXap()
				InitXapPlugin()
				' The callback, source, UID and addresses must be set before Init, which returns
				' the bound port, or 0 or less on failure.
				gXap = New xAP3
				With gXap
					.RegisterNewMessageCallback(oMe)
					.XapSource = PLUGIN_XAP_SOURCE & "." & xapGlobal.gThisComputer
					.XapUID = PLUGIN_XAP_UID
					.BroadcastAddress = xapGlobal.gBroadcastAddress
					.InterfaceAddress = xapGlobal.gInterfaceAddress
					iPort = .Init()
				End With
				' Populate database tables
				Database.CreateDatabaseEnvironment()
				' Each dictionary is cleared just before it is populated, so a reload never mixes
				' stale entries with fresh ones.
				xAPReportingDictionary.Clear()
				Call PopulateXAPDictionary()
				xAPRawDictionary.Clear()
				Call PopulateXAPRawDictionary()
				Call PopulateTriggerDictionaries()
                Call Database.PopulateBSCSendDictionary()

				' A failed Init is only logged: the heartbeat is not started and gXAPReady stays
				' False, yet initialization is still marked complete below.
				If iPort <= 0 Then
					Call xapGlobal.hsWritelogFile("draviNor", "xAP Init Error " & Str(iPort) & " occurred")
				Else
					gXap.StartHeartbeat()
					xapGlobal.gXAPReady = True
					Call xapGlobal.hsWritelog("draviNor", "Using xAP port " & Str(iPort))
				End If
				
				gInitializationComplete = True
			End If
			
			' Settings are read in pairs, HSLink0 with HSLinkName0, then HSLink1 with HSLinkName1,
			' and so on. The loop stops at the first empty HSLinkN, so a gap in the numbering
			' hides every later link. A missing name gives empty link text and title.
			ReDim gHSLink(0)
            count = 0
            sLink = hs.GetIniSetting("General", "HSLink0", "", "draviNorSettings.ini")
            Do Until sLink = ""
                sLinkText = hs.GetIniSetting("General", "HSLinkName" & count, "", "draviNorSettings.ini")
                ' Preserve grows the array one slot per link; when count is 0 it keeps the single
                ' slot created above.
                ReDim Preserve gHSLink(count)
                gHSLink(count) = New HSLink
                gHSLink(count).link = sLink
                gHSLink(count).linktext = sLinkText
                gHSLink(count).page_title = sLinkText
                hs.RegisterLinkEx(gHSLink(count), "draviNor")
                count = count + 1
                sLink = hs.GetIniSetting("General", "HSLink" & count, "", "draviNorSettings.ini")
            Loop

            gIOEnabled = True

            RegisterEvents()
            ExchangeBSCInfo()

			Return ""
		Catch ex As Exception
            Call xapGlobal.hsWritelogEx("draviNor", "InitHW", ex.Message)
			Return ex.Message
		End Try
	End Function

	''' <summary>
	''' Deletes every file in the Data folder under the host path whose first nine characters are
	''' "xapmcshub" in any case. A shorter name is compared whole, so it never matches. A missing
	''' folder is skipped, and an IO error is logged and ends the sweep.
	''' </summary>
	Private Sub RemoveHubLog()
		Dim myFileInfo As FileInfo
		Dim di As DirectoryInfo
		Try
			If Directory.Exists(xapGlobal.gHomeseerPath & slash & "Data") = True Then
				di = New DirectoryInfo(xapGlobal.gHomeseerPath & slash & "Data")
				' Get a reference to each file in that directory.
				Dim fiArr As FileInfo() = di.GetFiles()
				' Delete the hub log files.
				For Each myFileInfo In fiArr
					If LCase(Left(myFileInfo.Name, 9)) = "xapmcshub" Then
						myFileInfo.Delete()
					End If
				Next
			End If
			myFileInfo = Nothing
			di = Nothing
		Catch ex As Exception
            Call xapGlobal.hsWritelogEx("draviNor", "RemoveHubLog", ex.Message)
		End Try
	End Sub
	Function GetHSVersion() As Integer
		Dim asVersion() As String

        Try
			asVersion = CStr(hs.Version).Split(".")
			If UBound(asVersion) > 1 Then
				' return numeric version
				GetHSVersion = CShort(asVersion(0)) * 100000 + CShort(asVersion(1)) * 1000 + CShort(asVersion(2))
			Else
				GetHSVersion = 0
			End If

        Catch ex As Exception
            Call xapGlobal.hsWritelogEx("draviNor", "GetHSVersion", ex.Message)
            GetHSVersion = 0
		End Try
	End Function

	''' <summary>
	''' A code that is not found (-1) is ignored. Deletion uses the ref read back from the device
	''' object, and a failure is logged rather than raised.
	''' </summary>
	Public Sub DeleteDevice(ByRef sDC As String)

        Dim iDevRef As Integer

        iDevRef = hsDeviceExists(sDC)
		If iDevRef <> -1 Then
			' device exists! remove it
			Try
                hs.DeleteDevice(hsGetDevice(iDevRef).ref)
			Catch ex As Exception
                Call xapGlobal.hsWritelogEx("draviNor", "DeleteDevice", ex.Message)
			End Try
		End If

	End Sub

	''' <summary>
	''' Deletes every device whose interface equals the plugin's name, compared without regard to
	''' case.
	''' </summary>
	Public Sub DeleteAllPluginDevices()
        Dim de, enumerator As Object
        Dim submit As Boolean

        Try
            ' Unregister all devices owned by this plugin
            enumerator = hs.GetDeviceEnumerator
            If IsReference(enumerator) Then
                submit = True
                ' Deleting devices can change the device count, so a pass that saw CountChanged
                ' sets submit and the outer loop goes round again.
                Do While submit
                    submit = False
                    Do While Not enumerator.Finished
                        If enumerator.CountChanged Then
                            submit = True
                        End If
                        de = enumerator.GetNext
                        If de IsNot Nothing Then
                            With de
                                If LCase(.interface) = LCase("draviNor") Then
                                    hs.DeleteDevice(.ref)
                                End If
                            End With
                        End If
                    Loop
                Loop
            End If
            enumerator = Nothing
		Catch ex As Exception
            Call xapGlobal.hsWritelogEx("draviNor", "DeleteAllPluginDevices", ex.Message)
		End Try
	End Sub

	''' <summary>
	''' Returns the first code, made of the house code plus a unit from 1 to 99, for which
	''' hsDeviceExists gives a negative reference. It scans upward, or downward when bBackward is
	''' BACKWARD. It returns "" when all 99 units are taken or on error.
	''' </summary>
	Public Function FindUnusedDevice(ByRef sHouseCode As String, ByRef bBackward As Boolean) As String
		'------------------------------------------------------------------------------
		'find an unused device to return
		'------------------------------------------------------------------------------

        Dim I As Short
        Dim Start As Short
        Dim Last As Short
		Dim Increment As Short
		Dim iMaxUnit As Short
		Dim iDevCount As Short
		Dim sDC, sFound As String

        Try

			iMaxUnit = 99
			sFound = "" ' default return
			
			iDevCount = hs.DeviceCount

			' setup a backwards or forward loop
			If bBackward = BACKWARD Then
				Start = iMaxUnit
				Last = 1
				Increment = -1
			Else
				Start = 1
				Last = iMaxUnit
				Increment = 1
			End If
			
			For I = Start To Last Step Increment
				
				' CStr adds no padding, so house code "Q" with unit 7 gives "Q7", not "Q07".
				sDC = sHouseCode & CStr(I)
				
				If hsDeviceExists(sDC) < 0 Then
					' found an unused device
					sFound = sDC
					Exit For
				End If
			Next I
			
			FindUnusedDevice = sFound 
			

        Catch ex As Exception
            Call xapGlobal.hsWritelogEx("draviNor", "FindUnusedDevice", ex.Message)
			FindUnusedDevice = ""
		End Try
	End Function

	''' <summary>
	''' Gathers the distinct house codes of this plugin's devices whose upper-cased code falls
	''' outside "A" to "Z". It returns them upper-cased, joined by single spaces, in the order they
	''' are met, e.g. codes "[", "^", "[" give "[ ^". Returns "" when none match or on error.
	''' </summary>
	Public Function GetHouseCode() As String
        Dim dev, enumerator As Object
        Dim submit As Boolean
		Dim sHouseCodes As String

		Try
			
			sHouseCodes = ""
			'get all house codes assigned to this plugin
            submit = False
			enumerator = hs.GetDeviceEnumerator
			If IsReference(enumerator) Then
				submit = True
				Do While submit
					submit = False
					Do While Not enumerator.Finished

						If enumerator.CountChanged Then
							submit = True
						End If

						dev = enumerator.GetNext

						If dev IsNot Nothing Then
							With dev
								If (LCase(.interface) = LCase("draviNor")) _
									And ((UCase(.hc) < "A") Or (UCase(.hc) > "Z")) Then
									If sHouseCodes = "" Then
										sHouseCodes = UCase(.hc)
									ElseIf InStr(1, sHouseCodes, .hc, CompareMethod.Text) = 0 Then
										sHouseCodes = sHouseCodes & " " & UCase(.hc)
									End If
								End If
							End With
						End If

					Loop
				Loop
			End If
            enumerator = Nothing
			
			GetHouseCode = sHouseCodes
		Catch ex As Exception
            Call xapGlobal.hsWritelogEx("draviNor", "GetHouseCode", ex.Message)
			GetHouseCode = ""
		End Try
		
	End Function

	''' <summary>
	''' Chr turns the callback's numeric result into a one-character house code; a failure in the
	''' call or the conversion gives "".
	''' </summary>
	Public Function GetNewHouseCode() As String
		
        Try

			' get an unused I/O house code from the callback object
            GetNewHouseCode = Chr(CInt(gCallback.GetNextFreeIOCode))
			
        Catch ex As Exception
            Call xapGlobal.hsWritelogEx("draviNor", "GetNewHouseCode", ex.Message)
			GetNewHouseCode = ""
		End Try
	End Function

	''' <summary>
	''' True maps to UON (2) and False to UOFF (3).
	''' </summary>
	Public Function BoolToStatus(ByRef bOn As Boolean) As Short
		'------------------------------------------------------------------------------
		' Purpose: Converts any of multiple various X10 switch status flags
		'           To a message type as used by this application
		'------------------------------------------------------------------------------
		
		If bOn Then
			BoolToStatus = UON
		Else
			BoolToStatus = UOFF
		End If
	End Function

    ''' <summary>
    ''' Joins Location and Name with one space, e.g. "Kitchen" and "Lamp" give "Kitchen Lamp".
    ''' Returns "" when the code has no device or the lookup fails.
    ''' </summary>
    Public Function GetDeviceName(ByRef sDC As String) As String
        Dim oDevice As Object
        Dim iDevRef As Integer
        Dim sName As String

        Try

            sName = ""

            iDevRef = hsDeviceExists(sDC)

            If iDevRef > -1 Then
                oDevice = hsGetDevice(iDevRef)
                With oDevice
                    sName = .Location & " " & .Name
                End With

            End If

            GetDeviceName = sName

        Catch ex As Exception
            Call xapGlobal.hsWritelogEx("draviNor", "GetDeviceName", ex.Message)
            GetDeviceName = ""
        End Try
        
    End Function

    ''' <summary>
    ''' The plugin's interface name is used only when the first character of sDC is not empty and
    ''' equals gHouseCode. With gHouseCode "Q", "Q5" is owned and "A5" gets an empty interface.
    ''' </summary>
    Public Function CreateSpecificInterfaceDevice(ByRef sName As String, ByRef sDC As String, ByRef sLocation As String) As String

        Try
            CreateSpecificInterfaceDevice = AssignSpecificDevice(sDC, sLocation, sName, If((gHouseCode = Left(sDC, 1)) And Left(sDC, 1) <> "", "draviNor", ""))
        Catch ex As Exception
            Call xapGlobal.hsWritelogEx("draviNor", "CreateSpecificInterfaceDevice", ex.Message)
            CreateSpecificInterfaceDevice = ""
        End Try

    End Function

    ''' <summary>
    ''' Creates a virtual device at an exact code. The code must be longer than one character, the
    ''' rest after its first character must be numeric, and no device may already use it. The first
    ''' character becomes hc and the rest DC, so "Q12" gives "Q" and "12". An empty name falls back
    ''' to the code. Returns sDC on creation, or "" when a check fails or on error.
    ''' </summary>
    Public Function AssignSpecificDevice(ByRef sDC As String, ByRef sLocation As String, ByRef sName As String, ByRef sInterface As String) As String

        Dim iDC As Integer
        Dim sAddress As String
        Dim oDevice As Object
        Dim sTempName As String
        Dim sReturnString As String

        Try

            sReturnString = ""

            If Len(sDC) > 1 Then
                sAddress = Mid(sDC, 2)
                If IsNumeric(sAddress) Then
                    If hsDeviceExists(sDC) = -1 Then
                        sReturnString = sDC
                        If sName = "" Then
                            sTempName = sDC
                        Else
                            sTempName = sName
                        End If
                        iDC = hsNewDevice(sTempName)
                        oDevice = hsGetDevice(iDC)
                        With oDevice
                            .Location = sLocation
                            .dev_type_string = "virtual"
                            .hc = Left(sDC, 1)
                            .DC = sAddress
                            .interface = sInterface
                            .misc = 16
                        End With
                        With hs
                            ' These calls address the device by its code, which it carries only
                            ' after hc and DC are set above, so they must stay after that block.
                            .SetDeviceStatus(sDC, UOFF)
                            .SetDeviceString(sDC, "Device Created")
                            .SetDeviceLastChange(sDC, Now)
                        End With
                    End If
                End If
            End If
            AssignSpecificDevice = sReturnString
        Catch ex As Exception
            Call xapGlobal.hsWritelogEx("draviNor", "AssignSpecificDevice", ex.Message)
            AssignSpecificDevice = ""
        End Try

    End Function

    ''' <summary>
    ''' Ownership here needs the whole sHouseCode to equal gHouseCode, and free units are searched
    ''' from 1 upward.
    ''' </summary>
    Public Function CreateNewInterfaceDevice(ByRef sName As String, ByRef sHouseCode As String, ByRef sLocation As String) As String
        Try

            CreateNewInterfaceDevice = AssignNextVirtualDevice(sHouseCode, sLocation, sName, If((gHouseCode = sHouseCode And sHouseCode <> ""), "draviNor", ""), False)

        Catch ex As Exception
            Call xapGlobal.hsWritelogEx("draviNor", "CreateNewInterfaceDevice", ex.Message)
            CreateNewInterfaceDevice = ""
        End Try
    End Function

	Public Function AssignNextVirtualDevice(ByRef sHouseCode As String, ByRef sLocation As String, ByRef sName As String, ByRef sInterface As String, ByRef bBackward As Boolean) As String
		' takes existing device or find the next empty device
		' and returns the device code
		' either way, we leave it with a valid device marked "virtual", with sHouseCode, sName, and sLocation information
		
		Dim iDC As Integer
		Dim sDC As String		
        Dim oDevice As Object
        Dim sTempName As String

        Try

            ' An empty code means units 1 to 99 are all in use; nothing is created and "" is
            ' returned.
            sDC = FindUnusedDevice(sHouseCode, bBackward)
			If sDC <> "" Then
				
				If sName = "" Then
					sTempName = sDC
                Else
                    sTempName = sName
                End If
				
				' no existing device, create one
				iDC = hsNewDevice(sTempName)
				oDevice = hsGetDevice(iDC)
				With oDevice
					.Location = sLocation
					.dev_type_string = "virtual"
					.interface = sInterface
					.hc = sHouseCode
					' Mid(sDC, 2) drops exactly one character, matching a one-character
					' sHouseCode: "Q7" gives DC "7".
					.DC = Mid(sDC, 2)
					.misc = 16
				End With
                oDevice = Nothing
                With hs
                    .SetDeviceStatus(sDC, UOFF)
                    .SetDeviceString(sDC, "Device Created")
                    .SetDeviceLastChange(sDC, Now)
                End With

            End If

			AssignNextVirtualDevice = sDC

        Catch ex As Exception
            Call xapGlobal.hsWritelogEx("draviNor", "AssignNextVirtualDevice", ex.Message)
			AssignNextVirtualDevice = ""
		End Try
	End Function

	Public Function BoolToInt(ByRef bFlag As Boolean) As Short
		
		If bFlag = True Then
			BoolToInt = 1
		Else
			BoolToInt = 0
		End If
	End Function

	''' <summary>
	''' Any nonzero value, including a negative one, gives True.
	''' </summary>
	Public Function IntToBool(ByRef iInt As Short) As Boolean
		
		If iInt = 0 Then
			IntToBool = False
		Else
			IntToBool = True
		End If
	End Function

	''' <summary>
	''' CInt rounds halves to even, so "2.5" gives 2 and "3.5" gives 4. Numeric text beyond the
	''' Integer range raises an overflow that is not caught here.
	''' </summary>
	Public Function ValidNumber(ByRef sText As String) As Integer
		
		If IsNumeric(sText) Then
			ValidNumber = CInt(sText)
		Else
			ValidNumber = 0
		End If
	End Function

	
	''' <summary>
	''' Returns Nothing when the host call fails, so a caller that dereferences the result ends up
	''' in its own Catch.
	''' </summary>
	Public Function hsGetDevice(ByRef index As Integer) As Object
		
        Try
            hsGetDevice = hs.GetDeviceByRef(index)
        Catch ex As Exception
            Call xapGlobal.hsWritelogEx("draviNor", "hsGetDevice", ex.Message)
            hsGetDevice = Nothing
        End Try
	End Function
	
	''' <summary>
	''' Returns -1 when the host call fails.
	''' </summary>
	Public Function hsNewDevice(ByRef sName As String) As Integer
		
        Try
            hsNewDevice = CInt(hs.NewDeviceRef(sName))
        Catch ex As Exception
            Call xapGlobal.hsWritelogEx("draviNor", "hsNewDevice", ex.Message)
            hsNewDevice = -1
        End Try
	End Function

	''' <summary>
	''' Returns the host's reference, or -1 when the call fails. Callers test absence differently:
	''' DeleteDevice and AssignSpecificDevice check for -1, FindUnusedDevice for any negative value,
	''' and GetDeviceName for values above -1.
	''' </summary>
	Public Function hsDeviceExists(ByRef sDC As String) As Integer

		Dim iRef As Integer

		Try
            iRef = CInt(hs.DeviceExistsRef(sDC))
            If gDebugLog Then Call xapGlobal.hsWritelog("draviNor Debug", sDC & " DeviceExitsRef=" & iRef)
            hsDeviceExists = iRef
			
		Catch ex As Exception
            Call xapGlobal.hsWritelogEx("draviNor", "hsDeviceExists", ex.Message)
            hsDeviceExists = -1
		End Try
	End Function
	''' <summary>
	''' Both request readers turn any exception into ""; this one binds late to whatever object is
	''' passed, while hsForm takes a typed Request.
	''' </summary>
	Public Function hsQueryString(ByRef oRequest As Object, ByRef sKey As String) As String

		Try
            hsQueryString = oRequest.QueryString.item(sKey)
			
		Catch
            hsQueryString = ""
		End Try
	End Function
	Public Function hsForm(ByRef oRequest As Request, ByRef sKey As String) As String

		Try
			hsForm = oRequest.Form(sKey)
		Catch
			hsForm = ""
        End Try

	End Function

	''' <summary>
	''' Writes class always, and colspan and align only when non-empty, each followed by a space.
	''' The text goes in as is, without encoding. For example ("Hi", "c", "2", "") gives &lt;td
	''' class="c" colspan="2" &gt;Hi&lt;/td&gt;.
	''' </summary>
	Public Function FormatCell(strTextString As String, _
			   ByRef strFormatType As String, _
			   ByRef strColSpan As String, _
			   ByRef strAlign As String) As String

		Dim sPageCode As New StringBuilder
		Dim sLine As New StringBuilder
        Try
            sLine.Append("class=""")
            sLine.Append(strFormatType)
            sLine.Append(""" ")
            If strColSpan <> "" Then
                sLine.Append("colspan=""")
                sLine.Append(strColSpan)
                sLine.Append(""" ")
            End If
            If strAlign <> "" Then
                sLine.Append("align=""")
                sLine.Append(strAlign)
                sLine.Append(""" ")
			End If
			sPageCode = New StringBuilder
			sPageCode.Append("<td ")
			sPageCode.Append(sLine.ToString)
			sPageCode.Append(">")
			sPageCode.Append(strTextString)
            sPageCode.Append("</td>")
            sLine = Nothing
            FormatCell = sPageCode.ToString
        Catch ex As Exception
            xapGlobal.hsWritelogEx("draviNor", "FormatCell", ex.Message)
            Return ""
        End Try
	End Function

	
	Sub TCPtsoWriteLine(ByRef s As String)
		' Each line is prefixed with the local time to milliseconds and " | ".
		TCPtso.Writeline(Now.ToString("yyyy-MM-dd HH:mm:ss fff") & " | " &  s)
    End Sub

    ''' <summary>
    ''' Uses the same pattern as the trace prefix, but without milliseconds.
    ''' </summary>
    Public Function StdTime(theDate As Date) As String
        Return theDate.ToString("yyyy-MM-dd HH:mm:ss")
    End Function
End Module
