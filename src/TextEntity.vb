Imports System.Drawing.Drawing2D
Imports System.Drawing.Text

''' <summary>
''' TextEntity - world birimlerinde konumlandırılan metin nesnesi.
'''
''' Tasarım ilkeleri:
''' - Konum ve yükseklik her zaman DEĞIŞMEZ (world units)
''' - Görselleştirme zoom'a göre yapılır (linear scaling)
''' - Çok uzak zoom'da indicator çizer (performans)
''' - Çok yakın zoom'da float precision sorunları engellenir
'''
''' Zoom Davranışı:
''' - Transform matrisi zaten world->screen dönüşümünü sağlar
''' - Biz sadece world yüksekliğini bozmadan çiziyoruz
''' - Font Pixel unit kullanılarak anlamsız optical scaling önleniyor
'''
''' Performans Optimizasyonları:
''' - PrivateFontCollection ile font tanıma (tek seferlik)
''' - GetCachedFont ile font caching (GC basıncı azaltma)
''' </summary>
Public Class TextEntity
    Inherits Entity

#Region "Properties / Görünüm ve Konumlandırma"
    ''' <summary>
    ''' The values run row by row: value \ 3 gives the row (top, middle, bottom) and value Mod 3
    ''' gives the column (left, centre, right).
    ''' </summary>
    Public Enum TextAlignment
        TopLeft = 0
        TopCenter = 1
        TopRight = 2
        MiddleLeft = 3
        MiddleCenter = 4
        MiddleRight = 5
        BottomLeft = 6
        BottomCenter = 7
        BottomRight = 8
    End Enum

    ''' <summary>
    ''' The insertion point, in world units. Alignment decides which edge or corner of the text box
    ''' sits on it, and rotation turns about it.
    ''' </summary>
    Public Property Position As PointF
    Public Property TextHeight As Single
    Public Property FontSize As Single
    Public Property TextString As String
    Public Property FontFamily As String
    Public Property FontStyle As FontStyle
    Public Property Alignment As TextAlignment
    Public Property Rotation As Single

    ' Ölçüm önbelleği (nesne başına)
    Private _cachedMeasureKey As String = Nothing
    Private _cachedPixelSize As SizeF = SizeF.Empty

    Public Sub New()
        Me.Position = New PointF(0, 0)
        Me.TextString = "Metin"
        Me.FontFamily = "Arial"
        ' TextHeight: Yazı büyüklüğü - metin kutusunda sığması için indirgendi
        Me.TextHeight = 0.2
        Me.FontSize = 12
        Me.FontStyle = FontStyle.Regular
        Me.Alignment = TextAlignment.MiddleLeft
        Me.Rotation = 0
    End Sub

    ''' <summary>
    ''' Verilen konum ve metinle oluşturur
    ''' </summary>
    Public Sub New(worldPosition As PointF, text As String)
        Me.New()
        Me.Position = worldPosition
        Me.TextString = text
    End Sub

    ''' <summary>
    ''' TextHeight'i güvenli hale getirir.
    ''' </summary>
    Protected Function GetEffectiveTextHeight() As Single
        Dim h As Single = TextHeight
        ' Eski ölçüm sistemindeki değerleri (100 birim) düzelt
        If h > 5.0F Then h = h / 100.0F
        Return h
    End Function

    ''' <summary>
    ''' Metin sınırlayıcı kutusu (height and width)
    ''' world birimlerinde: genişlik ve yükseklik
    ''' Override: Entity.ComputeBoundingBox()
    ''' </summary>
    Protected Overrides Function ComputeBoundingBox() As RectangleF
        If String.IsNullOrEmpty(TextString) Then
            Return New RectangleF(Position.X, Position.Y, 0, 0)
        End If

        ' Pixel cinsinden gerçek metin boyutunu al
        Dim textSizePixels As SizeF = MeasureTextInPixels()

        ' Pixel'i world birimine convert et (zoom scale ile)
        Dim zoomScale As Single = GetCurrentZoomScale()
        Dim effTextH As Single = GetEffectiveTextHeight()

        Dim w As Single, h As Single

        ' A zoom of 0 means there is no form or viewport. For the estimate, a height of 0.2 with 5
        ' characters gives a width of 0.6 and a height of 0.24.
        If zoomScale > 0.0001F Then
            ' Pixel sizes measured at the current zoom are divided back by it, so the world box
            ' matches the drawn text only while the clamp and bucketing leave the size unchanged.
            w = textSizePixels.Width / zoomScale
            h = textSizePixels.Height / zoomScale
        Else
            ' Zoom henüz set edilmemişse yaklaşık hesaplama yap
            w = effTextH * TextString.Length * 0.6F
            h = effTextH * 1.2F
        End If

        ' Minimum boyut garantisi
        If w < 0.001F Then w = 0.01F
        If h < 0.001F Then h = 0.01F

        ' Hizalamaya göre bounding box sol üst köşesini hesapla
        Dim left As Single = Position.X
        Dim top As Single = Position.Y

        ' These offsets mirror those in Draw and IsPointOnEntity; all three Select Case blocks
        ' must stay in step.
        Select Case Alignment
            Case TextAlignment.TopLeft
                ' Default
            Case TextAlignment.TopCenter
                left -= w / 2
            Case TextAlignment.TopRight
                left -= w
            Case TextAlignment.MiddleLeft
                top -= h / 2
            Case TextAlignment.MiddleCenter
                left -= w / 2
                top -= h / 2
            Case TextAlignment.MiddleRight
                left -= w
                top -= h / 2
            Case TextAlignment.BottomLeft
                top -= h
            Case TextAlignment.BottomCenter
                left -= w / 2
                top -= h
            Case TextAlignment.BottomRight
                left -= w
                top -= h
        End Select

        ' Bounding box'u oluştur
        Dim bbox = New RectangleF(left, top, w, h)

        ' Rotation varsa, box'u rotate et ve tüm corner'ları include et
        If System.Math.Abs(Rotation) > 0.01F Then
            bbox = GetRotatedBoundingBox(bbox)
        End If

        Return bbox
    End Function

    ''' <summary>
    ''' World birimlerindeki metin boyutunu screen pixel cinsinden ölçer
    ''' ÇÖZÜM: World birimlerinden pixel'e doğru hesaplama + font cache
    ''' </summary>
    Public Overridable Function MeasureTextInPixels() As SizeF
        If String.IsNullOrEmpty(TextString) Then Return SizeF.Empty

        Try
            ' Current zoom scale'i al
            Dim zoomScale As Single = GetCurrentZoomScale()
            Dim effTextH As Single = GetEffectiveTextHeight()

            ' TextHeight pixel'e çevir
            Dim pixelHeight As Single = effTextH * zoomScale

            ' ÇÖZÜM 3: Float precision - min/max clamps
            If pixelHeight < 1 Then pixelHeight = 1
            If pixelHeight > 2000 Then pixelHeight = 2000

            ' ÇÖZÜM 4: Bucketed font size - cache hit rate artır
            Dim bucketedFontSize As Single = GetBucketedFontSize(pixelHeight)

            ' Cache key oluştur (ölçüm önbelleği)
            Dim measureKey As String = $"{TextString}|{FontFamily}|{CInt(FontStyle)}|{bucketedFontSize}"

            ' Önceki ölçümü cache'den oku
            If _cachedMeasureKey = measureKey AndAlso Not _cachedPixelSize.IsEmpty Then
                Return _cachedPixelSize
            End If

            ' Font cache'den al veya yarat
            Dim cFont As Font = GetCachedFont(pixelHeight, FontFamily, FontStyle)

            If cFont Is Nothing Then
                ' Fallback: basit yaklaşım
                Return New SizeF(TextString.Length * pixelHeight * 0.6F, pixelHeight * 1.2F)
            End If

            ' Measurement graphics al
            Dim grp As Graphics = GetMeasureGraphics()

            If grp Is Nothing Then
                ' Fallback
                Return New SizeF(10, 10)
            End If

            ' Ölçüm yap (thread-safe)
            SyncLock _measureLock
                ' The shared Graphics is used only under _measureLock, the same lock
                ' ClearFontCache takes before disposing it.
                _cachedPixelSize = grp.MeasureString(TextString, cFont, PointF.Empty, _measureStringFormat)
                _cachedMeasureKey = measureKey
                Return _cachedPixelSize
            End SyncLock

        Catch
            Return New SizeF(10, 10) ' Güvenli fallback
        End Try
    End Function

    ''' <summary>
    ''' Rotation varsa bounding box'u rotate et
    ''' </summary>
    Private Function GetRotatedBoundingBox(bbox As RectangleF) As RectangleF
        ' The angle is negated to match RotateTransform(-Rotation) in Draw. Corners turn about
        ' Position, the insertion point, not the box centre.
        Dim rad As Single = -Rotation * CSng(Math.PI) / 180.0F
        Dim cos As Single = CSng(Math.Cos(rad))
        Dim sin As Single = CSng(Math.Sin(rad))
        Dim cx As Single = Position.X
        Dim cy As Single = Position.Y

        ' 4 corner'u rotate et
        Dim minX As Single = Single.MaxValue, minY As Single = Single.MaxValue
        Dim maxX As Single = Single.MinValue, maxY As Single = Single.MinValue

        Dim cornersX() As Single = {bbox.Left, bbox.Right, bbox.Right, bbox.Left}
        Dim cornersY() As Single = {bbox.Top, bbox.Top, bbox.Bottom, bbox.Bottom}

        For i As Integer = 0 To 3
            Dim px As Single = cornersX(i) - cx
            Dim py As Single = cornersY(i) - cy
            Dim rx As Single = px * cos - py * sin + cx
            Dim ry As Single = px * sin + py * cos + cy

            If rx < minX Then minX = rx
            If ry < minY Then minY = ry
            If rx > maxX Then maxX = rx
            If ry > maxY Then maxY = ry
        Next

        Return New RectangleF(minX, minY, maxX - minX, maxY - minY)
    End Function

    ''' <summary>
    ''' Measurement için ortak Graphics objesi (shared singleton pattern)
    ''' ÇÖZÜM 2: Flyweight pattern - tek graphics instance
    ''' </summary>
    Private Shared _measureGraphics As Graphics = Nothing
    Private Shared _measureBitmap As Bitmap = Nothing
    Private Shared ReadOnly _measureLock As New Object()

    ''' <summary>
    ''' Current zoom scale'i Form1 viewport'tan al
    ''' MIMARI: cache kullanmadan direkt viewport'tan oku
    ''' </summary>
    Protected Shared Function GetCurrentZoomScale() As Single
        Try
            ' Any failure reads as zoom 0. Callers treat values below 0.0001 as having no usable
            ' zoom.
            Dim form As Form1 = CurrentForm
            If form IsNot Nothing AndAlso form.viewport IsNot Nothing Then
                Return form.viewport.Scale
            End If
        Catch
            ' Fallback
        End Try
        Return 0
    End Function

    ''' <summary>
    ''' Measurement graphics'i yarat veya getir (thread-safe singleton)
    ''' </summary>
    Public Shared Function GetMeasureGraphics() As Graphics
        SyncLock _measureLock
            If _measureGraphics Is Nothing Then
                Try
                    ' The bitmap only backs the Graphics used for measurement; its pixels are
                    ' never read.
                    If _measureBitmap IsNot Nothing Then _measureBitmap.Dispose()
                    _measureBitmap = New Bitmap(1, 1)
                    _measureGraphics = Graphics.FromImage(_measureBitmap)
                    _measureGraphics.TextRenderingHint = System.Drawing.Text.TextRenderingHint.AntiAlias
                Catch
                    _measureGraphics = Nothing
                End Try
            End If
            Return _measureGraphics
        End SyncLock
    End Function

    ''' <summary>
    ''' Ölçüm optimizasyonları
    ''' ÇÖZÜM 1: SHX font isimleri için Arial fallback
    ''' ÇÖZÜM 3: SizeF clamp (min 1, max 2000 pixels)
    ''' ÇÖZÜM 4: Bucketed font size (performance)
    ''' </summary>
    Private Shared ReadOnly _shxFontSet As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "txt", "romans", "romand", "romanc", "romant",
        "simplex", "monotxt", "isocp", "isoct"
    }
    Private Shared ReadOnly _drawStringFormat As New StringFormat() With {
        .Alignment = StringAlignment.Near,
        .LineAlignment = StringAlignment.Near,
        .FormatFlags = StringFormatFlags.NoClip
    }
    ''' <summary>
    ''' MeasureTrailingSpaces makes trailing spaces count in the width, so the bounding box,
    ''' alignment offsets and highlight include them.
    ''' </summary>
    Private Shared ReadOnly _measureStringFormat As New StringFormat() With {
        .Alignment = StringAlignment.Near,
        .LineAlignment = StringAlignment.Near,
        .FormatFlags = StringFormatFlags.NoClip Or StringFormatFlags.MeasureTrailingSpaces
    }

    ''' <summary>
    ''' Seçim vurgusu için reusable dash pattern
    ''' GC pressure azaltmak için sınıf-seviyesi değer
    ''' </summary>
    Private Shared ReadOnly _highlightDashPattern() As Single = {4.0F, 3.0F}

    ''' <summary>
    ''' Private font collection - custom fonts (fontlar/ directory)
    ''' ÇÖZÜM 4: Font family resolution - Doğru font tanıma
    ''' </summary>
    Private Shared _privateFonts As New PrivateFontCollection()
    Private Shared _fontsLoaded As Boolean = False
    Private Shared ReadOnly _privateFontsLock As New Object()

    ''' <summary>
    ''' Font family resolution cache: font_name → FontFamily
    ''' Farklı source'lardan resolve et ve cache'le
    ''' </summary>
    Private Shared ReadOnly _resolvedFamilies As New Dictionary(Of String, FontFamily)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' FontFamily nesnesini font_name'den resolve et
    ''' Öncelik sırası:
    ''' 1. Private fonts (fontlar/ directory)
    ''' 2. System installed fonts
    ''' 3. Fallback: Arial (SHX/custom fonts için)
    ''' </summary>
    Private Shared Function GetFontFamilyByName(fontAdi As String) As FontFamily
        ' Boş veya null fontAdi için Arial default
        Dim requested As String = If(String.IsNullOrWhiteSpace(fontAdi), "Arial", fontAdi.Trim())

        SyncLock _privateFontsLock
            Dim cached As FontFamily = Nothing
            If _resolvedFamilies.TryGetValue(requested, cached) Then
                Return cached
            End If

            ' The cache key is stripped of font file extensions and cut at the first underscore:
            ' "Romans.shx" becomes "romans", then "arial"; "Arial_Bold.ttf" becomes "arial". A
            ' leading underscore is kept.
            Dim key As String = requested.ToLowerInvariant()
            key = key.Replace(".ttf", "").Replace(".otf", "").Replace(".ttc", "").Replace(".shx", "")
            If _shxFontSet.Contains(key) Then key = "arial"
            Dim fileStart As Integer = key.IndexOf("_"c)
            If fileStart > 0 Then key = key.Substring(0, fileStart)

            ' 1. Private fonts'ları kontrol et
            For Each family As FontFamily In _privateFonts.Families
                If family.Name.Equals(key, StringComparison.OrdinalIgnoreCase) Then
                    _resolvedFamilies(requested) = family
                    Return family
                End If
            Next

            ' 2. Partial match in private fonts
            For Each family As FontFamily In _privateFonts.Families
                ' An empty key, e.g. from a requested name of ".ttf", matches the first private
                ' family, because IndexOf of an empty string returns 0.
                If family.Name.IndexOf(key, StringComparison.OrdinalIgnoreCase) >= 0 Then
                    _resolvedFamilies(requested) = family
                    Return family
                End If
            Next

            ' 3. System fonts'ları kontrol et
            Try
                ' GDI+ substitutes Microsoft Sans Serif for an unknown name, so that result counts
                ' as not found. Asking for Microsoft Sans Serif itself therefore ends up as Arial.
                Using testFont As New Font(key, 12)
                    If Not testFont.FontFamily.Name.Equals("Microsoft Sans Serif", StringComparison.OrdinalIgnoreCase) Then
                        Dim resolvedFamily = testFont.FontFamily
                        _resolvedFamilies(requested) = resolvedFamily
                        Return resolvedFamily
                    End If
                End Using
            Catch
            End Try

            ' 4. Fallback: Arial (SHX/custom fonts)
            Dim arialFontFamily = New FontFamily("Arial")
            ' The Arial fallback is cached as well. A lookup made before LoadCustomFonts stays
            ' Arial until ClearFontCache, so load custom fonts before the first measurement or
            ' draw.
            _resolvedFamilies(requested) = arialFontFamily
            Return arialFontFamily
        End SyncLock
    End Function

    ''' <summary>
    ''' Font size bucketing - cache hit rate'i artır
    ''' Bucket sınırları:
    ''' - &lt; 4px: 0.5'lik increments
    ''' - 4-20px: 1'lik increments
    ''' - 20-100px: 2'lik increments
    ''' - &gt; 100px: 10'luk increments
    ''' </summary>
    Private Shared Function GetBucketedFontSize(pixelHeight As Single) As Single
        Dim bucketed As Single
        If pixelHeight < 4 Then
            ' CInt rounds to the nearest value with ties to even, so 3.3 gives 3.5, 1.25 gives
            ' 1.0, 57 gives 56 and 57.2 gives 58. Fonts are created at this size, so drawn text
            ' can be up to half a step off pixelH, or up to 5 px above 100 px.
            bucketed = CInt(pixelHeight * 2) / 2.0F ' 0.5 increments
        ElseIf pixelHeight < 20 Then
            bucketed = CInt(pixelHeight) ' 1 increments
        ElseIf pixelHeight < 100 Then
            bucketed = CInt(pixelHeight / 2) * 2 ' 2 increments
        Else
            bucketed = CInt(pixelHeight / 10) * 10 ' 10 increments
        End If
        ' Heights that round to 0 are raised to 1, e.g. 0.2 gives 1.
        Return Math.Max(1.0F, bucketed)
    End Function

    ''' <summary>
    ''' Font cache - GC basıncını azaltır (referansları paylaştırır)
    ''' MIMARI: Font nesnesi immutable olduğundan paylaşım güvenli
    ''' Key format: "Arial|12|0" (name|size|style)
    ''' </summary>
    Private Shared _fontCache As New Dictionary(Of String, Font)(128)
    Private Shared ReadOnly _fontCacheLock As New Object()

    ''' <summary>
    ''' Returned fonts belong to the shared cache and must not be disposed by callers. The key uses
    ''' the unresolved name, and this dictionary compares keys case-sensitively, so "arial" and
    ''' "Arial" get separate Font objects.
    ''' </summary>
    Protected Shared Function GetCachedFont(pixelHeight As Single, fontFamily As String, fontStyle As FontStyle) As Font
        Dim bucketedSize As Single = GetBucketedFontSize(pixelHeight)
        Dim safeFont As String = If(String.IsNullOrEmpty(fontFamily), "Arial", fontFamily)

        ' Cache key
        Dim key As String = $"{safeFont}|{bucketedSize}|{CInt(fontStyle)}"

        ' Lock order is _fontCacheLock, then _privateFontsLock inside GetFontFamilyByName.
        ' ClearFontCache takes them one after another, never nested; keep it that way.
        SyncLock _fontCacheLock
            ' Cache hit kontrol
            Dim cachedFont As Font = Nothing
            If _fontCache.TryGetValue(key, cachedFont) Then
                Return cachedFont
            End If

            ' Cache miss: yeni font yarat ve cache'le
            Try
                Dim family As FontFamily = GetFontFamilyByName(safeFont)
                Dim newFont As Font = If(family IsNot Nothing,
                    New Font(family, bucketedSize, fontStyle, GraphicsUnit.Pixel),
                    New Font("Arial", bucketedSize, fontStyle, GraphicsUnit.Pixel))
                _fontCache(key) = newFont
                Return newFont
            Catch
                ' A failed creation is not cached, so it is retried on every call.
                Return Nothing
            End Try
        End SyncLock
    End Function

    ''' <summary>
    ''' Custom fontları yükle (fontlar/ directory)
    ''' </summary>
    Public Shared Sub LoadCustomFonts()
        SyncLock _privateFontsLock
            ' An early return when the folder is missing leaves _fontsLoaded False, so the check
            ' runs again on the next call.
            If _fontsLoaded Then Return

            Dim fontDirectory As String = System.IO.Path.Combine(Application.StartupPath, "fontlar")
            If Not System.IO.Directory.Exists(fontDirectory) Then Return

            Dim patterns() As String = {"*.ttf", "*.otf", "*.ttc"}
            For Each pattern In patterns
                Dim files() As String = System.IO.Directory.GetFiles(fontDirectory, pattern)
                For Each file In files
                    Try
                        ' A file that fails to load is skipped, and the other files are still
                        ' loaded.
                        _privateFonts.AddFontFile(file)
                    Catch
                        ' Font yükleme başarısız - skip
                    End Try
                Next
            Next

            _fontsLoaded = True
        End SyncLock
    End Sub

#End Region

#Region "Çizim ve Hit Test"

    ''' <summary>
    ''' Metni çizer
    ''' OPTIMIZASYON: Font cache + Pixel unit + Rotation
    ''' Rotation desteği: insertion point etrafında döndürülür
    ''' - Layer filtresi LayerManager.CanDrawEntity() ile yapılır
    ''' </summary>
    Public Overrides Sub Draw(g As Graphics, layerManager As LayerManager)
        ' Güvenlik kontrolleri
        If layerManager Is Nothing OrElse CurrentForm Is Nothing Then Return
        If String.IsNullOrEmpty(TextString) Then Return
        If Not layerManager.CanDrawEntity(Me) Then Return

        Dim canvasForm As Form1 = CurrentForm
        If canvasForm Is Nothing OrElse canvasForm.viewport Is Nothing Then Return
        Dim zoom As Single = canvasForm.viewport.Scale
        If zoom < 0.0001F Then Return

        ' Efektif yüksekliği hesapla
        Dim effTextHeight As Single = GetEffectiveTextHeight()
        Dim pixelH As Single = effTextHeight * zoom

        ' pixelH < 0.5 veya > 2000 → çizme
        If pixelH < 0.5F OrElse pixelH > 2000 Then
            Return  ' Too small/too large → don't draw (performance hit)
        End If

        ' Get effective color once
        Dim clr As Color = GetEffectiveColor(layerManager)

        ' Pixel pozisyonunu hesapla (world→screen conversion)
        Dim posScreen As PointF = canvasForm.viewport.WorldToScreen(Me.Position)

        ' KÜÇÜK TEXT OPTIMIZATION:
        ' Eğer pixelH < 2.5 VE !IsSelected: Text too small to read, draw as line indicator
        If pixelH < 2.5F AndAlso Not IsSelected Then
            Dim lodW As Single = Math.Max(1.0F, Me.TextString.Length * pixelH * 0.55F)
            If lodW < 0.6F Then Return
            Dim p As Pen = GdiResourceCache.GetPen(clr, 1.0F, Nothing)
            If Math.Abs(Me.Rotation) > 0.01F Then
                ' With screen y pointing down, the negated angle turns the line the same way
                ' RotateTransform(-Rotation) turns the text.
                Dim lodRad As Single = -Me.Rotation * CSng(Math.PI) / 180.0F
                g.DrawLine(p, posScreen.X, posScreen.Y, _
                    posScreen.X + lodW * CSng(Math.Cos(lodRad)), _
                    posScreen.Y + lodW * CSng(Math.Sin(lodRad)))
            Else
                g.DrawLine(p, posScreen.X, posScreen.Y, posScreen.X + lodW, posScreen.Y)
            End If
            Return
        End If

        ' Font cache'den al
        Dim textFont As Font = GetCachedFont(pixelH, Me.FontFamily, Me.FontStyle)
        If textFont Is Nothing Then Return

        Try
            ' Pixel boyutunu ölç
            Dim pixelSize As SizeF = Me.MeasureTextInPixels()

            ' ALIGNMENT - Offset calculation (text-relative origin)
            Dim drawX As Single = 0
            Dim drawY As Single = 0
            Select Case Me.Alignment
                Case TextAlignment.TopLeft
                    ' Default offset=(0,0)
                Case TextAlignment.TopCenter
                    drawX = -pixelSize.Width / 2
                Case TextAlignment.TopRight
                    drawX = -pixelSize.Width
                Case TextAlignment.MiddleLeft
                    drawY = -pixelSize.Height / 2
                Case TextAlignment.MiddleCenter
                    drawX = -pixelSize.Width / 2
                    drawY = -pixelSize.Height / 2
                Case TextAlignment.MiddleRight
                    drawX = -pixelSize.Width
                    drawY = -pixelSize.Height / 2
                Case TextAlignment.BottomLeft
                    drawY = -pixelSize.Height
                Case TextAlignment.BottomCenter
                    drawX = -pixelSize.Width / 2
                    drawY = -pixelSize.Height
                Case TextAlignment.BottomRight
                    drawX = -pixelSize.Width
                    drawY = -pixelSize.Height
            End Select

            ' ÇÖZÜM: Transform ile çizim - rotation-stable approach
            ' - Screen pozisyonuna translate et
            ' - Rotation uygula
            ' - Text (drawX, drawY) offset ile çizilir
            Dim brush As SolidBrush = GdiResourceCache.GetBrush(clr)
            ' Save and Restore keep the translate and rotate from leaking into later entities,
            ' even if DrawString throws.
            Dim savedState = g.Save()
            Try
                ' Apply transform: translate to screen pos + rotate around that pos
                g.TranslateTransform(posScreen.X, posScreen.Y)

                If Math.Abs(Me.Rotation) > 0.01F Then
                    g.RotateTransform(-Me.Rotation)
                End If

                ' Text drawn relative to insertion point (alignment offset applied before rotation)
                g.DrawString(Me.TextString, textFont, brush, drawX, drawY, _drawStringFormat)
            Finally
                g.Restore(savedState)
            End Try

            ' Selection marker'ları
            If IsSelected Then
                ' DrawSelectionHighlight subtracts posScreen again, so only the alignment offset
                ' reaches the frame.
                Dim drawScreenX As Single = posScreen.X + drawX
                Dim drawScreenY As Single = posScreen.Y + drawY
                DrawSelectionHighlight(g, posScreen, pixelSize, drawScreenX, drawScreenY)
            End If

        Catch
            ' Hata sessizdir, çizim devam et
        End Try
    End Sub

    ''' <summary>
    ''' Selection highlight çerçevesini ve marker'larını çiz
    ''' Rotation'ı da dikkate alır (Transform Matrix approach)
    ''' Parameters: drawX, drawY = text'in screen koordinatlarındaki sol üst köşesi (pre-transform)
    ''' </summary>
    Private Sub DrawSelectionHighlight(g As Graphics, posScreen As PointF, pixelSize As SizeF, drawX As Single, drawY As Single)
        ' Transform matrix approach: Highlight'ı da aynı transform ile çiz
        Dim savedState = g.Save()
        Try
            ' Screen pozisyonuna translate et
            g.TranslateTransform(posScreen.X, posScreen.Y)

            ' Rotation varsa, onu da uygula
            If Math.Abs(Me.Rotation) > 0.01F Then
                g.RotateTransform(-Me.Rotation)
            End If

            ' Highlight rect position (alignment offset from origin)
            Dim offsetX As Single = drawX - posScreen.X
            Dim offsetY As Single = drawY - posScreen.Y

            ' Highlight frame (cached dash pattern)
            Dim highlightPen As Pen = GdiResourceCache.GetPen(System.Drawing.Color.OrangeRed, 1.5F, _highlightDashPattern)
            ' A 2 px margin on every side, so 4 px is added to the width and height.
            g.DrawRectangle(highlightPen, offsetX - 2, offsetY - 2, pixelSize.Width + 4, pixelSize.Height + 4)

            ' Origin marker at (0,0)
            Dim originBrush As SolidBrush = GdiResourceCache.GetBrush(System.Drawing.Color.Green)
            ' A 6 px marker centred on the insertion point.
            g.FillEllipse(originBrush, -3, -3, 6, 6)
        Finally
            g.Restore(savedState)
        End Try
    End Sub

    ''' <summary>
    ''' Snap noktalarını döndürür.
    ''' TextEntity için Position (insertion point) döndürülür.
    ''' </summary>
    Public Overrides Function GetSnapPoints() As List(Of PointF)
        ' Only the insertion point is offered for snapping, whatever the alignment.
        Return New List(Of PointF)(1) From {Position}
    End Function

    ''' <summary>
    ''' TextEntity'nin tüm özelliklerini kopyalayarak klonlar
    ''' </summary>
    Public Overrides Function Clone() As Entity
        ' The constructor sets the defaults first and the initializer then overwrites them. Any
        ' property added to TextEntity must be copied here, and the measurement cache starts
        ' empty.
        Return New TextEntity(Position, TextString) With {
            .Layer = Me.Layer,
            .Color = Me.Color,
            .LineType = Me.LineType,
            .LineWeight = Me.LineWeight,
            .LineWeightIsByLayer = Me.LineWeightIsByLayer,
            .LineTypeScale = Me.LineTypeScale,
            .IsSelected = Me.IsSelected,
            .IsVisible = Me.IsVisible,
            .FontFamily = Me.FontFamily,
            .TextHeight = Me.TextHeight,
            .FontSize = Me.FontSize,
            .FontStyle = Me.FontStyle,
            .Alignment = Me.Alignment,
            .Rotation = Me.Rotation
        }
    End Function

    ''' <summary>
    ''' World point'in text entity'nin bounding rectangle'ı içinde olup olmadığını kontrol et
    ''' Rotation desteği: point'i ters yönde rotate et, sonra bounds'u kontrol et
    ''' </summary>
    Public Overrides Function IsPointOnEntity(point As PointF, tolerance As Single) As Boolean
        Dim canvasForm As Form1 = CurrentForm
        If canvasForm Is Nothing OrElse canvasForm.viewport Is Nothing Then Return False
        ' Empty text can never be hit.
        If String.IsNullOrEmpty(TextString) Then Return False

        Dim zoom As Single = canvasForm.viewport.Scale
        If zoom < 0.0001F Then Return False

        ' Pixel tolerance'ı hesapla
        Dim tolerancePixels As Single = Math.Max(5.0F, tolerance * zoom)

        ' Test point'i ve insertion point'i screen space'e çevir
        Dim pointScreen As PointF = canvasForm.viewport.WorldToScreen(point)
        Dim insertionScreen As PointF = canvasForm.viewport.WorldToScreen(Position)

        ' Text'in pixel boyutunu ölç
        Dim pixelSize As SizeF = MeasureTextInPixels()

        ' Text hizalamasına göre screen space'deki bounding rect oluştur
        Dim insertX As Single = insertionScreen.X
        Dim insertY As Single = insertionScreen.Y

        Select Case Alignment
            Case TextAlignment.TopLeft
                ' Default
            Case TextAlignment.TopCenter
                insertX -= pixelSize.Width / 2
            Case TextAlignment.TopRight
                insertX -= pixelSize.Width
            Case TextAlignment.MiddleLeft
                insertY -= pixelSize.Height / 2
            Case TextAlignment.MiddleCenter
                insertX -= pixelSize.Width / 2
                insertY -= pixelSize.Height / 2
            Case TextAlignment.MiddleRight
                insertX -= pixelSize.Width
                insertY -= pixelSize.Height / 2
            Case TextAlignment.BottomLeft
                insertY -= pixelSize.Height
            Case TextAlignment.BottomCenter
                insertX -= pixelSize.Width / 2
                insertY -= pixelSize.Height
            Case TextAlignment.BottomRight
                insertX -= pixelSize.Width
                insertY -= pixelSize.Height
        End Select

        Dim screenBounds As New RectangleF(insertX, insertY, pixelSize.Width, pixelSize.Height)

        ' Point'i rotate et (text çizerken uygulanan rotasyonu geri al)
        Dim testPoint As PointF = pointScreen
        If Math.Abs(Me.Rotation) > 0.01F Then
            ' The positive angle undoes the -Rotation applied when drawing, bringing the point
            ' into the text's unrotated frame around the insertion point.
            Dim rad As Single = Me.Rotation * CSng(Math.PI) / 180.0F
            Dim cos As Single = CSng(Math.Cos(rad))
            Dim sin As Single = CSng(Math.Sin(rad))
            Dim px As Single = pointScreen.X - insertionScreen.X
            Dim py As Single = pointScreen.Y - insertionScreen.Y
            testPoint = New PointF(
                px * cos - py * sin + insertionScreen.X,
                px * sin + py * cos + insertionScreen.Y
            )
        End If

        ' Tolerance ile genişlet ve contains kontrol et
        screenBounds.Inflate(tolerancePixels, tolerancePixels)
        Return screenBounds.Contains(testPoint)
    End Function

    ''' <summary>
    ''' Font cache'ini temizler.
    ''' Uygulama kapanışında çağrılmalı (GDI handle leak önleme).
    ''' Tüm cached Font nesnelerini Dispose() yap ve cache'i sıfırla.
    ''' </summary>
    Public Shared Sub ClearFontCache()
        ' This disposes fonts that callers may still hold, and resets _fontsLoaded, so
        ' LoadCustomFonts must run again. Fonts are disposed before the collection that backs
        ' their families.
        SyncLock _fontCacheLock
            For Each f As Font In _fontCache.Values
                Try
                    f.Dispose()
                Catch
                End Try
            Next
            _fontCache.Clear()
        End SyncLock

        SyncLock _measureLock
            If _measureGraphics IsNot Nothing Then
                Try
                    _measureGraphics.Dispose()
                Catch
                End Try
                _measureGraphics = Nothing
            End If
            If _measureBitmap IsNot Nothing Then
                _measureBitmap.Dispose()
                _measureBitmap = Nothing
            End If
        End SyncLock

        SyncLock _privateFontsLock
            _resolvedFamilies.Clear()
            Try
                _privateFonts.Dispose()
            Catch
            End Try
            ' _resolvedFamilies is cleared in the same lock, so no cached family points into the
            ' disposed collection.
            _privateFonts = New PrivateFontCollection()
            _fontsLoaded = False
        End SyncLock
    End Sub

#End Region

End Class
