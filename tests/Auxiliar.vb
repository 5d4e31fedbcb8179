Imports System.IO
Imports System.Reflection
Imports Microsoft.Win32

''' <summary>
''' What the tests share: the test PKI in the Mono stores of the test's HOME, HKCU\AssinadorRS,
''' folders with the sample files, and reflection on FormMain's private members.
''' </summary>
Public Module Auxiliar

    Public ReadOnly Dados As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "dados")
    Public ReadOnly Pki As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "pki")
    Public Const SujeitoLeaf As String = "CN=EMPRESA TESTE LTDA:12345678000195, O=TelreLin Teste, C=BR"
    Private bPreparado As Boolean = False

    ''' <summary>
    ''' Puts the test CA, its CRL and the test certificates (with their keys, but for semchave)
    ''' into the stores of the test's HOME, once.
    ''' </summary>
    Public Sub Prepara()
        If bPreparado Then Exit Sub
        For Each c As String In New String() {"leaf", "ca", "expirado", "semnaorepudio", "semcrl", "semcnpj"}
            CertMgr("-add -c My " & c & ".crt")
            CertMgr("-importKey -c -p teste My " & c & ".pfx")
        Next
        CertMgr("-add -c My semchave.crt")
        CertMgr("-add -c Trust ca.crt")
        CertMgr("-add -crl CA ca.crl")
        bPreparado = True
    End Sub

    Private Sub CertMgr(ByVal args As String)
        Dim psi As New ProcessStartInfo("certmgr", args) With {.WorkingDirectory = Pki, .UseShellExecute = False, .RedirectStandardOutput = True}
        Using p As Process = Process.Start(psi)
            p.StandardOutput.ReadToEnd()
            p.WaitForExit()
        End Using
    End Sub

    ''' <summary>A new empty folder, with copies of the named files of dados/.</summary>
    Public Function Pasta(ParamArray arquivos() As String) As String
        Dim dir As String = Path.Combine(Path.GetTempPath(), "telrelin-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        For Each a As String In arquivos
            File.Copy(Path.Combine(Dados, a), Path.Combine(dir, Path.GetFileName(a)))
        Next
        Return dir
    End Function

    ''' <summary>The saved settings that FormMain.New reads.</summary>
    Public Sub Registro(ByVal entrada As String, ByVal saida As String, ByVal schema As String, Optional ByVal certificado As String = "")
        Dim reg As RegistryKey = Registry.CurrentUser.CreateSubKey("AssinadorRS")
        reg.SetValue("DirEntrada", entrada)
        reg.SetValue("DirSaida", saida)
        reg.SetValue("DirSCHEMA", schema)
        reg.SetValue("Certificado", certificado)
        reg.Close()
    End Sub

    ''' <summary>A FormMain started on input, output and the sample schemas.</summary>
    Public Function Principal(ByVal entrada As String, ByVal saida As String, Optional ByVal certificado As String = "", Optional ByVal schema As String = Nothing) As TelreLin.FormMain
        Prepara()
        Registro(entrada, saida, If(schema, Path.Combine(Dados, "schema")), certificado)
        Return New TelreLin.FormMain()
    End Function

    ''' <summary>Signs files of dados/ (or at a full path) through the sign job; returns the output folder.</summary>
    Public Function Assina(ParamArray arquivos() As String) As String
        Dim saida As String = Pasta()
        Using f As TelreLin.FormMain = Principal(Pasta(arquivos), saida, SujeitoLeaf), r As New Respostas()
            Marca(Lista(f, "ListViewDE"), arquivos.Select(AddressOf Path.GetFileName).ToArray())
            Chama(f, "RotinaAssinar")
        End Using
        Return saida
    End Function

    Private Const Todos As BindingFlags = BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public

    ''' <summary>A private field or property of obj.</summary>
    Public Function Membro(ByVal obj As Object, ByVal nome As String) As Object
        Dim p As PropertyInfo = obj.GetType().GetProperty(nome, Todos)
        If p IsNot Nothing Then Return p.GetValue(obj, Nothing)
        Return obj.GetType().GetField(nome, Todos).GetValue(obj)
    End Function

    Public Sub Define(ByVal obj As Object, ByVal nome As String, ByVal valor As Object)
        obj.GetType().GetField(nome, Todos).SetValue(obj, valor)
    End Sub

    ''' <summary>Calls a private method of obj; ByRef arguments come back in args.</summary>
    Public Function Chama(ByVal obj As Object, ByVal nome As String, ByVal ParamArray args() As Object) As Object
        Return obj.GetType().GetMethod(nome, Todos).Invoke(obj, args)
    End Function

    Public Function Lista(ByVal form As TelreLin.FormMain, ByVal nome As String) As ListView
        Return CType(Membro(form, nome), ListView)
    End Function

    ''' <summary>Checks the items of a list whose text is one of nomes.</summary>
    Public Sub Marca(ByVal lista As ListView, ParamArray nomes() As String)
        For Each item As ListViewItem In lista.Items
            If Array.IndexOf(nomes, item.Text) >= 0 Then item.Checked = True
        Next
    End Sub

    Public Function Log(ByVal form As TelreLin.FormMain) As String
        Return CType(Membro(form, "txtLog"), TextBox).Text
    End Function

End Module

''' <summary>
''' Answers, from a timer, the modal windows a routine opens: each new one gets the next answer
''' of the queue, and a message box is dismissed with its text kept in Mensagens.
''' </summary>
Public Class Respostas
    Implements IDisposable

    Private WithEvents Relogio As New Timer With {.Interval = 150}
    Private ReadOnly Fila As New Queue(Of Action(Of Form))
    Private ReadOnly Vistos As New List(Of Form)
    Public ReadOnly Mensagens As New List(Of String)

    Public Sub New(ParamArray respostas() As Action(Of Form))
        For Each r As Action(Of Form) In respostas
            Fila.Enqueue(r)
        Next
        Relogio.Start()
    End Sub

    Private Sub Relogio_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles Relogio.Tick
        For Each f As Form In Application.OpenForms.Cast(Of Form).ToArray()
            If f.Modal AndAlso f.Visible AndAlso Not Vistos.Contains(f) Then
                Vistos.Add(f)
                If f.GetType().Name = "MessageBoxForm" Then
                    Mensagens.Add(CStr(f.GetType().GetField("msgbox_text", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(f)))
                    Clica("OK")(f)
                ElseIf Fila.Count > 0 Then
                    ' Run after this tick, so that the timer also answers the windows the answer opens.
                    f.BeginInvoke(Fila.Dequeue(), f)
                Else
                    f.Close()
                End If
                Exit For
            End If
        Next
    End Sub

    ''' <summary>An answer that presses the button with this text.</summary>
    Public Shared Function Clica(ByVal texto As String) As Action(Of Form)
        Return Sub(f As Form)
                   For Each c As Control In f.Controls
                       If TypeOf c Is Button AndAlso c.Text = texto Then
                           CType(c, Button).PerformClick()
                           Exit Sub
                       End If
                   Next
               End Sub
    End Function

    ''' <summary>An answer to FormCert: selects the row of the certificate named cn and presses OK.</summary>
    Public Shared Function Escolhe(ByVal cn As String) As Action(Of Form)
        Return Sub(f As Form)
                   For Each item As ListViewItem In CType(Membro(f, "lvCert"), ListView).Items
                       item.Selected = item.Text.StartsWith("CN=" & cn & ",")
                   Next
                   Clica("OK")(f)
               End Sub
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Relogio.Dispose()
    End Sub

End Class
