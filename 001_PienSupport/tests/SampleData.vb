<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Fills the back end's current patient, insurances and plans as the program does after reading
''' the practice database: a patient with two insurances, an open plan of three treatments and a
''' done plan of one. The module's state is shared, so the tests run one at a time.
''' </summary>
Friend Module SampleData
    Friend Sub Fill()
        CurrentPatient = New Patient With {.Nummer = "1234", .PatientNr = "P1234", .GeboorteDatum = New Date(1985, 3, 5)}
        CurrentVerzekeringen = New List(Of Verzekering) From {
            New Verzekering With {.Uzovi = "3311", .PakketCode = "AV-TOP", .StartDatum = New Date(2025, 1, 1), .EindDatum = New Date(2027, 12, 15)},
            New Verzekering With {.Uzovi = "0203", .PakketCode = "TAND 2", .StartDatum = New Date(2025, 1, 1), .EindDatum = New Date(2027, 12, 15)}
        }
        Dim open As New Plan With {.Id = 1}
        open.Behandelingen.Add(New PlanBehandeling With {.ItemID = 2, .Code = "V21", .Element = "16", .Keren = 1, .Honorarium = 4550, .TreatmentDate = New Date(2026, 3, 5), .PartOfPlan = "BG-1"})
        open.Behandelingen.Add(New PlanBehandeling With {.ItemID = 1, .Code = "C003", .Element = "11", .Keren = 1, .Honorarium = 2599, .MaterialCosts = 1250, .TreatmentDate = New Date(2026, 3, 5), .PartOfPlan = "BG-1"})
        open.Behandelingen.Add(New PlanBehandeling With {.ItemID = 1, .Code = "X10", .Element = "21", .Keren = 2, .Honorarium = 1800, .TreatmentDate = New Date(2026, 3, 5), .PartOfPlan = "BG-1"})
        Dim done As New Plan With {.Id = 2}
        done.Behandelingen.Add(New PlanBehandeling With {.ItemID = 3, .Code = "M01", .Keren = 1, .Honorarium = 2000, .TreatmentDate = New Date(2026, 2, 10), .IsDone = True})
        CurrentPlannen = New List(Of Plan) From {open, done}
    End Sub

    ''' <summary>
    ''' An unsigned token with the given payload, in the three base64url parts of a JWT.
    ''' </summary>
    Friend Function Jwt(payload As String) As String
        Dim part As String = Convert.ToBase64String(Text.Encoding.UTF8.GetBytes(payload)).TrimEnd("="c).Replace("+"c, "-"c).Replace("/"c, "_"c)
        Return "eyJhbGciOiJub25lIn0." & part & ".c2lnbmF0dXJl"
    End Function
End Module
