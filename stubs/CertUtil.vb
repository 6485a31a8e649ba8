' Stand-in for WSESimpleTCPDLL.CertUtil: only the member that CriptografiaID calls.
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates

Namespace WSESimpleTCPDLL

    Public Class CertUtil

        ''' <summary>
        ''' Returns a provider that holds the certificate's own RSA public key.
        ''' </summary>
        Public Shared Function GetCertPublicKey(ByVal cert As X509Certificate) As RSACryptoServiceProvider
            Dim prov As New RSACryptoServiceProvider()
            prov.ImportParameters(New X509Certificate2(cert).GetRSAPublicKey().ExportParameters(False))
            Return prov
        End Function

    End Class

End Namespace
