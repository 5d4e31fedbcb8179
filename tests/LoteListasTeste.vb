Imports System.IO
Imports System.Xml

Public Class LoteListasTeste

    ''' <summary>
    ''' Batch files are recognised only by the -env-lot.xml suffix, so the tests find and count them
    ''' by that pattern.
    ''' </summary>
    Private Function Lotes(ByVal pasta As String) As String()
        Return Directory.GetFiles(pasta, "*-env-lot.xml")
    End Function

    <Fact>
    Public Sub GerarLoteReuneAsNFeMarcadasDaSaida()
        Dim saida As String = Pasta("nfe1.xml", "nfe2.xml")
        Using f As TelreLin.FormMain = Principal(Pasta(), saida), r As New Respostas(Respostas.Clica("OK"))
            Marca(Lista(f, "ListViewDS"), "nfe1.xml", "nfe2.xml")
            Chama(f, "RotinaGeraLote")
            Assert.Equal("Processo de Geração de Lote de NFe/CTe efetuado com sucesso! ", r.Mensagens.Single())
        End Using

        ' Single fails the test if no batch file was written, or if more than one was.
        Dim lote As String = Lotes(saida).Single()
        Dim doc As New XmlDocument
        doc.Load(lote)
        Assert.Equal("enviNFe", doc.DocumentElement.LocalName)
        Assert.Equal("4.00", doc.DocumentElement.GetAttribute("versao"))
        ' The idLote inside enviNFe must equal the file name without its suffix, for example a
        ' file 123-env-lot.xml needs idLote 123.
        Assert.Equal(Path.GetFileName(lote).Replace("-env-lot.xml", ""), doc.DocumentElement("idLote").InnerText)
        ' The numbers are sorted because the test does not check the order of the NF-e inside the
        ' batch, only that both marked notes were included.
        Dim numeros = doc.GetElementsByTagName("nNF", "http://www.portalfiscal.inf.br/nfe").Cast(Of XmlNode).Select(Function(n) n.InnerText).OrderBy(Function(n) n)
        Assert.Equal({"1", "2"}, numeros.ToArray())
        Assert.Equal(2, doc.DocumentElement.GetElementsByTagName("NFe", "http://www.portalfiscal.inf.br/nfe").Count)
    End Sub

    ''' <summary>
    ''' Each case marks the valid 4.00 NF-e plus one file that must make the whole batch fail; for a
    ''' file that is no NF-e, the message puts the file name on the line before the reason.
    ''' </summary>
    <Theory>
    <InlineData("nfe3_v310.xml", "NFe devem ser da mesma versão.")>
    <InlineData("cte1.xml", "cte1.xml" & vbCrLf & "Arquivo não é uma NFe.")>
    Public Sub GerarLoteRecusaVersoesMisturadasETipoErrado(ByVal outro As String, ByVal mensagem As String)
        Dim saida As String = Pasta("nfe1.xml", outro)
        Dim schema As String = Pasta("schema/nfe_v4.00.xsd", "schema/xmldsig-core-schema_v1.01.xsd")
        ' The v3.10 schema is a copy of the v4.00 one, so a missing schema cannot be the reason
        ' for the rejection this test expects.
        File.Copy(Path.Combine(schema, "nfe_v4.00.xsd"), Path.Combine(schema, "nfe_v3.10.xsd"))
        Using f As TelreLin.FormMain = Principal(Pasta(), saida, "", schema), r As New Respostas(Respostas.Clica("OK"))
            Marca(Lista(f, "ListViewDS"), "nfe1.xml", outro)
            Chama(f, "RotinaGeraLote")
            Assert.Equal(mensagem, r.Mensagens.Single())
        End Using
        ' A rejected batch must leave no batch file at all in the output folder.
        Assert.Empty(Lotes(saida))
    End Sub

    <Fact>
    Public Sub VisualizarAbreUmaJanelaComOTextoDoArquivo()
        Dim entrada As String = Pasta("nfe1.xml", "cte1.xml")
        Using f As TelreLin.FormMain = Principal(entrada, Pasta())
            Marca(Lista(f, "ListViewDE"), "nfe1.xml")
            Chama(f, "Vizualiza")
            ' The viewer is found by type among the application's open forms, and Single requires
            ' exactly one such window.
            Dim janela As Form = Application.OpenForms.Cast(Of Form).Single(Function(j) TypeOf j Is TelreLin.FormVizualiza)
            Assert.Equal(entrada & "\nfe1.xml", janela.Text)
            Assert.Equal(File.ReadAllText(Path.Combine(entrada, "nfe1.xml")), CType(Membro(janela, "txtArquivo"), TextBox).Text)
            janela.Close()
        End Using
    End Sub

    <Fact>
    Public Sub AtualizarMostraArquivoNovoNoDisco()
        Dim entrada As String = Pasta("nfe1.xml")
        Using f As TelreLin.FormMain = Principal(entrada, Pasta())
            ' The new file is copied after the form has filled its list, so only the refresh
            ' handler can make it appear.
            File.Copy(Path.Combine(Dados, "cte1.xml"), Path.Combine(entrada, "cte1.xml"))
            Chama(f, "mnItemRefresh_Click", Nothing, EventArgs.Empty)
            Assert.Equal({"cte1.xml", "nfe1.xml"}, Lista(f, "ListViewDE").Items.Cast(Of ListViewItem).Select(Function(i) i.Text).ToArray())
        End Using
    End Sub

    <Fact>
    Public Sub AtualizacaoDoSchemaCopiaOsXsdParaAPastaEmUso()
        Dim schema As String = Pasta()
        File.WriteAllText(Path.Combine(schema, "nfe_v4.00.xsd"), "antigo")
        Dim origem As String = Pasta("schema/nfe_v4.00.xsd", "schema/enviNFe_v4.00.xsd", "nfe1.xml")
        Dim copiados As String = ""
        ' Handler for the update dialog: it points the dialog's folder browser at the source
        ' folder, presses the select button, keeps the log text and closes the dialog.
        Dim atualiza As Action(Of Form) = Sub(u As Form)
                                              CType(Membro(u, "FolderBrowser"), FolderBrowserDialog).SelectedPath = origem
                                              Respostas.Clica("Selecionar...")(u)
                                              copiados = CType(Membro(u, "txtLista"), TextBox).Text
                                              u.Close()
                                          End Sub
        Using f As TelreLin.FormMain = Principal("", "", "", schema), r As New Respostas(atualiza, Respostas.Clica("OK"))
            Chama(f, "mnItemUpdateSCHEMA_Click", Nothing, EventArgs.Empty)
        End Using
        Assert.Equal(File.ReadAllText(Path.Combine(Dados, "schema", "nfe_v4.00.xsd")), File.ReadAllText(Path.Combine(schema, "nfe_v4.00.xsd")))
        Assert.True(File.Exists(Path.Combine(schema, "enviNFe_v4.00.xsd")))
        ' Only the .xsd files are copied and the XML sample in the same source folder stays
        ' behind, which is why the count checked below is 2.
        Assert.False(File.Exists(Path.Combine(schema, "nfe1.xml")))
        Assert.Contains("Copiado: enviNFe_v4.00.xsd", copiados)
        Assert.Contains("2 arquivo(s) de SCHEMA atualizado(s).", copiados)
    End Sub

    <Fact>
    Public Sub MenuDeContextoMarcaDesmarcaERemoveOsMarcados()
        Dim entrada As String = Pasta("nfe1.xml", "nfe2.xml", "cte1.xml")
        Using f As TelreLin.FormMain = Principal(entrada, Pasta())
            Dim itens As ListView = Lista(f, "ListViewDE")
            Chama(f, "CMenuIMarca_Click", Nothing, EventArgs.Empty)
            Assert.Equal(3, itens.CheckedItems.Count)
            Chama(f, "CMenuIDesmarca_Click", Nothing, EventArgs.Empty)
            Assert.Equal(0, itens.CheckedItems.Count)

            Marca(itens, "nfe1.xml", "cte1.xml")
            ' Removing acts only on the checked rows and also deletes their files from disk, as
            ' the folder check made after the form is disposed shows.
            Chama(f, "CMenuIRemove_Click", Nothing, EventArgs.Empty)
            Assert.Equal({"nfe2.xml"}, itens.Items.Cast(Of ListViewItem).Select(Function(i) i.Text).ToArray())
        End Using
        Assert.Equal({"nfe2.xml"}, Directory.GetFiles(entrada).Select(Function(a) Path.GetFileName(a)).ToArray())
    End Sub

End Class
