Partial Class FormTipoLote
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub
    Friend WithEvents LblTipo As System.Windows.Forms.Label
    Friend WithEvents rbNFE As System.Windows.Forms.RadioButton
    Friend WithEvents rbCTE As System.Windows.Forms.RadioButton
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents btnCancelar As System.Windows.Forms.Button
    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.LblTipo = New System.Windows.Forms.Label
        Me.rbNFE = New System.Windows.Forms.RadioButton
        Me.rbCTE = New System.Windows.Forms.RadioButton
        Me.btnOK = New System.Windows.Forms.Button
        Me.btnCancelar = New System.Windows.Forms.Button
        Me.SuspendLayout()
        '
        'LblTipo
        '
        Me.LblTipo.AutoSize = True
        Me.LblTipo.Location = New System.Drawing.Point(12, 12)
        Me.LblTipo.Name = "LblTipo"
        Me.LblTipo.Text = "Selecione o tipo de documento do lote"
        '
        'rbNFE
        '
        Me.rbNFE.Checked = True
        Me.rbNFE.Location = New System.Drawing.Point(24, 36)
        Me.rbNFE.Name = "rbNFE"
        Me.rbNFE.Size = New System.Drawing.Size(100, 20)
        Me.rbNFE.TabIndex = 0
        Me.rbNFE.TabStop = True
        Me.rbNFE.Text = "NF-e"
        '
        'rbCTE
        '
        Me.rbCTE.Location = New System.Drawing.Point(24, 60)
        Me.rbCTE.Name = "rbCTE"
        Me.rbCTE.Size = New System.Drawing.Size(100, 20)
        Me.rbCTE.TabIndex = 1
        Me.rbCTE.Text = "CT-e"
        '
        'btnOK
        '
        Me.btnOK.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.btnOK.Location = New System.Drawing.Point(40, 92)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(75, 23)
        Me.btnOK.TabIndex = 2
        Me.btnOK.Text = "OK"
        '
        'btnCancelar
        '
        Me.btnCancelar.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancelar.Location = New System.Drawing.Point(128, 92)
        Me.btnCancelar.Name = "btnCancelar"
        Me.btnCancelar.Size = New System.Drawing.Size(75, 23)
        Me.btnCancelar.TabIndex = 3
        Me.btnCancelar.Text = "Cancelar"
        '
        'FormTipoLote
        '
        Me.AcceptButton = Me.btnOK
        Me.CancelButton = Me.btnCancelar
        Me.ClientSize = New System.Drawing.Size(244, 128)
        Me.Controls.Add(Me.LblTipo)
        Me.Controls.Add(Me.rbNFE)
        Me.Controls.Add(Me.rbCTE)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.btnCancelar)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "FormTipoLote"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Gera Lote"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
