' Traces a closed outline through a set of drawing segments, starting from the line segment
' nearest a seed point and walking from endpoint to endpoint. At each shared endpoint it picks the
' connected segment that makes the smallest angle, measured from 0 to 360 degrees, against the
' segment just walked. A set of segment IDs already walked is kept on the instance and used both
' to filter candidates and to stop the walk. Endpoints count as joined when they lie within 1.0
' units of each other.
Imports System.Drawing
Imports System.Collections.Generic
Imports System.Linq
Imports GeometryDefinitions

Public Class BoundaryTracer
    Private AllSegments As List(Of DrawingSegment)
    ''' <summary>
    ''' This set lives as long as the instance, and nothing in this class clears it.
    ''' </summary>
    Private ProcessedSegments As New HashSet(Of Integer)
    Public Sub New(segments As List(Of DrawingSegment))
        AllSegments = segments
    End Sub
    ''' <summary>
    ''' Returns the ordered vertices with the start vertex repeated at the end, or Nothing if there
    ''' is no seed segment, the walk dead-ends, reaches an already walked segment, or runs out of
    ''' steps.
    ''' </summary>
    Public Function FindBoundaryVertices(seedPoint As Point2D) As List(Of Point2D)
        Dim seedSegment = FindSegmentContainingSeedPoint(seedPoint)
        If seedSegment Is Nothing Then Return Nothing
        Dim boundaryVertices As New List(Of Point2D)
        Dim currentSegment = seedSegment
        Dim lastPoint = GetClosestEndpoint(currentSegment, seedPoint)
        boundaryVertices.Add(lastPoint)
        ' This caps the walk, for example 10 segments allow 30 steps.
        Dim maxIterations = AllSegments.Count * 3

        For i As Integer = 0 To maxIterations - 1
            Dim currentPoint = GetOtherEndpoint(currentSegment, lastPoint)
            boundaryVertices.Add(currentPoint)
            ' Check if we've returned to beginning with enough precision
            If boundaryVertices.Count > 2 AndAlso PointsAreEqual(currentPoint, boundaryVertices(0), 1.0) Then
                Return boundaryVertices
            End If

            Dim nextSegment = FindNextSegment(currentSegment, currentPoint)
            If nextSegment Is Nothing Then
                Exit For
            End If
            'note trying to walk the same segment at the same time ( this is what happens when you walk to a line and keep walking the same line backwards to the start)
            If ProcessedSegments.Contains(nextSegment.SegmentID) Then
                Exit For
            End If

            ProcessedSegments.Add(nextSegment.SegmentID)
            currentSegment = nextSegment
            lastPoint = currentPoint
        Next

        Return Nothing
    End Function
    ''' <summary>
    ''' Only Line segments within 20 units are considered. With a tie in distance, the earlier
    ''' segment in the list wins because the comparison is strict.
    ''' </summary>
    Private Function FindSegmentContainingSeedPoint(seedPoint As Point2D) As DrawingSegment
        Dim closestSegment As DrawingSegment = Nothing
        Dim minDistance As Double = Double.MaxValue
        Dim maxDistance As Double = 20.0

        For Each segment In AllSegments
            If segment.Type = SegmentType.Line Then
                Dim distance = DistanceToLine(seedPoint, segment.StartPoint, segment.EndPoint)
                If distance < minDistance AndAlso distance <= maxDistance Then
                    minDistance = distance
                    closestSegment = segment
                End If
            End If
        Next
        Return closestSegment
    End Function
    ''' <summary>
    ''' The point is projected onto the segment and t is clamped to 0..1. For example, for (5,3)
    ''' against (0,0)-(10,0), t is 0.5 and the distance is 3. For (-4,3), t clamps to 0 and the
    ''' distance is 5.
    ''' </summary>
    Private Function DistanceToLine(point As Point2D, lineStart As Point2D, lineEnd As Point2D) As Double
        Dim lineVec As New Point2D With {.X = lineEnd.X - lineStart.X, .Y = lineEnd.Y - lineStart.Y}
        Dim pointVec As New Point2D With {.X = point.X - lineStart.X, .Y = point.Y - lineStart.Y}

        Dim lineLengthSquared = lineVec.X * lineVec.X + lineVec.Y * lineVec.Y
        ' A zero-length segment gives the length of pointVec, which is the point's offset from
        ' lineStart.
        If lineLengthSquared = 0 Then Return pointVec.DistanceTo(New Point2D With {.X = 0, .Y = 0})

        Dim t = Math.Max(0, Math.Min(1, (pointVec.X * lineVec.X + pointVec.Y * lineVec.Y) / lineLengthSquared))
        Return point.DistanceTo(New Point2D With {.X = lineStart.X + t * lineVec.X, .Y = lineStart.Y + t * lineVec.Y})
    End Function
    Private Function GetClosestEndpoint(segment As DrawingSegment, point As Point2D) As Point2D
        Dim dist1 = point.DistanceTo(segment.StartPoint)
        Dim dist2 = point.DistanceTo(segment.EndPoint)
        Return If(dist1 <= dist2, segment.StartPoint, segment.EndPoint)
    End Function
    ''' <summary>
    ''' A point that matches neither endpoint yields StartPoint.
    ''' </summary>
    Private Function GetOtherEndpoint(segment As DrawingSegment, currentPoint As Point2D) As Point2D
        Return If(PointsAreEqual(currentPoint, segment.StartPoint, 1.0), segment.EndPoint, segment.StartPoint)
    End Function
    Private Function FindNextSegment(currentSegment As DrawingSegment, currentPoint As Point2D) As DrawingSegment
        Dim connectedSegments = AllSegments.Where(Function(s)
                                                      Return s.SegmentID <> currentSegment.SegmentID AndAlso
                                                             Not ProcessedSegments.Contains(s.SegmentID) AndAlso
                                                             (PointsAreEqual(s.StartPoint, currentPoint, 1.0) OrElse
                                                              PointsAreEqual(s.EndPoint, currentPoint, 1.0))
                                                  End Function).ToList()
        If connectedSegments.Count = 0 Then Return Nothing
        Dim currentDirection = GetExitVector(currentSegment, currentPoint)
        Dim nextSegment As DrawingSegment = Nothing
        Dim minAngle As Double = Double.MaxValue

        For Each segment In connectedSegments
            Dim nextDirection = GetEntryVector(segment, currentPoint)
            Dim angle = CalculateClockwiseAngle(currentDirection, nextDirection)
            If angle < minAngle Then
                minAngle = angle
                nextSegment = segment
            End If
        Next
        Return nextSegment
    End Function
    ''' <summary>
    ''' Points from fromPoint back toward the segment's other end.
    ''' </summary>
    Private Function GetExitVector(segment As DrawingSegment, fromPoint As Point2D) As Point2D
        Dim otherEnd = GetOtherEndpoint(segment, fromPoint)
        Return New Point2D With {.X = otherEnd.X - fromPoint.X, .Y = otherEnd.Y - fromPoint.Y}
    End Function

    ''' <summary>
    ''' Points along the candidate segment toward toPoint.
    ''' </summary>
    Private Function GetEntryVector(segment As DrawingSegment, toPoint As Point2D) As Point2D
        Dim fromEnd = If(PointsAreEqual(segment.StartPoint, toPoint, 1.0), segment.EndPoint, segment.StartPoint)
        Return New Point2D With {.X = toPoint.X - fromEnd.X, .Y = toPoint.Y - fromEnd.Y}
    End Function
    ''' <summary>
    ''' The difference of the two Atan2 angles is wrapped into 0..360 degrees. For example, from
    ''' (1,0) to (0,1) gives 90, and from (0,1) to (1,0) gives 270.
    ''' </summary>
    Private Function CalculateClockwiseAngle(fromVector As Point2D, toVector As Point2D) As Double
        Dim angle1 = Math.Atan2(fromVector.Y, fromVector.X)
        Dim angle2 = Math.Atan2(toVector.Y, toVector.X)
        Dim angleDiff = angle2 - angle1
        If angleDiff < 0 Then angleDiff += 2 * Math.PI
        Return angleDiff * 180 / Math.PI
    End Function
    Private Function PointsAreEqual(p1 As Point2D, p2 As Point2D, tolerance As Double) As Boolean
        Return p1.DistanceTo(p2) <= tolerance
    End Function
End Class
