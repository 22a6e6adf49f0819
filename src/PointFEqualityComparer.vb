Imports System.Collections.Generic
Imports System.Drawing

Public Class PointFEqualityComparer
    Implements IEqualityComparer(Of PointF)

    ''' <summary>
    ''' Each axis must differ by less than 0.001. Points 0.0005 apart on X with equal Y count as
    ''' equal.
    ''' </summary>
    Public Overloads Function Equals(x As PointF, y As PointF) As Boolean Implements IEqualityComparer(Of PointF).Equals
        ' Use a small tolerance for float comparison
        Return Math.Abs(x.X - y.X) < 0.001 AndAlso Math.Abs(x.Y - y.Y) < 0.001
    End Function

    Public Overloads Function GetHashCode(obj As PointF) As Integer Implements IEqualityComparer(Of PointF).GetHashCode
        ' Tolerance-based equality cannot be mapped to distinct buckets consistently,
        ' so all points share one hash code and Equals decides
        Return 0
    End Function
End Class
