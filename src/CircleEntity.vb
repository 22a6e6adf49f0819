' Circle entity defined by a world-space center and radius. It supplies the drawing, bounding box,
' snapping, hit testing, nearest-point and cloning behavior that the Entity base class overrides
' require. Draw maps the center and one edge point to screen to get a pixel radius. It then
' resolves color, pen width and dash pattern through the layer manager and takes its pens from
' WelveZa.GdiResourceCache. All geometric members read the same CenterPoint and Radius properties.
Imports System.Drawing.Drawing2D

Public Class CircleEntity
    Inherits Entity

    Property CenterPoint As PointF
    Property Radius As Single

    ''' <summary>
    ''' Shared 4-on, 3-off dash pattern used for the red outline of a selected circle.
    ''' </summary>
    Private Shared ReadOnly _highlightDashPattern As Single() = New Single() {4, 3}

    Public Sub New()
        CenterPoint = New PointF(0, 0)
        Radius = 10
    End Sub

    Public Sub New(ByVal centerPoint As PointF, ByVal radius As Single)
        Me.New()
        Me.CenterPoint = centerPoint
        Me.Radius = radius
    End Sub

    ''' <summary>
    ''' For center (10, 10) and radius 5 the box is X 5, Y 5, width 10, height 10. A radius of zero
    ''' or less is first written back to Radius as 0.1, so the box always has a size.
    ''' </summary>
    Protected Overrides Function ComputeBoundingBox() As RectangleF
        ' Yarıçapı 0 veya negatifse minimum değer jalmelio
        If Radius <= 0 Then Radius = 0.1F

        Return New RectangleF(
            CenterPoint.X - Radius,
            CenterPoint.Y - Radius,
            Radius * 2,
            Radius * 2
        )
    End Function

    Public Overrides Sub Draw(ByVal g As Graphics, ByVal layerManager As LayerManager)
        If layerManager Is Nothing OrElse CurrentForm Is Nothing Then Exit Sub
        If Not layerManager.CanDrawEntity(Me) Then Exit Sub
        Dim center As PointF = WorldToScreen(CenterPoint)
        Dim edge As PointF = WorldToScreen(New PointF(CenterPoint.X + Radius, CenterPoint.Y))
        ' The pixel radius is the horizontal screen distance from the projected center to the
        ' projected point one radius to its right, so it follows the current zoom.
        Dim rPx As Single = Math.Abs(edge.X - center.X)
        ' Circles under 0.4 px are not drawn unless selected, so a selection highlight still
        ' appears at any zoom.
        If rPx < 0.4F AndAlso Not IsSelected Then Exit Sub

        ' 1. Önce gerçek katmanı bul
        Dim actualLayer As Layer = Nothing
        If Not String.IsNullOrEmpty(Me.Layer) Then
            actualLayer = layerManager.GetLayerByName(Me.Layer)
        End If
        If actualLayer Is Nothing Then
            actualLayer = layerManager.AktifKatman
        End If

        ' 2. Etkin renk, kalınlık ve çizgi tipini belirle
        Dim effectiveColor = GetEffectiveColor(layerManager)
        Dim effectiveLineWeight = GetDrawPenWidth(layerManager)
        ' With no layer at all, the layer line type falls back to "Solid" before being combined
        ' with the entity's own LineType and the pen width.
        Dim drawingLayerLineType = If(actualLayer IsNot Nothing, actualLayer.LineType, "Solid")
        Dim scaledPattern = GetScaledDashPattern(LineType, drawingLayerLineType, effectiveLineWeight)
        Dim pen = WelveZa.GdiResourceCache.GetPen(effectiveColor, effectiveLineWeight, scaledPattern)
        ' The diameter is at least 1 px, so a selected circle with a radius of 0.3 px still draws
        ' with a 1 px box.
        Dim diameterPx As Single = Math.Max(1.0F, rPx * 2.0F)
        g.DrawEllipse(pen, center.X - rPx, center.Y - rPx, diameterPx, diameterPx)

        ' Eğer seçiliyse kırmızı ve kesikli çiz
        If IsSelected Then
            Dim selectedPen = WelveZa.GdiResourceCache.GetPen(System.Drawing.Color.Red, effectiveLineWeight + 2, _highlightDashPattern)
            g.DrawEllipse(selectedPen, center.X - rPx, center.Y - rPx, diameterPx, diameterPx)
        End If
    End Sub

    ''' <summary>
    ''' Verilen renk isminden Color nesnesi oluşturur.
    ''' </summary>
    ''' <param name="colorString">Renk ismi (örn: "black", "white")</param>
    ''' <returns>Color nesnesi</returns>
    Private Function ColorFromString(colorString As String) As Color
        If String.IsNullOrEmpty(colorString) Then
            Return System.Drawing.Color.Black ' Varsayılan renk
        End If

        ' İngilizce renk isimlerini standart Color nesnesine çevir
        If colorString.Equals("black", StringComparison.OrdinalIgnoreCase) Then
            Return System.Drawing.Color.Black
        ElseIf colorString.Equals("white", StringComparison.OrdinalIgnoreCase) Then
            Return System.Drawing.Color.White
        ElseIf colorString.Equals("red", StringComparison.OrdinalIgnoreCase) Then
            Return System.Drawing.Color.Red
        ElseIf colorString.Equals("green", StringComparison.OrdinalIgnoreCase) Then
            Return System.Drawing.Color.Green
        ElseIf colorString.Equals("blue", StringComparison.OrdinalIgnoreCase) Then
            Return System.Drawing.Color.Blue
        ElseIf colorString.Equals("yellow", StringComparison.OrdinalIgnoreCase) Then
            Return System.Drawing.Color.Yellow
        ElseIf colorString.Equals("cyan", StringComparison.OrdinalIgnoreCase) Then
            Return System.Drawing.Color.Cyan
        ElseIf colorString.Equals("magenta", StringComparison.OrdinalIgnoreCase) Then
            Return System.Drawing.Color.Magenta
        ElseIf colorString.Equals("orange", StringComparison.OrdinalIgnoreCase) Then
            Return System.Drawing.Color.Orange
        ElseIf colorString.Equals("purple", StringComparison.OrdinalIgnoreCase) Then
            Return System.Drawing.Color.Purple
        ElseIf colorString.Equals("gray", StringComparison.OrdinalIgnoreCase) OrElse
               colorString.Equals("grey", StringComparison.OrdinalIgnoreCase) Then
            Return System.Drawing.Color.Gray
        Else
            ' Bilinmeyen renk için varsayılan
            Return System.Drawing.Color.Black
        End If
    End Function

    ''' <summary>
    ''' The order is fixed: the center, then the points one radius along +X, -X, +Y and -Y. Center
    ''' (0, 0) and radius 2 give (0,0), (2,0), (-2,0), (0,2), (0,-2).
    ''' </summary>
    Public Overrides Function GetSnapPoints() As List(Of PointF)
        Dim snaps As New List(Of PointF)(5)
        snaps.Add(CenterPoint)
        snaps.Add(New PointF(CenterPoint.X + Radius, CenterPoint.Y))
        snaps.Add(New PointF(CenterPoint.X - Radius, CenterPoint.Y))
        snaps.Add(New PointF(CenterPoint.X, CenterPoint.Y + Radius))
        snaps.Add(New PointF(CenterPoint.X, CenterPoint.Y - Radius))
        Return snaps
    End Function

    ''' <summary>
    ''' Only a ring around the outline counts. Radius 10 with tolerance 2 accepts a point 11 from
    ''' the center but rejects the center itself.
    ''' </summary>
    Public Overrides Function IsPointOnEntity(ByVal point As PointF, ByVal tolerance As Single) As Boolean
        ' Merkez ile fare noktasının uzaklığı ≈ Radius
        Dim distCenter As Single = CalculateDistance(point, CenterPoint)
        Return (Math.Abs(distCenter - Radius) <= tolerance)
    End Function

    ''' <summary>
    ''' Projects radially. Center (0, 0), radius 5 and point (6, 8) give the unit direction (0.6,
    ''' 0.8) and the result (3, 4).
    ''' </summary>
    Public Overrides Function GetNearestPoint(ByVal point As PointF) As PointF
        ' Çember üzerindeki en yakın noktayı bulmak için:
        ' 1. Önce noktanın merkeze göre yönünü bul
        Dim dx As Single = point.X - CenterPoint.X
        Dim dy As Single = point.Y - CenterPoint.Y
        Dim length As Single = CSng(Math.Sqrt(dx * dx + dy * dy))
        If length < 0.0001F Then
            ' Neredeyse merkezde => başka bir nokta seç
            Return New PointF(CenterPoint.X + Radius, CenterPoint.Y)
        End If

        ' 2. Aynı yönde, merkeze radius uzaklıkta bir nokta
        Dim nx As Single = dx / length
        Dim ny As Single = dy / length
        Dim nearestX As Single = CenterPoint.X + nx * Radius
        Dim nearestY As Single = CenterPoint.Y + ny * Radius

        Return New PointF(nearestX, nearestY)
    End Function

    ''' <summary>
    ''' Unlike the break and divide pieces, the clone also copies IsSelected.
    ''' </summary>
    Public Overrides Function Clone() As Entity
        Dim ce As New CircleEntity(CenterPoint, Radius)
        ce.Layer = Layer
        ce.Color = Color
        ce.LineType = LineType
        ce.LineWeight = LineWeight
        ce.LineWeightIsByLayer = LineWeightIsByLayer
        ce.LineTypeScale = LineTypeScale
        ce.IsSelected = IsSelected
        ce.IsVisible = IsVisible
        Return ce
    End Function


End Class
