' Turns mouse clicks, given as world points, into the steps of hatch, move and offset commands and
' of drawing circles, rectangles, lines, polylines, multilines, arcs and ellipses. Each handler is
' a small state machine over shared form state (IsDrawing, IsEditing, PreviewEntity,
' offsetFirstStage, arcStage, _ellipseStep, polylinePoints): an early click seeds a preview, and
' later clicks refine or commit it. Candidate points pass through sticky reference projection,
' ortho and dynamic-input locks, then a minimum-distance check. Committed entities go into
' Entities followed by SaveState; single-shot commands then end with ResetCommand, while lines
' keep chaining and polylines and multilines only gather vertices into the preview.
Imports System.Text.Json
Imports System.Drawing.Drawing2D
Imports System.Drawing.Text


Partial Public Class Form1
    Inherits Form

    ' Durum ve veri alanları

    ' ZoomLevel değeri
    'Karşı Dikme
    ' Son seçilen base-point (WorldSpace). Nothing = yok.

    ' Tanımsız sonsuz doğrular (komut boyunca yapışkan)

    ' Yay çizimi state'leri

    ' HATCH (Tarama) özelliği için state değişkeni

    ' === ELIPS (ELLIPSE) STATE ===
    ' AutoCAD-vari ana eksen çizimi: iki ayrı tıklama (uç-uç) + küçük eksen mesafesi
    ' 0 => ana eksenin 1. ucu beklenir
    ' 1 => ana eksenin 2. ucu beklenir (preview anlık güncellenir)
    ' 2 => küçük eksen için mesafe/nokta beklenir (preview anlık güncellenir)

    ' === MULTILINE parametre'leri ===

    Private Sub HandleInHatch1(worldPoint As PointF)
        ' HATCH2 mantığı: ÖNCE gerçek boundry buluyoruz

        System.Diagnostics.Debug.WriteLine("[INHATCH1] FloodFill Auto moda çalışıyor (gerçek boundry ile seed point)")

        ' FloodFill Auto mod ile kapalı sınır tespiti (BoundaryDetector yerine FloodFillBoundaryDetector)
        Dim allLoops = FloodFillBoundaryDetector.FindClosedBoundariesAtPoint(Entities, worldPoint, True)

        ' Flood fill may return several closed loops around the click, and each one becomes its
        ' own hatch rather than one being picked. With zero loops nothing is added and only the
        ' status text changes.
        If allLoops.Count > 0 Then
            ' Her bulunan boundry için HatchEntity oluştur
            ' Debugging ara göstermek için
            System.Diagnostics.Debug.WriteLine($"[INHATCH1 CLICK1] Toplam boundry: {allLoops.Count}")

            ' TÜM boundry'lerden HatchEntity'leri oluştur
            Dim addedCount As Integer = 0
            ' Loops that are Nothing or have fewer than three vertices cannot enclose an area and
            ' are skipped silently, so addedCount can be lower than allLoops.Count, even zero.
            For Each [loop] In allLoops
                If [loop] IsNot Nothing AndAlso [loop].Count >= 3 Then
                    ' Layer and colour come from the active layer at click time, with the colour
                    ' stored by its Name; the pattern comes from the shared hatchPattern field,
                    ' and scale 1 and angle 45 are fixed for this mode.
                    Dim hatch As New HatchEntity([loop]) With {
                    .Layer = LayerManagerRef.AktifKatman.Name,
                    .Color = LayerManagerRef.AktifKatman.Color.Name,
                    .LineType = "ByLayer",
                    .HatchPattern = hatchPattern,
                    .PatternScale = 1,
                    .PatternAngle = 45
                }
                    Entities.Add(hatch)
                    addedCount += 1
                End If
            Next

            ' A single SaveState after the loop makes all hatches from this click one undo step;
            ' it runs even when every loop was skipped and the status reports 0.
            SaveState()
            PanelCanvas.Invalidate()
            KomutAdiToolStripStatusLabel1.Text = $"{addedCount} boyama oluşturuldu"
        Else
            KomutAdiToolStripStatusLabel1.Text = "Hiç kapalı alan bulunamadı!"
        End If

        ' Called on both branches, so each click in this mode is a complete one-shot command.
        ResetCommand()
    End Sub

    ''' <summary>
    ''' Single-boundary variant: it uses BoundaryDetector instead of flood fill, keeps only the
    ''' first loop found, and adds both a dashed outline and a hatch for it.
    ''' </summary>
    Private Sub HandleInHatch2(worldPoint As PointF)
        System.Diagnostics.Debug.WriteLine($"=== INHATCH2 DEBUG ===")
        System.Diagnostics.Debug.WriteLine($"worldPoint: ({worldPoint.X:F2}, {worldPoint.Y:F2})")
        System.Diagnostics.Debug.WriteLine($"Entities.Count: {Entities.Count}")

        ' INHATCH2: Tek boundry göster, seçim YOK
        ' Bulunan boundrylerden SADECE İLK (index 0) olanı göster, diğerlerini GİZLE, seçim YOK

        Dim allLoops = BoundaryDetector.FindClosedBoundariesAtPoint(Entities, worldPoint, False, 0.01F, Nothing)
        System.Diagnostics.Debug.WriteLine($"allLoops.Count: {allLoops.Count}")

        ' The False flag, the 0.01 value and Nothing are passed to BoundaryDetector as they stand;
        ' any loops after the first in allLoops are ignored.
        If allLoops.Count > 0 Then
            ' İlk boundry göster
            Dim selectedLoop = allLoops(0)
            System.Diagnostics.Debug.WriteLine($"selectedLoop.Count: {selectedLoop.Count}")

            ' A first loop with fewer than three vertices falls through without adding anything or
            ' changing the status text, but ResetCommand below still ends the command.
            If selectedLoop IsNot Nothing AndAlso selectedLoop.Count >= 3 Then
                ' Göster: sınır çizgileri
                For i As Integer = 0 To selectedLoop.Count - 2
                    ' Index i runs to Count - 2, so a loop of n vertices yields n - 1 segments
                    ' joining consecutive vertices; a four-point loop gives three blue dashed
                    ' lines.
                    Dim previewLine As New LineEntity With {
                        .StartPoint = selectedLoop(i),
                        .EndPoint = selectedLoop(i + 1),
                        .Layer = LayerManagerRef.AktifKatman.Name,
                        .Color = "Blue",
                        .LineType = "Dash"
                    }
                    ' The outline segments go into Entities as ordinary LineEntity objects, so
                    ' they are stored and undone like any drawn line rather than being a transient
                    ' overlay.
                    Entities.Add(previewLine)
                Next

                ' Hatch'i göster
                Dim hatch As New HatchEntity(selectedLoop) With {
                    .Layer = LayerManagerRef.AktifKatman.Name,
                    .Color = "ByLayer",
                    .LineType = "ByLayer",
                    .HatchPattern = "LINE45"
                }
                ' Unlike the flood-fill mode, this hatch uses the fixed LINE45 pattern and ByLayer
                ' colour, and sets no scale or angle.
                Entities.Add(hatch)

                ' The outline lines and the hatch are recorded together as one undo state.
                SaveState()
                PanelCanvas.Invalidate()
                KomutAdiToolStripStatusLabel1.Text = $"1 boyama - Boundary GÖSTERİLİYOR"
            End If
        Else
            KomutAdiToolStripStatusLabel1.Text = "Hiç kapalı alan bulunamadı!"
        End If

        ResetCommand()
    End Sub

    ''' <summary>
    ''' Two-click move: the first click with a non-empty selection stores the base point and enters
    ''' editing mode, and the second computes the displacement and moves the selection. A click
    ''' while not editing and with nothing selected does nothing.
    ''' </summary>
    Private Sub HandleMoveClick(worldPoint As PointF)
        ' Eğer henüz temel nokta seçilmemişse, önce temel noktayı al
        If Not IsEditing AndAlso SelectedEntities.Count > 0 Then
            ' Seçim için önceki seçimi hafızaya al
            _selectionManager.PushPreviousSelection()

            ' Temel noktayı al
            IsEditing = True
            ' EditBasePoint stays fixed for the rest of the move; the second click measures its
            ' delta from it, and ortho constrains the target relative to it.
            EditBasePoint = worldPoint
            KomutAdiToolStripStatusLabel1.Text = "Taşıma - Hedef noktayı belirleyin"
        ElseIf IsEditing Then
            ' İkinci tıklama: Hedef noktasını al ve taşıma işlemini uygula
            Dim targetPoint = worldPoint
            ' Ortho is applied before the delta is taken, so the move follows whatever
            ' ApplyOrthoMode returns. Example: base (2, 3) and an ortho result of (7, 3) give
            ' delta (5, 0).
            If IsEffectiveOrtho() Then targetPoint = ApplyOrthoMode(targetPoint, EditBasePoint)
            Dim deltaX = targetPoint.X - EditBasePoint.X
            Dim deltaY = targetPoint.Y - EditBasePoint.Y

            ' Hareket mesafesi çok küçükse işlemi iptal et
            If Math.Abs(deltaX) < 0.0001F AndAlso Math.Abs(deltaY) < 0.0001F Then
                ' A displacement under 0.0001 on both axes is treated as a repeated click on the
                ' base point; IsEditing stays True, so the next click is measured from the same
                ' base.
                KomutAdiToolStripStatusLabel1.Text = "Taşıma - Hedef base ile aynı"
                Return
            End If

            ' Nesneleri taşıma işlemini uygula
            MoveEntities(deltaX, deltaY)

            ' Taşıma işlemi bittiğinde, yeniden seçim yapmadan result göster
            IsEditing = False
            ' IsEditing and the preview are cleared before SaveState and ResetCommand so the next
            ' click starts a fresh move; calling SaveState after MoveEntities records the moved
            ' positions.
            PreviewEntity = Nothing ' Preview'ı temizle
            SaveState() ' Undo için geçmişe kaydet
            ResetCommand()
            KomutAdiToolStripStatusLabel1.Text = "Taşıma tamamlandı"

            PanelCanvas.Invalidate()
        End If
    End Sub

    ''' <summary>
    ''' Offset takes two clicks, tracked by offsetFirstStage: the first fixes the source entity, and
    ''' the second gives the point passed to PerformOffset, after which ResetOffsetCommand ends the
    ''' command.
    ''' </summary>
    Private Sub HandleOffsetClick(worldPoint As PointF)
        ' Offset: önce nesneyi seç, sonra yönü belirt
        If offsetFirstStage Then
            Dim clickedEntity As Entity = Nothing

            ' 1) Önce SelectionManager'daki önceki seçimi kullan (varsa)
            If _selectionManager IsNot Nothing AndAlso _selectionManager.Count > 0 Then
                ' An existing selection wins over the click position: when anything is selected,
                ' its first entity is the offset source and the hit test is skipped entirely.
                clickedEntity = _selectionManager.Selected(0)
            Else
                ' 2) Seçim yoksa HitTest'e git
                clickedEntity = _selectionService.HitTest(worldPoint, zoomLevel)
            End If

            ' When the hit test finds nothing, offsetFirstStage stays True, so the next click
            ' tries the selection again.
            If clickedEntity IsNot Nothing Then
                ' Seçim ile çakışma yoksa (gereksiz tekrar ekleme gerektirmez)
                If _selectionManager Is Nothing OrElse _selectionManager.Count = 0 OrElse _selectionManager.Selected(0) IsNot clickedEntity Then
                    If _selectionManager IsNot Nothing Then
                        _selectionManager.Clear()
                        _selectionManager.AddEntity(clickedEntity, False)
                    End If
                End If

                ' Advancing the stage routes the next click to PerformOffset.
                offsetFirstStage = False
                KomutAdiToolStripStatusLabel1.Text = "Offset - Yönü belirleyin (tıklayın)"
            Else
                KomutAdiToolStripStatusLabel1.Text = "Offset - Geçerli bir nesne seçin"
            End If
        Else
            ' Offset işlemi
            PerformOffset(worldPoint)
            ' Offset bittiğinde komutu resetle
            ResetOffsetCommand()
        End If
    End Sub

    ''' <summary>
    ''' Center-then-radius circle: the first click creates a zero-radius preview and opens the
    ''' dynamic input form, and the second resolves the radius from the form or the cursor and
    ''' commits the circle.
    ''' </summary>
    Private Sub HandleCircleClick(e As MouseEventArgs, worldPoint As PointF)
        If Not IsDrawing Then
            ' İlk tıklama: Merkezi belirle
            Dim center = worldPoint
            PreviewEntity = New CircleEntity With {
        .CenterPoint = center,
        .Radius = 0,
        .Layer = LayerManagerRef.AktifKatman.Name,
        .Color = "ByLayer",
        .LineType = "ByLayer"
    }
            IsDrawing = True
            ' _perpendicularBasePoint holds the center while the radius is being picked and is
            ' cleared when the circle is committed.
            _perpendicularBasePoint = center

            ' Dinamik giriş formunu göster (tek pencere: 'X', 'Y', 'L')
            ShowDynamicInputForm(New Point(e.X, e.Y))
            KomutAdiToolStripStatusLabel1.Text = "Daire - Yarıçapı belirleyin (L = Yarıçap)"
        Else
            ' İkinci tıklama: Yarıçapı belirle ve daireyi ekle
            Dim c = CType(PreviewEntity, CircleEntity)
            Dim targetPoint = worldPoint ' Ham DÜNYA DÜZENİ noktasıyla başla

            ' Dinamik girişler aktifse kısıtları uygula
            Dim isDynamicInputActive As Boolean = (dynamicInputForm IsNot Nothing _
                                               AndAlso dynamicInputForm.Visible _
                                               AndAlso ((dynamicInputForm.IsXLocked OrElse dynamicInputForm.IsYLocked OrElse dynamicInputForm.IsLengthLocked) _
                                               OrElse dynamicInputForm.IsAngleLocked))
            ' The cursor is constrained only when the form is visible and has at least one X, Y,
            ' length or angle lock; the result feeds the distance fallback below.
            If isDynamicInputActive Then
                targetPoint = ApplyDynamicInputConstraints(targetPoint, c.CenterPoint)
            End If

            ' Kilit önceliği (robust parsing + WCS dönüşümü):
            '  1) L kilidi aktifse kilitli uzunluğu kullan
            '  2) Dinamik form açıksa metin alanını oku (WCS'ye dönüştür)
            '  3) Hiçbiri yoksa ham hesap (targetPoint)
            Dim radius As Single = Single.NaN
            ' NaN marks that no radius has been found yet, so each later source is tried only when
            ' the earlier ones produced nothing usable.
            If dynamicInputForm IsNot Nothing AndAlso dynamicInputForm.IsLengthLocked Then
                Dim rL As Single
                ' A locked length that fails to parse or is not positive leaves radius NaN, so the
                ' same text is read again below through ParseUserLengthToWCS. Example: a locked
                ' value of "5" gives radius 5 regardless of the cursor.
                If Single.TryParse(dynamicInputForm.LengthValue, rL) AndAlso rL > 0 AndAlso Not Single.IsNaN(rL) Then radius = rL
            End If
            ' This branch also runs when the form is hidden or has no locks, as long as its length
            ' field holds text, so a typed value overrides the cursor distance.
            If Single.IsNaN(radius) AndAlso dynamicInputForm IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(dynamicInputForm.LengthValue) Then
                ' Metin alanındaki değer ParseUserLengthToWCS ile WCS'ye dönüştürülür
                Dim rForm As Single = ParseUserLengthToWCS(dynamicInputForm.LengthValue)
                If Not Single.IsNaN(rForm) AndAlso Not Single.IsInfinity(rForm) AndAlso rForm > 0 Then
                    radius = rForm
                End If
            End If
            ' Only when both form sources fail is the radius the distance from the center to the
            ' constrained cursor point.
            If Single.IsNaN(radius) Then radius = CalculateDistance(targetPoint, c.CenterPoint)
            ' Radii below 0.001, NaN or infinite are rejected without leaving drawing mode; the
            ' preview and center stay, so another click can complete the circle.
            If Single.IsNaN(radius) OrElse Single.IsInfinity(radius) OrElse radius < 0.001F Then
                KomutAdiToolStripStatusLabel1.Text = "Daire - Yarıçap geçersiz (0 veya çok yakın), başka bir noktaya tıklayın"
                Return
            End If
            ' The preview object itself becomes the stored circle, which is why PreviewEntity is
            ' set to Nothing below instead of being reused.
            c.Radius = radius
            ApplyActiveDrawingProperties(PreviewEntity)
            Entities.Add(PreviewEntity)
            SaveState()
            MarkSpatialGridDirty()
            ' Locks are cleared after the commit so the next circle starts from free cursor input.
            If dynamicInputForm IsNot Nothing Then dynamicInputForm.ClearAllLocks()
            PreviewEntity = Nothing
            IsDrawing = False
            _perpendicularBasePoint = Nothing
            ResetCommand()
            KomutAdiToolStripStatusLabel1.Text = $"Daire tamamlandı (R = {c.Radius:F2})"
        End If
    End Sub

    ''' <summary>
    ''' Corner-to-corner rectangle: the first click stores OriginalStartPoint on a zero-size
    ''' preview, and the second normalises the two corners into a RectangleF and adds a new entity
    ''' built from them.
    ''' </summary>
    Private Sub HandleRectangleClick(e As MouseEventArgs, worldPoint As PointF)
        If Not IsDrawing Then
            ' İlk tıklama: Birinci köşeyi belirle
            Dim startPoint = worldPoint

            ' Preview entity oluştur, başlangıç noktasını sakla
            PreviewEntity = New RectangleEntity(New RectangleF(startPoint.X, startPoint.Y, 0, 0)) With {
        .Layer = LayerManagerRef.AktifKatman.Name,
        .Color = "ByLayer",
        .LineType = "ByLayer",
        .OriginalStartPoint = startPoint
    }
            IsDrawing = True
            _perpendicularBasePoint = startPoint
            KomutAdiToolStripStatusLabel1.Text = "Dikdörtgen - Karşı köşeyi tıklayın veya Enter ile ölçü girin"
        Else
            ' İkinci tıklama: Karşı köşeyi belirle ve dikdörtgeni ekle
            Dim r = CType(PreviewEntity, RectangleEntity)
            ' The first corner is read from OriginalStartPoint, not from the preview's rectangle,
            ' which starts zero-sized.
            Dim x1 = r.OriginalStartPoint.X
            Dim y1 = r.OriginalStartPoint.Y
            Dim targetPoint = worldPoint
            ' Ortho modunda targetPoint'i zorla
            If IsEffectiveOrtho() Then targetPoint = ApplyOrthoMode(targetPoint, r.OriginalStartPoint)
            ' Dinamik giriş aktifse constraint uygula
            If dynamicInputForm IsNot Nothing AndAlso dynamicInputForm.Visible _
                AndAlso ((dynamicInputForm.IsXLocked OrElse dynamicInputForm.IsYLocked OrElse dynamicInputForm.IsLengthLocked) _
                OrElse dynamicInputForm.IsAngleLocked) Then
                ' Ortho is applied first and dynamic-input locks second, so the locks act on the
                ' already constrained point, both measured from the first corner.
                targetPoint = ApplyDynamicInputConstraints(targetPoint, r.OriginalStartPoint)
            End If
            ' Width and height are absolute values and the origin takes the smaller coordinates,
            ' so click order does not matter. Example: first corner (10, 20) and second (4, 25)
            ' give origin (4, 20) and size 6 × 5.
            Dim rectWidth = Math.Abs(targetPoint.X - x1)
            Dim rectHeight = Math.Abs(targetPoint.Y - y1)

            ' Boyut 0 kontrolü -> yoksa işaret çift tıklanmış ya da takılı kalmış olabilir, çizimi pas geç
            If rectWidth < 0.001F AndAlso rectHeight < 0.001F Then
                ' A click is rejected only when it matches the first corner on both axes; a zero
                ' width with a non-zero height still passes and creates a zero-width rectangle.
                KomutAdiToolStripStatusLabel1.Text = "Dikdörtgen - Boyut 0 olamaz, başka bir noktaya tıklayın"
            Else
                Dim rect As New RectangleF(Math.Min(x1, targetPoint.X), Math.Min(y1, targetPoint.Y), rectWidth, rectHeight)
                ' A fresh entity is built instead of committing the preview, copying its layer,
                ' colour, line type and weight before ApplyActiveDrawingProperties runs.
                Dim newRectangle As New RectangleEntity(rect) With {
                    .Layer = r.Layer,
                    .Color = r.Color,
                    .LineType = r.LineType,
                    .LineWeight = r.LineWeight
                }
                ApplyActiveDrawingProperties(newRectangle)
                Entities.Add(newRectangle)
                SaveState()
                If dynamicInputForm IsNot Nothing Then dynamicInputForm.ClearAllLocks()
                PreviewEntity = Nothing
                IsDrawing = False
                _perpendicularBasePoint = Nothing
                ResetCommand()
                KomutAdiToolStripStatusLabel1.Text = $"Dikdörtgen tamamlandı ({rectWidth:F2} × {rectHeight:F2})"
            End If
        End If
    End Sub

    ''' <summary>
    ''' Chained line drawing: the first click starts a preview, and every later click commits a
    ''' segment and immediately starts a new one from its end, so IsDrawing stays True and this
    ''' method never ends the chain.
    ''' </summary>
    Private Sub HandleLineClick(e As MouseEventArgs, worldPoint As PointF)
        If Not IsDrawing Then
            ' İlk tıklama: başlangıç noktasını belirle
            Dim start = worldPoint
            PreviewEntity = New LineEntity With {
        .StartPoint = start,
        .EndPoint = start,
        .Layer = LayerManagerRef.AktifKatman.Name,
        .Color = "ByLayer",
        .LineType = "ByLayer"
    }
            IsDrawing = True
            _perpendicularBasePoint = start

            ' Dinamik giriş formunu göster (tek pencere: 'X', 'Y', 'L')
            ShowDynamicInputForm(New Point(e.X, e.Y))
            KomutAdiToolStripStatusLabel1.Text = "Çizgi - Bitiş noktasını belirleyin"
        Else
            ' Sonraki tıklamalar: sonlandır
            Dim line = CType(PreviewEntity, LineEntity)
            Dim finalEnd = worldPoint

            ' Yapışkan referans hattı aktifse bitiş noktasını sonsuz doğru üzerine izdüşür
            If _parallelRefActive OrElse _perpRefActive Then
                ' The sticky perpendicular reference takes priority over the parallel one when
                ' both are active; the end point is projected onto the infinite line through that
                ' reference's base point, and ortho and dynamic input are skipped.
                Dim dir = If(_perpRefActive, _perpRefDirection, _parallelRefDirection)
                Dim bp = If(_perpRefActive, _perpRefBasePoint, _parallelRefBasePoint)
                finalEnd = ProjectOnInfiniteLine(bp, dir, worldPoint)
            Else
                ' Dinamik giriş aktifse ApplyDynamicInputConstraints kullan
                Dim isDynamicInputActive As Boolean = (dynamicInputForm IsNot Nothing _
                    AndAlso dynamicInputForm.Visible _
                    AndAlso ((dynamicInputForm.IsXLocked OrElse dynamicInputForm.IsYLocked OrElse dynamicInputForm.IsLengthLocked) _
                    OrElse dynamicInputForm.IsAngleLocked))

                ' Dynamic-input locks and ortho are exclusive on this path: when any lock is
                ' active, ortho is not applied here.
                If isDynamicInputActive Then
                    finalEnd = ApplyDynamicInputConstraints(finalEnd, line.StartPoint)
                Else
                    ' Dinamik giriş aktif değilse, ortho modunda targetPoint'i zorla
                    If IsEffectiveOrtho() Then finalEnd = ApplyOrthoMode(finalEnd, line.StartPoint)
                End If
            End If

            ' Ardışık nokta kontrolü
            If CalculateDistance(finalEnd, line.StartPoint) < 0.0001F Then
                ' Ortho ile projeksiyonu sıfırladıysa ham world point'i dene
                Dim rawWorld = ScreenToWorld(New PointF(e.X, e.Y))
                ' When constraints collapse the end onto the start, the point is recomputed from
                ' the raw mouse position through ScreenToWorld, which drops reference and lock
                ' constraints but re-applies ortho; only if it is still under 0.0001 from the
                ' start is the click rejected.
                finalEnd = rawWorld
                If IsEffectiveOrtho() Then finalEnd = ApplyOrthoMode(finalEnd, line.StartPoint)
                If CalculateDistance(finalEnd, line.StartPoint) < 0.0001F Then
                    KomutAdiToolStripStatusLabel1.Text = "Çizgi - Bitiş noktası çok yakın, başka bir noktaya tıklayın"
                    Return
                End If
            End If

            ' The committed entity is the preview object itself, so a fresh LineEntity is created
            ' below; reusing this object would alter the stored line.
            line.EndPoint = finalEnd
            ApplyActiveDrawingProperties(line)
            Entities.Add(PreviewEntity)
            SaveState()
            If dynamicInputForm IsNot Nothing Then dynamicInputForm.ClearAllLocks()

            ' Çizginin bitiş noktasını sonraki başlangıç noktası olarak kullan (örnek: çoklu çizgi desteği)
            Dim newStart = finalEnd
            ' The new preview starts and ends at finalEnd, giving a zero-length segment until the
            ' next click supplies its end; the perpendicular base and the input form move with it.
            PreviewEntity = New LineEntity With {
        .StartPoint = newStart,
        .EndPoint = newStart,
        .Layer = LayerManagerRef.AktifKatman.Name,
        .Color = "ByLayer",
        .LineType = "ByLayer"
    }
            _perpendicularBasePoint = newStart
            ShowDynamicInputForm(New Point(e.X, e.Y))

            KomutAdiToolStripStatusLabel1.Text = "Çizgi - Sonraki bitiş noktasını belirleyin"
        End If
    End Sub

    ''' <summary>
    ''' Vertices accumulate in the shared polylinePoints list; each click appends one and hands the
    ''' preview a new copy, so later changes to the list never reach the preview directly. This
    ''' handler only adds points and never commits the polyline.
    ''' </summary>
    Private Sub HandlePolylineClick(e As MouseEventArgs, worldPoint As PointF)
        If Not IsDrawing Then
            ' İlk tıklama: İlk nokta
            polylinePoints.Clear()
            polylinePoints.Add(worldPoint)
            PreviewEntity = New PolylineEntity(New List(Of PointF)(polylinePoints), False) With {
        .Layer = LayerManagerRef.AktifKatman.Name,
        .Color = "ByLayer",
        .LineType = "ByLayer"
    }
            ' _perpendicularBasePoint always tracks the last vertex, which here is the only one.
            _perpendicularBasePoint = polylinePoints(polylinePoints.Count - 1)
            IsDrawing = True

            ' Dinamik giriş formunu göster (X/Y + L + A)
            ShowDynamicInputForm(New Point(e.X, e.Y))
            KomutAdiToolStripStatusLabel1.Text = "Polyline - Sonraki noktayı belirleyin"
        Else
            ' Sonraki tıklamalar: Noktaları ekle
            Dim targetPoint = worldPoint

            ' Yapışkan referans hattı aktifse noktayı sonsuz doğru üzerine izdüşür
            If _parallelRefActive OrElse _perpRefActive Then
                Dim dir = If(_perpRefActive, _perpRefDirection, _parallelRefDirection)
                Dim bp = If(_perpRefActive, _perpRefBasePoint, _parallelRefBasePoint)
                ' The projection is anchored at the last vertex, not at the reference's base
                ' point, so the new segment runs along the reference direction from where the
                ' polyline currently ends.
                targetPoint = ProjectOnInfiniteLine(polylinePoints(polylinePoints.Count - 1), dir, worldPoint)
            Else
                ' Ortho Mode
                If IsEffectiveOrtho() Then
                    ' Unlike the line command, ortho and dynamic-input locks are applied one after
                    ' the other, ortho first, both measured from the last vertex.
                    Dim lastPoint = polylinePoints(polylinePoints.Count - 1)
                    targetPoint = ApplyOrthoMode(targetPoint, lastPoint)
                End If

                ' Dinamik giriş kısıtlarını uygula
                If dynamicInputForm IsNot Nothing AndAlso dynamicInputForm.Visible _
                    AndAlso ((dynamicInputForm.IsXLocked OrElse dynamicInputForm.IsYLocked OrElse dynamicInputForm.IsLengthLocked) _
                    OrElse dynamicInputForm.IsAngleLocked) Then
                    Dim lastPoint = polylinePoints(polylinePoints.Count - 1)
                    targetPoint = ApplyDynamicInputConstraints(targetPoint, lastPoint)
                End If
            End If

            ' Ardışık nokta çakışmasını önle
            Dim lastPointCheck = polylinePoints(polylinePoints.Count - 1)
            ' This uses the same collapse fallback as lines: a point within 0.0001 of the last
            ' vertex is recomputed from the raw mouse position with only ortho, and it is rejected
            ' if still too close, so no zero-length segment is stored.
            If CalculateDistance(targetPoint, lastPointCheck) < 0.0001F Then
                ' Ortho ile projeksiyonu sıfırladıysa ham world point'i dene
                Dim rawWorld = ScreenToWorld(New PointF(e.X, e.Y))
                targetPoint = rawWorld
                If IsEffectiveOrtho() Then targetPoint = ApplyOrthoMode(targetPoint, lastPointCheck)
                If CalculateDistance(targetPoint, lastPointCheck) < 0.0001F Then
                    KomutAdiToolStripStatusLabel1.Text = "Polyline - Nokta çok yakın, başka bir noktaya tıklayın"
                    Return
                End If
            End If

            ' The vertex is appended only after the checks pass, so a rejected click leaves both
            ' the list and the preview unchanged.
            polylinePoints.Add(targetPoint)
            _perpendicularBasePoint = polylinePoints(polylinePoints.Count - 1)
            ' The preview's Points is replaced by a new copy of the list; nothing is added to
            ' Entities here, so the growing polyline stays only in the preview.
            CType(PreviewEntity, PolylineEntity).Points = New List(Of PointF)(polylinePoints)

            ' Aktif katman stilini polyline'e uygula
            ApplyActiveDrawingProperties(PreviewEntity)

            ' direkt show
            ShowDynamicInputForm(New Point(e.X, e.Y))

            ' The count includes the first point, so after the second click the status reads 2.
            KomutAdiToolStripStatusLabel1.Text = $"Polyline - {polylinePoints.Count}. nokta eklendi (Enter: Bitir, Sağ Tık: Bitir)"
        End If
    End Sub

    ''' <summary>
    ''' Works like the polyline handler on the same polylinePoints list, but the preview is a
    ''' MultilineEntity built from currentMultilineOffset, currentMultilineCount and the "Center"
    ''' argument, and it is rebuilt on each click instead of updated in place.
    ''' </summary>
    Private Sub HandleMultilineClick(e As MouseEventArgs, worldPoint As PointF)
        If Not IsDrawing Then
            ' İlk tıklama: İlk noktayı ekle
            polylinePoints.Clear()
            polylinePoints.Add(worldPoint)
            PreviewEntity = New MultilineEntity(New List(Of PointF)(polylinePoints), currentMultilineOffset, currentMultilineCount, "Center") With {
        .Layer = LayerManagerRef.AktifKatman.Name,
        .Color = "ByLayer",
        .LineType = "ByLayer"
    }
            _perpendicularBasePoint = polylinePoints(polylinePoints.Count - 1)
            IsDrawing = True

            ' Dinamik giriş formunu göster (X/Y + L + A)
            ShowDynamicInputForm(New Point(e.X, e.Y))
            KomutAdiToolStripStatusLabel1.Text = "Multiline - İkinci noktayı belirleyin (Enter/Sağ Tık: Bitir)"
        Else
            ' Sonraki tıklamalar: Noktaları ekle
            Dim targetPoint = worldPoint

            ' Yapışkan referans hattı aktifse noktayı sonsuz doğru üzerine izdüşür
            If _parallelRefActive OrElse _perpRefActive Then
                Dim dir = If(_perpRefActive, _perpRefDirection, _parallelRefDirection)
                Dim bp = If(_perpRefActive, _perpRefBasePoint, _parallelRefBasePoint)
                ' As in the polyline handler, the projection is anchored at the last vertex along
                ' the chosen reference direction.
                targetPoint = ProjectOnInfiniteLine(polylinePoints(polylinePoints.Count - 1), dir, worldPoint)
            Else
                ' Ortho Mode
                If IsEffectiveOrtho() Then
                    Dim lastPoint = polylinePoints(polylinePoints.Count - 1)
                    targetPoint = ApplyOrthoMode(targetPoint, lastPoint)
                End If

                ' Dinamik giriş kısıtlarını uygula
                If dynamicInputForm IsNot Nothing AndAlso dynamicInputForm.Visible _
                    AndAlso ((dynamicInputForm.IsXLocked OrElse dynamicInputForm.IsYLocked OrElse dynamicInputForm.IsLengthLocked) _
                    OrElse dynamicInputForm.IsAngleLocked) Then
                    Dim lastPoint = polylinePoints(polylinePoints.Count - 1)
                    targetPoint = ApplyDynamicInputConstraints(targetPoint, lastPoint)
                End If
            End If

            ' Ardışık nokta çakışmasını önle
            Dim lastPointCheck = polylinePoints(polylinePoints.Count - 1)
            ' The collapse fallback and rejection mirror the polyline handler, with the same
            ' 0.0001 threshold.
            If CalculateDistance(targetPoint, lastPointCheck) < 0.0001F Then
                ' Ortho ile projeksiyonu sıfırladıysa ham world point'i dene
                Dim rawWorld = ScreenToWorld(New PointF(e.X, e.Y))
                targetPoint = rawWorld
                If IsEffectiveOrtho() Then targetPoint = ApplyOrthoMode(targetPoint, lastPointCheck)
                If CalculateDistance(targetPoint, lastPointCheck) < 0.0001F Then
                    KomutAdiToolStripStatusLabel1.Text = "Multiline - Nokta çok yakın, başka bir noktaya tıklayın"
                    Return
                End If
            End If
            polylinePoints.Add(targetPoint)
            ' The perpendicular base follows the new vertex; the preview is then replaced by a new
            ' MultilineEntity built from the active layer and ByLayer values, so nothing set on
            ' the old preview carries over.
            _perpendicularBasePoint = polylinePoints(polylinePoints.Count - 1)

            ' Yeni noktaya göre preview entity oluştur
            PreviewEntity = New MultilineEntity(New List(Of PointF)(polylinePoints), currentMultilineOffset, currentMultilineCount, "Center") With {
        .Layer = LayerManagerRef.AktifKatman.Name,
        .Color = "ByLayer",
        .LineType = "ByLayer"
    }

            ' direkt show
            ShowDynamicInputForm(New Point(e.X, e.Y))

            KomutAdiToolStripStatusLabel1.Text = $"Multiline - {polylinePoints.Count}. nokta eklendi (Enter: Bitir, Sağ Tık: Bitir)"
        End If
    End Sub

    ''' <summary>
    ''' Three-click arc driven by arcStage: stage 0 takes the center, stage 1 a diameter end point
    ''' that gives the radius and start angle, and stage 2 the end angle before committing.
    ''' arcCenter, arcRadius and arcStartAngle carry the values between clicks.
    ''' </summary>
    Private Sub HandleArcClick(e As MouseEventArgs, worldPoint As PointF)
        If arcStage = 0 Then
            ' İlk tık: Merkez
            Dim center = worldPoint
            arcCenter = center
            arcRadius = 0
            arcStartAngle = 0
            _perpendicularBasePoint = center
            ' arcStage advances before the preview is built, so the next click is treated as the
            ' diameter end even though the radius is still 0.
            arcStage = 1
            PreviewEntity = New ArcEntity With {
        .CenterPoint = center,
        .Radius = 0,
        .StartAngle = 0,
        .EndAngle = 0,
        .Layer = LayerManagerRef.AktifKatman.Name,
        .Color = "ByLayer",
        .LineType = "ByLayer"
    }
            IsDrawing = True

            ' Dinamik giriş formunu göster (tek pencere: 'X', 'Y', 'L')
            ShowDynamicInputForm(New Point(e.X, e.Y))
            KomutAdiToolStripStatusLabel1.Text = "Yay - Çapın uç noktasını belirleyin (L = Çap)"
        ElseIf arcStage = 1 Then
            ' İkinci tık: Çap uç noktası — Yarıçap ve başlangıç açısı belirlenir
            Dim secondPt = worldPoint
            ' Dinamik giriş kontrolü (X/Y kilidi vb.)
            If dynamicInputForm IsNot Nothing AndAlso dynamicInputForm.Visible _
        AndAlso ((dynamicInputForm.IsXLocked OrElse dynamicInputForm.IsYLocked OrElse dynamicInputForm.IsLengthLocked) _
        OrElse dynamicInputForm.IsAngleLocked) Then
                ' Locks in this stage are measured from the arc center.
                secondPt = ApplyDynamicInputConstraints(secondPt, arcCenter)
            End If
            ' Dinamik giriş formundan çapı al
            Dim diameter As Single = ParseUserLengthToWCS(dynamicInputForm.LengthValue)
            ' Kullanıcı geçerli metin girmişse onu kullan
            If Not Single.IsNaN(diameter) AndAlso diameter > 0 Then
                ' A typed length is read as a diameter and halved, and only the direction to the
                ' constrained click sets the start angle. Example: a typed 10 gives radius 5.
                arcRadius = diameter / 2
                arcStartAngle = CalculateAngle(arcCenter, secondPt)
            Else
                ' Formdan geçerli çap gelmezse noktadan al
                Dim d = CalculateDistance(secondPt, arcCenter)
                ' Without a typed value the radius is half the click distance while the center
                ' stays at the first click; center (0, 0) and click (10, 0) give radius 5,
                ' starting at (5, 0). Distances under 0.001 keep stage 1.
                If d < 0.001F Then
                    KomutAdiToolStripStatusLabel1.Text = "Çap 0 olamaz - tekrar tıklayın"
                    Return
                End If
                arcRadius = d / 2
                arcStartAngle = CalculateAngle(arcCenter, secondPt)
            End If
            ' The base point is cleared once the radius is fixed, and the preview is rebuilt with
            ' equal start and end angles, so it has no sweep yet.
            _perpendicularBasePoint = Nothing
            arcStage = 2
            PreviewEntity = New ArcEntity(arcCenter, arcRadius, arcStartAngle, arcStartAngle) With {
        .Layer = LayerManagerRef.AktifKatman.Name,
        .Color = "ByLayer",
        .LineType = "ByLayer"
    }
            KomutAdiToolStripStatusLabel1.Text = $"Yay - Bitiş açısını belirleyin (R={arcRadius:F2})"
        ElseIf arcStage = 2 Then
            ' Üçüncü tık: Bitiş açısı belirle
            Dim angleRad As Single

            Dim targetPoint = worldPoint ' Ham DÜNYA DÜZENİ noktasıyla başla

            ' Dinamik giriş kısıtlarını uygula (sadece Açı kilidi gerekli, X/Y filtresi yapma yay geniş alanı destekler)
            If dynamicInputForm IsNot Nothing _
           AndAlso dynamicInputForm.IsAngleLocked Then

                Dim angle As Single
                ' With the angle lock on, AngleValue is used as parsed, with no unit conversion,
                ' and a parse failure falls back to the cursor angle. The lock is read even when
                ' the form is hidden, and X/Y locks are ignored in this stage.
                If Single.TryParse(dynamicInputForm.AngleValue, angle) Then
                    angleRad = angle
                Else
                    ' Parse hatası durumunda noktadan al
                    angleRad = CalculateAngle(arcCenter, targetPoint)
                End If
            Else
                ' Dinamik giriş yok, noktadan al
                angleRad = CalculateAngle(arcCenter, targetPoint)
            End If

            Dim endAngle As Single = angleRad

            ' The sweep runs from start to end and is wrapped by adding 360 once, so the angles
            ' are handled as degrees. Example: start 350 and end 10 give -340 + 360 = 20. A sweep
            ' under 0.1 is rejected and stage 2 stays active.
            Dim sweep = endAngle - arcStartAngle
            If sweep < 0 Then sweep += 360
            If sweep < 0.1F Then
                KomutAdiToolStripStatusLabel1.Text = "Yay - Bitiş açısı başlangıç ile aynı, başka bir noktaya tıklayın"
            Else
                Dim newArc As New ArcEntity(arcCenter, arcRadius, arcStartAngle, endAngle) With {
            .Layer = LayerManagerRef.AktifKatman.Name,
            .Color = "ByLayer",
            .LineType = "ByLayer"
        }
                ApplyActiveDrawingProperties(newArc)
                Entities.Add(newArc)
                SaveState()
                ' Reset yay state
                arcStage = 0
                ' Every arc field is reset along with the preview and IsDrawing, so the next click
                ' starts again at stage 0.
                arcCenter = PointF.Empty
                arcRadius = 0
                arcStartAngle = 0
                PreviewEntity = Nothing
                IsDrawing = False
                _perpendicularBasePoint = Nothing
                If dynamicInputForm IsNot Nothing Then dynamicInputForm.ClearAllLocks()
                ResetCommand()
                KomutAdiToolStripStatusLabel1.Text = "Yay tamamlandı"
            End If
        End If
    End Sub

    ''' <summary>
    ''' Ellipse in three clicks tracked by _ellipseStep: both ends of the major axis, then a point
    ''' whose perpendicular distance sets the minor ratio. The stored axis ends are the geometry
    ''' used by both this handler and UpdateEllipsePreview.
    ''' </summary>
    Private Sub HandleEllipseClick(e As MouseEventArgs, worldPoint As PointF)
        ' Testing IsDrawing as well as the step means that whenever drawing is off, a click starts
        ' a new ellipse whatever _ellipseStep holds.
        If Not IsDrawing OrElse _ellipseStep = 0 Then
            ' 1) Ana eksenin 1. ucu (AxisStart) belirleniyor
            _ellipseAxisStart = worldPoint
            _ellipseAxisEnd = worldPoint
            ' The preview starts collapsed on the first point, with ratio 0.5 and a full 0 to 360
            ' range.
            PreviewEntity = New EllipseEntity With {
        .CenterPoint = _ellipseAxisStart,
        .MajorAxisEndPoint = _ellipseAxisStart,
        .MinorAxisRatio = 0.5F,
        .StartAngle = 0.0F,
        .EndAngle = 360.0F,
        .Layer = LayerManagerRef.AktifKatman.Name,
        .Color = "ByLayer",
        .LineType = "ByLayer"
    }
            _ellipseStep = 1
            IsDrawing = True
            KomutAdiToolStripStatusLabel1.Text = "Elips - Ana eksenin 2. ucunu belirleyin"
            PanelCanvas.Invalidate()
        ElseIf _ellipseStep = 1 Then
            ' 2) Ana eksenin 2. ucu belirleniyor, preview canlıya geçiyor
            Dim e1 = TryCast(PreviewEntity, EllipseEntity)
            ' If the preview is not an EllipseEntity, the command is abandoned rather than
            ' rebuilt.
            If e1 Is Nothing Then
                ResetCommand()
                Exit Sub
            End If

            ' worldPoint üzerinde dynamicInput uygula
            Dim targetPoint = worldPoint
            If HasActiveDynamicInputLocks() Then
                targetPoint = ApplyDynamicInputConstraints(targetPoint, _ellipseAxisStart)
            End If

            Dim d12 = CalculateDistance(targetPoint, _ellipseAxisStart)
            ' Coincident axis ends, under 0.001 apart, are rejected and the step stays at 1.
            If d12 < 0.001F Then
                KomutAdiToolStripStatusLabel1.Text = "Elips - İki uç noktası aynı olamaz, başka bir noktaya tıklayın"
                Exit Sub
            End If

            _ellipseAxisEnd = targetPoint
            ' The center becomes the midpoint of the two clicks, so the semi-major length is half
            ' the clicked distance, and the ratio is set to 0.5.
            ApplyEllipseAxisEndpoints(e1, _ellipseAxisStart, _ellipseAxisEnd)
            e1.MinorAxisRatio = 0.5F

            _ellipseStep = 2
            KomutAdiToolStripStatusLabel1.Text = "Elips - Küçük eksen mesafesini belirleyin (veya Enter ile %50 oran)"
            PanelCanvas.Invalidate()
        Else
            ' 3) Küçük eksen belirlenir/kesinleştirilir (ana eksen sabit)
            Dim e2 = TryCast(PreviewEntity, EllipseEntity)
            If e2 Is Nothing Then
                ResetCommand()
                Exit Sub
            End If

            ' The endpoints are reapplied from the stored fields so the committed major axis is
            ' exactly the one clicked at step 1, whatever the preview last showed.
            ApplyEllipseAxisEndpoints(e2, _ellipseAxisStart, _ellipseAxisEnd)

            ' worldPoint üzerinde dynamicInput uygula
            Dim targetPoint2 = worldPoint
            ' In this step locks are measured from the ellipse center, not from the first axis
            ' end.
            If HasActiveDynamicInputLocks() Then
                targetPoint2 = ApplyDynamicInputConstraints(targetPoint2, e2.CenterPoint)
            End If

            ' The cursor's distance perpendicular to the major axis, divided by the semi-major
            ' length, becomes the ratio, clamped to 0.05 to 1; a cursor on the axis keeps 0.5.
            Dim ratio = CalculateEllipseMinorRatio(e2.CenterPoint, e2.MajorAxisEndPoint, targetPoint2, 0.5F)
            e2.MinorAxisRatio = ratio

            ApplyActiveDrawingProperties(e2)
            ' The preview object itself is stored, so PreviewEntity is cleared and every ellipse
            ' field is reset afterwards.
            Entities.Add(e2)
            SaveState()

            PreviewEntity = Nothing
            _ellipseStep = 0
            _ellipseAxisStart = PointF.Empty
            _ellipseAxisEnd = PointF.Empty
            IsDrawing = False

            If dynamicInputForm IsNot Nothing Then dynamicInputForm.ClearAllLocks()

            ResetCommand()
            ' P0 formats the ratio as a whole percent, so 0.4 is shown as 40 %.
            KomutAdiToolStripStatusLabel1.Text = $"Elips tamamlandı (Oran: {ratio:P0})"
            PanelCanvas.Invalidate()
        End If
    End Sub

    ' Elips preview'unu anlık günceller
    Private Sub UpdateEllipsePreview(worldPoint As PointF)
        ' Preview güncellemesi GEREKTİRMEZ durumlar:
        ' - Çizim yok
        ' - Adım 0 (ana eksenin 1. ucu henüz seçilmedi)
        If Not IsDrawing OrElse _ellipseStep = 0 Then Exit Sub

        ' Only an EllipseEntity preview is updated; nothing is committed or saved here, and the
        ' stored axis fields are never changed, so a click still uses the values set by
        ' HandleEllipseClick.
        Dim e = TryCast(PreviewEntity, EllipseEntity)
        If e Is Nothing Then Exit Sub

        If _ellipseStep = 1 Then
            ' Ana eksenin 2. ucu preview (hareket halinde)
            ' worldPoint üzerinde dynamicInput uygula
            Dim targetPoint = worldPoint
            If HasActiveDynamicInputLocks() Then
                targetPoint = ApplyDynamicInputConstraints(targetPoint, _ellipseAxisStart)
            End If
            Dim d12 = CalculateDistance(targetPoint, _ellipseAxisStart)
            ' At step 1 the preview is left unchanged while the constrained cursor is within
            ' 0.0001 of the first end, so a zero-length major axis is never shown.
            If d12 < 0.0001F Then Exit Sub ' Henüz mesafe belirleyici değilse preview güncelleme yapma
            ApplyEllipseAxisEndpoints(e, _ellipseAxisStart, targetPoint)
        ElseIf _ellipseStep = 2 Then
            ' Küçük eksen yarıçapı preview (hareket halinde)
            ApplyEllipseAxisEndpoints(e, _ellipseAxisStart, _ellipseAxisEnd)
            ' worldPoint üzerinde dynamicInput uygula
            Dim targetPoint2 = worldPoint
            If HasActiveDynamicInputLocks() Then
                targetPoint2 = ApplyDynamicInputConstraints(targetPoint2, e.CenterPoint)
            End If
            ' Step 2 mirrors the commit path: the same endpoints, the same lock origin and the
            ' same 0.5 fallback, so the preview ratio matches what a click at this point would
            ' store.
            e.MinorAxisRatio = CalculateEllipseMinorRatio(e.CenterPoint, e.MajorAxisEndPoint, targetPoint2, 0.5F)
        End If
    End Sub

    ''' <summary>
    ''' Stores the midpoint of the two major-axis ends as the center and the second point as
    ''' MajorAxisEndPoint. Example: (0, 0) and (10, 0) give center (5, 0) and end (10, 0), a
    ''' semi-major length of 5. A Nothing ellipse is ignored.
    ''' </summary>
    Private Sub ApplyEllipseAxisEndpoints(ellipse As EllipseEntity, p1 As PointF, p2 As PointF)
        If ellipse Is Nothing Then Exit Sub
        ellipse.CenterPoint = New PointF((p1.X + p2.X) * 0.5F, (p1.Y + p2.Y) * 0.5F)
        ellipse.MajorAxisEndPoint = p2
    End Sub

    ''' <summary>
    ''' Projects the cursor offset onto the unit normal of the major axis to get the half minor
    ''' axis, then divides it by the semi-major length a. Example: center (0, 0), major end (10, 0)
    ''' and cursor (3, 4) give a = 10, normal distance 4 and ratio 0.4; cursor (3, 20) gives 2,
    ''' clamped to 1. A degenerate axis returns fallbackRatio.
    ''' </summary>
    Private Function CalculateEllipseMinorRatio(centerPt As PointF, majorEndPt As PointF, cursorPt As PointF, fallbackRatio As Single) As Single
        Dim a = CalculateDistance(majorEndPt, centerPt)
        If a < 0.0001F Then Return fallbackRatio

        Dim dx = majorEndPt.X - centerPt.X
        Dim dy = majorEndPt.Y - centerPt.Y
        Dim ux = dx / a
        Dim uy = dy / a

        Dim vx = cursorPt.X - centerPt.X
        Dim vy = cursorPt.Y - centerPt.Y
        ' -uy*vx + ux*vy is the 2D cross product of the unit axis with the offset, the signed
        ' distance from the axis line; Abs makes either side valid, and a cursor on the axis
        ' returns fallbackRatio.
        Dim perp = Math.Abs(-uy * vx + ux * vy)
        If perp < 0.0001F Then Return fallbackRatio

        Dim ratio = perp / a
        ' The 0.05 floor keeps the minor axis from shrinking to nothing, and the 1.0 cap means the
        ' minor axis never exceeds the major.
        Return Math.Max(0.05F, Math.Min(1.0F, ratio))
    End Function

    ''' <summary>
    ''' True only when the form exists, is visible and has any X, Y, length or angle lock; the same
    ''' test is written inline in the other handlers.
    ''' </summary>
    Private Function HasActiveDynamicInputLocks() As Boolean
        Return dynamicInputForm IsNot Nothing AndAlso dynamicInputForm.Visible _
               AndAlso ((dynamicInputForm.IsXLocked OrElse dynamicInputForm.IsYLocked OrElse dynamicInputForm.IsLengthLocked) _
                        OrElse dynamicInputForm.IsAngleLocked)
    End Function

End Class
