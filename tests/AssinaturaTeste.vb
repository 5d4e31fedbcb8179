Imports System.IO
Imports System.Security.Cryptography.Xml
Imports System.Xml

Public Class AssinaturaTeste

    <Fact>
    Public Sub AssinarGravaArquivoAssinadoEDesmarcaOQueFalhaNoSchema()
        Dim saida As String = Pasta()
        ' Respostas dismisses the message box the invalid file raises, so RotinaAssinar does not
        ' block on it; SujeitoLeaf is saved as the certificate setting.
        Using f As TelreLin.FormMain = Principal(Pasta("nfe1.xml", "nfe_invalida.xml"), saida, SujeitoLeaf), r As New Respostas()
            Marca(Lista(f, "ListViewDE"), "nfe1.xml", "nfe_invalida.xml")
            Chama(f, "RotinaAssinar")

            ' Single asserts that exactly one message box opened during the run, the one for the
            ' file that fails the schema.
            Assert.Contains("nfe_invalida.xml" & vbCrLf & "Arquivo não é NF-e válida. Erro na validação do SCHEMA: ", r.Mensagens.Single())
            Assert.Contains("Assinatura XML foi computada e salva no arquivo nfe1_sign.xml com sucesso.", Log(f))
            Assert.Equal({"nfe1_sign.xml"}, Lista(f, "ListViewDS").Items.Cast(Of ListViewItem).Select(Function(i) i.Text).ToArray())
        End Using
        ' The invalid file produced no signed output.
        Assert.False(File.Exists(Path.Combine(saida, "nfe_invalida_sign.xml")))

        ' Whitespace is preserved because reformatting would change the digest and fail
        ' CheckSignature on a correct file.
        Dim doc As New XmlDocument With {.PreserveWhitespace = True}
        doc.Load(Path.Combine(saida, "nfe1_sign.xml"))
        Dim assinatura As New SignedXml(doc)
        assinatura.LoadXml(CType(doc.GetElementsByTagName("Signature", SignedXml.XmlDsigNamespaceUrl)(0), XmlElement))
        ' With no arguments, CheckSignature verifies against the key in the signature's KeyInfo.
        Assert.True(assinatura.CheckSignature())
        ' The reference must be "#" plus the Id of infNFe, so the signature covers that element.
        Assert.Equal("#" & doc.GetElementsByTagName("infNFe", "http://www.portalfiscal.inf.br/nfe")(0).Attributes("Id").Value, assinatura.SignedInfo.References(0).Uri)
    End Sub

    ''' <summary>
    ''' A message of a type the sign job does not list, whose only Id is on its root: the signature
    ''' goes under the root, and signing the signed file again replaces it.
    ''' </summary>
    <Fact>
    Public Sub AssinarTipoNaoListadoComIdNaRaizEAssinarDeNovo()
        Dim entrada As String = Pasta()
        ' Inserting Id="ID1" before the versao attribute gives the root its only Id.
        File.WriteAllText(Path.Combine(entrada, "cons.xml"), File.ReadAllText(Path.Combine(Dados, "consStatServ.xml")).Replace("versao=", "Id=""ID1"" versao="))
        ' A rooted path works because Path.Combine(Dados, a) returns a itself when a is rooted.
        Dim assinado As String = Path.Combine(Assina(Path.Combine(entrada, "cons.xml")), "cons_sign.xml")
        Dim reassinado As String = Path.Combine(Assina(assinado), "cons_sign_sign.xml")

        Dim doc As New XmlDocument With {.PreserveWhitespace = True}
        doc.Load(reassinado)
        Dim assinaturas As XmlNodeList = doc.DocumentElement.GetElementsByTagName("Signature", SignedXml.XmlDsigNamespaceUrl)
        ' One Signature under the root shows re-signing replaced the old one rather than adding a
        ' second.
        Assert.Equal(1, assinaturas.Count)
        Dim assinatura As New SignedXml(doc)
        assinatura.LoadXml(CType(assinaturas(0), XmlElement))
        Assert.True(assinatura.CheckSignature())
        Assert.Equal("#ID1", assinatura.SignedInfo.References(0).Uri)
    End Sub

    ''' <summary>ValidaSCHEMAandSIG on a file: its result (True is an error) and the log.</summary>
    Private Function Valida(ByVal arquivo As String, ByVal obrigaAssinatura As Boolean, Optional ByVal altera As Func(Of String, String) = Nothing) As Tuple(Of Boolean, String)
        Dim doc As New XmlDocument With {.PreserveWhitespace = True}
        Dim texto As String = File.ReadAllText(arquivo)
        ' altera lets a test change the text before parsing, for example to tamper with signed
        ' content.
        doc.LoadXml(If(altera Is Nothing, texto, altera(texto)))
        Using f As TelreLin.FormMain = Principal("", "")
            ' ValidaSCHEMAandSIG returns True when validation fails; the Object from Chama is
            ' converted to Boolean.
            Dim erro As Boolean = Chama(f, "ValidaSCHEMAandSIG", doc, obrigaAssinatura)
            Return Tuple.Create(erro, Log(f))
        End Using
    End Function

    <Fact>
    Public Sub ValidarAceitaOAssinadoERecusaOAlterado()
        Dim assinado As String = Path.Combine(Assina("nfe1.xml"), "nfe1_sign.xml")

        Dim valido = Valida(assinado, True)
        Assert.False(valido.Item1)
        Assert.Contains("TIPO DE MENSAGEM: NF-e" & vbCrLf & "SCHEMA: OK", valido.Item2)
        ' Two certificates: the test leaf and the test CA that Prepara installs.
        Assert.Contains("VALIDAÇÃO DA CADEIA DE CERTIFICAÇÃO: " & vbCrLf & " Numero de certificados na cadeia: 2", valido.Item2)
        Assert.Contains("Assinatura VÁLIDA", valido.Item2)

        ' Changing signed content after signing breaks the digest.
        Dim alterado = Valida(assinado, True, Function(t) t.Replace("Cliente Um", "Cliente Outro"))
        Assert.True(alterado.Item1)
        Assert.Contains("Assinatura ***INVÁLIDA***", alterado.Item2)
    End Sub

    <Fact>
    Public Sub ValidarDispensaAssinaturaSoQuandoNaoObrigatoria()
        Dim semAssinatura As String = Path.Combine(Dados, "nfe1.xml")
        Dim dispensada = Valida(semAssinatura, False)
        Assert.False(dispensada.Item1)
        Assert.Contains("Mensagem não assinada", dispensada.Item2)
        ' The same unsigned file is an error once a signature is required.
        Assert.True(Valida(semAssinatura, True).Item1)
    End Sub

    <Fact>
    Public Sub ValidarDistribuicaoProcessadaPeloTipoDaLista()
        Dim assinado As String = File.ReadAllText(Path.Combine(Assina("nfe1.xml"), "nfe1_sign.xml"))
        Dim proc As String = Path.Combine(Pasta(), "proc.xml")
        ' Substring from "<NFe" drops any XML declaration, so the signed NFe nests inside an
        ' nfeProc root.
        File.WriteAllText(proc, "<nfeProc xmlns=""http://www.portalfiscal.inf.br/nfe"" versao=""4.00"">" & assinado.Substring(assinado.IndexOf("<NFe")) & "</nfeProc>")

        Dim resultado = Valida(proc, True)
        ' The message type comes from the nfeProc root, while the signature inside the NFe is
        ' still checked.
        Assert.Contains("TIPO DE MENSAGEM: Distribuição da NF-e processada" & vbCrLf & "SCHEMA: OK", resultado.Item2)
        Assert.Contains("ASSINATURA XML: Assinatura VÁLIDA", resultado.Item2)
        Assert.False(resultado.Item1)
    End Sub

End Class
