' Classifies an XML message by its root element, runs the matching NF-e or CT-e schema routine,
' then verifies the XML digital signature with ValidadorDSNFe, appending each verdict and message
' to txtLog. Control goes from the root-name family test, through one branch per message kind, to
' a single return of the accumulated error flag. Batches, single notes and processed-distribution
' wrappers have each contained note copied into its own document and verified on its own; every
' other message is verified on its root element in place. When ObrigaAssinatura is False, most
' branches forgive a failed verification that the validator reports as Erro "1" with
' MotivoRejeicao "202".
Option Explicit On

Imports System.Security.Cryptography.X509Certificates
Imports System.Runtime.InteropServices
Imports System.Xml

Imports System.Net.Security
Imports System.Security.Cryptography
Imports System.Security.Cryptography.Pkcs
Imports System.Security.Cryptography.Xml

Partial Public Class FormMain
    Inherits System.Windows.Forms.Form

#Region "Valida Mensagem do Faturador"

    ''' <summary>
    ''' Returns True when anything failed, despite the name, and False only when schema and
    ''' signature checks all passed or were forgiven. The caller reads details from txtLog, which
    ''' gets a TIPO DE MENSAGEM, SCHEMA and ASSINATURA XML section for every branch.
    ''' ObrigaAssinatura goes both to the schema routines and to the signature forgiveness tests.
    ''' </summary>
    Private Function ValidaSCHEMAandSIG(ByRef doc As XmlDocument, ByVal ObrigaAssinatura As Boolean) As Boolean
        ' Accumulated result: each step can only move it from False to True, except the per-note
        ' reset in the batch loop, which itself restores True when an earlier step had already
        ' failed.
        Dim erro As Boolean = False

        'vamos descobrir se este XMLDocument é NFe ou CTe
        Dim idTipoDoc As tpDocumento
        ' Name is the qualified name, prefix included. A root such as "nfe:NFe" still ends
        ' with "NFe" here, but it matches none of the exact comparisons below, so it falls to
        ' the unknown branch. Anything not ending in "NFe" or "StatServ", nor "nfeProc", is treated as CTe,
        ' including unknown roots. For example, "consStatServCte" ends in "Cte", so it is CTe,
        ' while "retConsStatServ" is NFe.
        If doc.DocumentElement.Name.EndsWith("NFe") Or doc.DocumentElement.Name.EndsWith("StatServ") Or doc.DocumentElement.Name = "nfeProc" Then
            idTipoDoc = tpDocumento.NFe
        Else
            idTipoDoc = tpDocumento.CTe
        End If

        'checar se é um conjunto de notas
        '-------------------------------------------------------------------
        '1-) enviNFe: Lote de Nota Fiscal Eletrônica
        '2-) NFe: Nota Fiscal Eletrônica

        '11-) retEnviNFe: Retorno da Validação do Lote de Nota Fiscal Eletrônica (assinatura inválida ou Schema inválido)

        '3-) consReciNFe: Consulta do Recibo do Lote de Notas Fiscais Eletrônicas
        '   consReciCTe
        '31-) retConsReciNFe: Resultado do Processamento do Lote de Notas Fiscais Eletrônicas

        '4-) cancNFe: Pedido de Cancelamento
        '   cancCTe
        '41-) retCancNFe: Resposta do Pedido de Cancelamento

        '5-) inutNFe: Pedido de Inutilização
        '51-) retInutNFe: Resposta do Pedido de Inutilização

        '6-) consSitNFe: Pedido de Consulta da Situação Atual da NF-e
        '61-) retConsSitNFe: Resposta à Consulta da Situação Atual da NF-e

        '7-) consStatServ: Pedido da Consulta do Status do Serviço SEFAZ NFe
        '   consStatServCte
        '71-) retConsStatServ: Resposta do Pedido da Consulta do Status do Serviço SEFAZ NFe

        '8-) nfeProc: Distribuição da NF-e processada
        '   cteProc: Distribuição da CT-e processada

        ' * validar Schema
        '   validar assinatura digital

        If doc.DocumentElement.Name = "enviNFe" Or doc.DocumentElement.Name = "NFe" Or doc.DocumentElement.Name = "enviCTe" Or doc.DocumentElement.Name = "CTe" Then

            ' Only decides whether each note gets a numbered "Validando" header in the log; a lone
            ' NFe or CTe root is logged without it.
            Dim checaLote As Boolean = False
            If doc.DocumentElement.Name = "enviNFe" Then

                txtLog.Text &= "TIPO DE MENSAGEM: Lote de NF-e" & vbNewLine

                checaLote = True

                Dim msgSchema As String = ""
                ' Whatever the schema routine leaves in msgSchema is logged right after, whether
                ' it passed or failed.
                If Not ValidaSCHEMAenviNFe(doc, ObrigaAssinatura, msgSchema) Then erro = True

                txtLog.Text &= "SCHEMA: " & msgSchema & vbNewLine

            ElseIf doc.DocumentElement.Name = "enviCTe" Then

                txtLog.Text &= "TIPO DE MENSAGEM: Lote de CT-e" & vbNewLine

                checaLote = True

                Dim msgSchema As String = ""
                If Not ValidaSCHEMAenviCTe(doc, ObrigaAssinatura, msgSchema) Then erro = True

                txtLog.Text &= "SCHEMA: " & msgSchema & vbNewLine

            ElseIf doc.DocumentElement.Name = "NFe" Then

                txtLog.Text &= "TIPO DE MENSAGEM: NF-e" & vbNewLine

                Dim msgSchema As String = ""
                If Not ValidaSCHEMANFe(doc, ObrigaAssinatura, msgSchema) Then erro = True

                txtLog.Text &= "SCHEMA: " & msgSchema & vbNewLine

            ElseIf doc.DocumentElement.Name = "CTe" Then

                txtLog.Text &= "TIPO DE MENSAGEM: CT-e" & vbNewLine

                Dim msgSchema As String = ""
                If Not ValidaSCHEMACTe(doc, ObrigaAssinatura, msgSchema) Then erro = True

                txtLog.Text &= "SCHEMA: " & msgSchema & vbNewLine
            End If

            ' XmlDocument.GetElementsByTagName searches the whole document including its root, so
            ' a lone NFe or CTe root yields itself and a batch yields each note. Matching needs
            ' the exact local name and namespace; if nothing matches, the loop below does not run
            ' and erro reflects only the schema result.
            Dim notas As XmlNodeList
            If idTipoDoc = tpDocumento.NFe Then
                notas = doc.GetElementsByTagName("NFe", "http://www.portalfiscal.inf.br/nfe")    'pode existir mais de uma
            Else
                notas = doc.GetElementsByTagName("CTe", "http://www.portalfiscal.inf.br/cte")    'pode existir mais de uma
            End If
            Dim cont As Integer = 0

            'vamos verificar cada nota - separadamente
            txtLog.Text &= "ASSINATURA XML:" & vbNewLine & vbNewLine

            For Each no As XmlNode In notas
                ' Each note is loaded into its own document so it can be verified apart from the
                ' batch.
                Dim xml As New XmlDocument()
                ' Whitespace must survive the reload, because the signature digest is computed
                ' over the canonicalized text and any whitespace change would make a valid
                ' signature fail.
                xml.PreserveWhitespace = True

                xml.LoadXml(no.OuterXml)

                ' Counts notes from 1, only for the log header.
                cont += 1

                If checaLote Then
                    If idTipoDoc = tpDocumento.NFe Then
                        txtLog.Text &= "Validando NOTA #" & cont & " do Lote NF-e: " & vbNewLine & vbNewLine
                    Else
                        txtLog.Text &= "Validando CT #" & cont & " do Lote CT-e: " & vbNewLine & vbNewLine
                    End If
                End If

                ' A fresh validator per note keeps Erro, MotivoRejeicao and the messages tied to
                ' that note alone.
                Dim Validador As New ValidadorDSNFe()
                Dim docto As XmlNode
                If idTipoDoc = tpDocumento.NFe Then
                    ' The copied document's first match is its own root, the note that was loaded
                    ' just above.
                    docto = xml.GetElementsByTagName("NFe", "http://www.portalfiscal.inf.br/nfe").Item(0)
                Else
                    docto = xml.GetElementsByTagName("CTe", "http://www.portalfiscal.inf.br/cte").Item(0)
                End If
                ' Saves the flag so the forgiveness test on the next lines cannot wipe out a
                ' failure from the schema check or from an earlier note.
                Dim erroAnterior As Boolean = erro
                If Validador.VerificaAssinaturaDigital(docto, Nothing, True, Nothing) = False Then erro = True
                ' Example: batch with a valid schema, note 1 fine, note 2 reporting Erro "1" with
                ' MotivoRejeicao "202" and ObrigaAssinatura False. At note 2 erroAnterior is
                ' False, the failed verification sets erro True, and this line sets it back to
                ' False, so note 3 is judged on its own.
                If (erroAnterior = False) And (ObrigaAssinatura = False) And (Validador.Erro = "1") And (Validador.MotivoRejeicao = "202") Then erro = False
                ' If the schema check had failed instead, erroAnterior is True and this line keeps
                ' erro True even though the line above may have cleared it.
                If erroAnterior = True Then erro = True

                ' The certificate-chain message and the signature message are both logged for
                ' every note, pass or fail.
                txtLog.Text &= Validador.MsgCadeiaCert & vbNewLine
                txtLog.Text &= Validador.Msg & vbNewLine
            Next

        ElseIf doc.DocumentElement.Name = "retEnviNFe" Or doc.DocumentElement.Name = "retEnviCTe" Then

            ' From here on, each branch validates a single, non-batch message: schema routine by
            ' family, then one signature check on the root element of doc itself, with no copy.
            txtLog.Text &= "TIPO DE MENSAGEM: Resposta do Pedido de Autorização de Uso" & vbNewLine

            Dim msgSchema As String = ""
            ' retEnviNFe ends in "NFe" and so was classed as NF-e above; retEnviCTe ends in "CTe"
            ' and falls to CT-e.
            If idTipoDoc = tpDocumento.NFe Then
                If Not ValidaSCHEMAretEnviNFe(doc, ObrigaAssinatura, msgSchema) Then erro = True
            Else
                If Not ValidaSCHEMAretEnviCTe(doc, ObrigaAssinatura, msgSchema) Then erro = True
            End If

            txtLog.Text &= "SCHEMA: " & msgSchema & vbNewLine
            txtLog.Text &= "ASSINATURA XML: " & vbNewLine & vbNewLine

            Dim Validador As New ValidadorDSNFe()
            ' Kept apart from erro so that forgiving the signature can never clear a schema
            ' failure already recorded.
            Dim sigErro As Boolean = Not Validador.VerificaAssinaturaDigital(doc.DocumentElement, Nothing, True, Nothing)
            ' Uses the same forgiveness pair as the batch loop; with ObrigaAssinatura True any
            ' verification failure counts.
            If (ObrigaAssinatura = False) And (Validador.Erro = "1") And (Validador.MotivoRejeicao = "202") Then sigErro = False
            If sigErro Then erro = True

            txtLog.Text &= Validador.MsgCadeiaCert & vbNewLine
            txtLog.Text &= Validador.Msg & vbNewLine

        ElseIf doc.DocumentElement.Name = "consReciNFe" Or doc.DocumentElement.Name = "consReciCTe" Then

            txtLog.Text &= "TIPO DE MENSAGEM: Consulta do Recibo" & vbNewLine

            Dim msgSchema As String = ""
            If idTipoDoc = tpDocumento.NFe Then
                ' consReciNFe ends in "NFe" and so is classed as NF-e; consReciCTe falls to CT-e.
                If Not ValidaSCHEMAconsReciNFe(doc, ObrigaAssinatura, msgSchema) Then erro = True
            Else
                If Not ValidaSCHEMAconsReciCTe(doc, ObrigaAssinatura, msgSchema) Then erro = True
            End If

            txtLog.Text &= "SCHEMA: " & msgSchema & vbNewLine
            txtLog.Text &= "ASSINATURA XML: " & vbNewLine & vbNewLine

            Dim Validador As New ValidadorDSNFe()
            ' Same in-place check on the whole root element as the previous branch.
            Dim sigErro As Boolean = Not Validador.VerificaAssinaturaDigital(doc.DocumentElement, Nothing, True, Nothing)
            If (ObrigaAssinatura = False) And (Validador.Erro = "1") And (Validador.MotivoRejeicao = "202") Then sigErro = False
            If sigErro Then erro = True

            txtLog.Text &= Validador.MsgCadeiaCert & vbNewLine
            txtLog.Text &= Validador.Msg & vbNewLine

        ElseIf doc.DocumentElement.Name = "retConsReciNFe" Or doc.DocumentElement.Name = "retConsReciCTe" Then

            txtLog.Text &= "TIPO DE MENSAGEM: Resultado do Processamento do Lote" & vbNewLine

            Dim msgSchema As String = ""
            If idTipoDoc = tpDocumento.NFe Then
                ' The CT-e routine is chosen for retConsReciCTe because it does not end in "NFe".
                If Not ValidaSCHEMAretConsReciNFe(doc, ObrigaAssinatura, msgSchema) Then erro = True
            Else
                If Not ValidaSCHEMAretConsReciCTe(doc, ObrigaAssinatura, msgSchema) Then erro = True
            End If

            txtLog.Text &= "SCHEMA: " & msgSchema & vbNewLine
            txtLog.Text &= "ASSINATURA XML: " & vbNewLine & vbNewLine

            Dim Validador As New ValidadorDSNFe()
            Dim sigErro As Boolean = Not Validador.VerificaAssinaturaDigital(doc.DocumentElement, Nothing, True, Nothing)
            If (ObrigaAssinatura = False) And (Validador.Erro = "1") And (Validador.MotivoRejeicao = "202") Then sigErro = False
            If sigErro Then erro = True

            txtLog.Text &= Validador.MsgCadeiaCert & vbNewLine
            txtLog.Text &= Validador.Msg & vbNewLine

        ElseIf doc.DocumentElement.Name = "cancNFe" Or doc.DocumentElement.Name = "cancCTe" Then

            txtLog.Text &= "TIPO DE MENSAGEM: Cancelamento - Pedido" & vbNewLine

            Dim msgSchema As String = ""
            If idTipoDoc = tpDocumento.NFe Then
                If Not ValidaSCHEMAcancNFe(doc, ObrigaAssinatura, msgSchema) Then erro = True
            Else
                If Not ValidaSCHEMAcancCTe(doc, ObrigaAssinatura, msgSchema) Then erro = True
            End If

            txtLog.Text &= "SCHEMA: " & msgSchema & vbNewLine
            txtLog.Text &= "ASSINATURA XML: " & vbNewLine & vbNewLine

            Dim Validador As New ValidadorDSNFe()
            ' The signature is checked on the request as a whole; no inner element is extracted.
            Dim sigErro As Boolean = Not Validador.VerificaAssinaturaDigital(doc.DocumentElement, Nothing, True, Nothing)
            If (ObrigaAssinatura = False) And (Validador.Erro = "1") And (Validador.MotivoRejeicao = "202") Then sigErro = False
            If sigErro Then erro = True

            txtLog.Text &= Validador.MsgCadeiaCert & vbNewLine
            txtLog.Text &= Validador.Msg & vbNewLine

        ElseIf doc.DocumentElement.Name = "retCancNFe" Or doc.DocumentElement.Name = "retCancCTe" Then

            txtLog.Text &= "TIPO DE MENSAGEM: Cancelamento - Resposta" & vbNewLine

            Dim msgSchema As String = ""
            If idTipoDoc = tpDocumento.NFe Then
                If Not ValidaSCHEMAretCancNFe(doc, ObrigaAssinatura, msgSchema) Then erro = True
            Else
                If Not ValidaSCHEMAretCancCTe(doc, ObrigaAssinatura, msgSchema) Then erro = True
            End If

            txtLog.Text &= "SCHEMA: " & msgSchema & vbNewLine
            txtLog.Text &= "ASSINATURA XML: " & vbNewLine & vbNewLine

            Dim Validador As New ValidadorDSNFe()
            Dim sigErro As Boolean = Not Validador.VerificaAssinaturaDigital(doc.DocumentElement, Nothing, True, Nothing)
            ' Forgiveness only decides sigErro; a failed schema check above still leaves erro
            ' True.
            If (ObrigaAssinatura = False) And (Validador.Erro = "1") And (Validador.MotivoRejeicao = "202") Then sigErro = False
            If sigErro Then erro = True

            txtLog.Text &= Validador.MsgCadeiaCert & vbNewLine
            txtLog.Text &= Validador.Msg & vbNewLine

        ElseIf doc.DocumentElement.Name = "inutNFe" Or doc.DocumentElement.Name = "inutCTe" Then

            txtLog.Text &= "TIPO DE MENSAGEM: Inutilização - Pedido" & vbNewLine

            Dim msgSchema As String = ""
            If idTipoDoc = tpDocumento.NFe Then
                ' inutCTe ends in "CTe" and therefore gets the CT-e routine.
                If Not ValidaSCHEMAinutNFe(doc, ObrigaAssinatura, msgSchema) Then erro = True
            Else
                If Not ValidaSCHEMAinutCTe(doc, ObrigaAssinatura, msgSchema) Then erro = True
            End If

            txtLog.Text &= "SCHEMA: " & msgSchema & vbNewLine
            txtLog.Text &= "ASSINATURA XML: " & vbNewLine & vbNewLine

            Dim Validador As New ValidadorDSNFe()
            Dim sigErro As Boolean = Not Validador.VerificaAssinaturaDigital(doc.DocumentElement, Nothing, True, Nothing)
            ' When ObrigaAssinatura is True, the forgiveness test never applies and any
            ' verification failure sets erro.
            If (ObrigaAssinatura = False) And (Validador.Erro = "1") And (Validador.MotivoRejeicao = "202") Then sigErro = False
            If sigErro Then erro = True

            txtLog.Text &= Validador.MsgCadeiaCert & vbNewLine
            txtLog.Text &= Validador.Msg & vbNewLine

        ElseIf doc.DocumentElement.Name = "retInutNFe" Or doc.DocumentElement.Name = "retInutCTe" Then

            txtLog.Text &= "TIPO DE MENSAGEM: Inutilização - Resposta" & vbNewLine

            Dim msgSchema As String = ""
            If idTipoDoc = tpDocumento.NFe Then
                If Not ValidaSCHEMAretInutNFe(doc, ObrigaAssinatura, msgSchema) Then erro = True
            Else
                If Not ValidaSCHEMAretInutCTe(doc, ObrigaAssinatura, msgSchema) Then erro = True
            End If

            txtLog.Text &= "SCHEMA: " & msgSchema & vbNewLine
            txtLog.Text &= "ASSINATURA XML: " & vbNewLine & vbNewLine

            Dim Validador As New ValidadorDSNFe()
            Dim sigErro As Boolean = Not Validador.VerificaAssinaturaDigital(doc.DocumentElement, Nothing, True, Nothing)
            If (ObrigaAssinatura = False) And (Validador.Erro = "1") And (Validador.MotivoRejeicao = "202") Then sigErro = False
            If sigErro Then erro = True

            txtLog.Text &= Validador.MsgCadeiaCert & vbNewLine
            txtLog.Text &= Validador.Msg & vbNewLine


        ElseIf doc.DocumentElement.Name = "consSitNFe" Or doc.DocumentElement.Name = "consSitCTe" Then

            Dim msgSchema As String = ""
            If idTipoDoc = tpDocumento.NFe Then
                ' The log label is chosen inside the family test, unlike earlier branches that use
                ' one shared label.
                txtLog.Text &= "TIPO DE MENSAGEM: Consulta Situação Atual da NF-e" & vbNewLine
                If Not ValidaSCHEMAconsSitNFe(doc, ObrigaAssinatura, msgSchema) Then erro = True
            Else
                txtLog.Text &= "TIPO DE MENSAGEM: Consulta Situação Atual da CT-e" & vbNewLine
                If Not ValidaSCHEMAconsSitCTe(doc, ObrigaAssinatura, msgSchema) Then erro = True
            End If

            txtLog.Text &= "SCHEMA: " & msgSchema & vbNewLine
            txtLog.Text &= "ASSINATURA XML: " & vbNewLine & vbNewLine

            Dim Validador As New ValidadorDSNFe()
            ' Verifies the root element of doc in place, as in the other single-message branches.
            Dim sigErro As Boolean = Not Validador.VerificaAssinaturaDigital(doc.DocumentElement, Nothing, True, Nothing)
            If (ObrigaAssinatura = False) And (Validador.Erro = "1") And (Validador.MotivoRejeicao = "202") Then sigErro = False
            If sigErro Then erro = True

            txtLog.Text &= Validador.MsgCadeiaCert & vbNewLine
            txtLog.Text &= Validador.Msg & vbNewLine

        ElseIf doc.DocumentElement.Name = "retConsSitNFe" Or doc.DocumentElement.Name = "retConsSitCTe" Then

            Dim msgSchema As String = ""
            If idTipoDoc = tpDocumento.NFe Then
                txtLog.Text &= "TIPO DE MENSAGEM: Resposta à Consulta Situação Atual da NF-e" & vbNewLine
                If Not ValidaSCHEMAretConsSitNFe(doc, ObrigaAssinatura, msgSchema) Then erro = True
            Else
                txtLog.Text &= "TIPO DE MENSAGEM: Resposta à Consulta Situação Atual da CT-e" & vbNewLine
                If Not ValidaSCHEMAretConsSitCTe(doc, ObrigaAssinatura, msgSchema) Then erro = True
            End If

            txtLog.Text &= "SCHEMA: " & msgSchema & vbNewLine
            txtLog.Text &= "ASSINATURA XML: " & vbNewLine & vbNewLine

            Dim Validador As New ValidadorDSNFe()
            ' This branch has no forgiveness test: any failed verification sets erro, even when
            ' ObrigaAssinatura is False.
            If Not Validador.VerificaAssinaturaDigital(doc.DocumentElement, Nothing, True, Nothing) Then erro = True

            txtLog.Text &= Validador.MsgCadeiaCert & vbNewLine
            txtLog.Text &= Validador.Msg & vbNewLine


        ElseIf doc.DocumentElement.Name = "consStatServ" Or doc.DocumentElement.Name = "consStatServCte" Then

            Dim msgSchema As String = ""
            If idTipoDoc = tpDocumento.NFe Then
                txtLog.Text &= "TIPO DE MENSAGEM: Consulta do Status do Serviço NFe" & vbNewLine
                ' consStatServ was classed as NF-e by its "StatServ" ending; consStatServCte ends
                ' in "Cte" and was classed as CT-e.
                If Not ValidaSCHEMAconsStatServ(doc, ObrigaAssinatura, msgSchema) Then erro = True
            Else
                txtLog.Text &= "TIPO DE MENSAGEM: Consulta do Status do Serviço CTe" & vbNewLine
                If Not ValidaSCHEMAconsStatServCTe(doc, ObrigaAssinatura, msgSchema) Then erro = True
            End If

            txtLog.Text &= "SCHEMA: " & msgSchema & vbNewLine
            txtLog.Text &= "ASSINATURA XML: " & vbNewLine & vbNewLine

            Dim Validador As New ValidadorDSNFe()
            ' No forgiveness here either, so an absent or invalid signature is an error regardless
            ' of ObrigaAssinatura.
            If Not Validador.VerificaAssinaturaDigital(doc.DocumentElement, Nothing, True, Nothing) Then erro = True

            txtLog.Text &= Validador.MsgCadeiaCert & vbNewLine
            txtLog.Text &= Validador.Msg & vbNewLine

        ElseIf doc.DocumentElement.Name = "retConsStatServ" Or doc.DocumentElement.Name = "retConsStatServCte" Then

            Dim msgSchema As String = ""
            If idTipoDoc = tpDocumento.NFe Then
                txtLog.Text &= "TIPO DE MENSAGEM: Resposta à Consulta do Status do Serviço NFe" & vbNewLine
                ' retConsStatServ is NF-e through its "StatServ" ending; retConsStatServCte falls
                ' to CT-e.
                If Not ValidaSCHEMAretConsStatServ(doc, ObrigaAssinatura, msgSchema) Then erro = True
            Else
                txtLog.Text &= "TIPO DE MENSAGEM: Resposta à Consulta do Status do Serviço CTe" & vbNewLine
                If Not ValidaSCHEMAretConsStatServCTe(doc, ObrigaAssinatura, msgSchema) Then erro = True
            End If

            txtLog.Text &= "SCHEMA: " & msgSchema & vbNewLine
            txtLog.Text &= "ASSINATURA XML: " & vbNewLine & vbNewLine

            Dim Validador As New ValidadorDSNFe()
            ' As in the other status and situation branches, any verification failure counts, with
            ' no exception for ObrigaAssinatura.
            If Not Validador.VerificaAssinaturaDigital(doc.DocumentElement, Nothing, True, Nothing) Then erro = True

            txtLog.Text &= Validador.MsgCadeiaCert & vbNewLine
            txtLog.Text &= Validador.Msg & vbNewLine

        ElseIf doc.DocumentElement.Name = "nfeProc" Or doc.DocumentElement.Name = "cteProc" Then

            Dim msgSchema As String = ""
            Dim nomeNota As String = ""
            ' Starts with the NF-e namespace and is replaced for cteProc below, so the search that
            ' follows uses the namespace of the detected family.
            Dim nsNota As String = "http://www.portalfiscal.inf.br/nfe"
            If idTipoDoc = tpDocumento.NFe Then
                nomeNota = "NFe"
                txtLog.Text &= "TIPO DE MENSAGEM: Distribuição da NF-e processada" & vbNewLine
                If Not ValidaSCHEMAprocNFe(doc, ObrigaAssinatura, msgSchema) Then erro = True
            Else
                nomeNota = "CTe"
                nsNota = "http://www.portalfiscal.inf.br/cte"
                txtLog.Text &= "TIPO DE MENSAGEM: Distribuição da CT-e processada" & vbNewLine
                If Not ValidaSCHEMAprocCTe(doc, ObrigaAssinatura, msgSchema) Then erro = True
            End If

            txtLog.Text &= "SCHEMA: " & msgSchema & vbNewLine

            ' The wrapper itself carries no signature check; only the notes found inside it are
            ' verified.
            Dim notas As XmlNodeList = doc.GetElementsByTagName(nomeNota, nsNota)    'pode existir mais de uma

            ' Unlike the single-note and batch branch, a wrapper with no matching note in that
            ' namespace is an error, and the jump skips all signature checks.
            If notas.Count = 0 Then
                txtLog.Text &= "SCHEMA: Não encontrou nenhum elemento com nome '" & nomeNota & "'" & vbNewLine
                erro = True
                GoTo saida
            End If
            'vamos verificar cada nota - separadamente
            For Each no As XmlNode In notas
                ' As in the batch loop, each note is copied into its own document with whitespace
                ' preserved so its signature digest still matches.
                Dim xml As New XmlDocument()
                xml.PreserveWhitespace = True

                xml.LoadXml(no.OuterXml)

                Dim Validador As New ValidadorDSNFe()
                ' The first match in the copy is the copied note itself.
                Dim docto As XmlNode = xml.GetElementsByTagName(nomeNota, nsNota).Item(0)
                If Validador.VerificaAssinaturaDigital(docto, Nothing, True, Nothing) = False Then
                    ' The forgiveness test is folded into the failure path, so erro is only ever
                    ' set to True here and no earlier value needs saving.
                    If Not ((ObrigaAssinatura = False) And (Validador.Erro = "1") And (Validador.MotivoRejeicao = "202")) Then erro = True
                End If
                ' Per note, only the validator's main message is logged, without the
                ' certificate-chain message.
                txtLog.Text &= "ASSINATURA XML: " & Validador.Msg & vbNewLine
            Next

        Else

            ' An unrecognized root is always an error, even if its signature verifies.
            erro = True

            txtLog.Text &= "TIPO DE MENSAGEM: DESCONHECIDO" & vbNewLine
            txtLog.Text &= "SCHEMA: DESCONHECIDO" & vbNewLine
            txtLog.Text &= "ASSINATURA XML: " & vbNewLine & vbNewLine

            Dim Validador As New ValidadorDSNFe()
            ' The check runs only so that its chain message and result appear in the log; it
            ' cannot change the outcome.
            If Not Validador.VerificaAssinaturaDigital(doc.DocumentElement, Nothing, True, Nothing) Then erro = True

            txtLog.Text &= Validador.MsgCadeiaCert & vbNewLine
            txtLog.Text &= Validador.Msg & vbNewLine

        End If
' Reached by falling through from every branch, or by the jump from a processed wrapper with no
' notes.
saida:
        Return erro
    End Function

#End Region

End Class
