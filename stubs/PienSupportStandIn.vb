' Stand-in for the Pien Support server, on loopback. The reimbursement calculation is not rebuilt:
' each answer lists what the request brought (patient, insurances, transactions, Software values).
'   POST <address>/reimbursement/html   an HTML overview
'   POST <address>/reimbursement/pdf    the same overview as a PDF
'   POST <address>/init-webapp          a start page whose meta refresh names GET /webapp/<id>
' A body without a request text answers 400 with the reason.
Imports System.Collections.Concurrent
Imports System.Net
Imports Newtonsoft.Json.Linq

Public Class PienSupportStandIn
    Inherits StandInServer

    Private ReadOnly _webApps As New ConcurrentDictionary(Of String, String)

    Public Sub New(Optional port As Integer = 0)
        MyBase.New(port)
    End Sub

    Protected Overrides Function Answer(request As StandInRequest) As StandInResponse
        Dim page As String = Nothing
        If request.Method = "GET" AndAlso request.Path.StartsWith("/webapp/") AndAlso _webApps.TryGetValue(request.Path.Substring(8), page) Then
            Return New StandInResponse(200, "text/html; charset=utf-8", page)
        End If
        If request.Method <> "POST" Then Return New StandInResponse(404, "text/plain", "Onbekend adres")

        Dim lines As List(Of String)
        Try
            lines = Overview(ReadForm(request.BodyText()))
        Catch ex As Exception
            Return New StandInResponse(400, "text/plain; charset=utf-8", "Geen geldige aanvraag: " & ex.Message)
        End Try

        If request.Path.EndsWith("/reimbursement/html") Then
            Return New StandInResponse(200, "text/html; charset=utf-8", Html(lines))
        ElseIf request.Path.EndsWith("/reimbursement/pdf") Then
            Return New StandInResponse(200, "application/pdf", StandInPdf.Make(lines))
        ElseIf request.Path.EndsWith("/init-webapp") Then
            Dim id As String = Guid.NewGuid().ToString("N")
            _webApps(id) = Html(lines)
            Return New StandInResponse(200, "text/html; charset=utf-8",
                "<html><head><title>redirector</title><meta http-equiv=""refresh"" content=""0; URL=" & Address & "/webapp/" & id & """/></head></html>")
        End If
        Return New StandInResponse(404, "text/plain", "Onbekend adres")
    End Function

    Private Shared Function ReadForm(body As String) As Dictionary(Of String, String)
        Dim form As New Dictionary(Of String, String)
        For Each pair As String In body.Split("&"c)
            Dim parts As String() = pair.Split({"="c}, 2)
            If parts.Length = 2 Then form(WebUtility.UrlDecode(parts(0))) = WebUtility.UrlDecode(parts(1))
        Next
        Return form
    End Function

    Private Shared Function Overview(form As Dictionary(Of String, String)) As List(Of String)
        If Not form.ContainsKey("request") Then Throw New FormatException("het veld 'request' ontbreekt.")
        Dim plan As JToken = JObject.Parse(form("request"))("treatmentPlan")
        If plan Is Nothing Then Throw New FormatException("'treatmentPlan' ontbreekt.")

        Dim lines As New List(Of String) From {
            "Patient " & CStr(plan.SelectToken("patient.reference")) & ", geboren " & CStr(plan.SelectToken("patient.birthDate"))}
        For Each insurance As JToken In If(plan("insurances"), New JArray())
            lines.Add("Verzekering uzovi " & CStr(insurance.SelectToken("packageIdentifier.uzovi")) & ", pakket " & CStr(insurance.SelectToken("packageIdentifier.packageCode")) &
                      ", van " & CStr(insurance("startDate")) & " tot " & CStr(insurance("endDate")))
        Next
        For Each transaction As JToken In If(plan("transactions"), New JArray())
            lines.Add("Behandeling " & CStr(transaction.SelectToken("product.productCode")) & ", element " & CStr(transaction("elementNumber")) &
                      ", aantal " & CStr(transaction("quantity")) & ", tarief " & CStr(transaction("unitPrice")))
        Next
        lines.Add("Software: " & String.Join(", ", {"leverancier", "naam", "versie", "pienInterface"}.Select(Function(key) key & " " & If(form.ContainsKey(key), form(key), ""))))
        Return lines
    End Function

    Private Shared Function Html(lines As List(Of String)) As String
        Return "<html><head><meta charset=""utf-8""><title>Pien Support</title></head><body><h1>Pien Support</h1>" &
            String.Concat(lines.Select(Function(line) "<p>" & WebUtility.HtmlEncode(line) & "</p>")) & "</body></html>"
    End Function
End Class
