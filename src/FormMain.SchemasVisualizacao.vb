Imports System
Imports System.Data
Imports System.Windows.Forms
Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Cryptography.Xml
Imports System.Xml
Imports System.IO
Imports System.Threading.Thread


Partial Public Class FormMain
    Inherits System.Windows.Forms.Form

#Region "Variáveis Globais (para toda a classe)"

    ' Vars Globais
    '
#End Region

#Region "Validação dos Arquivos"


    Private Function ValidaSCHEMAretConsStatServCTe(ByRef doc As XmlDocument, ByVal obrigaAssinatura As Boolean, Optional ByRef txtMsg As String = "") As Boolean
        ' Função utilizada para validar o arquivo de distribuição em relação ao seu schema.
        ' Requer a passagem do arquivo de distribuição em XMLDocument, obrigatoriedade de assinatura (true ou false)
        ' e string para levar a mensagem de erro de volta
        ' A função retornará boolean 
        Try
            ' A missing or blank versao attribute fails here, before any schema path is built. A
            ' document without a root element throws, and the Catch below turns that into a False
            ' result with the exception text.
            If IsNothing(doc.DocumentElement.Attributes("versao")) OrElse doc.DocumentElement.Attributes("versao").Value.Trim = "" Then
                txtMsg = "Não foi possível identificar a versão da mensagem" & vbNewLine
                Return False
            End If
            ' The trimmed version goes straight into the schema file name. For example, versao
            ' "3.00" looks for "retConsStatServCte_v3.00.xsd" inside DirSCHEMA.
            Dim versaoArquivo As String = doc.DocumentElement.Attributes("versao").Value.Trim
            Dim oValidador As New ValidadorXmlSchema

            ' Testando o arquivo de schema
            If Not File.Exists(DirSCHEMA & "\" & "retConsStatServCte_v" & versaoArquivo & ".xsd") Then
                txtMsg = "retConsStatServCte = 'retConsStatServCte_v" & versaoArquivo & ".xsd' Arquivo de SCHEMA não encontrado"
                Return False
            Else
                Dim arquivoSchema As String = DirSCHEMA & "\" & "retConsStatServCte_v" & versaoArquivo & ".xsd"
                ' The namespace passed must match the schema's target namespace. This message is
                ' validated against the CTe namespace.
                If Not oValidador.ValidXmlDoc(doc, "http://www.portalfiscal.inf.br/cte", arquivoSchema) Then
                    txtMsg = oValidador.Msg
                    Return False
                End If
            End If
            ' txtMsg is "OK" only on success. On failure it holds the validator's message, the
            ' missing-schema text or the exception message.
            txtMsg = "OK"
            Return True
        Catch ex As Exception
            txtMsg = ex.Message
            Return False
        End Try
    End Function

    Private Function ValidaSCHEMAprocNFe(ByRef doc As XmlDocument, ByVal obrigaAssinatura As Boolean, Optional ByRef txtMsg As String = "") As Boolean
        ' Função utilizada para validar o arquivo de distribuição em relação ao seu schema.
        ' Requer a passagem do arquivo de distribuição em XMLDocument, obrigatoriedade de assinatura (true ou false)
        ' e string para levar a mensagem de erro de volta
        ' A função retornará boolean 
        Try
            If IsNothing(doc.DocumentElement.Attributes("versao")) OrElse doc.DocumentElement.Attributes("versao").Value.Trim = "" Then
                txtMsg = "Não foi possível identificar a versão da mensagem" & vbNewLine
                Return False
            End If
            Dim versaoArquivo As String = doc.DocumentElement.Attributes("versao").Value.Trim
            Dim oValidador As New ValidadorXmlSchema

            ' Testando o arquivo de SCHEMA XSD
            If Not File.Exists(DirSCHEMA & "\" & "procNFe_v" & versaoArquivo & ".xsd") Then
                txtMsg = "procNFe = 'procNFe_v" & versaoArquivo & ".xsd' Arquivo de SCHEMA não encontrado"
                Return False
            Else
                Dim arquivoSchema As String = DirSCHEMA & "\" & "procNFe_v" & versaoArquivo & ".xsd"
                ' procNFe is the only one of these messages validated against the NFe namespace.
                If Not oValidador.ValidXmlDoc(doc, "http://www.portalfiscal.inf.br/nfe", arquivoSchema) Then
                    txtMsg = oValidador.Msg
                    Return False
                End If
            End If
            txtMsg = "OK"
            Return True
        Catch ex As Exception
            txtMsg = ex.Message
            Return False
        End Try
    End Function

    Private Function ValidaSCHEMAprocCTe(ByRef doc As XmlDocument, ByVal obrigaAssinatura As Boolean, Optional ByRef txtMsg As String = "") As Boolean
        ' Função utilizada para validar o arquivo de distribuição em relação ao seu schema.
        ' Requer a passagem do arquivo de distribuição em XMLDocument, obrigatoriedade de assinatura (true ou false)
        ' e string para levar a mensagem de erro de volta
        ' A função retornará boolean 
        Try
            If IsNothing(doc.DocumentElement.Attributes("versao")) OrElse doc.DocumentElement.Attributes("versao").Value.Trim = "" Then
                txtMsg = "Não foi possível identificar a versão da mensagem" & vbNewLine
                Return False
            End If
            Dim versaoArquivo As String = doc.DocumentElement.Attributes("versao").Value.Trim
            Dim oValidador As New ValidadorXmlSchema

            ' Testando o arquivo de SCHEMA XSD
            If Not File.Exists(DirSCHEMA & "\" & "procCTe_v" & versaoArquivo & ".xsd") Then
                txtMsg = "procCTe = 'procCTe_v" & versaoArquivo & ".xsd' Arquivo de SCHEMA não encontrado"
                Return False
            Else
                Dim arquivoSchema As String = DirSCHEMA & "\" & "procCTe_v" & versaoArquivo & ".xsd"
                If Not oValidador.ValidXmlDoc(doc, "http://www.portalfiscal.inf.br/cte", arquivoSchema) Then
                    txtMsg = oValidador.Msg
                    Return False
                End If
            End If
            txtMsg = "OK"
            Return True
        Catch ex As Exception
            txtMsg = ex.Message
            Return False
        End Try
    End Function

    Private Function IsNFeAssinada(ByRef doc As XmlDocument) As Boolean
        ' Verifica se a NFe está assinada digitalmente. Se estiver retornará true.
        ' Se não estiver assinada retornará false.
        Dim SignatureList As XmlNodeList = doc.GetElementsByTagName("Signature", "http://www.w3.org/2000/09/xmldsig#")
        ' This only tests that at least one XMLDSig Signature element exists anywhere in the
        ' document. The signature itself is not verified.
        If SignatureList.Count > 0 Then
            Return True
        Else
            Return False
        End If
    End Function

#End Region

#Region "Mapear os SCHEMAS"

    Private Sub MapeiaSCHEMAS()
        Try
            ' The schema folder is looked up only while DirSCHEMA is empty. Once it is set, later
            ' calls reuse it and only recheck for .xsd files.
            If DirSCHEMA = "" Then
                ' ----------------------------------------------------------------------
                ' Buscando o SCHEMA
                ' ----------------------------------------------------------------------
                If Directory.Exists(My.Application.Info.DirectoryPath + "\Schema") Then
                    DirSCHEMA = My.Application.Info.DirectoryPath + "\Schema"
                    LblSchemaTxt.Text = DirSCHEMA
                Else
                    txtLog.Text = "Não foi possível mapear o diretório de SCHEMAS." & vbNewLine
                    Exit Sub
                End If
            End If
            Dim Dirinfo As DirectoryInfo = New DirectoryInfo(DirSCHEMA)
            Dim Arquivosxsd As FileInfo() = Dirinfo.GetFiles("*.xsd")
            ' DirSCHEMA stays set even when the folder holds no .xsd files. The user sees this
            ' message and every later validation fails with "not found".
            If Arquivosxsd.Length = 0 Then
                ' Se não há arquivos de SCHEMA no diretório,
                ' então deve emitir uma mensagem ao usuário
                txtLog.Text = "Não foi possível encontrar os arquivos de SCHEMA no diretório: " & DirSCHEMA & vbNewLine
                Exit Sub
            End If
        Catch ex As Exception
            ' Errors replace the whole log text instead of appending to it.
            txtLog.Text = ex.Message
        End Try
    End Sub

#End Region

#Region "Metodos"


    Private Sub Vizualiza()
        Dim item As ListViewItem
        Dim itemSaida As ListViewItem
        Dim TabelaVisualizados As DataTable
        Dim FormVizualiza As FormVizualiza
        Dim DR As DataRow

        txtLog.Text = "OPERAÇÃO: Vizualização de Arquivos." & vbNewLine

        ' Verifica se existe algum item marcado
        If ListViewDS.CheckedItems.Count = 0 And ListViewDE.CheckedItems.Count = 0 Then
            MessageBox.Show("Selecione no Diretório de Saída ou no Diretório de Entrada os arquivos que deseja visualizar", "Erro", MessageBoxButtons.OK, MessageBoxIcon.Error)
            txtLog.Text &= "ERRO: Selecione no Diretório de Saída ou no Diretório de Entrada os Arquivos que deseja visualizar." & vbNewLine
            Exit Sub
        End If

        ' Cria o Datatable para armazenar os arquivos visualizados
        TabelaVisualizados = New DataTable
        ' Records each file opened, with the list it came from, so the marks can be applied after
        ' the list updates below.
        With TabelaVisualizados
            .Columns.Add("arquivo")
            .Columns.Add("local")
        End With

        ' ABRE CADA ARQUIVO NO RESPECTIVO FORMULÁRIO
        For Each item In ListViewDE.CheckedItems
            ' Each checked file opens in its own window, which does not block the main form.
            FormVizualiza = New FormVizualiza(DirEntrada & "\" & item.Text)
            FormVizualiza.Show()
            ' Insere no DataTable
            DR = TabelaVisualizados.NewRow
            DR.Item("arquivo") = item.Text
            DR.Item("local") = "entrada"
            TabelaVisualizados.Rows.Add(DR)
            txtLog.Text &= "Visualizando " & DirEntrada & "\" & item.Text & vbNewLine
        Next
        For Each itemSaida In ListViewDS.CheckedItems
            FormVizualiza = New FormVizualiza(DirSaida & "\" & itemSaida.Text)
            FormVizualiza.Show()
            ' Insere no DataTable
            DR = TabelaVisualizados.NewRow
            DR.Item("arquivo") = itemSaida.Text
            DR.Item("local") = "saida"
            TabelaVisualizados.Rows.Add(DR)
            txtLog.Text &= "Visualizando " & DirSaida & "\" & itemSaida.Text & vbNewLine
        Next

        ' Marks are applied after AtualizaLVEntrada runs. Names are compared case-insensitively
        ' against the recorded table, and only rows tagged "entrada" count, so a file with the
        ' same name in the other list is not marked.
        If Not DirEntrada.Trim = "" Then
            ' ATUALIZA O STATUS PARA VISUALIZADOS NO LISTVIEW DE entrada
            AtualizaLVEntrada(False)
            For Each item In ListViewDE.Items
                For Each DR In TabelaVisualizados.Rows
                    If DR.Item("arquivo").toUpper = item.Text.ToUpper() And DR.Item("local").toLower = "entrada" Then
                        ' CorOperacao starts empty, so the first viewing uses image 9 and switches
                        ' the colour to "vermelho". The next viewing uses 10, then 9 again, and so
                        ' on.
                        If CorOperacao = "vermelho" Then
                            item.ImageIndex = 10
                        Else
                            item.ImageIndex = 9
                        End If
                    End If
                Next
            Next
        End If
        ' Same marking for the output list, using only rows tagged "saida".
        If Not DirSaida.Trim = "" Then
            AtualizaLVSaida(False)
            For Each item In ListViewDS.Items
                For Each DR In TabelaVisualizados.Rows
                    If DR.Item("arquivo").toUpper = item.Text.ToUpper() And DR.Item("local").toLower = "saida" Then
                        If CorOperacao = "vermelho" Then
                            item.ImageIndex = 10
                        Else
                            item.ImageIndex = 9
                        End If
                    End If
                Next
            Next
        End If

        ' alternando as cores para a proxima operação
        If CorOperacao = "vermelho" Then
            CorOperacao = "azul"
        Else
            CorOperacao = "vermelho"
        End If
    End Sub


#End Region

End Class
