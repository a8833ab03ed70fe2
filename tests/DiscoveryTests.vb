' xAP devices found (heartbeats, BSC, PC status, other messages), accepted on the setup page and kept up to date, through the stand-ins.
Imports HomeSeer2

''' <summary>
''' Every test here shares the one PluginFixture of this collection, and tests run one at a time.
''' Devices accepted and setup-page settings carry over to later tests, so each test uses sources of
''' its own.
''' </summary>
<Collection("2 Plug-in in the HomeSeer 2 stand-in")>
Public Class Discovery
    Private ReadOnly f As PluginFixture

    ''' <summary>
    ''' xUnit passes in the collection's shared fixture, so every test reaches the same host,
    ''' plug-in and hub device through it.
    ''' </summary>
    Public Sub New(fixture As PluginFixture)
        f = fixture
    End Sub

    <Fact>
    Public Sub Bsc_device_found_accepted_and_updated()
        ' The message goes out with no target from a source that has a subaddress. Accept then
        ' waits until that source is listed on the setup page, ticks its Accept box and returns
        ' the one device that appeared.
        f.Send("test.bsc.node:den.light.dimmer", "xapbsc.info", "output.state", "state=off", "level=0/255")
        Dim dv = f.Accept("test.bsc.node:den.light.dimmer")
        Assert.Equal(CShort(1), dv.iotype)
        f.Send("test.bsc.node:den.light.dimmer", "xapbsc.event", "output.state", "state=on", "level=128/255", "displaytext=Half")
        ' Until polls because the event arrives on the plug-in's receive thread. level=128/255 is
        ' about 50 percent, so Value 50 is expected; state=on gives Status 2, and displaytext
        ' becomes the device text.
        Assert.True(Until(Function() dv.Status = 2 AndAlso dv.Value = 50 AndAlso dv.Text = "Half"))
        ' The "" closes value.1 so value.2 starts a second section, as Msg builds it.
        f.Send("test.bsc.node:den.light.dimmer", "xapbsc.values", "value.1", "level=0", "text=Off", "", "value.2", "level=100", "text=Full")
        ' Each value is stored as text, Chr(2), level, and the entries are joined by Chr(1):
        ' "Off"+Chr(2)+"0"+Chr(1)+"Full"+Chr(2)+"100".
        Assert.True(Until(Function() dv.values = "Off" & Chr(2) & "0" & Chr(1) & "Full" & Chr(2) & "100"))
        f.Send("test.bsc.node:den.light.dimmer", "xapbsc.buttons", "button.1", "text=Bright", "level=80")
        ' The stored button string starts with draviNor, then Chr(2), the button text, Chr(2) and
        ' its level.
        Assert.True(Until(Function() dv.buttons = "draviNor" & Chr(2) & "Bright" & Chr(2) & "80"))
    End Sub

    <Fact>
    Public Sub Homeseer_device_is_commanded_queried_and_reported()
        Dim own = f.Host.hs.NewDeviceEx("Desk Lamp")
        own.hc = "C" : own.dc = "5" : own.Location = "Office" : own.interface = "StandInInterface" : own.dev_type_string = "Lamp"
        Dim page As New Browser
        page.Open("xAP")
        ' HomeSeer-sourced devices are listed only with this box ticked, so the lamp made above
        ' can be accepted.
        page.Submit("PopulateBSC", "ShowHomeseerSourced=1")
        ' Cleared after listing, so WaitFor below only sees messages sent once the lamp is
        ' accepted.
        f.Device.Clear()
        ' Row finds the Accept box of the entry whose source holds the location "Office".
        page.Submit("UpdateButton", "Accept" & page.Row("Office") & "=1")
        page.Submit("BSCQuery2")
        Dim info = f.Device.WaitFor("class=xAPBSC.info", "Desk_Lamp", "state=OFF")
        Assert.NotNull(info)
        ' The plug-in's source and the id after the colon of the uid are what a controller must
        ' use to address this lamp below.
        Dim source = Regex.Match(info, "source=(\S+)").Groups(1).Value
        Dim id = Regex.Match(info, "uid=\S+:(\S+)").Groups(1).Value
        ' a command whose subaddress mask names another device leaves this one alone
        f.Device.Send(Msg("test.controller", "xapbsc.cmd", Split(source, ":")(0) & ":nobody.here.lamp", "output.state.1", "id=*", "state=on"))
        Thread.Sleep(300)
        ' After the pause the lamp still has Status 3, the off state reported above.
        Assert.Equal(CShort(3), own.Status)
        f.Device.Send(Msg("test.controller", "xapbsc.cmd", source, "output.state.1", "id=" & id, "state=on"))
        Assert.True(Until(Function() own.Status = 2))
        ' A command that matches also reaches the device's own interface as SetIO with house and
        ' unit code and the new status.
        Assert.True(Until(Function() f.Output.Has("StandInInterface SetIO C5 2")))
        f.Device.Clear()
        f.Device.Send(Msg("test.controller", "xapbsc.query", source, "request", "id=" & id))
        Assert.NotNull(f.Device.WaitFor("class=xAPBSC.info", "state=ON"))
        ' a query without an id asks every device the target names
        f.Device.Clear()
        f.Device.Send(Msg("test.controller", "xapbsc.query", source, "request"))
        Assert.NotNull(f.Device.WaitFor("class=xAPBSC.info", "Desk_Lamp"))
        f.Device.Clear()
        ' A change made on the host side goes out as an event with no query needed.
        f.Host.Command("set C5 off")
        Assert.NotNull(f.Device.WaitFor("class=xapbsc.event", "Desk_Lamp", "state=OFF"))
    End Sub

    <Fact>
    Public Sub A_wildcard_command_acts_on_each_device_it_names()
        Dim page As New Browser
        page.Open("xAP")
        page.Submit("PopulateBSC", "ShowHomeseerSourced=1")
        Dim lamps As New List(Of DeviceClass)
        For Each unit In {"1", "2"}
            Dim dv = f.Host.hs.NewDeviceEx("Lamp " & unit)
            dv.hc = "Q" : dv.dc = unit : dv.Location = "Porch" : dv.interface = "StandInInterface" : dv.dev_type_string = "Porchlight"
            ' Lamp 1 starts on (2) and lamp 2 off (3), so a toggle must flip each one on its own:
            ' 1 becomes 3 and 2 becomes 2.
            dv.Status = If(unit = "1", 2, 3)
            lamps.Add(dv)
        Next
        page.Submit("PopulateBSC")
        page.Submit("UpdateButton", "Accept" & page.Row("Porch_Lamp_1") & "=1", "Accept" & page.Row("Porch_Lamp_2") & "=1")
        ' The plug-in's own source comes from its gXap global. The subaddress "*.*.porchlight"
        ' matches both lamps by their type Porchlight.
        Dim target = CStr(PluginGlobal("gXap").XapSource) & ":*.*.porchlight"
        f.Device.Send(Msg("test.controller", "xapbsc.cmd", target, "output.state.1", "id=*", "state=toggle"))
        Assert.True(Until(Function() lamps(0).Status = 3 AndAlso lamps(1).Status = 2))
        f.Device.Send(Msg("test.controller", "xapbsc.cmd", target, "output.state.1", "id=*", "state=on", "level=30"))
        Assert.True(Until(Function() f.Output.Has("StandInInterface SetIO Q1 2 30") AndAlso f.Output.Has("StandInInterface SetIO Q2 2 30")))
        ' With state=off the text value 40 still reaches SetIO as the level: Q1 3 40.
        f.Device.Send(Msg("test.controller", "xapbsc.cmd", target, "output.state.1", "id=*", "state=off", "text=40"))
        Assert.True(Until(Function() f.Output.Has("StandInInterface SetIO Q1 3 40") AndAlso f.Output.Has("StandInInterface SetIO Q2 3 40")))
    End Sub

    <Fact>
    Public Sub Pc_status_found_and_updated()
        f.Send("test.pc.monitor", "pc.status", "temp.1", "id=CPU 0", "curr=45", "want=50")
        Dim dv = f.Accept("test.pc.monitor:Speedfan.temp1_______CPU0.temp.1")
        f.Send("test.pc.monitor", "pc.status", "temp.1", "id=CPU 0", "curr=61", "want=50")
        ' A reading of 61 above the wanted 50 turns the device off (Status 3), and the reading
        ' becomes both value and text.
        Assert.True(Until(Function() dv.Status = 3 AndAlso dv.Value = 61 AndAlso dv.Text = "61"))
        ' at or below the wanted value the reading is active: on
        f.Send("test.pc.monitor", "pc.status", "temp.1", "id=CPU 0", "curr=40", "want=50")
        Assert.True(Until(Function() dv.Status = 2 AndAlso dv.Value = 40))
    End Sub

    <Fact>
    Public Sub Other_message_found_and_updated_with_status_pulse()
        f.Send("test.weather.station", "weather.report", "outside", "temp=21.7C")
        ' The entry for a message of another class is named source:class:section:key.
        Dim dv = f.Accept("test.weather.station:weather.report:outside:temp")
        f.Send("test.weather.station", "weather.report", "outside", "temp=18.2C")
        ' From "18.2C" only the number is kept, giving Value 18. The update first sets Status 2.
        Assert.True(Until(Function() dv.Value = 18 AndAlso dv.Status = 2))
        ' Status then falls back to 3 by itself, so the wait here is 20 s, not the default 5.
        Assert.True(Until(Function() dv.Status = 3, 20))
    End Sub

    <Fact>
    Public Sub Heartbeats_found_and_counted_once_accepted()
        ' This heartbeat has no port= line, so the hub relays nothing back to it.
        Dim beat = "xap-hbeat" & vbLf & "{" & vbLf & "v=12" & vbLf & "hop=1" & vbLf & "uid=FF445500" & vbLf & "class=xap-hbeat.alive" & vbLf &
                   "source=test.beating.node" & vbLf & "interval=30" & vbLf & "}" & vbLf
        f.Device.Send(beat)
        Dim dv = f.Accept("test.beating.node:xap-hbeat.alive:hbeat")
        f.Device.Send(beat)
        Thread.Sleep(300)
        f.Device.Send(beat)
        ' Value 2 counts only the two beats sent after acceptance, not the one that got it listed,
        ' and the text shows the interval.
        Assert.True(Until(Function() dv.Value = 2 AndAlso dv.Text = "Interval = 30"))
    End Sub

    <Fact>
    Public Sub New_devices_are_not_listed_when_disabled()
        Dim page As New Browser
        page.Open("xAP")
        ' ShowOtherSourced is ticked so the entry would be visible if it were kept.
        page.Submit("UpdateButton", "DisableNewDevices=1", "ShowOtherSourced=1")
        f.Send("test.unwanted.node:hall.fan.relay", "xapbsc.info", "output.state", "state=on")
        Thread.Sleep(500)
        ' New devices are enabled again so later tests in this shared run can still find theirs.
        page.Submit("UpdateButton", "DisableNewDevices=")
        ' The entry is still absent after re-enabling, so what arrived while disabled was not
        ' kept.
        Assert.DoesNotContain("test.unwanted.node", page.Open("xAP"))
    End Sub
End Class
