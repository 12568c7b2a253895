' Holds one treatment line and writes it as a single JSON object for the transactions array.
' ToJSONString opens the object but never closes it; Plan and PienRequest write "}," between
' objects and "}" after the last, so the text is valid JSON only inside that sequence. String
' values go into the text unescaped.
Imports System.Text

Public Class PlanBehandeling
    ''' <summary>
    ''' Primary, ascending sort key that Plan uses when SortOrderMeldaVik is set.
    ''' </summary>
    Private _ItemID As Integer
    Private _Code As String
    ''' <summary>
    ''' Secondary sort key, compared as a string in descending order, so "9" comes before "11"; an
    ''' empty or Nothing value is written as JSON null.
    ''' </summary>
    Private _Element As String
    Private _Kaak As Integer
    Private _Voorloopcode As String
    Private _Machtiging As Boolean
    Private _Gedeclareerd As Boolean
    Private _Honorarium As Integer
    Private _Keren As Integer
    ''' <summary>
    ''' A value of zero is written as null, as with MaterialCosts and TechnicalCosts; any other
    ''' value, negative ones included, is written as a bare integer.
    ''' </summary>
    Private _LaboratoryCosts As Integer
    Private _TreatmentDate As Date
    Private _MaterialCosts As Integer
    Private _TechnicalCosts As Integer
    Private _AGB As String
    Private _IsDone As Boolean
    ''' <summary>
    ''' Written as a quoted string, or as null when it is empty or Nothing.
    ''' </summary>
    Private _PartOfPlan As String
    Private _Accident As Boolean

    Public Property ItemID As Integer
        Get
            Return _ItemID
        End Get
        Set(value As Integer)
            _ItemID = value
        End Set
    End Property
    Public Property Code As String
        Get
            Return _Code
        End Get
        Set(value As String)
            _Code = value
        End Set
    End Property

    Public Property Element As String
        Get
            Return _Element
        End Get
        Set(value As String)
            _Element = value
        End Set
    End Property

    Public Property Kaak As Integer
        Get
            Return _Kaak
        End Get
        Set(value As Integer)
            _Kaak = value
        End Set
    End Property

    Public Property Voorloopcode As String
        Get
            Return _Voorloopcode
        End Get
        Set(value As String)
            _Voorloopcode = value
        End Set
    End Property
    Public Property Machtiging As Boolean
        Get
            Return _Machtiging
        End Get
        Set(value As Boolean)
            _Machtiging = value
        End Set
    End Property
    Public Property Gedeclareerd As Boolean
        Get
            Return _Gedeclareerd
        End Get
        Set(value As Boolean)
            _Gedeclareerd = value
        End Set
    End Property
    Public Property Honorarium As Integer
        Get
            Return _Honorarium
        End Get
        Set(value As Integer)
            _Honorarium = value
        End Set
    End Property
    Public Property Keren As Integer
        Get
            Return _Keren
        End Get
        Set(value As Integer)
            _Keren = value
        End Set
    End Property

    Public Property LaboratoryCosts As Integer
        Get
            Return _LaboratoryCosts
        End Get
        Set(value As Integer)
            _LaboratoryCosts = value
        End Set
    End Property

    Public Property TreatmentDate As Date
        Get
            Return _TreatmentDate
        End Get
        Set(value As Date)
            _TreatmentDate = value
        End Set
    End Property

    Public Property MaterialCosts As Integer
        Get
            Return _MaterialCosts
        End Get
        Set(value As Integer)
            _MaterialCosts = value
        End Set
    End Property

    Public Property TechnicalCosts As Integer
        Get
            Return _TechnicalCosts
        End Get
        Set(value As Integer)
            _TechnicalCosts = value
        End Set
    End Property

    Public Property AGB As String
        Get
            Return _AGB
        End Get
        Set(value As String)
            _AGB = value
        End Set
    End Property


    Public Property IsDone As Boolean
        Get
            Return _IsDone
        End Get
        Set(value As Boolean)
            _IsDone = value
        End Set
    End Property

    Public Property PartOfPlan As String
        Get
            Return _PartOfPlan
        End Get
        Set(value As String)
            _PartOfPlan = value
        End Set
    End Property

    Public Property Accident As Boolean
        Get
            Return _Accident
        End Get
        Set(value As Boolean)
            _Accident = value
        End Set
    End Property

    ''' <summary>
    ''' Produces lines indented three and four units deep so they nest under the transactions array;
    ''' every member line except the last ends with a comma.
    ''' </summary>
    Public Function ToJSONString() As String

        Dim bResult As New StringBuilder
        Dim sQuote As String = ControlChars.Quote
        Dim sStep As String = "   "

        With bResult
            .AppendLine(sStep & sStep & sStep & "{")
            ' The date is built by hand like the other dates: the year is unpadded, and month and
            ' day are zero-padded, so month 3 and day 7 end in "-03-07".
            .AppendLine(sStep & sStep & sStep & sStep & sQuote & "date" & sQuote & ":" & sQuote & Me.TreatmentDate.Year & "-" & Format(Me.TreatmentDate.Month, "00") & "-" & Format(Me.TreatmentDate.Day, "00") & sQuote & ",")
            ' Booleans are mapped to lowercase literals because VB turns True into "True", which
            ' JSON does not accept.
            .AppendLine(sStep & sStep & sStep & sStep & sQuote & "done" & sQuote & ": " & If(Me.IsDone, "true", "false") & ",")
            .AppendLine(sStep & sStep & sStep & sStep & sQuote & "accident" & sQuote & ": " & If(Me.Accident, "true", "false") & ",")
            .AppendLine(sStep & sStep & sStep & sStep & sQuote & "authorized" & sQuote & ": " & If(Me.Machtiging, "true", "false") & ",")
            ' In VB, a comparison with "" is also true for Nothing, so an unset Element becomes
            ' null instead of throwing.
            .AppendLine(sStep & sStep & sStep & sStep & sQuote & "elementNumber" & sQuote & ":" & If(Me.Element = "", "null", sQuote & Me.Element & sQuote) & ",")
            .AppendLine(sStep & sStep & sStep & sStep & sQuote & "partOfPlan" & sQuote & ":" & If(Me.PartOfPlan = "", "null", sQuote & Me.PartOfPlan & sQuote) & ",")
            ' jawType is written as a bare number, so it is 0 when Kaak was never set.
            .AppendLine(sStep & sStep & sStep & sStep & sQuote & "jawType" & sQuote & ":" & Me.Kaak & ",")
            .AppendLine(sStep & sStep & sStep & sStep & sQuote & "product" & sQuote & ": {")
            .AppendLine(sStep & sStep & sStep & sStep & sStep & sQuote & "careType" & sQuote & ":" & sQuote & "MZ" & sQuote & ",")
            ' Code must be set, because calling ToString on Nothing throws a
            ' NullReferenceException.
            .AppendLine(sStep & sStep & sStep & sStep & sStep & sQuote & "productCode" & sQuote & ":" & sQuote & Me.Code.ToString & sQuote)
            .AppendLine(sStep & sStep & sStep & sStep & "},")
            ' quantity and unitPrice are always written as numbers, even when zero, unlike the
            ' three cost fields below.
            .AppendLine(sStep & sStep & sStep & sStep & sQuote & "quantity" & sQuote & ":" & Me.Keren & ",")
            .AppendLine(sStep & sStep & sStep & sStep & sQuote & "unitPrice" & sQuote & ":" & Me.Honorarium & ",")
            If Me.LaboratoryCosts = 0 Then
                .AppendLine(sStep & sStep & sStep & sStep & sQuote & "laboratoryCosts" & sQuote & ":null,")
            Else
                .AppendLine(sStep & sStep & sStep & sStep & sQuote & "laboratoryCosts" & sQuote & ":" & Me.LaboratoryCosts & ",")
            End If
            If Me.MaterialCosts = 0 Then
                .AppendLine(sStep & sStep & sStep & sStep & sQuote & "materialCosts" & sQuote & ":null,")
            Else
                .AppendLine(sStep & sStep & sStep & sStep & sQuote & "materialCosts" & sQuote & ":" & Me.MaterialCosts & ",")
            End If
            If Me.TechnicalCosts = 0 Then
                ' technicalCosts is the last member, so neither branch ends with a comma; the
                ' caller adds the closing brace.
                .AppendLine(sStep & sStep & sStep & sStep & sQuote & "technicalCosts" & sQuote & ":null")
            Else
                .AppendLine(sStep & sStep & sStep & sStep & sQuote & "technicalCosts" & sQuote & ":" & Me.TechnicalCosts)
            End If
        End With


        Return bResult.ToString

    End Function

End Class
