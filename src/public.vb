' Matches dotted message addresses with wildcards, assembles an HTTP request from one or more text
' chunks, works out the local time zone bias, and runs a UDP listener on a background thread. A
' request is built by calling ParsePage on the first chunk, AddPostData on each later body chunk,
' and FlushRequest once at the end. Key/value pairs split across chunks are held in tail fields
' between these calls. The UDP listener starts a new receive thread after each datagram and
' reports each one through the AfterReceive event.
Imports System.Text
Imports System.Threading
Imports System.Net
Imports System.Net.Sockets

Partial Public Class ProcessMessage

    ''' <summary>
    ''' Class and addresses of this message; CompareClass, CompareSource and CompareTarget test
    ''' caller values against them.
    ''' </summary>
    Private sClass As String
    Public sSource As String
    Private sTarget As String

    ''' <summary>
    ''' Compares two dotted addresses segment by segment, ignoring case. "*" matches any one segment
    ''' and "&gt;" matches everything from its position on. For example "a.b.c" against "a.*.c"
    ''' gives True, while "a.b" against "a.b.c" gives False. Either address being empty gives False.
    ''' </summary>
    Public Function CompareAddress(ByVal sItem1 As String, ByVal sItem2 As String) As Boolean

        Try
            If (sItem1 <> "") And (sItem2 <> "") Then
                Dim sItemArray1() As String
                Dim sItemArray2() As String
                Dim i As Short
                Dim j As Short
                Dim bSameLength As Boolean


                ' Everything from the first colon on is ignored, so "a.b:9" compares as "a.b".
                i = InStr(sItem1, ":")
                If i > 0 Then
                    sItemArray1 = LCase(Left(sItem1, i - 1)).Split(".")
                Else
                    sItemArray1 = LCase(sItem1).Split(".")
                End If
                i = InStr(sItem2, ":")
                If i > 0 Then
                    sItemArray2 = LCase(Left(sItem2, i - 1)).Split(".")
                Else
                    sItemArray2 = LCase(sItem2).Split(".")
                End If

                ' Only the common leading segments are compared. Without a ">" in them, the result
                ' is True only when both addresses have the same segment count.
                j = UBound(sItemArray1)

                ' j becomes the last index both arrays share. When the second address is longer,
                ' bSameLength keeps its default False.
                If UBound(sItemArray2) < j Then
                    j = UBound(sItemArray2)
                    bSameLength = False

                ElseIf UBound(sItemArray2) = j Then
                    bSameLength = True

                End If

                For i = 0 To j
                    ' ">" is checked before the mismatch test, so "a.>" against "a.b.c" is True at
                    ' i=1. For "x.>" against "a.b", the mismatch at i=0 returns False first.
                    If sItemArray1(i) = ">" Or sItemArray2(i) = ">" Then
                        CompareAddress = True
                        Exit Function
                    End If
                    If Not ((sItemArray1(i) = "*" Or sItemArray2(i) = "*") Or (sItemArray1(i) = sItemArray2(i))) Then
                        CompareAddress = False
                        Exit Function
                    End If
                Next
                CompareAddress = bSameLength


            Else
                CompareAddress = False

            End If

        Catch ex As Exception
            ' After logging, the function returns its default value, False.
            xapGlobal.hsWritelogFile("Message CompareAddress " & ex.Message, "")

        End Try

    End Function

    ''' <summary>
    ''' Compares the stored class with the argument, ignoring case.
    ''' </summary>
    Public Function CompareClass(ByVal sClass As String) As Boolean
        Return LCase(Me.sClass) = LCase(sClass)
    End Function

    ''' <summary>
    ''' The stored source is passed first, but CompareAddress treats both arguments alike, so the
    ''' order does not change the result.
    ''' </summary>
    Public Function CompareSource(ByVal sSource As String) As Boolean

        Return Me.CompareAddress(Me.sSource, sSource)

    End Function

    Public Function CompareTarget(ByVal sTarget As String) As Boolean

        Return Me.CompareAddress(Me.sTarget, sTarget)

    End Function

End Class

''' <summary>
''' Holds one HTTP request parsed from raw text: method, page, query, header variables, and query
''' and form pairs. The pairs are stored as KeyValuePair objects keyed by name.
''' </summary>
Public Class Request

    ''' <summary>
    ''' Decode finds a character's position in this string; that position minus one gives its hex
    ''' digit value, so "A" gives 10.
    ''' </summary>
    Const hexchars = "0123456789ABCDEF"

    Dim QueryStringCollection As Collection
    Dim FormCollection As Collection
    Dim VariablesCollection As Collection
    Dim sQuery As String
    Dim sPage As String
    Dim sPayload As String
    Dim sHeader As String
    Dim sMethod As String
    Dim sRemoteIP As String
    ''' <summary>
    ''' Last, possibly cut-off "key=value" segment of the body and of the query. These stay pending
    ''' until the next chunk or FlushRequest completes them.
    ''' </summary>
    Dim sPostOrphanTail As String
    Dim sQueryOrphanTail As String
    ''' <summary>
    ''' Running count of body characters seen, taken before line breaks are removed and before
    ''' decoding.
    ''' </summary>
    Dim iTotalContentLength As Long
    Dim bPostDataComplete As Boolean

    Public Sub New()
        Try
            QueryStringCollection = New Collection()
            FormCollection = New Collection()
            VariablesCollection = New Collection()
            sPostOrphanTail = ""
            sQueryOrphanTail = ""
            bPostDataComplete = True
            iTotalContentLength = 0
        Catch ex As Exception
            xapGlobal.hsWritelogEx("draviNor", "RequestNew", ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Me("Content-Length") goes through the default ServerVariables property. A missing header
    ''' reads as "", and Val gives 0, so the result is True. With a length of 120 and an
    ''' 80-character first body, the result is False until AddPostData adds 40 more.
    ''' </summary>
    Function PostDataComplete() As Boolean

        Return iTotalContentLength >= Val(Me("Content-Length"))

    End Function

    ''' <summary>
    ''' "http_user_agent" and "remote_addr" are mapped to the User-Agent header and to remoteip. Any
    ''' other name is looked up as a header name. A missing key throws inside the collection, is
    ''' logged, and gives "".
    ''' </summary>
    Default ReadOnly Property ServerVariables(ByVal sVar As String) As String
        Get

            Dim sRtn As String
            Dim s As String

            Try
                s = LCase(sVar)
                If s = "http_user_agent" Then
                    sRtn = VariablesCollection("User-Agent")
                ElseIf s = "remote_addr" Then
                    ' The caller's address, as set through remoteip.
                    sRtn = sRemoteIP
                Else
                    sRtn = VariablesCollection(sVar)
                End If
            Catch ex As Exception
                xapGlobal.hsWritelogEx("draviNor", "ServerVariables", ex.Message)
                sRtn = ""
            End Try

            Return sRtn
        End Get
    End Property
    Property remoteip As String
        Set(ByVal value As String)
            sRemoteIP = value
        End Set
        Get
            Return sRemoteIP
        End Get
    End Property

    ReadOnly Property page() As String
        Get
            Return sPage
        End Get
    End Property

    ReadOnly Property Payload() As String
        Get
            Return sPayload
        End Get
    End Property

    ReadOnly Property Header() As String
        Get
            Return sHeader
        End Get
    End Property


    ReadOnly Property Query() As String
        Get
            Return sQuery
        End Get
    End Property

    ReadOnly Property Method() As String
        Get
            Return sMethod
        End Get
    End Property

    ''' <summary>
    ''' Returns the stored pair's Value. A missing key is logged and gives "".
    ''' </summary>
    ReadOnly Property QueryString(ByVal sKey As String) As String
        Get

            Dim sVal As String

            Try
                sVal = QueryStringCollection(sKey).Value
                If bTCPDebug Then TCPtsoWriteline("Querystring " & sKey & "=" & sVal)
            Catch ex As Exception
                xapGlobal.hsWritelogEx("draviNor", "QueryString", ex.Message)
                sVal = ""
            End Try

            Return sVal
        End Get
    End Property
    Private Sub TCPtsoWriteline(ByVal s As String)
        TCPtso.Writeline(Now & "." & DateAndTime.Timer & " | " & s)
    End Sub

    ReadOnly Property QueryStringCol() As Collection
        Get
            Return QueryStringCollection
        End Get
    End Property

    ''' <summary>
    ''' Works like QueryString, but a missing key gives "" without logging.
    ''' </summary>
    ReadOnly Property Form(ByVal sKey As String) As String
        Get

            Dim sVal As String

            Try
                sVal = FormCollection(sKey).Value
            Catch ex As Exception
                sVal = ""
            End Try

            Return sVal
        End Get
    End Property

    ReadOnly Property FormCol() As Collection
        Get
            Return FormCollection
        End Get
    End Property

    ''' <summary>
    ''' Returns the text after the first blank line. For "A" &amp; vbCrLf &amp; vbCrLf &amp; "xy", i
    ''' is 2, so Mid starts at 6 and gives "xy". With no blank line it returns "".
    ''' </summary>
    Public Function GetContent(ByVal sData As String) As String

        Dim i As Integer

        i = InStr(sData, vbCrLf & vbCrLf)

        If i = 0 Then
            Return ""
        Else
            Return Mid(sData, i + 4)
        End If

    End Function


    ''' <summary>
    ''' Parses the first chunk. For "GET /p?a=1 HTTP/1.1", i is 4 and j is 12. The page text is
    ''' Mid(sData, 5, 6), which is "/p?a=1" without the trailing space. The page becomes "/p" and
    ''' the query becomes "?a=1".
    ''' </summary>
    Public Sub ParsePage(ByVal sData As String)

        Dim i, j As Long
        Dim o, k As Object
        Dim t As Integer
        Dim y As String

        Try
            i = InStr(sData, " ")
            If i = 0 Then
                Exit Sub
            End If

            sMethod = Left(sData, i - 1)

            'Get the page
            j = InStr(i, sData, "HTTP", CompareMethod.Text)
            If j = 0 Then
                Exit Sub
            End If

            ' The whole path is decoded before it is split at "?". As a result, sQuery and the
            ' query pairs come from decoded text.
            sPage = Decode(Mid(sData, i + 1, j - i - 2))

            i = InStr(sPage, "?")
            If i > 0 Then
                sQuery = Mid(sPage, i)
                If bTCPDebug Then TCPtsoWriteline("AddQuery ")
                ' Mid drops the leading "?". A single pair such as "a=1" is the last segment, so
                ' it becomes the tail and is only added by FlushRequest.
                sQueryOrphanTail = GetKeyValue(Mid(sQuery, 2), QueryStringCollection)
                sPage = Left(sPage, i - 1)
            Else
                sQuery = ""
            End If

            sPayload = ""
            y = ""
            ' The search starts at the protocol text, so the blank line ending the headers is
            ' found after the request line.
            i = InStr(j, sData, vbCrLf & vbCrLf, CompareMethod.Text)

            If i = 0 Then
                ' With no blank line the header runs to the end of the data and the chunk has no
                ' body.
                sHeader = Mid(sData, j)
            Else
                sHeader = Mid(sData, j, i - j)
                ' The body starts at i+4 and is Len-i-3 characters long.
                If Len(sData) - i - 3 > 0 Then
                    ' Method reports "POSTx" for a POST whose first chunk already carries body
                    ' text, and "POST" otherwise.
                    If sMethod = "POST" Then
                        sMethod = "POSTx"
                    End If

                    y = Mid(sData, i + 4, Len(sData) - i - 3)

                    ' Line breaks are removed and the body is decoded before it is split. A %26 or
                    ' %3D in the body therefore acts as a separator.
                    sPayload = Decode(Replace(y, vbCrLf, ""))

                    If bTCPDebug Then TCPtsoWriteline("AddPayload")

                    sPostOrphanTail = GetKeyValue(sPayload, FormCollection)

                End If
            End If

            ' sHeader begins with the protocol text, so element 0 is the rest of the request line
            ' and the loop starts at 1.
            o = Split(sHeader, vbCrLf)
            t = UBound(o)

            ' Enter each header variable into the servervariables collection.
            For i = 1 To t
                ' Only lines that split into exactly two parts on ": " are stored. A repeated
                ' header fails on Add and keeps its first value.
                k = Split(o(i), ": ")
                If UBound(k) = 1 Then
                    Try
                        VariablesCollection.Add(k(1), k(0))
                    Catch
                    End Try
                End If
            Next

            ' Only the raw body of this chunk counts here; later chunks are counted by
            ' AddPostData.
            iTotalContentLength += Len(y)

        Catch ex As Exception
            xapGlobal.hsWritelogEx("draviNor", "ParsePage i=" & i & ",j=" & j & ",len=" & Len(sData) & ", Data=" & sData, ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Call after the last chunk. Appending "&amp;" turns each pending tail into a complete
    ''' segment, so GetKeyValue adds it.
    ''' </summary>
    Public Sub FlushRequest()

        If sPostOrphanTail <> "" Then
            GetKeyValue(sPostOrphanTail & "&", FormCollection)
        End If

        If sQueryOrphanTail <> "" Then
            GetKeyValue((sQueryOrphanTail & "&"), QueryStringCollection)
        End If

    End Sub

    ''' <summary>
    ''' Adds every "key=value" segment except the last one and returns that last segment. It may be
    ''' cut off and is completed by the next chunk. "a=1&amp;b=2" adds a and returns "b=2". Text
    ''' after a second "=" is dropped, and a repeated key keeps its first value. A segment without
    ''' "=" is added with an empty value. Empty input returns "".
    ''' </summary>
    Private Function GetKeyValue(ByVal s As String, ByRef col As Collection) As String

        Dim o() As String
        Dim k() As String
        Dim i As Long
        Dim t As Integer
        Dim z As KeyValuePair

        Try
            If s <> "" Then
                o = Split(s, "&")
                t = UBound(o)
                ' The loop stops at t - 1, so the last segment is returned, not added.
                For i = 0 To t - 1
                    k = Split(o(i), "=")

                    z = New KeyValuePair
                    With z
                        .Key = k(0)
                        .Value = If(UBound(k) > 0, k(1), "")
                    End With

                    Try
                        ' The name is the collection key. Adding an existing key throws and is
                        ' ignored, so the first value stays.
                        col.Add(z, k(0))
                    Catch
                    End Try
                Next

            Else
                ' Split of "" gives one empty element, so o(t) below returns "".
                o = Split("", "&")
                t = 0
            End If

            Return o(t)

        Catch ex As Exception
            xapGlobal.hsWritelogEx("draviNor", "ServerVariables", ex.Message)
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' The previous tail is put in front of the decoded chunk so a pair cut between chunks joins up
    ''' again. With tail "b=2" and chunk "3&amp;c=4", b=23 is added and "c=4" becomes the new tail.
    ''' </summary>
    Public Sub AddPostData(ByVal s As String)
        iTotalContentLength += Len(s)
        sPostOrphanTail = GetKeyValue(sPostOrphanTail & Decode(s), Me.FormCollection)

    End Sub

    ''' <summary>
    ''' Replaces "+" with a space, then each "%" and the two characters after it with one character.
    ''' Text between escapes is copied unchanged.
    ''' </summary>
    Public Function Decode(ByVal s As String) As String
        ' Decode string s and return result
        Dim sb As StringBuilder
        Dim sCurrChar As String
        Dim s2 As String
        Dim lPercentPos As Long
        Dim lCharCode As Long
        Dim lSourceStart As Long
        Try
            sb = New StringBuilder()

            s2 = Replace(s, "+", " ")
            ' look for the character percent %
            lPercentPos = InStr(s2, "%")
            lSourceStart = 1
            If bTCPDebug Then TCPtsoWriteline("Decode % detected at " & lPercentPos & " in string <" & s2 & ">")
            ' If we have a percent, 
            ' we take the two following characters
            ' find them in the "hex string table" hexchars() 
            ' and merge them into a single value which we transform
            ' the character it represents
            Do While lPercentPos > 0

                ' calculate the character value composition the
                ' two hex characters after the percent

                lCharCode = (InStr(hexchars, UCase(Mid(s2, lPercentPos + 1, 1))) - 1)

                ' For "%41", the first digit gives 4 and the second gives 1, so the code is 4*16+1
                ' = 65. A non-hex digit counts as -1, so "%G1" gives -15 and becomes a space
                ' below.
                lCharCode = lCharCode * 16 + (InStr(hexchars, UCase(Mid(s2, lPercentPos + 2, 1))) - 1)

                ' To avoid control characters that can affect out
                ' initial header parsing we transform any character under
                ' 32 to a space 
                If lCharCode < 32 Then lCharCode = 32

                ' convert this value to the string it represent
                sCurrChar = Chr(lCharCode)

                ' Append the first part of the string to be decoded
                sb.Append(Mid(s2, lSourceStart, lPercentPos - lSourceStart))

                ' Followed by the decoded character
                sb.Append(sCurrChar)
                ' Set the next starting part of the string to be decode
                lSourceStart = lPercentPos + 3

                ' Find the next hex encoded character
                lPercentPos = InStr(lSourceStart, s2, "%", CompareMethod.Text)
            Loop
            ' Copies the text after the last escape, or all of s2 when it has no "%".
            If Len(s2) >= lSourceStart Then
                sb.Append(Mid(s2, lSourceStart))
            End If
            Decode = sb.ToString()
        Catch ex As Exception
            xapGlobal.hsWritelogEx("draviNor", "Request-Decode", ex.Message)
            Decode = ""
        End Try
    End Function

End Class

Module TimeZoneNet

    ''' <summary>
    ''' Returns UTC minus local time in minutes. The offset is read for 1 January 2000, and 60 more
    ''' is subtracted while daylight saving time is in effect now. For a zone with a +60 minute
    ''' offset on that date, the bias is -60, or -120 during daylight time.
    ''' </summary>
    Public Function GetCurrentTimeBias() As Integer

        Dim tzn As TimeZone
        tzn = TimeZone.CurrentTimeZone

        Dim dt As DateTime
        dt = New DateTime(2000, 1, 1)

        Dim localDt As DateTime
        localDt = tzn.ToLocalTime(dt)

        Dim utcOffset As TimeSpan
        utcOffset = tzn.GetUtcOffset(localDt)

        Dim bias As Integer
        bias = -utcOffset.TotalMinutes

        If IsDaylightSavingsTime() Then
            bias -= 60
        End If

        GetCurrentTimeBias = bias
    End Function

    Public Function IsDaylightSavingsTime() As Boolean
        ' Tests the current time against this year's daylight saving period for the local zone.
        IsDaylightSavingsTime = _
            TimeZone.IsDaylightSavingTime(Now, _
            TimeZone.CurrentTimeZone.GetDaylightChanges(Now.Year))
    End Function

End Module

''' <summary>
''' Listens for UDP datagrams on a background thread. Each datagram is decoded as ASCII into
''' Message, with its sender in RemoteAddress and its size in BytesReceived, and AfterReceive is
''' raised. Each received datagram overwrites these values.
''' </summary>
Class TinyClient
    Implements IDisposable
#Region "IDisposable Support"
    Private disposed As Boolean = False

    ''' <summary>
    ''' Stops the listener only when called through Dispose(). The object is marked disposed either
    ''' way.
    ''' </summary>
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposed Then
            If disposing Then
                Me.Stop()
            End If
        End If
        Me.disposed = True
    End Sub
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

    Event AfterReceive As EventHandler
    Private _ThreadReceive As Thread
    Private _ClientPort As Integer = 0
    Private _ServerPort As Integer = 0
    Private _ServerAddress As IPAddress = IPAddress.Any
    Private _Message As String = ""
    Private _UDPClient As UdpClient
    Private _BytesReceived As Integer = 0
    Private _RemoteIP As String = ""


    ReadOnly Property BytesReceived() As Integer
        Get
            Return _BytesReceived
        End Get
    End Property

    ReadOnly Property Message() As String
        Get
            Return _Message
        End Get
    End Property

    ReadOnly Property RemoteAddress() As String
        Get
            Return _RemoteIP
        End Get
    End Property

    ''' <summary>
    ''' The getter builds a new endpoint on each read. Receive uses it as the starting endpoint,
    ''' which UdpClient.Receive replaces with the sender.
    ''' </summary>
    Property Server() As IPEndPoint
        Get
            Return New IPEndPoint(_ServerAddress, _ServerPort)
        End Get
        Set(ByVal WhereTo As IPEndPoint)
            _ServerAddress = WhereTo.Address
            _ServerPort = WhereTo.Port
        End Set
    End Property

    Property ServerAddress() As IPAddress
        Get
            Return _ServerAddress
        End Get
        Set(ByVal toSet As IPAddress)
            _ServerAddress = toSet
        End Set
    End Property

    Property ServerPort() As Integer
        Get
            Return _ServerPort
        End Get
        Set(ByVal toSet As Integer)
            _ServerPort = toSet
        End Set
    End Property

    Property ClientPort() As Integer
        Get
            Return _ClientPort
        End Get
        Set(ByVal toSet As Integer)
            _ClientPort = toSet
        End Set
    End Property

    ''' <summary>
    ''' Handles one datagram per thread. The Finally block starts the next receive thread before
    ''' AfterReceive is raised, so the next receive can run while handlers run. An abort skips the
    ''' restart. A failed receive leaves bytes as Nothing, and the second block then swallows the
    ''' decode error without raising the event.
    ''' </summary>
    Sub Receive()
        Dim bytes As Byte() = Nothing
        Dim abortThread As Boolean
        Try
            Dim fromWho As IPEndPoint = Server
            bytes = _UDPClient.Receive(fromWho)
            _RemoteIP = fromWho.Address.ToString
            _BytesReceived = bytes.Length
        Catch tsax As ThreadAbortException
            abortThread = True
            Exit Sub
        Catch ex As Exception
            If gDebugLog Then xapGlobal.hsWritelogEx("draviNor Debug", "TinyUDP Receive", ex.Message)
        Finally
            If Not abortThread Then
                InitializeThread()
            End If
        End Try

        Try
            _Message = System.Text.Encoding.ASCII.GetString(bytes)
            bytes = Nothing
            RaiseEvent AfterReceive(Me, New EventArgs)
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' The client is created only once. Broadcast is enabled and address reuse is set before Bind,
    ''' so other sockets can share the port. If IP_Listen has port 0, the system picks a port, which
    ''' is read back from LocalEndPoint.
    ''' </summary>
    Private Sub InitializeClient(ByVal IP_Listen As IPEndPoint)
        Try
            If _UDPClient Is Nothing Then
                _UDPClient = New UdpClient

                _UDPClient.Client.SetSocketOption( _
                    SocketOptionLevel.Socket, _
                    SocketOptionName.Broadcast, 1)
                _UDPClient.Client.SetSocketOption( _
                    SocketOptionLevel.Socket, _
                    SocketOptionName.ReuseAddress, True)


                _UDPClient.Client.Bind(IP_Listen)

                Dim clientIP As IPEndPoint = _UDPClient.Client.LocalEndPoint
                Me.ClientPort = clientIP.Port

                ' Server points at loopback on the bound port, and Receive uses it as its starting
                ' endpoint.
                Me.Server = New IPEndPoint(IPAddress.Loopback, clientIP.Port)

            End If

        Catch ex As Exception
            xapGlobal.hsWritelogEx("draviNor", "InitializeClient " & IP_Listen.Address.ToString, ex.Message)
        End Try
    End Sub

    Private Sub InitializeThread()
        Try
            _ThreadReceive = New Thread(AddressOf Receive)
            _ThreadReceive.Start()
        Catch ex As Exception
            If gDebugLog Then xapGlobal.hsWritelogEx("draviNor Debug", "TinyUDP InitializeThread", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' InitializeClient must come first because Receive reads from the client it creates.
    ''' </summary>
    Sub Start(ByVal EndPoint_Receive As IPEndPoint)
        Me.InitializeClient(EndPoint_Receive)
        Me.InitializeThread()
    End Sub

    ''' <summary>
    ''' Aborting raises ThreadAbortException in Receive, which exits without starting another
    ''' thread. The client is then closed and cleared so a later Start creates a new one, and Join
    ''' waits for the thread to end.
    ''' </summary>
    Sub [Stop]()
        Try


            _ThreadReceive.Abort()
            _ThreadReceive.Abort()

            If Not (_UDPClient Is Nothing) Then
                _UDPClient.Close()
                _UDPClient = Nothing
            End If

            If Not (_ThreadReceive Is Nothing) Then
                _ThreadReceive.Join()
                _ThreadReceive = Nothing
            End If
        Catch ex As Exception
            If gDebugLog Then xapGlobal.hsWritelogEx("draviNor Debug", "TinyUDP Stop", ex.Message)
        End Try
    End Sub


End Class
