Imports System.Security
Imports System.Xml.Schema

Partial Public Class FormMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' The field starts as Nothing and stays so until code assigns it, so any code that reads it
    ''' must handle the unset case. X509Certificate2 can carry the certificate's private key along
    ''' with its public data.
    ''' </summary>
    Private Certificado As System.Security.Cryptography.X509Certificates.X509Certificate2
    ''' <summary>
    ''' Handles clauses bind to whatever object a WithEvents field holds. Assigning a new control to
    ''' one of these fields moves its handlers to that control, and assigning Nothing detaches them.
    ''' </summary>
    Friend WithEvents mnItemSCHEMA As System.Windows.Forms.MenuItem
    ''' <summary>
    ''' The Friend access lets other code in the same assembly reach these controls directly. Each
    ''' WithEvents declaration lets a Handles clause bind to the ToolStrip or its buttons.
    ''' </summary>
    Friend WithEvents ToolStrip1 As System.Windows.Forms.ToolStrip
    Friend WithEvents TSBBtnDE As System.Windows.Forms.ToolStripButton
    Friend WithEvents TSBBtnDS As System.Windows.Forms.ToolStripButton
    Friend WithEvents TSBBtnSCHEMA As System.Windows.Forms.ToolStripButton
    Friend WithEvents TSBBtnCert As System.Windows.Forms.ToolStripButton
    ''' <summary>
    ''' A ToolStripSeparator only draws a divider between neighbouring items and raises no events of
    ''' interest, so its WithEvents binding has nothing to carry.
    ''' </summary>
    Friend WithEvents ToolStripSeparator1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents TSBBtnAssina As System.Windows.Forms.ToolStripButton
    Friend WithEvents TSBBtnValida As System.Windows.Forms.ToolStripButton
    Friend WithEvents TSBBtnGeraLote As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripSeparator2 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents TSBBtnViz As System.Windows.Forms.ToolStripButton
    Friend WithEvents TSBBtnRefresh As System.Windows.Forms.ToolStripButton
    Friend WithEvents TSBBtnUpdateSCHEMA As System.Windows.Forms.ToolStripButton
    ''' <summary>
    ''' Assigning a panel's Dock property makes it claim an edge in the parent's z-order, so the
    ''' order in which panels and splitters are added decides the final layout.
    ''' </summary>
    Friend WithEvents PanelDireita As System.Windows.Forms.Panel
    ''' <summary>
    ''' The ListView shows one ColumnHeader per column only in Details view, so the three column
    ''' headers that follow are visible only when View is set to Details.
    ''' </summary>
    Friend WithEvents ListViewDS As System.Windows.Forms.ListView
    Friend WithEvents ClmnNomeS As System.Windows.Forms.ColumnHeader
    Friend WithEvents ClmnTipoS As System.Windows.Forms.ColumnHeader
    Friend WithEvents ClmnTamanhoS As System.Windows.Forms.ColumnHeader
    Friend WithEvents LblLstArqSaida As System.Windows.Forms.Label
    Friend WithEvents Splitter1 As System.Windows.Forms.Splitter
    Friend WithEvents PanelEsquerda As System.Windows.Forms.Panel
    Friend WithEvents ListViewDE As System.Windows.Forms.ListView
    Friend WithEvents ClmnNome As System.Windows.Forms.ColumnHeader
    Friend WithEvents ClmnTipo As System.Windows.Forms.ColumnHeader
    Friend WithEvents ClmnTamanho As System.Windows.Forms.ColumnHeader
    Friend WithEvents LblLstArqEntrada As System.Windows.Forms.Label
    Friend WithEvents GroupBoxConfig As System.Windows.Forms.GroupBox
    Friend WithEvents LblSchemaTxt As System.Windows.Forms.Label
    ''' <summary>
    ''' Label2 is declared like the other labels and so can also take Handles clauses.
    ''' </summary>
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents LblCertTxt As System.Windows.Forms.Label
    Friend WithEvents LblDSTxt As System.Windows.Forms.Label
    Friend WithEvents LblDEtxt As System.Windows.Forms.Label
    Friend WithEvents LblCert As System.Windows.Forms.Label
    Friend WithEvents LblDirSaida As System.Windows.Forms.Label
    Friend WithEvents LblDirEntrada As System.Windows.Forms.Label
    Friend WithEvents mnItemUpdateSCHEMA As System.Windows.Forms.MenuItem

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' ShowDialog on either dialog returns a DialogResult, and callers should read the chosen
    ''' SelectedPath or FileName only when that result is OK.
    ''' </summary>
    Friend WithEvents FolderBrowser As System.Windows.Forms.FolderBrowserDialog
    Friend WithEvents OpenFileDialogCert As System.Windows.Forms.OpenFileDialog
    ''' <summary>
    ''' MainMenu and MenuItem are the older Windows Forms menu classes, and a MainMenu shows only
    ''' after it is assigned to the form's Menu property.
    ''' </summary>
    Friend WithEvents MenuNFE As System.Windows.Forms.MainMenu
    Friend WithEvents mnItemTarefas As System.Windows.Forms.MenuItem
    Friend WithEvents mnItemDE As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItemDS As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem3 As System.Windows.Forms.MenuItem
    Friend WithEvents mnItemSair As System.Windows.Forms.MenuItem
    Friend WithEvents mnItemAjudaPai As System.Windows.Forms.MenuItem
    Friend WithEvents mnItemAjuda As System.Windows.Forms.MenuItem
    Friend WithEvents mnItemSobre As System.Windows.Forms.MenuItem
    Friend WithEvents mnItemGL As System.Windows.Forms.MenuItem
    Friend WithEvents mnItemAssina As System.Windows.Forms.MenuItem
    Friend WithEvents mnItemValida As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem1 As System.Windows.Forms.MenuItem
    Friend WithEvents ImgList As System.Windows.Forms.ImageList
    Friend WithEvents MenuItemCert As System.Windows.Forms.MenuItem
    ''' <summary>
    ''' The StatusBar shows its StatusBarPanel collection only when ShowPanels is True, and
    ''' otherwise it displays its own Text.
    ''' </summary>
    Friend WithEvents StatusBarNfe As System.Windows.Forms.StatusBar
    Friend WithEvents StBarPanelMsg As System.Windows.Forms.StatusBarPanel
    Friend WithEvents PanelMeio As System.Windows.Forms.Panel
    ''' <summary>
    ''' A TextBox's Text has a length limit set by MaxLength, so appending to it without bound can
    ''' stop new text from showing.
    ''' </summary>
    Friend WithEvents txtLog As System.Windows.Forms.TextBox
    Friend WithEvents SplitterBaixo As System.Windows.Forms.Splitter
    Friend WithEvents MenuItem2 As System.Windows.Forms.MenuItem
    Friend WithEvents mnItemViz As System.Windows.Forms.MenuItem
    Friend WithEvents CMenuIMarca As System.Windows.Forms.MenuItem
    Friend WithEvents CMenuIDesmarca As System.Windows.Forms.MenuItem
    ''' <summary>
    ''' A ContextMenu opens on right-click only after it is assigned to a control's ContextMenu
    ''' property, and each MenuItem in it raises Click just like a MainMenu item.
    ''' </summary>
    Friend WithEvents CMenuE As System.Windows.Forms.ContextMenu
    Friend WithEvents CMenuS As System.Windows.Forms.ContextMenu
    Friend WithEvents CMenuISMarca As System.Windows.Forms.MenuItem
    Friend WithEvents CMenuISDesmarca As System.Windows.Forms.MenuItem
    Friend WithEvents mnItemRefresh As System.Windows.Forms.MenuItem
    Friend WithEvents CMenuIRemove As System.Windows.Forms.MenuItem
    Friend WithEvents CMenuISRemove As System.Windows.Forms.MenuItem
    ''' <summary>
    ''' The Boolean defaults to False, and the string defaults to Nothing until assigned.
    ''' </summary>
    Private bXmlValid As Boolean
    Private Msg As String

    ''' <summary>
    ''' Windows Forms needs a single-threaded apartment. Without it, the COM-backed FolderBrowser
    ''' and OpenFileDialogCert dialogs throw ThreadStateException when shown.
    ''' </summary>
    <STAThread()> _
    Public Shared Sub Main()
        ' My.Forms.FormMain returns the project's default instance and creates it on first access.
        ' Run blocks until this form closes, and then Main returns and the process ends.
        Application.Run(My.Forms.FormMain)
    End Sub
End Class
