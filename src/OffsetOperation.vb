''' <summary>
''' Builds a new entity offset from an existing one by a given distance, for lines, circles,
''' rectangles, polylines and multilines. OffsetEntity checks its inputs and dispatches on the
''' entity's type. Each shape helper turns the side string into +1 or -1 through GetOffsetSign and
''' copies Layer, Color and LineType onto its result. Polylines move each vertex by a vector from
''' CalculatePolylineOffsetVector, and multilines reuse that polyline path. Every failure, including
''' a shape that would shrink to nothing, comes back as Nothing rather than as an exception.
''' </summary>
Public Class OffsetOperation

    ''' <summary>
    ''' Callers must check for Nothing: it means a null entity, a zero or negative distance, an
    ''' unhandled type, a degenerate result or an exception raised in a helper, and these cases
    ''' cannot be told apart.
    ''' </summary>
    Public Shared Function OffsetEntity(originalEntity As Entity, offsetDistance As Single, side As String) As Entity
        ' Offset distance sanity check
        If originalEntity Is Nothing OrElse offsetDistance <= 0 Then Return Nothing

        Try
            If TypeOf originalEntity Is LineEntity Then
                Return OffsetLine(CType(originalEntity, LineEntity), offsetDistance, side)
            ElseIf TypeOf originalEntity Is CircleEntity Then
                Return OffsetCircle(CType(originalEntity, CircleEntity), offsetDistance, side)
            ElseIf TypeOf originalEntity Is RectangleEntity Then
                Return OffsetRectangle(CType(originalEntity, RectangleEntity), offsetDistance, side)
            ElseIf TypeOf originalEntity Is PolylineEntity Then
                Return OffsetPolyline(CType(originalEntity, PolylineEntity), offsetDistance, side)
            ElseIf TypeOf originalEntity Is MultilineEntity Then
                Return OffsetMultiline(CType(originalEntity, MultilineEntity), offsetDistance, side)
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ' LINE OFFSET
    Private Shared Function OffsetLine(line As LineEntity, distance As Single, side As String) As LineEntity
        Dim dx As Single = line.EndPoint.X - line.StartPoint.X
        Dim dy As Single = line.EndPoint.Y - line.StartPoint.Y

        ' A zero-length line has no direction, so no normal can be formed and Nothing is returned.
        Dim length As Single = Math.Sqrt(dx * dx + dy * dy)
        If length = 0 Then Return Nothing

        ' Normal vector
        Dim nx As Single = -dy / length
        ' Together with nx this is the direction turned a quarter turn counterclockwise, at unit
        ' length. For (0,0)-(10,0) with distance 5 and side "left" the normal is (0,1) and the
        ' result runs (0,5)-(10,5); "right" gives (0,-5)-(10,-5).
        Dim ny As Single = dx / length

        Dim offsetSign As Single = GetOffsetSign(side)

        Dim newStart As New PointF(line.StartPoint.X + offsetSign * distance * nx,
                                 line.StartPoint.Y + offsetSign * distance * ny)
        Dim newEnd As New PointF(line.EndPoint.X + offsetSign * distance * nx,
                               line.EndPoint.Y + offsetSign * distance * ny)

        Return New LineEntity(newStart, newEnd) With {
            .Layer = line.Layer,
            .Color = line.Color,
            .LineType = line.LineType
        }
    End Function

    ' CIRCLE OFFSET
    Private Shared Function OffsetCircle(circle As CircleEntity, distance As Single, side As String) As CircleEntity
        ' With radius 10, "outside" 3 gives 13 and "inside" 3 gives 7; "inside" 12 gives -2, which
        ' the check below rejects.
        Dim offsetSign As Single = GetOffsetSign(side)

        ' For circles, inside/outside determines increase or decrease of radius
        Dim newRadius As Single = circle.Radius + offsetSign * distance

        ' Invalid radius sanity check
        If newRadius <= 0 Then Return Nothing

        Return New CircleEntity(circle.CenterPoint, newRadius) With {
            .Layer = circle.Layer,
            .Color = circle.Color,
            .LineType = circle.LineType
        }
    End Function

    ' RECTANGLE OFFSET
    Private Shared Function OffsetRectangle(rect As RectangleEntity, distance As Single, side As String) As RectangleEntity
        Dim offsetSign As Single = GetOffsetSign(side)

        ' On the positive sign each edge moves outward by the distance, so width and height change
        ' by twice it: (0,0,10,10) offset 2 "outside" becomes (-2,-2,14,14), while "inside" 5
        ' gives width 0 and is rejected.
        Dim newRect As New RectangleF(
            rect.WorldRect.X - offsetSign * distance,
            rect.WorldRect.Y - offsetSign * distance,
            rect.WorldRect.Width + 2 * offsetSign * distance,
            rect.WorldRect.Height + 2 * offsetSign * distance
        )

        ' Invalid size sanity check
        If newRect.Width <= 0 OrElse newRect.Height <= 0 Then Return Nothing

        Return New RectangleEntity(newRect) With {
            .Layer = rect.Layer,
            .Color = rect.Color,
            .LineType = rect.LineType
        }
    End Function

    ' POLYLINE OFFSET
    Private Shared Function OffsetPolyline(polyline As PolylineEntity, distance As Single, side As String) As PolylineEntity
        ' At least two points are needed to form a segment and so a normal.
        If polyline.Points Is Nothing OrElse polyline.Points.Count < 2 Then Return Nothing

        Dim offsetSign As Single = GetOffsetSign(side)
        Dim offsetPoints As New List(Of PointF)

        ' Each vertex is moved on its own, so the result has exactly as many points as the source.
        For i As Integer = 0 To polyline.Points.Count - 1
            Dim offsetVector As PointF = CalculatePolylineOffsetVector(polyline.Points, i, offsetSign, distance)
            Dim newPoint As New PointF(
                polyline.Points(i).X + offsetVector.X,
                polyline.Points(i).Y + offsetVector.Y
            )
            offsetPoints.Add(newPoint)
        Next

        Return New PolylineEntity(offsetPoints, False) With {
            .Layer = polyline.Layer,
            .Color = polyline.Color,
            .LineType = polyline.LineType
        }
    End Function

    ' MULTILINE OFFSET
    Private Shared Function OffsetMultiline(multiline As MultilineEntity, distance As Single, side As String) As MultilineEntity
        If multiline.Points Is Nothing OrElse multiline.Points.Count < 2 Then Return Nothing

        ' The multiline's path is offset as a polyline, then a new multiline is built on the
        ' shifted points with the original's OffsetDistance and NumberOfLines.
        Dim polyline As New PolylineEntity(multiline.Points, False)
        Dim offsetResult As PolylineEntity = OffsetPolyline(polyline, distance, side)

        If offsetResult Is Nothing Then Return Nothing

        Dim newMultiline As New MultilineEntity(offsetResult.Points, multiline.OffsetDistance, multiline.NumberOfLines, "Center") With {
            .Layer = multiline.Layer,
            .Color = multiline.Color,
            .LineType = multiline.LineType
        }

        Return newMultiline
    End Function

    ' HELPER FUNCTIONS
    Private Shared Function CalculatePolylineOffsetVector(points As List(Of PointF), pointIndex As Integer, offsetSign As Single, distance As Single) As PointF
        ' Returns a zero vector, leaving the point where it is, when there is no segment to take a
        ' normal from.
        If points Is Nothing OrElse points.Count < 2 Then
            Return PointF.Empty
        End If

        Dim currentPoint As PointF = points(pointIndex)
        Dim avgNormalX As Single = 0
        Dim avgNormalY As Single = 0
        Dim normalCount As Integer = 0

        ' Only interior vertices have both a previous and a next segment; the first and last
        ' points take a single unit normal, so they shift perpendicular to their segment by
        ' exactly the distance.
        If pointIndex > 0 Then
            Dim prevPoint As PointF = points(pointIndex - 1)
            Dim dx1 As Single = currentPoint.X - prevPoint.X
            Dim dy1 As Single = currentPoint.Y - prevPoint.Y
            Dim length1 As Single = Math.Sqrt(dx1 * dx1 + dy1 * dy1)
            ' Zero-length segments from repeated points add no normal; if both neighbours repeat
            ' the point, normalCount stays 0 and the vertex does not move.
            If length1 > 0 Then
                Dim nx1 As Single = -dy1 / length1
                Dim ny1 As Single = dx1 / length1
                avgNormalX += nx1
                avgNormalY += ny1
                normalCount += 1
            End If
        End If

        If pointIndex < points.Count - 1 Then
            Dim nextPoint As PointF = points(pointIndex + 1)
            Dim dx2 As Single = nextPoint.X - currentPoint.X
            Dim dy2 As Single = nextPoint.Y - currentPoint.Y
            Dim length2 As Single = Math.Sqrt(dx2 * dx2 + dy2 * dy2)
            If length2 > 0 Then
                Dim nx2 As Single = -dy2 / length2
                Dim ny2 As Single = dx2 / length2
                avgNormalX += nx2
                avgNormalY += ny2
                normalCount += 1
            End If
        End If

        ' The averaged normal is divided by its squared length, so a corner moves to where both
        ' offset segments meet. At a corner going +x then +y, (0,1) and (-1,0) average to
        ' (-0.5,0.5) and become (-1,1). If the path doubles back, the normals cancel to zero and
        ' the vertex does not move.
        If normalCount > 0 Then
            avgNormalX /= normalCount
            avgNormalY /= normalCount
            Dim avgLength As Single = Math.Sqrt(avgNormalX * avgNormalX + avgNormalY * avgNormalY)
            If avgLength > 0 Then
                ' Dividing by the squared length makes the shift grow as the turn sharpens, so a
                ' path that nearly reverses pushes its corner far out.
                avgNormalX /= avgLength * avgLength
                avgNormalY /= avgLength * avgLength
            End If
        Else
            Return PointF.Empty
        End If

        Return New PointF(
            (avgNormalX * offsetSign * distance),
            (avgNormalY * offsetSign * distance)
        )
    End Function

    ''' <summary>
    ''' Left and outside return +1, which moves lines toward their counterclockwise normal, grows
    ''' circles and enlarges rectangles.
    ''' </summary>
    Private Shared Function GetOffsetSign(side As String) As Single
        ' Any unrecognised side is treated like "right"/"inside". A null side throws here, and
        ' OffsetEntity turns that into Nothing.
        Select Case side.ToLower()
            Case "left", "outside"
                Return 1.0F
            Case "right", "inside"
                Return -1.0F
            Case Else
                Return -1.0F
        End Select
    End Function

End Class
