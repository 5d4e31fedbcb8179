Imports System.IO
Imports Microsoft.Win32

Public Class SairAjudaTeste

    <Fact>
    Public Sub SairGravaConfiguracaoERecomecoARestaura()
        Dim entrada As String = Pasta("nfe1.xml")
        Dim saida As String = Pasta("nfe2.xml")
        Using f As TelreLin.FormMain = Principal("", "")
            ' The fields are set directly instead of through the folder and certificate dialogs,
            ' so the exit handler has known values to save.
            Define(f, "DirEntrada", entrada)
            Define(f, "DirSaida", saida)
            Define(f, "Certificado", f.GetCertificateBySubject(SujeitoLeaf))
            f.Show()
            Chama(f, "mnItemSair_Click", Nothing, EventArgs.Empty)
            Assert.False(f.Visible)
        End Using
        Dim reg As RegistryKey = Registry.CurrentUser.OpenSubKey("AssinadorRS")
        ' Exit must have written all four values under HKCU\AssinadorRS; the schema value is the
        ' same Dados\schema folder the form shows when no schema folder is passed.
        Assert.Equal({entrada, saida, Path.Combine(Dados, "schema"), SujeitoLeaf}, {"DirEntrada", "DirSaida", "DirSCHEMA", "Certificado"}.Select(Function(v) reg.GetValue(v)).ToArray())
        reg.Close()

        ' A plain new FormMain, not built through Principal, must read the saved values back and
        ' fill the output list from the saved folder.
        Using f As New TelreLin.FormMain()
            Assert.Equal(entrada, CType(Membro(f, "LblDEtxt"), Label).Text)
            Assert.Equal(saida, CType(Membro(f, "LblDSTxt"), Label).Text)
            Assert.Equal(SujeitoLeaf, CType(Membro(f, "LblCertTxt"), Label).Text)
            Assert.Equal("nfe2.xml", Lista(f, "ListViewDS").Items(0).Text)
        End Using
    End Sub

    <Fact>
    Public Sub InicioSemPastasSalvasUsaAsPastasAoLadoDoPrograma()
        Dim programa As String = Path.GetDirectoryName(GetType(TelreLin.FormMain).Assembly.Location)
        ' These are the default folders beside the program's assembly; the Finally block deletes
        ' them even when an assertion fails, so later tests do not find them.
        Dim pastas() As String = {Path.Combine(programa, "DFe a Assinar"), Path.Combine(programa, "DFe Assinado")}
        Try
            For Each p As String In pastas
                Directory.CreateDirectory(p)
            Next
            File.Copy(Path.Combine(Dados, "nfe1.xml"), Path.Combine(pastas(0), "nfe1.xml"))
            Using f As TelreLin.FormMain = Principal("", "")
                Assert.Equal(programa & "\DFe a Assinar", CType(Membro(f, "LblDEtxt"), Label).Text)
                Assert.Equal(programa & "\DFe Assinado", CType(Membro(f, "LblDSTxt"), Label).Text)
                Assert.Equal("nfe1.xml", Lista(f, "ListViewDE").Items(0).Text)
            End Using
        Finally
            For Each p As String In pastas
                Directory.Delete(p, True)
            Next
        End Try
    End Sub

    <Fact>
    Public Sub SobreMostraTituloEVersao()
        Dim mostrado As String = ""
        ' Handler for the About box: it checks that the header image is loaded, keeps the title
        ' text and closes the box with OK.
        Dim ok As Action(Of Form) = Sub(s As Form)
                                        Assert.NotNull(CType(Membro(s, "picCab"), PictureBox).Image)
                                        mostrado = CType(Membro(s, "LblTitulo"), Label).Text
                                        Respostas.Clica("OK")(s)
                                    End Sub
        Using f As TelreLin.FormMain = Principal("", ""), r As New Respostas(ok)
            Chama(f, "mnItemSobre_Click", Nothing, EventArgs.Empty)
        End Using
        Assert.Equal("TelreLin" & vbCrLf & "Versão 1.0.0.0", mostrado)
    End Sub

    <Fact>
    Public Sub InstaladorChamaMsiexecESai()
        ' The log is deleted first so that a file left from an earlier run cannot satisfy the
        ' final check; File.Delete does not fail when the file is absent.
        Dim registro As String = Path.Combine(Environment.GetEnvironmentVariable("HOME"), "msiexec.log")
        File.Delete(registro)
        Dim msi As String = Path.Combine(Pasta(), "Nova Versao.msi")
        ' The program runs under mono with a /u= argument holding the installer path, quoted
        ' because the file name contains a space.
        Dim psi As New ProcessStartInfo("mono", "TelreLin.exe ""/u=" & msi & """") With {.UseShellExecute = False, .WorkingDirectory = Path.GetDirectoryName(GetType(TelreLin.FormMain).Assembly.Location)}
        Using p As Process = Process.Start(psi)
            ' The program must exit on its own within 60 seconds after handing the installer over.
            Assert.True(p.WaitForExit(60000))
        End Using
        Assert.Equal({"/i", msi}, File.ReadAllLines(registro))
    End Sub

End Class
