''' <summary>
''' Shared geometry types: a 2D point with a distance helper and tolerance-based equality, and a
''' drawing segment record that carries both line endpoints and arc or circle data (center, radius,
''' angles, direction), plus an IsProcessed flag that starts False.
''' </summary>
Public Module GeometryDefinitions

    Enum SegmentType
        Line
        Arc
        Circle
    End Enum

    Structure Point2D
        Public X As Double
        Public Y As Double

        Public Function DistanceTo(other As Point2D) As Double
            Return Math.Sqrt((X - other.X) ^ 2 + (Y - other.Y) ^ 2)
        End Function

        Public Overrides Function Equals(obj As Object) As Boolean
            If Not (TypeOf obj Is Point2D) Then Return False
            Dim other = CType(obj, Point2D)
            ' Each coordinate must differ by less than 0.0001, so (1, 2) and (1.00005, 2) compare
            ' equal but (1, 2) and (1.0002, 2) do not.
            Return Math.Abs(X - other.X) < 0.0001 AndAlso Math.Abs(Y - other.Y) < 0.0001
        End Function

        Public Overrides Function GetHashCode() As Integer
            ' Equals uses a tolerance, so points that compare equal must share one hash code.
            Return 0
        End Function
    End Structure

    Class DrawingSegment
        Public SegmentID As Integer
        Public Type As SegmentType
        Public Property IsProcessed As Boolean = False
        ' Standard properties
        Public StartPoint As Point2D
        Public EndPoint As Point2D

        ' Circle/Arc specific properties
        Public Center As Point2D
        Public Radius As Double
        Public StartAngle As Double
        Public EndAngle As Double
        Public Clockwise As Boolean
    End Class

End Module
