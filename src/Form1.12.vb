' Holds a share of the drawing form's behaviour: command start-up from buttons and menus, ortho
' and polar snapping of cursor points, text creation and editing, the dynamic-input locks that
' constrain a picked point, polyline segment removal for trim, and conversion of the whole drawing
' between length units. Most handlers only call SetCurrentCommand and leave the work to the
' command machinery. The lock setters and ApplyDynamicInputConstraints share the
' lockedX/lockedY/lockedLength/lockedAngle fields and the dynamicInputForm instance, which
' ShowDynamicInputForm creates on first use. Unit conversion rescales every entity and then the
' pan, zoom and viewport by one factor, so the picture on screen stays the same size.
Imports System.Drawing.Drawing2D
Imports System.IO.Compression
Imports System.Text.Json

Partial Public Class Form1
    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' Decides whether typed text is an answer to the scale prompt and not a new command name.
    ''' Blank input counts as an answer, and so do the reference and ratio keywords, any number, and
    ''' any text containing a slash.
    ''' </summary>
    Private Function IsScaleCommandInput(txt As String) As Boolean
        If String.IsNullOrWhiteSpace(txt) Then Return True
        Dim s = txt.Trim().ToLower()
        ' Referans secenegi
        If s = "r" OrElse s = "ref" OrElse s = "referans" Then Return True
        ' Oran secenegi
        If s = "o" OrElse s = "oran" Then Return True
        ' Sayisal deger veya kesir (1/6, 2, 0.5 vb.)
        Dim dummy As Single
        ' The comma becomes a dot before parsing with the invariant culture, so "0,5" and "0.5"
        ' both parse as 0.5.
        If Single.TryParse(s.Replace(","c, "."c), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, dummy) Then Return True
        ' Only the presence of a slash is checked. "1/6" is accepted, and so is any other text
        ' that contains a slash.
        If s.Contains("/") Then Return True ' Kesir girdisi
        Return False
    End Function

    ''' <summary>
    ''' Hızlı alan komutunu başlatır - kapalı bölgeye tıklayınca otomatik alan gösterir
    ''' </summary>
    Private Sub StartFastAreaCommand()
        ' Drawing and editing state and the preview are cleared, so no half-finished entity from
        ' an earlier command is drawn once the canvas repaints.
        SetCurrentCommand("fastarea")
        IsDrawing = False
        IsEditing = False
        PreviewEntity = Nothing
        PanelCanvas.Cursor = Cursors.Cross
        PanelCanvas.Focus()
        PanelCanvas.Invalidate()
        KomutAdiToolStripStatusLabel1.Text = "Hızlı Alan - Net alanını hesaplamak istediğiniz kapalı bölgenin İÇİNE tıklayın (ESC: İptal)"
    End Sub

    Private Sub ShowCommandHelp()
        Dim helpText As String = "KULLANILABİLİR KOMUTLAR:" & Environment.NewLine & _
                                 "ÇİZİM: line, circle, rectangle, polyline, multiline, text, point" & Environment.NewLine & _
                                 "SEÇİM: select, window, crossing" & Environment.NewLine & _
                                 "DÜZENLEME: move, rotate, mirror, copy, scale, erase" & Environment.NewLine & _
                                 "ZOOM: zoom in, zoom out, zoom extents" & Environment.NewLine & _
                                 "DİĞER: undo, redo, pan, clear, save, exit"
        MessageBox.Show(helpText, "Komut Yardımı", MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub

    ''' <summary>
    ''' The drawing-command buttons and menu items below only set the active command and move
    ''' keyboard focus. Focus goes to the command line so that coordinates or options can be typed
    ''' straight away.
    ''' </summary>
    Private Sub Btn_Line_Click(sender As Object, e As EventArgs) Handles Btn_Line.Click
        SetCurrentCommand("line")
        KomutSatiriTextBox.Focus()
    End Sub

    Private Sub Btn_Circle_Click(sender As Object, e As EventArgs) Handles Btn_Circle.Click
        SetCurrentCommand("circle")
        KomutSatiriTextBox.Focus()
    End Sub

    Private Sub RectangleToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles RectangleToolStripMenuItem.Click
        SetCurrentCommand("rectangle")
        KomutSatiriTextBox.Focus()
    End Sub

    Private Sub PolylineToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles PolylineToolStripMenuItem.Click
        SetCurrentCommand("polyline")
        KomutSatiriTextBox.Focus()
    End Sub

    ''' <summary>
    ''' Holding Shift takes precedence over the ORTHO toggle and gives 45° polar steps instead of
    ''' pure horizontal or vertical. With neither Shift nor ORTHO active, the point comes back
    ''' unchanged.
    ''' </summary>
    Private Function ApplyOrthoMode(ByVal currentPoint As PointF, ByVal referencePoint As PointF) As PointF
        Dim isShiftPressed As Boolean = (Control.ModifierKeys And Keys.Shift) = Keys.Shift
        If isShiftPressed Then
            Return ApplyPolarSnapInternal(currentPoint, referencePoint, 45)
        End If
        If OrthoMode Then
            Return ApplyHorizontalVerticalSnap(currentPoint, referencePoint)
        End If
        Return currentPoint
    End Function

    ''' <summary>
    ''' The axis with the larger offset from the reference is kept and the other is flattened. For
    ''' example, ref (0,0) and cursor (10,3) give (10,0). When the two offsets are equal, the
    ''' vertical branch wins.
    ''' </summary>
    Private Function ApplyHorizontalVerticalSnap(ByVal currentPoint As PointF, ByVal referencePoint As PointF) As PointF
        If currentPoint = referencePoint Then Return currentPoint

        Dim deltaX As Single = Math.Abs(currentPoint.X - referencePoint.X)
        Dim deltaY As Single = Math.Abs(currentPoint.Y - referencePoint.Y)

        If deltaX > deltaY Then
            Return New PointF(currentPoint.X, referencePoint.Y)
        Else
            Return New PointF(referencePoint.X, currentPoint.Y)
        End If
    End Function

    ''' <summary>
    ''' Keeps the distance from the reference point and rounds the direction to the nearest multiple
    ''' of incrementDeg. For example, a delta of (10,3) is about 16.7°, which rounds to 0° at 45°
    ''' steps, so the result is about (ref.X+10.44, ref.Y).
    ''' </summary>
    Private Function ApplyPolarSnapInternal(ByVal currentPoint As PointF, ByVal referencePoint As PointF, ByVal incrementDeg As Single) As PointF
        Dim dx As Single = currentPoint.X - referencePoint.X
        Dim dy As Single = currentPoint.Y - referencePoint.Y
        Dim length As Single = CSng(Math.Sqrt(dx * dx + dy * dy))
        ' A cursor sitting on the reference point has no direction, so it comes back as is and no
        ' angle is computed from a zero vector.
        If length < 0.0001F Then Return currentPoint

        Dim angleDeg As Single = CSng(Math.Atan2(dy, dx) * 180 / Math.PI)
        If angleDeg < 0 Then angleDeg += 360
        Dim snappedAngle As Single = CSng(Math.Round(angleDeg / incrementDeg) * incrementDeg)
        ' Rounding can land on 360. For example, 350/45 = 7.78 rounds to 8, giving 360, which is
        ' wrapped to 0.
        If snappedAngle >= 360 Then snappedAngle -= 360
        Dim rad As Single = CSng(snappedAngle * Math.PI / 180)
        Return New PointF(referencePoint.X + length * CSng(Math.Cos(rad)), referencePoint.Y + length * CSng(Math.Sin(rad)))
    End Function

    ''' <summary>
    ''' Computes the same thing as ApplyPolarSnapInternal, with the step defaulting to 45°.
    ''' </summary>
    Private Function ApplyPolarSnap(ByVal currentPoint As PointF, ByVal referencePoint As PointF, Optional ByVal incrementDeg As Single = 45.0F) As PointF
        Dim dx As Single = currentPoint.X - referencePoint.X
        Dim dy As Single = currentPoint.Y - referencePoint.Y
        Dim length As Single = CSng(Math.Sqrt(dx * dx + dy * dy))
        If length < 0.0001F Then Return currentPoint

        Dim angleDeg As Single = CSng(Math.Atan2(dy, dx) * 180 / Math.PI)
        If angleDeg < 0 Then angleDeg += 360
        Dim snappedAngle As Single = CSng(Math.Round(angleDeg / incrementDeg) * incrementDeg)
        If snappedAngle >= 360 Then snappedAngle -= 360
        Dim rad As Single = CSng(snappedAngle * Math.PI / 180)
        Return New PointF(referencePoint.X + length * CSng(Math.Cos(rad)), referencePoint.Y + length * CSng(Math.Sin(rad)))
    End Function

    ''' <summary>
    ''' Shift (geçici ortho) veya ORTHO toggle sonucu efektif ortho durumu
    ''' </summary>
    Private Function IsEffectiveOrtho() As Boolean
        ' Shift or the ORTHO toggle, either one, makes this true.
        Return (Control.ModifierKeys And Keys.Shift) = Keys.Shift OrElse OrthoMode
    End Function

    ''' <summary>
    ''' Snap eşiğini zoom seviyesine göre dinamik hesaplar.
    ''' Yakınlaştırınca snap alanı küçülür.
    ''' </summary>
    Private Function GetSnapThreshold() As Single
        ' The threshold is divided by zoom so that it stays roughly constant on screen. For
        ' example, a base of 10 at zoom 2 gives 5 world units. A zoom of zero returns the base
        ' value so the division never runs.
        If zoomLevel = 0 Then Return SnapThresholdValue
        Return SnapThresholdValue / zoomLevel
    End Function

    Private Sub EditTextEntity(textEntity As TextEntity)
        If textEntity Is Nothing Then Exit Sub

        ' A null text is treated as empty so the comparisons below always have a string to work
        ' with.
        Dim currentText As String = If(textEntity.TextString, "")
        Dim newText As String = Nothing

        If TypeOf textEntity Is MTextEntity Then
            Dim mtext = DirectCast(textEntity, MTextEntity)
            Using form As New MultilineTextForm()
                form.TextValue = mtext.TextString
                form.FontFamily = mtext.FontFamily
                form.TextHeight = mtext.TextHeight
                form.Alignment = mtext.Alignment
                ' For MText, the style fields are applied before the text is compared. Changing
                ' only the font, height or alignment therefore still counts as an edit.
                If form.ShowDialog(Me) <> DialogResult.OK Then Exit Sub

                newText = form.TextValue
                ' Blank text cancels the edit. At this point none of the style fields from the
                ' dialog have been copied yet.
                If String.IsNullOrWhiteSpace(newText) Then Exit Sub

                mtext.FontFamily = form.FontFamily
                mtext.TextHeight = form.TextHeight
                mtext.Alignment = form.Alignment
            End Using
        Else
            Dim inputText As String = InputBox("Metni düzenleyin:", "Metin Düzenleme", currentText)
            If String.IsNullOrWhiteSpace(inputText) Then Exit Sub
            newText = inputText
            ' Plain text returns early when nothing changed, so only MText can reach the
            ' equal-text check below.
            If newText = currentText Then Exit Sub
        End If

        ' Reached for MText with unchanged text. Its style changes are already applied, so only the
        ' undo state and a redraw are needed.
        If newText = currentText Then
            SaveState()
            PanelCanvas.Invalidate()
            Exit Sub
        End If

        ' Bounds depend on the string, so the cache is invalidated before the repaint uses it.
        ' SaveState runs after the change so the undo snapshot includes it.
        textEntity.TextString = newText
        textEntity.InvalidateBoundsCache()
        SaveState()
        PanelCanvas.Invalidate()
        KomutAdiToolStripStatusLabel1.Text = "Metin güncellendi"
    End Sub

    ' Metin stil ayarları (genel varsayılan)

    ' Metin ayarları menü tıklama event'i
    Private Sub TextAyarlariToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles TextAyarlariToolStripMenuItem.Click
        Using textSettingsForm As New TextSettingsForm()
            textSettingsForm.FontFamily = textFontFamily
            textSettingsForm.FontSize = textFontSize
            textSettingsForm.FontStyle = textFontStyle
            textSettingsForm.Alignment = textAlignment

            If textSettingsForm.ShowDialog() = DialogResult.OK Then
                textFontFamily = textSettingsForm.FontFamily
                textFontSize = textSettingsForm.FontSize
                textFontStyle = textSettingsForm.FontStyle
                textAlignment = textSettingsForm.Alignment
            End If
        End Using
    End Sub

    ' Metin çiz menü tıklama event'i
    Private Sub TextToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles TextToolStripMenuItem.Click
        SetCurrentCommand("text")
    End Sub

    ' Metin ekleme fonksiyonu (TextStyle sistemi ile)
    Private Sub AddTextEntity(position As PointF)
        ' New text starts from the active style of the shared TextStyleManager. With no active
        ' style nothing is created and only the status bar reports it.
        Dim activeStyle = TextStyleManager.Instance.ActiveStyle
        If activeStyle Is Nothing Then
            KomutAdiToolStripStatusLabel1.Text = "Aktif yazı stili yok"
            Exit Sub
        End If

        Using settingsForm As New TextSettingsForm()
            settingsForm.FontFamily = activeStyle.FontFamily
            settingsForm.FontSize = activeStyle.FontSize
            settingsForm.FontStyle = activeStyle.FontStyle
            settingsForm.Alignment = activeStyle.Alignment
            settingsForm.TextHeight = activeStyle.TextHeight
            If settingsForm.ShowDialog(Me) = DialogResult.OK Then

                Dim text = InputBox("Metin girin:", "Metin Ekle", "Metin")
                ' Empty input, which is also what InputBox returns on cancel, stops here.
                ' Whitespace-only text is still accepted.
                If String.IsNullOrEmpty(text) Then Exit Sub

                ' TextHeight: SettingsForm değerini çizim birimine çevir
                Dim th As Single = If(settingsForm.TextHeight > 0, settingsForm.TextHeight, activeStyle.TextHeight)
                Dim drawingTextHeight As Single = th
                ' Heights above 5 are divided by 100 and smaller heights are used as they are. For
                ' example, 250 becomes 2.5, while 5 stays 5.
                If th > 5.0F Then
                    drawingTextHeight = th / 100.0F
                End If

                Dim newText As New TextEntity(position, text) With {
                    .Layer = LayerManagerRef.AktifKatman.Name,
                    .Color = "ByLayer",
                    .LineType = "ByLayer",
                    .FontFamily = settingsForm.FontFamily,
                    .FontSize = settingsForm.FontSize,
                    .FontStyle = settingsForm.FontStyle,
                    .Alignment = settingsForm.Alignment,
                    .TextHeight = drawingTextHeight
                }

                ' The entity is built on the active layer with ByLayer colour and line type.
                ' ApplyActiveDrawingProperties then runs on it before it goes into Entities and
                ' the undo snapshot.
                ApplyActiveDrawingProperties(newText)
                Entities.Add(newText)
                SaveState()
                PanelCanvas.Invalidate()
                KomutAdiToolStripStatusLabel1.Text = $"Metin eklendi ({activeStyle.Name}): {text}"
            End If
        End Using
    End Sub

    Private Sub Btn_Text_Click(sender As Object, e As EventArgs) Handles Btn_Text.Click
        SetCurrentCommand("text")
    End Sub

    Private Sub Btn_ZoomExtends_Click(sender As Object, e As EventArgs) Handles Btn_ZoomExtends.Click
        ZoomExtents()
    End Sub

    ' Dinamik giriş için kilitlenmiş değerler

    ' Dinamik giriş formu

    ' Dinamik giriş değeri ayarlama metodları
    Public Sub SetLockedX(value As Single?)
        ' These setters only store the value. Nothing is recomputed until
        ' ApplyDynamicInputConstraints or a repaint reads the locks again.
        lockedX = value
    End Sub

    Public Sub SetLockedY(value As Single?)
        lockedY = value
    End Sub

    Public Sub SetLockedLength(value As Single?)
        lockedLength = value
        ' Seçili nesne varsa anında güncelle (uzunluk değişti)
        If IsDrawing AndAlso PreviewEntity IsNot Nothing Then
            ' UpdatePreviewEntity only invalidates the canvas, so the preview is rebuilt by the
            ' next paint using the new length.
            UpdatePreviewEntity()
        End If
    End Sub

    Public Sub SetLockedAngle(value As Single?)
        lockedAngle = value
        ' Seçili nesne varsa anında güncelle (açı değişti)
        If IsDrawing AndAlso PreviewEntity IsNot Nothing Then
            PanelCanvas.Invalidate() ' Ekranı yenile ki açı güncellensin
        End If
    End Sub

    ' Dinamik giriş kilit sıfırlama metodu - TextBox'lardan gelen boş değer durumunda
    Public Sub ClearAllLocks()
        ' Setting all four locks to Nothing frees the point to follow the cursor again.
        lockedX = Nothing
        lockedY = Nothing
        lockedLength = Nothing
        lockedAngle = Nothing
    End Sub

    ' Preview nesnesini güncelle (public metot)
    Public Sub UpdatePreviewEntity()
        If PreviewEntity IsNot Nothing AndAlso IsDrawing Then
            PanelCanvas.Invalidate()
        End If
    End Sub

    ' rawPoint'a AutoCAD tarzı dinamik giriş kısıtlamalarını uygula
    Public Function ApplyDynamicInputConstraints(rawPoint As PointF, referencePoint As PointF) As PointF
        ' Starts from the raw cursor point. When the dynamic-input form is missing or hidden, the
        ' raw point is returned and the locks have no effect.
        Dim constrainedX As Single = rawPoint.X
        Dim constrainedY As Single = rawPoint.Y

        If dynamicInputForm Is Nothing OrElse Not dynamicInputForm.Visible Then Return rawPoint

        ' Uzunluk ve Açı kilitliyse - nokta olarak değil, lock değerlerinden hesapla
        If dynamicInputForm.IsXLocked Then
            Dim valX As Single
            If Single.TryParse(dynamicInputForm.XValue, valX) Then
                constrainedX = valX
            End If
        End If
        If dynamicInputForm.IsYLocked Then
            Dim valY As Single
            If Single.TryParse(dynamicInputForm.YValue, valY) Then
                constrainedY = valY
            End If
        End If
        ' When a length or an angle is locked, the point is rebuilt in polar form around the
        ' reference point. The locked part comes from the form and the free part from the point as
        ' constrained so far.
        If dynamicInputForm.IsLengthLocked OrElse dynamicInputForm.IsAngleLocked Then
            Dim len As Single = 0
            Dim ang As Single = 0
            If dynamicInputForm.IsLengthLocked Then
                Dim lVal As Single
                If Single.TryParse(dynamicInputForm.LengthValue, lVal) Then
                    len = lVal
                Else
                    ' Length text that cannot be parsed falls back to 10. Angle text that cannot
                    ' be parsed, by contrast, leaves the angle at 0.
                    len = 10.0F
                End If
            Else
                ' Uzunluk kilitli DEĞİL - fare pozisyonundan hesapla
                len = CalculateDistance(referencePoint, New PointF(constrainedX, constrainedY))
            End If
            If dynamicInputForm.IsAngleLocked Then
                Dim aVal As Single
                If Single.TryParse(dynamicInputForm.AngleValue, aVal) Then
                    ang = aVal
                End If
            Else
                ' Açı kilitli DEĞİL - fare pozisyonundan hesapla
                Dim rdx As Single = constrainedX - referencePoint.X
                Dim rdy As Single = constrainedY - referencePoint.Y
                ang = CalculateAngle(rdx, rdy)
            End If

            ' The angle is in degrees with 0° along +X. For example, ref (0,0) with length 10 and
            ' angle 90 gives (0,10).
            Dim radLen As Single = CSng(ang * Math.PI / 180)
            constrainedX = CSng(referencePoint.X + len * Math.Cos(radLen))
            constrainedY = CSng(referencePoint.Y + len * Math.Sin(radLen))
        End If

        ' Tekil kilitler (sadece X veya sadece Y kilitliyse) - bunlar üstüne yazılır
        If dynamicInputForm.IsXLocked Then
            Dim valX As Single
            If Single.TryParse(dynamicInputForm.XValue, valX) Then
                constrainedX = valX
            End If
        End If
        If dynamicInputForm.IsYLocked Then
            Dim valY As Single
            If Single.TryParse(dynamicInputForm.YValue, valY) Then
                constrainedY = valY
            End If
        End If

        Return New PointF(constrainedX, constrainedY)
    End Function

    ' Yardımcı açı hesaplama metodu
    Private Function CalculateAngle(dx As Single, dy As Single) As Single
        ' A zero vector has no direction, so 0 is returned. Atan2 results in the range −180..180
        ' are mapped to 0..360. For example, dy=−1, dx=0 gives 270.
        If dx = 0 AndAlso dy = 0 Then Return 0

        ' Radyan cinsinden açıyı hesapla (-pi ile pi arasında)
        Dim radians As Double = Math.Atan2(dy, dx)

        ' Radyanı dereceye çevir (0-360)
        Dim degrees As Double = radians * (180 / Math.PI)

        ' Açıyı 0-360 aralığında göster
        If degrees < 0 Then degrees += 360

        Return CSng(degrees)
    End Function

    ' YENİ MERKEZİ SEÇİM YÖNETİCİSİ

    ' Trim komutu
    Private Sub TrimToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles TrimToolStripMenuItem.Click, TRIMBUTONU.Click
        ' Every start makes a new TrimCommand and replaces the earlier _trimCmd. PerformTrim and
        ' ConfirmTrimCommand forward input to that instance.
        SetCurrentCommand("trim")
        _trimCmd = New TrimCommand(Me, KomutAdiToolStripStatusLabel1)
        _trimCmd.Start()
        PanelCanvas.Focus()
    End Sub

    ' Dinamik giriş formunu gösteren metod
    Private Sub ShowDynamicInputForm(mousePosition As Point)
        ' Form null ise yeni örnek oluştur
        If dynamicInputForm Is Nothing Then
            ' The form is created once and reused for later commands. Only its locks, command type
            ' and position change each time.
            InitializeDynamicInputForm()
        End If

        ' Her yeni komutta kilitleri sıfırla (önceki maske kalmasın)
        dynamicInputForm.ClearAllLocks()

        ' Formu göster
        If Not dynamicInputForm.Visible Then
            dynamicInputForm.Show(Me)
        End If

        ' Komut türünü ayarla
        dynamicInputForm.SetCommandType(CurrentCommand)

        ' Forma pozisyonu ver
        dynamicInputForm.SetPosition(PanelCanvas.PointToScreen(mousePosition))

        ' Formu önde tut
        dynamicInputForm.BringToFront()
        ' Under Mono Show() leaves the focus in the box; the keys go back to the command line.
        KomutSatiriTextBox.Focus()
    End Sub

    ' Trim işlemi için tıklanan noktayı işle
    Public Sub PerformTrim(trimPoint As PointF)
        If _trimCmd IsNot Nothing Then
            ' Each click goes to the trim command together with the current snap setting. The
            ' canvas is then repainted to show what changed.
            _trimCmd.OnMouseDown(trimPoint, SnapEnabled)
            PanelCanvas.Invalidate()
        End If
    End Sub

    ' Trim komutunu onayla (Enter veya sağ tık)
    Private Sub ConfirmTrimCommand()
        ' Enter or right-click only finishes a trim when trim is the current command. The command
        ' name is compared in lower case.
        If Not CurrentCommand.ToLower() = "trim" Then Return
        If _trimCmd IsNot Nothing Then
            _trimCmd.OnEnterOrRightClick()
        End If
    End Sub

    ' Polyline segmentini sil ve kalan parçaları yeniden oluştur
    Private Function RemovePolylineSegmentAndRebuild(pl As PolylineEntity, segs As List(Of LineEntity),
                                                      removeIdx As Integer, isClosed As Boolean) As Boolean
        ' Open polyline: segments before removeIdx become one piece and segments after it become
        ' another. Removing segment 0 leaves part1 empty, so only part2 is added. Removing the
        ' last segment leaves part2 empty.
        If Not isClosed Then
            ' Açık polyline: segment bazında parçala
            Dim part1 As New List(Of PointF)
            For i = 0 To removeIdx - 1
                ' Only the first segment adds its start point. Each later segment adds only its
                ' end point, since segments share their endpoints, so no vertex appears twice.
                If part1.Count = 0 Then part1.Add(segs(i).StartPoint)
                part1.Add(segs(i).EndPoint)
            Next
            Dim part2 As New List(Of PointF)
            For i = removeIdx + 1 To segs.Count - 1
                If part2.Count = 0 Then part2.Add(segs(i).StartPoint)
                part2.Add(segs(i).EndPoint)
            Next

            ' The original is taken out of both the entity list and the selection before the
            ' pieces are added. The pieces are always open and copy the layer, colour, line type
            ' and line weight.
            Entities.Remove(pl)
            _selectionManager.Remove(pl)
            pl.InvalidateBoundsCache()  ' Cache'i geçersiz kıl

            Dim partCount = 0
            ' Parça1 oluştur
            If part1.Count >= 2 Then
                Entities.Add(New PolylineEntity(part1, False) With {.Layer = pl.Layer, .Color = pl.Color, .LineType = pl.LineType, .LineWeight = pl.LineWeight})
                partCount += 1
            End If
            ' Parça2 oluştur
            If part2.Count >= 2 Then
                Entities.Add(New PolylineEntity(part2, False) With {.Layer = pl.Layer, .Color = pl.Color, .LineType = pl.LineType, .LineWeight = pl.LineWeight})
                partCount += 1
            End If

            KomutAdiToolStripStatusLabel1.Text = $"Trim - Polyline segmenti silindi ({partCount} parça kaldı)"
            Return True
        Else
            ' Kapalı polyline: segmenti kaldır ve açık parçala
            ' (silinen segmentin ardından başlayarak sırayla dolaş)
            Dim allPoints As New List(Of PointF)
            ' Closed polyline: the walk starts just after the removed segment and wraps around the
            ' other segments. For example, with 4 segments and removeIdx 1, it visits 2, 3, 0 and
            ' gives one open path from the removed segment's end round to its start.
            For j = 1 To segs.Count - 1
                ' The extra "+ Count, Mod Count" keeps the index non-negative even if the first
                ' Mod returns a negative remainder.
                Dim i = ((removeIdx + j) Mod segs.Count + segs.Count) Mod segs.Count
                If allPoints.Count = 0 Then allPoints.Add(segs(i).StartPoint)
                allPoints.Add(segs(i).EndPoint)
            Next

            Entities.Remove(pl)
            _selectionManager.Remove(pl)
            pl.InvalidateBoundsCache()  ' Cache'i geçersiz kıl
            If allPoints.Count >= 2 Then
                Entities.Add(New PolylineEntity(allPoints, False) With {.Layer = pl.Layer, .Color = pl.Color, .LineType = pl.LineType, .LineWeight = pl.LineWeight})
            End If
            KomutAdiToolStripStatusLabel1.Text = "Trim - Polyline segmenti silindi"
            Return True
        End If
    End Function

    ' En yakın segmenti bul
    Private Function FindClosestSegment(point As PointF, segments As List(Of (Start As PointF, [End] As PointF))) As (Start As PointF, [End] As PointF)?
        ' Returns the nearest segment only within the tolerance. An empty list leaves minDistance
        ' at MaxValue, so Nothing comes back. On a tie the first segment found is kept, because
        ' the comparison is strict.
        Dim minDistance As Single = Single.MaxValue
        Dim closestSegment As (Start As PointF, [End] As PointF)? = Nothing

        For Each segment In segments
            Dim distance As Single = DistanceToSegment(point, segment.Start, segment.[End])
            If distance < minDistance Then
                minDistance = distance
                closestSegment = segment
            End If
        Next

        ' Tolerans: yaklaşık 5 piksel
        If minDistance < 5.0 / zoomLevel Then
            Return closestSegment
        End If

        Return Nothing
    End Function

    ' Çizgi parametresini hesapla (t değeri, 0-1 aralığında)
    Private Function GetLineParameter(point As PointF, lineStart As PointF, lineEnd As PointF) As Single
        ' The parameter is measured along whichever axis the segment spans more, which avoids
        ' dividing by a tiny delta. For example, start (0,0), end (10,2) and point (5,1) give 0.5.
        ' The result is not clamped, so points beyond the ends give values below 0 or above 1.
        Dim dx As Single = lineEnd.X - lineStart.X
        Dim dy As Single = lineEnd.Y - lineStart.Y

        If Math.Abs(dx) > Math.Abs(dy) Then
            If dx = 0 Then Return 0
            Return (point.X - lineStart.X) / dx
        Else
            ' A zero-length segment takes this branch and returns 0.
            If dy = 0 Then Return 0
            Return (point.Y - lineStart.Y) / dy
        End If
    End Function

    ' Boyut komutları
    Private Sub DimLinearToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles DimLinearToolStripMenuItem.Click
        SetCurrentCommand("dimlinear")
    End Sub

    Private Sub BtnDimLinear_Click(sender As Object, e As EventArgs) Handles BtnDimLinear.Click
        SetCurrentCommand("dimlinear")
    End Sub

    Private Sub DimAlignedToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles DimAlignedToolStripMenuItem.Click
        SetCurrentCommand("dimaligned")
    End Sub

    Private Sub BtnDimAligned_Click(sender As Object, e As EventArgs) Handles BtnDimAligned.Click
        SetCurrentCommand("dimaligned")
    End Sub

    ' Birimler

    Private Sub BirimsecComboBox_SelectedIndexChanged(sender As Object, e As EventArgs) Handles BirimsecComboBox.SelectedIndexChanged
        ' The selected item's text is parsed as a DrawingUnits name, so the combo items must match
        ' the enum names exactly. When the unit is the same as before, it returns early and the
        ' drawing is not rescaled.
        Dim selectedUnit As DrawingUnits = CType(System.Enum.Parse(GetType(DrawingUnits), BirimsecComboBox.SelectedItem.ToString()), DrawingUnits)
        If selectedUnit = currentUnits Then Return

        ' Tüm nesneleri yeni birime ölçekle
        ConvertAllEntities(currentUnits, selectedUnit)

        ' Mevcut birimi güncelle
        currentUnits = selectedUnit

        ' Durum çubuğunu yenile (koordinatlar ve ölçek)
        UpdateStatus()

        ' Ekranı yenile
        PanelCanvas.Invalidate()
    End Sub

    ' Birim dönüştürme fonksiyonları
    Public Function ConvertToMeters(value As Single, fromUnit As DrawingUnits) As Single
        ' Every conversion goes through meters. Any unit not listed is treated as already being in
        ' meters.
        Select Case fromUnit
            Case DrawingUnits.Millimeters : Return value / 1000.0F
            Case DrawingUnits.Centimeters : Return value / 100.0F
            Case DrawingUnits.Meters : Return value
            Case DrawingUnits.Inches : Return value * 0.0254F
            Case DrawingUnits.Feet : Return value * 0.3048F
            Case Else : Return value
        End Select
    End Function

    Public Function ConvertFromMeters(value As Single, toUnit As DrawingUnits) As Single
        Select Case toUnit
            Case DrawingUnits.Millimeters : Return value * 1000.0F
            Case DrawingUnits.Centimeters : Return value * 100.0F
            Case DrawingUnits.Meters : Return value
            Case DrawingUnits.Inches : Return value / 0.0254F
            Case DrawingUnits.Feet : Return value / 0.3048F
            Case Else : Return value
        End Select
    End Function

    ''' <summary>
    ''' For example, 12 inches becomes 0.3048 m and then 30.48 cm.
    ''' </summary>
    Public Function ConvertUnit(value As Single, fromUnit As DrawingUnits, toUnit As DrawingUnits) As Single
        Dim meters As Single = ConvertToMeters(value, fromUnit)
        Return ConvertFromMeters(meters, toUnit)
    End Function

    ' Tüm nesneleri yeni birime göre ölçekle
    Private Sub ConvertAllEntities(fromUnit As DrawingUnits, toUnit As DrawingUnits)
        ' One factor is applied to every entity. The spatial grid is then marked dirty so that
        ' later lookups rebuild from the new coordinates and do not use the old cells.
        Dim scaleFactor As Single = GetScaleFactor(fromUnit, toUnit)

        For Each ent In Entities
            ConvertEntity(ent, scaleFactor)
        Next
        MarkSpatialGridDirty()

        ' Görünümü ölçekle
        panOffset.X *= scaleFactor
        panOffset.Y *= scaleFactor
        ' Zoom is divided by the same factor that multiplied the coordinates, so coordinate times
        ' zoom stays the same. The canvas draws through the viewport, so it follows too.
        zoomLevel /= scaleFactor
        viewport.Scale = zoomLevel
        viewport.WorldCenter = ScalePoint(viewport.WorldCenter, scaleFactor)
    End Sub

    ' Ölçek faktörünü hesapla (fromUnit'ten toUnit'e dönüşüm)
    Private Function GetScaleFactor(fromUnit As DrawingUnits, toUnit As DrawingUnits) As Single
        ' Örnek: metre -> milimetre: 1 m = 1000 mm
        ' Faktör = toUnit / fromUnit
        Dim fromToMeters As Single = ConvertFromMeters(1.0F, fromUnit)
        Dim fromToTarget As Single = ConvertFromMeters(1.0F, toUnit)
        Return fromToTarget / fromToMeters
    End Function

    ' Tek bir nesneyi ölçekle
    Private Sub ConvertEntity(ent As Entity, scaleFactor As Single)
        ' The first TypeOf branch that matches wins, so a subtype is scaled by the branch of the
        ' first listed type it belongs to. Types not listed are not moved at all and only have
        ' their bounds cache invalidated at the end.
        If TypeOf ent Is LineEntity Then
            Dim line = CType(ent, LineEntity)
            line.StartPoint = ScalePoint(line.StartPoint, scaleFactor)
            line.EndPoint = ScalePoint(line.EndPoint, scaleFactor)
        ElseIf TypeOf ent Is CircleEntity Then
            Dim circle = CType(ent, CircleEntity)
            circle.CenterPoint = ScalePoint(circle.CenterPoint, scaleFactor)
            circle.Radius *= scaleFactor
        ElseIf TypeOf ent Is RectangleEntity Then
            Dim rect = CType(ent, RectangleEntity)
            rect.WorldRect = New RectangleF(
                rect.WorldRect.X * scaleFactor,
                rect.WorldRect.Y * scaleFactor,
                rect.WorldRect.Width * scaleFactor,
                rect.WorldRect.Height * scaleFactor
            )
        ElseIf TypeOf ent Is PolylineEntity Then
            Dim pline = CType(ent, PolylineEntity)
            For i = 0 To pline.Points.Count - 1
                pline.Points(i) = ScalePoint(pline.Points(i), scaleFactor)
            Next
        ElseIf TypeOf ent Is ArcEntity Then
            Dim arc = CType(ent, ArcEntity)
            arc.CenterPoint = ScalePoint(arc.CenterPoint, scaleFactor)
            arc.Radius *= scaleFactor
        ElseIf TypeOf ent Is MultilineEntity Then
            Dim ml = CType(ent, MultilineEntity)
            For i = 0 To ml.Points.Count - 1
                ml.Points(i) = ScalePoint(ml.Points(i), scaleFactor)
            Next
            ml.OffsetDistance *= scaleFactor   ' offset'i de ölçekle
        ElseIf TypeOf ent Is PolygonEntity Then
            Dim poly = CType(ent, PolygonEntity)
            poly.CenterPoint = ScalePoint(poly.CenterPoint, scaleFactor)
            ' Polygon radius is kept at 0.001 or more, and angular-dimension radius and text
            ' height at 0.01 or more, so repeated shrinking cannot reach zero.
            poly.Radius = Math.Max(0.001F, poly.Radius * scaleFactor)
            poly.InvalidateBoundsCache()
        ElseIf TypeOf ent Is LinearDimensionEntity Then
            Dim ld = CType(ent, LinearDimensionEntity)
            ld.StartPoint = ScalePoint(ld.StartPoint, scaleFactor)
            ld.EndPoint = ScalePoint(ld.EndPoint, scaleFactor)
            ld.DimensionLineOffset *= scaleFactor
            ld.TextHeight *= scaleFactor
        ElseIf TypeOf ent Is AlignedDimensionEntity Then
            Dim ad = CType(ent, AlignedDimensionEntity)
            ad.ScreenStart = ScalePoint(ad.ScreenStart, scaleFactor)
            ad.ScreenEnd = ScalePoint(ad.ScreenEnd, scaleFactor)
            ad.DimensionLineOffset *= scaleFactor
            ad.TextHeight *= scaleFactor
        ElseIf TypeOf ent Is AngularDimensionEntity Then
            Dim adim = CType(ent, AngularDimensionEntity)
            adim.VertexPoint = ScalePoint(adim.VertexPoint, scaleFactor)
            adim.Ray1Point = ScalePoint(adim.Ray1Point, scaleFactor)
            adim.Ray2Point = ScalePoint(adim.Ray2Point, scaleFactor)
            adim.ArcRadius = Math.Max(0.01F, adim.ArcRadius * scaleFactor)
            adim.TextHeight = Math.Max(0.01F, adim.TextHeight * scaleFactor)
            ' The text position override is optional. It is scaled only when it has a value, so an
            ' empty override stays empty.
            If adim.TextPositionOverride.HasValue Then
                adim.TextPositionOverride = ScalePoint(adim.TextPositionOverride.Value, scaleFactor)
            End If
            adim.InvalidateBoundsCache()
        ElseIf TypeOf ent Is TextEntity Then
            Dim txt = CType(ent, TextEntity)
            txt.Position = ScalePoint(txt.Position, scaleFactor)
            ' For text, the font size is scaled along with the world height, so converting back by
            ' the inverse factor restores both values.
            txt.TextHeight *= scaleFactor
            txt.FontSize *= scaleFactor
        ElseIf TypeOf ent Is PointEntity Then
            Dim pnt = CType(ent, PointEntity)
            pnt.Position = ScalePoint(pnt.Position, scaleFactor)
        ElseIf TypeOf ent Is HatchEntity Then
            Dim hatch = CType(ent, HatchEntity)
            ' The hatch receives the scaling as a function and transforms its own boundary with
            ' it. The pattern scale is multiplied by the same factor so the pattern spacing keeps
            ' its proportion to the boundary.
            hatch.TransformBoundary(Function(p) ScalePoint(p, scaleFactor))
            hatch.PatternScale *= scaleFactor
        ElseIf TypeOf ent Is EllipseEntity Then
            Dim ellipse = CType(ent, EllipseEntity)
            ellipse.CenterPoint = ScalePoint(ellipse.CenterPoint, scaleFactor)
            ellipse.MajorAxisEndPoint = ScalePoint(ellipse.MajorAxisEndPoint, scaleFactor)
        ElseIf TypeOf ent Is SplineEntity Then
            Dim spline = CType(ent, SplineEntity)
            For i = 0 To spline.ControlPoints.Count - 1
                spline.ControlPoints(i) = ScalePoint(spline.ControlPoints(i), scaleFactor)
            Next
        End If

        ' Bounds cache'i geçersiz kıl
        ent.InvalidateBoundsCache()
    End Sub

    ' Tek nokta ölçekleme
    Private Function ScalePoint(point As PointF, scaleFactor As Single) As PointF
        ' Scaling is about the world origin (0,0), which is why the pan offset and viewport centre
        ' are multiplied by the same factor.
        Return New PointF(point.X * scaleFactor, point.Y * scaleFactor)
    End Function

End Class
