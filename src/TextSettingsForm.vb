''' <summary>
''' A dialog for editing text settings. The caller sets the public properties before showing it, and
''' Load copies them into the controls, clamping numbers into each control's range. OK writes the
''' control values back into the properties and returns DialogResult.OK. Cancel returns
''' DialogResult.Cancel and leaves the properties unchanged. The height field is built in code at
''' load time, not in the designer, and is positioned relative to NumericFontSize.
''' </summary>
Public Class TextSettingsForm

    ' Kullanıcı seçimlerini taşıyan özellikler
    Public Property FontFamily As String = "Arial"
    Public Property FontSize As Single = 0.12F
    Public Property FontStyle As FontStyle = FontStyle.Regular
    Public Property Alignment As TextEntity.TextAlignment = TextEntity.TextAlignment.MiddleLeft
    Public Property TextHeight As Single = 0.15F

    Private NumericTextHeight As NumericUpDown

    ' Form yüklendiğinde ComboBox'ları ve NumericUpDown'u doldur, varsayılan değerleri yükle
    Private Sub TextSettingsForm_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' The check keeps the label and the height field from being created twice for the same
        ' form instance.
        If NumericTextHeight Is Nothing Then
            ' The label sits 110 px left of NumericFontSize and 12 px below it, so it lines up
            ' beside the new field, which is placed 10 px below.
            Dim lbl As New Label With {
                .Text = "Yükseklik (m):",
                .Location = New Point(NumericFontSize.Left - 110, NumericFontSize.Bottom + 12),
                .Size = New Size(100, 22),
                .TextAlign = ContentAlignment.MiddleRight
            }
            Controls.Add(lbl)

            ' TextHeight is clamped to 0.01–10 before it is assigned, because NumericUpDown throws
            ' when Value is outside Minimum–Maximum. For example, 25 becomes 10 and 0 becomes
            ' 0.01.
            NumericTextHeight = New NumericUpDown With {
                .Name = "NumericTextHeight",
                .Location = New Point(NumericFontSize.Left, NumericFontSize.Bottom + 10),
                .Size = NumericFontSize.Size,
                .Minimum = 0.01D,
                .Maximum = 10D,
                .DecimalPlaces = 3,
                .Increment = 0.05D,
                .Value = CDec(Math.Max(0.01R, Math.Min(10R, CDbl(TextHeight))))
            }
            Controls.Add(NumericTextHeight)
        End If

        ' Sistemde yüklü yazı tiplerini al
        Dim fonts() As String = System.Drawing.FontFamily.Families.Select(Function(f) f.Name).OrderBy(Function(n) n).ToArray()
        ' The list holds installed font family names sorted alphabetically, so the fallback at
        ' index 0 is the first name in that order.
        ComboBoxFontFamily.Items.Clear()
        ComboBoxFontFamily.Items.AddRange(fonts)
        ' DropDownList lets the user pick only from the listed items.
        ComboBoxFontFamily.DropDownStyle = ComboBoxStyle.DropDownList

        ' Font style için sabit liste
        ComboBoxFontStyle.Items.Clear()
        ' GetNames returns single flag names ordered by value, with Regular first. A combined
        ' style such as Bold Or Italic gives "Bold, Italic", which matches no item, so the
        ' fallback below selects Regular.
        ComboBoxFontStyle.Items.AddRange(System.Enum.GetNames(GetType(FontStyle)))
        ComboBoxFontStyle.DropDownStyle = ComboBoxStyle.DropDownList

        ' Alignment için sabit liste
        ComboBoxAlignment.Items.Clear()
        ComboBoxAlignment.Items.AddRange(System.Enum.GetNames(GetType(TextEntity.TextAlignment)))
        ComboBoxAlignment.DropDownStyle = ComboBoxStyle.DropDownList

        ' Mevcut değerlerle ComboBox ve NumericUpDown'u doldur
        If Not String.IsNullOrEmpty(FontFamily) AndAlso fonts.Contains(FontFamily) Then
            ComboBoxFontFamily.SelectedItem = FontFamily
        ElseIf fonts.Length > 0 Then
            ComboBoxFontFamily.SelectedIndex = 0
        End If

        ' The range is set before Value so the clamped value always fits. The property default of
        ' 0.12 becomes 4 here.
        NumericFontSize.Minimum = 4
        NumericFontSize.Maximum = 500
        NumericFontSize.DecimalPlaces = 1
        NumericFontSize.Value = CDec(Math.Max(4, Math.Min(500, FontSize)))

        ComboBoxFontStyle.SelectedItem = FontStyle.ToString()
        If ComboBoxFontStyle.SelectedIndex < 0 AndAlso ComboBoxFontStyle.Items.Count > 0 Then ComboBoxFontStyle.SelectedIndex = 0

        ComboBoxAlignment.SelectedItem = Alignment.ToString()
        If ComboBoxAlignment.SelectedIndex < 0 AndAlso ComboBoxAlignment.Items.Count > 0 Then ComboBoxAlignment.SelectedIndex = 0

        ' This sets the range and the clamped value whether or not the block above has just
        ' created the control.
        If Not NumericTextHeight Is Nothing Then
            NumericTextHeight.Minimum = 0.01D
            NumericTextHeight.Maximum = 10D
            NumericTextHeight.DecimalPlaces = 3
            NumericTextHeight.Increment = 0.05D
            NumericTextHeight.Value = CDec(Math.Max(0.01R, Math.Min(10R, CDbl(TextHeight))))
        End If
    End Sub

    ' OK butonuna tıklanınca seçimleri özelliklere aktar ve formu kapat
    Private Sub ButtonOK_Click(sender As Object, e As EventArgs) Handles ButtonOK.Click
        If ComboBoxFontFamily.SelectedItem IsNot Nothing Then
            FontFamily = ComboBoxFontFamily.SelectedItem.ToString()
        ElseIf Not String.IsNullOrWhiteSpace(ComboBoxFontFamily.Text) Then
            FontFamily = ComboBoxFontFamily.Text
        End If
        ' The value comes from the control, so it is always within 4–500.
        FontSize = CSng(NumericFontSize.Value)
        ' Enum.Parse reverses the ToString used in Load, turning the selected name back into its
        ' enum value.
        If ComboBoxFontStyle.SelectedItem IsNot Nothing Then FontStyle = CType([Enum].Parse(GetType(FontStyle), ComboBoxFontStyle.SelectedItem.ToString()), FontStyle)
        If ComboBoxAlignment.SelectedItem IsNot Nothing Then Alignment = CType([Enum].Parse(GetType(TextEntity.TextAlignment), ComboBoxAlignment.SelectedItem.ToString()), TextEntity.TextAlignment)
        If Not NumericTextHeight Is Nothing Then TextHeight = CSng(NumericTextHeight.Value)

        ' The caller should read the properties only when ShowDialog returns OK.
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub

    ' Cancel butonuna tıklanırsa formu kapat
    Private Sub ButtonCancel_Click(sender As Object, e As EventArgs) Handles ButtonCancel.Click
        ' No property is written, so the caller still holds the values it set before showing the
        ' form.
        Me.DialogResult = DialogResult.Cancel
        Me.Close()
    End Sub
End Class
