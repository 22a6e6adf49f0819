Imports System.Drawing

Public Class CoordinateHelper

    ' World (Gerçek dünya) -> Screen (Ekran) dönüşümü
    Public Shared Function WorldToScreen(worldPoint As PointF, zoomLevel As Single, panOffset As PointF) As PointF
        ' Önce zoom uygula, sonra pan ekle
        Dim screenPoint As New PointF(
        worldPoint.X * zoomLevel + panOffset.X,
        worldPoint.Y * zoomLevel + panOffset.Y
    )
        ' World (10,5) at zoom 2 with pan (100,50) gives screen (120,60).
        Return screenPoint
    End Function

    ' Screen (Ekran) -> World (Gerçek dünya) dönüşümü  
    Public Shared Function ScreenToWorld(screenPoint As PointF, zoomLevel As Single, panOffset As PointF) As PointF
        ' Önce pan çıkar, sonra zoom böl
        Dim worldPoint As New PointF(
        (screenPoint.X - panOffset.X) / zoomLevel,
        (screenPoint.Y - panOffset.Y) / zoomLevel
    )
        ' This is the inverse of WorldToScreen. zoomLevel must be non-zero, because 0 gives
        ' Infinity or NaN instead of an exception.
        Return worldPoint
    End Function

End Class
