Imports System.IO

''' <summary>
''' Atualização do SCHEMA XML: copies the .xsd files of a chosen folder into the schema folder in
''' use, overwriting.
''' </summary>
Public Class FormUpdateSCHEMA

    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' The folder FormMain shows as Diretório de Schemas or, when none is set, the Schema folder
    ''' next to the program.
    ''' </summary>
    Private Function DiretorioSCHEMA() As String
        If TypeOf Owner Is FormMain AndAlso Directory.Exists(CType(Owner, FormMain).LblSchemaTxt.Text) Then
            Return CType(Owner, FormMain).LblSchemaTxt.Text
        End If
        Return Path.Combine(My.Application.Info.DirectoryPath, "Schema")
    End Function

    Private Sub btnSeleciona_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSeleciona.Click

        If FolderBrowser.ShowDialog(Me) <> DialogResult.OK Then
            txtLista.Text = "OPERAÇÃO CANCELADA PELO USUÁRIO" & vbCrLf
            Exit Sub
        End If

        Dim destino As String = DiretorioSCHEMA()
        Dim conta As Integer = 0
        txtLista.Text = "Diretório de Schemas: " & destino & vbCrLf
        Try
            Directory.CreateDirectory(destino)
            For Each arquivo As String In Directory.GetFiles(FolderBrowser.SelectedPath, "*.xsd")
                File.Copy(arquivo, Path.Combine(destino, Path.GetFileName(arquivo)), True)
                txtLista.AppendText("Copiado: " & Path.GetFileName(arquivo) & vbCrLf)
                conta += 1
            Next
        Catch ex As Exception
            txtLista.AppendText("ERRO: " & ex.Message & vbCrLf)
        End Try
        txtLista.AppendText(conta & " arquivo(s) de SCHEMA atualizado(s)." & vbCrLf)

    End Sub

End Class
