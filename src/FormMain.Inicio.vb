' The constructor first checks the command-line arguments. A "/u=" argument starts the system's
' msiexec with the given package and ends the whole process before any window is built. Otherwise
' it builds the form and restores the input, output and schema folders and a certificate subject
' from a per-user registry key. When a stored value is empty, it falls back to subfolders next to
' the executable. It then maps the schemas and fills the input and output lists.
#Region " Imports "
Imports System.IO
Imports System.Security.Cryptography.X509Certificates
Imports Microsoft.Win32
Imports System.Security.Cryptography
#End Region

Partial Public Class FormMain
    Inherits System.Windows.Forms.Form

#Region " Windows Form Designer generated code "

    Public Sub New()
        MyBase.New()

        Dim arg As String
        For Each arg In System.Environment.GetCommandLineArgs()
            ' The key before "=" is lowercased, so "/U=pkg.msi" also matches.
            Select Case arg.Split("="c)(0).ToLower
                Case "/u"
                    Dim MsiFile As String = arg.Split("="c)(1)
                    Dim DirSistema As String = System.Environment.GetFolderPath(System.Environment.SpecialFolder.System)
                    ' Quotes are stripped from the path and then put back around it, so a path
                    ' with spaces reaches msiexec as one argument.
                    Dim InfoMsiexec As New ProcessStartInfo(DirSistema & "\msiexec.exe", "/i """ & MsiFile.Replace("""", "") & """")
                    System.Diagnostics.Process.Start(InfoMsiexec)
                    Me.Close()
                    System.Windows.Forms.Application.Exit()
                    End 'forca o fim TOTAL da execucao desta aplicacao

            End Select
        Next

        'Chamada requerida pelo Windows Form Designer.
        InitializeComponent()

        txtLog.Text = ""
        'DETERMINA DIRETORIO DE ENTRADA E SAIDA INICIAL
        Dim Reg As RegistryKey
        ' CreateSubKey opens the key or creates it, so Reg is never Nothing. A missing value makes
        ' GetValue return Nothing and ToString throw. On a first run this ends in the Catch, which
        ' writes empty values that the next start reads through the fallbacks.
        Reg = Microsoft.Win32.Registry.CurrentUser.CreateSubKey("AssinadorRS")

        Try
            Dim PathApp As String = My.Application.Info.DirectoryPath + "\"
            If Not Reg.GetValue("DirEntrada").ToString.Trim = "" And IO.Directory.Exists(Reg.GetValue("DirEntrada").ToString) Then
                DirEntrada = Reg.GetValue("DirEntrada").ToString
                LblDEtxt.Text = DirEntrada
            Else
                ' The default folder is used only when the stored value is empty. A stored path
                ' that no longer exists leaves DirEntrada as "".
                If Reg.GetValue("DirEntrada").ToString.Trim = "" And IO.Directory.Exists(PathApp & "DFe a Assinar") Then
                    DirEntrada = PathApp & "DFe a Assinar"
                    LblDEtxt.Text = DirEntrada
                End If
            End If
            If Not Reg.GetValue("DirSaida").ToString.Trim = "" And IO.Directory.Exists(Reg.GetValue("DirSaida").ToString.Trim) Then
                DirSaida = Reg.GetValue("DirSaida").ToString.Trim
                LblDSTxt.Text = DirSaida
            Else
                If Reg.GetValue("DirSaida").ToString.Trim = "" And IO.Directory.Exists(PathApp & "DFe Assinado") Then
                    DirSaida = PathApp & "DFe Assinado"
                    LblDSTxt.Text = DirSaida
                End If
            End If
            If Not (Reg.GetValue("DirSCHEMA").ToString.Trim = "") And IO.Directory.Exists(Reg.GetValue("DirSCHEMA").ToString.Trim) Then
                DirSCHEMA = Reg.GetValue("DirSCHEMA").ToString.Trim
                LblSchemaTxt.Text = DirSCHEMA
            Else
                If Reg.GetValue("DirSCHEMA").ToString.Trim = "" And IO.Directory.Exists(PathApp & "Schema") Then
                    DirSCHEMA = PathApp & "Schema"
                    LblSchemaTxt.Text = DirSCHEMA
                End If
            End If
            ' A certificate found without access to its private key is discarded and its label is
            ' not filled.
            If (Reg.GetValue("Certificado").ToString.Trim <> "") Then
                Certificado = GetCertificateBySubject(Reg.GetValue("Certificado").ToString.Trim)
                ' Se o certificado não pode acessar a chave privada cancelar operação
                If Not (Certificado.HasPrivateKey) Then
                    Certificado = Nothing
                    Exit Try
                Else
                    LblCertTxt.Text = Certificado.Subject
                End If
            End If

        Catch ex As Exception
            Reg.SetValue("DirEntrada", "")
            Reg.SetValue("DirSaida", "")
            Reg.SetValue("Certificado", "")
        Finally
            ' The key is closed whether the reads succeeded or not.
            Reg.Close()
        End Try

        Try

            MapeiaSCHEMAS()
            If txtLog.Text.Trim = "" Then
                txtLog.Text = "LOG DE OPERAÇÃO" + vbCrLf
            End If
            ' Pending window messages are processed before the list refreshes.
            Application.DoEvents()
            AtualizaLVEntrada(True)
            AtualizaLVSaida(True)

        Catch ex As Exception

            ' Any failure here replaces the whole log with just the error message.
            txtLog.Text = ex.Message
        End Try

    End Sub

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not components Is Nothing Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer


#End Region

    ''' <summary>
    ''' An empty string means no folder was found.
    ''' </summary>
    Dim DirEntrada As String = ""
    Dim DirSaida As String = ""
    Dim DirSCHEMA As String = ""
    Dim CNPJCertificado As String = ""
    Dim CorOperacao As String = ""


End Class
