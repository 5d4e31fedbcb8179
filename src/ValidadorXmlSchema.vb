' Validates XML text against a single XSD schema, given by its namespace and location, and reports
' the result through XmlValid and Msg. ValidXmlString and ValidXmlDoc both turn their input into a
' StringReader and pass it to ValidXmlReader, which loads the document through a schema-validating
' reader. Schema violations reach validacaoMsg as events, while parse and schema-loading failures
' arrive as exceptions caught in each method.
Imports System
Imports System.Xml
Imports System.Security.Cryptography.Xml
Imports System.Security.Cryptography.X509Certificates
Imports System.IO
Imports System.Net.Security
Imports System.Security.Cryptography

Imports System.Xml.Schema

Public Class ValidadorXmlSchema

    'Capturar eventos de erro de validacao ->
    Private bXmlValid As Boolean = True

#Region " Declarações construtor e destrutor"
    Public Sub New()
        MyBase.New()
    End Sub
#End Region

    Private sMsg As String = ""

    Property Msg() As String
        Get
            Return sMsg
        End Get
        Set(ByVal Value As String)
            sMsg = Value
        End Set
    End Property

    ReadOnly Property XmlValid() As Boolean
        Get
            Return bXmlValid
        End Get
    End Property

    ''' <summary>
    ''' Each event overwrites Msg, so with several violations only the last message remains; loading
    ''' carries on after an event.
    ''' </summary>
    Private Sub validacaoMsg(ByVal sender As Object, ByVal args As System.Xml.Schema.ValidationEventArgs)
        bXmlValid = False
        Msg = args.Message
    End Sub

    Public Function ValidXmlString(ByVal xml As String, ByVal schemaNamespace As String, ByVal schemaUri As String) As Boolean
        Dim reader As System.IO.StringReader
        Try

            ' An empty or Nothing string returns False without touching Msg or XmlValid, so both
            ' still show the previous run.
            If xml Is Nothing OrElse xml.Length < 1 Then Return False

            reader = New System.IO.StringReader(xml)
            Return ValidXmlReader(reader, schemaNamespace, schemaUri)

        Catch ex As Exception
            sMsg = ex.Message
            Return False
        Finally
            reader = Nothing
        End Try
    End Function

    Public Function ValidXmlDoc(ByVal xml As XmlDocument, ByVal schemaNamespace As String, ByVal schemaUri As String) As Boolean

        Dim reader As System.IO.StringReader
        Dim objWriter As System.IO.StringWriter
        Dim xmlTW As XmlTextWriter
        Try

            If xml Is Nothing Then Return False

            ' The document is serialized to text and re-read, so validation runs on its textual
            ' form rather than on the in-memory nodes.
            objWriter = New System.IO.StringWriter
            xmlTW = New XmlTextWriter(objWriter)
            xml.WriteTo(xmlTW)

            reader = New System.IO.StringReader(objWriter.ToString())
            Return ValidXmlReader(reader, schemaNamespace, schemaUri)

        Catch ex As Exception
            Msg = ex.Message
            Return False
        Finally
            objWriter = Nothing
            xmlTW = Nothing
            reader = Nothing
        End Try

    End Function

    Public Function ValidXmlReader(ByVal xml As System.IO.StringReader, ByVal schemaNamespace As String, ByVal schemaUri As String) As Boolean

        Dim xmlTR As XmlTextReader
        Dim xmlVR As XmlValidatingReader
        Dim schemaNfe As System.Xml.Schema.XmlSchemaCollection
        Dim objXml As XmlDocument

        'Informar a localizacao do arquivo para validar de acordo com schema
        If xml Is Nothing OrElse schemaNamespace Is Nothing OrElse schemaUri Is Nothing Then Return False

        bXmlValid = True

        xmlTR = New XmlTextReader(xml)
        xmlVR = New XmlValidatingReader(xmlTR)
        xmlVR.ValidationType = ValidationType.Schema
        ' The document can pull in no external resources; the schema itself is loaded from
        ' schemaUri below. Set on the text reader: under Mono a validating reader without a
        ' resolver finds no schema information at all.
        xmlTR.XmlResolver = Nothing

        Try

            AddHandler xmlVR.ValidationEventHandler, AddressOf validacaoMsg

            'Informar o namespace e caminho do arquivo namespace.xsd
            schemaNfe = New XmlSchemaCollection
            ' Add loads the schema from schemaUri; an unreachable or invalid schema throws here
            ' and ends up in the Catch.
            schemaNfe.Add(schemaNamespace, schemaUri)
            xmlVR.Schemas.Add(schemaNfe)

            objXml = New XmlDocument
            ' Loading pulls the reader through the whole document, which is the pass in which
            ' validation events fire.
            objXml.Load(xmlVR)

            If bXmlValid = True Then
                ' Set only when no event fired; otherwise Msg keeps the last event's message.
                Msg = "XML Ok"
            End If

            xmlVR.Close()

            Return bXmlValid

        Catch ex As Exception
            ' For example, malformed XML raises an exception during Load, so XmlValid becomes
            ' False and Msg holds the exception text.
            bXmlValid = False
            Msg = ex.Message
            Return False
        Finally
            xmlVR = Nothing
            xmlTR = Nothing
        End Try

    End Function


End Class
