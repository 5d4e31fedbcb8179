Imports System.IO

Public Class InicioTeste

    <Fact>
    Public Sub InicioMostraPastasSalvasETiposDosArquivos()
        Dim entrada As String = Pasta("nfe1.xml", "cte1.xml", "consStatServ.xml")
        Dim saida As String = Pasta("nfe2.xml")
        ' The output folder also gets a file holding only an unclosed NFe tag, so the output list
        ' must show a parser error for that file instead of a document type.
        File.WriteAllText(Path.Combine(saida, "quebrado.xml"), "<NFe>")
        Using f As TelreLin.FormMain = Principal(entrada, saida)
            Assert.Equal(entrada, CType(Membro(f, "LblDEtxt"), Label).Text)
            Assert.Equal(saida, CType(Membro(f, "LblDSTxt"), Label).Text)
            Assert.Equal(Path.Combine(Dados, "schema"), CType(Membro(f, "LblSchemaTxt"), Label).Text)

            ' Maps each row's file name to its second column, the type the form reports for that
            ' file; ToDictionary throws if two rows share a name.
            Dim tipos = Lista(f, "ListViewDE").Items.Cast(Of ListViewItem).ToDictionary(Function(i) i.Text, Function(i) i.SubItems(1).Text)
            Assert.Equal("NF-e", tipos("nfe1.xml"))
            Assert.Equal("CT-e", tipos("cte1.xml"))
            Assert.Equal("Consulta do Status do Serviço", tipos("consStatServ.xml"))
            Dim saidas = Lista(f, "ListViewDS").Items.Cast(Of ListViewItem).ToDictionary(Function(i) i.Text, Function(i) i.SubItems(1).Text)
            Assert.Equal("NF-e", saidas("nfe2.xml"))
            Assert.StartsWith("Erro no Parser do Xml.", saidas("quebrado.xml"))
        End Using
    End Sub

End Class
