' Stand-in for WelveZa's update server and support server, for trying and testing the program on
' this machine: it is not the real service. It listens on http://127.0.0.1:PORT/ only and answers
' the two addresses the program calls:
'   GET  /Welveza/Atacadguncellik.php?versiyon=V  compares V with the release given at start
'   POST /destek/hatabildirimiatacad.php           appends the posted report to the report file
' Kullanım: UpdateReportServer.exe --port 8085 --surum 1.2.0 [--link URL] [--not METİN]
'           [--tarih 2026-12-01] [--zorunlu E|H] [--rapor hata-bildirimleri.jsonl]
' In --not, "\n" starts a new line (a new bullet in the program's update box).
Imports System.IO
Imports System.Net
Imports System.Text
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Module Program

    Sub Main(args As String())
        Dim ayar As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
            {"link", ""}, {"not", ""}, {"tarih", ""}, {"zorunlu", "H"}, {"rapor", "hata-bildirimleri.jsonl"}}
        For i = 0 To args.Length - 2 Step 2
            ayar(args(i).TrimStart("-"c)) = args(i + 1)
        Next
        Dim dinleyici As New HttpListener()
        Try
            If Not ayar.ContainsKey("port") OrElse Not ayar.ContainsKey("surum") Then Throw New ArgumentException("--port ve --surum gerekli.")
            If SurumOku(ayar("surum")) Is Nothing Then Throw New ArgumentException("Geçersiz --surum: " & ayar("surum"))
            dinleyici.Prefixes.Add($"http://127.0.0.1:{CInt(ayar("port"))}/")
            dinleyici.Start()
        Catch ex As Exception
            Console.Error.WriteLine(ex.Message)
            Console.Error.WriteLine("Kullanım: UpdateReportServer.exe --port 8085 --surum 1.2.0 [--link URL] [--not METİN] [--tarih 2026-12-01] [--zorunlu E|H] [--rapor DOSYA]")
            Environment.ExitCode = 1
            Return
        End Try
        ' The first line tells a caller (the tests) that requests are now taken.
        Console.WriteLine("Dinleniyor: " & dinleyici.Prefixes.First())
        While True
            Try
                Isle(dinleyici.GetContext(), ayar)
            Catch ex As Exception
                ' A broken connection only loses its answer.
                Console.Error.WriteLine(ex.Message)
            End Try
        End While
    End Sub

    Private Sub Isle(ctx As HttpListenerContext, ayar As Dictionary(Of String, String))
        Dim durum As Integer = 200
        Dim cevap As Object
        Try
            Select Case ctx.Request.Url.AbsolutePath
                Case "/Welveza/Atacadguncellik.php"
                    cevap = GuncellemeCevabi(ctx.Request.QueryString("versiyon"), ayar)
                Case "/destek/hatabildirimiatacad.php"
                    Using okuyucu As New StreamReader(ctx.Request.InputStream, Encoding.UTF8)
                        cevap = RaporuKaydet(okuyucu.ReadToEnd(), ayar("rapor"))
                    End Using
                Case Else
                    durum = 404
                    cevap = New With {.hata = True, .mesaj = "Bulunamadı: " & ctx.Request.Url.AbsolutePath}
            End Select
        Catch ex As JsonException
            durum = 400
            cevap = New With {.success = False, .mesaj = "Geçersiz JSON: " & ex.Message}
        Catch ex As Exception
            durum = 500
            cevap = New With {.success = False, .mesaj = ex.Message}
        End Try
        Console.WriteLine($"{DateTime.Now:HH:mm:ss} {ctx.Request.HttpMethod} {ctx.Request.Url.PathAndQuery} -> {durum}")
        Dim govde = Encoding.UTF8.GetBytes(JsonConvert.SerializeObject(cevap))
        ctx.Response.StatusCode = durum
        ctx.Response.ContentType = "application/json; charset=utf-8"
        ctx.Response.ContentLength64 = govde.Length
        ctx.Response.OutputStream.Write(govde, 0, govde.Length)
        ctx.Response.Close()
    End Sub

    ''' <summary>Field names and types as the program's update check reads them.</summary>
    Private Function GuncellemeCevabi(versiyon As String, ayar As Dictionary(Of String, String)) As Object
        If String.IsNullOrWhiteSpace(versiyon) Then Return New With {.hata = True, .mesaj = "versiyon parametresi eksik."}
        Dim istemci = SurumOku(versiyon)
        If istemci Is Nothing Then Return New With {.hata = True, .mesaj = "Geçersiz versiyon: " & versiyon}
        Return New With {
            .guncel = istemci >= SurumOku(ayar("surum")),
            .versiyon = ayar("surum"),
            .link = ayar("link"),
            .mesaj = ayar("not").Replace("\n", vbCrLf),
            .zorunlu = ayar("zorunlu").Trim().Equals("E", StringComparison.OrdinalIgnoreCase),
            .tarih = ayar("tarih")}
    End Function

    ''' <summary>
    ''' Reads "2.4.1", "v2.4" or "2.4.1+abc" as a four-part version, missing parts being 0, so 2.4
    ''' equals 2.4.0.0. Nothing when the text does not start with a number.
    ''' </summary>
    Private Function SurumOku(metin As String) As Version
        Dim rakamlar = New String(metin.Trim().TrimStart("v"c, "V"c).TakeWhile(Function(c) Char.IsDigit(c) OrElse c = "."c).ToArray())
        If rakamlar.Trim("."c) = "" Then Return Nothing
        Dim parcalar = rakamlar.Split({"."c}, StringSplitOptions.RemoveEmptyEntries).Concat({"0", "0", "0", "0"}).Take(4)
        Dim surum As Version = Nothing
        Version.TryParse(String.Join(".", parcalar), surum)
        Return surum
    End Function

    ''' <summary>One JSON line per report, as posted plus the time it arrived.</summary>
    Private Function RaporuKaydet(govde As String, dosya As String) As Object
        Dim rapor = JObject.Parse(govde)
        If String.IsNullOrWhiteSpace(rapor.Value(Of String)("aciklama")) Then Return New With {.success = False, .mesaj = "aciklama boş olamaz."}
        rapor("alindi") = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss")
        File.AppendAllText(dosya, rapor.ToString(Formatting.None) & Environment.NewLine, New UTF8Encoding(False))
        Return New With {.success = True, .mesaj = "Bildirim kaydedildi."}
    End Function

End Module
