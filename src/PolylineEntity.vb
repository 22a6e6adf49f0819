''' <summary>
''' Polyline Entity - Connected line segments
''' </summary>
Public Class PolylineEntity
    Inherits Entity

    Private Shared ReadOnly _highlightDashPattern As Single() = {4.0F, 3.0F}

    ''' <summary>
    ''' Public and settable, so it can be Nothing; every method checks for that first. Snaps, hit
    ''' testing and bounds use this full list, never the decimated draw array.
    ''' </summary>
    Public Property Points As List(Of PointF)

    Public Property IsClosed As Boolean = False

    Public Sub New()
        ' Ensure initialized list even when deserializing without ctor args
        Me.Points = New List(Of PointF)
    End Sub

    Public Sub New(worldPoints As List(Of PointF), Optional isClosed As Boolean = False)
        Me.New()
        ' Copies the caller's list so later edits to it do not move this polyline. A Nothing
        ' argument throws from the List constructor.
        Me.Points = New List(Of PointF)(worldPoints)
        Me.IsClosed = isClosed
    End Sub

    Protected Overrides Function ComputeBoundingBox() As RectangleF
        If Points Is Nothing OrElse Points.Count = 0 Then Return RectangleF.Empty

        ' Manual loop avoids LINQ delegate alloc on this hot path.
        Dim minX As Single = Single.MaxValue
        Dim minY As Single = Single.MaxValue
        Dim maxX As Single = Single.MinValue
        Dim maxY As Single = Single.MinValue
        For i As Integer = 0 To Points.Count - 1
            Dim p = Points(i)
            If p.X < minX Then minX = p.X
            If p.X > maxX Then maxX = p.X
            If p.Y < minY Then minY = p.Y
            If p.Y > maxY Then maxY = p.Y
        Next

        ' Add small padding for stroke width
        Dim padding As Single = 0.5F
        ' Pads each side by 0.5 world units, so a single point yields a 1 by 1 box instead of an
        ' empty one.
        minX -= padding : minY -= padding
        maxX += padding : maxY += padding

        Return New RectangleF(minX, minY, maxX - minX, maxY - minY)
    End Function

    Public Overrides Sub Draw(g As Graphics, layerManager As LayerManager)
        ' Fewer than two points cannot be stroked by DrawLines.
        If Points Is Nothing OrElse Points.Count < 2 Then Return
        ' Check layer visibility first - use LayerManager's comprehensive check
        If layerManager IsNot Nothing AndAlso Not layerManager.CanDrawEntity(Me) Then
            Return
        End If

        ' Also require the current form
        If CurrentForm Is Nothing Then Return

        Dim pointCount = Points.Count
        Dim screenPoints(pointCount - 1) As PointF
        Dim drawPoints() As PointF
        For i = 0 To pointCount - 1
            screenPoints(i) = WorldToScreen(Points(i))
        Next

        ' Decimate for rendering only: drop points closer than ~0.75 screen px to the
        ' previous kept point. Preserves the last point so fences/endpoints stay exact.
        ' Only runs when Points.Count > 4 (small polylines draw directly).
        If pointCount > 4 Then
            Dim filtered As New List(Of PointF)(pointCount)
            filtered.Add(screenPoints(0))
            Dim lastKept As PointF = screenPoints(0)
            ' The first and last points are handled outside this loop. The test is per axis, so a
            ' point is kept only when its X or Y differs from the last kept point by more than
            ' 0.75 px.
            For i = 1 To pointCount - 2
                Dim p = screenPoints(i)
                If Math.Abs(p.X - lastKept.X) > 0.75F OrElse Math.Abs(p.Y - lastKept.Y) > 0.75F Then
                    filtered.Add(p)
                    lastKept = p
                End If
            Next
            Dim lastP = screenPoints(pointCount - 1)
            ' The last point is skipped only if it lies within 0.1 px of the last kept point.
            ' filtered.Count < 2 forces it in so DrawLines still gets two points. Example: five
            ' points all within 0.05 px of the first still draw as a two-point line.
            If Math.Abs(lastP.X - lastKept.X) > 0.1F OrElse Math.Abs(lastP.Y - lastKept.Y) > 0.1F OrElse filtered.Count < 2 Then
                filtered.Add(lastP)
            End If
            drawPoints = filtered.ToArray()
        Else
            drawPoints = screenPoints
        End If

        If drawPoints.Length < 2 Then Return

        ' Resolve color, width and line type
        Dim effectiveColor As Color = GetEffectiveColor(layerManager)
        Dim drawWidth As Single = GetDrawPenWidth(layerManager)

        Dim entityLayer As Layer = Nothing
        If layerManager IsNot Nothing AndAlso Not String.IsNullOrEmpty(Me.Layer) Then
            entityLayer = layerManager.GetLayerByName(Me.Layer)
        End If
        Dim layerLineType As String = If(entityLayer IsNot Nothing, entityLayer.LineType, "Solid")
        Dim effectivePenStyle As Single() = GetScaledDashPattern(Me.LineType, layerLineType, drawWidth)

        Dim pen = GdiResourceCache.GetPen(effectiveColor, drawWidth, effectivePenStyle)
        ' A closed polyline is stroked open when it has only two points, or when decimation leaves
        ' only two.
        If IsClosed AndAlso drawPoints.Length >= 3 Then
            g.DrawPolygon(pen, drawPoints)
        Else
            g.DrawLines(pen, drawPoints)
        End If

        If IsSelected Then
            Dim highlightPen = GdiResourceCache.GetPen(System.Drawing.Color.Red, drawWidth + 1.5F, _highlightDashPattern)
            If IsClosed AndAlso drawPoints.Length >= 3 Then
                g.DrawPolygon(highlightPen, drawPoints)
            Else
                g.DrawLines(highlightPen, drawPoints)
            End If

            ' Draw vertex markers for the down-sampled array, not the original full list
            Dim skip = Math.Max(1, drawPoints.Length \ 500)
            Dim brush = GdiResourceCache.GetBrush(System.Drawing.Color.Yellow)
            Dim outlinePen = GdiResourceCache.GetPen(System.Drawing.Color.DarkOrange, 1.0F, Nothing)
            For i = 0 To drawPoints.Length - 1 Step skip
                Dim pt = drawPoints(i)
                g.FillEllipse(brush, pt.X - 3, pt.Y - 3, 6, 6)
                g.DrawEllipse(outlinePen, pt.X - 3, pt.Y - 3, 6, 6)
            Next
        End If
    End Sub

    Public Overrides Function GetSnapPoints() As List(Of PointF)
        ' Returns: vertices + segment midpoints (allocate exact capacity to avoid regrowths)
        If Points Is Nothing OrElse Points.Count = 0 Then Return New List(Of PointF)
        Dim n = Points.Count
        ' Open: n vertices plus n-1 midpoints. Closed with 3 or more points adds one more
        ' midpoint, reaching 2n.
        Dim cap = n * 2
        Dim snapPoints As New List(Of PointF)(cap)
        ' Add vertices
        snapPoints.AddRange(Points)

        ' Add segment midpoints
        For i = 0 To n - 2
            Dim p As PointF = New PointF((Points(i).X + Points(i + 1).X) / 2.0F, (Points(i).Y + Points(i + 1).Y) / 2.0F)
            snapPoints.Add(p)
        Next

        ' If closed, add final segment midpoint
        If IsClosed AndAlso Points.Count >= 3 Then
            Dim p As PointF = New PointF((Points(n - 1).X + Points(0).X) / 2.0F, (Points(n - 1).Y + Points(0).Y) / 2.0F)
            snapPoints.Add(p)
        End If

        Return snapPoints
    End Function

    Public Overrides Function GetNearestPoint(point As PointF) As PointF
        ' Find nearest point on polyline perimeter
        If Points Is Nothing OrElse Points.Count = 0 Then Return point
        ' A single point has no segment, so that point itself is the nearest point.
        If Points.Count = 1 Then Return Points(0)

        Dim nearestPoint = Points(0)
        Dim minDist = Single.MaxValue

        ' Check each segment of the polyline
        For i As Integer = 0 To Points.Count - 2
            Dim nearestOnSegment = GetNearestPointOnSegment(point, Points(i), Points(i + 1))
            Dim dx = point.X - nearestOnSegment.X
            Dim dy = point.Y - nearestOnSegment.Y
            Dim dist = dx * dx + dy * dy

            If dist < minDist Then
                minDist = dist
                nearestPoint = nearestOnSegment
            End If
        Next

        ' If closed, also check the closing segment
        If IsClosed AndAlso Points.Count >= 3 Then
            Dim nearestOnSegment = GetNearestPointOnSegment(point, Points(Points.Count - 1), Points(0))
            Dim dx = point.X - nearestOnSegment.X
            Dim dy = point.Y - nearestOnSegment.Y
            Dim dist = dx * dx + dy * dy

            If dist < minDist Then
                nearestPoint = nearestOnSegment
            End If
        End If

        Return nearestPoint
    End Function

    Private Shared Function GetNearestPointOnSegment(point As PointF, p1 As PointF, p2 As PointF) As PointF

        Dim dx = p2.X - p1.X
        Dim dy = p2.Y - p1.Y

        ' Handle degenerate case where p1 and p2 are the same point
        Dim lineLengthSq = dx * dx + dy * dy
        ' Near-duplicate points (length² below 0.0001) return p1 instead of dividing by a
        ' near-zero value.
        If lineLengthSq < 0.0001F Then
            Return p1
        End If

        Dim t = ((point.X - p1.X) * dx + (point.Y - p1.Y) * dy) / lineLengthSq

        ' Clamp t to segment bounds
        If t < 0 Then
            t = 0
        ElseIf t > 1 Then
            t = 1
        End If

        Dim projectedX = p1.X + t * dx
        Dim projectedY = p1.Y + t * dy

        Return New PointF(projectedX, projectedY)
    End Function

    Public Overrides Function Clone() As Entity
        ' The False passed here does not carry through, because IsClosed is copied afterwards.
        Dim cloned As New PolylineEntity(New List(Of PointF)(If(Me.Points, New List(Of PointF))), False)
        cloned.Layer = Me.Layer
        cloned.Color = Me.Color
        cloned.LineType = Me.LineType
        cloned.LineWeight = Me.LineWeight
        cloned.LineWeightIsByLayer = Me.LineWeightIsByLayer
        cloned.LineTypeScale = Me.LineTypeScale
        cloned.IsSelected = Me.IsSelected
        cloned.IsVisible = Me.IsVisible
        cloned.IsClosed = Me.IsClosed
        Return cloned
    End Function

    Public Overrides Function IsPointOnEntity(point As PointF, tolerance As Single) As Boolean
        If Points Is Nothing OrElse Points.Count < 2 Then Return False

        ' Check each segment of the polyline
        For i As Integer = 0 To Points.Count - 2
            ' Uses the tolerance exactly as passed in; PolygonEntity instead caps it at 3 screen
            ' pixels.
            If IsPointNearLine(point, Points(i), Points(i + 1), tolerance) Then
                Return True
            End If
        Next

        ' If closed, also check the closing segment
        If IsClosed AndAlso Points.Count >= 3 Then
            If IsPointNearLine(point, Points(Points.Count - 1), Points(0), tolerance) Then
                Return True
            End If
        End If

        Return False
    End Function

    ''' <summary>
    ''' Explode the polyline into individual LineEntity objects for each segment
    ''' </summary>
    ''' <returns>List of LineEntity objects representing the polyline segments</returns>
    Public Function Explode() As List(Of Entity)
        Dim explodedEntities As New List(Of Entity)
        If Points Is Nothing OrElse Points.Count < 2 Then
            Return explodedEntities
        End If

        Dim segmentCount = Points.Count - 1
        ' Example: closed with 4 points gives 3 segments plus the closing one, 4 lines in total.
        ' IsSelected is not copied to the lines.
        Dim addClose As Boolean = (IsClosed AndAlso Points.Count >= 3)

        ' Pre-allocate capacity to avoid regrows on long polylines.
        explodedEntities.Capacity = segmentCount + If(addClose, 1, 0)

        ' Create line segments between consecutive points
        For i As Integer = 0 To segmentCount - 1
            Dim lineEntity As New LineEntity(Points(i), Points(i + 1))
            ' Copy properties from polyline
            lineEntity.Layer = Me.Layer
            lineEntity.Color = Me.Color
            lineEntity.LineType = Me.LineType
            lineEntity.LineWeight = Me.LineWeight
            lineEntity.LineWeightIsByLayer = Me.LineWeightIsByLayer
            lineEntity.LineTypeScale = Me.LineTypeScale
            lineEntity.IsVisible = Me.IsVisible
            explodedEntities.Add(lineEntity)
        Next

        ' If polyline is closed, add the closing segment
        If addClose Then
            Dim closingLine As New LineEntity(Points(Points.Count - 1), Points(0))
            ' Copy properties from polyline
            closingLine.Layer = Me.Layer
            closingLine.Color = Me.Color
            closingLine.LineType = Me.LineType
            closingLine.LineWeight = Me.LineWeight
            closingLine.LineWeightIsByLayer = Me.LineWeightIsByLayer
            closingLine.LineTypeScale = Me.LineTypeScale
            closingLine.IsVisible = Me.IsVisible
            explodedEntities.Add(closingLine)
        End If

        Return explodedEntities
    End Function

End Class
