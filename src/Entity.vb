Imports System.Drawing.Drawing2D

''' <summary>
''' Base class for all drawing entities (lines, circles, rectangles, etc.)
''' Each entity has properties for layer, color, line type and line weight.
''' Entities are drawn by overriding the Draw(g, layerManager) method.
''' Snap points are defined by overriding the GetSnapPoints() method.
''' </summary>
Public MustInherit Class Entity

    ''' <summary>
    ''' Public, static reference to a Form1 instance.
    ''' </summary>
    Public Shared CurrentForm As Form1 = Nothing

    ' --- Katman Adı (String referansı) ---
    Public Property Layer As String
    ''' <summary>
    ''' Varlık rengi.
    ''' "ByLayer" ve "ByBlock" değerleri, nesnenin ait olduğu katmanın renginden alınır.
    ''' </summary>
    Public Property Color As String ' "ByLayer", "ByBlock", or a color name
    Public Property LineType As String ' "ByLayer", "ByBlock", or a line type name
    ''' <summary>
    ''' Çizgi kalınlığı.
    ''' </summary>
    Public Property LineWeight As Single

    ''' <summary>
    ''' When True (default for all entities), the stroke width is driven by the
    ''' assigned Layer's LineWeight. When False, the entity carries its own
    ''' LineWeight.
    ''' </summary>
    Public Property LineWeightIsByLayer As Boolean = True

    Public Property IsSelected As Boolean
    Public Property IsVisible As Boolean = True ' Ensure entities are visible by default

    Public Sub New()
        Layer = "0"  ' Varsayılan katman 0
        Color = "ByLayer"
        LineType = "ByLayer"
        LineWeight = 0
        IsSelected = False
        IsVisible = True
    End Sub

    Private _lineTypeScale As Single = 1.0F
    '''<summary>
    '''Per-entity line type scale factor.
    '''  Default 1.0. Higher values enlarge dashes and gaps; lower values shrink them.
    '''  Values are clamped to the range 0.001 .. 100.
    '''</summary>
    Public Property LineTypeScale As Single
        Get
            Return _lineTypeScale
        End Get
        Set(value As Single)
            ' NaN fails every comparison, so it needs its own check or it would get past both
            ' limits. Examples: 0 or -5 becomes 0.001, 250 becomes 100, and 2.5 is kept.
            If Single.IsNaN(value) OrElse value <= 0.001F Then value = 0.001F
            If value > 100.0F Then value = 100.0F
            _lineTypeScale = value
        End Set
    End Property

#Region "Screen/World Dönüşüm Yardımcı Metodları"
    ' Dünya koordinatlarını ekran koordinatlarına çevirmek için kullanılır.
    Protected Function WorldToScreen(worldPoint As PointF) As PointF
        ' Ana form üzerindeki WorldToScreen metodunu kullanarak
        ' ekrandaki pikselleri belirle.
        If CurrentForm IsNot Nothing Then Return CurrentForm.WorldToScreen(worldPoint)
        ' With no form set, world coordinates pass through unchanged, as if the view were 1:1.
        Return worldPoint
    End Function

    Protected Function GetZoomLevel() As Single ' Yakınlaştırma seviyesini almak için
        If CurrentForm IsNot Nothing Then
            Return CurrentForm.viewport.Scale
        End If
        ' With no form set, zoom is taken as 1.
        Return 1.0F
    End Function
#End Region

#Region "Soyut Metotlar"
    ''' <summary>
    ''' Must be overridden by derived classes to draw the entity.
    ''' LayerManager katman bilgilerini verir.
    ''' </summary>
    Public MustOverride Sub Draw(g As Graphics, layerManager As LayerManager)

    ''' <summary>
    ''' Returns snap points for the entity (e.g. corners, endpoints, center).
    ''' </summary>
    Public MustOverride Function GetSnapPoints() As List(Of PointF)

    ''' <summary>
    ''' Her alt sınıf, geometriyi ve tüm görsel özellikleri (Renk, LineWeight vb.) aktaran
    ''' derin (deep copy) bir kopya oluşturmalıdır.
    ''' </summary>
    Public MustOverride Function Clone() As Entity

    ''' <summary>
    ''' Returns True when the point lies on the entity within the given tolerance.
    ''' </summary>
    Public MustOverride Function IsPointOnEntity(point As PointF, tolerance As Single) As Boolean
#End Region

#Region "Entity Sorgulama yardımcı Metotları"

    ''' <summary>
    ''' Returns the smallest axis-aligned rectangle that encloses this entity.
    ''' </summary>
    Public Overridable Function GetBoundingBox() As RectangleF
        Return RectangleF.Empty
    End Function

    ' --- BOUNDS CACHE ---
    Private _cachedBounds As RectangleF = RectangleF.Empty
    Private _cachedBoundsValid As Boolean = False
    ''' <summary>
    ''' Önbelleğe alınmış sınır kutusunu döndürür; gerekirse yeniden hesaplar.
    ''' </summary>
    Public Function GetCachedBoundingBox() As RectangleF
        ' The cache is never refreshed on its own. Code that moves or reshapes an entity must call
        ' InvalidateBoundsCache, or this keeps returning the old box. The value comes from
        ' ComputeBoundingBox, not GetBoundingBox, so a subclass that overrides only GetBoundingBox
        ' gets RectangleF.Empty here.
        If Not _cachedBoundsValid Then
            _cachedBounds = ComputeBoundingBox()
            _cachedBoundsValid = True
        End If
        Return _cachedBounds
    End Function
    Protected Overridable Function ComputeBoundingBox() As RectangleF
        Return RectangleF.Empty
    End Function
    Public Sub InvalidateBoundsCache()
        _cachedBoundsValid = False
    End Sub

    ''' <summary>
    ''' Lookup order is the canvas panel's back color, then the form's back color, then dark gray
    ''' (30, 30, 30).
    ''' </summary>
    Protected Function GetBackgroundColor() As System.Drawing.Color
        If CurrentForm IsNot Nothing Then
            ' Prefer drawing canvas background if available
            If CurrentForm.PanelCanvas IsNot Nothing AndAlso Not CurrentForm.PanelCanvas.BackColor.IsEmpty Then
                Return CurrentForm.PanelCanvas.BackColor
            End If
            ' Fallback to the form background color
            If Not CurrentForm.BackColor.IsEmpty Then
                Return CurrentForm.BackColor
            End If
        End If
        ' Final fallback (dark background)
        Return System.Drawing.Color.FromArgb(30, 30, 30)
    End Function

    ''' <summary>
    ''' Only exact black or white, compared by ARGB, is swapped. Near-black colors and every other
    ''' color pass through unchanged.
    ''' </summary>
    Private Shared Function ResolveAutoBlackWhite(baseColor As System.Drawing.Color,
                                              backgroundColor As System.Drawing.Color,
                                              Optional threshold As Double = 128) As System.Drawing.Color

        ' Siyah / beyaz değilse dokunma
        If baseColor.ToArgb() <> System.Drawing.Color.Black.ToArgb() AndAlso
       baseColor.ToArgb() <> System.Drawing.Color.White.ToArgb() Then
            Return baseColor
        End If

        ' Siyah / beyaz, arka planın parlaklığına göre seçilir.
        ' Luminance: 0 (siyah) - 255 (beyaz) arasındaki yoğunluk değeri.
        Dim luminance As Double = 0.299 * backgroundColor.R +
                              0.587 * backgroundColor.G +
                              0.114 * backgroundColor.B

        ' Background luminance uses weights 0.299, 0.587 and 0.114. The default (30, 30, 30) gives
        ' 30, which is not above 128, so white is drawn. A white canvas gives 255, so black is
        ' drawn.
        Return If(luminance > threshold, System.Drawing.Color.Black, System.Drawing.Color.White)
    End Function

    ''' <summary>
    ''' Efektif renk.
    ''' Rules:
    '''  - layerManager yoksa → DarkGreen.
    '''  - Color = "ByLayer", "ByBlock" veya boş → entity katmanının rengi (katman yoksa aktif katman).
    '''  - Color = bilinen bir renk adı → o renk; bilinmeyen ad → katman rengi.
    '''  Siyah ve beyaz, arka plana göre otomatik çevrilir.
    ''' </summary>
    ''' <param name="layerManager">Layer lookup için optional LayerManager.</param>
    ''' <returns>Resolved System.Drawing.Color.</returns>
    Public Function GetEffectiveColor(Optional layerManager As LayerManager = Nothing) As System.Drawing.Color
        Dim baseColor As System.Drawing.Color
        Dim bgColor As System.Drawing.Color = GetBackgroundColor()

        ' No layerManager context — fallback color = DarkGreen
        If layerManager Is Nothing Then
            ' Without a layer manager, the entity's own Color is ignored and DarkGreen is always
            ' used.
            Return ResolveAutoBlackWhite(System.Drawing.Color.DarkGreen, bgColor, 128)
        End If

        ' Layer objesini al
        Dim ownerLayer As Layer = Nothing
        If Not String.IsNullOrEmpty(Me.Layer) Then
            ownerLayer = layerManager.GetLayerByName(Me.Layer)
        End If
        ' Fallback: aktif katman
        If ownerLayer Is Nothing Then
            ' An empty Layer name, or a name the manager does not know, falls back to the active
            ' layer's color.
            ownerLayer = layerManager.AktifKatman
        End If
        ' Katman bulunamadı
        If ownerLayer Is Nothing Then
            ' DarkCyan is used only when neither the named layer nor an active layer exists.
            Return ResolveAutoBlackWhite(System.Drawing.Color.DarkCyan, bgColor, 128)
        End If

        ' Entity'nin kendi rengi varsa doğrudan uygulanır.
        If Not String.IsNullOrEmpty(Me.Color) AndAlso Not Me.Color.Equals("ByLayer", StringComparison.OrdinalIgnoreCase) AndAlso Not Me.Color.Equals("ByBlock", StringComparison.OrdinalIgnoreCase) Then
            ' Names are matched case-insensitively. "ByBlock" is treated the same as "ByLayer",
            ' and any name not listed below also takes the layer color.
            Select Case Me.Color.ToLowerInvariant()
                Case "black" : baseColor = System.Drawing.Color.Black
                Case "white" : baseColor = System.Drawing.Color.White
                Case "red" : baseColor = System.Drawing.Color.Red
                Case "green" : baseColor = System.Drawing.Color.Green
                Case "blue" : baseColor = System.Drawing.Color.Blue
                Case "yellow" : baseColor = System.Drawing.Color.Yellow
                Case "cyan" : baseColor = System.Drawing.Color.Cyan
                Case "magenta" : baseColor = System.Drawing.Color.Magenta
                Case "orange" : baseColor = System.Drawing.Color.Orange
                Case "purple" : baseColor = System.Drawing.Color.Purple
                Case "gray", "grey" : baseColor = System.Drawing.Color.Gray
                Case Else
                    baseColor = ownerLayer.Color
            End Select
        Else
            baseColor = ownerLayer.Color
        End If

        ' Layer colors go through the same black and white swap, so a black layer is drawn white
        ' on a dark canvas.
        Return ResolveAutoBlackWhite(baseColor, bgColor, 128)
    End Function

    ''' <summary>
    ''' Efektif çizgi kalınlığı.
    ''' </summary>
    ''' <param name="layerManager">Katman bilgisi için, optional.</param>
    ''' <returns>Single cinsinden çizgi kalınlığı.</returns>
    Public Function GetEffectiveLineWeight(Optional layerManager As LayerManager = Nothing) As Single
        ' BYLAYER (default): kalınlık katmandan gelir.

        If LineWeightIsByLayer Then
            ' Unlike color, a missing or unknown layer does not fall back to the active layer. It
            ' gives the fixed 0.25 below.
            If layerManager IsNot Nothing AndAlso Not String.IsNullOrEmpty(Me.Layer) Then
                Dim ownerLayer As Layer = layerManager.GetLayerByName(Me.Layer)
                If ownerLayer IsNot Nothing Then
                    ' The layer weight is floored at 0.05, so a layer weight of 0 is drawn as
                    ' 0.05.
                    Return Math.Max(0.05F, ownerLayer.LineWeight)
                End If
            End If
            ' Fallback = Default layer weight değeri
            Return 0.25F
        End If

        ' --- Per-Entity explicit LineWeight override ---
        Return Math.Max(0.05F, Me.LineWeight)
    End Function

    ''' <summary>
    ''' Gets the effective dash style for this entity.
    ''' "ByLayer" ise, entity'nin katmanının LineType değerini alır.
    ''' </summary>
    Public Function GetEffectiveLineType(Optional layerManager As LayerManager = Nothing) As System.Drawing.Drawing2D.DashStyle
        ' Only empty or "ByLayer" is looked up on the layer. "ByBlock" reaches the Select below
        ' unchanged and ends up Solid.
        Dim entityLineType As String = Me.LineType

        ' Entity'nin kendi lineType değeri yoksa katmandan al
        If String.IsNullOrEmpty(entityLineType) OrElse entityLineType.Equals("ByLayer", StringComparison.OrdinalIgnoreCase) Then
            If layerManager IsNot Nothing AndAlso Not String.IsNullOrEmpty(Me.Layer) Then
                Dim layerObj As Layer = layerManager.GetLayerByName(Me.Layer)
                If layerObj IsNot Nothing Then
                    ' Katmandan LineType değerini al
                    entityLineType = layerObj.LineType
                Else
                    entityLineType = "Solid" ' Fallback
                End If
            Else
                entityLineType = "Solid" ' Fallback if no layerManager
            End If
        End If

        ' Only these English names are recognised. Anything else, including the Turkish names that
        ' GetScaledDashPattern accepts, is drawn Solid.
        Select Case entityLineType.ToLower()
            Case "solid", "continuous" : Return Drawing2D.DashStyle.Solid
            Case "dash", "dashed" : Return Drawing2D.DashStyle.Dash
            Case "dot", "dotted" : Return Drawing2D.DashStyle.Dot
            Case "dashdot" : Return Drawing2D.DashStyle.DashDot
            Case "dashdotdot" : Return Drawing2D.DashStyle.DashDotDot
            Case Else : Return Drawing2D.DashStyle.Solid
        End Select
    End Function

    ''' <summary>
    ''' Entity üzerindeki en yakın nokta; varsayılan olarak verilen noktanın kendisi.
    ''' </summary>
    Public Overridable Function GetNearestPoint(point As PointF) As PointF
        ' By default the input point comes back unchanged, so snapping to the nearest point on a
        ' base entity does not move the cursor.
        Return point
    End Function

    ''' <summary>
    ''' Düzenlenebilir metin bölgesinin sınırları; varsayılan olarak boş.
    ''' </summary>
    Public Overridable Function GetEditableTextBounds(zoomLevel As Single) As RectangleF
        Return RectangleF.Empty
    End Function
#End Region

#Region "Geometri yardımcı metotları"

    ''' <summary>
    ''' Uzaklık hesabı.
    ''' </summary>
    Protected Function CalculateDistance(p1 As PointF, p2 As PointF) As Single
        Return CSng(Math.Sqrt((p2.X - p1.X) * (p2.X - p1.X) + (p2.Y - p1.Y) * (p2.Y - p1.Y)))
    End Function

    ''' <summary>
    ''' Bir noktanın bir çizgiye olan uzaklığını hesaplar ve belirli bir toleransın içinde olup olmadığını kontrol eder.
    ''' </summary>
    Protected Function IsPointNearLine(point As PointF, lineStart As PointF, lineEnd As PointF, tolerance As Single) As Boolean
        Dim lineVector = New PointF(lineEnd.X - lineStart.X, lineEnd.Y - lineStart.Y)
        Dim pointVector = New PointF(point.X - lineStart.X, point.Y - lineStart.Y)
        Dim lineLengthSq As Single = lineVector.X * lineVector.X + lineVector.Y * lineVector.Y

        ' A zero-length segment is a point. Checking the distance to it directly avoids dividing
        ' by zero below.
        If lineLengthSq = 0 Then Return CalculateDistance(point, lineStart) <= tolerance ' Çizgi noktası

        Dim t As Single = (pointVector.X * lineVector.X + pointVector.Y * lineVector.Y) / lineLengthSq
        ' Clamping t limits the projection to the segment itself. Example: for the segment
        ' (0,0)-(10,0) and the point (15,3), t is 1.5 and is clamped to 1. The projection is
        ' (10,0) and the distance is about 5.83.
        t = Math.Max(0, Math.Min(1, t))

        Dim projection = New PointF(lineStart.X + t * lineVector.X, lineStart.Y + t * lineVector.Y)
        Return CalculateDistance(point, projection) <= tolerance
    End Function

    ''' <summary>
    ''' İki doğru parçasının kesişim noktasını hesaplar.
    ''' </summary>
    Protected Function GetLineLineIntersection(p1 As PointF, p2 As PointF, p3 As PointF, p4 As PointF) As PointF?
        Dim den As Single = (p1.X - p2.X) * (p3.Y - p4.Y) - (p1.Y - p2.Y) * (p3.X - p4.X)
        ' A near-zero denominator means parallel or collinear segments, which give no single
        ' point. The 0.0001 limit is absolute, so it does not scale with the segment lengths.
        If Math.Abs(den) < 0.0001 Then Return Nothing

        Dim t = ((p1.X - p3.X) * (p3.Y - p4.Y) - (p1.Y - p3.Y) * (p3.X - p4.X)) / den
        Dim u = -((p1.X - p2.X) * (p1.Y - p3.Y) - (p1.Y - p2.Y) * (p1.X - p3.X)) / den

        ' Both parameters must lie in 0..1 for the hit to be on both segments, not on their
        ' extensions. Touching endpoints count as an intersection.
        If t >= 0 AndAlso t <= 1 AndAlso u >= 0 AndAlso u <= 1 Then
            Return New PointF(p1.X + t * (p2.X - p1.X), p1.Y + t * (p2.Y - p1.Y))
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' entity'nin çizilip çizilmemesi gerektiğini belirleyen metot.
    ''' Katmanın görünürlüğünü ve çizim durumunu kontrol eder.
    ''' </summary>
    Public Overridable Function ShouldDraw(layerManager As LayerManager) As Boolean
        ' Entity'nin kendisi görünür değilse çizme
        If Not Me.IsVisible Then Return False

        ' Katman kontrolü
        If Me.Layer IsNot Nothing Then
            ' When Layer is set, layerManager must not be Nothing here. A layer name the manager
            ' does not know is drawn anyway.
            Dim layerObj = layerManager.GetLayerByName(Me.Layer)
            If layerObj IsNot Nothing Then
                ' Katman görünür değilse veya dondurulmuşsa çizme
                If Not layerObj.LayerVisible Or layerObj.Frozen Then
                    Return False
                End If
            End If
        End If

        Return True
    End Function
#End Region

#Region "Draw için yardımcı metotlar"
    Public Function GetDrawColor(layerManager As LayerManager) As System.Drawing.Color
        Return Me.GetEffectiveColor(layerManager)
    End Function

    Public Function GetDrawPenWidth(layerManager As LayerManager) As Single
        ' LWDISPLAY KONTROL EDİLİYOR:
        If CurrentForm IsNot Nothing AndAlso CurrentForm.LwtDisplayEnabled = False Then
            ' When line weight display is off, every entity draws 1 pixel wide, whatever its
            ' weight.
            Return 1.0F ' LWDISPLAY kapalıysa tüm çizgileri 1 piksel çiz
        End If

        ' The weight is shown at 4 pixels per unit and is not scaled by zoom. Example: 0.25 gives
        ' 1 px and 0.5 gives 2 px. The 0.05 floor would give 0.2, which is raised to 1 px.
        Dim effectiveWidth As Single = Me.GetEffectiveLineWeight(layerManager)

        ' lineWeight 4 katı ile gösterilir
        Dim unzoomedPenWidth As Single = effectiveWidth * 4.0F

        ' Ensure minimum visible width (1px)
        Return Math.Max(1.0F, unzoomedPenWidth)
    End Function

    Public Function GetDrawDashStyle(layerManager As LayerManager) As Drawing2D.DashStyle
        Return Me.GetEffectiveLineType(layerManager)
    End Function

    ''' <summary>
    ''' Entity'nin çizilebilir olup olmadığını döndürür.
    ''' </summary>
    Public Function CanBeDrawn(layerManager As LayerManager) As Boolean
        ' 1. Entity'nin kendi görünürlüğü
        If Not Me.IsVisible Then
            Return False
        End If

        ' 2. LayerManager yoksa çizilebilir
        If layerManager Is Nothing Then
            ' Without a layer manager, only the entity's own IsVisible decides.
            Return True
        End If

        ' 3. Katman görünürlüğü ve kilit kontrolü
        Return layerManager.CanDrawEntity(Me)
    End Function
#End Region

#Region "Kesik çizgi desenleri"

    ''' <summary>
    ''' Returns the dash pattern array for dashed/dotted line types, relative to penWidthPx.
    ''' Base pattern values are multiplied by LineTypeScale and the current zoom level,
    ''' then divided by the pen width. Returns Nothing for solid lines.
    ''' </summary>
    Protected Function GetScaledDashPattern(entityLineType As String, layerLineType As String, penWidthPx As Single) As Single()
        ' An empty or "ByLayer" entity type takes the layer's type, and an empty layer type means
        ' Solid. "ByBlock" and unknown names reach Case Else and return Nothing, so the line is
        ' drawn solid.
        Dim lt As String = If(String.IsNullOrEmpty(entityLineType) OrElse entityLineType.Equals("ByLayer", StringComparison.OrdinalIgnoreCase),
                               If(String.IsNullOrEmpty(layerLineType), "Solid", layerLineType),
                               entityLineType)

        Dim pattern As Single()
        Select Case lt.ToLower()
            Case "solid", "continuous", "düz" : Return Nothing
            ' The pattern alternates dash and gap lengths in drawing units, before any scaling.
            Case "dash", "dashed", "kesik" : pattern = New Single() {0.5F, 0.25F}
            Case "dot", "dotted", "nokta" : pattern = New Single() {0.05F, 0.15F}
            Case "dashdot", "kesiknokta" : pattern = New Single() {0.5F, 0.15F, 0.05F, 0.15F}
            Case "dashdotdot" : pattern = New Single() {0.5F, 0.15F, 0.05F, 0.15F, 0.05F, 0.15F}
            Case Else : Return Nothing
        End Select

        Dim zoomScale As Single = 1.0F
        Try
            If CurrentForm IsNot Nothing Then
                zoomScale = CurrentForm.viewport.Scale
                ' A zoom of 0.0001 or less, or any exception while reading the viewport, leaves
                ' the zoom scale at 1.
                If zoomScale <= 0.0001F Then zoomScale = 1.0F
            End If
        Catch ex As Exception
        End Try

        Dim ltScale As Single = Me.LineTypeScale
        If ltScale <= 0.0001F Then ltScale = 1.0F

        ' The 0.5 px floor keeps the division below finite and stops hairline pens from inflating
        ' the pattern.
        If penWidthPx < 0.5F Then penWidthPx = 0.5F
        Dim result(pattern.Length - 1) As Single
        For i As Integer = 0 To pattern.Length - 1
            Dim drawUnits As Single = pattern(i) * ltScale * zoomScale
            ' The pen reads its dash pattern in multiples of its width, so the drawing length is
            ' divided by the pen width in pixels. Example: a 0.5 dash and 0.25 gap at zoom 2,
            ' LineTypeScale 1 and a 4 px pen give 0.25 and 0.125.
            result(i) = drawUnits / penWidthPx
            ' The floor keeps every element positive, so no dash or gap shrinks to zero.
            If result(i) < 0.01F Then result(i) = 0.01F
        Next

        Dim lineTypeLen As Single = 0
        For Each v As Single In result : lineTypeLen += v : Next
        If lineTypeLen < 0.01F Then Return Nothing
        Return result
    End Function

#End Region

End Class
