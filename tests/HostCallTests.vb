' HSPI's methods as HomeSeer's stand-in calls them: restart, trigger timeout, event editor, actions, X10, SetIO, IR, speech, events, buttons, script calls and the config menu.
Imports System.Net
Imports System.Net.Sockets
Imports HomeSeer2

''' <summary>
''' Shares the same fixture as Discovery, so the plug-in, settings files and accepted devices are
''' common to both classes.
''' </summary>
<Collection("2 Plug-in in the HomeSeer 2 stand-in")>
Public Class HostCalls
    Private ReadOnly f As PluginFixture

    Public Sub New(fixture As PluginFixture)
        f = fixture
    End Sub

    ''' <summary>
    ''' The plug-in object the host started; tests call its HSPI methods directly, as the host
    ''' would.
    ''' </summary>
    Private ReadOnly Property Plugin As HSPI_DRAVINOR.HSPI
        Get
            Return f.Host.Plugin
        End Get
    End Property

    <Fact>
    Public Sub X10_goes_out_as_a_request_and_through_the_passthrough()
        f.Device.Clear()
        ' With count 10, "A1+3" becomes Device=A1,A3. Only house code B is passed through
        ' (X10PassthroughHC=B in the fixture), so nothing with A goes to the interface.
        f.Host.Command("x10 A1+3 dim 10")
        Assert.NotNull(f.Device.WaitFor("class=xap-x10.request", "target=test.x10.target", "Device=A1,A3", "Command=dim", "Count=10"))
        Assert.False(f.Output.Has("StandInInterface exec A"))
        f.Host.Command("x10 B2 on")
        Assert.NotNull(f.Device.WaitFor("class=xap-x10.request", "Device=B2", "Command=on"))
        Assert.True(f.Output.Has("StandInInterface exec B2 2 0 0 0"))
    End Sub

    <Fact>
    Public Sub Set_on_an_xap_device_sends_bsc_commands_and_setio()
        f.Device.Send(Msg("test.bsc.out:study.lamp.dimmer", "xapbsc.info", "", "output.state", "state=off", "level=0/255"))
        Dim dv = f.Accept("test.bsc.out:study.lamp.dimmer")
        f.Device.Clear()
        f.Host.Command("set " & dv.DeviceCode & " on")
        ' The command targets the accepted device's full address, with state in upper case and an
        ' ID key.
        Assert.NotNull(f.Device.WaitFor("class=xapBSC.Cmd", "target=test.bsc.out:study.lamp.dimmer", "State=ON", "ID="))
        f.Host.Command("set " & dv.DeviceCode & " 50")
        ' A level of 50 is sent as Level=50/255.
        Assert.NotNull(f.Device.WaitFor("class=xapBSC.Cmd", "Level=50/255"))
        ' With SetIOTx set, the same change is also sent as a Homeseer.IO message.
        Assert.NotNull(f.Device.WaitFor("class=Homeseer.IO", "SetIO.Transmit", "Device=" & dv.DeviceCode, "Command=19", "Value=50"))
    End Sub

    <Fact>
    Public Sub Ir_out_capabilities_and_config()
        f.Device.Clear()
        f.Host.Command("ir 12 1")
        Assert.NotNull(f.Device.WaitFor("class=IR.Transmit", "target=test.ir.target", "Device=TV", "Zone=1", "Location=12", "Signal=POWER"))
        Assert.True(f.Output.Has("StandInInterface SetZone 1"))
        Assert.True(f.Output.Has("StandInInterface PlayIR 12"))
        Assert.Equal(CShort(48), Plugin.MaxKeys)
        Assert.Equal(CShort(8), Plugin.MaxDevices)
        Assert.Equal(CShort(1), Plugin.MaxZones)
        Plugin.ConfigIR()
        Assert.True(f.Output.Has("StandInInterface ConfigIR"))
        Dim page As New Browser
        page.Open("xAP")
        ' With the IR passthrough cleared, ConfigIR sends an xAP IR.Query instead of calling the
        ' interface.
        page.Submit("UpdateButton", "IRPassthrough=")
        Plugin.ConfigIR()
        Assert.NotNull(f.Device.WaitFor("class=Homeseer.IR", "IR.Query"))
        ' Restored for later tests, since settings persist across the shared fixture.
        page.Submit("UpdateButton", "IRPassthrough=StandInInterface")
    End Sub

    <Fact>
    Public Sub Speech_goes_out_through_the_proxy()
        f.Device.Clear()
        f.Host.Command("speak Hello there")
        Assert.NotNull(f.Device.WaitFor("class=xAP.Voice", "Say=Hello there"))
        ' Speak=1 and SpeakHS=1 in the fixture send speech both over xAP and to the host.
        Assert.True(f.Output.Has("Speak: Hello there"))
    End Sub

    <Fact>
    Public Sub Homeseer_events_go_out()
        Dim dv = f.Host.hs.NewDeviceEx("Siren")
        dv.hc = "J" : dv.dc = "2"
        f.Device.Clear()
        f.Host.Command("set J2 on")
        Assert.NotNull(f.Device.WaitFor("class=Homeseer.Event", "Event.Status", "Device=J2", "Value=2"))
        f.Host.hs.SetDeviceString("J2", "Sounding")
        Assert.NotNull(f.Device.WaitFor("class=Homeseer.Event", "Event.String", "Device=J2", "Text=Sounding"))
        ' A line feed in the log text is sent as "<lf>", since a line break would end the xAP
        ' line.
        Plugin.HSEvent(New Object() {2, "12:00", "Alarm", "Line one" & vbLf & "two"})
        Assert.NotNull(f.Device.WaitFor("Event.Log", "Type=Alarm", "Data=Line one<lf>two"))
        Plugin.HSEvent(New Object() {&H400, "2", "J", "55"})
        ' The unit "2" and house code "J" are joined into Device=J2.
        Assert.NotNull(f.Device.WaitFor("Event.Value", "Device=J2", "Value=55"))
        Plugin.HSEvent(New Object() {256, "ACME", "Smith", "Ann", "Co", "1"})
        Assert.NotNull(f.Device.WaitFor("Event.CID", "LastName=Smith", "Line=1"))
    End Sub

    <Fact>
    Public Sub Button_press_goes_to_the_devices_address()
        Dim bell = f.Host.hs.NewDeviceEx("Bell")
        ' The device's interface is the plug-in, and its iomisc holds the xAP address that a press
        ' of its button is sent to.
        bell.hc = "K" : bell.dc = "1" : bell.interface = "draviNor" : bell.buttons = "Chime" : bell.iomisc = "test.door.bell:hall.chime.relay"
        f.Device.Clear()
        f.Host.Command("button Chime")
        Assert.NotNull(f.Device.WaitFor("class=Homeseer.Control", "target=test.door.bell:hall.chime.relay", "Button=Chime"))
    End Sub

    <Fact>
    Public Sub Overlapping_receives_log_no_errors()
        ' each receive thread hands its message on while the next one is received, so calls overlap
        Dim message = Msg("test.burst.source", "burst.class", "", "body", "n=1")
        Tasks.Parallel.For(0, 2000, Sub(n) Plugin.XapMessageReceived(message))
        ' No console line naming XapMessageReceived appears after 2000 overlapping calls.
        Assert.Equal(0, f.Output.Count("XapMessageReceived"))
    End Sub

    <Fact>
    Public Sub Script_calls()
        f.Device.Clear()
        ' Chr(1) separates key from value in the body, giving the line k=v.
        Plugin.SendXapMessage("test.script.target", "script.class", "script.section", "k" & Chr(1) & "v")
        Assert.NotNull(f.Device.WaitFor("class=script.class", "target=test.script.target", "k=v"))
        Dim processed = Plugin.XapProcessedMesssagesCount()
        Plugin.RegisterXapCallback("scripts/xap.txt", "OnXap")
        f.Device.Send(Msg("test.script.source", "script.ping", "", "ping", "n=1"))
        ' The registered script is run with its function name and the whole message, which starts
        ' with xap-header.
        Assert.True(Until(Function() f.Output.Has("RunEx scripts/xap.txt OnXap xap-header")))
        Assert.True(Plugin.XapProcessedMesssagesCount() > processed)
        Plugin.UnRegisterXapCallback("scripts/xap.txt", "OnXap")
        Dim calls = f.Output.Count("RunEx scripts/xap.txt OnXap")
        f.Device.Send(Msg("test.script.source", "script.ping", "", "ping", "n=2"))
        Thread.Sleep(500)
        ' After unregistering, the count of script runs stays the same once the next message has
        ' had 500 ms to arrive.
        Assert.Equal(calls, f.Output.Count("RunEx scripts/xap.txt OnXap"))
        ' Port 0 lets the system pick a free port, which is then read back for SendTCP.
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        For Each sent In {"hello", "again"}
            Plugin.SendTCP("127.0.0.1", CType(listener.LocalEndpoint, IPEndPoint).Port, sent)
            Using client = listener.AcceptTcpClient(), reader As New StreamReader(client.GetStream())
                Dim buffer(4) As Char
                ' Both strings are five characters long, so exactly five are read back.
                reader.ReadBlock(buffer, 0, 5)
                Assert.Equal(sent, New String(buffer))
            End Using
        Next
        listener.Stop()
        Plugin.LastVoiceCommand = "lights on"
        Assert.Equal("lights on", Plugin.LastVoiceCommand)
    End Sub

    <Fact>
    Public Sub Event_editor_calls()
        f.Device.Send(Msg("test.editor.source", "editor.class", "", "editor.section", "editor.key=1"))
        ' TriggerUI offers keys from messages already received, so the test waits until editor.key
        ' is among them.
        Assert.True(Until(Function() Plugin.TriggerUI("").Contains("editor.key")))
        Dim ui = Plugin.TriggerUI("")
        Assert.Contains("Source" & Chr(9), ui)
        Assert.Contains("test.editor.source", ui)
        Dim kitchen = f.Host.hs.GetEventEx("Kitchen switch on").pi_trigger
        ' The trigger's fields after the name are read as source, class, section, key and value;
        ' the empty field after the name is not shown.
        Assert.Equal("Source=test.kitchen.switch and Class=xapbsc.event and Section=output.state and Key=state and Value=on", Plugin.TriggerUIFormat(kitchen))
        ' A trigger with too few fields is formatted as "Invalid Trigger".
        Assert.Equal("Invalid Trigger", Plugin.TriggerUIFormat("draviNor" & Chr(2) & "Xap Message" & Chr(2) & "uid"))
        ' The "1" field of the quiet-source trigger is the number of minutes in the text.
        Assert.Equal("More than 1 minutes since last xAP message received from source test.quiet.source", Plugin.TriggerUIFormat(f.Host.hs.GetEventEx("Quiet source").pi_trigger))
        Assert.StartsWith("Class=test.class, Target=test.action.target[test.section]{ alpha=1, beta=2", Plugin.ActionUIFormat(f.Host.hs.GetEventEx("Send message").pi_action))
        Dim controls As New Collection
        For i = 1 To 4
            controls.Add(New EventControl)
        Next
        Plugin.ModifyTriggerUI(controls)
        ' The four controls are placed in a grid of two rows, two to a row.
        Assert.Equal({200, 200, 575, 575}, controls.Cast(Of EventControl).Select(Function(c) c.Top).ToArray())
        Assert.Equal({50, 750, 50, 750}, controls.Cast(Of EventControl).Select(Function(c) c.Left).ToArray())
        Plugin.ModifyActionUI(controls)
        ' Collection indexes from 1, so controls(1) is the first control.
        Assert.Equal(3400, CType(controls(1), EventControl).Width)
        Assert.True(Plugin.SupportsTriggerUI())
        Assert.True(Plugin.SupportsActionUI())
    End Sub

    <Fact>
    Public Sub Running_an_event_sends_its_xap_action_and_triggers_reload()
        f.Device.Clear()
        f.Host.Command("run Send message")
        Assert.NotNull(f.Device.WaitFor("class=test.class", "target=test.action.target", "test.section", "alpha=1", "beta=2"))
        File.AppendAllText(Path.Combine(Folder, "Config", "hsevents.ini"), "[Garage open]" & vbLf & "pi_trig_name=Xap Message" & vbLf &
                           "pi_trigger=draviNor|Xap Message||test.garage.door||||state|open" & vbLf)
        ' The host rereads hsevents.ini, and ValidateTriggerUI is then called before the matching
        ' message is sent 2.5 s later.
        f.Host.hs.LoadEvents()
        Plugin.ValidateTriggerUI("")
        Thread.Sleep(2500)
        f.Device.Send(Msg("test.garage.door", "garage.door", "", "door", "state=open"))
        Assert.True(Until(Function() f.Output.Has("Event ran: Garage open")))
    End Sub

    <Fact>
    Public Sub Silent_source_fires_once_until_it_speaks_again()
        ' The fixture defines a single Xap Event Trigger, so item 1 of this 1-based collection is
        ' the one for test.quiet.source.
        Dim quiet As Object = CType(PluginGlobal("oReceivedTimeoutCollection"), Collection)(1)
        Dim runs = f.Output.Count("Event ran: Quiet source")
        ' Two minutes back is past the trigger's one-minute limit.
        quiet.LastReceivedDate = Now.AddMinutes(-2)
        ' Tick backdates the heartbeat time and runs the heartbeat timer at once, where silent
        ' sources are checked.
        f.Tick()
        Assert.True(Until(Function() f.Output.Count("Event ran: Quiet source") = runs + 1))
        ' A second tick while the source stays silent must not run the event again.
        f.Tick()
        f.Device.Send(Msg("test.quiet.source", "quiet.class", "", "quiet", "k=1"))
        ' A message from the source clears EventRaised, so the next silence can fire it again.
        Assert.True(Until(Function() Not quiet.EventRaised))
        Assert.Equal(runs + 1, f.Output.Count("Event ran: Quiet source"))
        quiet.LastReceivedDate = Now.AddMinutes(-2)
        f.Tick()
        Assert.True(Until(Function() f.Output.Count("Event ran: Quiet source") = runs + 2))
    End Sub

    <Fact>
    Public Sub Restart_when_the_own_heartbeat_stops_coming_back()
        Dim page As New Browser
        page.Open("xAP")
        page.Submit("UpdateButton", "RestartOnNoHeartbeat=1")
        f.Tick()
        ' After one tick, the plug-in's own heartbeat has come back through the hub.
        Assert.True(Until(Function() CShort(Field(PluginGlobal("gXap"), "iHeartbeatWrap")) = 1))
        f.Host.Hub.Close()
        Try
            ' After the hub is closed, the first two ticks must not shut down; only the third
            ' does.
            f.Tick()
            f.Tick()
            Assert.Equal(0, f.ShutdownCalls)
            f.Tick()
            Assert.True(f.Output.Has("Restarting HS due to no xAP Hearbeat"))
            Assert.Equal(1, f.ShutdownCalls)
        Finally
            ' The new hub knows no ports, so a tick resends the plug-in's heartbeat and Announce
            ' resends the device's, and both are relayed again.
            f.Host.Hub = New XapHub
            f.Tick()
            f.Device.Announce()
            page.Open("xAP")
            page.Submit("UpdateButton", "RestartOnNoHeartbeat=")
        End Try
    End Sub
End Class
