' Decides whether drawing entities fall inside a selection rectangle, finds the entity under a
' clicked world point, draws object-snap markers and the background grid, converts between world
' and screen coordinates through the viewport, and moves the selected entities by an offset.
' IsEntityInSelection checks the entity's runtime type and passes it to one per-type test. Every
' test that reads the mode string requires full containment when it is "Window" and treats any
' other value as crossing. The line-based tests share LineIntersectsRect, which depends on
' GetLineLineIntersection for segment crossings. Picking and moving read shared form state:
' Entities, _spatialGrid, zoomLevel, LayerManagerRef and _selectionManager.
Imports System.Windows.Forms

Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.Drawing.Text
Imports Newtonsoft.Json

Partial Public Class Form1
    Inherits Form

    ' ===== ALTIĞIM HELPER METODLAR =====
    ''' <summary>
    ''' Entity'nin selection rect ile kesişip kesişmediğini kontrol et
    ''' </summary>
    Private Function IsEntityInSelection(ent As Entity, selectionRect As RectangleF, mode As String) As Boolean
        ' If any per-type test throws, the exception is swallowed and the entity counts as not
        ' selected, so one failing entity cannot stop a whole rectangle selection.
        Try
            ' Entity tipine göre kontrol et
            Select Case True
                Case TypeOf ent Is LineEntity
                    Return IsLineInSelection(DirectCast(ent, LineEntity), selectionRect, mode)
                Case TypeOf ent Is CircleEntity
                    Return IsCircleInSelection(DirectCast(ent, CircleEntity), selectionRect, mode)
                Case TypeOf ent Is RectangleEntity
                    Return IsRectangleInSelection(DirectCast(ent, RectangleEntity), selectionRect, mode)
                Case TypeOf ent Is PolylineEntity
                    Return IsPolylineInSelection(DirectCast(ent, PolylineEntity), selectionRect, mode)
                Case TypeOf ent Is MultilineEntity
                    Return IsMultilineInSelection(DirectCast(ent, MultilineEntity), selectionRect, mode)
                Case TypeOf ent Is TextEntity
                    Return IsTextInSelection(DirectCast(ent, TextEntity), selectionRect, mode)
                Case TypeOf ent Is PointEntity
                    Return IsPointInSelection(DirectCast(ent, PointEntity), selectionRect, mode)
                ' Both dimension kinds use the same bounds-only test, which takes a plain Entity,
                ' so no cast is needed here.
                Case TypeOf ent Is LinearDimensionEntity
                    Return IsDimensionInSelection(ent, selectionRect, mode)
                Case TypeOf ent Is AlignedDimensionEntity
                    Return IsDimensionInSelection(ent, selectionRect, mode)
                Case TypeOf ent Is HatchEntity
                    Return IsHatchInSelection(DirectCast(ent, HatchEntity), selectionRect, mode)
                Case TypeOf ent Is ArcEntity
                    Return IsArcInSelection(DirectCast(ent, ArcEntity), selectionRect, mode)
                Case TypeOf ent Is EllipseEntity
                    Return IsEllipseInSelection(DirectCast(ent, EllipseEntity), selectionRect, mode)
                Case TypeOf ent Is SplineEntity
                    Return IsSplineInSelection(DirectCast(ent, SplineEntity), selectionRect, mode)
                Case TypeOf ent Is BlockReference
                    Return IsBlockReferenceInSelection(DirectCast(ent, BlockReference), selectionRect, mode)
                ' Any entity type without a Case above is never picked up by a selection
                ' rectangle, in either mode.
                Case Else
                    Return False
            End Select
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Çizginin selection rect ile kesişip kesişmediğini kontrol et
    ''' </summary>
    Private Function IsLineInSelection(line As LineEntity, selectionRect As RectangleF, mode As String) As Boolean
        ' A rectangle is convex, so two endpoints inside means the whole straight segment is
        ' inside. In crossing mode, the third check catches a segment that passes through the
        ' rectangle while both ends lie outside it.
        If mode = "Window" Then
            Return selectionRect.Contains(line.StartPoint) AndAlso selectionRect.Contains(line.EndPoint)
        Else
            ' Crossing - çizginin bir noktasının içinde olması yeterli
            Return selectionRect.Contains(line.StartPoint) OrElse selectionRect.Contains(line.EndPoint) OrElse
                   LineIntersectsRect(line.StartPoint, line.EndPoint, selectionRect)
        End If
    End Function

    ''' <summary>
    ''' Ellipsin selection rect ile kesişip kesişmediğini kontrol et
    ''' </summary>
    Private Function IsEllipseInSelection(el As EllipseEntity, selectionRect As RectangleF, mode As String) As Boolean
        ' The ellipse is judged only by its cached bounding box. In crossing mode, a selection
        ' overlapping just a corner of that box still selects the ellipse, even though the curve
        ' does not reach there. An empty box is never selected.
        Dim bbox = el.GetCachedBoundingBox()
        If bbox.IsEmpty Then Return False

        If mode = "Window" Then
            Return selectionRect.Contains(bbox)
        Else
            Return selectionRect.IntersectsWith(bbox)
        End If
    End Function

    ''' <summary>
    ''' Spline'ın selection rect ile kesişip kesişmediğini kontrol et
    ''' </summary>
    Private Function IsSplineInSelection(sp As SplineEntity, selectionRect As RectangleF, mode As String) As Boolean
        ' A spline with a Nothing or empty control point list is never selected.
        If sp.ControlPoints Is Nothing OrElse sp.ControlPoints.Count = 0 Then Return False

        ' Only the control points and the straight legs between them are tested; the evaluated
        ' curve is not sampled.
        If mode = "Window" Then
            ' Tüm kontrol noktaları içinde olmalı
            For Each pt In sp.ControlPoints
                If Not selectionRect.Contains(pt) Then Return False
            Next
            Return True
        Else
            ' Herhangi bir nokta içinde veya bir çizgi kesişiyorsa
            For Each pt In sp.ControlPoints
                If selectionRect.Contains(pt) Then Return True
            Next
            ' Legacy control polygon kesişimi de kabul edilir
            For i = 0 To sp.ControlPoints.Count - 2
                If LineIntersectsRect(sp.ControlPoints(i), sp.ControlPoints(i + 1), selectionRect) Then
                    Return True
                End If
            Next
            Return False
        End If
    End Function

    ''' <summary>
    ''' Block reference'ın selection rect ile kesişip kesişmediğini kontrol et
    ''' </summary>
    Private Function IsBlockReferenceInSelection(br As BlockReference, selectionRect As RectangleF, mode As String) As Boolean
        ' Same bounding-box rule as ellipses: an empty box is rejected, Window needs the whole box
        ' inside, and crossing needs any overlap.
        Dim bbox = br.GetCachedBoundingBox()
        If bbox.IsEmpty Then Return False

        If mode = "Window" Then
            Return selectionRect.Contains(bbox)
        Else
            Return selectionRect.IntersectsWith(bbox)
        End If
    End Function

    ''' <summary>
    ''' Arcın selection rect ile kesişip kesişmediğini kontrol et
    ''' </summary>
    Private Function IsArcInSelection(arc As ArcEntity, selectionRect As RectangleF, mode As String) As Boolean
        ' An arc that is Nothing, or has a radius at or below 0.001, is rejected before any
        ' sampling.
        If arc Is Nothing OrElse arc.Radius <= 0.001F Then Return False

        ' The sweep is normalised into the range above 0 up to 360. For example, start 300 and end
        ' 30 gives -270, which plus 360 is 90. Equal angles give 0, which becomes 360, so the arc
        ' is sampled as a full circle. A difference above 360 is clamped to 360.
        Dim sweepAngle As Single = arc.EndAngle - arc.StartAngle
        If sweepAngle <= 0 Then sweepAngle += 360.0F
        If sweepAngle >= 360.0F Then sweepAngle = 360.0F

        ' One segment per 5 degrees, with a floor of 16. A 90-degree arc gets 18 segments, a
        ' 45-degree arc gets max(16, 9) = 16, and a full circle gets 72.
        Dim segmentCount As Integer = Math.Max(16, CInt(sweepAngle / 5.0F))
        Dim sampledPoints As New List(Of PointF)(segmentCount + 1)
        Dim startRad As Double = arc.StartAngle * Math.PI / 180.0
        Dim sweepRad As Double = sweepAngle * Math.PI / 180.0

        ' i runs up to segmentCount inclusive, so both arc end points are sampled, giving
        ' segmentCount + 1 points.
        For i As Integer = 0 To segmentCount
            Dim t As Double = CDbl(i) / CDbl(segmentCount)
            Dim angleRad As Double = startRad + sweepRad * t
            Dim worldX As Single = arc.CenterPoint.X + arc.Radius * CSng(Math.Cos(angleRad))
            Dim worldY As Single = arc.CenterPoint.Y + arc.Radius * CSng(Math.Sin(angleRad))
            sampledPoints.Add(New PointF(worldX, worldY))
        Next

        ' Containment is judged on the sampled points alone; the chords between them stand in for
        ' the curve.
        If mode = "Window" Then
            For Each pt In sampledPoints
                If Not selectionRect.Contains(pt) Then Return False
            Next
            Return True
        Else
            For Each pt In sampledPoints
                If selectionRect.Contains(pt) Then Return True
            Next

            ' Catches an arc that passes through the rectangle with no sample landing inside, by
            ' testing each chord between neighbouring samples.
            For i As Integer = 0 To sampledPoints.Count - 2
                If LineIntersectsRect(sampledPoints(i), sampledPoints(i + 1), selectionRect) Then Return True
            Next
        End If

        Return False
    End Function

    ''' <summary>
    ''' Dairenin selection rect ile kesişip kesişmadiğini kontrol et
    ''' </summary>
    Private Function IsCircleInSelection(circle As CircleEntity, selectionRect As RectangleF, mode As String) As Boolean
        ' Judged only on the cached bounding box. In crossing mode, a selection that touches a
        ' corner of the box outside the circle still selects it.
        Dim circleBounds = circle.GetCachedBoundingBox()

        If mode = "Window" Then
            ' Window modda: daire tamamen içinde olmalı
            Return selectionRect.Contains(circleBounds)
        Else
            ' Crossing modda: kesişiyor olması yeterli
            Return selectionRect.IntersectsWith(circleBounds)
        End If
    End Function

    ''' <summary>
    ''' Dikdörtgenin selection rect ile kesişip kesişmadiğini kontrol et
    ''' </summary>
    Private Function IsRectangleInSelection(rectEntity As RectangleEntity, selectionRect As RectangleF, mode As String) As Boolean
        ' Two rectangles are read. The cached bounding box drives the Window test and the quick
        ' reject, and WorldRect supplies the corners and edges for the finer crossing tests.
        Dim rectWorld = rectEntity.WorldRect
        Dim rectBounds = rectEntity.GetCachedBoundingBox()

        If mode = "Window" Then
            ' Window modda: dikdörtgen tamamen içinde olmalı
            Return selectionRect.Contains(rectBounds)
        Else
            ' Crossing modda: kesişiyor olması yeterli
            If Not selectionRect.IntersectsWith(rectBounds) Then Return False

            ' Sınırın herhangi bir köşesi içindeyse OK
            Dim p1 = New PointF(rectWorld.Left, rectWorld.Top)
            Dim p2 = New PointF(rectWorld.Right, rectWorld.Top)
            Dim p3 = New PointF(rectWorld.Right, rectWorld.Bottom)
            Dim p4 = New PointF(rectWorld.Left, rectWorld.Bottom)

            ' p1 to p4 go round the outline (top-left, top-right, bottom-right, bottom-left), so
            ' each consecutive pair, plus p4 back to p1, is one edge.
            If selectionRect.Contains(p1) OrElse selectionRect.Contains(p2) OrElse
               selectionRect.Contains(p3) OrElse selectionRect.Contains(p4) Then
                Return True
            End If

            ' Herhangi bir kenar kesişiyorsa OK
            If LineIntersectsRect(p1, p2, selectionRect) OrElse
               LineIntersectsRect(p2, p3, selectionRect) OrElse
               LineIntersectsRect(p3, p4, selectionRect) OrElse
               LineIntersectsRect(p4, p1, selectionRect) Then
                Return True
            End If

            ' Reached when the boxes overlap but no corner is inside and no edge crosses. For
            ' example, a small selection box drawn entirely inside a large rectangle entity
            ' touches none of its edges, so the entity is not selected.
            Return False
        End If
    End Function

    ''' <summary>
    ''' Polylinenin selection rect ile kesişip kesişmadiğini kontrol et
    ''' </summary>
    Private Function IsPolylineInSelection(polyline As PolylineEntity, selectionRect As RectangleF, mode As String) As Boolean
        ' Boş polyline'ları atla
        If polyline.Points.Count = 0 Then Return False

        ' An empty point list was rejected above, so Window mode here always has at least one
        ' vertex to check; all vertices inside puts every straight segment inside.
        If mode = "Window" Then
            ' Window modda: tüm noktalar içinde olmalı
            For Each pt In polyline.Points
                If Not selectionRect.Contains(pt) Then Return False
            Next
            Return True
        Else
            ' Crossing modda: herhangi bir nokta veya çizgi kesişiyor olması yeterli
            For Each pt In polyline.Points
                If selectionRect.Contains(pt) Then Return True
            Next

            ' Ardışık noktaları kontrol et
            For i As Integer = 0 To polyline.Points.Count - 2
                If LineIntersectsRect(polyline.Points(i), polyline.Points(i + 1), selectionRect) Then
                    Return True
                End If
            Next

            Return False
        End If
    End Function

    ''' <summary>
    ''' Multilinenin selection rect ile kesişip kesişmadiğini kontrol et
    ''' </summary>
    Private Function IsMultilineInSelection(multiline As MultilineEntity, selectionRect As RectangleF, mode As String) As Boolean
        ' Boş multiline'ları atla
        If multiline.Points.Count = 0 Then Return False

        ' Same vertex-then-segment rule as polylines, applied to the multiline's Points list.
        If mode = "Window" Then
            ' Window modda: tüm noktalar içinde olmalı
            For Each pt In multiline.Points
                If Not selectionRect.Contains(pt) Then Return False
            Next
            Return True
        Else
            ' Crossing modda: herhangi bir nokta veya çizgi kesişiyor olması yeterli
            For Each pt In multiline.Points
                If selectionRect.Contains(pt) Then Return True
            Next

            ' Ardışık noktaları kontrol et
            For i As Integer = 0 To multiline.Points.Count - 2
                If LineIntersectsRect(multiline.Points(i), multiline.Points(i + 1), selectionRect) Then
                    Return True
                End If
            Next

            Return False
        End If
    End Function

    ''' <summary>
    ''' Textin selection rect ile kesişip kesişmadiğini kontrol et
    ''' </summary>
    Private Function IsTextInSelection(textEnt As TextEntity, selectionRect As RectangleF, mode As String) As Boolean
        ' The Window test uses only the cached bounds. Crossing also accepts the insertion
        ' Position being inside, so text can still be hit at its anchor when its box does not
        ' overlap.
        Dim textBounds = textEnt.GetCachedBoundingBox()

        If mode = "Window" Then
            ' Window modda: text tamamen içinde olmalı
            Return selectionRect.Contains(textBounds)
        Else
            ' Crossing modda: kesişiyor olması yeterli
            Return selectionRect.IntersectsWith(textBounds) OrElse selectionRect.Contains(textEnt.Position)
        End If
    End Function

    ''' <summary>
    ''' Noktanın selection rect ile kesişip kesişmadiğini kontrol et
    ''' </summary>
    Private Function IsPointInSelection(pointEnt As PointEntity, selectionRect As RectangleF, mode As String) As Boolean
        ' Window ve Crossing modlarında noktanın içinde olma koşulu aynı
        Return selectionRect.Contains(pointEnt.Position)
    End Function

    ''' <summary>
    ''' Boyutların selection rect ile kesişip kesişmadiğini kontrol et
    ''' </summary>
    Private Function IsDimensionInSelection(dimEnt As Entity, selectionRect As RectangleF, mode As String) As Boolean
        ' The dimension's own cached bounding box is its only geometry here, so extension lines
        ' and text count only as far as that box covers them.
        Dim bounds = dimEnt.GetCachedBoundingBox()

        ' Boş bounds ise atla
        If bounds.IsEmpty Then Return False

        If mode = "Window" Then
            ' Window modda: boyut tamamen içinde olmalı
            Return selectionRect.Contains(bounds)
        Else
            ' Crossing modda: kesişiyor olması yeterli
            Return selectionRect.IntersectsWith(bounds)
        End If
    End Function

    ''' <summary>
    ''' Hatchin selection rect ile kesişip kesişmadiğini kontrol et
    ''' </summary>
    Private Function IsHatchInSelection(hatch As HatchEntity, selectionRect As RectangleF, mode As String) As Boolean
        ' Only the hatch's cached bounds are used; the boundary shape itself is not tested against
        ' the rectangle.
        Dim bounds = hatch.GetCachedBoundingBox()

        ' Boş bounds ise atla
        If bounds.IsEmpty Then Return False

        If mode = "Window" Then
            ' Window modda: hatch tamamen içinde olmalı
            Return selectionRect.Contains(bounds)
        Else
            ' Crossing modda: kesişiyor olması yeterli
            Return selectionRect.IntersectsWith(bounds)
        End If
    End Function

    ''' <summary>
    ''' Çizginin dikdörtgeni kesişip kesişmediğini kontrol et
    ''' </summary>
    Private Function LineIntersectsRect(point1 As PointF, point2 As PointF, rect As RectangleF) As Boolean
        ' Line'ın bounds'unu oluştur
        Dim lineBounds As New RectangleF(
            Math.Min(point1.X, point2.X),
            Math.Min(point1.Y, point2.Y),
            Math.Abs(point2.X - point1.X),
            Math.Abs(point2.Y - point1.Y))

        ' Bounds kesişiyor mu?
        If Not rect.IntersectsWith(lineBounds) Then Return False

        ' Eğer başlangıç veya bitiş noktası içtilerin içinde ise kesişiyoruz
        If rect.Contains(point1) OrElse rect.Contains(point2) Then Return True

        ' Aksi halde kare kenarları ile çizginin kesişimini kontrol et
        Dim rectEdges As New List(Of (PointF, PointF)) From {
            (New PointF(rect.Left, rect.Top), New PointF(rect.Right, rect.Top)),
            (New PointF(rect.Right, rect.Top), New PointF(rect.Right, rect.Bottom)),
            (New PointF(rect.Right, rect.Bottom), New PointF(rect.Left, rect.Bottom)),
            (New PointF(rect.Left, rect.Bottom), New PointF(rect.Left, rect.Top))
        }

        ' Both endpoints are outside by this point, so a segment that crosses the rectangle must
        ' cut at least one of its four edges, each tested as a finite segment.
        For Each edge In rectEdges
            If GetLineLineIntersection(point1, point2, edge.Item1, edge.Item2).HasValue Then
                Return True
            End If
        Next

        Return False
    End Function

    ''' <summary>
    ''' İki çizginin kesişim noktasını bul (parametrik)
    ''' </summary>
    Private Function GetLineLineIntersection(p1 As PointF, p2 As PointF, p3 As PointF, p4 As PointF) As PointF?
        ' denom is the 2D cross product of the two direction vectors. Near zero means parallel or
        ' collinear, which is returned as no intersection even when collinear segments overlap.
        Dim denom = (p1.X - p2.X) * (p3.Y - p4.Y) - (p1.Y - p2.Y) * (p3.X - p4.X)

        ' Paralel çizgiler
        If Math.Abs(denom) < 0.0001 Then Return Nothing

        ' t is the position along p1-p2 and u the position along p3-p4, each as a fraction of its
        ' segment. Example: p1 (0,0), p2 (2,2), p3 (0,2), p4 (2,0). Then denom = -4 - 4 = -8, t =
        ' -4 / -8 = 0.5 and u = -(4) / -8 = 0.5, so the hit is (1,1).
        Dim t = ((p1.X - p3.X) * (p3.Y - p4.Y) - (p1.Y - p3.Y) * (p3.X - p4.X)) / denom
        Dim u = -((p1.X - p2.X) * (p1.Y - p3.Y) - (p1.Y - p2.Y) * (p1.X - p3.X)) / denom

        ' İki çizgi de intersect ediyorsa
        If t >= 0 AndAlso t <= 1 AndAlso u >= 0 AndAlso u <= 1 Then
            ' Both ranges include 0 and 1, so touching exactly at a segment end counts as an
            ' intersection.
            Return New PointF(p1.X + t * (p2.X - p1.X), p1.Y + t * (p2.Y - p1.Y))
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the first entity, scanning from the end of the spatial query result, that is
    ''' selectable and whose own hit test accepts the point within a zoom-scaled tolerance. Returns
    ''' Nothing when there is no such entity or Entities is empty.
    ''' </summary>
    Private Function SelectEntityAtPoint(worldPoint As PointF) As Entity
        If Entities Is Nothing OrElse Entities.Count = 0 Then Return Nothing

        ' Called before _spatialGrid is queried below.
        EnsureSpatialGrid()

        ' Gelişmiş zoom compensation ile tolerance hesaplama
        Dim baseTolerance = 15.0F / zoomLevel
        ' Tolerance is in world units: 15 / zoomLevel, so it stays about 15 px on screen. Zoom 1
        ' gives 15, and zoom 10 gives 1.5. A zoomLevel of 0 gives Single infinity, which is
        ' turned into 5.
        Dim tolerance = If(Single.IsInfinity(baseTolerance), 5.0F, baseTolerance)

        ' SpatialGrid ile sadece yakındaki entity'leri al
        Dim nearbyEnts = _spatialGrid.QueryNear(worldPoint, tolerance)

        ' Yakındaki entity'ler arasında ara - Z-order (tersinden)
        For i = nearbyEnts.Count - 1 To 0 Step -1
            Dim ent = nearbyEnts(i)
            If ent Is Nothing Then Continue For
            ' Entities the layer manager refuses are skipped before their hit test runs.
            If Not LayerManagerRef.CanSelectEntity(ent) Then Continue For

            ' If one candidate's hit test throws, it is ignored and the search moves on, so
            ' picking never raises an exception from entity geometry.
            Try
                If ent.IsPointOnEntity(worldPoint, tolerance) Then
                    ' The status bar shows the runtime type name of the picked entity as a side
                    ' effect of picking.
                    KomutAdiToolStripStatusLabel1.Text = $"Seçildi: {ent.GetType().Name}"
                    Return ent
                End If
            Catch
            End Try
        Next

        Return Nothing
    End Function
    ''' <summary>
    ''' Draws one object-snap marker centred on a screen point, with its shape chosen by pointType,
    ''' then draws the type tooltip. The closest snap is drawn larger (12 px against 10) in red, and
    ''' others in blue.
    ''' </summary>
    Private Sub DrawSnapPoint(g As Graphics, screenPoint As PointF, isClosest As Boolean, pointType As String)
        ' OSNAP noktası gösterimi
        Dim size As Single = If(isClosest, 12.0F, 10.0F)
        Dim snapColor As Color = If(isClosest, Color.Red, Color.Blue)

        ' Farklı OSNAP türleri için farklı simgeler
        Using brush = New SolidBrush(snapColor)
            ' Matching is case-insensitive. pointType must not be Nothing, because ToLower is
            ' called on it.
            Select Case pointType.ToLower()
                Case "endpoint"
                    ' Kare simgesi
                    g.FillRectangle(brush, screenPoint.X - size / 2, screenPoint.Y - size / 2, size, size)
                Case "midpoint"
                    ' Üçgen simgesi
                    Dim points() As PointF = {
                        New PointF(screenPoint.X, screenPoint.Y - size / 2),
                        New PointF(screenPoint.X - size / 2, screenPoint.Y + size / 2),
                        New PointF(screenPoint.X + size / 2, screenPoint.Y + size / 2)
                    }
                    g.FillPolygon(brush, points)
                Case "center"
                    ' Daire simgesi
                    g.FillEllipse(brush, screenPoint.X - size / 2, screenPoint.Y - size / 2, size, size)
                Case "intersection"
                    ' Artı (+) simgesi
                    Using snapPen = New Pen(snapColor, size / 4)
                        g.DrawLine(snapPen, screenPoint.X - size / 2, screenPoint.Y, screenPoint.X + size / 2, screenPoint.Y)
                        g.DrawLine(snapPen, screenPoint.X, screenPoint.Y - size / 2, screenPoint.X, screenPoint.Y + size / 2)
                    End Using
                Case "perpendicular"
                    ' Dik çizgi simgesi (dik açının gösterimi)
                    Using snapPen = New Pen(snapColor, size / 4)
                        ' Dik açı çizgileri
                        g.DrawLine(snapPen, screenPoint.X - size / 2, screenPoint.Y + size / 2, screenPoint.X + size / 2, screenPoint.Y + size / 2)
                        ' The two strokes share the bottom-left corner and form an L shape,
                        ' standing for a right angle.
                        g.DrawLine(snapPen, screenPoint.X - size / 2, screenPoint.Y + size / 2, screenPoint.X - size / 2, screenPoint.Y - size / 2)
                    End Using
                Case "nearest"
                    ' Eşkenar dörtgen simgesi (nearest nokta için)
                    Dim points() As PointF = {
                        New PointF(screenPoint.X, screenPoint.Y - size / 2),      ' Üst
                        New PointF(screenPoint.X + size / 2, screenPoint.Y),      ' Sağ
                        New PointF(screenPoint.X, screenPoint.Y + size / 2),      ' Alt
                        New PointF(screenPoint.X - size / 2, screenPoint.Y)      ' Sol
                    }
                    g.FillPolygon(brush, points)
                    ' Ortasını boş göster
                    Using innerBrush = New SolidBrush(Entity.CurrentForm.PanelCanvas.BackColor)
                        Dim innerSize = size * 0.4F
                        Dim innerPoints() As PointF = {
                            New PointF(screenPoint.X, screenPoint.Y - innerSize / 2),
                            New PointF(screenPoint.X + innerSize / 2, screenPoint.Y),
                            New PointF(screenPoint.X, screenPoint.Y + innerSize / 2),
                            New PointF(screenPoint.X - innerSize / 2, screenPoint.Y)
                        }
                        g.FillPolygon(innerBrush, innerPoints)
                    End Using
                ' Any unrecognised snap type gets a filled circle.
                Case Else
                    ' Varsayılan - yuvarlak
                    g.FillEllipse(brush, screenPoint.X - size / 2, screenPoint.Y - size / 2, size, size)
            End Select
        End Using

        ' OSNAP nokta tipi gösterimi
        DrawSnapTooltip(g, screenPoint, pointType)
    End Sub


    ''' <summary>
    ''' Draws a fixed 2-unit minor grid across the visible world area, then the two origin axes on
    ''' top. Nothing is drawn when viewport.Scale is below 0.05.
    ''' </summary>
    Private Sub DrawGrid(ByVal g As Graphics)

        If viewport.Scale < 0.05F Then Return

        ' Minor grid: 2 metrelik kareler (fixed interval)
        Dim minorGridSizeInWorldMeters As Single = 2.0F

        ' Grid'in görünür dünya alanını al
        Dim visibleWorldBounds As RectangleF = GetVisibleWorldBounds()

        ' Minor grid çizgileri (2m kareler)
        Using minorGridPen As New Pen(Color.FromArgb(40, Color.Gray), 1.0F)
            ' X ekseni paralel çizgiler (dikey)
            Dim startX As Single = CSng(Math.Floor(visibleWorldBounds.Left / minorGridSizeInWorldMeters)) * minorGridSizeInWorldMeters
            ' Start and end are snapped outward to multiples of 2. A visible left of -3.1 gives
            ' floor(-1.55) = -2, so -4; a right of 7.2 gives ceil(3.6) = 4, so 8. Lines are then
            ' drawn at -4, -2, up to 8.
            Dim endX As Single = CSng(Math.Ceiling(visibleWorldBounds.Right / minorGridSizeInWorldMeters)) * minorGridSizeInWorldMeters

            For x As Single = startX To endX Step minorGridSizeInWorldMeters
                ' Only the screen X is used for a vertical line, so the Y of 0 passed in does not
                ' matter, and the line spans the full panel height.
                Dim screenPt As PointF = WorldToScreen(New PointF(x, 0))
                g.DrawLine(minorGridPen, screenPt.X, 0, screenPt.X, PanelCanvas.Height)
            Next

            ' Y ekseni paralel çizgiler (yatay)
            Dim startY As Single = CSng(Math.Floor(visibleWorldBounds.Top / minorGridSizeInWorldMeters)) * minorGridSizeInWorldMeters
            Dim endY As Single = CSng(Math.Ceiling(visibleWorldBounds.Bottom / minorGridSizeInWorldMeters)) * minorGridSizeInWorldMeters

            For y As Single = startY To endY Step minorGridSizeInWorldMeters
                ' For horizontal lines only the screen Y is used, and the line spans the full
                ' panel width.
                Dim screenPt As PointF = WorldToScreen(New PointF(0, y))
                g.DrawLine(minorGridPen, 0, screenPt.Y, PanelCanvas.Width, screenPt.Y)
            Next
        End Using

        ' Başlangıç noktası (Origin) çizgileri - daha belirgin
        Dim originScreen As PointF = WorldToScreen(PointF.Empty)
        ' Each origin axis is drawn only when its screen position lies within the panel, and it is
        ' drawn after the minor grid so it appears over it.
        Using originPen As New Pen(Color.FromArgb(90, Color.DarkGray), 1.5F)
            ' Yatay origin çizgisi
            If originScreen.Y >= 0 AndAlso originScreen.Y <= PanelCanvas.Height Then
                g.DrawLine(originPen, 0, originScreen.Y, PanelCanvas.Width, originScreen.Y)
            End If
            ' Dikey origin çizgisi
            If originScreen.X >= 0 AndAlso originScreen.X <= PanelCanvas.Width Then
                g.DrawLine(originPen, originScreen.X, 0, originScreen.X, PanelCanvas.Height)
            End If
        End Using

    End Sub


    ''' <summary>
    ''' Mirrors the 2.0 written into DrawGrid. The two are separate literals, so changing one does
    ''' not change the other.
    ''' </summary>
    Private Function GetGridSizeInMeters() As Integer
        ' Grid otomatik olarak 2 metre aralıklarla gösterilir
        Return 2
    End Function

    ''' <summary>
    ''' Delegates to the viewport, which holds the pan and zoom mapping; the grid drawing in this
    ''' file converts through this method.
    ''' </summary>
    Public Function WorldToScreen(worldPoint As PointF) As PointF

        Return viewport.WorldToScreen(worldPoint)

    End Function

    ''' <summary>
    ''' Converts a screen point to world coordinates through the same viewport.
    ''' </summary>
    Public Function ScreenToWorld(screenPoint As PointF) As PointF

        Return viewport.ScreenToWorld(screenPoint)

    End Function
    ''' <summary>
    ''' Moves every selected entity by (deltaX, deltaY) in world units by rewriting its defining
    ''' points by type. Each moved entity's bounds cache is then cleared so the selection and
    ''' picking tests see the new position. Selected is copied with ToList before the loop, and
    ''' nothing happens when _selectionManager is Nothing.
    ''' </summary>
    Private Sub MoveEntities(deltaX As Single, deltaY As Single)

        If _selectionManager Is Nothing Then Return

        For Each ent In _selectionManager.Selected.ToList
            If TypeOf ent Is LineEntity Then

                Dim line = DirectCast(ent, LineEntity)
                ' PointF is a structure, so each point is replaced with a new value instead of
                ' being changed in place.
                line.StartPoint = New PointF(line.StartPoint.X + deltaX, line.StartPoint.Y + deltaY)
                line.EndPoint = New PointF(line.EndPoint.X + deltaX, line.EndPoint.Y + deltaY)

            ElseIf TypeOf ent Is CircleEntity Then

                Dim circle = DirectCast(ent, CircleEntity)
                circle.CenterPoint = New PointF(circle.CenterPoint.X + deltaX, circle.CenterPoint.Y + deltaY)

            ElseIf TypeOf ent Is RectangleEntity Then

                Dim rect = DirectCast(ent, RectangleEntity)
                ' Only the position changes; width and height are kept.
                rect.WorldRect = New RectangleF(rect.WorldRect.X + deltaX, rect.WorldRect.Y + deltaY, rect.WorldRect.Width, rect.WorldRect.Height)

            ElseIf TypeOf ent Is PolylineEntity Then

                Dim polyline = DirectCast(ent, PolylineEntity)
                For i As Integer = 0 To polyline.Points.Count - 1
                    ' Writing through the indexer stores the new point back into the list;
                    ' changing a field of Points(i) would not change the stored value.
                    polyline.Points(i) = New PointF(polyline.Points(i).X + deltaX, polyline.Points(i).Y + deltaY)
                Next

            ElseIf TypeOf ent Is PolygonEntity Then

                Dim polygon = DirectCast(ent, PolygonEntity)
                ' Only CenterPoint is shifted for a polygon.
                polygon.CenterPoint = New PointF(polygon.CenterPoint.X + deltaX, polygon.CenterPoint.Y + deltaY)

            ElseIf TypeOf ent Is MultilineEntity Then

                Dim multiline = DirectCast(ent, MultilineEntity)
                For i As Integer = 0 To multiline.Points.Count - 1
                    multiline.Points(i) = New PointF(multiline.Points(i).X + deltaX, multiline.Points(i).Y + deltaY)
                Next

            ElseIf TypeOf ent Is TextEntity Then

                Dim textEnt = DirectCast(ent, TextEntity)
                textEnt.Position = New PointF(textEnt.Position.X + deltaX, textEnt.Position.Y + deltaY)

            ElseIf TypeOf ent Is LinearDimensionEntity Then

                Dim dimension = DirectCast(ent, LinearDimensionEntity)
                dimension.StartPoint = New PointF(dimension.StartPoint.X + deltaX, dimension.StartPoint.Y + deltaY)
                dimension.EndPoint = New PointF(dimension.EndPoint.X + deltaX, dimension.EndPoint.Y + deltaY)
                ' A manual text position is shifted only when one is set, so the label keeps its
                ' place relative to the moved dimension.
                If dimension.TextPositionOverride.HasValue Then
                    Dim textPos = dimension.TextPositionOverride.Value
                    dimension.TextPositionOverride = New PointF(textPos.X + deltaX, textPos.Y + deltaY)
                End If

            ElseIf TypeOf ent Is AlignedDimensionEntity Then

                Dim dimension = DirectCast(ent, AlignedDimensionEntity)
                ' ScreenStart and ScreenEnd are shifted by the same delta as every other type's
                ' points.
                dimension.ScreenStart = New PointF(dimension.ScreenStart.X + deltaX, dimension.ScreenStart.Y + deltaY)
                dimension.ScreenEnd = New PointF(dimension.ScreenEnd.X + deltaX, dimension.ScreenEnd.Y + deltaY)
                If dimension.TextPositionOverride.HasValue Then
                    Dim textPos = dimension.TextPositionOverride.Value
                    dimension.TextPositionOverride = New PointF(textPos.X + deltaX, textPos.Y + deltaY)
                End If

            ElseIf TypeOf ent Is AngularDimensionEntity Then

                Dim dimension = DirectCast(ent, AngularDimensionEntity)
                dimension.VertexPoint = New PointF(dimension.VertexPoint.X + deltaX, dimension.VertexPoint.Y + deltaY)
                dimension.Ray1Point = New PointF(dimension.Ray1Point.X + deltaX, dimension.Ray1Point.Y + deltaY)
                dimension.Ray2Point = New PointF(dimension.Ray2Point.X + deltaX, dimension.Ray2Point.Y + deltaY)
                If dimension.TextPositionOverride.HasValue Then
                    Dim textPos = dimension.TextPositionOverride.Value
                    dimension.TextPositionOverride = New PointF(textPos.X + deltaX, textPos.Y + deltaY)
                End If

            ElseIf TypeOf ent Is HatchEntity Then

                Dim hatch = DirectCast(ent, HatchEntity)
                ' The lambda captures deltaX and deltaY and is applied by the hatch to its
                ' boundary points.
                hatch.TransformBoundary(Function(p) New PointF(p.X + deltaX, p.Y + deltaY))

            ElseIf TypeOf ent Is PointEntity Then

                Dim pointEnt = DirectCast(ent, PointEntity)
                pointEnt.Position = New PointF(pointEnt.Position.X + deltaX, pointEnt.Position.Y + deltaY)

            ElseIf TypeOf ent Is ArcEntity Then

                Dim arc = DirectCast(ent, ArcEntity)
                arc.CenterPoint = New PointF(arc.CenterPoint.X + deltaX, arc.CenterPoint.Y + deltaY)

            ElseIf TypeOf ent Is EllipseEntity Then

                Dim ellipse = DirectCast(ent, EllipseEntity)
                ellipse.CenterPoint = New PointF(ellipse.CenterPoint.X + deltaX, ellipse.CenterPoint.Y + deltaY)
                ' The major-axis end point is shifted too, so here it is handled as an absolute
                ' point that must move with the centre.
                ellipse.MajorAxisEndPoint = New PointF(ellipse.MajorAxisEndPoint.X + deltaX, ellipse.MajorAxisEndPoint.Y + deltaY)

            ElseIf TypeOf ent Is SplineEntity Then

                Dim spline = DirectCast(ent, SplineEntity)
                For i As Integer = 0 To spline.ControlPoints.Count - 1
                    spline.ControlPoints(i) = New PointF(spline.ControlPoints(i).X + deltaX, spline.ControlPoints(i).Y + deltaY)
                Next
                ' The spline's own cache is cleared after its control points change, separate from
                ' the bounds cache cleared below.
                spline.InvalidateCache()

            ElseIf TypeOf ent Is BlockReference Then

                ' A BlockEntity's own shapes move with its insertion point.
                BlockManager.ShiftEntity(ent, deltaX, deltaY)

            End If
            ' This runs for every selected entity, including types with no branch above, whose
            ' geometry is left unchanged.
            ent.InvalidateBoundsCache()
        Next

    End Sub


End Class
