''' <summary>
''' One package entry sent in the pakketcodes list of a patient update.
''' </summary>
Public Class ZorgSomPakketDto
	Public Property UZOVI As String
	Public Property Pakketcode As String
	Public Property Labelnaam As String
	Public Property Pakketnaam As String
	Public Property Ingangsdatum As String
End Class
