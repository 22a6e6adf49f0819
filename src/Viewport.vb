''' <summary>
''' Maps between world coordinates and screen pixels using the world point shown at the view's
''' center, a pixels-per-world-unit scale and the view size, with world Y pointing up and screen Y
''' pointing down. The zoom, pan and fit methods change only the center and scale, so each
''' conversion made after them reflects the new view. ViewSize should be set to the real drawing
''' size first, or the 800x600 default is used.
''' </summary>
Public Class Viewport
    Private _worldCenter As PointF = New PointF(0, 0)
    Private _scale As Single = 1.0F
    Private _viewSize As Size = New Size(800, 600) ' تنظیم اندازه پیش‌فرض
    Public Property WorldCenter As PointF
        Get
            Return _worldCenter
        End Get
        Set(value As PointF)
            _worldCenter = value
        End Set
    End Property
    Public Property Scale As Single
        Get
            Return _scale
        End Get
        Set(value As Single)
            ' جلوگیری از مقادیر نامعتبر
            _scale = Math.Max(0.0001F, Math.Min(100000.0F, value))
        End Set
    End Property
    Public Property ViewSize As Size
        Get
            Return _viewSize
        End Get
        Set(value As Size)
            _viewSize = value
        End Set
    End Property
    ' --- تبدیل Worldا Screen ---

    Public Function WorldToScreen(worldPoint As PointF) As PointF
        ' Example: center (0, 0), scale 2 and an 800x600 view put world (10, 5) at screen (420,
        ' 290); Y is subtracted because screen Y grows downward.
        Dim screenPoint As New PointF(
            CSng((worldPoint.X - _worldCenter.X) * _scale + _viewSize.Width / 2.0F),
            CSng((_viewSize.Height / 2.0F) - (worldPoint.Y - _worldCenter.Y) * _scale))

        Return screenPoint
    End Function
    Public Function ScreenToWorld(screenPoint As PointF) As PointF
        ' Inverse of WorldToScreen: with the same view, screen (420, 290) returns world (10, 5).
        Dim worldPoint As New PointF(
            CSng((screenPoint.X - _viewSize.Width / 2.0F) / _scale + _worldCenter.X),
            CSng(_worldCenter.Y - (screenPoint.Y - _viewSize.Height / 2.0F) / _scale))

        Return worldPoint
    End Function
    ' --- محاسبه Viewport ---

    Public Function GetVisibleWorldBounds() As RectangleF
        If _scale <= 0 OrElse _viewSize.Width <= 0 OrElse _viewSize.Height <= 0 Then
            Return RectangleF.Empty
        End If

        Dim tl = ScreenToWorld(New PointF(0, 0))
        Dim br = ScreenToWorld(New PointF(_viewSize.Width, _viewSize.Height))

        ' The top-left screen corner maps to the largest world Y, so min and max reorder the
        ' corners into a rectangle with positive size.
        Dim minX = Math.Min(tl.X, br.X)
        Dim maxX = Math.Max(tl.X, br.X)
        Dim minY = Math.Min(tl.Y, br.Y)
        Dim maxY = Math.Max(tl.Y, br.Y)

        Return New RectangleF(minX, minY, maxX - minX, maxY - minY)
    End Function
    ' --- تغییر زوم ---
    Public Sub ZoomAtPoint(zoomCenterWorld As PointF, factor As Single)
        If factor <= 0 Then Return

        Dim oldScale = _scale
        Dim newScale = _scale * factor
        ' This clamp (0.001 to 50000) is applied here directly, not through the Scale setter's
        ' range.
        newScale = Math.Max(0.001F, Math.Min(50000.0F, newScale))

        If Math.Abs(newScale - oldScale) < 0.00001F Then Return

        _scale = newScale

        ' Keeps zoomCenterWorld at the same screen spot: with center 0, zooming at x = 10 by a
        ' factor of 2 moves the center to 10 - 10 * 0.5 = 5.
        _worldCenter.X = zoomCenterWorld.X - (zoomCenterWorld.X - _worldCenter.X) * (oldScale / _scale)
        _worldCenter.Y = zoomCenterWorld.Y - (zoomCenterWorld.Y - _worldCenter.Y) * (oldScale / _scale)

    End Sub
    ' --- جابه‌جایی (Pan) ---
    Public Sub Pan(deltaScreenX As Single, deltaScreenY As Single)
        ' Dragging right by deltaScreenX pixels moves the center left by deltaScreenX / scale
        ' world units; Y uses the opposite sign because screen Y points down.
        _worldCenter.X -= deltaScreenX / _scale
        _worldCenter.Y += deltaScreenY / _scale
    End Sub
    Public Sub ZoomIn()
        ZoomAtPoint(_worldCenter, 1.25F)
    End Sub
    Public Sub ZoomOut()
        ZoomAtPoint(_worldCenter, 0.8F)
    End Sub
    Public Sub ZoomToExtents(minX As Single, minY As Single, maxX As Single, maxY As Single)
        ' اگر ViewSize معتبر نیست، از مقدار پیش‌فرض تنظیم کن
        If _viewSize.Width <= 10 OrElse _viewSize.Height <= 10 Then
            _viewSize = New Size(800, 600) ' fallback
        End If

        ' The 0.1 floor avoids dividing by zero when the extents collapse to a single point or a
        ' straight line.
        Dim width = Math.Max(0.1F, maxX - minX)
        Dim height = Math.Max(0.1F, maxY - minY)

        _worldCenter.X = (minX + maxX) / 2.0F
        _worldCenter.Y = (minY + maxY) / 2.0F

        ' Fits the extents into 85% of the view: extents of 100 by 50 in an 800x600 view give
        ' scaleX 6.8 and scaleY 10.2, so the smaller value, 6.8, is used.
        Dim scaleX = (_viewSize.Width * 0.85F) / width
        Dim scaleY = (_viewSize.Height * 0.85F) / height
        _scale = Math.Min(scaleX, scaleY)

        ' جلوگیری از scale نامعتبر (0 یا NaN یا خیلی بزرگ)
        If Single.IsNaN(_scale) OrElse Single.IsInfinity(_scale) OrElse _scale <= 0.0001F Then
            _scale = 1.0F
        ElseIf _scale > 10000.0F Then
            _scale = 10000.0F
        End If
    End Sub

    Public Overrides Function ToString() As String
        Return $"Viewport: Center({_worldCenter.X:F2}, {_worldCenter.Y:F2}), Scale:{_scale:F2}"
    End Function
    Public Sub SetOriginToBottomLeft()
        If _scale <= 0 OrElse _viewSize.Width <= 0 OrElse _viewSize.Height <= 0 Then Return

        ' Places world (0, 0) at the screen's bottom-left pixel (0, Height) and keeps the current
        ' scale.
        Dim newCenterX = (_viewSize.Width / (2.0F * _scale))
        Dim newCenterY = (_viewSize.Height / (2.0F * _scale))

        _worldCenter = New PointF(newCenterX, newCenterY)
    End Sub

End Class
