''' <summary>
''' Converts the globally held current patient, insurance packages and treatment plans into one
''' ZorgSomUpdatePatientDto. BuildZorgSomRequest is the entry point and calls one private mapper per
''' section. The plan and history mappers read the same plans and split treatments by IsDone. Each
''' mapper catches its own exceptions and returns whatever it had built so far, and the builder does
''' the same, so a failure yields a partly filled request rather than an error. The
''' sortOrderMeldaVik flag is passed down to both treatment mappers and orders treatments by ItemID,
''' then by Element descending.
''' </summary>
Public Module ZorgSomMapper

    ''' <summary>
    ''' Reads CurrentPatient, CurrentVerzekeringen and CurrentPlannen, so these must be loaded
    ''' before the call.
    ''' </summary>
    Public Function BuildZorgSomRequest(onlyPolicy As Boolean, sortOrderMeldaVik As Boolean) As ZorgSomUpdatePatientDto
        Dim dto As New ZorgSomUpdatePatientDto
        Try
            dto.patient = MapPatient(CurrentPatient)

            ' on charge les infos pakket
            dto.pakketcodes = MapPakketten(CurrentVerzekeringen)

            ' On récupère les infos du plan
            ' Open treatments go to plans and done ones to history. Both read the same
            ' CurrentPlannen, so each treatment lands in exactly one of the two.
            dto.plans = MapPlannen(CurrentPlannen, sortOrderMeldaVik)

            ' on charge l'historique
            dto.history = MapHistory(CurrentPlannen, sortOrderMeldaVik)

            dto.webhook_url = ""

        Catch ex As Exception
            Dim debugFullMessage As String = String.Format("Error in BuildZorgSomRequest: {0}", ex.Message)
        End Try
        ' Returned even after an exception, with any section not yet assigned left at its default
        ' value.
        Return dto
    End Function

    Private Function MapPatient(src As Patient) As ZorgSomPatientDto
        ' Left unassigned, so if src is Nothing or formatting throws, the method returns Nothing.
        Dim retval As ZorgSomPatientDto
        Try
            ' Dates are sent as text such as 1985-03-07.
            retval = New ZorgSomPatientDto With {
                .id = src.Nummer,
                .date_of_birth = src.GeboorteDatum.ToString("yyyy-MM-dd")
            }
        Catch ex As Exception
            Dim debugFullMessage As String = String.Format("Error in MapPatient: {0}", ex.Message)
        End Try
        Return retval
    End Function

    Private Function MapPakketten(src As IList(Of Verzekering)) As IList(Of ZorgSomPakketDto)
        Dim retval As New List(Of ZorgSomPakketDto)
        Try
            ' One package per insurance, in list order; if a later item throws, the packages added
            ' before it are still returned.
            For Each pakket In src
                Dim somPakket As New ZorgSomPakketDto With {
                    .UZOVI = pakket.Uzovi,
                    .Pakketcode = pakket.PakketCode,
                    .Ingangsdatum = pakket.StartDatum.ToString("yyyy-MM-dd")
                }
                retval.Add(somPakket)
            Next
        Catch ex As Exception
            Dim debugFullMessage As String = String.Format("Error in MapPakketten: {0}", ex.Message)
        End Try
        Return retval
    End Function

    Private Function MapPlannen(src As IList(Of Plan), sortOrderMeldaVik As Boolean) As Dictionary(Of String, IList(Of ZorgSomPlanLineDto))
        Dim map As New Dictionary(Of String, IList(Of ZorgSomPlanLineDto))
        ' Counts only plans that produced at least one open line, so the keys stay contiguous.
        Dim index As Integer = 0
        Try
            For Each plan In src
                Dim behandelingen As IEnumerable(Of PlanBehandeling) = plan.Behandelingen
                If sortOrderMeldaVik Then
                    ' Element is compared as a string here, so descending order puts "9" before
                    ' "10".
                    behandelingen = behandelingen.OrderBy(Function(b) b.ItemID).ThenByDescending(Function(b) b.Element)
                End If
                Dim lines = New List(Of ZorgSomPlanLineDto)
                For Each behandeling In behandelingen
                    If Not behandeling.IsDone Then
                        Dim elements = New List(Of Integer)
                        Dim elementNr As Integer
                        ' A blank or non-numeric element gives an empty elements list rather than
                        ' an error.
                        If Not String.IsNullOrWhiteSpace(behandeling.Element) AndAlso Integer.TryParse(behandeling.Element, elementNr) Then
                            elements.Add(elementNr)
                        End If
                        ' Amounts are divided by 100, so 4550 becomes 45.50.
                        Dim honorariumEuro As Decimal = Decimal.Divide(New Decimal(behandeling.Honorarium), New Decimal(100))
                        Dim materialeEuro As Decimal = Decimal.Divide(New Decimal(behandeling.MaterialCosts), New Decimal(100))
                        Dim line As New ZorgSomPlanLineDto With {
                            .treatment_code = behandeling.Code,
                            .elements = elements,
                            .treatment_cost = honorariumEuro,
                            .material_cost = materialeEuro,
                            .quantity = behandeling.Keren
                        }
                        lines.Add(line)
                    End If
                Next
                ' Plans without open treatments get no key; for example, plans A (open), B (all
                ' done) and C (open) map to keys "0" and "1".
                If lines.Count > 0 Then
                    map.Add(index.ToString, lines)
                    index += 1
                End If
            Next
        Catch ex As Exception
            ' On an exception the plans already added are returned, but the lines of the plan
            ' being mapped are lost.
            Dim debugFullMessage As String = String.Format("Error in MapPlannen: {0}", ex.Message)
        End Try
        Return map
    End Function

    ''' <summary>
    ''' Done treatments from all plans are flattened into one list, each with its own treatment
    ''' date, with elements and costs derived as in MapPlannen.
    ''' </summary>
    Private Function MapHistory(src As IList(Of Plan), sortOrderMeldaVik As Boolean) As List(Of ZorgSomHistoryDto)
        Dim retval As New List(Of ZorgSomHistoryDto)
        Try
            For Each plan In src
                Dim behandelingen As IEnumerable(Of PlanBehandeling) = plan.Behandelingen
                If sortOrderMeldaVik Then
                    behandelingen = plan.Behandelingen.OrderBy(Function(b) b.ItemID).ThenByDescending(Function(b) b.Element)
                End If
                For Each behandeling In behandelingen
                    If behandeling.IsDone Then
                        Dim elements = New List(Of Integer)
                        Dim elementNr As Integer
                        If Not String.IsNullOrWhiteSpace(behandeling.Element) AndAlso Integer.TryParse(behandeling.Element, elementNr) Then
                            elements.Add(elementNr)
                        End If
                        Dim honorariumEuro As Decimal = Decimal.Divide(New Decimal(behandeling.Honorarium), New Decimal(100))
                        Dim materialeEuro As Decimal = Decimal.Divide(New Decimal(behandeling.MaterialCosts), New Decimal(100))
                        Dim line As New ZorgSomHistoryDto With {
                            .treatment_code = behandeling.Code,
                            .elements = elements,
                            .treatment_cost = honorariumEuro,
                            .material_cost = materialeEuro,
                            .quantity = behandeling.Keren,
                            .date = behandeling.TreatmentDate.ToString("yyyy-MM-dd")
                        }
                        ' Lines go straight into the result, so an exception keeps every line
                        ' mapped before it.
                        retval.Add(line)
                    End If
                Next
            Next
        Catch ex As Exception
            Dim debugFullMessage As String = String.Format("Error in MapHistory: {0}", ex.Message)
        End Try
        Return retval
    End Function

End Module
