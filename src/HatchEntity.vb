' Models a hatched region bounded by one or more closed point loops, and lets it be drawn,
' hit-tested, bounded, cloned, transformed and exploded into line entities. Loops combine by
' even-odd parity, so a loop inside another is a hole. This parity is kept in the GDI+ path fill
' mode and in IsPointOnEntity, and explode clipping relies on IsPointOnEntity. BoundaryPoints and
' BoundaryLoops share state: when loops exist, BoundaryPoints is normally the same list object as
' loop 0, so in-place edits reach both. Every consumer reads loops through GetActiveLoops, which
' falls back to BoundaryPoints when BoundaryLoops is empty.
Imports System.Drawing.Drawing2D

Public Class HatchEntity
    Inherits Entity

    Public Property BoundaryPoints As List(Of PointF)

    Public Property BoundaryLoops As List(Of List(Of PointF))

    Public Property HatchPattern As String

    Public Property PatternScale As Single

    Public Property PatternAngle As Single

    ''' <summary>
    ''' With three or more points, the list becomes loop 0 by reference. With fewer, BoundaryLoops
    ''' stays empty and GetActiveLoops also yields no loop, so nothing is drawn, hit or exploded.
    ''' </summary>
    Public Sub New(ByVal boundaryPoints As List(Of PointF))
        Me.BoundaryPoints = If(boundaryPoints, New List(Of PointF)())
        Me.BoundaryLoops = New List(Of List(Of PointF))()
        If Me.BoundaryPoints.Count >= 3 Then
            Me.BoundaryLoops.Add(Me.BoundaryPoints)
        End If

        Me.HatchPattern = "LINE45"
        Me.PatternScale = 1.0F
        Me.PatternAngle = 45.0F
    End Sub

    ''' <summary>
    ''' BoundaryPoints is set to loops(0) itself, not a copy, so it stays tied to the first loop. An
    ''' empty or Nothing argument leaves both empty.
    ''' </summary>
    Public Sub New(ByVal loops As List(Of List(Of PointF)))
        Me.BoundaryLoops = If(loops, New List(Of List(Of PointF))())
        Me.BoundaryPoints = If(Me.BoundaryLoops.Count > 0, Me.BoundaryLoops(0), New List(Of PointF)())
        Me.HatchPattern = "LINE45"
        Me.PatternScale = 1.0F
        Me.PatternAngle = 45.0F
    End Sub

    ''' <summary>
    ''' Returns the live BoundaryLoops list when it has entries, so callers must not modify it.
    ''' Loops in it may have fewer than three points; Draw, hit-testing and clipping skip those, but
    ''' ComputeBoundingBox and GetSnapPoints still use their points.
    ''' </summary>
    Friend Function GetActiveLoops() As List(Of List(Of PointF))
        If Me.BoundaryLoops IsNot Nothing AndAlso Me.BoundaryLoops.Count > 0 Then Return Me.BoundaryLoops
        Dim singleLoop As New List(Of List(Of PointF))(1)
        If Me.BoundaryPoints IsNot Nothing AndAlso Me.BoundaryPoints.Count >= 3 Then singleLoop.Add(Me.BoundaryPoints)
        Return singleLoop
    End Function

    ''' <summary>
    ''' Puts every point of every loop, and of BoundaryPoints when it is not one of them, through
    ''' map in place, so loop 0 and BoundaryPoints stay one list.
    ''' </summary>
    Public Sub TransformBoundary(ByVal map As Func(Of PointF, PointF))
        ' The loop list is copied so that adding BoundaryPoints here never changes BoundaryLoops.
        ' Contains compares list references, so a BoundaryPoints shared with loop 0 is mapped only
        ' once.
        Dim lists As New List(Of List(Of PointF))(Me.BoundaryLoops)
        If Not lists.Contains(Me.BoundaryPoints) Then lists.Add(Me.BoundaryPoints)
        For Each pts In lists
            If pts Is Nothing Then Continue For
            For i As Integer = 0 To pts.Count - 1
                pts(i) = map(pts(i))
            Next
        Next
        ' Runs once, after every list has been mapped.
        InvalidateBoundsCache()
    End Sub

#Region "Draw"

    Public Overrides Sub Draw(ByVal g As Graphics, ByVal layerManager As LayerManager)
        ' GetActiveLoops is checked before ShouldDraw, so an entity with no usable loop returns
        ' without consulting the layer manager.
        Dim loops = GetActiveLoops()
        If loops.Count = 0 Then Return
        If Not ShouldDraw(layerManager) Then Return

        Dim col As Color = GetEffectiveColor(layerManager)
        Dim w As Single = GetDrawPenWidth(layerManager)

        ' Loops are converted to screen space once here and reused for the fill path, clipping and
        ' outlines. The screen-space extents feed the off-screen test and the hatch-line area.
        Dim loopPolys As New List(Of PointF())(loops.Count)
        Dim minX As Single = Single.MaxValue
        Dim minY As Single = Single.MaxValue, maxX As Single = Single.MinValue, maxY As Single = Single.MinValue
        Dim totalVertices As Integer = 0

        For li As Integer = 0 To loops.Count - 1
            Dim pts = loops(li)
            If pts Is Nothing OrElse pts.Count < 3 Then Continue For
            Dim vc = pts.Count
            Dim sp(vc - 1) As PointF
            For i As Integer = 0 To vc - 1
                sp(i) = WorldToScreen(pts(i))
                If sp(i).X < minX Then minX = sp(i).X
                If sp(i).X > maxX Then maxX = sp(i).X
                If sp(i).Y < minY Then minY = sp(i).Y
                If sp(i).Y > maxY Then maxY = sp(i).Y
            Next
            loopPolys.Add(sp)
            totalVertices += vc
        Next

        If totalVertices < 3 OrElse loopPolys.Count = 0 Then Return

        ' Skips all drawing when the screen bounding box lies entirely outside the visible clip
        ' rectangle.
        Dim clipBounds = g.VisibleClipBounds
        If maxX < clipBounds.Left OrElse minX > clipBounds.Right _
            OrElse maxY < clipBounds.Top OrElse minY > clipBounds.Bottom Then Return

        Dim shapePixelW As Single = maxX - minX
        Dim shapePixelH As Single = maxY - minY
        Dim pen As Pen = GdiResourceCache.GetPen(col, w, Nothing)

        ' Very small shape: draw boundary only.
        If shapePixelW < 4.0F AndAlso shapePixelH < 4.0F Then
            For idx As Integer = 0 To loopPolys.Count - 1
                g.DrawPolygon(pen, loopPolys(idx))
            Next
            Return
        End If

        ' Alternate fill mode gives the same even-odd hole rule that IsPointOnEntity applies, so
        ' drawn fills and hit-tests agree.
        Using combinedPath As New GraphicsPath(FillMode.Alternate)
            For idx As Integer = 0 To loopPolys.Count - 1
                combinedPath.AddPolygon(loopPolys(idx))
            Next

            Dim hUpper As String = If(Me.HatchPattern, "LINE45").ToUpperInvariant()

            If hUpper = "SOLID" Then
                ' Alpha 128 makes the solid fill half transparent, so entities underneath stay
                ' visible.
                Dim fb As SolidBrush = GdiResourceCache.GetBrush(System.Drawing.Color.FromArgb(128, col))
                g.FillPath(fb, combinedPath)
            Else
                ' The hatch lines below are drawn across the whole bounding box and rely on this
                ' clip to be cut to the path. The Finally block restores the previous clip so
                ' later drawing is not clipped, even if drawing throws.
                Dim savedClip As Region = g.Clip
                Try
                    g.SetClip(combinedPath)
                    Select Case hUpper
                        Case "LINE45", "LINES_DIAGONAL", "ANSI31"
                            DrawAngledHatchLines(g, minX, minY, maxX, maxY, col,
                                                 Me.PatternAngle, Me.PatternScale)
                        Case "LINES_CROSS", "ANSI33", "ANSI37", "NET"
                            DrawAngledHatchLines(g, minX, minY, maxX, maxY, col,
                                                 Me.PatternAngle, Me.PatternScale)
                            DrawAngledHatchLines(g, minX, minY, maxX, maxY, col,
                                                 Me.PatternAngle + 90.0F, Me.PatternScale)
                        Case Else
                            ' This branch covers LINES_HORIZONTAL, LINES_VERTICAL, DOTS and any
                            ' unknown name. CreateHatchBrush returns a new brush on every call, so
                            ' it is disposed here, unlike the brush and pens taken from
                            ' GdiResourceCache.
                            Using fb As Brush = CreateHatchBrush(col)
                                g.FillPath(fb, combinedPath)
                            End Using
                    End Select
                Finally
                    g.Clip = savedClip
                    If savedClip IsNot Nothing Then savedClip.Dispose()
                End Try
            End If
        End Using

        ' Draw boundaries after fill so they remain visible.
        For idx As Integer = 0 To loopPolys.Count - 1
            g.DrawPolygon(pen, loopPolys(idx))
        Next
    End Sub

    ''' <summary>
    ''' Draws parallel lines long enough to cross the whole box at any angle; the caller's clip
    ''' trims them.
    ''' </summary>
    Private Sub DrawAngledHatchLines(ByVal g As Graphics, _
                                     ByVal minX As Single, ByVal minY As Single, _
                                     ByVal maxX As Single, ByVal maxY As Single, _
                                     ByVal col As Color, _
                                     ByVal angleDeg As Single, _
                                     ByVal scale As Single)
        Dim w As Single = maxX - minX
        Dim h As Single = maxY - minY
        If w < 1 AndAlso h < 1 Then Return

        ' The box diagonal is the farthest extent from the center in any direction. Lines
        ' therefore run maxDim each way from their foot point, and offsets from -maxDim to maxDim
        ' cover the box at any angle.
        Dim maxDim As Single = CSng(Math.Sqrt(w * w + h * h))
        Dim cx As Single = (minX + maxX) * 0.5F
        Dim cy As Single = (minY + maxY) * 0.5F

        ' Diagonal-pattern spacing floor (5 px x PatternScale).
        Dim spacing As Single = Math.Max(3.0F, 5.0F * Math.Max(0.1F, scale))
        ' Cap the line count at about 300 per axis on extreme zoom-in.
        Dim minSpacingByPx As Single = Math.Max(spacing, 2.0F * maxDim / 300.0F)

        Dim rad As Double = angleDeg * Math.PI / 180.0
        Dim cosR As Single = CSng(Math.Cos(rad))
        Dim sinR As Single = CSng(Math.Sin(rad))
        ' Unit vector perpendicular to the line direction. Each line's foot point is shifted along
        ' it by perp from the box center.
        Dim pcosR As Single = CSng(Math.Cos(rad + Math.PI / 2.0))
        Dim psinR As Single = CSng(Math.Sin(rad + Math.PI / 2.0))

        Dim pen As Pen = GdiResourceCache.GetPen(System.Drawing.Color.FromArgb(180, col), 1.0F, Nothing)

        For perp As Single = -maxDim To maxDim Step minSpacingByPx
            Dim lx1 As Single = cx + perp * pcosR - maxDim * cosR
            Dim ly1 As Single = cy + perp * psinR - maxDim * sinR
            Dim lx2 As Single = cx + perp * pcosR + maxDim * cosR
            Dim ly2 As Single = cy + perp * psinR + maxDim * sinR
            g.DrawLine(pen, lx1, ly1, lx2, ly2)
        Next
    End Sub

    ''' <summary>
    ''' Used only by Draw for patterns with no custom line drawing. Unknown names fall back to a
    ''' half-transparent solid brush, matching the SOLID look.
    ''' </summary>
    Private Function CreateHatchBrush(ByVal color As Color) As Brush
        Dim hatch As String = (If(Me.HatchPattern, "")).ToUpperInvariant
        Select Case hatch
            Case "LINES_HORIZONTAL"
                Return New HatchBrush(HatchStyle.Horizontal, color, Color.Transparent)
            Case "LINES_VERTICAL"
                Return New HatchBrush(HatchStyle.Vertical, color, Color.Transparent)
            Case "DOTS"
                Return New HatchBrush(HatchStyle.DottedGrid, color, Color.Transparent)
            Case Else
                Return New SolidBrush(Color.FromArgb(128, color))
        End Select
    End Function

#End Region

    ''' <summary>
    ''' Works in world coordinates, unlike the screen-space extents in Draw. Any non-empty loop
    ''' counts, including ones too short to fill. A single point yields a zero-size rectangle at
    ''' that point.
    ''' </summary>
    Protected Overrides Function ComputeBoundingBox() As RectangleF
        Dim loops = GetActiveLoops()
        If loops.Count = 0 Then Return RectangleF.Empty

        Dim minX As Single = Single.MaxValue, minY As Single = Single.MaxValue
        Dim maxX As Single = Single.MinValue, maxY As Single = Single.MinValue
        Dim anyPoint As Boolean = False

        For Each pts In loops
            If pts Is Nothing OrElse pts.Count = 0 Then Continue For
            For Each p As PointF In pts
                If p.X < minX Then minX = p.X
                If p.Y < minY Then minY = p.Y
                If p.X > maxX Then maxX = p.X
                If p.Y > maxY Then maxY = p.Y
                anyPoint = True
            Next
        Next

        If Not anyPoint Then Return RectangleF.Empty
        Return New RectangleF(minX, minY, maxX - minX, maxY - minY)
    End Function

    ''' <summary>
    ''' Returns every boundary vertex from all loops, including any duplicate closing points.
    ''' </summary>
    Public Overrides Function GetSnapPoints() As List(Of PointF)
        Dim result As New List(Of PointF)()
        For Each pts In GetActiveLoops()
            If pts IsNot Nothing Then result.AddRange(pts)
        Next
        Return result
    End Function

    Public Overrides Function Clone() As Entity
        Dim loopCopy As New List(Of List(Of PointF))()
        ' Each loop is copied into a new list, so the clone never shares point lists with this
        ' entity. Passing the copies through the loop constructor makes the clone's BoundaryPoints
        ' its own loop 0.
        For Each pts In GetActiveLoops()
            Dim c As New List(Of PointF)(pts)
            loopCopy.Add(c)
        Next
        Return New HatchEntity(loopCopy) With {.Layer = Me.Layer, .Color = Me.Color,
                                               .LineType = Me.LineType, .LineWeight = Me.LineWeight, .LineWeightIsByLayer = Me.LineWeightIsByLayer, .LineTypeScale = Me.LineTypeScale,
                                               .IsVisible = Me.IsVisible, .IsSelected = Me.IsSelected,
                                               .HatchPattern = Me.HatchPattern,
                                               .PatternScale = Me.PatternScale,
                                               .PatternAngle = Me.PatternAngle}
    End Function

    ''' <summary>
    ''' Standard ray-crossing test per loop, toggling on each edge that a rightward ray from the
    ''' point crosses. The final count of loops containing the point must be odd. Example: a point
    ''' inside an outer loop and an inner hole loop gives 2, so it is treated as outside. The
    ''' tolerance argument is not used in the computation.
    ''' </summary>
    Public Overrides Function IsPointOnEntity(ByVal point As PointF, ByVal tolerance As Single) As Boolean
        Dim loops = GetActiveLoops()
        If loops.Count = 0 Then Return False

        Dim insideCount As Integer = 0
        For Each pts In loops
            If pts Is Nothing OrElse pts.Count < 3 Then Continue For
            Dim inside As Boolean = False
            Dim j As Integer = pts.Count - 1
            For i As Integer = 0 To pts.Count - 1
                ' The first test demands that the edge straddle point.Y, so its two Y values
                ' differ and the division cannot be by zero.
                If (pts(i).Y > point.Y) <> (pts(j).Y > point.Y) AndAlso
                   point.X < (pts(j).X - pts(i).X) * (point.Y - pts(i).Y) / (pts(j).Y - pts(i).Y) + pts(i).X Then
                    inside = Not inside
                End If
                j = i
            Next
            If inside Then insideCount += 1
        Next
        Return insideCount Mod 2 = 1
    End Function

#Region "Explode"

    ''' <summary>
    ''' Produces world-space LineEntity children matching the displayed hatch. SOLID yields only the
    ''' boundary edges, whatever includeBoundary says.
    ''' </summary>
    Public Function Explode(Optional ByVal includeBoundary As Boolean = False) As List(Of Entity)
        Dim result As New List(Of Entity)
        Dim loops = GetActiveLoops()
        If loops.Count = 0 Then Return result

        Dim hUpper As String = If(Me.HatchPattern, "LINE45").ToUpperInvariant()
        If hUpper = "SOLID" Then
            AddBoundaryLinesToResult(loops, result)
            Return result
        End If

        Dim angleSpecs As New List(Of (Angle As Single, Spacing As Single))()
        ' Spacing is 5 units times the pattern scale, divided by the zoom level, so exploded lines
        ' sit about as far apart as the drawn ones. Example: scale 1 and zoom 2 give 2.5 world
        ' units. The zoom is clamped away from zero before dividing.
        Dim zl As Single = Math.Max(0.0001F, Math.Abs(GetZoomLevel()))
        Dim spacing As Single = Math.Max(0.05F, 5.0F * Math.Max(0.1F, Me.PatternScale) / zl)

        Select Case hUpper
            Case "LINE45", "LINES_DIAGONAL", "ANSI31"
                angleSpecs.Add((Me.PatternAngle, spacing))
            Case "LINES_CROSS", "ANSI33", "ANSI37", "NET"
                angleSpecs.Add((Me.PatternAngle, spacing))
                angleSpecs.Add((Me.PatternAngle + 90.0F, spacing))
            Case "LINES_HORIZONTAL"
                angleSpecs.Add((0.0F, spacing))
            Case "LINES_VERTICAL"
                angleSpecs.Add((90.0F, spacing))
            ' Patterns without a line equivalent here, such as DOTS or unknown names, become
            ' single-direction lines at PatternAngle.
            Case Else
                angleSpecs.Add((Me.PatternAngle, spacing))
        End Select

        Dim bounds = ComputeBoundingBox()
        ' RectangleF.IsEmpty is true when width or height is zero or less, so a flat or
        ' single-point boundary yields no lines.
        If bounds.IsEmpty OrElse (bounds.Width < 0.0001F AndAlso bounds.Height < 0.0001F) Then
            Return result
        End If

        Dim maxDim As Single = CSng(Math.Sqrt(bounds.Width * bounds.Width + bounds.Height * bounds.Height))
        Dim center As New PointF(bounds.X + bounds.Width / 2.0F, bounds.Y + bounds.Height / 2.0F)

        For Each spec In angleSpecs
            ' Caps each direction at about 400 lines. Example: a diagonal of 1000 units forces
            ' spacing of at least 5.
            Dim s As Single = Math.Max(spec.Spacing, 2.0F * maxDim / 400.0F)
            Dim rad As Double = spec.Angle * Math.PI / 180.0
            Dim cosR As Single = CSng(Math.Cos(rad))
            Dim sinR As Single = CSng(Math.Sin(rad))
            Dim pcosR As Single = CSng(Math.Cos(rad + Math.PI / 2.0))
            Dim psinR As Single = CSng(Math.Sin(rad + Math.PI / 2.0))

            For perp As Single = -maxDim To maxDim Step s
                Dim lp1 As New PointF(center.X + perp * pcosR - maxDim * cosR,
                                      center.Y + perp * psinR - maxDim * sinR)
                Dim lp2 As New PointF(center.X + perp * pcosR + maxDim * cosR,
                                      center.Y + perp * psinR + maxDim * sinR)

                ' Each full-length line is split into the pieces lying inside the even-odd region.
                ' Near-zero pieces are dropped.
                For Each seg In ClipLineWithEvenOddLoops(lp1, lp2, loops)
                    If CalculateDistance(seg.P1, seg.P2) > 0.0001F Then
                        result.Add(CreateChildLine(seg.P1, seg.P2))
                    End If
                Next
            Next
        Next

        If includeBoundary Then AddBoundaryLinesToResult(loops, result)
        Return result
    End Function

    Private Function CreateChildLine(ByVal p1 As PointF, ByVal p2 As PointF) As LineEntity
        Return New LineEntity(p1, p2) With {.Layer = Me.Layer, .Color = Me.Color,
                                            .LineType = Me.LineType, .LineWeight = Me.LineWeight, .LineWeightIsByLayer = Me.LineWeightIsByLayer, .LineTypeScale = Me.LineTypeScale}
    End Function

    ''' <summary>
    ''' Emits one line per edge, with a modulo so the last vertex links back to the first.
    ''' Zero-length edges, such as a repeated closing point, are skipped.
    ''' </summary>
    Private Sub AddBoundaryLinesToResult(ByVal loops As List(Of List(Of PointF)), _
                                         ByVal result As List(Of Entity))
        For Each pts In loops
            If pts Is Nothing OrElse pts.Count < 3 Then Continue For
            For i As Integer = 0 To pts.Count - 1
                Dim p1 As PointF = pts(i)
                Dim p2 As PointF = pts((i + 1) Mod pts.Count)
                If CalculateDistance(p1, p2) > 0.0001F Then
                    result.Add(CreateChildLine(p1, p2))
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Clips segment p1-p2 to the hatch region. The intersections with every loop edge, plus the
    ''' endpoints 0 and 1, are collected as parameters along the segment and then sorted. Each gap
    ''' between neighbours is kept when its midpoint is inside. Example: crossings at 0.2 and 0.8 on
    ''' a square give the intervals 0–0.2, 0.2–0.8 and 0.8–1; only the midpoint 0.5 is inside, so
    ''' the single piece 0.2–0.8 is returned.
    ''' </summary>
    Private Function ClipLineWithEvenOddLoops(ByVal p1 As PointF, ByVal p2 As PointF, _
                                              ByVal loops As List(Of List(Of PointF))) _
                                              As List(Of (P1 As PointF, P2 As PointF))
        Dim out As New List(Of (P1 As PointF, P2 As PointF))()
        Dim dx As Single = p2.X - p1.X
        Dim dy As Single = p2.Y - p1.Y
        If Math.Abs(dx) < 0.000001F AndAlso Math.Abs(dy) < 0.000001F Then Return out

        Dim ts As New List(Of Single) From {0.0F, 1.0F}
        For Each pts In loops
            If pts Is Nothing OrElse pts.Count < 3 Then Continue For
            For i As Integer = 0 To pts.Count - 1
                Dim e1 As PointF = pts(i)
                Dim e2 As PointF = pts((i + 1) Mod pts.Count)
                Dim t As Single = 0.0F
                If TryIntersectLineSegment(p1, p2, e1, e2, t) Then ts.Add(t)
            Next
        Next
        ts.Sort()

        ' A line passing through a vertex hits both adjacent edges at almost the same t. Merging
        ' values within 0.00005 removes such duplicates, which would otherwise create empty
        ' intervals.
        Dim unique As New List(Of Single)
        For Each tv In ts
            If unique.Count = 0 OrElse Math.Abs(tv - unique(unique.Count - 1)) > 0.00005F Then
                unique.Add(tv)
            End If
        Next

        For i As Integer = 0 To unique.Count - 2
            Dim tA As Single = unique(i)
            Dim tB As Single = unique(i + 1)
            If tB - tA <= 0.00005F Then Continue For

            Dim tMid As Single = (tA + tB) * 0.5F
            Dim mid As New PointF(p1.X + dx * tMid, p1.Y + dy * tMid)
            ' Each interval lies between consecutive boundary crossings, so its midpoint decides
            ' inside or outside for the whole interval.
            If IsPointOnEntity(mid, 0.001F) Then
                Dim a As New PointF(p1.X + dx * tA, p1.Y + dy * tA)
                Dim b As New PointF(p1.X + dx * tB, p1.Y + dy * tB)
                out.Add((a, b))
            End If
        Next
        Return out
    End Function

    ''' <summary>
    ''' Solves a1 + ta*(a2 - a1) = b1 + tb*(b2 - b1) with 2D cross products and returns ta. A
    ''' near-zero denominator means the segments are parallel, so collinear overlaps yield no hit.
    ''' The bounds are inclusive, so touching an endpoint counts.
    ''' </summary>
    Private Function TryIntersectLineSegment(ByVal a1 As PointF, ByVal a2 As PointF, _
                                             ByVal b1 As PointF, ByVal b2 As PointF, _
                                             ByRef tOut As Single) As Boolean
        tOut = 0.0F
        Dim ax As Single = a2.X - a1.X
        Dim ay As Single = a2.Y - a1.Y
        Dim bx As Single = b2.X - b1.X
        Dim by As Single = b2.Y - b1.Y
        Dim denom As Single = ax * by - ay * bx
        If Math.Abs(denom) < 0.000001F Then Return False

        Dim dx As Single = b1.X - a1.X
        Dim dy As Single = b1.Y - a1.Y
        Dim ta As Single = (dx * by - dy * bx) / denom
        Dim tb As Single = (dx * ay - dy * ax) / denom
        If ta >= 0.0F AndAlso ta <= 1.0F AndAlso tb >= 0.0F AndAlso tb <= 1.0F Then
            tOut = ta
            Return True
        End If
        Return False
    End Function

#End Region

End Class
