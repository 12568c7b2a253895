''' <summary>
''' Holds one insurance policy as plain read/write properties; PienRequest writes Uzovi and
''' PakketCode inside a packageIdentifier object and writes the two dates as startDate and endDate.
''' </summary>
Public Class Verzekering
    Private _Type As String
    ''' <summary>
    ''' Copied verbatim between quotes as packageCode, next to Uzovi as uzovi.
    ''' </summary>
    Private _PakketCode As String
    Private _Uzovi As String
    Private _LabelCode As String
    Private _Verzekerdenummer As String
    ''' <summary>
    ''' Only the date part is written, as an unpadded year and a zero-padded month and day; an unset
    ''' value keeps the Date default and is still written, not left out.
    ''' </summary>
    Private _StartDatum As Date
    Private _EindDatum As Date

    Public Property Type As String
        Get
            Return _Type
        End Get
        Set(value As String)
            _Type = value
        End Set
    End Property

    Public Property PakketCode As String
        Get
            Return _PakketCode
        End Get
        Set(value As String)
            _PakketCode = value
        End Set
    End Property

    Public Property Uzovi As String
        Get
            Return _Uzovi
        End Get
        Set(value As String)
            _Uzovi = value
        End Set
    End Property

    Public Property LabelCode As String
        Get
            Return _LabelCode
        End Get
        Set(value As String)
            _LabelCode = value
        End Set
    End Property

    Public Property Verzekerdenummer As String
        Get
            Return _Verzekerdenummer
        End Get
        Set(value As String)
            _Verzekerdenummer = value
        End Set
    End Property

    Public Property StartDatum As Date
        Get
            Return _StartDatum
        End Get
        Set(value As Date)
            _StartDatum = value
        End Set
    End Property

    Public Property EindDatum As Date
        Get
            Return _EindDatum
        End Get
        Set(value As Date)
            _EindDatum = value
        End Set
    End Property
End Class
