' Opens the current user's personal certificate store once, when constructed, and then searches it
' for a certificate by friendly name.
Imports System.Security.Cryptography.X509Certificates

Public Class PienX509CertificateRetriever
    Private ReadOnly _store As X509Store
    Private ReadOnly _friendlyName As String
    
    Public Sub New(friendlyName As String)
        _store = New X509Store("MY", StoreLocation.CurrentUser)
        _friendlyName = friendlyName
        ' OpenExistingOnly makes construction fail if the store does not already exist.
        _store.Open(OpenFlags.OpenExistingOnly)
    End Sub

    Public Function Retrieve() As X509Certificate2
        Dim certificateEnumerator As X509Certificate2Enumerator = _store.Certificates.GetEnumerator()
        While certificateEnumerator.MoveNext()
            Dim cert As X509Certificate2 = certificateEnumerator.Current
            ' The comparison is exact and case-sensitive, and the first match in enumeration order
            ' wins.
            If cert.FriendlyName.Equals(_friendlyName) Then
                Return cert
            End If
        End While
        ' Nothing signals that no certificate matched.
        Return Nothing
    End Function
End Class
