Imports System.Drawing.Drawing2D
Imports System.Globalization
Imports System.Drawing.Printing
Imports System.IO


Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ' PrintWindow için değişkenler


    ''' <summary>
    ''' PrintSettingsForm'dan gelen ölçek değeri için yazdırma alanını hesaplar.
    ''' </summary>
    Private Function ComputePrintAreaForSettings(entities As List(Of Entity), paper As PaperSize, isLandscape As Boolean, scaleText As String) As RectangleF
        If entities Is Nothing OrElse entities.Count = 0 Then
            Return RectangleF.Empty
        End If

        Dim paperScale As Single = 1
        Dim fitToPage As Boolean = False

        If scaleText IsNot Nothing AndAlso scaleText = "Sayfaya Sığdır" Then
            fitToPage = True
        ElseIf scaleText IsNot Nothing AndAlso scaleText.StartsWith("1:") Then
            Dim parts = scaleText.Split(":"c)
            Dim parsedScale As Single
            If Single.TryParse(parts(1), parsedScale) AndAlso parsedScale > 0 Then
                paperScale = parsedScale
            End If
        End If

        ' Kağıt boyutunu milimetreye çevir
        Dim paperWidthMM As Single = paper.Width * 25.4F / 100
        Dim paperHeightMM As Single = paper.Height * 25.4F / 100

        If isLandscape Then
            Dim swapMM = paperWidthMM
            paperWidthMM = paperHeightMM
            paperHeightMM = swapMM
        End If

        ' Tüm entity'lerin geometrik sınırlarını hesapla
        Dim geometricMinX As Single = Single.MaxValue
        Dim geometricMinY As Single = Single.MaxValue
        Dim geometricMaxX As Single = Single.MinValue
        Dim geometricMaxY As Single = Single.MinValue
        Dim hasValidEntity As Boolean = False

        For Each ent In entities
            If ent Is Nothing OrElse Not ent.IsVisible Then Continue For
            Dim bb = ent.GetCachedBoundingBox()
            ' A zero-size box lying at X = 0 or Y = 0 is treated as having no geometry, so it
            ' cannot drag the extent towards the origin. A zero-size box elsewhere, such as a
            ' point, still counts.
            If bb.Width <= 0 AndAlso bb.Height <= 0 AndAlso
               (bb.X = 0 OrElse bb.Y = 0) Then
                Continue For
            End If
            geometricMinX = Math.Min(geometricMinX, bb.Left)
            geometricMinY = Math.Min(geometricMinY, bb.Top)
            geometricMaxX = Math.Max(geometricMaxX, bb.Right)
            geometricMaxY = Math.Max(geometricMaxY, bb.Bottom)
            hasValidEntity = True
        Next

        If Not hasValidEntity Then
            Return RectangleF.Empty
        End If

        ' Kenar payı ekle ve geometrik merkezi hesapla
        Dim pad = Math.Max(geometricMaxX - geometricMinX, geometricMaxY - geometricMinY) * 0.05F
        geometricMinX -= pad : geometricMinY -= pad : geometricMaxX += pad : geometricMaxY += pad

        ' When all geometry collapses to a single point the pad is zero too, so this floor keeps
        ' the size non-zero.
        Dim worldW = Math.Max(geometricMaxX - geometricMinX, 0.001F)
        Dim worldH = Math.Max(geometricMaxY - geometricMinY, 0.001F)
        Dim centerX = (geometricMinX + geometricMaxX) / 2
        Dim centerY = (geometricMinY + geometricMaxY) / 2

        ' Blueprint ölçeklendirmesine göre yazdırma alanı boyutlarını (metre) hesapla
        Dim printAreaWidthMM As Single
        Dim printAreaHeightMM As Single

        If fitToPage Then
            ' "Sayfaya Sığdır" modunda kağıt boyutu metreye çevrilerek kullanılır
            printAreaWidthMM = paperWidthMM / 1000
            printAreaHeightMM = paperHeightMM / 1000
        Else
            ' Kağıt boyutu blueprint ölçeğiyle çarpılarak gerçek dünya boyutu bulunur
            ' Örnek: A4 (210mm x 297mm) 1:50 ölçekte = 10.5m x 14.85m gerçek dünya alanı
            printAreaWidthMM = paperWidthMM * paperScale / 1000
            printAreaHeightMM = paperHeightMM * paperScale / 1000
        End If

        ' Geometrik merkezi kullanarak yazdırma alanını hesapla
        ' Hesaplanan alan obje boyutundan küçükse, dikdörtgen formunu koruyarak orantılı olarak genişlet
        Dim printWidth As Single
        Dim printHeight As Single

        ' When the padded drawing is larger than the paper-derived area on either axis, both sides
        ' are multiplied by the larger of the two ratios. This keeps the paper's aspect ratio and
        ' still contains the whole drawing. Example: area 10.5 x 14.85 and drawing 21 x 10 give
        ' ratios 2 and about 0.67, so the area becomes 21 x 29.7.
        If worldW > printAreaWidthMM OrElse worldH > printAreaHeightMM Then
            ' Obje hesaplanan alandan büyük, orantılı olarak genişlet
            Dim scaleFactorX As Single = worldW / printAreaWidthMM
            Dim scaleFactorY As Single = worldH / printAreaHeightMM
            Dim uniformScale As Single = Math.Max(scaleFactorX, scaleFactorY)

            printWidth = printAreaWidthMM * uniformScale
            printHeight = printAreaHeightMM * uniformScale
        Else
            ' Obje hesaplanan alana uygun, hesaplanan alanı kullan
            printWidth = printAreaWidthMM
            printHeight = printAreaHeightMM
        End If

        ' The rectangle is always centred on the padded drawing centre, whichever branch sized it.
        Dim rect As New RectangleF(centerX - printWidth / 2,
                                   centerY - printHeight / 2,
                                   printWidth, printHeight)
        Return rect
    End Function

    ' One page: the drawing inside printArea, scaled to the page's margins.
    Private Sub PrintLayout(sender As Object, e As PrintPageEventArgs, printArea As RectangleF, scaleText As String,
                            paperSize As PaperSize, landscape As Boolean, settings As PrintSettingsForm)
        RenderPageToGraphics(e.Graphics, e.MarginBounds, settings, printArea)
        e.HasMorePages = False
    End Sub

    ''' <summary>
    ''' Sayfaya yazdırma işlemini gerçekleştirir (PrintPage mantığını kullanarak).
    ''' </summary>
    Private Sub RenderPageToGraphics(g As Graphics, marginBounds As Rectangle, settings As PrintSettingsForm, printArea As RectangleF)
        g.SmoothingMode = SmoothingMode.AntiAlias
        g.TextRenderingHint = System.Drawing.Text.TextRenderingHint.AntiAliasGridFit


        ' Arkaplan rengini belirle
        Dim bgColor As Color = Color.White
        ' With background printing off, or in mono mode, the page stays white.
        If settings.PrintBackground AndAlso settings.ColorMode <> "mono" Then
            bgColor = settings.PrintBackgroundColor
            If settings.ColorMode = "grayscale" Then
                ' Rec. 601 luma weights. Only the background is converted here; entity colours
                ' come from GetPrintColor.
                Dim gray = CInt(bgColor.R * 0.299 + bgColor.G * 0.587 + bgColor.B * 0.114)
                bgColor = Color.FromArgb(gray, gray, gray)
            End If
        End If
        g.Clear(bgColor)

        ' Ölçek ve merkez hesapla - PrintPage'deki mantığı kullan
        ' PrintPage'de: scale = Min(marginBounds.Width / _pWorldW, marginBounds.Height / _pWorldH)
        Dim pageScale As Single = Math.Min(marginBounds.Width / printArea.Width, marginBounds.Height / printArea.Height)

        Dim borderWidth As Single = printArea.Width * pageScale
        Dim borderHeight As Single = printArea.Height * pageScale

        ' Yazdırılacak içeriği yazdırılabilir alanın ortasına yerleştir
        Dim wsX As Single = marginBounds.X + (marginBounds.Width - borderWidth) / 2
        Dim wsY As Single = marginBounds.Y + (marginBounds.Height - borderHeight) / 2

        ' Dünya koordinatlarını page koordinatlarına çevir
        Dim mapWorld As Func(Of PointF, PointF) =
        Function(pt) As PointF
            Return New PointF(
            wsX + (pt.X - printArea.X) * pageScale,
            wsY + (printArea.Y + printArea.Height - pt.Y) * pageScale)
        End Function

        ' Yazdırılacak alanı kırp: yalnızca yazdırma alanı sınırları içinde
        Dim savedClip = g.Clip
        g.SetClip(New RectangleF(wsX, wsY, borderWidth, borderHeight), CombineMode.Intersect)

        ' Entity'leri çiz (clip sayesinde yalnızca yazdırma alanına düşenler görünür)
        For Each ent In settings.PrintEntities
            If ent Is Nothing OrElse Not ent.IsVisible Then Continue For
            DrawEntityForPrint(g, ent, mapWorld, settings)
        Next

        g.Clip = savedClip
        savedClip.Dispose()

        ' Hafif gri çerçeve (ince çizgi)
        Using borderPen As New Pen(Color.LightGray, 0.5F)
            g.DrawRectangle(borderPen, wsX, wsY, borderWidth, borderHeight)
        End Using
    End Sub

    ''' <summary>
    ''' Tek bir entity'yi yazdırma formatında çizer.
    ''' </summary>
    Private Sub DrawEntityForPrint(g As Graphics, ent As Entity, map As Func(Of PointF, PointF), settings As PrintSettingsForm)
        If ent Is Nothing Then Return

        Dim printColor As Color = settings.GetPrintColor(ent)
        Dim lineWeightMm As Single = settings.GetLineWeightMm(ent)
        ' lineweight değerini piksel kalınlığına çevir, minimum 1px uygulanıyor
        Dim pixelWeight As Single = Math.Max(1, lineWeightMm * 3.937F)

        Dim lineDash As DashStyle = DashStyle.Solid
        If ent.LineType = "Dash" Then lineDash = DashStyle.Dash
        If ent.LineType = "Dot" Then lineDash = DashStyle.Dot

        Using printPen As New Pen(printColor, pixelWeight)
            printPen.DashStyle = lineDash

            If TypeOf ent Is LineEntity Then
                Dim line As LineEntity = CType(ent, LineEntity)
                g.DrawLine(printPen, map(line.StartPoint), map(line.EndPoint))

            ElseIf TypeOf ent Is CircleEntity Then
                Dim circle As CircleEntity = CType(ent, CircleEntity)
                Dim center As PointF = map(circle.CenterPoint)
                Dim edge As PointF = map(New PointF(circle.CenterPoint.X + circle.Radius, circle.CenterPoint.Y))
                ' The radius is measured after mapping, so it is in page units. Circles under half
                ' a unit are not drawn.
                Dim r As Single = Math.Abs(edge.X - center.X)
                If r > 0.5F Then
                    g.DrawEllipse(printPen, center.X - r, center.Y - r, r * 2, r * 2)
                End If

            ElseIf TypeOf ent Is RectangleEntity Then
                Dim rect As RectangleEntity = CType(ent, RectangleEntity)
                Dim worldRect As RectangleF = rect.WorldRect
                Dim topLeft As PointF = map(New PointF(worldRect.Left, worldRect.Top))
                Dim bottomRight As PointF = map(New PointF(worldRect.Right, worldRect.Bottom))
                g.DrawRectangle(printPen, Math.Min(topLeft.X, bottomRight.X), Math.Min(topLeft.Y, bottomRight.Y),
                               Math.Abs(bottomRight.X - topLeft.X), Math.Abs(bottomRight.Y - topLeft.Y))

            ElseIf TypeOf ent Is PolylineEntity Then
                Dim poly As PolylineEntity = CType(ent, PolylineEntity)
                If poly.Points.Count >= 2 Then
                    g.DrawLines(printPen, poly.Points.Select(Function(p) map(p)).ToArray())
                End If

            ElseIf TypeOf ent Is MultilineEntity Then
                ' MULTILINE: Her çizgi düz bir polyline olarak çizilir
                Dim ml As MultilineEntity = CType(ent, MultilineEntity)
                ' Sıfır uzunluklu segment GDI+ 0/0 hatası üretebilir → guard
                If ml.Points Is Nothing OrElse ml.Points.Count < 2 Then Return
                For i As Integer = 0 To ml.NumberOfLines - 1
                    ' Her çizgi için offset hesapla
                    Dim offset As Single = (i - (ml.NumberOfLines - 1) / 2.0F) * ml.OffsetDistance
                    Dim linePoints As List(Of PointF)

                    If Math.Abs(offset) < 0.0001F Then
                        ' Merkez çizgi - doğrudan noktaları kullan
                        linePoints = ml.Points
                    Else
                        ' Dik doğrultuda ötele (helper ile)
                        linePoints = ml.CalculateParallelOffset(ml.Points, offset)
                    End If

                    ' Çizgiyi çiz
                    If linePoints IsNot Nothing AndAlso linePoints.Count >= 2 Then
                        g.DrawLines(printPen, linePoints.Select(Function(p) map(p)).ToArray())
                    End If
                Next

            ElseIf TypeOf ent Is ArcEntity Then
                Dim arc As ArcEntity = CType(ent, ArcEntity)
                Dim bbox As New RectangleF(arc.CenterPoint.X - arc.Radius, arc.CenterPoint.Y - arc.Radius, arc.Radius * 2, arc.Radius * 2)
                Dim topLeft As PointF = map(New PointF(bbox.Left, bbox.Bottom))
                Dim bottomRight As PointF = map(New PointF(bbox.Right, bbox.Top))
                ' Min and Abs give a valid rectangle whichever mapped corner ends up higher. The
                ' page's Y points down, so the counterclockwise sweep starts at 360 - EndAngle.
                g.DrawArc(printPen, Math.Min(topLeft.X, bottomRight.X), Math.Min(topLeft.Y, bottomRight.Y),
                             Math.Abs(bottomRight.X - topLeft.X), Math.Abs(bottomRight.Y - topLeft.Y), 360 - arc.EndAngle, arc.SweepAngle)

            ElseIf TypeOf ent Is EllipseEntity Then
                Dim ellipse As EllipseEntity = CType(ent, EllipseEntity)
                Dim bbox As RectangleF = ellipse.GetBoundingBox()
                Dim topLeft As PointF = map(New PointF(bbox.Left, bbox.Bottom))
                Dim bottomRight As PointF = map(New PointF(bbox.Right, bbox.Top))
                g.DrawEllipse(printPen, Math.Min(topLeft.X, bottomRight.X), Math.Min(topLeft.Y, bottomRight.Y),
                             Math.Abs(bottomRight.X - topLeft.X), Math.Abs(bottomRight.Y - topLeft.Y))

            ElseIf TypeOf ent Is TextEntity Then
                Dim txtEnt As TextEntity = CType(ent, TextEntity)
                Dim textPos = map(txtEnt.Position)
                ' Height times 3.937 gives hundredths of an inch, and times 72 / 100 then gives
                ' points. Example: height 5 becomes 19.685 and then about 14.17 pt. The text size
                ' does not depend on pageScale.
                Dim textHeightMm = Math.Max(1.0F, txtEnt.TextHeight * 3.937F)
                Dim emPx = textHeightMm * 72.0F / 100.0F
                Using textFont As New System.Drawing.Font(txtEnt.FontFamily, Math.Max(4.0F, emPx), txtEnt.FontStyle)
                    Using brush As New SolidBrush(printColor)
                        g.DrawString(txtEnt.TextString, textFont, brush, textPos)
                    End Using
                End Using

            ElseIf TypeOf ent Is HatchEntity Then
                Dim hatch As HatchEntity = CType(ent, HatchEntity)
                ' Every loop goes in one path; its alternate fill leaves the islands empty.
                Using boundaryPath As New Drawing2D.GraphicsPath()
                    For Each boundaryLoop In hatch.GetActiveLoops().Where(Function(l) l.Count >= 3)
                        boundaryPath.AddPolygon(boundaryLoop.Select(Function(p) map(p)).ToArray())
                    Next
                    ' Alpha 80 of 255 makes the fill translucent. The outline is drawn after the
                    ' fill so the fill cannot cover it.
                    Using brush As New SolidBrush(Color.FromArgb(80, printColor))
                        g.FillPath(brush, boundaryPath)
                    End Using
                    g.DrawPath(printPen, boundaryPath)
                End Using

            ElseIf TypeOf ent Is PointEntity Then
                Dim pointEnt As PointEntity = CType(ent, PointEntity)
                Dim pos = map(pointEnt.Position)
                ' The cross is a fixed 2 units each way, whatever the print scale.
                g.DrawLine(printPen, pos.X - 2, pos.Y, pos.X + 2, pos.Y)
                g.DrawLine(printPen, pos.X, pos.Y - 2, pos.X, pos.Y + 2)

            Else
                ' Any other entity type is printed as the outline of its bounding box.
                Dim bb = ent.GetCachedBoundingBox()
                If Not bb.IsEmpty Then
                    Dim tl = map(New PointF(bb.Left, bb.Top))
                    Dim br = map(New PointF(bb.Right, bb.Bottom))
                    g.DrawRectangle(printPen, Math.Min(tl.X, br.X), Math.Min(tl.Y, br.Y),
                                   Math.Abs(br.X - tl.X), Math.Abs(br.Y - tl.Y))
                End If
            End If
        End Using
    End Sub


    ''' <summary>
    ''' Yazdırma alanı seçimini başlatır
    ''' </summary>
    Public Sub StartPrintWindowSelection(callback As System.Action(Of RectangleF))
        ' The callback is held until Finish or Cancel clears it. Calling this again before then
        ' replaces it without invoking the old one.
        _printWindowCallback = callback
        _printWindowSelecting = True
        _printWindowStart = PointF.Empty
        _printWindowEnd = PointF.Empty
        PanelCanvas.Cursor = Cursors.Cross
        KomutAdiToolStripStatusLabel1.Text = "Yazdırma alanı - 1. köşeyi tıklayın (ESC: İptal)"
        ' The canvas needs focus to receive the ESC key named in the status text.
        PanelCanvas.Focus()
        PanelCanvas.Invalidate()
    End Sub

    ''' <summary>
    ''' Yazdırma alanı seçimini tamamlar ve callback'i çağırır
    ''' </summary>
    Private Sub FinishPrintWindowSelection()
        ' Without a first corner the selection stays active and nothing is cleared.
        If Not _printWindowFirstPointSet Then Return

        Dim printArea As New RectangleF(
            Math.Min(_printWindowStart.X, _printWindowEnd.X),
            Math.Min(_printWindowStart.Y, _printWindowEnd.Y),
            Math.Abs(_printWindowEnd.X - _printWindowStart.X),
            Math.Abs(_printWindowEnd.Y - _printWindowStart.Y))

        ' The callback is copied before the fields are cleared, so it can start a new selection
        ' without its own state being wiped.
        Dim callback = _printWindowCallback

        ' Temizle
        _printWindowSelecting = False
        _printWindowFirstPointSet = False
        _printWindowStart = PointF.Empty
        _printWindowEnd = PointF.Empty
        _printWindowCallback = Nothing

        PanelCanvas.Cursor = Cursors.Default
        PanelCanvas.Invalidate()

        ' Eğer alan geçersizse callback'i boş RectangleF ile çağır
        If printArea.Width < 0.001F OrElse printArea.Height < 0.001F Then
            If callback IsNot Nothing Then
                Try
                    callback.Invoke(RectangleF.Empty)
                Catch ex As Exception
                    ' Callback hata verirse sessizce geç
                End Try
            End If
            Return
        End If

        KomutAdiToolStripStatusLabel1.Text = $"Alan seçildi: {printArea.Width:F2} × {printArea.Height:F2} m"

        If callback IsNot Nothing Then
            ' Callback'i PanelCanvas.BeginInvoke ile UI thread'te çağır - UI blocking'i önlemek için
            If PanelCanvas.IsHandleCreated Then
                ' BeginInvoke queues the call, so the callback runs after this handler returns and
                ' after the selection state is reset.
                PanelCanvas.BeginInvoke(New Action(Sub() callback.Invoke(printArea)))
            Else
                ' Handle henüz oluşturulmamışsa direkt çağır (nadiren)
                callback.Invoke(printArea)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Yazdırma alanı seçimini iptal eder
    ''' </summary>
    Private Sub CancelPrintWindowSelection()
        Dim callback = _printWindowCallback

        ' Temizle
        _printWindowSelecting = False
        _printWindowFirstPointSet = False
        _printWindowStart = PointF.Empty
        _printWindowEnd = PointF.Empty
        _printWindowCallback = Nothing

        PanelCanvas.Cursor = Cursors.Default
        PanelCanvas.Invalidate()
        KomutAdiToolStripStatusLabel1.Text = "Yazdırma alanı seçimi iptal edildi"

        ' Callback'i PanelCanvas.BeginInvoke ile UI thread'te çağır - UI blocking'i önlemek için
        If callback IsNot Nothing AndAlso PanelCanvas.IsHandleCreated Then
            PanelCanvas.BeginInvoke(New Action(Sub() callback.Invoke(RectangleF.Empty)))
        End If
    End Sub

    Private Sub CIKToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles CIKToolStripMenuItem.Click
        Close()
    End Sub

    ' #############################################
    ' ## Katmanı (Layer) DXF Formatına Yazma
    ' #############################################
    Private Sub WriteLayerToDXF(writer As StreamWriter, dxfLayer As Layer)
        If dxfLayer Is Nothing Then Return

        ' DXF Group Code 70: Katman Standart Bayrakları
        ' (1 = Donmuş, 4 = Kilitli)
        Dim flags As Integer = 0
        ' Bits combine, so a frozen and locked layer writes 5.
        If dxfLayer.Frozen Then flags = flags Or 1
        If dxfLayer.Locked Then flags = flags Or 4

        ' DXF Group Code 62: Katman Rengi (ACI)
        ' Katman rengini AutoCAD Renk İndeksi'ne (ACI) dönüştürüyoruz.
        ' Katman görünmüyorsa (LayerVisible = False), group code 62 negatif yazılır.
        Dim aciColor As Integer = ColorToAci(dxfLayer.Color)

        ' In DXF a negative layer colour means the layer is off. Abs makes a visible layer always
        ' write a positive value.
        If Not dxfLayer.LayerVisible Then
            aciColor = -Math.Abs(aciColor) ' Görünmez yapmak için negatif değer
        Else
            aciColor = Math.Abs(aciColor) ' Görünür yapmak için pozitif değer
        End If

        writer.WriteLine("0")
        writer.WriteLine("LAYER")
        writer.WriteLine("5") ' Handle (Benzersiz Tanımlayıcı)
        writer.WriteLine(GetNextHandle())
        writer.WriteLine("330") ' Sahibi (Tablo Sahibi)
        writer.WriteLine("0")
        writer.WriteLine("100") ' Alt Sınıf İşareti: AcDbSymbolTableRecord
        writer.WriteLine("AcDbSymbolTableRecord")
        writer.WriteLine("100") ' Alt Sınıf İşareti: AcDbLayerTableRecord
        writer.WriteLine("AcDbLayerTableRecord")
        writer.WriteLine("2") ' Katman Adı
        writer.WriteLine(dxfLayer.Name)
        writer.WriteLine("70") ' Standart Bayraklar
        writer.WriteLine(flags.ToString())
        writer.WriteLine("62") ' Renk İndeksi (ACI)
        writer.WriteLine(aciColor.ToString())
        writer.WriteLine("6") ' Çizgi Türü Adı
        writer.WriteLine(GetDXFLineTypeCode(dxfLayer.LineType)) ' Çizgi türünü koddan çevir
        writer.WriteLine("370")
        writer.WriteLine(GetSafeLineWeightCode(dxfLayer.LineWeight))
        writer.WriteLine("390") ' Plot Stili Adı Pointer
        writer.WriteLine("0")
    End Sub

    ''' <summary>
    ''' System.Drawing.Color'u AutoCAD Renk İndeksi'ne (ACI - BYLAYER hariç) çevirir.
    ''' </summary>
    Private Function ColorToAci(c As Color) As Integer
        If c.R = 255 AndAlso c.G = 0 AndAlso c.B = 0 Then Return 1 ' Kırmızı
        If c.R = 255 AndAlso c.G = 255 AndAlso c.B = 0 Then Return 2 ' Sarı
        If c.R = 0 AndAlso c.G = 255 AndAlso c.B = 0 Then Return 3 ' Yeşil
        If c.R = 0 AndAlso c.G = 255 AndAlso c.B = 255 Then Return 4 ' Camgöbeği
        If c.R = 0 AndAlso c.G = 0 AndAlso c.B = 255 Then Return 5 ' Mavi
        If c.R = 255 AndAlso c.G = 0 AndAlso c.B = 255 Then Return 6 ' Magenta
        ' Black and white both map to 7, because ACI 7 is drawn in contrast to the background.
        ' Pure colours are matched here before the distance search. In the search table
        ' Color.Green is (0,128,0), so (0,255,0) is only caught by this exact match.
        If c.R = 0 AndAlso c.G = 0 AndAlso c.B = 0 Then Return 7 ' Siyah (Beyaz olarak gösterilir)
        If c.R = 255 AndAlso c.G = 255 AndAlso c.B = 255 Then Return 7 ' Beyaz (ACI 7)
        If c.R = 128 AndAlso c.G = 128 AndAlso c.B = 128 Then Return 8 ' Koyu Gri
        If c.R = 192 AndAlso c.G = 192 AndAlso c.B = 192 Then Return 9 ' Açık Gri

        ' Diğer tüm renkler için en yakın ACI kullanılır.
        Return ClosestAci(c)
    End Function

    ''' <summary>
    ''' RGB rengini en yakın ACI (Standart 16 renk) değerine yaklaştırır.
    ''' </summary>
    Private Function ClosestAci(c As Color) As Integer
        ' The array order must match ACI numbers, because the index is returned as the colour.
        Dim standardColors() As Color = {
            Color.Black, ' ACI 0 (Özel)
            Color.Red,   ' ACI 1
            Color.Yellow, ' ACI 2
            Color.Green, ' ACI 3
            Color.Cyan,  ' ACI 4
            Color.Blue,  ' ACI 5
            Color.Magenta, ' ACI 6
            Color.White, ' ACI 7 (Siyah/Beyaz)
            Color.Gray,  ' ACI 8
            Color.LightGray, ' ACI 9
            Color.DarkRed, ' ACI 10
            Color.DarkGreen, ' ACI 11
            Color.DarkBlue, ' ACI 12
            Color.DarkCyan, ' ACI 13
            Color.DarkMagenta, ' ACI 14
            Color.DarkGray ' ACI 15
        }

        Dim closestAciValue As Integer = 7
        Dim minDistance As Double = Double.MaxValue

        For i = 0 To standardColors.Length - 1
            Dim refColor = standardColors(i)
            ' Squared RGB distance. The strict comparison below keeps the earliest index on ties.
            ' Example: (200,0,0) is 3025 from Red and 3721 from DarkRed, so it returns 1.
            Dim distance = Math.Pow(CDbl(refColor.R) - CDbl(c.R), 2) + Math.Pow(CDbl(refColor.G) - CDbl(c.G), 2) + Math.Pow(CDbl(refColor.B) - CDbl(c.B), 2)

            If distance < minDistance Then
                minDistance = distance
                ' ACI indeksi doğrudan dizinin indeksidir (Black hariç)
                closestAciValue = If(i = 0, 7, i)
            End If
        Next

        Return closestAciValue
    End Function
    ' #############################################

    ''' <summary>
    ''' STYLE tablosunu (STANDARD yazı stili) DXF formatında yazar.
    ''' </summary>
    Private Sub WriteStyleTable(writer As StreamWriter)
        writer.WriteLine("0")
        writer.WriteLine("TABLE")
        writer.WriteLine("2")
        writer.WriteLine("STYLE")
        ' The table count must match the number of STYLE records that follow, here one.
        writer.WriteLine("70")
        writer.WriteLine("1")
        writer.WriteLine("0")
        writer.WriteLine("STYLE")
        writer.WriteLine("2")
        writer.WriteLine("STANDARD")
        writer.WriteLine("70")
        writer.WriteLine("0")
        ' A fixed height of 0 lets each TEXT record's group 40 set its own height.
        writer.WriteLine("40")
        writer.WriteLine("0.0")
        writer.WriteLine("41")
        writer.WriteLine("1.0")
        writer.WriteLine("50")
        writer.WriteLine("0.0")
        writer.WriteLine("71")
        writer.WriteLine("0")
        writer.WriteLine("42")
        writer.WriteLine("2.5")
        writer.WriteLine("3")
        writer.WriteLine("arial.ttf")
        writer.WriteLine("4")
        writer.WriteLine("")
        writer.WriteLine("0")
        writer.WriteLine("ENDTAB")
    End Sub


    ' =========================================================================
    '  DXF Sayısal Değer Yardımcı Fonksiyonları
    ' =========================================================================

    ''' <summary>
    ''' DXF'e yazılacak lineWeight değerini AutoCAD'in desteklediği standart değerlere yuvarlar.
    ''' Geçerli DXF lineWeight değerleri: 5, 9, 13, 15, 18, 20, 25, 30, 35, 40, 50, 53, 60, 70, 80, 90, 100, 106, 120, 140, 158, 200, -1, -2, -3
    ''' </summary>
    Private Function GetSafeLineWeightCode(lineWeight As Single) As Integer
        If Single.IsNaN(lineWeight) OrElse Single.IsInfinity(lineWeight) Then
            Return 25
        End If
        ' Widths of 10 mm or more fall back to 25, and -10 or less to -3.
        If lineWeight >= 10.0F Then
            Return 25
        End If
        If lineWeight <= -10.0F Then
            Return -3
        End If

        ' Milimetre cinsinden lineWeight → DXF birimine (mm * 100) çevir
        Dim code As Integer = CInt(lineWeight * 100)
        If code < 5 Then Return -3
        If code < 9 Then Return 5
        If code < 13 Then Return 9
        If code < 15 Then Return 13
        If code < 18 Then Return 15
        If code < 20 Then Return 18
        If code < 25 Then Return 20
        If code < 30 Then Return 25
        If code < 35 Then Return 30
        If code < 40 Then Return 35
        If code < 50 Then Return 40
        If code < 53 Then Return 50
        If code < 60 Then Return 53
        If code < 70 Then Return 60
        If code < 80 Then Return 70
        If code < 90 Then Return 80
        If code < 100 Then Return 90
        If code < 106 Then Return 100
        If code < 120 Then Return 106
        If code < 140 Then Return 120
        If code < 158 Then Return 140
        If code < 200 Then Return 158
        Return 200
    End Function

    Private Function SafeFormat(value As Single) As String
        If Single.IsNaN(value) OrElse Single.IsInfinity(value) Then Return "0.0"
        If value >= 3.0E+38F OrElse value <= -3.0E+38F Then Return "0.0"
        ' Any magnitude above 1e15 is written as 0.0, which also covers the 3e38 check above.
        If Math.Abs(value) > 1.0E+15F Then Return "0.0"
        ' The invariant culture always writes a dot as the decimal separator. Up to 12 decimals
        ' are kept and trailing zeros are dropped; 2.5 gives "2.5" and 3 gives "3".
        Return value.ToString("0.############", System.Globalization.CultureInfo.InvariantCulture)
    End Function

    ' #############################################
    ' ## Text Entity DXF Formatına Yazma
    ' #############################################

    ''' <summary>
    ''' TextEntity'yi DXF (TEXT) formatında yazar (MTextEntity ise MTEXT grubunu yazar).
    ''' </summary>
    Private Sub WriteTextEntityToDXF(writer As StreamWriter, txt As TextEntity)
        If txt Is Nothing Then Return
        If TypeOf txt Is MTextEntity Then
            WriteMTextEntityToDXF(writer, CType(txt, MTextEntity))
            Return
        End If

        Dim textHeight = txt.TextHeight
        ' Missing, non-positive or huge heights fall back to 2.5 before the division below.
        If Single.IsNaN(textHeight) OrElse Single.IsInfinity(textHeight) OrElse textHeight <= 0.001F OrElse textHeight > 10000 Then textHeight = 2.5F
        ' Heights above 5 are treated as hundredths and divided by 100. Example: 250 becomes 2.5,
        ' 5 stays 5, and 5.5 becomes 0.055.
        If textHeight > 5 Then textHeight = textHeight / 100.0F

        writer.WriteLine("0")
        writer.WriteLine("TEXT")
        writer.WriteLine("5")
        writer.WriteLine(GetNextHandle()) 'handle

        writer.WriteLine("100")
        writer.WriteLine("AcDbEntity")

        writer.WriteLine("8") ' Layer
        writer.WriteLine(If(String.IsNullOrEmpty(txt.Layer), "0", txt.Layer))
        writer.WriteLine("62") ' Color (ACI)
        writer.WriteLine(GetDXFColorCode(txt.Color))

        writer.WriteLine("6") ' Line Type
        writer.WriteLine(GetDXFLineTypeCode(txt.LineType))
        writer.WriteLine("370") ' Line Weight
        writer.WriteLine(GetSafeLineWeightCode(txt.LineWeight))


        writer.WriteLine("100")
        writer.WriteLine("AcDbText")

        writer.WriteLine("10") ' Konum X
        writer.WriteLine(SafeFormat(txt.Position.X))
        writer.WriteLine("20") ' Konum Y
        writer.WriteLine(SafeFormat(txt.Position.Y))
        writer.WriteLine("30") ' Konum Z
        writer.WriteLine("0.0")

        writer.WriteLine("40") ' Metin Yüksekliği (Height)
        writer.WriteLine(SafeFormat(textHeight))

        writer.WriteLine("1") ' Metin Değeri
        writer.WriteLine(If(txt.TextString, ""))

        writer.WriteLine("7") ' Yazı Stili Adı
        writer.WriteLine(If(String.IsNullOrEmpty(txt.FontFamily), "STANDARD", txt.FontFamily))

        writer.WriteLine("50") ' Döndürme Açısı
        writer.WriteLine(SafeFormat(txt.Rotation))

        ' 72 ve 73 Group Codes: Metin Hizalaması
        Dim hAlign As Integer = 0
        Dim vAlign As Integer = 1
        AlignmentToDxf(txt.Alignment, hAlign, vAlign)

        writer.WriteLine("72") ' Yatay Hizalama
        writer.WriteLine(hAlign)
        writer.WriteLine("73") ' Dikey Hizalama
        writer.WriteLine(vAlign)

        ' Hizalama noktası (ikinci nokta)
        writer.WriteLine("11")
        writer.WriteLine(SafeFormat(txt.Position.X))
        writer.WriteLine("21")
        writer.WriteLine(SafeFormat(txt.Position.Y))
        writer.WriteLine("31")
        writer.WriteLine("0.0")
    End Sub

    ''' <summary>
    ''' WelveZa TextAlignment enum'unu DXF HorizontalJustification ve VerticalJustification değerlerine çevirir.
    ''' </summary>
    Private Sub AlignmentToDxf(align As TextEntity.TextAlignment, ByRef hJust As Integer, ByRef vJust As Integer)
        ' Varsayılan hizalama
        hJust = 0 ' Sol (Left)
        vJust = 1 ' Alt (Baseline)

        ' Alignment values not listed keep the defaults of 0 and 1.
        Select Case align
            Case TextEntity.TextAlignment.BottomLeft
                hJust = 0 : vJust = 1
            Case TextEntity.TextAlignment.BottomCenter
                hJust = 1 : vJust = 1
            Case TextEntity.TextAlignment.BottomRight
                hJust = 2 : vJust = 1
            Case TextEntity.TextAlignment.MiddleLeft
                hJust = 0 : vJust = 2
            Case TextEntity.TextAlignment.MiddleCenter
                hJust = 1 : vJust = 2
            Case TextEntity.TextAlignment.MiddleRight
                hJust = 2 : vJust = 2
            Case TextEntity.TextAlignment.TopLeft
                hJust = 0 : vJust = 3
            Case TextEntity.TextAlignment.TopCenter
                hJust = 1 : vJust = 3
            Case TextEntity.TextAlignment.TopRight
                hJust = 2 : vJust = 3
        End Select
    End Sub

    ' #############################################
    ' ## Polyline Entity DXF Formatına Yazma
    ' #############################################

    ''' <summary>
    ''' PolylineEntity'yi DXF (LWPOLYLINE) formatında yazar.
    ''' Başlangıç ve bitiş noktası çakışan polylineları kapalı olarak kaydeder.
    ''' </summary>
    Private Sub WritePolylineEntityToDXF(writer As StreamWriter, polyline As PolylineEntity)
        ' Fewer than two points writes nothing.
        If polyline.Points Is Nothing OrElse polyline.Points.Count < 2 Then Return

        ' CultureInfo.InvariantCulture kullanılarak kayar nokta sayılarının tutarlı yazılmasını sağla
        Dim culture = CultureInfo.InvariantCulture

        Dim pointsToUse As List(Of PointF) = polyline.Points
        Dim isCurrentlyClosed As Boolean = polyline.IsClosed

        ' Polyline kapalı değilse ve en az 3 noktası varsa
        If Not isCurrentlyClosed AndAlso pointsToUse.Count >= 3 Then
            Dim distance As Single = Math.Abs(pointsToUse(0).X - pointsToUse(pointsToUse.Count - 1).X) +
                             Math.Abs(pointsToUse(0).Y - pointsToUse(pointsToUse.Count - 1).Y)
            ' Eğer başlangıç ve bitiş noktaları aynıysa (veya çok yakınsa), polyline kapalıdır.
            If distance < 0.0001F Then
                isCurrentlyClosed = True
            End If
        End If

        ' DXF'de, LWPOLYLINE'ın son noktası, başlangıç noktasıyla aynıysa, Vertex Count'u bir azalt
        Dim actualCount As Integer = pointsToUse.Count
        ' Flag 70 = 1 already joins the last vertex to the first, so a repeated closing point is
        ' dropped. Example: a square stored as 5 points with the first repeated writes 4 vertices
        ' flagged closed.
        If isCurrentlyClosed AndAlso pointsToUse.Count >= 2 Then
            Dim distance = Math.Abs(pointsToUse(0).X - pointsToUse(pointsToUse.Count - 1).X) +
                           Math.Abs(pointsToUse(0).Y - pointsToUse(pointsToUse.Count - 1).Y)

            If distance < 0.0001F Then
                actualCount -= 1
            End If
        End If

        ' LWPOLYLINE entity'sini yaz
        writer.WriteLine("0")
        writer.WriteLine("LWPOLYLINE")
        writer.WriteLine("5")
        writer.WriteLine(GetNextHandle())
        writer.WriteLine("100")
        writer.WriteLine("AcDbEntity")
        writer.WriteLine("8")
        writer.WriteLine(polyline.Layer)
        writer.WriteLine("62")
        writer.WriteLine(GetDXFColorCode(polyline.Color))
        writer.WriteLine("6")
        writer.WriteLine(GetDXFLineTypeCode(polyline.LineType))
        writer.WriteLine("370")
        writer.WriteLine(GetSafeLineWeightCode(polyline.LineWeight))
        writer.WriteLine("100")
        writer.WriteLine("AcDbPolyline")
        writer.WriteLine("90") ' Vertex count
        writer.WriteLine(actualCount.ToString())
        writer.WriteLine("70") ' Flag
        writer.WriteLine(If(isCurrentlyClosed, "1", "0")) ' Kapalı ise 1, değilse 0

        ' Vertices için X ve Y koordinatları
        For i = 0 To actualCount - 1
            writer.WriteLine("10") ' X koordinatı
            ' The invariant culture keeps a dot as the decimal separator regardless of the user's
            ' locale.
            writer.WriteLine(pointsToUse(i).X.ToString(culture))
            writer.WriteLine("20") ' Y koordinatı
            writer.WriteLine(pointsToUse(i).Y.ToString(culture))
        Next
    End Sub

    Private Sub WriteMTextEntityToDXF(writer As StreamWriter, txt As MTextEntity)
        Dim textHeight = txt.TextHeight
        ' Same height fallback and hundredths rule as TEXT.
        If Single.IsNaN(textHeight) OrElse textHeight <= 0.001F OrElse textHeight > 10000 Then textHeight = 2.5F
        If textHeight > 5 Then textHeight = textHeight / 100.0F

        writer.WriteLine("0") : writer.WriteLine("MTEXT")
        writer.WriteLine("5") : writer.WriteLine(GetNextHandle())
        writer.WriteLine("100") : writer.WriteLine("AcDbEntity")
        writer.WriteLine("8") : writer.WriteLine(If(String.IsNullOrEmpty(txt.Layer), "0", txt.Layer))
        writer.WriteLine("62") : writer.WriteLine(GetDXFColorCode(txt.Color))
        writer.WriteLine("6") : writer.WriteLine(GetDXFLineTypeCode(txt.LineType))
        writer.WriteLine("370") : writer.WriteLine(GetSafeLineWeightCode(txt.LineWeight))
        writer.WriteLine("100") : writer.WriteLine("AcDbMText")
        writer.WriteLine("10") : writer.WriteLine(SafeFormat(txt.Position.X))
        writer.WriteLine("20") : writer.WriteLine(SafeFormat(txt.Position.Y))
        writer.WriteLine("30") : writer.WriteLine("0.0")
        writer.WriteLine("40") : writer.WriteLine(SafeFormat(textHeight))
        ' A width of zero or less is written as 0.
        writer.WriteLine("41") : writer.WriteLine(SafeFormat(If(txt.MTextWidth > 0, txt.MTextWidth, 0.0F)))
        writer.WriteLine("50") : writer.WriteLine(SafeFormat(txt.Rotation))
        writer.WriteLine("71") : writer.WriteLine(txt.AttachmentPoint.ToString())
        writer.WriteLine("44") : writer.WriteLine(SafeFormat(txt.LineSpacingFactor))
        Dim styleName As String = "STANDARD"
        If Not String.IsNullOrEmpty(txt.FontFamily) Then
            Dim ff = txt.FontFamily.ToLower().Replace(".ttf", "")
            If ff <> "arial" Then styleName = "STANDARD"
        End If
        writer.WriteLine("7") : writer.WriteLine(styleName)
        ' MTEXT stores line breaks as \P. CRLF is replaced first so it becomes one \P rather than
        ' two.
        Dim mtextContent = If(txt.TextString, "").Replace(vbCrLf, "\P").Replace(vbLf, "\P").Replace(vbCr, "\P")
        writer.WriteLine("1") : writer.WriteLine(mtextContent)
    End Sub

End Class
