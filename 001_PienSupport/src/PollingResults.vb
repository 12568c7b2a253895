''' <summary>
''' Two property-only classes holding a status and PDF url, one also a polling url.
''' </summary>
Public Class PollingResponse
    Public Property polling_url As String
    Public Property pdf_url As String
    Public Property status As String
End Class

Public Class PollingResult
    Public Property status As String
    Public Property pdf_url As String
End Class
