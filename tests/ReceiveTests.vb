' xAP messages received through the hub drive HomeSeer's stand-in: triggers, X10, SetIO, IR, devices, remote commands, voice, the log and small services.
Imports HomeSeer2

<Collection("2 Plug-in in the HomeSeer 2 stand-in")>
Public Class Received
    ''' <summary>
    ''' Every test in this class uses this one fixture and its one host, so devices, output lines
    ''' and INI entries left by one test are still there in the next.
    ''' </summary>
    Private ReadOnly f As PluginFixture

    Public Sub New(fixture As PluginFixture)
        f = fixture
    End Sub

    ''' <summary>
    ''' If a device with this code already exists, it is returned unchanged and location and name
    ''' are ignored. Otherwise the first character becomes the house code and the rest the device
    ''' code, e.g. "E12" gives hc "E" and dc "12".
    ''' </summary>
    Private Function NewDevice(code As String, Optional location As String = "", Optional name As String = "") As DeviceClass
        Dim dv = f.Host.hs.Device(code)
        If dv IsNot Nothing Then Return dv
        dv = f.Host.hs.NewDeviceEx(name)
        dv.hc = Left(code, 1) : dv.dc = Mid(code, 2) : dv.Location = location
        Return dv
    End Function

    <Fact>
    Public Sub Xap_message_trigger_runs_its_event_only_on_a_match()
        ' The off message comes first so that the later count of exactly one proves the trigger
        ' matched only state=on.
        f.Send("test.kitchen.switch", "xapbsc.event", "output.state", "state=off")
        f.Send("test.kitchen.switch", "xapbsc.event", "output.state", "state=on")
        Assert.True(Until(Function() f.Output.Has("Event ran: Kitchen switch on")))
        ' The pause lets a late second run show up before counting.
        Thread.Sleep(300)
        Assert.Equal(1, f.Output.Count("Event ran: Kitchen switch on"))
        ' Output builds up across tests, so the check compares with this earlier count instead of
        ' expecting an exact number.
        Dim runs = f.Output.Count("Event ran: Quiet source")
        f.Send("test.other.panel", "homeseer.event", "event.trigger", "event=Quiet source")
        Assert.True(Until(Function() f.Output.Count("Event ran: Quiet source") > runs))
        ' Each received source and section is recorded in draviNorDevices.ini under "Source" and
        ' "Section".
        Assert.Contains("test.other.panel=", f.Host.hs.GetINISection("Source", "draviNorDevices.ini"))
        Assert.Contains("event.trigger=", f.Host.hs.GetINISection("Section", "draviNorDevices.ini"))
    End Sub

    <Fact>
    Public Sub X10_event_and_request_reach_homeseer()
        Dim a1 = NewDevice("A1")
        f.Send("test.x10.gateway", "xap-x10.event", "xap-x10.event", "device=A1", "event=on")
        ' In these tests, status 2 follows "on" and status 3 follows "off".
        Assert.True(Until(Function() a1.Status = 2))
        f.Send("test.x10.gateway", "xap-x10.request", "xap-x10.request", "device=A1", "command=off")
        Assert.True(Until(Function() a1.Status = 3))
        ' house codes in X10PassthroughHC go to the passthrough interface too
        f.Send("test.x10.gateway", "xap-x10.request", "xap-x10.request", "device=B3", "command=dim", "count=7")
        ' A dim request reaches the interface as command 4 followed by the count, 7.
        Assert.True(Until(Function() f.Output.Has("StandInInterface exec B3 4 7")))
        ' A1's house code is not passed through, so A1 only changes inside HomeSeer.
        Assert.False(f.Output.Has("StandInInterface exec A1"))
        ' a request block after another section
        f.Send("test.x10.gateway", "xap-x10.request", "other.block", "note=first", "", "xap-x10.request", "device=B5", "command=on")
        Assert.True(Until(Function() f.Output.Has("StandInInterface exec B5 2")))
    End Sub

    <Fact>
    Public Sub Homeseer_io_sections_change_devices()
        Dim d = NewDevice("D4")
        f.Send("test.io.node", "homeseer.io", "x10.receive", "device=D4", "command=2", "value=0", "data1=0")
        Assert.True(Until(Function() d.Status = 2))
        ' x10.transmit gives house and device separately. Command 4 with value 20 sets both status
        ' and value.
        f.Send("test.io.node", "homeseer.io", "x10.transmit", "house=D", "device=4", "command=4", "value=20", "data1=0")
        Assert.True(Until(Function() d.Status = 4 AndAlso d.Value = 20))
        ' value.receive changes only the value, and status 4 from the step before is left alone.
        f.Send("test.io.node", "homeseer.io", "value.receive", "device=D4", "value=42")
        Assert.True(Until(Function() d.Value = 42))
        f.Send("test.io.node", "homeseer.io", "setio.transmit", "device=D4", "command=3", "value=0")
        Assert.True(Until(Function() d.Status = 3))
        ' With setio.transmit, command 19 carries its number in value, here 64.
        f.Send("test.io.node", "homeseer.io", "setio.transmit", "device=D4", "command=19", "value=64")
        Assert.True(Until(Function() d.Value = 64))
    End Sub

    <Fact>
    Public Sub Ir_received_by_label_location_and_match()
        ' Only a device and signal label is given here, and the host resolves the pair to IR
        ' location 12. When location=7 is sent, that number is used as given.
        f.Send("test.ir.receiver", "ir.receive", "ir.signal", "device=TV", "signal=POWER")
        Assert.True(Until(Function() f.Output.Has("IREvent 12")))
        f.Send("test.ir.receiver", "ir.receive", "ir.signal", "device=Radio", "signal=Mute", "location=7")
        Assert.True(Until(Function() f.Output.Has("IREvent 7")))
        f.Send("test.ir.receiver", "homeseer.ir", "ir.match", "match=5")
        Assert.True(Until(Function() f.Output.Has("IREvent 5")))
        ' ir.notification copies the receiver's limits into plug-in globals. The test waits only
        ' for gIRMaxKeys and then checks the other four at once, expecting all five to be set by
        ' the same message.
        f.Send("test.ir.receiver", "homeseer.ir", "ir.notification", "zones=2", "devices=3", "keys=40", "irmatch=true", "options=false")
        Assert.True(Until(Function() CShort(PluginGlobal("gIRMaxKeys")) = 40))
        Assert.Equal(CShort(2), CShort(PluginGlobal("gIRZones")))
        Assert.Equal(CShort(3), CShort(PluginGlobal("gIRMaxDevices")))
        Assert.True(CBool(PluginGlobal("gIRMatchSupport")))
        Assert.False(CBool(PluginGlobal("gIRHasOptions")))
    End Sub

    <Fact>
    Public Sub Device_state_action_and_notification()
        Dim e = NewDevice("E1")
        ' The property names string, status and value map to the device's Text, Status and Value.
        f.Send("test.device.admin", "homeseer.device", "device.state", "device=E1", "property=string", "value=Hello")
        Assert.True(Until(Function() e.Text = "Hello"))
        f.Send("test.device.admin", "homeseer.device", "device.state", "device=E1", "property=status", "value=2")
        Assert.True(Until(Function() e.Status = 2))
        f.Send("test.device.admin", "homeseer.device", "device.state", "device=E1", "property=value", "value=9")
        Assert.True(Until(Function() e.Value = 9))
        f.Send("test.device.admin", "homeseer.device", "device.action", "device=E1", "action=edit", "property=name", "value=Porch")
        Assert.True(Until(Function() e.Name = "Porch"))
        ' The new code is sent in lower case and stored in upper case. The delete after it has to
        ' name the device by its new code, E2.
        f.Send("test.device.admin", "homeseer.device", "device.action", "device=E1", "action=devicecode", "value=e2")
        Assert.True(Until(Function() e.DeviceCode = "E2"))
        f.Send("test.device.admin", "homeseer.device", "device.action", "device=E2", "action=delete")
        Assert.True(Until(Function() Not f.Host.hs.Devices.Contains(e)))
        ' A notification for an unknown code creates the device and fills in its name, string and
        ' value.
        f.Send("test.device.admin", "homeseer.device", "device.notification", "device=E7", "name=Garage", "devicestring=Open", "devicevalue=3")
        Assert.True(Until(Function() f.Host.hs.Device("E7") IsNot Nothing AndAlso f.Host.hs.Device("E7").Text = "Open"))
        Assert.Equal("Garage", f.Host.hs.Device("E7").Name)
        Assert.Equal(3, f.Host.hs.Device("E7").Value)
        ' a house code that another interface owns is kept, and a section naming no device edits none
        Dim porch = NewDevice("E3")
        porch.interface = "StandInInterface"
        ' The key is the character code of "K", so house code K is recorded as owned by
        ' OtherDriver.
        f.Host.hs.SaveIniSetting("Interface", CStr(Asc("K")), "OtherDriver", "draviNorSettings.ini")
        ' Three blocks arrive in one message. The hc edit to k is refused, the second block names
        ' no device and so edits nothing, and the third sets the string.
        f.Send("test.device.admin", "homeseer.device", "device.action", "device=E3", "action=edit", "property=hc", "value=k", "",
               "device.action", "action=edit", "property=location", "value=Nowhere", "",
               "device.state", "device=E3", "property=string", "value=Checked")
        ' Waiting for the last block's text lets the two earlier blocks be handled before hc and
        ' Location are checked.
        Assert.True(Until(Function() porch.Text = "Checked"))
        Assert.Equal("E", porch.hc)
        Assert.Equal("", porch.Location)
    End Sub

    <Fact>
    Public Sub Remote_command_runs_and_answers()
        Dim g = NewDevice("G1")
        f.Host.hs.SetDeviceString("G1", "Ready")
        ' Clearing the test device's received list means WaitFor can only match the answer to this
        ' command.
        f.Device.Clear()
        f.Send("test.remote.console", "homeseer.command", "homeseer.command", "command=DeviceString", "data1=G1")
        ' The answer names the call it ran, DeviceString(G1), and returns the device string in
        ' Data.
        Dim answer = f.Device.WaitFor("Command.Result", "Data=Ready", "Command=DeviceString(G1)")
        Assert.NotNull(answer)
        f.Send("test.remote.console", "homeseer.command", "homeseer.command", "command=SetDeviceValue", "data1=G1", "data2=77")
        Assert.True(Until(Function() g.Value = 77))
    End Sub

    <Fact>
    Public Sub Voice_switches_a_device_by_name_runs_events_and_speaks()
        Dim lamp = NewDevice("H1", "Hall", "Lamp")
        ' Status 3 is off, so reaching status 2 below shows that the voice command switched the
        ' lamp.
        lamp.Status = 3
        ' Sending "computer" with id -99 starts the wait for a spoken command.
        f.Send("test.voice.engine", "xap.voice", "voice.event", "id=-99", "result=computer")
        Thread.Sleep(300)
        ' the wait for a command lasts the whole GIGNORETIMEOUTSECS, here 60 s
        Assert.Equal(60000.0, CDbl(Field(PluginGlobal("gXap"), "_VRCommandTimer").Interval))
        ' "Hall Lamp" matches the device by location followed by name. The phrase is kept as
        ' LastVoiceCommand.
        f.Send("test.voice.engine", "xap.voice", "voice.event", "id=50000", "result=Hall Lamp on", "event=switch")
        Assert.True(Until(Function() lamp.Status = 2))
        Assert.Equal("Hall Lamp on", f.Host.Plugin.LastVoiceCommand)
        ' The wake phrase is sent again before the next command.
        f.Send("test.voice.engine", "xap.voice", "voice.event", "id=-99", "result=computer")
        Thread.Sleep(300)
        Dim runs = f.Output.Count("Event ran: Send message")
        ' event=message runs the "Send message" event, and the name of the event is kept in
        ' LastVoiceEvent.
        f.Send("test.voice.engine", "xap.voice", "voice.event", "id=2", "result=send the message", "event=message")
        Assert.True(Until(Function() f.Output.Count("Event ran: Send message") > runs))
        Assert.Equal("message", f.Host.Plugin.LastVoiceEvent)
        f.Send("test.voice.engine", "xap.voice", "voice.speak", "say=Dinner is ready")
        Assert.True(Until(Function() f.Output.Has("Speak: Dinner is ready")))
        f.Send("test.voice.engine", "tts.speak", "tts.speak", "say=Door open")
        Assert.True(Until(Function() f.Output.Has("Speak: Door open")))
        ' The tts.speak block is still spoken when it follows a tts.voice block.
        f.Send("test.voice.engine", "tts.speak", "tts.voice", "name=any", "", "tts.speak", "say=Window open")
        Assert.True(Until(Function() f.Output.Has("Speak: Window open")))
    End Sub

    <Fact>
    Public Sub Event_log_goes_to_homeseers_log()
        f.Send("test.logger.node", "homeseer.event", "event.log", "type=Alarm", "data=Door Open")
        ' Type and data reach the log in lower case, with the source in front, "source>type".
        Assert.True(Until(Function() f.Output.Has("~ test.logger.node>alarm ~ door open")))
    End Sub

    <Fact>
    Public Sub Role_echo_and_time_services()
        f.Device.Clear()
        f.Send("test.service.peer", "homeseer.role", "role.query", "role=any")
        ' A role query is answered with Role.Notification, whose Path is the host's folder.
        Assert.NotNull(f.Device.WaitFor("Role.Notification", "Path=" & Folder))
        ' This echo query comes straight from the test device, and the reply is addressed back to
        ' the querying source.
        f.Device.Send(Msg("test.service.peer", "wdt.echo", "", "echo.query", "query=ping"))
        Assert.NotNull(f.Device.WaitFor("Echo.Response", "target=test.service.peer", "Response=ping"))
        Dim before = CDate(PluginGlobal("gLastTimeReceived"))
        ' Waiting more than a second makes the new time later than the saved one even if times are
        ' stored in whole seconds.
        Thread.Sleep(1100)
        f.Send("test.time.server", "time.today", "time.today", "time=12:00:00")
        Assert.True(Until(Function() CDate(PluginGlobal("gLastTimeReceived")) > before))
    End Sub
End Class
