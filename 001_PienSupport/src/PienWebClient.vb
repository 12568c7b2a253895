Imports System.Net
Imports System.Security.Cryptography.X509Certificates

Public Class PienWebClient
    Inherits WebClient
    ''' <summary>
    ''' Set once by the constructor and attached to every request this client builds.
    ''' </summary>
    private ReadOnly _x509Certificate As X509Certificate2
    
    Public Sub New(x509Certificate As X509Certificate2)
        _x509Certificate = x509Certificate
    End Sub
    ''' <summary>
    ''' Every request from this client becomes a certificate-bearing form POST, whichever WebClient
    ''' method is called.
    ''' </summary>
    Protected Overrides Function GetWebRequest(address As Uri) As WebRequest
        ' CType throws InvalidCastException if the base returns a non-HTTP request, such as for a
        ' file URI.
        Dim request As HttpWebRequest = CType(MyBase.GetWebRequest(address), HttpWebRequest)
        request.ClientCertificates.Add(_x509Certificate)
        request.Method = "POST"
        request.ContentType = "application/x-www-form-urlencoded"
        Return request
    End Function
    ''' <summary>
    ''' Goes through the override, so the returned request already carries the certificate, the POST
    ''' method and the form content type.
    ''' </summary>
    Function GetHttpWebRequest(address As Uri) As HttpWebRequest
        Return CType(GetWebRequest(address), HttpWebRequest)
    End Function
End Class
