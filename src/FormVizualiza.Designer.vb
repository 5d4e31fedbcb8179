Partial Class FormVizualiza
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub
    Friend WithEvents txtArquivo As System.Windows.Forms.TextBox
    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.txtArquivo = New System.Windows.Forms.TextBox
        Me.SuspendLayout()
        '
        'txtArquivo
        '
        Me.txtArquivo.Dock = System.Windows.Forms.DockStyle.Fill
        Me.txtArquivo.Multiline = True
        Me.txtArquivo.Name = "txtArquivo"
        Me.txtArquivo.ReadOnly = True
        Me.txtArquivo.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.txtArquivo.WordWrap = False
        '
        'FormVizualiza
        '
        Me.ClientSize = New System.Drawing.Size(640, 480)
        Me.Controls.Add(Me.txtArquivo)
        Me.Name = "FormVizualiza"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
