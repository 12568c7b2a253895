' Keeps one token-authenticated WebSocket connection and reports PDF links that arrive over it
' through events. The constructor sets the bearer header, ConnectAsync opens the socket, and
' ListenAsync reads until the socket leaves the Open state, passing each complete text message to
' HandleMessage.
Imports System.Threading
Imports System.Net.WebSockets
Imports System.Text.Json
Imports System.Text

Public Class ZorgSomWebSocketClient
    Private ReadOnly _jwt As String
    Private ReadOnly _ws As ClientWebSocket
    
    ' Event ondersteuning
    Public Delegate Sub PdfUrlReceivedEventHandler(pdfUrl As String)
    Public Delegate Sub WebSocketErrorEventHandler(message As String)
    
    Public Event PdfUrlReceived As PdfUrlReceivedEventHandler
    Public Event WebSocketError As WebSocketErrorEventHandler
    
    Public Sub New(jwt As String)
        _jwt = jwt
        _ws = New ClientWebSocket()
        ' Request headers must be set before ConnectAsync, because the options cannot be changed
        ' after connecting.
        _ws.Options.SetRequestHeader("Authorization", "Bearer " & jwt)
    End Sub
    
    Private Sub HandleMessage(json As String)
        Try
            Dim payload = JsonSerializer.Deserialize(Of ZorgSomWebSocketPayload)(json)
            ' Messages with no pdf_url raise no event.
            If payload IsNot Nothing AndAlso Not String.IsNullOrEmpty(payload.pdf_url) Then
                RaiseEvent PdfUrlReceived(payload.pdf_url)
            End If
        Catch ex As Exception
            ' Parse failures are reported here, so the listen loop keeps running.
            RaiseEvent WebSocketError(ex.Message)
        End Try
    End Sub

    Public Async Function ConnectAsync() As Task
        Await _ws.ConnectAsync(New Uri(Text.RegularExpressions.Regex.Replace(ZorgSomAddress, "^http", "ws") & "/ws"), CancellationToken.None)
    End Function

    Public Async Function ListenAsync() As Task
        ' In Visual Basic, 4096 is the upper bound, so the buffer holds 4097 bytes.
        Dim buffer = New ArraySegment(Of Byte)(New Byte(4096) {})
        ' A longer text message arrives in several parts; they are gathered until its last one.
        Dim message As New IO.MemoryStream()
        While _ws.State = WebSocketState.Open
            Dim result = Await _ws.ReceiveAsync(buffer, CancellationToken.None)
            ' Binary and close frames are skipped, and after a close the state leaves Open, which
            ' ends the loop.
            If result.MessageType = WebSocketMessageType.Text Then
                message.Write(buffer.Array, 0, result.Count)
                If result.EndOfMessage Then
                    Dim msg = Encoding.UTF8.GetString(message.ToArray())
                    ' The stream is cleared so that the next message starts empty.
                    message.SetLength(0)
                    HandleMessage(msg)
                End If
            End If
        End While
    End Function

    Public Async Function DisconnectAsync() As Task
        If _ws.State = WebSocketState.Open Then
            Await _ws.CloseAsync(WebSocketCloseStatus.NormalClosure, "Closing", CancellationToken.None)
        End If
    End Function
End Class
