''' <summary>
''' Holds four strings about a software product as plain read/write properties with no checks;
''' PienRequest creates an empty instance in its constructor, so its Software property is not
''' Nothing unless a caller assigns Nothing.
''' </summary>
Public Class Software
    Private _Leverancier As String
    Private _Naam As String
    Private _Versie As String
    Private _PienInterface As String

    Public Property Leverancier As String
        Get
            Return _Leverancier
        End Get
        Set(value As String)
            _Leverancier = value
        End Set
    End Property

    Public Property Naam As String
        Get
            Return _Naam
        End Get
        Set(value As String)
            _Naam = value
        End Set
    End Property

    Public Property Versie As String
        Get
            Return _Versie
        End Get
        Set(value As String)
            _Versie = value
        End Set
    End Property

    Public Property PienInterface As String
        Get
            Return _PienInterface
        End Get
        Set(value As String)
            _PienInterface = value
        End Set
    End Property
End Class
