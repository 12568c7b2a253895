''' <summary>
''' One planned treatment: code, element numbers, costs and quantity, with property names used as
''' JSON keys.
''' </summary>
Public Class ZorgSomPlanLineDto
	Public Property treatment_code As String
	Public Property elements As List(Of Integer)
	Public Property treatment_cost As Decimal
	Public Property material_cost As Decimal
	Public Property quantity As Integer
End Class
