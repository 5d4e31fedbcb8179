Imports System.Xml
Imports System.Xml.Schema

Namespace Xml

    ''' <summary>
    ''' Validates an XmlDocument against a compiled schema set. ListaMsg reflects the last call
    ''' only; with AtivaListaMsg every message of that call is kept in ListaMsg.
    ''' </summary>
    Public Class ValidadorXmlSchema2

        'Capturar eventos de erro de validacao ->
        Private bXmlValid As Boolean = True
        Private bAtivaListaMsg As Boolean = False
        Private lListaMsg As New List(Of String)

        Property AtivaListaMsg() As Boolean
            Get
                Return bAtivaListaMsg
            End Get
            Set(ByVal Value As Boolean)
                bAtivaListaMsg = Value
            End Set
        End Property

        ReadOnly Property ListaMsg() As List(Of String)
            Get
                Return lListaMsg
            End Get
        End Property

        ''' <summary>
        ''' Warnings mark the XML invalid as well as errors.
        ''' </summary>
        Private Sub validacaoMsg(ByVal sender As Object, ByVal args As ValidationEventArgs)
            bXmlValid = False
            If bAtivaListaMsg Then lListaMsg.Add(args.Message)
        End Sub

        ''' <summary>
        ''' Validates xml against schemas, already compiled by the caller for schemaNamespace.
        ''' </summary>
        Public Function ValidXml(ByVal xml As XmlDocument, ByVal schemaNamespace As String, ByVal schemas As XmlSchemaSet) As Boolean

            bXmlValid = True
            lListaMsg.Clear()

            Try
                Dim settings As New XmlReaderSettings
                settings.ValidationType = ValidationType.Schema
                settings.ValidationFlags = settings.ValidationFlags Or XmlSchemaValidationFlags.ReportValidationWarnings
                settings.Schemas.Add(schemas)
                AddHandler settings.ValidationEventHandler, AddressOf validacaoMsg

                ' Validation problems go to the handler; reading to the end visits every node.
                Dim xmlVR As XmlReader = XmlReader.Create(New XmlNodeReader(xml), settings)
                While xmlVR.Read()
                End While
                xmlVR.Close()

            Catch ex As Exception
                bXmlValid = False
                If bAtivaListaMsg Then lListaMsg.Add(ex.Message)
            End Try

            Return bXmlValid

        End Function

    End Class

End Namespace
