Imports System.Windows
Imports System.Drawing.Text
Imports System.Drawing.Printing
Imports System.Net


Imports System.Management
Imports System.Drawing.Drawing2D
Imports System.Numerics
Imports System.Runtime.Intrinsics.X86

Imports System.Runtime.InteropServices
Imports System.Text.Json


Imports WelveZa.Geometry
Imports Newtonsoft.Json
Imports FontStyle = System.Drawing.FontStyle

Partial Public Class Form1
    Inherits Form

#Region "Değişkenler"

    ' ✅ ZOOM LEVEL - GLOBAL AKTARILACAK


#End Region
    ''' <summary>
    ''' This copies only the orientation between two entities of the same kind. Mixed or unsupported
    ''' pairs leave the target unchanged.
    ''' </summary>
    Private Sub CopyAngleProperty(source As Entity, target As Entity)
        ' 📐 Açı özelliğini kopyala
        If TypeOf source Is LineEntity AndAlso TypeOf target Is LineEntity Then
            ' Çizgi açısını kopyala
            Dim sourceLine = DirectCast(source, LineEntity)
            Dim targetLine = DirectCast(target, LineEntity)

            Dim sourceAngle = CalculateAngle(sourceLine.StartPoint, sourceLine.EndPoint)
            Dim targetAngle = CalculateAngle(targetLine.StartPoint, targetLine.EndPoint)

            ' Açı farkını hesapla ve hedefe uygula
            Dim angleDiff = sourceAngle - targetAngle
            ' angleDiff is in degrees and is converted to radians for RotatePoint. The end point
            ' turns about the start point, so the target keeps its length and start point and only
            ' takes the source direction.
            targetLine.EndPoint = RotatePoint(targetLine.EndPoint, targetLine.StartPoint, angleDiff * Math.PI / 180)

        ElseIf TypeOf source Is TextEntity AndAlso TypeOf target Is TextEntity Then
            ' Metin açısını kopyala
            Dim sourceText = DirectCast(source, TextEntity)
            Dim targetText = DirectCast(target, TextEntity)
            targetText.Rotation = sourceText.Rotation

        ElseIf TypeOf source Is ArcEntity AndAlso TypeOf target Is ArcEntity Then
            ' Yay açılarını kopyala
            Dim sourceArc = DirectCast(source, ArcEntity)
            Dim targetArc = DirectCast(target, ArcEntity)

            ' Yay açılarını sourceArc'dekilerle aynı yap
            Dim sourceArcLength = sourceArc.EndAngle - sourceArc.StartAngle
            ' The sweep wraps past 0°. For example, start 300 and end 30 give -270, which becomes
            ' 90. Equal start and end give 0, which becomes 360, so the arc is taken as a full
            ' turn.
            If sourceArcLength <= 0 Then sourceArcLength += 360

            targetArc.StartAngle = sourceArc.StartAngle
            targetArc.EndAngle = sourceArc.StartAngle + sourceArcLength
            ' One subtraction is enough while both angles stay within 0–360. For example, start
            ' 300 plus sweep 90 gives 390, stored as 30.
            If targetArc.EndAngle >= 360 Then targetArc.EndAngle -= 360
        Else
            ' Diğer tipler için açı kopyalaması (genişletilebilir)
            ' Şimdilik desteklenmeyen tipler için hiçbir şey yapma
        End If
    End Sub

    Private Sub DrawMatchPropSource(g As System.Drawing.Graphics, ent As Entity)
        ' Tek bir entity etrafında özel highlight çizin (kaynak nesne için)
        If ent Is Nothing Then Return

        If TypeOf ent Is TextEntity Then
            DrawTextEntityHighlight(g, DirectCast(ent, TextEntity), Color.Purple, "KAYNAK")
            Return
        End If

        ' Entity'nin bounding box'ını al ve ekranda çiz
        Dim bbox = ent.GetCachedBoundingBox()
        ' An empty bounding box draws nothing, and neither frame nor label appears.
        If bbox.IsEmpty Then Return

        ' World coordinates'ı screen coordinates'a çevir
        Dim screenTopLeft = WorldToScreen(New PointF(bbox.Left, bbox.Top))
        Dim screenBottomRight = WorldToScreen(New PointF(bbox.Right, bbox.Bottom))

        ' Min and Abs take whichever corner lands upper-left on screen, so the box is valid
        ' whichever way WorldToScreen orients Y. There are 3 px of padding on each side, hence +6
        ' on width and height.
        Dim screenRect As New RectangleF(
        Math.Min(screenTopLeft.X, screenBottomRight.X) - 3,
        Math.Min(screenTopLeft.Y, screenBottomRight.Y) - 3,
        Math.Abs(screenBottomRight.X - screenTopLeft.X) + 6,
        Math.Abs(screenBottomRight.Y - screenTopLeft.Y) + 6
    )

        ' Kaynak nesne için mor kesikli çerçeve çiz
        Using pen As New Pen(Color.Purple, 2.5F)
            pen.DashStyle = DashStyle.Dash
            g.DrawRectangle(pen, screenRect.X, screenRect.Y, screenRect.Width, screenRect.Height)
        End Using

        ' "KAYNAK" etiketi çiz (arka planı net)
        Using font As New Font("Segoe UI", 9, FontStyle.Bold)
            Dim labelSize As SizeF = g.MeasureString("KAYNAK", font)
            Using labelBrush As New SolidBrush(Color.FromArgb(230, 255, 240, 240))
                ' The label box sits directly above the frame: it starts labelSize.Height + 2 px
                ' above screenRect.Y and is 4 px wider than the text.
                g.FillRectangle(labelBrush, screenRect.X, screenRect.Y - labelSize.Height - 2, labelSize.Width + 4, labelSize.Height + 2)
            End Using
            Using labelPen As New Pen(Color.Purple, 1)
                g.DrawRectangle(labelPen, screenRect.X, screenRect.Y - labelSize.Height - 2, labelSize.Width + 4, labelSize.Height + 2)
            End Using
            g.DrawString("KAYNAK", font, Brushes.Purple,
                     screenRect.X + 2, screenRect.Y - labelSize.Height)
        End Using
    End Sub

    Private Sub DrawMatchPropTarget(g As System.Drawing.Graphics, ent As Entity)
        ' Tek bir entity etrafında özel highlight çizin (hedef nesneler için)
        If ent Is Nothing Then Return

        If TypeOf ent Is TextEntity Then
            DrawTextEntityHighlight(g, DirectCast(ent, TextEntity), Color.Orange, "HEDEF")
            Return
        End If

        Dim bbox = ent.GetCachedBoundingBox()
        If bbox.IsEmpty Then Return

        Dim screenTopLeft = WorldToScreen(New PointF(bbox.Left, bbox.Top))
        Dim screenBottomRight = WorldToScreen(New PointF(bbox.Right, bbox.Bottom))

        Dim screenRect As New RectangleF(
        Math.Min(screenTopLeft.X, screenBottomRight.X) - 3,
        Math.Min(screenTopLeft.Y, screenBottomRight.Y) - 3,
        Math.Abs(screenBottomRight.X - screenTopLeft.X) + 6,
        Math.Abs(screenBottomRight.Y - screenTopLeft.Y) + 6
    )

        ' Hedef nesneler için noktalı çerçeve çiz
        Using pen As New Pen(Color.Orange, 2)
            pen.DashStyle = DashStyle.Dot
            g.DrawRectangle(pen, screenRect.X, screenRect.Y, screenRect.Width, screenRect.Height)
        End Using

        ' Küçük "✓" sembolü çiz
        Using font As New Font("Segoe UI", 12, FontStyle.Bold)
            ' The check mark is placed 2 px to the right of the frame's right edge, level with its
            ' top.
            g.DrawString("✓", font, Brushes.Orange,
                     screenRect.X + screenRect.Width + 2, screenRect.Y)
        End Using
    End Sub

    Private Sub BtnMatchPrpperities_Click(sender As Object, e As EventArgs) Handles BtnMatchPrpperities.Click
        StartMatchPropCommand()
        ' Without this, focus stays on the clicked control and typed commands are lost.
        KomutSatiriTextBox.Focus() ' Ribbon klik sonrası focus kaybını önle
    End Sub

    Private Sub MatchProperitiesToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles MatchProperitiesToolStripMenuItem.Click
        StartMatchPropCommand()
        KomutSatiriTextBox.Focus() ' Ribbon klik sonrası focus kaybını önle
    End Sub

    Private Sub OzelliklerPenceresiniGsterToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles OzelliklerPenceresiniGsterToolStripMenuItem.Click
        ShowPropertiesPanel()
    End Sub
    ''' <summary>
    ''' This needs LayerManagerRef with a non-null AktifKatman, since the layer name is read without
    ''' a check. A current line weight of 0 stands for ByLayer.
    ''' </summary>
    Private Sub ApplyActiveDrawingProperties(ent As Entity)
        'Dinamik Entity özellikleri verilmesi için
        If ent Is Nothing Then Return

        ' --- Katman (Layer) ---
        ent.Layer = LayerManagerRef.AktifKatman.Name

        ' --- Renk (Color) ---
        If currentDrawingColor = "ByLayer" Then
            ent.Color = "ByLayer"
        Else
            ent.Color = currentDrawingColor
        End If

        ' --- Çizgi Tipi (LineType) ---
        If currentDrawingLineType = "ByLayer" Then
            ent.LineType = "ByLayer"
        Else
            ent.LineType = currentDrawingLineType
        End If

        ' --- Çizgi Kalınlığı (LineWeight) ---
        ' 0 = ByLayer: kalınlık katmandan alınır, aksi halde entity kendi kalınlığını kullanır
        ent.LineWeight = currentDrawingLineWeight
        ent.LineWeightIsByLayer = (currentDrawingLineWeight = 0.0F)

    End Sub

    Private Sub DrawTextEntityHighlight(g As System.Drawing.Graphics, txt As TextEntity, highlightColor As Color, Optional label As String = "")
        ' 📝 TEXT ENTITY ÖZEL HIGHLIGHT - Yazı nesneleri için optimize edilmiş çizim
        Dim screenPos = WorldToScreen(txt.Position)
        Dim textSize As SizeF = txt.MeasureTextInPixels()

        Dim centerX As Single = screenPos.X
        Dim centerY As Single = screenPos.Y

        'Metnin üst merkezi
        Select Case txt.Alignment
            Case TextEntity.TextAlignment.TopLeft
            Case TextEntity.TextAlignment.TopCenter : centerX -= textSize.Width / 2
            Case TextEntity.TextAlignment.TopRight : centerX -= textSize.Width
            Case TextEntity.TextAlignment.MiddleLeft : centerY -= textSize.Height / 2
            Case TextEntity.TextAlignment.MiddleCenter : centerX -= textSize.Width / 2 : centerY -= textSize.Height / 2
            Case TextEntity.TextAlignment.MiddleRight : centerX -= textSize.Width : centerY -= textSize.Height / 2
            Case TextEntity.TextAlignment.BottomLeft : centerY -= textSize.Height
            Case TextEntity.TextAlignment.BottomCenter : centerX -= textSize.Width / 2 : centerY -= textSize.Height
            Case TextEntity.TextAlignment.BottomRight : centerX -= textSize.Width : centerY -= textSize.Height
        End Select

        ' Padding ekle (highlight daha belirgin olsun)
        Dim padding As Single = 3
        Dim highlightRect As New RectangleF(
        centerX - padding, centerY - padding,
        textSize.Width + (padding * 2), textSize.Height + (padding * 2)
    )

        ' Rotation varsa uygula
        Dim g_state = g.Save()

        Try
            ' Rotations below 0.01° are skipped. The sign is flipped because RotateTransform turns
            ' clockwise on screen, and the turn is about the screen anchor point.
            If System.Math.Abs(txt.Rotation) > 0.01F Then
                ' Dönme merkezi: text'in position noktası (alt sol köşe)
                g.TranslateTransform(screenPos.X, screenPos.Y)
                g.RotateTransform(-txt.Rotation)
                g.TranslateTransform(-screenPos.X, -screenPos.Y)
            End If

            ' Highlight çerçevesi çiz (kesikli çizgi)
            Using highlightPen As New Pen(highlightColor, 2)
                highlightPen.DashStyle = DashStyle.Dash
                g.DrawRectangle(highlightPen,
                           highlightRect.X, highlightRect.Y, highlightRect.Width, highlightRect.Height)
            End Using
        Finally
            ' Restore runs in Finally so the rotation never carries over to later drawing, even if
            ' drawing throws.
            g.Restore(g_state)
        End Try

        ' Etiket çiz (rotation'dan muaf - her zaman düz)
        If Not String.IsNullOrEmpty(label) Then
            Using labelFont As New Font("Segoe UI", 9, FontStyle.Bold)
                Dim labelSize As SizeF = g.MeasureString(label, labelFont)
                Dim labelX As Single = centerX + textSize.Width + 8
                Dim labelY As Single = centerY

                ' Etiket arka planı (net görünmesi için beyaz)
                Using labelBrush As New SolidBrush(Color.FromArgb(230, Color.White))
                    g.FillRectangle(labelBrush, labelX, labelY, labelSize.Width + 4, labelSize.Height + 2)
                End Using

                ' Etiket çerçevesi
                Using labelPen As New Pen(highlightColor, 1)
                    g.DrawRectangle(labelPen, labelX, labelY, labelSize.Width + 4, labelSize.Height + 2)
                End Using

                ' Etiket yazısı
                Using labelTextBrush As New SolidBrush(highlightColor)
                    g.DrawString(label, labelFont, labelTextBrush,
                             labelX + 2, labelY + 1)
                End Using
            End Using
        End If

    End Sub

    Private Function GetAngleBetweenPoints(center As PointF, target As PointF) As Single
        ' 📐 İki nokta arasındaki açıyı hesapla
        Dim deltaX As Single = target.X - center.X
        Dim deltaY As Single = target.Y - center.Y
        ' The result is in degrees within -180..180, measured from +X. For example, a delta of
        ' (0,1) gives 90.
        Return CSng(Math.Atan2(deltaY, deltaX) * 180 / Math.PI)
    End Function

#Region "Katman Aç/Kapa Sistemi"

    Private Sub WelveZaHakkındaToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles WelveZaHakkındaToolStripMenuItem.Click
        AboutForm.ShowDialog()
    End Sub

    ' 📂 Tüm katmanları aç
    Private Sub BtnTumKatmanlariAc_Click(sender As Object, e As EventArgs) Handles BtnTumKatmanlariAc.Click
        If LayerManagerRef Is Nothing OrElse LayerManagerRef.TumKatmanlar Is Nothing Then
            KomutAdiToolStripStatusLabel1.Text = "Katman yöneticisi hazır değil"
            Return
        End If

        If LayerManagerRef.TumKatmanlar.Count = 0 Then
            KomutAdiToolStripStatusLabel1.Text = "Açılacak katman yok"
            Return
        End If

        Dim acilanSayisi As Integer = 0

        ' A layer is reset if it is hidden, frozen or locked, including a visible but locked one.
        ' Layers already visible, thawed and unlocked are left alone, so the count covers only the
        ' layers changed.
        For Each layer In LayerManagerRef.TumKatmanlar
            If layer Is Nothing Then Continue For

            ' Zaten açık ve donmamış olanlara dokunma; ama donukları da aç
            If Not (layer.LayerVisible AndAlso Not layer.Frozen) OrElse layer.Locked Then
                ' Donmuş katmanları aç (tam olarak "Reset" yapıyoruz: açık + donmamış + kilitsiz)
                layer.Reset()
                acilanSayisi += 1
            End If
        Next

        ' UI'yi güncelle
        RefreshLayerComboBox()
        SyncLayerComboBoxWithManager()
        LayerComboBox.Refresh()

        ' The state is saved only after the combo box reflects the new layer flags, then the
        ' canvas and status bar are refreshed.
        SaveState()
        PanelCanvas.Invalidate()
        UpdateStatus()

        KomutAdiToolStripStatusLabel1.Text = $"{acilanSayisi} katman açıldı (toplam {LayerManagerRef.TumKatmanlar.Count} katman)"
    End Sub

    ' 📂 Aktif hariç tüm katmanları kapat
    Private Sub BtnTumKatmanKapa_Click(sender As Object, e As EventArgs) Handles BtnTumKatmanKapa.Click
        If LayerManagerRef Is Nothing OrElse LayerManagerRef.TumKatmanlar Is Nothing Then
            KomutAdiToolStripStatusLabel1.Text = "Katman yöneticisi hazır değil"
            Return
        End If

        If LayerManagerRef.TumKatmanlar.Count = 0 Then
            KomutAdiToolStripStatusLabel1.Text = "Kapatılacak katman yok"
            Return
        End If

        Dim aktifKatman As Layer = LayerManagerRef.AktifKatman
        If aktifKatman Is Nothing Then
            KomutAdiToolStripStatusLabel1.Text = "Aktif katman yok - önce bir katman seçin"
            Return
        End If

        Dim kapatilanSayisi As Integer = 0

        ' The active layer is skipped by reference, not by name. Already hidden layers are
        ' skipped, so the count covers only newly hidden ones. Frozen and locked states are left
        ' unchanged.
        For Each layer In LayerManagerRef.TumKatmanlar
            If layer Is Nothing Then Continue For

            ' Aktif katmanı koruyoruz
            If layer Is aktifKatman Then Continue For

            ' Zaten kapalı olanlara dokunma

            If Not layer.LayerVisible Then Continue For

            ' Only visibility changes here, so Reset in the show-all handler brings these layers
            ' back.
            layer.LayerVisible = False 'Sadece Görünürlüğü kapat
            kapatilanSayisi += 1
        Next

        ' UI'yi güncelle
        SyncLayerComboBoxWithManager()
        SaveState()
        PanelCanvas.Invalidate()
        UpdateStatus()
        MarkSpatialGridDirty()

        KomutAdiToolStripStatusLabel1.Text = $"{kapatilanSayisi} katman kapatıldı (aktif: '{aktifKatman.Name}' açık kaldı)"
    End Sub

    ' 🎯 Seçilen nesnenin katmanını kapat
    Private Sub BtnScNesneKatmanKapa_Click(sender As Object, e As EventArgs) Handles BtnScNesneKatmanKapa.Click
        ' This only arms the command and clears the legacy selection list. No layer is hidden
        ' until an entity is clicked.
        lastCommand = "objlayerclose"
        CurrentCommand = "objlayerclose"
        IsDrawing = False
        IsEditing = False
        PreviewEntity = Nothing
        SelectedEntities.Clear()
        PanelCanvas.Cursor = Cursors.Cross
        PanelCanvas.Focus()
        PanelCanvas.Invalidate()
        KomutAdiToolStripStatusLabel1.Text = "Katman Kapat - Katmanı kapatılacak nesneye tıklayın (ESC: İptal)"
    End Sub

#End Region

    ' ⚡ ZOOM - Sadece canvas'ı yeniden çiz (ZoomLayerControl'den erişim için)
    Public Sub RefreshCanvasOnly()
        Me.PanelCanvas.Invalidate()
    End Sub

    '=========================================
    'Yardımcı Fonksiyonlar
    'Hit-test, geometri, hesaplama
    '=========================================

    '==========================================================
    'Entity hit-test, geometrik hesaplamalar,
    'Float precision: all processing is single (float)
    ' ==========================================================
    'Highlight ve özellik gösterme için fonksiyonlar
    ' ==========================================================

    Friend Function CalculateDistanceToEntity(ByVal worldPoint As PointF, ByVal ent As Entity) As Single
        ' Bir noktanın entity'ye olan en kısa mesafesini (world birimleri cinsinden) hesaplar.
        ' İleride farklı entity tipleri için genişletilebilir.
        If ent Is Nothing Then Return Single.MaxValue
        ' Single.MaxValue means "no distance". It comes back for Nothing, an empty bounding box,
        ' fewer than two points, or any exception thrown while measuring, so such entities rank
        ' farthest.
        Try
            If TypeOf ent Is LineEntity Then
                Dim l = DirectCast(ent, LineEntity)
                Return DistanceToSegment(worldPoint, l.StartPoint, l.EndPoint)
            ElseIf TypeOf ent Is CircleEntity Then
                Dim c = DirectCast(ent, CircleEntity)
                Dim d = CalculateDistance(worldPoint, c.CenterPoint)
                ' Inside and outside the circle both count. For example, a point 7 from the centre
                ' of a radius-5 circle gives 2, and the centre itself gives the radius.
                Return CSng(Math.Abs(d - c.Radius))
            ElseIf TypeOf ent Is RectangleEntity Then
                Dim r = DirectCast(ent, RectangleEntity)
                ' Dikdörtgene en yakın nokta
                Dim rectX = Math.Max(r.WorldRect.Left, Math.Min(worldPoint.X, r.WorldRect.Right))
                Dim rectY = Math.Max(r.WorldRect.Top, Math.Min(worldPoint.Y, r.WorldRect.Bottom))
                Return CalculateDistance(worldPoint, New PointF(rectX, rectY))
            ElseIf TypeOf ent Is PolylineEntity Then
                Dim poly = DirectCast(ent, PolylineEntity)
                Dim minD As Single = Single.MaxValue
                ' Only consecutive point pairs are measured, with no segment from the last point
                ' back to the first. With fewer than two points the loop does not run and
                ' Single.MaxValue is returned.
                For i As Integer = 0 To poly.Points.Count - 2
                    Dim d = DistanceToSegment(worldPoint, poly.Points(i), poly.Points(i + 1))
                    If d < minD Then minD = d
                Next
                Return minD
            ElseIf TypeOf ent Is MultilineEntity Then
                Dim ml = DirectCast(ent, MultilineEntity)
                Dim minD As Single = Single.MaxValue
                If ml.Points IsNot Nothing Then
                    For i As Integer = 0 To ml.Points.Count - 2
                        Dim d = DistanceToSegment(worldPoint, ml.Points(i), ml.Points(i + 1))
                        If d < minD Then minD = d
                    Next
                End If
                Return minD
            ElseIf TypeOf ent Is ArcEntity Then
                Dim arc = DirectCast(ent, ArcEntity)
                Dim d = CalculateDistance(worldPoint, arc.CenterPoint)
                ' This is measured as for a full circle. StartAngle and EndAngle are not
                ' consulted.
                Return CSng(Math.Abs(d - arc.Radius))
            Else
                ' Genel: BoundingBox'a fallback
                Dim bbox = ent.GetCachedBoundingBox()
                If bbox.IsEmpty Then Return Single.MaxValue
                ' Bounding box'a olan mesafe - merkez yerine en yakın kenar noktası
                Dim clampedX = Math.Max(bbox.Left, Math.Min(worldPoint.X, bbox.Right))
                Dim clampedY = Math.Max(bbox.Top, Math.Min(worldPoint.Y, bbox.Bottom))
                Return CalculateDistance(worldPoint, New PointF(clampedX, clampedY))
            End If
        Catch
            Return Single.MaxValue
        End Try
    End Function

    ' ------------------------------------------------------------------------------------
    ' Katman Sistemi: Shared layer management methods
    ' ------------------------------------------------------------------------------------
    Private Sub ResetLayerManager()
        ' Mevcut TÜM katmanları temizle
        If LayerManagerRef Is Nothing Then Return
        ' The active layer is cleared along with the list so it never points at a removed layer.
        ' It is set back to "0" only after AddLayer has run, since GetLayerByName needs the layer
        ' to exist.
        LayerManagerRef.TumKatmanlar.Clear()
        LayerManagerRef.AktifKatman = Nothing

        ' 0 katmanını ekle
        LayerManagerRef.AddLayer(New Layer("0", Color.Black, 0.25F, "Solid")) 'Layer0 isimleri görünsün diye düzeltildi : WelveZa 26.6

        ' Test katmanları
        LayerManagerRef.AddLayer(New Layer("Duvar", Color.Green, 0.4F, "Solid"))
        LayerManagerRef.AddLayer(New Layer("Kapı", Color.Yellow, 0.3F, "Solid"))
        LayerManagerRef.AddLayer(New Layer("Kolon", Color.Blue, 0.6F, "Solid"))
        LayerManagerRef.AddLayer(New Layer("Ölçülendirme", Color.Red, 0.3F, "Solid"))
        LayerManagerRef.AddLayer(New Layer("Pencere", Color.Magenta, 0.3F, "Solid"))
        LayerManagerRef.AddLayer(New Layer("Tarama", Color.Azure, 0.3F, "Solid"))
        LayerManagerRef.AddLayer(New Layer("Tefriş", Color.Bisque, 0.3F, "Solid"))
        LayerManagerRef.AddLayer(New Layer("Yazı", Color.Aqua, 0.3F, "Solid"))
        ' Aktif katmanı set et
        LayerManagerRef.AktifKatman = LayerManagerRef.GetLayerByName("0")
        SyncLayerComboBoxWithManager()
    End Sub

    ''' <summary>
    ''' Aktif komut için seçim fazında olup olmadığımızı döndürür.
    ''' </summary>
    Private Function IsSelectionPhaseActive() As Boolean
        ' A null command is treated as empty. With no command, the result follows
        ' IsWindowSelecting, whereas IsInSelectionPhaseForCommand returns True in that case.
        Dim normalizedCmd As String = If(CurrentCommand, "").ToLower()
        If String.IsNullOrEmpty(normalizedCmd) Then Return IsWindowSelecting
        Select Case normalizedCmd
            Case "select", "windowselect", "crossingselect"
                Return True

            Case "move"
                Return Not IsEditing AndAlso _selectionManager.Count = 0

            Case "rotate"
                Return rotateStage = 0 AndAlso _selectionManager.Count = 0

            Case "copy"
                Return _selectionManager.Count = 0

            Case "trim"
                Return Not isTrimCuttingStage AndAlso _selectionManager.Count = 0

            Case "trimselect"
                Return True

            Case "offset"
                Return offsetFirstStage

            Case "extend"
                Return False

            Case "mirror"
                Return mirrorStage = 1 AndAlso _selectionManager.Count = 0

            Case "scale"
                Return scaleStage = 1 AndAlso _selectionManager.Count = 0

            Case "matchprop"
                Return False

            Case "stretch"
                Return False

            Case Else
                Return False
        End Select
    End Function

    ' ============ SELECTION INFRASTRUCTURE - SelectionManager & SelectionService ============
    Private Sub AddEntityToSelection(ent As Entity)
        ' Tek entity'yi incremental olarak selection'a ekle (Ctrl ile ise toggle).
        If ent Is Nothing OrElse _selectionManager Is Nothing Then Return
        ' This is a bitwise test, so Ctrl counts as held even with Shift or Alt also down. A held
        ' Ctrl makes AddEntity toggle instead of add.
        Dim ctrlHeld As Boolean = (Control.ModifierKeys And Keys.Control) = Keys.Control
        _selectionManager.AddEntity(ent, ctrlHeld)
        PanelCanvas.Invalidate()
    End Sub

    ''' <summary>
    ''' SelectionManager ve SelectionService'i başlat - Otomatik Layer validation ile
    ''' </summary>

    Private Sub InitializeSelectionInfrastructure()
        _selectionManager = New SelectionManager()
        ' Only entities still in the drawing pass, so a previous selection brings back no erased ones.
        _selectionManager.EntityValidator = Function(e) e IsNot Nothing AndAlso Entities IsNot Nothing AndAlso Entities.Contains(e)
        ' SelectionManager.Selected --> eski SelectedEntities listesini update et.
        AddHandler _selectionManager.SelectionChanged, AddressOf OnSelectionManagerChanged

        ' Entities and the grid are passed as functions, so the service always reads the current
        ' list. EnsureSpatialGrid runs on every request before the grid is returned.
        _selectionService = New SelectionService(
            Function() Entities,
            LayerManagerRef,
            Function()
                EnsureSpatialGrid()
                Return _spatialGrid
            End Function
        )


        ' ─── SELECTION INTERACTION: Mouse/keyboard routing ─────────────────────────────
        ' Delegates command start/finish, tooltip, window selection, click dispatch vb.
        _selectionInteraction = New SelectionInteraction(
            _selectionManager,
            _selectionService,
            Function(p) ScreenToWorld(p),
            Function(p) WorldToScreen(p),
            Function() zoomLevel,
            Function() CurrentCommand,
            Function(cmd) IsInSelectionPhaseForCommand(cmd),
            Sub() SyncWindowStateFromManager(),
            Sub() PanelCanvas.Invalidate()
        )
        ' Legacy modlar kaldırıldı — varsayılan hit toleransı tutarlı kullanılıyor
        _selectionService.HitTolerancePx = 10.0F
    End Sub


    ''' <summary>
    ''' ========================================================================
    ''' Komut durumunu kontrol et - Seçim fazında mıyız?
    ''' ========================================================================
    ''' <param name="cmd">Kontrol edilecek komut adı</param>
    ''' <returns>True eğer seçim fazındayız (tek tıklama/pencere seçimi bekliyoruz)</returns>
    ''' </summary>
    Private Function IsInSelectionPhaseForCommand(cmd As String) As Boolean
        ' Parametresiz UI butonları ve input parametreli komutlar için seçim fazı kontrolü
        ' True: Komut başlatılmış, seçim fazı bekliyor (tek tıklama kabul et)
        ' False: Seçim tamamlandı, işlem devam ediyor
        ' Null-coalescing: Boş CurrentCommand'i bekleme durumu olarak değerlendir
        Dim normalizedCmd As String = If(cmd, "").ToLower()
        ' A null or empty command counts as waiting for a selection, so single clicks select when
        ' no command is running.
        If String.IsNullOrEmpty(normalizedCmd) Then Return True
        Select Case normalizedCmd
            Case "select", "windowselect", "crossingselect"
                ' Seçim, her zaman seçim fazında
                Return True

            Case "move"
                ' Seçim tamamlandı mı? (IsEditing = True ise değil)
                Return Not IsEditing AndAlso _selectionManager.Count = 0

            Case "rotate"
                ' Seçim tamamlandı mı? (rotateStage = 0 ise seçim)
                Return rotateStage = 0 AndAlso Not IsEditing AndAlso _selectionManager.Count = 0

            Case "copy"
                Return _selectionManager.Count = 0

            Case "copybase"
                Return copyBaseStage = 1 AndAlso _selectionManager.Count = 0

            Case "trim"
                ' Seçim tamamlandı mı? (isTrimCuttingStage = False ise seçim)
                Return Not isTrimCuttingStage AndAlso _selectionManager.Count = 0

            Case "trimselect"
                ' TRIMSELECT: selection mode - Her zaman seçim fazında
                Return True

            Case "offset"
                ' Mesafe belirleme fazında mı? (offsetFirstStage = True)
                Return offsetFirstStage AndAlso _selectionManager.Count = 0

            Case "extend"
                ' EXTEND: seçim fazı olarak değerlendirilmez
                Return False

            Case "mirror"
                ' Mirror seçim fazında mı? (mirrorStage = 1)
                Return mirrorStage = 1 AndAlso _selectionManager.Count = 0

            Case "scale"
                ' Scale Seçim aşamasında mı? (scaleStage = 1)

                Return scaleStage = 1


            Case "matchprop"
                ' MatchProp: 2 fazlı (Kaynak -> Hedef)
                Return False

            Case "stretch"
                ' Stretch butonu yok; manuel komut artık aktif değil
                Return False

            Case Else
                ' Bilinmeyen komut, varsayılan olarak seçim fazı değil
                Return False
        End Select
    End Function


    ''' <summary>
    ''' ========================================================================
    ''' SelectionManager.SelectionChanged --> SelectedEntities delegate [V3]
    ''' ========================================================================
    ''' </summary>
    ''' <remarks>
    ''' SelectionManager.Selected değiştiğinde bu handler çağrılır,
    ''' ve SelectedEntities bu kaynağa güncellenir.
    ''' Böylece kalan kod SelectedEntities kullanmaya devam eder.
    ''' </remarks>
    Private Sub OnSelectionManagerChanged(sender As Object, e As EventArgs)
        ' Clearing and refilling keeps the same list instance, so code holding SelectedEntities
        ' sees the update. OnSelectionChanged still runs when either side is Nothing.
        If SelectedEntities IsNot Nothing AndAlso _selectionManager IsNot Nothing Then
            SelectedEntities.Clear()
            SelectedEntities.AddRange(_selectionManager.Selected)
        End If
        OnSelectionChanged()
    End Sub

End Class
