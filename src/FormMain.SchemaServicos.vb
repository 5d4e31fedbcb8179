' Checks fiscal XML messages for NF-e and CT-e services against XSD files in the DirSCHEMA folder.
' The services covered are cancellation, number voiding, situation queries, service status and
' their returns. Every function follows the same path: read the root's versao attribute, build
' "<prefix>_v<versao>.xsd", confirm the file exists, then validate and report through the ByRef
' txtMsg, which holds "OK" on success or the reason on failure. The cancNFe, cancCTe, inutNFe and
' inutCTe functions compile an XmlSchemaSet for ValidadorXmlSchema2 and read its message list,
' overlooking messages that mention Signature; the others pass the schema path to
' ValidadorXmlSchema.ValidXmlDoc and copy its Msg. Any exception, from a missing root element to a
' schema that fails to compile, is caught and returned as False with the exception text.
Imports System.Security.Cryptography.Xml
Imports System.Security.Cryptography.X509Certificates
Imports System.Xml

Imports System.Xml.Serialization
Imports System.Xml.Schema
Imports System.Data.OleDb
Imports TelreLin.Xml
Imports System.IO

Partial Public Class FormMain
    Inherits System.Windows.Forms.Form

#Region "Validação somente do XML pelo SCHEMA, sem assinatura"

    ''' <summary>
    ''' Validates a NF-e cancellation request against cancNFe_v&lt;versao&gt;.xsd under the NF-e
    ''' namespace. It returns True with txtMsg "OK" when the document validates, or when the
    ''' validator reports exactly one message and that message mentions Signature. Otherwise it
    ''' returns False with the collected error text.
    ''' </summary>
    Private Function ValidaSCHEMAcancNFe(ByRef doc As XmlDocument, ByVal obrigaAssinatura As Boolean, Optional ByRef txtMsg As String = "") As Boolean

        Try
            Dim schema As String
            Dim SchemaS As New XmlSchemaSet
            Dim VersaoMsg As String
            ' The version comes only from the root element's versao attribute. OrElse keeps .Value
            ' from being read when the attribute is absent, and a blank value after trimming is
            ' rejected here before any file is looked up.
            If IsNothing(doc.DocumentElement.Attributes("versao")) OrElse doc.DocumentElement.Attributes("versao").Value.Trim = "" Then
                txtMsg = "Não foi possível identificar a versão da mensagem" & vbCrLf
                Return False
            Else
                ' Trimming means versao=" 4.00 " becomes "4.00", and the schema sought is
                ' DirSCHEMA & "\cancNFe_v4.00.xsd".
                VersaoMsg = doc.DocumentElement.Attributes("versao").Value.Trim
            End If

            Dim valida As New ValidadorXmlSchema2

            ' The file name is built directly from the version text, so a version with no matching
            ' XSD in DirSCHEMA is reported as a missing schema rather than as an invalid message.
            If Not File.Exists(DirSCHEMA & "\cancNFe_v" & VersaoMsg & ".xsd") Then
                txtMsg = "cancNFe = 'cancNFe_v" & VersaoMsg & ".xsd' Arquivo de SCHEMA não encontrado"
                Return False
            Else
                schema = DirSCHEMA & "\cancNFe_v" & VersaoMsg & ".xsd"
            End If
            ' Add reads the XSD from disk under the NF-e target namespace, and Compile throws if
            ' the set does not form a valid schema. Either exception ends in the Catch below with
            ' False.
            SchemaS.Add("http://www.portalfiscal.inf.br/nfe", schema)
            SchemaS.Compile()

            ' This is set before ValidXml because the failure branches below read valida.ListaMsg
            ' afterwards.
            valida.AtivaListaMsg = True

            ' The failure handling splits on the message count. With two or more messages the
            ' result is False no matter what they say, because erro is set before any filtering.
            ' With exactly one, only a message that does not mention Signature makes the result
            ' False.
            If Not valida.ValidXml(doc, "http://www.portalfiscal.inf.br/nfe", SchemaS) Then
                Dim erro As Boolean = False
                If valida.ListaMsg.Count > 1 Then
                    erro = True
                    txtMsg = "Erros encontrados:" & vbCrLf
                    ' The loop runs i from 1 to Count and reads index i - 1, so it visits indexes
                    ' 0 to Count - 1. For example, with three messages where one mentions
                    ' Signature, txtMsg ends as the header plus the other two, each indented four
                    ' spaces and followed by a blank line. If all messages mention Signature, only
                    ' the header remains and False is still returned.
                    For i = 1 To valida.ListaMsg.Count
                        If Not valida.ListaMsg(i - 1).ToString.Contains("Signature") Then
                            txtMsg &= "    " & valida.ListaMsg(i - 1).ToString & vbCrLf & vbCrLf
                        End If
                    Next
                Else
                    ' Contains is a case-sensitive substring test on the message text. A message
                    ' containing "signature" in lower case is therefore treated as a real error.
                    If Not valida.ListaMsg.Item(0).ToString.Contains("Signature") Then
                        erro = True
                        txtMsg = valida.ListaMsg(0).ToString
                    End If
                End If
                SchemaS = Nothing
                ' When the single message mentioned Signature, erro stays False and the caller
                ' gets the same "OK"/True answer as for a clean validation.
                If erro Then
                    Return False
                Else
                    txtMsg = "OK"
                    Return True
                End If
            Else
                txtMsg = "OK"
                Return True
            End If
        Catch ex As Exception
            ' This catches a Nothing doc or root element (DocumentElement access), file errors
            ' from Add, schema compile errors and anything the validator throws. txtMsg keeps only
            ' the exception message.
            txtMsg = ex.Message
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Validates a CT-e cancellation request against cancCTe_v&lt;versao&gt;.xsd under the CT-e
    ''' namespace. It uses the same ValidadorXmlSchema2 flow and the same Signature rule as
    ''' ValidaSCHEMAcancNFe.
    ''' </summary>
    Private Function ValidaSCHEMAcancCTe(ByRef doc As XmlDocument, ByVal obrigaAssinatura As Boolean, Optional ByRef txtMsg As String = "") As Boolean

        Try
            Dim schema As String
            Dim SchemaS As New XmlSchemaSet
            Dim VersaoMsg As String
            ' When versao is missing or blank, txtMsg ends with vbCrLf. The success and
            ' schema-not-found texts do not.
            If IsNothing(doc.DocumentElement.Attributes("versao")) OrElse doc.DocumentElement.Attributes("versao").Value.Trim = "" Then
                txtMsg = "Não foi possível identificar a versão da mensagem" & vbCrLf
                Return False
            Else
                VersaoMsg = doc.DocumentElement.Attributes("versao").Value.Trim
            End If

            Dim valida As New ValidadorXmlSchema2

            If Not File.Exists(DirSCHEMA & "\cancCTe_v" & VersaoMsg & ".xsd") Then
                txtMsg = "cancCTe = 'cancCTe_v" & VersaoMsg & ".xsd' Arquivo de SCHEMA não encontrado"
                Return False
            Else
                schema = DirSCHEMA & "\cancCTe_v" & VersaoMsg & ".xsd"
            End If
            ' The namespace passed to Add must match the one given to ValidXml below. The CT-e
            ' pair here differs from the NF-e pair used by the cancNFe and inutNFe functions.
            SchemaS.Add("http://www.portalfiscal.inf.br/cte", schema)
            SchemaS.Compile()

            valida.AtivaListaMsg = True

            If Not valida.ValidXml(doc, "http://www.portalfiscal.inf.br/cte", SchemaS) Then
                Dim erro As Boolean = False
                ' A count above one always fails. A count of one fails only when the text lacks
                ' "Signature".
                If valida.ListaMsg.Count > 1 Then
                    erro = True
                    txtMsg = "Erros encontrados:" & vbCrLf
                    For i = 1 To valida.ListaMsg.Count
                        If Not valida.ListaMsg(i - 1).ToString.Contains("Signature") Then
                            txtMsg &= "    " & valida.ListaMsg(i - 1).ToString & vbCrLf & vbCrLf
                        End If
                    Next
                Else
                    ' This is the single-message case. For example, if the one message names a
                    ' Signature element, erro stays False and the function reports "OK".
                    If Not valida.ListaMsg.Item(0).ToString.Contains("Signature") Then
                        erro = True
                        txtMsg = valida.ListaMsg(0).ToString
                    End If
                End If
                SchemaS = Nothing
                If erro Then
                    Return False
                Else
                    txtMsg = "OK"
                    Return True
                End If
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
    ''' Validates a NF-e cancellation return against retCancNFe_v&lt;versao&gt;.xsd through
    ''' ValidadorXmlSchema, which receives the schema path rather than a compiled set. No Signature
    ''' filtering happens here, so any reported problem yields False.
    ''' </summary>
    Private Function ValidaSCHEMAretCancNFe(ByRef doc As XmlDocument, ByVal obrigaAssinatura As Boolean, Optional ByRef txtMsg As String = "") As Boolean

        Try
            Dim schema As String
            Dim VersaoMsg As String
            If IsNothing(doc.DocumentElement.Attributes("versao")) OrElse doc.DocumentElement.Attributes("versao").Value.Trim = "" Then
                txtMsg = "Não foi possível identificar a versão da mensagem" & vbCrLf
                Return False
            Else
                VersaoMsg = doc.DocumentElement.Attributes("versao").Value.Trim
            End If

            ' This validator compiles nothing in this function. No XmlSchemaSet is built, and
            ' schema loading is left to ValidXmlDoc.
            Dim valida As New ValidadorXmlSchema

            If Not File.Exists(DirSCHEMA & "\retCancNFe_v" & VersaoMsg & ".xsd") Then
                txtMsg = "retCancNFe = 'retCancNFe_v" & VersaoMsg & ".xsd' Arquivo de SCHEMA não encontrado"
                Return False
            Else
                schema = DirSCHEMA & "\retCancNFe_v" & VersaoMsg & ".xsd"
            End If

            'validacao do XML com Schema da versão do layout da mensagem
            If Not valida.ValidXmlDoc(doc, "http://www.portalfiscal.inf.br/nfe", schema) Then
                ' The failure text is whatever valida.Msg holds after ValidXmlDoc, passed through
                ' unchanged.
                txtMsg = valida.Msg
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
    ''' This is the CT-e counterpart of ValidaSCHEMAretCancNFe. It uses
    ''' retCancCTe_v&lt;versao&gt;.xsd and the CT-e namespace, and returns valida.Msg on failure.
    ''' </summary>
    Private Function ValidaSCHEMAretCancCTe(ByRef doc As XmlDocument, ByVal obrigaAssinatura As Boolean, Optional ByRef txtMsg As String = "") As Boolean

        Try
            Dim schema As String
            Dim VersaoMsg As String
            If IsNothing(doc.DocumentElement.Attributes("versao")) OrElse doc.DocumentElement.Attributes("versao").Value.Trim = "" Then
                txtMsg = "Não foi possível identificar a versão da mensagem" & vbCrLf
                Return False
            Else
                VersaoMsg = doc.DocumentElement.Attributes("versao").Value.Trim
            End If

            Dim valida As New ValidadorXmlSchema

            ' For example, versao "3.00" leads to DirSCHEMA & "\retCancCTe_v3.00.xsd". If that
            ' file is absent, the not-found text is returned and ValidXmlDoc is never called.
            If Not File.Exists(DirSCHEMA & "\retCancCTe_v" & VersaoMsg & ".xsd") Then
                txtMsg = "retCancCTe = 'retCancCTe_v" & VersaoMsg & ".xsd' Arquivo de SCHEMA não encontrado"
                Return False
            Else
                schema = DirSCHEMA & "\retCancCTe_v" & VersaoMsg & ".xsd"
            End If

            'validacao do XML com Schema da versão do layout da mensagem
            If Not valida.ValidXmlDoc(doc, "http://www.portalfiscal.inf.br/cte", schema) Then
                txtMsg = valida.Msg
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
    ''' Validates a NF-e number-voiding request against inutNFe_v&lt;versao&gt;.xsd. It uses
    ''' ValidadorXmlSchema2 and tolerates a lone Signature message exactly as ValidaSCHEMAcancNFe
    ''' does.
    ''' </summary>
    Private Function ValidaSCHEMAinutNFe(ByRef doc As XmlDocument, ByVal obrigaAssinatura As Boolean, Optional ByRef txtMsg As String = "") As Boolean

        Try
            Dim schema As String
            Dim SchemaS As New XmlSchemaSet
            Dim VersaoMsg As String
            If IsNothing(doc.DocumentElement.Attributes("versao")) OrElse doc.DocumentElement.Attributes("versao").Value.Trim = "" Then
                txtMsg = "Não foi possível identificar a versão da mensagem" & vbCrLf
                Return False
            Else
                VersaoMsg = doc.DocumentElement.Attributes("versao").Value.Trim
            End If

            Dim valida As New ValidadorXmlSchema2

            If Not File.Exists(DirSCHEMA & "\inutNFe_v" & VersaoMsg & ".xsd") Then
                txtMsg = "inutNFe = 'inutNFe_v" & VersaoMsg & ".xsd' Arquivo de SCHEMA não encontrado"
                Return False
            Else
                schema = DirSCHEMA & "\inutNFe_v" & VersaoMsg & ".xsd"
            End If
            ' The schema set is local and rebuilt on every call, so a changed XSD in DirSCHEMA
            ' takes effect on the next validation.
            SchemaS.Add("http://www.portalfiscal.inf.br/nfe", schema)
            SchemaS.Compile()

            valida.AtivaListaMsg = True

            If Not valida.ValidXml(doc, "http://www.portalfiscal.inf.br/nfe", SchemaS) Then
                Dim erro As Boolean = False
                ' This has the same rule as the cancellation check: two or more messages mean
                ' False, even when every one of them mentions Signature.
                If valida.ListaMsg.Count > 1 Then
                    erro = True
                    txtMsg = "Erros encontrados:" & vbCrLf
                    For i = 1 To valida.ListaMsg.Count
                        If Not valida.ListaMsg(i - 1).ToString.Contains("Signature") Then
                            txtMsg &= "    " & valida.ListaMsg(i - 1).ToString & vbCrLf & vbCrLf
                        End If
                    Next
                Else
                    If Not valida.ListaMsg.Item(0).ToString.Contains("Signature") Then
                        erro = True
                        txtMsg = valida.ListaMsg(0).ToString
                    End If
                End If
                ' SchemaS is cleared only on this failure path. The success and error returns that
                ' follow do not depend on it.
                SchemaS = Nothing
                If erro Then
                    Return False
                Else
                    txtMsg = "OK"
                    Return True
                End If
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
    ''' Validates a CT-e number-voiding request against inutCTe_v&lt;versao&gt;.xsd under the CT-e
    ''' namespace. It follows the ValidadorXmlSchema2 flow with the single-Signature-message
    ''' tolerance.
    ''' </summary>
    Private Function ValidaSCHEMAinutCTe(ByRef doc As XmlDocument, ByVal obrigaAssinatura As Boolean, Optional ByRef txtMsg As String = "") As Boolean

        Try
            Dim schema As String
            Dim SchemaS As New XmlSchemaSet
            Dim VersaoMsg As String
            If IsNothing(doc.DocumentElement.Attributes("versao")) OrElse doc.DocumentElement.Attributes("versao").Value.Trim = "" Then
                txtMsg = "Não foi possível identificar a versão da mensagem" & vbCrLf
                Return False
            Else
                VersaoMsg = doc.DocumentElement.Attributes("versao").Value.Trim
            End If

            Dim valida As New ValidadorXmlSchema2

            If Not File.Exists(DirSCHEMA & "\inutCTe_v" & VersaoMsg & ".xsd") Then
                txtMsg = "inutCTe = 'inutCTe_v" & VersaoMsg & ".xsd' Arquivo de SCHEMA não encontrado"
                Return False
            Else
                schema = DirSCHEMA & "\inutCTe_v" & VersaoMsg & ".xsd"
            End If
            SchemaS.Add("http://www.portalfiscal.inf.br/cte", schema)
            SchemaS.Compile()

            valida.AtivaListaMsg = True

            If Not valida.ValidXml(doc, "http://www.portalfiscal.inf.br/cte", SchemaS) Then
                Dim erro As Boolean = False
                ' For example, two messages where only the second mentions Signature give txtMsg =
                ' header plus the first message, and the function returns False.
                If valida.ListaMsg.Count > 1 Then
                    erro = True
                    txtMsg = "Erros encontrados:" & vbCrLf
                    For i = 1 To valida.ListaMsg.Count
                        If Not valida.ListaMsg(i - 1).ToString.Contains("Signature") Then
                            txtMsg &= "    " & valida.ListaMsg(i - 1).ToString & vbCrLf & vbCrLf
                        End If
                    Next
                Else
                    ' In this branch Count is not above one. Item(0) is read directly, so the
                    ' branch relies on ValidXml having recorded at least one message when it
                    ' fails.
                    If Not valida.ListaMsg.Item(0).ToString.Contains("Signature") Then
                        erro = True
                        txtMsg = valida.ListaMsg(0).ToString
                    End If
                End If
                SchemaS = Nothing
                If erro Then
                    Return False
                Else
                    txtMsg = "OK"
                    Return True
                End If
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
    ''' Validates a NF-e voiding return against retInutNFe_v&lt;versao&gt;.xsd with
    ''' ValidadorXmlSchema. A failure returns valida.Msg as-is, and success returns "OK".
    ''' </summary>
    Private Function ValidaSCHEMAretInutNFe(ByRef doc As XmlDocument, ByVal obrigaAssinatura As Boolean, Optional ByRef txtMsg As String = "") As Boolean

        Try
            Dim schema As String
            Dim VersaoMsg As String
            If IsNothing(doc.DocumentElement.Attributes("versao")) OrElse doc.DocumentElement.Attributes("versao").Value.Trim = "" Then
                txtMsg = "Não foi possível identificar a versão da mensagem" & vbCrLf
                Return False
            Else
                VersaoMsg = doc.DocumentElement.Attributes("versao").Value.Trim
            End If

            Dim valida As New ValidadorXmlSchema

            ' The not-found message names the expected file with its version, for example
            ' "retInutNFe = 'retInutNFe_v4.00.xsd' ...". This lets the caller tell which XSD to
            ' place in DirSCHEMA.
            If Not File.Exists(DirSCHEMA & "\retInutNFe_v" & VersaoMsg & ".xsd") Then
                txtMsg = "retInutNFe = 'retInutNFe_v" & VersaoMsg & ".xsd' Arquivo de SCHEMA não encontrado"
                Return False
            Else
                schema = DirSCHEMA & "\retInutNFe_v" & VersaoMsg & ".xsd"
            End If

            'validacao do XML com Schema da versão do layout da mensagem
            If Not valida.ValidXmlDoc(doc, "http://www.portalfiscal.inf.br/nfe", schema) Then
                txtMsg = valida.Msg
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
    ''' Validates a CT-e voiding return against retInutCTe_v&lt;versao&gt;.xsd under the CT-e
    ''' namespace, using ValidadorXmlSchema and its Msg on failure.
    ''' </summary>
    Private Function ValidaSCHEMAretInutCTe(ByRef doc As XmlDocument, ByVal obrigaAssinatura As Boolean, Optional ByRef txtMsg As String = "") As Boolean

        Try
            Dim schema As String
            Dim VersaoMsg As String
            If IsNothing(doc.DocumentElement.Attributes("versao")) OrElse doc.DocumentElement.Attributes("versao").Value.Trim = "" Then
                txtMsg = "Não foi possível identificar a versão da mensagem" & vbCrLf
                Return False
            Else
                VersaoMsg = doc.DocumentElement.Attributes("versao").Value.Trim
            End If

            Dim valida As New ValidadorXmlSchema

            If Not File.Exists(DirSCHEMA & "\retInutCTe_v" & VersaoMsg & ".xsd") Then
                txtMsg = "retInutCTe = 'retInutCTe_v" & VersaoMsg & ".xsd' Arquivo de SCHEMA não encontrado"
                Return False
            Else
                schema = DirSCHEMA & "\retInutCTe_v" & VersaoMsg & ".xsd"
            End If

            'validacao do XML com Schema da versão do layout da mensagem
            If Not valida.ValidXmlDoc(doc, "http://www.portalfiscal.inf.br/cte", schema) Then
                txtMsg = valida.Msg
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
    ''' Validates a NF-e situation query against consSitNFe_v&lt;versao&gt;.xsd. It takes the
    ''' path-based ValidadorXmlSchema route with no message filtering.
    ''' </summary>
    Private Function ValidaSCHEMAconsSitNFe(ByRef doc As XmlDocument, ByVal obrigaAssinatura As Boolean, Optional ByRef txtMsg As String = "") As Boolean

        Try
            Dim schema As String
            Dim VersaoMsg As String
            If IsNothing(doc.DocumentElement.Attributes("versao")) OrElse doc.DocumentElement.Attributes("versao").Value.Trim = "" Then
                txtMsg = "Não foi possível identificar a versão da mensagem" & vbCrLf
                Return False
            Else
                ' Only the root's versao is consulted. Any version stated deeper in the document
                ' plays no part in choosing the schema.
                VersaoMsg = doc.DocumentElement.Attributes("versao").Value.Trim
            End If

            Dim valida As New ValidadorXmlSchema

            If Not File.Exists(DirSCHEMA & "\consSitNFe_v" & VersaoMsg & ".xsd") Then
                txtMsg = "consSitNFe = 'consSitNFe_v" & VersaoMsg & ".xsd' Arquivo de SCHEMA não encontrado"
                Return False
            Else
                schema = DirSCHEMA & "\consSitNFe_v" & VersaoMsg & ".xsd"
            End If

            'validacao do XML com Schema da versão do layout da mensagem
            If Not valida.ValidXmlDoc(doc, "http://www.portalfiscal.inf.br/nfe", schema) Then
                txtMsg = valida.Msg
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
    ''' Validates a CT-e situation query against consSitCTe_v&lt;versao&gt;.xsd under the CT-e
    ''' namespace, returning valida.Msg when ValidXmlDoc reports False.
    ''' </summary>
    Private Function ValidaSCHEMAconsSitCTe(ByRef doc As XmlDocument, ByVal obrigaAssinatura As Boolean, Optional ByRef txtMsg As String = "") As Boolean

        Try
            Dim schema As String
            Dim VersaoMsg As String
            If IsNothing(doc.DocumentElement.Attributes("versao")) OrElse doc.DocumentElement.Attributes("versao").Value.Trim = "" Then
                txtMsg = "Não foi possível identificar a versão da mensagem" & vbCrLf
                Return False
            Else
                VersaoMsg = doc.DocumentElement.Attributes("versao").Value.Trim
            End If

            Dim valida As New ValidadorXmlSchema

            If Not File.Exists(DirSCHEMA & "\consSitCTe_v" & VersaoMsg & ".xsd") Then
                txtMsg = "consSitCTe = 'consSitCTe_v" & VersaoMsg & ".xsd' Arquivo de SCHEMA não encontrado"
                Return False
            Else
                schema = DirSCHEMA & "\consSitCTe_v" & VersaoMsg & ".xsd"
            End If

            'validacao do XML com Schema da versão do layout da mensagem
            If Not valida.ValidXmlDoc(doc, "http://www.portalfiscal.inf.br/cte", schema) Then
                txtMsg = valida.Msg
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
    ''' Validates a NF-e situation-query return against retConsSitNFe_v&lt;versao&gt;.xsd. Any
    ''' validator complaint, including one about a Signature, gives False.
    ''' </summary>
    Private Function ValidaSCHEMAretConsSitNFe(ByRef doc As XmlDocument, ByVal obrigaAssinatura As Boolean, Optional ByRef txtMsg As String = "") As Boolean

        Try
            Dim schema As String
            Dim VersaoMsg As String
            If IsNothing(doc.DocumentElement.Attributes("versao")) OrElse doc.DocumentElement.Attributes("versao").Value.Trim = "" Then
                txtMsg = "Não foi possível identificar a versão da mensagem" & vbCrLf
                Return False
            Else
                VersaoMsg = doc.DocumentElement.Attributes("versao").Value.Trim
            End If

            Dim valida As New ValidadorXmlSchema

            If Not File.Exists(DirSCHEMA & "\retConsSitNFe_v" & VersaoMsg & ".xsd") Then
                txtMsg = "retConsSitNFe = 'retConsSitNFe_v" & VersaoMsg & ".xsd' Arquivo de SCHEMA não encontrado"
                Return False
            Else
                schema = DirSCHEMA & "\retConsSitNFe_v" & VersaoMsg & ".xsd"
            End If

            'validacao do XML com Schema da versão do layout da mensagem
            If Not valida.ValidXmlDoc(doc, "http://www.portalfiscal.inf.br/nfe", schema) Then
                txtMsg = valida.Msg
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
    ''' Validates a CT-e situation-query return against retConsSitCTe_v&lt;versao&gt;.xsd under the
    ''' CT-e namespace through ValidadorXmlSchema.
    ''' </summary>
    Private Function ValidaSCHEMAretConsSitCTe(ByRef doc As XmlDocument, ByVal obrigaAssinatura As Boolean, Optional ByRef txtMsg As String = "") As Boolean

        Try
            Dim schema As String
            Dim VersaoMsg As String
            If IsNothing(doc.DocumentElement.Attributes("versao")) OrElse doc.DocumentElement.Attributes("versao").Value.Trim = "" Then
                txtMsg = "Não foi possível identificar a versão da mensagem" & vbCrLf
                Return False
            Else
                VersaoMsg = doc.DocumentElement.Attributes("versao").Value.Trim
            End If

            Dim valida As New ValidadorXmlSchema

            If Not File.Exists(DirSCHEMA & "\retConsSitCTe_v" & VersaoMsg & ".xsd") Then
                txtMsg = "retConsSitCTe = 'retConsSitCTe_v" & VersaoMsg & ".xsd' Arquivo de SCHEMA não encontrado"
                Return False
            Else
                schema = DirSCHEMA & "\retConsSitCTe_v" & VersaoMsg & ".xsd"
            End If

            'validacao do XML com Schema da versão do layout da mensagem
            If Not valida.ValidXmlDoc(doc, "http://www.portalfiscal.inf.br/cte", schema) Then
                txtMsg = valida.Msg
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
    ''' Validates a service-status query against consStatServ_v&lt;versao&gt;.xsd under the NF-e
    ''' namespace. The prefix carries no NFe suffix, unlike the CT-e variant below.
    ''' </summary>
    Private Function ValidaSCHEMAconsStatServ(ByRef doc As XmlDocument, ByVal obrigaAssinatura As Boolean, Optional ByRef txtMsg As String = "") As Boolean

        Try
            Dim schema As String
            Dim VersaoMsg As String
            If IsNothing(doc.DocumentElement.Attributes("versao")) OrElse doc.DocumentElement.Attributes("versao").Value.Trim = "" Then
                txtMsg = "Não foi possível identificar a versão da mensagem" & vbCrLf
                Return False
            Else
                VersaoMsg = doc.DocumentElement.Attributes("versao").Value.Trim
            End If

            Dim valida As New ValidadorXmlSchema

            ' The version text comes straight from the attribute. For example, versao "4.00" looks
            ' for DirSCHEMA & "\consStatServ_v4.00.xsd".
            If Not File.Exists(DirSCHEMA & "\consStatServ_v" & VersaoMsg & ".xsd") Then
                txtMsg = "consStatServ = 'consStatServ_v" & VersaoMsg & ".xsd' Arquivo de SCHEMA não encontrado"
                Return False
            Else
                schema = DirSCHEMA & "\consStatServ_v" & VersaoMsg & ".xsd"
            End If

            'validacao do XML com Schema da versão do layout da mensagem
            If Not valida.ValidXmlDoc(doc, "http://www.portalfiscal.inf.br/nfe", schema) Then
                txtMsg = valida.Msg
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
    ''' Validates a CT-e service-status query under the CT-e namespace against
    ''' consStatServCte_v&lt;versao&gt;.xsd, a file prefix written with "Cte" in this function.
    ''' </summary>
    Private Function ValidaSCHEMAconsStatServCTe(ByRef doc As XmlDocument, ByVal obrigaAssinatura As Boolean, Optional ByRef txtMsg As String = "") As Boolean

        Try
            Dim schema As String
            Dim VersaoMsg As String
            If IsNothing(doc.DocumentElement.Attributes("versao")) OrElse doc.DocumentElement.Attributes("versao").Value.Trim = "" Then
                txtMsg = "Não foi possível identificar a versão da mensagem" & vbCrLf
                Return False
            Else
                VersaoMsg = doc.DocumentElement.Attributes("versao").Value.Trim
            End If

            Dim valida As New ValidadorXmlSchema

            If Not File.Exists(DirSCHEMA & "\consStatServCte_v" & VersaoMsg & ".xsd") Then
                ' The not-found text starts with the label "consStatServ", the same label as the
                ' NF-e variant, while quoting the consStatServCte file name.
                txtMsg = "consStatServ = 'consStatServCte_v" & VersaoMsg & ".xsd' Arquivo de SCHEMA não encontrado"
                Return False
            Else
                schema = DirSCHEMA & "\consStatServCte_v" & VersaoMsg & ".xsd"
            End If

            'validacao do XML com Schema da versão do layout da mensagem
            If Not valida.ValidXmlDoc(doc, "http://www.portalfiscal.inf.br/cte", schema) Then
                txtMsg = valida.Msg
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
    ''' Validates a service-status return against retConsStatServ_v&lt;versao&gt;.xsd under the NF-e
    ''' namespace using ValidadorXmlSchema. It returns "OK" or valida.Msg, and any exception becomes
    ''' False with its message.
    ''' </summary>
    Private Function ValidaSCHEMAretConsStatServ(ByRef doc As XmlDocument, ByVal obrigaAssinatura As Boolean, Optional ByRef txtMsg As String = "") As Boolean

        Try
            Dim schema As String
            Dim VersaoMsg As String
            If IsNothing(doc.DocumentElement.Attributes("versao")) OrElse doc.DocumentElement.Attributes("versao").Value.Trim = "" Then
                txtMsg = "Não foi possível identificar a versão da mensagem" & vbCrLf
                Return False
            Else
                VersaoMsg = doc.DocumentElement.Attributes("versao").Value.Trim
            End If

            Dim valida As New ValidadorXmlSchema

            If Not File.Exists(DirSCHEMA & "\retConsStatServ_v" & VersaoMsg & ".xsd") Then
                txtMsg = "retConsStatServ = 'retConsStatServ_v" & VersaoMsg & ".xsd' Arquivo de SCHEMA não encontrado"
                Return False
            Else
                schema = DirSCHEMA & "\retConsStatServ_v" & VersaoMsg & ".xsd"
            End If

            'validacao do XML com Schema da versão do layout da mensagem
            If Not valida.ValidXmlDoc(doc, "http://www.portalfiscal.inf.br/nfe", schema) Then
                ' On failure only valida.Msg reaches the caller, and no "Erros encontrados:"
                ' header is added in this path.
                txtMsg = valida.Msg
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

#End Region

End Class
