Imports System.Net.Http
Imports System.IO

Public Class ZorgSomPdfDownloader
	Public Function DownloadPdf(pdfUrl As String) As Stream
		Using httpClient = New HttpClient()
			' Buffering the whole download lets the returned MemoryStream stay usable after the
			' HttpClient here is disposed.
			Dim bytes = httpClient.GetByteArrayAsync(pdfUrl).Result
			Return New MemoryStream(bytes)
		End Using
	End Function
End Class
