''' <summary>
''' Describes one entity in generic form: a type name, style values, and shape-specific values keyed
''' by name in Data.
''' </summary>
Public Class Jalmelio2dEntity
    Public Property Type As String
    Public Property Layer As String
    Public Property Color As String
    Public Property LineType As String
    Public Property LineWeight As Single
    Public Property LineWeightIsByLayer As Boolean = True  ' Default to true for compatibility
    Public Property Data As Dictionary(Of String, Object)
End Class
