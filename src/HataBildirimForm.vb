' Collects an error description from the user and posts it as JSON to a configured endpoint, along
' with the machine name, the user name, the assembly version and a local timestamp. The server's
' answer is then shown in a message box. The constructor picks one of two modes: normal mode
' closes only this form, while SKT1001 mode enables sending only after 50 trimmed characters and
' ends the whole application on close, on Escape or after a send attempt. The closing handler and
' the shutdown routine share _cikisTetiklendi so the exit sequence starts once. One HttpClient is
' shared by all instances.
Imports System.Net.Http
Imports System.Text
Imports System.Reflection
Imports Newtonsoft.Json

Public Class HataBildirimForm
    ''' <summary>
    ''' The app setting wins; If() falls back to the built-in address only when the setting is
    ''' absent (Nothing), not when it is an empty string.
    ''' </summary>
    Private ReadOnly PhpUrl As String = If(System.Configuration.ConfigurationManager.AppSettings("HataBildirimUrl"), "https://destek.example/destek/hatabildirimiatacad.php")
    ''' <summary>
    ''' Compared against trimmed length, so padding never counts: 49 letters plus spaces keeps
    ''' sending disabled.
    ''' </summary>
    Private Const MinimumSktKarakter As Integer = 50
    Private ReadOnly _sktModu As Boolean
    Private ReadOnly _sktTarihi As Date?
    ''' <summary>
    ''' Set by whichever exit path runs first, so FormClosing and ProgramiTamamenKapat cannot
    ''' re-enter each other; Close raises FormClosing and Application.Exit closes forms again.
    ''' </summary>
    Private _cikisTetiklendi As Boolean = False
    ''' <summary>
    ''' Shared, so the 30-second limit applies to every send; a timeout surfaces as an exception
    ''' caught by the outer Catch in BtnGonder_Click.
    ''' </summary>
    Private Shared ReadOnly _httpClient As New HttpClient() With {
        .Timeout = TimeSpan.FromSeconds(30)
    }

    Public Sub New()
        InitializeComponent()
        _sktModu = False
        _sktTarihi = Nothing
    End Sub

    Public Sub New(sktModu As Boolean, Optional sktTarihi As Date? = Nothing)
        InitializeComponent()
        _sktModu = sktModu
        _sktTarihi = sktTarihi
    End Sub

    Private Sub HataBildirimForm_Load(sender As Object, e As EventArgs) Handles Me.Load
        Me.StartPosition = FormStartPosition.CenterScreen
        If _sktModu Then
            Me.Text = "SKT1001 Kodlu Hata / Bilgi Bildirimi"
            ' Only retitles the form, and only when the box starts empty and a date was supplied;
            ' the date value itself is not shown.
            If String.IsNullOrWhiteSpace(TxtHataaciklamasi.Text) AndAlso _sktTarihi.HasValue Then
                KomutBilgiVeyaBaslikGuncelle()
            End If
            GuncelleGonderButonDurumu()
        Else
            btnGonder.Enabled = True
        End If
    End Sub

    Private Sub KomutBilgiVeyaBaslikGuncelle()
        If _sktTarihi.HasValue Then
            Me.Text = $"Hata Kodu: SKT1001 — En az {MinimumSktKarakter} karakter açıklama girin"
        End If
    End Sub

    Private Sub TxtHataaciklamasi_TextChanged(sender As Object, e As EventArgs) Handles TxtHataaciklamasi.TextChanged
        If _sktModu Then GuncelleGonderButonDurumu()
    End Sub

    Private Sub GuncelleGonderButonDurumu()
        If Not _sktModu Then
            btnGonder.Enabled = True
            Return
        End If
        ' If() guards a Nothing Text before Trim, so an empty box gives length 0 and the button
        ' stays disabled.
        Dim aciklama = If(TxtHataaciklamasi.Text, String.Empty).Trim()
        btnGonder.Enabled = aciklama.Length >= MinimumSktKarakter
    End Sub

    Private Function YazilimSurumuAl() As String
        Try
            Dim assembly = System.Reflection.Assembly.GetExecutingAssembly()
            Dim version = assembly.GetName().Version
            If version IsNot Nothing Then
                Return version.ToString()
            End If
        Catch
        End Try
        Return "1.0.0.0"
    End Function

    Private Sub HataBildirimForm_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        If e.KeyCode = Keys.Escape Then
            If _sktModu Then
                ProgramiTamamenKapat()
            Else
                Me.Close()
            End If
        End If
    End Sub

    Private Sub btnKAPAT_Click(sender As Object, e As EventArgs) Handles btnKAPAT.Click
        If _sktModu Then
            ProgramiTamamenKapat()
        Else
            Me.Close()
        End If
    End Sub

    Private Sub HataBildirimForm_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        ' Handles closes that bypass ProgramiTamamenKapat, such as the title-bar X in SKT mode;
        ' the flag is set before Application.Exit so the resulting second FormClosing does
        ' nothing.
        If _sktModu AndAlso Not _cikisTetiklendi Then
            _cikisTetiklendi = True
            Application.Exit()
        End If
    End Sub

    ''' <summary>
    ''' Shutdown escalates in three steps: close the form, ask WinForms to exit, then
    ''' Environment.Exit(0) ends the process. Each earlier step swallows exceptions so the next
    ''' still runs. The flag is set before Close so FormClosing skips its own exit.
    ''' </summary>
    Private Sub ProgramiTamamenKapat()
        If _cikisTetiklendi Then Return
        _cikisTetiklendi = True
        Try
            If Not Me.IsDisposed Then
                Me.Close()
            End If
        Catch
        End Try
        Try
            Application.Exit()
        Catch
        End Try
        Environment.Exit(0)
    End Sub

    Private Async Sub BtnGonder_Click(sender As Object, e As EventArgs) Handles btnGonder.Click
        Dim aciklama As String = If(TxtHataaciklamasi.Text, String.Empty).Trim()
        ' Repeats the button-state rule, so a click made while the enabled state is stale still
        ' cannot send a short text.
        If _sktModu Then
            If aciklama.Length < MinimumSktKarakter Then
                MessageBox.Show(
                    $"SKT1001 Hata kodu için en az {MinimumSktKarakter} karakter açıklama girmelisiniz." & vbCrLf &
                    $"Mevcut karakter sayısı: {aciklama.Length}",
                    "Uyarı",
                    MessageBoxButtons.OK,
                    MessageBoxIcon.Warning
                )
                GuncelleGonderButonDurumu()
                TxtHataaciklamasi.Focus()
                Return
            End If
        Else
            If String.IsNullOrWhiteSpace(aciklama) Then
                MessageBox.Show(
                    "Lütfen hata açıklamasını giriniz!",
                    "Uyarı",
                    MessageBoxButtons.OK,
                    MessageBoxIcon.Warning
                )
                TxtHataaciklamasi.Focus()
                Return
            End If
        End If

        ' The button is disabled and relabelled while awaiting to block double submission; Finally
        ' restores the label and recomputes the enabled state.
        btnGonder.Enabled = False
        Dim orijinalMetin As String = btnGonder.Text
        btnGonder.Text = "Gönderiliyor..."

        Dim gonderBasarili As Boolean = False

        Try
            ' In SKT mode the payload carries the fixed code string rather than the typed text;
            ' the text only gates sending.
            Dim gonderilecekAciklama As String = If(_sktModu, "Hata Kodu: SKT1001", aciklama)

            Dim veri As New Dictionary(Of String, Object) From {
                {"bilgisayarAdi", Environment.MachineName},
                {"kullaniciAdi", Environment.UserName},
                {"YazilimSurumu", YazilimSurumuAl()},
                {"ZamanDamga", DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss")},
                {"aciklama", gonderilecekAciklama}
            }
            Dim json As String = JsonConvert.SerializeObject(veri)
            Dim content As New StringContent(json, Encoding.UTF8, "application/json")

            Dim response As HttpResponseMessage = Await _httpClient.PostAsync(PhpUrl, content)

            ' The body is read before the status check so a failing server's detail can be shown.
            Dim yanit As String = Await response.Content.ReadAsStringAsync()

            If Not response.IsSuccessStatusCode Then
                MessageBox.Show(
                    "Gönderilemedi! Sunucu Hatası!" & vbCrLf &
                    "Kod: " & response.StatusCode.ToString() & vbCrLf &
                    "Detay: " & yanit,
                    "Hata",
                    MessageBoxButtons.OK,
                    MessageBoxIcon.Error
                )
                gonderBasarili = True
                ' Finally still runs, but this Return leaves the method before the closing logic
                ' at the end, so the form stays open.
                Return
            End If

            Try
                Dim yanitNesnesi = JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(yanit)
                ' A JSON true, or a nonzero number, counts as success; a missing key or false
                ' shows the raw body; a value Convert cannot handle throws into the inner Catch.
                If yanitNesnesi IsNot Nothing AndAlso yanitNesnesi.ContainsKey("success") AndAlso Convert.ToBoolean(yanitNesnesi("success")) Then
                    MessageBox.Show(
                        "Gönderildi! Hata bildiriminiz başarıyla gönderildi." & vbCrLf &
                        "En kısa sürede düzeltilecektir." & vbCrLf &
                        "Zaman ayırıp yazılımın gelişimine katkıda bulunduğunuz için minnettarız.",
                        "Teşekkürler",
                        MessageBoxButtons.OK,
                        MessageBoxIcon.Information
                    )
                Else
                    MessageBox.Show(
                        "Gönderilemedi! Sunucu başarısız yanıt döndü:" & vbCrLf & yanit,
                        "Hata",
                        MessageBoxButtons.OK,
                        MessageBoxIcon.Error
                    )
                End If
            Catch
                MessageBox.Show(
                    "Gönderilemedi! Sunucudan geçersiz yanıt geldi:" & vbCrLf & yanit,
                    "Hata",
                    MessageBoxButtons.OK,
                    MessageBoxIcon.Error
                )
            End Try
            gonderBasarili = True

        Catch ex As Exception
            MessageBox.Show(
                "Gönderilemedi! Bağlantı Hatası:" & vbCrLf & ex.Message,
                "Hata",
                MessageBoxButtons.OK,
                MessageBoxIcon.Error
            )
            gonderBasarili = True
        Finally
            ' The form may have been disposed while the request was pending, and touching its
            ' controls then would fail.
            If Not Me.IsDisposed Then
                btnGonder.Text = orijinalMetin
                GuncelleGonderButonDurumu()
            End If
        End Try

        ' Reached after a parsed response or a connection exception: SKT mode ends the process,
        ' while normal mode closes only this form.
        If _sktModu AndAlso gonderBasarili Then
            ProgramiTamamenKapat()
        ElseIf Not _sktModu Then
            Me.Close()
        End If

    End Sub

End Class
