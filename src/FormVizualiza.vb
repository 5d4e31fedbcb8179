''' <summary>
''' Shows the text of one file, read-only.
''' </summary>
Public Class FormVizualiza

    Public Sub New(ByVal arquivo As String)
        InitializeComponent()
        Me.Text = arquivo
        txtArquivo.Text = IO.File.ReadAllText(arquivo)
        txtArquivo.Select(0, 0)
    End Sub

End Class
