Imports System.Globalization
Imports System.Threading
Imports Newtonsoft.Json.Linq

''' <summary>
''' The code rules the jobs rest on, through the back end's functions.
''' </summary>
Public Class RulesTests
    <Fact>
    Public Sub UPT2CodeOnBothSidesOfTheCutOffAndForTheTariffGroups()
        ' The program runs on Dutch Windows; the dates in UPT2Code are written day first.
        Dim culture As CultureInfo = Thread.CurrentThread.CurrentCulture
        Thread.CurrentThread.CurrentCulture = New CultureInfo("nl-NL")
        Try
            Dim before As New Date(2019, 6, 1), after As New Date(2021, 6, 1)
            ' Before 2020 the letter follows the number.
            Assert.Equal("42", UPT2Code(42, 0, before))
            Assert.Equal("012P", UPT2Code(3012, 0, before))
            Assert.Equal("005P2", UPT2Code(23005, 0, before))
            Assert.Equal("012CU", UPT2Code(80012, 0, before))
            Assert.Equal("012CV", UPT2Code(90012, 0, before))
            ' From 2020 on it goes in front.
            Assert.Equal("P12", UPT2Code(3012, 0, after))
            Assert.Equal("I05", UPT2Code(12005, 0, after))
            Assert.Equal("050", UPT2Code(10005, 0, after))
            Assert.Equal("CU12", UPT2Code(80012, 0, after))
            Assert.Equal("CV12", UPT2Code(90012, 0, after))
            Assert.Equal("12", UPT2Code(7012, 0, after))
            ' Ortho maintenance (pCIK) counts get three digits from 2022, TAD from 2023.
            Assert.Equal("05", UPT2Code(5, 32707, after))
            Assert.Equal("005", UPT2Code(5, 32707, New Date(2022, 1, 1)))
            Assert.Equal("012", UPT2Code(512, 32766, New Date(2022, 1, 1)))
            Assert.Equal("05", UPT2Code(5, 32740, New Date(2022, 6, 1)))
            Assert.Equal("005", UPT2Code(5, 32740, New Date(2023, 1, 1)))
            Assert.Equal("12", UPT2Code(512, 0, after))
            ' A thousands digit of 5 takes A, B or C for 32761-32763, else a leading zero.
            Assert.Equal("12A", UPT2Code(5012, 32761, after))
            Assert.Equal("12B", UPT2Code(5012, 32762, after))
            Assert.Equal("12C", UPT2Code(5012, 32763, after))
            Assert.Equal("012", UPT2Code(5012, 0, after))
            ' Date zero (30-12-1899) counts as after the cut-off.
            Assert.Equal("P12", UPT2Code(3012, 0, New Date(1899, 12, 30)))
        Finally
            Thread.CurrentThread.CurrentCulture = culture
        End Try
    End Sub

    <Fact>
    Public Sub TariffCode2TrimmedExtendedCodeTakesTheFirstRuleThatFits()
        Assert.Equal("", TariffCode2TrimmedExtendedCode(Nothing))
        Assert.Equal("", TariffCode2TrimmedExtendedCode(""))
        Assert.Equal("ABCWRK01", TariffCode2TrimmedExtendedCode("abcWRK01"))
        Assert.Equal("ABC", TariffCode2TrimmedExtendedCode("ABC001"))
        Assert.Equal("AF10", TariffCode2TrimmedExtendedCode("AF1004"))
        Assert.Equal("V21X", TariffCode2TrimmedExtendedCode("V21X03"))
        Assert.Equal("V21XY", TariffCode2TrimmedExtendedCode("V21XY2"))
        Assert.Equal("C003", TariffCode2TrimmedExtendedCode(" c003 "))
        Assert.Equal("V21XY9Z", TariffCode2TrimmedExtendedCode("V21XY9Z"))
    End Sub

    <Fact>
    Public Sub PlacePreFixInFrontSwapsEachSideOfTheFirstDash()
        Assert.Equal("van den Berg", PlacePreFixInFront("Berg, van den"))
        Assert.Equal("van den Berg-van Dijk", PlacePreFixInFront("Berg, van den - Dijk, van"))
        Assert.Equal("Jansen-Pietersen", PlacePreFixInFront(" Jansen - Pietersen "))
        Assert.Equal("Jansen", PlacePreFixInFront("Jansen"))
        Assert.Equal("", PlacePreFixInFront("   "))
    End Sub

    <Fact>
    Public Sub FilteredFileNameBlanksForbiddenCharactersAndCutsAt245()
        Assert.Equal("a b c d e f", FilteredFileName("a\b/c:d*e?f"))
        Assert.Equal("12 3456-7", FilteredFileName("(12) 3456-7"))
        Assert.Equal("rapport pdf", FilteredFileName("rapport.pdf"))
        Assert.Equal("a b", FilteredFileName("a        b"))
        Assert.Equal(245, FilteredFileName(New String("x"c, 300)).Length)
        ' The cut comes before the trim.
        Assert.Equal(New String("x"c, 244), FilteredFileName(New String("x"c, 244) & "  " & New String("y"c, 20)))
    End Sub

    <Fact>
    Public Sub RequestTextLeavesOutWhatIsMissingAndWritesZeroCostsAsNull()
        SampleData.Fill()
        CurrentVerzekeringen = New List(Of Verzekering)
        Dim plan As New Plan
        plan.Behandelingen.Add(New PlanBehandeling With {.Code = "M01", .Keren = 1, .Honorarium = 0, .LaboratoryCosts = 0, .MaterialCosts = 0, .TechnicalCosts = 0})
        plan.Behandelingen.Add(New PlanBehandeling With {.Code = "R24", .Element = "36", .Keren = 1, .Honorarium = 9000, .LaboratoryCosts = 12000, .MaterialCosts = 350, .TechnicalCosts = 1500})
        CurrentPlannen = New List(Of Plan) From {plan}

        Dim treatmentPlan As JToken = JObject.Parse(GetPienRequest().ToJSONString(False, False))("treatmentPlan")
        Assert.Null(treatmentPlan("insurances"))
        Dim zero As JToken = treatmentPlan("transactions")(0)
        Assert.Equal(0, CInt(zero("unitPrice")))
        For Each name As String In {"laboratoryCosts", "materialCosts", "technicalCosts", "elementNumber", "partOfPlan"}
            Assert.Equal(JTokenType.Null, zero(name).Type)
        Next
        Dim costs As JToken = treatmentPlan("transactions")(1)
        Assert.Equal({12000, 350, 1500}, {CInt(costs("laboratoryCosts")), CInt(costs("materialCosts")), CInt(costs("technicalCosts"))})

        CurrentPlannen = New List(Of Plan)
        Assert.Empty(JObject.Parse(GetPienRequest().ToJSONString(False, False))("treatmentPlan")("transactions"))
        CurrentPlannen = Nothing
        Assert.Empty(JObject.Parse(GetPienRequest().ToJSONString(False, False))("treatmentPlan")("transactions"))
    End Sub
End Class
