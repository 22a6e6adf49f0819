''' <summary>
''' Fills an about dialog on load with version, license email, runtime and build details, and opens
''' contact links through the shell. Link clicks go through one helper that reports failures in a
''' message box.
''' </summary>
Public Class AboutForm
    Inherits System.Windows.Forms.Form
    Private Shared ReadOnly lisansSahibi As String = "beta-tester"

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub AboutForm_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' A missing or unloadable icon resource is ignored, so the picture box stays empty.
        Try
            PicIcon.Image = My.Resources.WelveZa2D
        Catch
        End Try

        LblVersion.Text = Form1.YAZILIMSURUMU
        LblOwnerVal.Text = My.Forms.Form1.LisansEposta
        LblFrameworkVal.Text = ".NET " & Environment.Version.ToString()
        ' The build stamp is the executable's last-write time as eight digits (year, month, day).
        LblBuild.Text = "Build: " & System.IO.File.GetLastWriteTime(Application.ExecutablePath).ToString("yyyyMMdd")
        LblFrameworkBottom.Text = System.Runtime.InteropServices.RuntimeInformation.FrameworkDescription
        LblCopyright.Text = $"© {Date.Now.Year} WelveZa. Tüm hakları saklıdır."
    End Sub

    Private Sub LnkEmail_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles LnkEmail.LinkClicked
        OpenUrl("mailto:destek@ornekstudyo.example")
    End Sub

    Private Sub LnkWeb_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles LnkWeb.LinkClicked
        OpenUrl("https://www.ornekstudyo.example")
    End Sub

    Private Sub OpenUrl(url As String)
        Try
            ' UseShellExecute lets the operating system pick the default handler for mailto and
            ' https targets.
            Process.Start(New ProcessStartInfo(url) With {.UseShellExecute = True})
        Catch ex As Exception
            ' Errors are shown as a warning rather than thrown.
            MessageBox.Show($"Bağlantı açılamadı:{vbCrLf}{url}{vbCrLf}{vbCrLf}{ex.Message}",
                            "Hata", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub
End Class
