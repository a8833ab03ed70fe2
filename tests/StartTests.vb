' Start and shutdown, through the HomeSeer 2 stand-in as the program itself joins them.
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
    Public Sub Start_opens_xap_makes_the_database_and_registers_the_link()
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
        ' A character code of 91 or more lies past "Z", so this device uses a house code outside
        ' A–Z with device code 99.
        Assert.Contains(f.Host.hs.Devices, Function(d) d.dc = "99" AndAlso AscW(d.hc) >= 91)
        Using web As New Net.WebClient
            Assert.Contains("href=""/xAP""", web.DownloadString("http://127.0.0.1:8089/"))
        End Using
    End Sub
End Class

<Collection("1 The stand-in's own process")>
Public Class Shutdown
    ''' <summary>
    ''' Count runs any SQL and returns its first value as a Long. For the DELETE the result is not
    ''' used.
    ''' </summary>
    Private Shared Function Count(db As String, sql As String) As Long
        Using c As New SqliteConnection("Data Source=" & db)
            c.Open()
            Using cmd As New SqliteCommand(sql, c)
                Return CLng(cmd.ExecuteScalar())
            End Using
        End Using
    End Function

    <Fact>
    Public Sub Quit_saves_the_discovered_devices_and_ends()
        Dim db = Path.Combine(Folder, "Data", "draviNor.db")
        ' Deleting the database lets the counts start from an empty table.
        File.Delete(db)
        File.WriteAllLines(Path.Combine(Folder, "Config", "draviNorSettings.ini"), {"[General]", "BSCRx=1"})
        Dim start As New ProcessStartInfo("mono", "HomeSeer2.exe") With {.WorkingDirectory = Folder, .UseShellExecute = False,
            .RedirectStandardInput = True, .RedirectStandardOutput = True}
        ' MONO_IOMAP=all lets Mono ignore letter case in file paths.
        start.EnvironmentVariables("MONO_IOMAP") = "all"
        Using p = Process.Start(start), sensor As New XapDevice("test.shutdown.pc")
            Dim printed As New Text.StringBuilder
            AddHandler p.OutputDataReceived, Sub(s, e)
                                                 SyncLock printed
                                                     printed.AppendLine(e.Data)
                                                 End SyncLock
                                             End Sub
            p.BeginOutputReadLine()
            Assert.True(Until(Function() printed.ToString().Contains("Using xAP port"), 20))
            sensor.Send(Msg("test.shutdown.sensor:hall.lamp.switch", "xapbsc.info", "", "output.state", "state=on"))
            ' The sensor's row is written as soon as it is discovered. Deleting it leaves a row
            ' after quit only if shutdown writes the discovered devices again.
            Assert.True(Until(Function() Count(db, "SELECT COUNT(*) FROM xAPBSC") = 1))
            Count(db, "DELETE FROM xAPBSC")
            p.StandardInput.WriteLine("quit")
            ' The process must end on its own within 20 s after "quit".
            Assert.True(p.WaitForExit(20000))
            Assert.Equal(1L, Count(db, "SELECT COUNT(*) FROM xAPBSC WHERE Source LIKE 'test.shutdown.sensor%'"))
        End Using
    End Sub
End Class
