''' <summary>
''' About box: header picture, program title and version.
''' </summary>
Public Class FormSobre

    Public Sub New()
        InitializeComponent()
        picCab.Image = My.Resources.CAB
        LblTitulo.Text = My.Application.Info.Title & vbCrLf & "Versão " & My.Application.Info.Version.ToString
    End Sub

End Class
