' Sends and receives xAP messages over UDP for the host application and keeps a heartbeat running.
' Callers set the UID, source, class and addresses, then call Init to open the sender and
' receiver, then StartHeartbeat. SendXap builds and sends messages, and BSCTimer drains the shared
' gBSCCollection queue through SendXap, one message per tick. Each received datagram raises
' UDP_AfterReceive, which counts it and hands it to ProcessMessage and to any registered callback
' object; HeartbeatReceived marks that a heartbeat came back. The heartbeat timer checks that mark
' every minute and can restart the process, while OffTimer and VRCommandTimer handle timed
' device-off and voice-command waits.
Option Strict Off
Option Explicit On

Imports System.Threading
Imports System.Timers

Class xAP3

    ''' <summary>
    ''' Both counters rise together, once for each received datagram, and are read through
    ''' ReceiveMessagesCount and ProcessedMessagesCount.
    ''' </summary>
    Private iReceiveMessagesCount As Long
    Private iProcessedMessagesCount As Long

    ''' <summary>
    ''' Late-bound object set by RegisterNewMessageCallback; each received message is passed to its
    ''' XapMessageReceived method, so any object registered here needs that method.
    ''' </summary>
    Private oReceiveCallback As System.Object

    Private sHost As String
    Private sBroadcastAddress As String
    Private sInterfaceAddress As String

    ''' <summary>
    ''' Heartbeat text is kept in two parts: sHBeat1 is rebuilt whenever XapUID or XapSource is set,
    ''' and sHBeat2 is built in Init, so both setters and Init must run before a heartbeat is sent.
    ''' </summary>
    Private sHBeat1 As String
    Private sHBeat2 As String

    Private iUDPPort As Int32

    'For finding my default gateway
    Private sIP As String

    'Heartbeat detection
    'There is potential for IP changes invalidating the BC/IF Addresses selected in prior runs
    'Sending out the Heartbeat message on all active interfaces solves this
    'And then we also build an xAP3-compliant heartbeat detector
    'We check for Heartbeat on all active interfaces START and STOP happen at the default gateway 

    Private iHB As Short
    Private Const HEARTBEAT_INIT As Short = 0
    Private Const HEARTBEAT_RECEIVED As Short = 1
    Private Const HEARTBEAT_FAILED As Short = 2

    ''' <summary>
    ''' Starting at HEARTBEAT_FAILED means the restart branch cannot run until at least one
    ''' heartbeat has been received and a check has moved this to HEARTBEAT_INIT.
    ''' </summary>
    Private iHeartbeatWrap As Short = HEARTBEAT_FAILED
    ''' <summary>
    ''' Becomes 1 after a check that found no heartbeat since the previous check; a second such
    ''' check in a row is what reaches the failure handling.
    ''' </summary>
    Private iHeartbeatModulo As Short = 0

    'xAP Defines---------------------
    Private sXapUID As String
    Private sXapClass As String
    Private sXapSource As String

    Public WithEvents xAPResponseTimer As System.Timers.Timer

    Public WithEvents BSCTimer As System.Timers.Timer
    Private WithEvents ReceiveMessageTimer As System.Timers.Timer
    Private WithEvents HeartbeatTimer As System.Timers.Timer

    Private WithEvents UDP_Receive As TinyClient
    Private WithEvents UDP_Send As TinyServer
    Private WithEvents OffTimer As New System.Timers.Timer
    Private WithEvents VRCommandTimer As New System.Timers.Timer
    Private dHeartbeatTime As Date

    Public Sub New()
        MyBase.New()

        Try

            ' Set to 5 here and to 1 by each SendHeartbeat.
            gHeartbeatCount = 5

            oReceiveCallback = Nothing

            BSCTimer = New System.Timers.Timer
            BSCTimer.Stop()
            iReceiveMessagesCount = 0
            iProcessedMessagesCount = 0

            ' One-shot 2 ms timer, created disabled.
            ReceiveMessageTimer = New System.Timers.Timer
            With ReceiveMessageTimer
                .AutoReset = False
                .Interval = 2 'milliseconds
                .Enabled = False
            End With

            AddHandler ReceiveMessageTimer.Elapsed, AddressOf ReceiveMessageTimer_Elapsed

            xAPResponseTimer = New System.Timers.Timer

        Catch ex As Exception
            hsWritelogEx("draviNor", "xAP3 New", ex.Message)
        End Try


    End Sub

    Public Sub ShutdownXAP()
        Try

            UDP_Receive?.Dispose()
            UDP_Send?.Dispose()
            gXAPLoaded = False

            ' Disposing stops each timer, so no handler fires after the shutdown.
            BSCTimer?.Dispose()
            BSCTimer = Nothing

            ReceiveMessageTimer?.Dispose()
            ReceiveMessageTimer = Nothing

            xAPResponseTimer?.Dispose()
            xAPResponseTimer = Nothing
            HeartbeatTimer?.Dispose()
            HeartbeatTimer = Nothing
            UDP_Send = Nothing
            UDP_Receive = Nothing

        Catch
        End Try

    End Sub

    ''' <summary>
    ''' Resolves the interface and destination addresses, aims the sender at sHost on UDP port 3639,
    ''' starts the receiver on the loopback address and returns the receiver's port. The initial
    ''' False converts to 0 under Option Strict Off, so a failure before the port is known returns 0
    ''' and clears gXAPLoaded.
    ''' </summary>
    Function Init() As Int32

        Init = False
        Try

            gXAPLoaded = True

            If LCase(sInterfaceAddress) = "default" Then
                sIP = gHostIP
            Else
                sIP = sInterfaceAddress
            End If

            If LCase(sBroadcastAddress) = "default" Then
                sHost = "255.255.255.255"
            Else
                sHost = sBroadcastAddress
            End If

            If gDebugLog Then xapGlobal.hsWritelog("draviNor Debug", "xAP Init IP=" & sIP & ", Destination=" & sHost)

            'These need to be reinitialised when a URL Restart is done at the end of a failed init
            UDP_Send = New TinyServer
            UDP_Send.Client = New System.Net.IPEndPoint(Net.IPAddress.Parse(sHost), 3639)

            UDP_Receive = New TinyClient
            With UDP_Receive
                ' Port 0 is passed in, so the port actually used is read back from ClientPort and
                ' then published in the heartbeat.
                .Start(New System.Net.IPEndPoint(System.Net.IPAddress.Loopback, 0))
                iUDPPort = .ClientPort
            End With

            Init = iUDPPort

            ' Example: port 50123 gives a line feed, "port=50123", a line feed, "}" and a line
            ' feed, which closes each heartbeat after its interval value.
            sHBeat2 = vbLf & "port=" & CStr(iUDPPort) & vbLf & "}" & vbLf

            If bTCPDebug Then
                hsCommon.TCPtsoWriteLine("xAP Init Port=" & CStr(iUDPPort))
            End If

        Catch ex As Exception
            gXAPLoaded = False
            xapGlobal.hsWritelogEx("draviNor", "xAP Init", ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Sends at most one queued message per tick and stops the timer once the queue is empty, so
    ''' whatever code queues messages must start it again.
    ''' </summary>
    Private Sub BSCTimer_Tick(ByVal Sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles BSCTimer.Elapsed
        'Reusing the BSC collection for all commands in the ASM style commands

        Try

            Dim oMessage As xapQueuedMessage
            If gBSCCollection.Count = 0 Then
                BSCTimer.Stop()
                Return
            End If
            ' Stopping and starting again restarts the count, so the next message goes out one
            ' full BSC_SEND_INTERVAL after this one is taken.
            BSCTimer.Stop()

            BSCTimer.Interval = BSC_SEND_INTERVAL
            BSCTimer.Start()

            oMessage = gBSCCollection.Dequeue

            With oMessage
                SendXap(.MsgTarget, .MsgClass, .MsgSection, .MsgData, .MsgSubAddress, .MsgUID)
            End With
            oMessage = Nothing

        Catch ex As Exception
            xapGlobal.hsWritelogEx("draviNor", "BSCTimer_Timer", ex.Message)
        End Try

    End Sub

    Public Sub HeartbeatReceived()
        'Mark the heartbeat
        iHeartbeatWrap = HEARTBEAT_RECEIVED

    End Sub

    ''' <summary>
    ''' Each tick checks whether a heartbeat came back since the last check, sends a new heartbeat,
    ''' raises receive-timeout triggers and then restarts the one-shot timer.
    ''' </summary>
    Private Sub HeartBeatTimer_Elapsed(ByVal Sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles HeartbeatTimer.Elapsed
        'Send a heartbeat message
        Try

            HeartbeatTimer.Stop()

            ' A tick less than 30 s after the previous check skips the checks and the send and
            ' only restarts the timer.
            If DateDiff("s", dHeartbeatTime, Now) >= 30 Then
                dHeartbeatTime = Now

                ' Example with the 60 s timer: a heartbeat received before tick 1 resets both
                ' markers; with none by tick 1 the modulo becomes 1; still none by tick 2 sets
                ' HEARTBEAT_FAILED. HEARTBEAT_FAILED stays set until a heartbeat is received, so
                ' the restart is tried once per run of missed checks.
                If iHeartbeatWrap = HEARTBEAT_RECEIVED Then
                    iHeartbeatModulo = 0
                    iHeartbeatWrap = HEARTBEAT_INIT
                Else
                    'No reply to Heartbeat for >1 minute - issue an alert maybe...and try a restart
                    If iHeartbeatModulo = 0 Then
                        iHeartbeatModulo = 1
                    Else
                        If iHeartbeatWrap <> HEARTBEAT_FAILED Then
                            iHeartbeatWrap = HEARTBEAT_FAILED
                            ' Launches RESTART.exe from the application folder with the current
                            ' process name as its argument, through mono on Linux, and then shuts
                            ' the host down.
                            If gRestartOnNoHeartbeat Then
                                xapGlobal.hsWritelog("draviNor", "Restarting HS due to no xAP Hearbeat wraparound in 2 minutes")

                                Dim sExe As String = Process.GetCurrentProcess.ProcessName

                                If gLinux Then
                                    Dim oPS As ProcessStartInfo = New ProcessStartInfo
                                    oPS.FileName = "mono"
                                    oPS.Arguments = My.Application.Info.DirectoryPath & slash & "RESTART.exe " & sExe
                                    Process.Start(oPS)
                                Else
                                    Dim oPS As ProcessStartInfo = New ProcessStartInfo
                                    oPS.FileName = My.Application.Info.DirectoryPath & "\RESTART.exe"
                                    oPS.Arguments = sExe
                                    Process.Start(oPS)
                                End If

                                hs.shutdown()
                            End If
                        End If
                    End If
                End If
                ' The timer interval in seconds is passed, 60 for the 60000 ms timer.
                SendHeartbeat(HeartbeatTimer.Interval / 1000)
                For Each oTrg As MessageTriggerEvent In oReceivedTimeoutCollection
                    If Not oTrg.EventRaised Then
                        ' Example: Timeout 5 with the last receipt at minute 0 fires on the first
                        ' check after minute 5, and EventRaised keeps the trigger from firing
                        ' again.
                        If DateAdd(DateInterval.Minute, CDbl(oTrg.Timeout), oTrg.LastReceivedDate) < Now Then
                            oTrg.EventRaised = True
                            'It takes up to a minute to reset after the last time we saw this event
                            gCallback.CheckTrigger(oTrg.TriggerEvent)
                        End If
                    End If
                Next
            End If
            HeartbeatTimer.Start()
        Catch ex As Exception
            xapGlobal.hsWritelogEx("draviNor", "HeartBeatTimer_Elapsed", ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Creates the one-shot 60 s timer only on the first call and reuses it on later calls; each
    ''' call resets the check baseline and sends a heartbeat at once rather than waiting a minute.
    ''' </summary>
    Sub StartHeartbeat()

        Try

            If HeartbeatTimer Is Nothing Then
                HeartbeatTimer = New System.Timers.Timer
                With HeartbeatTimer
                    .Enabled = False
                    .Interval = 60000
                    .AutoReset = False
                End With

                AddHandler HeartbeatTimer.Elapsed, AddressOf HeartBeatTimer_Elapsed
            End If

            dHeartbeatTime = Now
            HeartbeatTimer.Start()
            SendHeartbeat(60)

        Catch ex As Exception
            xapGlobal.hsWritelogEx("draviNor", "StartHeartbeat", ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Runs on the receiver's event, not on ReceiveMessageTimer; an exception here is only logged,
    ''' so later messages are still handled.
    ''' </summary>
    Private Sub UDP_AfterReceive(ByVal sender As Object, ByVal e As System.EventArgs) Handles UDP_Receive.AfterReceive

        Try

            Dim UDPMessage As String = UDP_Receive.Message
            iReceiveMessagesCount = iReceiveMessagesCount + 1

            iProcessedMessagesCount = iProcessedMessagesCount + 1

            'Just process in the UDP Thread rather than the module
            Dim Process As ProcessMessage = New ProcessMessage(UDPMessage)
            ' Late-bound call, allowed by Option Strict Off; it is skipped while no callback is
            ' registered.
            If oReceiveCallback IsNot Nothing Then oReceiveCallback.XapMessageReceived(UDPMessage)

            If bTCPDebug Then
                ' Logs at most the first 100 characters, with line feeds shown as " | ".
                hsCommon.TCPtsoWriteLine("Winsock1 DataArrival=" & Replace(Left((UDPMessage), 100), vbLf, " | ", , , vbBinaryCompare))
            End If

        Catch ex As Exception
            xapGlobal.hsWritelogEx("draviNor", "UDP_AfterReceive", ex.Message)
        End Try

    End Sub

    Private Sub ReceiveMessageTimer_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles ReceiveMessageTimer.Elapsed
    End Sub

    Public Sub RegisterNewMessageCallback(ByRef oForm As System.Object)
        oReceiveCallback = oForm
    End Sub

    Function ReceiveMessagesCount() As Long
        ReceiveMessagesCount = iReceiveMessagesCount
    End Function

    Function ProcessedMessagesCount() As Long
        ProcessedMessagesCount = iProcessedMessagesCount
    End Function

    Public Property XapClass() As String
        Get
            XapClass = sXapClass
        End Get
        Set(ByVal Value As String)
            sXapClass = Value
        End Set
    End Property

    Public Property BroadcastAddress() As String
        Get
            BroadcastAddress = sBroadcastAddress
        End Get
        Set(ByVal Value As String)
            sBroadcastAddress = Value
        End Set
    End Property

    Public Property InterfaceAddress() As String
        Get
            InterfaceAddress = sInterfaceAddress
        End Get
        Set(ByVal Value As String)
            sInterfaceAddress = Value
        End Set
    End Property

    Public Property XapSource() As String
        Get
            XapSource = sXapSource
        End Get
        Set(ByVal Value As String)
            sXapSource = Value
            ' The template is written with | as the separator and then turned into line feeds; it
            ' ends at "interval=" so SendHeartbeat can add the value.
            sHBeat1 = Replace("xap-hbeat|{|v=13|hop=1|uid=" & sXapUID & "|class=xap-hbeat.alive|source=" & sXapSource & "|interval=", "|", vbLf)
        End Set
    End Property

    Public Property XapUID() As String
        Get
            XapUID = sXapUID
        End Get
        Set(ByVal Value As String)
            sXapUID = Value
            ' Stores a fixed header start shared through xapGlobal; the UID itself is not part of
            ' it.
            xapGlobal.sHead1 = Replace("xap-header|{|v=13|hop=1|uid=", "|", vbLf)
            sHBeat1 = Replace("xap-hbeat|{|v=13|hop=1|uid=" & sXapUID & "|class=xap-hbeat.alive|source=" & sXapSource & "|interval=", "|", vbLf)
        End Set
    End Property

    Public Sub SendHeartbeat(ByVal LongInterval As Integer)
        'Must NOT send through the firewall

        Try

            ' Complete heartbeat: the prefix from the setters, the interval value 60, then the
            ' port part from Init.
            SendToSocket(sHBeat1 & "60" & sHBeat2)
            gHeartbeatCount = 1

        Catch ex As Exception
            xapGlobal.hsWritelogEx("draviNor", "SendHeartbeat", ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Sends through UDP_Send, so Init must have run first; a send failure is only logged.
    ''' </summary>
    Private Sub SendToSocket(ByVal sFormattedMessage As String)

        Try

            If bTCPDebug Then
                hsCommon.TCPtsoWriteLine("xAP2 SendToSocket Host=" & sHost)
            End If

            With UDP_Send
                .SendMessage(sFormattedMessage)
            End With


        Catch ex As Exception
            xapGlobal.hsWritelogEx("draviNor", "SendToSocket", ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Builds one message with a single named section and sends it. Returns "" on success or the
    ''' error text on failure, so callers must check the string rather than catch an exception.
    ''' </summary>
    Public Function SendXap(ByVal sTarget As String, ByVal sClass As String, ByVal sSection As String, ByVal sData As String, Optional ByVal sSubaddress As String = "", Optional ByVal sUID As String = "") As String

        SendXap = ""

        Try

            Dim r As Integer

            Dim dValue() As String
            Dim iPos As Integer
            Dim cXapOut As XapMessage
            Dim sMessage As String
            Dim sLength As String

            ' sData holds entries separated by NUL, each a key, Chr(1), then a value; for example
            ' "state" & Chr(1) & "on" & vbNullChar & "level" & Chr(1) & "50" adds state=on and
            ' level=50.
            dValue = Split(sData, vbNullChar)

            cXapOut = New XapMessage
            With cXapOut

                .MsgClass = sClass

                If sSubaddress <> "" Then
                    .msgSource = sXapSource & ":" & sSubaddress
                Else
                    .msgSource = sXapSource
                End If

                If sTarget <> "" Then
                    .MsgTarget = sTarget
                Else
                    .MsgTarget = ""
                End If

                If sUID <> "" Then
                    .MsgUID = sUID
                Else
                    .MsgUID = sXapUID
                End If

                .AddHeader()
                .AddSection(sSection)

                For r = 0 To UBound(dValue)

                    ' Splits at the first Chr(1) only, so a value may itself contain Chr(1); an
                    ' entry without one, such as the empty entry that empty sData gives, adds
                    ' nothing.
                    iPos = InStr(dValue(r), Chr(1))

                    If iPos > 0 Then
                        cXapOut.AddItem(sSection, Left(dValue(r), iPos - 1), Mid(dValue(r), iPos + 1))
                    End If
                Next

                If LCase(sClass) = "xapbsc.cmd" Then
                    .AddSection("Checksum")
                    ' "~~~~" holds the place of the length until the whole message text is known.
                    cXapOut.AddItem("Checksum", "Length", "~~~~")
                    'Second parameter is the CLASS, subaddress and target, everything up to where we add the checksum and length data
                    sMessage = cXapOut.ToXap

                    ' Example: a 187-character message gives "0187"; the placeholder and the
                    ' result are both four characters, so the stated length matches the final
                    ' text. Lengths over 9999 keep only their last four digits.
                    sLength = Right("0000" & CStr(Len(sMessage)), 4)
                    sMessage = Replace(sMessage, "~~~~", sLength)
                    SendToSocket(sMessage)
                Else
                    SendToSocket(.ToXap)
                End If

                If gDebugLog Then
                    xapGlobal.hsWritelog("draviNor Debug", "xAP Send " & sClass & " " & Replace(Replace(sData, vbNullChar, "|"), Chr(1), "~"))
                End If

            End With

            cXapOut = Nothing

            SendXap = ""

        Catch ex As Exception

            ' On Windows the error text is prefixed with the Erl() value.
            If gLinux Then
                SendXap = ex.Message
            Else
                SendXap = Erl() & " " & ex.Message
            End If

        End Try
    End Function

    ''' <summary>
    ''' Only enables the timer; expiry times are read from DeviceOffCollection when it ticks.
    ''' </summary>
    Public Sub EnableOffTimer()
        OffTimer.Enabled = True

    End Sub

    Public Sub StartVRTimer()
        With VRCommandTimer
            ' The setting is in seconds; System.Timers.Timer rejects an interval of zero or less,
            ' so gIgnoreTimeoutSecs must be positive.
            .Interval = XapAppModule.gIgnoreTimeoutSecs * 1000
            .Enabled = True
        End With
    End Sub

    ''' <summary>
    ''' Turns off each device whose due time in DeviceOffCollection has passed, removes its entry,
    ''' and keeps ticking only while entries remain. The lock keeps other code that uses SyncRoot
    ''' from changing the collection during the scan.
    ''' </summary>
    Private Sub OffTimer_Tick(ByVal eventSender As System.Object, ByVal eventArgs As System.Timers.ElapsedEventArgs) Handles OffTimer.Elapsed


        Try

            SyncLock DeviceOffCollection.SyncRoot
                If DeviceOffCollection.Count > 0 Then
                    Dim b As Boolean = True
                    Do While b
                        'All timed off devices that 'need' turning OFF if they are still on are not responding
                        'So find the earliest to respond, turn it off (if it is still ON) and continue on in the loop
                        'until the collection is empty
                        b = False
                        Dim eTemp As Collections.DictionaryEntry

                        ' Exit For follows each removal because a collection cannot be changed
                        ' while it is enumerated; the outer loop then starts a fresh scan and ends
                        ' after a scan finds nothing due.
                        For Each eTemp In DeviceOffCollection
                            If eTemp.Value < Now Then
                                b = True
                                hs.SetDeviceStatus(eTemp.Key, UOFF)
                                Try
                                    DeviceOffCollection.Remove(CStr(eTemp.Key))
                                Catch
                                End Try
                                Exit For
                            End If
                        Next
                    Loop
                End If

                ' Entries not yet due keep the timer running, so they are checked again on later
                ' ticks.
                OffTimer.Enabled = DeviceOffCollection.Count > 0

            End SyncLock

        Catch ex As Exception
            xapGlobal.hsWritelogEx("draviNor", "OffTimer_Timer", ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Fires once per StartVRTimer call: it ends the wait for a voice command and disables itself.
    ''' </summary>
    Private Sub VRCommandTimer_Tick(ByVal eventSender As System.Object, ByVal eventArgs As System.Timers.ElapsedEventArgs) Handles VRCommandTimer.Elapsed

        gVRWaitingForCommand = False
        VRCommandTimer.Enabled = False

    End Sub
End Class
