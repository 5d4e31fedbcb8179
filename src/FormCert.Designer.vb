Partial Class FormCert
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub
    Friend WithEvents LblCert As System.Windows.Forms.Label
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents btnCancelar As System.Windows.Forms.Button
    Friend WithEvents btnShowCert As System.Windows.Forms.Button
    Friend WithEvents lvCert As System.Windows.Forms.ListView
    Friend WithEvents CHpara As System.Windows.Forms.ColumnHeader
    Friend WithEvents CHpor As System.Windows.Forms.ColumnHeader
    Friend WithEvents CHDataExp As System.Windows.Forms.ColumnHeader
    Friend WithEvents CHNroSerial As System.Windows.Forms.ColumnHeader
    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FormCert))
        Me.LblCert = New System.Windows.Forms.Label
        Me.btnOK = New System.Windows.Forms.Button
        Me.btnCancelar = New System.Windows.Forms.Button
        Me.btnShowCert = New System.Windows.Forms.Button
        Me.lvCert = New System.Windows.Forms.ListView
        Me.CHpara = New System.Windows.Forms.ColumnHeader
        Me.CHpor = New System.Windows.Forms.ColumnHeader
        Me.CHDataExp = New System.Windows.Forms.ColumnHeader
        Me.CHNroSerial = New System.Windows.Forms.ColumnHeader
        Me.SuspendLayout()
        '
        'LblCert
        '
        Me.LblCert.AutoSize = True
        Me.LblCert.Location = New System.Drawing.Point(8, 13)
        Me.LblCert.Name = "LblCert"
        Me.LblCert.Size = New System.Drawing.Size(326, 13)
        Me.LblCert.TabIndex = 0
        Me.LblCert.Text = "Selecione o certificado a ser utilizado na assinatura das NFes/CTes"
        '
        'btnOK
        '
        Me.btnOK.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.btnOK.Location = New System.Drawing.Point(143, 312)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(75, 23)
        Me.btnOK.TabIndex = 1
        Me.btnOK.Text = "OK"
        '
        'btnCancelar
        '
        Me.btnCancelar.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancelar.Location = New System.Drawing.Point(231, 312)
        Me.btnCancelar.Name = "btnCancelar"
        Me.btnCancelar.Size = New System.Drawing.Size(75, 23)
        Me.btnCancelar.TabIndex = 2
        Me.btnCancelar.Text = "Cancelar"
        '
        'btnShowCert
        '
        Me.btnShowCert.Location = New System.Drawing.Point(319, 312)
        Me.btnShowCert.Name = "btnShowCert"
        Me.btnShowCert.Size = New System.Drawing.Size(152, 23)
        Me.btnShowCert.TabIndex = 3
        Me.btnShowCert.Text = "Mostrar o Certificado"
        '
        'lvCert
        '
        Me.lvCert.AllowColumnReorder = True
        Me.lvCert.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.CHpara, Me.CHpor, Me.CHDataExp, Me.CHNroSerial})
        Me.lvCert.FullRowSelect = True
        Me.lvCert.Location = New System.Drawing.Point(11, 32)
        Me.lvCert.MultiSelect = False
        Me.lvCert.Name = "lvCert"
        Me.lvCert.Size = New System.Drawing.Size(459, 272)
        Me.lvCert.TabIndex = 4
        Me.lvCert.UseCompatibleStateImageBehavior = False
        Me.lvCert.View = System.Windows.Forms.View.Details
        '
        'CHpara
        '
        Me.CHpara.Text = "Emitido para"
        Me.CHpara.Width = 135
        '
        'CHpor
        '
        Me.CHpor.Text = "Emitido por"
        Me.CHpor.Width = 120
        '
        'CHDataExp
        '
        Me.CHDataExp.Text = "Data de Expiração"
        Me.CHDataExp.Width = 100
        '
        'CHNroSerial
        '
        Me.CHNroSerial.Text = "Nro Serial"
        '
        'FormCert
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(482, 344)
        Me.Controls.Add(Me.lvCert)
        Me.Controls.Add(Me.btnShowCert)
        Me.Controls.Add(Me.btnCancelar)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.LblCert)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "FormCert"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Selecione o Certificado"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
