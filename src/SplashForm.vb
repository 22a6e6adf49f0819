''' <summary>
''' Açılış ekranı: My.Application ana form yüklenirken gösterir.
''' </summary>
Public Class SplashForm

    Private Sub SplashForm_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        LblVersion.Text = Form1.YAZILIMSURUMU
    End Sub

End Class
