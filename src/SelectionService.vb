''' <summary>
''' Handles entity selection logic including hit testing and window/crossing selection.
''' 
''' Responsibilities:
''' - Hit testing (point-to-entity)
''' - Window selection (fully enclosed)
''' - Crossing selection (any overlap)
''' - Selection filtering by layer visibility
''' - Distance calculations for various entity types
''' 
''' Dependencies are injected via constructor (explicit dependency injection).
''' </summary>
Public Class SelectionService

#Region "Dependencies (Injected)"

''' <summary>
''' Invoked at the start of each query instead of being stored as a list, so every hit test or
''' window selection sees the current entity collection. When the provider itself is Nothing, every
''' public query returns no result.
''' </summary>
Private ReadOnly _entitiesProvider As Func(Of IList(Of Entity))
''' <summary>
''' When Nothing, CanSelect accepts every non-null entity, so no layer-based filtering takes place.
''' </summary>
Private ReadOnly _layerManager As LayerManager
''' <summary>
''' Optional. When it is absent or throws, TryGetSpatialGrid yields Nothing and the queries scan the
''' full entity list instead of a narrowed candidate set.
''' </summary>
Private ReadOnly _spatialGridProvider As Func(Of SpatialGrid)

#End Region

#Region "Configuration"

''' <summary>
''' Pick radius in screen pixels. GetWorldTolerance converts it to world units on each call, so the
''' pick area stays the same on-screen size at every zoom.
''' </summary>
Public Property HitTolerancePx As Single = 8.0F
''' <summary>
''' Compared directly against screen-space distances in HitTestGrip, so no zoom conversion is
''' applied to it.
''' </summary>
Public Property GripTolerancePx As Single = 10.0F
Public Property GripSizePx As Single = 7.0F

#End Region

#Region "Constructor"

''' <summary>
''' Creates a new SelectionService with explicit dependencies.
''' </summary>
Public Sub New(entitiesProvider As Func(Of IList(Of Entity)),
                 layerManager As LayerManager,
                 Optional spatialGridProvider As Func(Of SpatialGrid) = Nothing)
    _entitiesProvider = entitiesProvider
    _layerManager = layerManager
    ' Keeping the grid provider rather than a grid instance lets the grid be replaced between
    ' calls without rebuilding this service.
    _spatialGridProvider = spatialGridProvider
End Sub

#End Region

#Region "Hit Testing"

''' <summary>
''' Finds the topmost selectable entity at the given world point.
''' </summary>
Public Function HitTest(worldPoint As PointF, zoomLevel As Single) As Entity
    If _entitiesProvider Is Nothing Then Return Nothing

    Dim entities = _entitiesProvider()
    ' An empty list short-circuits here even when a spatial grid is available, because the grid is
    ' only consulted after this check.
    If entities Is Nothing OrElse entities.Count = 0 Then Return Nothing

    ' With HitTolerancePx 8 at zoom 2, the world tolerance is 4 units. At zoom 0.01 the raw 800
    ' units is clamped to 500.
    Dim worldTol = GetWorldTolerance(HitTolerancePx, zoomLevel)
    Dim hit As Entity = Nothing
    ' Seeding the best distance with the tolerance means a candidate farther than the tolerance
    ' can never win. Because comparisons use <=, a later candidate at an equal distance replaces
    ' an earlier one, so among ties the last one in iteration order is returned.
    Dim bestDist As Single = worldTol

    Dim candidateList As IEnumerable(Of Entity) = Nothing
    Dim spatialGrid = TryGetSpatialGrid()
    If spatialGrid IsNot Nothing Then
        candidateList = spatialGrid.QueryNear(worldPoint, worldTol)
    Else
        candidateList = entities
    End If

    For Each ent In candidateList
        If ent Is Nothing OrElse Not ent.IsVisible Then Continue For
        If Not CanSelect(ent) Then Continue For

        Dim bounds = ent.GetCachedBoundingBox()
        ' A bounding box with zero width or height counts as empty, and such entities skip this
        ' cheap pre-check and go straight to the exact tests.
        If Not bounds.IsEmpty Then
            ' The cached box is widened by the tolerance on every side. For example, with Left 10
            ' and tolerance 4, a point at X 5 is rejected because 5 < 6.
            If worldPoint.X < bounds.Left - worldTol OrElse
               worldPoint.X > bounds.Right + worldTol OrElse
               worldPoint.Y < bounds.Top - worldTol OrElse
               worldPoint.Y > bounds.Bottom + worldTol Then
                Continue For
            End If
        End If

        ' For these types the entity's own point test decides membership first, and the distance
        ' is used only to rank survivors. For all of them except ellipses,
        ' CalculateDistanceToEntity measures to the bounding box, which is 0 anywhere inside the
        ' box.
        If TypeOf ent Is HatchEntity OrElse TypeOf ent Is TextEntity OrElse
           TypeOf ent Is BlockReference OrElse TypeOf ent Is SplineEntity OrElse
           TypeOf ent Is EllipseEntity OrElse TypeOf ent Is LinearDimensionEntity OrElse
           TypeOf ent Is AlignedDimensionEntity OrElse TypeOf ent Is AngularDimensionEntity OrElse
           TypeOf ent Is PolygonEntity Then
            If Not ent.IsPointOnEntity(worldPoint, worldTol) Then Continue For
            Dim d = CalculateDistanceToEntity(worldPoint, ent)
            If d <= bestDist Then
                bestDist = d
                hit = ent
            End If
        Else
            ' For the remaining types the distance is computed first, and the more specific point
            ' test runs only for candidates that are at least as close as the current best.
            Dim d = CalculateDistanceToEntity(worldPoint, ent)
            If d <= bestDist AndAlso ent.IsPointOnEntity(worldPoint, worldTol) Then
                bestDist = d
                hit = ent
            End If
        End If
    Next
    Return hit
End Function

''' <summary>
''' Returns all selectable entities at the given world point.
''' Used for Alt+Click cycling through overlapping entities.
''' </summary>
Public Function HitTestAll(worldPoint As PointF, zoomLevel As Single) As List(Of Entity)
    ' Always returns a list, never Nothing, so callers can test Count directly.
    Dim results = New List(Of Entity)()
    If _entitiesProvider Is Nothing Then Return results

    Dim worldTol = GetWorldTolerance(HitTolerancePx, zoomLevel)
    Dim spatialGrid = TryGetSpatialGrid()
    If spatialGrid IsNot Nothing Then
        ' The grid result is indexed and counted, so it must be a list. On this path the entity
        ' provider is never called.
        Dim nearby = spatialGrid.QueryNear(worldPoint, worldTol)
        ' Walking backwards puts later entries of the candidate sequence first in the result.
        ' Unlike HitTest, there is no bounding-box pre-check and no distance ranking: every
        ' visible, selectable entity whose point test passes is returned.
        For i = nearby.Count - 1 To 0 Step -1
            Dim ent = nearby(i)
            If ent Is Nothing OrElse Not ent.IsVisible Then Continue For
            If Not CanSelect(ent) Then Continue For
            If ent.IsPointOnEntity(worldPoint, worldTol) Then
                results.Add(ent)
            End If
        Next
        Return results
    End If

    ' Fallback when no grid is available: the same reverse scan is run over the full entity list.
    Dim entities = _entitiesProvider()
    If entities Is Nothing Then Return results

    For i = entities.Count - 1 To 0 Step -1
        Dim ent = entities(i)
        If ent Is Nothing OrElse Not ent.IsVisible Then Continue For
        If Not CanSelect(ent) Then Continue For
        If ent.IsPointOnEntity(worldPoint, worldTol) Then
            results.Add(ent)
        End If
    Next
    Return results
End Function

#End Region

#Region "Window / Crossing Selection"

''' <summary>
''' Selects entities within or crossing a rectangular region.
''' </summary>
Public Function SelectInWindow(rect As RectangleF, mode As String) As List(Of Entity)
    Dim selected As New List(Of Entity)
    If _entitiesProvider Is Nothing Then Return selected

    ' A rectangle with zero or negative width or height selects nothing. A rectangle from a
    ' right-to-left drag must be normalised to positive size before this call.
    If rect.Width <= 0 OrElse rect.Height <= 0 Then Return selected

    Dim entities As IEnumerable(Of Entity) = Nothing
    Dim spatialGrid = TryGetSpatialGrid()
    If spatialGrid IsNot Nothing Then
        ' The grid only narrows the candidates. Each one still goes through IsEntityInRect for the
        ' exact window or crossing rule.
        entities = spatialGrid.QueryRect(rect)
    Else
        entities = _entitiesProvider()
    End If
    If entities Is Nothing Then Return selected

    For Each ent In entities
        If ent Is Nothing OrElse Not ent.IsVisible Then Continue For
        If Not CanSelect(ent) Then Continue For

        ' An exception thrown while testing one entity is swallowed. That entity is simply left
        ' out, and the remaining candidates are still tested.
        Try
            If IsEntityInRect(ent, rect, mode) Then
                selected.Add(ent)
            End If
        Catch
        End Try
    Next

    Return selected
End Function

''' <summary>
''' Determines if an entity meets the selection criteria against a rectangle.
''' </summary>
Public Function IsEntityInRect(ent As Entity, rect As RectangleF, mode As String) As Boolean
    ' The comparison is case-sensitive. Any mode other than exactly "Window" (for example
    ' "Crossing" or "window") uses the crossing rules.
    Dim isWindow = (mode = "Window")

    ' The first matching TypeOf branch decides the test. An entity that satisfies several checks
    ' is handled by the earliest one.
    If TypeOf ent Is LineEntity Then
        Dim ln = DirectCast(ent, LineEntity)
        Return IsLineInRect(ln, rect, isWindow)

    ElseIf TypeOf ent Is CircleEntity Then
        Dim c = DirectCast(ent, CircleEntity)
        Return IsCircleInRect(c, rect, isWindow)

    ElseIf TypeOf ent Is RectangleEntity Then
        Dim r = DirectCast(ent, RectangleEntity)
        Return IsRectangleInRect(r, rect, isWindow)

    ElseIf TypeOf ent Is PolylineEntity Then
        Dim pl = DirectCast(ent, PolylineEntity)
        Return IsPolylineInRect(pl, rect, isWindow)

    ElseIf TypeOf ent Is MultilineEntity Then
        Dim ml = DirectCast(ent, MultilineEntity)
        Return IsMultilineInRect(ml, rect, isWindow)

    ElseIf TypeOf ent Is TextEntity Then
        Dim txt = DirectCast(ent, TextEntity)
        Dim bounds = txt.GetCachedBoundingBox()
        Return IsBoundsInRect(bounds, rect, isWindow)

    ElseIf TypeOf ent Is ArcEntity Then
        Dim arc = DirectCast(ent, ArcEntity)
        Return IsArcInRect(arc, rect, isWindow)

    ElseIf TypeOf ent Is EllipseEntity Then
        Dim el = DirectCast(ent, EllipseEntity)
        Return IsEllipseInRect(el, rect, isWindow)

    ElseIf TypeOf ent Is SplineEntity Then
        Dim sp = DirectCast(ent, SplineEntity)
        Return IsSplineInRect(sp, rect, isWindow)

    ElseIf TypeOf ent Is HatchEntity Then
        Dim h = DirectCast(ent, HatchEntity)
        Return IsHatchInRect(h, rect, isWindow)

    ElseIf TypeOf ent Is PointEntity Then
        Dim pt = DirectCast(ent, PointEntity)
        ' Points ignore the mode, and both window and crossing need the position inside.
        ' RectangleF.Contains includes the left and top edges but excludes the right and bottom
        ' edges.
        Return rect.Contains(pt.Position)

    ElseIf TypeOf ent Is LinearDimensionEntity OrElse TypeOf ent Is AlignedDimensionEntity Then
        ' Dimensions are judged only by their cached bounding box, with containment for window
        ' mode and overlap for crossing mode.
        Return IsBoundsInRect(ent.GetCachedBoundingBox(), rect, isWindow)

    ElseIf TypeOf ent Is BlockReference Then
        Dim blk = DirectCast(ent, BlockReference)
        Return IsBoundsInRect(blk.GetCachedBoundingBox(), rect, isWindow)

    ElseIf TypeOf ent Is PolygonEntity Then
        Dim poly = DirectCast(ent, PolygonEntity)
        Return IsPolygonInRect(poly, rect, isWindow)

    Else
        ' Any type not listed above falls back to the same bounding-box rule, so an entity with an
        ' empty box is never selected.
        Dim bounds = ent.GetCachedBoundingBox()
        Return IsBoundsInRect(bounds, rect, isWindow)
    End If
End Function

''' <summary>
''' Fewer than three vertices never selects. Window mode needs every vertex inside. Crossing mode
''' accepts any vertex inside, or any edge (including the closing edge) that meets the rectangle.
''' </summary>
Private Function IsPolygonInRect(poly As PolygonEntity, rect As RectangleF, isWindow As Boolean) As Boolean
    If poly Is Nothing Then Return False
    Dim vertices = poly.GetVertices()
    If vertices Is Nothing OrElse vertices.Count < 3 Then Return False

    If isWindow Then
        For Each pt In vertices
            If Not rect.Contains(pt) Then Return False
        Next
        Return True
    Else
        For Each pt In vertices
            If rect.Contains(pt) Then Return True
        Next
        For i = 0 To vertices.Count - 1
            Dim p1 = vertices(i)
            ' Mod wraps the last index back to the first vertex. With 4 vertices, i = 3 pairs
            ' vertex 3 with vertex 0, which tests the closing edge.
            Dim p2 = vertices(CInt((i + 1) Mod vertices.Count))
            If LineIntersectsRect(p1, p2, rect) Then Return True
        Next
        Return False
    End If
End Function

''' <summary>
''' RectangleF.IsEmpty is true when the width or height is zero or less, so flat boxes never select.
''' Window mode needs full containment. Crossing mode uses IntersectsWith, which needs a
''' positive-area overlap, so boxes that merely touch edges do not count.
''' </summary>
Private Function IsBoundsInRect(bounds As RectangleF, rect As RectangleF, isWindow As Boolean) As Boolean
    If bounds.IsEmpty Then Return False
    If isWindow Then
        Return rect.Contains(bounds)
    Else
        Return rect.IntersectsWith(bounds)
    End If
End Function

''' <summary>
''' Checks if a line meets the selection criteria.
''' </summary>
Private Function IsLineInRect(ln As LineEntity, rect As RectangleF, isWindow As Boolean) As Boolean
    ' Window mode needs both endpoints inside. Crossing mode accepts either endpoint inside, or
    ' the segment cutting through an edge of the rectangle.
    If isWindow Then
        Return rect.Contains(ln.StartPoint) AndAlso rect.Contains(ln.EndPoint)
    Else
        If rect.Contains(ln.StartPoint) OrElse rect.Contains(ln.EndPoint) Then
            Return True
        End If
        Return LineIntersectsRect(ln.StartPoint, ln.EndPoint, rect)
    End If
End Function

''' <summary>
''' Checks if a polyline meets the selection criteria.
''' </summary>
Private Function IsPolylineInRect(pl As PolylineEntity, rect As RectangleF, isWindow As Boolean) As Boolean
    ' The points are treated as an open chain. Only consecutive points are joined, and no
    ' last-to-first segment is tested.
    Return IsPolylinePointsInRect(pl.Points, rect, isWindow)
End Function

''' <summary>
''' Checks if a multiline meets the selection criteria.
''' </summary>
Private Function IsMultilineInRect(ml As MultilineEntity, rect As RectangleF, isWindow As Boolean) As Boolean
    ' Each parallel line of the multiline is tested separately. Window mode needs every line fully
    ' inside, while crossing mode accepts the first line that meets the rectangle.
    If ml Is Nothing OrElse ml.Points Is Nothing OrElse ml.Points.Count < 2 Then Return False

    Dim n = ml.NumberOfLines
    For i = 0 To n - 1
        Dim offsetValue = ml.GetLineOffset(i)
        Dim lineGeom As List(Of PointF)

        ' An offset of almost zero reuses the centreline points instead of computing a parallel
        ' offset.
        If Math.Abs(offsetValue) < 0.0001F Then
            lineGeom = ml.Points
        Else
            lineGeom = ml.CalculateParallelOffset(ml.Points, offsetValue)
        End If

        ' A line whose geometry has fewer than two points is skipped. It neither fails window mode
        ' nor satisfies crossing mode.
        If lineGeom Is Nothing OrElse lineGeom.Count < 2 Then Continue For

        If isWindow Then
            If Not IsPolylinePointsInRect(lineGeom, rect, True) Then Return False
        Else
            If IsPolylinePointsInRect(lineGeom, rect, False) Then Return True
        End If
    Next

    ' Reaching this point means no line decided the result. Window mode returns True, which also
    ' happens when every line was skipped or NumberOfLines is 0. Crossing mode returns False.
    Return isWindow
End Function

''' <summary>
''' Checks if a hatch meets the selection criteria.
''' </summary>
Private Function IsHatchInRect(hatch As HatchEntity, rect As RectangleF, isWindow As Boolean) As Boolean
    If hatch Is Nothing Then Return False

    Dim bounds = hatch.GetCachedBoundingBox()
    If bounds.IsEmpty Then Return False

    ' Window mode uses only the cached bounding box. Crossing mode goes on to test the boundary
    ' outlines.
    If isWindow Then
        Return rect.Contains(bounds)
    End If

    If Not rect.IntersectsWith(bounds) Then Return False

    Dim paths As New List(Of List(Of PointF))()
    ' BoundaryLoops takes precedence. BoundaryPoints is used only when there are no loops and it
    ' holds at least three points.
    If hatch.BoundaryLoops IsNot Nothing AndAlso hatch.BoundaryLoops.Count > 0 Then
        paths.AddRange(hatch.BoundaryLoops)
    ElseIf hatch.BoundaryPoints IsNot Nothing AndAlso hatch.BoundaryPoints.Count >= 3 Then
        paths.Add(hatch.BoundaryPoints)
    End If

    If paths.Count = 0 Then Return False

    For Each loop_pts In paths
        If loop_pts Is Nothing OrElse loop_pts.Count < 3 Then Continue For
        ' A copy with the first point appended turns the loop into a closed chain, so the last
        ' edge is also tested. The hatch's own lists are left unchanged.
        Dim closedLoop As New List(Of PointF)(loop_pts)
        closedLoop.Add(loop_pts(0))
        If IsPolylinePointsInRect(closedLoop, rect, False) Then
            Return True
        End If
    Next

    ' If no boundary edge reaches the rectangle, the four rectangle corners are passed to the
    ' hatch's own point test with a tolerance of 0.001. This covers a selection rectangle drawn
    ' inside the hatched area.
    Dim center1 = New PointF(rect.Left, rect.Top)
    Dim center2 = New PointF(rect.Right, rect.Top)
    Dim center3 = New PointF(rect.Right, rect.Bottom)
    Dim center4 = New PointF(rect.Left, rect.Bottom)
    If hatch.IsPointOnEntity(center1, 0.001F) OrElse
       hatch.IsPointOnEntity(center2, 0.001F) OrElse
       hatch.IsPointOnEntity(center3, 0.001F) OrElse
       hatch.IsPointOnEntity(center4, 0.001F) Then
        Return True
    End If

    Return False
End Function

''' <summary>
''' Checks if a list of points meets the selection criteria.
''' </summary>
Private Function IsPolylinePointsInRect(points As List(Of PointF), rect As RectangleF, isWindow As Boolean) As Boolean
    ' A null or empty point list never matches in either mode. A single point can only match in
    ' crossing mode, through the containment check, because the segment loop has nothing to
    ' iterate.
    If points Is Nothing OrElse points.Count = 0 Then Return False

    If isWindow Then
        For i = 0 To points.Count - 1
            If Not rect.Contains(points(i)) Then Return False
        Next
        Return True
    Else
        Dim foundInside As Boolean = False
        For i = 0 To points.Count - 1
            If rect.Contains(points(i)) Then
                foundInside = True
                Exit For
            End If
        Next
        If foundInside Then Return True

        ' Runs only when no point is inside, so it catches segments that pass through the
        ' rectangle with both ends outside it.
        For i = 0 To points.Count - 2
            If LineIntersectsRect(points(i), points(i + 1), rect) Then
                Return True
            End If
        Next

        Return False
    End If
End Function

''' <summary>
''' Checks if an arc meets the selection criteria.
''' </summary>
Private Function IsArcInRect(arc As ArcEntity, rect As RectangleF, isWindow As Boolean) As Boolean
    ' Arcs with a radius of 0.001 or less never select. Otherwise the arc is sampled into a
    ' polyline and judged by IsPolylinePointsInRect.
    If arc Is Nothing OrElse arc.Radius <= 0.001F Then Return False

    Dim sweep = arc.EndAngle - arc.StartAngle
    ' The sweep is in degrees and wraps through 360. Start 350 and end 10 gives -340 + 360 = 20.
    ' Equal start and end angles give a full 360.
    If sweep <= 0 Then sweep += 360.0F
    ' The arc gets one chord per 5 degrees, with at least 16. A 90-degree sweep gives 18 chords,
    ' while a 20-degree sweep gives 4, which is raised to 16.
    Dim segments = Math.Max(16, CInt(sweep / 5.0F))
    Dim startRad = arc.StartAngle * Math.PI / 180.0
    Dim sweepRad = sweep * Math.PI / 180.0
    Dim pts As New List(Of PointF)(segments + 1)

    ' Producing segments + 1 samples means both the start and end angles are included as points.
    For i = 0 To segments
        Dim frac = CDbl(i) / CDbl(segments)
        Dim angleRad = startRad + sweepRad * frac
        Dim x = arc.CenterPoint.X + arc.Radius * CSng(Math.Cos(angleRad))
        Dim y = arc.CenterPoint.Y + arc.Radius * CSng(Math.Sin(angleRad))
        pts.Add(New PointF(x, y))
    Next

    Return IsPolylinePointsInRect(pts, rect, isWindow)
End Function

''' <summary>
''' Checks if an ellipse meets the selection criteria.
''' </summary>
Private Function IsEllipseInRect(el As EllipseEntity, rect As RectangleF, isWindow As Boolean) As Boolean
    If el Is Nothing Then Return False

    ' The axis lengths multiply cos and sin directly, so each one is used as the distance from the
    ' centre to the curve along that axis.
    Dim majorLen = el.MajorAxisLength
    Dim minorLen = el.MinorAxisLength
    If majorLen <= 0.0001F OrElse minorLen <= 0.0001F Then Return False

    Dim sweep = Math.Abs(el.EndAngle - el.StartAngle)
    ' An ellipse counts as full when the absolute sweep is at least 359.9 degrees, or when it runs
    ' exactly from 0 to 360.
    Dim isFullEllipse = sweep >= 359.9F OrElse
        (Math.Abs(el.StartAngle) < 0.001F AndAlso Math.Abs(el.EndAngle - 360.0F) < 0.001F)

    ' VB Mod keeps the sign of the dividend, so -30 Mod 360 is -30, and the correction turns it
    ' into 330.
    Dim startParam = el.StartAngle Mod 360.0F
    If startParam < 0 Then startParam += 360.0F
    Dim endParam = el.EndAngle Mod 360.0F
    If endParam < 0 Then endParam += 360.0F

    Dim spanAngle = If(isFullEllipse, 360.0F, endParam - startParam)
    ' A partial span wraps like the arc sweep. Start 300 and end 30 gives -270 + 360 = 90.
    If Not isFullEllipse AndAlso spanAngle <= 0 Then spanAngle += 360.0F

    Dim initialAngle = If(isFullEllipse, 0.0F, startParam)
    ' A full ellipse uses a fixed 120 chords, which is 3 degrees each. A partial span uses one
    ' chord per 3 degrees with at least 16, so 90 degrees gives 30 chords.
    Dim segmentCount = If(isFullEllipse, 120, Math.Max(16, CInt(spanAngle / 3.0F)))
    Dim rotRad = el.RotationAngle * Math.PI / 180.0
    Dim cosRot = Math.Cos(rotRad)
    Dim sinRot = Math.Sin(rotRad)

    Dim pts As New List(Of PointF)(segmentCount + 1)
    For i = 0 To segmentCount
        ' The angle is the ellipse parameter, not the polar angle of the resulting point. It is
        ' converted to a local (major, minor) offset before rotation.
        Dim angle = initialAngle + CDbl(spanAngle) * CDbl(i) / segmentCount
        Dim rad = angle * Math.PI / 180.0
        Dim localX = majorLen * Math.Cos(rad)
        Dim localY = minorLen * Math.Sin(rad)
        ' The local offset is rotated by RotationAngle and then translated to the centre.
        Dim worldX = el.CenterPoint.X + localX * cosRot - localY * sinRot
        Dim worldY = el.CenterPoint.Y + localX * sinRot + localY * cosRot
        pts.Add(New PointF(CSng(worldX), CSng(worldY)))
    Next

    ' Appending the first sample makes the chain end exactly where it began, independent of the
    ' rounding in cos and sin at 360 degrees.
    If isFullEllipse AndAlso pts.Count > 1 Then
        pts.Add(pts(0))
    End If

    Return IsPolylinePointsInRect(pts, rect, isWindow)
End Function

''' <summary>
''' Checks if a spline meets the selection criteria.
''' </summary>
Private Function IsSplineInRect(sp As SplineEntity, rect As RectangleF, isWindow As Boolean) As Boolean
    ' Only the control points are tested, as an open chain, not points on the evaluated curve.
    If sp.ControlPoints Is Nothing OrElse sp.ControlPoints.Count = 0 Then Return False
    Return IsPolylinePointsInRect(sp.ControlPoints, rect, isWindow)
End Function

''' <summary>
''' Checks if a circle meets the selection criteria.
''' </summary>
Private Function IsCircleInRect(c As CircleEntity, rect As RectangleF, isWindow As Boolean) As Boolean
    ' Window mode uses bounding-box containment. Crossing mode first requires box overlap and then
    ' checks the circumference only, so a selection rectangle lying wholly inside the circle is
    ' not a hit.
    Dim bounds = c.GetCachedBoundingBox()
    If bounds.IsEmpty Then
        Return False
    End If

    If isWindow Then
        Return rect.Contains(bounds)
    End If

    If Not rect.IntersectsWith(bounds) Then
        Return False
    End If

    Dim r0 = New PointF(rect.Left, rect.Top)
    Dim r1 = New PointF(rect.Right, rect.Top)
    Dim r2 = New PointF(rect.Right, rect.Bottom)
    Dim r3 = New PointF(rect.Left, rect.Bottom)

    ' Each rectangle edge is tested against the circumference. A circle of radius 10 at the origin
    ' and a rectangle at (-2,-2) of size 4 has every corner about 2.83 from the centre, so no edge
    ' reaches the boundary.
    If SegmentIntersectsCircleBoundary(r0, r1, c.CenterPoint, c.Radius) OrElse
       SegmentIntersectsCircleBoundary(r1, r2, c.CenterPoint, c.Radius) OrElse
       SegmentIntersectsCircleBoundary(r2, r3, c.CenterPoint, c.Radius) OrElse
       SegmentIntersectsCircleBoundary(r3, r0, c.CenterPoint, c.Radius) Then
        Return True
    End If

    ' The rectangle edges cannot find a circle lying entirely inside the rectangle. Sampling 36
    ' circumference points, one every 10 degrees, catches that case.
    For i = 0 To 359 Step 10
        Dim rad = i * Math.PI / 180.0
        Dim pt = New PointF(c.CenterPoint.X + c.Radius * CSng(Math.Cos(rad)),
                            c.CenterPoint.Y + c.Radius * CSng(Math.Sin(rad)))
        If rect.Contains(pt) Then Return True
    Next

    Return False
End Function

''' <summary>
''' Checks if a segment crosses or touches the circle boundary.
''' </summary>
Private Shared Function SegmentIntersectsCircleBoundary(p1 As PointF, p2 As PointF, center As PointF, radius As Single) As Boolean
    ' An edge with both ends outside the circle still crosses it when it passes within the
    ' radius of the centre, cutting through it as a chord.
    Dim d1 = Dist(p1, center) - radius
    ' The signs of d1 and d2 say whether each endpoint is outside the circle (positive) or inside
    ' it (negative).
    Dim d2 = Dist(p2, center) - radius
    If d1 > 0 AndAlso d2 > 0 Then Return DistanceToSegment(center, p1, p2) <= radius
    ' When both endpoints are strictly inside, the whole segment is inside and cannot reach the
    ' circumference.
    If d1 < 0 AndAlso d2 < 0 Then Return False
    ' An endpoint within 0.0001 of the circumference counts as touching the boundary.
    If Math.Abs(d1) < 0.0001F OrElse Math.Abs(d2) < 0.0001F Then Return True
    ' One endpoint is inside and one is outside, so the segment must cross the circumference.
    Return (d1 > 0) <> (d2 > 0)
End Function

''' <summary>
''' Checks if a rectangle meets the selection criteria against a selection rectangle.
''' </summary>
Private Function IsRectangleInRect(rEnt As RectangleEntity, rect As RectangleF, isWindow As Boolean) As Boolean
    ' Window mode needs WorldRect to be fully inside. Crossing mode requires a positive-area
    ' overlap, then a corner inside the selection, then an edge crossing. Only the outline counts:
    ' an entity at (0,0) of size 100 is not selected by a window at (40,40) of size 10.
    Dim rr = rEnt.WorldRect

    If isWindow Then
        Return rect.Contains(rr)
    Else
        If Not rect.IntersectsWith(rr) Then Return False

        Dim r0 = New PointF(rr.Left, rr.Top)
        Dim r1 = New PointF(rr.Right, rr.Top)
        Dim r2 = New PointF(rr.Right, rr.Bottom)
        Dim r3 = New PointF(rr.Left, rr.Bottom)

        If rect.Contains(r0) OrElse rect.Contains(r1) OrElse rect.Contains(r2) OrElse rect.Contains(r3) Then
            Return True
        End If

        If LineIntersectsRect(r0, r1, rect) OrElse
           LineIntersectsRect(r1, r2, rect) OrElse
           LineIntersectsRect(r2, r3, rect) OrElse
           LineIntersectsRect(r3, r0, rect) Then
            Return True
        End If

        Return False
    End If
End Function

#End Region

#Region "Grip Testing"

''' <summary>
''' Hit-tests grips on the currently selected entity.
''' </summary>
Public Function HitTestGrip(worldPoint As PointF, entity As Entity,
                              worldToScreen As Func(Of PointF, PointF)) As Integer
    ' Returns 0 for the start grip, 1 for the end grip and -1 for no grip. Only line entities have
    ' grips here.
    If entity Is Nothing Then Return -1

    If Not TypeOf entity Is LineEntity Then Return -1
    If Not CanSelect(entity) Then Return -1

    Dim li = DirectCast(entity, LineEntity)
    ' The test runs in screen space, so the grip radius stays fixed in pixels at every zoom.
    Dim s1 = worldToScreen(li.StartPoint)
    Dim s2 = worldToScreen(li.EndPoint)
    Dim mp = worldToScreen(worldPoint)

    ' The start grip is checked first, so when a short line puts both grips within reach, the
    ' start grip wins. A cursor 6 px right and 8 px down from the start is 10 px away, which still
    ' returns 0.
    If Dist(mp, s1) <= GripTolerancePx Then Return 0
    If Dist(mp, s2) <= GripTolerancePx Then Return 1
    Return -1
End Function

#End Region

#Region "Private Helpers"

''' <summary>
''' Checks if an entity can be selected according to the layer manager.
''' </summary>
Private Function CanSelect(ent As Entity) As Boolean
    If ent Is Nothing Then Return False
    If _layerManager Is Nothing Then Return True
    Return _layerManager.CanSelectEntity(ent)
End Function

Private Shared Function GetWorldTolerance(px As Single, zoomLevel As Single) As Single
    ' A zoom of 0.0001 or less returns the pixel value unchanged, which avoids dividing by zero or
    ' by a tiny number.
    If zoomLevel <= 0.0001F Then Return px
    ' The 500-unit cap keeps tolerances bounded when zoomed far out.
    Return Math.Min(px / zoomLevel, 500.0F)
End Function

Private Shared Function Dist(a As PointF, b As PointF) As Single
    Dim dx = a.X - b.X, dy = a.Y - b.Y
    Return CSng(Math.Sqrt(dx * dx + dy * dy))
End Function

''' <summary>
''' Returns the world distance used to rank hits in HitTest. Single.MaxValue is returned for null
''' entities, degenerate shapes and any exception, so such entities can never beat the finite
''' starting tolerance.
''' </summary>
Private Function CalculateDistanceToEntity(worldPoint As PointF, ent As Entity) As Single
    If ent Is Nothing Then Return Single.MaxValue

    Try
        If TypeOf ent Is LineEntity Then
            Dim ln = DirectCast(ent, LineEntity)
            Return DistanceToSegment(worldPoint, ln.StartPoint, ln.EndPoint)

        ElseIf TypeOf ent Is CircleEntity Then
            Dim c = DirectCast(ent, CircleEntity)
            ' Distance to the circumference: a point at the centre of a radius-5 circle is 5 away.
            Return Math.Abs(Dist(worldPoint, c.CenterPoint) - c.Radius)

        ElseIf TypeOf ent Is RectangleEntity Then
            Dim r = DirectCast(ent, RectangleEntity)
            Dim rr = r.WorldRect
            ' Clamping to the rectangle gives the distance to its filled area, not to its outline.
            ' For a rectangle at (0,0) of size 10, the point (15,5) is 5 away and (5,5) is 0.
            Dim closestX = Math.Max(rr.Left, Math.Min(worldPoint.X, rr.Right))
            Dim closestY = Math.Max(rr.Top, Math.Min(worldPoint.Y, rr.Bottom))
            Return Dist(worldPoint, New PointF(closestX, closestY))

        ElseIf TypeOf ent Is PolylineEntity Then
            Dim pl = DirectCast(ent, PolylineEntity)
            Dim minDist As Single = Single.MaxValue
            ' With fewer than two points the loop never runs, and the result stays
            ' Single.MaxValue.
            For i = 0 To pl.Points.Count - 2
                Dim d = DistanceToSegment(worldPoint, pl.Points(i), pl.Points(CInt(i + 1)))
                If d < minDist Then minDist = d
            Next
            Return minDist

        ElseIf TypeOf ent Is MultilineEntity Then
            Dim ml = DirectCast(ent, MultilineEntity)
            Dim nearest = ml.GetNearestPoint(worldPoint)
            Return Dist(worldPoint, nearest)

        ElseIf TypeOf ent Is ArcEntity Then
            Dim arc = DirectCast(ent, ArcEntity)
            ' Uses the full circle through the arc. The start and end angles are ignored, so the
            ' points outside the sweep also measure as near.
            Return Math.Abs(Dist(worldPoint, arc.CenterPoint) - arc.Radius)

        ElseIf TypeOf ent Is EllipseEntity Then
            Dim el = DirectCast(ent, EllipseEntity)
            Dim majorLen = el.MajorAxisLength
            Dim minorLen = el.MinorAxisLength
            If majorLen <= 0.0001F OrElse minorLen <= 0.0001F Then Return Single.MaxValue

            Dim sweep = Math.Abs(el.EndAngle - el.StartAngle)
            Dim isFullEllipse = sweep >= 359.9F OrElse
                                (Math.Abs(el.StartAngle) < 0.001F AndAlso Math.Abs(el.EndAngle - 360.0F) < 0.001F)

            Dim startParam = el.StartAngle Mod 360.0F
            If startParam < 0 Then startParam += 360.0F
            Dim endParam = el.EndAngle Mod 360.0F
            If endParam < 0 Then endParam += 360.0F

            Dim spanAngle = If(isFullEllipse, 360.0F, endParam - startParam)
            If Not isFullEllipse AndAlso spanAngle <= 0 Then spanAngle += 360.0F

            Dim initialAngle = If(isFullEllipse, 0.0F, startParam)
            ' Mirrors the sampling in IsEllipseInRect, except that the segment count is rounded
            ' rather than converted by CInt.
            Dim segmentCount = If(isFullEllipse, 120, Math.Max(16, CInt(Math.Round(spanAngle / 3.0F))))
            Dim rotRad = el.RotationAngle * Math.PI / 180.0
            Dim cosRot = Math.Cos(rotRad)
            Dim sinRot = Math.Sin(rotRad)

            Dim prevPoint As PointF = PointF.Empty
            Dim minSegmentDist As Single = Single.MaxValue

            For i = 0 To segmentCount
                Dim angle = initialAngle + spanAngle * i / segmentCount
                Dim rad = angle * Math.PI / 180.0
                Dim localX = majorLen * Math.Cos(rad)
                Dim localY = minorLen * Math.Sin(rad)
                Dim worldX = el.CenterPoint.X + localX * cosRot - localY * sinRot
                Dim worldY = el.CenterPoint.Y + localX * sinRot + localY * cosRot
                Dim currentPoint = New PointF(CSng(worldX), CSng(worldY))

                ' Each sample after the first closes a chord with the previous one, and the result
                ' is the smallest point-to-chord distance.
                If i > 0 Then
                    Dim segDist = DistanceToSegment(worldPoint, prevPoint, currentPoint)
                    If segDist < minSegmentDist Then minSegmentDist = segDist
                End If
                prevPoint = currentPoint
            Next

            Return minSegmentDist

        Else
            ' Other types measure to their cached bounding box, so any point inside the box has
            ' distance 0.
            Dim bounds = ent.GetCachedBoundingBox()
            If bounds.IsEmpty Then Return Single.MaxValue
            Dim closestX = Math.Max(bounds.Left, Math.Min(worldPoint.X, bounds.Right))
            Dim closestY = Math.Max(bounds.Top, Math.Min(worldPoint.Y, bounds.Bottom))
            Return Dist(worldPoint, New PointF(closestX, closestY))
        End If
    Catch
        Return Single.MaxValue
    End Try
End Function

''' <summary>
''' Projects the point onto the segment and clamps the projection to the endpoints. For segment
''' (0,0)-(10,0) and point (15,3), t is 1.5, clamped to 1, so the distance is the square root of 34,
''' about 5.83.
''' </summary>
Private Shared Function DistanceToSegment(point As PointF, segStart As PointF, segEnd As PointF) As Single
    Dim dx = segEnd.X - segStart.X, dy = segEnd.Y - segStart.Y
    Dim len2 = dx * dx + dy * dy
    ' A zero-length segment reduces to the distance from its single point.
    If len2 = 0 Then Return Dist(point, segStart)

    Dim t = ((point.X - segStart.X) * dx + (point.Y - segStart.Y) * dy) / len2
    If t < 0.0F Then
        t = 0.0F
    ElseIf t > 1.0F Then
        t = 1.0F
    End If
    Dim projX = segStart.X + t * dx, projY = segStart.Y + t * dy
    Dim diffX = point.X - projX, diffY = point.Y - projY
    Return CSng(Math.Sqrt(diffX * diffX + diffY * diffY))
End Function

Private Shared Function LineIntersectsRect(p1 As PointF, p2 As PointF, r As RectangleF) As Boolean
    ' An endpoint inside the rectangle is enough to count as crossing it.
    If r.Contains(p1) OrElse r.Contains(p2) Then Return True
    ' A segment whose extent lies entirely to one side of the rectangle cannot cross it, so this
    ' rejects it without any intersection math.
    If Math.Max(p1.X, p2.X) < r.Left OrElse Math.Min(p1.X, p2.X) > r.Right OrElse
       Math.Max(p1.Y, p2.Y) < r.Top OrElse Math.Min(p1.Y, p2.Y) > r.Bottom Then Return False

    Dim c0 = New PointF(r.Left, r.Top)
    Dim c1 = New PointF(r.Right, r.Top)
    Dim c2 = New PointF(r.Right, r.Bottom)
    Dim c3 = New PointF(r.Left, r.Bottom)
    ' Both endpoints are outside at this point, so the segment can only meet the rectangle by
    ' crossing one of its four edges.
    If SegmentsIntersect(p1, p2, c0, c1) OrElse SegmentsIntersect(p1, p2, c1, c2) OrElse
       SegmentsIntersect(p1, p2, c2, c3) OrElse SegmentsIntersect(p1, p2, c3, c0) Then Return True
    Return False
End Function

Private Shared Function SegmentsIntersect(a1 As PointF, a2 As PointF, b1 As PointF, b2 As PointF) As Boolean
    ' The denominator is the cross product of the two directions. Below 0.0001 the segments are
    ' treated as parallel or collinear and reported as not intersecting.
    Dim denom = (a1.X - a2.X) * (b1.Y - b2.Y) - (a1.Y - a2.Y) * (b1.X - b2.X)
    If Math.Abs(denom) < 0.0001F Then Return False
    Dim t = ((a1.X - b1.X) * (b1.Y - b2.Y) - (a1.Y - b1.Y) * (b1.X - b2.X)) / denom
    Dim u = -((a1.X - a2.X) * (a1.Y - b1.Y) - (a1.Y - a2.Y) * (a1.X - b1.X)) / denom
    ' t is the position along segment a and u the position along segment b. Both must lie in 0 to
    ' 1 inclusive, so segments meeting exactly at an endpoint count as intersecting.
    Return t >= 0.0F AndAlso t <= 1.0F AndAlso u >= 0.0F AndAlso u <= 1.0F
End Function

Private Function TryGetSpatialGrid() As SpatialGrid
    If _spatialGridProvider Is Nothing Then Return Nothing
    ' An exception from the provider is turned into Nothing, which sends every caller down its
    ' full-list scan.
    Try
        Return _spatialGridProvider()
    Catch
        Return Nothing
    End Try
End Function

#End Region

End Class
