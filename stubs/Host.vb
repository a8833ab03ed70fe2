' Stand-in for HomeSeer 2, the host program: it uses its own folder as HomeSeer's folder, starts
' the xAP hub stand-in, loads and starts the plug-in, serves the registered links on
' http://127.0.0.1:svrport/ and carries out the typed commands as HomeSeer's own screens would.
Imports HSPI_DRAVINOR

Public Class Host
    Public ReadOnly AppPath As String = Path.GetDirectoryName(GetType(Host).Assembly.Location)
    Public hs As HomeSeerApp
    Public Callback As HomeSeerCallback
    Public Plugin As HSPI
    Public Iface As StandInInterface
    Public Hub As XapHub
    Public SpeechProxy As Object
    Public ReadOnly Links As New List(Of Object)
    Public X10Interface As Boolean
    ''' <summary>What hs.shutdown does: Quit, then the end of the process.</summary>
    Public OnShutdown As Action = Sub()
                                      Quit()
                                      Environment.Exit(0)
                                  End Sub
    ''' <summary>Where the stand-in prints: its console.</summary>
    Public Output As TextWriter = Console.Out
    Private web As HttpListener

    ' HomeSeer's X10 command numbers, in order.
    Private Shared ReadOnly CommandNames As String() = {"all_units_off", "all_lights_on", "on", "off", "dim", "bright", "all_lights_off",
        "extended", "hail_request", "hail_ack", "preset_dim_1", "preset_dim_2", "data_xfer", "status_on", "status_off",
        "status_request", "dim_to_off", "fail", "any", "io"}

    Public Sub Print(text As String)
        SyncLock Output
            Output.WriteLine(text)
        End SyncLock
    End Sub

    Public Sub Start(args As String())
        Directory.CreateDirectory(Path.Combine(AppPath, "Config"))
        Directory.CreateDirectory(Path.Combine(AppPath, "Data"))
        Hub = New XapHub
        hs = New HomeSeerApp(Me)
        hs.LoadEvents()
        Callback = New HomeSeerCallback(Me)
        Iface = New StandInInterface(Me)
        Plugin = New HSPI
        Plugin.AccessLevel()
        Plugin.RegisterCallback(Callback)
        X10Interface = Array.IndexOf(args, "x10") >= 0
        If X10Interface Then Plugin.InitX10(0)
        If Array.IndexOf(args, "ir") >= 0 Then Plugin.InitIR(0)
        Plugin.InitIO(0)
        StartWeb()
    End Sub

    Public Function FindPlugin(name As String) As Object
        If String.Equals(name, "draviNor", StringComparison.OrdinalIgnoreCase) Then Return Plugin
        If String.Equals(name, StandInInterface.PluginName, StringComparison.OrdinalIgnoreCase) Then Return Iface
        Return Nothing
    End Function

    ''' <summary>The X10 interface: the plug-in when started with x10, else the interface stand-in.</summary>
    Private ReadOnly Property X10 As Object
        Get
            Return If(X10Interface, CObj(Plugin), Iface)
        End Get
    End Property

    Public Function CommandNumber(command As String) As Short
        If IsNumeric(command) Then Return CShort(command)
        Return CShort(Array.IndexOf(CommandNames, LCase(Replace(command, " ", "_"))))
    End Function

    ''' <summary>Sets a device's status and value for an X10 command, as HomeSeer does.</summary>
    Public Sub UpdateDevice(code As String, command As Short, level As Integer)
        Select Case command
            Case 2, 3
                hs.SetDeviceStatus(code, command)
            Case 4, 5
                hs.SetDeviceStatus(code, 4)
                hs.SetDeviceValue(code, level)
        End Select
    End Sub

    ''' <summary>Passes a command to the interface that owns the device: the X10 interface's exec, or a plug-in's SetIO.</summary>
    Public Sub SendToInterface(code As String, command As Short, level As Short, data As Short)
        Dim dv = hs.Device(code)
        Dim owner As String = If(dv Is Nothing, "", dv.interface)
        Dim hc As String = Left(code, 1), dc As String = Mid(code, 2)
        If owner = "" Then
            X10.exec(dv, hc, dc, command, level, data, 0)
        Else
            Dim target As Object = FindPlugin(owner)
            If target IsNot Nothing Then target.SetIO(dv, hc, dc, command, level, data, 0)
        End If
    End Sub

    ''' <summary>Carries out one typed command; False once it was quit.</summary>
    Public Function Command(line As String) As Boolean
        Dim words As String() = Split(Trim(line), " ", 2)
        Dim rest As String = If(words.Length > 1, words(1), "")
        Dim parts As String() = Split(rest, " ")
        Select Case LCase(words(0))
            Case "set"
                Dim code As String = parts(0)
                Dim dv = hs.Device(code)
                If dv Is Nothing Then Print("No device " & code) : Return True
                Select Case LCase(parts(1))
                    Case "on" : hs.SetDeviceStatus(code, 2) : SetIO(dv, 2, 0)
                    Case "off" : hs.SetDeviceStatus(code, 3) : SetIO(dv, 3, 0)
                    Case Else : hs.SetDeviceValue(code, CInt(Val(parts(1)))) : SetIO(dv, 19, CShort(Val(parts(1))))
                End Select
            Case "x10"
                X10.exec(hs.Device(parts(0)), Left(parts(0), 1), Mid(parts(0), 2), CommandNumber(parts(1)),
                         CShort(If(parts.Length > 2, Val(parts(2)), 0)), CShort(0), CShort(0))
            Case "ir"
                If parts.Length > 1 Then Plugin.SetZone(CInt(parts(1)))
                Plugin.PlayIR(CInt(parts(0)))
            Case "button"
                Plugin.ButtonPress(rest)
            Case "speak"
                If SpeechProxy IsNot Nothing Then SpeechProxy.SpeakIn(0, rest, False, "") Else hs.Speak(rest)
            Case "run"
                hs.TriggerEvent(rest)
            Case "call"
                ' A script line hs.Plugin("draviNor").<member>(arguments): "|" is Chr(2), "~" Chr(1), "^" Chr(0).
                Dim member = GetType(HSPI).GetMethod(parts(0), Reflection.BindingFlags.IgnoreCase Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.Instance)
                Dim params = If(member Is Nothing, {}, member.GetParameters())
                Dim args As Object() = Split(Replace(Replace(Replace(Mid(rest, Len(parts(0)) + 2), "|", Chr(2)), "~", Chr(1)), "^", Chr(0)), ",").Take(params.Length).Cast(Of Object).ToArray()
                For i = 0 To args.Length - 1
                    If params(i).ParameterType.GetElementType() Is GetType(Collection) Then
                        ' the event editor's controls, as many as the argument says
                        Dim controls As New Collection
                        For n = 1 To CInt(args(i))
                            controls.Add(New EventControl)
                        Next
                        args(i) = controls
                    End If
                Next
                Dim result As Object = Nothing
                Try
                    result = CallByName(Plugin, parts(0), If(member Is Nothing, CallType.Get, CallType.Method), args)
                Catch ex As Exception
                    ' HomeSeer logs a failing script line and goes on
                    Print("call " & parts(0) & ": " & If(ex.InnerException, ex).Message)
                End Try
                If result IsNot Nothing Then Print(CStr(result))
                For Each c As EventControl In args.OfType(Of Collection).SelectMany(Function(controls) controls.Cast(Of EventControl))
                    Print("Top=" & c.Top & " Left=" & c.Left & " Width=" & c.Width)
                Next
            Case "quit"
                Quit()
                Return False
            Case ""
            Case Else
                Print("Commands: set <code> <on|off|number>, x10 <code> <command> [level], ir <location> [zone], button <name>, speak <text>, run <event>, call <member> [arguments], quit")
        End Select
        Return True
    End Function

    Private Sub SetIO(dv As DeviceClass, command As Short, level As Short)
        Dim target As Object = FindPlugin(dv.interface)
        If target IsNot Nothing Then target.SetIO(dv, dv.hc, dv.dc, command, level, CShort(0), CShort(0))
    End Sub

    Public Sub Quit()
        Plugin.ShutdownIO()
        If web IsNot Nothing Then web.Close()
        Hub.Close()
    End Sub

#Region "Web server"
    Private Sub StartWeb()
        ' This stub listens only on the loopback address and serves only the registered links'
        ' pages, plus a list of those links; HomeSeer's web server also serves HomeSeer's own
        ' pages.
        Dim port As String = Replace(hs.GetIniSetting("Settings", "svrport", "80", ""), """", "")
        web = New HttpListener
        web.Prefixes.Add("http://127.0.0.1:" & port & "/")
        web.Start()
        Dim t As New Thread(AddressOf Serve)
        t.IsBackground = True
        t.Start()
    End Sub

    Private Sub Serve()
        Do
            Dim ctx As HttpListenerContext
            Try
                ctx = web.GetContext()
            Catch
                Return
            End Try
            Try
                Dim page As String = Answer(ctx.Request)
                Dim bytes As Byte() = Text.Encoding.UTF8.GetBytes(If(page, ""))
                ctx.Response.ContentType = "text/html; charset=utf-8"
                ctx.Response.OutputStream.Write(bytes, 0, bytes.Length)
            Catch ex As Exception
                Print("Web: " & ex.Message)
            End Try
            ctx.Response.Close()
        Loop
    End Sub

    Private Function Answer(request As HttpListenerRequest) As String
        Dim name As String = Split(Mid(request.RawUrl, 2), "?")(0)
        name = Uri.UnescapeDataString(name)
        Dim found As Object = Nothing
        Dim list As New Text.StringBuilder("<html><body><h1>HomeSeer</h1><ul>")
        SyncLock Links
            For Each o As Object In Links
                If String.Equals(CStr(o.link), name, StringComparison.OrdinalIgnoreCase) Then found = o
                list.Append("<li><a href=""/" & Uri.EscapeDataString(CStr(o.link)) & """>" & WebUtility.HtmlEncode(CStr(o.linktext)) & "</a></li>")
            Next
        End SyncLock
        If found Is Nothing Then Return list.Append("</ul></body></html>").ToString()
        If request.HttpMethod = "POST" Then
            Using reader As New StreamReader(request.InputStream)
                Return found.PagePut(reader.ReadToEnd())
            End Using
        End If
        Return found.GenPage(name)
    End Function
#End Region
End Class
