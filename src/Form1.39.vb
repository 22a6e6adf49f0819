' Checks a remote server for a newer release of the application and tells the user the result. The
' running version goes out as a query parameter, and the JSON reply is read field by field into
' local variables. The reply leads to one of three outcomes: the server rejected the request, the
' software is current, or a newer version exists and the user is asked whether to open the
' download page. The silent-mode flag suppresses the wait cursor and most dialogs, but the status
' label is updated in every outcome except a server rejection. The result is True only when the
' server reports that the running version is not current.
Imports System.Threading
Imports System.Drawing.Drawing2D
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Text.Json

Partial Public Class Form1
    Inherits Form

    ''' <summary>
    ''' Read from the application configuration file; if the key is absent this is Nothing, and the
    ''' request falls back to the built-in address.
    ''' </summary>
    Private ReadOnly GuncellemeUrl As String = System.Configuration.ConfigurationManager.AppSettings("GuncellemeUrl")

    ' ----------------------------
    ' ---------- GÜNCELLEME ----------
    ' ----------------------------
    Public Async Function CheckForUpdatesAsync(sessizMod As Boolean, Optional guncelIseBildir As Boolean = True) As Task(Of Boolean)

        ' Saved unconditionally, but the Finally block restores it only in non-silent mode, which
        ' is the only mode in which it is changed.
        Dim oldCursor As Cursor = Me.Cursor

        If Not sessizMod Then
            Me.Cursor = Cursors.WaitCursor
            KomutAdiToolStripStatusLabel1.Text = "Güncellemeler kontrol ediliyor..."
        End If

        Try
            ' Keeps only the text before the first space, so a version such as "1.4.2 beta" is
            ' sent as "1.4.2".
            Dim mevcutSurum As String = Application.ProductVersion.Split(" "c)(0).Trim()
            Dim url As String = If(GuncellemeUrl, "https://updates.example/Welveza/Atacadguncellik.php") & "?versiyon=" & Uri.EscapeDataString(mevcutSurum)

            Dim jsonSonuc As String

            ' ── Sunucudan JSON cevabı al ───────────────────────────────────
            Using client As New System.Net.Http.HttpClient()
                ' When this expires, the request fails with TaskCanceledException, which is
                ' handled as a timeout below.
                client.Timeout = TimeSpan.FromSeconds(15)
                client.DefaultRequestHeaders.UserAgent.ParseAdd("WelveZa-Updater/1.0")
                ' A non-success HTTP status throws HttpRequestException, so it is reported as a
                ' connection error rather than parsed.
                jsonSonuc = Await client.GetStringAsync(url)
            End Using

            ' ── JSON parse ────────────────────────────────────────────────
            Dim guncel As Boolean = False
            Dim yeniSurum As String = ""
            Dim indirmeLinki As String = ""
            Dim mesaj As String = ""
            Dim zorunlu As Boolean = False
            Dim tarih As String = ""

            Using doc As JsonDocument = JsonDocument.Parse(jsonSonuc)
                Dim root As JsonElement = doc.RootElement

                ' Only the presence of "hata" is tested, not its value; the method then returns
                ' False in both modes, and only non-silent mode shows the message.
                If root.TryGetProperty("hata", Nothing) Then
                    Dim hataMesaji As String = ""
                    If root.TryGetProperty("mesaj", Nothing) Then hataMesaji = root.GetProperty("mesaj").GetString()
                    If Not sessizMod Then
                        MessageBox.Show("Sunucu isteği reddetti:" & vbCrLf & hataMesaji, "Güncelleme Kontrolü", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    End If
                    Return False
                End If

                ' Every field is optional, and a missing field keeps its default. A field of the
                ' wrong JSON kind, such as "guncel" sent as a string, throws
                ' InvalidOperationException and reaches the general handler, not the JsonException
                ' one.
                If root.TryGetProperty("guncel", Nothing) Then guncel = root.GetProperty("guncel").GetBoolean()
                If root.TryGetProperty("versiyon", Nothing) Then yeniSurum = root.GetProperty("versiyon").GetString()
                If root.TryGetProperty("link", Nothing) Then indirmeLinki = root.GetProperty("link").GetString()
                If root.TryGetProperty("mesaj", Nothing) Then mesaj = root.GetProperty("mesaj").GetString()
                If root.TryGetProperty("zorunlu", Nothing) Then zorunlu = root.GetProperty("zorunlu").GetBoolean()
                If root.TryGetProperty("tarih", Nothing) Then tarih = root.GetProperty("tarih").GetString()
            End Using

            ' ── SONUÇ ─────────────────────────────────────────────────────
            If guncel Then
                ' Even when this dialog is skipped, the status label below is still updated.
                If guncelIseBildir AndAlso Not sessizMod Then
                    MessageBox.Show("Yazılımınız güncel." & vbCrLf & vbCrLf &
                    "Mevcut sürüm : v" & mevcutSurum,
                    "Güncelleme Kontrolü", MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If
                KomutAdiToolStripStatusLabel1.Text = $"Güncelleme: Güncel (v{mevcutSurum})"
                Return False
            End If

            ' Yeni sürüm mevcut
            KomutAdiToolStripStatusLabel1.Text = $"Güncelleme: Yeni sürüm mevcut (v{yeniSurum})"

            Dim tamMesaj As String = "⚠ YENİ SÜRÜM MEVCUT ⚠" & vbCrLf & vbCrLf &
                                     "Sizin sürümünüz : v" & mevcutSurum & "  ← eski" & vbCrLf &
                                     "Sunucudaki sürüm : v" & yeniSurum & "  ← yeni" & vbCrLf
            If zorunlu Then tamMesaj &= vbCrLf & "🔴 BU GÜNCELLEME ZORUNLUDUR." & vbCrLf & "Devam etmek için indirmeniz gerekir."
            ' Each CRLF-separated line gets a bullet, so "a" CRLF "b" becomes "• a" CRLF "• b";
            ' lines separated by a bare LF stay unbulleted.
            If Not String.IsNullOrEmpty(mesaj) Then tamMesaj &= vbCrLf & vbCrLf & "Yenilikler:" & vbCrLf & "• " & mesaj.Replace(vbCrLf, vbCrLf & "• ")
            If Not String.IsNullOrEmpty(tarih) Then tamMesaj &= vbCrLf & vbCrLf & "Yayın tarihi: " & tarih
            tamMesaj &= vbCrLf & vbCrLf & "İndirme sayfasını açmak ister misiniz?"

            ' A mandatory update uses OK/Cancel instead of Yes/No, and the next assignment maps
            ' either confirming button to the same flag.
            Dim mesajButonlar As MessageBoxButtons = If(zorunlu, MessageBoxButtons.OKCancel, MessageBoxButtons.YesNo)
            Dim cevap As DialogResult = MessageBox.Show(tamMesaj,
                                                        If(zorunlu, "ZORUNLU GÜNCELLEME", "Güncelleme Mevcut"),
                                                        mesajButonlar,
                                                        If(zorunlu, MessageBoxIcon.Warning, MessageBoxIcon.Question))

            Dim kullaniciEvet As Boolean = If(zorunlu, (cevap = DialogResult.OK), (cevap = DialogResult.Yes))

            Dim indirmeUri As Uri = Nothing
            ' Only absolute http or https links pass, so other schemes are never handed to the
            ' shell.
            Dim linkGecerli As Boolean = Uri.TryCreate(indirmeLinki, UriKind.Absolute, indirmeUri) AndAlso
                                         (indirmeUri.Scheme = Uri.UriSchemeHttps OrElse indirmeUri.Scheme = Uri.UriSchemeHttp)

            If kullaniciEvet AndAlso Not String.IsNullOrEmpty(indirmeLinki) AndAlso linkGecerli Then
                Try
                    Dim psi As New ProcessStartInfo(indirmeUri.AbsoluteUri) With {.UseShellExecute = True}
                    Process.Start(psi)
                    KomutAdiToolStripStatusLabel1.Text = $"Güncelleme indiriliyor (v{yeniSurum})"
                    ' The application exits only after the page opened successfully; if the user
                    ' cancels a mandatory update, the method still returns True and the program
                    ' keeps running.
                    If zorunlu Then Application.Exit()
                Catch ex As Exception
                    MessageBox.Show("İndirme bağlantısı açılamadı:" & vbCrLf & ex.Message,
                                         "Hata", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                End Try
            End If

            ' Reached whenever a newer version was reported, whatever the user chose and whether
            ' or not the link could be opened.
            Return True

        Catch ex As System.Net.Http.HttpRequestException
            If Not sessizMod Then

                MessageBox.Show("Güncelleme sunucusuna bağlanılamadı." & vbCrLf & vbCrLf &
                                          "İnternet bağlantınızı kontrol edin.",
                                          "Bağlantı Hatası", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End If

            KomutAdiToolStripStatusLabel1.Text = "Güncelleme: Bağlantı hatası"

            Return False


        Catch ex As System.Threading.Tasks.TaskCanceledException
            ' The request's timeout surfaces here rather than as HttpRequestException.
            If Not sessizMod Then
                MessageBox.Show("Güncelleme sunucusu yanıt vermedi. Daha sonra tekrar deneyin.",
                                      "Zaman Aşımı", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End If

            KomutAdiToolStripStatusLabel1.Text = "Güncelleme: Zaman aşımı"
            Return False


        Catch ex As System.Text.Json.JsonException
            If Not sessizMod Then
                MessageBox.Show("Sunucudan geçersiz yanıt alındı.",
                                  "Sunucu Yanıt Hatası", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End If

            KomutAdiToolStripStatusLabel1.Text = "Güncelleme: Geçersiz yanıt"

            Return False


        Catch ex As Exception
            ' Catches anything not handled above, including failures to open the download link
            ' that escape the inner handler and invalid field types in the reply.
            If Not sessizMod Then
                MessageBox.Show("Güncelleme kontrolü sırasında hata:" & vbCrLf & ex.Message,
                        "Hata", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If

            KomutAdiToolStripStatusLabel1.Text = "Güncelleme: Hata"

            Return False

        Finally
            ' Runs on every return path, including the early return for a server rejection.
            If Not sessizMod Then Me.Cursor = oldCursor
        End Try
    End Function

    ''' <summary>
    ''' Explicit Integer values fix the number behind each member: 0 for None, 1 for Cut, 2 for
    ''' Copy.
    ''' </summary>
    Private Enum ClipboardSourceType As Integer
        None = 0
        Cut = 1
        Copy = 2
    End Enum

End Class
