Imports System.IO
Imports System.Net
Imports System.Security.Cryptography.X509Certificates

''' <summary>
''' The caller's part of the back end: fill the current patient, insurances and plans, ask Pien
''' Support for the overview, the PDF and the web-app address, then run the ZorgSom steps.
'''   PienSupportExample.exe certificate-file [Pien Support address] [ZorgSom token]
''' The token's "aud" names the ZorgSom server.
''' </summary>
Module Program
    Sub Main(args As String())
        Dim certificate As New X509Certificate2(args(0))
        Dim pienAddress As String = If(args.Length > 1, args(1), "http://127.0.0.1:8401/calculation/v1")
        Dim token As String = If(args.Length > 2, args(2), "eyJhbGciOiJub25lIn0.eyJzdWIiOiJsaWNlbnRpZS12b29yYmVlbGQiLCJhdWQiOiJodHRwOi8vMTI3LjAuMC4xOjg0MDIifQ.c2lnbmF0dXJl")

        CurrentPatient = New Patient With {.Nummer = "1234", .PatientNr = "1234", .GeboorteDatum = New Date(1985, 3, 5)}
        CurrentVerzekeringen = New List(Of Verzekering) From {
            New Verzekering With {.Uzovi = "3311", .PakketCode = "AV-TOP", .StartDatum = New Date(2026, 1, 1), .EindDatum = New Date(2026, 12, 31)},
            New Verzekering With {.Uzovi = "0203", .PakketCode = "TAND 2", .StartDatum = New Date(2026, 1, 1), .EindDatum = New Date(2026, 12, 31)}}
        Dim estimate As New Plan With {.Id = 1}
        estimate.Behandelingen.Add(New PlanBehandeling With {.ItemID = 1, .Code = "V21", .Element = "16", .Keren = 1, .Honorarium = 4550, .TreatmentDate = New Date(2026, 3, 5), .PartOfPlan = "BG-1"})
        Dim treatment As New Plan With {.Id = 2}
        treatment.Behandelingen.Add(New PlanBehandeling With {.ItemID = 2, .Code = "M01", .Keren = 1, .Honorarium = 2000, .TreatmentDate = New Date(2026, 2, 10), .IsDone = True})
        CurrentPlannen = New List(Of Plan) From {estimate, treatment}

        Dim requestText As String = GetPienRequest().ToJSONString(False, True)
        Console.WriteLine("Request text:" & Environment.NewLine & requestText)

        Dim html As String = Service(certificate, pienAddress & "/reimbursement/html").GetResponseJSON(requestText, GetSoftware())
        Console.WriteLine("Overview: " & html)

        Dim received As String = Nothing
        Dim pdf As Stream = Service(certificate, pienAddress & "/reimbursement/pdf").GetResponsePDF(requestText, GetSoftware(), received)
        If pdf Is Nothing Then
            Console.WriteLine("PDF: " & received)
        Else
            Using file As FileStream = IO.File.Create("pien-support.pdf")
                pdf.CopyTo(file)
            End Using
            Console.WriteLine("PDF written to pien-support.pdf")
        End If

        Dim startPage As String = Service(certificate, pienAddress & "/init-webapp").GetResponseJSON(requestText, GetSoftware())
        Console.WriteLine("Web app: " & extractUrlFromWebappInitPage(startPage))

        ZorgSomAddress = JwtTools.GetURLFromJwt(token)
        Console.WriteLine("ZorgSom: " & ZorgSomAddress & ", licence " & JwtTools.GetLicenseIdFromJwt(token))
        Dim earlierLiveFiles As String() = Directory.GetFiles(Path.GetTempPath(), "zorgsom *.pdf")
        Dim liveChannel As Task = New ZorgSomService(token).StartWebSocketAsync()
        Threading.Thread.Sleep(1000)

        Dim response As Http.HttpResponseMessage = New ZorgSomClient(token).UpdatePatientAsync(BuildZorgSomRequest(False, True)).Result
        Dim pollingUrl As String = Text.Json.JsonSerializer.Deserialize(Of PollingResponse)(response.Content.ReadAsStringAsync().Result).polling_url
        Console.WriteLine("ZorgSom update: polling at " & pollingUrl)
        Dim saved As String = StartPollingAsync(pollingUrl, token, Directory.GetCurrentDirectory() & Path.DirectorySeparatorChar, CurrentPatient.PatientNr).Result
        Console.WriteLine("ZorgSom polling: PDF saved as " & saved)

        Threading.Thread.Sleep(1000)
        Dim liveFile As String = Directory.GetFiles(Path.GetTempPath(), "zorgsom *.pdf").Except(earlierLiveFiles).FirstOrDefault()
        Console.WriteLine("ZorgSom live channel: " & If(liveFile IsNot Nothing, "PDF written to " & liveFile, "no PDF yet"))
    End Sub

    ''' <summary>
    ''' A certificate-bearing request from PienWebClient, handed to a new PienSupportService.
    ''' </summary>
    Private Function Service(certificate As X509Certificate2, address As String) As PienSupportService
        Return New PienSupportService((New PienWebClient(certificate)).GetHttpWebRequest(New Uri(address)))
    End Function
End Module
