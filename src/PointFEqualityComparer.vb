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
        ' Combining hash codes of X and Y
        Return obj.X.GetHashCode() Xor obj.Y.GetHashCode()
    End Function
End Class
