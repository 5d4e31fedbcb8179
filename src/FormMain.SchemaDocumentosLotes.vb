Imports System
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Security.Permissions
Imports System.Security.Cryptography.Xml
Imports System.Security.Cryptography.X509Certificates
Imports System.Xml
Imports System.Xml.Schema
Imports System.Xml.XPath
Imports System.Runtime.InteropServices.Marshal

Partial Public Class FormMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Each call clears bXmlValid and overwrites Msg, so after several calls only the last message
    ''' is kept.
    ''' </summary>
    Private Sub validacaoMsg(ByVal sender As Object, ByVal args As ValidationEventArgs)
        bXmlValid = False
        Msg = args.Message
    End Sub

    ''' <summary>
    ''' Validação do arquivo de SCHEMA
    ''' </summary>
    ''' <param name="doc">XML que será validado</param>
    ''' <param name="obrigaAssinatura">Ativa/Desativa a opção de obrigar a ter assinatura digital</param>
    ''' <returns></returns>
    ''' <remarks>
    ''' Data: 27/07/2009
    ''' </remarks>
    Private Function ValidaSCHEMANFe(ByRef doc As XmlDocument, ByVal obrigaAssinatura As Boolean, Optional ByRef txtMsg As String = "") As Boolean
        ' Every failure, including a missing or broken schema file, comes back as False with the
        ' exception text in txtMsg; nothing is thrown to the caller.
        Try
            Dim arquivoSchema As String
            Dim versao As String
            Dim list As XmlNodeList
            Dim Validador As TelreLin.Xml.ValidadorXmlSchema2 '13/06/2012
            Dim schemas As New XmlSchemaSet
            Dim erro As Boolean
            Dim i As Integer

            ' Only infNFe in the nfe namespace counts; the same element name in another namespace
            ' gives an empty list.
            list = doc.GetElementsByTagName("infNFe", "http://www.portalfiscal.inf.br/nfe")

            If list.Count = 0 Then
                txtMsg = "Não foi possível localizar o elemento infNFe"
                Return False
            End If

            ' Only the first infNFe is read, so a document holding several is checked against the
            ' schema of the first one's version.
            If IsNothing(list.Item(0).Attributes("versao")) OrElse list.Item(0).Attributes("versao").Value.Trim = "" Then
                txtMsg = "Não foi possível identificar a versão da mensagem"
                Return False
            Else
                ' The version picks the file. For example, versao " 2.00 " is trimmed to "2.00"
                ' and gives DirSCHEMA & "\nfe_v2.00.xsd".
                versao = list.Item(0).Attributes("versao").Value.Trim
            End If

            Validador = New TelreLin.Xml.ValidadorXmlSchema2
            If Not File.Exists(DirSCHEMA & "\nfe_v" & versao & ".xsd") Then
                txtMsg = "nfe = 'nfe_v" & versao & ".xsd' Arquivo de SCHEMA não encontrado"
                Return False
            Else
                arquivoSchema = DirSCHEMA & "\nfe_v" & versao & ".xsd"
            End If


            ' Compile here so a schema that fails to load or compile raises before validation and
            ' is reported through the Catch.
            schemas.Add("http://www.portalfiscal.inf.br/nfe", arquivoSchema)
            schemas.Compile()

            '13/06/2012
            Validador.AtivaListaMsg = True
            '===========

            If Not Validador.ValidXml(doc, "http://www.portalfiscal.inf.br/nfe", schemas) Then
                ' erro ends True only when the failure must be reported. If it stays False,
                ' every message was about Signature and the document passes.
                erro = False

                '13/06/2012
                If Validador.ListaMsg.Count > 1 Then
                    ' With two or more messages the result is always False, even when each one
                    ' mentions Signature; the filter only leaves those lines out of the text.
                    erro = True

                    txtMsg = "Erros encontrados:" & vbNewLine

                    For i = 1 To Validador.ListaMsg.Count
                        'no SCHEMA tem regra que não permite ter assinatura mas o gerador do sistema
                        'da Fazenda no site coloca assinatura nas notas de teste, conforme solicitação
                        'vou alterar para que sejam ignorados erro de mensagem de signature existente
                        '==========================

                        If Not Validador.ListaMsg(i - 1).ToString.Contains("Signature") Then
                            txtMsg = txtMsg & "    " & Validador.ListaMsg(i - 1).ToString & vbNewLine & vbNewLine
                        End If
                        '==============================
                    Next
                Else

                ' With exactly one message, a message containing Signature is dropped and the
                ' document passes as OK. Contains is case sensitive and matches the word anywhere
                ' in the message.
                If Not Validador.ListaMsg(0).ToString.Contains("Signature") Then
                        erro = True
                        txtMsg = Validador.ListaMsg(0).ToString
                    End If
                End If
                '=====================================

                schemas = Nothing
                If erro Then Return False
                ' Reached only when the single message mentioned Signature.
                txtMsg = "OK"
                Return True
            Else
                txtMsg = "OK"
                Return True
            End If
        Catch ex As Exception
            txtMsg = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Validação do arquivo de SCHEMA do CT-e
    ''' </summary>
    ''' <param name="doc">XML que será validado</param>
    ''' <param name="obrigaAssinatura">Ativa/Desativa a opção de obrigar a ter assinatura digital</param>
    ''' <returns></returns>
    Private Function ValidaSCHEMACTe(ByRef doc As XmlDocument, ByVal obrigaAssinatura As Boolean, Optional ByRef txtMsg As String = "") As Boolean
        ' Same flow as ValidaSCHEMANFe, but for infCte in the cte namespace.
        Try
            Dim arquivoSchema As String
            Dim versao As String
            Dim list As XmlNodeList
            Dim Validador As TelreLin.Xml.ValidadorXmlSchema2
            Dim schemas As New XmlSchemaSet
            Dim erro As Boolean
            Dim i As Integer

            ' Only the first infCte in the cte namespace supplies the version.
            list = doc.GetElementsByTagName("infCte", "http://www.portalfiscal.inf.br/cte")

            If list.Count = 0 Then
                txtMsg = "Não foi possível localizar o elemento infCte"
                Return False
            End If

            If IsNothing(list.Item(0).Attributes("versao")) OrElse list.Item(0).Attributes("versao").Value.Trim = "" Then
                txtMsg = "Não foi possível identificar a versão da mensagem"
                Return False
            Else
                versao = list.Item(0).Attributes("versao").Value.Trim
            End If

            Validador = New TelreLin.Xml.ValidadorXmlSchema2
            If Not File.Exists(DirSCHEMA & "\cte_v" & versao & "_.xsd") Then
                txtMsg = "cte = 'cte_v" & versao & "._xsd' Arquivo de SCHEMA não encontrado"
                Return False
            Else
                arquivoSchema = DirSCHEMA & "\cte_v" & versao & "_.xsd"
            End If

            schemas.Add("http://www.portalfiscal.inf.br/cte", arquivoSchema)
            schemas.Compile()

            Validador.AtivaListaMsg = True

            If Not Validador.ValidXml(doc, "http://www.portalfiscal.inf.br/cte", schemas) Then
                erro = False

                ' As in ValidaSCHEMANFe, two or more messages always give False, even when all of
                ' them mention Signature.
                If Validador.ListaMsg.Count > 1 Then
                    erro = True

                    txtMsg = "Erros encontrados:" & vbNewLine

                    For i = 1 To Validador.ListaMsg.Count
                        'ignorar erros de mensagem de signature existente
                        If Not Validador.ListaMsg(i - 1).ToString.Contains("Signature") Then
                            txtMsg = txtMsg & "    " & Validador.ListaMsg(i - 1).ToString & vbNewLine & vbNewLine
                        End If
                    Next
                Else
                    ' A single message containing Signature lets the document pass as OK.
                    If Not Validador.ListaMsg(0).ToString.Contains("Signature") Then
                        erro = True
                        txtMsg = Validador.ListaMsg(0).ToString
                    End If
                End If

                schemas = Nothing
                If erro Then Return False
                txtMsg = "OK"
                Return True
            Else
                txtMsg = "OK"
                Return True
            End If
        Catch ex As Exception
            txtMsg = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Ajusta e/ou cria o schema resultando no schema raiz compilado
    ''' </summary>
    ''' <param name="ns">Namespace dos schemas que serão carregados</param>
    ''' <param name="caminhoSchema">Caminho e nome do schema raiz da biblioteca de schemas</param>
    ''' <param name="iTipoDocumento">Tipo de documento que será carregado 55-NF-e 57-CT-e</param>
    ''' <returns>Schema rais compilado</returns>
    ''' <remarks>Alterações referentes ao Projeto da versão NF-e 2.0 e CT-e 2.0
    ''' Data: 28/07/2009
    ''' </remarks>
    Private Function AcertaSchema(ByVal ns As String, ByVal caminhoSchema As String, ByVal iTipoDocumento As Integer) As XmlSchemaSet

        ' Builds a compiled set from the root schema at caminhoSchema and makes the xmldsig
        ' Signature reference optional. iTipoDocumento picks the layout: tpDocumento.NFe or CTe
        ' for one document, 3 for a batch, 4 for a batch response. Any other value returns the
        ' set as loaded and compiled.
        Dim schemaRaiz As XmlSchema
        Dim oComplexType As XmlSchemaComplexType
        Dim oSequence As XmlSchemaSequence
        Dim oItem As XmlSchemaObject
        Dim oInclude As XmlSchemaInclude
        Dim oItemBase As Object
        Dim oItemElement As Object
        Dim location As String
        Dim ssAux As New XmlSchemaSet
        Dim ssFinal As New XmlSchemaSet
        Dim bAchei As Boolean
        Dim incAux As XmlSchemaInclude
        Dim xsdAux As Object
        Dim incElement As XmlSchemaInclude

        ' Add reads the root file and its includes. There is no Try here, so a missing or invalid
        ' file throws to the caller.
        ssFinal.Add(ns, caminhoSchema)
        ssFinal.XmlResolver = New XmlUrlResolver
        ' The first compile fills Schemas and each element's SchemaType, which the loops below
        ' read.
        ssFinal.Compile()

        Select Case iTipoDocumento
            Case tpDocumento.NFe, tpDocumento.CTe
                'Permitir elemento Signature no documento
                bAchei = False
                For Each schemaRaiz In ssFinal.Schemas
                    For Each oItemBase In schemaRaiz.Items
                        If TypeOf oItemBase Is XmlSchemaElement Then
                            ' oItemBase is Object, so this is late bound. Precondition: each
                            ' top-level element has an inline complex type, because the next line
                            ' reads its Particle directly.
                            oComplexType = oItemBase.SchemaType
                            oSequence = TryCast(oComplexType.Particle, XmlSchemaSequence)
                            If Not oSequence Is Nothing Then
                                For Each oItem In oSequence.Items
                                    If TypeOf (oItem) Is XmlSchemaElement Then
                                        ' RefName.ToString gives "namespace:name", so the match is
                                        ' on the xmldsig namespace with local name Signature,
                                        ' whatever prefix the file uses.
                                        If CType(oItem, XmlSchemaElement).RefName.ToString = "http://www.w3.org/2000/09/xmldsig#:Signature" Then
                                            ' With MinOccurs 0 a missing Signature is accepted,
                                            ' and a present one still validates.
                                            CType(oItem, XmlSchemaElement).MinOccurs = 0
                                            bAchei = True
                                        End If
                                    End If
                                Next
                            End If
                        End If
                        ' Reprocess runs after every top-level item, changed or not, so the new
                        ' MinOccurs is taken into the set.
                        ssFinal.Reprocess(schemaRaiz)
                        ' The search stops after the first top-level element that held a Signature
                        ' reference; later items and schemas are not visited.
                        If bAchei Then Exit For
                    Next
                    If bAchei Then Exit For
                Next
            Case 3 'envNfe | envCTe
                'Permitir elemento Signature no documento
                'Obs: O schema XML do lote permite apenas uma
                'ocorrência de NFe/CTe
                bAchei = False
                For Each schemaRaiz In ssFinal.Schemas
                    ' In a batch the Signature reference sits in a complex type of an included
                    ' schema, so the includes are walked instead of the root's own items.
                    For Each oInclude In schemaRaiz.Includes
                        For Each oItemElement In oInclude.Schema.Items
                            If TypeOf (oItemElement) Is XmlSchemaComplexType Then
                                ' oItemElement is Object, so Particle.Items is late bound and the
                                ' complex type's particle must expose Items.
                                For Each oItem In oItemElement.Particle.Items
                                    If TypeOf (oItem) Is XmlSchemaElement Then
                                        If CType(oItem, XmlSchemaElement).RefName.ToString = "http://www.w3.org/2000/09/xmldsig#:Signature" Then
                                            CType(oItem, XmlSchemaElement).MinOccurs = 0
                                            bAchei = True
                                        End If
                                    End If
                                Next
                            End If
                        Next
                        If bAchei Then Exit For
                    Next
                    ssFinal.Reprocess(schemaRaiz)
                    If bAchei Then Exit For
                Next
            Case 4 'retEnvNfe | retEnvCTe
                location = ""
                ' Compile again so Schemas is current before entries are read and removed.
                ssFinal.Compile()
                'Remover includes do schema temporário
                For Each schemaRaiz In ssFinal.Schemas
                    For Each incElement In schemaRaiz.Includes
                        location = incElement.SchemaLocation.ToString
                        ' Only the first include of each schema is read. The loop goes on until
                        ' the xmldsig schema is met, so location ends as the first include of the
                        ' last schema visited.
                        Exit For
                    Next
                    If schemaRaiz.TargetNamespace = "http://www.w3.org/2000/09/xmldsig#" Then
                        ' Removing from ssFinal.Schemas while enumerating it works only because
                        ' the loop is left right away; the enumerator is never advanced after the
                        ' change.
                        ssFinal.Remove(schemaRaiz)
                        Exit For
                    End If
                Next
                ' location is taken as a file name relative to DirSCHEMA. For example, DirSCHEMA
                ' "C:\xsd" and include "a.xsd" give "C:\xsd\a.xsd". If no schema had an include,
                ' location stays "" and the path is DirSCHEMA & "\".
                location = DirSCHEMA & "\" & location
                'Adicionar namespace 200-Versão do XSD 3.0(Versão 2.0 NF-e)
                ssAux = AcertaSchema("http://www.portalfiscal.inf.br/nfe", location, 3)
                For Each schemaRaiz In ssFinal.Schemas
                    For Each incElement In schemaRaiz.Includes
                        ' Exit For right after Remove matters for the same reason: the Includes
                        ' collection being walked has just changed.
                        schemaRaiz.Includes.Remove(incElement)

                        Exit For
                    Next
                    ' Reprocess runs after the include is removed and again after the new ones are
                    ' added, so each change reaches the set before the next.
                    ssFinal.Reprocess(schemaRaiz)
                    'incluir o schema principal no schema de apoio
                    For Each xsdAux In ssAux.Schemas
                        ' Each schema of the supporting set is attached as a loaded schema object,
                        ' not by location, so nothing is read from disk again here.
                        incAux = New XmlSchemaInclude
                        incAux.Schema = xsdAux
                        schemaRaiz.Includes.Add(incAux)
                    Next
                    ssFinal.Reprocess(schemaRaiz)
                Next
        End Select
        ' Final compile. Errors caused by the changed includes show up here as exceptions.
        ssFinal.Compile()

        Return ssFinal
    End Function

    ''' <summary>
    ''' Validação do arquivo de SCHEMA
    ''' </summary>
    ''' <param name="doc">XML que será validado</param>
    ''' <param name="obrigaAssinatura">Ativa/Desativa a opção de obrigar a ter assinatura digital</param>
    ''' <returns></returns>
    ''' <remarks>Alterações referentes ao Projeto da versão NF-e 2.0 e CT-e 2.0
    ''' Data: 22/07/2009</remarks>
    Private Function ValidaSCHEMAenviNFe(ByRef doc As XmlDocument, ByVal obrigaAssinatura As Boolean, Optional ByRef txtMsg As String = "") As Boolean
        Try
            Dim arquivoSchema As String
            Dim versao As String
            Dim Validador As TelreLin.Xml.ValidadorXmlSchema2
            Dim schemas As XmlSchemaSet
            Dim erro As Boolean
            Dim i As Integer

            '13/06/2012
            schemas = New XmlSchemaSet
            '==================

            If IsNothing(doc.DocumentElement.Attributes("versao")) OrElse doc.DocumentElement.Attributes("versao").Value.Trim = "" Then
                txtMsg = "Não foi possível identificar a versão da mensagem" & vbNewLine
                Return False
            Else
                ' The version comes from the root element, not from an inner infNFe. An empty
                ' document has no DocumentElement and ends in the Catch.
                versao = doc.DocumentElement.Attributes("versao").Value.Trim
            End If

            Validador = New TelreLin.Xml.ValidadorXmlSchema2
            If Not File.Exists(DirSCHEMA & "\enviNFe_v" & versao & ".xsd") Then
                txtMsg = "enviNFe = 'enviNFe_v" & versao & ".xsd' Arquivo de SCHEMA não encontrado"
                Return False
            Else
                arquivoSchema = DirSCHEMA & "\enviNFe_v" & versao & ".xsd"
            End If

            ' Compile before validation, so a broken batch schema is reported through the Catch.
            schemas.Add("http://www.portalfiscal.inf.br/nfe", arquivoSchema)
            schemas.Compile()

            '13/06/2012
            Validador.AtivaListaMsg = True

            If Not Validador.ValidXml(doc, "http://www.portalfiscal.inf.br/nfe", schemas) Then
                erro = False
                ' Unlike ValidaSCHEMANFe, every message is tested here whatever the count, so a
                ' failure made only of Signature messages passes as OK.
                For i = 1 To Validador.ListaMsg.Count
                    'no SCHEMA tem regra que não permite ter assinatura mas o gerador do sistema
                    'da Fazenda no site coloca assinatura nas notas de teste, conforme solicitação
                    'vou alterar para que sejam ignorados erro de mensagem de signature existente
                    '==========================
                    If Not Validador.ListaMsg(i - 1).ToString.Contains("Signature") Then
                        erro = True
                        ' Lines are appended to the txtMsg passed in, not to a fresh string, and
                        ' no header line is added.
                        txtMsg = txtMsg & "    " & Validador.ListaMsg(i - 1).ToString & vbNewLine & vbNewLine
                    End If
                Next

                schemas = Nothing

                ' False as soon as one message did not mention Signature.
                If erro Then Return False

                txtMsg = "OK"
                Return True
            Else
                txtMsg = "OK"
                Return True
            End If
        Catch ex As Exception
            txtMsg = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Validação do arquivo de SCHEMA
    ''' </summary>
    ''' <param name="doc">XML que será validado</param>
    ''' <param name="obrigaAssinatura">Ativa/Desativa a opção de obrigar a ter assinatura digital</param>
    ''' <returns></returns>
    ''' <remarks>Alterações referentes ao Projeto da versão NF-e 2.0 e CT-e 2.0
    ''' Data: 22/07/2009</remarks>
    Private Function ValidaSCHEMAenviCTe(ByRef doc As XmlDocument, ByVal obrigaAssinatura As Boolean, Optional ByRef txtMsg As String = "") As Boolean
        Try
            Dim arquivoSchema As String
            Dim versao As String
            Dim Validador As TelreLin.Xml.ValidadorXmlSchema2
            Dim schemas As XmlSchemaSet
            Dim erro As Boolean
            Dim i As Integer

            '13/06/2012
            schemas = New XmlSchemaSet
            '==================

            If IsNothing(doc.DocumentElement.Attributes("versao")) OrElse doc.DocumentElement.Attributes("versao").Value.Trim = "" Then
                txtMsg = "Não foi possível identificar a versão da mensagem" & vbNewLine
                Return False
            Else
                ' The version comes from the root element of the batch.
                versao = doc.DocumentElement.Attributes("versao").Value.Trim
            End If

            Validador = New TelreLin.Xml.ValidadorXmlSchema2
            If Not File.Exists(DirSCHEMA & "\enviCTe_v" & versao & ".xsd") Then
                txtMsg = "enviNFe = 'enviCTe_v" & versao & ".xsd' Arquivo de SCHEMA não encontrado"
                Return False
            Else
                arquivoSchema = DirSCHEMA & "\enviCTe_v" & versao & ".xsd"
            End If


            ' Compile before validation, so a broken batch schema is reported through the Catch.
            schemas.Add("http://www.portalfiscal.inf.br/cte", arquivoSchema)
            schemas.Compile()


            '13/06/2012
            Validador.AtivaListaMsg = True

            If Not Validador.ValidXml(doc, "http://www.portalfiscal.inf.br/cte", schemas) Then
                erro = False
                ' Every message is tested, so only Signature messages still mean OK.
                For i = 1 To Validador.ListaMsg.Count
                    'no SCHEMA tem regra que não permite ter assinatura mas o gerador do sistema
                    'da Fazenda no site coloca assinatura nas notas de teste, conforme solicitação
                    'vou alterar para que sejam ignorados erro de mensagem de signature existente
                    '==========================
                    If Not Validador.ListaMsg(i - 1).ToString.Contains("Signature") Then
                        erro = True
                        ' Lines are appended to the incoming txtMsg.
                        txtMsg = txtMsg & "    " & Validador.ListaMsg(i - 1).ToString & vbNewLine & vbNewLine
                    End If
                Next

                schemas = Nothing

                If erro Then Return False

                txtMsg = "OK"
                Return True
            Else
                txtMsg = "OK"
                Return True
            End If
        Catch ex As Exception
            txtMsg = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Validação do arquivo de SCHEMA
    ''' </summary>
    ''' <param name="doc">XML que será validado</param>
    ''' <param name="obrigaAssinatura">Ativa/Desativa a opção de obrigar a ter assinatura digital</param>
    ''' <returns></returns>
    ''' <remarks>Alterações referentes ao Projeto da versão NF-e 2.0 e CT-e 2.0
    ''' Data: 22/07/2009</remarks>
    Private Function ValidaSCHEMAretEnviNFe(ByRef doc As XmlDocument, ByVal obrigaAssinatura As Boolean, Optional ByRef txtMsg As String = "") As Boolean
        Try
            Dim arquivoSchema As String
            Dim versao As String
            Dim Validador As ValidadorXmlSchema

            If IsNothing(doc.DocumentElement.Attributes("versao")) OrElse doc.DocumentElement.Attributes("versao").Value.Trim = "" Then
                txtMsg = "Não foi possível identificar a versão da mensagem" & vbNewLine
                Return False
            Else
                versao = doc.DocumentElement.Attributes("versao").Value.Trim
            End If
            ' These message types use ValidadorXmlSchema with a file path, so no Signature message
            ' is left out and any error gives False.
            Validador = New ValidadorXmlSchema
            If Not File.Exists(DirSCHEMA & "\retEnviNFe_v" & versao & ".xsd") Then
                txtMsg = "retEnviNFe = 'retEnviNFe_v" & versao & ".xsd' Arquivo de SCHEMA não encontrado"
                Return False
            Else
                arquivoSchema = DirSCHEMA & "\retEnviNFe_v" & versao & ".xsd"
            End If

            ' On failure txtMsg holds only Validador.Msg, one message and not a list.
            If Not Validador.ValidXmlDoc(doc, "http://www.portalfiscal.inf.br/nfe", arquivoSchema) Then
                txtMsg = Validador.Msg
                Return False
            Else
                txtMsg = "OK"
                Return True
            End If
        Catch ex As Exception
            txtMsg = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Validação do arquivo de SCHEMA
    ''' </summary>
    ''' <param name="doc">XML que será validado</param>
    ''' <param name="obrigaAssinatura">Ativa/Desativa a opção de obrigar a ter assinatura digital</param>
    ''' <returns></returns>
    ''' <remarks>Alterações referentes ao Projeto da versão NF-e 2.0 e CT-e 2.0
    ''' Data: 22/07/2009</remarks>
    Private Function ValidaSCHEMAretEnviCTe(ByRef doc As XmlDocument, ByVal obrigaAssinatura As Boolean, Optional ByRef txtMsg As String = "") As Boolean
        Try
            Dim arquivoSchema As String
            Dim versao As String
            Dim Validador As ValidadorXmlSchema

            If IsNothing(doc.DocumentElement.Attributes("versao")) OrElse doc.DocumentElement.Attributes("versao").Value.Trim = "" Then
                txtMsg = "Não foi possível identificar a versão da mensagem" & vbNewLine
                Return False
            Else
                versao = doc.DocumentElement.Attributes("versao").Value.Trim
            End If
            ' Same flow as ValidaSCHEMAretEnviNFe, with the cte namespace.
            Validador = New ValidadorXmlSchema
            If Not File.Exists(DirSCHEMA & "\retEnviCTe_v" & versao & ".xsd") Then
                txtMsg = "retEnviNFe = 'retEnviCTe_v" & versao & ".xsd' Arquivo de SCHEMA não encontrado"
                Return False
            Else
                arquivoSchema = DirSCHEMA & "\retEnviCTe_v" & versao & ".xsd"
            End If


            If Not Validador.ValidXmlDoc(doc, "http://www.portalfiscal.inf.br/cte", arquivoSchema) Then
                txtMsg = Validador.Msg
                Return False
            Else
                txtMsg = "OK"
                Return True
            End If

        Catch ex As Exception
            txtMsg = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Validação do arquivo de SCHEMA
    ''' </summary>
    ''' <param name="doc">XML que será validado</param>
    ''' <param name="obrigaAssinatura">Ativa/Desativa a opção de obrigar a ter assinatura digital</param>
    ''' <returns></returns>
    ''' <remarks>Alterações referentes ao Projeto da versão NF-e 2.0 e CT-e 2.0
    ''' Data: 22/07/2009</remarks>
    Private Function ValidaSCHEMAconsReciNFe(ByRef doc As XmlDocument, ByVal obrigaAssinatura As Boolean, Optional ByRef txtMsg As String = "") As Boolean
        Try
            Dim arquivoSchema As String
            Dim versao As String
            Dim Validador As ValidadorXmlSchema

            If IsNothing(doc.DocumentElement.Attributes("versao")) OrElse doc.DocumentElement.Attributes("versao").Value.Trim = "" Then
                txtMsg = "Não foi possível identificar a versão da mensagem" & vbNewLine
                Return False
            Else
                versao = doc.DocumentElement.Attributes("versao").Value.Trim
            End If
            ' The version from the root picks consReciNFe_v plus version as the schema file.
            Validador = New ValidadorXmlSchema
            If Not File.Exists(DirSCHEMA & "\consReciNFe_v" & versao & ".xsd") Then
                txtMsg = "consReciNFe = 'consReciNFe_v" & versao & ".xsd' Arquivo de SCHEMA não encontrado"
                Return False
            Else
                arquivoSchema = DirSCHEMA & "\consReciNFe_v" & versao & ".xsd"
            End If


            ' No Signature filter here; any message gives False.
            If Not Validador.ValidXmlDoc(doc, "http://www.portalfiscal.inf.br/nfe", arquivoSchema) Then
                txtMsg = Validador.Msg
                Return False
            Else
                txtMsg = "OK"
                Return True
            End If
        Catch ex As Exception
            txtMsg = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Validação do arquivo de SCHEMA
    ''' </summary>
    ''' <param name="doc">XML que será validado</param>
    ''' <param name="obrigaAssinatura">Ativa/Desativa a opção de obrigar a ter assinatura digital</param>
    ''' <returns></returns>
    ''' <remarks>Alterações referentes ao Projeto da versão NF-e 2.0 e CT-e 2.0
    ''' Data: 22/07/2009</remarks>
    Private Function ValidaSCHEMAconsReciCTe(ByRef doc As XmlDocument, ByVal obrigaAssinatura As Boolean, Optional ByRef txtMsg As String = "") As Boolean
        Try
            Dim arquivoSchema As String
            Dim versao As String
            Dim Validador As ValidadorXmlSchema

            If IsNothing(doc.DocumentElement.Attributes("versao")) OrElse doc.DocumentElement.Attributes("versao").Value.Trim = "" Then
                txtMsg = "Não foi possível identificar a versão da mensagem" & vbNewLine
                Return False
            Else
                versao = doc.DocumentElement.Attributes("versao").Value.Trim
            End If
            ' Same flow as ValidaSCHEMAconsReciNFe, with the cte namespace.
            Validador = New ValidadorXmlSchema
            If Not File.Exists(DirSCHEMA & "\consReciCTe_v" & versao & ".xsd") Then
                txtMsg = "consReciCTe = 'consReciCTe_v" & versao & ".xsd' Arquivo de SCHEMA não encontrado"
                Return False
            Else
                arquivoSchema = DirSCHEMA & "\consReciCTe_v" & versao & ".xsd"
            End If


            If Not Validador.ValidXmlDoc(doc, "http://www.portalfiscal.inf.br/cte", arquivoSchema) Then
                txtMsg = Validador.Msg
                Return False
            Else
                txtMsg = "OK"
                Return True
            End If
        Catch ex As Exception
            txtMsg = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Validação do arquivo de SCHEMA
    ''' </summary>
    ''' <param name="doc">XML que será validado</param>
    ''' <param name="obrigaAssinatura">Ativa/Desativa a opção de obrigar a ter assinatura digital</param>
    ''' <returns></returns>
    ''' <remarks>Alterações referentes ao Projeto da versão NF-e 2.0 e CT-e 2.0
    ''' Data: 22/07/2009</remarks>
    Private Function ValidaSCHEMAretConsReciNFe(ByRef doc As XmlDocument, ByVal obrigaAssinatura As Boolean, Optional ByRef txtMsg As String = "") As Boolean
        Try
            Dim arquivoSchema As String
            Dim versao As String
            Dim Validador As ValidadorXmlSchema

            If IsNothing(doc.DocumentElement.Attributes("versao")) OrElse doc.DocumentElement.Attributes("versao").Value.Trim = "" Then
                txtMsg = "Não foi possível identificar a versão da mensagem" & vbNewLine
                Return False
            Else
                versao = doc.DocumentElement.Attributes("versao").Value.Trim
            End If

            ' The version from the root picks retConsReciNFe_v plus version as the schema file.
            Validador = New ValidadorXmlSchema
            If Not File.Exists(DirSCHEMA & "\retConsReciNFe_v" & versao & ".xsd") Then
                txtMsg = "retConsReciNFe = 'retConsReciNFe_v" & versao & ".xsd' Arquivo de SCHEMA não encontrado"
                Return False
            Else
                arquivoSchema = DirSCHEMA & "\retConsReciNFe_v" & versao & ".xsd"
            End If

            ' No Signature filter here; any message gives False.
            If Not Validador.ValidXmlDoc(doc, "http://www.portalfiscal.inf.br/nfe", arquivoSchema) Then
                txtMsg = Validador.Msg
                Return False
            Else
                txtMsg = "OK"
                Return True
            End If
        Catch ex As Exception
            txtMsg = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Validação do arquivo de SCHEMA
    ''' </summary>
    ''' <param name="doc">XML que será validado</param>
    ''' <param name="obrigaAssinatura">Ativa/Desativa a opção de obrigar a ter assinatura digital</param>
    ''' <returns></returns>
    ''' <remarks>Alterações referentes ao Projeto da versão NF-e 2.0 e CT-e 2.0
    ''' Data: 22/07/2009</remarks>
    Private Function ValidaSCHEMAretConsReciCTe(ByRef doc As XmlDocument, ByVal obrigaAssinatura As Boolean, Optional ByRef txtMsg As String = "") As Boolean
        Try
            Dim arquivoSchema As String
            Dim versao As String
            Dim Validador As ValidadorXmlSchema

            If IsNothing(doc.DocumentElement.Attributes("versao")) OrElse doc.DocumentElement.Attributes("versao").Value.Trim = "" Then
                txtMsg = "Não foi possível identificar a versão da mensagem" & vbNewLine
                Return False
            Else
                versao = doc.DocumentElement.Attributes("versao").Value.Trim
            End If

            ' Same flow as ValidaSCHEMAretConsReciNFe, with the cte namespace.
            Validador = New ValidadorXmlSchema
            If Not File.Exists(DirSCHEMA & "\retConsReciCTe_v" & versao & ".xsd") Then
                txtMsg = "retConsReciCTe = 'retConsReciCTe_v" & versao & ".xsd' Arquivo de SCHEMA não encontrado"
                Return False
            Else
                arquivoSchema = DirSCHEMA & "\retConsReciCTe_v" & versao & ".xsd"
            End If

            If Not Validador.ValidXmlDoc(doc, "http://www.portalfiscal.inf.br/cte", arquivoSchema) Then
                txtMsg = Validador.Msg
                Return False
            Else
                txtMsg = "OK"
                Return True
            End If
        Catch ex As Exception
            txtMsg = ex.Message
            Return False
        End Try
    End Function

End Class
