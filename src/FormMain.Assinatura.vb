' Signs the XML files checked in the input list with the selected certificate and writes each
' result to the output directory under a "_sign.xml" name. RotinaAssinar runs in two passes over
' ListViewDE.CheckedItems. The first validates each file against the schema chosen by its root
' element name and unchecks the files that fail. The second reloads each file that is still
' checked, replaces any earlier Signature, and appends the element returned by
' EfetuaAssinaturaDigital next to the signed content. Afterwards it refreshes both file lists,
' marks the files it touched with an icon, and flips CorOperacao so that each batch gets the other
' icon.
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.IO
Imports System.Xml
Imports System.Data
Imports System.Data.DataTable
Imports System.Data.SqlClient
Imports System.Data.DataRow

Partial Public Class FormMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Needs DirEntrada, DirSaida, Certificado and at least one checked item in ListViewDE before
    ''' it does anything; each missing one stops the routine with a message. Files are read from
    ''' DirEntrada and written to DirSaida by joining the directory, a backslash and the list item
    ''' text.
    ''' </summary>
    Private Sub RotinaAssinar()
        ' Replaces the log rather than appending to it, so the log shows only the current run.
        txtLog.Text = "OPERAÇÃO: Assinatura XML." & vbCrLf
        Dim lvi As ListViewItem

        ' Blank or whitespace-only directory settings count as not configured, because the values
        ' are trimmed before the comparison.
        If DirEntrada.Trim = "" Then
            MessageBox.Show("Configure o Diretório de Entrada", "Erro", MessageBoxButtons.OK, MessageBoxIcon.Error)
            txtLog.Text += "ERRO: Configure o Diretório de Entrada" & vbCrLf
            Exit Sub
        ElseIf DirSaida.Trim = "" Then
            MessageBox.Show("Configure o Diretório de Saída", "Erro", MessageBoxButtons.OK, MessageBoxIcon.Error)
            txtLog.Text += "ERRO: Configure o Diretório de Saída" & vbCrLf
            Exit Sub
        ElseIf IsNothing(Certificado) Then
            MessageBox.Show("Selecione o certificado a ser utilizado na assinatura", "Erro", MessageBoxButtons.OK, MessageBoxIcon.Error)
            txtLog.Text += "ERRO: Selecione o certificado a ser utilizado na assinatura" & vbCrLf
            Exit Sub
        ElseIf ListViewDE.CheckedItems.Count = 0 Then
            MessageBox.Show("Selecione no Diretório de Entrada as Mensagens que deseja assinar.", "Erro", MessageBoxButtons.OK, MessageBoxIcon.Error)
            txtLog.Text += "ERRO: Selecione no Diretório de Entrada as Mensagens que deseja  assinar." & vbCrLf
            Exit Sub
        End If

        'validar xml antes de assinar para verificar se não foi já assinado e se está correto antes do processo.
        'assim, evita-se o problema de assinar o mesmo arquivo varias vezes acidentalmente.
        Try
            ' The schema check is picked by the exact name of the root element. A root name that
            ' matches none of the branches gets no validation, stays checked, and is signed later
            ' by the generic branch.
            For Each lvi In ListViewDE.CheckedItems
                Dim xmlDoc As New XmlDocument
                ' With no resolver, Load does not fetch external resources such as DTDs or
                ' entities named in the file.
                xmlDoc.XmlResolver = Nothing
                xmlDoc.Load(DirEntrada & "\" & lvi.Text)
                Dim strError As String
                'não pode validar se já não contem a assinatura, pois assinar novamente pode ser necessário!!
                'valida conforme o arquivo.
                If xmlDoc.DocumentElement.Name = "enviNFe" Then
                    strError = ""
                    If Not ValidaSCHEMAenviNFe(xmlDoc, False, strError) Then
                        MessageBox.Show(lvi.Text & vbCrLf & "Arquivo não é um Lote de NF-e válido. Erro de SCHEMA: " & strError, "Erro", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        txtLog.Text += "ERRO: " & lvi.Text & vbCrLf & "Arquivo não é um Lote de NF-e válido. Erro de SCHEMA: " & strError & vbCrLf
                        lvi.Checked = False
                    End If
                ElseIf xmlDoc.DocumentElement.Name = "enviCTe" Then
                    strError = ""
                    If Not ValidaSCHEMAenviCTe(xmlDoc, False, strError) Then
                        MessageBox.Show(lvi.Text & vbCrLf & "Arquivo não é um Lote de CT-e válido. Erro de SCHEMA: " & strError, "Erro", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        txtLog.Text += "ERRO: " & lvi.Text & vbCrLf & "Arquivo não é um Lote de CT-e válido. Erro de SCHEMA: " & strError & vbCrLf
                        lvi.Checked = False
                    End If
                ElseIf xmlDoc.DocumentElement.Name = "NFe" Then
                    strError = ""
                    If Not ValidaSCHEMANFe(xmlDoc, False, strError) Then
                        MessageBox.Show(lvi.Text & vbCrLf & "Arquivo não é NF-e válida. Erro na validação do SCHEMA: " & strError, "Erro", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        txtLog.Text += "ERRO: " & lvi.Text & vbCrLf & "Arquivo não é NF-e válida. Erro na validação do SCHEMA: " & strError & vbCrLf
                        lvi.Checked = False
                    End If
                ElseIf xmlDoc.DocumentElement.Name = "CTe" Then
                    strError = ""
                    If Not ValidaSCHEMACTe(xmlDoc, False, strError) Then
                        MessageBox.Show(lvi.Text & vbCrLf & "Arquivo não é CT-e válida. Erro na validação do SCHEMA: " & strError, "Erro", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        txtLog.Text += "ERRO: " & lvi.Text & vbCrLf & "Arquivo não é CT-e válida. Erro na validação do SCHEMA: " & strError & vbCrLf
                        lvi.Checked = False
                    End If
                ElseIf xmlDoc.DocumentElement.Name = "cancNFe" Then
                    strError = ""
                    If Not ValidaSCHEMAcancNFe(xmlDoc, False, strError) Then
                        MessageBox.Show(lvi.Text & vbCrLf & "Arquivo não é Cancelamento - Pedido válido. Erro na validação do SCHEMA: " & strError, "Erro", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        txtLog.Text += "ERRO: " & lvi.Text & vbCrLf & "Arquivo não é Cancelamento - Pedido válido. Erro na validação do SCHEMA: " & strError & vbCrLf
                        lvi.Checked = False
                    End If
                ElseIf xmlDoc.DocumentElement.Name = "cancCTe" Then
                    strError = ""
                    If Not ValidaSCHEMAcancCTe(xmlDoc, False, strError) Then
                        MessageBox.Show(lvi.Text & vbCrLf & "Arquivo não é Cancelamento - Pedido válido. Erro na validação do SCHEMA: " & strError, "Erro", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        txtLog.Text += "ERRO: " & lvi.Text & vbCrLf & "Arquivo não é Cancelamento - Pedido válido. Erro na validação do SCHEMA: " & strError & vbCrLf
                        lvi.Checked = False
                    End If
                ElseIf xmlDoc.DocumentElement.Name = "retCancNFe" Then
                    strError = ""
                    If Not ValidaSCHEMAretCancNFe(xmlDoc, False, strError) Then
                        MessageBox.Show(lvi.Text & vbCrLf & "Arquivo não é Cancelamento - Resposta válido. Erro na validação do SCHEMA: " & strError, "Erro", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        txtLog.Text += "ERRO: " & lvi.Text & vbCrLf & "Arquivo não é Cancelamento - Resposta válido. Erro na validação do SCHEMA: " & strError & vbCrLf
                        lvi.Checked = False
                    End If
                ElseIf xmlDoc.DocumentElement.Name = "retCancCTe" Then
                    strError = ""
                    If Not ValidaSCHEMAretCancCTe(xmlDoc, False, strError) Then
                        MessageBox.Show(lvi.Text & vbCrLf & "Arquivo não é Cancelamento - Resposta válido. Erro na validação do SCHEMA: " & strError, "Erro", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        txtLog.Text += "ERRO: " & lvi.Text & vbCrLf & "Arquivo não é Cancelamento - Resposta válido. Erro na validação do SCHEMA: " & strError & vbCrLf
                        lvi.Checked = False
                    End If
                ElseIf xmlDoc.DocumentElement.Name = "inutNFe" Then
                    strError = ""
                    If Not ValidaSCHEMAinutNFe(xmlDoc, False, strError) Then
                        MessageBox.Show(lvi.Text & vbCrLf & "Arquivo não é Inutilização - Pedido válido. Erro na validação do SCHEMA: " & strError, "Erro", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        txtLog.Text += "ERRO: " & lvi.Text & vbCrLf & "Arquivo não é Inutilização - Pedido válido. Erro na validação do SCHEMA: " & strError & vbCrLf
                        lvi.Checked = False
                    End If
                ElseIf xmlDoc.DocumentElement.Name = "inutCTe" Then
                    strError = ""
                    If Not ValidaSCHEMAinutCTe(xmlDoc, False, strError) Then
                        MessageBox.Show(lvi.Text & vbCrLf & "Arquivo não é Inutilização - Pedido válido. Erro na validação do SCHEMA: " & strError, "Erro", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        txtLog.Text += "ERRO: " & lvi.Text & vbCrLf & "Arquivo não é Inutilização - Pedido válido. Erro na validação do SCHEMA: " & strError & vbCrLf
                        lvi.Checked = False
                    End If
                ElseIf xmlDoc.DocumentElement.Name = "retInutNFe" Then
                    strError = ""
                    If Not ValidaSCHEMAretInutNFe(xmlDoc, False, strError) Then
                        MessageBox.Show(lvi.Text & vbCrLf & "Arquivo não é Inutilização - Resposta válido. Erro na validação do SCHEMA: " & strError, "Erro", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        txtLog.Text += "ERRO: " & lvi.Text & vbCrLf & "Arquivo não é Inutilização - Resposta válido. Erro na validação do SCHEMA: " & strError & vbCrLf
                        lvi.Checked = False
                    End If
                ElseIf xmlDoc.DocumentElement.Name = "retInutCTe" Then
                    strError = ""
                    If Not ValidaSCHEMAretInutCTe(xmlDoc, False, strError) Then
                        MessageBox.Show(lvi.Text & vbCrLf & "Arquivo não é Inutilização - Resposta válido. Erro na validação do SCHEMA: " & strError, "Erro", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        txtLog.Text += "ERRO: " & lvi.Text & vbCrLf & "Arquivo não é Inutilização - Resposta válido. Erro na validação do SCHEMA: " & strError & vbCrLf
                        lvi.Checked = False
                    End If
                ElseIf xmlDoc.DocumentElement.Name = "retConsSitNFe" Then
                    strError = ""
                    If Not ValidaSCHEMAretConsSitNFe(xmlDoc, False, strError) Then
                        MessageBox.Show(lvi.Text & vbCrLf & "Arquivo não é Resposta à Consulta Situação Atual da NF-e válido. Erro na validação do SCHEMA: " & strError, "Erro", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        txtLog.Text += "ERRO: " & lvi.Text & vbCrLf & "Arquivo não é Resposta à Consulta Situação Atual da NF-e válido. Erro na validação do SCHEMA: " & strError & vbCrLf
                        lvi.Checked = False
                    End If
                ElseIf xmlDoc.DocumentElement.Name = "retConsSitCTe" Then
                    strError = ""
                    If Not ValidaSCHEMAretConsSitCTe(xmlDoc, False, strError) Then
                        MessageBox.Show(lvi.Text & vbCrLf & "Arquivo não é Resposta à Consulta Situação Atual do CT-e válido. Erro na validação do SCHEMA: " & strError, "Erro", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        txtLog.Text += "ERRO: " & lvi.Text & vbCrLf & "Arquivo não é Resposta à Consulta Situação Atual do CT-e válido. Erro na validação do SCHEMA: " & strError & vbCrLf
                        lvi.Checked = False
                    End If
                End If
            Next
        Catch ex As Exception
            ' lvi still refers to the item being processed when the exception was thrown, so that
            ' file is named and unchecked. Exit Sub then skips the signing pass entirely, and
            ' nothing in the batch is signed, not even files that passed.
            MessageBox.Show(lvi.Text & " - " & ex.Message, "Erro", MessageBoxButtons.OK, MessageBoxIcon.Error)
            txtLog.Text += "ERRO: " & lvi.Text & " - " & ex.Message & vbCrLf
            lvi.Checked = False
            Exit Sub
        End Try

        ' Signing pass: one file per iteration. An exception here stops the remaining files, but
        ' files already written stay in DirSaida and stay unchecked.
        Try
            ' Pairs each input name with the output name it produced, so both refreshed lists can
            ' be matched back to this batch once signing ends.
            Dim dtArquivos As New DataTable
            dtArquivos.Columns.Add("arquivoAntigo")
            dtArquivos.Columns.Add("arquivoNovo")
            Dim lviOld As ListViewItem
            For Each lviOld In ListViewDE.CheckedItems

                Dim xmlDoc As New XmlDocument
                ' Whitespace that is not significant is dropped on load. The output is therefore
                ' written without that formatting whitespace.
                xmlDoc.PreserveWhitespace = False
                xmlDoc.XmlResolver = Nothing

                'Carrega o arquivo
                xmlDoc.Load(DirEntrada & "\" & lviOld.Text)
                ' Any root name ending in "NFe" (for example "retCancNFe") selects the nfe
                ' namespace. Every other root, "retConsSitCTe" or an unknown name alike, selects
                ' cte. Only the four specific branches below use this choice.
                Dim tpDoc As tpDocumento
                If xmlDoc.DocumentElement.Name.EndsWith("NFe") Then
                    tpDoc = tpDocumento.NFe
                Else
                    tpDoc = tpDocumento.CTe
                End If

                'NF-e, CTe
                If xmlDoc.DocumentElement.Name = "enviNFe" Or xmlDoc.DocumentElement.Name = "NFe" Or xmlDoc.DocumentElement.Name = "enviCTe" Or xmlDoc.DocumentElement.Name = "CTe" Then
                    Dim xNodes As XmlNodeList
                    If tpDoc = tpDocumento.NFe Then
                        ' Matching uses local name plus namespace, so an infNFe outside the
                        ' portalfiscal nfe namespace is not found. With zero matches, nothing is
                        ' signed, yet the file is still written and renamed.
                        xNodes = xmlDoc.GetElementsByTagName("infNFe", "http://www.portalfiscal.inf.br/nfe")
                    Else
                        xNodes = xmlDoc.GetElementsByTagName("infCte", "http://www.portalfiscal.inf.br/cte")
                    End If

                    Dim x As XmlNode
                    For Each x In xNodes
                        Dim docCopia As XmlDocument
                        Dim elementAssinado As XmlElement


                        'Inclui a Assinatura Digital XML
                        docCopia = New XmlDocument
                        ' The content is signed from a separate copy of the parent, parsed with
                        ' whitespace preserved, so the signature is computed over the text exactly
                        ' as serialized from xmlDoc. The Signature removal below affects only
                        ' xmlDoc, where the new signature is placed.
                        docCopia.PreserveWhitespace = True
                        docCopia.LoadXml(x.ParentNode.OuterXml)


                        ' Only the first Signature under this parent is removed, so a single
                        ' previous signature gets replaced rather than duplicated when a file is
                        ' signed again.
                        Dim Nod As XmlNodeList = CType(x.ParentNode, XmlElement).GetElementsByTagName("Signature", "http://www.w3.org/2000/09/xmldsig#")
                        If Nod.Count > 0 Then
                            x.ParentNode.RemoveChild(Nod.Item(0))
                        End If

                        'Localiza o atributo "Id" da tag raiz do documento para ser utilizado na comparação
                        'e proceder a sua identificação
                        Dim iParam As Integer
                        Dim strReferencia As String = ""
                        ' Takes the first attribute whose name uppercases to "ID", so "Id", "id"
                        ' or "ID" all qualify. The "#" prefix turns the value into a same-document
                        ' reference: Id="NFe123" becomes "#NFe123". With no such attribute the
                        ' reference stays empty.
                        For iParam = 0 To x.Attributes.Count - 1
                            If x.Attributes.Item(iParam).Name.ToUpper = "ID" Then
                                strReferencia = x.Attributes.Item(iParam).Value
                                Exit For
                            End If
                        Next
                        If strReferencia <> "" Then
                            strReferencia = "#" & strReferencia
                        End If

                        'Chamada para a rotina de Assinatura
                        elementAssinado = EfetuaAssinaturaDigital(docCopia.DocumentElement, strReferencia)

                        ' The returned element belongs to another document, so it cannot be
                        ' appended directly. Setting InnerXml on a fragment from xmlDoc re-parses
                        ' its text into nodes owned by xmlDoc, and those nodes are added as the
                        ' last child of the signed element's parent.
                        Dim fragmento As XmlDocumentFragment
                        fragmento = xmlDoc.CreateDocumentFragment
                        fragmento.InnerXml = elementAssinado.OuterXml
                        x.ParentNode.AppendChild(fragmento)
                    Next
                    'cancelamento de NF-e, cancelamento de CTe, inutilização de NF-e, inutilização de CTe
                ElseIf xmlDoc.DocumentElement.Name = "cancNFe" Or xmlDoc.DocumentElement.Name = "retCancNFe" Or xmlDoc.DocumentElement.Name = "cancCTe" Or xmlDoc.DocumentElement.Name = "retCancCTe" Then
                    ' Only the first infCanc is used. If none exists, Item(0) returns Nothing, and
                    ' reading ParentNode then throws. The outer Catch reports that and stops the
                    ' remaining files.
                    Dim xNode As XmlNode
                    If tpDoc = tpDocumento.NFe Then
                        xNode = xmlDoc.GetElementsByTagName("infCanc", "http://www.portalfiscal.inf.br/nfe").Item(0)
                    Else
                        xNode = xmlDoc.GetElementsByTagName("infCanc", "http://www.portalfiscal.inf.br/cte").Item(0)
                    End If


                    'Inclui a Assinatura Digital XML
                    Dim Nod As XmlNodeList = CType(xNode.ParentNode, XmlElement).GetElementsByTagName("Signature", "http://www.w3.org/2000/09/xmldsig#")
                    ' Unlike the NF-e/CT-e branch, this branch passes the parent node from xmlDoc
                    ' itself to the signing routine, not a copy. The Signature removal therefore
                    ' happens before the content is signed.
                    If Nod.Count > 0 Then
                        xNode.ParentNode.RemoveChild(Nod.Item(0))
                    End If


                    Dim iParam As Integer
                    Dim strReferencia As String = ""
                    For iParam = 0 To xNode.Attributes.Count - 1
                        If xNode.Attributes.Item(iParam).Name.ToUpper = "ID" Then
                            strReferencia = xNode.Attributes.Item(iParam).Value
                            Exit For
                        End If
                    Next

                    If strReferencia <> "" Then
                        strReferencia = "#" & strReferencia
                    End If

                    'Chamada para a rotina de Assinatura
                    Dim elementAssinado As XmlElement
                    ' The reference is computed as in the branch above: the infCanc Id with "#" in
                    ' front, or empty when there is none.
                    elementAssinado = EfetuaAssinaturaDigital(xNode.ParentNode, strReferencia)

                    Dim fragmento As XmlDocumentFragment
                    fragmento = xmlDoc.CreateDocumentFragment
                    fragmento.InnerXml = elementAssinado.OuterXml
                    xNode.ParentNode.AppendChild(fragmento)

                ElseIf xmlDoc.DocumentElement.Name = "inutNFe" Or xmlDoc.DocumentElement.Name = "retInutNFe" Or xmlDoc.DocumentElement.Name = "inutCTe" Or xmlDoc.DocumentElement.Name = "retInutCTe" Then
                    ' Same steps as the cancellation branch, using the first infInut. A file
                    ' without infInut in the chosen namespace throws here and ends the batch.
                    Dim xNode As XmlNode
                    If tpDoc = tpDocumento.NFe Then
                        xNode = xmlDoc.GetElementsByTagName("infInut", "http://www.portalfiscal.inf.br/nfe").Item(0)
                    Else
                        xNode = xmlDoc.GetElementsByTagName("infInut", "http://www.portalfiscal.inf.br/cte").Item(0)
                    End If

                    'Inclui a Assinatura Digital XML
                    Dim Nod As XmlNodeList = CType(xNode.ParentNode, XmlElement).GetElementsByTagName("Signature", "http://www.w3.org/2000/09/xmldsig#")
                    If Nod.Count > 0 Then
                        xNode.ParentNode.RemoveChild(Nod.Item(0))
                    End If


                    Dim iParam As Integer
                    Dim strReferencia As String = ""
                    For iParam = 0 To xNode.Attributes.Count - 1
                        If xNode.Attributes.Item(iParam).Name.ToUpper = "ID" Then
                            strReferencia = xNode.Attributes.Item(iParam).Value
                            Exit For
                        End If
                    Next

                    If strReferencia <> "" Then
                        strReferencia = "#" & strReferencia
                    End If

                    'Chamada para a rotina de Assinatura
                    Dim elementAssinado As XmlElement
                    elementAssinado = EfetuaAssinaturaDigital(xNode.ParentNode, strReferencia)

                    Dim fragmento As XmlDocumentFragment
                    fragmento = xmlDoc.CreateDocumentFragment
                    fragmento.InnerXml = elementAssinado.OuterXml
                    xNode.ParentNode.AppendChild(fragmento)
                ElseIf xmlDoc.DocumentElement.Name = "retConsSitNFe" Or xmlDoc.DocumentElement.Name = "retConsSitCTe" Then
                    ' Same steps again for the first infProt of a status-query response. The
                    ' signature is appended under infProt's parent.
                    Dim xNode As XmlNode
                    If tpDoc = tpDocumento.NFe Then
                        xNode = xmlDoc.GetElementsByTagName("infProt", "http://www.portalfiscal.inf.br/nfe").Item(0)
                    Else
                        xNode = xmlDoc.GetElementsByTagName("infProt", "http://www.portalfiscal.inf.br/cte").Item(0)
                    End If

                    'Inclui a Assinatura Digital XML
                    Dim Nod As XmlNodeList = CType(xNode.ParentNode, XmlElement).GetElementsByTagName("Signature", "http://www.w3.org/2000/09/xmldsig#")
                    If Nod.Count > 0 Then
                        xNode.ParentNode.RemoveChild(Nod.Item(0))
                    End If

                    Dim iParam As Integer
                    Dim strReferencia As String = ""
                    For iParam = 0 To xNode.Attributes.Count - 1
                        If xNode.Attributes.Item(iParam).Name.ToUpper = "ID" Then
                            strReferencia = xNode.Attributes.Item(iParam).Value
                            Exit For
                        End If
                    Next
                    If strReferencia <> "" Then
                        strReferencia = "#" & strReferencia
                    End If

                    'Chamada para a rotina de Assinatura
                    Dim elementAssinado As XmlElement
                    elementAssinado = EfetuaAssinaturaDigital(xNode.ParentNode, strReferencia)

                    Dim fragmento As XmlDocumentFragment
                    fragmento = xmlDoc.CreateDocumentFragment
                    fragmento.InnerXml = elementAssinado.OuterXml
                    xNode.ParentNode.AppendChild(fragmento)
                Else

                    'inclui a Assinatura Digital XML
                    'verifica se já tem uma assinatura e remove
                    Dim nodes As XmlNodeList = xmlDoc.DocumentElement.GetElementsByTagName("Signature", "http://www.w3.org/2000/09/xmldsig#")
                    ' GetElementsByTagName returns a live list that shrinks as nodes are removed.
                    ' Copying it with ToList first keeps the loop from skipping elements, so every
                    ' Signature in the document is removed, however deeply nested.
                    If nodes.Count > 0 Then
                        Dim node As XmlNode
                        For Each node In nodes.Cast(Of XmlNode).ToList()
                            node.ParentNode.RemoveChild(node)
                        Next
                    End If

                    'localiza o atributo "Id" para ser passado para a rotina de validação da assinatura
                    Dim strReferencia As String = ""
                    Dim rNode As XmlNode
                    ' This XPath matches only an attribute spelled exactly "Id", unlike the
                    ' case-insensitive checks in the other branches. With exactly one match, the
                    ' signature references that element and goes under its parent, or under it when
                    ' it is the root. With zero or several matches, the reference stays empty and the
                    ' signature goes under the root.
                    Dim nList As XmlNodeList = xmlDoc.SelectNodes("//*[@Id]")
                    If nList.Count = 1 Then
                        Dim iParam As Integer
                        For iParam = 0 To nList(0).Attributes.Count - 1
                            If nList(0).Attributes.Item(iParam).Name.ToUpper = "ID" Then
                                strReferencia = "#" & nList(0).Attributes.Item(iParam).Value
                                Exit For
                            End If
                        Next
                        ' With a single Id-bearing element, rNode only decides where the signature
                        ' is inserted. The content passed for signing is still the whole document
                        ' element.
                        rNode = nList(0)
                    Else
                        rNode = xmlDoc.DocumentElement
                    End If

                    'Chamada para a rotina de Assinatura
                    Dim elementAssinado As XmlElement
                    ' The document root is signed here whatever element the reference points to.
                    elementAssinado = EfetuaAssinaturaDigital(xmlDoc.DocumentElement, strReferencia)

                    'Insere a assinatura
                    Dim fragmento As XmlDocumentFragment
                    fragmento = xmlDoc.CreateDocumentFragment
                    fragmento.InnerXml = elementAssinado.OuterXml
                    ' Example: a root with Id is itself the only match, so the signature goes
                    ' inside it as its last child. A single nested match puts the signature after
                    ' that element, under the element's parent.
                    If nList.Count = 1 Then
                        If Not rNode Is xmlDoc.DocumentElement Then
                            rNode.ParentNode.AppendChild(fragmento)
                        Else
                            rNode.AppendChild(fragmento)
                        End If
                    Else
                        xmlDoc.DocumentElement.AppendChild(fragmento)
                    End If

                End If

                'Gravando o arquivo no disco
                Dim strNameArquivo As String
                ' The name is cut at the first ".xml", ignoring case, and "_sign.xml" is added:
                ' "Lote.XML" gives "Lote_sign.xml", and "a.xml.bak.xml" gives "a_sign.xml". A name
                ' without ".xml" makes IndexOf return -1, Substring then throws, and the batch
                ' stops at that file.
                strNameArquivo = lviOld.Text.Substring(0, lviOld.Text.ToUpper.IndexOf(".XML")) & "_sign.xml"

                ' UTF8Encoding(False) writes UTF-8 without a byte order mark.
                Dim objXmlTextWriter As XmlTextWriter = New XmlTextWriter(DirSaida & "\" & strNameArquivo, New System.Text.UTF8Encoding(False))
                ' The file is produced only after its signatures are in place, so a failure
                ' earlier in this iteration leaves no output for this file.
                xmlDoc.WriteTo(objXmlTextWriter)
                objXmlTextWriter.Close()

                'Adicionando os nomes dos arquivos à tabela
                Dim dr As DataRow
                ' The row is added only after the write succeeds, so only files that were actually
                ' produced get icons in the refreshed lists.
                dr = dtArquivos.NewRow()
                dr("arquivoAntigo") = lviOld.Text
                dr("arquivoNovo") = strNameArquivo
                dtArquivos.Rows.Add(dr)

                ' Unchecking marks the file as done. A later run will not re-sign it unless it is
                ' checked again.
                lviOld.Checked = False

                txtLog.Text += "Assinatura XML foi computada e salva no arquivo " & strNameArquivo & " com sucesso." & vbCrLf
            Next

            txtLog.Text += "Processo de assinatura de arquivos XML completo. Os arquivos assinados foram salvos no Diretório de Saída." & vbCrLf

            'Atualizando o listview do DIR ENT
            AtualizaLVEntrada(False)
            Dim lviEnt As ListViewItem
            ' The input list is refreshed first, then each item is compared against every recorded
            ' input name, ignoring case. A match gets the icon for the current CorOperacao value:
            ' 10 for "vermelho", 9 otherwise.
            For Each lviEnt In ListViewDE.Items
                Dim drEnt As DataRow
                For Each drEnt In dtArquivos.Rows
                    If drEnt("arquivoAntigo").toUpper = lviEnt.Text.ToUpper Then
                        If CorOperacao = "vermelho" Then
                            lviEnt.ImageIndex = 10
                        Else
                            lviEnt.ImageIndex = 9
                        End If
                    End If
                Next
            Next

            'Atualizando o listview do DIR SAI
            AtualizaLVSaida(False)
            ' The output list is refreshed and matched against the generated "_sign.xml" names
            ' with the same case-insensitive comparison and the same icon rule.
            Dim lviSai As ListViewItem
            For Each lviSai In ListViewDS.Items
                Dim drSai As DataRow
                For Each drSai In dtArquivos.Rows
                    If drSai("arquivoNovo").toUpper = lviSai.Text.ToUpper Then
                        If CorOperacao = "vermelho" Then
                            lviSai.ImageIndex = 10
                        Else
                            lviSai.ImageIndex = 9
                        End If
                    End If
                Next
            Next
        Catch ex As Exception
            ' Exit Sub skips the CorOperacao toggle below, so a batch that fails leaves the colour
            ' unchanged for the next run.
            MessageBox.Show(ex.Message, "Erro", MessageBoxButtons.OK, MessageBoxIcon.Error)
            txtLog.Text += "ERRO: " & ex.Message & vbCrLf
            Exit Sub
        End Try

        ' The toggle runs only after a complete signing pass. Successive batches alternate between
        ' "vermelho" and "azul", so files from consecutive runs receive icons 10 and 9 in turn.
        If CorOperacao = "vermelho" Then
            CorOperacao = "azul"
        Else
            CorOperacao = "vermelho"
        End If

    End Sub

End Class
