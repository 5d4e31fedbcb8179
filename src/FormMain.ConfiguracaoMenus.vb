' Handles the main form's menu and toolbar commands: picking and vetting a signing certificate,
' picking the input, output and schema folders, checking or deleting list entries, saving settings
' on close, and building an XML digital signature. The configure routines set the shared fields
' Certificado, DirEntrada, DirSaida and DirSCHEMA and write their progress to txtLog. The folder
' routines then reload the matching list view. The closing handler writes those same fields to the
' current user's registry. EfetuaAssinaturaDigital signs with Certificado, so a certificate that
' holds a private key must already be selected.
Imports Microsoft.Win32
Imports System.Security.Cryptography.Xml
Imports System.Xml
Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Cryptography
Imports System.IO

Partial Public Class FormMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Runs a fixed chain of checks on the chosen certificate: private key, version 3 or later,
    ''' current validity window, then flags gathered from its extensions. Every failure does the
    ''' same five steps: reset the label, log the error, show a message box, set Certificado to
    ''' Nothing, dispose the dialog and leave. Only a certificate that passes every check reaches
    ''' the label and stays in Certificado.
    ''' </summary>
    Private Sub ConfiguraCertificado()

        ' Assigns rather than appends, so each certificate selection starts a fresh log.
        Me.txtLog.Text = "OPERAÇÃO: Seleção do Certificado." & vbCrLf

        Dim config As New FormCert

        If config.ShowDialog(Me) = DialogResult.OK Then

            ' Certificado is replaced before any check runs. A certificate that fails therefore
            ' also clears a previously accepted one. The lookup key is the first column text of
            ' the first selected row, which must exist once the dialog returns OK.
            Certificado = GetCertificateBySubject(config.lvCert.SelectedItems(0).SubItems(0).Text)

            If Certificado.HasPrivateKey = False Then
                LblCertTxt.Text = "Não Configurado"
                txtLog.Text = txtLog.Text & "ERRO: Certificado '" & Certificado.Subject & "' não possui CHAVE PRIVADA."
                MessageBox.Show("Certificado '" & Certificado.Subject & "' não possui CHAVE PRIVADA.", "Erro", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Certificado = Nothing
                config.Dispose()
                Exit Sub
            End If

            If Certificado.Version < 3 Then
                LblCertTxt.Text = "Não Configurado"
                txtLog.Text = txtLog.Text & "ERRO: A versão do certificado '" & Certificado.Subject & "' é menor que Versão 3." & vbCrLf
                MessageBox.Show("A versão do certificado '" & Certificado.Subject & "' é menor que Versão 3.", "Erro", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Certificado = Nothing
                config.Dispose()
                Exit Sub
            End If

            ' Both bounds are compared with the local clock. A certificate valid from the first of
            ' a month is rejected before that moment, and also after NotAfter.
            If Certificado.NotBefore > Date.Now Or Certificado.NotAfter < Date.Now Then
                LblCertTxt.Text = "Não Configurado"
                txtLog.Text = txtLog.Text & "ERRO: O período de validade do certificado '" & Certificado.Subject & "' não iniciou ou já expirou." & vbCrLf
                MessageBox.Show("O período de validade do certificado '" & Certificado.Subject & "' não iniciou ou já expirou.", "Erro", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Certificado = Nothing
                config.Dispose()
                Exit Sub
            End If

            Dim extension As X509Extension
            Dim ehCertAC As Boolean = False
            Dim ehValidoParaAssinatura As Boolean = False
            Dim ehValidoParaCRLs As Boolean = False
            Dim ehValidoParaCNPJs As Boolean = False

            ' The loop only sets flags and never rejects anything. When several conditions fail
            ' together, the message shown comes from the first failing check after the loop.
            For Each extension In Certificado.Extensions

                ' A basic constraints extension that marks the certificate as a certificate
                ' authority sets ehCertAC to True, and that True is what the check after
                ' the loop rejects.
                If extension.Oid.Value = "2.5.29.19" Then
                    ' The cast relies on the extension collection giving the typed
                    ' basic-constraints object for this OID.
                    Dim basicConstraints As X509BasicConstraintsExtension = CType(extension, X509BasicConstraintsExtension)
                    If basicConstraints.CertificateAuthority = True Then
                        ehCertAC = True
                    End If
                End If

                If extension.Oid.Value = "2.5.29.15" Then
                    Dim usos As X509KeyUsageExtension = CType(extension, X509KeyUsageExtension)
                    ' The test compares the flag value as a number against DigitalSignature plus
                    ' NonRepudiation, 128 + 64 = 192. For example, DigitalSignature,
                    ' NonRepudiation and KeyEncipherment give 224, which passes, while
                    ' DigitalSignature alone gives 128, which fails.
                    If usos.KeyUsages >= X509KeyUsageFlags.DigitalSignature + X509KeyUsageFlags.NonRepudiation Then
                        ' Assinatura Digital e não Repúdio habilitados
                        ehValidoParaAssinatura = True
                    End If
                End If

                If extension.Oid.Value = "2.5.29.37" Then
                End If

                ' The only test is whether X509CrlDistribPointExtension can be built from this
                ' extension. Success sets the flag; any exception is swallowed, so the flag stays
                ' False and the later check rejects the certificate.
                If Trim(extension.Oid.Value) = "2.5.29.31" Then
                    Try
                        Dim crl As X509CrlDistribPointExtension = New X509CrlDistribPointExtension(extension)
                        ehValidoParaCRLs = True
                    Catch ex As System.Exception

                    End Try
                End If


                If Trim(extension.Oid.Value) = "2.5.29.17" Then
                    Try
                        Dim cnpjExt As X509CnpjExtension = New X509CnpjExtension(extension)
                        ehValidoParaCNPJs = True
                    Catch ex As System.Exception

                    End Try
                End If
            Next extension

            ' The order of these checks sets the rejection priority: certificate authority first,
            ' then key usage, then CRL points, then CNPJ.
            If ehCertAC = True Then
                LblCertTxt.Text = "Não Configurado"
                txtLog.Text = txtLog.Text & "ERRO: '" & Certificado.Subject & "' não é um certificado de Entidade Final." & vbCrLf
                MessageBox.Show("'" & Certificado.Subject & "' não é um certificado de Entidade Final.", "Erro", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Certificado = Nothing
                config.Dispose()
                Exit Sub
            End If

            If ehValidoParaAssinatura = False Then
                LblCertTxt.Text = "Não Configurado"
                txtLog.Text = txtLog.Text & "ERRO: Certificado '" & Certificado.Subject & "' não possui finalidade de Assinatura Digital e/ou Não-Repúdio." & vbCrLf
                MessageBox.Show("Certificado '" & Certificado.Subject & "' não possui finalidade de Assinatura Digital e/ou Não-Repúdio.", "Erro", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Certificado = Nothing
                config.Dispose()
                Exit Sub
            End If

            If ehValidoParaCRLs = False Then
                LblCertTxt.Text = "Não Configurado"
                txtLog.Text = txtLog.Text & "ERRO: '" & Certificado.Subject & "' não possui pontos de distribuição da lista de certificados revogados." & vbCrLf
                MessageBox.Show("'" & Certificado.Subject & "' não possui pontos de distribuição da lista de certificados revogados.", "Erro", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Certificado = Nothing
                config.Dispose()
                Exit Sub
            End If

            If ehValidoParaCNPJs = False Then
                LblCertTxt.Text = "Não Configurado"
                txtLog.Text = txtLog.Text & "ERRO: '" & Certificado.Subject & "' não possui CNPJ (OID=2.16.76.1.3.3)." & vbCrLf
                MessageBox.Show("'" & Certificado.Subject & "' não possui CNPJ (OID=2.16.76.1.3.3).", "Erro", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Certificado = Nothing
                config.Dispose()
                Exit Sub
            End If

            ' The subject shown here is the value the closing handler later saves to the registry.
            LblCertTxt.Text = Certificado.Subject
            txtLog.Text = txtLog.Text & "Certificado Selecionado: " & Certificado.Subject & vbCrLf

        Else
            txtLog.Text = txtLog.Text & "OPERAÇÃO CANCELADA PELO USUÁRIO" & vbCrLf
            config.Dispose()
            Exit Sub
        End If

        config.Dispose()

    End Sub

    ''' <summary>
    ''' FolderBrowser is shared by the three folder routines, so its description is set again on
    ''' each call. Cancelling leaves DirEntrada unchanged and skips the list reload.
    ''' </summary>
    Private Sub ConfiguraDE()

        FolderBrowser.Description = "Diretório de Entrada: Selecione o diretório contendo as NFes a serem assinadas"

        txtLog.Text = "OPERAÇÃO: Seleção do Diretório de Entrada." & vbCrLf

        If FolderBrowser.ShowDialog() = DialogResult.OK Then
            DirEntrada = FolderBrowser.SelectedPath
            LblDEtxt.Text = DirEntrada
            txtLog.Text = txtLog.Text & "Diretório Selecionado:" & DirEntrada & vbCrLf
        Else
            txtLog.Text = txtLog.Text & "OPERAÇÃO CANCELADA PELO USUÁRIO" & vbCrLf
            Exit Sub
        End If

        ' Reloads the input list so it reflects the newly chosen folder.
        AtualizaLVEntrada(True)

    End Sub

    ''' <summary>
    ''' Follows the same pattern as the input folder, but stores DirSaida and reloads the output
    ''' list.
    ''' </summary>
    Private Sub ConfiguraDS()

        FolderBrowser.Description = "Diretório de Saída: Selecione o diretório contendo as NFes a terem validadas as assinaturas, ou para gerar Lotes de Notas"

        txtLog.Text = "OPERAÇÃO: Seleção do Diretório de Saída." & vbCrLf

        If FolderBrowser.ShowDialog() = DialogResult.OK Then
            DirSaida = FolderBrowser.SelectedPath
            LblDSTxt.Text = DirSaida
            txtLog.Text = txtLog.Text & "Diretório Selecionado:" & DirSaida & vbCrLf
        Else
            txtLog.Text = txtLog.Text & "OPERAÇÃO CANCELADA PELO USUÁRIO" & vbCrLf
            Exit Sub
        End If

        AtualizaLVSaida(True)

    End Sub

    ''' <summary>
    ''' Unlike the other two folder routines, this one refreshes no list after the selection.
    ''' </summary>
    Private Sub ConfiguraSCHEMA()

        FolderBrowser.Description = "Diretório de SCHEMAS: Selecione o diretório contendo os arquivos de SCHEMA para as NFe"

        txtLog.Text = "OPERAÇÃO: Seleção do Diretório de SCHEMAS." & vbCrLf

        If FolderBrowser.ShowDialog() = DialogResult.OK Then
            DirSCHEMA = FolderBrowser.SelectedPath
            LblSchemaTxt.Text = DirSCHEMA
            txtLog.Text = txtLog.Text & "Diretório Selecionado:" & DirSCHEMA & vbCrLf
        Else
            txtLog.Text = txtLog.Text & "OPERAÇÃO CANCELADA PELO USUÁRIO" & vbCrLf
        End If

    End Sub

    ''' <summary>
    ''' Each handler in this group is wired to both a menu item and its toolbar button, so both
    ''' entry points run the same routine.
    ''' </summary>
    Private Sub mnItemDE_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnItemDE.Click, TSBBtnDE.Click
        ConfiguraDE()
    End Sub

    Private Sub MenuItemDS_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItemDS.Click, TSBBtnDS.Click
        ConfiguraDS()
    End Sub

    Private Sub mnItemSair_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnItemSair.Click
        Me.Close()
    End Sub

    Private Sub mnItemAssina_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnItemAssina.Click, TSBBtnAssina.Click
        RotinaAssinar()
    End Sub

    Private Sub MenuItemCert_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItemCert.Click, TSBBtnCert.Click
        ConfiguraCertificado()
    End Sub

    Private Sub mnItemValida_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnItemValida.Click, TSBBtnValida.Click
        RotinaValidar()
    End Sub

    Private Sub mnItemSobre_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnItemSobre.Click

        ' Forms shown with ShowDialog are not disposed when they close, so Dispose is called
        ' explicitly after the dialog returns.
        Dim Sobre As New FormSobre
        Sobre.ShowDialog(Me)
        Sobre.Dispose()

    End Sub

    Private Sub mnItemAjuda_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnItemAjuda.Click
        Try
            ' The relative file name resolves against the process's current directory and opens in
            ' the program associated with PDF files. A missing file or viewer lands in the catch
            ' block.
            Process.Start("Leiame_AssinadorRS.pdf")
        Catch ex As Exception
            MessageBox.Show("Leiame_AssinadorRS.pdf - " & ex.Message, "Erro", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub mnItemGL_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnItemGL.Click, TSBBtnGeraLote.Click
        RotinaGeraLote()
    End Sub

    Private Sub mnItemViz_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnItemViz.Click, TSBBtnViz.Click
        Vizualiza()
    End Sub

    ''' <summary>
    ''' Affects every row of ListViewDE, not just the selected ones; the three handlers below do the
    ''' same for unchecking and for ListViewDS.
    ''' </summary>
    Private Sub CMenuIMarca_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CMenuIMarca.Click
        Dim item As ListViewItem
        For Each item In ListViewDE.Items
            item.Checked = True
        Next item
    End Sub

    Private Sub CMenuIDesmarca_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CMenuIDesmarca.Click
        Dim item As ListViewItem
        For Each item In ListViewDE.Items
            item.Checked = False
        Next item
    End Sub

    Private Sub CMenuISMarca_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CMenuISMarca.Click
        Dim item As ListViewItem
        For Each item In ListViewDS.Items
            item.Checked = True
        Next item
    End Sub

    Private Sub CMenuISDesmarca_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CMenuISDesmarca.Click
        Dim item As ListViewItem
        For Each item In ListViewDS.Items
            item.Checked = False
        Next item
    End Sub

    Private Sub FormMain_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        ' CreateSubKey opens the AssinadorRS key under the current user, creating it if needed, so
        ' saving works on the first run too.
        Dim rkApp As RegistryKey = Registry.CurrentUser.CreateSubKey("AssinadorRS")

        Try
            ' A value is written only when its field is non-empty, so an unset folder keeps
            ' whatever was saved before. The certificate is stored by its subject text.
            If DirEntrada.Trim <> "" Then
                rkApp.SetValue("DirEntrada", Me.DirEntrada)
            End If
            If DirSaida.Trim <> "" Then
                rkApp.SetValue("DirSaida", Me.DirSaida)
            End If
            If DirSCHEMA.Trim <> "" Then
                rkApp.SetValue("DirSCHEMA", Me.DirSCHEMA)
            End If
            If Not IsNothing(Certificado) Then
                rkApp.SetValue("Certificado", Me.Certificado.Subject)
            End If
        Catch
            ' Any exception while saving blanks all four values. For example, a DirSaida of
            ' Nothing makes Trim throw, and the previously saved folders are cleared as well.
            rkApp.SetValue("DirEntrada", "")
            rkApp.SetValue("DirSaida", "")
            rkApp.SetValue("Certificado", "")
            rkApp.SetValue("DirSCHEMA", "")
        Finally
            ' Closes the key on every path, including after the catch block has rewritten the
            ' values.
            rkApp.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Clears the log and reloads only the lists whose folder has been chosen; the wait cursor
    ''' covers the reload.
    ''' </summary>
    Private Sub mnItemRefresh_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnItemRefresh.Click, TSBBtnRefresh.Click
        Cursor.Current = Cursors.WaitCursor
        txtLog.Text = ""
        If DirEntrada.Trim <> "" Then AtualizaLVEntrada(True)
        If DirSaida.Trim <> "" Then AtualizaLVSaida(True)
        Cursor.Current = Cursors.Default
    End Sub

    Private Sub CMenuIRemove_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CMenuIRemove.Click
        Dim item As ListViewItem
        For Each item In ListViewDE.CheckedItems
            If File.Exists(DirEntrada & "\" & item.Text) Then
                Try
                    File.Delete(DirEntrada & "\" & item.Text)
                    item.Remove()
                Catch ex As System.Exception
                    MessageBox.Show("ERRO: " & ex.Message, "Erro", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End Try
            End If
        Next item
    End Sub

    Private Sub CMenuISRemove_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CMenuISRemove.Click
        Dim item As ListViewItem
        ' Mirrors the input removal, but for ListViewDS and DirSaida.
        For Each item In ListViewDS.CheckedItems
            If File.Exists(DirSaida & "\" & item.Text) Then
                Try
                    File.Delete(DirSaida & "\" & item.Text)
                    item.Remove()
                Catch ex As System.Exception
                    MessageBox.Show("ERRO: " & ex.Message, "Erro", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End Try
            End If
        Next item
    End Sub

    Private Sub mnItemSCHEMA_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnItemSCHEMA.Click, TSBBtnSCHEMA.Click
        ConfiguraSCHEMA()
    End Sub

    Private Sub mnItemUpdateSCHEMA_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnItemUpdateSCHEMA.Click, TSBBtnUpdateSCHEMA.Click

        ' Disposed after the modal dialog returns, like the About box.
        Dim Schema As New FormUpdateSCHEMA
        Schema.ShowDialog(Me)
        Schema.Dispose()

    End Sub

#Region "Método efetua a assinatura digital do arquivo xml."

    Private Enum tpDocumento
        NFe = 1
        CTe = 2
    End Enum

    ''' <summary>
    ''' Builds an enveloped XML-DSig signature over the element that StrReferencia points to and
    ''' returns only the Signature element. The caller must insert it into the document. ElementoNFe
    ''' is passed ByRef but never reassigned here.
    ''' </summary>
    Public Function EfetuaAssinaturaDigital(ByRef ElementoNFe As XmlElement, ByVal StrReferencia As String) As XmlElement
        Dim signedXml As SignedXml = New SignedXml(ElementoNFe)

        ' Guarda informações de referência para a assinatura
        ' A URI da referência é encontrada dentro do documento a ser assinado.
        Dim reference As Reference = New Reference
        ' In XML-DSig, a URI of the form #value selects the element whose Id attribute equals
        ' value inside ElementoNFe's document.
        reference.Uri = StrReferencia

        ' Add an enveloped transformation to the reference.
        ' The enveloped transform leaves the Signature element out of the digest. Without it,
        ' adding the signature inside the signed content would break verification.
        reference.AddTransform(New XmlDsigEnvelopedSignatureTransform)

        ' Transforms run in the order added. The signature is stripped first, then the rest is
        ' canonicalised, so differences in attribute order or namespace layout do not change the
        ' digest.
        reference.AddTransform(New XmlDsigC14NTransform())

        ' Add the reference to the SignedXml object.
        signedXml.SigningKey = Certificado.PrivateKey
        ' The signing key and the reference only need to be in place before ComputeSignature. The
        ' key comes from Certificado, so this function depends on a certificate having passed
        ' ConfiguraCertificado.
        signedXml.AddReference(reference)

        ' Coloca os dados do certificado digital na assinatura
        Dim keyInfo As KeyInfo = New KeyInfo
        ' Embeds the certificate in KeyInfo so a verifier can take the public key from the
        ' signature itself.
        keyInfo.AddClause(New KeyInfoX509Data(Certificado))
        signedXml.KeyInfo = keyInfo

        ' Computa a assinatura
        signedXml.ComputeSignature()

        ' recupera o xml com a assinatura
        EfetuaAssinaturaDigital = signedXml.GetXml()

    End Function

#End Region

End Class
