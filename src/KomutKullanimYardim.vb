' Help dialog whose only shown behavior is closing on Button1.
Imports System.ComponentModel.Design
Public Class KomutKullanimYardim

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click

        Me.Close()

    End Sub
End Class
