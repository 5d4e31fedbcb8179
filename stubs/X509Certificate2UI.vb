' Stand-in for the Windows certificate viewer, X509Certificate2UI.DisplayCertificate, which Mono
' does not implement (it throws NotImplementedException). Being in the root namespace, this class
' is found by FormCert before its Imports; it shows the certificate's details as text in a dialog.
Imports System.Security.Cryptography.X509Certificates

Public Class X509Certificate2UI

    Public Shared Sub DisplayCertificate(ByVal certificate As X509Certificate2)
        MessageBox.Show(certificate.ToString(True), "Certificado", MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub

End Class
