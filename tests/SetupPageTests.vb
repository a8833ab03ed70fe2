' The setup page and its extra links, through the stand-in's web server as a browser uses them.
Imports HomeSeer2

<Collection("2 Plug-in in the HomeSeer 2 stand-in")>
Public Class SetupPage
    Private ReadOnly f As PluginFixture
    ''' <summary>
    ''' xUnit makes a new class instance for each test, so each test gets its own Browser.
    ''' </summary>
    Private ReadOnly page As New Browser

    Public Sub New(fixture As PluginFixture)
        f = fixture
    End Sub

    Private Function Setting(key As String) As String
        Return f.Host.hs.GetIniSetting("General", key, "", "draviNorSettings.ini")
    End Function

    Private Sub Discover(source As String)
        ' Each discovery sends one BSC info message and polls the xAP page until the source
        ' appears in it.
        f.Device.Send(Msg(source, "xapbsc.info", "", "output.state", "state=on", "level=40/255"))
        Assert.True(Until(Function() page.Open("xAP").Contains(source)))
    End Sub

    <Fact>
    Public Sub Save_accept_rename_reject_and_delete()
        page.Open("xAP")
        page.Submit("UpdateButton", "ShowOtherSourced=1", "ShowRaw=1")
        Assert.Equal("1", Setting("ShowRaw"))
        Discover("test.page.sensor:lounge.lamp.switch")
        ' Row gives the index that form field names end with, e.g. "Accept3". It is read again
        ' after every submit because the row order can change.
        Dim i = page.Row("test.page.sensor:lounge.lamp.switch")
        page.Submit("UpdateButton", "Accept" & i & "=1", "Location" & i & "=Front Room", "Name" & i & "=Reading Lamp")
        Dim dv = f.Host.hs.Devices.Single(Function(d) d.Name = "Reading Lamp")
        Assert.Equal("Front Room", dv.Location)
        ' The accepted device keeps the full source address in iomisc.
        Assert.Equal("test.page.sensor:lounge.lamp.switch", dv.iomisc)
        ' a new location renames the device
        i = page.Row("test.page.sensor:lounge.lamp.switch")
        page.Submit("UpdateButton", "Location" & i & "=Hall")
        Assert.Equal("Hall", dv.Location)
        ' an unticked box reads back as off
        page.Submit("UpdateButton", "ShowRaw=")
        Assert.Equal("", Setting("ShowRaw"))
        Assert.DoesNotContain("name ='ShowRaw' value='1' checked", page.Html)
        i = page.Row("test.page.sensor:lounge.lamp.switch")
        ' Reject removes the device, but the row stays until Delete.
        page.Submit("UpdateButton", "Reject" & i & "=1")
        Assert.DoesNotContain(dv, f.Host.hs.Devices)
        i = page.Row("test.page.sensor:lounge.lamp.switch")
        page.Submit("UpdateButton", "Delete" & i & "=1")
        Assert.DoesNotContain("test.page.sensor", page.Html)
    End Sub

    <Fact>
    Public Sub Sorting_and_segment_filters_change_the_rows()
        page.Open("xAP")
        page.Submit("UpdateButton", "ShowOtherSourced=1")
        Discover("test.sorta.node:room.zeta.switch")
        Discover("test.sortb.node:room.alpha.switch")
        ' Pressing Add2 twice shows zeta first and then alpha first, so each press turns the sort
        ' on column 2 the other way.
        page.Submit("Add2")
        Assert.True(page.Html.IndexOf("room.zeta") < page.Html.IndexOf("room.alpha"))
        page.Submit("Add2")
        Assert.True(page.Html.IndexOf("room.zeta") > page.Html.IndexOf("room.alpha"))
        ' The upper-case filter keeps the row whose segment is "sorta" and hides the other one.
        page.Submit("UpdateButton", "SegmentFilter2=SORTA")
        Assert.Contains("room.zeta", page.Html)
        Assert.DoesNotContain("room.alpha", page.Html)
        page.Submit("UpdateButton", "SegmentFilter2=")
        Assert.Contains("room.alpha", page.Html)
    End Sub

    <Fact>
    Public Sub Extra_link_is_served_as_a_redirect()
        Dim home = page.Open("")
        Assert.Contains("Other page", home)
        ' Opening an escaped link URL returns a script that sends the parent frame to that URL.
        Assert.Contains("window.parent.location.href='http://127.0.0.1:9/other'", page.Open(Uri.EscapeDataString("http://127.0.0.1:9/other")))
        page.Open("xAP")
        ' with the top Save Changes, the new link's URL is the last field posted
        page.Submit("UpdateButton", "HSLinkName1=Second page", "HSLink1=http://127.0.0.1:9/second")
        ' Adding link 1 leaves link 0's URL and title unchanged.
        Assert.Equal("http://127.0.0.1:9/other", Setting("HSLink0"))
        Assert.Equal("Other page", Setting("HSLinkName0"))
        Assert.Equal("http://127.0.0.1:9/second", Setting("HSLink1"))
        Assert.Equal("Second page", Setting("HSLinkName1"))
        ' a saved title with an apostrophe reads back whole when the page is saved again
        page.Submit("UpdateButton", "HSLinkName1=Bob's page")
        ' The second submit posts only what the page shows, so the title with the apostrophe must
        ' come back through the form to be saved unchanged.
        page.Submit("UpdateButton")
        Assert.Equal("Bob's page", Setting("HSLinkName1"))
    End Sub
End Class
