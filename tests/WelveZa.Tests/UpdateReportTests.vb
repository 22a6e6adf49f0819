Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Threading
Imports Newtonsoft.Json.Linq

''' <summary>
''' Hakkında > Güncellemeleri kontrol et and Hakkında > Sorun ilet, through the program's own code,
''' against the stand-in server (stubs/UpdateReportServer, built into this output by the project
''' reference) started as its own process on a free loopback port. (Run inside this process, its
''' HttpListener makes Mono crash when xunit unloads the test AppDomain.) The address settings
''' (GuncellemeUrl, HataBildirimUrl in the exe's .config) are read into private fields, which the
''' tests point at the stand-in.
''' </summary>
Public Class UpdateReportTests

    <Fact>
    Public Sub UpdateCheckAnswersForAnOlderAndForTheCurrentVersion()
        ' The version the check sends: Application.ProductVersion up to the first space.
        Dim asm = If(Assembly.GetEntryAssembly(), GetType(Form1).Assembly)
        Dim surum = If(asm.GetCustomAttribute(Of AssemblyInformationalVersionAttribute)()?.InformationalVersion,
                       asm.GetName().Version.ToString()).Split(" "c)(0).Trim()
        Dim f As New Form1()
        Try
            ' Current: the server's newest release is the running one. No box in silent mode.
            Dim kutular As New List(Of String)
            Using sunucu As New StandIn("--surum", surum)
                SetField(f, "GuncellemeUrl", sunucu.Adres & "Welveza/Atacadguncellik.php")
                Assert.False(Calistir(Function() f.CheckForUpdatesAsync(True), kutular))
            End Using
            Assert.Empty(kutular)
            Assert.Equal($"Güncelleme: Güncel (v{surum})", Status(f))

            ' Older: the server has a newer release. The offer box shows even in silent mode; it is
            ' closed unanswered, so no browser starts.
            Using sunucu As New StandIn("--surum", "9999.1", "--link", "http://127.0.0.1:9/indir", "--not", "Yeni komut", "--tarih", "2026-12-01")
                SetField(f, "GuncellemeUrl", sunucu.Adres & "Welveza/Atacadguncellik.php")
                Assert.True(Calistir(Function() f.CheckForUpdatesAsync(True), kutular))
            End Using
            Assert.Equal("Güncelleme: Yeni sürüm mevcut (v9999.1)", Status(f))
            Dim kutu = Assert.Single(kutular)
            Assert.StartsWith("Güncelleme Mevcut", kutu)
            Assert.Contains("Sunucudaki sürüm : v9999.1", kutu)
            Assert.Contains("• Yeni komut", kutu)
            Assert.Contains("Yayın tarihi: 2026-12-01", kutu)
        Finally
            f.Dispose()
        End Try
    End Sub

    <Fact>
    Public Sub ProblemReportArrivesInTheServersFile()
        Dim dosya = Path.Combine(Path.GetTempPath(), $"welveza-rapor-{Guid.NewGuid():N}.jsonl")
        Dim kutular As New List(Of String)
        Using sunucu As New StandIn("--surum", "1.0", "--rapor", dosya)
            Dim form As New HataBildirimForm()
            SetField(form, "PhpUrl", sunucu.Adres & "destek/hatabildirimiatacad.php")
            ' Sorun ilet as a user does it: type, press Gönder. The form closes itself after the
            ' answer's box.
            Assert.True(Calistir(Function()
                                     form.Show()
                                     form.Controls.Find("TxtHataaciklamasi", True).Single().Text = "Kırpma komutu yayı yanlış kesiyor."
                                     DirectCast(form.Controls.Find("btnGonder", True).Single(), Button).PerformClick()
                                     Return Task.FromResult(True)
                                 End Function, kutular, Function() form.IsDisposed))
        End Using
        Try
            Assert.StartsWith("Teşekkürler", Assert.Single(kutular))
            Dim rapor = JObject.Parse(Assert.Single(File.ReadAllLines(dosya)))
            Assert.Equal("Kırpma komutu yayı yanlış kesiyor.", rapor.Value(Of String)("aciklama"))
            Assert.Equal(Environment.MachineName, rapor.Value(Of String)("bilgisayarAdi"))
            Assert.Equal(Environment.UserName, rapor.Value(Of String)("kullaniciAdi"))
            Assert.Equal(GetType(HataBildirimForm).Assembly.GetName().Version.ToString(), rapor.Value(Of String)("YazilimSurumu"))
            Assert.Matches("^\d{4}-\d\d-\d\d \d\d:\d\d:\d\d$", rapor.Value(Of String)("ZamanDamga"))
        Finally
            File.Delete(dosya)
        End Try
    End Sub

    ''' <summary>
    ''' The stand-in's exe, started on a loopback port that was free a moment before; Dispose ends
    ''' it. Its first output line says it takes requests, and at which address.
    ''' </summary>
    Private NotInheritable Class StandIn
        Implements IDisposable

        Private ReadOnly _surec As Process
        Public ReadOnly Adres As String

        Public Sub New(ParamArray args As String())
            Dim yoklama As New TcpListener(IPAddress.Loopback, 0)
            yoklama.Start()
            Dim port = DirectCast(yoklama.LocalEndpoint, IPEndPoint).Port
            yoklama.Stop()
            Dim exe = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "UpdateReportServer.exe")
            Dim satir = String.Join(" ", {"--port", port.ToString()}.Concat(args).Select(Function(a) """" & a & """"))
            Dim mono = System.Type.GetType("Mono.Runtime") IsNot Nothing
            _surec = Process.Start(New ProcessStartInfo(If(mono, "mono", exe), If(mono, $"""{exe}"" ", "") & satir) With {
                .UseShellExecute = False, .RedirectStandardOutput = True, .CreateNoWindow = True})
            Dim ilk = _surec.StandardOutput.ReadLine()
            If ilk Is Nothing OrElse Not ilk.StartsWith("Dinleniyor: ") Then
                Dispose()
                Throw New InvalidOperationException("The stand-in did not start: " & ilk)
            End If
            Adres = ilk.Substring("Dinleniyor: ".Length)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If Not _surec.HasExited Then _surec.Kill()
            _surec.WaitForExit()
            _surec.Dispose()
        End Sub
    End Class

    ''' <summary>
    ''' Starts the program's call and runs this thread's message loop until it has finished (and,
    ''' if given, until <paramref name="bitti"/> holds), so its awaits come back to this thread as
    ''' on the UI thread. Each message box it opens is closed unanswered; its caption and text go
    ''' to <paramref name="kutular"/>.
    ''' </summary>
    Private Shared Function Calistir(Of T)(baslat As Func(Of Task(Of T)), kutular As List(Of String), Optional bitti As Func(Of Boolean) = Nothing) As T
        Dim onceki = SynchronizationContext.Current
        SynchronizationContext.SetSynchronizationContext(New WindowsFormsSynchronizationContext())
        Try
            Using zamanlayici As New System.Windows.Forms.Timer With {.Interval = 50}
                AddHandler zamanlayici.Tick,
                    Sub()
                        For Each kutu In Application.OpenForms.Cast(Of Form)().Where(Function(x) x.GetType().Name = "MessageBoxForm").ToList()
                            kutular.Add(kutu.Text & ": " & CStr(kutu.GetType().GetField("msgbox_text", BindingFlags.Instance Or BindingFlags.NonPublic)?.GetValue(kutu)))
                            kutu.Close()
                        Next
                    End Sub
                zamanlayici.Start()
                Dim gorev = baslat()
                Dim sinir = DateTime.Now.AddSeconds(40)
                While Not (gorev.IsCompleted AndAlso (bitti Is Nothing OrElse bitti())) AndAlso DateTime.Now < sinir
                    Application.DoEvents()
                    Thread.Sleep(10)
                End While
                Assert.True(gorev.IsCompleted AndAlso (bitti Is Nothing OrElse bitti()), "The call did not finish in 40 s.")
                Return gorev.Result
            End Using
        Finally
            SynchronizationContext.SetSynchronizationContext(onceki)
        End Try
    End Function

    Private Shared Sub SetField(target As Object, name As String, value As Object)
        target.GetType().GetField(name, BindingFlags.Instance Or BindingFlags.NonPublic).SetValue(target, value)
    End Sub

End Class
