''' <summary>
''' Asks the type of batch to generate: NF-e or CT-e.
''' </summary>
Public Class FormTipoLote

    Public Sub New()
        InitializeComponent()
    End Sub

End Class
