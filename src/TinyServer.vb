Imports System.Net
Imports System.Net.Sockets
Imports System.Text

''' <summary>
''' Sends each text message as one UDP datagram to Client, opening and closing a new UdpClient per
''' send, so no socket is held between calls.
''' </summary>
Public Class TinyServer
    Implements IDisposable

    ''' <summary>
    ''' Track whether Dispose has been called.
    ''' </summary>
    Private disposed As Boolean = False

#Region "Dispose Logic"
    ''' <summary>
    ''' Dispose(bool disposing) executes in two distinct scenarios.
    ''' If disposing equals true, the method has been called directly
    ''' or indirectly by a user's code. Managed and unmanaged resources
    ''' can be disposed.
    ''' If disposing equals false, the method has been called by the 
    ''' runtime from inside the finalizer and you should not reference 
    ''' other objects. Only unmanaged resources can be disposed.
    ''' </summary>
    Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
        ' Check to see if Dispose has already been called.
        If Not Me.disposed Then
            ' If disposing equals true, dispose all managed
            ' and unmanaged resources.
            If disposing Then
                ' Dispose managed resources.
            End If

        End If
        ' Set on every call, so repeated Dispose calls are harmless; the class holds no socket or
        ' other resource to release.
        disposed = True
    End Sub
    ''' <summary>
    ''' Dispose of XAP class
    ''' </summary>
    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region


    ''' <summary>
    ''' Until set, Client resolves to IPAddress.Any and port 3639.
    ''' </summary>
    Private _ClientAddress As IPAddress = IPAddress.Any
    Private _ClientPort As Integer = 3639
    ''' <summary>
    ''' Zero means no explicit bind, so the system picks the source port when sending.
    ''' </summary>
    Private _LocalPort As Integer = 0

    ''' <summary>
    ''' Bind port
    ''' </summary>
    Public Property LocalPort() As Integer
        Get
            Return _LocalPort
        End Get
        Set(ByVal value As Integer)
            _LocalPort = value
        End Set
    End Property

    ''' <summary>
    ''' ClientAddress and Port
    ''' </summary>
    Public Property Client() As IPEndPoint
        Get
            ' A new IPEndPoint is built on each read, so changing the returned object does not
            ' change the stored address or port.
            Return New IPEndPoint(_ClientAddress, _ClientPort)
        End Get
        Set(ByVal value As IPEndPoint)
            ' Value must not be Nothing, or reading Address throws here.
            _ClientAddress = value.Address
            _ClientPort = value.Port
        End Set
    End Property

    ''' <summary>
    ''' ClientAddress
    ''' </summary>
    Public Property ClientAddress() As IPAddress
        Get
            Return _ClientAddress
        End Get
        Set(ByVal value As IPAddress)
            _ClientAddress = value
        End Set
    End Property

    ''' <summary>
    ''' ClientPort
    ''' </summary>
    Public Property ClientPort() As Integer
        Get
            Return _ClientPort
        End Get
        Set(ByVal value As Integer)
            _ClientPort = value
        End Set
    End Property

    ''' <summary>
    ''' Send a xAP Mesage over UDP
    ''' </summary>
    Public Sub SendMessage(ByVal message As String)
        Try
            Dim bData As Byte() = New Byte() {}
            ' ASCII encoding turns characters above 127 into '?'; a Nothing message throws here
            ' and the send is skipped.
            bData = Encoding.ASCII.GetBytes(message)
            SendUDPMessage(bData)
            bData = Nothing
        Catch ex As Exception
            ' Failures are only logged, and only when gDebugLog is on; the caller gets no signal.
            If gDebugLog = True Then xapGlobal.hsWritelogEx("draviNor Debug", "TinyUDP SendMessage ", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Send a UDP message to the client address and port
    ''' </summary>
    Private Function SendUDPMessage(ByVal _data As Byte()) As Integer
        Dim udpClient As UdpClient = Nothing
        Dim i As Integer
        Try
            udpClient = New UdpClient

            i = 0
            ' Send a xAP broadcast message
            With udpClient.Client
                ' Broadcast must be enabled or sending to a broadcast address is refused by the
                ' socket.
                .SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.Broadcast, 1)
                .SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, True)
            End With

            Dim remoteEP As IPEndPoint = Client

            ' Bind must follow the socket options, since ReuseAddress only affects a later bind,
            ' and must precede Send, which would otherwise bind an ephemeral port.
            If _LocalPort <> 0 Then udpClient.Client.Bind(New IPEndPoint(IPAddress.Any, _LocalPort)) ' Bind to a specific port

            ' Create a new xAP datagram
            i = udpClient.Send(_data, _data.Length, remoteEP)
        Catch ex As Exception
            If gDebugLog = True Then xapGlobal.hsWritelogEx("draviNor Debug", "TinyUDP SendUDPMessage ", ex.Message)
        Finally
            ' Runs even when Bind or Send throws, so the socket is always released.
            If Not udpClient Is Nothing Then udpClient.Close()
        End Try
        ' Bytes sent, or 0 when any step failed.
        Return i
    End Function

End Class
