''' <summary>
''' Exposes a wide set of commands as methods that mostly convert their string arguments and pass
''' them to the matching member of hs. Numbers are converted with Val, flags with CBool and dates
''' with CDate. Methods that produce a value report it through the private xapReturn. xapReturn
''' packs that value together with hsCommon.gHomeseerCommand into a Command.Result message and sends
''' it with xapGlobal.SendXap. Many methods also set their own return value, but several return a
''' fixed False, empty string, 0 or Nothing, so the sent message is where their result appears. Only
''' the ten methods from AddVoiceCommand to DaylightSavings (skipping AppReset and
''' CreateClassString) catch exceptions and log them with hsWritelogEx; in the rest, conversion or
''' host errors reach the caller, and the class keeps no fields of its own.
''' </summary>
Class HSApplication

    Sub New()

    End Sub

    ''' <summary>
    ''' cmd is handed to hs unchanged, and any exception is caught and logged under this method's
    ''' name instead of reaching the caller.
    ''' </summary>
    Public Sub AddVoiceCommand(ByRef cmd As String)
        Try

            hs.AddVoiceCommand(cmd)
        Catch ex As Exception

            ' Every handler in this class logs with the same fixed first argument and its own
            ' method name, so log lines can be traced back to the method that failed.
            hsWritelogEx("draviNor", "AddVoiceCommand", ex.Message)
        End Try
    End Sub

    Public Sub AppReset()

    End Sub

    ''' <summary>
    ''' The host's answer is sent as text such as "True" through xapReturn. The Boolean return is
    ''' set to False regardless, and after a logged exception nothing is sent and the default False
    ''' comes back.
    ''' </summary>
    Public Function AppStarting() As Boolean
        Try

            xapReturn(CStr(hs.AppStarting()))
            AppStarting = False
        Catch ex As Exception

            hsWritelogEx("draviNor", "Appstarting", ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' timeout arrives as text and goes through Val, so "15" becomes 15 and empty or non-numeric
    ''' text becomes 0. The outcome is reported only through xapReturn, and both the success and
    ''' failure paths return False.
    ''' </summary>
    Public Function CheckRunStatus(ByRef app_name As String, ByRef timeout As String) As Boolean
        Try

            xapReturn(CStr(hs.CheckRunStatus(app_name, Val(timeout))))
            Return False
        Catch ex As Exception
            hsWritelogEx("draviNor", "CheckRunStatus", ex.Message)
            Return False
        End Try
    End Function

    Public Sub ClearAllVoiceCommands()
        Try

            hs.ClearAllVoiceCommands()
        Catch ex As Exception

            hsWritelogEx("draviNor", "ClearAllVoiceCommand", ex.Message)
        End Try
    End Sub

    Public Sub ClearLastX10()
        Try

            hs.ClearLastX10()
        Catch ex As Exception

            hsWritelogEx("draviNor", "ClearLastX10", ex.Message)
        End Try
    End Sub

    Public Sub ClearLog()
        Try

            hs.ClearLog()
        Catch ex As Exception

            hsWritelogEx("draviNor", "ClearLog", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Val turns the port text into a number, so "3" becomes 3. The host result goes out through
    ''' xapReturn, and the function itself yields an empty string both on success and after a logged
    ''' failure.
    ''' </summary>
    Public Function CloseComPort(ByRef port As String) As String
        Try

            xapReturn(hs.CloseComPort(Val(port)))
            CloseComPort = ""
        Catch ex As Exception

            hsWritelogEx("draviNor", "CloseComPort", ex.Message)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' ival makes a round trip through CStr and Val, so 72 becomes "72" and then the Double 72
    ''' before it reaches hs. The result is reported through xapReturn and the return value is
    ''' empty.
    ''' </summary>
    Public Function ControlThermostat(ByRef device As String, ByRef command As String, ByRef ival As Short) As String
        Try

            xapReturn(hs.ControlThermostat(device, command, Val(CStr(ival))))
            ControlThermostat = ""
        Catch ex As Exception

            hsWritelogEx("draviNor", "ControlThermostat", ex.Message)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' A fresh FastString is created on each call. No hs call is made and nothing is sent.
    ''' </summary>
    Public Function CreateClassString()
        Return New FastString
    End Function

    ''' <summary>
    ''' The host's answer is sent through xapReturn, and the function's own result is an empty
    ''' string whether the call succeeds or fails.
    ''' </summary>
    Public Function CreateVar(ByRef Name As String) As String
        Try

            xapReturn(hs.CreateVar(Name))
            CreateVar = ""
        Catch ex As Exception
            hsWritelogEx("draviNor", "CreateVar", ex.Message)
            CreateVar = ""
        End Try
    End Function

    ''' <summary>
    ''' The value read from hs is sent as text such as "False". SetDaylightSavings below writes the
    ''' same property without sending any result message.
    ''' </summary>
    Public Function DaylightSavings() As Boolean
        Try

            xapReturn(CStr(hs.DaylightSavings))
            DaylightSavings = False
        Catch ex As Exception

            hsWritelogEx("draviNor", "DaylightSavings", ex.Message)
            DaylightSavings = False
        End Try
    End Function

    ''' <summary>
    ''' No Try block surrounds this assignment, unlike the methods above, so an exception raised
    ''' here passes straight to the caller.
    ''' </summary>
    Public Sub SetDaylightSavings(ByRef b As Boolean)
        hs.DaylightSavings = b
    End Sub

    ''' <summary>
    ''' The current mode is sent as text, while the Integer return is the constant 0.
    ''' </summary>
    Public Function DebugMode() As Integer
        xapReturn(CStr(hs.DebugMode))
        Return 0
    End Function

    ''' <summary>
    ''' Val maps the mode text to a number, so "2" gives 2 and empty text gives 0.
    ''' </summary>
    Public Sub SetDebugMode(ByRef i As String)
        hs.SetDebugMode(Val(i))
    End Sub

    ''' <summary>
    ''' The decrypted text is delivered only through xapReturn; the function's own return is an
    ''' empty string.
    ''' </summary>
    Public Function DecryptString(ByRef sToDecrypt As String, ByRef sPassword As String) As String
        xapReturn(hs.DecryptString(sToDecrypt, sPassword))
        Return ""
    End Function

    ''' <summary>
    ''' secs is converted with Val, so "5" passes 5 and "2.5" passes 2.5. evname passes through
    ''' unchanged.
    ''' </summary>
    Public Sub DelayTrigger(ByRef secs As String, ByRef evname As String)
        hs.DelayTrigger(Val(secs), evname)
    End Sub

    ''' <summary>
    ''' The host's Boolean is stored as the return value before xapReturn reads it, so the message
    ''' carries the same "True" or "False" that the caller receives.
    ''' </summary>
    Public Function DeleteDevice(ByRef ref As String) As Boolean
        DeleteDevice = hs.DeleteDevice(Val(ref))
        xapReturn(CStr(DeleteDevice))
    End Function

    Public Sub DeleteEvent(ByRef evname As String)
        hs.DeleteEvent(evname)
    End Sub

    Public Sub DeleteIODevices(ByRef ioname As String)
        hs.DeleteIODevices(ioname)
    End Sub

    Public Sub DeleteVar(ByRef Name As String)
        hs.DeleteVar(Name)
    End Sub

    ''' <summary>
    ''' All three arguments reach hs as text without any conversion.
    ''' </summary>
    Public Sub DeviceButtonAdd(ByRef device As String, ByRef ref As String, ByRef Name As String)
        hs.DeviceButtonAdd(device, ref, Name)
    End Sub

    Public Sub DeviceButtonRemove(ByRef device As String, ByRef Name As String)
        hs.DeviceButtonRemove(device, Name)
    End Sub

    ''' <summary>
    ''' The Short count is converted to a String temporary so it fits xapReturn's ByRef String
    ''' parameter.
    ''' </summary>
    Public Function DeviceCount() As Short
        Dim count As Short = hs.devicecount()
        xapReturn(count)
    End Function

    ''' <summary>
    ''' The Short answer is stored as the result and then sent as its decimal text.
    ''' </summary>
    Public Function DeviceExists(ByRef device As String) As Short
        DeviceExists = hs.deviceExists(device)
        xapReturn(DeviceExists)
    End Function

    ''' <summary>
    ''' CStr formats the Date according to the current culture, so the text sent depends on the
    ''' machine's regional settings. The Date itself is returned unchanged.
    ''' </summary>
    Public Function DeviceLastChange(ByRef dev As String) As Date
        DeviceLastChange = hs.DeviceLastChange(dev)
        xapReturn(CStr(DeviceLastChange))
    End Function

    Public Function DeviceStatus(ByRef dev As String) As Short
        DeviceStatus = hs.devicestatus(dev)
        xapReturn(CStr(DeviceStatus))
    End Function

    Public Function DeviceString(ByRef dev As String) As String
        DeviceString = hs.DeviceString(dev)
        xapReturn(DeviceString)
    End Function

    ''' <summary>
    ''' The device is looked up by name instead of by code; the text is returned and sent without
    ''' change.
    ''' </summary>
    Public Function DeviceStringByName(ByRef Name As String) As String
        DeviceStringByName = hs.DeviceStringByName(Name)
        xapReturn(DeviceStringByName)
    End Function


    ''' <summary>
    ''' The Integer time is sent as decimal text, so 90 becomes "90". DeviceTimeByName below follows
    ''' the same flow using a name.
    ''' </summary>
    Public Function DeviceTime(ByRef dev As String) As Integer
        DeviceTime = hs.DeviceTime(dev)
        xapReturn(CStr(DeviceTime))
    End Function

    Public Function DeviceTimeByName(ByRef Name As String) As Integer
        DeviceTimeByName = hs.DeviceTimeByName(Name)
        xapReturn(CStr(DeviceTimeByName))
    End Function


    ''' <summary>
    ''' The Integer value is kept as the result and sent as text. DeviceValueByName below does the
    ''' same by name.
    ''' </summary>
    Public Function DeviceValue(ByRef dev As String) As Integer
        DeviceValue = hs.DeviceValue(dev)
        xapReturn(CStr(DeviceValue))
    End Function
    Public Function DeviceValueByName(ByRef Name As String) As Integer
        DeviceValueByName = hs.DeviceValueByName(Name)
        xapReturn(CStr(DeviceValueByName))
    End Function

    ''' <summary>
    ''' show is parsed with CBool, which accepts "True", "False" or numeric text where any non-zero
    ''' value is True. Empty text throws, and with no Try block here the exception reaches the
    ''' caller.
    ''' </summary>
    Public Sub DeviceValueAdd(ByRef device As String, ByRef values As String, ByRef show As String)
        hs.DeviceValueAdd(device, values, CBool(show))
    End Sub

    Public Function DeviceVCBuild() As String
        Return ""
    End Function

    Public Function DeviceVCProcess(ByRef command As String, ByRef iD As Integer, ByRef phrase As String) As String
        Return ""
    End Function

    Public Sub DisableEvent(ByRef evname As String)
        hs.DisableEvent(evname)
    End Sub

    Public Sub EnableEvent(ByRef evname As String)
        hs.EnableEvent(evname)
    End Sub

    ''' <summary>
    ''' Unlike DecryptString, this method both sends the encrypted text and returns it.
    ''' </summary>
    Public Function EncryptString(ByRef sToEncrypt As String, ByRef sPassword As String, Optional ByRef bRecurse As String = "")
        Dim rv As String
        rv = hs.EncryptString(sToEncrypt, sPassword)
        xapReturn(rv)
        Return rv
    End Function

    Public Sub EnterCriticalSection()

    End Sub

    Public Function EventCount() As Short
        EventCount = hs.EventCount
        xapReturn(CStr(EventCount))
    End Function

    ''' <summary>
    ''' The answer from hs is coerced with CBool before it is stored, so a numeric 1 becomes True.
    ''' That Boolean is then passed on to xapReturn as text.
    ''' </summary>
    Public Function EventExists(ByRef eventName As String) As Boolean
        EventExists = CBool(hs.EventExists(eventName))
        xapReturn(EventExists)
    End Function

    ''' <summary>
    ''' dimval and data2 default to "0", so leaving them out sends 0 to hs; Val also yields 0 for
    ''' empty or non-numeric text. No result message is sent and the return is set to 0.
    ''' </summary>
    Public Function ExecX10(ByRef code As String, ByRef cmd As String, Optional ByRef dimval As String = "0", Optional ByRef data2 As String = "0", Optional ByRef Wait As Boolean = False) As Short
        hs.ExecX10(code, cmd, Val(dimval), Val(data2))
        ExecX10 = 0
    End Function

    ''' <summary>
    ''' Uses the same Val conversions as ExecX10 but addresses the device by name; nothing is sent
    ''' back.
    ''' </summary>
    Public Function ExecX10ByName(ByRef devName As String, ByRef cmd As String, Optional ByRef dimval As String = "0", Optional ByRef data2 As String = "0", Optional ByRef Wait As Boolean = False) As Short
        hs.ExecX10ByName(devName, cmd, Val(dimval), Val(data2))
    End Function

    ''' <summary>
    ''' Uses the same conversions as ExecX10, calling the NoLog variant on hs; no result message is
    ''' sent.
    ''' </summary>
    Public Function ExecX10NoLog(ByRef code As String, ByRef cmd As String, Optional ByRef dimval As String = "0", Optional ByRef data2 As String = "0", Optional ByRef Wait As Boolean = False) As Short
        hs.ExecX10NoLog(code, cmd, Val(dimval), Val(data2))
    End Function

    Public Sub SetX10Status(ByRef code As String, ByRef cmd As String, ByRef dimval As Short, ByRef data2 As Short)

    End Sub

    Public Sub ExitCriticalSection()

    End Sub

    ''' <summary>
    ''' All seven arguments reach hs as given, and the returned text is both kept as the result and
    ''' sent.
    ''' </summary>
    Public Function ftp(ByRef host As String, ByRef UserName As String, ByRef Password As String, ByRef command As String, ByRef path As String, ByRef localfile As String, ByRef remotefile As String) As String
        ftp = hs.ftp(host, UserName, Password, command, path, localfile, remotefile)
        xapReturn(ftp)
    End Function

    Public Function FTPLastError() As String
        FTPLastError = hs.FTPLastError
        xapReturn(FTPLastError)
    End Function

    ''' <summary>
    ''' The port and proxy type are converted with Val, so "1080" becomes 1080, while the host and
    ''' credentials pass through as text.
    ''' </summary>
    Sub ftpSetProxy(ByRef phost As String, ByRef puser As String, ByRef ppassword As String, ByRef pport As String, ByRef ptype As String)
        hs.ftpSetProxy(phost, puser, ppassword, Val(pport), Val(ptype))
    End Sub

    Function GetAppPath() As String
        GetAppPath = hs.GetAppPath
        xapReturn(GetAppPath)
    End Function

    ''' <summary>
    ''' The Short count is sent through xapReturn after an implicit conversion to text.
    ''' </summary>
    Public Function GetComPortCount(ByRef port As String) As Short
        GetComPortCount = hs.GetComPortCount(Val(port))
        xapReturn(GetComPortCount)
    End Function

    ''' <summary>
    ''' Whatever text hs reports for the Val-converted port is returned and sent as one string.
    ''' </summary>
    Public Function GetComPortData(ByRef port As String) As String
        GetComPortData = hs.GetComPortData(Val(port))
        xapReturn(GetComPortData)
    End Function

    Public Function GetDevice(ByRef index As Short)

        Return Nothing
    End Function

    Public Function GetDeviceByRef(ByRef ref As Integer)

        Return Nothing
    End Function

    Public Function GetDeviceCode(ByRef Name As String) As String
        GetDeviceCode = hs.GetDeviceCode(Name)
        xapReturn(GetDeviceCode)
    End Function

    Public Function GetDeviceEx(ByRef deviceName As String)
        Return Nothing
    End Function

    Public Function GetDeviceByCode(ByRef device As String)

        Return Nothing
    End Function

    Public Function GetDeviceList() As Microsoft.VisualBasic.Collection

        Return Nothing
    End Function

    ''' <summary>
    ''' The Integer reference is assigned, sent and then returned; the explicit Return gives back
    ''' the same value the assignment already set.
    ''' </summary>
    Public Function GetDeviceRef(ByRef sAddress As String) As Integer
        GetDeviceRef = hs.GetDeviceRef(sAddress)
        xapReturn(GetDeviceRef)
        Return GetDeviceRef
    End Function

    Public Function GetDeviceRefByName(ByRef deviceName As String) As Integer
        GetDeviceRefByName = hs.GetDeviceRefByName(deviceName)
        xapReturn(CStr(GetDeviceRefByName))
    End Function

    Public Function GetEvent(ByRef index As Short)

        Return Nothing
    End Function

    Public Function GetEventIndex(ByRef eventName As String) As Short
        GetEventIndex = hs.GetEventIndex(eventName)
        xapReturn(CStr(GetEventIndex))
    End Function

    Public Function GetEventEx(ByRef eventName As String)

        Return Nothing
    End Function

    Public Function GetEventList() As Microsoft.VisualBasic.Collection

        Return Nothing
    End Function

    Public Function GetHSPRef()

        Return Nothing
    End Function

    Public Function GetIPAddress() As String
        GetIPAddress = hs.GetIPAddress()
        xapReturn(GetIPAddress)
    End Function

    Public Function GetLastEvent() As String
        GetLastEvent = hs.GetLastEvent
        xapReturn(GetLastEvent)
    End Function

    Public Function GetPlugins() As Microsoft.VisualBasic.Collection

        Return Nothing
    End Function

    Public Function GetPrinter()

        Return Nothing
    End Function

    Public Function GetScriptPath() As String
        GetScriptPath = hs.GetScriptPath
        xapReturn(GetScriptPath)
    End Function

    Public Function GetURL(ByRef host As String, ByRef page As String, ByRef strip_tags As Boolean, ByRef port As Short) As String
        GetURL = ""
    End Function

    Public Function GetURLIE(ByRef host As String, ByRef strip_tags As Boolean) As String
        GetURLIE = ""
    End Function

    Public Function GetVar(ByRef Name As String)

        Return Nothing
    End Function

    ''' <summary>
    ''' Both the channel and the device id arrive as text and pass through Val. The volume is
    ''' reported only through xapReturn, as text.
    ''' </summary>
    Public Function GetVolume(ByRef Channel As String, ByRef deviceID As String) As Integer
        Dim tmp As Integer
        tmp = hs.GetVolume(Val(Channel), Val(deviceID))
        xapReturn(CStr(tmp))
    End Function

    Public Function hwnd() As Integer
        hwnd = hs.hwnd
        xapReturn(CStr(hwnd))
    End Function

    Public Function InstallScript(ByRef scrName As String, ByRef param As String) As String
        InstallScript = hs.InstallScript(scrName, param)
        xapReturn(InstallScript)
    End Function

    Public Function InterfaceVersion() As Short
        InterfaceVersion = hs.InterfaceVersion
        xapReturn(InterfaceVersion)
    End Function

    ''' <summary>
    ''' isOff, isOffByName, isOn and isOnByName all follow one pattern: the host's Boolean becomes
    ''' the return value and is also sent as "True" or "False".
    ''' </summary>
    Public Function isOff(ByRef device As String) As Boolean
        isOff = hs.isOff(device)
        xapReturn(CStr(isOff))
    End Function

    Public Function isOffByName(ByRef deviceName As String) As Boolean
        isOffByName = hs.isOffByName(deviceName)
        xapReturn(CStr(isOffByName))
    End Function

    Public Function isOn(ByRef device As String) As Boolean
        isOn = hs.isOn(device)
        xapReturn(CStr(isOn))
    End Function

    Public Function isOnByName(ByRef deviceName As String) As Boolean
        isOnByName = hs.isOnByName(deviceName)
        xapReturn(CStr(isOnByName))
    End Function

    Public Function isRegistered() As Boolean
        isRegistered = hs.isRegistered
        xapReturn(CStr(isRegistered))
    End Function

    Public Function isScriptRunning(ByRef scr As String) As Boolean
        isScriptRunning = hs.isScriptRunning(scr)
        xapReturn(CStr(isScriptRunning))
    End Function

    ''' <summary>
    ''' Wait is forwarded as the raw string, without conversion, and defaults to empty text.
    ''' </summary>
    Public Sub Keys(ByRef k As String, ByRef title As String, Optional ByRef Wait As String = "")
        hs.Keys(k, title, Wait)
    End Sub

    ''' <summary>
    ''' The setter and the getter below are separate methods over the same property on hs; only the
    ''' getter sends a result message.
    ''' </summary>
    Public Sub SetLastCommandSelected(ByRef s As String)
        hs.LastCommandSelected = s
    End Sub
    Public Function LastCommandSelected() As String
        LastCommandSelected = hs.LastCommandSelected
        xapReturn(LastCommandSelected)
    End Function

    Public Function LastSecurityEvent() As String
        LastSecurityEvent = hs.LastSecurityEvent
        xapReturn(LastSecurityEvent)
    End Function

    ''' <summary>
    ''' The setter sends nothing; LastVoiceCommand below reads the same property and sends it.
    ''' </summary>
    Public Sub SetLastVoiceCommand(ByRef s As String)
        hs.LastVoiceCommand = s
    End Sub

    Public Function LastVoiceCommand() As String
        LastVoiceCommand = hs.LastVoiceCommand
        xapReturn(LastVoiceCommand)
    End Function

    Public Function LastX10() As String
        LastX10 = hs.LastX10
        xapReturn(LastX10)
    End Function

    ''' <summary>
    ''' params and direc default to empty text. The Integer result is sent as text, so 0 becomes
    ''' "0".
    ''' </summary>
    Public Function Launch(ByRef Name As String, Optional ByRef params As String = "", Optional ByRef direc As String = "") As Integer
        Launch = hs.Launch(Name, params, direc)
        xapReturn(CStr(Launch))
    End Function

    ''' <summary>
    ''' action must be text that CBool can parse, such as "True" or "1"; anything else throws to the
    ''' caller.
    ''' </summary>
    Public Sub ListenForCommands(ByRef action As String)
        hs.ListenForCommands(CBool(action))
    End Sub

    Public Function ListenMode() As Short
        ListenMode = hs.ListenMode
        xapReturn(CStr(ListenMode))
    End Function


    Public Function LocalDST() As Integer
        LocalDST = hs.LocalDST
        xapReturn(CStr(LocalDST))
    End Function

    Public Function LocalTimeZone() As Integer
        LocalTimeZone = hs.LocalTimeZone
        xapReturn(CStr(LocalTimeZone))
    End Function

    ''' <summary>
    ''' The mail accessors take the message index as text and pass it through Val, so "1" selects
    ''' index 1 and empty text gives 0.
    ''' </summary>
    Public Function MailDate(ByRef index As String) As String
        MailDate = hs.MailDate(Val(index))
        xapReturn(MailDate)
    End Function

    ''' <summary>
    ''' The message is deleted by its Val-converted index, and nothing is reported back.
    ''' </summary>
    Public Sub MailDelete(ByRef index As String)
        hs.MailDelete(Val(index))
    End Sub

    Public Function MailFrom(ByRef index As String) As String
        MailFrom = hs.MailFrom(Val(index))
        xapReturn(MailFrom)

    End Function

    Public Function MailFromDisplay(ByRef index As String) As String
        MailFromDisplay = hs.MailFromDisplay(Val(index))
        xapReturn(MailFromDisplay)

    End Function

    Public Function MailMsgCount() As Short
        MailMsgCount = hs.MailMsgCount
        xapReturn(CStr(MailMsgCount))
    End Function

    Public Function MailSubject(ByRef index As String) As String
        MailSubject = hs.MailSubject(Val(index))

        xapReturn(MailSubject)
    End Function

    Public Function MailText(ByRef index As String) As String
        MailText = hs.MailText(Val(index))
        xapReturn(MailText)
    End Function

    Public Function MailTo(ByRef index As String) As String
        MailTo = hs.MailTo(Val(index))
        xapReturn(MailTo)
    End Function

    Public Function MailToDisplay(ByRef index As String) As String
        MailToDisplay = hs.MailToDisplay(Val(index))
        xapReturn(MailToDisplay)
    End Function

    Public Function MailTrigger() As Integer
        MailTrigger = hs.MailTrigger
        xapReturn(CStr(MailTrigger))
    End Function

    ''' <summary>
    ''' The value written here is read back by MediaFilename below, which also sends it.
    ''' </summary>
    Public Sub SetMediaFilename(ByRef s As String)
        hs.MediaFilename = s
    End Sub

    Public Function MediaFilename() As String
        MediaFilename = hs.MediaFilename
        xapReturn(MediaFilename)
    End Function

    Public Function MediaIsPlaying() As Boolean
        MediaIsPlaying = hs.MediaIsPlaying
        xapReturn(CStr(MediaIsPlaying))
    End Function

    ''' <summary>
    ''' mode goes through CBool, so "True", "False" or numeric text are accepted and anything else
    ''' throws.
    ''' </summary>
    Sub MediaMute(ByRef mode As String)
        hs.MediaMute(CBool(mode))
    End Sub

    Public Sub MediaPause()
        hs.MediaPause()
    End Sub

    Public Sub MediaPlay()
        hs.MediaPlay()
    End Sub

    Public Sub MediaStop()
        hs.MediaStop()
    End Sub

    ''' <summary>
    ''' Val stops at the first non-numeric character, so "75" and "75%" both set 75, and empty text
    ''' sets 0.
    ''' </summary>
    Public Sub SetMediaVolume(ByRef i As String)
        hs.MediaVolume = Val(i)
    End Sub

    Public Function MediaVolume() As Integer
        MediaVolume = hs.MediaVolume
        xapReturn(CStr(MediaVolume))
    End Function

    Public Function MoveSettings(ByRef sectionFrom As String, ByRef sectionTo As String) As Short

        Return 0
    End Function

    Public Sub SetMuteSpeech(ByRef b As String)
        hs.SetMuteSpeech = CBool(b)
    End Sub

    ''' <summary>
    ''' The mute state is read into a local variable and then sent as text.
    ''' </summary>
    Public Function MuteSpeech() As Boolean
        Dim muted As Boolean = hs.MuteSpeech
        xapReturn(CStr(muted))
    End Function

    Public Function NewCondition()

        Return Nothing
    End Function

    Public Function NewDevFunc()

        Return Nothing
    End Function

    ''' <summary>
    ''' NewDevice and NewEvent keep the Short that hs returns for the new item and send it as text.
    ''' </summary>
    Public Function NewDevice(ByRef Name As String) As Short
        NewDevice = hs.NewDevice(Name)
        xapReturn(CStr(NewDevice))
    End Function

    Public Function NewDeviceEx(ByRef Name As String)

        Return Nothing
    End Function

    Public Function NewEvent(ByRef Name As String) As Short
        NewEvent = hs.NewEvent(Name)
        xapReturn(CStr(NewEvent))
    End Function

    Public Function NewEventEx(ByRef Name As String)

        Return Nothing
    End Function

    Public Function NewIRKey(ByRef dv As Object, ByRef label As String, ByRef ircommand As String, ByRef image As String, ByRef row As Integer, ByRef column As Integer) As Integer

        Return 0
    End Function

    Public Function NewRecurringEvent(ByRef eventName As String, ByRef min1 As Short, ByRef m As Boolean, ByRef t As Boolean, ByRef w As Boolean, ByRef th As Boolean, ByRef f As Boolean, ByRef sa As Boolean, ByRef su As Boolean, ByRef device1 As String, ByRef deleteWhenTriggered As Boolean, ByRef scrf As String, Optional ByRef group As String = "") As Boolean

        Return False
    End Function


    Public Function NewTimeEvent(ByRef eventName As String, ByRef when1 As String, ByRef dt1 As String, ByRef m As Boolean, ByRef t As Boolean, ByRef w As Boolean, ByRef th As Boolean, ByRef f As Boolean, ByRef sa As Boolean, ByRef su As Boolean, ByRef device1 As String, ByRef deleteWhenTriggered As Boolean, ByRef scrf As String, Optional ByRef group As String = "") As Boolean

        Return False
    End Function

    Public Property NewUpdateAvailable()
        Get
            Return Nothing
        End Get
        Set(ByVal value)

        End Set
    End Property

    Default Public ReadOnly Property plugin(ByVal Name As String)
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' This property returns hs.sunset directly and sends no result message, unlike the Sunrise
    ''' function further down.
    ''' </summary>
    Public ReadOnly Property Sunset() As String
        Get
            Return hs.sunset
        End Get
    End Property
    ''' <summary>
    ''' b is parsed with CBool before it is written; NoLog below reads the same property back and
    ''' sends it.
    ''' </summary>
    Public Sub SetNoLog(ByRef b As String)
        hs.NoLog = CBool(b)
    End Sub

    Public Function NoLog() As Boolean
        NoLog = hs.NoLog
        xapReturn(CStr(NoLog))
    End Function

    ''' <summary>
    ''' port and mode go through Val, while config and the callback script and function names pass
    ''' as text. The resulting string is both returned and sent.
    ''' </summary>
    Public Function OpenComPort(ByRef port As String, ByRef config As String, ByRef mode As String, ByRef cb_script As String, ByRef cb_func As String) As String
        OpenComPort = hs.OpenComPort(Val(port), config, Val(mode), cb_script, cb_func)
        xapReturn(OpenComPort)
    End Function

    ''' <summary>
    ''' term and res both default to empty text, and Val turns the empty res into 0 before the call
    ''' is made.
    ''' </summary>
    Public Function OpenComPortEx(ByRef port As String, ByRef config As String, ByRef mode As String, ByRef cb_script As String, ByRef cb_func As String, Optional ByRef term As String = "", Optional ByRef res As String = "") As String

        OpenComPortEx = hs.OpenComPortEx(Val(port), config, Val(mode), cb_script, cb_func, term, Val(res))
        xapReturn(OpenComPortEx)
    End Function

    ''' <summary>
    ''' The line and event numbers are converted with Val. The result is sent as text, while the
    ''' function itself returns Nothing.
    ''' </summary>
    Public Function PhoneEvent(ByRef eline As String, ByRef evnum As String, ByRef dtmf As String)
        xapReturn(CStr(hs.PhoneEvent(Val(eline), Val(evnum), dtmf)))

        Return Nothing
    End Function

    ''' <summary>
    ''' The host result is stored as text, sent, and then converted with CShort, so "0" returns 0.
    ''' Text that is not a number within the Short range makes CShort throw after the message has
    ''' already gone out.
    ''' </summary>
    Public Function ping(ByRef host As String, Optional ByRef timeout As String = "") As Short
        Dim t As String
        t = hs.ping(host)
        xapReturn(t)
        Return CShort(t)
    End Function

    Public Sub PlayWavFile(ByRef filename As String)
        hs.PlayWavFile(filename)
    End Sub

    ''' <summary>
    ''' deviceID passes as text, vol goes through Val and Wait through CBool, so Wait must be text
    ''' such as "False" or "0".
    ''' </summary>
    Public Sub PlayWavFileEx(ByRef filename As String, ByRef deviceID As String, ByRef vol As String, ByRef Wait As String)
        hs.PlayWavFileEx(filename, deviceID, Val(vol), CBool(Wait))
    End Sub

    Public Sub PollDevice(ByRef dev As String)
        hs.PollDevice(dev)
    End Sub

    Public Sub PowerFailRecover()
        hs.PowerFailRecover()
    End Sub

    Public Function PrintOut(ByRef txt As String)

        Return Nothing
    End Function

    Public Function PrintOutRaw(ByRef txt As String, ByRef port As String)
        Return Nothing
    End Function

    Public Function PutURL(ByRef page As String, ByRef data As String) As String
        PutURL = ""
    End Function

    Public Sub RegisterEventCB(ByRef evtype As Integer, ByRef obj As Object)

    End Sub

    Public Function RegisterLink(ByRef cbo As Object)

        Return Nothing
    End Function

    Public Function RegisterStatusChangeCB(ByRef Script As String, ByRef func As String)

        Return Nothing
    End Function

    Public Sub RemoveDelayedEvent(ByRef device As String, ByRef eventName As String)
        hs.RemoveDelayedEvent(device, eventName)
    End Sub

    Public Sub ResetHSPCallback()

    End Sub

    Public Sub RestartSystem()
        hs.RestartSystem()
    End Sub

    Public Sub Run(ByRef scr As String)
        hs.Run(scr)
    End Sub

    Public Function RunEx(ByRef scr As String, ByRef func As String, ByRef param As String)

        Return Nothing
    End Function


    Public Function SaveEventDevices()


        Return Nothing
    End Function

    ''' <summary>
    ''' The string answer from hs is both returned and sent.
    ''' </summary>
    Public Function SaveVar(ByRef Name As String, ByRef obj As String) As String
        SaveVar = hs.SaveVar(Name, obj)
        xapReturn(SaveVar)
    End Function

    Public Sub SetScheduleFile(ByRef s As String)
        hs.ScheduleFile = s
    End Sub

    ''' <summary>
    ''' The getter for the property set by SetScheduleFile sends its value as well as returning it.
    ''' </summary>
    Public Function ScheduleFile() As String
        ScheduleFile = hs.ScheduleFile
        xapReturn(ScheduleFile)
    End Function

    ''' <summary>
    ''' An explicit Nothing for attach selects the four-argument call. Leaving attach out keeps its
    ''' default empty string, which is not Nothing, so the five-argument branch runs with an empty
    ''' attachment.
    ''' </summary>
    Public Sub SendEmail(ByRef mto As String, ByRef mfrom As String, ByRef msubject As String, ByRef message As String, Optional ByRef attach As String = "")
        If IsNothing(attach) Then
            hs.SendEmail(mto, mfrom, msubject, message)
        Else
            hs.SendEmail(mto, mfrom, msubject, message, attach)
        End If
    End Sub

    Public Sub SendIR(ByRef ir As String)
        hs.SendIR(ir)
    End Sub

    ''' <summary>
    ''' The port text is converted with Val, and the host result is returned without being sent
    ''' through xapReturn.
    ''' </summary>
    Public Function SendToComPort(ByRef port As String, ByRef text As String)
        SendToComPort = hs.SendToComPort(Val(port), text)
    End Function

    ''' <summary>
    ''' started is parsed with CBool and device with Val, so "True" and "2" become True and 2.
    ''' </summary>
    Public Sub SetAudioEvent(ByRef started As String, ByRef device As String)
        hs.SetAudioEvent(CBool(started), Val(device))
    End Sub

    ''' <summary>
    ''' Both line flags go through CBool, so "1" and "0" work as well as "True" and "False". The
    ''' result is returned but not sent.
    ''' </summary>
    Public Function SetComPortRTSDTR(ByRef port As String, ByRef rtsval As String, ByRef dtrval As String)
        SetComPortRTSDTR = hs.SetComPortRTSDTR(Val(port), CBool(rtsval), CBool(dtrval))
    End Function

    Public Sub SetConfigChangeEvent(ByRef changeType As Short, ByRef iD As Integer, ByRef extra As Integer)

    End Sub

    ''' <summary>
    ''' CDate parses change_time by the current culture, so the same text can become different dates
    ''' under different regional settings. Text it cannot parse throws.
    ''' </summary>
    Public Sub SetDeviceLastChange(ByRef dev As String, ByRef change_time As String)
        hs.SetDeviceLastChange(dev, CDate(change_time))
    End Sub

    ''' <summary>
    ''' The Status text passes through Val before reaching hs, so "2" becomes 2.
    ''' </summary>
    Public Sub SetDeviceStatus(ByRef dev As String, ByRef Status As String)
        hs.SetDeviceStatus(dev, Val(Status))
    End Sub

    Public Sub SetDeviceStatusNoReport(ByRef dev As String, ByRef Status As Short, ByRef iReport As Short)

    End Sub

    ''' <summary>
    ''' Only dev and text reach hs.
    ''' </summary>
    Public Sub SetDeviceString(ByRef dev As String, ByRef text As String, Optional ByRef reset As Boolean = False)
        hs.SetDeviceString(dev, text)
    End Sub

    Public Sub SetDeviceStringByName(ByRef devName As String, ByRef text As String, Optional ByRef reset As Boolean = False)
        hs.SetDeviceStringByName(devName, text)
    End Sub

    ''' <summary>
    ''' The Value text is converted with Val, so "10.5" passes 10.5 and empty text passes 0; the two
    ''' setters below convert the same way.
    ''' </summary>
    Public Sub SetDeviceTime(ByRef dev As String, ByRef Value As String)
        hs.SetDeviceTime(dev, Val(Value))
    End Sub

    Public Sub SetDeviceValue(ByRef dev As String, ByRef Value As String)
        hs.SetDeviceValue(dev, Val(Value))
    End Sub

    Public Sub SetDeviceValueByName(ByRef devName As String, ByRef Value As String)
        hs.SetDeviceValueByName(devName, Val(Value))
    End Sub

    Public Sub SetHSPCallback(ByRef callback As Object)

    End Sub

    Public Sub SetLogEvent(ByRef logDateTime As String, ByRef logClass As String, ByRef logData As String)

    End Sub

    Public Sub SetRemoteTimeout(ByRef timeout As Short)

    End Sub

    Public Sub SetSecurityMode(ByRef mode As Short)

    End Sub

    Public Sub SetSpeaker(ByRef sprk As String)
        hs.SetSpeaker(sprk)
    End Sub

    ''' <summary>
    ''' The Short result is returned directly, with no result message.
    ''' </summary>
    Public Function SetSpeakingSpeed(ByRef speed As String) As Short
        SetSpeakingSpeed = hs.SetSpeakingSpeed(Val(speed))
    End Function

    Public Sub SetStatusChange(ByRef devices As String, ByRef housecode As String, ByRef command As Short, ByRef extra As String, ByRef data2 As String)

    End Sub

    Public Sub SetStringChangeEvent(ByRef hcuc As String, ByRef text As String)

    End Sub

    ''' <summary>
    ''' As with SendEmail, the default empty deviceID is not Nothing. The three-argument call
    ''' therefore runs with Val("") = 0 as the device unless Nothing is passed explicitly.
    ''' </summary>
    Public Sub SetVolume(ByRef levelLeft As String, ByRef levelRight As String, Optional ByRef deviceID As String = "")
        If IsNothing(deviceID) Then
            hs.SetVolume(Val(levelLeft), Val(levelRight))
        Else
            hs.SetVolume(Val(levelLeft), Val(levelRight), Val(deviceID))
        End If
    End Sub

    Public Sub SetVRThreshold(ByRef level As String)
        hs.SetVRThreshold(Val(level))
    End Sub

    Public Sub SetX10Event(ByRef devices As String, ByRef housecode As String, ByRef command As Short, ByRef extra As String, ByRef data2 As String)

    End Sub

    Public Sub SetX10TransmitEvent(ByRef devices As String, ByRef housecode As String, ByRef command As Short, ByRef brightness As Short, ByRef data1 As Short, ByRef data2 As Short)

    End Sub

    Public Sub shutdown()
        hs.shutdown()
    End Sub

    ''' <summary>
    ''' The Date is sent as culture-formatted text, in the same way as DeviceLastChange.
    ''' </summary>
    Public Function SolarNoon() As Date
        SolarNoon = hs.SolarNoon
        xapReturn(CStr(SolarNoon))
    End Function

    ''' <summary>
    ''' Empty Wait selects the one-argument call; any other text must parse with CBool, for example
    ''' "True".
    ''' </summary>
    Sub Speak(ByRef sText As String, Optional ByRef Wait As String = "")
        If Wait = "" Then
            hs.Speak(sText)
        Else
            hs.Speak(sText, CBool(Wait))
        End If
    End Sub

    ''' <summary>
    ''' device goes through Val, while Wait is already a Boolean and passes unchanged.
    ''' </summary>
    Sub SpeakEx(ByRef device As String, ByRef text As String, ByRef Wait As Boolean)
        hs.SpeakEx(Val(device), text, Wait)
    End Sub

    Public Sub SpeakProxy(ByRef device As Short, ByRef text As String, Optional ByRef Wait As Boolean = False, Optional ByRef host As String = "")

    End Sub

    Public Sub SpeakToFile(ByRef txt As String, ByRef voice As String, ByRef filename As String)
        hs.SpeakToFile(txt, voice, filename)
    End Sub

    Public Sub StartListen()
        hs.StartListen()
    End Sub

    Public Sub StopListen()
        hs.StopListen()
    End Sub

    Public Sub StopSpeaking()
        hs.StopSpeaking()
    End Sub

    ''' <summary>
    ''' st, the Val-converted idx and sep are handed to hs, and the returned text is both kept and
    ''' sent.
    ''' </summary>
    Public Function StringItem(ByRef st As String, ByRef idx As String, ByRef sep As String) As String
        StringItem = hs.StringItem(st, Val(idx), sep)
        xapReturn(StringItem)
    End Function

    Public Function Sunrise() As String
        Sunrise = hs.Sunrise
        xapReturn(Sunrise)
    End Function

    ''' <summary>
    ''' SunriseDt and SunsetDt return the Date directly, without any result message.
    ''' </summary>
    Public Function SunriseDt() As Date
        SunriseDt = hs.SunriseDt
    End Function

    Public Function SunsetDt() As Date
        SunsetDt = hs.SunsetDt
    End Function

    ''' <summary>
    ''' Returns the hs object itself rather than any value read from it.
    ''' </summary>
    Public Function System_Renamed()
        System_Renamed = hs
    End Function

    Public Function SystemUpTime() As String
        SystemUpTime = hs.SystemUpTime
        xapReturn(SystemUpTime)
    End Function

    Public Function ThreadID() As Integer
        ThreadID = hs.ThreadID
        xapReturn(CStr(ThreadID))
    End Function

    ''' <summary>
    ''' The name is returned directly without a result message, unlike most of the getters here.
    ''' </summary>
    Public Function TimeZoneName() As String
        TimeZoneName = hs.TimeZoneName
    End Function

    ''' <summary>
    ''' Three flags go through CBool and three numbers through Val, so an unparseable flag throws
    ''' before hs is called. The result string is returned but not passed to xapReturn.
    ''' </summary>
    Public Function Transmit(ByRef code As String, ByRef cmd As String, ByRef dimval As String, ByRef data2 As String, ByRef Wait As String, ByRef raw As String, ByRef Update As String, ByRef interfaceNumber As String) As String
        Dim rv As String
        rv = hs.Transmit(code, cmd, Val(dimval), Val(data2), CBool(Wait), CBool(raw), CBool(Update), Val(interfaceNumber))
        Return rv
    End Function

    Public Function TriggerEvent(ByRef Name As String) As Short
        TriggerEvent = hs.TriggerEvent(Name)
        xapReturn(CStr(TriggerEvent))
    End Function

    ''' <summary>
    ''' line is converted with Val before the call, and the Short result is sent as text.
    ''' </summary>
    Public Function TriggerEventEx(ByRef line As String, ByRef Name As String) As Short

        TriggerEventEx = hs.TriggerEventEx(Val(line), Name)
        xapReturn(CStr(TriggerEventEx))
    End Function

    Public Function UnregisterStatusChangeCB()

        Return Nothing
    End Function

    ''' <summary>
    ''' stat and level are converted with Val, while the codes hc and DC pass as text. The resulting
    ''' string is sent and also returned.
    ''' </summary>
    Public Function UpdateSingleDevice(ByRef hc As String, ByRef DC As String, ByRef stat As String, ByRef level As String) As String
        Dim t As String
        t = hs.UpdateSingleDevice(hc, DC, Val(stat), Val(level))
        xapReturn(t)
        Return t
    End Function

    Public Function URLAction(ByRef url As String, ByRef action As String, ByRef data As String, ByRef Headers As String) As String
        URLAction = ""
    End Function

    ''' <summary>
    ''' Only the two IDs reach hs, and the Short result is sent as text.
    ''' </summary>
    Public Function ValidateScriptLicense(ByRef LicenseID As String, ByRef ProductID As String, Optional ByRef bDisplay As Boolean = False) As Short
        ValidateScriptLicense = hs.ValidateScriptLicense(LicenseID, ProductID)
        xapReturn(CStr(ValidateScriptLicense))
    End Function

    Function Version() As String
        Version = hs.Version
        xapReturn(Version)
    End Function

    Public Sub WaitEvents()

    End Sub

    ''' <summary>
    ''' Val turns secs into a number, so "0.5" waits 0.5 and empty text waits 0.
    ''' </summary>
    Public Sub WaitSecs(ByRef secs As String)
        hs.WaitSecs(Val(secs))
    End Sub

    Public Function WebLoggedInUser() As String

        Return ""
    End Function

    ''' <summary>
    ''' This method and WEBValidateUser below return host values directly, without sending a
    ''' message.
    ''' </summary>
    Public Function WEBStatsPageViews() As Short

        Return hs.WEBStatsPageViews
    End Function

    Public Function WEBValidateUser(ByRef UserName As String, ByRef Password As String) As Boolean
        Return hs.WEBValidateUser(UserName, Password)
    End Function

    Public Sub WriteLog(ByRef c As String, ByRef message As String)
        hs.WriteLog(c, message)
    End Sub

    Public Function X10InterfaceStatus() As Short
        X10InterfaceStatus = hs.X10InterfaceStatus
        xapReturn(X10InterfaceStatus)
    End Function

    ''' <summary>
    ''' brightness and iData1 go through Val, while code and cmd pass as text.
    ''' </summary>
    Public Sub ExecIO(ByRef code As String, ByRef cmd As String, ByRef brightness As String, ByRef iData1 As String)
        hs.ExecIO(code, cmd, Val(brightness), Val(iData1))
    End Sub

    Public Sub hsSetIO(ByRef dv As Object, ByRef housecode As String, ByRef devicecode As String, ByRef command As Short, ByRef brightness As Integer, ByRef data1 As Short, ByRef data2 As Short)

    End Sub
    Sub ClearINISection(ByRef group As String, ByRef sFile As String)
        hs.ClearINISection(group, sFile)
    End Sub
    ''' <summary>
    ''' xapReturn separates body fields with vbNullChar, so null characters in the section text are
    ''' replaced with "~" first. For example, "a=1" &amp; Chr(0) &amp; "b=2" is sent and returned as
    ''' "a=1~b=2".
    ''' </summary>
    Function GetINISection(ByRef group As String, Optional ByRef sFile As String = "") As String
        GetINISection = Replace(hs.GetINISection(group, sFile), vbNullChar, "~")
        xapReturn(GetINISection)
    End Function
    ''' <summary>
    ''' group, Key, defaultValue and sFile reach hs as given, with sFile defaulting to empty text.
    ''' The setting text is returned and sent.
    ''' </summary>
    Function GetIniSetting(ByRef group As String, ByRef Key As String, ByRef defaultValue As String, Optional ByRef sFile As String = "") As String
        GetIniSetting = hs.GetIniSetting(group, Key, defaultValue, sFile)
        xapReturn(GetIniSetting)
    End Function
    Sub SaveIniSetting(ByRef group As String, ByRef Key As String, ByRef Value As String, Optional ByRef sFile As String = "")
        hs.SaveIniSetting(group, Key, Value, sFile)
    End Sub

    ''' <summary>
    ''' The body is built as name/value pairs, with each name and value joined by Chr(1) and the
    ''' pairs joined by vbNullChar. With s = "True" and command text C, the body is "Data", Chr(1),
    ''' "True", vbNullChar, "Command", Chr(1), C. A value that itself contains Chr(1) or vbNullChar
    ''' would blur these boundaries.
    ''' </summary>
    Private Sub xapReturn(ByRef s As String)
        Dim source As String = ""
        ' The target and class are fixed, so every result from this class goes to the same
        ' destination under the same class.
        Dim Target As String = "Homeseer.Command"
        Dim [class] As String = "Command.Result"
        ' hsCommon.gHomeseerCommand is read at send time, so the command echoed back is whatever
        ' that shared value holds when the result is sent.
        Dim body As String = "Data" & Chr(1) & s & vbNullChar & "Command" & Chr(1) & hsCommon.gHomeseerCommand


        ' The note and schema are sent empty, as is the source above.
        Dim note As String = ""
        Dim Schema As String = ""

        xapGlobal.SendXap(source, Target, [class], body, note, Schema)

    End Sub

End Class
