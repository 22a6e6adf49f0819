''' <summary>
''' EqualityComparer که Entity را بر اساس مرجع (Reference) مقایسه می‌کند در HashSet استفاده می‌شود
''' و سرعت انتخاب/عملیات را با نگاشت O(1) بهبود می‌دهد.
''' </summary>
Public Class ReferenceEqualityComparer
    Implements IEqualityComparer(Of Entity)

    Public Shared ReadOnly Instance As New ReferenceEqualityComparer()

    Public Function Equals(x As Entity, y As Entity) As Boolean Implements IEqualityComparer(Of Entity).Equals
        Return Object.ReferenceEquals(x, y)
    End Function

    Public Function GetHashCode(obj As Entity) As Integer Implements IEqualityComparer(Of Entity).GetHashCode
        ' This hash ignores any GetHashCode override, matching ReferenceEquals so that distinct
        ' entities always stay distinct in sets.
        Return System.Runtime.CompilerServices.RuntimeHelpers.GetHashCode(obj)
    End Function
End Class
