' Builds the JSON body of a treatment-plan request by hand with a StringBuilder, from a patient, a
' list of insurances and a list of plans. ToJSONString writes the fixed header and the patient and
' insurance blocks itself, then asks each Plan for its treatments, and each Plan asks each
' PlanBehandeling for one object. These writers share a convention: each treatment object is
' opened but left unclosed, and whoever writes the next element or ends the array supplies the
' closing brace. Treatments from every plan end up in one flat transactions array.
Imports System.Text

Public Class PienRequest

    Private _Software As Software
    Private _Patient As Patient
    Private _Verzekeringen As List(Of Verzekering)
    Private _Plannen As List(Of Plan)

    Public Property Software As Software
        Get
            Return _Software
        End Get
        Set(value As Software)
            _Software = value
        End Set
    End Property

    Public Property Patient As Patient
        Get
            Return _Patient
        End Get
        Set(value As Patient)
            _Patient = value
        End Set
    End Property

    Public Property Verzekeringen As List(Of Verzekering)
        Get
            Return _Verzekeringen
        End Get
        Set(value As List(Of Verzekering))
            _Verzekeringen = value
        End Set
    End Property

    Public Property Plannen As List(Of Plan)
        Get
            Return _Plannen
        End Get
        Set(value As List(Of Plan))
            _Plannen = value
        End Set
    End Property


    ''' <summary>
    ''' Starts each child object and list empty rather than Nothing, so ToJSONString can read
    ''' Verzekeringen.Count without a check; if a caller later assigns Nothing to Verzekeringen,
    ''' that read throws.
    ''' </summary>
    Public Sub New()
        Me.Software = New Software
        Me.Patient = New Patient
        Me.Verzekeringen = New List(Of Verzekering)
        Me.Plannen = New List(Of Plan)
    End Sub

    ''' <summary>
    ''' With bOnlyPolicy, the transactions array is always empty and SortOrderMeldaVik has no
    ''' effect. String values are placed between quotes exactly as they are, so they must not
    ''' contain a double quote or a backslash.
    ''' </summary>
    Public Function ToJSONString(bOnlyPolicy As Boolean, SortOrderMeldaVik As Boolean) As String
        Dim bResult As New StringBuilder
        Dim sQuote As String = ControlChars.Quote
        ' Becomes True once an element of the current array has been written, so the "},"
        ' separator goes before every element except the first; it is reset before each array.
        Dim bFirst As Boolean = False

        Dim sStep As String = "   "

        With bResult
            .AppendLine("{")
            ' The requestId and both requestOptions values are literals written the same on every
            ' call; orderTreatments stays DESCENDING whatever SortOrderMeldaVik is.
            .AppendLine(sStep & sQuote & "requestId" & sQuote & ":" & sQuote & "12345" & sQuote & ",")
            .AppendLine(sStep & sQuote & "requestOptions" & sQuote & ":{")
            .AppendLine(sStep & sStep & sStep & sQuote & "showDateHeader" & sQuote & ":true,")
            .AppendLine(sStep & sStep & sStep & sQuote & "orderTreatments" & sQuote & ":" & sQuote & "DESCENDING" & sQuote)
            .AppendLine(sStep & sStep & "},")
            .AppendLine(sStep & sQuote & "treatmentPlan" & sQuote & ":{")
            ' When Patient is Nothing the patient object is skipped; its block ends with a comma
            ' because a transactions member always follows.
            If Me.Patient IsNot Nothing Then
                .AppendLine(sStep & sStep & sQuote & "patient" & sQuote & ":{")
                ' Month and day are zero-padded by Format while the year is written as is, so
                ' month 3 and day 7 become "-03-07".
                .AppendLine(sStep & sStep & sStep & sQuote & "birthDate" & sQuote & ":" & sQuote & Me.Patient.GeboorteDatum.Year & "-" & Format(Me.Patient.GeboorteDatum.Month, "00") & "-" & Format(Me.Patient.GeboorteDatum.Day, "00") & sQuote & ",")
                .AppendLine(sStep & sStep & sStep & sQuote & "reference" & sQuote & ":" & sQuote & Me.Patient.Nummer & sQuote)
                .AppendLine(sStep & sStep & "},")
            End If


            ' An empty insurance list leaves out the insurances key entirely instead of writing an
            ' empty array.
            If Me.Verzekeringen.Count > 0 Then
                .AppendLine(sStep & sStep & sQuote & "insurances" & sQuote & ":[")
                bFirst = False
                For Each Verzekering As Verzekering In Me.Verzekeringen
                    If bFirst Then
                        .AppendLine(sStep & sStep & sStep & "},")
                    End If
                    .AppendLine(sStep & sStep & sStep & "{")
                    .AppendLine(sStep & sStep & sStep & sStep & sQuote & "packageIdentifier" & sQuote & ":{")
                    .AppendLine(sStep & sStep & sStep & sStep & sStep & sQuote & "uzovi" & sQuote & ":" & sQuote & Verzekering.Uzovi & sQuote & ",")
                    .AppendLine(sStep & sStep & sStep & sStep & sStep & sQuote & "packageCode" & sQuote & ":" & sQuote & Verzekering.PakketCode & sQuote)
                    .AppendLine(sStep & sStep & sStep & sStep & "},")
                    .AppendLine(sStep & sStep & sStep & sStep & sQuote & "startDate" & sQuote & ":" & sQuote & Verzekering.StartDatum.Year & "-" & Format(Verzekering.StartDatum.Month, "00") & "-" & Format(Verzekering.StartDatum.Day, "00") & sQuote & ",")
                    .AppendLine(sStep & sStep & sStep & sStep & sQuote & "endDate" & sQuote & ":" & sQuote & Verzekering.EindDatum.Year & "-" & Format(Verzekering.EindDatum.Month, "00") & "-" & Format(Verzekering.EindDatum.Day, "00") & sQuote)
                    bFirst = True
                Next
                ' Closes the last insurance object; bFirst is True here because the loop ran at
                ' least once.
                If bFirst Then .AppendLine(sStep & sStep & sStep & "}")
                .AppendLine(sStep & sStep & "],")
                bFirst = False
            End If

            If bOnlyPolicy Then
                .AppendLine(sStep & sStep & sQuote & "transactions" & sQuote & ":[]")
            Else

                ' A Nothing or empty plan list gives the same empty transactions array as
                ' bOnlyPolicy.
                If Me.Plannen IsNot Nothing Then
                    If Me.Plannen.Count > 0 Then
                        .AppendLine(sStep & sStep & sQuote & "transactions" & sQuote & ":[")
                        bFirst = False
                        For Each Plan As Plan In Me.Plannen
                            ' Each Plan leaves its last treatment open, so this "}," closes it and
                            ' joins the next plan's treatments into the same array; plans with 2
                            ' and 1 treatments give three objects.
                            If bFirst Then
                                .AppendLine(sStep & sStep & sStep & "},")
                            End If
                            .Append(Plan.ToJSONString(SortOrderMeldaVik))
                            bFirst = True
                        Next
                        ' Closes the final treatment left open by the last Plan; the array then
                        ' ends without a comma because transactions is the last member of
                        ' treatmentPlan.
                        If bFirst Then .AppendLine(sStep & sStep & sStep & "}")
                        .AppendLine(sStep & sStep & "]")
                    Else
                        .AppendLine(sStep & sStep & sQuote & "transactions" & sQuote & ":[]")
                    End If
                Else
                    .AppendLine(sStep & sStep & sQuote & "transactions" & sQuote & ":[]")
                End If

            End If
            .AppendLine(sStep & "}")
            .AppendLine("}")
        End With

        Return bResult.ToString

    End Function

End Class
