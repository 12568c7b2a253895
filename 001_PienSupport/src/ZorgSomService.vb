Imports System.IO
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Text.Json

Public Class ZorgSomService
	Private ReadOnly _client As ZorgSomClient

	Private ReadOnly _ws As ZorgSomWebSocketClient

	Private ReadOnly _pdf As ZorgSomPdfClient

	Public Sub New(jwt As String)
		_client = New ZorgSomClient(jwt)
		_ws = New ZorgSomWebSocketClient(jwt)
		_pdf = New ZorgSomPdfClient()

		AddHandler _ws.PdfUrlReceived, AddressOf OnPdfUrlReceived
	End Sub

	Private Sub OnPdfUrlReceived(url As String)
		Dim pdf = _pdf.DownloadPdf(url)
		ShowPdfInBrowser(pdf)
	End Sub

	Private Sub ShowPdfInBrowser(stream As Stream)
		' Each PDF takes a name of its own, so one still open in a viewer that locks it does not
		' stop the next.
		Dim tempFile = Path.Combine(Path.GetTempPath(), "zorgsom " & Guid.NewGuid().ToString("N") & ".pdf")
		Using fs = New FileStream(tempFile, FileMode.Create, FileAccess.Write)
			stream.CopyTo(fs)
		End Using

		Process.Start(tempFile)
	End Sub

	Public Async Function StartWebSocketAsync() As Task
		Await _ws.ConnectAsync().ConfigureAwait(False)
		Await _ws.ListenAsync().ConfigureAwait(False)
	End Function
End Class
