Imports System.IO

Public Class PastasCertificadoTeste

    <Fact>
    Public Sub PastaDeEntradaEscolhidaOuCancelada()
        Dim entrada As String = Pasta("nfe1.xml", "cte1.xml")
        Using f As TelreLin.FormMain = Principal("", "")
            ' The folder browser's path is set before ConfiguraDE runs, so answering OK accepts
            ' this folder.
            CType(Membro(f, "FolderBrowser"), FolderBrowserDialog).SelectedPath = entrada
            Using r As New Respostas(Respostas.Clica("OK"))
                Chama(f, "ConfiguraDE")
            End Using
            Assert.Equal(entrada, CType(Membro(f, "LblDEtxt"), Label).Text)
            Assert.Contains("Diretório Selecionado:" & entrada, Log(f))
            Assert.Equal({"cte1.xml", "nfe1.xml"}, Lista(f, "ListViewDE").Items.Cast(Of ListViewItem).Select(Function(i) i.Text).ToArray())

            ' A different, empty folder is preset so that a cancel which still took the folder
            ' would show up as a changed folder or list.
            CType(Membro(f, "FolderBrowser"), FolderBrowserDialog).SelectedPath = Pasta()
            Using r As New Respostas(Respostas.Clica("Cancel"))
                Chama(f, "ConfiguraDE")
            End Using
            Assert.Equal(entrada, Membro(f, "DirEntrada"))
            Assert.Equal(entrada, CType(Membro(f, "LblDEtxt"), Label).Text)
            Assert.Equal(2, Lista(f, "ListViewDE").Items.Count)
            ' A cancel is only logged: DirEntrada, the label and the two listed files keep their
            ' earlier values.
            Assert.EndsWith("OPERAÇÃO CANCELADA PELO USUÁRIO" & vbCrLf, Log(f))
        End Using
    End Sub

    <Fact>
    Public Sub CertificadoValidoFicaSelecionado()
        ' The test certificate is picked by the name passed to Escolhe, and a valid one must raise
        ' no message box.
        Using f As TelreLin.FormMain = Principal("", ""), r As New Respostas(Respostas.Escolhe("EMPRESA TESTE LTDA:12345678000195"))
            Chama(f, "ConfiguraCertificado")
            Assert.Equal(SujeitoLeaf, CType(Membro(f, "LblCertTxt"), Label).Text)
            Assert.Equal(SujeitoLeaf, Membro(f, "Certificado").Subject)
            Assert.Empty(r.Mensagens)
        End Using
    End Sub

    ''' <summary>
    ''' Each test certificate breaks one rule, named in its common name, and the refusal message
    ''' must end with that rule's text.
    ''' </summary>
    <Theory>
    <InlineData("SEM CHAVE PRIVADA:12345678000195", "não possui CHAVE PRIVADA.")>
    <InlineData("AC TESTE TelreLin", "não é um certificado de Entidade Final.")>
    <InlineData("EXPIRADO:12345678000195", "não iniciou ou já expirou.")>
    <InlineData("SEM NAO REPUDIO:12345678000195", "não possui finalidade de Assinatura Digital e/ou Não-Repúdio.")>
    <InlineData("SEM CRL:12345678000195", "não possui pontos de distribuição da lista de certificados revogados.")>
    <InlineData("SEM CNPJ:12345678000195", "não possui CNPJ (OID=2.16.76.1.3.3).")>
    Public Sub CertificadoQueFalhaUmaRegraERecusado(ByVal cn As String, ByVal mensagem As String)
        Using f As TelreLin.FormMain = Principal("", ""), r As New Respostas(Respostas.Escolhe(cn))
            Chama(f, "ConfiguraCertificado")
            Assert.EndsWith(mensagem, r.Mensagens.Single())
            ' The message quotes the certificate subject between apostrophes, so the text after
            ' the first apostrophe must start with the common name.
            Assert.StartsWith("CN=" & cn & ",", r.Mensagens.Single().Split("'"c)(1))
            ' A refused certificate leaves the field Nothing and the label at its not-configured
            ' text.
            Assert.Null(Membro(f, "Certificado"))
            Assert.Equal("Não Configurado", CType(Membro(f, "LblCertTxt"), Label).Text)
        End Using
    End Sub

    <Fact>
    Public Sub MostrarCertificadoExibeOsDetalhesDoSelecionado()
        Prepara()
        Dim mostra As Action(Of Form) = Sub(c As Form)
                                            For Each item As ListViewItem In CType(Membro(c, "lvCert"), ListView).Items
                                                ' Only the row whose text is the leaf subject is
                                                ' selected, so the details shown belong to that
                                                ' certificate.
                                                item.Selected = (item.Text = SujeitoLeaf)
                                            Next
                                            Respostas.Clica("Mostrar o Certificado")(c)
                                            c.Close()
                                        End Sub
        Using c As New TelreLin.FormCert(), r As New Respostas(mostra)
            c.ShowDialog()
            ' Carriage returns are stripped so the expected text can use bare line feeds, whatever
            ' line ending the message uses.
            Assert.Contains("[Subject]" & vbLf & "  " & SujeitoLeaf, r.Mensagens.Single().Replace(vbCr, ""))
        End Using
    End Sub

End Class
