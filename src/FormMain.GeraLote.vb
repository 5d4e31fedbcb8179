' Builds one submission batch document (enviNFe or enviCTe) from the NF-e or CT-e XML files the
' user has checked in one of the form's two file lists. RotinaGeraLote works in two passes. First
' it loads and checks every checked file: its root element, its schema through ValidaSCHEMANFe or
' ValidaSCHEMACTe, and a shared versao. Only when all of them pass and the matching envi schema
' file exists does it load them again, import each one into a new batch document and write the
' batch beside the source files. A DataTable records every file involved; after the lists are
' refreshed it drives the icon recoloring, and the form-level CorOperacao toggles so that
' consecutive batches get different icons.
Imports System.Xml
Imports System.IO
Imports TelreLin.SefazServicosNFe
Imports TelreLin.SefazServicosCTe
Imports System.Security.Cryptography.X509Certificates
Imports System.Text
Imports System.Data.OleDb
Imports System.Data
Imports System.IO.Compression
Imports System.Runtime.InteropServices


Partial Public Class FormMain
    Inherits System.Windows.Forms.Form

#Region "Variaveis Locais"

    'Variaveis Globais

#End Region

#Region "Rotinas do Projeto"

    ''' <summary>
    ''' Every failure path reports to both a MessageBox and txtLog, then returns early. Nothing is
    ''' written to disk until both validation loops and the schema-file check have succeeded.
    ''' </summary>
    Private Sub RotinaGeraLote()

        ' Assignment rather than append, so each run starts the log fresh; later messages use &=
        ' to add to it.
        txtLog.Text = "OPERAÇÃO: Gerar Lote de NF-e/CT-e." & vbCrLf
        'Se não foi especificado nenhum diretório, sai da rotina
        If DirSaida.Trim() = "" And DirEntrada.Trim() = "" Then
            MessageBox.Show("Configure o Diretório de Entrada ou o Diretório de Saída", "Erro", MessageBoxButtons.OK, MessageBoxIcon.Error)
            txtLog.Text &= "ERRO: Configure o Diretório de Entrada ou o Diretório de Saída." & vbCrLf
            Return
        End If
        'Se não foi selecionado nenhum arquivo sai da rotina
        If ListViewDS.CheckedItems.Count = 0 And ListViewDE.CheckedItems.Count = 0 Then
            MessageBox.Show("Selecione no Diretório de Saída ou no Diretório de Entrada os Documentos que deseja adicionar ao Lote", "Erro", MessageBoxButtons.OK, MessageBoxIcon.Error)
            txtLog.Text &= "ERRO: Selecione no Diretório de Saída ou no Diretório de Entrada os Documentos que deseja adicionar ao Lote." & vbCrLf
            Return
        End If
        ' Mixing lists is rejected so that the whole batch comes from one directory. This is why
        ' at most one of the two write blocks further down produces a file.
        If ListViewDS.CheckedItems.Count > 0 And ListViewDE.CheckedItems.Count > 0 Then
            MessageBox.Show("Selecione os Documentos que deseja adicionar ao Lote ou no Diretório de Saída ou no Diretório de Entrada.", "Erro", MessageBoxButtons.OK, MessageBoxIcon.Error)
            txtLog.Text &= "ERRO: Selecione os Documentos que deseja adicionar ao Lote ou no Diretório de Saída ou no Diretório de Entrada." & vbCrLf
            Return
        End If
        ' The document type chosen here decides the expected root element, the validator, the
        ' namespace searched for versao, the batch template and the envi schema file name. rbNFE
        ' checked gives NFe; any other OK result gives CTe.
        Dim TIPODOCUMENTOS As tpDocumento
        If FormTipoLote.ShowDialog() = Windows.Forms.DialogResult.OK Then
            'Com qual versão exigir que seja validade?
            If FormTipoLote.rbNFE.Checked Then
                TIPODOCUMENTOS = tpDocumento.NFe
            Else
                TIPODOCUMENTOS = tpDocumento.CTe
            End If
        Else
            txtLog.Text &= "OPERAÇÃO CANCELADA PELO USUÁRIO" & vbCrLf
            Return
        End If
        ' Empty until the first valid file is seen; that file's trimmed versao then becomes the
        ' version every later file must match and the one used for the batch.
        Dim VERSAOCONFIRMADA As String = ""
        ' Declared outside the Try so that the Catch can uncheck the item that was being processed
        ' when the exception occurred.
        Dim iCheckDS As ListViewItem = Nothing
        Try
            For Each iCheckDS In ListViewDS.CheckedItems
                Dim docAtual As New XmlDocument
                ' Clearing the resolver stops Load from fetching external DTDs or entities
                ' referenced by the file.
                docAtual.XmlResolver = Nothing
                ' The file name comes from the item text and is joined to DirSaida. A missing or
                ' malformed file throws here and lands in the Catch below.
                docAtual.Load(DirSaida & "\" & iCheckDS.Text)
                If TIPODOCUMENTOS = tpDocumento.NFe Then
                    'Verifica se o arquivo é umaNFe
                    If docAtual.DocumentElement.Name <> "NFe" Then
                        MessageBox.Show(iCheckDS.Text & vbCrLf & "Arquivo não é uma NFe.", "Erro", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        txtLog.Text &= "ERRO: " & iCheckDS.Text & vbCrLf & "Arquivo não é uma NFe." & vbCrLf
                        iCheckDS.Checked = False
                        Return
                    End If
                    'Verifica se o arquivo é uma NFE válida
                    Dim strErros As String = ""
                    ' The validator returns False and fills strErros through its ByRef argument.
                    ' The failing item is unchecked so the user can see which file stopped the
                    ' batch; items before it stay checked.
                    If Not ValidaSCHEMANFe(docAtual, False, strErros) Then
                        MessageBox.Show(iCheckDS.Text & vbCrLf & "Arquivo não é NF-e válida. Erro na validação do SCHEMA: " & strErros, "Erro", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        txtLog.Text &= "ERRO: " & iCheckDS.Text & vbCrLf & "Arquivo não é NF-e válida. Erro na validação do SCHEMA: " & strErros & vbCrLf
                        iCheckDS.Checked = False
                        Return
                    End If

                    'Recupera versão do arquivo em análise
                    Dim nodeAtual As XmlNodeList = docAtual.GetElementsByTagName("infNFe", "http://www.portalfiscal.inf.br/nfe")
                    ' Reads versao from the first infNFe element in the NFe namespace. A valid
                    ' document that has no such element or attribute throws, and the Catch handles
                    ' it.
                    Dim strVersao As String = nodeAtual.Item(0).Attributes("versao").Value.Trim()
                    'Verifica se todos os arquivos são da mesma versão
                    If VERSAOCONFIRMADA <> "" Then
                        ' The comparison is an exact string match after trimming. If the first
                        ' file has versao "x" and a later one has anything else, the whole
                        ' operation aborts before any batch is built.
                        If VERSAOCONFIRMADA <> strVersao Then
                            MessageBox.Show("NFe devem ser da mesma versão.", "Erro", MessageBoxButtons.OK, MessageBoxIcon.Error)
                            txtLog.Text &= "NFe devem ser da mesma versão." & vbCrLf
                            iCheckDS.Checked = False
                            Return
                        End If
                    Else
                        ' Only the first file reaches this branch, because afterwards
                        ' VERSAOCONFIRMADA is non-empty.
                        VERSAOCONFIRMADA = strVersao
                    End If

                Else
                    'Verifica se o arquivo é um CTe
                    If docAtual.DocumentElement.Name <> "CTe" Then
                        MessageBox.Show(iCheckDS.Text & vbCrLf & "Arquivo não é uma CTe.", "Erro", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        txtLog.Text &= "ERRO: " & iCheckDS.Text & vbCrLf & "Arquivo não é uma CTe." & vbCrLf
                        iCheckDS.Checked = False
                        Return
                    End If
                    'Verifica se o arquivo é um CTe válido
                    Dim strErros As String = ""
                    If Not ValidaSCHEMACTe(docAtual, False, strErros) Then
                        MessageBox.Show(iCheckDS.Text & vbCrLf & "Arquivo não é CT-e válida. Erro na validação do SCHEMA: " & strErros, "Erro", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        txtLog.Text &= "ERRO: " & iCheckDS.Text & vbCrLf & "Arquivo não é CT-e válida. Erro na validação do SCHEMA: " & strErros & vbCrLf
                        iCheckDS.Checked = False
                        Return
                    End If
                    'Verifica se todos os arquivos são da mesma versão
                    Dim nodeAtual As XmlNodeList = docAtual.GetElementsByTagName("infCte", "http://www.portalfiscal.inf.br/cte")
                    ' Same rule as for NFe, but read from infCte in the CTe namespace. The
                    ' lowercase "te" in the element name differs from the root name "CTe".
                    Dim strVersao As String = nodeAtual.Item(0).Attributes("versao").Value.Trim()
                    If VERSAOCONFIRMADA <> "" Then
                        If VERSAOCONFIRMADA <> strVersao Then
                            MessageBox.Show("CTe devem ser da mesma versão.", "Erro", MessageBoxButtons.OK, MessageBoxIcon.Error)
                            txtLog.Text &= "CTe devem ser da mesma versão." & vbCrLf
                            iCheckDS.Checked = False
                            Return
                        End If
                    Else
                        VERSAOCONFIRMADA = strVersao
                    End If
                End If
            Next iCheckDS
        Catch ex As Exception
            ' Any exception in the loop (I/O, XML parsing, a missing versao) aborts the routine
            ' the same way the explicit checks do.
            MessageBox.Show(ex.Message, "Erro", MessageBoxButtons.OK, MessageBoxIcon.Error)
            txtLog.Text &= "ERRO: " & ex.Message & vbCrLf
            iCheckDS.Checked = False
            Return
        End Try
        ' The same validation is repeated for the entry list. Because of the earlier
        ' mixed-selection check, only one of the two loops ever has items to iterate.
        Dim iCheckDE As ListViewItem = Nothing
        Try
            For Each iCheckDE In ListViewDE.CheckedItems
                Dim docAtual As New XmlDocument
                docAtual.XmlResolver = Nothing
                ' Entry files resolve against DirEntrada instead of DirSaida; apart from that, the
                ' checks mirror the loop above.
                docAtual.Load(DirEntrada & "\" & iCheckDE.Text)
                If TIPODOCUMENTOS = tpDocumento.NFe Then
                    'Verifica se o arquivo é umaNFe
                    If docAtual.DocumentElement.Name <> "NFe" Then
                        MessageBox.Show(iCheckDE.Text & vbCrLf & "Arquivo não é uma NFe.", "Erro", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        txtLog.Text &= "ERRO: " & iCheckDE.Text & vbCrLf & "Arquivo não é uma NFe." & vbCrLf
                        iCheckDE.Checked = False
                        Return
                    End If
                    'Verifica se o arquivo é uma NFE válida
                    Dim strErros As String = ""
                    If Not ValidaSCHEMANFe(docAtual, False, strErros) Then
                        MessageBox.Show(iCheckDE.Text & vbCrLf & "Arquivo não é NF-e válida. Erro na validação do SCHEMA: " & strErros, "Erro", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        txtLog.Text &= "ERRO: " & iCheckDE.Text & vbCrLf & "Arquivo não é NF-e válida. Erro na validação do SCHEMA: " & strErros & vbCrLf
                        iCheckDE.Checked = False
                        Return
                    End If
                    'Verifica se todos os arquivos são da mesma versão
                    Dim nodeAtual As XmlNodeList = docAtual.GetElementsByTagName("infNFe", "http://www.portalfiscal.inf.br/nfe")
                    ' VERSAOCONFIRMADA carries over from the previous loop. Since at most one list
                    ' is populated, in practice it is set by whichever loop actually runs.
                    Dim strVersao As String = nodeAtual.Item(0).Attributes("versao").Value.Trim()
                    If VERSAOCONFIRMADA <> "" Then
                        If VERSAOCONFIRMADA <> strVersao Then
                            MessageBox.Show("NFe devem ser da mesma versão.", "Erro", MessageBoxButtons.OK, MessageBoxIcon.Error)
                            txtLog.Text &= "NFe devem ser da mesma versão." & vbCrLf
                            iCheckDE.Checked = False
                            Return
                        End If
                    Else
                        VERSAOCONFIRMADA = strVersao
                    End If
                Else
                    'Verifica se o arquivo é um CTe
                    If docAtual.DocumentElement.Name <> "CTe" Then
                        MessageBox.Show(iCheckDE.Text & vbCrLf & "Arquivo não é uma CTe.", "Erro", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        txtLog.Text &= "ERRO: " & iCheckDE.Text & vbCrLf & "Arquivo não é uma CTe." & vbCrLf
                        iCheckDE.Checked = False
                        Return
                    End If
                    'Verifica se o arquivo é um CTe válido
                    Dim strErros As String = ""
                    If Not ValidaSCHEMACTe(docAtual, False, strErros) Then
                        MessageBox.Show(iCheckDE.Text & vbCrLf & "Arquivo não é CT-e válida. Erro na validação do SCHEMA: " & strErros, "Erro", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        txtLog.Text &= "ERRO: " & iCheckDE.Text & vbCrLf & "Arquivo não é CT-e válida. Erro na validação do SCHEMA: " & strErros & vbCrLf
                        iCheckDE.Checked = False
                        Return
                    End If
                    'Verifica se todos os arquivos são da mesma versão
                    Dim nodeAtual As XmlNodeList = docAtual.GetElementsByTagName("infCte", "http://www.portalfiscal.inf.br/cte")
                    Dim strVersao As String = nodeAtual.Item(0).Attributes("versao").Value.Trim()
                    If VERSAOCONFIRMADA <> "" Then
                        If VERSAOCONFIRMADA <> strVersao Then
                            MessageBox.Show("CTe devem ser da mesma versão.", "Erro", MessageBoxButtons.OK, MessageBoxIcon.Error)
                            txtLog.Text &= "CTe devem ser da mesma versão." & vbCrLf
                            iCheckDE.Checked = False
                            Return
                        End If
                    Else
                        VERSAOCONFIRMADA = strVersao
                    End If
                End If
            Next iCheckDE
        Catch ex As Exception
            ' Same abort handling as the first validation loop, applied to the entry list item.
            MessageBox.Show(ex.Message, "Erro", MessageBoxButtons.OK, MessageBoxIcon.Error)
            txtLog.Text &= "ERRO: " & ex.Message & vbCrLf
            iCheckDE.Checked = False
            Return
        End Try

        'Verifica exstência de schema enviNF-e válido para a Versão dos arquivos
        If TIPODOCUMENTOS = tpDocumento.NFe Then
            ' The batch must reference a schema for the confirmed version. For example, if versao
            ' is "v" the file required is DirSCHEMA\enviNFe_vv.xsd, and without it no batch is
            ' produced.
            If Not System.IO.File.Exists(DirSCHEMA & "\" & "enviNFe_v" & VERSAOCONFIRMADA & ".xsd") Then
                txtLog.Text &= "ERRO: enviNFe = 'enviNFe_v" & VERSAOCONFIRMADA & ".xsd' Arquivo de SCHEMA não encontrado no Diretório de Schemas."
                MessageBox.Show("ERRO: enviNFe = 'enviNFe_v" & VERSAOCONFIRMADA & ".xsd' Arquivo de SCHEMA não encontrado no Diretório de Schemas.", "Erro", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return
            End If
        Else
            If Not System.IO.File.Exists(DirSCHEMA & "\" & "enviCTe_v" & VERSAOCONFIRMADA & ".xsd") Then
                txtLog.Text &= "ERRO: enviCTe = 'enviCTe_v" & VERSAOCONFIRMADA & ".xsd' Arquivo de SCHEMA não encontrado no Diretório de Schemas."
                MessageBox.Show("ERRO: enviCTe = 'enviCTe_v" & VERSAOCONFIRMADA & ".xsd' Arquivo de SCHEMA não encontrado no Diretório de Schemas.", "Erro", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return
            End If
        End If

        ' A new unseeded Random is used; the batch id is not checked against earlier batches.
        Dim random As New Random
        ' Next(1, 999999999) yields 1 to 999999998, left-padded to 15 digits. For example, 12345
        ' becomes "000000000012345", which also becomes the file name prefix.
        Dim NumLote As String = random.Next(1, 999999999).ToString.PadLeft(15, "0"c)
        ' The batch document is created from a string template so the root carries the namespaces,
        ' schemaLocation and versao before any documents are appended.
        Dim docEnvLot As New XmlDocument
        If TIPODOCUMENTOS = tpDocumento.NFe Then
            ' The root declares the default NFe namespace, so imported NFe elements keep the same
            ' namespace. idLote is its only child until the documents are appended after it.
            docEnvLot.LoadXml("<?xml version=""1.0"" encoding=""UTF-8""?><enviNFe xmlns=""http://www.portalfiscal.inf.br/nfe"" xmlns:ds=""http://www.w3.org/2000/09/xmldsig#"" xmlns:xsi=""http://www.w3.org/2001/XMLSchema-instance"" xsi:schemaLocation=""http://www.portalfiscal.inf.br/nfe enviNFe_v" & VERSAOCONFIRMADA & ".xsd"" versao=""" & VERSAOCONFIRMADA & """><idLote>" & NumLote & "</idLote></enviNFe>")
        Else
            ' The CT-e template mirrors the NF-e one, with the CTe namespace, the enviCTe root and
            ' enviCTe_v<version>.xsd as schemaLocation.
            docEnvLot.LoadXml("<?xml version=""1.0"" encoding=""UTF-8""?><enviCTe xmlns=""http://www.portalfiscal.inf.br/cte"" xmlns:ds=""http://www.w3.org/2000/09/xmldsig#"" xmlns:xsi=""http://www.w3.org/2001/XMLSchema-instance"" xsi:schemaLocation=""http://www.portalfiscal.inf.br/cte enviCTe_v" & VERSAOCONFIRMADA & ".xsd"" versao=""" & VERSAOCONFIRMADA & """><idLote>" & NumLote & "</idLote></enviCTe>")
        End If
        ' nodeLote(0) is the batch root. Each document is appended to it after idLote, in
        ' list order.
        Dim nodeLote As XmlNodeList
        ' The lookup uses the qualified name without a namespace; this matches because the
        ' template root has no prefix.
        If TIPODOCUMENTOS = tpDocumento.NFe Then
            nodeLote = docEnvLot.GetElementsByTagName("enviNFe")
        Else
            nodeLote = docEnvLot.GetElementsByTagName("enviCTe")
        End If

        ' Each row records a file name and its location ("saida" or "entrada"). The recoloring
        ' loops at the end use it to find the list items to mark.
        Dim TabelaOP As New DataTable
        TabelaOP.Columns.Add("arquivo")
        TabelaOP.Columns.Add("local")
        ' Each write block has its own Try. A failure after some items have been appended and
        ' unchecked leaves those items unchecked, and no batch file is written.
        Try
            If ListViewDS.CheckedItems.Count > 0 Then
                For Each iCheck As ListViewItem In ListViewDS.CheckedItems
                    Dim docAtual As New XmlDocument
                    docAtual.XmlResolver = Nothing
                    ' The files are loaded again instead of reusing the validation pass's
                    ' documents, because those were not kept.
                    docAtual.Load(DirSaida & "\" & iCheck.Text)
                    'Pega no documento o node de interesse
                    Dim NodeInt As XmlNodeList
                    ' The first matching element, which is the root checked earlier, is
                    ' deep-imported into the batch. ImportNode is required because AppendChild
                    ' rejects a node owned by another XmlDocument.
                    If TIPODOCUMENTOS = tpDocumento.NFe Then
                        NodeInt = docAtual.GetElementsByTagName("NFe", "http://www.portalfiscal.inf.br/nfe")
                    Else
                        NodeInt = docAtual.GetElementsByTagName("CTe", "http://www.portalfiscal.inf.br/cte")
                    End If
                    'Adiciona o node de Interesse ao documento do lote
                    nodeLote(0).AppendChild(docEnvLot.ImportNode(NodeInt(0), True))
                    'Inclui registro na tabela
                    Dim RW As DataRow = TabelaOP.NewRow
                    ' The source file name is stored as shown in the list so it can be matched
                    ' back to a list item after the refresh.
                    RW("arquivo") = iCheck.Text
                    RW("local") = "saida"
                    TabelaOP.Rows.Add(RW)
                    ' Unchecking as each file is added means that after success nothing in the
                    ' list remains selected.
                    iCheck.Checked = False
                Next iCheck
                'Grava o XML do Lote na Pasta de Saída
                Dim arquivo As String = NumLote & "-env-lot.xml"
                ' UTF8Encoding(False) writes without a byte order mark. The name is
                ' NumLote-env-lot.xml in the same directory as the source files, and an existing
                ' file with that name is overwritten.
                Dim xmlW As New XmlTextWriter(DirSaida & "\" & arquivo, New UTF8Encoding(False))
                docEnvLot.WriteTo(xmlW)
                xmlW.Close()
                ' The batch file itself is also recorded, so it gets the operation's icon color
                ' next to its source documents.
                Dim RWLote As DataRow = TabelaOP.NewRow
                RWLote("arquivo") = arquivo
                RWLote("local") = "saida"
                TabelaOP.Rows.Add(RWLote)
                ' The success line names the generated file; a log line is written only when this
                ' list had checked items.
                txtLog.Text &= "Geração de Lote de NFe/CTe efetuado com sucesso. Nome do Arquivo: " & arquivo & vbCrLf
            End If
        Catch ex As Exception
            ' A failure while building or writing skips the refresh and recoloring below, and
            ' CorOperacao is not toggled.
            MessageBox.Show(ex.Message, "Erro", MessageBoxButtons.OK, MessageBoxIcon.Error)
            txtLog.Text &= "ERRO: " & ex.Message & vbCrLf
            Return
        End Try
        Try
            ' Same build-and-write process for the entry list. The file goes to DirEntrada and the
            ' rows are tagged "entrada".
            If ListViewDE.CheckedItems.Count > 0 Then
                For Each iCheck As ListViewItem In ListViewDE.CheckedItems
                    Dim docAtual As New XmlDocument
                    docAtual.XmlResolver = Nothing
                    ' Loaded from DirEntrada, matching the validation pass for this list.
                    docAtual.Load(DirEntrada & "\" & iCheck.Text)
                    'Pega no documento o node de interesse
                    Dim NodeInt As XmlNodeList
                    If TIPODOCUMENTOS = tpDocumento.NFe Then
                        NodeInt = docAtual.GetElementsByTagName("NFe", "http://www.portalfiscal.inf.br/nfe")
                    Else
                        NodeInt = docAtual.GetElementsByTagName("CTe", "http://www.portalfiscal.inf.br/cte")
                    End If
                    'Adiciona o node de Interesse ao documento do lote
                    nodeLote(0).AppendChild(docEnvLot.ImportNode(NodeInt(0), True))
                    'Inclui registro na tabela
                    Dim RW As DataRow = TabelaOP.NewRow
                    RW("arquivo") = iCheck.Text
                    RW("local") = "entrada"
                    TabelaOP.Rows.Add(RW)
                    iCheck.Checked = False
                Next iCheck
                'Grava o XML do Lote na Pasta de Entrada
                Dim arquivo As String = NumLote & "-env-lot.xml"
                ' The entry batch is written into DirEntrada, using the same naming and encoding
                ' as the output case.
                Dim xmlW As New XmlTextWriter(DirEntrada & "\" & arquivo, New UTF8Encoding(False))
                docEnvLot.WriteTo(xmlW)
                xmlW.Close()
                Dim RWLote As DataRow = TabelaOP.NewRow
                RWLote("arquivo") = arquivo
                RWLote("local") = "entrada"
                TabelaOP.Rows.Add(RWLote)
                txtLog.Text &= "Geração de Lote de NFe/CTe efetuado com sucesso. Nome do Arquivo: " & arquivo & vbCrLf
            End If
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Erro", MessageBoxButtons.OK, MessageBoxIcon.Error)
            txtLog.Text &= "ERRO: " & ex.Message & vbCrLf
            Return
        End Try

        ' Recoloring runs after AtualizaLVEntrada(False), so it applies to the items that call
        ' leaves in the list.
        If DirEntrada.Trim() <> "" Then
            ' Called only when the entry directory is configured, whether or not this run used the
            ' entry list.
            AtualizaLVEntrada(False)
            'Altera a cor dos Icones
            For Each itemLV As ListViewItem In ListViewDE.Items
                For Each DOC As DataRow In TabelaOP.Rows
                    ' The match ignores case on both file name and location, so both the sources
                    ' and the batch file in this directory are marked. The DataRow values are
                    ' late-bound Objects.
                    If DOC("arquivo").toUpper = itemLV.Text.ToUpper And DOC("local").toLower = "entrada" Then
                        ' The icon depends on the current CorOperacao, which is toggled only after
                        ' both lists are recolored. All files from one run therefore share one
                        ' icon.
                        If CorOperacao = "vermelho" Then
                            itemLV.ImageIndex = 10
                        Else
                            itemLV.ImageIndex = 9
                        End If
                        ' One matching row is enough to set the icon, so the inner scan stops
                        ' there.
                        Exit For
                    End If
                Next
            Next
        End If
        ' Same refresh and recolor for the output list, matching rows tagged "saida".
        If DirSaida.Trim() <> "" Then
            AtualizaLVSaida(False)
            'Altera a cor dos Icones
            For Each itemLV As ListViewItem In ListViewDS.Items
                For Each DOC As DataRow In TabelaOP.Rows
                    ' Only rows recorded for the output directory match here, so a same-named file
                    ' in the entry directory is not recolored by this loop.
                    If DOC("arquivo").toUpper = itemLV.Text.ToUpper And DOC("local").toLower = "saida" Then
                        If CorOperacao = "vermelho" Then
                            itemLV.ImageIndex = 10
                        Else
                            itemLV.ImageIndex = 9
                        End If
                        Exit For
                    End If
                Next
            Next
        End If
        'Altera a cor da operação
        If CorOperacao = "vermelho" Then
            ' Alternating between "vermelho" and "azul" gives the next batch the other icon, so
            ' adjacent operations stay visually distinct. Any value other than "vermelho" switches
            ' to "vermelho".
            CorOperacao = "azul"
        Else
            CorOperacao = "vermelho"
        End If
        ' Reached only when no step returned early.
        MessageBox.Show("Processo de Geração de Lote de NFe/CTe efetuado com sucesso! ", "Informação", MessageBoxButtons.OK, MessageBoxIcon.Information)

    End Sub

#End Region

End Class
