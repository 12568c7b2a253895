Imports System.IO
Imports System.Threading

''' <summary>
''' The ZorgSom jobs through the back end's own code, against the ZorgSom stand-in.
''' </summary>
Public Class ZorgSomTests
    Implements IDisposable

    Private ReadOnly _standIn As New ZorgSomStandIn()
    Private ReadOnly _token As String = SampleData.Jwt("{""sub"":""licentie-42"",""aud"":""http://127.0.0.1""}")

    Public Sub New()
        SampleData.Fill()
        ZorgSomAddress = _standIn.Address
    End Sub

    Private Function PollingUrl() As String
        Dim response As Net.Http.HttpResponseMessage = New ZorgSomClient(_token).UpdatePatientAsync(BuildZorgSomRequest(False, False)).Result
        Return Text.Json.JsonSerializer.Deserialize(Of PollingResponse)(response.Content.ReadAsStringAsync().Result).polling_url
    End Function

    ''' <summary>
    ''' Reads a file as a viewer does, beside a writer that may still be at work.
    ''' </summary>
    Private Shared Function ReadShared(file As String) As String
        Using reader As New StreamReader(New FileStream(file, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
            Return reader.ReadToEnd()
        End Using
    End Function

    Private Shared Sub WaitFor(condition As Func(Of Boolean))
        Dim until As Date = Now.AddSeconds(10)
        While Not condition() AndAlso Now < until
            Thread.Sleep(50)
        End While
    End Sub

    <Fact>
    Public Sub ZorgSomRequestPutsOpenTreatmentsInPlansAndDoneOnesInHistory()
        Dim second As New Plan With {.Id = 3}
        second.Behandelingen.Add(New PlanBehandeling With {.ItemID = 4, .Code = "E13", .Element = "x", .Keren = 1, .Honorarium = 7000})
        CurrentPlannen.Add(second)

        Dim dto As ZorgSomUpdatePatientDto = BuildZorgSomRequest(False, False)
        Assert.Equal("1234", dto.patient.id)
        Assert.Equal("1985-03-05", dto.patient.date_of_birth)
        Assert.Equal({"3311", "0203"}, dto.pakketcodes.Select(Function(p) p.UZOVI))
        Assert.Equal("2025-01-01", dto.pakketcodes(1).Ingangsdatum)
        ' The done plan takes no key, so the keys run over the plans with open treatments.
        Assert.Equal({"0", "1"}, dto.plans.Keys)
        Assert.Equal({"V21", "C003", "X10"}, dto.plans("0").Select(Function(l) l.treatment_code))
        Assert.Equal(25.99D, dto.plans("0")(1).treatment_cost)
        Assert.Equal(12.5D, dto.plans("0")(1).material_cost)
        Assert.Equal({11}, dto.plans("0")(1).elements)
        Assert.Empty(dto.plans("1")(0).elements)
        Assert.Equal(70D, dto.plans("1")(0).treatment_cost)
        Dim history As ZorgSomHistoryDto = Assert.Single(dto.history)
        Assert.Equal("M01", history.treatment_code)
        Assert.Equal("2026-02-10", history.date)
        Assert.Equal(20D, history.treatment_cost)

        Dim sorted As ZorgSomUpdatePatientDto = BuildZorgSomRequest(False, True)
        Assert.Equal({"X10", "C003", "V21"}, sorted.plans("0").Select(Function(l) l.treatment_code))
    End Sub

    <Fact>
    Public Sub UpdateThroughZorgSomClientAnswersThePollingAddress()
        Assert.Equal(_standIn.Address & "/api/polling/1", PollingUrl())
    End Sub

    <Fact>
    Public Sub PollingSavesThePdfUnderTheNextFreeNumberAndAnswersItsPath()
        Dim folder As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N")) & Path.DirectorySeparatorChar
        Dim name As String = "ZorgSom 0 0123-4 " & Today.ToString("yyyy-MM-dd")

        Dim saved As String = StartPollingAsync(PollingUrl(), _token, folder, "P1234").Result
        Assert.Equal(folder & name & "_1.pdf", saved)
        Assert.Contains("patient 1234", Text.Encoding.ASCII.GetString(File.ReadAllBytes(saved)))
        Assert.Equal(folder & name & "_2.pdf", StartPollingAsync(PollingUrl(), _token, folder, "P1234").Result)

        ' An existing patient folder takes the PDF, numbered on its own.
        Directory.CreateDirectory(folder & "P1234")
        Dim inPatientFolder As String = StartPollingAsync(PollingUrl(), _token, folder, "P1234").Result
        Assert.True(File.Exists(Path.Combine(folder, "P1234", name & "_1.pdf")), inPatientFolder)
    End Sub

    <Fact>
    Public Sub PollingFilesThePdfUnderThePatientItWasStartedFor()
        Dim folder As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N")) & Path.DirectorySeparatorChar
        Directory.CreateDirectory(folder & "P1234")

        Dim polling As Task(Of String) = StartPollingAsync(PollingUrl(), _token, folder, "P1234")
        ' Another patient is chosen while the polling runs.
        CurrentPatient = New Patient With {.Nummer = "5678", .PatientNr = "P5678", .GeboorteDatum = New Date(1990, 1, 1)}

        Dim saved As String = polling.Result
        Assert.True(File.Exists(Path.Combine(folder, "P1234", "ZorgSom 0 0123-4 " & Today.ToString("yyyy-MM-dd") & "_1.pdf")), saved)
    End Sub

    <Fact>
    Public Sub PollingAnswersNothingWhenNoPdfComesBack()
        CurrentPlannen = New List(Of Plan)
        Assert.Null(StartPollingAsync(PollingUrl(), _token, Path.GetTempPath(), "P1234").Result)

        ' The listed PDF answers an error: nothing is saved.
        Using server As New ScriptedServer(Function(request) If(request.Path = "/api/polling/1",
                New StandInResponse(200, "application/json", "{""data"":[{""id"":1,""name"":""ZorgSom 1234"",""url"":""http://" & request.Header("Host") & "/pdf/1.pdf""}]}"),
                New StandInResponse(404, "text/plain", "Onbekend adres")))
            Dim folder As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N")) & Path.DirectorySeparatorChar
            Assert.Null(StartPollingAsync(server.Address & "/api/polling/1", _token, folder, "P1234").Result)
        End Using
    End Sub

    <Fact>
    Public Sub LiveChannelDownloadsAndWritesEachPushedPdf()
        Dim before As String() = Directory.GetFiles(Path.GetTempPath(), "zorgsom*.pdf")
        Dim written As Func(Of String()) = Function() Directory.GetFiles(Path.GetTempPath(), "zorgsom*.pdf").Except(before).Where(Function(f) ReadShared(f).Contains("%%EOF")).ToArray()
        Dim listening As Task = New ZorgSomService(_token).StartWebSocketAsync()
        WaitFor(Function() _standIn.WebSocketCount = 1)

        PollingUrl()
        WaitFor(Function() written().Length = 1)
        Dim first As String = Assert.Single(written())
        Assert.Contains("ZorgSom berekening voor patient 1234", ReadShared(first))

        ' The next PDF comes in while the first is still open in a viewer that locks it.
        Using viewer As New FileStream(first, FileMode.Open, FileAccess.Read, FileShare.Read)
            PollingUrl()
            WaitFor(Function() written().Length = 2)
        End Using
        Assert.Equal(2, written().Length)
    End Sub

    <Fact>
    Public Sub LiveChannelJoinsAMessageThatArrivesInParts()
        Using server As New ScriptedServer(Function(request) New StandInResponse(404, "text/plain", "Onbekend adres"))
            ZorgSomAddress = server.Address
            Dim client As New ZorgSomWebSocketClient(_token)
            Dim received As New List(Of String)
            AddHandler client.PdfUrlReceived, Sub(url) received.Add(url)
            client.ConnectAsync().Wait()
            Dim listening As Task = client.ListenAsync()
            WaitFor(Function() server.WebSocketCount = 1)

            ' Longer than one receive of the client's buffer.
            server.Send("{""patient_id"":""1234"",""pdf_url"":""" & server.Address & "/pdf/1.pdf"",""name"":""" & New String("x"c, 6000) & """}")
            WaitFor(Function() received.Count > 0)
            Assert.Equal({server.Address & "/pdf/1.pdf"}, received)
        End Using
    End Sub

    <Fact>
    Public Sub JwtToolsReadsLicenceAndAddressAndRejectsOtherTokens()
        Assert.Equal("licentie-42", JwtTools.GetLicenseIdFromJwt(_token))
        Assert.Equal("http://127.0.0.1", JwtTools.GetURLFromJwt(_token))

        Dim withoutAddress As String = SampleData.Jwt("{""sub"":""licentie-42""}")
        Assert.Contains("'aud'", Assert.Throws(Of Exception)(Function() JwtTools.GetURLFromJwt(withoutAddress)).Message)
        Assert.Equal("Ongeldige token structuur", Assert.Throws(Of Exception)(Function() JwtTools.GetLicenseIdFromJwt("eyJhbGciOiJub25lIn0.e30")).Message)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _standIn.Dispose()
    End Sub
End Class
