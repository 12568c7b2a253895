Imports System.IO
Imports System.Net
Imports System.Text

''' <summary>
''' Sends one request text to Pien Support over the certificate-bearing request that
''' PienWebClient.GetHttpWebRequest made. The form carries the request text and the Software values
''' that the request text leaves out. An HttpWebRequest is sent once, so each call needs a new
''' service.
''' </summary>
Public Class PienSupportService
    Private Const ErrorPrefix As String = "MeldaVik error "
    Private ReadOnly _request As HttpWebRequest

    Public Sub New(clientCreateHttpWebRequest As HttpWebRequest)
        _request = clientCreateHttpWebRequest
    End Sub

    ''' <summary>
    ''' Returns the answer as text: the HTML overview, or the web-app start page. A failed call
    ''' returns "MeldaVik error " followed by the server's message, or else the exception's.
    ''' </summary>
    Public Function GetResponseJSON(json As String, software As Software) As String
        Try
            Using response As WebResponse = Send(json, software)
                Using reader As New StreamReader(response.GetResponseStream(), Encoding.UTF8)
                    Return reader.ReadToEnd()
                End Using
            End Using
        Catch ex As Exception
            Return ErrorPrefix & ErrorMessage(ex)
        End Try
    End Function

    ''' <summary>
    ''' Returns the PDF as a stream at position 0. A failed call returns Nothing and puts the
    ''' "MeldaVik error " text in strHtmlReceived.
    ''' </summary>
    Public Function GetResponsePDF(json As String, software As Software, ByRef strHtmlReceived As String) As IO.Stream
        Try
            Using response As WebResponse = Send(json, software)
                Dim pdf As New MemoryStream
                response.GetResponseStream().CopyTo(pdf)
                pdf.Position = 0
                Return pdf
            End Using
        Catch ex As Exception
            strHtmlReceived = ErrorPrefix & ErrorMessage(ex)
            Return Nothing
        End Try
    End Function

    Private Function Send(json As String, software As Software) As WebResponse
        Dim form As String = "request=" & WebUtility.UrlEncode(json) &
            "&leverancier=" & WebUtility.UrlEncode(software.Leverancier) &
            "&naam=" & WebUtility.UrlEncode(software.Naam) &
            "&versie=" & WebUtility.UrlEncode(software.Versie) &
            "&pienInterface=" & WebUtility.UrlEncode(software.PienInterface)
        Dim body As Byte() = Encoding.UTF8.GetBytes(form)
        _request.ContentLength = body.Length
        Using requestStream As Stream = _request.GetRequestStream()
            requestStream.Write(body, 0, body.Length)
        End Using
        Return _request.GetResponse()
    End Function

    ''' <summary>
    ''' The text of the server's error answer where it sent one, else the exception's message.
    ''' </summary>
    Private Shared Function ErrorMessage(ex As Exception) As String
        Dim webException As WebException = TryCast(ex, WebException)
        If webException IsNot Nothing AndAlso webException.Response IsNot Nothing Then
            Using reader As New StreamReader(webException.Response.GetResponseStream(), Encoding.UTF8)
                Dim text As String = reader.ReadToEnd().Trim()
                If text <> "" Then Return text
            End Using
        End If
        Return ex.Message
    End Function
End Class
