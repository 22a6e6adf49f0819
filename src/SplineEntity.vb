' Models a B-spline curve from control points, a knot vector and a degree, and evaluates it with
' De Boor's algorithm. Drawing, bounds, hit testing, nearest-point and snapping all read one
' cached polyline built by Tessellate. AddControlPoint, CloseSpline, OpenSpline and the
' two-argument constructor go through InvalidateCache, which rebuilds a clamped uniform knot
' vector and marks the cached polyline and the bounds as stale. Editing the public lists directly
' does not mark anything stale, so InvalidateCache must follow such edits, and it replaces any
' custom knots.
Imports System.Drawing.Drawing2D

Public Class SplineEntity
    Inherits Entity

    Public Property ControlPoints As List(Of PointF)
    Public Property Knots As List(Of Single)
    Public Property Degree As Integer
    Public Property IsClosed As Boolean
    Public Property FitPoints As List(Of PointF)

    ''' <summary>
    ''' Polyline returned by Tessellate. Every caller gets this same list instance, so changing a
    ''' returned list changes the cache.
    ''' </summary>
    Private _cachedTessellatedPoints As List(Of PointF)
    ''' <summary>
    ''' Starts True so that the first Tessellate call builds the polyline.
    ''' </summary>
    Private _isCacheDirty As Boolean = True

    ''' <summary>
    ''' Shared by all instances: the dash pattern for the selection rectangle and, below it, the one
    ''' for the dotted control polygon.
    ''' </summary>
    Private Shared ReadOnly _highlightDashPattern As Single() = {4.0F, 3.0F}
    Private Shared ReadOnly _dotDashPattern As Single() = {1.5F, 2.5F}

    ''' <summary>
    ''' The knot list starts empty, so until knots are computed Tessellate falls back to the raw
    ''' control points.
    ''' </summary>
    Public Sub New()
        ControlPoints = New List(Of PointF)
        Knots = New List(Of Single)
        FitPoints = New List(Of PointF)
        Degree = 3
        IsClosed = False
    End Sub

    Public Sub New(controlPoints As List(Of PointF), degree As Integer)
        Me.New()

        If controlPoints IsNot Nothing Then
            ' The list is copied, so later changes to the caller's list do not reach this spline.
            Me.ControlPoints = New List(Of PointF)(controlPoints)
        End If

        Me.Degree = degree
        InvalidateCache() ' Calculate knots and mark cache as dirty
    End Sub

    Public Sub New(controlPoints As List(Of PointF), knots As List(Of Single), degree As Integer)
        Me.New()

        If controlPoints IsNot Nothing Then
            Me.ControlPoints = New List(Of PointF)(controlPoints)
        End If

        If knots IsNot Nothing Then
            Me.Knots = New List(Of Single)(knots)
        End If

        Me.Degree = degree
        ' Only marks the cache dirty instead of calling InvalidateCache, because CalculateKnots
        ' would overwrite the supplied knots.
        Me._isCacheDirty = True
    End Sub

#Region "B-Spline Core Methods"

    ''' <summary>
    ''' Invalidates the cached points and recalculates geometry
    ''' </summary>
    Public Sub InvalidateCache()
        _isCacheDirty = True
        ' Clears and regenerates Knots from the point count and Degree, so custom knots do not
        ' survive any call to this method.
        CalculateKnots()
        ' Also invalidate bounding box cache
        InvalidateBoundsCache()
    End Sub

    ''' <summary>
    ''' Adds a control point to the spline and updates the knots
    ''' </summary>
    Public Sub AddControlPoint(pt As PointF)
        ControlPoints.Add(pt)
        InvalidateCache()
    End Sub

    ''' <summary>
    ''' Creates a deep copy of this spline entity
    ''' </summary>
    Public Overrides Function Clone() As Entity
        Dim c As New SplineEntity()

        c.ControlPoints = New List(Of PointF)(ControlPoints)
        c.Knots = New List(Of Single)(Knots)
        c.Degree = Degree
        c.IsClosed = IsClosed
        c.FitPoints = New List(Of PointF)(FitPoints)

        c.Layer = Layer
        c.Color = Color
        c.LineType = LineType
        c.LineWeight = LineWeight

        c.LineWeightIsByLayer = LineWeightIsByLayer
        c.LineTypeScale = LineTypeScale
        c.IsSelected = IsSelected
        c.IsVisible = IsVisible

        Return c
    End Function

    ''' <summary>
    ''' Calculates the knot vector for a clamped uniform spline
    ''' </summary>
    Private Sub CalculateKnots()
        Knots.Clear()
        ' With no control points the knot vector stays empty.
        If ControlPoints Is Nothing OrElse ControlPoints.Count = 0 Then Return

        Dim n As Integer = ControlPoints.Count - 1
        Dim p As Integer = Degree

        ' The local degree drops to n when there are too few points, but Degree itself is
        ' unchanged. Example: 3 points (n=2) with Degree 3 gives p=2, no interior knots and knots
        ' {0,0,0,1,1,1}; Tessellate still checks against Degree 3 and returns the raw points.
        If n < p Then p = Math.Max(1, n)

        ' Generate knots for a clamped uniform spline
        Dim interiorKnots As Integer = n - p

        ' Start with p+1 zeros
        For i As Integer = 0 To p
            Knots.Add(0.0F)
        Next

        ' Add uniformly-spaced interior knots
        For i As Integer = 1 To interiorKnots
            ' Example: 6 points (n=5), p=3 gives 2 interior knots 1/3 and 2/3, so the knots are
            ' {0,0,0,0,1/3,2/3,1,1,1,1}. That is 10 values, which is n+p+2, the length
            ' GetPointAtParameter requires.
            Dim knotValue As Single = CSng(i) / (interiorKnots + 1)
            Knots.Add(knotValue)
        Next

        ' End with p+1 ones
        For i As Integer = 0 To p
            Knots.Add(1.0F)
        Next
    End Sub

    ''' <summary>
    ''' Evaluates a point on the B-Spline curve using De Boor's algorithm
    ''' </summary>
    Public Function GetPointAtParameter(t As Single) As PointF
        If ControlPoints Is Nothing OrElse ControlPoints.Count = 0 Then
            Return PointF.Empty
        End If

        If ControlPoints.Count = 1 Then
            Return ControlPoints(0)
        End If

        Dim n As Integer = ControlPoints.Count - 1
        ' Limits the degree to n the same way CalculateKnots does, so both agree on the knot
        ' count.
        Dim p As Integer = Math.Min(Degree, n)

        ' A knot vector shorter than n+p+2 cannot be evaluated, so the first control point stands
        ' in.
        If Knots Is Nothing OrElse Knots.Count < n + p + 2 Then
            Return ControlPoints(0)
        End If

        ' The valid domain is [Knots(p), Knots(count-p-1)]. Values at or beyond the ends return
        ' the end control points exactly, which also covers t=maxKnot, where no half-open span
        ' below would match.
        Dim minKnot As Single = Knots(p)
        Dim maxKnot As Single = Knots(Knots.Count - p - 1)

        If t <= minKnot Then
            Return ControlPoints(0)
        ElseIf t >= maxKnot Then
            Return ControlPoints(n)
        End If

        ' Finds the span k with Knots(k) <= t < Knots(k+1), defaulting to p. With the knots above
        ' and t=0.5, the check at i=3 fails and the check at i=4 passes (1/3 <= 0.5 < 2/3), so
        ' k=4.
        Dim k As Integer = p
        For i As Integer = p To n
            If t >= Knots(i) AndAlso t < Knots(i + 1) Then
                k = i
                Exit For
            End If
        Next

        ' Loads the p+1 control points that affect span k, P(k-p) to P(k); for k=4, p=3 these are
        ' P1 to P4. The index clamp keeps lookups inside the list.
        Dim d(p) As PointF
        For j As Integer = 0 To p
            Dim controlIndex As Integer = Math.Max(0, Math.Min(n, k - p + j))
            d(j) = ControlPoints(controlIndex)
        Next

        ' Triangular De Boor scheme: each level r blends neighbouring points with
        ' alpha=(t-left)/(right-left). j runs downward so that d(j-1) still holds the previous
        ' level's value when it is read. A zero-length span gives alpha 0, which keeps d(j-1).
        For r As Integer = 1 To p
            For j As Integer = p To r Step -1
                Dim left As Single = Knots(k - p + j)
                Dim right As Single = Knots(k + 1 + j - r)
                Dim denominator As Single = right - left
                Dim alpha As Single = If(denominator > 0.000001F, (t - left) / denominator, 0.0F)

                d(j) = New PointF(
                    (1 - alpha) * d(j - 1).X + alpha * d(j).X,
                    (1 - alpha) * d(j - 1).Y + alpha * d(j).Y
                )
            Next
        Next

        ' After p levels only d(p) remains, and it is the curve point at t.
        Return d(p)
    End Function

    ''' <summary>
    ''' Tessellates the spline into a series of points for rendering
    ''' </summary>
    Public Function Tessellate(Optional segmentsPerCurve As Integer = 20) As List(Of PointF)
        ' A clean cache is returned whatever segmentsPerCurve is, so the first caller after
        ' invalidation decides the sampling density for everyone.
        If Not _isCacheDirty AndAlso _cachedTessellatedPoints IsNot Nothing Then
            Return _cachedTessellatedPoints
        End If

        Dim points As New List(Of PointF)()

        ' Uses Degree directly, not the reduced local degree. With too few points, or a knot
        ' vector shorter than count+Degree+1, the control polygon itself is cached as the
        ' polyline.
        If ControlPoints Is Nothing OrElse ControlPoints.Count < Degree + 1 OrElse Knots.Count < ControlPoints.Count + Degree + 1 Then
            If ControlPoints IsNot Nothing Then
                points.AddRange(ControlPoints)
            End If
            _cachedTessellatedPoints = points
            _isCacheDirty = False
            Return points
        End If

        Dim tMin As Single = Knots(Degree)
        Dim tMax As Single = Knots(Knots.Count - Degree - 1)
        ' Example: 6 control points at 20 per curve gives 100 segments and 101 samples. The
        ' capacity leaves room for those samples plus a possible closing point.
        Dim totalSegments As Integer = Math.Max(1, (ControlPoints.Count - 1) * segmentsPerCurve)

        points.Capacity = totalSegments + 2

        For i As Integer = 0 To totalSegments
            ' Samples run from tMin to tMax inclusive; the last one reaches the t>=maxKnot branch
            ' and returns the final control point.
            Dim u As Single = tMin + (tMax - tMin) * (CSng(i) / totalSegments)
            points.Add(GetPointAtParameter(u))
        Next

        ' Repeats the first sample so the drawn polyline ends where it began.
        If IsClosed AndAlso points.Count > 2 Then
            points.Add(points(0))
        End If

        _cachedTessellatedPoints = points
        _isCacheDirty = False

        Return _cachedTessellatedPoints
    End Function

#End Region

#Region "Drawing & Hit Testing"

    Public Overrides Sub Draw(g As Graphics, layerManager As LayerManager)
        If ControlPoints Is Nothing OrElse ControlPoints.Count < 2 Then Return
        If layerManager IsNot Nothing AndAlso Not layerManager.CanDrawEntity(Me) Then Return
        If CurrentForm Is Nothing Then Return

        ' Asks for 20 per curve, but if a bounds or hit-test call filled the cache first, that
        ' call's density of 12 is used instead.
        Dim polyPoints = Tessellate(20)
        Dim pointCount As Integer = polyPoints.Count
        If pointCount < 2 Then Return

        Dim screenPoints(pointCount - 1) As PointF
        For i As Integer = 0 To pointCount - 1
            screenPoints(i) = WorldToScreen(polyPoints(i))
        Next

        Dim drawColor = GetEffectiveColor(layerManager)
        Dim scaledWidth = GetDrawPenWidth(layerManager)

        Dim entityLayer As Layer = Nothing
        If layerManager IsNot Nothing AndAlso Not String.IsNullOrEmpty(Me.Layer) Then
            entityLayer = layerManager.GetLayerByName(Me.Layer)
        End If
        ' When there is no layer manager or no matching layer, "Solid" is used. Both the entity's
        ' and the layer's linetype are passed on to choose the dash pattern.
        Dim layerLinetype = If(entityLayer IsNot Nothing, entityLayer.LineType, "Solid")

        Dim dashPattern = GetScaledDashPattern(Me.LineType, layerLinetype, scaledWidth)
        Dim pen = GdiResourceCache.GetPen(drawColor, scaledWidth, dashPattern)

        g.DrawLines(pen, screenPoints)

        ' The overlays are drawn after the curve so they appear on top of it.
        If Me.IsSelected Then
            DrawControlPoints(g)
            DrawSelectionHighlight(g)
        End If

    End Sub

    ''' <summary>
    ''' Draws control points as small squares connected by dotted lines
    ''' </summary>
    Private Sub DrawControlPoints(g As Graphics)
        If ControlPoints Is Nothing OrElse ControlPoints.Count = 0 Then Return

        Dim n = ControlPoints.Count
        Dim screenCP(n - 1) As PointF
        For i = 0 To n - 1
            screenCP(i) = WorldToScreen(ControlPoints(i))
        Next

        Dim pCP = GdiResourceCache.GetPen(System.Drawing.Color.RoyalBlue, 1.0F, Nothing)
        Dim bCP = GdiResourceCache.GetBrush(System.Drawing.Color.FromArgb(120, System.Drawing.Color.RoyalBlue))

        For i = 0 To n - 1
            Dim p = screenCP(i)
            ' Each square is 7 pixels wide, centred on its point, and sized in screen space, so
            ' its size does not change with zoom.
            g.FillRectangle(bCP, p.X - 3.5F, p.Y - 3.5F, 7.0F, 7.0F)
            g.DrawRectangle(pCP, p.X - 3.5F, p.Y - 3.5F, 7.0F, 7.0F)
        Next

        ' The dotted control polygon needs at least two points, which DrawLines requires.
        If n >= 2 Then
            Dim pDot = GdiResourceCache.GetPen(System.Drawing.Color.RoyalBlue, 1.0F, _dotDashPattern)
            g.DrawLines(pDot, screenCP)
        End If
    End Sub

    ''' <summary>
    ''' Draws a selection highlight rectangle around the spline's bounds
    ''' </summary>
    Private Sub DrawSelectionHighlight(g As Graphics)
        Dim bounds = GetCachedBoundingBox()

        If bounds.IsEmpty Then Return

        Dim topLeft = Me.WorldToScreen(New PointF(bounds.Left, bounds.Top))
        Dim bottomRight = Me.WorldToScreen(New PointF(bounds.Right, bounds.Bottom))

        ' Taking the minimum corner and absolute sizes keeps the rectangle's width and height
        ' non-negative however the transform orients the axes.
        Dim screenX As Single = Math.Min(topLeft.X, bottomRight.X)
        Dim screenY As Single = Math.Min(topLeft.Y, bottomRight.Y)
        Dim screenWidth As Single = Math.Abs(bottomRight.X - topLeft.X)
        Dim screenHeight As Single = Math.Abs(bottomRight.Y - topLeft.Y)

        Dim selectionPen = GdiResourceCache.GetPen(System.Drawing.Color.OrangeRed, 1.5F,
            _highlightDashPattern)

        g.DrawRectangle(selectionPen, screenX, screenY, screenWidth, screenHeight)
    End Sub


    Protected Overrides Function ComputeBoundingBox() As RectangleF
        If ControlPoints Is Nothing OrElse ControlPoints.Count = 0 Then
            Return RectangleF.Empty
        End If

        Dim minX As Single = Single.MaxValue
        Dim minY As Single = Single.MaxValue
        Dim maxX As Single = Single.MinValue
        Dim maxY As Single = Single.MinValue

        ' The curve lies inside the convex hull of its control points, so these extents already
        ' enclose it; the sampled points are added as well.
        For Each pt In ControlPoints
            If pt.X < minX Then minX = pt.X
            If pt.X > maxX Then maxX = pt.X
            If pt.Y < minY Then minY = pt.Y
            If pt.Y > maxY Then maxY = pt.Y
        Next

        ' On a dirty cache this call builds the shared polyline at 12 segments per curve.
        Dim sampledPoints As List(Of PointF) = Tessellate(12)

        For Each pt In sampledPoints
            If pt.X < minX Then minX = pt.X
            If pt.X > maxX Then maxX = pt.X
            If pt.Y < minY Then minY = pt.Y
            If pt.Y > maxY Then maxY = pt.Y
        Next


        ' A single control point yields a rectangle of zero width and height at that point.
        Return New RectangleF(minX, minY, maxX - minX, maxY - minY)
    End Function

    Public Overrides Function IsPointOnEntity(point As PointF, tolerance As Single) As Boolean
        If ControlPoints Is Nothing OrElse ControlPoints.Count < 2 Then Return False

        ' Tessellate the curve and check proximity to line segments
        Dim tessellatedPoints As List(Of PointF) = Tessellate(12)

        ' Tests each consecutive pair of samples as a segment; a closed spline includes the
        ' segment back to its first point.
        For i As Integer = 0 To tessellatedPoints.Count - 2
            If IsPointNearLine(point, tessellatedPoints(i), tessellatedPoints(i + 1), tolerance) Then
                Return True
            End If
        Next

        Return False
    End Function

    ''' <summary>
    ''' Returns the closest point on the spline curve to the given point.
    ''' </summary>
    ''' <param name="point">The point to find the closest point on the spline to</param>
    ''' <returns>The closest point on the spline curve</returns>
    Public Overrides Function GetNearestPoint(point As PointF) As PointF
        If ControlPoints Is Nothing OrElse ControlPoints.Count = 0 Then Return point
        If ControlPoints.Count = 1 Then Return ControlPoints(0)

        ' Tessellate the curve into line segments
        Dim tessellatedPoints As List(Of PointF) = Tessellate(20)

        If tessellatedPoints.Count = 0 Then Return point
        If tessellatedPoints.Count = 1 Then Return tessellatedPoints(0)

        ' Find the nearest point on any line segment
        Dim nearestPoint As PointF = tessellatedPoints(0)
        ' Compares squared distances, which ranks candidates the same as true distances without
        ' needing a square root.
        Dim minDistSq As Single = Single.MaxValue

        For i As Integer = 0 To tessellatedPoints.Count - 2
            Dim p1 = tessellatedPoints(i)
            Dim p2 = tessellatedPoints(i + 1)

            Dim nearestOnSegment = GetNearestPointOnSegment(point, p1, p2)

            Dim dx = point.X - nearestOnSegment.X
            Dim dy = point.Y - nearestOnSegment.Y
            Dim distSq = dx * dx + dy * dy

            If distSq < minDistSq Then
                minDistSq = distSq
                nearestPoint = nearestOnSegment
            End If
        Next

        Return nearestPoint
    End Function

    ''' <summary>
    ''' Returns the closest point on a line segment to the given point.
    ''' </summary>
    ''' <param name="point">The reference point</param>
    ''' <param name="p1">Start of the line segment</param>
    ''' <param name="p2">End of the line segment</param>
    ''' <returns>The closest point on the segment</returns>
    Private Shared Function GetNearestPointOnSegment(point As PointF, p1 As PointF, p2 As PointF) As PointF
        Dim dx = p2.X - p1.X
        Dim dy = p2.Y - p1.Y

        Dim segmentLengthSquared = dx * dx + dy * dy

        ' Handle degenerate segment (zero length)
        If segmentLengthSquared < 0.0001F Then Return p1

        ' Calculate parameter t for the closest point on the infinite line
        Dim t = ((point.X - p1.X) * dx + (point.Y - p1.Y) * dy) / segmentLengthSquared

        ' Clamp t to [0, 1] to stay within the segment
        If t < 0 Then t = 0
        ' Clamping keeps the result between p1 and p2.
        If t > 1 Then t = 1

        ' Calculate the closest point
        Return New PointF(p1.X + t * dx, p1.Y + t * dy)
    End Function

    Public Overrides Function GetSnapPoints() As List(Of PointF)
        Dim points As New List(Of PointF)()
        If ControlPoints IsNot Nothing Then points.AddRange(ControlPoints)
        If FitPoints IsNot Nothing Then points.AddRange(FitPoints)

        If ControlPoints IsNot Nothing AndAlso ControlPoints.Count >= Degree + 1 Then
            Dim tessellated = Tessellate(12)
            ' Takes about every quarter of the samples. Example: 101 samples give step 25 and
            ' indices 0, 25, 50, 75 and 100.
            Dim step_ As Integer = Math.Max(1, tessellated.Count \ 4)
            For i = 0 To tessellated.Count - 1 Step step_
                points.Add(tessellated(i))
            Next
        End If

        ' Removes exact duplicates, such as a closing sample that equals the first point or a
        ' control point that also appears as a fit point.
        Return points.Distinct().ToList()
    End Function

#End Region

#Region "Closing & Opening Methods & Validation"

    Public Sub CloseSpline()
        ' Needs at least 3 points and an open spline. Unless the last point already equals the
        ' first, a copy of the first point is appended so the control polygon returns to its
        ' start, and InvalidateCache then rebuilds the knots for the new count.
        If ControlPoints IsNot Nothing AndAlso ControlPoints.Count >= 3 AndAlso Not IsClosed Then
            IsClosed = True
            If ControlPoints(0) <> ControlPoints(ControlPoints.Count - 1) Then
                ControlPoints.Add(ControlPoints(0))
            End If
            InvalidateCache()
        End If
    End Sub

    Public Sub OpenSpline()
        If IsClosed AndAlso ControlPoints IsNot Nothing AndAlso ControlPoints.Count > 0 Then
            IsClosed = False
            ' Removes the last point whenever it equals the first, whether CloseSpline appended it
            ' or it was there before.
            If ControlPoints.Count > 1 AndAlso ControlPoints(0) = ControlPoints(ControlPoints.Count - 1) Then
                ControlPoints.RemoveAt(ControlPoints.Count - 1)
            End If
            InvalidateCache()
        End If
    End Sub

#End Region

End Class
