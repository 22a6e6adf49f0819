' Models a straight line segment between two world points as a drawable entity. It gives the base
' entity a bounding box, snap points, hit testing, nearest-point projection and cloning. Draw
' resolves color, pen width and dash pattern from the entity and its layer, then draws between the
' endpoints after converting them to screen space. The layer manager passed to Draw may be
' Nothing, in which case layer checks are skipped and layer defaults are used.
Imports System.Drawing.Drawing2D

Public Class LineEntity
    Inherits Entity
    Public Property StartPoint As PointF
    Public Property EndPoint As PointF
    ' Parameterless constructor for backward compatibility
    Public Sub New()
        MyBase.New()
        ' Set default values
        StartPoint = New PointF(0, 0)
        EndPoint = New PointF(10, 10)
    End Sub
    ' Constructor with parameters
    Public Sub New(startPoint As PointF, endPoint As PointF)
        ' Chains to the parameterless constructor so base setup and the defaults run first; the
        ' given points then overwrite the default endpoints.
        Me.New()
        ' Set specific values
        Me.StartPoint = startPoint
        Me.EndPoint = endPoint
    End Sub

    Protected Overrides Function ComputeBoundingBox() As RectangleF
        ' A zero-length line gets a 0.1 by 0.1 box so it never has an empty extent; a horizontal
        ' line such as (0,5)-(10,5) still gets height 0 from the general case.
        If StartPoint = EndPoint Then
            Return New RectangleF(StartPoint.X, StartPoint.Y, 0.1F, 0.1F)
        End If
        ' Using Min for the corner and Abs for the size makes the box the same whichever endpoint
        ' comes first, e.g. (10,2)-(4,8) gives corner (4,2) with size 6 by 6.
        Return New RectangleF(Math.Min(StartPoint.X, EndPoint.X), Math.Min(StartPoint.Y, EndPoint.Y), Math.Abs(EndPoint.X - StartPoint.X), Math.Abs(EndPoint.Y - StartPoint.Y))
    End Function

    ''' <summary>
    ''' Çizgiyi çizmek için özelleştirilmiş metot - Performans optimizasyonu ve WorldToScreen kullanımı ile
    ''' </summary>
    Public Overrides Sub Draw(g As Graphics, layerManager As LayerManager)
        ' The entity is skipped entirely when the layer manager says it cannot be drawn, for
        ' example on a hidden or frozen layer.
        If layerManager IsNot Nothing AndAlso Not layerManager.CanDrawEntity(Me) Then Return

        ' The layer is looked up only when both a manager and a layer name exist, so every later
        ' layer access must allow for Nothing.
        Dim layer = If(layerManager IsNot Nothing AndAlso Not String.IsNullOrEmpty(Me.Layer),
                       layerManager.GetLayerByName(Me.Layer),
                       Nothing)

        Dim lineColorToDraw = GetEffectiveColor(layerManager)
        Dim effectiveLineWeight As Single = 1.0F

        ' Without lineweight display, every line is drawn 1 pixel wide. With it, a non-positive
        ' entity weight falls back to the layer weight, or 0.25 if there is no layer. The result
        ' is scaled by 4 and floored at 1 pixel, so 0.25 gives 1.0 and 0.5 gives 2.0.
        If Form1.CurrentForm IsNot Nothing AndAlso Form1.CurrentForm.LwtDisplayEnabled Then
            Dim lwtToDisplay = If(Me.LineWeight > 0, Me.LineWeight, If(layer IsNot Nothing, layer.LineWeight, 0.25F))
            ' Daha mantıklı ölçekleme kullan - worldLineWeight'i ekran pikseline çevir
            effectiveLineWeight = Math.Max(1.0F, lwtToDisplay * 4.0F)
        End If

        Dim pStart = WorldToScreen(StartPoint)
        Dim pEnd = WorldToScreen(EndPoint)

        ' With no layer, the layer-level line type is treated as "Solid".
        Dim lineTypeForDash As String
        If layer IsNot Nothing Then
            lineTypeForDash = layer.LineType
        Else
            lineTypeForDash = "Solid"
        End If

        ' The dash pattern is built from the pen width, so dashes stay in proportion as lines get
        ' thicker.
        Dim dashPattern() As Single = GetScaledDashPattern(Me.LineType, lineTypeForDash, effectiveLineWeight)
        ' The pen comes from a shared cache keyed by color, width and pattern, and it is not
        ' disposed here.
        Dim pen = GdiResourceCache.GetPen(lineColorToDraw, effectiveLineWeight, dashPattern)
        g.DrawLine(pen, pStart, pEnd)
    End Sub

    Private Function ColorFromString(colorString As String) As Color
        If String.IsNullOrEmpty(colorString) Then Return System.Drawing.Color.Black

        If colorString.Equals("black", StringComparison.OrdinalIgnoreCase) Then
            Return System.Drawing.Color.Black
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
        ElseIf colorString.Equals("white", StringComparison.OrdinalIgnoreCase) Then
            Return System.Drawing.Color.White
        ElseIf colorString.Equals("orange", StringComparison.OrdinalIgnoreCase) Then
            Return System.Drawing.Color.Orange
        ElseIf colorString.Equals("purple", StringComparison.OrdinalIgnoreCase) Then
            Return System.Drawing.Color.Purple
        ElseIf colorString.Equals("gray", StringComparison.OrdinalIgnoreCase) OrElse
           colorString.Equals("grey", StringComparison.OrdinalIgnoreCase) Then
            Return System.Drawing.Color.Gray
        Else
            Return System.Drawing.Color.Black
        End If
    End Function

    Private Function GetDashStyleFromLayer(layer As Layer) As DashStyle
        ' Layer null ise default olarak düz hat kullan
        If layer Is Nothing Then Return DashStyle.Solid

        Return GetDashStyleFromString(layer.LineType)
    End Function

    Private Function GetDashStyleFromString(lineType As String) As DashStyle
        ' LineType null veya boş ise solid kullan
        If String.IsNullOrEmpty(lineType) Then Return DashStyle.Solid

        ' Desteklenen çizgi tipleri arasında kontrol yap
        If lineType.Equals("solid", StringComparison.OrdinalIgnoreCase) OrElse
       lineType.Equals("continuous", StringComparison.OrdinalIgnoreCase) OrElse
       lineType.Equals("düz", StringComparison.OrdinalIgnoreCase) Then
            Return DashStyle.Solid
        ElseIf lineType.Equals("dash", StringComparison.OrdinalIgnoreCase) OrElse
           lineType.Equals("dashed", StringComparison.OrdinalIgnoreCase) OrElse
           lineType.Equals("kesik", StringComparison.OrdinalIgnoreCase) Then
            Return DashStyle.Dash
        ElseIf lineType.Equals("dot", StringComparison.OrdinalIgnoreCase) OrElse
           lineType.Equals("dotted", StringComparison.OrdinalIgnoreCase) OrElse
           lineType.Equals("nokta", StringComparison.OrdinalIgnoreCase) Then
            Return DashStyle.Dot
        ElseIf lineType.Equals("dashdot", StringComparison.OrdinalIgnoreCase) OrElse
           lineType.Equals("kesiknokta", StringComparison.OrdinalIgnoreCase) Then
            Return DashStyle.DashDot
        ElseIf lineType.Equals("dashdotdot", StringComparison.OrdinalIgnoreCase) Then
            Return DashStyle.DashDotDot
        Else
            ' Bilinmeyen bir çizgi türü ise solid kullan
            Return DashStyle.Solid
        End If
    End Function
    Public Overrides Function GetSnapPoints() As List(Of PointF)
        ' Snap points are always returned in the order start, end, midpoint, so callers can rely
        ' on index 2 being the midpoint.
        Dim snapPoints As New List(Of PointF)(3)
        snapPoints.Add(StartPoint)
        snapPoints.Add(EndPoint)
        snapPoints.Add(New PointF((StartPoint.X + EndPoint.X) / 2, (StartPoint.Y + EndPoint.Y) / 2))
        Return snapPoints
    End Function

    Public Overrides Function IsPointOnEntity(point As PointF, tolerance As Single) As Boolean
        Return IsPointNearLine(point, StartPoint, EndPoint, tolerance)
    End Function

    ''' <summary>
    ''' Projects the point onto the segment. The parameter t is the normalized dot product, clamped
    ''' to 0..1 so the result never leaves the segment.
    ''' </summary>
    Public Overrides Function GetNearestPoint(point As PointF) As PointF
        Dim dx As Single = EndPoint.X - StartPoint.X
        Dim dy As Single = EndPoint.Y - StartPoint.Y
        Dim lengthSquared As Single = dx * dx + dy * dy
        ' A near-zero length would make the division below blow up, so a degenerate line just
        ' returns its start point.
        If lengthSquared < 0.0001F Then Return StartPoint
        Dim t As Single = ((point.X - StartPoint.X) * dx + (point.Y - StartPoint.Y) * dy) / lengthSquared
        ' Example with line (0,0)-(10,0): point (4,3) gives t=40/100=0.4 and result (4,0). Point
        ' (15,2) gives t=1.5, which is clamped to 1, giving (10,0).
        t = Math.Max(0, Math.Min(1, t))
        Return New PointF(StartPoint.X + t * dx, StartPoint.Y + t * dy)
    End Function

    Public Overrides Function Clone() As Entity
        ' The geometry goes through the constructor. Style and state are copied afterwards,
        ' including selection and visibility, so the clone starts out looking like the original.
        Dim lineClone As New LineEntity(StartPoint, EndPoint)
        lineClone.Layer = Me.Layer
        lineClone.Color = Me.Color
        lineClone.LineType = Me.LineType
        lineClone.LineWeight = Me.LineWeight
        lineClone.LineWeightIsByLayer = Me.LineWeightIsByLayer
        lineClone.LineTypeScale = Me.LineTypeScale
        lineClone.IsSelected = Me.IsSelected
        lineClone.IsVisible = Me.IsVisible
        Return lineClone
    End Function

End Class
