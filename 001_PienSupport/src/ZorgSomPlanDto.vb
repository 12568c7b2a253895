''' <summary>
''' Wraps treatment lines, which serialize under the key behandelingen.
''' </summary>
Public Class ZorgSomPlanDto
	Public Property behandelingen As List(Of ZorgSomPlanLineDto)
End Class
