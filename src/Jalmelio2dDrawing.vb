''' <summary>
''' Holds a whole drawing as plain properties: header settings with defaults, with CreatedAt stamped
''' in local time at construction, plus layer, text style and entity lists that start empty.
''' </summary>
Public Class Jalmelio2dDrawing
    Public Property Version As String = "1.0"
    Public Property CreatedAt As String = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss")
    Public Property Units As String = "Meters"
    Public Property ActiveLayer As String = "0"
    Public Property ActiveTextStyleName As String = "Standart"

    ' Layer list
    Public Property Layers As New List(Of Jalmelio2dLayer)

    ' TextStyle list
    Public Property TextStyles As New List(Of TextStyle)

    ' Entity list
    Public Property Entities As New List(Of Jalmelio2dEntity)
End Class
