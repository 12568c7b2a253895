''' <summary>
''' Plain data holder for one patient, with five read/write properties and no validation;
''' PienRequest creates an empty one in its constructor and, when building JSON, writes
''' GeboorteDatum as birthDate and Nummer as reference.
''' </summary>
Public Class Patient
    Private _PatientNr As String
    Private _Nummer As String
    Private _PdfPath As String
    ''' <summary>
    ''' Only the year, month and day of this value reach the JSON; any time part is dropped by the
    ''' hand-built date text.
    ''' </summary>
    Private _GeboorteDatum As Date
    Private _Geslacht As Integer

    Public Property PatientNr As String
        Get
            Return _PatientNr
        End Get
        Set(value As String)
            _PatientNr = value
        End Set
    End Property

    Public Property Nummer As String
        Get
            Return _Nummer
        End Get
        Set(value As String)
            _Nummer = value
        End Set
    End Property

    Public Property PdfPath As String
        Get
            Return _PdfPath
        End Get
        Set(value As String)
            _PdfPath = value
        End Set
    End Property

    Public Property GeboorteDatum As Date
        Get
            Return _GeboorteDatum
        End Get
        Set(value As Date)
            _GeboorteDatum = value
        End Set
    End Property

    Public Property Geslacht As Integer
        Get
            Return _Geslacht
        End Get
        Set(value As Integer)
            _Geslacht = value
        End Set
    End Property

End Class
