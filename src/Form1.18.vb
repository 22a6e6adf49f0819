' Turns a raw cursor position in world coordinates into a snapped point, names the kind of snap
' found, and handles selection, a key-release event and rotate previews on the drawing form.
' SnapPointWCS does the main search. It applies grid rounding when grid snap is on. Otherwise it
' asks the spatial grid for nearby entities and scores perpendicular, entity, intersection and
' nearest candidates against one shared running best distance. GetSnapThresholdWCS sets the
' pixel-based tolerance used by both snap methods, and GetSnapTypeDisplayName feeds
' DrawSnapTooltip. The rotate helpers work on clones, so the selected originals stay unchanged
' until RotateEntities swaps in rotated copies.
Imports System.Runtime.InteropServices
Imports System.ComponentModel
Imports System.Drawing.Printing
Imports System.Security.Cryptography
Imports System.Text.Json
Imports System.Net


Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' v0.60: Snap nokta hesaplama - Entity snap algoritmasını ayırır.
    ''' Bu metod ham dünya noktasından en yakın snap noktasını hesaplar.
    ''' </summary>
    Private Function SnapPointWCS(rawWorldPoint As PointF, Optional perpendicularBase As PointF? = Nothing) As PointF
        ' Snapping devre dışıysa ham noktayı döndür
        If Not SnapEnabled Then
            Return rawWorldPoint
        End If

        ' GridSnap aktifse grid snapleme yap
        If GridSnapEnabled AndAlso GridCheckBox1.Checked Then
            ' Grid snapping returns at once, so no entity snap is tried. Each coordinate is
            ' divided by the grid size, rounded and scaled back. For example, a grid of 0.5 and X
            ' = 1.3 gives 2.6, which rounds to 3, so X becomes 1.5. Math.Round rounds midpoints to
            ' even by default, so 2.5 cells becomes 2.
            Dim gridSize As Single = GetGridSizeInMeters()
            Dim snappedX As Single = Math.Round(rawWorldPoint.X / gridSize) * gridSize
            Dim snappedY As Single = Math.Round(rawWorldPoint.Y / gridSize) * gridSize
            Return New PointF(snappedX, snappedY)
        End If

        ' Performance: Rebuild spatial grid if needed
        EnsureSpatialGrid()

        ' closestPoint and closestDistance are the single best candidate shared by every snap pass
        ' below. A later pass replaces it only with a strictly closer point, so when distances
        ' tie, the earlier pass wins.
        Dim closestPoint As PointF? = Nothing
        Dim closestDistance As Single = Single.MaxValue
        ' The tolerance is in world units and derived from a fixed pixel radius, so the capture
        ' area looks the same on screen at any zoom.
        Dim snapThreshold As Single = GetSnapThresholdWCS()

        ' Shift changes block handling throughout. Without it, blocks offer only their insertion
        ' point and take no part in intersections or nearest snap. With it, blocks use their
        ' normal snap points and up to three are exploded for inner intersections.
        Dim shiftPressed As Boolean = (Control.ModifierKeys And Keys.Shift) = Keys.Shift

        ' Performance: Sadece yakındaki entity'leri sorgula (dik snap için daha geniş arama)
        Dim nearby = _spatialGrid.QueryNear(rawWorldPoint, snapThreshold * 1.5F)
        ' The query radius is 1.5 times the threshold because the perpendicular and block-interior
        ' passes accept candidates up to that wider distance.
        Dim visibleEntities As New List(Of Entity)(nearby.Count)

        ' Görünür ve çizilebilir entity'leri filtrele.
        For Each entity In nearby
            ' Entities are kept only when visible and drawable on their layer, so hidden or
            ' locked-out geometry never attracts the cursor.
            If entity IsNot Nothing AndAlso entity.IsVisible AndAlso LayerManagerRef.CanDrawEntity(entity) Then
                visibleEntities.Add(entity)
            End If
        Next

        ' Görünür entity yoksa ham dünya noktasına düş.
        If visibleEntities.Count = 0 Then Return rawWorldPoint

        ' The perpendicular pass runs only when a base point from an earlier pick is stored. Each
        ' candidate is the foot of the perpendicular from that base point onto an edge, not the
        ' point nearest the cursor. The cursor only decides which foot is closest.
        If SnapPerpendicularEnabled AndAlso _perpendicularBasePoint.HasValue Then
            For Each entity In visibleEntities
                If TypeOf entity Is LineEntity Then
                    Dim line = CType(entity, LineEntity)
                    ' ProjectPointOnLine returns no value when no projection is produced, and
                    ' those segments are skipped.
                    Dim proj = ProjectPointOnLine(_perpendicularBasePoint.Value, line.StartPoint, line.EndPoint)
                    If proj.HasValue Then
                        Dim dist = CalculateDistance(rawWorldPoint, proj.Value)
                        ' The perpendicular pass uses the wider 1.5× tolerance, whereas ordinary
                        ' entity snap points must fall within the plain threshold.
                        If dist < closestDistance AndAlso dist < snapThreshold * 1.5F Then
                            closestDistance = dist
                            closestPoint = proj.Value
                            _lastSnapType = "perpendicular"
                        End If
                    End If

                ElseIf TypeOf entity Is PolylineEntity Then
                    Dim poly = CType(entity, PolylineEntity)
                    ' Each consecutive vertex pair is treated as one segment. A polyline with
                    ' fewer than two points yields no iterations.
                    For i As Integer = 0 To poly.Points.Count - 2
                        Dim proj = ProjectPointOnLine(_perpendicularBasePoint.Value, poly.Points(i), poly.Points(i + 1))
                        If proj.HasValue Then
                            Dim dist = CalculateDistance(rawWorldPoint, proj.Value)
                            If dist < closestDistance AndAlso dist < snapThreshold * 1.5F Then
                                closestDistance = dist
                                closestPoint = proj.Value
                                _lastSnapType = "perpendicular"
                            End If
                        End If
                    Next

                ElseIf TypeOf entity Is MultilineEntity Then
                    Dim ml = CType(entity, MultilineEntity)
                    If ml.Points IsNot Nothing AndAlso ml.Points.Count >= 2 Then
                        For jigIdx As Integer = 0 To ml.NumberOfLines - 1
                            ' The offsets are spread symmetrically around the stored path. For
                            ' example, 3 lines with OffsetDistance 0.2 give (0−1)·0.2 = −0.2, 0
                            ' and +0.2, and 2 lines give −0.1 and +0.1.
                            Dim jigOffset As Single = (jigIdx - (ml.NumberOfLines - 1) / 2.0F) * ml.OffsetDistance
                            Dim jigPts As List(Of PointF)
                            ' A near-zero offset reuses the stored points directly instead of
                            ' computing a parallel copy.
                            If Math.Abs(jigOffset) < 0.0001F Then
                                jigPts = ml.Points
                            Else
                                jigPts = ml.CalculateParallelOffset(ml.Points, jigOffset)
                            End If
                            ' A failed or degenerate offset curve is skipped so the segment loop
                            ' never indexes past its end.
                            If jigPts Is Nothing OrElse jigPts.Count < 2 Then Continue For
                            For i As Integer = 0 To jigPts.Count - 2
                                Dim proj = ProjectPointOnLine(_perpendicularBasePoint.Value, jigPts(i), jigPts(i + 1))
                                If proj.HasValue Then
                                    Dim dist = CalculateDistance(rawWorldPoint, proj.Value)
                                    If dist < closestDistance AndAlso dist < snapThreshold * 1.5F Then
                                        closestDistance = dist
                                        closestPoint = proj.Value
                                        _lastSnapType = "perpendicular"
                                    End If
                                End If
                            Next
                        Next
                    End If

                ElseIf TypeOf entity Is RectangleEntity Then
                    Dim rect = CType(entity, RectangleEntity)
                    ' The four edges are built from the axis-aligned world rectangle in order
                    ' TL→TR→BR→BL→TL, so every side is tested exactly once.
                    Dim rPt = rect.WorldRect
                    Dim cornerTL = New PointF(rPt.Left, rPt.Top)
                    Dim cornerTR = New PointF(rPt.Right, rPt.Top)
                    Dim cornerBR = New PointF(rPt.Right, rPt.Bottom)
                    Dim cornerBL = New PointF(rPt.Left, rPt.Bottom)
                    Dim rectEdges = {
                        (cornerTL, cornerTR), (cornerTR, cornerBR),
                        (cornerBR, cornerBL), (cornerBL, cornerTL)
                    }

                    For Each edge In rectEdges
                        Dim proj = ProjectPointOnLine(_perpendicularBasePoint.Value, edge.Item1, edge.Item2)
                        If proj.HasValue Then
                            Dim dist = CalculateDistance(rawWorldPoint, proj.Value)
                            If dist < closestDistance AndAlso dist < snapThreshold * 1.5F Then
                                closestDistance = dist
                                closestPoint = proj.Value
                                _lastSnapType = "perpendicular"
                            End If
                        End If
                    Next

                ElseIf TypeOf entity Is CircleEntity Then
                    Dim circle = CType(entity, CircleEntity)
                    ' Temel noktadan merkeze doğru çizgi üzerindeki çember noktalarını hesapla
                    Dim dx = _perpendicularBasePoint.Value.X - circle.CenterPoint.X
                    ' On a circle, the perpendicular feet lie on the line through the base point
                    ' and the centre, at ±radius. For example, centre (0,0), radius 2 and base
                    ' (4,0) give (2,0) and (−2,0), and the one closer to the cursor wins.
                    Dim dy = _perpendicularBasePoint.Value.Y - circle.CenterPoint.Y
                    Dim dist = CSng(Math.Sqrt(dx * dx + dy * dy))

                    ' A base point on the centre has no defined direction, and dividing by its
                    ' zero distance would fail, so that case adds no candidate.
                    If dist > 0.0001F Then
                        ' Birim yön vektörü
                        Dim nx = dx / dist
                        Dim ny = dy / dist

                        ' İki dik nokta var (merkeze göre)
                        Dim pt1 = New PointF(circle.CenterPoint.X + nx * circle.Radius, circle.CenterPoint.Y + ny * circle.Radius)
                        Dim pt2 = New PointF(circle.CenterPoint.X - nx * circle.Radius, circle.CenterPoint.Y - ny * circle.Radius)

                        For Each pt In {pt1, pt2}
                            Dim dist2 = CalculateDistance(rawWorldPoint, pt)
                            If dist2 < closestDistance AndAlso dist2 < snapThreshold * 1.5F Then
                                closestDistance = dist2
                                closestPoint = pt
                                _lastSnapType = "perpendicular"
                            End If
                        Next
                    End If

                ElseIf TypeOf entity Is ArcEntity Then
                    Dim arc = CType(entity, ArcEntity)
                    ' Dik yakalama noktasının yay üzerindeki projeksiyonu
                    Dim dx = _perpendicularBasePoint.Value.X - arc.CenterPoint.X
                    ' The arc works like the circle, but only the foot on the base point's side of
                    ' the centre is used, and only when its angle lies inside the arc's sweep.
                    Dim dy = _perpendicularBasePoint.Value.Y - arc.CenterPoint.Y
                    Dim dist = CSng(Math.Sqrt(dx * dx + dy * dy))

                    If dist > 0.0001F Then
                        ' Noktanın açısı yayın açı aralığında mı kontrol et
                        Dim angleToPoint = CSng(Math.Atan2(dy, dx) * 180 / Math.PI)
                        ' Atan2 returns −180..180 degrees. Adding 360 to negatives maps the angle
                        ' into 0..360 for comparison with the arc angles.
                        If angleToPoint < 0 Then angleToPoint += 360

                        ' The sweep is measured counter-clockwise from start to end, and a wrap
                        ' past zero is corrected. For example, start 300 and end 30 give −270 +
                        ' 360 = 90, so the allowed range is 300..390.
                        Dim deltaAngle = arc.EndAngle - arc.StartAngle
                        If deltaAngle < 0 Then deltaAngle += 360

                        Dim minAngle = arc.StartAngle
                        Dim maxAngle = arc.StartAngle + deltaAngle

                        If angleToPoint < minAngle Then angleToPoint += 360
                        ' The point's angle is lifted by 360 when below the start so that wrapped
                        ' arcs compare correctly. In the 300..390 example, an angle of 10 becomes
                        ' 370 and passes. Cos and sin of 370° equal those of 10°, so the projected
                        ' point is unchanged.
                        If angleToPoint >= minAngle AndAlso angleToPoint <= maxAngle Then
                            ' Dik nokta yayın üzerinde
                            Dim projX = arc.CenterPoint.X + arc.Radius * CSng(Math.Cos(angleToPoint * Math.PI / 180))
                            Dim projY = arc.CenterPoint.Y + arc.Radius * CSng(Math.Sin(angleToPoint * Math.PI / 180))
                            Dim proj = New PointF(projX, projY)
                            Dim dist3 = CalculateDistance(rawWorldPoint, proj)
                            If dist3 < closestDistance AndAlso dist3 < snapThreshold * 1.5F Then
                                closestDistance = dist3
                                closestPoint = proj
                                _lastSnapType = "perpendicular"
                            End If
                        End If
                    End If
                End If
            Next
        End If

        ' Entity snap hesaplaması (endpoint, midpoint, center, quadrant vb.)
        For Each entity In visibleEntities
            ' Hatch entities are excluded from endpoint, intersection and nearest snapping alike.
            If TypeOf entity Is HatchEntity Then Continue For
            ' --- BlockReference özel ele alma ---
            If TypeOf entity Is BlockReference AndAlso Not shiftPressed Then
                ' Without Shift, a block is treated as a single point. Its insertion point is
                ' offered as an endpoint snap, and its contents are not searched.
                Dim br As BlockReference = CType(entity, BlockReference)
                Dim d As Single = CalculateDistance(rawWorldPoint, br.InsertionPoint)
                If d < closestDistance AndAlso d < snapThreshold Then
                    ' Sadece endpoint snap aktifse ekleme noktasına snap yap
                    If IsSnapTypeActive("endpoint") Then
                        closestDistance = d
                        closestPoint = br.InsertionPoint
                        _lastSnapType = "endpoint"
                    End If
                End If
                Continue For
            End If

            ' --- Entity'nin tüm snap noktalarını al ---
            For Each snapPt In entity.GetSnapPoints()
                ' Each entity supplies its own candidate points, which are filtered twice. The
                ' point must beat the current best within the plain threshold, and its classified
                ' snap type must be switched on.
                Dim candDist As Single = CalculateDistance(rawWorldPoint, snapPt)
                If candDist < closestDistance AndAlso candDist < snapThreshold Then
                    ' Sadece aktif olan snap türlerini kontrol et
                    Dim snapType As String = GetSnapPointType(entity, snapPt)
                    ' The type check runs only after the distance test passes, so inactive types
                    ' cost no work for far points. An inactive closer point never blocks a farther
                    ' active one.
                    If IsSnapTypeActive(snapType) Then
                        closestDistance = candDist
                        closestPoint = snapPt
                        _lastSnapType = snapType
                    End If
                End If
            Next
        Next

        ' --- INTERSECTION MODU ---
        If SnapIntersectionEnabled Then
            ' En fazla MAX_UNDO_STEPS kadar nesne al
            Dim nearbyEntities As New List(Of Entity)(MAX_UNDO_STEPS)
            ' The candidate list is capped at MAX_UNDO_STEPS entities. This bounds the pairwise
            ' search below, whose cost grows with n(n−1)/2 pairs; for example, 10 entities give 45
            ' intersection calls.
            For Each e In visibleEntities
                If TypeOf e Is HatchEntity Then Continue For
                ' S takılmadıysa block intersect çalıştırma
                If Not shiftPressed AndAlso TypeOf e Is BlockReference Then Continue For
                nearbyEntities.Add(e)
                If nearbyEntities.Count >= MAX_UNDO_STEPS Then Exit For
            Next

            ' Kesişimleri bul
            For i As Integer = 0 To nearbyEntities.Count - 2
                ' j starts at i+1, so each unordered pair is intersected once and no entity is
                ' paired with itself.
                For j As Integer = i + 1 To nearbyEntities.Count - 1
                    Dim intersections = CalculateIntersectionBetweenEntities(nearbyEntities(i), nearbyEntities(j))
                    For Each pt As PointF In intersections
                        Dim dist = CalculateDistance(rawWorldPoint, pt)
                        If dist < closestDistance AndAlso dist < snapThreshold Then
                            closestDistance = dist
                            closestPoint = pt
                            _lastSnapType = "intersection"
                        End If
                    Next
                Next
            Next

            ' Block içi explode kesişimi (yalın performans koruması ile)
            If shiftPressed Then
                ' With Shift, the contents of at most three blocks are exploded. Only the first 30
                ' inner entities of each are paired, which keeps the count at no more than 435
                ' intersection calls per block.
                Dim blockCount As Integer = 0
                For Each entity In visibleEntities
                    If TypeOf entity Is BlockReference Then
                        blockCount += 1
                        If blockCount > 3 Then Exit For
                        Dim br As BlockReference = CType(entity, BlockReference)
                        ' Exploded inner entities are paired only with each other, not with
                        ' outside geometry. A block yielding fewer than two entities is skipped
                        ' but still counts toward the limit of three.
                        Dim innerList = br.Explode()
                        If innerList Is Nothing OrElse innerList.Count < 2 Then Continue For
                        Dim cap As Integer = Math.Min(innerList.Count, 30)
                        For i As Integer = 0 To cap - 2
                            For j As Integer = i + 1 To cap - 1
                                Dim intersections = CalculateIntersectionBetweenEntities(innerList(i), innerList(j))
                                For Each pt As PointF In intersections
                                    Dim dist = CalculateDistance(rawWorldPoint, pt)
                                    If dist < closestDistance AndAlso dist < snapThreshold * 1.5F Then
                                        closestDistance = dist
                                        closestPoint = pt
                                        _lastSnapType = "intersection"
                                    End If
                                Next
                            Next
                        Next
                    End If
                Next
            End If
        End If

        ' Nearest snap aktifse ve hiçbir şey snap'lenmediyse, en yakın noktaya snap yap
        If NearestSnapEnabled AndAlso closestDistance = Single.MaxValue Then
            ' Nearest snap is a fallback. It runs only when no earlier pass set a candidate, which
            ' shows as the best distance still being Single.MaxValue.
            Dim nearestPoint As PointF? = Nothing
            ' Starting the best distance at the threshold means a nearest point is accepted only
            ' when it lies strictly inside the tolerance.
            Dim nearestDist As Single = snapThreshold
            For Each entity In visibleEntities
                If TypeOf entity Is HatchEntity Then Continue For
                ' Nearest snap also requires the entity to be selectable on its layer, which is
                ' stricter than the drawability filter used for the other passes.
                If LayerManagerRef.CanSelectEntity(entity) Then
                    ' S takılmadıysa bloğu atla
                    If TypeOf entity Is BlockReference AndAlso Not shiftPressed Then Continue For
                    ' GetNearestPoint gives the closest point anywhere on the entity's geometry,
                    ' not only at defined snap points.
                    Dim pt = entity.GetNearestPoint(rawWorldPoint)
                    Dim dist = CalculateDistance(rawWorldPoint, pt)
                    If dist < nearestDist Then
                        nearestDist = dist
                        nearestPoint = pt
                    End If
                End If
            Next
            ' When no fallback point qualifies, the method returns the best earlier candidate, or
            ' the raw cursor point if there is none.
            If nearestPoint.HasValue Then
                _lastSnapType = "nearest"
                Return nearestPoint.Value
            End If
        End If

        ' En yakın snap noktasını döndür, yoksa ham noktayı
        Return If(closestPoint.HasValue, closestPoint.Value, rawWorldPoint)
    End Function

    ''' <summary>
    ''' v0.61: GetSnapPointType için helper - belirli bir nokta hangi türde snap olduğunu döndürür
    ''' </summary>
    Private Function GetSnapPointTypeAtPointWCS(snapWorldPoint As PointF) As String
        ' The spatial grid is refreshed first so the query reflects the current entity set. Unlike
        ' SnapPointWCS, this lookup does not filter by visibility or layer.
        EnsureSpatialGrid()

        ' Snap noktası etrafında snap eşiği ile arama
        Dim tinyThreshold = GetSnapThresholdWCS()

        ' Performance: Sadece bu nokta etrafındaki entity'leri sorgula
        Dim nearby = _spatialGrid.QueryNear(snapWorldPoint, tinyThreshold)

        ' The first entity in query order that owns a matching point decides the type. Matching
        ' uses 1.1× the threshold, so small float drift in a snapped point still matches.
        For Each entity In nearby
            ' Multiline için her paralel çizginin uç ve orta noktalarını kontrol et
            If TypeOf entity Is MultilineEntity Then
                Dim ml = CType(entity, MultilineEntity)
                If ml.Points IsNot Nothing AndAlso ml.Points.Count >= 2 Then
                    ' Multiline snap points are rebuilt here with the same symmetric offsets as
                    ' the perpendicular pass. Vertices of every offset line are checked before any
                    ' segment midpoint, so a point that is both reports "endpoint".
                    For mlIdx As Integer = 0 To ml.NumberOfLines - 1
                        ' The offsets match those in SnapPointWCS. For example, 3 lines at 0.2
                        ' give −0.2, 0 and +0.2.
                        Dim mlOff As Single = (mlIdx - (ml.NumberOfLines - 1) / 2.0F) * ml.OffsetDistance
                        Dim mlPts As List(Of PointF)
                        If Math.Abs(mlOff) < 0.0001F Then
                            mlPts = ml.Points
                        Else
                            mlPts = ml.CalculateParallelOffset(ml.Points, mlOff)
                        End If
                        If mlPts Is Nothing Then Continue For
                        For Each pt In mlPts
                            If CalculateDistance(snapWorldPoint, pt) < tinyThreshold * 1.1F Then
                                Return "endpoint"
                            End If
                        Next
                        For i As Integer = 0 To mlPts.Count - 2
                            Dim midPt As New PointF(
                                (mlPts(i).X + mlPts(i + 1).X) / 2.0F,
                                (mlPts(i).Y + mlPts(i + 1).Y) / 2.0F)
                            If CalculateDistance(snapWorldPoint, midPt) < tinyThreshold * 1.1F Then
                                Return "midpoint"
                            End If
                        Next
                    Next
                End If
            Else
                ' Diğer entity'ler için entity içinde snap noktasını ara
                For Each pt In entity.GetSnapPoints()
                    ' Other entity types are classified by GetSnapPointType for the first of their
                    ' snap points that lies within tolerance.
                    If CalculateDistance(snapWorldPoint, pt) < tinyThreshold * 1.1F Then
                        Return GetSnapPointType(entity, pt)
                    End If
                Next
            End If
        Next

        ' When no entity owns a nearby snap point, the point is taken to be a computed
        ' intersection, since intersections are not among any entity's own snap points.
        Return "intersection"
    End Function

    ''' <summary>
    ''' Dünya birimleriyle snap eşiğini hesaplar (15 piksel).
    ''' Snap modeli: viewport zoom ne olursa olsun, snap her zaman render 15 pikselden belirlenir.
    ''' </summary>
    Private Function GetSnapThresholdWCS() As Single
        ' The viewport scale is pixels per world unit, and near-zero scales fall back to 1 to
        ' avoid dividing by zero. For example, scale 2 gives a threshold of 7.5 world units, and
        ' scale 0.5 gives 30.
        Dim scale = If(viewport.Scale > 0.0001F, viewport.Scale, 1.0F)
        Return 15 / scale
    End Function

    ''' <summary>
    ''' Snap pozisyonunun yakın çevresine türü içeren tooltip çizer.
    ''' </summary>
    Private Sub DrawSnapTooltip(g As Graphics, screenPoint As PointF, pointType As String)
        ' Snap türü adını al
        Dim displayName = GetSnapTypeDisplayName(pointType)
        ' An empty name means there is nothing to show, so no empty box is drawn.
        If String.IsNullOrEmpty(displayName) Then Return

        ' Font, brushes and pen are created and disposed on each call, so nothing is held between
        ' repaints.
        Using tooltipFont As New Font("Arial", 9, FontStyle.Bold)
            Using textBrush As New SolidBrush(Color.DarkBlue)
                Using backgroundBrush As New SolidBrush(Color.FromArgb(200, Color.LightYellow))
                    Dim textSize = g.MeasureString(displayName, tooltipFont)
                    ' The box sits 20 px right of the snap marker and 10 px above it, using the
                    ' measured text height. It is padded by 8×4 px, and the text is inset 4 px
                    ' left and 2 px down.
                    Dim tooltipRect = New RectangleF(
                        screenPoint.X + 20, screenPoint.Y - textSize.Height - 10,
                        textSize.Width + 8, textSize.Height + 4)

                    ' Arka plan kutusu
                    g.FillRectangle(backgroundBrush, tooltipRect)
                    Using borderPen As New Pen(Color.DarkBlue, 1)
                        g.DrawRectangle(borderPen, tooltipRect.X, tooltipRect.Y, tooltipRect.Width, tooltipRect.Height)
                    End Using

                    ' Metni çiz
                    g.DrawString(displayName, tooltipFont, textBrush, tooltipRect.X + 4, tooltipRect.Y + 2)
                End Using
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Snap türü kodunu Türkçe gösterim adına dönüştürür.
    ''' </summary>
    Private Function GetSnapTypeDisplayName(snapType As String) As String
        ' Matching is case-insensitive. Unknown codes are returned unchanged, so a new snap type
        ' still shows a label.
        Select Case snapType.ToLower()
            Case "endpoint" : Return "Son Nokta"
            Case "midpoint" : Return "Orta Nokta"
            Case "center" : Return "Merkez"
            Case "intersection" : Return "Kesişim"
            Case "perpendicular" : Return "Dik"
            Case "quadrant" : Return "Çeyrek Nokta"
            Case "tangent" : Return "Teğet"
            Case "nearest" : Return "En Yakın"
            Case Else : Return snapType
        End Select
    End Function

    ''' <summary>
    ''' Tıklanan noktadaki nesneyi seçer (SHIFT ile çoklu seçim).
    ''' </summary>
    Private Sub HandleObjectSelection(worldPoint As PointF)
        ' SelectEntityAtPoint decides which entity is hit. This method only applies the Shift
        ' rules and updates the status bar.
        Dim selectedEntity = SelectEntityAtPoint(worldPoint)

        If selectedEntity IsNot Nothing Then
            ' Entity bulundu
            Dim shiftPressed = (Control.ModifierKeys And Keys.Shift) = Keys.Shift

            ' With Shift, a click toggles the entity: selected entities are removed and others are
            ' added. The status text reports the new count.
            If shiftPressed Then
                ' SHIFT: çoklu seçim modu
                If SelectedEntities.Contains(selectedEntity) Then
                    SelectedEntities.Remove(selectedEntity)
                    KomutAdiToolStripStatusLabel1.Text = $"Seçim kaldırıldı: {selectedEntity.GetType().Name} ({SelectedEntities.Count} nesne)"
                Else
                    SelectedEntities.Add(selectedEntity)
                    KomutAdiToolStripStatusLabel1.Text = $"Eklendi: {selectedEntity.GetType().Name} ({SelectedEntities.Count} nesne)"
                End If
            Else
                ' SHIFT yok: tek seçim modu - öncekini temizle, yenisini ekle
                SelectedEntities.Clear()
                SelectedEntities.Add(selectedEntity)
                KomutAdiToolStripStatusLabel1.Text = $"Seçildi: {selectedEntity.GetType().Name}"
            End If

            OnSelectionChanged()
        Else
            ' Boş alana tıklandı
            Dim shiftPressed = (Control.ModifierKeys And Keys.Shift) = Keys.Shift

            ' A Shift-click on empty space changes nothing, and OnSelectionChanged is not raised.
            ' A plain click on empty space clears the selection and raises it.
            If shiftPressed Then
                ' SHIFT basılı: mevcut seçimi koru
                ' Statusbar'ı değiştirme
            Else
                ' SHIFT yok: seçimi temizle
                SelectedEntities.Clear()
                KomutAdiToolStripStatusLabel1.Text = "Hazır"
                OnSelectionChanged()
            End If
        End If

        ' Every branch ends here, so the canvas repaints even when the selection is unchanged.
        PanelCanvas.Invalidate()
    End Sub

    ''' <summary>
    ''' Tuş bırakıldığında durum çubuğunu günceller.
    ''' </summary>
    Private Sub Form1_KeyUp(sender As Object, e As KeyEventArgs) Handles Me.KeyUp
        ' Releasing Ctrl resets the snap status only while no command is running, so a command's
        ' own status text is not overwritten.
        Select Case e.KeyCode
            Case Keys.ControlKey
                If String.IsNullOrEmpty(CurrentCommand) Then
                    StatusLabelSnap.Text = "Hazır"
                End If
            Case Keys.ShiftKey
                ' SHIFT bırakıldığında ortogonal durumu güncelle
                UpdateOrthoStatus()
        End Select
    End Sub

    ''' <summary>
    ''' Seçili entity'lerin kopyalarından ROTATE önizlemesi oluşturur.
    ''' </summary>
    Private Sub UpdateRotatePreview(mousePoint As PointF)
        ' Seçili nesne yoksa işlem yapma
        If SelectedEntities.Count = 0 Then Return

        ' Seçili entity'lerin kopyalarını oluştur (transform edilmeden)
        Dim ghostEntities As New List(Of Entity)
        ' Clones go into the preview so the drawn ghost can change without touching the real
        ' entities. No rotation is applied here, so the ghost appears at the original position.
        For Each ent In SelectedEntities
            ghostEntities.Add(ent.Clone())
        Next

        PreviewEntity = New CompositeEntity(ghostEntities)
    End Sub

    ''' <summary>
    ''' Belirtilen açıya göre ROTATE önizlemesi günceller.
    ''' </summary>
    ''' <param name="angleDeg">Döndürme açısı (derece)</param>
    Private Sub UpdateRotatePreviewWithAngle(angleDeg As Single)
        ' Seçili nesne yoksa işlem yapma
        If SelectedEntities.Count = 0 Then Return

        ' Seçili entity'lerden preview entity oluştur
        Dim rotatedEntities As New List(Of Entity)
        ' Each frame clones the selection again and rotates the clones about EditBasePoint by
        ' angleDeg, so the preview never builds on an earlier preview angle.
        For Each entity In SelectedEntities
            Dim clonedEntity = entity.Clone()

            ' Preview entity'yi geçici olarak döndür
            Dim transformedEntity = RotateEntityForPreview(clonedEntity, EditBasePoint, angleDeg)
            ' Entities that RotateEntityForPreview cannot rotate return Nothing and are left out
            ' of the preview.
            If transformedEntity IsNot Nothing Then
                ' Preview entity'lere BLUE renk ver
                Try
                    ' Styling failures are swallowed so that a clone that rejects the colour or
                    ' line type still appears in the preview.
                    transformedEntity.Color = "Blue"
                    transformedEntity.LineType = "Dash"
                Catch
                End Try
                rotatedEntities.Add(transformedEntity)
            End If
        Next

        ' Preview entity'leri görüntüle
        PreviewEntity = New CompositeEntity(rotatedEntities)
        PanelCanvas.Invalidate()
    End Sub


    ''' <summary>
    ''' ROTATE işlemi yapıyor - seçili entity'leri transform eder
    ''' </summary>
    Private Sub RotateEntities(angle As Single)
        ' The current selection is saved before it is replaced, so the earlier set stays available
        ' to the selection manager.
        _selectionManager.PushPreviousSelection()

        ' The selection is copied into a list first because SetEntities replaces the selection
        ' that this loop reads.
        Dim entitiesToRotate = _selectionManager.Selected.ToList()
        Dim newEntities As New List(Of Entity)

        ' Her entity'yi döndürerek yeni liste oluştur
        For Each entity In entitiesToRotate
            Dim rotatedEntity = RotateEntityAndReturn(entity, EditBasePoint, angle)
            ' Rotated copies are collected and null results are dropped. The whole set is then
            ' handed to the selection manager in one call, with False as the second argument.
            If rotatedEntity IsNot Nothing Then
                newEntities.Add(rotatedEntity)
            End If
        Next

        ' SelectionManager'ı yeni entity'lerle güncelle
        _selectionManager.SetEntities(newEntities, False)
    End Sub

End Class
