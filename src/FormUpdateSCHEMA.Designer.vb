Partial Class FormUpdateSCHEMA
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub
    Friend WithEvents LblInfo As System.Windows.Forms.Label
    Friend WithEvents btnSeleciona As System.Windows.Forms.Button
    Friend WithEvents txtLista As System.Windows.Forms.TextBox
    Friend WithEvents btnFechar As System.Windows.Forms.Button
    Friend WithEvents FolderBrowser As System.Windows.Forms.FolderBrowserDialog
    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.LblInfo = New System.Windows.Forms.Label
        Me.btnSeleciona = New System.Windows.Forms.Button
        Me.txtLista = New System.Windows.Forms.TextBox
        Me.btnFechar = New System.Windows.Forms.Button
        Me.FolderBrowser = New System.Windows.Forms.FolderBrowserDialog
        Me.SuspendLayout()
        '
        'LblInfo
        '
        Me.LblInfo.Location = New System.Drawing.Point(12, 12)
        Me.LblInfo.Name = "LblInfo"
        Me.LblInfo.Size = New System.Drawing.Size(300, 30)
        Me.LblInfo.Text = "Selecione o diretório com os novos arquivos de SCHEMA (.xsd)"
        '
        'btnSeleciona
        '
        Me.btnSeleciona.Location = New System.Drawing.Point(320, 12)
        Me.btnSeleciona.Name = "btnSeleciona"
        Me.btnSeleciona.Size = New System.Drawing.Size(120, 23)
        Me.btnSeleciona.TabIndex = 0
        Me.btnSeleciona.Text = "Selecionar..."
        '
        'txtLista
        '
        Me.txtLista.Location = New System.Drawing.Point(12, 48)
        Me.txtLista.Multiline = True
        Me.txtLista.Name = "txtLista"
        Me.txtLista.ReadOnly = True
        Me.txtLista.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.txtLista.Size = New System.Drawing.Size(428, 200)
        Me.txtLista.TabIndex = 1
        '
        'btnFechar
        '
        Me.btnFechar.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnFechar.Location = New System.Drawing.Point(365, 256)
        Me.btnFechar.Name = "btnFechar"
        Me.btnFechar.Size = New System.Drawing.Size(75, 23)
        Me.btnFechar.TabIndex = 2
        Me.btnFechar.Text = "Fechar"
        '
        'FolderBrowser
        '
        Me.FolderBrowser.Description = "Selecione o diretório contendo os novos arquivos de SCHEMA"
        '
        'FormUpdateSCHEMA
        '
        Me.CancelButton = Me.btnFechar
        Me.ClientSize = New System.Drawing.Size(452, 290)
        Me.Controls.Add(Me.LblInfo)
        Me.Controls.Add(Me.btnSeleciona)
        Me.Controls.Add(Me.txtLista)
        Me.Controls.Add(Me.btnFechar)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "FormUpdateSCHEMA"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Atualização do SCHEMA XML"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
