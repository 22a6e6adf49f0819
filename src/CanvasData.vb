''' <summary>
''' Holds two string lists, one of entity data and one of layer data.
''' </summary>
Public Class CanvasData
    Public Property EntitiesData As List(Of String)
    Public Property LayersData As List(Of String)
End Class
