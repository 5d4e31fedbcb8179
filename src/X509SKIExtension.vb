Imports System.Security.Cryptography.X509Certificates

''' <summary>
''' Subject key identifier extension (2.5.29.14), read by the framework's own class.
''' </summary>
Public Class X509SKIExtension
    Inherits X509Extension

    Private sSKI As String

    Public Sub New(ByVal extension As X509Extension)
        MyBase.New(extension, extension.Critical)
        sSKI = New X509SubjectKeyIdentifierExtension(extension, extension.Critical).SubjectKeyIdentifier
    End Sub

    ''' <summary>
    ''' The identifier in hex.
    ''' </summary>
    ReadOnly Property SKI() As String
        Get
            Return sSKI
        End Get
    End Property

End Class
