Imports System.IO

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ' Form-level flag: prevents re-entrancy when code sets combo selections.

    ' v25.7.31: WCS level (coordinate) of the source dimension line for dim-continue.
    ' NaN means no level recorded.


    ''' <summary>
    ''' Returns the value shared by every selected entity. Otherwise it returns Nothing, which for a
    ''' value type T is its default (0 for Integer). Equality uses EqualityComparer(Of T).Default.
    ''' </summary>
    Private Function GetCommonValue(Of T)(selector As Func(Of Entity, T), comparer As Func(Of T, T)) As T
        If _selectionManager Is Nothing OrElse _selectionManager.Count = 0 Then Return Nothing
        Dim firstValue = selector(_selectionManager.Selected(0))
        For i = 1 To _selectionManager.Count - 1
            Dim nextValue = selector(_selectionManager.Selected(i))
            If Not EqualityComparer(Of T).Default.Equals(firstValue, nextValue) Then
                Return Nothing
            End If
        Next

        Return firstValue
    End Function

    ''' <summary>
    ''' Compares the formatted text, so weights that round to the same two decimals count as equal.
    ''' Example: 0.251 and 0.249 both give "0.25". ByLayer entries match each other.
    ''' </summary>
    Private Function GetCommonLineWeight() As String
        If _selectionManager Is Nothing OrElse _selectionManager.Count = 0 Then Return Nothing

        Dim first = FormatEntityWeight(_selectionManager.Selected(0))
        For i = 1 To _selectionManager.Count - 1
            Dim nextValue = FormatEntityWeight(_selectionManager.Selected(i))
            If nextValue <> first Then Return Nothing
        Next

        Return first
    End Function

    ''' <summary>
    ''' Invariant culture keeps "." as the decimal separator on any OS locale, matching the combo
    ''' item text. A missing entity counts as ByLayer.
    ''' </summary>
    Private Function FormatEntityWeight(ent As Entity) As String
        If ent Is Nothing Then Return "ByLayer"

        If ent.LineWeightIsByLayer Then Return "ByLayer"

        Return ent.LineWeight.ToString("0.00", Globalization.CultureInfo.InvariantCulture)
    End Function

    Private Sub TrySetComboToString(combo As ComboBox, value As String, Optional formatWeight As Boolean = False)
        If combo Is Nothing OrElse String.IsNullOrEmpty(value) Then Return

        Dim txt = value
        If formatWeight AndAlso Not value.Equals("ByLayer", StringComparison.OrdinalIgnoreCase) Then
            Dim parsed As Single
            ' A comma is replaced first so "0,25" parses like "0.25". Unparsable text is used
            ' unchanged.
            If Single.TryParse(value.Replace(","c, "."c), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, parsed) Then
                txt = parsed.ToString("0.00", Globalization.CultureInfo.InvariantCulture)
            End If
        End If

        ' Setting SelectedIndex raises SelectedIndexChanged synchronously. The flag tells those
        ' handlers the change came from code, not the user.
        _suppressComboHandlers = True
        Try
            For i = 0 To combo.Items.Count - 1
                If String.Equals(combo.Items(i).ToString(), txt, StringComparison.OrdinalIgnoreCase) Then
                    combo.SelectedIndex = i
                    ' Returning inside Try still runs Finally, so the flag is always cleared.
                    Return
                End If
            Next

            ' A value not in the list is appended, so the requested value always ends up selected.
            ' Example: a weight "0.13" missing from the items is added.
            combo.Items.Add(txt)
            combo.SelectedIndex = combo.Items.Count - 1
        Finally
            _suppressComboHandlers = False
        End Try
    End Sub

    Private Sub SetLayerComboBoxByName(layerName As String)
        If LayerComboBox Is Nothing OrElse String.IsNullOrEmpty(layerName) Then Return

        LayerComboBox.SetSelectedLayerSilently(layerName)
    End Sub
    ' ========================================
    ' BulDeğiştir (Find & Replace) command handlers
    ' ========================================
    Private Sub BulDeğiştirToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles BulDeğiştirToolStripMenuItem.Click
        ' Menu and toolbar entries share one start routine so they behave the same.
        StartBulDegistirCommand()
    End Sub
    Private Sub BtnBulDegistir_Click(sender As Object, e As EventArgs) Handles BtnBulDegistir.Click
        StartBulDegistirCommand()
    End Sub
    ' ========================================
    ' FastArea (Alan Ölç) command handlers
    ' ========================================
    Private Sub TıklamalıAkıllıAlanfaaToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles TıklamalıAkıllıAlanfaaToolStripMenuItem.Click
        StartFastAreaCommand()
    End Sub
    Private Sub Btn_AlanOlc_Click(sender As Object, e As EventArgs) Handles Btn_AlanOlc.Click
        StartAreaCommand()
    End Sub
    Private Sub Btn_Faa_Click(sender As Object, e As EventArgs) Handles Btn_Faa.Click
        StartFastAreaCommand()
    End Sub
    Private Sub FastAreafaaToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles FastAreafaaToolStripMenuItem.Click
        StartFastAreaCommand()
    End Sub
    ' ========================================
    ' CopyBase (Temel Kopyala) command handlers
    ' ========================================
    Private Sub CopybasecbToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles CopybasecbToolStripMenuItem.Click
        StartCopyBaseCommand()
    End Sub
    ' ========================================
    ' Kodu 1 - Event: Form1_DragEnter
    ' Görevi: Kullanıcı dosyayı form üzerine sürüklediğinde kontrol yapar.
    ' Sürüklenen dosya .jalmelio2d, .sat2d veya .dxf uzantılıysa "kopyalama" işlemine izin verir.
    ' Diğer uzantılı dosyalar reddedilir (DragDropEffects.None).
    ' ========================================
    Private Sub Form1_DragEnter(sender As Object, e As DragEventArgs) Handles Me.DragEnter
        ' Only the first file's extension is checked. Lower-casing accepts ".DXF" as well as
        ' ".dxf".
        If e.Data.GetDataPresent(DataFormats.FileDrop) Then
            Dim files As String() = e.Data.GetData(DataFormats.FileDrop)
            If files.Length > 0 Then
                Dim ext As String = Path.GetExtension(files(0)).ToLower()

                ' ========================================
                ' Kodu 7 - Ekleme: DXF dosyalarını da kabul etmek için DXF kontrolü eklendi
                ' ========================================
                If ext = ".jalmelio2d" OrElse ext = ".sat2d" OrElse ext = ".dxf" Then
                    e.Effect = DragDropEffects.Copy
                    Exit Sub
                End If
            End If
        End If

        e.Effect = DragDropEffects.None
    End Sub
    ' ========================================
    ' Kodu 2 - Event: Form1_DragDrop
    ' Görevi: Kullanıcı, geçerli bir dosyayı bıraktığında tetiklenir.
    ' Sürüklenen dosya varsa ve geçerli uzantıya sahipse (jalmelio2d, sat2d veya dxf),
    ' dosya yolu kaydedilir ve açılması için ilgili işlev çağrılır.

    ' Kullanım: Kullanıcı bir dosya sürükleyip ekrana bırakır,
    ' yazılım da dosyayı açarak içeriğini oluşturur.
    ' ========================================
    Private Sub Form1_DragDrop(sender As Object, e As DragEventArgs) Handles Me.DragDrop
        ' Only the first dropped file is opened, the way Ctrl+O opens it.
        Dim files As String() = e.Data.GetData(DataFormats.FileDrop)
        If files.Length > 0 Then OpenFileFromCommandLine(files(0))
    End Sub
    ' ========================================
    ' Kodu 3 - Sub: HandlePerpendicularRefSelection
    ' Görevi: Kullanıcı, DikReferans modu açıkken bir çizgi veya polyline segmentine tıkladığında
    ' o segmente dik yönü (normal vektörünü) bulur ve _perpRefDirection olarak kaydeder.
    '
    ' MouseEventArgs (e) parametresi: e.X ve e.Y ile tıklanan yeri bulur.
    ' ========================================
    Private Sub HandlePerpendicularRefSelection(e As MouseEventArgs)
        Dim worldPt As PointF = ScreenToWorld(New PointF(e.X, e.Y))
        ' HitTest receives the current zoomLevel together with the world point.
        Dim hitEnt As Entity = _selectionService.HitTest(worldPt, zoomLevel)
        Dim dir As PointF = PointF.Empty
        Dim anyHit As Boolean = False

        If TypeOf hitEnt Is LineEntity Then
            Dim l As LineEntity = DirectCast(hitEnt, LineEntity)
            dir = GetUnitDirection(l.StartPoint, l.EndPoint)
            anyHit = True
        ElseIf TypeOf hitEnt Is PolylineEntity Then
            Dim pl As PolylineEntity = DirectCast(hitEnt, PolylineEntity)
            Dim bestIdx As Integer = -1
            Dim bestDist As Single = Single.MaxValue
            ' Picks the segment nearest the click. With fewer than two points the loop never runs,
            ' bestIdx stays -1 and nothing is hit.
            For i As Integer = 0 To pl.Points.Count - 2
                Dim d As Single = DistanceToSegment(worldPt, pl.Points(i), pl.Points(i + 1))
                ' Strict < keeps the earlier segment on a tie.
                If d < bestDist Then
                    bestDist = d
                    bestIdx = i
                End If
            Next
            If bestIdx >= 0 Then
                dir = GetUnitDirection(pl.Points(bestIdx), pl.Points(bestIdx + 1))
                anyHit = True
            End If
        ElseIf TypeOf hitEnt Is MultilineEntity Then
            Dim ml As MultilineEntity = DirectCast(hitEnt, MultilineEntity)
            ' A multiline with missing or fewer than two points is treated as no hit.
            If ml.Points IsNot Nothing AndAlso ml.Points.Count >= 2 Then
                Dim bestIdx As Integer = -1
                Dim bestDist As Single = Single.MaxValue
                For i As Integer = 0 To ml.Points.Count - 2
                    Dim d As Single = DistanceToSegment(worldPt, ml.Points(i), ml.Points(i + 1))
                    If d < bestDist Then
                        bestDist = d
                        bestIdx = i
                    End If
                Next
                If bestIdx >= 0 Then
                    dir = GetUnitDirection(ml.Points(bestIdx), ml.Points(bestIdx + 1))
                    anyHit = True
                End If
            End If
        End If

        ' With no usable hit, selection mode stays on so the user can click again.
        If anyHit Then
            ' Perpendicular direction: rotate "dir" 90° (normal).
            _perpRefDirection = New PointF(-dir.Y, dir.X)
            _perpRefActive = True
            _perpRefSelecting = False
            _perpRefSource = hitEnt
            KomutAdiToolStripStatusLabel1.Text = "Dik Referans Modu AKTİF - Çizime devam edin (İptal için butona tekrar basın)"
            ' Suppress the next mouse-up so this selection click doesn't
            ' immediately set the first point (user clicking one more time).
            _suppressNextMouseUp = True
            SetRefButtonState(BtnDikreferans, True)
            PanelCanvas.Invalidate()
        Else
            KomutAdiToolStripStatusLabel1.Text = "Dik Referans - Bir Line/Polyline/Multiline seçin"
        End If
    End Sub
    ' ========================================
    ' Kodu 4 - Sub: BtnDikreferans_Click
    ' Görevi: DikReferans butonuna tıklandığında perpendicular reference modu açar/kapatır.
    ' Toggle davranışı Paralel Referans ile aynı.
    '
    ' MODE ACTIVATION:
    ' Araç toolbar'daki DikReferans butonundan aktive edilir.
    ' ========================================
    Private Sub BtnDikreferans_Click(sender As Object, e As EventArgs) Handles BtnDikreferans.Click
        ' Toggle: aynı butona bir daha basmak modu kapatır
        If _perpRefActive OrElse _perpRefSelecting Then
            DeactivatePerpendicularRefMode("Dik Referans modu KAPATILDI.")
            Return
        End If

        ' Aksi halde modu ÖNCE AKTİF yapmaya çalış
        If Not IsDrawing Then
            KomutAdiToolStripStatusLabel1.Text = "Dik Referans - Önce çizim başlatın ve başlangıç noktasını tıklayın"
            Return
        End If

        ' CurrentCommand must be non-Nothing whenever IsDrawing is True, or ToLower throws here.
        Dim lowerTag = CurrentCommand.ToLower()
        If lowerTag <> "line" AndAlso lowerTag <> "polyline" AndAlso lowerTag <> "multiline" Then
            KomutAdiToolStripStatusLabel1.Text = "Dik Referans - Sadece line/polyline/multiline için"
            Return
        End If

        ' Base point: line/polyline/multiline için farklı
        Dim basePt As PointF = PointF.Empty
        ' A line anchors at its first click (the preview start). A polyline or multiline anchors
        ' at its last placed vertex, where the next segment begins.
        If lowerTag = "line" AndAlso TypeOf PreviewEntity Is LineEntity Then
            basePt = DirectCast(PreviewEntity, LineEntity).StartPoint
        ElseIf (lowerTag = "polyline" OrElse lowerTag = "multiline") AndAlso polylinePoints.Count > 0 Then
            basePt = polylinePoints(polylinePoints.Count - 1)
        Else
            KomutAdiToolStripStatusLabel1.Text = "Dik Referans - Önce başlangıç noktasını tıklayın"
            Return
        End If

        ActivatePerpendicularRefMode(basePt)
    End Sub

    ' ========================================
    ' Kodu 5a - Sub: ActivateParallelRefMode
    ' Görevi: Paralel referans modunu aktif et.
    '
    ' _parallelRefBasePoint set et.
    ' ========================================
    Private Sub ActivateParallelRefMode(basePt As PointF)
        ' Works in two phases. Selecting stays True until a reference is picked, and Active stays
        ' False until a direction exists. The two reference modes exclude each other: activating
        ' one clears all of the other's state and its button.
        _parallelRefBasePoint = basePt
        _parallelRefActive = False       ' Direction henüz seçilmedi (MouseDown'da set edilecek)
        _parallelRefSelecting = True      ' Referans çizgi seçim bekliyor
        _parallelRefSource = Nothing
        _parallelRefDirection = PointF.Empty

        ' Diğer ref modunu kapat
        If _perpRefActive OrElse _perpRefSelecting OrElse _perpRefSource IsNot Nothing Then
            _perpRefActive = False
            _perpRefSelecting = False
            _perpRefSource = Nothing
            _perpRefDirection = PointF.Empty
            _perpRefBasePoint = PointF.Empty
            SetRefButtonState(BtnDikreferans, False)
        End If

        KomutAdiToolStripStatusLabel1.Text = "Paralel Referans Modu AKTİF - Referans çizgiyi seçin (ESC: İptal)"
        PanelCanvas.Cursor = Cursors.Cross
        PanelCanvas.Focus()
        PanelCanvas.Invalidate()
    End Sub
    ' ========================================
    ' Kodu 5b - Sub: ActivatePerpendicularRefMode
    ' Görevi: Dik referans modunu aktif et.
    '
    ' _perpRefBasePoint set et.
    ' ========================================
    Private Sub ActivatePerpendicularRefMode(basePt As PointF)
        ' Mirrors ActivateParallelRefMode and clears the parallel mode the same way.
        _perpRefBasePoint = basePt
        _perpRefActive = False
        _perpRefSelecting = True
        _perpRefSource = Nothing
        _perpRefDirection = PointF.Empty

        ' Diğer ref modunu kapat
        If _parallelRefActive OrElse _parallelRefSelecting OrElse _parallelRefSource IsNot Nothing Then
            _parallelRefActive = False
            _parallelRefSelecting = False
            _parallelRefSource = Nothing
            _parallelRefDirection = PointF.Empty
            _parallelRefBasePoint = PointF.Empty
            SetRefButtonState(Btn_ParallelRef, False)
        End If

        KomutAdiToolStripStatusLabel1.Text = "Dik Referans Modu AKTİF - Referans çizgiyi seçin (ESC: İptal)"
        PanelCanvas.Cursor = Cursors.Cross
        PanelCanvas.Focus()
        PanelCanvas.Invalidate()
    End Sub
    ' ========================================
    ' Kodu 6a - Sub: DeactivateParallelRefMode
    ' Görevi: Paralel referans modunu kapat. Buton görünümü pasif sayılır.
    ' ========================================
    Private Sub DeactivateParallelRefMode(message As String)
        ' Clears all five fields so a stale direction or base point is never reused. An empty
        ' message leaves the status text as it is.
        _parallelRefActive = False
        _parallelRefSelecting = False
        _parallelRefSource = Nothing
        _parallelRefDirection = PointF.Empty
        _parallelRefBasePoint = PointF.Empty

        SetRefButtonState(Btn_ParallelRef, False)

        If Not String.IsNullOrEmpty(message) Then
            KomutAdiToolStripStatusLabel1.Text = message
        End If

        PanelCanvas.Invalidate()
    End Sub
    ' ========================================
    ' Kodu 6b - Sub: DeactivatePerpendicularRefMode
    ' Görevi: Dik referans modunu kapat. Buton görünümü pasif sayılır.
    ' ========================================
    Private Sub DeactivatePerpendicularRefMode(message As String)
        _perpRefActive = False
        _perpRefSelecting = False
        _perpRefSource = Nothing
        _perpRefDirection = PointF.Empty
        _perpRefBasePoint = PointF.Empty

        SetRefButtonState(BtnDikreferans, False)

        If Not String.IsNullOrEmpty(message) Then
            KomutAdiToolStripStatusLabel1.Text = message
        End If

        PanelCanvas.Invalidate()
    End Sub
    ' ========================================
    ' Kodu 7 - Sub: SetRefButtonState
    ' Görevi: Referans butonlarının görsel aktif/pasif olmasını ayarla.
    ' isActive=True: yeşil arkaplan, kalın border, beyaz text, bold font
    ' isActive=False: default görünüm (normal stil, sistem arkaplanı)
    ' ========================================
    Private Sub SetRefButtonState(btn As Button, isActive As Boolean)
        ' Styling errors are swallowed so a visual failure never blocks toggling a mode. Only the
        ' font style changes, and family and size are kept.
        If btn Is Nothing Then Return
        Try
            If isActive Then
                btn.FlatStyle = FlatStyle.Flat
                btn.FlatAppearance.BorderSize = 2
                btn.FlatAppearance.BorderColor = Color.FromArgb(39, 174, 96) ' Koyu yeşil
                btn.BackColor = Color.FromArgb(46, 204, 113) ' Açık yeşil
                btn.ForeColor = Color.White
                btn.UseVisualStyleBackColor = False
                ' Bold font
                Dim f = btn.Font
                If f Is Nothing Then f = System.Drawing.SystemFonts.DefaultFont
                btn.Font = New Font(f.FontFamily, f.Size, FontStyle.Bold)
            Else
                ' The border is cleared before returning to Standard style.
                btn.FlatAppearance.BorderSize = 0
                btn.FlatStyle = FlatStyle.Standard
                btn.BackColor = SystemColors.Control
                btn.ForeColor = SystemColors.ControlText
                btn.UseVisualStyleBackColor = True
                ' Normal font
                Dim f2 = btn.Font
                If f2 Is Nothing Then f2 = System.Drawing.SystemFonts.DefaultFont
                btn.Font = New Font(f2.FontFamily, f2.Size, FontStyle.Regular)
            End If
        Catch ex As Exception
        End Try
    End Sub
    ' ========================================
    ' Kodu 8 - Yardımcı: Infinite line projection
    ' Bir noktayı sonsuz çizgi üzerine projekte eden fonksiyon
    ' ========================================
    Private Function ProjectOnInfiniteLine(basePt As PointF, direction As PointF, point As PointF) As PointF
        ' Expects a unit-length direction: t is the dot product, i.e. the signed distance along
        ' it. Example: base (0,0), direction (1,0), point (3,4) gives t = 3 and result (3,0). A
        ' non-unit direction scales the result by its squared length: direction (2,0) gives t = 6
        ' and result (12,0).
        Dim dx As Single = direction.X
        Dim dy As Single = direction.Y
        Dim t As Single = (point.X - basePt.X) * dx + (point.Y - basePt.Y) * dy
        Return New PointF(basePt.X + t * dx, basePt.Y + t * dy)
    End Function
    ' ========================================
    ' PURGE komutu handler'ları
    ' Tüm kullanılmayan tanımlamaları (katman, yazı stili, ölçü stili, blok)
    ' silmek için bir PurgeForm penceresi açar.
    ' ========================================
    ' ========================================
    ' Kodu 1 - Helper: StartPurgeCommand
    ' Görevi: Purge dialog'unu doğrudan gösterir (seçim gerekmez).
    '         Kullanıcı hangi kategorilerin temizleneceğini seçer.
    ' ========================================
    Private Sub StartPurgeCommand()
        If Entities Is Nothing OrElse Entities.Count = 0 Then
            KomutAdiToolStripStatusLabel1.Text = "PURGE - Çizim boş, temizlenecek tanım yok"
            Return
        End If

        ' Using disposes the dialog on every path, including the early Returns.
        Using purgeForm As New PurgeForm(Entities, LayerManagerRef)
            If purgeForm.ShowDialog(Me) <> DialogResult.OK Then
                ' Kullanıcı vazgeçti
                Return
            End If

            ' This method deletes nothing itself. After OK it only records undo state and
            ' refreshes caches and combos.
            Dim result = purgeForm.PurgeResult
            If result Is Nothing OrElse result.TotalCount = 0 Then
                KomutAdiToolStripStatusLabel1.Text = "PURGE - Silinecek tanım yok"
                Return
            End If

            ' Purge sonrası durumu kaydet (Geri Al desteği için).
            SaveState()
            MarkSpatialGridDirty()
            ' The combos are refreshed after the purge so removed layers and styles are no longer
            ' offered.
            SyncLayerComboBoxWithManager()
            RefreshTextStyleComboBox()
            RefreshDimStylesComboBox()

            PanelCanvas.Invalidate()

            KomutAdiToolStripStatusLabel1.Text = $"PURGE tamamlandı: {result.LayersPurged} katman, " &
                                                 $"{result.TextStylesPurged} yazı stili, " &
                                                 $"{result.DimStylesPurged} ölçü stili, " &
                                                 $"{result.BlocksPurged} blok silindi"
        End Using
    End Sub

    Private Sub PurgeToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles PurgeToolStripMenuItem.Click
        StartPurgeCommand()
    End Sub

    Private Sub BtnPurge_Click(sender As Object, e As EventArgs) Handles BtnPurge.Click
        StartPurgeCommand()
    End Sub
    ' ========================================
    ' DimContinue komutu (v25.7.19): Bir kaynak doğrusal ölçünün bitiş noktasından
    ' başlayarak zincirleme yeni doğrusal ölçüler ekler. Yeni ölçüler kaynağın
    ' katman, renk, çizgi tipi, çizgi kalınlığı, yön ve ölçü stilini alır.
    '
    ' Kullanım: İki farklı giriş biçimi desteklenir:
    '   1. Kullanıcı önce bir LinearDimensionEntity seçer, ardından komutu
    '      çalıştırır → kaynak olarak seçilen entity kullanılır.
    '   2. Kullanıcı komutu çalıştırır, ölçüye tıklar → kaynak o ölçüden alınır.
    '============================================================================================
    Private Sub StartDimContinueCommand()
        ' Any running command is reset first. Only the first LinearDimensionEntity in selection
        ' order is used, and other selected entities are ignored.
        If Not String.IsNullOrEmpty(CurrentCommand) Then ResetCommand()

        ' Seçili bir LinearDimensionEntity var mı?
        Dim selectedDim As LinearDimensionEntity = Nothing
        If _selectionManager IsNot Nothing AndAlso _selectionManager.Count > 0 Then
            For Each sel In _selectionManager.Selected
                If TypeOf sel Is LinearDimensionEntity Then
                    selectedDim = CType(sel, LinearDimensionEntity)
                    Exit For
                End If
            Next
        End If

        ' ResetDimContinueState must run before BeginDimContinueFrom, otherwise the reset would
        ' wipe the values just copied from the source.
        SetCurrentCommand("dimcontinue")
        ResetDimContinueState()

        If selectedDim IsNot Nothing Then
            ' Seçili ölçü ile devam modu başlat
            BeginDimContinueFrom(selectedDim)
        Else
            dimContinueStage = 0
            KomutAdiToolStripStatusLabel1.Text = "DimContinue - Önce bir doğrusal ölçü SEÇİN (sonra komutu çalıştırın)"
            PanelCanvas.Cursor = Cursors.Cross
            PanelCanvas.Focus()
            PanelCanvas.Invalidate()
        End If
    End Sub

    ' ========================================
    ' Kodu 2 - Helper: BeginDimContinueFrom
    ' Görevi: Verilen LinearDimensionEntity'yi kaynak olarak işaretler ve
    '         ikinci noktayı bekleme durumuna geçirir.
    ' ========================================
    Private Sub BeginDimContinueFrom(kaynak As LinearDimensionEntity)
        ' Captures the chain start and styling now. Later links reuse these values.
        dimContinueSource = kaynak
        dimContinueLastEnd = kaynak.EndPoint
        dimContinueOrientation = kaynak.DimensionOrientation
        dimContinueStyleName = kaynak.DimensionStyleName
        dimContinueLayer = kaynak.Layer
        dimContinueColor = kaynak.Color
        dimContinueLineType = kaynak.LineType
        dimContinueLineWeight = kaynak.LineWeight

        ' v25.7.31: kaynak ölçünün WCS dimension-line level'ını absolute olarak kaydet.
        Dim dimLineStart As PointF = kaynak.GetDimensionLinePosition().Item1
        ' Orientation must be non-Nothing here. Only horizontal (Y) and vertical (X) record a
        ' level, and other orientations get NaN.
        Select Case dimContinueOrientation.ToLower()
            Case "horizontal"
                dimContinueAbsoluteLevel = dimLineStart.Y
            Case "vertical"
                dimContinueAbsoluteLevel = dimLineStart.X
            Case Else
                dimContinueAbsoluteLevel = Single.NaN
        End Select

        ' The count restarts for each new source. Stage 1 waits for the next point.
        dimContinueCount = 0
        dimContinueStage = 1
    End Sub

    ' ========================================
    ' Kodu 3 - Helper: ResetDimContinueState
    ' Görevi: DimContinue state değişkenlerini temiz değerlere döndürür.
    ' ========================================
    Private Sub ResetDimContinueState()
        ' Apart from the offset, these defaults are overwritten by BeginDimContinueFrom. 0.15 is
        ' the fallback offset.
        dimContinueStage = 0
        dimContinueSource = Nothing
        dimContinueLastEnd = PointF.Empty
        dimContinueOrientation = "horizontal"
        dimContinueOffset = 0.15F
        dimContinueStyleName = ""
        dimContinueLayer = "0"
        dimContinueColor = "ByLayer"
        dimContinueLineType = "ByLayer"
        dimContinueLineWeight = 0.0F
        dimContinueCount = 0
    End Sub

    ' ========================================
    ' Kodu 4 - Helper: HandleDimContinueClick
    ' Görevi: DimContinue komutu aktifken tıklamaları işler.
    '   - Stage 0: Kullanıcı henüz ölçü seçmemiş, HitTest ile bir LinearDimensionEntity
    '     aranır.
    '   - Stage 1: Kaynak işlendi, kullanıcı yeni ölçünün 2. noktasını bekler.
    '     Yeni entity eklendikten sonra state, yeni entity'ye geçer (zincir).
    ' ========================================
    Private Sub HandleDimContinueClick(e As MouseEventArgs, worldPoint As PointF)
        If CurrentCommand.ToLower() <> "dimcontinue" Then Exit Sub

        If dimContinueStage = 0 Then
            ' Kaynak seçimi: Önce mevcut seçimde ölçü var mı kontrol et
            Dim hitDim As LinearDimensionEntity = Nothing
            ' In stage 0 an existing selection takes priority over the clicked position.
            If _selectionManager IsNot Nothing AndAlso _selectionManager.Count > 0 Then
                For Each sel In _selectionManager.Selected
                    If TypeOf sel Is LinearDimensionEntity Then
                        hitDim = CType(sel, LinearDimensionEntity)
                        Exit For
                    End If
                Next
            End If
            ' Seçimde yoksa yeni tıklamadan ara
            If hitDim Is Nothing Then
                Dim hit = _selectionService.HitTest(worldPoint, zoomLevel)
                hitDim = TryCast(hit, LinearDimensionEntity)
            End If
            If hitDim Is Nothing Then
                KomutAdiToolStripStatusLabel1.Text = "DimContinue - Bir doğrusal ölçüye tıklayın (ESC: İptal)"
                Exit Sub
            End If
            BeginDimContinueFrom(hitDim)
            Exit Sub
        End If

        ' Stage 1: Yeni ölçünün 2. noktasını al
        If dimContinueStage = 1 Then
            Dim p2 As PointF = worldPoint
            ' The snapped point is used only when it moves the click by more than 0.0001.
            If SnapEnabled Then
                Dim snapped = SnapPointWCS(worldPoint, Nothing)
                If CalculateDistance(snapped, worldPoint) > 0.0001F Then p2 = snapped
            End If

            ' Nokta kaynak ölçünün bitişiyle çakışıyorsa engelle
            If CalculateDistance(p2, dimContinueLastEnd) < 0.001F Then
                ' Raw click'e geri dön (snap olmadan)
                Dim raw = ScreenToWorld(New PointF(e.X, e.Y))
                If CalculateDistance(raw, dimContinueLastEnd) >= 0.001F Then
                    p2 = raw
                Else
                    KomutAdiToolStripStatusLabel1.Text = "DimContinue - Nokta çok yakın, başka bir yere tıklayın"
                    Exit Sub
                End If
            End If

            ' v25.7.31: Dim-continue offset.
            '   - Horizontal/vertical: the new dim's dim line keeps the source's
            '     dim line level (source start + source offset - lastEnd on the measured
            '     axis; both get the same text clearance from the style when drawn).
            '   - Other orientations: the source's stored DimensionLineOffset.
            '   - Fallback (error, NaN or infinity): dimContinueOffset (default 0.15f).
            Dim chainOffset As Single = dimContinueOffset
            If dimContinueSource IsNot Nothing Then
                Try
                    Select Case dimContinueOrientation.ToLower()
                        Case "horizontal"
                            ' Keeps the new dimension line at the source's level on the measured
                            ' axis. Example: source start at Y = 0 with offset 10 and last end at
                            ' Y = 7 give an offset of 3.
                            chainOffset = dimContinueSource.StartPoint.Y + dimContinueSource.DimensionLineOffset - dimContinueLastEnd.Y
                        Case "vertical"
                            chainOffset = dimContinueSource.StartPoint.X + dimContinueSource.DimensionLineOffset - dimContinueLastEnd.X
                        Case Else
                            ' Non-h/v: use source's stored offset directly.
                            chainOffset = dimContinueSource.DimensionLineOffset
                    End Select
                Catch
                    ' Any exception while reading the source falls back to the default offset.
                    chainOffset = dimContinueOffset
                End Try
            End If
            ' Catches NaN or infinite results that would place the dimension line nowhere.
            If Single.IsNaN(chainOffset) OrElse Single.IsInfinity(chainOffset) Then
                chainOffset = dimContinueOffset
            End If

            ' The new dimension spans from the last chain end to the clicked point. An empty layer
            ' falls back to the active layer, which requires LayerManagerRef.
            Dim yeniDim = New LinearDimensionEntity(dimContinueLastEnd, p2) With {
                .Layer = If(String.IsNullOrEmpty(dimContinueLayer), LayerManagerRef.AktifKatman.Name, dimContinueLayer),
                .Color = If(String.IsNullOrEmpty(dimContinueColor), "ByLayer", dimContinueColor),
                .LineType = If(String.IsNullOrEmpty(dimContinueLineType), "ByLayer", dimContinueLineType),
                .LineWeight = dimContinueLineWeight,
                .DimensionOrientation = dimContinueOrientation,
                .DimensionLineOffset = chainOffset,
                .DimensionStyleName = dimContinueStyleName
            }

            ' LineWeightIsByLayer korunsun (kaynak ölçü ByLayer ise yeni de ByLayer)
            If dimContinueSource IsNot Nothing Then
                ' Copied from the latest source. After the first link this is the previous chained
                ' dimension, which itself carries the original's flag.
                yeniDim.LineWeightIsByLayer = dimContinueSource.LineWeightIsByLayer
            End If

            ' The undo state is saved after every link, so each chained dimension can be undone on
            ' its own. The spatial grid is marked dirty so hit tests see the new entity.
            Entities.Add(yeniDim)
            SaveState()
            MarkSpatialGridDirty()

            ' Zincirle: bir sonraki ölçü yeni eklenen ölçüden başlar
            dimContinueLastEnd = p2
            dimContinueCount += 1
            ' The next link reads its offset from this newest dimension. Layer, colour, style and
            ' orientation stay the values captured from the first source.
            dimContinueSource = yeniDim
            PanelCanvas.Invalidate()
            KomutAdiToolStripStatusLabel1.Text = $"DimContinue - {dimContinueCount}. ölçü eklendi. Devam edin (Sağ tık: Bitir, ESC: İptal)"
        End If
    End Sub

    Private Sub Btn_DimContinue_Click(sender As Object, e As EventArgs) Handles Btn_DimContinue.Click
        StartDimContinueCommand()
    End Sub

    Private Sub DimcontineuToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles DimcontineuToolStripMenuItem.Click
        StartDimContinueCommand()
    End Sub

    Private Sub OnlineYardimToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles OnlineYardimToolStripMenuItem.Click
        Try
            ' Varsayılan web tarayıcısında aç
            Process.Start(New ProcessStartInfo("https://docs.example/welveza/JalmelioCADkullanmaKilavuzu.php") With {.UseShellExecute = True})
            KomutAdiToolStripStatusLabel1.Text = "Online kılavuz tarayıcıda açıldı"
        Catch ex As ComponentModel.Win32Exception
            ' Varsayılan tarayıcı açılamıyorsa, URL'yi panoya kopyalamayı öner
            Dim result = MessageBox.Show(
                "Varsayılan tarayıcı açılamadı." & vbCrLf & vbCrLf &
                "URL'yi panoya kopyalayıp manuel açmak ister misiniz?" & vbCrLf & vbCrLf &
                "https://docs.example/welveza/JalmelioCADkullanmaKilavuzu.php",
                "Online Yardım",
                MessageBoxButtons.YesNo,
                MessageBoxIcon.Question)

            If result = DialogResult.Yes Then
                Try
                    ' The clipboard can be locked by another process, so a failure only updates
                    ' the status text.
                    Clipboard.SetText("https://docs.example/welveza/JalmelioCADkullanmaKilavuzu.php")
                    KomutAdiToolStripStatusLabel1.Text = "Kılavuz adresi panoya kopyalandı"
                Catch
                    KomutAdiToolStripStatusLabel1.Text = "Panoya kopyalama başarısız"
                End Try
            End If
        Catch ex As Exception
            MessageBox.Show(
                "Online kılavuz açılırken hata oluştu:" & vbCrLf & vbCrLf & ex.Message,
                "Hata",
                MessageBoxButtons.OK,
                MessageBoxIcon.Error)
            KomutAdiToolStripStatusLabel1.Text = "Online yardım hatası: " & ex.Message
        End Try
    End Sub

    ' ========================================
    ' Kullanıcı bir LinearDimensionEntity'ye tıkladığında çağrılır.
    ' Ölçü yazısını düzenleme dialog'unu açar, override'ı günceller.
    ' ========================================
    Private Sub EditDimensionText(dimEnt As LinearDimensionEntity)
        If dimEnt Is Nothing Then Return

        ' A null override is shown as empty. "F2" in invariant culture gives, for example, 1234.5
        ' as "1234.50".
        Dim currentText As String = If(dimEnt.TextOverride, "")
        Dim measuredDist As Single = dimEnt.GetMeasuredDistance()
        Dim formatStr As String = "F2"
        Dim autoText As String = measuredDist.ToString(formatStr, System.Globalization.CultureInfo.InvariantCulture)

        Dim promptMessage As String = "Ölçü yazısını düzenleyin:" & vbCrLf & vbCrLf &
                                     "Ölçülen değer: " & autoText & " " & GetUnitAbbreviation() & vbCrLf &
                                     "Otomatik değere dönmek için BOŞ bırakıp OK'a basın." & vbCrLf & vbCrLf &
                                     "Özel metinler için <> karakteri ölçülen değeri temsil eder." & vbCrLf &
                                     "Örnek: 'L=<>'  →  'L=" & autoText & "'"

        Dim kullaniciTextBox As String = InputBox(promptMessage, "Ölçü Yazısını Düzenle", currentText)

        ' InputBox returns an empty string for Cancel too, so clearing an override is confirmed first.
        If kullaniciTextBox Is Nothing Then Return
        If kullaniciTextBox.Length = 0 AndAlso currentText.Length > 0 AndAlso
           MessageBox.Show("Ölçü yazısı otomatik değere döndürülsün mü?", "Ölçü Yazısını Düzenle",
                           MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then Return

        ' Değişiklik yoksa hiçbir şey yapma
        If kullaniciTextBox = currentText Then Return

        ' Boş input = override'ı temizle (otomatik değere dönüş)
        dimEnt.TextOverride = kullaniciTextBox.Trim()
        ' Override text changes the dimension's extent, so cached bounds are dropped before the
        ' redraw.
        dimEnt.InvalidateBoundsCache()

        ' State kaydet
        SaveState()
        PanelCanvas.Invalidate()

        If String.IsNullOrEmpty(dimEnt.TextOverride) Then
            KomutAdiToolStripStatusLabel1.Text = "Ölçü yazısı otomatik değere döndürüldü (" & autoText & ")"
        Else
            KomutAdiToolStripStatusLabel1.Text = "Ölçü yazısı değiştirildi: " & dimEnt.TextOverride
        End If
    End Sub

    ' AlignedDimensionEntity'ye tıklandığında override metin girişi
    Private Sub EditAlignedDimensionText(dimEnt As AlignedDimensionEntity)
        If dimEnt Is Nothing Then Return
        Dim currentText As String = If(dimEnt.TextOverride, "")
        ' The value shown is the distance between ScreenStart and ScreenEnd.
        Dim measuredDist As Single = CalculateDistance(dimEnt.ScreenStart, dimEnt.ScreenEnd)

        Dim autoText As String = measuredDist.ToString("F2", System.Globalization.CultureInfo.InvariantCulture)

        Dim promptMessage As String = "Hizalı ölçü yazısını düzenleyin:" & vbCrLf & vbCrLf &
                                     "Ölçülen değer: " & autoText & " " & GetUnitAbbreviation() & vbCrLf &
                                     "Otomatik değere dönmek için BOŞ bırakıp OK'a basın." & vbCrLf & vbCrLf &
                                     "Özel metinler için <> karakteri ölçülen değeri temsil eder." & vbCrLf &
                                     "Örnek: 'L=<>'  →  'L=" & autoText & "'"

        Dim kullaniciTextBox As String = InputBox(promptMessage, "Hizalı Ölçü Yazısını Düzenle", currentText)
        If kullaniciTextBox Is Nothing Then Return
        If kullaniciTextBox.Length = 0 AndAlso currentText.Length > 0 AndAlso
           MessageBox.Show("Ölçü yazısı otomatik değere döndürülsün mü?", "Hizalı Ölçü Yazısını Düzenle",
                           MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then Return
        If kullaniciTextBox = currentText Then Return
        ' Text that is empty after trimming clears the override, the same rule as for linear
        ' dimensions.
        dimEnt.TextOverride = kullaniciTextBox.Trim()
        dimEnt.InvalidateBoundsCache()
        SaveState()
        PanelCanvas.Invalidate()
        If String.IsNullOrEmpty(dimEnt.TextOverride) Then
            KomutAdiToolStripStatusLabel1.Text = "Hizalı ölçü yazısı otomatik değere döndürüldü (" & autoText & ")"
        Else
            KomutAdiToolStripStatusLabel1.Text = "Hizalı ölçü yazısı değiştirildi: " & dimEnt.TextOverride
        End If
    End Sub


End Class
