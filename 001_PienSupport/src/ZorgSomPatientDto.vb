''' <summary>
''' Patient identity for updates; sex is nullable, so it serializes as null when unset.
''' </summary>
Public Class ZorgSomPatientDto
	Public Property id As String
	Public Property date_of_birth As String
	Public Property sex As Integer?
End Class
