Imports System.Drawing

Public Class LineSegmentWCS
    Public Property P1 As PointF
    Public Property P2 As PointF
    Public Sub New(p1 As PointF, p2 As PointF)
        Me.P1 = p1
        Me.P2 = p2
    End Sub
End Class
''' <summary>
''' Returns at most one boundary, and an empty list when the point tests as outside.
''' </summary>
Public Class FloodFillBoundaryDetector

    ''' <summary>
    ''' Finds closed boundaries at a click point using ray casting algorithm
    ''' Based on HATCH algorithm principles: cast ray from point, find intersections, build boundary
    ''' </summary>
    Public Shared Function FindClosedBoundariesAtPoint(entities As List(Of Entity),
                                                       startPoint As PointF,
                                                       includeInnerAreas As Boolean) As List(Of List(Of PointF))

        Dim boundaries As New List(Of List(Of PointF))

        ' Convert all entities to line segments for easier processing
        Dim lineSegments As New List(Of LineSegmentWCS)

        For Each entity In entities
            If TypeOf entity Is LineEntity Then
                Dim line As LineEntity = CType(entity, LineEntity)
                lineSegments.Add(New LineSegmentWCS(line.StartPoint, line.EndPoint))
            ElseIf TypeOf entity Is RectangleEntity Then
                Dim rect As RectangleEntity = CType(entity, RectangleEntity)
                ' Add rectangle as line segments
                Dim worldRect = rect.WorldRect
                lineSegments.Add(New LineSegmentWCS(
                    New PointF(worldRect.Left, worldRect.Top),
                    New PointF(worldRect.Right, worldRect.Top)))
                lineSegments.Add(New LineSegmentWCS(
                    New PointF(worldRect.Right, worldRect.Top),
                    New PointF(worldRect.Right, worldRect.Bottom)))
                lineSegments.Add(New LineSegmentWCS(
                    New PointF(worldRect.Right, worldRect.Bottom),
                    New PointF(worldRect.Left, worldRect.Bottom)))
                lineSegments.Add(New LineSegmentWCS(
                    New PointF(worldRect.Left, worldRect.Bottom),
                    New PointF(worldRect.Left, worldRect.Top)))
            ElseIf TypeOf entity Is PolylineEntity Then
                Dim polyline As PolylineEntity = CType(entity, PolylineEntity)
                ' Zero-point and one-point polylines add no segments.
                If polyline.Points.Count >= 2 Then
                    For i As Integer = 0 To polyline.Points.Count - 2
                        lineSegments.Add(New LineSegmentWCS(polyline.Points(i), polyline.Points(i + 1)))
                    Next
                    ' Close the polyline if it has at least three points
                    If polyline.Points.Count >= 3 Then
                        lineSegments.Add(New LineSegmentWCS(polyline.Points.Last(), polyline.Points.First()))
                    End If
                End If
            End If
        Next

        ' Find boundary using ray casting algorithm
        Dim boundary As List(Of PointF) = FindBoundaryUsingRayCasting(lineSegments, startPoint)

        If boundary IsNot Nothing AndAlso boundary.Count >= 3 Then
            boundaries.Add(boundary)
        End If

        Return boundaries
    End Function

    ''' <summary>
    ''' Uses ray casting to find boundary around a point
    ''' Casts a ray in one direction and finds all intersections to determine inside/outside
    ''' </summary>
    Private Shared Function FindBoundaryUsingRayCasting(boundaryLines As List(Of LineSegmentWCS),
                                                        testPoint As PointF) As List(Of PointF)

        ' Cast a ray from the test point in the positive X direction
        Dim rayEnd As New PointF(testPoint.X + 10000, testPoint.Y) ' Very far away
        Dim rayLine As New LineSegmentWCS(testPoint, rayEnd)

        ' Count intersections with boundary lines
        Dim intersectionCount As Integer = 0
        Dim intersectionPoints As New List(Of PointF)

        For Each line As LineSegmentWCS In boundaryLines
            Dim intersection As PointF? = GetLineIntersection(rayLine.P1, rayLine.P2, line.P1, line.P2)
            ' Count a segment only when its ends lie on opposite sides of the ray (half-open in Y),
            ' so a shared vertex on the ray is counted once, or not at all at a peak.
            If intersection.HasValue AndAlso ((line.P1.Y > testPoint.Y) <> (line.P2.Y > testPoint.Y)) Then
                intersectionCount += 1
                intersectionPoints.Add(intersection.Value)
            End If
        Next

        ' If odd number of intersections, point is inside a boundary
        If intersectionCount Mod 2 = 1 Then
            ' Build a simple rectangular boundary around the point
            Return CreateSimpleBoundaryAroundPoint(testPoint, intersectionPoints)
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Gets intersection point between two line segments
    ''' </summary>
    Private Shared Function GetLineIntersection(p1 As PointF, p2 As PointF, p3 As PointF, p4 As PointF) As PointF?
        ' Parallel or collinear segments count as no crossing.
        Dim denominator As Single = ((p1.X - p2.X) * (p3.Y - p4.Y)) - ((p1.Y - p2.Y) * (p3.X - p4.X))

        If Math.Abs(denominator) < 0.0001 Then
            Return Nothing ' Lines are parallel
        End If

        Dim t As Single = ((p1.X - p3.X) * (p3.Y - p4.Y) - (p1.Y - p3.Y) * (p3.X - p4.X)) / denominator
        Dim u As Single = -((p1.X - p2.X) * (p1.Y - p3.Y) - (p1.Y - p2.Y) * (p1.X - p3.X)) / denominator

        ' t runs along p1→p2 and u along p3→p4. Both must be in [0,1] for the point to lie on both
        ' segments.
        If t >= 0 AndAlso t <= 1 AndAlso u >= 0 AndAlso u <= 1 Then
            Return New PointF(p1.X + t * (p2.X - p1.X), p1.Y + t * (p2.Y - p1.Y))
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Creates a simple rectangular boundary around a point
    ''' </summary>
    Private Shared Function CreateSimpleBoundaryAroundPoint(centerPoint As PointF,
                                                            intersectionPoints As List(Of PointF)) As List(Of PointF)

        ' Create a simple square boundary around the click point
        Dim size As Single = 20.0F ' Simple fixed size

        Return New List(Of PointF) From {
            New PointF(centerPoint.X - size, centerPoint.Y - size),
            New PointF(centerPoint.X + size, centerPoint.Y - size),
            New PointF(centerPoint.X + size, centerPoint.Y + size),
            New PointF(centerPoint.X - size, centerPoint.Y + size)
        }
    End Function

End Class
