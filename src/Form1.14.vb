' Handles the canvas view and geometry helpers for the main form: testing a point against a
' rectangle with a tolerance, enabling the undo and redo menu items, zooming about the canvas
' centre, fitting the view to every drawable entity, regenerating cached bounds, finding crossing
' points between lines, polylines, circles and rectangles, moving entities and picking entities
' under a point. The zoom and regen methods act on the shared viewport object, copy its Scale into
' zoomLevel and repaint PanelCanvas through Invalidate. MoveEntity and RegenCommand both work on
' the shared Entities list and the spatial grid. MoveEntity marks the grid dirty, and RegenCommand
' rebuilds it after clearing each entity's bounds cache. Selection is kept consistent in two
' places: MoveEntity swaps moved objects in SelectedEntities, and RegenCommand drops selected
' entities of _selectionManager that are no longer in Entities.
Imports System.Drawing.Drawing2D
Imports System.IO
Imports System.Text.Json
Imports System.Windows.Forms.VisualStyles.VisualStyleElement
Imports WelveZa.Commands

Partial Public Class Form1
    Inherits Form

    'Viewport, zoom, grid, snap, tüm çizim uzayı ile ilgili tanımlamaların yapıldığı bölüm.

    Private Function IsPointInOrNearRectangle(ByVal worldPoint As PointF, ByVal rectEntity As RectangleEntity, ByVal tolerance As Single) As Boolean
        ' Grows the rectangle by tolerance on every side. For WorldRect (0,0,10,10) and tolerance
        ' 1, the grown box is (-1,-1,12,12).
        Dim expandedRect As New RectangleF(rectEntity.WorldRect.X - tolerance, rectEntity.WorldRect.Y - tolerance,
                                                rectEntity.WorldRect.Width + 2 * tolerance, rectEntity.WorldRect.Height + 2 * tolerance)

        ' RectangleF.Contains includes the left and top edges but not the right and bottom ones.
        ' So (10.5,5) passes here, while (11,5), exactly tolerance past the right side, does not.
        If expandedRect.Contains(worldPoint) Then
            Return True
        End If

        ' Distances to each side line. The band checks below use them to accept points lying
        ' exactly on the far edges of the grown box, which Contains rejects.
        Dim distToLeft As Single = Math.Abs(worldPoint.X - rectEntity.WorldRect.Left)
        Dim distToRight As Single = Math.Abs(worldPoint.X - rectEntity.WorldRect.Right)
        Dim distToTop As Single = Math.Abs(worldPoint.Y - rectEntity.WorldRect.Top)
        Dim distToBottom As Single = Math.Abs(worldPoint.Y - rectEntity.WorldRect.Bottom)

        ' These ranges include both ends, unlike Contains, so a point exactly tolerance beyond a
        ' side still counts as inside the band.
        Dim withinXStrict = (worldPoint.X >= rectEntity.WorldRect.Left - tolerance AndAlso worldPoint.X <= rectEntity.WorldRect.Right + tolerance)
        Dim withinYStrict = (worldPoint.Y >= rectEntity.WorldRect.Top - tolerance AndAlso worldPoint.Y <= rectEntity.WorldRect.Bottom + tolerance)

        If withinXStrict AndAlso (distToTop <= tolerance OrElse distToBottom <= tolerance) Then Return True
        ' Example (11,5) against (0,0,10,10) with tolerance 1: withinYStrict is true and
        ' distToRight is 1, so the point is accepted here.
        If withinYStrict AndAlso (distToLeft <= tolerance OrElse distToRight <= tolerance) Then Return True

        Return False
    End Function

    ''' <summary>
    ''' Undo is enabled only when UndoStack holds at least two entries, so a single entry leaves it
    ''' disabled. Redo needs just one entry on RedoStack.
    ''' </summary>
    Private Sub UpdateUndoRedoButtons()
        UstMenu_Undocu.Enabled = UndoStack.Count > 1
        UstMenu_Redocu.Enabled = RedoStack.Count > 0
    End Sub

    ''' <summary>
    ''' Zooms in by 10% about the world point under the centre of PanelCanvas. That point is found
    ''' with ScreenToWorld before the scale changes, so it stays fixed on screen.
    ''' </summary>
    Private Sub ZoomIn()
        Dim screenCenter = New PointF(PanelCanvas.Width / 2, PanelCanvas.Height / 2)
        Dim worldCenter = ScreenToWorld(screenCenter)
        ZoomAtPoint(worldCenter, 1.1F)
    End Sub

    Private Sub ZoomOut()
        Dim screenCenter = New PointF(PanelCanvas.Width / 2, PanelCanvas.Height / 2)
        Dim worldCenter = ScreenToWorld(screenCenter)
        ' Uses the reciprocal of 1.1, so one ZoomIn followed by one ZoomOut returns to the
        ' starting scale, apart from float rounding.
        ZoomAtPoint(worldCenter, 1.0F / 1.1F)
    End Sub

    ''' <summary>
    ''' ZOOM EXTENTS: Tüm çizileni ekrana sığdırır.
    ''' - Outlier (uzak nesne) filtreleme eklendi
    ''' - Minimum extent garanti edildi
    ''' - InvalidateBounds kaldırıldı (performans)
    ''' </summary>
    Public Sub ZoomExtents()
        ' Saves the current view before anything changes, including on the empty-drawing path
        ' below.
        SaveViewportState()

        ' With no entities, the view resets to the origin at scale 50 and the method returns
        ' without computing bounds.
        If Entities Is Nothing OrElse Entities.Count = 0 Then
            viewport.WorldCenter = New PointF(0, 0)
            viewport.Scale = 50
            zoomLevel = viewport.Scale
            PanelCanvas.Invalidate()
            Return
        End If

        ' ViewSize is refreshed from the canvas only when both client dimensions exceed
        ' MAX_VIEWPORT_HISTORY. Otherwise ZoomToExtents works with the view size viewport already
        ' holds.
        If PanelCanvas.ClientSize.Width > MAX_VIEWPORT_HISTORY AndAlso PanelCanvas.ClientSize.Height > MAX_VIEWPORT_HISTORY Then
            viewport.ViewSize = PanelCanvas.ClientSize
        End If

        ' === ADIM 1: Tüm görünür nesnelerin bounding box'larını topla ===
        ' InvalidateBounds kaldırıldı — cached bounds yeterli olmalı
        Dim entityBounds As New List(Of Tuple(Of Entity, RectangleF))(Entities.Count)
        ' Skips null and hidden entities, and those the layer manager does not allow to be drawn.
        ' The layer check runs only when LayerManagerRef exists.
        For Each ent In Entities
            If ent IsNot Nothing AndAlso ent.IsVisible Then
                If LayerManagerRef IsNot Nothing AndAlso Not LayerManagerRef.CanDrawEntity(ent) Then Continue For
                ' A box is kept when at least one side is positive, so a zero-thickness box,
                ' such as that of an exactly horizontal line, still counts; NaN, infinite or
                ' far-off boxes are left out below.
                Dim bounds = ent.GetCachedBoundingBox()
                ' Geçerlilik filtresi: NaN, Infinity, aşırı büyük değerler
                If (bounds.Width > 0 OrElse bounds.Height > 0) AndAlso
                   Not Single.IsNaN(bounds.Width) AndAlso Not Single.IsNaN(bounds.Height) AndAlso
                   Not Single.IsInfinity(bounds.Width) AndAlso Not Single.IsInfinity(bounds.Height) AndAlso
                   Math.Abs(bounds.Left) < 100000000 AndAlso Math.Abs(bounds.Top) < 100000000 Then
                    ' Pairs each box with its entity, so the outlier filter and the extent loop
                    ' read the same box without asking the entity again.
                    entityBounds.Add(Tuple.Create(ent, bounds))
                End If
            End If
        Next

        ' === ADIM 2: Extent'leri hesapla / Outlier filtreleme ===
        Dim minX As Single = Single.MaxValue
        ' Starting from the opposite extremes lets the first box processed set all four limits.
        Dim minY As Single = Single.MaxValue
        Dim maxX As Single = Single.MinValue
        Dim maxY As Single = Single.MinValue
        Dim outlierCount As Integer = 0

        ' The extent loop records which entity and which box set each of the four limits.
        Dim leftEntity As Entity = Nothing
        Dim topEntity As Entity = Nothing
        Dim rightEntity As Entity = Nothing
        Dim bottomEntity As Entity = Nothing

        Dim leftBBox As RectangleF = Nothing
        Dim topBBox As RectangleF = Nothing
        Dim rightBBox As RectangleF = Nothing
        Dim bottomBBox As RectangleF = Nothing

        ' >= 20 nesne olduğunda istatistiksel outlier filtresi uygula (IQR yöntemi)
        Dim entitiesToCalculate As List(Of Tuple(Of Entity, RectangleF)) = entityBounds
        ' The filter runs only with at least 20 valid boxes; smaller sets go straight to the
        ' extent loop unfiltered.
        If entityBounds.Count >= 20 Then
            ' X ve Y sınırları için sıralı değerler
            Dim xStatsValues As List(Of Single) = entityBounds.Select(Function(x) x.Item2.Left).OrderBy(Function(v) v).ToList()
            ' Left and Top edges are sorted for the lower limits and Right and Bottom edges for
            ' the upper ones. Each list is sorted on its own, so one index can point at different
            ' entities in different lists.
            Dim xStatsValues2 As List(Of Single) = entityBounds.Select(Function(x) x.Item2.Right).OrderBy(Function(v) v).ToList()
            Dim yStatsValues As List(Of Single) = entityBounds.Select(Function(x) x.Item2.Top).OrderBy(Function(v) v).ToList()
            Dim yStatsValues2 As List(Of Single) = entityBounds.Select(Function(x) x.Item2.Bottom).OrderBy(Function(v) v).ToList()

            ' Q1 ve Q3 için indeksler
            Dim q1Idx As Integer = Math.Floor(entityBounds.Count * 0.25)
            ' The indices are floor(25%) and floor(75%) of the count. For 20 boxes they are 5 and
            ' 15, so xMinStats is the sixth smallest Left and xMaxStats the sixteenth smallest
            ' Right.
            Dim q3Idx As Integer = Math.Floor(entityBounds.Count * 0.75)
            If q3Idx >= entityBounds.Count Then q3Idx = entityBounds.Count - 1

            ' Basit istatistiksel sınırlar
            Dim xMinStats As Single = xStatsValues(q1Idx)
            Dim xMaxStats As Single = xStatsValues2(q3Idx)
            Dim yMinStats As Single = yStatsValues(q1Idx)
            Dim yMaxStats As Single = yStatsValues2(q3Idx)

            ' Sınırları daha geniş tutalım ki çok fazla atmayalım, min genişlik 20 birim garanti
            Dim xRange As Single = Math.Max(20.0F, xMaxStats - xMinStats)
            ' Each span is at least 20 units wide, so tightly clustered drawings are not trimmed
            ' too hard.
            Dim yRange As Single = Math.Max(20.0F, yMaxStats - yMinStats)

            ' IQR'in 1.0 katı kadar tolerans (aşırı uzakları at) - Kullanıcı İstegi: Agresif Outlier Filtresi
            Const factor As Single = 1.0F
            ' Since factor is 1, the margin equals the span. With xMinStats 0 and xMaxStats 10,
            ' the span becomes 20, so a box is kept only when Left >= -20 and Right <= 30.
            Dim xMargin As Single = xRange * factor
            Dim yMargin As Single = yRange * factor

            ' Sadece içeride olanları seç
            Dim filteredBounds As List(Of Tuple(Of Entity, RectangleF)) = entityBounds.Where(Function(item)
                                                                                                 ' A box must lie wholly inside the widened limits on
                                                                                                 ' all four sides; a single edge outside drops the
                                                                                                 ' entity.
                                                                                                 Return item.Item2.Left >= xMinStats - xMargin AndAlso item.Item2.Right <= xMaxStats + xMargin AndAlso
                                                                                                        item.Item2.Top >= yMinStats - yMargin AndAlso item.Item2.Bottom <= yMaxStats + yMargin
                                                                                             End Function).ToList()

            ' Filtre sonrası nesne kaldıysa filtrelenmiş listeyi kullan
            If filteredBounds.Count > 0 Then
                ' If every box would be dropped, the full list is used instead and outlierCount
                ' stays zero, so the status text reports no exclusions.
                outlierCount = entityBounds.Count - filteredBounds.Count
                entitiesToCalculate = filteredBounds
            End If
        End If

        ' A plain min/max over the chosen boxes gives the extents.
        For Each tup In entitiesToCalculate
            Dim bounds = tup.Item2
            If bounds.Left < minX Then minX = bounds.Left : leftEntity = tup.Item1 : leftBBox = bounds
            If bounds.Top < minY Then minY = bounds.Top : topEntity = tup.Item1 : topBBox = bounds
            If bounds.Right > maxX Then maxX = bounds.Right : rightEntity = tup.Item1 : rightBBox = bounds
            If bounds.Bottom > maxY Then maxY = bounds.Bottom : bottomEntity = tup.Item1 : bottomBBox = bounds
        Next

        ' === ADIM 3: Hiç geçerli nesne yoksa varsayılan sınırlar ===
        If entityBounds.Count = 0 Then
            ' Reached only when entities exist but none gave a usable box. The view then fits a 20
            ' by 20 square about the origin.
            minX = -10.0F
            maxX = 10.0F
            minY = -10.0F
            maxY = 10.0F
        End If

        ' === ADIM 4: Minimum extent garantisi ===
        ' Çizim alanı çok küçükse (örn. sadece 1 çizgi), extent'i genişlet
        Dim rangeX As Single = maxX - minX
        Dim rangeY As Single = maxY - minY

        ' Minimum görsel genişlik/yükseklik garantisi (1 birim = çok küçük olabilir)
        If rangeX < 1.0F Then
            ' A span under one unit is replaced by exactly one unit about its centre. For a line
            ' from (0,5) to (10,5), rangeY is 0, so Y becomes 4.5 to 5.5 while X stays 0 to 10.
            Dim centerX = (minX + maxX) / 2.0F
            minX = centerX - 0.5F
            maxX = centerX + 0.5F
        End If
        If rangeY < 1.0F Then
            Dim centerY = (minY + maxY) / 2.0F
            minY = centerY - 0.5F
            maxY = centerY + 0.5F
        End If

        ' ZoomToExtents receives the adjusted limits, and zoomLevel is then synced to the scale it
        ' set.
        viewport.ZoomToExtents(minX, minY, maxX, maxY)
        zoomLevel = viewport.Scale
        PanelCanvas.Invalidate()

        Dim outlierMsg As String = If(outlierCount > 0, $" ({outlierCount} aykırı nesne dışlandı)", "")
        ' Reports the limits after the minimum-extent step, to two decimals, and adds the outlier
        ' count only when it is above zero.
        KomutAdiToolStripStatusLabel1.Text = $"Zoom Extents: Alan [{minX:F2}, {minY:F2}] - [{maxX:F2}, {maxY:F2}]{outlierMsg}"
    End Sub

    ''' <summary>
    ''' REGEN komutu — tüm nesnelerin bounds cache'ini yeniler, spatial grid'i
    ''' yeniden oluşturur, viewport'u günceller ve seçili nesneleri korur.
    ''' </summary>
    Public Sub RegenCommand()
        ' The timer starts and the entity count is taken before any work, so the message reports
        ' the count at the start.
        Dim sw = Stopwatch.StartNew()
        Dim entCount = If(Entities IsNot Nothing, Entities.Count, 0)

        Try
            If PanelCanvas IsNot Nothing AndAlso PanelCanvas.ClientSize.Width > 0 Then
                viewport.ViewSize = PanelCanvas.ClientSize
            End If

            ' A zero or negative scale is reset to 200 before being copied, so zoomLevel never
            ' receives such a value from here.
            If viewport.Scale <= 0 Then
                viewport.Scale = 200.0
            End If
            zoomLevel = viewport.Scale

            ' 2. Tüm nesnelerin cache'ini geçersiz kıl (özellikle SwingArc bounds'ları)
            If Entities IsNot Nothing Then
                For Each ent In Entities
                    If ent Is Nothing Then Continue For
                    ' Each entity is wrapped on its own, so one failing invalidation does not stop
                    ' the rest. Splines have a second cache that is cleared as well.
                    Try
                        ent.InvalidateBoundsCache()
                        If TypeOf ent Is SplineEntity Then DirectCast(ent, SplineEntity).InvalidateCache()
                    Catch
                    End Try
                Next
            End If

            ' 3. Spatial grid'i yeniden oluştur (fiili nesne konumlarıyla senkronize et)
            RebuildSpatialGrid()

            ' 4. Seçili nesneleri yeniden senkronize et
            If _selectionManager IsNot Nothing Then
                ' Keeps, in selection order, only selected entities still present in Entities;
                ' SetEntities then replaces the selection with that list.
                Dim validSelection As New List(Of Entity)()
                For Each sel In _selectionManager.Selected
                    If sel IsNot Nothing AndAlso Entities.Contains(sel) Then
                        validSelection.Add(sel)
                    End If
                Next
                _selectionManager.SetEntities(validSelection, False)
                ' An unfinished window selection is dropped as well.
                If _selectionManager.IsWindowSelecting Then
                    _selectionManager.ResetWindow()
                End If
            End If

            ' 5. Aktif komut varsa sıfırla (regen sırasında tutarsızlığı önlemek için)
            If Not String.IsNullOrEmpty(CurrentCommand) Then
                ResetCommand()
            End If

            ' 6. Redraw
            PanelCanvas.Invalidate()

            ' Elapsed time covers the whole regen, including the spatial grid rebuild. This text
            ' is written only when every step succeeded.
            sw.Stop()
            KomutAdiToolStripStatusLabel1.Text = $"REGEN tamamlandı — {entCount} nesne, {sw.ElapsedMilliseconds} ms"

        Catch ex As Exception
            ' An exception stops the regen where it happened, so the later steps, including the
            ' repaint, are skipped and the error message is shown instead.
            KomutAdiToolStripStatusLabel1.Text = "REGEN hatası: " & ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' Tests the segment against each pair of consecutive entries in Points. n points give n-1
    ''' tests, and fewer than two points give an empty list.
    ''' </summary>
    Private Function GetLinePolylineIntersections(ByVal lineStart As PointF, ByVal lineEnd As PointF, ByVal polyline As PolylineEntity) As List(Of PointF)
        Dim intersections As New List(Of PointF)
        Dim points As List(Of PointF) = polyline.Points

        For i As Integer = 0 To points.Count - 2
            Dim p1 As PointF = points(i)
            Dim p2 As PointF = points(i + 1)

            ' Hits are appended in segment order; a test with no value adds nothing.
            Dim intersection As PointF? = GetLineLineIntersection(lineStart, lineEnd, p1, p2)
            If intersection.HasValue Then
                intersections.Add(intersection.Value)
            End If
        Next

        Return intersections
    End Function

    ''' <summary>
    ''' Compares every segment of the first polyline with every segment of the second. Points counts
    ''' of 4 and 3 give 3 x 2 = 6 tests, and results come out grouped by the first polyline's
    ''' segments.
    ''' </summary>
    Private Function GetPolylinePolylineIntersections(ByVal polyline1 As PolylineEntity, ByVal polyline2 As PolylineEntity) As List(Of PointF)
        Dim intersections As New List(Of PointF)
        Dim points1 As List(Of PointF) = polyline1.Points
        Dim points2 As List(Of PointF) = polyline2.Points

        For i As Integer = 0 To points1.Count - 2
            For j As Integer = 0 To points2.Count - 2
                Dim p1 As PointF = points1(i)
                Dim p2 As PointF = points1(i + 1)
                Dim p3 As PointF = points2(j)
                Dim p4 As PointF = points2(j + 1)

                Dim intersection As PointF? = GetLineLineIntersection(p1, p2, p3, p4)
                If intersection.HasValue Then
                    intersections.Add(intersection.Value)
                End If
            Next
        Next

        Return intersections
    End Function

    ''' <summary>
    ''' Builds four edges corner to corner: (Left,Top) to (Right,Top), then (Right,Bottom), then
    ''' (Left,Bottom) and back. Each edge is passed to GetLineCircleIntersections with the circle's
    ''' centre and radius.
    ''' </summary>
    Private Function GetCircleRectangleIntersections(ByVal circle As CircleEntity, ByVal rectEntity As RectangleEntity) As List(Of PointF)
        Dim intersections As New List(Of PointF)
        Dim rect As RectangleF = rectEntity.WorldRect

        Dim sides As New List(Of (PointF, PointF)) From {
        (New PointF(rect.Left, rect.Top), New PointF(rect.Right, rect.Top)),
        (New PointF(rect.Right, rect.Top), New PointF(rect.Right, rect.Bottom)),
        (New PointF(rect.Right, rect.Bottom), New PointF(rect.Left, rect.Bottom)),
        (New PointF(rect.Left, rect.Bottom), New PointF(rect.Left, rect.Top))
    }

        For Each side In sides
            Dim inters As List(Of PointF) = GetLineCircleIntersections(side.Item1, side.Item2, circle.CenterPoint, circle.Radius)
            ' Results from the four edges are concatenated in that edge order.
            intersections.AddRange(inters)
        Next

        Return intersections
    End Function

    Private Function GetRectangleRectangleIntersections(ByVal rect1 As RectangleEntity, ByVal rect2 As RectangleEntity) As List(Of PointF)
        Dim intersections As New List(Of PointF)
        Dim r1 As RectangleF = rect1.WorldRect
        Dim r2 As RectangleF = rect2.WorldRect

        ' Returns the points where the two outlines cross. Example: (0,0,10,10) and
        ' (5,5,10,10) give (10,5) and (5,10). Rectangles that only touch give a
        ' zero-size overlap, which counts as empty, so nothing is returned.
        Dim intersectionRect As RectangleF = RectangleF.Intersect(r1, r2)
        ' Edges are tested only when the rectangles overlap, which skips all 16 segment tests for
        ' rectangles apart from each other.
        If Not intersectionRect.IsEmpty Then
            Dim c1 As PointF() = {New PointF(r1.Left, r1.Top), New PointF(r1.Right, r1.Top), New PointF(r1.Right, r1.Bottom), New PointF(r1.Left, r1.Bottom)}
            Dim c2 As PointF() = {New PointF(r2.Left, r2.Top), New PointF(r2.Right, r2.Top), New PointF(r2.Right, r2.Bottom), New PointF(r2.Left, r2.Bottom)}
            ' Mod 4 joins the fourth corner back to the first, so each rectangle contributes four
            ' closed edges and all 16 edge pairs are tested.
            For i As Integer = 0 To 3
                For j As Integer = 0 To 3
                    Dim p As PointF? = GetLineLineIntersection(c1(i), c1((i + 1) Mod 4), c2(j), c2((j + 1) Mod 4))
                    If p.HasValue Then intersections.Add(p.Value)
                Next
            Next
        End If

        Return intersections
    End Function

    ''' <summary>
    ''' Moves by replacement: each known type is removed from Entities and a new instance at the
    ''' shifted position is added. The moved entity therefore ends up last in Entities, and because
    ''' SelectEntitiesAtPoint walks from the end, it becomes the first hit there. Only the
    ''' properties listed in each branch are copied; any others take the new object's defaults.
    ''' </summary>
    Public Sub MoveEntity(ent As Entity, deltaX As Single, deltaY As Single)
        If TypeOf ent Is LineEntity Then
            Dim line = CType(ent, LineEntity)
            Dim newStart = New PointF(line.StartPoint.X + deltaX, line.StartPoint.Y + deltaY)
            Dim newEnd = New PointF(line.EndPoint.X + deltaX, line.EndPoint.Y + deltaY)

            Entities.Remove(line)
            Dim newLine As New LineEntity(newStart, newEnd) With {
                .Layer = line.Layer,
                .Color = line.Color,
                .LineType = line.LineType,
                .LineWeight = line.LineWeight
            }
            Entities.Add(newLine)
            MarkSpatialGridDirty()

            ' Swaps the old object for the new one in SelectedEntities so the selection follows
            ' the move. Every branch below repeats this pattern.
            SelectedEntities.Remove(line)
            SelectedEntities.Add(newLine)

        ElseIf TypeOf ent Is CircleEntity Then
            Dim circle = CType(ent, CircleEntity)
            Dim newCenter = New PointF(circle.CenterPoint.X + deltaX, circle.CenterPoint.Y + deltaY)

            Entities.Remove(circle)
            Dim newCircle As New CircleEntity(newCenter, circle.Radius) With {
                .Layer = circle.Layer,
                .Color = circle.Color,
                .LineType = circle.LineType,
                .LineWeight = circle.LineWeight
            }
            Entities.Add(newCircle)

            SelectedEntities.Remove(circle)
            SelectedEntities.Add(newCircle)

        ElseIf TypeOf ent Is RectangleEntity Then
            Dim rectangle = CType(ent, RectangleEntity)
            ' Only the corner shifts; width and height are kept.
            Dim newRect = New RectangleF(rectangle.WorldRect.X + deltaX, rectangle.WorldRect.Y + deltaY, rectangle.WorldRect.Width, rectangle.WorldRect.Height)

            Entities.Remove(rectangle)
            Dim newRectangle As New RectangleEntity(newRect) With {
                .Layer = rectangle.Layer,
                .Color = rectangle.Color,
                .LineType = rectangle.LineType,
                .LineWeight = rectangle.LineWeight
            }
            Entities.Add(newRectangle)

            SelectedEntities.Remove(rectangle)
            SelectedEntities.Add(newRectangle)

        ElseIf TypeOf ent Is PolylineEntity Then
            Dim polyline = CType(ent, PolylineEntity)
            Dim newPoints As New List(Of PointF)
            For Each point In polyline.Points
                newPoints.Add(New PointF(point.X + deltaX, point.Y + deltaY))
            Next

            Entities.Remove(polyline)
            ' The constructor receives False, and IsClosed is then copied from the original, so a
            ' closed polyline stays closed.
            Dim newPolyline As New PolylineEntity(newPoints, False) With {
                .Layer = polyline.Layer,
                .Color = polyline.Color,
                .LineType = polyline.LineType,
                .LineWeight = polyline.LineWeight,
                .IsClosed = polyline.IsClosed
            }
            Entities.Add(newPolyline)

            SelectedEntities.Remove(polyline)
            SelectedEntities.Add(newPolyline)

        ElseIf TypeOf ent Is MultilineEntity Then
            Dim multiline = CType(ent, MultilineEntity)
            Dim newPoints As New List(Of PointF)
            For Each point In multiline.Points
                newPoints.Add(New PointF(point.X + deltaX, point.Y + deltaY))
            Next

            Entities.Remove(multiline)
            ' Offset distance and line count are kept, while the last constructor argument is
            ' always "Center".
            Dim newMultiline As New MultilineEntity(newPoints, multiline.OffsetDistance, multiline.NumberOfLines, "Center") With {
                .Layer = multiline.Layer,
                .Color = multiline.Color,
                .LineType = multiline.LineType,
                .LineWeight = multiline.LineWeight
            }
            Entities.Add(newMultiline)

            SelectedEntities.Remove(multiline)
            SelectedEntities.Add(newMultiline)

        ElseIf TypeOf ent Is TextEntity Then
            Dim textEnt = CType(ent, TextEntity)
            ' Font, height, style, alignment and rotation are all copied, so only the position
            ' changes.
            Dim newPos = New PointF(textEnt.Position.X + deltaX, textEnt.Position.Y + deltaY)

            Entities.Remove(textEnt)
            Dim newText As New TextEntity(newPos, textEnt.TextString) With {
                .Layer = textEnt.Layer,
                .Color = textEnt.Color,
                .LineType = textEnt.LineType,
                .LineWeight = textEnt.LineWeight,
                .FontFamily = textEnt.FontFamily,
                .TextHeight = textEnt.TextHeight,
                .FontStyle = textEnt.FontStyle,
                .Alignment = textEnt.Alignment,
                .Rotation = textEnt.Rotation
            }
            Entities.Add(newText)

            SelectedEntities.Remove(textEnt)
            SelectedEntities.Add(newText)

        ElseIf TypeOf ent Is PointEntity Then
            Dim pointEnt = CType(ent, PointEntity)
            Dim newPos = New PointF(pointEnt.Position.X + deltaX, pointEnt.Position.Y + deltaY)

            Entities.Remove(pointEnt)
            Dim newPoint As New PointEntity(newPos) With {
                .Layer = pointEnt.Layer,
                .Color = pointEnt.Color,
                .LineType = pointEnt.LineType,
                .LineWeight = pointEnt.LineWeight
            }
            Entities.Add(newPoint)

            SelectedEntities.Remove(pointEnt)
            SelectedEntities.Add(newPoint)

        ElseIf TypeOf ent Is LinearDimensionEntity Then
            Dim dimEnt = CType(ent, LinearDimensionEntity)
            Dim newStart = New PointF(dimEnt.StartPoint.X + deltaX, dimEnt.StartPoint.Y + deltaY)
            Dim newEnd = New PointF(dimEnt.EndPoint.X + deltaX, dimEnt.EndPoint.Y + deltaY)

            Entities.Remove(dimEnt)
            Dim newDim As New LinearDimensionEntity(newStart, newEnd) With {
                .Layer = dimEnt.Layer,
                .Color = dimEnt.Color,
                .LineType = dimEnt.LineType,
                .LineWeight = dimEnt.LineWeight,
                .DimensionLineOffset = dimEnt.DimensionLineOffset,
                .TextOverride = dimEnt.TextOverride,
                .TextHeight = dimEnt.TextHeight
            }
            Entities.Add(newDim)

            SelectedEntities.Remove(dimEnt)
            SelectedEntities.Add(newDim)

        ElseIf TypeOf ent Is AlignedDimensionEntity Then
            Dim dimEnt = CType(ent, AlignedDimensionEntity)
            ' Shifts ScreenStart and ScreenEnd by the same deltas used for the other types.
            Dim newStart = New PointF(dimEnt.ScreenStart.X + deltaX, dimEnt.ScreenStart.Y + deltaY)
            Dim newEnd = New PointF(dimEnt.ScreenEnd.X + deltaX, dimEnt.ScreenEnd.Y + deltaY)

            Entities.Remove(dimEnt)
            Dim newDim As New AlignedDimensionEntity(newStart, newEnd) With {
                .Layer = dimEnt.Layer,
                .Color = dimEnt.Color,
                .LineType = dimEnt.LineType,
                .LineWeight = dimEnt.LineWeight,
                .DimensionLineOffset = dimEnt.DimensionLineOffset,
                .TextOverride = dimEnt.TextOverride,
                .TextHeight = dimEnt.TextHeight
            }
            Entities.Add(newDim)

            SelectedEntities.Remove(dimEnt)
            SelectedEntities.Add(newDim)

        ElseIf TypeOf ent Is AngularDimensionEntity Then
            Dim dimEnt = CType(ent, AngularDimensionEntity)
            Dim newVertex = New PointF(dimEnt.VertexPoint.X + deltaX, dimEnt.VertexPoint.Y + deltaY)
            Dim newRay1 = New PointF(dimEnt.Ray1Point.X + deltaX, dimEnt.Ray1Point.Y + deltaY)
            Dim newRay2 = New PointF(dimEnt.Ray2Point.X + deltaX, dimEnt.Ray2Point.Y + deltaY)
            ' The text position override is shifted only when one is set; otherwise the new
            ' dimension has none either.
            Dim newTextPos As PointF? = Nothing
            If dimEnt.TextPositionOverride.HasValue Then
                newTextPos = New PointF(dimEnt.TextPositionOverride.Value.X + deltaX, dimEnt.TextPositionOverride.Value.Y + deltaY)
            End If

            Entities.Remove(dimEnt)
            Dim newDim As New AngularDimensionEntity(newVertex, newRay1, newRay2, dimEnt.ArcRadius) With {
            .Layer = dimEnt.Layer,
            .Color = dimEnt.Color,
            .LineType = dimEnt.LineType,
            .LineWeight = dimEnt.LineWeight,
            .LineWeightIsByLayer = dimEnt.LineWeightIsByLayer,
            .LineTypeScale = dimEnt.LineTypeScale,
            .IsVisible = dimEnt.IsVisible,
            .TextHeight = dimEnt.TextHeight,
            .TextPositionOverride = newTextPos
        }
            Entities.Add(newDim)

            SelectedEntities.Remove(dimEnt)
            SelectedEntities.Add(newDim)

        ElseIf TypeOf ent Is PolygonEntity Then
            Dim polygon = CType(ent, PolygonEntity)
            Dim newCenter = New PointF(polygon.CenterPoint.X + deltaX, polygon.CenterPoint.Y + deltaY)

            Entities.Remove(polygon)
            ' Radius, side count, rotation and the inscribed flag are kept; only the centre moves.
            Dim newPolygon As New PolygonEntity(newCenter, polygon.Radius, polygon.Sides, polygon.RotationAngle) With {
                .IsInscribed = polygon.IsInscribed,
                .Layer = polygon.Layer,
                .Color = polygon.Color,
                .LineType = polygon.LineType,
                .LineWeight = polygon.LineWeight,
                .LineWeightIsByLayer = polygon.LineWeightIsByLayer,
                .LineTypeScale = polygon.LineTypeScale,
                .IsVisible = polygon.IsVisible
            }
            Entities.Add(newPolygon)

            SelectedEntities.Remove(polygon)
            SelectedEntities.Add(newPolygon)

        ElseIf TypeOf ent Is HatchEntity Then
            Dim hatch = CType(ent, HatchEntity)
            Dim newBoundaryPoints As New List(Of PointF)
            ' Every boundary point is shifted, and the hatch pattern is copied over.
            For Each point In hatch.BoundaryPoints
                newBoundaryPoints.Add(New PointF(point.X + deltaX, point.Y + deltaY))
            Next

            Entities.Remove(hatch)
            Dim newHatch As New HatchEntity(newBoundaryPoints) With {
                .Layer = hatch.Layer,
                .Color = hatch.Color,
                .LineType = hatch.LineType,
                .LineWeight = hatch.LineWeight,
                .HatchPattern = hatch.HatchPattern
            }
            Entities.Add(newHatch)

            SelectedEntities.Remove(hatch)
            SelectedEntities.Add(newHatch)
        End If
        ' Runs on every call, including for a type matched by no branch, which leaves Entities and
        ' the selection unchanged.
        MarkSpatialGridDirty()
    End Sub

    Friend Function SelectEntitiesAtPoint(ByVal worldPoint As PointF) As List(Of Entity)
        ' Turns 15 into world units by dividing it by viewport.Scale. At scale 50 the result is
        ' 0.3 units; a scale at or below 0.0001 is treated as 1, giving 15 units.
        Dim tolerance As Single = If(Me.viewport.Scale > 0.0001F, Me.viewport.Scale, 1.0F)
        ' Gerçek dünya birimi olarak çok küçük bir tolerans değeri (yaklaşık 15 piksel)
        Dim worldTolerance As Single = 15.0F / tolerance

        ' Walks from last to first, so later-added entities come first in the result.
        Dim hits As New List(Of Entity)()
        For i As Integer = Entities.Count - 1 To 0 Step -1
            ' Entities on layers the layer manager does not allow selected are skipped before the
            ' hit test.
            Dim ent As Entity = Entities(i)

            ' Layer-lock koruması
            If Not LayerManagerRef.CanSelectEntity(ent) Then Continue For

            ' The hit test itself is the entity's own, given the point and the world tolerance.
            If ent.IsPointOnEntity(worldPoint, worldTolerance) Then
                ' Only this point's hits are returned; earlier picks are not carried over.
                hits.Add(ent)
            End If
        Next

        Return hits
    End Function

End Class
