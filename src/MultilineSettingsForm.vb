' A settings dialog that edits an offset distance and a line count through two text boxes. Load
' copies the current property values into the boxes. OK runs ValidateInputs, parses the text back
' into the properties and sets DialogResult to OK before closing, while Cancel leaves DialogResult
' at Cancel, so callers read these properties after the form closes.
Imports System.Globalization

Public Class MultilineSettingsForm


    Public Property OffsetDistance As Single = 0.2F
    Public Property NumberOfLines As Integer = 2
    Public Property DialogResult As DialogResult = Windows.Forms.DialogResult.Cancel
    Private Sub MultilineSettingsForm_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        ' Invariant culture keeps '.' as the separator, so the default 0.2 shows as "0.20".
        txtOffset.Text = OffsetDistance.ToString("F2", System.Globalization.CultureInfo.InvariantCulture)


        txtLines.Text = NumberOfLines.ToString()


    End Sub

    Private Sub BtnOK_Click(sender As Object, e As EventArgs) Handles BtnOK.Click


        If ValidateInputs() Then


            ' ValidateInputs has already parsed the same text, so Parse here does not throw;
            ' replacing ',' with '.' turns "0,5" into 0.5.
            OffsetDistance = Single.Parse(txtOffset.Text.Replace(","c, "."c), CultureInfo.InvariantCulture)

            NumberOfLines = Integer.Parse(txtLines.Text)
            DialogResult = Windows.Forms.DialogResult.OK
            Me.Close()
        End If

    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub
    Private Function ValidateInputs() As Boolean

        ' Offset Distance validasyonu
        Dim offsetValue As Single
        ' Both ',' and '.' are accepted as the decimal separator, matching the key filter on this
        ' box.
        If Not Single.TryParse(txtOffset.Text.Replace(","c, "."c), NumberStyles.Float Or NumberStyles.AllowThousands, CultureInfo.InvariantCulture, offsetValue) Then
            MessageBox.Show("Çizgiler arası geçerli bir sayı olmalıdır!", "Hata",
                           MessageBoxButtons.OK, MessageBoxIcon.Error)
            txtOffset.Focus()
            Return False
        End If

        ' Zero and negative values are rejected; the key filter blocks typing '-', but pasted text
        ' still reaches this check.
        If offsetValue <= 0 Then
            MessageBox.Show("Çizgiler arası 0'dan büyük olmalıdır!", "Hata",
                           MessageBoxButtons.OK, MessageBoxIcon.Error)
            txtOffset.Focus()
            Return False
        End If

        ' Numaric validasyon
        Dim lineSayisi As String = txtLines.Text
        Dim lineCount As Integer = 0

        If Not Integer.TryParse(lineSayisi, lineCount) Then
            MessageBox.Show("Çizgi sayısı geçerli bir tam sayı olmalıdır!", "Hata",
                           MessageBoxButtons.OK, MessageBoxIcon.Error)
            txtLines.Focus()
            Return False
        End If

        Dim lineTotal As Integer = Integer.Parse(txtLines.Text)
        ' The range is inclusive, so "1" and "10" pass while "0" and "11" fail.
        If lineTotal < 1 OrElse lineTotal > 10 Then
            MessageBox.Show("Çizgi sayısı 1-10 arasında olmalıdır!", "Hata",
                           MessageBoxButtons.OK, MessageBoxIcon.Error)
            txtLines.Focus()
            Return False
        End If

        Return True
    End Function

    Private Sub txtOffset_KeyPress(sender As Object, e As KeyPressEventArgs) Handles txtOffset.KeyPress
        ' Sadece rakamlar, backspace ve ondalık ayraçları kabul et
        If Not Char.IsDigit(e.KeyChar) AndAlso e.KeyChar <> "." AndAlso e.KeyChar <> "," AndAlso e.KeyChar <> Chr(8) Then
            ' Setting Handled drops the key; Chr(8) is backspace, so deleting still works.
            e.Handled = True
        End If
    End Sub

    Private Sub txtLines_KeyPress(sender As Object, e As KeyPressEventArgs) Handles txtLines.KeyPress
        ' Sadece rakamlar ve backspace kabul et
        If Not Char.IsDigit(e.KeyChar) AndAlso e.KeyChar <> Chr(8) Then
            e.Handled = True
        End If
    End Sub
End Class
