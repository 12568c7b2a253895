Imports System.Text.Json.Serialization

''' <summary>
''' UpdatePatientAsync serializes this object whole, and the property names become the JSON keys
''' unchanged.
''' </summary>
Public Class ZorgSomUpdatePatientDto
	Public Property patient As ZorgSomPatientDto
	Public Property pakketcodes As List(Of ZorgSomPakketDto)
	''' <summary>
	''' Each string key maps to its own list of plan lines.
	''' </summary>
	Public Property plans As Dictionary(Of String, IList(Of ZorgSomPlanLineDto))
	Public Property history As List(Of ZorgSomHistoryDto)
	Public Property webhook_url As String
End Class
