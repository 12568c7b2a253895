Imports System.IO
Imports System.Net.Http

Public Class ZorgSomPdfClient
	Public Function DownloadPdf(pdfUrl As String) As Stream
		Using httpClient = New HttpClient()
			' Blocking on Result wraps HTTP failures in an AggregateException; the bytes are fully
			' buffered before the client is disposed.
			Dim bytes = httpClient.GetByteArrayAsync(pdfUrl).Result
			Return New MemoryStream(bytes)
		End Using
	End Function
End Class
