' J1 start and J24 shutdown, through the HomeSeer 2 stand-in as the program itself joins them.
Imports System.Diagnostics
Imports Mono.Data.Sqlite
Imports HomeSeer2

<Collection("2 Plug-in in the HomeSeer 2 stand-in")>
Public Class Start
    Private ReadOnly f As PluginFixture

    Public Sub New(fixture As PluginFixture)
        f = fixture
    End Sub

    <Fact>
    Public Sub J1_start_opens_xap_makes_the_database_and_registers_the_link()
        Assert.True(f.Output.Has("Registered with Homeseer"))
        Assert.True(f.Output.Has("Using xAP port"))
        ' the hub relays the plug-in's heartbeat back to it, and another program's datagram reaches it
        Assert.True(Until(Function() CShort(Field(PluginGlobal("gXap"), "iHeartbeatWrap")) = 1))
        Dim processed = f.Host.Plugin.XapProcessedMesssagesCount()
        f.Device.Send(Msg("test.other.program", "test.class", "", "test.section", "k=v"))
        Assert.True(Until(Function() f.Host.Plugin.XapProcessedMesssagesCount() > processed))
        Using db As New SqliteConnection("Data Source=" & Path.Combine(Folder, "Data", "draviNor.db"))
            db.Open()
            Using cmd As New SqliteCommand("SELECT name FROM sqlite_master WHERE type='table'", db)
                Dim tables As New List(Of String)
                Using r = cmd.ExecuteReader()
                    While r.Read()
                        tables.Add(r.GetString(0))
                    End While
                End Using
                Assert.Contains("xAPBSC", tables)
                Assert.Contains("xAP_OTHER", tables)
                Assert.Contains("xAPBSC_SEND", tables)
            End Using
        End Using
        Assert.Contains(f.Host.hs.Devices, Function(d) d.dc = "99" AndAlso AscW(d.hc) >= 91)
        Using web As New Net.WebClient
            Assert.Contains("href=""/xAP""", web.DownloadString("http://127.0.0.1:8089/"))
        End Using
    End Sub
End Class
