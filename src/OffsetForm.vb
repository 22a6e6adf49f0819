' Shows a small fixed dialog that asks for a positive offset distance and exposes it through
' OffsetDistance. The constructor builds the controls and fills the textbox from the property's
' default. Key filtering limits typing to digits, one decimal point and backspace. The OK click
' handler parses the text and holds the dialog open until the value is valid, so a caller reads
' OffsetDistance after an OK result.
Imports System.Globalization

Public Class OffsetForm
    Inherits Form

    ' Controls
    Private WithEvents txtDistance As New TextBox()
    Private WithEvents btnOK As New Button()
    Private WithEvents btnCancel As New Button()

    ' Public property to get the offset distance
    Public Property OffsetDistance As Single = 10.0F

    Public Sub New()
        InitializeForm()
    End Sub

    Private Sub InitializeForm()
        ' Form properties
        Me.Text = "Offset Mesafesi"
        Me.Size = New Size(300, 150)
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.MaximizeBox = False
        Me.MinimizeBox = False

        ' Label
        Dim lblPrompt As New Label() With {
            .Text = "Offset Mesafesini Girin:",
            .Location = New Point(20, 20),
            .Size = New Size(200, 20),
            .Font = New Font("Arial", 10, FontStyle.Bold)
        }

        Dim lblDistance As New Label() With {
            .Text = "Mesafe:",
            .Location = New Point(20, 50),
            .Size = New Size(60, 20)
        }

        ' Distance textbox
        txtDistance.Location = New Point(90, 48)
        txtDistance.Size = New Size(100, 20)
        ' Formatting with the invariant culture matches the invariant parse in ValidateInput, so
        ' the default 10 shows as 10.00 and parses back whatever the machine's decimal separator
        ' is. This runs in the constructor, so setting OffsetDistance afterwards does not change
        ' the box.
        txtDistance.Text = OffsetDistance.ToString("F2", CultureInfo.InvariantCulture)
        txtDistance.SelectAll()

        ' OK Button
        btnOK.Text = "Tamam"
        btnOK.Location = New Point(70, 80)
        btnOK.Size = New Size(75, 25)
        btnOK.DialogResult = DialogResult.OK

        ' Cancel Button
        btnCancel.Text = "İptal"
        btnCancel.Location = New Point(155, 80)
        btnCancel.Size = New Size(75, 25)
        btnCancel.DialogResult = DialogResult.Cancel

        ' Add controls to form
        Me.Controls.AddRange(New Control() {lblPrompt, lblDistance, txtDistance, btnOK, btnCancel})

        ' Set default buttons
        Me.AcceptButton = btnOK
        Me.CancelButton = btnCancel
    End Sub

    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        If ValidateInput() Then
            Me.DialogResult = DialogResult.OK
            Me.Close()
        Else
            ' The button's DialogResult of OK is applied to the form before Click fires, so it
            ' must be reset to None here or the dialog would close with the invalid value; Enter
            ' takes the same path through AcceptButton.
            Me.DialogResult = DialogResult.None
            MessageBox.Show("Geçersiz mesafe değeri! Lütfen pozitif bir sayı girin.",
                          "Hata", MessageBoxButtons.OK, MessageBoxIcon.Error)
            txtDistance.Focus()
            txtDistance.SelectAll()
        End If
    End Sub

    Private Function ValidateInput() As Boolean
        Dim distance As Single
        ' Empty text, a lone point, zero and anything unparseable all return False and leave
        ' OffsetDistance as it was; "2.5" stores 2.5, while "0" is rejected.
        If Single.TryParse(txtDistance.Text, NumberStyles.Float, CultureInfo.InvariantCulture, distance) Then
            If distance > 0 Then
                OffsetDistance = distance
                Return True
            End If
        End If
        Return False
    End Function

    Private Sub OffsetForm_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        txtDistance.Focus()
        txtDistance.SelectAll()
    End Sub

    ' Handle key input in textbox
    Private Sub txtDistance_KeyPress(sender As Object, e As KeyPressEventArgs) Handles txtDistance.KeyPress
        ' Allow only numbers, decimal point, and backspace
        If Not Char.IsDigit(e.KeyChar) AndAlso e.KeyChar <> "."c AndAlso e.KeyChar <> ControlChars.Back Then
            e.Handled = True
        End If

        ' Only allow one decimal point
        If e.KeyChar = "."c AndAlso txtDistance.Text.Remove(txtDistance.SelectionStart, txtDistance.SelectionLength).Contains(".") Then
            ' The selected text is removed before looking for a point, so typing one over a
            ' selection that holds the only point is allowed: in "1.5" with ".5" selected the
            ' remainder "1" has none and the key goes through.
            e.Handled = True
        End If
    End Sub

End Class
