Imports System.Drawing

''' <summary>
''' All state is Shared, so the whole program has one extend session at a time; StartCommand and
''' EndCommand both reset it.
''' </summary>
Public Class ExtendOperation

    ' Public event for when an entity is actually extended
    Public Shared Event EntityExtended As Action(Of Entity, Entity)

    ''' <summary>
    ''' Targets can only be picked while a boundary is set, and the boundary stays until it is
    ''' replaced or the command starts or ends.
    ''' </summary>
    Public Shared SelectedBoundaryEntity As Entity = Nothing
    ''' <summary>
    ''' After a successful extension this holds the new extended line instead of the picked one;
    ''' picks that found no intersection stay as picked.
    ''' </summary>
    Public Shared SelectedTargetEntities As New List(Of Entity)()
    Public Shared IsCommandActive As Boolean = False

    ''' <summary>
    ''' The boundary's own color saved before highlighting; Nothing means there is no highlight to
    ''' undo.
    ''' </summary>
    Private Shared OriginalBoundaryColor As String = Nothing

    Public Shared Sub StartCommand()
        IsCommandActive = True
        ClearSelection()
    End Sub

    Public Shared Sub EndCommand()
        IsCommandActive = False
        ClearSelection()
    End Sub

    Private Shared Sub ClearSelection()
        ' The color has to be restored before the reference is dropped, or the entity would stay
        ' yellow after the command.
        If SelectedBoundaryEntity IsNot Nothing Then
            ClearBoundaryHighlight()
        End If
        SelectedBoundaryEntity = Nothing
        SelectedTargetEntities.Clear()
        OriginalBoundaryColor = Nothing
        RefreshForm()
    End Sub

    Public Shared Function SelectBoundaryEntity(entity As Entity) As Boolean
        ' Restore the previous boundary first, because ApplyBoundaryHighlight overwrites
        ' OriginalBoundaryColor and the old entity's color would be lost.
        If SelectedBoundaryEntity IsNot Nothing Then
            ClearBoundaryHighlight()
        End If

        ' Any entity type is accepted here, but only line, circle, polyline and rectangle
        ' boundaries ever produce an extension. Targets already picked are kept.
        SelectedBoundaryEntity = entity
        ApplyBoundaryHighlight()
        Return True
    End Function

    ''' <summary>
    ''' Returns False if there is no boundary, the entity is a duplicate, is the boundary itself, or
    ''' is not a line. Returns True even when no intersection was found.
    ''' </summary>
    Public Shared Function SelectTargetEntity(entity As Entity) As Boolean
        If SelectedBoundaryEntity Is Nothing Then Return False

        If SelectedTargetEntities.Contains(entity) Then Return False
        If entity Is SelectedBoundaryEntity Then Return False

        If Not TypeOf entity Is LineEntity Then Return False

        SelectedTargetEntities.Add(entity)

        ' Create extended entity immediately for live preview
        Dim extendedEntity As LineEntity = ExtendLineToBoundary(CType(entity, LineEntity), SelectedBoundaryEntity)

        ' Raise event immediately for live preview
        If extendedEntity IsNot Nothing Then
            ' Listeners receive the original line first, then the extended one. The swap below
            ' keeps the selected count unchanged.
            RaiseEvent EntityExtended(entity, extendedEntity)
            SelectedTargetEntities.Remove(entity)
            SelectedTargetEntities.Add(extendedEntity)
        End If

        RefreshForm()
        Return True
    End Function

    ''' <summary>
    ''' Each entry is run through ExtendLineToBoundary again. The results are new objects: the
    ''' selection is not changed and EntityExtended is not raised. The result is empty when there is
    ''' no boundary or no targets.
    ''' </summary>
    Public Shared Function ExtendAllSelected() As List(Of Entity)
        Dim result As New List(Of Entity)()

        If SelectedBoundaryEntity Is Nothing OrElse SelectedTargetEntities.Count = 0 Then
            Return result
        End If

        For Each targetEntity In SelectedTargetEntities
            If TypeOf targetEntity Is LineEntity Then
                Dim extendedEntity As LineEntity = ExtendLineToBoundary(CType(targetEntity, LineEntity), SelectedBoundaryEntity)
                If extendedEntity IsNot Nothing Then
                    result.Add(extendedEntity)
                End If
            End If
        Next

        Return result
    End Function

    ''' <summary>
    ''' Both ends are tried, but when both reach the boundary the start end wins. Only one end is
    ''' ever moved.
    ''' </summary>
    Private Shared Function ExtendLineToBoundary(targetLine As LineEntity, boundaryEntity As Entity) As LineEntity
        ' Try extending both ends and return the one that can be extended
        Dim extendedFromStart As LineEntity = TryExtendEndPoint(targetLine, boundaryEntity, "start")
        Dim extendedFromEnd As LineEntity = TryExtendEndPoint(targetLine, boundaryEntity, "end")

        ' Return the extension that actually found an intersection
        If extendedFromStart IsNot Nothing Then
            Return extendedFromStart
        ElseIf extendedFromEnd IsNot Nothing Then
            Return extendedFromEnd
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Any direction other than "start" is treated as "end". An unsupported boundary type leaves
    ''' intersectionPoint empty and returns Nothing. Only Layer, Color, LineType and LineWeight are
    ''' copied to the new line.
    ''' </summary>
    Private Shared Function TryExtendEndPoint(targetLine As LineEntity, boundaryEntity As Entity, direction As String) As LineEntity
        ' For extension, we need to find where a ray from the specified endpoint intersects the boundary
        Dim startPoint As PointF = targetLine.StartPoint
        Dim endPoint As PointF = targetLine.EndPoint

        Dim extendingPoint As PointF  ' The point that gets extended
        Dim fixedPoint As PointF  ' The point that stays fixed

        If direction = "start" Then
            extendingPoint = startPoint
            fixedPoint = endPoint
        Else  ' "end"
            extendingPoint = endPoint
            fixedPoint = startPoint
        End If

        ' Get intersection based on boundary type
        Dim intersectionPoint As PointF? = Nothing

        If TypeOf boundaryEntity Is LineEntity Then
            intersectionPoint = GetLineLineIntersectionForExtend(targetLine, CType(boundaryEntity, LineEntity), direction)
        ElseIf TypeOf boundaryEntity Is CircleEntity Then
            intersectionPoint = GetLineCircleIntersectionForExtend(targetLine, CType(boundaryEntity, CircleEntity), direction)
        ElseIf TypeOf boundaryEntity Is PolylineEntity Then
            intersectionPoint = GetLinePolylineIntersectionForExtend(targetLine, CType(boundaryEntity, PolylineEntity), direction)
        ElseIf TypeOf boundaryEntity Is RectangleEntity Then
            intersectionPoint = GetLineRectangleIntersectionForExtend(targetLine, CType(boundaryEntity, RectangleEntity), direction)
        End If

        If intersectionPoint.HasValue Then
            ' Create extended line: keep the same fixed point, move the extending point to the intersection
            If direction = "start" Then
                ' Extending the start point: new start = intersection, end = original end
                Return New LineEntity(intersectionPoint.Value, fixedPoint) With {
                    .Layer = targetLine.Layer,
                    .Color = targetLine.Color,
                    .LineType = targetLine.LineType,
                    .LineWeight = targetLine.LineWeight
                }
            Else
                ' Extending the end point: new start = original start, end = intersection
                Return New LineEntity(fixedPoint, intersectionPoint.Value) With {
                    .Layer = targetLine.Layer,
                    .Color = targetLine.Color,
                    .LineType = targetLine.LineType,
                    .LineWeight = targetLine.LineWeight
                }
            End If
        End If

        Return Nothing
    End Function

    Private Shared Sub ApplyBoundaryHighlight()
        If SelectedBoundaryEntity IsNot Nothing Then
            ' Callers clear any earlier highlight first, so the value saved here is the entity's
            ' own color and not "Yellow".
            OriginalBoundaryColor = SelectedBoundaryEntity.Color
            SelectedBoundaryEntity.Color = "Yellow"
            RefreshForm()
        End If
    End Sub

    Private Shared Sub ClearBoundaryHighlight()
        ' Without a saved color there is nothing to restore, so the entity's current color is left
        ' alone.
        If SelectedBoundaryEntity IsNot Nothing AndAlso OriginalBoundaryColor IsNot Nothing Then
            SelectedBoundaryEntity.Color = OriginalBoundaryColor
            OriginalBoundaryColor = Nothing
        End If
    End Sub

    Private Shared Sub RefreshForm()
        ' Invalidate only queues a repaint. Any exception is ignored so that selection changes
        ' still complete without a form.
        Try
            If Entity.CurrentForm IsNot Nothing Then
                Entity.CurrentForm.Invalidate()
            End If
        Catch ex As Exception
        End Try
    End Sub

    Public Shared Function GetSelectionStatus() As String
        If SelectedBoundaryEntity Is Nothing Then
            Return "Select boundary entity"
        Else
            Return $"Select lines to extend to boundary. Selected: {SelectedTargetEntities.Count}. Right-click to finish."
        End If
    End Function

    ' Intersection functions for extension operations
    Private Shared Function GetLineLineIntersectionForExtend(targetLine As LineEntity, boundaryLine As LineEntity, direction As String) As PointF?
        ' For extension, we need intersection with the infinite line, preferring intersections 
        ' in the direction specified (start or end)

        Dim startPoint As PointF = targetLine.StartPoint
        Dim endPoint As PointF = targetLine.EndPoint

        ' Create a ray from the start point in the extension direction
        Dim directionVector As PointF

        ' The vector points away from the fixed end and is as long as the line, so t counts line
        ' lengths from the start point.
        If direction = "start" Then
            directionVector = New PointF(startPoint.X - endPoint.X, startPoint.Y - endPoint.Y)
        Else
            directionVector = New PointF(endPoint.X - startPoint.X, endPoint.Y - startPoint.Y)
        End If

        ' Get boundary line points
        Dim boundaryStart = boundaryLine.StartPoint
        Dim boundaryEnd = boundaryLine.EndPoint

        Dim boundaryVector As New PointF(boundaryEnd.X - boundaryStart.X, boundaryEnd.Y - boundaryStart.Y)

        ' Calculate intersection
        Dim denominator As Single = directionVector.X * boundaryVector.Y - directionVector.Y * boundaryVector.X

        ' Parallel and collinear boundaries give no point, and so does a zero-length target line.
        ' The threshold applies to a cross product, so it scales with the square of the line
        ' lengths.
        If Math.Abs(denominator) < 0.0001 Then Return Nothing  ' Lines are parallel

        ' Example: target (0,0)-(2,0) with "end" gives d=(2,0); boundary (5,-1)-(5,1) gives
        ' b=(0,2). denominator=4, t=10/4=2.5, u=2/4=0.5, so the point is (5,0).
        Dim t As Single = ((boundaryStart.X - startPoint.X) * boundaryVector.Y - (boundaryStart.Y - startPoint.Y) * boundaryVector.X) / denominator
        Dim u As Single = ((boundaryStart.X - startPoint.X) * directionVector.Y - (boundaryStart.Y - startPoint.Y) * directionVector.X) / denominator

        ' Check if intersection is within boundary line segment and in the direction we want to extend
        ' We allow intersection anywhere along the infinite line beyond the moved endpoint
        ' (t >= 0 for start, t >= 1 for end, since t is measured from the start point)
        If u >= 0 AndAlso u <= 1 AndAlso t >= If(direction = "start", 0.0F, 1.0F) Then
            Return New PointF(startPoint.X + t * directionVector.X, startPoint.Y + t * directionVector.Y)
        End If

        Return Nothing
    End Function

    Private Shared Function GetLineCircleIntersectionForExtend(targetLine As LineEntity, boundaryCircle As CircleEntity, direction As String) As PointF?
        ' For circles, find intersections with the infinite line and choose the one in the extension direction
        Dim center As PointF = boundaryCircle.CenterPoint
        Dim radius As Single = boundaryCircle.Radius

        ' Both hits are on the infinite target line, so either may lie before, inside or past the
        ' segment.
        Dim intersections As List(Of PointF) = GetLineCircleIntersectionsExtended(targetLine, boundaryCircle)

        If intersections.Count = 0 Then Return Nothing

        ' Find closest intersection in the extension direction
        Dim lineStart As PointF = targetLine.StartPoint
        Dim lineEnd As PointF = targetLine.EndPoint
        Dim closestPoint As PointF? = Nothing
        Dim minDistance As Single = Single.MaxValue

        ' Keep the nearest hit on the extension side, measured from the endpoint being moved.
        For Each intersection In intersections
            Dim distance As Single

            If direction = "start" Then
                distance = CalculateDistance(lineStart, intersection)
                ' Check if intersection is in the direction of extension from start
                If IsPointInExtensionDirection(lineStart, lineEnd, intersection, "start") Then
                    If distance < minDistance Then
                        minDistance = distance
                        closestPoint = intersection
                    End If
                End If
            Else
                distance = CalculateDistance(lineEnd, intersection)
                ' Check if intersection is in the direction of extension from end
                If IsPointInExtensionDirection(lineStart, lineEnd, intersection, "end") Then
                    If distance < minDistance Then
                        minDistance = distance
                        closestPoint = intersection
                    End If
                End If
            End If
        Next

        Return closestPoint
    End Function

    Private Shared Function GetLinePolylineIntersectionForExtend(targetLine As LineEntity, boundaryPolyline As PolylineEntity, direction As String) As PointF?
        Dim closestPoint As PointF? = Nothing
        Dim minDistance As Single = Single.MaxValue

        ' Check each segment of polyline
        For i As Integer = 0 To boundaryPolyline.Points.Count - 2
            Dim p1 = boundaryPolyline.Points(i)
            Dim p2 = boundaryPolyline.Points(i + 1)

            ' A temporary LineEntity lets each segment reuse the line-line test.
            Dim segment As New LineEntity(p1, p2)
            Dim intersection As PointF? = GetLineLineIntersectionForExtend(targetLine, segment, direction)

            If intersection.HasValue Then
                Dim referencePoint As PointF = If(direction = "start", targetLine.StartPoint, targetLine.EndPoint)
                Dim distance As Single = CalculateDistance(referencePoint, intersection.Value)
                If distance < minDistance Then
                    minDistance = distance
                    closestPoint = intersection
                End If
            End If
        Next

        Return closestPoint
    End Function

    Private Shared Function GetLineRectangleIntersectionForExtend(targetLine As LineEntity, boundaryRect As RectangleEntity, direction As String) As PointF?
        ' Get rectangle corners and check each edge
        Dim corners As List(Of PointF) = GetRectanglePoints(boundaryRect)
        ' The edges follow the corner order from GetRectanglePoints, so the four of them go round
        ' the rectangle.
        Dim edges As New List(Of LineEntity) From {
            New LineEntity(corners(0), corners(1)),
            New LineEntity(corners(1), corners(2)),
            New LineEntity(corners(2), corners(3)),
            New LineEntity(corners(3), corners(0))
        }

        Dim closestPoint As PointF? = Nothing
        Dim minDistance As Single = Single.MaxValue

        For Each edge In edges
            Dim intersection As PointF? = GetLineLineIntersectionForExtend(targetLine, edge, direction)

            If intersection.HasValue Then
                Dim referencePoint As PointF = If(direction = "start", targetLine.StartPoint, targetLine.EndPoint)
                Dim distance As Single = CalculateDistance(referencePoint, intersection.Value)
                If distance < minDistance Then
                    minDistance = distance
                    closestPoint = intersection
                End If
            End If
        Next

        Return closestPoint
    End Function

    ' Helper methods for extension operations
    Private Shared Function GetLineCircleIntersectionsExtended(line As LineEntity, circle As CircleEntity) As List(Of PointF)
        ' This version returns ALL intersections with the infinite line, not just those within the line segment
        Dim intersections As New List(Of PointF)()

        Dim center As PointF = circle.CenterPoint
        Dim radius As Single = circle.Radius

        ' Direction vector of the line
        Dim d As New PointF(line.EndPoint.X - line.StartPoint.X, line.EndPoint.Y - line.StartPoint.Y)
        ' Example: line (0,0)-(1,0), circle centre (3,1), radius 2: a=3, closest=(3,0),
        ' distance=1, h=sqrt(3)≈1.732, hits (1.268,0) and (4.732,0).
        Dim length As Single = CSng(Math.Sqrt(d.X * d.X + d.Y * d.Y))

        ' A zero-length line has no direction, so it returns no hits.
        If length < 0.0001 Then Return intersections

        ' Normalize direction vector
        Dim dx As Single = d.X / length
        Dim dy As Single = d.Y / length

        ' Vector from line start to circle center
        Dim f As New PointF(center.X - line.StartPoint.X, center.Y - line.StartPoint.Y)

        ' Projection of f onto d
        Dim a As Single = f.X * dx + f.Y * dy

        ' Closest point on line to center
        Dim closest As New PointF(line.StartPoint.X + a * dx, line.StartPoint.Y + a * dy)

        ' Distance from closest point to center
        Dim distance As Single = CalculateDistance(center, closest)

        ' A tangent line gives h=0 and two equal points.
        If distance > radius Then Return intersections

        ' Distance from closest point to intersections
        Dim h As Single = CSng(Math.Sqrt(radius * radius - distance * distance))

        ' Intersection points (not bounded by line segment)
        Dim intersection1 As New PointF(closest.X - h * dx, closest.Y - h * dy)
        Dim intersection2 As New PointF(closest.X + h * dx, closest.Y + h * dy)

        intersections.Add(intersection1)
        intersections.Add(intersection2)

        Return intersections
    End Function

    Private Shared Function IsPointInExtensionDirection(lineStart As PointF, lineEnd As PointF, testPoint As PointF, direction As String) As Boolean
        ' Check if a point is in the direction of extension from the specified endpoint
        Dim lineVector As New PointF(lineEnd.X - lineStart.X, lineEnd.Y - lineStart.Y)
        ' Both tests project from lineStart, whichever end is being extended.
        Dim pointVector As New PointF(testPoint.X - lineStart.X, testPoint.Y - lineStart.Y)

        Dim dotProduct As Single = lineVector.X * pointVector.X + lineVector.Y * pointVector.Y

        If direction = "start" Then
            ' For start extension, we want the point to be "before" the start point (negative projection)
            Return dotProduct < 0
        Else
            ' For end extension, we want the point to be "after" the end point (projection past the line length)
            Return dotProduct > lineVector.X * lineVector.X + lineVector.Y * lineVector.Y
        End If
    End Function

    Private Shared Function GetRectanglePoints(rect As RectangleEntity) As List(Of PointF)
        Dim points As New List(Of PointF)

        Dim worldRect = rect.WorldRect
        ' Corners in order: (X,Y), (X+W,Y), (X+W,Y+H), (X,Y+H).
        points.Add(New PointF(worldRect.X, worldRect.Y))
        points.Add(New PointF(worldRect.X + worldRect.Width, worldRect.Y))
        points.Add(New PointF(worldRect.X + worldRect.Width, worldRect.Y + worldRect.Height))
        points.Add(New PointF(worldRect.X, worldRect.Y + worldRect.Height))

        Return points
    End Function

    Private Shared Function CalculateDistance(p1 As PointF, p2 As PointF) As Single
        Return CSng(Math.Sqrt(Math.Pow(p2.X - p1.X, 2) + Math.Pow(p2.Y - p1.Y, 2)))
    End Function

    ' Legacy method for compatibility
    Public Shared Function ExtendEntity(targetEntity As Entity, boundaryEntity As Entity, clickPoint As PointF) As Entity
        ' Follows the same rule as a target pick: only lines are extended, and the start end is
        ' preferred.
        If TypeOf targetEntity Is LineEntity Then
            Return ExtendLineToBoundary(CType(targetEntity, LineEntity), boundaryEntity)
        End If
        Return Nothing
    End Function

End Class
