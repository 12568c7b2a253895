Imports System.Security.Cryptography.X509Certificates

''' <summary>
''' A self-signed certificate of the tests' own (client-test.cer): under Mono a certificate's
''' FriendlyName is always empty, so the store lookup by name finds nothing here.
''' </summary>
Friend Module TestCertificate
    Friend Function Make() As X509Certificate2
        Return New X509Certificate2(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "client-test.cer"))
    End Function
End Module
