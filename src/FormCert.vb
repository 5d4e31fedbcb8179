' Lists the current user's personal certificates in a list view and shows the details of the
' selected one. The constructor fills the list with one row per certificate (subject, issuer,
' expiry, serial number). The show button passes the selected row's subject to
' GetCertificateBySubject, which reopens the store and returns the first certificate with that
' exact subject.
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates

Public Class FormCert


    Public Sub New()
        InitializeComponent()
        ' Runs after InitializeComponent, because lvCert must already exist to receive rows.
        LoadCertificates()
    End Sub

    ''' <summary>
    ''' Load all local installed certificates into the list
    ''' </summary>
    ''' <remarks>Uses the currentuser store</remarks>
    Public Sub LoadCertificates()

        Dim certStore As New X509Store("My", StoreLocation.CurrentUser)
        certStore.Open(OpenFlags.OpenExistingOnly)

        Dim certificateCollection As X509Certificate2Collection = certStore.Certificates
        Dim loadCertificate As X509Certificate2
        Dim item As ListViewItem
        For Each loadCertificate In certificateCollection

            item = New ListViewItem
            ' The subject becomes the row's text, and the show button later uses it as the lookup
            ' key.
            item.Text = loadCertificate.Subject
            item.SubItems.Add(loadCertificate.Issuer)
            item.SubItems.Add(loadCertificate.NotAfter.ToString)
            item.SubItems.Add(loadCertificate.SerialNumber)

            lvCert.Items.Add(item)

        Next

        certStore.Close()

    End Sub

#Region "Assinatura Digital XML"

    ''' <summary>
    ''' Returns an instance to the installed certificate with the given subject
    ''' </summary>
    Public Function GetCertificateBySubject(ByVal CertificateSubject As String) As X509Certificate2

        Dim returnCertificate As X509Certificate2 = Nothing
        Dim certStore As New X509Store("My", StoreLocation.CurrentUser)

        Try
            certStore.Open(OpenFlags.OpenExistingOnly)

            Dim certificateCollection As X509Certificate2Collection = certStore.Certificates
            Dim loadCertificate As X509Certificate2

            For Each loadCertificate In certificateCollection
                'Checks if the certificate has the requested subject

                If loadCertificate.Subject = CertificateSubject Then
                    returnCertificate = loadCertificate
                    Exit For
                End If

            Next

            If returnCertificate Is Nothing Then
                Throw New CryptographicException("O Certificado não foi localizado. Nome do Certificado: " + CertificateSubject)
            End If

        Finally
            ' The Finally block closes the store even when no match is found and the exception is
            ' thrown.
            certStore.Close()
        End Try

        Return returnCertificate

    End Function

#End Region

    Private Sub btnShowCert_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnShowCert.Click
        If lvCert.SelectedItems.Count > 0 Then

            ' SubItems(0) is the row's own text, that is, the subject set in LoadCertificates.
            Dim cert As X509Certificate2 = GetCertificateBySubject(lvCert.SelectedItems(0).SubItems(0).Text)
            X509Certificate2UI.DisplayCertificate(cert)
        End If
    End Sub
End Class
