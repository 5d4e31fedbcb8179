' Validates the XML messages the user has checked in the input list (ListViewDE) and output list
' (ListViewDS), and rebuilds both lists with each file's message type. RotinaValidar loads each
' checked file and passes it to ValidaSCHEMAandSIG, with False for input files and True for output
' files, and stores the returned error flag in a local DataTable. It then rebuilds the lists
' through AtualizaLVSaida and AtualizaLVEntrada with logging off, and matches the table rows back
' to the new items to set their status icons. These routines share DirEntrada, DirSaida, txtLog
' and CorOperacao, and CorOperacao flips after every completed run. GetCertificateBySubject is
' separate: it returns the current user's personal-store certificate whose subject matches
' exactly.
#Region "Imports"

Imports System.IO
Imports System.Xml
Imports System.Xml.XPath
Imports System.Security
Imports System.Security.Cryptography
Imports System.Security.Cryptography.Pkcs
Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Cryptography.Xml
Imports System.Runtime.InteropServices
Imports System.Data.OleDb

#End Region

Partial Public Class FormMain
    Inherits System.Windows.Forms.Form

#Region "Membros"

#End Region

#Region "Validação do Schema e assinatura Xml"

    ''' <summary>
    ''' Rotina para validar o Schema e a assinatura Xml
    ''' apenas das mensagens selecionados na ListView de entrada e/ou saida.
    ''' </summary>
    Private Sub RotinaValidar()

        ' Assigning instead of appending wipes the log left by earlier operations, so the log only
        ' describes this validation run.
        Me.txtLog.Text = "OPERAÇÃO: Validação de SCHEMA e assinatura Xml." & vbCrLf & vbCrLf

        ' Both sides of And are always evaluated, and the run stops only when both directories are
        ' blank; one configured directory is enough to continue.
        If DirSaida.Trim = "" And DirEntrada.Trim = "" Then
            Call MessageBox.Show("Configure o Diretório de Entrada ou o Diretório de Saída", "Erro", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Me.txtLog.Text = Me.txtLog.Text + "ERRO: Configure o Diretório de Entrada ou o Diretório de Saída." & vbCrLf
            Exit Sub
        End If

        ' Likewise, the run aborts only when neither list has a checked item; checked items in
        ' just one list are processed and the other loop simply does nothing.
        If Me.ListViewDS.CheckedItems.Count = 0 And Me.ListViewDE.CheckedItems.Count = 0 Then
            Call MessageBox.Show("Selecione no Diretório de Saída ou no Diretório de Entrada as Mensagens que deseja validar o SCHEMA e assinatura Xml.", "Erro", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Me.txtLog.Text = Me.txtLog.Text + "ERRO: Selecione no Diretório de Saída ou no Diretório de Entrada as Mensagens que deseja validar SCHEMA e assinatura Xml." & vbCrLf
            Exit Sub
        End If

        'Cria uma tabela para acumular o status de cada arquivo
        Dim TabelaStatus As DataTable = New DataTable
        ' The columns hold strings. "local" records "entrada" or "saida", so a file name that
        ' exists in both directories keeps two separate results when statuses are matched back
        ' later.
        TabelaStatus.Columns.Add("arquivo")
        TabelaStatus.Columns.Add("local")
        TabelaStatus.Columns.Add("erro")

        'Valida SChema e Assinatura de cada arquivo selecionado no Diretório de Entrada
        For Each itemX As ListViewItem In Me.ListViewDE.CheckedItems

            ' Reset for every file, so a failure on one file never carries over to the next.
            Dim erroValidaSchemaeAssinatura As Boolean = False
            ' Start time for this file's duration. The measured span also covers the time spent on
            ' failures caught below.
            Dim DataInicial As Date = Date.Now

            Try

                Me.txtLog.Text = Me.txtLog.Text + "--------------------------------------------------------------------------------------------------------" & vbCrLf
                Me.txtLog.Text = Me.txtLog.Text + "Nome do Arquivo: " + itemX.Text & vbCrLf & vbCrLf

                'Carrega o arquivo XML
                Dim doc As XmlDocument = New XmlDocument()
                ' Whitespace is kept so the document is validated exactly as written; reformatting
                ' whitespace would change the content a digital signature was computed over.
                doc.PreserveWhitespace = True
                ' The path is the input directory, a backslash and the list item's text, which
                ' AtualizaLVEntrada set to the file name.
                doc.Load(DirEntrada & "\" & itemX.Text)
                Me.txtLog.Text = Me.txtLog.Text + "PARSER XML: OK" & vbCrLf

                'Valida o Schema e a Assinatura
                erroValidaSchemaeAssinatura = ValidaSCHEMAandSIG(doc, False)

            Catch ex As XmlException
                ' A document that does not parse counts as an error, and the parser message is
                ' logged under the same "PARSER XML" label used for success.
                erroValidaSchemaeAssinatura = True
                Me.txtLog.Text = Me.txtLog.Text + "PARSER XML: " + ex.Message & vbCrLf
            Catch ex As System.Exception
                ' Any other exception, including one raised during validation, is also recorded as
                ' an error instead of stopping the loop over the remaining files.
                erroValidaSchemaeAssinatura = True
                Me.txtLog.Text = Me.txtLog.Text + "Erro inesperado: " + ex.Message & vbCrLf
            End Try

            Dim Tempo As TimeSpan = Date.Now.Subtract(DataInicial)
            ' Duration() makes the span non-negative even if the clock moves backwards between the
            ' two readings.
            Me.txtLog.Text = Me.txtLog.Text + vbCrLf + "Tempo de duração do processo: " + Tempo.Duration.ToString() + vbCrLf & vbCrLf

            'Grava as informações na Tabela
            Dim Nr As DataRow
            ' A row is added for every checked file whatever the outcome, with "sim" for an error
            ' and "nao" otherwise; the icon pass below reads exactly these values.
            Nr = TabelaStatus.NewRow()
            Nr("arquivo") = itemX.Text
            Nr("local") = "entrada"
            If erroValidaSchemaeAssinatura Then
                Nr("erro") = "sim"
            Else
                Nr("erro") = "nao"
            End If
            TabelaStatus.Rows.Add(Nr)

            'Desmarca o item na Lista
            itemX.Checked = False

        Next

        'Valida SChema e Assinatura de cada arquivo selecionado no Diretório de Saída 
        For Each itemX As ListViewItem In Me.ListViewDS.CheckedItems

            ' Same per-file flow as the input loop, but it reads from DirSaida, passes True to
            ' ValidaSCHEMAandSIG and tags rows as "saida".
            Dim erroValidaSchemaeAssinatura As Boolean = False
            Dim DataInicial As Date = Date.Now

            Try

                Me.txtLog.Text = Me.txtLog.Text + "--------------------------------------------------------------------------------------------------------" & vbCrLf
                Me.txtLog.Text = Me.txtLog.Text + "Nome do Arquivo: " + itemX.Text & vbCrLf & vbCrLf

                'Carrega o arquivo XML
                Dim doc As XmlDocument = New XmlDocument()
                ' Whitespace is preserved for the same signature reason as in the input loop.
                doc.PreserveWhitespace = True
                doc.Load(DirSaida & "\" & itemX.Text)
                Me.txtLog.Text = Me.txtLog.Text + "PARSER XML: OK" & vbCrLf

                'Valida o Schema e a Assinatura
                erroValidaSchemaeAssinatura = ValidaSCHEMAandSIG(doc, True)

            Catch ex As XmlException
                ' Parse failures of output files are recorded as errors just like input files.
                erroValidaSchemaeAssinatura = True
                Me.txtLog.Text = Me.txtLog.Text + "PARSER XML: " + ex.Message & vbCrLf
            Catch ex As System.Exception
                erroValidaSchemaeAssinatura = True
                Me.txtLog.Text = Me.txtLog.Text + "Erro inesperado: " + ex.Message & vbCrLf
            End Try

            Dim Tempo As TimeSpan = Date.Now.Subtract(DataInicial)
            Me.txtLog.Text = Me.txtLog.Text + vbCrLf + "Tempo de duração do processo: " + Tempo.Duration.ToString() + vbCrLf & vbCrLf

            'Grava as informações na Tabela
            Dim Nr As DataRow
            Nr = TabelaStatus.NewRow()
            Nr("arquivo") = itemX.Text
            ' This tag must equal the literal "saida" compared in the icon pass, or the file's
            ' result will never be shown.
            Nr("local") = "saida"
            If erroValidaSchemaeAssinatura Then
                Nr("erro") = "sim"
            Else
                Nr("erro") = "nao"
            End If
            TabelaStatus.Rows.Add(Nr)

            'Desmarca o item na Lista
            itemX.Checked = False

        Next

        'Atualiza a ListView dos arquivos validados no diretório de saída
        If Me.DirSaida.Trim <> "" Then

            ' The rebuild clears and recreates every item with the neutral icon 6 and no check
            ' mark, so the results have to be reapplied from TabelaStatus afterwards. False keeps
            ' the file listing out of the validation log.
            AtualizaLVSaida(False)

            'Recupera o status de todos os arquivos da ListView validados no diretório de saída
            For Each itemX As ListViewItem In Me.ListViewDS.Items
                ' Every item is compared against every row. Files that were not validated find no
                ' match and keep icon 6.
                For Each myrow As DataRow In TabelaStatus.Rows
                    'Verifica se o item corresponde ao arquivo validado
                    If myrow("arquivo").toUpper = itemX.Text.ToUpper And myrow("local").toLower = "saida" Then
                        ' The icon pair depends on CorOperacao. When it is "vermelho", an error
                        ' shows icon 12 and a success icon 10; any other value gives 11 for an
                        ' error and 9 for a success.
                        If myrow("erro").toLower = "sim" Then
                            If Me.CorOperacao = "vermelho" Then
                                itemX.ImageIndex = 12
                            Else
                                itemX.ImageIndex = 11
                            End If
                        Else
                            If Me.CorOperacao = "vermelho" Then
                                itemX.ImageIndex = 10
                            Else
                                itemX.ImageIndex = 9
                            End If
                        End If
                        ' The search stops at the first matching row; each file name appears at
                        ' most once per location, so there is nothing more to find.
                        Exit For
                    End If
                Next
            Next

        End If

        'Atualiza a ListView dos arquivos validados no diretório de entrada
        If Me.DirEntrada.Trim <> "" Then

            ' The input list is rebuilt the same way, so the input results also have to be
            ' reapplied.
            AtualizaLVEntrada(False)

            'Recupera o status de todos os arquivos da ListView validados no diretório de entrada
            For Each itemX As ListViewItem In Me.ListViewDE.Items
                For Each myrow As DataRow In TabelaStatus.Rows
                    'Verifica se o item corresponde ao arquivo validado
                    If myrow("arquivo").toUpper = itemX.Text.ToUpper And myrow("local").toLower = "entrada" Then
                        ' The icon choice is the same as for the output list: 12/10 when
                        ' CorOperacao is "vermelho", otherwise 11/9.
                        If myrow("erro").toLower = "sim" Then
                            If Me.CorOperacao = "vermelho" Then
                                itemX.ImageIndex = 12
                            Else
                                itemX.ImageIndex = 11
                            End If
                        Else
                            If Me.CorOperacao = "vermelho" Then
                                itemX.ImageIndex = 10
                            Else
                                itemX.ImageIndex = 9
                            End If
                        End If
                        Exit For
                    End If
                Next
            Next

        End If

        Me.txtLog.Text = Me.txtLog.Text + "Processo de validação de SCHEMA e assinatura Xml completo." & vbCrLf & vbCrLf
        Call MessageBox.Show("Processo de validação de SCHEMA e assinatura Xml completo. ", "Informação", MessageBoxButtons.OK, MessageBoxIcon.Information)

        ' The colour flips after each completed run so that consecutive runs use different icons.
        ' For example, a run with "azul" marks errors with 11, then switches to "vermelho", so the
        ' next run marks errors with 12. Any value other than "vermelho" becomes "vermelho". Runs
        ' that abort early leave the colour unchanged.
        If Me.CorOperacao = "vermelho" Then
            Me.CorOperacao = "azul"
        Else
            Me.CorOperacao = "vermelho"
        End If

    End Sub

#End Region

#Region "Atualiza Lista dos Arquivos de Entrada"

    ''' <summary>
    ''' Subrotina para carregar apenas os arquivos xml encontrados no Diretórios de Entrada.
    ''' </summary>
    Private Sub AtualizaLVEntrada(Optional ByVal MostraLog As Boolean = True)

        ' With no input directory the method returns before Clear, so whatever the list already
        ' showed stays in place.
        If Me.DirEntrada.Trim = "" Then
            Exit Sub
        End If

        ' The list is emptied before scanning, so a rebuild shows the directory's current contents
        ' and drops earlier icons and check marks.
        Me.ListViewDE.Items.Clear()
        Cursor.Current = Cursors.WaitCursor
        Dim ContaArquivos As Integer

        'Lista todos os arquivos na pasta selecionada
        Dim dir As DirectoryInfo = New DirectoryInfo(Me.DirEntrada)

        'Lista apenas os Arquivos xml encontrados no Diretório
        Dim lista As FileInfo() = dir.GetFiles("*.xml")

        Dim Log As String = ""
        ' The count line is always built but only written to txtLog when MostraLog is True;
        ' RotinaValidar passes False.
        Log = Log + "Quantidade de arquivos .xml encontrados no Diretório de Entrada:" + lista.Length.ToString() + vbCrLf

        'Se não houver arquivos xml encontrados, então finaliza a rotina 
        If lista.Length = 0 Then
            ' With no XML files the list has already been cleared and stays empty.
            If MostraLog Then
                Me.txtLog.Text = Me.txtLog.Text + Log
            End If
            Exit Sub
        End If

        ContaArquivos = 0

        For Each fi As FileInfo In lista

            Dim item As ListViewItem = New ListViewItem
            item.Text = fi.Name
            ' Icon 6 marks a file that has been listed but not validated; RotinaValidar later
            ' replaces it with one of icons 9 to 12.
            item.ImageIndex = 6
            item.Checked = False

            ' Only the root element's name is read here, so this load does not preserve
            ' whitespace.
            Dim doc As XmlDocument = New XmlDocument()
            Dim TpArquivo As String = ""

            ' The file type comes from the root element's qualified name, compared exactly, so a
            ' root written with a namespace prefix or in a different case falls through to
            ' "DESCONHECIDO".
            Try
                'Carrega o arquivo XML
                doc.Load(Me.DirEntrada & "\" & fi.Name)

                'Verifica o RootNode para Identificar o Tipo de Arquivo
                If doc.DocumentElement.Name = "enviNFe" Then
                    TpArquivo = "Lote de NF-e"
                ElseIf doc.DocumentElement.Name = "enviCTe" Then
                    TpArquivo = "Lote de CT-e"
                ElseIf doc.DocumentElement.Name = "NFe" Then
                    TpArquivo = "NF-e"
                ElseIf doc.DocumentElement.Name = "CTe" Then
                    TpArquivo = "CT-e"
                ElseIf doc.DocumentElement.Name = "retEnviNFe" Or doc.DocumentElement.Name = "retEnviCTe" Then
                    TpArquivo = "Resposta do Pedido de Autorização de Uso"
                ElseIf doc.DocumentElement.Name = "consReciNFe" Or doc.DocumentElement.Name = "consReciCTe" Then
                    TpArquivo = "Consulta do Recibo"
                ElseIf doc.DocumentElement.Name = "retConsReciNFe" Or doc.DocumentElement.Name = "retConsReciCTe" Then
                    TpArquivo = "Resultado do Processamento do Lote"
                ElseIf doc.DocumentElement.Name = "cancNFe" Or doc.DocumentElement.Name = "cancCTe" Then
                    TpArquivo = "Cancelamento - Pedido"
                ElseIf doc.DocumentElement.Name = "retCancNFe" Or doc.DocumentElement.Name = "retCancCTe" Then
                    TpArquivo = "Cancelamento - Resposta"
                ElseIf doc.DocumentElement.Name = "inutNFe" Or doc.DocumentElement.Name = "inutCTe" Then
                    TpArquivo = "Inutilização - Pedido"
                ElseIf doc.DocumentElement.Name = "retInutNFe" Or doc.DocumentElement.Name = "retInutCTe" Then
                    TpArquivo = "Inutilização - Resposta"
                ElseIf doc.DocumentElement.Name = "consSitNFe" Then
                    TpArquivo = "Consulta Situação Atual da NF-e"
                ElseIf doc.DocumentElement.Name = "consSitCTe" Then
                    TpArquivo = "Consulta Situação Atual da CT-e"
                ElseIf doc.DocumentElement.Name = "retConsSitNFe" Then
                    TpArquivo = "Resposta à Consulta Situação Atual da NF-e"
                ElseIf doc.DocumentElement.Name = "retConsSitCTe" Then
                    TpArquivo = "Resposta à Consulta Situação Atual da CT-e"
                ElseIf doc.DocumentElement.Name = "consStatServ" Then
                    TpArquivo = "Consulta do Status do Serviço"
                ElseIf doc.DocumentElement.Name = "retConsStatServ" Then
                    TpArquivo = "Resposta à Consulta do Status do Serviço"
                ElseIf doc.DocumentElement.Name = "nfeProc" Then
                    TpArquivo = "Distribuição da NF-e processada"
                ElseIf doc.DocumentElement.Name = "cteProc" Then
                    TpArquivo = "Distribuição da CT-e processada"
                Else
                    TpArquivo = "DESCONHECIDO"
                End If

            Catch ex As XmlException
                ' A load failure does not drop the file: the error text takes the place of the
                ' type, so the user can still see and select the file.
                TpArquivo = "Erro no Parser do Xml. " & ex.Message
            Catch ex As System.Exception
                TpArquivo = "Erro no arquivo xml. " & ex.Message
            End Try

            item.SubItems.Add(TpArquivo)
            ' fi.Length / 1024 is a Double, and Decimal.Round rounds halves to even. So 1536 bytes
            ' (1.5) shows as "2 Kb", 2560 bytes (2.5) as "2 Kb", and 500 bytes as "0 Kb".
            item.SubItems.Add(Decimal.Round(New Decimal(fi.Length / 1024)).ToString() & " Kb")

            Me.ListViewDE.Items.Add(item)

            ' Lets the form repaint and handle input between files while a large directory is
            ' being parsed.
            Application.DoEvents()

            ContaArquivos = ContaArquivos + 1
            ' Each file adds a line such as " Arquivo (3) : x.xml - Tipo de Arquivo: NF-e".
            Log = Log + " Arquivo (" & ContaArquivos & ") : " + fi.Name + " - Tipo de Arquivo: " + TpArquivo + vbCrLf

        Next


        ' The wait cursor is restored only after the loop; the early return for an empty directory
        ' does not reach this line.
        Cursor.Current = Cursors.Default

        If MostraLog Then
            Me.txtLog.Text = Me.txtLog.Text + Log
        End If

    End Sub

#End Region

#Region "Atualiza Lista dos Arquivos de Saída"

    ''' <summary>
    ''' Subrotina para carregar apenas os arquivos xml encontrados no Diretórios de Saída.
    ''' </summary>
    Private Sub AtualizaLVSaida(Optional ByVal MostraLog As Boolean = True)

        ' With no output directory the method returns before clearing, so the list keeps its
        ' previous items.
        If Me.DirSaida.Trim = "" Then
            Exit Sub
        End If

        ' Clearing first means the later icon pass in RotinaValidar sees only freshly created
        ' items.
        Me.ListViewDS.Items.Clear()
        Cursor.Current = Cursors.WaitCursor
        Dim ContaArquivos As Integer

        'Lista todos os arquivos na pasta selecionada
        Dim dir As DirectoryInfo = New DirectoryInfo(Me.DirSaida)

        'Lista apenas os Arquivos xml encontrados no Diretório
        Dim lista As FileInfo() = dir.GetFiles("*.xml")

        Dim Log As String = ""
        Log = Log + "Quantidade de arquivos .xml encontrados no Diretório de Saída:" + lista.Length.ToString() + vbCrLf

        'Se não houver arquivos xml encontrados, então finaliza a rotina 
        If lista.Length = 0 Then
            If MostraLog Then
                Me.txtLog.Text = Me.txtLog.Text + Log
            End If
            Exit Sub
        End If

        ContaArquivos = 0

        For Each fi As FileInfo In lista

            Dim item As ListViewItem = New ListViewItem
            item.Text = fi.Name
            ' The neutral icon 6 is shared with the input list, so both lists start from the same
            ' unvalidated state.
            item.ImageIndex = 6
            item.Checked = False

            Dim doc As XmlDocument = New XmlDocument()
            ' Unlike the input listing, this one loads with whitespace preserved; only the root
            ' name is read in either case.
            doc.PreserveWhitespace = True

            Dim TpArquivo As String = ""

            ' The root-name mapping is identical to AtualizaLVEntrada, so a new message type must
            ' be added to both methods to be recognised in both lists.
            Try
                'Carrega o arquivo XML
                doc.Load(Me.DirSaida & "\" & fi.Name)

                'Verifica o RootNode para Identificar o Tipo de Arquivo
                If doc.DocumentElement.Name = "enviNFe" Then
                    TpArquivo = "Lote de NF-e"
                ElseIf doc.DocumentElement.Name = "enviCTe" Then
                    TpArquivo = "Lote de CT-e"
                ElseIf doc.DocumentElement.Name = "NFe" Then
                    TpArquivo = "NF-e"
                ElseIf doc.DocumentElement.Name = "CTe" Then
                    TpArquivo = "CT-e"
                ElseIf doc.DocumentElement.Name = "retEnviNFe" Or doc.DocumentElement.Name = "retEnviCTe" Then
                    TpArquivo = "Resposta do Pedido de Autorização de Uso"
                ElseIf doc.DocumentElement.Name = "consReciNFe" Or doc.DocumentElement.Name = "consReciCTe" Then
                    TpArquivo = "Consulta do Recibo"
                ElseIf doc.DocumentElement.Name = "retConsReciNFe" Or doc.DocumentElement.Name = "retConsReciCTe" Then
                    TpArquivo = "Resultado do Processamento do Lote"
                ElseIf doc.DocumentElement.Name = "cancNFe" Or doc.DocumentElement.Name = "cancCTe" Then
                    TpArquivo = "Cancelamento - Pedido"
                ElseIf doc.DocumentElement.Name = "retCancNFe" Or doc.DocumentElement.Name = "retCancCTe" Then
                    TpArquivo = "Cancelamento - Resposta"
                ElseIf doc.DocumentElement.Name = "inutNFe" Or doc.DocumentElement.Name = "inutCTe" Then
                    TpArquivo = "Inutilização - Pedido"
                ElseIf doc.DocumentElement.Name = "retInutNFe" Or doc.DocumentElement.Name = "retInutCTe" Then
                    TpArquivo = "Inutilização - Resposta"
                ElseIf doc.DocumentElement.Name = "consSitNFe" Then
                    TpArquivo = "Consulta Situação Atual da NF-e"
                ElseIf doc.DocumentElement.Name = "consSitCTe" Then
                    TpArquivo = "Consulta Situação Atual da CT-e"
                ElseIf doc.DocumentElement.Name = "retConsSitNFe" Then
                    TpArquivo = "Resposta à Consulta Situação Atual da NF-e"
                ElseIf doc.DocumentElement.Name = "retConsSitCTe" Then
                    TpArquivo = "Resposta à Consulta Situação Atual da CT-e"
                ElseIf doc.DocumentElement.Name = "consStatServ" Then
                    TpArquivo = "Consulta do Status do Serviço"
                ElseIf doc.DocumentElement.Name = "retConsStatServ" Then
                    TpArquivo = "Resposta à Consulta do Status do Serviço"
                ElseIf doc.DocumentElement.Name = "nfeProc" Then
                    TpArquivo = "Distribuição da NF-e processada"
                ElseIf doc.DocumentElement.Name = "cteProc" Then
                    TpArquivo = "Distribuição da CT-e processada"
                Else
                    TpArquivo = "DESCONHECIDO"
                End If

            Catch ex As XmlException
                ' A parse failure becomes the file's type text instead of stopping the scan.
                TpArquivo = "Erro no Parser do Xml. " & ex.Message
            Catch ex As System.Exception
                TpArquivo = "Erro no arquivo xml. " & ex.Message
            End Try

            item.SubItems.Add(TpArquivo)
            ' Uses the same half-to-even Kb rounding as the input list.
            item.SubItems.Add(Decimal.Round(New Decimal(fi.Length / 1024)).ToString() & " Kb")

            Me.ListViewDS.Items.Add(item)

            ' Keeps the UI responsive while each output file is parsed.
            Application.DoEvents()

            ContaArquivos = ContaArquivos + 1
            Log = Log + " Arquivo (" & ContaArquivos & ") : " + fi.Name + " - Tipo de Arquivo: " + TpArquivo + vbCrLf

        Next


        ' Restored only on the normal path, as in the input listing.
        Cursor.Current = Cursors.Default

        If MostraLog Then
            Me.txtLog.Text = Me.txtLog.Text + Log
        End If

    End Sub

#End Region

#Region "Código Fonte Original da Aplicação"

    ''' <summary>
    ''' Returns the first certificate whose Subject string equals the argument exactly and throws if
    ''' there is none, so callers never receive Nothing.
    ''' </summary>
    Public Function GetCertificateBySubject(ByVal CertificateSubject As String) As X509Certificate2

        Dim Certificate As X509Certificate2 = Nothing
        ' Uses the current user's personal store ("My"), not the machine store.
        Dim Store As X509Store = New X509Store("My", StoreLocation.CurrentUser)
        Try
            ' OpenExistingOnly opens the store without creating it when it does not exist.
            Store.Open(OpenFlags.OpenExistingOnly)
            Dim CertCollection As X509Certificate2Collection = Store.Certificates
            Dim cert As X509Certificate2
            For Each cert In CertCollection
                ' An ordinal, case-sensitive comparison of the whole distinguished name; a partial
                ' name or different spacing does not match.
                If cert.Subject = CertificateSubject Then
                    Certificate = cert
                    Exit For
                End If
            Next

            ' The exception is raised inside Try, so the Finally block still closes the store
            ' before the exception reaches the caller.
            If Certificate Is Nothing Then
                Throw New CryptographicException("O Certificado não foi localizado. Nome do Certificado: " & CertificateSubject)
            End If
        Finally
            ' Runs on both the success and the not-found path.
            Store.Close()
        End Try

        Return Certificate
    End Function

#End Region

End Class
