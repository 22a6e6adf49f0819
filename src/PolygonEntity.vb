' Models a regular polygon from a center, a radius, a side count, a rotation in degrees, and a
' flag that picks inscribed or circumscribed sizing. GetVertices turns these values into world
' points, and bounds, drawing, snapping, hit testing, nearest-point search and explode all start
' from it. Each property setter invalidates the base class's bounds cache, so ComputeBoundingBox
' reruns after any geometry change. Draw maps the vertices through WorldToScreen and takes pens
' from GdiResourceCache. In preview mode it also adds a dashed guide circle.
Imports System.Drawing.Drawing2D

''' <summary>
''' Polygon Entity - Regular polygons with 3+ sides.
''' Supports both inscribed (vertices on circle) and circumscribed (edges tangent to circle) modes.
''' </summary>
Public Class PolygonEntity
    Inherits Entity

    ''' <summary>
    ''' Only the parameterless constructor writes these backing fields directly. All other writes go
    ''' through the properties, which clamp the values and invalidate the bounds cache.
    ''' </summary>
    Private _sides As Integer = 6
    Private _radius As Single = 10.0F
    Private Shared ReadOnly _highlightDashPattern As Single() = {4.0F, 3.0F}
    ''' <summary>
    ''' When set, Draw adds a dashed guide circle at the configured radius. It has no effect on
    ''' geometry or bounds.
    ''' </summary>
    Public Property IsPreview As Boolean = False
    Private _centerPoint As PointF
    Private _rotationAngle As Single = 0.0F
    Private _isInscribed As Boolean = True

    Public Property CenterPoint As PointF
        Get
            Return _centerPoint
        End Get
        Set(value As PointF)
            _centerPoint = value
            ' Every geometry setter below ends the same way, so a cached bounding box never
            ' outlives a change to the shape.
            InvalidateBoundsCache()
        End Set
    End Property

    Public Property RotationAngle As Single
        Get
            Return _rotationAngle
        End Get
        Set(value As Single)
            _rotationAngle = value
            InvalidateBoundsCache()
        End Set
    End Property

    Public Property IsInscribed As Boolean
        Get
            Return _isInscribed
        End Get
        Set(value As Boolean)
            _isInscribed = value
            InvalidateBoundsCache()
        End Set
    End Property

    Public Property Sides As Integer
        Get
            Return _sides
        End Get
        Set(value As Integer)
            ' Values below three are raised to three. For example, assigning 2 or -5 yields a
            ' triangle.
            _sides = Math.Max(3, value) ' Ensure at least triangle
            InvalidateBoundsCache()
        End Set
    End Property

    Public Property Radius As Single
        Get
            Return _radius
        End Get
        Set(value As Single)
            ' A zero or negative radius becomes 0.001, which keeps the shape non-degenerate.
            _radius = Math.Max(0.001F, value)
            InvalidateBoundsCache()
        End Set
    End Property

    Public Sub New()
        CenterPoint = PointF.Empty
        _sides = 6
        _radius = 10.0F
    End Sub

    Public Sub New(center As PointF, radius As Single, Optional sides As Integer = 6, Optional rotationAngle As Single = 0)
        ' The parameterless constructor runs first. The arguments then go through the properties
        ' so they are clamped, so New(c, 5, 2) ends with three sides.
        Me.New()
        Me.CenterPoint = center
        Me.Radius = radius
        Me.Sides = sides
        Me.RotationAngle = rotationAngle
    End Sub

    ''' <summary>
    ''' Calculates the world-space vertices of the polygon.
    ''' For inscribed polygons, vertices lie ON the circle.
    ''' For circumscribed polygons, edge midpoints lie ON the circle.
    ''' </summary>
    Public Function GetVertices() As List(Of PointF)
        Dim vertices As New List(Of PointF)(Sides)

        ' Returns an empty list rather than a degenerate shape. Callers check Count before using
        ' the result.
        If Sides < 3 OrElse Radius <= 0 Then
            Return vertices
        End If

        ' For circumscribed polygons, increase radius so edge midpoints touch the circle
        Dim effectiveRadius As Single = If(IsInscribed, Radius, Radius / CSng(Math.Cos(Math.PI / Sides)))

        ' For a circumscribed hexagon of radius 10, the effective radius is 10 / cos(30°) ≈ 11.547
        ' and the step is 60°. The edge midpoints then sit exactly at distance 10 from the center.
        Dim angleStep As Double = 2 * Math.PI / Sides
        ' Vertex 0 lies at RotationAngle, measured from the +X axis, after converting degrees to
        ' radians.
        Dim startAngle As Double = RotationAngle * (Math.PI / 180)

        ' A square with radius 10, center (0,0), rotation 0 and inscribed sizing gives about
        ' (10,0), (0,10), (-10,0), (0,-10).
        For i As Integer = 0 To Sides - 1
            Dim angle As Double = startAngle + i * angleStep
            Dim x As Single = CenterPoint.X + effectiveRadius * CSng(Math.Cos(angle))
            Dim y As Single = CenterPoint.Y + effectiveRadius * CSng(Math.Sin(angle))
            vertices.Add(New PointF(x, y))
        Next

        Return vertices
    End Function

    ''' <summary>
    ''' Returns the axis-aligned box of the vertices with no stroke padding. The square above gives
    ''' (-10,-10,20,20).
    ''' </summary>
    Protected Overrides Function ComputeBoundingBox() As RectangleF
        Dim vertices = GetVertices()
        If vertices.Count = 0 Then Return RectangleF.Empty

        ' Manual loop avoids LINQ delegate alloc on this hot path.
        Dim minX As Single = Single.MaxValue
        Dim minY As Single = Single.MaxValue
        Dim maxX As Single = Single.MinValue
        Dim maxY As Single = Single.MinValue
        For Each v In vertices
            If v.X < minX Then minX = v.X
            If v.Y < minY Then minY = v.Y
            If v.X > maxX Then maxX = v.X
            If v.Y > maxY Then maxY = v.Y
        Next
        Return New RectangleF(minX, minY, maxX - minX, maxY - minY)
    End Function

    Public Overrides Sub Draw(g As Graphics, layerManager As LayerManager)
        ' Layer visibility check
        If layerManager IsNot Nothing AndAlso Not layerManager.CanDrawEntity(Me) Then Return
        If CurrentForm Is Nothing Then Return

        Dim vertices = GetVertices()
        If vertices.Count < 3 Then Return

        ' Convert to screen points
        Dim screenPoints(vertices.Count - 1) As PointF
        For i = 0 To vertices.Count - 1
            screenPoints(i) = WorldToScreen(vertices(i))
        Next

        ' Draw the circle only in Preview mode for configuration
        If IsPreview AndAlso Radius > 0.0001F Then
            ' Guide circle uses the configured radius
            Dim circleRadius As Single = Radius
            ' Finds the on-screen radius by mapping a point one world radius along +X and taking
            ' the horizontal distance from the mapped center.
            Dim centerScreen = WorldToScreen(CenterPoint)
            Dim radiusScreen = WorldToScreen(New PointF(CenterPoint.X + circleRadius, CenterPoint.Y))
            Dim screenRadius = Math.Abs(radiusScreen.X - centerScreen.X)

            ' Hide the guide circle when it is too small on screen
            If screenRadius > 1 Then
                ' Use dimmed color for the guide circle
                Dim circleColor As Color = If(IsInscribed, System.Drawing.Color.DodgerBlue, System.Drawing.Color.DarkOrange)
                ' This pen is created here, so Using disposes it. The cached pens further down are
                ' not disposed by this method.
                Using circlePen As New Pen(circleColor, 1.0F)
                    circlePen.DashStyle = DashStyle.Dash

                    ' In inscribed mode the circle passes through the vertices. In circumscribed
                    ' mode it touches the edge midpoints.
                    g.DrawEllipse(circlePen, centerScreen.X - screenRadius, centerScreen.Y - screenRadius, screenRadius * 2, screenRadius * 2)
                End Using
            End If
        End If

        ' Draw the polygon
        Dim effectiveColor As Color = GetEffectiveColor(layerManager)
        Dim drawWidth As Single = GetDrawPenWidth(layerManager)
        Dim entityLayer As Layer = Nothing
        ' Looks up the layer only when both a manager and a layer name exist. Otherwise "Solid" is
        ' passed as the layer line type.
        If layerManager IsNot Nothing AndAlso Not String.IsNullOrEmpty(Me.Layer) Then
            entityLayer = layerManager.GetLayerByName(Me.Layer)
        End If
        Dim layerLineType As String = If(entityLayer IsNot Nothing, entityLayer.LineType, "Solid")
        ' The dash pattern is scaled by the pen width, so dashes keep their proportions on thicker
        ' lines.
        Dim effectivePenStyle As Single() = GetScaledDashPattern(Me.LineType, layerLineType, drawWidth)

        Dim pen = GdiResourceCache.GetPen(effectiveColor, drawWidth, effectivePenStyle)
        g.DrawPolygon(pen, screenPoints)

        ' Draw selection highlight
        If IsSelected Then
            ' The highlight is drawn over the normal outline, 1.5 units wider, red, using the
            ' shared 4/3 dash pattern.
            Dim highlightPen = GdiResourceCache.GetPen(System.Drawing.Color.Red, drawWidth + 1.5F, _highlightDashPattern)
            g.DrawPolygon(highlightPen, screenPoints)
        End If
    End Sub

    Public Overrides Function GetSnapPoints() As List(Of PointF)
        ' Returns: center, vertices, and edge midpoints
        Dim vertices = GetVertices()
        ' The list holds the center, then the n vertices, then the n edge midpoints, for 2n+1
        ' points. A hexagon yields 13.
        Dim snapPoints As New List(Of PointF)(vertices.Count * 2 + 1)

        ' Add center
        snapPoints.Add(CenterPoint)

        ' Add vertices
        snapPoints.AddRange(vertices)

        ' Add edge midpoints
        For i As Integer = 0 To vertices.Count - 1
            Dim p1 = vertices(i)
            ' The Mod wraps the last edge back to vertex 0 so the closing edge also gets a
            ' midpoint.
            Dim p2 = vertices((i + 1) Mod vertices.Count)
            snapPoints.Add(New PointF((p1.X + p2.X) * 0.5F, (p1.Y + p2.Y) * 0.5F))
        Next

        Return snapPoints
    End Function

    Public Overrides Function IsPointOnEntity(point As PointF, tolerance As Single) As Boolean
        ' Check if point is on any edge of the polygon
        Dim vertices = GetVertices()
        If vertices.Count < 3 Then Return False

        Dim zoom = GetZoomLevel()
        ' Guards the division below against a zero or near-zero zoom.
        If zoom <= 0.0001F Then zoom = 1.0F
        ' The caller's tolerance can only shrink here, capped at 3 screen pixels in world units.
        ' With zoom 2 and tolerance 5, the effective tolerance is 1.5.
        Dim MIN_TOLERANCE_WORLD As Single = 3 / zoom
        Dim effectiveTolerance As Single = Math.Min(tolerance, MIN_TOLERANCE_WORLD)

        ' Check each edge of the polygon
        For i As Integer = 0 To vertices.Count - 1
            Dim p1 = vertices(i)
            Dim p2 = vertices((i + 1) Mod vertices.Count)

            If IsPointNearLine(point, p1, p2, effectiveTolerance) Then
                Return True
            End If
        Next

        Return False
    End Function

    Public Overrides Function GetNearestPoint(point As PointF) As PointF
        ' Find nearest point on polygon perimeter
        Dim vertices = GetVertices()
        ' An empty polygon returns the query point unchanged.
        If vertices.Count = 0 Then Return point

        ' The first edge always replaces this seed, because any finite distance is below
        ' Single.MaxValue.
        Dim nearestPoint = vertices(0)
        Dim minDist = Single.MaxValue

        ' Check each edge of the polygon
        For i As Integer = 0 To vertices.Count - 1
            Dim p1 = vertices(i)
            Dim p2 = vertices((i + 1) Mod vertices.Count)

            Dim nearestOnEdge = GetNearestPointOnSegment(point, p1, p2)
            Dim dx = point.X - nearestOnEdge.X
            Dim dy = point.Y - nearestOnEdge.Y
            ' Squared distances are enough for comparison and avoid a square root per edge.
            Dim dist = dx * dx + dy * dy

            If dist < minDist Then
                minDist = dist
                nearestPoint = nearestOnEdge
            End If
        Next

        Return nearestPoint
    End Function

    Private Shared Function GetNearestPointOnSegment(point As PointF, p1 As PointF, p2 As PointF) As PointF
        Dim dx = p2.X - p1.X
        Dim dy = p2.Y - p1.Y
        Dim lineLengthSq = dx * dx + dy * dy

        ' A near-zero-length segment returns its start point, which avoids dividing by almost
        ' zero.
        If lineLengthSq < 0.0001F Then
            Return p1
        End If

        ' t is the projection of the point onto the segment as a fraction of its length. With p1
        ' (0,0), p2 (10,0) and point (4,3), t is 0.4, giving (4,0). A point at (-2,5) gives t =
        ' -0.2, which is clamped to 0 and returns (0,0).
        Dim t = ((point.X - p1.X) * dx + (point.Y - p1.Y) * dy) / lineLengthSq
        t = Math.Max(0, Math.Min(1, t))

        Return New PointF(p1.X + t * dx, p1.Y + t * dy)
    End Function

    Public Overrides Function Clone() As Entity
        ' The clone is built through the constructor, so geometry passes the same clamps. Style,
        ' selection and visibility are copied afterwards.
        Dim cloned As New PolygonEntity(Me.CenterPoint, Me.Radius, Me.Sides, Me.RotationAngle)
        cloned.IsInscribed = Me.IsInscribed
        cloned.Layer = Me.Layer
        cloned.Color = Me.Color
        cloned.LineType = Me.LineType
        cloned.LineWeight = Me.LineWeight
        cloned.LineWeightIsByLayer = Me.LineWeightIsByLayer
        cloned.LineTypeScale = Me.LineTypeScale
        cloned.IsSelected = Me.IsSelected
        cloned.IsVisible = Me.IsVisible
        Return cloned
    End Function

    ''' <summary>
    ''' Explodes the polygon into separate LineEntity objects.
    ''' </summary>
    Public Function Explode() As List(Of Entity)
        ' Produces one LineEntity per edge, including the closing edge through Mod. Each line
        ' copies the layer, color, line type, weight, scale and visibility, but not the selection
        ' state.
        Dim vertices = GetVertices()
        Dim result As New List(Of Entity)(vertices.Count)

        If vertices.Count < 3 Then Return result

        ' Create lines connecting consecutive vertices
        For i As Integer = 0 To vertices.Count - 1
            Dim p1 = vertices(i)
            Dim p2 = vertices((i + 1) Mod vertices.Count)

            Dim line As New LineEntity(p1, p2)
            ' Copy properties
            line.Layer = Me.Layer
            line.Color = Me.Color
            line.LineType = Me.LineType
            line.LineWeight = Me.LineWeight
            line.LineWeightIsByLayer = Me.LineWeightIsByLayer
            line.LineTypeScale = Me.LineTypeScale
            line.IsVisible = Me.IsVisible

            result.Add(line)
        Next

        Return result
    End Function

End Class
