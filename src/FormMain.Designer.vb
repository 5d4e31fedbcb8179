#Region " Imports "

Imports System.Xml

#End Region

Partial Public Class FormMain
    Inherits System.Windows.Forms.Form

#Region " MainMenu "

    <Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FormMain))
        Me.FolderBrowser = New System.Windows.Forms.FolderBrowserDialog()
        Me.OpenFileDialogCert = New System.Windows.Forms.OpenFileDialog()
        Me.MenuNFE = New System.Windows.Forms.MainMenu(Me.components)
        Me.mnItemTarefas = New System.Windows.Forms.MenuItem()
        Me.mnItemDE = New System.Windows.Forms.MenuItem()
        Me.MenuItemDS = New System.Windows.Forms.MenuItem()
        Me.mnItemSCHEMA = New System.Windows.Forms.MenuItem()
        Me.MenuItemCert = New System.Windows.Forms.MenuItem()
        Me.MenuItem1 = New System.Windows.Forms.MenuItem()
        Me.mnItemAssina = New System.Windows.Forms.MenuItem()
        Me.mnItemValida = New System.Windows.Forms.MenuItem()
        Me.mnItemGL = New System.Windows.Forms.MenuItem()
        Me.MenuItem3 = New System.Windows.Forms.MenuItem()
        Me.mnItemViz = New System.Windows.Forms.MenuItem()
        Me.mnItemRefresh = New System.Windows.Forms.MenuItem()
        Me.mnItemUpdateSCHEMA = New System.Windows.Forms.MenuItem()
        Me.MenuItem2 = New System.Windows.Forms.MenuItem()
        Me.mnItemSair = New System.Windows.Forms.MenuItem()
        Me.mnItemAjudaPai = New System.Windows.Forms.MenuItem()
        Me.mnItemAjuda = New System.Windows.Forms.MenuItem()
        Me.mnItemSobre = New System.Windows.Forms.MenuItem()
        Me.ImgList = New System.Windows.Forms.ImageList(Me.components)
        Me.StatusBarNfe = New System.Windows.Forms.StatusBar()
        Me.StBarPanelMsg = New System.Windows.Forms.StatusBarPanel()
        Me.PanelMeio = New System.Windows.Forms.Panel()
        Me.PanelDireita = New System.Windows.Forms.Panel()
        Me.ListViewDS = New System.Windows.Forms.ListView()
        Me.ClmnNomeS = New System.Windows.Forms.ColumnHeader()
        Me.ClmnTipoS = New System.Windows.Forms.ColumnHeader()
        Me.ClmnTamanhoS = New System.Windows.Forms.ColumnHeader()
        Me.CMenuS = New System.Windows.Forms.ContextMenu()
        Me.CMenuISMarca = New System.Windows.Forms.MenuItem()
        Me.CMenuISDesmarca = New System.Windows.Forms.MenuItem()
        Me.CMenuISRemove = New System.Windows.Forms.MenuItem()
        Me.LblLstArqSaida = New System.Windows.Forms.Label()
        Me.Splitter1 = New System.Windows.Forms.Splitter()
        Me.PanelEsquerda = New System.Windows.Forms.Panel()
        Me.ListViewDE = New System.Windows.Forms.ListView()
        Me.ClmnNome = New System.Windows.Forms.ColumnHeader()
        Me.ClmnTipo = New System.Windows.Forms.ColumnHeader()
        Me.ClmnTamanho = New System.Windows.Forms.ColumnHeader()
        Me.CMenuE = New System.Windows.Forms.ContextMenu()
        Me.CMenuIMarca = New System.Windows.Forms.MenuItem()
        Me.CMenuIDesmarca = New System.Windows.Forms.MenuItem()
        Me.CMenuIRemove = New System.Windows.Forms.MenuItem()
        Me.LblLstArqEntrada = New System.Windows.Forms.Label()
        Me.GroupBoxConfig = New System.Windows.Forms.GroupBox()
        Me.LblSchemaTxt = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.LblCertTxt = New System.Windows.Forms.Label()
        Me.LblDSTxt = New System.Windows.Forms.Label()
        Me.LblDEtxt = New System.Windows.Forms.Label()
        Me.LblCert = New System.Windows.Forms.Label()
        Me.LblDirSaida = New System.Windows.Forms.Label()
        Me.LblDirEntrada = New System.Windows.Forms.Label()
        Me.ToolStrip1 = New System.Windows.Forms.ToolStrip()
        Me.TSBBtnDE = New System.Windows.Forms.ToolStripButton()
        Me.TSBBtnDS = New System.Windows.Forms.ToolStripButton()
        Me.TSBBtnSCHEMA = New System.Windows.Forms.ToolStripButton()
        Me.TSBBtnCert = New System.Windows.Forms.ToolStripButton()
        Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator()
        Me.TSBBtnAssina = New System.Windows.Forms.ToolStripButton()
        Me.TSBBtnValida = New System.Windows.Forms.ToolStripButton()
        Me.TSBBtnGeraLote = New System.Windows.Forms.ToolStripButton()
        Me.ToolStripSeparator2 = New System.Windows.Forms.ToolStripSeparator()
        Me.TSBBtnViz = New System.Windows.Forms.ToolStripButton()
        Me.TSBBtnRefresh = New System.Windows.Forms.ToolStripButton()
        Me.TSBBtnUpdateSCHEMA = New System.Windows.Forms.ToolStripButton()
        Me.SplitterBaixo = New System.Windows.Forms.Splitter()
        Me.txtLog = New System.Windows.Forms.TextBox()
        CType(Me.StBarPanelMsg, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.PanelMeio.SuspendLayout()
        Me.PanelDireita.SuspendLayout()
        Me.PanelEsquerda.SuspendLayout()
        Me.GroupBoxConfig.SuspendLayout()
        Me.ToolStrip1.SuspendLayout()
        Me.SuspendLayout()
        '
        'FolderBrowser
        '
        Me.FolderBrowser.Description = "Selecione o diretório contendo as NFes/CTes a serem assinadas"
        '
        'OpenFileDialogCert
        '
        Me.OpenFileDialogCert.DefaultExt = "*.pfx"
        Me.OpenFileDialogCert.Filter = "Certificados (*.cer;*.crt;*.p12;*.pfx)|*.cer;*.crt;*.p12;*.pfx"
        Me.OpenFileDialogCert.Title = "Selecione o certificado que deseja usar para assinar os arquivos XML"
        '
        'MenuNFE
        '
        Me.MenuNFE.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.mnItemTarefas, Me.mnItemAjudaPai})
        '
        'mnItemTarefas
        '
        Me.mnItemTarefas.Index = 0
        Me.mnItemTarefas.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.mnItemDE, Me.MenuItemDS, Me.mnItemSCHEMA, Me.MenuItemCert, Me.MenuItem1, Me.mnItemAssina, Me.mnItemValida, Me.mnItemGL, Me.MenuItem3, Me.mnItemViz, Me.mnItemRefresh, Me.mnItemUpdateSCHEMA, Me.MenuItem2, Me.mnItemSair})
        Me.mnItemTarefas.Text = "Tarefas"
        '
        'mnItemDE
        '
        Me.mnItemDE.Index = 0
        Me.mnItemDE.Shortcut = System.Windows.Forms.Shortcut.CtrlE
        Me.mnItemDE.Text = "Configura Diretório de &Entrada"
        '
        'MenuItemDS
        '
        Me.MenuItemDS.Index = 1
        Me.MenuItemDS.Shortcut = System.Windows.Forms.Shortcut.CtrlS
        Me.MenuItemDS.Text = "Configura Diretório de &Saída"
        '
        'mnItemSCHEMA
        '
        Me.mnItemSCHEMA.Index = 2
        Me.mnItemSCHEMA.Shortcut = System.Windows.Forms.Shortcut.CtrlH
        Me.mnItemSCHEMA.Text = "Configura Diretório de Sc&hemas"
        '
        'MenuItemCert
        '
        Me.MenuItemCert.Index = 3
        Me.MenuItemCert.Shortcut = System.Windows.Forms.Shortcut.CtrlR
        Me.MenuItemCert.Text = "Seleciona Ce&rtificado"
        '
        'MenuItem1
        '
        Me.MenuItem1.Index = 4
        Me.MenuItem1.Text = "-"
        '
        'mnItemAssina
        '
        Me.mnItemAssina.Index = 5
        Me.mnItemAssina.Shortcut = System.Windows.Forms.Shortcut.CtrlA
        Me.mnItemAssina.Text = "&Efetua Assinatura XML"
        '
        'mnItemValida
        '
        Me.mnItemValida.Index = 6
        Me.mnItemValida.Shortcut = System.Windows.Forms.Shortcut.CtrlV
        Me.mnItemValida.Text = "&Valida SCHEMA e Assinatura Xml"
        '
        'mnItemGL
        '
        Me.mnItemGL.Index = 7
        Me.mnItemGL.Shortcut = System.Windows.Forms.Shortcut.CtrlL
        Me.mnItemGL.Text = "Gera &Lote"
        '
        'MenuItem3
        '
        Me.MenuItem3.Index = 8
        Me.MenuItem3.Text = "-"
        '
        'mnItemViz
        '
        Me.mnItemViz.Index = 9
        Me.mnItemViz.Text = "Visualizar NFe / CTe / Lote"
        '
        'mnItemRefresh
        '
        Me.mnItemRefresh.Index = 10
        Me.mnItemRefresh.Shortcut = System.Windows.Forms.Shortcut.F5
        Me.mnItemRefresh.Text = "Atualiza áreas de Entrada e Saída"
        '
        'mnItemUpdateSCHEMA
        '
        Me.mnItemUpdateSCHEMA.Index = 11
        Me.mnItemUpdateSCHEMA.Text = "Atualização do SCHEMA XML"
        '
        'MenuItem2
        '
        Me.MenuItem2.Index = 12
        Me.MenuItem2.Text = "-"
        '
        'mnItemSair
        '
        Me.mnItemSair.Index = 13
        Me.mnItemSair.Shortcut = System.Windows.Forms.Shortcut.AltF4
        Me.mnItemSair.Text = "Sair"
        '
        'mnItemAjudaPai
        '
        Me.mnItemAjudaPai.Index = 1
        Me.mnItemAjudaPai.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.mnItemAjuda, Me.mnItemSobre})
        Me.mnItemAjudaPai.Text = "Ajuda"
        '
        'mnItemAjuda
        '
        Me.mnItemAjuda.Index = 0
        Me.mnItemAjuda.Shortcut = System.Windows.Forms.Shortcut.F1
        Me.mnItemAjuda.Text = "Ajuda"
        '
        'mnItemSobre
        '
        Me.mnItemSobre.Index = 1
        Me.mnItemSobre.Text = "Sobre..."
        '
        'ImgList
        '
        Me.ImgList.ImageStream = CType(resources.GetObject("ImgList.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.ImgList.TransparentColor = System.Drawing.Color.Transparent
        Me.ImgList.Images.SetKeyName(0, "")
        Me.ImgList.Images.SetKeyName(1, "")
        Me.ImgList.Images.SetKeyName(2, "")
        Me.ImgList.Images.SetKeyName(3, "")
        Me.ImgList.Images.SetKeyName(4, "")
        Me.ImgList.Images.SetKeyName(5, "")
        Me.ImgList.Images.SetKeyName(6, "")
        Me.ImgList.Images.SetKeyName(7, "")
        Me.ImgList.Images.SetKeyName(8, "")
        Me.ImgList.Images.SetKeyName(9, "")
        Me.ImgList.Images.SetKeyName(10, "")
        Me.ImgList.Images.SetKeyName(11, "")
        Me.ImgList.Images.SetKeyName(12, "")
        Me.ImgList.Images.SetKeyName(13, "XSDFileLarge.ico")
        Me.ImgList.Images.SetKeyName(14, "XSDFileSmall.ico")
        '
        'StatusBarNfe
        '
        Me.StatusBarNfe.Location = New System.Drawing.Point(0, 394)
        Me.StatusBarNfe.Name = "StatusBarNfe"
        Me.StatusBarNfe.Panels.AddRange(New System.Windows.Forms.StatusBarPanel() {Me.StBarPanelMsg})
        Me.StatusBarNfe.ShowPanels = True
        Me.StatusBarNfe.Size = New System.Drawing.Size(709, 22)
        Me.StatusBarNfe.TabIndex = 8
        '
        'StBarPanelMsg
        '
        Me.StBarPanelMsg.AutoSize = System.Windows.Forms.StatusBarPanelAutoSize.Spring
        Me.StBarPanelMsg.Icon = CType(resources.GetObject("StBarPanelMsg.Icon"), System.Drawing.Icon)
        Me.StBarPanelMsg.Name = "StBarPanelMsg"
        Me.StBarPanelMsg.Text = "PELNOTRO | NFe"
        Me.StBarPanelMsg.Width = 692
        '
        'PanelMeio
        '
        Me.PanelMeio.Controls.Add(Me.PanelDireita)
        Me.PanelMeio.Controls.Add(Me.Splitter1)
        Me.PanelMeio.Controls.Add(Me.PanelEsquerda)
        Me.PanelMeio.Controls.Add(Me.GroupBoxConfig)
        Me.PanelMeio.Controls.Add(Me.ToolStrip1)
        Me.PanelMeio.Controls.Add(Me.SplitterBaixo)
        Me.PanelMeio.Controls.Add(Me.txtLog)
        Me.PanelMeio.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PanelMeio.Location = New System.Drawing.Point(0, 0)
        Me.PanelMeio.Name = "PanelMeio"
        Me.PanelMeio.Size = New System.Drawing.Size(709, 394)
        Me.PanelMeio.TabIndex = 12
        '
        'PanelDireita
        '
        Me.PanelDireita.BackColor = System.Drawing.SystemColors.Info
        Me.PanelDireita.Controls.Add(Me.ListViewDS)
        Me.PanelDireita.Controls.Add(Me.LblLstArqSaida)
        Me.PanelDireita.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PanelDireita.Location = New System.Drawing.Point(355, 104)
        Me.PanelDireita.Name = "PanelDireita"
        Me.PanelDireita.Size = New System.Drawing.Size(354, 245)
        Me.PanelDireita.TabIndex = 24
        '
        'ListViewDS
        '
        Me.ListViewDS.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ListViewDS.CheckBoxes = True
        Me.ListViewDS.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.ClmnNomeS, Me.ClmnTipoS, Me.ClmnTamanhoS})
        Me.ListViewDS.ContextMenu = Me.CMenuS
        Me.ListViewDS.FullRowSelect = True
        Me.ListViewDS.Location = New System.Drawing.Point(8, 28)
        Me.ListViewDS.Name = "ListViewDS"
        Me.ListViewDS.Size = New System.Drawing.Size(338, 211)
        Me.ListViewDS.SmallImageList = Me.ImgList
        Me.ListViewDS.TabIndex = 2
        Me.ListViewDS.UseCompatibleStateImageBehavior = False
        Me.ListViewDS.View = System.Windows.Forms.View.Details
        '
        'ClmnNomeS
        '
        Me.ClmnNomeS.Text = "Nome do Arquivo"
        Me.ClmnNomeS.Width = 160
        '
        'ClmnTipoS
        '
        Me.ClmnTipoS.Text = "Tipo"
        Me.ClmnTipoS.Width = 120
        '
        'ClmnTamanhoS
        '
        Me.ClmnTamanhoS.Text = "Tamanho"
        Me.ClmnTamanhoS.Width = 100
        '
        'CMenuS
        '
        Me.CMenuS.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.CMenuISMarca, Me.CMenuISDesmarca, Me.CMenuISRemove})
        '
        'CMenuISMarca
        '
        Me.CMenuISMarca.Index = 0
        Me.CMenuISMarca.Text = "Selecionar Todos"
        '
        'CMenuISDesmarca
        '
        Me.CMenuISDesmarca.Index = 1
        Me.CMenuISDesmarca.Text = "Desmarcar Todos"
        '
        'CMenuISRemove
        '
        Me.CMenuISRemove.Index = 2
        Me.CMenuISRemove.Text = "Remover Selecionados"
        '
        'LblLstArqSaida
        '
        Me.LblLstArqSaida.AutoSize = True
        Me.LblLstArqSaida.Location = New System.Drawing.Point(8, 8)
        Me.LblLstArqSaida.Name = "LblLstArqSaida"
        Me.LblLstArqSaida.Size = New System.Drawing.Size(237, 13)
        Me.LblLstArqSaida.TabIndex = 1
        Me.LblLstArqSaida.Text = "Arquivos .Xml encontrados no Diretório de Saída"
        '
        'Splitter1
        '
        Me.Splitter1.Location = New System.Drawing.Point(352, 104)
        Me.Splitter1.Name = "Splitter1"
        Me.Splitter1.Size = New System.Drawing.Size(3, 245)
        Me.Splitter1.TabIndex = 23
        Me.Splitter1.TabStop = False
        '
        'PanelEsquerda
        '
        Me.PanelEsquerda.BackColor = System.Drawing.SystemColors.Info
        Me.PanelEsquerda.Controls.Add(Me.ListViewDE)
        Me.PanelEsquerda.Controls.Add(Me.LblLstArqEntrada)
        Me.PanelEsquerda.Dock = System.Windows.Forms.DockStyle.Left
        Me.PanelEsquerda.Location = New System.Drawing.Point(0, 104)
        Me.PanelEsquerda.Name = "PanelEsquerda"
        Me.PanelEsquerda.Size = New System.Drawing.Size(352, 245)
        Me.PanelEsquerda.TabIndex = 22
        '
        'ListViewDE
        '
        Me.ListViewDE.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ListViewDE.CheckBoxes = True
        Me.ListViewDE.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.ClmnNome, Me.ClmnTipo, Me.ClmnTamanho})
        Me.ListViewDE.ContextMenu = Me.CMenuE
        Me.ListViewDE.FullRowSelect = True
        Me.ListViewDE.Location = New System.Drawing.Point(8, 28)
        Me.ListViewDE.Name = "ListViewDE"
        Me.ListViewDE.Size = New System.Drawing.Size(336, 211)
        Me.ListViewDE.SmallImageList = Me.ImgList
        Me.ListViewDE.Sorting = System.Windows.Forms.SortOrder.Ascending
        Me.ListViewDE.TabIndex = 1
        Me.ListViewDE.UseCompatibleStateImageBehavior = False
        Me.ListViewDE.View = System.Windows.Forms.View.Details
        '
        'ClmnNome
        '
        Me.ClmnNome.Text = "Nome do Arquivo"
        Me.ClmnNome.Width = 160
        '
        'ClmnTipo
        '
        Me.ClmnTipo.Text = "Tipo"
        Me.ClmnTipo.Width = 112
        '
        'ClmnTamanho
        '
        Me.ClmnTamanho.Text = "Tamanho"
        Me.ClmnTamanho.Width = 100
        '
        'CMenuE
        '
        Me.CMenuE.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.CMenuIMarca, Me.CMenuIDesmarca, Me.CMenuIRemove})
        '
        'CMenuIMarca
        '
        Me.CMenuIMarca.Index = 0
        Me.CMenuIMarca.Text = "Selecionar Todos"
        '
        'CMenuIDesmarca
        '
        Me.CMenuIDesmarca.Index = 1
        Me.CMenuIDesmarca.Text = "Desmarcar Todos"
        '
        'CMenuIRemove
        '
        Me.CMenuIRemove.Index = 2
        Me.CMenuIRemove.Text = "Remover Selecionados"
        '
        'LblLstArqEntrada
        '
        Me.LblLstArqEntrada.AutoSize = True
        Me.LblLstArqEntrada.Location = New System.Drawing.Point(8, 8)
        Me.LblLstArqEntrada.Name = "LblLstArqEntrada"
        Me.LblLstArqEntrada.Size = New System.Drawing.Size(245, 13)
        Me.LblLstArqEntrada.TabIndex = 0
        Me.LblLstArqEntrada.Text = "Arquivos .Xml encontrados no Diretório de Entrada"
        '
        'GroupBoxConfig
        '
        Me.GroupBoxConfig.BackColor = System.Drawing.SystemColors.ActiveBorder
        Me.GroupBoxConfig.Controls.Add(Me.LblSchemaTxt)
        Me.GroupBoxConfig.Controls.Add(Me.Label2)
        Me.GroupBoxConfig.Controls.Add(Me.LblCertTxt)
        Me.GroupBoxConfig.Controls.Add(Me.LblDSTxt)
        Me.GroupBoxConfig.Controls.Add(Me.LblDEtxt)
        Me.GroupBoxConfig.Controls.Add(Me.LblCert)
        Me.GroupBoxConfig.Controls.Add(Me.LblDirSaida)
        Me.GroupBoxConfig.Controls.Add(Me.LblDirEntrada)
        Me.GroupBoxConfig.Dock = System.Windows.Forms.DockStyle.Top
        Me.GroupBoxConfig.Location = New System.Drawing.Point(0, 25)
        Me.GroupBoxConfig.Name = "GroupBoxConfig"
        Me.GroupBoxConfig.Size = New System.Drawing.Size(709, 79)
        Me.GroupBoxConfig.TabIndex = 21
        Me.GroupBoxConfig.TabStop = False
        '
        'LblSchemaTxt
        '
        Me.LblSchemaTxt.AutoSize = True
        Me.LblSchemaTxt.Location = New System.Drawing.Point(119, 43)
        Me.LblSchemaTxt.Name = "LblSchemaTxt"
        Me.LblSchemaTxt.Size = New System.Drawing.Size(87, 13)
        Me.LblSchemaTxt.TabIndex = 7
        Me.LblSchemaTxt.Text = "Não Configurado"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(8, 43)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(111, 13)
        Me.Label2.TabIndex = 6
        Me.Label2.Text = "Diretório de Schemas:"
        '
        'LblCertTxt
        '
        Me.LblCertTxt.AutoSize = True
        Me.LblCertTxt.Location = New System.Drawing.Point(119, 60)
        Me.LblCertTxt.Name = "LblCertTxt"
        Me.LblCertTxt.Size = New System.Drawing.Size(87, 13)
        Me.LblCertTxt.TabIndex = 5
        Me.LblCertTxt.Text = "Não Configurado"
        '
        'LblDSTxt
        '
        Me.LblDSTxt.AutoSize = True
        Me.LblDSTxt.Location = New System.Drawing.Point(119, 26)
        Me.LblDSTxt.Name = "LblDSTxt"
        Me.LblDSTxt.Size = New System.Drawing.Size(87, 13)
        Me.LblDSTxt.TabIndex = 4
        Me.LblDSTxt.Text = "Não Configurado"
        '
        'LblDEtxt
        '
        Me.LblDEtxt.AutoSize = True
        Me.LblDEtxt.Location = New System.Drawing.Point(119, 9)
        Me.LblDEtxt.Name = "LblDEtxt"
        Me.LblDEtxt.Size = New System.Drawing.Size(87, 13)
        Me.LblDEtxt.TabIndex = 3
        Me.LblDEtxt.Text = "Não Configurado"
        '
        'LblCert
        '
        Me.LblCert.Location = New System.Drawing.Point(8, 60)
        Me.LblCert.Name = "LblCert"
        Me.LblCert.Size = New System.Drawing.Size(100, 13)
        Me.LblCert.TabIndex = 2
        Me.LblCert.Text = "Certificado:"
        '
        'LblDirSaida
        '
        Me.LblDirSaida.Location = New System.Drawing.Point(8, 26)
        Me.LblDirSaida.Name = "LblDirSaida"
        Me.LblDirSaida.Size = New System.Drawing.Size(100, 16)
        Me.LblDirSaida.TabIndex = 1
        Me.LblDirSaida.Text = "Diretório de Saída:"
        '
        'LblDirEntrada
        '
        Me.LblDirEntrada.Location = New System.Drawing.Point(8, 9)
        Me.LblDirEntrada.Name = "LblDirEntrada"
        Me.LblDirEntrada.Size = New System.Drawing.Size(120, 16)
        Me.LblDirEntrada.TabIndex = 0
        Me.LblDirEntrada.Text = "Diretório de Entrada:"
        '
        'ToolStrip1
        '
        Me.ToolStrip1.AutoSize = False
        Me.ToolStrip1.CanOverflow = False
        Me.ToolStrip1.ImageScalingSize = New System.Drawing.Size(20, 20)
        Me.ToolStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.TSBBtnDE, Me.TSBBtnDS, Me.TSBBtnSCHEMA, Me.TSBBtnCert, Me.ToolStripSeparator1, Me.TSBBtnAssina, Me.TSBBtnValida, Me.TSBBtnGeraLote, Me.ToolStripSeparator2, Me.TSBBtnViz, Me.TSBBtnRefresh, Me.TSBBtnUpdateSCHEMA})
        Me.ToolStrip1.LayoutStyle = System.Windows.Forms.ToolStripLayoutStyle.HorizontalStackWithOverflow
        Me.ToolStrip1.Location = New System.Drawing.Point(0, 0)
        Me.ToolStrip1.Name = "ToolStrip1"
        Me.ToolStrip1.Padding = New System.Windows.Forms.Padding(0)
        Me.ToolStrip1.Size = New System.Drawing.Size(709, 25)
        Me.ToolStrip1.TabIndex = 20
        Me.ToolStrip1.Text = "ToolStrip1"
        '
        'TSBBtnDE
        '
        Me.TSBBtnDE.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.TSBBtnDE.Image = CType(resources.GetObject("TSBBtnDE.Image"), System.Drawing.Image)
        Me.TSBBtnDE.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.TSBBtnDE.Name = "TSBBtnDE"
        Me.TSBBtnDE.Size = New System.Drawing.Size(24, 22)
        Me.TSBBtnDE.ToolTipText = "Configura Diretório de Entrada"
        '
        'TSBBtnDS
        '
        Me.TSBBtnDS.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.TSBBtnDS.Image = CType(resources.GetObject("TSBBtnDS.Image"), System.Drawing.Image)
        Me.TSBBtnDS.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.TSBBtnDS.Name = "TSBBtnDS"
        Me.TSBBtnDS.Size = New System.Drawing.Size(24, 22)
        Me.TSBBtnDS.Text = "Configura Diretório de Saída"
        '
        'TSBBtnSCHEMA
        '
        Me.TSBBtnSCHEMA.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.TSBBtnSCHEMA.Image = CType(resources.GetObject("TSBBtnSCHEMA.Image"), System.Drawing.Image)
        Me.TSBBtnSCHEMA.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.TSBBtnSCHEMA.Name = "TSBBtnSCHEMA"
        Me.TSBBtnSCHEMA.Size = New System.Drawing.Size(24, 22)
        Me.TSBBtnSCHEMA.Text = "Diretório de SCHEMAS"
        '
        'TSBBtnCert
        '
        Me.TSBBtnCert.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.TSBBtnCert.Image = CType(resources.GetObject("TSBBtnCert.Image"), System.Drawing.Image)
        Me.TSBBtnCert.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.TSBBtnCert.Name = "TSBBtnCert"
        Me.TSBBtnCert.Size = New System.Drawing.Size(24, 22)
        Me.TSBBtnCert.Text = "Seleciona Certificado"
        '
        'ToolStripSeparator1
        '
        Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
        Me.ToolStripSeparator1.Size = New System.Drawing.Size(6, 25)
        '
        'TSBBtnAssina
        '
        Me.TSBBtnAssina.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.TSBBtnAssina.Image = CType(resources.GetObject("TSBBtnAssina.Image"), System.Drawing.Image)
        Me.TSBBtnAssina.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.TSBBtnAssina.Name = "TSBBtnAssina"
        Me.TSBBtnAssina.Size = New System.Drawing.Size(24, 22)
        Me.TSBBtnAssina.Text = "Assinatura XML"
        '
        'TSBBtnValida
        '
        Me.TSBBtnValida.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.TSBBtnValida.Image = CType(resources.GetObject("TSBBtnValida.Image"), System.Drawing.Image)
        Me.TSBBtnValida.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.TSBBtnValida.Name = "TSBBtnValida"
        Me.TSBBtnValida.Size = New System.Drawing.Size(24, 22)
        Me.TSBBtnValida.Text = "Valida SCHEMA e Assinatura Xml"
        '
        'TSBBtnGeraLote
        '
        Me.TSBBtnGeraLote.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.TSBBtnGeraLote.Image = CType(resources.GetObject("TSBBtnGeraLote.Image"), System.Drawing.Image)
        Me.TSBBtnGeraLote.ImageTransparentColor = System.Drawing.Color.White
        Me.TSBBtnGeraLote.Name = "TSBBtnGeraLote"
        Me.TSBBtnGeraLote.Overflow = System.Windows.Forms.ToolStripItemOverflow.Never
        Me.TSBBtnGeraLote.RightToLeftAutoMirrorImage = True
        Me.TSBBtnGeraLote.Size = New System.Drawing.Size(24, 22)
        Me.TSBBtnGeraLote.Text = "Gera Lote"
        '
        'ToolStripSeparator2
        '
        Me.ToolStripSeparator2.Name = "ToolStripSeparator2"
        Me.ToolStripSeparator2.Size = New System.Drawing.Size(6, 25)
        '
        'TSBBtnViz
        '
        Me.TSBBtnViz.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.TSBBtnViz.Image = CType(resources.GetObject("TSBBtnViz.Image"), System.Drawing.Image)
        Me.TSBBtnViz.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.TSBBtnViz.Name = "TSBBtnViz"
        Me.TSBBtnViz.Size = New System.Drawing.Size(24, 22)
        Me.TSBBtnViz.Text = "Visualizar Arquivo"
        '
        'TSBBtnRefresh
        '
        Me.TSBBtnRefresh.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.TSBBtnRefresh.Image = CType(resources.GetObject("TSBBtnRefresh.Image"), System.Drawing.Image)
        Me.TSBBtnRefresh.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.TSBBtnRefresh.Name = "TSBBtnRefresh"
        Me.TSBBtnRefresh.Size = New System.Drawing.Size(24, 22)
        Me.TSBBtnRefresh.Text = "Atualiza áreas de Entrada e Saída"
        '
        'TSBBtnUpdateSCHEMA
        '
        Me.TSBBtnUpdateSCHEMA.Image = CType(resources.GetObject("TSBBtnUpdateSCHEMA.Image"), System.Drawing.Image)
        Me.TSBBtnUpdateSCHEMA.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.TSBBtnUpdateSCHEMA.Name = "TSBBtnUpdateSCHEMA"
        Me.TSBBtnUpdateSCHEMA.Size = New System.Drawing.Size(167, 22)
        Me.TSBBtnUpdateSCHEMA.Text = "Atualização do SCHEMA XML"
        '
        'SplitterBaixo
        '
        Me.SplitterBaixo.BackColor = System.Drawing.SystemColors.Control
        Me.SplitterBaixo.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.SplitterBaixo.Location = New System.Drawing.Point(0, 349)
        Me.SplitterBaixo.Name = "SplitterBaixo"
        Me.SplitterBaixo.Size = New System.Drawing.Size(709, 5)
        Me.SplitterBaixo.TabIndex = 11
        Me.SplitterBaixo.TabStop = False
        '
        'txtLog
        '
        Me.txtLog.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.txtLog.Location = New System.Drawing.Point(0, 354)
        Me.txtLog.Multiline = True
        Me.txtLog.Name = "txtLog"
        Me.txtLog.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.txtLog.Size = New System.Drawing.Size(709, 40)
        Me.txtLog.TabIndex = 10
        Me.txtLog.Text = "LOG DE OPERAÇÃO"
        '
        'FormMain
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(709, 416)
        Me.Controls.Add(Me.PanelMeio)
        Me.Controls.Add(Me.StatusBarNfe)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Menu = Me.MenuNFE
        Me.MinimumSize = New System.Drawing.Size(650, 450)
        Me.Name = "FormMain"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "PELNOTRO | NFe | Versão 3.0"
        CType(Me.StBarPanelMsg, System.ComponentModel.ISupportInitialize).EndInit()
        Me.PanelMeio.ResumeLayout(False)
        Me.PanelMeio.PerformLayout()
        Me.PanelDireita.ResumeLayout(False)
        Me.PanelDireita.PerformLayout()
        Me.PanelEsquerda.ResumeLayout(False)
        Me.PanelEsquerda.PerformLayout()
        Me.GroupBoxConfig.ResumeLayout(False)
        Me.GroupBoxConfig.PerformLayout()
        Me.ToolStrip1.ResumeLayout(False)
        Me.ToolStrip1.PerformLayout()
        Me.ResumeLayout(False)

    End Sub

#End Region

End Class
