Imports System.IO
Imports System.Net.Http

Public Class ZorgSomPdfClient
	Public Function DownloadPdf(pdfUrl As String) As Stream
		Dim httpClient = New HttpClient()
		Dim bytes = httpClient.GetByteArrayAsync(pdfUrl).Result
		Return New MemoryStream(bytes)
	End Function
End Class
