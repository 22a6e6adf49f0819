''' <summary>
''' Hesaplama araçları - Alan hesaplama
''' </summary>
Public Class AreaCalculator

    ''' <summary>
    ''' Alan hesapla (test sonuçlarıyla)
    ''' </summary>
    Public Shared Function CalculateArea(entities As List(Of Entity)) As Dictionary(Of String, Object)
        ' Each entity is measured by CalculateEntityArea, and only positive results are summed and
        ' listed, so unsupported types and shapes with fewer than three points drop out.
        Dim totalArea As Double = 0
        Dim areaDetails As New List(Of String)

        For Each ent In entities
            Dim area As Double = CalculateEntityArea(ent)
            If area > 0 Then
                totalArea += area
                ' The label is the type name with "Entity" removed, plus two decimals; a circle of
                ' radius 1 gives "Circle: 3.14".
                areaDetails.Add(String.Format("{0}: {1:F2}", ent.GetType().Name.Replace("Entity", ""), area))
            End If
        Next

        Dim result As New Dictionary(Of String, Object)
        result.Add("TotalArea", totalArea)
        result.Add("AreaDetails", areaDetails)
        ' EntityCount counts every input entity, including those that added no area.
        result.Add("EntityCount", entities.Count)

        Return result
    End Function

    ''' <summary>
    ''' Tek varlık alan hesapla
    ''' </summary>
    Private Shared Function CalculateEntityArea(ent As Entity) As Double
        If TypeOf ent Is RectangleEntity Then
            Dim rect As RectangleEntity = CType(ent, RectangleEntity)
            Return rect.WorldRect.Width * rect.WorldRect.Height

        ElseIf TypeOf ent Is CircleEntity Then
            Dim circle As CircleEntity = CType(ent, CircleEntity)
            Return Math.PI * circle.Radius * circle.Radius

        ElseIf TypeOf ent Is PolylineEntity Then
            ' Polylines and multilines are measured as closed polygons, with the last point joined
            ' back to the first.
            Dim pl As PolylineEntity = CType(ent, PolylineEntity)
            ' Calculate area using shoelace formula
            Return CalculatePolygonArea(pl.Points)

        ElseIf TypeOf ent Is MultilineEntity Then
            Dim ml As MultilineEntity = CType(ent, MultilineEntity)
            Return CalculatePolygonArea(ml.Points)
        End If

        Return 0
    End Function

    ''' <summary>
    ''' Çokgen alanı hesapla (Shoelace Formula)
    ''' </summary>
    Private Shared Function CalculatePolygonArea(points As List(Of PointF)) As Double
        If points.Count < 3 Then Return 0

        Dim area As Double = 0
        ' j starts at the last index so the first edge is (last, first), which closes the polygon.
        Dim j As Integer = points.Count - 1

        For i As Integer = 0 To points.Count - 1
            ' The sum of (xj+xi)(yj−yi) is twice the signed area; for the unit square
            ' (0,0),(1,0),(1,1),(0,1) the terms are 0, 0, −2 and 0, so the area is |−2/2| = 1.
            area += (points(j).X + points(i).X) * (points(j).Y - points(i).Y)
            j = i
        Next

        ' Abs makes the result the same for clockwise and counterclockwise point order.
        Return Math.Abs(area / 2)
    End Function

End Class
