Imports System.Formats.Asn1
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates

''' <summary>
''' CRL distribution points extension (2.5.29.31). Throws CryptographicException when it is
''' malformed or names no distribution point.
''' </summary>
Public Class X509CrlDistribPointExtension
    Inherits X509Extension

    Public Sub New(ByVal extension As X509Extension)
        MyBase.New(extension, extension.Critical)

        Dim pontos As Integer = 0
        Try
            Dim lista As AsnReader = New AsnReader(extension.RawData, AsnEncodingRules.DER).ReadSequence()
            While lista.HasData
                ' DistributionPoint: its name, when present, is the first field, tagged [0].
                Dim ponto As AsnReader = lista.ReadSequence()
                If ponto.HasData AndAlso ponto.PeekTag().HasSameClassAndValue(New Asn1Tag(TagClass.ContextSpecific, 0)) Then
                    pontos += 1
                End If
            End While
        Catch ex As Exception
            Throw New CryptographicException("Extensão CRLDistributionPoints inválida: " & ex.Message, ex)
        End Try

        If pontos = 0 Then
            Throw New CryptographicException("Extensão CRLDistributionPoints sem ponto de distribuição")
        End If
    End Sub

End Class
