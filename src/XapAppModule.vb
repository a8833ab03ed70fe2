' Holds the plugin's shared settings and state, and the helper routines that turn host device data
' into xAP messages and back. InitXapPlugin reads the INI settings into module flags, builds the
' IR label dictionaries and calls GetPluginTriggers, which fills the parallel Trigger* arrays, the
' filter dictionaries and the timeout collections. BSC entries (xAPReport) are added by
' AddToBSCSend and indexed by device code in RemoveDuplicateUID. NotifyBSC, BSCQuery and
' ExchangeBSCInfo then read those entries to send event, info and query messages. Every message
' body is a set of name/value pairs, with Chr(1) between name and value and a null char between
' pairs, passed to xapGlobal.SendXap.
Imports System.Threading
Imports System.IO

Module XapAppModule

  Public Const IFACE_NAME As String = "draviNor"
  Public Const PLUGIN_NAME As String = "draviNor"
  Public Const PLUGIN_DEBUG As String = "draviNor Debug"
  Public Const PLUGIN_XAP_UID As String = "FF.000E:0000"
  Public Const PLUGIN_XAP_SOURCE As String = "branelor.Xap"

  ''' <summary>
  ''' XAP_INI_FILE supplies the General settings read by InitXapPlugin. The Interface group of
  ''' XAP_INI_MASTER_FILE gives the interface and broadcast addresses. XAP_DEVICES_INI holds the
  ''' trigger filter sections and the per-device BSC send data.
  ''' </summary>
  Public Const XAP_INI_FILE As String = "draviNorSettings.ini"
  Public Const XAP_INI_MASTER_FILE As String = "draviNor.ini"
  Public Const XAP_INI_MASTER_GROUP As String = "Interface"
  Public Const XAP_DEVICES_INI As String = "draviNorDevices.ini"

  Public Const XAP_BSC As String = "xAPBSC"
  ''' <summary>
  ''' AddToBSCSend appends one digit (key length Mod 10) to this prefix, so BSC send data is spread
  ''' over ten INI sections, XAP_BSC_SEND0 to XAP_BSC_SEND9.
  ''' </summary>
  Public Const XAP_BSC_SEND As String = "xAPBSC_SEND"
  Public Const XAP_RAW As String = "xAP_OTHER"

  Public Const BSC_SEND_INTERVAL As Short = 200

  Public Const XAP_DATABASE As String = "draviNor.db"

  Public Const excludeHeaderAndFooter As Boolean = False
  Public Const bca As String = "#000000"
  Public Const styleSheet As String = "StyleNoBody.css"

  Public Const iRefresh As Integer = 0

  Public oRequest As Request

  Public rstMenus, rstPlugins As Object
  Public gMenuName As String

  Public Const MENU_GROUP As String = "Menu"
  Public Const GENERAL_GROUP As String = "General"
  Public Const EXCLUDE_GROUP As String = "Exclude"

  ''' <summary>
  ''' Ten flags, read from the settings Callback0 to Callback9 by InitXapPlugin and read again by
  ''' RegisterEvents.
  ''' </summary>
  Public gCallbackEnable(0 To 9) As Boolean

  Public Const INI_SELECTED As Short = 0
  Public Const INI_SORTKEY As Short = 1
  Public Const INI_MENUTEXT As Short = 2
  Public Const INI_MENUMAX As Short = 2

  Public Const CONFIG_X10 As String = "Config X10"
  Public Const CONFIG_IO As String = "Config IO"
  Public Const CONFIG_IR As String = "Config IR"

  ''' <summary>
  ''' These dictionaries act as sets: key and value are the same string. GetPluginTriggers fills
  ''' them from trigger fields and PopulateTriggerDictionary fills them from XAP_DEVICES_INI. The
  ''' module only declares them, so they must be created before InitXapPlugin or GetPluginTriggers
  ''' runs.
  ''' </summary>
  Public PUIDDictionary, TargetDictionary, SourceDictionary, ClassDictionary As Dictionary(Of String, String)
  Public SectionNameDictionary, SectionKeyDictionary As Dictionary(Of String, String)
  ''' <summary>
  ''' Entries here are queried at Source:Subaddress by ExchangeBSCInfo. RemoveDuplicateUID indexes
  ''' those that are accepted and controllable.
  ''' </summary>
  Public xAPReportingDictionary As Dictionary(Of String, xAPReport)

  Public gBSCCollection As Queue(Of xapQueuedMessage)

  ''' <summary>
  ''' Parallel arrays: one index describes one "Xap Message" trigger across all eight.
  ''' GetPluginTriggers always resizes them together, and when no trigger is found each keeps a
  ''' single empty element.
  ''' </summary>
  Public TriggerCallback(), TriggerPUID(), TriggerSource(), TriggerTarget() As String
  Public TriggerClass(), TriggerSection(), TriggerKey(), TriggerValue() As String
  ''' <summary>
  ''' True when at least one host event uses the "Xap Message" trigger, even one whose trigger
  ''' string is ill-formed.
  ''' </summary>
  Public gXapTriggers As Boolean
  Public gToWritelog As Boolean
  Public gDisconnect As Boolean
  Public gSetIOTx As Boolean
  Public gSetIORx As Boolean
  Public gX10Interface As Boolean
  Public gIRInterface As Boolean
  Public gEnableTrigger As Boolean
  Public gEnableAction As Boolean
  Public gEnableStatus As Boolean
  Public gX10Passthrough As String
  Public gIRPassthrough As String
  Public gX10TargetAddress As String
  Public gIRTargetAddress As String
  Public gX10PassthroughHC As String

  ''' <summary>
  ''' Resolved through hs.Plugin from the passthrough names in InitXapPlugin, or Nothing when the
  ''' name setting is empty.
  ''' </summary>
  Public gX10PassthroughObject, gIRPassthroughObject As Object
  Public gDontSendWritelog As Boolean
  ''' <summary>
  ''' gIRDictionary maps "buttonIndex,zoneCode" to an upper-case "DEVICE LABEL" string.
  ''' gIRDictionaryReverse maps that string back to the button index, keeping the first index seen
  ''' for each label.
  ''' </summary>
  Public gIRDictionary, gIRDictionaryReverse As Dictionary(Of String, String)
  Public gX10Transmit, gX10ReceiveRequest, gX10Receive, gSpeakHS, gBSCRx, gBSCTx, gVR As Boolean
  Public gLastVoiceCommand As String
  Public gLastVoiceEvent As String
  Public gLastCommandSelected As String
  Public gVRWaitingForCommand As Boolean
  Public gIgnoreTimeoutSecs As Short
  Public gVR_Ack_String As String
  Public gIgnore_String As String
  Public gSpeakCommands As Boolean
  Public gVoiceAck As Boolean
  Public gAlwaysListenForCommands As Boolean
  Public gXapSpeak As Boolean
  Public AcceptedBSCDictionary As Dictionary(Of String, String)
  Public gHostIP As String
  Public gXAPLoaded As Boolean

  Private pX10Passthrough As String
  Private pIRPassthrough As String

#Region "Other Code"

''' <summary>
''' Must run before the other routines, because it sets the flags they test. It is wrapped in a
''' single Try, so an exception at any step logs the error and leaves every later setting at its
''' previous value.
''' </summary>
Public Sub InitXapPlugin()
  Dim i As Short
  Dim iPos As Integer

  Try

    xapGlobal.gAppPath = xapGlobal.gHomeseerPath

    ' Cleared first so that running initialisation again rebuilds the IR maps; SetupIRDictionary
    ' uses Add, which throws on a key that is already present.
    gIRDictionary.Clear()
    gIRDictionaryReverse.Clear()
    gVRWaitingForCommand = False
    ' INI values come back as strings and are converted implicitly. A non-numeric value for a
    ' Short or Boolean target throws and ends initialisation in the Catch.
    gIgnoreTimeoutSecs = hs.GetIniSetting("Settings", "GIGNORETIMEOUTSECS", "30", "settings.ini")
    gVR_Ack_String = hs.GetIniSetting("Settings", "ACK_STRING", "", "settings.ini")
    gIgnore_String = hs.GetIniSetting("Settings", "ignoreack_string", "", "settings.ini")
    ' Only the text "true", in any letter case, turns these on; an empty or missing value is
    ' False.
    gSpeakCommands = (LCase(hs.GetIniSetting("Settings", "SPEAK_CMDS", "", "settings.ini")) = "true")
    gVoiceAck = (LCase(hs.GetIniSetting("Settings", "VOICE_ACK", "", "settings.ini")) = "true")
    ' Val gives 0 for non-numeric text, so only a positive number enables always-listen.
    gAlwaysListenForCommands = Val(hs.GetIniSetting("Settings", "GALWAYSLISTENFORCOMMANDS", "0", "settings.ini")) > 0
    ' Any numeric value other than 0 enables speaking; text that does not start with a number
    ' counts as 0.
    gXapSpeak = Not (Val(hs.GetIniSetting(GENERAL_GROUP, "Speak", "0", XAP_INI_FILE)) = 0)
    ' These Boolean settings are stored as "0" or "1": "0" converts to False and any other number
    ' to True.
    gEnableStatus = hs.GetIniSetting(GENERAL_GROUP, "EnableStatus", "0", XAP_INI_FILE)

    gBackupTime = False

    hsCommon.gBSCShortName = hs.GetIniSetting(GENERAL_GROUP, "BSCShortName", "0", XAP_INI_FILE)
    gSetIOTx = hs.GetIniSetting(GENERAL_GROUP, "SetIOTx", "0", XAP_INI_FILE)
    gSetIORx = hs.GetIniSetting(GENERAL_GROUP, "SetIORx", "0", XAP_INI_FILE)
    gBSCTx = hs.GetIniSetting(GENERAL_GROUP, "BSCTx", "0", XAP_INI_FILE)
    gBSCRx = hs.GetIniSetting(GENERAL_GROUP, "BSCRx", "0", XAP_INI_FILE)
    gX10Transmit = hs.GetIniSetting(GENERAL_GROUP, "X10Transmit", "0", XAP_INI_FILE)
    gX10Receive = hs.GetIniSetting(GENERAL_GROUP, "X10Receive", "0", XAP_INI_FILE)
    gX10ReceiveRequest = hs.GetIniSetting(GENERAL_GROUP, "X10ReceiveRequest", "0", XAP_INI_FILE)
    hsCommon.gDebugLog = hs.GetIniSetting(GENERAL_GROUP, "DebugLog", "0", XAP_INI_FILE)
    hsCommon.gDisableNewDevices = hs.GetIniSetting(GENERAL_GROUP, "DisableNewDevices", "0", XAP_INI_FILE)
    hsCommon.gRestartOnNoHeartbeat = hs.GetIniSetting(GENERAL_GROUP, "RestartOnNoHeartbeat", "0", XAP_INI_FILE)

    gSpeakHS = hs.GetIniSetting(GENERAL_GROUP, "SpeakHS", "0", XAP_INI_FILE)
    gVR = hs.GetIniSetting(GENERAL_GROUP, "VR", "0", XAP_INI_FILE)

    ' The loop bound comes from gCallbackEnable, which is declared 0 To 9, so exactly ten
    ' CallbackN keys are read.
    For i = 0 To UBound(gCallbackEnable)
      gCallbackEnable(i) = hs.GetIniSetting(GENERAL_GROUP, "Callback" & CStr(i), "0", XAP_INI_FILE)
    Next

    ' Fixed IR capacity: 1 zone, 14 devices, 36 keys. This matches the layout SetupIRDictionary
    ' reads, with 14 device names and 36 labels per device.
    hsCommon.gIRZones = 1
    hsCommon.gIRMaxDevices = 14
    hsCommon.gIRMaxKeys = 36
    hsCommon.gIRMatchSupport = True
    hsCommon.gIRHasOptions = True

    gToWritelog = hs.GetIniSetting(GENERAL_GROUP, "ToWritelog", "0", XAP_INI_FILE)
    gDisconnect = hs.GetIniSetting(GENERAL_GROUP, "Disconnect", "0", XAP_INI_FILE)
    gX10Passthrough = hs.GetIniSetting(GENERAL_GROUP, "X10Passthrough", "", XAP_INI_FILE)
    ' By default all sixteen house codes A to P are passed through.
    gX10PassthroughHC = hs.GetIniSetting(GENERAL_GROUP, "X10PassthroughHC", "ABCDEFGHIJKLMNOP", XAP_INI_FILE)
    gIRPassthrough = hs.GetIniSetting(GENERAL_GROUP, "IRPassthrough", "", XAP_INI_FILE)
    gX10TargetAddress = hs.GetIniSetting(GENERAL_GROUP, "X10TargetAddress", "", XAP_INI_FILE)
    gIRTargetAddress = hs.GetIniSetting(GENERAL_GROUP, "IRTargetAddress", "", XAP_INI_FILE)

    gX10Interface = hs.GetIniSetting(GENERAL_GROUP, "X10Interface", "0", XAP_INI_FILE)
    gIRInterface = hs.GetIniSetting(GENERAL_GROUP, "IRInterface", "0", XAP_INI_FILE)

    ' A segment flag is True only when the stored value is exactly "1". The loop bound comes from
    ' arrBSCSegmentName, so gBSCNameSegment and arrBSCSegmentDefault must be at least as long.
    For iPos = 0 To UBound(hsCommon.arrBSCSegmentName)
      hsCommon.gBSCNameSegment(iPos) = (hs.GetIniSetting(GENERAL_GROUP, "BSCNameSegment" & CStr(iPos), hsCommon.arrBSCSegmentDefault(iPos), XAP_INI_FILE) = "1")
    Next

    ' The IR maps are only built when the IR interface is enabled. Otherwise they stay empty after
    ' the Clear above.
    If gIRInterface Then
      SetupIRDictionary()
    End If

    ' Rebuilds the trigger arrays and timeout collections from the host's events.
    gXapTriggers = GetPluginTriggers()

    ' Both addresses fall back to the literal "Default" when the master INI has no value.
    xapGlobal.gInterfaceAddress = hs.GetINISetting(XAP_INI_MASTER_GROUP, "InterfaceAddress", "Default", XAP_INI_MASTER_FILE)
    xapGlobal.gBroadcastAddress = hs.GetINISetting(XAP_INI_MASTER_GROUP, "BroadcastAddress", "Default", XAP_INI_MASTER_FILE)

    ' hs.Plugin is only called when a name is configured.
    gX10PassthroughObject = If(gX10Passthrough <> "", hs.Plugin(gX10Passthrough), Nothing)
    gIRPassthroughObject = If(gIRPassthrough <> "", hs.Plugin(gIRPassthrough), Nothing)
    gDontSendWritelog = False

  Catch ex As Exception
    xapGlobal.hsWritelogEx("draviNor", "InitXapPlugin", ex.Message)
  End Try

End Sub

''' <summary>
''' The action fields are split on Chr(2). Fields 0 and 1 are not read. Field 2 is the xAP class,
''' field 3 the target, field 4 the section, then 11 name/value pairs follow. With a section set,
''' at least 27 fields are needed. Fewer throw, and the error is logged.
''' </summary>
Public Sub SendXapAction(ByRef actionStr As String)
  Dim i, j, k As Short
  Dim sMsgClass, sTarget, sCmd As String
  Dim x As Object
  Dim sb As System.Text.StringBuilder
  Dim sSection, info As String

  Try
    ' With the Disconnect setting on, actions are dropped without sending anything.
    If (gDisconnect) Then
      Exit Sub
    End If

    ' The limit of -1 keeps every field, so empty fields still hold their position and the fixed
    ' indexes below stay aligned.
    x = Split(actionStr, Chr(2), -1)

    j = 2

    sMsgClass = Trim(x(j))
    sTarget = Trim(x(j + 1))
    j = j + 2

    ' The loop runs exactly once, so each action produces at most one message.
    For k = 1 To 1

      sb = New System.Text.StringBuilder()

      sSection = Trim(x(j))
      j = j + 1

      ' With an empty section the action sends nothing.
      If sSection <> "" Then
        ' Eleven name/value pairs follow the section. Each pass advances j by 2, even when the
        ' name is empty, so a blank pair still uses its two fields.
        For i = 1 To 11
          sCmd = Trim(x(j))
          If Not (sCmd = "") Then
            ' Each pair is prefixed with a null char and Mid then drops the first one. For
            ' example, ("State","on"), ("","x"), ("Level","5") gives "State" Chr(1) "on" null
            ' "Level" Chr(1) "5". With no named pairs the body is "" and the message is still
            ' sent.
            sb.Append(vbNullChar)
            sb.Append(sCmd)
            sb.Append(Chr(1))
            sb.Append(Trim(x(j + 1)))
          End If
          j = j + 2
        Next
        info = Mid(sb.ToString, 2)

        xapGlobal.SendXap(sTarget, sMsgClass, sSection, info, "", "")
      Else
        j = j + 6
      End If
      sb = Nothing

    Next  ' cycle through action

    Exit Sub
  Catch ex As Exception
    xapGlobal.hsWritelogEx("draviNor", "SendXapAction", ex.Message)

  End Try

End Sub

Public Function GetPluginTriggers() As Boolean

  Dim EventEnum As Object
  Dim e As Object
  Dim CountChanged As Boolean
  Dim TriggerData As Object
  Dim sError As String
  Dim ObjTimeoutItem As MessageTriggerEvent
  Dim oCollection As Collection
  Dim sSource As String
  Dim count As Short

  Try

    xapGlobal.hsWritelog("draviNor", "GetPluginTriggers")

    ' Every array is reset to one element, so none is Nothing even when no trigger is found.
    ' Starting count at -1 puts the first valid trigger at index 0, over that placeholder.
    count = 0
    ReDim TriggerCallback(count)
    ReDim TriggerPUID(count)
    ReDim TriggerSource(count)
    ReDim TriggerTarget(count)
    ReDim TriggerClass(count)
    ReDim TriggerSection(count)
    ReDim TriggerKey(count)
    ReDim TriggerValue(count)

    count = -1

    ' The timeout collection and its by-source index are rebuilt from scratch. The filter
    ' dictionaries are not cleared, so their entries add up across calls, with duplicates avoided
    ' by ContainsKey.
    hsCommon.oReceivedTimeoutCollection = New Collection
    hsCommon.TriggerSourceDictionary.Clear()

    GetPluginTriggers = False

    EventEnum = hs.GetEventEnumerator

    If IsReference(EventEnum) Then

      CountChanged = True
      Do While CountChanged

        CountChanged = False

        Do While Not EventEnum.Finished

          If EventEnum.CountChanged Then
            'Start over with the new list
            CountChanged = True
          End If

          e = EventEnum.GetNext

          If Not e Is Nothing Then
            If e.pi_trig_name = "Xap Message" Then

              ' The result is set before the field count is checked, so an ill-formed "Xap
              ' Message" trigger still makes the function return True.
              GetPluginTriggers = True
              TriggerData = Split(e.pi_trigger, Chr(2))

              ' At least nine fields (indexes 0 to 8) are needed. Shorter strings are logged, with
              ' Chr(2) shown as "|" and Chr(1) as "~", and then skipped.
              If UBound(TriggerData) < 8 Then
                sError = "Event Trigger " & e.Name & " is ill-formed in Homeseer's Event pi_trigger property " & Replace(Replace(e.pi_trigger, Chr(2), "|"), Chr(1), "~")
                Call xapGlobal.hsWritelog("draviNor", sError)
              Else

                count = count + 1
                ReDim Preserve TriggerCallback(count)
                ReDim Preserve TriggerSource(count)
                ReDim Preserve TriggerTarget(count)
                ReDim Preserve TriggerClass(count)
                ReDim Preserve TriggerSection(count)
                ReDim Preserve TriggerKey(count)
                ReDim Preserve TriggerValue(count)
                ReDim Preserve TriggerPUID(count)

                ' The whole trigger string is kept as the callback. Fields 2 to 8 are stored for
                ' matching: the UID in upper case and the rest in lower case.
                TriggerCallback(count) = e.pi_trigger
                TriggerPUID(count) = UCase(TriggerData(2))
                TriggerSource(count) = LCase(TriggerData(3))
                TriggerTarget(count) = LCase(TriggerData(4))
                TriggerClass(count) = LCase(TriggerData(5))
                TriggerSection(count) = LCase(TriggerData(6))
                TriggerKey(count) = LCase(TriggerData(7))
                TriggerValue(count) = LCase(TriggerData(8))

                ' The filter dictionaries receive the raw field in its original case. Fields that
                ' are blank after trimming are not added.
                If (Trim(TriggerData(2)) <> "") And Not PUIDDictionary.ContainsKey(TriggerData(2)) Then
                  PUIDDictionary.Add(TriggerData(2), TriggerData(2))
                End If
                If (Trim(TriggerData(3)) <> "") And Not SourceDictionary.ContainsKey(TriggerData(3)) Then
                  SourceDictionary.Add(TriggerData(3), TriggerData(3))
                End If
                If (Trim(TriggerData(4)) <> "") And Not TargetDictionary.ContainsKey(TriggerData(4)) Then
                  TargetDictionary.Add(TriggerData(4), TriggerData(4))
                End If
                If (Trim(TriggerData(5)) <> "") And Not ClassDictionary.ContainsKey(TriggerData(5)) Then
                  ClassDictionary.Add(TriggerData(5), TriggerData(5))
                End If
                If (Trim(TriggerData(6)) <> "") And Not SectionNameDictionary.ContainsKey(TriggerData(6)) Then
                  SectionNameDictionary.Add(TriggerData(6), TriggerData(6))
                End If
                If (Trim(TriggerData(7)) <> "") And Not SectionKeyDictionary.ContainsKey(TriggerData(7)) Then
                  SectionKeyDictionary.Add(TriggerData(7), TriggerData(7))
                End If

              End If


            ElseIf e.pi_trig_name = "Xap Event Trigger" Then

              TriggerData = Split(e.pi_trigger, Chr(2))

              ' This trigger type needs at least four fields: field 2 holds the timeout and field
              ' 3 the source.
              If UBound(TriggerData) < 3 Then
                sError = "Event Trigger " & e.Name & " is ill-formed in Homeseer's Event pi_trigger property " & Replace(Replace(e.pi_trigger, Chr(2), "|"), Chr(1), "~")
                Call xapGlobal.hsWritelog("draviNor", sError)
              Else

                ' A timeout of 0, or a non-numeric timeout that Val turns into 0, creates no
                ' timeout item.
                If Val(TriggerData(2)) <> 0 Then

                  ObjTimeoutItem = New MessageTriggerEvent
                  ObjTimeoutItem.Timeout = Val(TriggerData(2))
                  sSource = TriggerData(3)
                  ' An empty source, or "*.*.*", is stored as ">".
                  If sSource = "" Or sSource = "*.*.*" Then
                    sSource = ">"
                  End If
                  ObjTimeoutItem.Source = LCase(sSource)

                  ObjTimeoutItem.TriggerEvent = e.pi_trigger
                  ObjTimeoutItem.EventRaised = False
                  ' The timeout clock starts at load time, because the last-received date is set
                  ' to Now.
                  ObjTimeoutItem.LastReceivedDate = Now
                  hsCommon.oReceivedTimeoutCollection.Add(ObjTimeoutItem)

                  ' Items are grouped by source. An existing group is taken out, the item appended
                  ' and the group put back under the same key. The same item object is also held
                  ' in oReceivedTimeoutCollection.
                  If hsCommon.TriggerSourceDictionary.ContainsKey(sSource) Then
                    oCollection = hsCommon.TriggerSourceDictionary(sSource)
                    hsCommon.TriggerSourceDictionary.Remove(sSource)
                  Else
                    oCollection = New Collection
                  End If

                  oCollection.Add(ObjTimeoutItem)
                  hsCommon.TriggerSourceDictionary.Add(sSource, oCollection)

                  Call hs.writelog("draviNor", "GetTriggers TimeoutCount=" & hsCommon.oReceivedTimeoutCollection.Count & ",src=" & sSource & ",time=" & TriggerData(2) & ",srccnt=" & hsCommon.TriggerSourceDictionary.Count)

                End If

              End If

            End If

          End If

        Loop

      Loop

    End If

    EventEnum = Nothing

    Exit Function
  Catch ex As Exception
    xapGlobal.hsWritelogEx("draviNor", "GetPluginTriggers", ex.Message)
  End Try

End Function

''' <summary>
''' Registers hsCommon.oMe with the host for event callbacks.
''' </summary>
Public Sub RegisterEvents()

  Dim i As Short

  Try

    hsCommon.gTriggerEnable = 0
    For i = 0 To UBound(gCallbackEnable)
      If gCallbackEnable(i) Then hsCommon.gTriggerEnable = hsCommon.gTriggerEnable + 2 ^ i
    Next

    hsCommon.gTriggerEnable = 0
    ' The mask actually passed to RegisterEventCB is EV_TYPE_STATUS Or EV_TYPE_STRING.
    hsCommon.gTriggerEnable = hsCommon.gTriggerEnable Or EV_TYPE_STATUS
    hsCommon.gTriggerEnable = hsCommon.gTriggerEnable Or EV_TYPE_STRING

    Call hs.RegisterEventCB(hsCommon.gTriggerEnable, hsCommon.oMe)

    Exit Sub
  Catch ex As Exception
    xapGlobal.hsWritelogEx("draviNor", "RegisterEvents", ex.Message)
  End Try

End Sub

Public Sub SetupIRDictionary()
  Dim sLabelFile As String
  Dim objFile As FileStream
  Dim objFile2 As FileStream
  Dim rs_file, rs_file1 As StreamReader
  Dim sRead, zRead, sKey, sHexButton As String
  Dim i, iItem, iZone As Short
  Dim sCodes(13) As String
  Dim sDeviceNames(32) As String
  Dim blNames As Boolean
  Dim sZoneFile As String
  Dim yRead As String

  Try

    sLabelFile = hs.GetAppPath & hsCommon.slash & "Config" & hsCommon.slash & "irlbl.cfg"
    sZoneFile = hs.GetAppPath & hsCommon.slash & "Config" & hsCommon.slash & "irzones.cfg"

    If System.IO.File.Exists(sLabelFile) Then
      rs_file = New StreamReader(sLabelFile)

      iItem = 1
      iZone = 1
      If System.IO.File.Exists(sZoneFile) Then
        rs_file1 = New StreamReader(sZoneFile)
        blNames = True
      Else
        rs_file1 = Nothing
        blNames = False
      End If

      Do While rs_file.Peek() >= 0
        ' Double quotes are removed from every line before use.
        sRead = Replace(rs_file.ReadLine(), """", "")

        If iItem < 15 Then
          sDeviceNames(iItem - 1) = sRead
          If blNames Then
            zRead = Replace(rs_file1.ReadLine(), """", "")
          Else
            zRead = "1"
          End If
          ' A numeric zone value is used as the code and "17" becomes "0". Anything non-numeric
          ' becomes "1".
          If IsNumeric(zRead) Then
            If zRead <> "17" Then
              sCodes(iItem - 1) = zRead
            Else
              'If zone was deleted in button editor, then skip those commands also
              sCodes(iItem - 1) = "0"
            End If
          Else
            sCodes(iItem - 1) = "1"
          End If
        ElseIf iItem > 32 And iZone < 15 Then
          ' Blank labels add no entry but still take up their index, because iItem advances on
          ' every line.
          If sRead <> "" Then
            sHexButton = UCase(sDeviceNames(iZone - 1) & " " & sRead)
            gIRDictionary.Add(CStr(iItem - 33) & "," & sCodes(iZone - 1), sHexButton)
            If Not gIRDictionaryReverse.ContainsKey(sHexButton) Then gIRDictionaryReverse.Add(sHexButton, CStr(iItem - 33))
          End If

          If iItem = 32 + 36 * iZone Then
            iZone = iZone + 1
          End If
        End If

        iItem = iItem + 1
      Loop

      rs_file.Close()
      rs_file = Nothing
      If blNames Then
        rs_file1.Close()
        rs_file = Nothing
      End If
    End If

    Exit Sub
  Catch ex As Exception
    xapGlobal.hsWritelogEx("draviNor", "SetupIRDictionary", ex.Message)
  End Try
End Sub


Public Sub SaveXAPDictionary()
  Call Database.SaveBSCDictionary()
End Sub

''' <summary>
''' Rewrites one XAP_DEVICES_INI section with every non-empty key as "key=" and an empty value. This
''' is the form PopulateTriggerDictionary reads back.
''' </summary>
Private Sub SaveTriggerDictionary(ByRef sGroup As String, ByRef oDictionary As Dictionary(Of String, String))
  Dim key As String
  Dim item As KeyValuePair(Of String, String)
  Try
    Call hs.ClearINISection(sGroup, XAP_DEVICES_INI)
    For Each item In oDictionary
      key = item.Key
      If key <> "" Then
        Call hs.SaveIniSetting(sGroup, key, "", XAP_DEVICES_INI)
      End If
    Next
  Catch ex As Exception
    xapGlobal.hsWritelogEx("draviNor", "SaveTriggerDictionary", ex.Message)
  End Try
End Sub


Public Function BooleanTo01(ByRef b As Boolean) As String

  If b Then
    BooleanTo01 = "1"
  Else
    BooleanTo01 = "0"
  End If

End Function

''' <summary>
''' Parses 1 to 4 hex digits by left-padding them with "0" to four places and summing base 16 from
''' the left. Letters map by Asc - 65 + 10, so A is 10 and F is 15. For example, "1A" gives
''' ((0*16+0)*16+1)*16+10 = 26. An empty string or more than four characters returns -1, and an
''' exception returns 0.
''' </summary>
Public Function FromHex(sNumber As String) As Integer
  Dim power(3) As String
  Dim iLen, i As Integer
  Dim res As Integer

  Try

    iLen = Len(sNumber)
    If iLen < 1 Or iLen > 4 Then
      FromHex = -1
      Exit Function
    End If

    If iLen = 1 Then
      power(0) = "0"
      power(1) = "0"
      power(2) = "0"
      power(3) = UCase(sNumber)
    ElseIf iLen = 2 Then
      power(0) = "0"
      power(1) = "0"
      power(2) = UCase(Left(sNumber, 1))
      power(3) = UCase(Right(sNumber, 1))
    ElseIf iLen = 3 Then
      power(0) = "0"
      power(1) = UCase(Left(sNumber, 1))
      power(2) = UCase(Mid(sNumber, 2, 1))
      power(3) = UCase(Right(sNumber, 1))
    Else
      power(0) = UCase(Left(sNumber, 1))
      power(1) = UCase(Mid(sNumber, 2, 1))
      power(2) = UCase(Mid(sNumber, 3, 1))
      power(3) = UCase(Right(sNumber, 1))
    End If

    res = 0
    For i = 0 To 3
      If IsNumeric(power(i)) Then
        res = res * 16 + Val(power(i))
      Else
        res = res * 16 + Asc(power(i)) - 65 + 10
      End If
    Next

    FromHex = res

    Exit Function
  Catch ex As Exception
    xapGlobal.hsWritelogEx("draviNor", "FromHex", ex.Message)
    FromHex = 0
  End Try

End Function

''' <summary>
''' The two-digit version of FromHex: one digit is padded with "0" and "FF" gives 15*16+15 = 255. A
''' length outside 1 to 2 returns -1, and an exception returns 0.
''' </summary>
Public Function FromHexShort(ByRef sNumber As String) As Short

  Dim power(1) As String
  Dim i As Short
  Dim res As Short

  Try

    If Len(sNumber) < 1 Or Len(sNumber) > 2 Then
      FromHexShort = -1
      Exit Function
    End If

    If Len(sNumber) = 1 Then
      power(0) = "0"
    Else
      power(0) = UCase(Left(sNumber, 1))
    End If

    power(1) = UCase(Right(sNumber, 1))

    res = 0
    For i = 0 To 1
      If IsNumeric(power(i)) Then
        res = res * 16 + Val(power(i))
      Else
        res = res * 16 + Asc(power(i)) - 65 + 10
      End If
    Next

    FromHexShort = res

    Exit Function
  Catch ex As Exception
    xapGlobal.hsWritelogEx("draviNor", "FromHexShort", ex.Message)
    FromHexShort = 0
  End Try

End Function

Private Sub AddToBSCSend(ByRef oDevice As Object)

  Dim sData As String
  Dim parts As String()
  Dim oReport As xAPReport
  Dim sDC, sBSCNm, sKey As String

  Try
    ' Devices whose interface is this plugin (compared ignoring case) are not added.
    If UCase(oDevice.interface) <> UCase(IFACE_NAME) Then

      sBSCNm = BSCName(oDevice)
      ' The key is the local xAP source plus the device's BSC name, and an entry is only created
      ' when the key is new.
      sKey = hsCommon.gXap.XapSource & ":" & sBSCNm

      If Not BSCSendDictionary.ContainsKey(sKey) Then

        oReport = New xAPReport
        With oReport

          ' The device must have a one-character house code and a device code of at most two
          ' characters. Otherwise the routine leaves without adding anything.
          If Not (Len(oDevice.hc) = 1) Or (Len(oDevice.DC) > 2) Then Exit Sub
          sDC = UCase(oDevice.hc) & oDevice.DC

          ' For example, a 23-character key is read from section XAP_BSC_SEND & "3". The stored
          ' value is comma-separated: field 1 is reject, field 2 is accept and field 5 is the
          ' detected date. With nothing stored, the default marks the device as neither rejected
          ' nor accepted, detected now.
          sData = hs.GetIniSetting(XAP_BSC_SEND & CStr(Len(sKey) Mod 10), sKey, "", XAP_DEVICES_INI)
          If sData = "" Then sData = ",0,0,0,0," & Now()

          If sData <> "" Then
            parts = sData.Split(CChar(","))
            ' Padding to six elements means a stored value with fewer commas leaves blank fields
            ' instead of making parts(5) throw.
            ReDim Preserve parts(5)
            If IsDate(parts(5)) Then
              .DetectedDate = CDate(parts(5))
            Else
              .DetectedDate = Now()
            End If
            .DC = sDC
            .Reject = (parts(1) = "1")
            .Accept = (parts(2) = "1")

            If .Accept Then
              ' Only accepted devices get a UID, and the index stays "" otherwise.
              .index = xapGlobal.UID(sDC)
            Else
              .index = ""
            End If

            ' The device counts as controllable when bit value 16 of its misc flags is clear.
            .Controllable = (oDevice.misc And 16S) = 0
            .Source = hsCommon.gXap.XapSource
            .Channel = ""
            .Subaddress = sBSCNm

            SetSubaddressProperties(sBSCNm, oReport)
            BSCSendDictionary.Add(sKey, oReport)

          End If
        End With
      End If
    End If
    Exit Sub
  Catch ex As Exception
    xapGlobal.hsWritelogEx("draviNor", "AddToBSCSend", ex.Message)
  End Try
End Sub

''' <summary>
''' Sets Location, Name and FunctionType on oXap from a dotted BSC name. Padding parts to the
''' segment count keeps short names from throwing.
''' </summary>
Private Sub SetSubaddressProperties(ByVal sSubaddress As String, ByVal oXap As xAPReport)

  Dim parts() As String
  Dim i As Integer

  Try
    parts = sSubaddress.Split(CChar("."))
    ReDim Preserve parts(UBound(gBSCNameSegment))
    With oXap
      i = 0
      ' In the short form, disabled segments are absent from the name, so i counts only the
      ' enabled segments in BSCName's order. For example, with segments 1, 3 and 5 enabled,
      ' "Kitchen.Lamp.Dimmer" gives Location "Kitchen", Name "Lamp" and FunctionType "Dimmer".
      If gBSCShortName Then
        If gBSCNameSegment(0) Then i += 1

        If gBSCNameSegment(1) Then
          .Location = parts(i)
          i += 1
        End If

        If gBSCNameSegment(2) Then
          i += 1
        End If

        If gBSCNameSegment(3) Then
          .Name = parts(i)
          i += 1
        End If

        If gBSCNameSegment(4) Then
          i += 1
        End If

        If gBSCNameSegment(5) Then
          .FunctionType = parts(i)
        End If

      Else
        ' In the long form BSCName produces three dotted parts: the joined segments, the
        ' fixed-width code and the type. They land here in that order.
        .Location = parts(0)
        .Name = parts(1)
        .FunctionType = parts(2)
      End If
    End With

  Catch ex As Exception
    xapGlobal.hsWritelogEx("draviNor", "SetSubaddressProperties", ex.Message)
  End Try
End Sub

''' <summary>
''' Rebuilds BSCSendDeviceDictionary, keyed by device code, which NotifyBSC uses for lookup. All
''' local entries go in first, then reporting entries that are accepted and controllable, so for a
''' shared device code the first entry wins and every later one is only logged.
''' </summary>
Public Sub RemoveDuplicateUID()

  Dim oXap As xAPReport
  Dim sDC As String

  Try

    BSCSendDeviceDictionary.Clear()

    For Each itm As KeyValuePair(Of String, xAPReport) In BSCSendDictionary
      oXap = BSCSendDictionary.Item(itm.Key)
      sDC = oXap.DC
      ' The index is refreshed on every rebuild: the current UID for accepted entries and "" for
      ' the rest.
      If Not oXap.Accept Then
        oXap.index = ""
      Else
        oXap.index = xapGlobal.UID(sDC)
      End If
      If BSCSendDeviceDictionary.ContainsKey(sDC) Then
        xapGlobal.hsWritelog("draviNor", "Device Code " & sDC & " is defined more than once")
      Else
        BSCSendDeviceDictionary.Add(sDC, oXap)
        If gDebugLog Then
          xapGlobal.hsWritelog(PLUGIN_DEBUG, "BSCSendDictionary1 " & sDC & ",Accept=" & CStr(oXap.Accept))
        End If
      End If
    Next

    For Each itm As KeyValuePair(Of String, xAPReport) In xAPReportingDictionary
      oXap = itm.Value
      If oXap.Accept And oXap.Controllable Then
        sDC = oXap.DC
        If BSCSendDeviceDictionary.ContainsKey(sDC) Then
          xapGlobal.hsWritelog("draviNor", "Device Code " & sDC & " is defined more than once")
        Else
          BSCSendDeviceDictionary.Add(sDC, oXap)
          If gDebugLog Then
            xapGlobal.hsWritelog(PLUGIN_DEBUG, "BSCSendDictionary2 " & sDC & ",Accept=" & CStr(oXap.Accept))
          End If
        End If
      End If
    Next

    oXap = Nothing
    Exit Sub
  Catch ex As Exception
    xapGlobal.hsWritelogEx("draviNor", "RemoveDuplicateUID", ex.Message)
  End Try

End Sub

''' <summary>
''' Builds the device's BSC name from six segments: interface (default "HS"), location, second
''' location, name, house and device code passed through xAPDC, and type. Blank segments become
''' "Unknown". gBSCNameSegment must have at least six entries, since indexes 0 to 5 are written.
''' </summary>
Public Function BSCName(ByRef oDevice As Object) As String
  Dim i As Integer
  Dim parts() As String
  Dim sBSCNm As String

  Try
    ReDim parts(UBound(gBSCNameSegment))
    parts(0) = oDevice.Interface
    If parts(0) = "" Then parts(0) = "HS"
    parts(1) = oDevice.Location
    If parts(1) = "" Then parts(1) = "Unknown"
    parts(2) = oDevice.Location2
    If parts(2) = "" Then parts(2) = "Unknown"
    parts(3) = oDevice.name
    If parts(3) = "" Then parts(3) = "Unknown"
    parts(4) = oDevice.hc & oDevice.dc
    If parts(4) = "" Then
      parts(4) = "Unknown"
    Else
      parts(4) = xAPDC(parts(4))
    End If

    ' In the type, spaces become "_" and both kinds of slash are removed.
    parts(5) = Replace(Replace(Replace(oDevice.dev_type_string, " ", "_"), "/", ""), "\", "")
    If parts(5) = "" Then parts(5) = "Unknown"

    sBSCNm = ""
    ' Short form: the enabled segments are joined by ".". For example, with segments 1, 3 and 5
    ' enabled, location "Living Room", name "Lamp" and type "Lamp Module" give
    ' "Living_Room.Lamp.Lamp_Module". With no segment enabled the result is "Unknown".
    If gBSCShortName Then

      For i = 0 To UBound(gBSCNameSegment)
        If gBSCNameSegment(i) Then
          If sBSCNm <> "" Then sBSCNm = sBSCNm & "."
          sBSCNm = sBSCNm & parts(i)
        End If
      Next
      If sBSCNm = "" Then sBSCNm = "Unknown"
      BSCName = Replace(sBSCNm, " ", "_")
      Exit Function
    Else
      ' Long form: enabled segments 0-4 joined by "_", then "draviNor_" and the last four
      ' characters of the house code's ASCII value followed by the device code, then the type. For
      ' example, A5 gives "_655", and A12 gives "6512".
      For i = 0 To 4
        If gBSCNameSegment(i) Then
          If sBSCNm <> "" Then sBSCNm = sBSCNm & "_"
          sBSCNm = sBSCNm & parts(i)
        End If
      Next
      If sBSCNm = "" Then sBSCNm = "Unknown"
      sBSCNm = Replace(sBSCNm, " ", "_")
      BSCName = sBSCNm & "." & Left("draviNor______________", 12) & Right("____" & Asc(oDevice.hc) & oDevice.DC, 4) & "." & Replace(Replace(Replace(oDevice.dev_type_string, " ", "_"), "/", ""), "\", "")
      Exit Function
    End If

  Catch ex As Exception
    xapGlobal.hsWritelogEx("draviNor", "BSCName", ex.Message)
    ' An exception returns "", which callers then use as the name.
    BSCName = ""
  End Try

End Function

Public Sub PopulateXAPDictionary()
  Call Database.PopulateBSCDictionary()
End Sub

''' <summary>
''' Loads the six filter dictionaries from the XAP_DEVICES_INI sections UID, Source, Target, Class,
''' Section and Key.
''' </summary>
Public Sub PopulateTriggerDictionaries()
  PopulateTriggerDictionary("UID", PUIDDictionary)
  PopulateTriggerDictionary("Source", SourceDictionary)
  PopulateTriggerDictionary("Target", TargetDictionary)
  PopulateTriggerDictionary("Class", ClassDictionary)
  PopulateTriggerDictionary("Section", SectionNameDictionary)
  PopulateTriggerDictionary("Key", SectionKeyDictionary)
End Sub


Public Sub PopulateXAPRawDictionary()
  Call Database.PopulateRawDictionary()
End Sub

''' <summary>
''' GetINISection returns "key=value" entries separated by null chars. Only the text before the
''' first "=" is kept, entries without "=" are skipped, and keys already present are left as they
''' are. For example, "Kitchen=" null "Lounge=" adds Kitchen and Lounge.
''' </summary>
Public Sub PopulateTriggerDictionary(ByRef sGroup As String, ByRef oDictionary As Dictionary(Of String, String))
  Dim keys() As String
  Dim key As String
  Dim i, j As Short
  Dim keysstring As String

  Try
    keysstring = hs.GetINISection(sGroup, XAP_DEVICES_INI)
    If keysstring <> "" Then
      keys = keysstring.Split(CChar(vbNullChar))
      For i = 0 To UBound(keys)
        key = keys(i)
        j = InStr(key, "=")
        If j > 0 Then
          key = Left(key, j - 1)
          If Not oDictionary.ContainsKey(key) Then
            oDictionary.Add(key, key)
          End If
        End If
      Next
    End If


  Catch ex As Exception
    xapGlobal.hsWritelogEx("draviNor", "PopulateTriggerDictionary", ex.Message)
  End Try

End Sub

''' <summary>
''' Case-insensitive: "on" gives UON, "off" gives UOFF, anything else gives UFAIL. StatusToOnOff maps
''' these back.
''' </summary>
Public Function OnOffToStatus(ByRef sState As String) As Short

  If LCase(sState) = "on" Then
    OnOffToStatus = UON
  ElseIf LCase(sState) = "off" Then
    OnOffToStatus = UOFF
  Else
    OnOffToStatus = UFAIL
  End If

End Function

''' <summary>
''' Any value other than UON or UOFF gives "FAIL".
''' </summary>
Public Function StatusToOnOff(ByRef iState As Short) As String

  If iState = UON Then
    StatusToOnOff = "ON"
  ElseIf iState = UOFF Then
    StatusToOnOff = "OFF"
  Else
    StatusToOnOff = "FAIL"
  End If

End Function

''' <summary>
''' sTarget is "source:pattern". The pattern's dotted parts are compared, in lower case, with each
''' accepted local device's BSC name. "*" matches anything, and "&gt;" ends the pattern so that
''' every later part stays "*". Without a ":" nothing is sent. For example, "x:kitchen.&gt;" matches
''' every name whose first part is "kitchen".
''' </summary>
Public Sub BSCQuery(ByRef sTarget As String, ByVal sID As String)

  Dim parts(), aPart() As String
  Dim matchfound As Boolean
  Dim i, count As Short
  Dim iDeviceRef As Integer
  Dim sDC, sBSC As String

  Try
    If BSCSendDictionary.Count <= 0 Then
      Exit Sub
    End If

    ' The pattern starts as all wildcards, one per name segment.
    parts = "* * * * * * * * * * *".Split(CChar(" "))
    ReDim Preserve parts(UBound(gBSCNameSegment))

    i = InStr(sTarget, ":")
    If i > 0 Then

      sDC = Mid(sTarget, i + 1)
      If sDC <> "" Then
        aPart = sDC.Split(CChar("."))
        ' A pattern with more parts than there are name segments is cut down to the segment count.
        If UBound(aPart) > UBound(parts) Then
          ReDim Preserve aPart(UBound(parts))
        End If
        For count = 0 To UBound(aPart)
          If aPart(count) = ">" Then
            Exit For
          Else
            parts(count) = LCase(aPart(count))
          End If
        Next
      End If

    Else
      Exit Sub
    End If

    For Each itm As KeyValuePair(Of String, xAPReport) In BSCSendDictionary

      With itm.Value
        If .Accept Then
          sDC = .DC

          ' Devices the host no longer has (a reference of -1) are skipped.
          iDeviceRef = hsDeviceExists(sDC)

          If iDeviceRef > -1 Then

            sBSC = BSCName(hsGetDevice(iDeviceRef))

            aPart = Split(LCase(sBSC), ".")
            matchfound = True

            For count = 0 To UBound(aPart)
              If parts(count) <> "*" And aPart(count) <> parts(count) Then
                matchfound = False
                Exit For
              End If
            Next

            If matchfound Then

              ' An sID other than "*" must also equal the UID point of the device, compared
              ' ignoring case.
              If sID <> "*" Then
                matchfound = (LCase(sID) = LCase(xapGlobal.UIDPoint(xapGlobal.UID(sDC))))
              End If

              If matchfound Then
                xapGlobal.SendXap("", "xAPBSC.info", "output.state", IncludeContent(sDC), sBSC, xapGlobal.UID(sDC))
              End If
            End If
          End If
        End If
      End With
    Next

    Exit Sub

  Catch ex As Exception
    xapGlobal.hsWritelogEx("draviNor", "BSCQuery", ex.Message)
  End Try

End Sub

''' <summary>
''' Returns two digits taken from hsCommon.gArrHex: the entry at Int(iDec / 16), then the entry at
''' iDec Mod 16. For example, 200 uses entries 12 and 8. Values outside 0 to 255 give "00".
''' </summary>
Public Function ToHex(ByRef iDec As Integer) As String

  Try

    If iDec > 255 Or iDec < 0 Then
      ToHex = "00"
      Exit Function
    End If

    ToHex = hsCommon.gArrHex(Int(iDec / 16)) & hsCommon.gArrHex(iDec Mod 16)
  Catch ex As Exception
    xapGlobal.hsWritelogEx("draviNor", "ToHex", ex.Message)
    ToHex = ""
  End Try

End Function


''' <summary>
''' Returns the lowest index from ToHex(1) to ToHex(254) that no BSC entry uses. Stored indexes must
''' be in ToHex's form for the string comparison to match. An empty dictionary gives "01", and if
''' all 254 are taken the result is "FE".
''' </summary>
Public Function GetNextUID() As String

  Dim i As Short
  Dim sHex As String
  Dim found As Boolean
  Dim oXap As xAPReport

  Try

    If BSCSendDictionary.Count = 0 Then
      GetNextUID = "01"
      Exit Function
    End If

    For i = 1 To 254
      sHex = ToHex(i)
      found = False
      For Each itm As KeyValuePair(Of String, xAPReport) In BSCSendDictionary
        oXap = itm.Value
        If oXap.index = sHex Then
          found = True
          Exit For
        End If
      Next

      If Not found Then
        GetNextUID = sHex
        Exit Function
      End If
    Next

    GetNextUID = "FE"
    Exit Function

  Catch ex As Exception
    xapGlobal.hsWritelogEx("draviNor", "GetNextUID", ex.Message)
    GetNextUID = ""
  End Try

End Function

''' <summary>
''' Entries from another xAP source react only to string changes on a "text" function type, by
''' sending a command back to that device. Local entries send an event only when the status, value
''' or string really changed. iNewStatus BSC_NOTIFY_STATUS, _VALUE and _STRING select which of these
''' is compared.
''' </summary>
Public Sub NotifyBSC(ByRef sDC As String, ByRef iNewStatus As Short, ByRef vNewStatus As String)

  Dim sDevice, sData As String
  Dim iDeviceRef As Integer
  Dim parts() As String
  Dim sBSCNm, index, sContent As String
  Dim oXAP As xAPReport

  Try
    ' Only device codes indexed by RemoveDuplicateUID are notified.
    If BSCSendDeviceDictionary.ContainsKey(sDC) Then

      oXAP = BSCSendDeviceDictionary(sDC)

      If oXAP.Accept Then

        If oXAP.Source <> hsCommon.gXap.XapSource Then

          If (iNewStatus = BSC_NOTIFY_STRING) And (LCase(oXAP.FunctionType) = "text") Then

            ' With a MaxLevel the value is sent as a level fraction. For example, "40" with
            ' MaxLevel "100" sends Level "40/100".
            If oXAP.MaxLevel = "" Then
              sData = "Text" & Chr(1) & vNewStatus
            Else
              sData = "Level" & Chr(1) & vNewStatus & "/" & oXAP.MaxLevel
            End If

            ' The command goes to the part of the entry's Source before ":", followed by ":" and
            ' the entry's subaddress.
            parts = oXAP.Source.Split(CChar(":"))
            sDevice = parts(0) & ":" & oXAP.Subaddress

            xapGlobal.SendXap(sDevice, "xapBSC.Cmd", "output.state.1", "State" & Chr(1) & "OFF" & vbNullChar & sData & vbNullChar & "ID" & Chr(1) & xapGlobal.UIDPoint(oXAP.index), "", "")
          End If

          Exit Sub
        Else
          ' The cached status, value and string are all refreshed, from the argument or from the
          ' host, so the next call compares against the latest state. Val makes "5" and "5.0"
          ' count as the same status or value.
          If iNewStatus = BSC_NOTIFY_STATUS Then
            If Val(vNewStatus) = oXAP.DeviceStatus Then Exit Sub
            oXAP.DeviceStatus = CShort(Val(vNewStatus))
            oXAP.DeviceValue = hs.DeviceValue(sDC)
            oXAP.DeviceString = hs.DeviceString(sDC)
          ElseIf iNewStatus = BSC_NOTIFY_VALUE Then
            If Val(vNewStatus) = oXAP.DeviceValue Then Exit Sub
            oXAP.DeviceStatus = hs.DeviceStatus(sDC)
            oXAP.DeviceValue = Val(vNewStatus)
            oXAP.DeviceString = hs.DeviceString(sDC)
          ElseIf iNewStatus = BSC_NOTIFY_STRING Then
            If vNewStatus = oXAP.DeviceString Then Exit Sub
            oXAP.DeviceStatus = hs.DeviceStatus(sDC)
            oXAP.DeviceValue = hs.DeviceValue(sDC)
            oXAP.DeviceString = vNewStatus
          End If
        End If

        ' Any iNewStatus other than BSC_NOTIFY_STATUS, _VALUE or _STRING skips the change test and
        ' always sends.
        sContent = IncludeContent(sDC, iNewStatus, vNewStatus)
        ' The BSC name is rebuilt from the current host device, so renaming a device changes the
        ' name in later events.
        iDeviceRef = hsDeviceExists(sDC)
        sBSCNm = BSCName(hsGetDevice(iDeviceRef))
        index = xapGlobal.UID(sDC)

        xapGlobal.SendXap("", "xapbsc.event", "output.state", sContent, sBSCNm, index)
      End If
    End If
    Exit Sub
  Catch ex As Exception
    xapGlobal.hsWritelogEx("draviNor", "NotifyBSC", ex.Message)
  End Try
End Sub

''' <summary>
''' Builds "state", an optional "DisplayText" and "text", using the same Chr(1) and null separators
''' as actions. With BSC_NOTIFY_NONE, every field is read from the device. Otherwise the matching
''' field uses the value passed in.
''' </summary>
Public Function IncludeContent(ByRef sDC As String, Optional ByRef iNewStatus As Short = BSC_NOTIFY_NONE, Optional ByRef vNewStatus As String = "") As String

  Dim content As System.Text.StringBuilder
  Dim sStatus, sDisplayText, sText, sError As String

  Try

    If hs.DeviceStatus(sDC) <> UOFF Then
      ' The state is "ON" for any device status except UOFF.
      sStatus = "ON"
    Else
      sStatus = "OFF"
    End If

    ' "text" carries the device value.
    sText = hs.DeviceValue(sDC)

    sDisplayText = hs.DeviceString(sDC)
    ' CR and LF are removed so the display string stays a single value in the message body.
    sDisplayText = Replace(Replace(sDisplayText, vbCr, ""), vbLf, "")

    If iNewStatus = BSC_NOTIFY_STATUS Then
      ' A passed status counts as OFF only when Val of it equals UOFF.
      If Val(vNewStatus) <> UOFF Then
        sStatus = "ON"
      Else
        sStatus = "OFF"
      End If
    ElseIf iNewStatus = BSC_NOTIFY_VALUE Then
      sText = vNewStatus
    ElseIf iNewStatus = BSC_NOTIFY_STRING Then
      sDisplayText = Replace(Replace(vNewStatus, vbCr, ""), vbLf, "")
    End If

    content = New System.Text.StringBuilder

    content.Append("state")
    content.Append(Chr(1))
    content.Append(sStatus)

    ' DisplayText is left out when it is empty or 800 characters or longer. "state" and "text" are
    ' always present.
    If sDisplayText <> "" AndAlso (sDisplayText.Length < 800) Then
      content.Append(vbNullChar)
      content.Append("DisplayText")
      content.Append(Chr(1))
      content.Append(sDisplayText)
    End If

    content.Append(vbNullChar)
    content.Append("text")
    content.Append(Chr(1))
    content.Append(sText)

    IncludeContent = content.ToString

  Catch ex As Exception
    xapGlobal.hsWritelogEx("draviNor", "IncludeContent DC=" & sDC & ", NewStatus=" & iNewStatus.ToString & ", vNewStatus=" & vNewStatus, ex.Message)
    ' An exception returns an empty body, and the log line includes the arguments.
    IncludeContent = ""
  End Try

End Function

''' <summary>
''' Broadcasts (empty target) the local time and long date, sunrise and sunset taken from the host
''' strings via CDate, the time-zone bias and the matching GMT date and time.
''' </summary>
Public Sub TimeReport()

  Dim sTime1, sTime2, sDate2 As String
  Dim currentTime As DateTime
  Dim iTimeZone As Integer

  Try

    iTimeZone = TimeZoneNet.GetCurrentTimeBias()
    ' GMT is local time minus the bias in minutes. For example, a bias of 60 gives a GMT time one
    ' hour before local time.
    currentTime = DateAdd(DateInterval.Minute, -iTimeZone, Now())

    xapGlobal.SendXap("", "Time.Today", "Time.Today", "Time" & Chr(1) & Now().ToString("HH:mm:ss") & vbNullChar & "Date" & Chr(1) & FormatDateTime(Now, DateFormat.LongDate) & vbNullChar & _
                      "Sunrise" & Chr(1) & CDate(hs.Sunrise).ToString("HH:mm:ss") & vbNullChar & "Sunset" & Chr(1) & CDate(hs.Sunset).ToString("HH:mm:ss") & vbNullChar & "TimeZone" & Chr(1) & iTimeZone & _
                      vbNullChar & "GMTDate" & Chr(1) & FormatDateTime(currentTime, DateFormat.LongDate) & _
                      vbNullChar & "GMTTime" & Chr(1) & currentTime.ToString("HH:mm:ss"), _
                      "", "")

    Exit Sub
  Catch ex As Exception
    xapGlobal.hsWritelogEx("draviNor", "TimeReport", ex.Message)
  End Try

End Sub

''' <summary>
''' First announces every accepted local device, since the pattern "&gt;" leaves all parts wildcard
''' and the ID "*" matches any. Then it sends a query to each accepted reporting entry at
''' Source:Subaddress with its UID point as the ID.
''' </summary>
Public Sub ExchangeBSCInfo()

  Dim oXap As xAPReport

  Try
    BSCQuery(">:>", "*")

    If xAPReportingDictionary.Count > 0 Then
      For Each itm As KeyValuePair(Of String, xAPReport) In xAPReportingDictionary
        oXap = itm.Value
        If oXap.Accept Then
          xapGlobal.SendXap(oXap.Source & ":" & oXap.Subaddress, "xapbsc.query", "output.state.1", "ID" & Chr(1) & xapGlobal.UIDPoint(oXap.index), "", "")
        End If
        oXap = Nothing
      Next
    End If
    Exit Sub
  Catch ex As Exception
    xapGlobal.hsWritelogEx("draviNor", "ExchangeBSCInfo", ex.Message)
  End Try
End Sub

''' <summary>
''' A device code whose first character is not a letter A to Z has that character replaced by ToHex
''' of its code plus "_". For example, "#5" becomes "23_5", since Asc("#") is 35. Codes starting
''' with a letter are returned unchanged, in their original case.
''' </summary>
Public Function xAPDC(ByVal sDC As String) As String
  Dim s1 As String

  s1 = UCase(Left(sDC, 1))

  If s1 < "A" Or s1 > "Z" Then
    Return ToHex(Asc(s1)) & "_" & Mid(sDC, 2)
  Else
    Return sDC
  End If

End Function

''' <summary>
''' Returns the configured interface address when the host has it. Otherwise it returns the first
''' address that contains "." and no ":", or "" when there is none. sOK starts at -1, so the first
''' accepted address lands in index 0. A setting of "Default" never matches an address, so it always
''' gets the first such address.
''' </summary>
Public Function GetIP() As String

  Dim sAddrList() As String
  Dim sIP, sIP2 As String
  Dim iIndex As Integer
  Dim myAdds As System.Net.IPAddress()
  Dim myHost As System.Net.IPHostEntry
  Dim name As String
  Dim sOK As Short
  Dim blnAddrOK As Boolean

  sIP = ""

  Try

    name = System.Net.Dns.GetHostName
    myHost = System.Net.Dns.GetHostEntry(name)
    myAdds = myHost.AddressList()

    ReDim sAddrList(0)
    sAddrList(0) = ""
    sOK = -1

    For iIndex = 0 To myAdds.GetUpperBound(0)
      sIP2 = myAdds(iIndex).ToString
      If sIP2 = xapGlobal.gInterfaceAddress Then
        sIP = xapGlobal.gInterfaceAddress
        Exit For
      Else
        blnAddrOK = (InStr(1, sIP2, ".") > 0)
        If blnAddrOK Then blnAddrOK = (InStr(1, sIP2, ":") = 0)
        If blnAddrOK Then
          sOK = sOK + 1
          ReDim Preserve sAddrList(sOK)
          sAddrList(sOK) = sIP2
        End If
      End If
    Next

    If sIP = "" Then sIP = sAddrList(0)
    GetIP = sIP
    Exit Function
  Catch ex As Exception
    xapGlobal.hsWritelogEx("draviNor", "GetIP", ex.Message)
    GetIP = ""
    Exit Function
  End Try

End Function

''' <summary>
''' Lists every address of the host, IPv6 included, in the order DNS returns them. On error it
''' returns a one-element array holding "".
''' </summary>
Public Function GetIPList() As String()

  Dim sAddrList() As String
  Dim iIndex As Integer
  Dim myAdds As System.Net.IPAddress()
  Dim myHost As System.Net.IPHostEntry
  Dim name As String

  Try

    name = System.Net.Dns.GetHostName
    myHost = System.Net.Dns.GetHostEntry(name)
    myAdds = myHost.AddressList()

    ReDim sAddrList(myAdds.GetUpperBound(0))
    For iIndex = 0 To myAdds.GetUpperBound(0)
      sAddrList(iIndex) = myAdds(iIndex).ToString
    Next

    GetIPList = sAddrList
    Exit Function
  Catch ex As Exception
    xapGlobal.hsWritelogEx("draviNor", "GetIPList", ex.Message)
    ReDim sAddrList(0)
    sAddrList(0) = ""
    GetIPList = sAddrList
    Exit Function
  End Try

End Function
#End Region

End Module
