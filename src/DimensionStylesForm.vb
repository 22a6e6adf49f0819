' Edits the dimension styles held by DimensionStyleManager, showing lengths in the unit chosen by
' CurrentUnit while the styles keep them in metres. Selecting a list entry copies that style into
' the controls through StiliFormaYukle. Every later edit writes straight back into the selected
' style object through Kaydet, so there is no separate apply step and closing with Cancel does not
' undo edits. The _yukleniyor flag turns those write-backs off while the controls are being
' filled. OK makes the edited style active, calls JsonSettingsManager.Save and repaints the main
' form's canvas.
Imports System.Globalization

Public Class DimensionStylesForm

    ''' <summary>
    ''' Holds the style currently shown in the controls, which every write in Kaydet targets. It
    ''' stays Nothing until the list first gets a selection, so change events raised during Load
    ''' write nothing.
    ''' </summary>
    Private _suankiStil As DimensionStyle = Nothing
    ''' <summary>
    ''' True only while StiliFormaYukle fills the controls. Kaydet checks it so that setting the
    ''' first field does not copy the other fields, which still hold the previous style's values,
    ''' into the newly selected style.
    ''' </summary>
    Private _yukleniyor As Boolean = False

    ' 1 birim = 1 metre; görüntülenecek birim
    Public Property CurrentUnit As Form1.DrawingUnits = Form1.DrawingUnits.Meters

    ' ── Dönüşüm yardımcıları ──────────────────────────────────────────────

    Private Function MToDisplay(ByVal mValue As Single) As Single
        ' Converts a stored metre value to the display unit. For example, 0.0025 m becomes 2.5 in
        ' Millimeters and 0.0254 m becomes 1 in Inches; an unlisted unit shows metres unchanged.
        Select Case CurrentUnit
            Case Form1.DrawingUnits.Millimeters : Return mValue * 1000
            Case Form1.DrawingUnits.Centimeters : Return mValue * 100
            Case Form1.DrawingUnits.Meters : Return mValue
            Case Form1.DrawingUnits.Inches : Return mValue / 0.0254F
            Case Form1.DrawingUnits.Feet : Return mValue / 0.3048F
            Case Else : Return mValue
        End Select
    End Function

    ''' <summary>
    ''' Inverse of MToDisplay, so a value loaded and saved untouched returns to the same metre
    ''' amount up to Single rounding; 2.5 in Millimeters gives 0.0025 m.
    ''' </summary>
    Private Function DisplayToM(ByVal value As Single) As Single
        Select Case CurrentUnit
            Case Form1.DrawingUnits.Millimeters : Return value / 1000
            Case Form1.DrawingUnits.Centimeters : Return value / 100
            Case Form1.DrawingUnits.Meters : Return value
            Case Form1.DrawingUnits.Inches : Return value * 0.0254F
            Case Form1.DrawingUnits.Feet : Return value * 0.3048F
            Case Else : Return value
        End Select
    End Function

    ''' <summary>
    ''' Used only for the window caption; an unlisted unit yields an empty suffix.
    ''' </summary>
    Private Function UnitAbbr() As String
        Select Case CurrentUnit
            Case Form1.DrawingUnits.Millimeters : Return "mm"
            Case Form1.DrawingUnits.Centimeters : Return "cm"
            Case Form1.DrawingUnits.Meters : Return "m"
            Case Form1.DrawingUnits.Inches : Return "in"
            Case Form1.DrawingUnits.Feet : Return "ft"
            Case Else : Return ""
        End Select
    End Function

    ''' <summary>
    ''' The default combo selections set here raise SelectedIndexChanged, but Kaydet ignores them
    ''' because no style is selected yet, and loading a style replaces them.
    ''' </summary>
    Private Sub DimensionStylesForm_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' H Align kutusu
        CmbHAlign.Items.Clear()
        CmbHAlign.Items.AddRange(New Object() {"Left", "Center", "Right"})
        CmbHAlign.SelectedIndex = 1

        ' V Align kutusu
        CmbVAlign.Items.Clear()
        CmbVAlign.Items.AddRange(New Object() {"Top", "Center", "Bottom"})
        CmbVAlign.SelectedIndex = 0

        ' Precision kutusu
        CmbPrecision.Items.Clear()
        CmbPrecision.Items.AddRange(New Object() {"0", "1", "2", "3", "4", "5", "6"})
        CmbPrecision.SelectedIndex = 2

        ' Yazı stil kutusu
        CmbTextStyle.Items.Clear()
        For Each ts As TextStyle In TextStyleManager.Instance.Styles
            CmbTextStyle.Items.Add(ts)
        Next
        CmbTextStyle.DisplayMember = "Name"

        ' Numeric input validation: sadece rakam, nokta ve virgül
        For Each t As TextBox In {TxtTextHeight, TxtArrowSize, TxtTextGap, TxtExtGap, TxtExtExtend, TxtScale}
            ' Only keystrokes are filtered, so text such as "1.2.3" can still be typed;
            ' ParsePositive then falls back to its default.
            AddHandler t.KeyPress, AddressOf NumericTextBox_KeyPress
        Next

        Me.Text = $"Ölçü Stilleri — Aktif Birim: {UnitAbbr()}"

        ' Liste doldur
        YenileStilListesi()

        ' Aktif stili seç
        Dim aktif = DimensionStyleManager.Instance.ActiveStyle
        ' The active style is matched by Name rather than by reference. If no name matches,
        ' nothing is selected and the controls keep their defaults.
        If aktif IsNot Nothing Then
            For i As Integer = 0 To LstStyles.Items.Count - 1
                If DirectCast(LstStyles.Items(i), DimensionStyle).Name = aktif.Name Then
                    LstStyles.SelectedIndex = i
                    Exit For
                End If
            Next
        ElseIf LstStyles.Items.Count > 0 Then
            LstStyles.SelectedIndex = 0
        End If
    End Sub

    Private Sub NumericTextBox_KeyPress(sender As Object, e As KeyPressEventArgs)
        ' Kontrol tuşlarına (Backspace, Delete, Enter vs.) izin ver
        If Char.IsControl(e.KeyChar) Then Return
        ' Rakamlara izin ver
        If Char.IsDigit(e.KeyChar) Then Return
        ' Nokta ve virgüle izin ver (ondalık ayracı olarak)
        If e.KeyChar = "."c OrElse e.KeyChar = ","c Then Return
        ' Diğer tüm karakterleri engelle
        e.Handled = True
    End Sub

    Private Function ParsePositive(ByVal text As String, ByVal minValue As Single,
                                   ByVal defaultValue As Single) As Single
        ' Boş veya geçersiz değerlerde default, < min değerlerde min döndürür.
        If String.IsNullOrWhiteSpace(text) Then Return defaultValue
        ' Commas become dots and parsing uses the invariant culture, so "1,5" and "1.5" both read
        ' as 1.5 whatever the system locale.
        Dim cleaned As String = text.Trim().Replace(",", ".")
        Dim v As Single
        If Single.TryParse(cleaned, NumberStyles.Float, CultureInfo.InvariantCulture, v) Then
            ' With minValue 1E-5, an entry of "0" returns 1E-5 instead of zero; with minValue 0
            ' the value 0 itself is accepted.
            If v < minValue Then Return minValue
            Return v
        End If
        Return defaultValue
    End Function

    ''' <summary>
    ''' Rebuilding clears the list first, which drops the selection. LstStyles_SelectedIndexChanged
    ''' ignores that empty selection, so callers reselect an item themselves.
    ''' </summary>
    Private Sub YenileStilListesi()
        LstStyles.Items.Clear()
        For Each s As DimensionStyle In DimensionStyleManager.Instance.Styles
            LstStyles.Items.Add(s)
        Next
        LstStyles.DisplayMember = "Name"
    End Sub

    Private Sub LstStyles_SelectedIndexChanged(sender As Object, e As EventArgs) Handles LstStyles.SelectedIndexChanged
        Dim secili = TryCast(LstStyles.SelectedItem, DimensionStyle)
        If secili Is Nothing Then Return
        _suankiStil = secili
        StiliFormaYukle(secili)
    End Sub

    Private Sub StiliFormaYukle(ByVal stil As DimensionStyle)
        _yukleniyor = True
        Try
            TxtStyleName.Text = stil.Name
            ' Lengths show up to six decimals without trailing zeros, for example 2.5 rather than
            ' 2.500000.
            TxtTextHeight.Text = MToDisplay(stil.TextHeightM).ToString("0.######", CultureInfo.InvariantCulture)
            TxtArrowSize.Text = MToDisplay(stil.ArrowSizeM).ToString("0.######", CultureInfo.InvariantCulture)
            TxtTextGap.Text = MToDisplay(stil.TextGapM).ToString("0.######", CultureInfo.InvariantCulture)
            TxtExtGap.Text = MToDisplay(stil.ExtLineGapM).ToString("0.######", CultureInfo.InvariantCulture)
            TxtExtExtend.Text = MToDisplay(stil.ExtLineExtendM).ToString("0.######", CultureInfo.InvariantCulture)
            TxtScale.Text = stil.Scale.ToString("0.###", CultureInfo.InvariantCulture)

            ' Precision and alignments are selected by their text, so stored values must match the
            ' combo entries exactly; empty alignments fall back to Center and Top.
            CmbPrecision.SelectedItem = stil.Precision.ToString()
            CmbHAlign.SelectedItem = If(String.IsNullOrEmpty(stil.TextHorizontalAlignment), "Center", stil.TextHorizontalAlignment)
            CmbVAlign.SelectedItem = If(String.IsNullOrEmpty(stil.TextVerticalAlignment), "Top", stil.TextVerticalAlignment)

            For Each o As Object In CmbTextStyle.Items
                If TypeOf o Is TextStyle AndAlso DirectCast(o, TextStyle).Name = stil.TextStyleName Then
                    CmbTextStyle.SelectedItem = o
                    Exit For
                End If
            Next

            ' Salt okunur ise kontrolleri devre dışı bırak
            Dim ro = stil.IsReadOnly
            ' Read-only styles stay visible but locked, and the delete button is disabled for
            ' them.
            TxtStyleName.ReadOnly = ro
            TxtTextHeight.ReadOnly = ro
            TxtArrowSize.ReadOnly = ro
            TxtTextGap.ReadOnly = ro
            TxtExtGap.ReadOnly = ro
            TxtExtExtend.ReadOnly = ro
            TxtScale.ReadOnly = ro
            CmbPrecision.Enabled = Not ro
            CmbHAlign.Enabled = Not ro
            CmbVAlign.Enabled = Not ro
            CmbTextStyle.Enabled = Not ro
            BtnSil.Enabled = Not ro
        Finally
            ' Finally clears the flag even if a control throws; otherwise every later edit would
            ' be ignored.
            _yukleniyor = False
        End Try
    End Sub

    ''' <summary>
    ''' Reads every field back on each change. When a box is empty or cannot be parsed, a default is
    ''' used. Defaults are given in metres and passed through MToDisplay because ParsePositive works
    ''' in display units; DisplayToM then converts the result back to metres.
    ''' </summary>
    Private Sub Kaydet()
        If _yukleniyor Then Exit Sub
        If _suankiStil Is Nothing Then Exit Sub
        If _suankiStil.IsReadOnly Then Exit Sub

        ' Değişim anlık uygulanır: her alanın TextChanged/SelectedIndexChanged handler'ı bu fonksiyonu çağırır.
        _suankiStil.TextHeightM = DisplayToM(ParsePositive(TxtTextHeight.Text, 1.0E-5F, MToDisplay(0.0025F)))
        _suankiStil.ArrowSizeM = DisplayToM(ParsePositive(TxtArrowSize.Text, 1.0E-5F, MToDisplay(0.0025F)))
        ' Metin boşluğu: 0 olabilir (negatif olamaz). "0" girilmişse 0 kabul et.
        Dim textGapVal As Single = ParsePositive(TxtTextGap.Text, 0.0F, MToDisplay(0.0008F))
        If TxtTextGap.Text.Trim() = "0" Then textGapVal = 0.0F
        _suankiStil.TextGapM = DisplayToM(textGapVal)
        _suankiStil.ExtLineGapM = DisplayToM(ParsePositive(TxtExtGap.Text, 0.0F, MToDisplay(0.000625F)))
        _suankiStil.ExtLineExtendM = DisplayToM(ParsePositive(TxtExtExtend.Text, 0.0F, MToDisplay(0.00125F)))
        ' Scale has no unit, so it is stored without conversion and never drops below 0.0001.
        _suankiStil.Scale = ParsePositive(TxtScale.Text, 0.0001F, 1.0F)
        Dim prec As Integer
        ' With no precision selected, CStr gives an empty string that does not parse, so the
        ' stored precision stays unchanged.
        If Integer.TryParse(CStr(CmbPrecision.SelectedItem), prec) Then _suankiStil.Precision = prec
        ' With no alignment selected, an empty string is stored, which StiliFormaYukle later shows
        ' as Center or Top.
        _suankiStil.TextHorizontalAlignment = CStr(CmbHAlign.SelectedItem)
        _suankiStil.TextVerticalAlignment = CStr(CmbVAlign.SelectedItem)

        ' With no text style selected, the old TextStyleName is kept.
        Dim ts = TryCast(CmbTextStyle.SelectedItem, TextStyle)
        If ts IsNot Nothing Then _suankiStil.TextStyleName = ts.Name
    End Sub

    Private Sub HerhangiBirDeger_Degisti(sender As Object, e As EventArgs) _
            Handles TxtTextHeight.TextChanged,
                    TxtArrowSize.TextChanged,
                    TxtTextGap.TextChanged,
                    TxtExtGap.TextChanged,
                    TxtExtExtend.TextChanged,
                    TxtScale.TextChanged,
                    CmbPrecision.SelectedIndexChanged,
                    CmbHAlign.SelectedIndexChanged,
                    CmbVAlign.SelectedIndexChanged,
                    CmbTextStyle.SelectedIndexChanged
        ' All value controls share this handler, so any single edit rewrites the whole style from
        ' the current controls.
        Kaydet()
    End Sub

    Private Sub TxtStyleName_TextChanged(sender As Object, e As EventArgs) _
            Handles TxtStyleName.TextChanged
        ' Renaming has its own handler because it must also refresh the list captions. During
        ' loading the text equals the style's name, so the equality check below returns early.
        If _suankiStil Is Nothing OrElse _suankiStil.IsReadOnly Then Exit Sub
        Dim neu = TxtStyleName.Text.Trim()
        If String.IsNullOrEmpty(neu) Then Exit Sub
        If neu = _suankiStil.Name Then Exit Sub

        _suankiStil.Name = neu
        Dim idx = LstStyles.SelectedIndex
        ' The refresh drops the selection, so the previous index is restored, and that reselection
        ' loads the renamed style back into the controls.
        YenileStilListesi()
        If idx >= 0 AndAlso idx < LstStyles.Items.Count Then LstStyles.SelectedIndex = idx
    End Sub

    Private Sub BtnYeni_Click(sender As Object, e As EventArgs) Handles BtnYeni.Click
        ' Defaults are in metres, matching what Kaydet stores. "Standart" is used as the text
        ' style name only when TextStyleManager has no styles.
        Dim yeni As New DimensionStyle() With {
            .Name = "Yeni Ölçü Stili",
            .TextHeightM = 0.0025F,
            .ArrowSizeM = 0.0025F,
            .TextGapM = 0.000625F,
            .ExtLineGapM = 0.000625F,
            .ExtLineExtendM = 0.00125F,
            .Scale = 1.0F,
            .Precision = 0,
            .TextHorizontalAlignment = "Center",
            .TextVerticalAlignment = "Center",
            .TextStyleName = If(TextStyleManager.Instance.Styles.Count > 0, TextStyleManager.Instance.Styles(0).Name, "Standart")
        }
        Dim sayac As Integer = 1
        ' Appends an increasing counter until the name is unused: "Yeni Ölçü Stili", then "Yeni
        ' Ölçü Stili 1", then "Yeni Ölçü Stili 2". The 10000 cap keeps the loop finite.
        While DimensionStyleManager.Instance.Styles.Any(Function(s) s.Name = yeni.Name)
            yeni.Name = $"{"Yeni Ölçü Stili"} {sayac}"
            sayac += 1
            If sayac > 10000 Then Exit While
        End While
        DimensionStyleManager.Instance.Styles.Add(yeni)
        YenileStilListesi()
        ' Selecting the new item by reference loads it into the controls through the selection
        ' handler.
        LstStyles.SelectedItem = yeni
    End Sub

    Private Sub BtnSil_Click(sender As Object, e As EventArgs) Handles BtnSil.Click
        Dim s = TryCast(LstStyles.SelectedItem, DimensionStyle)
        If s Is Nothing Then Exit Sub
        If s.IsReadOnly Then
            MessageBox.Show("Salt okunur ölçü stili silinemez.", "Uyarı",
                            MessageBoxButtons.OK, MessageBoxIcon.Warning) : Exit Sub
        End If
        ' Refusing to delete the last style guarantees that Styles(0) exists after the removal
        ' below, which is needed when the active style is replaced.
        If DimensionStyleManager.Instance.Styles.Count <= 1 Then
            MessageBox.Show("En az bir ölçü stili kalmalı.", "Uyarı",
                            MessageBoxButtons.OK, MessageBoxIcon.Warning) : Exit Sub
        End If
        If MessageBox.Show($"'{s.Name}' ölçü stili silinsin mi?", "Onay",
                           MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
            DimensionStyleManager.Instance.Styles.Remove(s)
            ' This comparison is by reference, so only when the removed object itself was active
            ' does the first remaining style become active.
            If DimensionStyleManager.Instance.ActiveStyle Is s Then
                DimensionStyleManager.Instance.ActiveStyle = DimensionStyleManager.Instance.Styles(0)
            End If
            YenileStilListesi()
            If LstStyles.Items.Count > 0 Then LstStyles.SelectedIndex = 0
        End If
    End Sub

    Private Sub BtnTamam_Click(sender As Object, e As EventArgs) Handles BtnTamam.Click
        ' Kaydet runs once more so the current field values are written before the style becomes
        ' active and settings are saved.
        Kaydet()
        If _suankiStil IsNot Nothing Then
            DimensionStyleManager.Instance.ActiveStyle = _suankiStil
        End If
        JsonSettingsManager.Instance.Save()
        If Form1.CurrentForm IsNot Nothing Then
            ' Invalidating the canvas makes the main form repaint with the new active style.
            Form1.CurrentForm.PanelCanvas.Invalidate()
        End If
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub

    Private Sub BtnIptal_Click(sender As Object, e As EventArgs) Handles BtnIptal.Click
        ' Edits already written by Kaydet remain in the style objects; this only closes the form
        ' with a Cancel result.
        Me.DialogResult = DialogResult.Cancel
        Me.Close()
    End Sub

End Class
