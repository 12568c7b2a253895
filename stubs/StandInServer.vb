' Stand-in support: the small HTTP/1.1 server on loopback that both stand-ins in this folder run on.
' It reads one request a connection and answers with "Connection: close". A websocket upgrade that
' the stand-in accepts (it answers 101) keeps its connection, and Push sends text to all of those.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Security.Cryptography
Imports System.Text

Public MustInherit Class StandInServer
    Implements IDisposable

    Private Const WebSocketGuid As String = "258EAFA5-E914-47DA-95CA-C5AB0DC85B11"
    Private ReadOnly _listener As TcpListener
    Private ReadOnly _webSockets As New List(Of Stream)

    ''' <summary>
    ''' The base address, such as http://127.0.0.1:8401. Port 0 takes a free port.
    ''' </summary>
    Public ReadOnly Property Address As String

    Protected Sub New(port As Integer)
        _listener = New TcpListener(IPAddress.Loopback, port)
        _listener.Start()
        Address = "http://127.0.0.1:" & CType(_listener.LocalEndpoint, IPEndPoint).Port
        Task.Run(AddressOf AcceptLoop)
    End Sub

    ''' <summary>
    ''' Answers one request. For a websocket upgrade, status 101 accepts the connection.
    ''' </summary>
    Protected MustOverride Function Answer(request As StandInRequest) As StandInResponse

    Public ReadOnly Property WebSocketCount As Integer
        Get
            SyncLock _webSockets
                Return _webSockets.Count
            End SyncLock
        End Get
    End Property

    ''' <summary>
    ''' Sends one text frame to every open websocket; one that fails is dropped.
    ''' </summary>
    Protected Sub Push(text As String)
        Dim payload As Byte() = Encoding.UTF8.GetBytes(text)
        Dim frame As New List(Of Byte) From {&H81}
        If payload.Length < 126 Then
            frame.Add(CByte(payload.Length))
        Else
            ' Only the 16-bit extended length is written, so this stub frames payloads of up to
            ' 65535 bytes as websocket servers do, whereas RFC 6455 uses a 127 marker with a
            ' 64-bit length for anything larger.
            frame.AddRange({CByte(126), CByte(payload.Length >> 8), CByte(payload.Length And &HFF)})
        End If
        frame.AddRange(payload)
        SyncLock _webSockets
            For Each socket As Stream In _webSockets.ToList()
                Try
                    socket.Write(frame.ToArray(), 0, frame.Count)
                Catch ex As IOException
                    _webSockets.Remove(socket)
                End Try
            Next
        End SyncLock
    End Sub

    Private Async Function AcceptLoop() As Task
        Do
            Dim client As TcpClient
            Try
                client = Await _listener.AcceptTcpClientAsync()
            Catch ex As Exception
                Return ' stopped
            End Try
            Dim serving As Task = Task.Run(Sub() Serve(client))
        Loop
    End Function

    ''' <summary>
    ''' After a websocket upgrade the stub never reads from the connection, so frames the client
    ''' sends, pings and close frames included, go unanswered, unlike a standard websocket server.
    ''' </summary>
    Private Sub Serve(client As TcpClient)
        Dim stream As NetworkStream = client.GetStream()
        Try
            Dim request As StandInRequest = StandInRequest.Read(stream)
            If request IsNot Nothing Then
                Dim response As StandInResponse = Answer(request)
                If response.Status = 101 Then
                    Dim accept As String = Convert.ToBase64String(SHA1.Create().ComputeHash(Encoding.ASCII.GetBytes(request.Header("Sec-WebSocket-Key") & WebSocketGuid)))
                    Dim head As Byte() = Encoding.ASCII.GetBytes("HTTP/1.1 101 Switching Protocols" & vbCrLf & "Upgrade: websocket" & vbCrLf & "Connection: Upgrade" & vbCrLf & "Sec-WebSocket-Accept: " & accept & vbCrLf & vbCrLf)
                    stream.Write(head, 0, head.Length)
                    SyncLock _webSockets
                        _webSockets.Add(stream)
                    End SyncLock
                    Return
                End If
                response.Write(stream)
            End If
        Catch ex As Exception
        End Try
        client.Close()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _listener.Stop()
        SyncLock _webSockets
            For Each socket As Stream In _webSockets
                socket.Close()
            Next
            _webSockets.Clear()
        End SyncLock
    End Sub
End Class

Public Class StandInRequest
    Public Property Method As String
    Public Property Path As String
    Public Property Body As Byte() = {}
    Private ReadOnly _headers As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' The header's value, or "" when it was not sent.
    ''' </summary>
    Public Function Header(name As String) As String
        Dim value As String = Nothing
        Return If(_headers.TryGetValue(name, value), value, "")
    End Function

    Public Function BodyText() As String
        Return Encoding.UTF8.GetString(Body)
    End Function

    ''' <summary>
    ''' Reads the request line, the headers and a body of Content-Length bytes; Nothing when the
    ''' client closed first. A client that waits for "100 Continue" gets it.
    ''' </summary>
    Friend Shared Function Read(stream As Stream) As StandInRequest
        Dim head As New StringBuilder
        Do
            Dim b As Integer = stream.ReadByte()
            If b < 0 Then Return Nothing
            head.Append(ChrW(b))
        Loop Until head.Length >= 4 AndAlso head.ToString(head.Length - 4, 4) = vbCrLf & vbCrLf

        Dim lines As String() = head.ToString().Split({vbCrLf}, StringSplitOptions.RemoveEmptyEntries)
        Dim requestLine As String() = lines(0).Split(" "c)
        Dim request As New StandInRequest With {.Method = requestLine(0), .Path = requestLine(1).Split("?"c)(0)}
        For Each line As String In lines.Skip(1)
            Dim colon As Integer = line.IndexOf(":"c)
            If colon > 0 Then request._headers(line.Substring(0, colon).Trim()) = line.Substring(colon + 1).Trim()
        Next

        If request.Header("Expect").ToLowerInvariant() = "100-continue" Then
            Dim goOn As Byte() = Encoding.ASCII.GetBytes("HTTP/1.1 100 Continue" & vbCrLf & vbCrLf)
            stream.Write(goOn, 0, goOn.Length)
        End If
        ' The body length comes only from Content-Length, so a request body sent with chunked
        ' transfer encoding, which HTTP/1.1 allows, is read as empty here, because Val of "" is 0.
        Dim length As Integer = CInt(Val(request.Header("Content-Length")))
        request.Body = New Byte(length - 1) {}
        Dim received As Integer = 0
        While received < length
            Dim count As Integer = stream.Read(request.Body, received, length - received)
            If count = 0 Then Return Nothing
            received += count
        End While
        Return request
    End Function
End Class

Public Class StandInResponse
    Public ReadOnly Property Status As Integer
    Public ReadOnly Property ContentType As String
    Public ReadOnly Property Body As Byte()

    Public Sub New(status As Integer, contentType As String, body As Byte())
        Me.Status = status
        Me.ContentType = contentType
        Me.Body = body
    End Sub

    Public Sub New(status As Integer, contentType As String, text As String)
        Me.New(status, contentType, Encoding.UTF8.GetBytes(text))
    End Sub

    Friend Sub Write(stream As Stream)
        ' Any status other than 200, 400 and 401 goes out with the reason phrase Not Found,
        ' whereas standard HTTP gives each code its own phrase.
        Dim reason As String = If(Status = 200, "OK", If(Status = 400, "Bad Request", If(Status = 401, "Unauthorized", "Not Found")))
        Dim head As Byte() = Encoding.ASCII.GetBytes("HTTP/1.1 " & Status & " " & reason & vbCrLf &
            "Content-Type: " & ContentType & vbCrLf &
            "Content-Length: " & Body.Length & vbCrLf &
            "Connection: close" & vbCrLf & vbCrLf)
        stream.Write(head, 0, head.Length)
        stream.Write(Body, 0, Body.Length)
    End Sub
End Class
