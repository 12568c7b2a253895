''' <summary>
''' Message data naming a patient and a PDF URL; metadata stays untyped.
''' </summary>
Public Class ZorgSomWebSocketPayload
	Public Property patient_id As String

	Public Property pdf_url As String

	Public Property name As String

	Public Property created_at As String

	Public Property metadata As Object
End Class
