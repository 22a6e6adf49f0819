''' <summary>
''' مستطیل برای نمایش کادر انتخاب، پنجره و عناصر مستطیلی.
''' نمایش بر اساس نوع خط و رنگ دلخواه، پشتیبانی از انتخاب و پنجرهٔ تعاملی.
''' </summary>
Public Class RectangleEntity
    Inherits Entity

    ' 1. چهار ضلع مستطیل به صورت پارامتریک: Left, Top, Width, Height
    Public Property WorldRect As RectangleF   ' مختصات گوشه و اندازه در دنیا
    ' 2. نقطه شروع اصلی مستطیل
    Public Property OriginalStartPoint As PointF

    ''' <summary>
    ''' One shared pattern is used for the highlight, so it must not be modified in place.
    ''' </summary>
    Private Shared ReadOnly _highlightDashPattern() As Single = {4.0F, 3.0F}

    Public ReadOnly Property X As Single
        Get
            Return WorldRect.X
        End Get
    End Property
    Public ReadOnly Property Y As Single
        Get
            Return WorldRect.Y
        End Get
    End Property
    Public ReadOnly Property Width As Single
        Get
            Return WorldRect.Width
        End Get
    End Property
    Public ReadOnly Property Height As Single
        Get
            Return WorldRect.Height
        End Get
    End Property
    Public ReadOnly Property StartPoint As PointF
        Get
            Dim p As New PointF(WorldRect.X, WorldRect.Y)
            Return p
        End Get
    End Property
    Public ReadOnly Property EndPoint As PointF
        Get
            Dim p As New PointF(WorldRect.X + WorldRect.Width, WorldRect.Y + WorldRect.Height)
            Return p
        End Get
    End Property

    Public Sub New()
        ' مستطیل پیش‌فرض: مختصات (0,0)، عرض 10، ارتفاع 10
        WorldRect = New RectangleF(0, 0, 10, 10)
        OriginalStartPoint = New PointF(0, 0)
    End Sub

    Public Sub New(worldRect As RectangleF)
        Me.WorldRect = worldRect
        OriginalStartPoint = New PointF(worldRect.X, worldRect.Y)
    End Sub

    Protected Overrides Function ComputeBoundingBox() As RectangleF
        Return WorldRect
    End Function


    ''' <summary>
    ''' رسم مستطیل:
    ''' ابتدا مختصات دنیا به فضای صفحه تبدیل می‌شود؛
    ''' سپس کادر خطی با Pen رسم می‌گردد.
    ''' </summary>
    Public Overrides Sub Draw(ByVal g As System.Drawing.Graphics, ByVal layerManager As LayerManager)
        If layerManager IsNot Nothing AndAlso Not layerManager.CanDrawEntity(Me) Then Exit Sub
        If CurrentForm Is Nothing Then Exit Sub

        ' تبدیل به فضای صفحه
        Dim topLeft = WorldToScreen(New PointF(WorldRect.X, WorldRect.Y))
        Dim bottomRight = WorldToScreen(New PointF(WorldRect.X + WorldRect.Width, WorldRect.Y + WorldRect.Height))
        ' Corners are normalized with Min and Abs so DrawRectangle always gets a non-negative
        ' width and height, whatever orientation the screen mapping gives.
        Dim left = Math.Min(topLeft.X, bottomRight.X)
        Dim top = Math.Min(topLeft.Y, bottomRight.Y)
        Dim w = Math.Abs(bottomRight.X - topLeft.X)
        Dim h = Math.Abs(bottomRight.Y - topLeft.Y)
        ' Tiny unselected rectangles are skipped, but a selected one is always drawn so its
        ' highlight stays visible at any zoom.
        If w < 0.4F AndAlso h < 0.4F AndAlso Not IsSelected Then Exit Sub

        Dim effColor = GetEffectiveColor(layerManager)
        Dim effLineWeight = GetDrawPenWidth(layerManager)

        ' اگر بخواهید الگوی خط (Dash Pattern) دقیق بر اساس نوع خط اعمال شود:
        Dim finalLineType As String = "Solid"
        ' The layer's line type is used only when a manager, a layer name and a matching layer all
        ' exist; otherwise "Solid" is passed.
        If layerManager IsNot Nothing AndAlso Not String.IsNullOrEmpty(Me.Layer) Then
            Dim ly As Layer = layerManager.GetLayerByName(Me.Layer)
            If ly IsNot Nothing Then
                finalLineType = ly.LineType
            End If
        End If

        ' Both the entity's own line type and the layer's line type are passed, scaled by the
        ' final pen width.
        Dim dashPattern() As Single = GetScaledDashPattern(Me.LineType, finalLineType, effLineWeight)
        Dim pen As Pen = GdiResourceCache.GetPen(effColor, effLineWeight, dashPattern)

        ' رسم مستطیل بدون پر کردن (فقط حاشیه)
        g.DrawRectangle(pen, left, top, Math.Max(0.5F, w), Math.Max(0.5F, h))

        ' اگر انتخاب شده باشد هایلایت اضافی
        If IsSelected Then
            ' The red dashed overlay is 2 units wider than the base pen so it shows around the
            ' normal outline.
            Dim overlayPen As Pen = GdiResourceCache.GetPen(System.Drawing.Color.Red, effLineWeight + 2.0F, _highlightDashPattern)
            g.DrawRectangle(overlayPen, left, top, Math.Max(0.5F, w), Math.Max(0.5F, h))
        End If
    End Sub


    ''' <summary>
    ''' بازگرداندن نقاط اسنپ:
    ''' گوشه‌های چهارگانه و نقطهٔ میانی هر ضلع.
    ''' </summary>
    Public Overrides Function GetSnapPoints() As List(Of PointF)
        Dim r As RectangleF = WorldRect
        Dim leftX As Single = r.X
        Dim topY As Single = r.Y
        Dim rightX As Single = r.X + r.Width
        Dim bottomY As Single = r.Y + r.Height
        Dim midX As Single = r.X + r.Width / 2.0F
        Dim midY As Single = r.Y + r.Height / 2.0F

        ' Four corners come first (TL, TR, BR, BL), then the midpoints of the top, right, bottom
        ' and left edges. For example, a rect of (0,0,10,4) gives midpoints (5,0), (10,2), (5,4)
        ' and (0,2).
        Dim pts As New List(Of PointF)(8)
        ' گوشه‌ها
        pts.Add(New PointF(leftX, topY))
        pts.Add(New PointF(rightX, topY))
        pts.Add(New PointF(rightX, bottomY))
        pts.Add(New PointF(leftX, bottomY))
        ' میانی هر ضلع
        pts.Add(New PointF(midX, topY))
        pts.Add(New PointF(rightX, midY))
        pts.Add(New PointF(midX, bottomY))
        pts.Add(New PointF(leftX, midY))

        Return pts
    End Function

    ''' <summary>
    ''' نزدیک‌ترین نقطه روی ۴ ضلع مستطیل (نه فقط گوشه‌ها)
    ''' </summary>
    Public Overrides Function GetNearestPoint(point As PointF) As PointF
        Dim r As RectangleF = WorldRect
        Dim pTL As New PointF(r.Left, r.Top)
        Dim pTR As New PointF(r.Right, r.Top)
        Dim pBR As New PointF(r.Right, r.Bottom)
        Dim pBL As New PointF(r.Left, r.Bottom)

        ' ضلع بالایی
        Dim nearestPt As PointF = GetNearestPointOnSegment(point, pTL, pTR)
        Dim nearestDist As Single = DistSq(point, nearestPt)

        ' ضلع راست
        Dim ptRight As PointF = GetNearestPointOnSegment(point, pTR, pBR)
        Dim distRight As Single = DistSq(point, ptRight)
        ' The strict < means a tie keeps the earlier edge, tested in the order top, right, bottom,
        ' left.
        If distRight < nearestDist Then nearestDist = distRight : nearestPt = ptRight

        ' ضلع پایین
        Dim ptBottom As PointF = GetNearestPointOnSegment(point, pBR, pBL)
        Dim distBottom As Single = DistSq(point, ptBottom)
        If distBottom < nearestDist Then nearestDist = distBottom : nearestPt = ptBottom

        ' ضلع چپ
        Dim ptLeft As PointF = GetNearestPointOnSegment(point, pBL, pTL)
        Dim distLeft As Single = DistSq(point, ptLeft)
        If distLeft < nearestDist Then nearestPt = ptLeft

        Return nearestPt
    End Function

    ''' <summary>
    ''' Squared distance skips the square root and still ranks points correctly.
    ''' </summary>
    Private Shared Function DistSq(a As PointF, b As PointF) As Single
        Dim dx As Single = a.X - b.X
        Dim dy As Single = a.Y - b.Y
        Return dx * dx + dy * dy
    End Function

    Private Shared Function GetNearestPointOnSegment(point As PointF, p1 As PointF, p2 As PointF) As PointF
        Dim dx As Single = p2.X - p1.X
        Dim dy As Single = p2.Y - p1.Y
        Dim lenSq As Single = dx * dx + dy * dy
        ' A zero-length edge, from zero width or height, returns its start point and avoids
        ' dividing by zero.
        If lenSq < 0.0001F Then Return p1
        ' Projection onto the edge. For example, with p1=(0,0), p2=(10,0) and point (4,3), t =
        ' 40/100 = 0.4, giving (4,0).
        Dim t As Single = ((point.X - p1.X) * dx + (point.Y - p1.Y) * dy) / lenSq
        ' Clamping t to 0..1 keeps the result on the edge itself and not its extension.
        If t < 0 Then t = 0
        If t > 1 Then t = 1
        Return New PointF(p1.X + t * dx, p1.Y + t * dy)
    End Function

    ''' <summary>
    ''' کلون کامل با انتقال تمام خصوصیات
    ''' </summary>
    Public Overrides Function Clone() As Entity
        ' The constructor sets OriginalStartPoint from the rect corner; the With block then
        ' overwrites it with this entity's value. IsSelected is copied too.
        Dim copy As New RectangleEntity(Me.WorldRect) With {.Layer = Me.Layer,
                                                            .Color = Me.Color,
                                                            .LineType = Me.LineType,
                                                            .LineWeight = Me.LineWeight,
                                                            .LineWeightIsByLayer = Me.LineWeightIsByLayer,
                                                            .LineTypeScale = Me.LineTypeScale,
                                                            .IsSelected = Me.IsSelected,
                                                            .IsVisible = Me.IsVisible,
                                                            .OriginalStartPoint = Me.OriginalStartPoint}
        Return copy
    End Function

    ''' <summary>
    ''' بررسی نزدیک بودن نقطهٔ ورودی به مستطیل:
    ''' نقطه به یکی از چهار ضلع به فاصلهٔ &lt;= tolerance باشد.
    ''' </summary>
    Public Overrides Function IsPointOnEntity(point As PointF, tolerance As Single) As Boolean
        Dim r = WorldRect
        ' ابتدا نقطه باید در محدودهٔ کلی باشد (با تولرانس)
        If point.X < r.Left - tolerance OrElse point.X > r.Right + tolerance Then Return False
        If point.Y < r.Top - tolerance OrElse point.Y > r.Bottom + tolerance Then Return False

        ' چک ضلع بالا
        Dim distTop = Math.Abs(point.Y - r.Top)
        ' چک ضلع پایین
        Dim distBottom = Math.Abs(point.Y - r.Bottom)
        ' چک ضلع چپ
        Dim distLeft = Math.Abs(point.X - r.Left)
        ' چک ضلع راست
        Dim distRight = Math.Abs(point.X - r.Right)

        ' اگر به یکی از اضلاع نزدیک باشد
        If distTop <= tolerance AndAlso point.X >= r.Left - tolerance AndAlso point.X <= r.Right + tolerance Then Return True
        If distBottom <= tolerance AndAlso point.X >= r.Left - tolerance AndAlso point.X <= r.Right + tolerance Then Return True
        If distLeft <= tolerance AndAlso point.Y >= r.Top - tolerance AndAlso point.Y <= r.Bottom + tolerance Then Return True
        If distRight <= tolerance AndAlso point.Y >= r.Top - tolerance AndAlso point.Y <= r.Bottom + tolerance Then Return True

        Return False
    End Function

    ''' <summary>
    ''' Explode: شکستن مستطیل به ۴ خط مجزا (Entity های جدید) بر پایهٔ چهار ضلع.
    ''' خطوط حاصل لایه و خصوصیات رنگ و نوع خط مستطیل اصلی را به ارث می‌برند.
    ''' </summary>
    Public Function Explode() As List(Of Entity)
        Dim results As New List(Of Entity)(4)
        Dim r As RectangleF = WorldRect
        ' An empty rectangle yields an empty list, not four lines.
        If r.IsEmpty Then Return results

        ' چهار گوشه
        Dim p1 As PointF = New PointF(r.Left, r.Top)
        Dim p2 As PointF = New PointF(r.Right, r.Top)
        Dim p3 As PointF = New PointF(r.Right, r.Bottom)
        Dim p4 As PointF = New PointF(r.Left, r.Bottom)

        Dim cornerList() As PointF = {p1, p2, p3, p4}
        For i As Integer = 0 To 3
            Dim s As PointF = cornerList(i)
            ' Mod 4 wraps the last edge from p4 back to p1, giving top, right, bottom and left in
            ' that order.
            Dim e As PointF = cornerList((i + 1) Mod 4)
            ' Unlike Clone, IsSelected is not carried over to the new lines.
            Dim lineEntity As New LineEntity(s, e) With {.Layer = Me.Layer,
                                                        .Color = Me.Color,
                                                        .LineType = Me.LineType,
                                                        .LineWeight = Me.LineWeight,
                                                        .LineWeightIsByLayer = Me.LineWeightIsByLayer,
                                                        .LineTypeScale = Me.LineTypeScale,
                                                        .IsVisible = Me.IsVisible}
            results.Add(lineEntity)
        Next

        Return results
    End Function
End Class
