' Test helpers: the HomeSeer 2 stand-in started in this process with the plug-in, an xAP device
' on the hub stand-in that sends messages and keeps what the hub relays, and waits.
Imports System.Net
Imports System.Net.Sockets
Imports HomeSeer2
Imports Xunit.Abstractions
Imports Xunit.Sdk

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>
<Assembly: TestCollectionOrderer("draviNor.Tests.ByName", "draviNor.Tests")>

''' <summary>Runs the test collections in the order of their names.</summary>
Public Class ByName
    Implements ITestCollectionOrderer
    Public Function OrderTestCollections(collections As IEnumerable(Of ITestCollection)) As IEnumerable(Of ITestCollection) Implements ITestCollectionOrderer.OrderTestCollections
        Return collections.OrderBy(Function(c) c.DisplayName)
    End Function
End Class

Public Module Wait
    Public ReadOnly Folder As String = Path.GetDirectoryName(GetType(Host).Assembly.Location)

    Public Function Until(condition As Func(Of Boolean), Optional seconds As Double = 5) As Boolean
        Dim stopAt = Now.AddSeconds(seconds)
        Do
            If condition() Then Return True
            If Now > stopAt Then Return False
            Thread.Sleep(50)
        Loop
    End Function

    ''' <summary>A module variable of the plug-in, such as gXap.</summary>
    Public Function PluginGlobal(name As String) As Object
        For Each t In GetType(HSPI_DRAVINOR.HSPI).Assembly.GetTypes()
            Dim f = t.GetField(name, Reflection.BindingFlags.Static Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.NonPublic)
            If f IsNot Nothing Then Return f.GetValue(Nothing)
        Next
        Throw New ArgumentException(name)
    End Function

    Public Function Field(o As Object, name As String) As Object
        Return o.GetType().GetField(name, Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.NonPublic).GetValue(o)
    End Function

    ''' <summary>An xAP message: the header, then sections given as "name", "key=value", ..., "" between sections.</summary>
    Public Function Msg(source As String, cls As String, target As String, ParamArray body As String()) As String
        Dim sb As New Text.StringBuilder("xap-header" & vbLf & "{" & vbLf & "v=12" & vbLf & "hop=1" & vbLf & "uid=FF123400" & vbLf &
                                         "class=" & cls & vbLf & "source=" & source & vbLf)
        If target <> "" Then sb.Append("target=" & target & vbLf)
        sb.Append("}" & vbLf)
        Dim open As Boolean = False
        For Each line In body
            If line = "" Then
                If open Then sb.Append("}" & vbLf)
                open = False
            ElseIf Not open Then
                sb.Append(line & vbLf & "{" & vbLf)
                open = True
            Else
                sb.Append(line & vbLf)
            End If
        Next
        If open Then sb.Append("}" & vbLf)
        Return sb.ToString()
    End Function
End Module

''' <summary>A browser on the stand-in's web server: it posts a page's form as a browser would.</summary>
Public Class Browser
    Public Const Site As String = "http://127.0.0.1:8089/"
    Public Html As String

    Public Function Open(link As String) As String
        Using web As New Net.WebClient
            Html = web.DownloadString(Site & link)
        End Using
        Return Html
    End Function

    ''' <summary>Posts the form's fields in page order, with the changes given and the (top) button clicked; "" unticks a box.</summary>
    Public Function Submit(button As String, ParamArray changes As String()) As String
        Dim wanted As New Dictionary(Of String, String)
        For Each c In changes
            wanted(Split(c, "=", 2)(0)) = Split(c, "=", 2)(1)
        Next
        Dim fields As New List(Of String)
        Dim clicked As Boolean = False
        For Each m As Match In Regex.Matches(Html, "<(input|select)([^>]*)>(?:(?<=<select[^>]*>).*?<option selected='([^']*)')?", RegexOptions.IgnoreCase)
            Dim attrs = m.Groups(2).Value
            Dim name = Attr(attrs, "name"), type = LCase(Attr(attrs, "type")), value = Attr(attrs, "value")
            If m.Groups(1).Value = "select" Then value = m.Groups(3).Value
            If name = "" Then Continue For
            Dim include = type <> "submit" AndAlso (type <> "checkbox" OrElse attrs.Contains("checked"))
            If type = "submit" Then
                ' only the first button of that name, the one at the top, is clicked
                include = (name = button AndAlso Not clicked)
                clicked = clicked OrElse include
            End If
            If wanted.ContainsKey(name) Then
                include = wanted(name) <> "" OrElse type = "text"
                value = wanted(name)
                wanted.Remove(name)
            End If
            If include Then fields.Add(Uri.EscapeDataString(name) & "=" & Uri.EscapeDataString(value).Replace("%20", "+"))
        Next
        For Each extra In wanted
            fields.Add(extra.Key & "=" & Uri.EscapeDataString(extra.Value))
        Next
        Using web As New Net.WebClient
            web.Headers(Net.HttpRequestHeader.ContentType) = "application/x-www-form-urlencoded"
            Html = web.UploadString(Site & "xAP", String.Join("&", fields))
        End Using
        Return Html
    End Function

    Private Shared Function Attr(attrs As String, name As String) As String
        Dim m = Regex.Match(attrs, "\b" & name & "\s*=\s*'([^']*)'", RegexOptions.IgnoreCase)
        Return If(m.Success, Net.WebUtility.HtmlDecode(m.Groups(1).Value), "")
    End Function

    ''' <summary>The row index of the listed entry whose source holds the text.</summary>
    Public Function Row(source As String) As String
        Dim m = Regex.Match(Html, "name='Accept(\d+)'[^<]*</td><td[^>]*>[^<]*" & Regex.Escape(source))
        Return If(m.Success, m.Groups(1).Value, Nothing)
    End Function
End Class

''' <summary>Keeps every line printed to the console.</summary>
Public Class Capture
    Inherits TextWriter
    Private ReadOnly lines As New List(Of String)
    Private current As New Text.StringBuilder

    Public Overrides ReadOnly Property Encoding As Text.Encoding = Text.Encoding.UTF8

    Public Overrides Sub Write(value As Char)
        SyncLock lines
            If value = vbLf Then
                lines.Add(current.ToString().TrimEnd(vbCr))
                current.Clear()
            Else
                current.Append(value)
            End If
        End SyncLock
    End Sub

    Public Function Has(text As String) As Boolean
        SyncLock lines
            Return lines.Any(Function(l) l.Contains(text))
        End SyncLock
    End Function

    Public Function Count(text As String) As Integer
        SyncLock lines
            Return lines.Where(Function(l) l.Contains(text)).Count()
        End SyncLock
    End Function
End Class

''' <summary>An xAP device on the hub: its heartbeat makes the hub relay every datagram to it.</summary>
Public Class XapDevice
    Implements IDisposable
    Public ReadOnly Source As String
    Private ReadOnly socket As New UdpClient(New IPEndPoint(IPAddress.Loopback, 0))
    Private ReadOnly received As New List(Of String)

    Public Sub New(source As String)
        Me.Source = source
        Dim t As New Thread(AddressOf Listen) With {.IsBackground = True}
        t.Start()
        Announce()
    End Sub

    ''' <summary>Sends this device's heartbeat, which tells the hub its port.</summary>
    Public Sub Announce()
        Send("xap-hbeat" & vbLf & "{" & vbLf & "v=12" & vbLf & "hop=1" & vbLf & "uid=FF123400" & vbLf & "class=xap-hbeat.alive" & vbLf &
             "source=" & source & vbLf & "interval=60" & vbLf & "port=" & CType(socket.Client.LocalEndPoint, IPEndPoint).Port & vbLf & "}" & vbLf)
    End Sub

    Private Sub Listen()
        Dim from As New IPEndPoint(IPAddress.Any, 0)
        Do
            Try
                Dim text As String = System.Text.Encoding.ASCII.GetString(socket.Receive(from))
                SyncLock received
                    received.Add(text)
                End SyncLock
            Catch
                Return
            End Try
        Loop
    End Sub

    Public Sub Send(message As String)
        Dim data = System.Text.Encoding.ASCII.GetBytes(message)
        socket.Send(data, data.Length, New IPEndPoint(IPAddress.Loopback, 3639))
    End Sub

    ''' <summary>The first message relayed since Clear that holds every text given, or Nothing after a wait.</summary>
    Public Function WaitFor(ParamArray texts As String()) As String
        Dim found As String = Nothing
        Until(Function()
                  SyncLock received
                      found = received.FirstOrDefault(Function(m) texts.All(Function(t) m.IndexOf(t, StringComparison.OrdinalIgnoreCase) >= 0))
                  End SyncLock
                  Return found IsNot Nothing
              End Function)
        Return found
    End Function

    Public Sub Clear()
        SyncLock received
            received.Clear()
        End SyncLock
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        socket.Close()
    End Sub
End Class

''' <summary>The HomeSeer 2 stand-in with the plug-in started as its I/O, X10 and IR interface.</summary>
Public Class PluginFixture
    Implements IDisposable
    Public ReadOnly Host As New Host
    Public ReadOnly Output As New Capture
    Public ReadOnly Device As XapDevice
    Public ShutdownCalls As Integer

    Public Sub New()
        Dim config = Path.Combine(Folder, "Config")
        File.Delete(Path.Combine(Folder, "Data", "draviNor.db"))
        File.Delete(Path.Combine(config, "draviNorDevices.ini"))
        File.WriteAllLines(Path.Combine(config, "draviNorSettings.ini"), {"[General]",
            "BSCRx=1", "BSCTx=1", "SetIORx=1", "SetIOTx=1", "X10Transmit=1", "X10Receive=1", "X10ReceiveRequest=1",
            "X10TargetAddress=test.x10.target", "X10Passthrough=StandInInterface", "X10PassthroughHC=B",
            "IRInterface=1", "IRTargetAddress=test.ir.target", "IRPassthrough=StandInInterface", "ToWritelog=1", "VR=1", "Speak=1", "SpeakHS=1",
            "Callback2=1", "Callback6=1", "Callback9=1", "EnableStatus=1",
            "HSLink0=http://127.0.0.1:9/other", "HSLinkName0=Other page"})
        File.WriteAllLines(Path.Combine(config, "settings.ini"), {"[Settings]", "svrport=8089", "GIGNORETIMEOUTSECS=60"})
        File.WriteAllLines(Path.Combine(config, "hsevents.ini"), {
            "[Kitchen switch on]", "pi_trig_name=Xap Message",
            "pi_trigger=draviNor|Xap Message||test.kitchen.switch||xapbsc.event|output.state|state|on",
            "[Quiet source]", "pi_trig_name=Xap Event Trigger", "pi_trigger=draviNor|Xap Event Trigger|1|test.quiet.source",
            "[Send message]", "pi_action=draviNor|Xap Message|test.class|test.action.target|test.section|alpha|1|beta|2||||||||||||||||||"})
        Dim labels(80) As String
        labels(0) = "TV"
        labels(32 + 12) = "Power"
        File.WriteAllLines(Path.Combine(config, "irlbl.cfg"), labels)
        Host.Output = Output
        Host.OnShutdown = Sub() Interlocked.Increment(ShutdownCalls)
        Host.Start({"x10", "ir"})
        Device = New XapDevice("test.harness.pc")
        Until(Function() Output.Has("Using xAP port"))
    End Sub

    ''' <summary>Sends an xAP message with no target from the source given.</summary>
    Public Sub Send(source As String, cls As String, ParamArray body As String())
        Device.Send(Msg(source, cls, "", body))
    End Sub

    ''' <summary>Accepts a listed entry on the setup page as a user would; returns its new HomeSeer device.</summary>
    Public Function Accept(source As String) As DeviceClass
        Dim page As New Browser
        page.Open("xAP")
        page.Submit("UpdateButton", "ShowOtherSourced=1", "ShowRaw=1", "ShowHomeseerSourced=1")
        Assert.True(Until(Function() page.Open("xAP").Contains(source)), source & " is not listed")
        Dim before = Host.hs.Devices.ToList()
        page.Submit("UpdateButton", "Accept" & page.Row(source) & "=1")
        Return Host.hs.Devices.Except(before).Single()
    End Function

    ''' <summary>One 60 s heartbeat tick of the plug-in, run now.</summary>
    Public Sub Tick()
        Dim xap = PluginGlobal("gXap")
        xap.GetType().GetField("dHeartbeatTime", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).SetValue(xap, Now.AddSeconds(-31))
        xap.GetType().GetMethod("HeartBeatTimer_Elapsed", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(xap, {Nothing, Nothing})
    End Sub

    ''' <summary>Quits as the host does; the plug-in's waiting receive thread is then made a background one, so the run can end.</summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Device.Dispose()
        Host.Quit()
        Thread.Sleep(500)
        Dim receiver = Field(Field(PluginGlobal("gXap"), "_UDP_Receive"), "_ThreadReceive")
        CType(receiver, Thread).IsBackground = True
    End Sub
End Class

<CollectionDefinition("2 Plug-in in the HomeSeer 2 stand-in")>
Public Class PluginCollection
    Implements ICollectionFixture(Of PluginFixture)
End Class
