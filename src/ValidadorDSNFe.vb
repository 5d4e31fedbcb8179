' Checks the XML digital signature embedded in an element, and the X.509 certificate carried
' inside it, and keeps the outcome in instance fields that read-only properties expose.
' VerificaAssinaturaDigital runs a fixed sequence of checks: that a signature exists, that it
' carries a certificate, its Reference URI and its two Transform algorithms. It then either reuses
' a certificate the caller already accepted, or checks the certificate's version, validity period
' and extensions and its chain through ValidaCadeia, and finally verifies the signature value.
' Each failure stops the run, sets an internal code in Erro and a rejection code in
' MotivoRejeicao, and appends text to Msg. Msg and MsgCadeiaCert are never cleared, so text from
' successive calls on one instance piles up.
Imports System
Imports System.Xml
Imports System.Text
Imports System.Security.Cryptography.Xml
Imports System.Security.Cryptography.X509Certificates
Imports System.Net.Security
Imports System.Security.Cryptography

Public Class ValidadorDSNFe
#Region " Declarações do construtor e destrutor"

    Public Sub New()
        MyBase.New()
    End Sub

#End Region

#Region " Variáveis privadas "

    ''' <summary>
    ''' Starts True, but VerificaAssinaturaDigital sets it False on entry and True only after the
    ''' signature verifies, so NFEValida reads True before any call.
    ''' </summary>
    Private bNFEValida As Boolean = True
    ''' <summary>
    ''' Collects text from every check, including the chain errors written by ValidaCadeia; it is
    ''' only appended to, so callers reusing an instance see earlier runs' text first.
    ''' </summary>
    Private sMsg As New StringBuilder()
    Private sMsgCadeiaCert As New StringBuilder()
    ''' <summary>
    ''' Both codes are set at each failure point and are reset to 0 only when the signature finally
    ''' verifies.
    ''' </summary>
    Private iErro As Integer = 0
    Private iMotivoRejeicao As Integer = 0


    Private sExtCnpj As String = ""

    ''' <summary>
    ''' Holds the certificate that last passed all certificate checks, or the caller's certificate
    ''' when it matched; bUltCertIgual records which of the two paths was taken.
    ''' </summary>
    Private sUltCertValido As X509Certificate2 = Nothing
    Private bUltCertIgual As Boolean = False
    ''' <summary>
    ''' Written by ValidaCadeia for each chain element that has a subject key identifier extension,
    ''' so it ends with the value from the last such element.
    ''' </summary>
    Private sSKIraiz As String = ""

#End Region

#Region " Declarações das propriedades "

    ReadOnly Property UltCertValido() As X509Certificate2
        Get
            Return sUltCertValido
        End Get
    End Property

    ReadOnly Property UltCertIgual() As Boolean
        Get
            Return bUltCertIgual
        End Get
    End Property

    '   ------------------------------------------------------------------
    ReadOnly Property ExtCnpj() As String
        Get
            Return sExtCnpj
        End Get
    End Property

    '   ------------------------------------------------------------------
    ReadOnly Property Msg() As String
        Get
            Return sMsg.ToString()
        End Get
    End Property

    ReadOnly Property SKIraiz() As String
        Get
            Return sSKIraiz
        End Get
    End Property
    '   ------------------------------------------------------------------
    ReadOnly Property MsgCadeiaCert() As String
        Get
            Return sMsgCadeiaCert.ToString()
        End Get
    End Property

    '   ------------------------------------------------------------------
    ReadOnly Property MotivoRejeicao() As String
        Get
            ' Returns the Integer field through a String property by implicit conversion; for
            ' example, 202 becomes "202".
            Return iMotivoRejeicao
        End Get
    End Property

    '   ------------------------------------------------------------------
    ReadOnly Property Erro() As String
        Get
            Return iErro
        End Get
    End Property

    '   ------------------------------------------------------------------
    ReadOnly Property NFEValida() As Boolean
        Get
            Return bNFEValida
        End Get
    End Property
    ''' <summary>
    ''' Returns True only when every check passes and SignedXml accepts the signature. A caller can
    ''' pass the certificate from UltCertValido as UltCertUtilizado; when it equals the embedded
    ''' certificate, the version, validity, extension and chain checks are skipped and only the CNPJ
    ''' is re-read.
    ''' </summary>
    Function VerificaAssinaturaDigital(ByRef ElementoNFe As XmlElement, Optional ByRef UltCertUtilizado As X509Certificate2 = Nothing, Optional ByVal MontaLogCadeia As Boolean = True, Optional ByVal dth_NFe_validacao As DateTime = Nothing) As Boolean
        ' Carregando o XML a ser verificado    
        Dim signature As XmlNodeList

        ' Searches by the XML-DSig namespace, so a Signature element in another namespace is not
        ' found; the first match is the one used for every later step.
        signature = ElementoNFe.GetElementsByTagName("Signature", "http://www.w3.org/2000/09/xmldsig#")
        bNFEValida = False


        ' A DateTime cannot be Nothing, so this compares against DateTime.MinValue, the default
        ' when the argument is omitted; in that case the current local time becomes the reference
        ' date for the validity check.
        If dth_NFe_validacao = Nothing Then
            dth_NFe_validacao = Now
        End If

        If signature.Count = 0 Then
            sMsg.Append("Mensagem não assinada")
            iErro = 1
            iMotivoRejeicao = 202
            Return False
        End If

        Try
            ' Binding SignedXml to the whole element lets the Reference URI resolve against that
            ' element when CheckSignature runs.
            Dim signedXml As New SignedXml(ElementoNFe)
            signedXml.LoadXml(CType(signature(0), XmlElement))
            Dim sCertX509 As XmlNodeList
            '1 - O certificado tem que estar no elemento "X509Certificate"    
            sCertX509 = (CType(signature(0), XmlElement)).GetElementsByTagName("X509Certificate", "http://www.w3.org/2000/09/xmldsig#")
            If sCertX509.Count = 0 Then
                sMsg.Append("Assinatura sem Certificado")
                iErro = 2
                iMotivoRejeicao = 290
                Return False
            End If

            Dim sListReference As XmlNodeList

            sListReference = (CType(signature(0), XmlElement)).GetElementsByTagName("Reference", "http://www.w3.org/2000/09/xmldsig#")
            If sListReference.Count = 0 Then
                sMsg.Append("Assinatura difere do padrão do projeto")
                iErro = 16
                iMotivoRejeicao = 298
                Return False
            End If

            ' If the Reference has no URI attribute, .Value throws, and the outer Catch reports
            ' Erro 11 and 297 instead of 16 and 298.
            If sListReference(0).Attributes("URI").Value.Trim = "" Then
                sMsg.Append("Assinatura difere do padrão do projeto")
                iErro = 16
                iMotivoRejeicao = 298
                Return False
            End If

            Dim sTransf As XmlNodeList

            ' Only the first two Transform elements are checked, in this order; any further ones
            ' are not inspected.
            sTransf = (CType(signature(0), XmlElement)).GetElementsByTagName("Transform", "http://www.w3.org/2000/09/xmldsig#")
            If sTransf.Count < 2 Then
                sMsg.Append("Assinatura difere do padrão do projeto")
                iErro = 16
                iMotivoRejeicao = 298
                Return False
            End If
            If sTransf(0).Attributes("Algorithm").Value.Trim.ToLower <> "http://www.w3.org/2000/09/xmldsig#enveloped-signature" Then
                sMsg.Append("Assinatura difere do padrão do projeto")
                iErro = 16
                iMotivoRejeicao = 298
                Return False
            End If
            ' The document's value is lowercased before comparing, which is why the expected
            ' canonicalization URI is written in lowercase here.
            If sTransf(1).Attributes("Algorithm").Value.Trim.ToLower <> "http://www.w3.org/tr/2001/rec-xml-c14n-20010315" Then
                sMsg.Append("Assinatura difere do padrão do projeto")
                iErro = 16
                iMotivoRejeicao = 298
                Return False
            End If

            Dim cert As X509Certificate2
            ' Invalid base64 or unreadable certificate bytes throw into the outer Catch, giving
            ' Erro 11 and 297.
            cert = New X509Certificate2(Convert.FromBase64String(sCertX509(0).InnerXml))
            ' Fast path: the certificate was validated on an earlier call, so only its CNPJ is
            ' refreshed before the signature check further down.
            If Not IsNothing(UltCertUtilizado) AndAlso UltCertUtilizado.Equals(cert) Then
                sUltCertValido = UltCertUtilizado
                bUltCertIgual = True
                Dim ext As System.Security.Cryptography.X509Certificates.X509Extension
                'Desta forma, queremos testar todas as extensões via loop e 
                'nâo testar nome por nome pois isto resultaria em  isntruçôes IF por todo o lado
                For Each ext In UltCertUtilizado.Extensions
                    'Se estivermos no OID relativo ao CNPJ - 2.16.76.1.3.3 ou '2.16.76.1.3.4
                    If Trim(ext.Oid.Value) = "2.5.29.17" Then
                        ' A failure while parsing the extension stops the run with 13 and 292, as
                        ' on the full path.
                        Try
                            Dim cnpjExt As New X509CnpjExtension(ext)
                            sExtCnpj = cnpjExt.Cnpj
                        Catch exCnpj As Exception
                            sMsg.Append("Erro ao ler CNPJ do certificado '")
                            sMsg.Append(cert.Subject)
                            sMsg.Append("' - ")
                            sMsg.Append(exCnpj.Message)
                            iErro = 13
                            iMotivoRejeicao = 292
                            Return False
                        End Try
                    End If
                Next
            Else
                bUltCertIgual = False
                'Verifica a versão do certificado, deve ser maior que 3
                If (cert.Version < 3) Then
                    sMsg.Append("A versão do certificado '")
                    sMsg.Append(cert.Subject)
                    sMsg.Append("' é menor que Versão 3")
                    iErro = 3
                    iMotivoRejeicao = 290
                    Return False
                End If

                'Verifica a data de validade do certificado
                If (cert.NotBefore > dth_NFe_validacao) Or (cert.NotAfter < dth_NFe_validacao) Then
                    sMsg.Append("O período de validade do certificado '")
                    sMsg.Append(cert.Subject)
                    sMsg.Append("' não iniciou ou já expirou.")
                    iErro = 15
                    iMotivoRejeicao = 291
                    Return False
                End If

                Dim ext As System.Security.Cryptography.X509Certificates.X509Extension

                'Variaveis auxiliares
                '------------------------------
                'Basic constraints, se Cert é de uma AC Intermediária
                ' Ou simplesmente se nâo é uma entidade final.
                Dim bEhCertAC As Boolean = False

                'Variavel auxiliar, verifica se o certificado é de uma autoridade certificadora ou nâo
                Dim bIsDigitalSignature As Boolean = False

                'Variavel auxiliar, verifica presença de uma
                'lista de Certificados Revogados
                Dim bCrl_Revok_OID As Boolean = False
                Dim bCnpjOID As Boolean = False

                'Desta forma, queremos testar todas as extensões via loop e 
                'nâo testar nome por nome pois isto resultaria em  isntruçôes IF por todo o lado
                For Each ext In cert.Extensions
                    'Basic constraints
                    If ext.Oid.Value = "2.5.29.19" Then
                        ' The cast relies on the extension collection returning the typed
                        ' basic-constraints class for this OID.
                        Dim BasicConstraints As X509BasicConstraintsExtension = CType(ext, X509BasicConstraintsExtension)
                        If BasicConstraints.CertificateAuthority Then bEhCertAC = True
                    End If

                    'Key usage
                    If ext.Oid.Value = "2.5.29.15" Then
                        Dim KeyUsageConstraints As X509KeyUsageExtension = CType(ext, X509KeyUsageExtension)
                        ' The flags are compared as a number against 128 + 64 = 192.
                        ' DigitalSignature plus NonRepudiation (192) passes, while
                        ' DigitalSignature plus KeyEncipherment (128 + 32 = 160) does not.
                        If (KeyUsageConstraints.KeyUsages >= X509KeyUsageFlags.DigitalSignature + X509KeyUsageFlags.NonRepudiation) Then
                            bIsDigitalSignature = True
                        End If
                    End If

                    'Se estivermos no OID relativo ao ponto de distribuiçâo da lista de certificados revogados, 2.5.29.31
                    If Trim(ext.Oid.Value) = "2.5.29.31" Then
                        Try
                            ' Only whether construction succeeds matters, since the object is not
                            ' used. A parse failure stops the run with 14 and 296 before the
                            ' remaining extensions are read.
                            Dim crl As New X509CrlDistribPointExtension(ext)
                            bCrl_Revok_OID = True
                        Catch crlfail As Exception
                            sMsg.Append("Erro ao ler CRLDistribPoint do certificado'")
                            sMsg.Append(cert.Subject)
                            sMsg.Append("' - ")
                            sMsg.Append(crlfail.Message)
                            iErro = 14
                            iMotivoRejeicao = 296
                            Return False
                        End Try
                    End If

                    'Se estivermos no OID relativo ao CNPJ - 2.16.76.1.3.3 ou '2.16.76.1.3.4
                    If Trim(ext.Oid.Value) = "2.5.29.17" Then
                        Try
                            Dim cnpjExt As New X509CnpjExtension(ext)
                            bCnpjOID = True
                            sExtCnpj = cnpjExt.Cnpj
                        Catch exCnpj As Exception
                            sMsg.Append("Erro ao ler CNPJ do certificado '")
                            sMsg.Append(cert.Subject)
                            sMsg.Append("' - ")
                            sMsg.Append(exCnpj.Message)
                            iErro = 13
                            iMotivoRejeicao = 292
                            Return False
                        End Try
                    End If
                Next ext

                '4 - O certificado tem que ser de Entidade Final
                'Esta linha também poderia verificar se é de Assinatura Digital
                If bEhCertAC Then
                    sMsg.Append("'")
                    sMsg.Append(cert.Subject)
                    sMsg.Append("' não é um certificado de Entidade Final")
                    iErro = 4
                    iMotivoRejeicao = 290
                    Return False
                End If

                'Verifica se possui finalidade de Assinatura Digital
                If Not bIsDigitalSignature Then
                    sMsg.Append("Certificado '")
                    sMsg.Append(cert.Subject)
                    sMsg.Append("' não possui finalidade de Assinatura Digital e/ou Não-Repúdio")
                    iErro = 5
                    iMotivoRejeicao = 290
                    Return False
                ElseIf Not bCrl_Revok_OID Then
                    sMsg.Append("'")
                    sMsg.Append(cert.Subject)
                    sMsg.Append("' não possui pontos de distribuição da lista de certificados revogados")
                    iErro = 6
                    iMotivoRejeicao = 296
                    Return False
                ElseIf Not bCnpjOID Then
                    sMsg.Append("'")
                    sMsg.Append(cert.Subject)
                    sMsg.Append("' não possui CNPJ (OID=2.16.76.1.3.3)")
                    iErro = 7
                    iMotivoRejeicao = 292
                    Return False
                End If

                'Verifica todos os certificados da cadeia de certificação
                If Not ValidaCadeia(cert, MontaLogCadeia) Then
                    iErro = 8
                    iMotivoRejeicao = 293
                    Return False
                Else
                    sUltCertValido = cert
                End If
            End If

            ' Verificando a assinatura digital do XML       
            Try
                ' Passing True checks only the signature value against the certificate's public
                ' key, without building or validating a chain. That is why the certificate checks
                ' above are done by hand, and why the fast path relies on its earlier validation.
                If signedXml.CheckSignature(cert, True) Then
                    iErro = 0
                    iMotivoRejeicao = 0
                    bNFEValida = True
                    sMsg.Append("Assinatura VÁLIDA")
                    Return True
                Else
                    sMsg.Append("Assinatura ***INVÁLIDA***")
                    iErro = 9
                    iMotivoRejeicao = 297
                    Return False
                End If
            Catch excert As Exception
                ' Reached when CheckSignature itself throws, for example on a signature it cannot
                ' process; this is reported as 10 and 297.
                sMsg.Append("Erro na validação da assinatura: ")
                sMsg.Append(excert.Message)
                iErro = 10
                iMotivoRejeicao = 297
                Return False
            End Try
        Catch exGeral As Exception
            ' Any other exception, including failures from LoadXml and from certificate decoding,
            ' is reported with only its message and the codes 11 and 297.
            sMsg.Append(exGeral.Message)
            iErro = 11
            iMotivoRejeicao = 297
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds the chain with online revocation checking and returns False on the first error found.
    ''' Per-element errors are checked first, then chain-wide ones. Errors go to Msg, and the
    ''' optional certificate log and the subject key identifiers go to MsgCadeiaCert and sSKIraiz.
    ''' </summary>
    Private Function ValidaCadeia(ByRef x509cert As X509Certificate2, ByVal MontaLogCadeia As Boolean) As Boolean
        Dim objChain As X509Chain
        Dim objChainElmt As X509ChainElement
        Dim iCert As Integer

        Try
            objChain = New X509Chain
            ' Revocation data is fetched over the network, and the wait for that retrieval is
            ' capped at 30 seconds.
            objChain.ChainPolicy.RevocationMode = X509RevocationMode.Online
            objChain.ChainPolicy.UrlRetrievalTimeout = TimeSpan.FromSeconds(30)
            ' Build's Boolean result is ignored; the status arrays read below decide the outcome
            ' instead.
            objChain.Build(x509cert)
            sMsgCadeiaCert.Append("VALIDAÇÃO DA CADEIA DE CERTIFICAÇÃO: " + vbNewLine)
            sMsgCadeiaCert.Append(" Numero de certificados na cadeia: " & objChain.ChainElements.Count & vbNewLine)
            For Each objChainElmt In objChain.ChainElements
                If MontaLogCadeia = True Then
                    sMsgCadeiaCert.Append("     -------------------------------------------" + vbNewLine)
                    sMsgCadeiaCert.Append("     - Subject: " + objChainElmt.Certificate.Subject + vbNewLine)
                    sMsgCadeiaCert.Append("     - Issuer name: " + objChainElmt.Certificate.Issuer + vbNewLine)
                    sMsgCadeiaCert.Append("     - Válido até: " & objChainElmt.Certificate.NotAfter & vbNewLine)
                    sMsgCadeiaCert.Append("     - Válido após: " & objChainElmt.Certificate.NotBefore & vbNewLine)
                    sMsgCadeiaCert.Append("     - SerialNumber: " & objChainElmt.Certificate.GetSerialNumberString() & vbNewLine)
                End If
                ' Element errors are inspected only when the chain as a whole reports a status.
                ' The inner loop returns on its first pass, so only the first status of the first
                ' element that has one reaches Msg.
                If objChain.ChainStatus.Length > 0 Then
                    For iCert = 0 To objChainElmt.ChainElementStatus.Length - 1
                        sMsg.Append("Erro na Cadeia de certificação.")
                        sMsg.Append(" '")
                        sMsg.Append(objChainElmt.Certificate.Subject)
                        sMsg.Append("'")
                        sMsg.Append(", emitido por '")
                        sMsg.Append(objChainElmt.Certificate.Issuer)
                        sMsg.Append("'")
                        sMsg.Append(", serial number '")
                        sMsg.Append(objChainElmt.Certificate.GetSerialNumberString())
                        sMsg.Append("'")
                        sMsg.Append(" - ERRO: ")
                        sMsg.Append(objChainElmt.ChainElementStatus(iCert).Status)
                        sMsg.Append(" - Descrição do Erro: ")
                        sMsg.Append(objChainElmt.ChainElementStatus(iCert).StatusInformation)
                        Return False
                    Next
                End If
                ' Stops at the first subject key identifier extension of each element. sSKIraiz is
                ' overwritten for every element, so it ends with the value from the element
                ' nearest the root that has one. Parse errors are ignored and leave the previous
                ' value in place.
                For Each ext As System.Security.Cryptography.X509Certificates.X509Extension In objChainElmt.Certificate.Extensions
                    'Se estivermos no OID relativo ao ponto relativo ao SKIS
                    If Trim(ext.Oid.Value) = "2.5.29.14" Then
                        Try
                            Dim ski As New X509SKIExtension(ext)
                            sSKIraiz = ski.SKI
                            If MontaLogCadeia = True Then
                                sMsgCadeiaCert.Append("     - SKI: " + ski.SKI + vbNewLine)
                            End If
                        Catch exSki As Exception
                        End Try
                        Exit For
                    End If
                Next
            Next
            ' Reached when the chain reports a status that no element carried; again only the
            ' first entry is written before returning False.
            If objChain.ChainStatus.Length > 0 Then
                For iCert = 0 To objChain.ChainStatus.Length - 1
                    sMsg.Append("Erro na Cadeia de certificação.")
                    sMsg.Append(" - ERRO: ")
                    sMsg.Append(objChain.ChainStatus(iCert).Status)
                    sMsg.Append(" - Descrição do Erro: ")
                    sMsg.Append(objChain.ChainStatus(iCert).StatusInformation)
                    Return False
                Next
            End If
            Return True
        Catch excpt As Exception
            ' Exceptions, for example from Build, produce a message but no codes;
            ' VerificaAssinaturaDigital sets 8 and 293 when this returns False.
            sMsg.Append("Erro na Cadeia de certificação. ERRO: ")
            sMsg.Append(excpt.Message)
            Return False
        End Try

    End Function

#End Region

End Class
