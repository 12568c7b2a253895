Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Text.Json

Public Class ZorgSomClient
	Private ReadOnly _jwt As String

	Private ReadOnly _httpClient As HttpClient

	''' <summary>
	''' The token goes into the client's default headers, so each request sent by this instance
	''' carries it as a Bearer credential.
	''' </summary>
	Public Sub New(jwt As String)
		_jwt = jwt
		_httpClient = New HttpClient()
		_httpClient.DefaultRequestHeaders.Authorization = New Headers.AuthenticationHeaderValue("Bearer", jwt)
	End Sub

	Public Async Function UpdatePatientAsync(dto As ZorgSomUpdatePatientDto) As Task(Of HttpResponseMessage)
		Dim json = JsonSerializer.Serialize(dto)
		Dim content = New StringContent(json, Text.Encoding.UTF8, "application/json")

		' The response is returned as it is, without checking its status, so callers must check
		' it.
		Dim url = ZorgSomAddress & "/api/update_patient"

		Return Await _httpClient.PostAsync(url, content)
	End Function
End Class
