Imports System.IO
Imports System.Security.Cryptography.X509Certificates
Imports System.Xml

Public Class ValidadoresTeste

    ''' <summary>
    ''' ValidaSCHEMANFe through ValidadorXmlSchema2: the sample schema requires the signature, so
    ''' an unsigned NF-e gives one Signature message, which passes.
    ''' </summary>
    <Theory>
    <InlineData("nfe1.xml", True, "OK")>
    <InlineData("nfe_invalida.xml", False, "Erros encontrados:")>
    <InlineData("nfe3_v310.xml", False, "nfe = 'nfe_v3.10.xsd' Arquivo de SCHEMA não encontrado")>
    <InlineData("semversao", False, "Não foi possível identificar a versão da mensagem")>
    Public Sub SchemaDaNFeFiltraSoAAssinatura(ByVal arquivo As String, ByVal valido As Boolean, ByVal mensagem As String)
        Dim doc As New XmlDocument
        If arquivo = "semversao" Then
            ' Removing versao="4.00" leaves a note whose message version cannot be identified; the
            ' replacement only matches that exact attribute text with its leading space.
            doc.LoadXml(File.ReadAllText(Path.Combine(Dados, "nfe1.xml")).Replace(" versao=""4.00""", ""))
        Else
            doc.Load(Path.Combine(Dados, arquivo))
        End If
        Using f As TelreLin.FormMain = Principal("", "")
            ' The third array slot starts empty and holds the result message after the call,
            ' because the validation text is returned through that argument.
            Dim args() As Object = {doc, False, ""}
            Assert.Equal(valido, Chama(f, "ValidaSCHEMANFe", args))
            Assert.StartsWith(mensagem, CStr(args(2)))
            If arquivo = "nfe_invalida.xml" Then
                ' The invalid sample must report its nNF error, while the error about the missing
                ' signature is filtered out.
                Assert.Contains("nNF", CStr(args(2)))
                Assert.DoesNotContain("Signature", CStr(args(2)))
            End If
        End Using
    End Sub

    ''' <summary>ValidadorXmlSchema by schema path: text that is no XML fails, and XmlValid says so.</summary>
    <Fact>
    Public Sub SchemaPorCaminhoRecusaXmlMalFormado()
        Dim validador As New TelreLin.ValidadorXmlSchema()
        ' The string lacks its closing tag, so it is not well-formed XML and validation fails
        ' before any schema rule is checked.
        Assert.False(validador.ValidXmlString("<NFe xmlns=""http://www.portalfiscal.inf.br/nfe"">", "http://www.portalfiscal.inf.br/nfe", Path.Combine(Dados, "schema", "nfe_v4.00.xsd")))
        Assert.False(validador.XmlValid)
    End Sub

    ''' <summary>
    ''' ValidadorDSNFe stops at the first rule a signed NF-e breaks, with its own codes.
    ''' </summary>
    <Theory>
    <InlineData("semassinatura", "1", "202")>
    <InlineData("semcertificado", "2", "290")>
    <InlineData("transformacao", "16", "298")>
    <InlineData("ca", "4", "290")>
    <InlineData("semcnpj", "13", "292")>
    <InlineData("naoconfiavel", "8", "293")>
    Public Sub AssinaturaVerificadaNaOrdemDasRegras(ByVal caso As String, ByVal erro As String, ByVal motivo As String)
        ' Whitespace is preserved so the document keeps the exact text the signature is computed
        ' over.
        Dim doc As New XmlDocument With {.PreserveWhitespace = True}
        doc.Load(Path.Combine(Dados, "nfe1.xml"))
        If caso <> "semassinatura" Then
            ' The ca, semcnpj and naoconfiavel cases sign with the certificate of the same name;
            ' the other cases sign with leaf and then alter the signature.
            Dim pfx As String = If(caso = "ca" OrElse caso = "semcnpj" OrElse caso = "naoconfiavel", caso, "leaf")
            Using f As TelreLin.FormMain = Principal("", "")
                Define(f, "Certificado", New X509Certificate2(Path.Combine(Pki, pfx & ".pfx"), "teste"))
                Dim infNFe As XmlElement = doc.GetElementsByTagName("infNFe", "http://www.portalfiscal.inf.br/nfe")(0)
                ' The form's signing method builds a Signature that references infNFe by its Id;
                ' it is imported and appended as the last child of the root.
                doc.DocumentElement.AppendChild(doc.ImportNode(f.EfetuaAssinaturaDigital(doc.DocumentElement, "#" & infNFe.GetAttribute("Id")), True))
            End Using
            Dim ns As New XmlNamespaceManager(doc.NameTable)
            ns.AddNamespace("ds", "http://www.w3.org/2000/09/xmldsig#")
            If caso = "semcertificado" Then
                Dim x509 As XmlNode = doc.SelectSingleNode("//ds:X509Data", ns)
                x509.ParentNode.RemoveChild(x509)
            ElseIf caso = "transformacao" Then
                ' Sets the second Transform's algorithm to exclusive canonicalization, which the
                ' validator must reject with code 16.
                doc.SelectNodes("//ds:Transform", ns)(1).Attributes("Algorithm").Value = "http://www.w3.org/2001/10/xml-exc-c14n#"
            End If
        End If

        Prepara()
        Dim validador As New TelreLin.ValidadorDSNFe()
        Assert.False(validador.VerificaAssinaturaDigital(doc.DocumentElement))
        ' Code and reason are compared as one string, for example 2/290 when X509Data has been
        ' removed.
        Assert.Equal(erro & "/" & motivo, validador.Erro & "/" & validador.MotivoRejeicao)
        Assert.False(validador.NFEValida)
    End Sub

End Class
