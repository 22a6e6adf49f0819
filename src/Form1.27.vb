' Fills the colour, line-type and line-weight combo boxes from fixed defaults plus the values
' found on the entities in Entities, then custom-paints each colour and line-type item with a
' colour swatch or a dash preview. RefreshDrawingPropertyComboBoxes rebuilds the item lists and
' keeps each earlier selection when it still exists. The DrawItem handlers then read those item
' strings back and pass them through the name helpers to get Turkish labels, swatch colours and
' dash styles. The handlers depend on every item being a plain string.
Imports System.Globalization
Imports System.Drawing.Drawing2D

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

#Region "Public Değişkenler"
#End Region

#Region "Katman Özellikleri Kodları"

#Region "Nesne Özellikleri Bölümü ComboBox'ları Güncelleme"
    ''' <summary>
    ''' Each call rebuilds all three lists, so it can run again after the entities change. Every
    ''' list goes through the same steps: remember the old selection, collect a case-insensitive set
    ''' of defaults plus entity values, sort, refill and reselect.
    ''' </summary>
    Private Sub RefreshDrawingPropertyComboBoxes()
        ' Renk ComboBox'ı: sabit renkler + sahnede kullanılan renkler
        Dim prevColor As String = TryCast(LayerRenkComboBox1.SelectedItem, String)
        ' The selections are captured before Items.Clear, which would otherwise drop them. TryCast
        ' gives Nothing when nothing is selected, and that leads to the index-0 fallback below.
        Dim prevLineType As String = TryCast(LayerCizgiTipComboBox1.SelectedItem, String)
        Dim prevLineWeight As String = TryCast(LayerCizgiKalinlikComboBox1.SelectedItem, String)

        ' --- RENK ---
        Dim colors As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        ' The defaults go in first so that the case-insensitive set keeps their spelling. An
        ' entity colour "red" then counts as the existing "Red" and is not added, and "ByLayer"
        ' keeps the exact spelling that the sort key checks.
        colors.Add("ByLayer")
        colors.Add("ByBlock")
        colors.Add("Red")
        colors.Add("Yellow")
        colors.Add("Green")
        colors.Add("Cyan")
        colors.Add("Blue")
        colors.Add("Magenta")
        colors.Add("White")
        colors.Add("Black")
        colors.Add("Gray")
        colors.Add("Orange")
        colors.Add("Purple")
        For Each ent In Entities
            If ent IsNot Nothing AndAlso Not String.IsNullOrEmpty(ent.Color) Then
                ' Trimming makes " Red " and "Red" collapse into one entry, and empty or Nothing
                ' colours are skipped.
                colors.Add(ent.Color.Trim())
            End If
        Next

        ' ByLayer ve ByBlock önce, diğerleri alfabetik
        LayerRenkComboBox1.BeginUpdate()
        LayerRenkComboBox1.Items.Clear()
        ' The sort key puts "0" before ByLayer and "1" before ByBlock to force them to the top.
        ' Every other name gets a "2" prefix, so those follow in ordinary string order, for
        ' example keys "0", "1", "2Black", "2Blue".
        For Each c In colors.OrderBy(Function(x) _
                If(x = "ByLayer", "0", If(x = "ByBlock", "1", "2" & x)))
            LayerRenkComboBox1.Items.Add(c)
        Next
        ' BeginUpdate and EndUpdate bracket the refill so the list repaints once, not once per
        ' added item.
        LayerRenkComboBox1.EndUpdate()
        ' Items.Contains uses string equality, so an earlier choice is restored only if the
        ' rebuilt list holds it in the same casing. Otherwise index 0, which is ByLayer, is
        ' selected.
        If prevColor IsNot Nothing AndAlso LayerRenkComboBox1.Items.Contains(prevColor) Then
            LayerRenkComboBox1.SelectedItem = prevColor
        ElseIf LayerRenkComboBox1.Items.Count > 0 Then
            LayerRenkComboBox1.SelectedIndex = 0
        End If

        ' --- ÇİZGİ TİPİ ---
        Dim linetypes As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        linetypes.Add("ByLayer")
        linetypes.Add("ByBlock")
        linetypes.Add("Solid")
        linetypes.Add("Dash")
        linetypes.Add("Dot")
        linetypes.Add("DashDot")
        linetypes.Add("DashDotDot")
        For Each ent In Entities
            If ent IsNot Nothing AndAlso Not String.IsNullOrEmpty(ent.LineType) Then
                linetypes.Add(ent.LineType.Trim())
            End If
        Next
        LayerCizgiTipComboBox1.BeginUpdate()
        LayerCizgiTipComboBox1.Items.Clear()
        For Each lt In linetypes.OrderBy(Function(x) _
            If(x = "ByLayer", "0", If(x = "ByBlock", "1", "2" & x)))
            LayerCizgiTipComboBox1.Items.Add(lt)
        Next
        LayerCizgiTipComboBox1.EndUpdate()
        If prevLineType IsNot Nothing AndAlso LayerCizgiTipComboBox1.Items.Contains(prevLineType) Then
            LayerCizgiTipComboBox1.SelectedItem = prevLineType
        ElseIf LayerCizgiTipComboBox1.Items.Count > 0 Then
            LayerCizgiTipComboBox1.SelectedIndex = 0
        End If

        ' --- ÇİZGİ KALINLIĞI ---
        Dim weights As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        ' The weight list has ByLayer but no ByBlock entry, unlike the colour and line-type lists.
        weights.Add("ByLayer")
        weights.Add("0.10")
        weights.Add("0.20")
        weights.Add("0.30")
        weights.Add("0.40")
        weights.Add("0.50")
        weights.Add("0.60")
        weights.Add("0.70")
        weights.Add("0.80")
        weights.Add("0.90")
        weights.Add("1.00")
        For Each ent In Entities
            If ent IsNot Nothing AndAlso Not ent.LineWeightIsByLayer Then
                ' Two decimals and the invariant culture make entity weights match the fixed
                ' entries. A weight of 0.5 becomes "0.50" and merges with the default, while 0.25
                ' adds "0.25".
                weights.Add(ent.LineWeight.ToString("0.00", CultureInfo.InvariantCulture))
            End If
        Next
        LayerCizgiKalinlikComboBox1.BeginUpdate()
        LayerCizgiKalinlikComboBox1.Items.Clear()
        ' Weights sort as numbers, not as text. ByLayer gets -1 so it comes first, and "0.25"
        ' lands between "0.20" and "0.30".
        For Each w In weights.OrderBy(Function(x)
                                          If x = "ByLayer" Then Return -1.0F
                                          Dim f As Single
                                          If Single.TryParse(x, NumberStyles.Float, CultureInfo.InvariantCulture, f) Then
                                              Return f
                                          Else
                                              ' Any entry that fails to parse gets 999 and goes to
                                              ' the end of the list.
                                              Return 999.0F
                                          End If
                                      End Function)
            LayerCizgiKalinlikComboBox1.Items.Add(w)
        Next
        LayerCizgiKalinlikComboBox1.EndUpdate()
        If prevLineWeight IsNot Nothing AndAlso LayerCizgiKalinlikComboBox1.Items.Contains(prevLineWeight) Then
            LayerCizgiKalinlikComboBox1.SelectedItem = prevLineWeight
        ElseIf LayerCizgiKalinlikComboBox1.Items.Count > 0 Then
            LayerCizgiKalinlikComboBox1.SelectedIndex = 0
        End If
    End Sub
#End Region

#Region "Nesne Özellikleri - Renk Seçimi Bölümü Kodları"
    ' Tema duyarlı, minimalist DrawMode.
    Private Sub LayerRenkComboBox1_DrawItem(sender As Object, e As DrawItemEventArgs) Handles LayerRenkComboBox1.DrawItem
        ' A negative index comes in when there is no item to paint, so nothing is drawn.
        If e.Index < 0 Then Return

        ' Arka planı çiz (işaretli/hover vurgusu dahil)
        e.DrawBackground()

        ' The item string is the stored English name; the Turkish label is derived only for
        ' display.
        Dim colorName As String = LayerRenkComboBox1.Items(e.Index).ToString()
        Dim drawColor As Color = GetColorFromName(colorName)
        ' The text colour follows the selection state so the label stays readable over the
        ' highlight that DrawBackground paints.
        Dim textColor As Color = If((e.State And DrawItemState.Selected) = DrawItemState.Selected,
                                    SystemColors.HighlightText, SystemColors.ControlText)

        ' ana sistem rengi mi?
        Dim isStandard As Boolean = IsMainColorName(colorName)

        ' The double negation reduces to: a standard colour, ByLayer or ByBlock. Those get a
        ' translated label on the left and a swatch on the right. Every other name, such as a hex
        ' value taken from an entity, takes the else branch.
        If Not (Not isStandard AndAlso Not colorName.Equals("ByLayer", StringComparison.OrdinalIgnoreCase)) _
            OrElse colorName.Equals("ByBlock", StringComparison.OrdinalIgnoreCase) Then
            ' Ana renk veya ByLayer/ByBlock: önce isim, sağda renk kutusu
            Dim textRect As New Rectangle(e.Bounds.Left + 4, e.Bounds.Top, e.Bounds.Width - 28, e.Bounds.Height)
            ' The text rectangle stops 28 pixels short of the right edge to leave room for the
            ' 18-pixel swatch at Right-24. For a 200-pixel-wide item the text spans 4 to 176 and
            ' the swatch spans 176 to 194.
            Using textBrush As New SolidBrush(textColor)
                Dim drawText As String = GetTurkishColorName(colorName)
                e.Graphics.DrawString(drawText, e.Font, textBrush, textRect, StringFormat.GenericDefault)
            End Using

            Dim colorBoxRect As New Rectangle(e.Bounds.Right - 24, e.Bounds.Top + 4, 18, 14)
            Using fillBrush As New SolidBrush(drawColor)
                e.Graphics.FillRectangle(fillBrush, colorBoxRect)
            End Using
            Using pen As New Pen(Color.Black)
                e.Graphics.DrawRectangle(pen, colorBoxRect)
            End Using

        Else
            ' Özel renk: renk kutusu solda, isim sağda
            Dim colorBoxRect As New Rectangle(e.Bounds.Left + 4, e.Bounds.Top + 4, 18, 14)
            ' For custom names the swatch moves to the left at 4 to 22, and the raw name, not a
            ' Turkish label, starts at Left+26.
            Using brush As New SolidBrush(drawColor)
                e.Graphics.FillRectangle(brush, colorBoxRect)
            End Using
            Using pen As New Pen(Color.Black)
                e.Graphics.DrawRectangle(pen, colorBoxRect)
            End Using

            Dim textRect As New Rectangle(e.Bounds.Left + 26, e.Bounds.Top, e.Bounds.Width - 26, e.Bounds.Height)
            Using textBrush As New SolidBrush(textColor)
                e.Graphics.DrawString(colorName, e.Font, textBrush, textRect, StringFormat.GenericDefault)
            End Using
        End If

        ' The focus rectangle is drawn last so it sits on top of the text and the swatch.
        e.DrawFocusRectangle()
    End Sub

    ' Ana sistem renklerini kontrol et
    Private Function IsMainColorName(name As String) As Boolean
        ' This list also holds the light and dark gray variants and the "grey" spellings, which
        ' the fixed colour list lacks. Entity colours with those names still get the standard
        ' layout.
        Select Case name.ToLowerInvariant()
            Case "red", "yellow", "green", "cyan", "blue", "magenta", "white", "black", "gray", "grey", "orange", "purple",
             "lightgray", "lightgrey", "darkgray", "darkgrey"
                Return True
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' Names with no Turkish entry, such as custom or hex colours, are returned unchanged.
    ''' </summary>
    Private Function GetTurkishColorName(name As String) As String
        Select Case name.ToLowerInvariant()
            Case "bylayer" : Return "Katman Rengi"
            Case "byblock" : Return "Blok Rengi"
            Case "red" : Return "Kırmızı"
            Case "yellow" : Return "Sarı"
            Case "green" : Return "Yeşil"
            Case "cyan" : Return "Camgöbeği"
            Case "blue" : Return "Mavi"
            Case "magenta" : Return "Eflatun"
            Case "white" : Return "Beyaz"
            Case "black" : Return "Siyah"
            Case "gray", "grey" : Return "Gri"
            Case "lightgray", "lightgrey" : Return "Açık Gri"
            Case "darkgray", "darkgrey" : Return "Koyu Gri"
            Case "orange" : Return "Turuncu"
            Case "purple" : Return "Mor"
            Case Else : Return name
        End Select
    End Function

    ''' <summary>
    ''' ByLayer and ByBlock have no real colour of their own here, so they show as light gray and
    ''' dark gray swatches.
    ''' </summary>
    Private Function GetColorFromName(name As String) As Color
        Select Case name.ToLower()
            Case "bylayer" : Return Color.LightGray
            Case "byblock" : Return Color.DarkGray
            Case "red" : Return Color.Red
            Case "yellow" : Return Color.Yellow
            Case "green" : Return Color.Green
            Case "cyan" : Return Color.Cyan
            Case "blue" : Return Color.Blue
            Case "magenta" : Return Color.Magenta
            Case "white" : Return Color.White
            Case "black" : Return Color.Black
            Case "gray", "grey" : Return Color.Gray
            Case "lightgray", "lightgrey" : Return Color.LightGray
            Case "darkgray", "darkgrey" : Return Color.DarkGray
            Case "orange" : Return Color.Orange
            Case "purple" : Return Color.Purple
            Case Else
                Try
                    ' Names outside the list go to ColorTranslator.FromHtml, which accepts forms
                    ' such as "#FF8000". Any parse failure falls back to gray, so painting a
                    ' swatch does not throw on a bad name.
                    Return ColorTranslator.FromHtml(name)
                Catch
                    Return Color.Gray
                End Try
        End Select
    End Function
#End Region

#Region "Nesne Özellikleri - Çizgi Tipi Seçimi Bölümü Kodları"
    Private Sub LayerCizgiTipComboBox1_DrawItem(sender As Object, e As DrawItemEventArgs) Handles LayerCizgiTipComboBox1.DrawItem
        If e.Index < 0 Then Return

        ' Arka planı çiz (işaretli/hover vurgusu dahil)
        e.DrawBackground()

        Dim lineTypeName As String = LayerCizgiTipComboBox1.Items(e.Index).ToString()
        ' The dash style comes from the item name and is used only in the standard-type preview.
        Dim dashStyle As System.Drawing.Drawing2D.DashStyle = GetDashStyleFromName(lineTypeName)
        Dim textColor As Color = If((e.State And DrawItemState.Selected) = DrawItemState.Selected,
                                    SystemColors.HighlightText, SystemColors.ControlText)

        ' Çizgi önizlemesi için hat ortasını hesapla
        Dim midY As Integer = e.Bounds.Top + e.Bounds.Height \ 2

        ' Standart tipler: önce isim, sağda çizgi
        Dim isStandard As Boolean = IsStandardLineType(lineTypeName)
        ' A standard type shows its translated name in a fixed 120-pixel column. Its dash preview
        ' runs from Left+130 to 8 pixels before the right edge.
        If isStandard Then
            ' İsim (sol taraf)
            Dim textRect As New Rectangle(e.Bounds.Left + 4, e.Bounds.Top, 120, e.Bounds.Height)
            Using textBrush As New SolidBrush(textColor)
                e.Graphics.DrawString(GetTurkishLineTypeName(lineTypeName), e.Font, textBrush, textRect, StringFormat.GenericDefault)
            End Using
            ' Çizgi tipi önizlemesi (sağ taraf)
            Using pen As New Pen(textColor, 1.5F)
                pen.DashStyle = dashStyle
                e.Graphics.DrawLine(pen, e.Bounds.Left + 130, midY, e.Bounds.Right - 8, midY)
            End Using
        Else
            ' Çizgi önce (sol), sonra isim (orta), sonra çizgi (sağ)
            ' Çizgi (solda)
            Using pen As New Pen(textColor, 1.5F)
                ' Non-standard names have no dash style of their own here, so the name sits
                ' between a dashed line on the left and a dotted line on the right. The text area
                ' is the item width minus 152 pixels: the two 70-pixel line zones plus margins.
                pen.DashStyle = System.Drawing.Drawing2D.DashStyle.Dash
                e.Graphics.DrawLine(pen, e.Bounds.Left + 4, midY, e.Bounds.Left + 70, midY)
            End Using
            ' İsim (ortada)
            Dim textRect As New Rectangle(e.Bounds.Left + 76, e.Bounds.Top, e.Bounds.Width - 152, e.Bounds.Height)
            Using textBrush As New SolidBrush(textColor)
                e.Graphics.DrawString(lineTypeName, e.Font, textBrush, textRect, StringFormat.GenericDefault)
            End Using
            ' Çizgi (sağda)
            Using pen As New Pen(textColor, 1.5F)
                pen.DashStyle = System.Drawing.Drawing2D.DashStyle.Dot
                e.Graphics.DrawLine(pen, e.Bounds.Right - 70, midY, e.Bounds.Right - 8, midY)
            End Using
        End If

        e.DrawFocusRectangle()
    End Sub

    ''' <summary>
    ''' This check also accepts "continuous", "dashed" and "dotted" besides the fixed list names, so
    ''' entity line types spelled that way still get the standard layout.
    ''' </summary>
    Private Function IsStandardLineType(name As String) As Boolean
        Select Case name.ToLowerInvariant()
            Case "bylayer", "byblock", "solid", "continuous", "dash", "dashed", "dot", "dotted", "dashdot", "dashdotdot"
                Return True
            Case Else
                Return False
        End Select
    End Function
#End Region

#End Region

End Class
