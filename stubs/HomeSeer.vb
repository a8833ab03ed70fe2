' Stand-in for HomeSeer 2's application object (the "hs" object a plug-in calls back into):
' settings in plain INI files under Config/, devices and events kept in memory, events raised to
' the objects registered with RegisterEventCB. Only the members the plug-in calls are here.

Public Class DeviceClass
    Public ref As Integer
    Public hc As String = ""
    Public dc As String = ""
    Public Name As String = ""
    Public Location As String = ""
    Public Location2 As String = ""
    Public [interface] As String = ""
    Public dev_type_string As String = ""
    Public misc As Integer
    Public iotype As Short
    Public iomisc As String = ""
    Public buttons As String = ""
    Public values As String = ""
    Public can_dim As Boolean
    Public res1 As Integer
    Public sldim As Short
    Public Status As Short = 3
    Public status_support As Boolean
    Public status_cool_setpoint As Boolean
    Public Tag As Short
    Public tag1 As Short
    Public time_off As Integer
    Public time_on As Integer
    Public ui_action As String = ""
    Public zwave_nodeid As Short
    Public zwave_nodetype As Short
    Public zwave_pollrate As Short
    Public zwave_polltimer As Short
    Public Value As Integer
    Public Text As String = ""
    Public LastChange As Date = Now

    Public ReadOnly Property DeviceCode As String
        Get
            Return hc & dc
        End Get
    End Property
End Class

Public Class EventClass
    Public Name As String
    Public pi_trig_name As String = ""
    Public pi_trigger As String = ""
    Public pi_action As String = ""
End Class

''' <summary>Walks a snapshot of a list, as HomeSeer's device and event enumerators do.</summary>
Public Class ListEnumerator
    Private ReadOnly items As List(Of Object)
    Private ReadOnly source As IList
    Private ReadOnly startCount As Integer
    Private index As Integer

    Public Sub New(list As IList)
        source = list
        SyncLock list
            items = New List(Of Object)
            For Each o As Object In list
                items.Add(o)
            Next
        End SyncLock
        startCount = items.Count
    End Sub

    Public ReadOnly Property Finished As Boolean
        Get
            Return index >= items.Count
        End Get
    End Property

    Public ReadOnly Property CountChanged As Boolean
        Get
            Return source.Count <> startCount
        End Get
    End Property

    Public Function GetNext() As Object
        If Finished Then Return Nothing
        index += 1
        Return items(index - 1)
    End Function
End Class

Public Class HomeSeerApp
    Public ReadOnly Host As Host
    Public ReadOnly Devices As New List(Of DeviceClass)
    Public ReadOnly Events As New List(Of EventClass)
    Private ReadOnly eventCallbacks As New List(Of KeyValuePair(Of Integer, Object))
    Private nextRef As Integer = 1
    Public ListenModeValue As Short = 2

    Public Sub New(owner As Host)
        Host = owner
    End Sub

    Public ReadOnly Property Version As String
        Get
            ' This stub always returns this fixed version string, whereas HomeSeer reports the
            ' version that is actually running.
            Return "2.5.0.81"
        End Get
    End Property

    Public Function GetAppPath() As String
        Return Host.AppPath
    End Function

    Public Sub WriteLog(logType As String, text As String)
        Host.Print(Format(Now, "yyyy-MM-dd HH:mm:ss") & " ~ " & logType & " ~ " & text)
    End Sub

#Region "Settings"
    Private ReadOnly iniLock As New Object

    Private Function IniPath(file As String) As String
        If file = "" Then file = "settings.ini"
        Return Path.Combine(Host.AppPath, "Config", file)
    End Function

    ''' <summary>Reads an INI file as its sections in order, each a list of key and value.</summary>
    Private Function ReadIni(file As String) As List(Of KeyValuePair(Of String, List(Of String())))
        Dim sections As New List(Of KeyValuePair(Of String, List(Of String())))
        Dim current As List(Of String()) = Nothing
        If Not IO.File.Exists(IniPath(file)) Then Return sections
        For Each line As String In IO.File.ReadAllLines(IniPath(file))
            Dim t As String = line.Trim()
            If t.StartsWith("[") AndAlso t.EndsWith("]") Then
                current = New List(Of String())
                sections.Add(New KeyValuePair(Of String, List(Of String()))(t.Substring(1, t.Length - 2), current))
            ElseIf current IsNot Nothing AndAlso t.Contains("=") AndAlso Not t.StartsWith(";") Then
                Dim i As Integer = line.IndexOf("="c)
                current.Add(New String() {line.Substring(0, i).Trim(), line.Substring(i + 1)})
            End If
        Next
        Return sections
    End Function

    Private Sub WriteIni(file As String, sections As List(Of KeyValuePair(Of String, List(Of String()))))
        Dim lines As New List(Of String)
        For Each s In sections
            lines.Add("[" & s.Key & "]")
            For Each kv In s.Value
                lines.Add(kv(0) & "=" & kv(1))
            Next
        Next
        Directory.CreateDirectory(Path.GetDirectoryName(IniPath(file)))
        IO.File.WriteAllLines(IniPath(file), lines.ToArray())
    End Sub

    Private Shared Function FindSection(sections As List(Of KeyValuePair(Of String, List(Of String()))), section As String) As List(Of String())
        For Each s In sections
            If String.Equals(s.Key, section, StringComparison.OrdinalIgnoreCase) Then Return s.Value
        Next
        Return Nothing
    End Function

    Public Function GetIniSetting(section As String, key As String, defaultValue As Object, file As String) As String
        SyncLock iniLock
            Dim entries = FindSection(ReadIni(file), section)
            If entries IsNot Nothing Then
                For Each kv In entries
                    If String.Equals(kv(0), key, StringComparison.OrdinalIgnoreCase) AndAlso kv(1) <> "" Then Return kv(1)
                Next
            End If
            Return CStr(defaultValue)
        End SyncLock
    End Function

    Public Sub SaveIniSetting(section As String, key As String, value As Object, file As String)
        SyncLock iniLock
            Dim sections = ReadIni(file)
            Dim entries = FindSection(sections, section)
            If entries Is Nothing Then
                entries = New List(Of String())
                sections.Add(New KeyValuePair(Of String, List(Of String()))(section, entries))
            End If
            For Each kv In entries
                If String.Equals(kv(0), key, StringComparison.OrdinalIgnoreCase) Then
                    kv(1) = CStr(value)
                    WriteIni(file, sections)
                    Return
                End If
            Next
            entries.Add(New String() {key, CStr(value)})
            WriteIni(file, sections)
        End SyncLock
    End Sub

    Public Function GetINISection(section As String, file As String) As String
        SyncLock iniLock
            Dim entries = FindSection(ReadIni(file), section)
            If entries Is Nothing Then Return ""
            Dim parts As New List(Of String)
            For Each kv In entries
                parts.Add(kv(0) & "=" & kv(1))
            Next
            Return String.Join(Chr(0), parts.ToArray())
        End SyncLock
    End Function

    Public Sub ClearINISection(section As String, file As String)
        SyncLock iniLock
            Dim sections = ReadIni(file)
            Dim entries = FindSection(sections, section)
            If entries IsNot Nothing Then
                entries.Clear()
                WriteIni(file, sections)
            End If
        End SyncLock
    End Sub
#End Region

#Region "Devices"
    Public Function NewDeviceEx(name As String) As DeviceClass
        Dim dv As New DeviceClass
        dv.Name = name
        SyncLock Devices
            dv.ref = nextRef
            nextRef += 1
            Devices.Add(dv)
        End SyncLock
        Return dv
    End Function

    Public Function NewDeviceRef(name As String) As Integer
        Return NewDeviceEx(name).ref
    End Function

    Public Function GetDeviceByRef(ref As Integer) As DeviceClass
        SyncLock Devices
            For Each dv In Devices
                If dv.ref = ref Then Return dv
            Next
        End SyncLock
        Return Nothing
    End Function

    Public Function Device(code As String) As DeviceClass
        SyncLock Devices
            For Each dv In Devices
                If String.Equals(dv.DeviceCode, code, StringComparison.OrdinalIgnoreCase) Then Return dv
            Next
        End SyncLock
        Return Nothing
    End Function

    Public Function DeviceExistsRef(code As String) As Integer
        Dim dv = Device(code)
        If dv Is Nothing Then Return -1
        Return dv.ref
    End Function

    Public Sub DeleteDevice(ref As Integer)
        SyncLock Devices
            Devices.Remove(GetDeviceByRef(ref))
        End SyncLock
    End Sub

    Public Function DeviceCount() As Integer
        Return Devices.Count
    End Function

    Public Function GetDeviceEnumerator() As ListEnumerator
        Return New ListEnumerator(Devices)
    End Function

    Public Function DeviceStatus(code As String) As Short
        Dim dv = Device(code)
        If dv Is Nothing Then Return 0
        Return dv.Status
    End Function

    Public Sub SetDeviceStatus(code As String, status As Short)
        Dim dv = Device(code)
        If dv Is Nothing OrElse dv.Status = status Then Return
        dv.Status = status
        dv.LastChange = Now
        RaiseEvent_(4, New Object() {4, dv.dc, dv.hc, CStr(status)})
    End Sub

    Public Function DeviceValue(code As String) As Integer
        Dim dv = Device(code)
        If dv Is Nothing Then Return 0
        Return dv.Value
    End Function

    Public Sub SetDeviceValue(code As String, value As Integer)
        Dim dv = Device(code)
        If dv Is Nothing OrElse dv.Value = value Then Return
        dv.Value = value
        dv.LastChange = Now
        RaiseEvent_(&H400, New Object() {&H400, dv.dc, dv.hc, CStr(value)})
    End Sub

    Public Function DeviceString(code As String) As String
        Dim dv = Device(code)
        If dv Is Nothing Then Return ""
        Return dv.Text
    End Function

    Public Sub SetDeviceString(code As String, text As String, Optional reset As Boolean = True)
        Dim dv = Device(code)
        If dv Is Nothing OrElse dv.Text = text Then Return
        dv.Text = text
        RaiseEvent_(64, New Object() {64, dv.DeviceCode, text})
    End Sub

    Public Sub SetDeviceLastChange(code As String, changed As Date)
        Dim dv = Device(code)
        If dv IsNot Nothing Then dv.LastChange = changed
    End Sub

    Public Sub SetDeviceTime(code As String, seconds As Integer)
        Dim dv = Device(code)
        If dv IsNot Nothing Then dv.LastChange = Now.AddSeconds(-seconds)
    End Sub

    Public Function isOn(code As String) As Boolean
        Return DeviceStatus(code) = 2
    End Function

    Public Function isOff(code As String) As Boolean
        Return DeviceStatus(code) = 3
    End Function

    Public Sub DeviceValuesAdd(code As String, values As String, clear As Boolean)
        Dim dv = Device(code)
        If dv Is Nothing Then Return
        If clear OrElse dv.values = "" Then dv.values = values Else dv.values = dv.values & Chr(1) & values
    End Sub

    ''' <summary>Sets status and value as HomeSeer does and passes the command to the device's interface.</summary>
    Public Function ExecX10(code As String, command As String, Optional level As Integer = 0, Optional data As Integer = 0) As Integer
        Dim cmd As Short = Host.CommandNumber(command)
        If cmd < 0 Then Return -1
        Host.UpdateDevice(code, cmd, level)
        Host.SendToInterface(code, cmd, CShort(level), CShort(data))
        Return 0
    End Function

    Public Function ExecX10ByName(locationAndName As String, command As String, Optional level As Integer = 0, Optional data As Integer = 0) As Integer
        SyncLock Devices
            For Each dv In Devices
                If String.Equals(dv.Location & " " & dv.Name, locationAndName, StringComparison.OrdinalIgnoreCase) Then
                    Return ExecX10(dv.DeviceCode, command, level, data)
                End If
            Next
        End SyncLock
        Return -1
    End Function
#End Region

#Region "Events"
    Public Sub RegisterEventCB(flags As Integer, obj As Object)
        SyncLock eventCallbacks
            eventCallbacks.RemoveAll(Function(cb) cb.Value Is obj)
            eventCallbacks.Add(New KeyValuePair(Of Integer, Object)(flags, obj))
        End SyncLock
    End Sub

    Private Sub RaiseEvent_(flag As Integer, parms As Object())
        Dim targets As New List(Of Object)
        SyncLock eventCallbacks
            For Each cb In eventCallbacks
                If (cb.Key And flag) <> 0 Then targets.Add(cb.Value)
            Next
        End SyncLock
        For Each o In targets
            o.HSEvent(parms)
        Next
    End Sub

    Public Sub LoadEvents()
        Dim sections As List(Of KeyValuePair(Of String, List(Of String())))
        SyncLock iniLock
            sections = ReadIni("hsevents.ini")
        End SyncLock
        SyncLock Events
            Events.Clear()
            For Each s In sections
                Dim e As New EventClass With {.Name = s.Key}
                For Each kv In s.Value
                    Dim v As String = kv(1).Replace("|", Chr(2))
                    Select Case LCase(kv(0))
                        Case "pi_trig_name" : e.pi_trig_name = v
                        Case "pi_trigger" : e.pi_trigger = v
                        Case "pi_action" : e.pi_action = v
                    End Select
                Next
                Events.Add(e)
            Next
        End SyncLock
    End Sub

    Public Function GetEventEnumerator() As ListEnumerator
        Return New ListEnumerator(Events)
    End Function

    Public Function GetEvent(index As Integer) As EventClass
        SyncLock Events
            If index < 0 OrElse index >= Events.Count Then Return Nothing
            Return Events(index)
        End SyncLock
    End Function

    Public Function GetEventEx(name As String) As EventClass
        SyncLock Events
            For Each e In Events
                If String.Equals(e.Name, name, StringComparison.OrdinalIgnoreCase) Then Return e
            Next
        End SyncLock
        Return Nothing
    End Function

    ''' <summary>Runs an event: prints it and hands its action to the plug-in's TriggerAction.</summary>
    Public Function TriggerEvent(name As String) As Short
        Dim e = GetEventEx(name)
        If e Is Nothing Then Return 0
        Host.Print("Event ran: " & e.Name)
        If e.pi_action <> "" Then Host.Plugin.TriggerAction(e.pi_action)
        Return 1
    End Function
#End Region

    Public Sub RegisterLinkEx(obj As Object, pluginName As String)
        SyncLock Host.Links
            Host.Links.Add(obj)
        End SyncLock
    End Sub

    ''' <summary>
    ''' This stub only prints the text and ignores wait and host, whereas HomeSeer speaks the text
    ''' through its text-to-speech voice.
    ''' </summary>
    Public Sub Speak(text As String, Optional wait As Boolean = False, Optional host As String = "")
        Me.Host.Print("Speak: " & text)
    End Sub

    ''' <summary>
    ''' Like Speak, this stub only prints the text and ignores device, wait and host, whereas
    ''' HomeSeer hands the text to a speech client to be spoken.
    ''' </summary>
    Public Sub SpeakProxy(device As Short, text As String, wait As Boolean, host As String)
        Me.Host.Print("Speak: " & text)
    End Sub

    Public Function ListenMode() As Short
        Return ListenModeValue
    End Function

    Public Sub shutdown()
        Host.OnShutdown()
    End Sub

    Public Function Plugin(name As String) As Object
        Return Host.FindPlugin(name)
    End Function

    Public Function RunEx(script As String, func As String, param As Object) As Object
        ' This stub only prints its arguments and always returns Nothing, whereas HomeSeer runs
        ' the named function in the script and returns that function's result.
        Host.Print("RunEx " & script & " " & func & " " & CStr(param))
        Return Nothing
    End Function
End Class
