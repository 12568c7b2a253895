' Stand-in for the ZorgSom service, on loopback. The calculation is not rebuilt: the PDF lists the
' posted patient data, and it is made as soon as the patient is posted.
'   POST /api/update_patient   keeps the patient, answers {"polling_url": ...}
'   GET  /api/polling/<id>     {"data":[{"id","name","url","external_pdf"}]}; no url when there was
'                              nothing to calculate (no plans and no history)
'   GET  /pdf/<key>.pdf        the PDF; the unguessable key stands in for a token, as the live
'                              channel's links are fetched without one
'   GET  /ws                   websocket; each finished calculation pushes
'                              {"patient_id","pdf_url","name","created_at"}
' Every other request needs "Authorization: Bearer <token>", or it gets 401.
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Public Class ZorgSomStandIn
    Inherits StandInServer

    Private Class Calculation
        Public Id As Integer
        Public Name As String
        Public PdfUrl As String
        Public Pdf As Byte()
    End Class

    Private ReadOnly _calculations As New List(Of Calculation)

    Public Sub New(Optional port As Integer = 0)
        MyBase.New(port)
    End Sub

    Protected Overrides Function Answer(request As StandInRequest) As StandInResponse
        If request.Method = "GET" AndAlso request.Path.StartsWith("/pdf/") Then
            Dim found As Calculation = Find(Function(c) c.PdfUrl = Address & request.Path)
            If found IsNot Nothing Then Return New StandInResponse(200, "application/pdf", found.Pdf)
        ElseIf Not request.Header("Authorization").StartsWith("Bearer ") OrElse request.Header("Authorization").Substring(7).Trim() = "" Then
            Return New StandInResponse(401, "text/plain", "Geen geldig token")
        ElseIf request.Path = "/ws" Then
            Return New StandInResponse(101, "", "")
        ElseIf request.Method = "POST" AndAlso request.Path = "/api/update_patient" Then
            Return UpdatePatient(request.BodyText())
        ElseIf request.Method = "GET" AndAlso request.Path.StartsWith("/api/polling/") Then
            Dim found As Calculation = Find(Function(c) "/api/polling/" & c.Id = request.Path)
            If found IsNot Nothing Then
                Dim item As New JObject From {{"id", found.Id}, {"name", found.Name}, {"url", found.PdfUrl}, {"external_pdf", False}}
                Return New StandInResponse(200, "application/json", New JObject From {{"data", New JArray(item)}}.ToString(Formatting.None))
            End If
        End If
        Return New StandInResponse(404, "text/plain", "Onbekend adres")
    End Function

    Private Function Find(match As Func(Of Calculation, Boolean)) As Calculation
        SyncLock _calculations
            Return _calculations.FirstOrDefault(match)
        End SyncLock
    End Function

    Private Function UpdatePatient(json As String) As StandInResponse
        Dim root As JObject
        Try
            root = JObject.Parse(json)
        Catch ex As JsonException
            Return New StandInResponse(400, "text/plain", "Geen geldige JSON: " & ex.Message)
        End Try
        Dim patientId As String = CStr(root.SelectToken("patient.id"))
        If String.IsNullOrEmpty(patientId) Then Return New StandInResponse(400, "text/plain", "patient.id ontbreekt")

        Dim lines As New List(Of String) From {"ZorgSom berekening voor patient " & patientId & ", geboren " & CStr(root.SelectToken("patient.date_of_birth"))}
        For Each pakket As JToken In If(root("pakketcodes"), New JArray())
            lines.Add("Pakket " & CStr(pakket("UZOVI")) & " " & CStr(pakket("Pakketcode")) & " vanaf " & CStr(pakket("Ingangsdatum")))
        Next
        Dim treatments As Integer = 0
        For Each plan As JProperty In If(TryCast(root("plans"), JObject), New JObject()).Properties()
            For Each line As JToken In plan.Value
                lines.Add("Plan " & plan.Name & ": " & Describe(line))
                treatments += 1
            Next
        Next
        For Each line As JToken In If(root("history"), New JArray())
            lines.Add("Historie " & CStr(line("date")) & ": " & Describe(line))
            treatments += 1
        Next

        Dim calculation As Calculation
        SyncLock _calculations
            calculation = New Calculation With {.Id = _calculations.Count + 1, .Name = "ZorgSom " & patientId}
            If treatments > 0 Then
                calculation.Pdf = StandInPdf.Make(lines)
                calculation.PdfUrl = Address & "/pdf/" & Guid.NewGuid().ToString("N") & ".pdf"
            End If
            _calculations.Add(calculation)
        End SyncLock
        If calculation.PdfUrl IsNot Nothing Then
            Push(New JObject From {{"patient_id", patientId}, {"pdf_url", calculation.PdfUrl}, {"name", calculation.Name}, {"created_at", DateTime.UtcNow.ToString("o")}}.ToString(Formatting.None))
        End If
        Return New StandInResponse(200, "application/json", New JObject From {{"polling_url", Address & "/api/polling/" & calculation.Id}}.ToString(Formatting.None))
    End Function

    Private Shared Function Describe(line As JToken) As String
        Return CStr(line("treatment_code")) & " element " & String.Join(",", line("elements")) & ", aantal " & CStr(line("quantity")) &
            ", kosten " & CStr(line("treatment_cost")) & ", materiaal " & CStr(line("material_cost"))
    End Function
End Class
