' Stand-in for an xAP hub on 127.0.0.1:3639: it remembers the port= of every heartbeat it gets and
' relays every datagram it gets to each remembered port on 127.0.0.1.
Imports System.Net.Sockets
Imports System.Text.RegularExpressions

Public Class XapHub
    Public Const HubPort As Integer = 3639
    Private ReadOnly socket As UdpClient
    Private ReadOnly ports As New List(Of Integer)

    Public Sub New()
        socket = New UdpClient(New IPEndPoint(IPAddress.Loopback, HubPort))
        Dim t As New Thread(AddressOf Relay)
        t.IsBackground = True
        t.Start()
    End Sub

    Private Sub Relay()
        Dim from As New IPEndPoint(IPAddress.Any, 0)
        Do
            Dim data As Byte()
            Try
                data = socket.Receive(from)
            Catch ex As SocketException
                Continue Do ' a relay to a closed port is reported back on Linux
            Catch
                Return
            End Try
            Dim text As String = System.Text.Encoding.ASCII.GetString(data)
            Dim m = Regex.Match(text, "^port=(\d+)", RegexOptions.Multiline)
            If text.StartsWith("xap-hbeat", StringComparison.OrdinalIgnoreCase) AndAlso m.Success Then
                SyncLock ports
                    If Not ports.Contains(CInt(m.Groups(1).Value)) Then ports.Add(CInt(m.Groups(1).Value))
                End SyncLock
            End If
            SyncLock ports
                For Each p In ports
                    Try
                        socket.Send(data, data.Length, New IPEndPoint(IPAddress.Loopback, p))
                    Catch ex As SocketException
                    Catch
                        Return
                    End Try
                Next
            End SyncLock
        Loop
    End Sub

    Public Sub Close()
        socket.Close()
    End Sub
End Class
