Imports System.Formats.Asn1
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates

''' <summary>
''' Subject alternative name extension (2.5.29.17) read for the company's CNPJ, the otherName
''' whose type-id is 2.16.76.1.3.3. Throws CryptographicException when the extension cannot be
''' parsed or holds no such name.
''' </summary>
Public Class X509CnpjExtension
    Inherits X509Extension

    ''' <summary>
    ''' Stays empty until a type-id 2.16.76.1.3.3 otherName is found; the loop stops at the first
    ''' match, and the constructor throws while it is still empty, so any built instance has a
    ''' non-empty value.
    ''' </summary>
    Private sCnpj As String = ""

    Public Sub New(ByVal extension As X509Extension)
        MyBase.New(extension, extension.Critical)

        Try
            ' RawData is the extension value, a DER GeneralNames SEQUENCE; ReadSequence unwraps it
            ' so each loop pass reads one GeneralName.
            Dim nomes As AsnReader = New AsnReader(extension.RawData, AsnEncodingRules.DER).ReadSequence()
            While nomes.HasData AndAlso sCnpj = ""
                Dim tag As Asn1Tag = nomes.PeekTag()
                ' otherName is GeneralName [0]: type-id and a value in an explicit [0].
                If tag.TagClass = TagClass.ContextSpecific AndAlso tag.TagValue = 0 Then
                    Dim otherName As AsnReader = nomes.ReadSequence(tag)
                    Dim tipo As String = otherName.ReadObjectIdentifier()
                    ' The explicit [0] wrapper is read as a constructed sequence, leaving valor
                    ' positioned on the inner value.
                    Dim valor As AsnReader = otherName.ReadSequence(New Asn1Tag(TagClass.ContextSpecific, 0, True))
                    If tipo = "2.16.76.1.3.3" Then
                        ' An OCTET STRING value is decoded as ASCII bytes; any other value is read
                        ' as a character string of the kind its own universal tag names.
                        If valor.PeekTag().HasSameClassAndValue(Asn1Tag.PrimitiveOctetString) Then
                            sCnpj = System.Text.Encoding.ASCII.GetString(valor.ReadOctetString())
                        Else
                            sCnpj = valor.ReadCharacterString(CType(valor.PeekTag().TagValue, UniversalTagNumber))
                        End If
                    End If
                Else
                    ' Other GeneralName kinds are skipped whole so the next name can be peeked.
                    nomes.ReadEncodedValue()
                End If
            End While
        Catch ex As Exception
            ' Any ASN.1 read failure, such as an unexpected tag, becomes a CryptographicException
            ' that keeps the original as inner exception.
            Throw New CryptographicException("Extensão SubjectAltName inválida: " & ex.Message, ex)
        End Try

        If sCnpj = "" Then
            Throw New CryptographicException("Extensão SubjectAltName sem CNPJ (OID=2.16.76.1.3.3)")
        End If
    End Sub

    ''' <summary>
    ''' The text as stored in the certificate, with no check of digits or length.
    ''' </summary>
    ReadOnly Property Cnpj() As String
        Get
            Return sCnpj
        End Get
    End Property

End Class
