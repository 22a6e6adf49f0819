' Builds parallel offsets of polylines, draws and hit-tests line grips, keeps the spatial grid
' current, repeats the last command, manages text-style selection and runs printing for the
' drawing form. The offset routine computes one left normal per segment and joins neighbouring
' segments with a single miter point or two bevel points. Grip drawing and grip hit-testing both
' go through WorldToScreen, so sizes and tolerances are in pixels. The spatial grid is rebuilt
' lazily: MarkSpatialGridDirty only sets flags, and EnsureSpatialGrid rebuilds when a flag is set
' or no grid exists. Printing opens a modeless settings dialog, and its result event calls
' ExecutePrint, which chooses the print area and passes page drawing to PrintLayout.
Imports System.Timers
Imports Microsoft.VisualBasic.CompilerServices
Imports System.Windows.Forms.DataVisualization.Charting
Imports System.Drawing.Printing
Imports System.Runtime.InteropServices

Partial Public Class Form1
    Inherits Form

    'Yazı stili ile ilgili değişkenleri tanımla


    Private Function CalculateParallelOffsetForMultiline(pts As List(Of PointF), offset As Single) As List(Of PointF)
        ' With fewer than two points there is no segment and so no direction, and the caller gets
        ' Nothing rather than an empty list.
        If pts Is Nothing OrElse pts.Count < 2 Then Return Nothing

        Dim OffsetPts As New List(Of PointF)()
        ' n is the segment count, so SegmentNormals holds exactly n entries, indexed 0 to n-1.
        Dim n As Integer = pts.Count - 1

        ' Her segment için normal vektörlerini hesapla
        Dim SegmentNormals(n - 1) As PointF

        For i As Integer = 0 To n - 1
            Dim DirX As Single = pts(i + 1).X - pts(i).X
            Dim DirY As Single = pts(i + 1).Y - pts(i).Y
            ' The left normal is (-dy, dx) divided by the length. For a segment from (0,0) to
            ' (10,0) it is (0,1), so a positive offset moves the copy toward +Y.
            Dim Length As Single = CSng(Math.Sqrt(DirX * DirX + DirY * DirY))

            ' ✅ Sıfır uzunlukta segment kontrolü
            If Length < 0.0001F Then
                ' Önceki normal'i kullan veya birim vektör kullan
                If i > 0 Then
                    ' A segment of zero length takes the previous normal so the join logic below
                    ' still has a direction. A zero-length first segment gets a zero normal, which
                    ' leaves its offset point on the original point.
                    SegmentNormals(i) = SegmentNormals(i - 1)
                Else
                    SegmentNormals(i) = New PointF(0, 0)
                End If
            Else
                ' Normalize et ve soldan en (perpendicular)
                SegmentNormals(i) = New PointF(-DirY / Length, DirX / Length)
            End If
        Next
        ' The first point moves only along the first segment's normal, because no earlier segment
        ' exists to join with.
        OffsetPts.Add(New PointF(pts(0).X + SegmentNormals(0).X * offset,
                                  pts(0).Y + SegmentNormals(0).Y * offset))
        ' Each interior vertex is shared by segment i-1 and segment i, so its join uses both of
        ' their normals.
        For i As Integer = 1 To pts.Count - 2
            Dim n1 As PointF = SegmentNormals(i - 1)
            Dim n2 As PointF = SegmentNormals(i)

            ' ✅ BEVEL SORUNUNU ÇÖZME
            ' Miter açı vektörü hesapla
            Dim MiterX As Single = n1.X + n2.X
            Dim MiterY As Single = n1.Y + n2.Y
            ' The sum of two unit normals has length 2·cos(half the angle between them). It
            ' shrinks toward zero when the path doubles back on itself.
            Dim Length As Single = CSng(Math.Sqrt(MiterX * MiterX + MiterY * MiterY))

            ' ✅ U-dönüşü veya düz açı kontrolü
            If Length < 0.001F Then
                ' For a U-turn the miter direction is undefined, so one point is placed on each
                ' segment's offset line. In that case the output has more points than the input.
                OffsetPts.Add(New PointF(pts(i).X + n1.X * offset, pts(i).Y + n1.Y * offset))
                OffsetPts.Add(New PointF(pts(i).X + n2.X * offset, pts(i).Y + n2.Y * offset))
                Continue For
            End If

            ' Miter yönünü normalize et
            Dim MiterDir As New PointF(MiterX / Length, MiterY / Length)

            ' Offset miktarını hesapla
            Dim Angle As Single = MiterDir.X * n1.X + MiterDir.Y * n1.Y
            ' This limit caps the miter at four times the offset distance. Sharper corners fall
            ' back to a bevel.
            Dim maxMiterLength As Single = 4.0F

            ' Angle is the cosine between the miter direction and the first normal. Dividing by it
            ' gives the distance along the miter that keeps the point exactly offset away from
            ' both segments. Example: at a 90° corner the normals are (0,1) and (-1,0), MiterDir
            ' is (-0.707,0.707), Angle is 0.707, and MiterOffset is about 1.414·offset.
            Dim MiterOffset As Single = offset / Angle

            ' ✅ Çok fazla miter length varsa bevel'e düşür
            If Math.Abs(Angle) < 0.0001F OrElse Math.Abs(MiterOffset) > Math.Abs(offset) * maxMiterLength Then
                ' Bevel kullan (iki nokta ekle)
                OffsetPts.Add(New PointF(pts(i).X + n1.X * offset,
                                         pts(i).Y + n1.Y * offset))
                ' A bevel is chosen when Angle drops below 0.25, which is when the normals differ
                ' by more than about 151 degrees. The corner then gets one point on each segment's
                ' offset line instead of a long spike.
                OffsetPts.Add(New PointF(pts(i).X + n2.X * offset,
                                         pts(i).Y + n2.Y * offset))
            Else
                ' Miter kullan (tek nokta)
                OffsetPts.Add(New PointF(pts(i).X + MiterDir.X * MiterOffset,
                                         pts(i).Y + MiterDir.Y * MiterOffset))
            End If
        Next

        ' Son nokta - son segmentin normalini kullan
        Dim lastIndex As Integer = pts.Count - 1
        ' The last point uses only the last segment's normal, mirroring how the first point is
        ' handled.
        OffsetPts.Add(New PointF(pts(lastIndex).X + SegmentNormals(n - 1).X * offset,
                                  pts(lastIndex).Y + SegmentNormals(n - 1).Y * offset))

        ' The output count equals the input count plus one for each vertex that was beveled or
        ' treated as a U-turn.
        Return OffsetPts
    End Function

    ''' <summary>
    ''' Draws a filled cyan square at each endpoint and then a blue outline over it. The fill comes
    ''' first so the border stays visible.
    ''' </summary>
    Private Sub DrawLineGrips(g As Graphics, line As LineEntity)
        Dim StartScreen As PointF = WorldToScreen(line.StartPoint)
        Dim EndScreen As PointF = WorldToScreen(line.EndPoint)

        ' Başlangıç ve bitiş noktası ~ camgöbeği dolgu
        Using b As New SolidBrush(Color.Cyan)
            ' Each square is shifted by half of GRIP_SIZE so that it is centred on the endpoint's
            ' screen position.
            g.FillRectangle(b, StartScreen.X - GRIP_SIZE / 2, StartScreen.Y - GRIP_SIZE / 2, GRIP_SIZE, GRIP_SIZE)
            g.FillRectangle(b, EndScreen.X - GRIP_SIZE / 2, EndScreen.Y - GRIP_SIZE / 2, GRIP_SIZE, GRIP_SIZE)
        End Using
        ' mavi cerceve
        Using p As New Pen(Color.Blue, 1)
            g.DrawRectangle(p, StartScreen.X - GRIP_SIZE / 2, StartScreen.Y - GRIP_SIZE / 2, GRIP_SIZE, GRIP_SIZE)
            g.DrawRectangle(p, EndScreen.X - GRIP_SIZE / 2, EndScreen.Y - GRIP_SIZE / 2, GRIP_SIZE, GRIP_SIZE)
        End Using

    End Sub


    ''' <summary>
    ''' Returns True with grip index 0 for the start point or 1 for the end point. The start is
    ''' tested first, so it wins when both endpoints are within tolerance. On False, the ByRef
    ''' outputs are left untouched.
    ''' </summary>
    Private Function HitTestGrip(worldPoint As PointF,
                             ByRef outEntity As Entity,
                             ByRef outGripIndex As Integer) As Boolean
        ' --- Kilit kontrolleri ---
        ' Sadece TEK nesne varsa ve ÇİZGİ ise grip sürüklemeye izin ver
        If SelectedEntities.Count <> 1 Then Return False
        ' Grip dragging is allowed only for one selected line on a selectable layer. Any other
        ' selection makes the method return False before any coordinates are computed.
        If Not TypeOf SelectedEntities(0) Is LineEntity Then Return False

        ' Kilitli katman / layer durumu: seçilemeyen nesne gripten düzenlenmez
        If Not LayerManagerRef.CanSelectEntity(SelectedEntities(0)) Then Return False

        ' world/screen hesaplarına geç
        If SelectedEntities.Count <> 1 Then Return False
        If Not TypeOf SelectedEntities(0) Is LineEntity Then Return False

        Dim line As LineEntity = CType(SelectedEntities(0), LineEntity)
        ' Both endpoints and the clicked point are converted to screen space, so the tolerance is
        ' in pixels and grips are equally easy to hit at any zoom.
        Dim sScreen As PointF = WorldToScreen(line.StartPoint)
        Dim eScreen As PointF = WorldToScreen(line.EndPoint)

        ' Tıklanan dünya noktasını ekran koordinatına çevirerek test et
        Dim s As PointF = WorldToScreen(worldPoint)

        ' Basit piksel toleransı (ör: 8 px)
        If CalculateDistance(s, sScreen) <= GRIP_HIT_TOLERANCE Then
            outEntity = line
            outGripIndex = 0
            Return True
        End If
        ' The end grip is reached only when the start grip missed.
        If CalculateDistance(s, eScreen) <= GRIP_HIT_TOLERANCE Then
            outEntity = line
            outGripIndex = 1
            Return True
        End If

        Return False
    End Function

#Region "Spatial Grid Management"

    ''' <summary>
    ''' Sizes grid cells from the extent of the visible entities, then rebuilds the grid and clears
    ''' the dirty flag. The intersection cache is marked stale because it depends on the grid.
    ''' </summary>
    Private Sub RebuildSpatialGrid()
        Dim customCellSize As Single = SPATIAL_CELL_SIZE
        If Entities IsNot Nothing AndAlso Entities.Count > 0 Then
            Dim minX As Single = Single.MaxValue
            Dim minY As Single = Single.MaxValue
            Dim maxX As Single = Single.MinValue
            Dim maxY As Single = Single.MinValue
            Dim validCount As Integer = 0

            ' Hidden and null entities are left out of the extent used to size cells.
            For iIndex = 0 To Entities.Count - 1
                Dim entity As Entity = Entities(iIndex)
                If entity Is Nothing OrElse Not entity.IsVisible Then Continue For
                Dim bbox As RectangleF = entity.GetCachedBoundingBox()
                ' Bounding boxes with NaN positions or infinite sizes are skipped so that they
                ' cannot stretch the extent without limit.
                If Single.IsNaN(bbox.X) OrElse Single.IsNaN(bbox.Y) OrElse
                   Single.IsInfinity(bbox.Width) OrElse Single.IsInfinity(bbox.Height) Then Continue For
                If bbox.Left < minX Then minX = bbox.Left
                If bbox.Top < minY Then minY = bbox.Top
                If bbox.Right > maxX Then maxX = bbox.Right
                If bbox.Bottom > maxY Then maxY = bbox.Bottom
                validCount += 1
            Next

            If validCount > 0 AndAlso maxX >= minX AndAlso maxY >= minY Then
                ' The larger side is used so that square cells cover the whole extent.
                Dim worldWidth As Single = Math.Max(maxX - minX, maxY - minY)
                ' The target is sqrt(count)·1.5 clamped to 50–150. That value only exceeds 50
                ' above about 1,111 entities. Example: 400 entities give 30, which is clamped to
                ' 50, so a 1000-unit extent gets 20-unit cells. 10,000 entities give 150.
                Dim targetCellCount As Single = CSng(Math.Max(50.0, Math.Min(150.0, Math.Sqrt(validCount) * 1.5)))
                ' An extent of 0.01 or less keeps SPATIAL_CELL_SIZE. Otherwise cells are never
                ' smaller than 0.05.
                If worldWidth > 0.01F Then customCellSize = Math.Max(0.05F, worldWidth / targetCellCount)
            End If
        End If

        _spatialGrid = New SpatialGrid(customCellSize)
        ' The grid receives the full entity list. The visibility filter above only affected cell
        ' sizing.
        If Entities IsNot Nothing Then _spatialGrid.Rebuild(Entities)
        _spatialGridDirty = False
        _intersectionCacheDirty = True
    End Sub

    ''' <summary>
    ''' Only sets flags and is cheap to call after each edit. The actual rebuild waits until
    ''' EnsureSpatialGrid runs.
    ''' </summary>
    Friend Sub MarkSpatialGridDirty()
        _spatialGridDirty = True
        _intersectionCacheDirty = True
    End Sub

    Private Sub EnsureSpatialGrid()
        ' Rebuilds when the grid is flagged dirty or has never been built.
        If _spatialGridDirty OrElse _spatialGrid Is Nothing Then RebuildSpatialGrid()
    End Sub

#End Region

#Region "Modify Commands"

    ' ── SİLME KOMUTU ─────────────────────────────────────────────────────────

    Private Sub ExecuteEraseCommand()
        ' With nothing selected, only a prompt is shown. Focus returns to the canvas in both
        ' branches so keyboard input keeps reaching it.
        If SelectedEntities.Count = 0 Then
            KomutAdiToolStripStatusLabel1.Text = "Silinecek nesne secin"
            PanelCanvas.Focus()
            Return
        End If
        DeleteSelectedEntities()
        PanelCanvas.Focus()
    End Sub

    ' ── TEKRAR KOMUTU ────────────────────────────────────────────────────────
    Private Sub RepeatLastCommand()
        ' A call that comes within COMMAND_REPEAT_TIMEOUT_MS of the last successful repeat is
        ' ignored, which absorbs quick repeated key presses.
        If (DateTime.Now - lastCommandTime).TotalMilliseconds < COMMAND_REPEAT_TIMEOUT_MS Then Return
        If String.IsNullOrEmpty(lastCommand) Then
            KomutAdiToolStripStatusLabel1.Text = "↻ Tekrarlanacak komut yok"
            Return
        End If
        ' The timestamp is updated only once a command is known to exist. A failed attempt
        ' therefore does not start the timeout.
        lastCommandTime = DateTime.Now
        ' Matching uses the lowercased name, but Case Else passes the original lastCommand to
        ' ProcessCommand.
        Dim cmd As String = lastCommand.ToLower()
        Try
            Select Case cmd
                Case "matchprop"
                    StartMatchPropCommand()
                    KomutAdiToolStripStatusLabel1.Text = "↻ Özellik Eşle - Kaynak nesneyi seçin"
                Case "stretch"
                    StartStretchCommand()
                    KomutAdiToolStripStatusLabel1.Text = "↻ Esnet - Nesneleri seçin"
                Case "scale"
                    StartScaleCommand()
                    KomutAdiToolStripStatusLabel1.Text = "↻ Ölçekle - Nesneleri seçin"
                Case "line", "circle", "rectangle", "polyline", "multiline", "arc",
                     "ellipse", "spline", "hatch", "text", "dimlinear", "dimaligned",
                     "select", "point", "polygon"
                    SetCurrentCommand(cmd)
                    KomutAdiToolStripStatusLabel1.Text = $"↻ Komut tekrarlandı: {cmd}"
                Case "move"
                    SetCurrentCommand("move")
                    ' Move starts with an empty selection and editing turned off, so the user
                    ' picks objects afresh.
                    SelectedEntities.Clear()
                    IsEditing = False
                    KomutAdiToolStripStatusLabel1.Text = "↻ Taşıma - Önce nesneleri seçin"
                Case "rotate"
                    StartRotateCommand()
                    KomutAdiToolStripStatusLabel1.Text = "↻ Döndür - Nesneleri seçin"
                Case "mirror"
                    StartMirrorCommand()
                    KomutAdiToolStripStatusLabel1.Text = "↻ Aynala - Nesneleri seçin"
                Case "offset"
                    StartOffsetCommand()
                    KomutAdiToolStripStatusLabel1.Text = "↻ Offset - Nesneyi seçin"
                Case "extend"
                    StartExtendCommand()
                    KomutAdiToolStripStatusLabel1.Text = "↻ Uzat - Sınır nesnesini seçin"
                Case "trim"
                    ' Trim reuses the menu click handler and passes Nothing for both sender and
                    ' arguments.
                    TrimToolStripMenuItem_Click(Nothing, Nothing)
                    KomutAdiToolStripStatusLabel1.Text = "↻ Trim - Sınırları seçin"
                Case "copy"
                    SetCurrentCommand("copy")
                    KomutAdiToolStripStatusLabel1.Text = "↻ Kopyala"
                Case "explode"
                    If SelectedEntities.Count > 0 Then ExplodeSelectedEntities() _
                        Else KomutAdiToolStripStatusLabel1.Text = "↻ Explode - Önce nesne seçin"
                Case "erase", "del"
                    If SelectedEntities.Count > 0 Then DeleteSelectedEntities() _
                        Else KomutAdiToolStripStatusLabel1.Text = "↻ Sil - Önce nesne seçin"
                ' The zoom, undo and redo branches leave the status label unchanged.
                Case "zoom in" : ZoomIn()
                Case "zoom out" : ZoomOut()
                Case "zoom extents", "zoom all" : ZoomExtents()
                Case "undo" : Undo()
                Case "redo" : Redo()
                Case Else
                    ProcessCommand(lastCommand)
                    KomutAdiToolStripStatusLabel1.Text = $"↻ Komut tekrarlandı: {lastCommand}"
            End Select
            ' Every branch that finishes repaints the canvas. An exception skips the repaint and
            ' is shown in the status label instead of propagating.
            PanelCanvas.Invalidate()
        Catch ex As Exception
            KomutAdiToolStripStatusLabel1.Text = $"↻ Tekrar hatası: {ex.Message}"
        End Try
    End Sub

#End Region

#Region "Text Style Management"

    Private Sub InitializeTextStyleComboBox()
        ' Removing the handler before adding it keeps a single subscription even when
        ' initialisation runs more than once.
        RemoveHandler TextStyleComboBox.SelectedIndexChanged, AddressOf TextStyleComboBox_SelectedIndexChanged
        AddHandler TextStyleComboBox.SelectedIndexChanged, AddressOf TextStyleComboBox_SelectedIndexChanged
        RefreshTextStyleComboBox()
    End Sub

    Private Sub TextStyleComboBox_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs)
        ' A selected item that is not a TextStyle, or no selection at all, leaves the active style
        ' and the text fields unchanged.
        Dim selStyle As TextStyle = TryCast(TextStyleComboBox.SelectedItem, TextStyle)
        If selStyle IsNot Nothing Then
            ' The style's font and alignment values are copied into the form fields that new text
            ' uses.
            TextStyleManager.Instance.ActiveStyle = selStyle
            textFontFamily = selStyle.FontFamily
            textFontSize = selStyle.FontSize
            textFontStyle = selStyle.FontStyle
            textAlignment = selStyle.Alignment
            KomutAdiToolStripStatusLabel1.Text = $"Yazı stili: {selStyle.Name}"
        End If
    End Sub

    Public Sub RefreshTextStyleComboBox()
        If TextStyleComboBox Is Nothing Then Return
        TextStyleComboBox.BeginUpdate()
        Try
            ' The active style's name is captured before the list is reloaded. The selection is
            ' then restored by matching names, not object references.
            Dim currentName As String = TextStyleManager.Instance.ActiveStyle?.Name
            TextStyleComboBox.Items.Clear()
            For Each style As TextStyle In TextStyleManager.Instance.Styles
                TextStyleComboBox.Items.Add(style)
            Next
            Dim selStyle As TextStyle = TextStyleComboBox.Items.Cast(Of TextStyle)().
                FirstOrDefault(Function(s) s.Name = currentName)
            If selStyle IsNot Nothing Then
                ' Setting the selection raises SelectedIndexChanged, so the handler makes the
                ' chosen style active again.
                TextStyleComboBox.SelectedItem = selStyle
            ElseIf TextStyleComboBox.Items.Count > 0 Then
                ' When no style matches the saved name, the first style becomes selected and,
                ' through the handler, active.
                TextStyleComboBox.SelectedIndex = 0
            End If
        Finally
            TextStyleComboBox.EndUpdate()
        End Try
    End Sub

    Private Sub YaziStilleriToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles YaziStilleriToolStripMenuItem.Click
        ' The manager dialog is modal. The list is refreshed only after it closes so that added,
        ' removed or renamed styles show up.
        Using managerForm As New TextStyleManagerForm()
            managerForm.ShowDialog(Me)
            RefreshTextStyleComboBox()
            PanelCanvas.Invalidate()
        End Using
    End Sub

#End Region

#Region "  -PRİNT - "
    Private Sub YazdirToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles YazdirToolStripMenuItem.Click
        StartPrintCommand()
    End Sub

    Private Sub StartPrintCommand()
        ' An empty drawing stops before the dialog opens.
        If Entities Is Nothing OrElse Entities.Count = 0 Then
            MessageBox.Show("Yazdırılacak çizim yok.", "Bilgi", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        ' Clears any print window left over from an earlier print.
        _lastSelectedPrintArea = RectangleF.Empty

        ' The dialog is not wrapped in Using because it is shown modeless. It is closed inside the
        ' result handler.
        Dim printDialogForm As New PrintSettingsForm()
        printDialogForm.PrintEntities = Me.Entities
        printDialogForm.PrintLayerManager = Me.LayerManagerRef
        printDialogForm.PrintViewport = Me.viewport
        printDialogForm.PrintBackgroundColor = PanelCanvas.BackColor

        ' Window selection reaches the dialog through both a delegate property and an event. Both
        ' routes lead to dlg_StartWindowSelection.
        printDialogForm.PrintWindowSelector = AddressOf dlg_StartWindowSelection

        AddHandler printDialogForm.WindowSelectionRequested,
        Sub(onSelected As PrintWindowSelectedHandler)
            dlg_StartWindowSelection(onSelected)
        End Sub

        AddHandler printDialogForm.FormFinishedWithResult,
        Sub(result As PrintSettingsFormResult)
            Select Case result.Action
                Case PrintFormAction.Cancel
                    Exit Select

                Case PrintFormAction.Preview
                    ExecutePrint(result.Settings, directPrint:=False)

                Case PrintFormAction.Print
                    ExecutePrint(result.Settings, directPrint:=True)
            End Select

            ' Focus returns to the canvas after every outcome, including Cancel, and the dialog closes.
            Me.PanelCanvas.Focus()
            printDialogForm.Close()
        End Sub

        ' Show rather than ShowDialog leaves the canvas usable, so a print window can be picked
        ' while the dialog stays open.
        printDialogForm.Show(Me)
    End Sub

    ''' <summary>
    ''' Blocks the caller by pumping messages and polling every 20 ms until the callback records a
    ''' rectangle. The previous callback is restored afterwards. An empty rectangle is returned as
    ''' Nothing.
    ''' </summary>
    Private Function PromptPrintWindow() As RectangleF?
        Dim selectionComplete As Boolean = False
        Dim selectedArea As RectangleF? = Nothing
        Dim cancelled As Boolean = False
        Dim originalCallback = _printWindowCallback

        _printWindowSelecting = True
        _printWindowFirstPointSet = False
        _printWindowStart = PointF.Empty
        _printWindowEnd = PointF.Empty
        ' The lambda writes to this method's local variables, which is how the canvas's selection
        ' handling ends the wait loop.
        _printWindowCallback = Sub(rect As RectangleF)
                                   selectedArea = rect
                                   selectionComplete = True
                               End Sub

        PanelCanvas.Cursor = Cursors.Cross
        KomutAdiToolStripStatusLabel1.Text = "Yazdırma alanı - 1. köşeyi tıklayın (ESC: İptal)"
        PanelCanvas.Focus()
        PanelCanvas.Invalidate()

        While Not selectionComplete AndAlso Not cancelled
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        End While

        _printWindowCallback = originalCallback

        If selectedArea.HasValue AndAlso selectedArea.Value.IsEmpty Then
            Return Nothing
        End If

        Return selectedArea
    End Function

    ''' <summary>
    ''' Adapts the dialog's PrintWindowSelectedHandler to the plain rectangle callback that
    ''' StartPrintWindowSelection expects.
    ''' </summary>
    Private Sub dlg_StartWindowSelection(ByVal onSelected As PrintWindowSelectedHandler)
        StartPrintWindowSelection(Sub(rect As RectangleF)
                                      onSelected(rect)
                                  End Sub)
    End Sub

    Private Sub ExecutePrint(settings As PrintSettingsForm, Optional directPrint As Boolean = False)
        Using doc As New PrintDocument()

            ' If the printer name cannot be assigned, a warning is shown and the code continues.
            ' The validity check below then decides whether printing can proceed.
            If Not String.IsNullOrEmpty(settings.SelectedPrinterName) Then
                Try
                    doc.PrinterSettings.PrinterName = settings.SelectedPrinterName
                Catch ex As Exception
                    MessageBox.Show(
                    $"Yazıcı atanamadı: {settings.SelectedPrinterName}" & vbCrLf & ex.Message,
                    "Uyarı", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                End Try
            End If

            If Not doc.PrinterSettings.IsValid Then
                MessageBox.Show("Geçersiz yazıcı seçildi. Lütfen başka bir yazıcı seçin.", "Hata", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return
            End If

            Dim ps As PaperSize = settings.SelectedPaperSize
            Dim landscape As Boolean = settings.SelectedLandscape
            ' A new PaperSize is built from the selected size's name and dimensions, which are in
            ' hundredths of an inch.
            Dim psNew As New PaperSize(ps.PaperName, ps.Width, ps.Height)

            ' Failures while setting the printer's default page settings are ignored. The
            ' document's own page settings below are assigned without that guard.
            Try
                doc.PrinterSettings.DefaultPageSettings.PaperSize = psNew
                doc.PrinterSettings.DefaultPageSettings.Landscape = landscape
            Catch
            End Try
            doc.DefaultPageSettings.PaperSize = psNew
            doc.DefaultPageSettings.Landscape = landscape
            ' Margins are in hundredths of an inch, so 50 gives a half-inch border on each side.
            doc.DefaultPageSettings.Margins = New Printing.Margins(50, 50, 50, 50)

            Dim printArea As RectangleF = RectangleF.Empty

            ' The area chosen in the dialog: the selected window, the visible view, or else an extent
            ' computed from the entities.
            If settings.PrintArea = "window" AndAlso Not settings.SelectedWindowArea.IsEmpty Then
                printArea = settings.SelectedWindowArea

                ' 2. Ekran görünümü
            ElseIf settings.PrintArea = "view" AndAlso viewport IsNot Nothing Then
                Dim viewBounds As RectangleF = viewport.GetVisibleWorldBounds()
                If Not viewBounds.IsEmpty Then
                    ' The visible bounds are padded by 2% of their larger side. Example: a
                    ' 1000×600 view gets 20 units of padding and prints as 1040×640.
                    Dim padding As Single = Math.Max(viewBounds.Width, viewBounds.Height) * 0.02F
                    printArea = New RectangleF(
                    viewBounds.X - padding, viewBounds.Y - padding,
                    viewBounds.Width + padding * 2, viewBounds.Height + padding * 2)
                End If
            End If

            ' If no window or view area applied, or it came out empty, the area is computed from
            ' the entities, paper size, orientation and scale.
            If printArea.IsEmpty Then
                printArea = ComputePrintAreaForSettings(
                settings.PrintEntities, ps, landscape, settings.SelectedScaleText)
            End If

            ' The handler captures printArea and the settings object, so every page event uses the
            ' same area.
            AddHandler doc.PrintPage,
            Sub(sender As Object, page As PrintPageEventArgs)
                PrintLayout(sender, page, printArea, settings.SelectedScaleText,
                            settings.SelectedPaperSize, settings.SelectedLandscape, settings)
            End Sub

            If directPrint Then
                Try
                    ' The success message appears only if Print returns without throwing.
                    doc.Print()
                    MessageBox.Show($"'{settings.SelectedPrinterName}' yazıcısına gönderildi.",
                                "Başarılı", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Catch ex As Exception
                    MessageBox.Show($"Yazdırma sırasında hata:{vbCrLf}{ex.Message}",
                                "Hata", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End Try
            Else
                ' The preview is modal, so the PrintDocument is disposed only after the preview
                ' window closes.
                Using preview As New PrintPreviewFullScreenForm(doc, "Baskı Önizleme — " & settings.SelectedPrinterName)
                    preview.ShowDialog(Me)
                End Using
            End If
        End Using
    End Sub

#End Region

End Class
