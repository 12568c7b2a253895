Imports System.IO
Imports System.Net

''' <summary>
''' The Pien Support query as ShowPien, ShowPdf and ShowWebApp join it: PienWebClient's
''' certificate-bearing request handed to PienSupportService, against the Pien Support stand-in.
''' </summary>
Public Class PienSupportServiceTests
    Implements IDisposable

    Private ReadOnly _standIn As New PienSupportStandIn()

    Private Function Service(address As String) As PienSupportService
        Dim clientCreateHttpWebRequest As HttpWebRequest = (New PienWebClient(TestCertificate.Make())).GetHttpWebRequest(New Uri(address))
        Return New PienSupportService(clientCreateHttpWebRequest)
    End Function

    Private Function RequestText() As String
        SampleData.Fill()
        Return GetPienRequest().ToJSONString(False, False)
    End Function

    <Fact>
    Public Sub HtmlAnswerHoldsTheValuesOfTheRequestTextSent()
        Dim html As String = Service(_standIn.Address & "/calculation/v1/reimbursement/html").GetResponseJSON(RequestText(), GetSoftware())

        For Each value As String In {"Patient 1234, geboren 1985-03-05", "uzovi 0203, pakket TAND 2, van 2025-01-01 tot 2027-12-15",
                                     "Behandeling C003, element 11, aantal 1, tarief 2599", "leverancier MeldaVik", "versie 3.01", "pienInterface 3.0"}
            Assert.Contains(value, html)
        Next
    End Sub

    <Fact>
    Public Sub PdfAnswerIsAPdf()
        Dim received As String = Nothing
        Dim pdf As Stream = Service(_standIn.Address & "/calculation/v1/reimbursement/pdf").GetResponsePDF(RequestText(), GetSoftware(), received)

        Dim bytes As Byte() = New BinaryReader(pdf).ReadBytes(CInt(pdf.Length))
        Assert.Equal("%PDF-", Text.Encoding.ASCII.GetString(bytes, 0, 5))
        Assert.Contains("%%EOF", Text.Encoding.ASCII.GetString(bytes))
        Assert.Null(received)
    End Sub

    <Fact>
    Public Sub WebAppStartPageYieldsTheWebAppAddress()
        Dim page As String = Service(_standIn.Address & "/calculation/v1/init-webapp").GetResponseJSON(RequestText(), GetSoftware())

        Dim url As String = extractUrlFromWebappInitPage(page)
        Assert.StartsWith(_standIn.Address & "/webapp/", url)
        Assert.Contains("Behandeling V21", New WebClient().DownloadString(url))
    End Sub

    <Fact>
    Public Sub FailedCallGivesTheMeldaVikErrorAnswer()
        Dim answer As String = Service(_standIn.Address & "/calculation/v1/reimbursement/html").GetResponseJSON("geen aanvraag", GetSoftware())
        Assert.StartsWith("MeldaVik error ", answer)
        Assert.StartsWith("Geen geldige aanvraag", answer.Substring(15))

        Dim received As String = Nothing
        Assert.Null(Service(_standIn.Address & "/calculation/v1/reimbursement/pdf").GetResponsePDF("{}", GetSoftware(), received))
        Assert.Equal("MeldaVik error Geen geldige aanvraag: 'treatmentPlan' ontbreekt.", received)

        ' No server at all: the exception's own message follows the prefix.
        Dim closed As String = Service("http://127.0.0.1:1/calculation/v1/reimbursement/html").GetResponseJSON(RequestText(), GetSoftware())
        Assert.StartsWith("MeldaVik error ", closed)
        Assert.True(closed.Length > 15)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _standIn.Dispose()
    End Sub
End Class
