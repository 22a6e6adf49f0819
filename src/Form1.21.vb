' Handles mouse presses on the drawing canvas and sends each press to the interaction that
' currently owns the mouse. Those interactions are dimension-text moving, trim, copy-with-base,
' print-window and reference picks, grip dragging, click-pan, zoom window, the staged mirror,
' break, divide and polygon commands, and otherwise selection or the generic command click. The
' checks run in a fixed order and most branches return, so an earlier match keeps later handlers
' from seeing the click. Progress lives in form-level fields such as breakStage, divideStage,
' mirrorStage, isPanningWithClick and zoomWindowStart: clicks advance them and right clicks or
' resets clear them. The file also holds the explode flow, a closed-polygon DXF writer, snap
' checkbox handlers and a few command buttons.
Imports System.IO
Imports System.Globalization
Partial Public Class Form1
    Inherits Form

    ' ========== MOUSE ACTIONS ==========
    Private Sub PanelCanvas_MouseDown(sender As Object, e As MouseEventArgs) Handles PanelCanvas.MouseDown
        ' Trimmed lowercase command name built from an empty string when CurrentCommand is
        ' Nothing. The BAP branch compares against this value.
        Dim cmdLower As String = (If(CurrentCommand, String.Empty)).Trim().ToLowerInvariant()
        ' Converted once up front. The trim command gets this unsnapped point together with the
        ' SnapEnabled flag.
        Dim worldPt As PointF = ScreenToWorld(New PointF(e.X, e.Y))

        ' ---- Ölçü Yazısı Taşıma Modu ----
        If e.Button = System.Windows.Forms.MouseButtons.Right AndAlso Me._currentEditMode = EditMode.DimTextMove Then
            ' The message depends on whether text is being held. A right click cancels the held
            ' text or leaves the mode, and both paths end the mode.
            Dim cancelMsg = If(_dimTextEditor.IsDragging,
                "Ölçü yazısı taşıma iptal edildi",
                "Ölçü yazısı taşıma modundan çıkıldı")
            ExitDimTextMoveMode(cancelMsg)
            Return
        End If

        ' Aktif bir komut varken çift tıklamayı yok say (trim ve polygon hariç).
        If e.Clicks > 1 AndAlso e.Button = MouseButtons.Left AndAlso
           Not String.IsNullOrEmpty(CurrentCommand) AndAlso
           CurrentCommand.ToLower() <> "trim" AndAlso
           Not _polygonCmd.IsActive Then
            ' While a command runs, the extra press of a double-click is dropped here before any
            ' command handler sees it. Trim and an active polygon command are the only exceptions.
            Return
        End If

        ' ---- Ölçü Yazısı Taşıma Moduna Giriş (sol tık) ----
        If e.Button = System.Windows.Forms.MouseButtons.Left AndAlso String.IsNullOrEmpty(CurrentCommand) AndAlso Me._currentEditMode = EditMode.DimTextMove Then
            ' Dimension-text moving is a two-click cycle, and IsDragging tells which click this
            ' is: the first grabs the text, the second drops it.
            If Not _dimTextEditor.IsDragging Then
                ' 1. tık: ölçü yazısını tut
                Dim wrldForText = ScreenToWorld(New PointF(e.X, e.Y))
                ' The hit test searches the current selection. It gets the zoom level, both
                ' coordinate converters and a 4.0F tolerance, so only selected dimensions can be
                ' grabbed.
                Dim hitEnt = _dimTextEditor.HitTest(wrldForText, _selectionManager.Selected, zoomLevel, AddressOf ScreenToWorld, AddressOf WorldToScreen, 4.0F)
                If hitEnt IsNot Nothing Then
                    _dimTextEditor.BeginDrag(hitEnt, wrldForText)
                    KomutAdiToolStripStatusLabel1.Text = "Ölçü yazısı tutuldu — Bırakmak için tıklayın (ESC: İptal)"
                    PanelCanvas.Invalidate()
                Else
                    KomutAdiToolStripStatusLabel1.Text = "Ölçü yazısı bulunamadı — Yazının üzerine tıklayın"
                End If
            Else
                ' 2. tık: ölçü yazısını bırak
                Dim wrldRelease = ScreenToWorld(New PointF(e.X, e.Y))
                ' The drop point is snapped with a fresh SnapPointWCS search when snapping is on,
                ' not with the cached closestSnapWorld.
                Dim snappedRelease = If(SnapEnabled, SnapPointWCS(wrldRelease, Nothing), wrldRelease)
                _dimTextEditor.UpdateDrag(snappedRelease)
                ' CommitDrag reports whether the text really moved. SaveState runs only on
                ' success, so a drop at the original spot records nothing.
                If _dimTextEditor.CommitDrag() Then
                    SaveState()
                    ExitDimTextMoveMode("Ölçü yazısı yeni konumuna taşındı")
                Else
                    ExitDimTextMoveMode("Ölçü yazısı taşıma iptal edildi (konum değişmedi)")
                End If
            End If
            ' Every left click in this mode ends here, so no command or selection handler receives
            ' it.
            Return
        End If

        ' ---- Spatial grid hazırlığı ----
        EnsureSpatialGrid()


        ' TRIM komutu
        If CurrentCommand.ToLower() = "trim" AndAlso _trimCmd IsNot Nothing Then
            ' For trim, a left click passes the point and a right click acts as Enter. Other
            ' buttons fall through to the generic handling.
            If e.Button = System.Windows.Forms.MouseButtons.Left Then
                _trimCmd.OnMouseDown(worldPt, SnapEnabled)
                PanelCanvas.Invalidate()
                Return
            ElseIf e.Button = System.Windows.Forms.MouseButtons.Right Then
                _trimCmd.OnEnterOrRightClick()
                PanelCanvas.Invalidate()
                Return
            End If
        End If

        ' Orta tuş çift tıklama: ZoomExtents
        If e.Clicks = 2 AndAlso e.Button = System.Windows.Forms.MouseButtons.Middle AndAlso String.IsNullOrEmpty(CurrentCommand) Then
            ' Middle double-click zooms to extents only when no command is active. Every other
            ' press goes to the else branch.
            ZoomExtents()
        Else
            Dim screenPt = New PointF(e.X, e.Y)
            Dim worldPoint = ScreenToWorld(screenPt)
            Dim snappedPos = worldPoint

            ' Snap işlemi (varsa önceki hesaplamayı kullan)
            If SnapEnabled Then
                ' A previously computed snap point wins. Otherwise a fresh search is used only
                ' when it actually moved the point.
                If closestSnapWorld.HasValue Then
                    snappedPos = closestSnapWorld.Value
                Else
                    Dim ws = SnapPointWCS(worldPoint, Nothing)
                    If ws <> worldPoint Then snappedPos = ws
                End If
            End If

            ' --- COPYBASE (Kopyala (base)) Komutu Kontrolü (EN ÖNCELİKLİ) ---
            If CurrentCommand.ToLower() = "copybase" AndAlso (copyBaseStage = 2 OrElse copyBaseStage = 3) Then
                If e.Button = System.Windows.Forms.MouseButtons.Left Then
                    ' Kopyala (base) noktasını işle
                    HandleCopyBaseClick(snappedPos)
                    PanelCanvas.Invalidate()
                    Return
                ElseIf e.Button = System.Windows.Forms.MouseButtons.Right Then
                    ' Sağ tık ile kopyala (base) komutunu iptal et
                    ResetCopyBaseCommand()
                    ResetCommand()
                    KomutAdiToolStripStatusLabel1.Text = "Kopyala (base) iptal edildi"
                    PanelCanvas.Invalidate()
                    Return
                End If
            End If

            ' Yazdırma alanı / paralel / dik referans seçimi
            If _printWindowSelecting Then
                HandlePrintWindowMouseDown(e)
            ElseIf _parallelRefSelecting AndAlso e.Button = System.Windows.Forms.MouseButtons.Left Then
                HandleParallelRefSelection(e)
            ElseIf _perpRefSelecting AndAlso e.Button = System.Windows.Forms.MouseButtons.Left Then
                HandlePerpendicularRefSelection(e)
            Else
                ' Snap işlemi
                screenPt = New PointF(e.X, e.Y)
                ' Snapped position is computed again with the same rule as above: cached snap
                ' first, then a fresh search.
                worldPoint = ScreenToWorld(screenPt)
                snappedPos = worldPoint

                If SnapEnabled Then
                    If closestSnapWorld.HasValue Then
                        snappedPos = closestSnapWorld.Value
                    Else
                        Dim ws = SnapPointWCS(worldPoint, Nothing)
                        If ws <> worldPoint Then snappedPos = ws
                    End If
                End If

                ' The masks test only the named modifier, so Ctrl+Shift sets both flags and extra
                ' keys like Alt do not clear them.
                Dim ctrlHeld As Boolean = (Control.ModifierKeys And Keys.Control) = Keys.Control
                Dim shiftHeld As Boolean = (Control.ModifierKeys And Keys.Shift) = Keys.Shift

                ' Ctrl tuşuna basılıyorsa (seçim modunda) ilk durum mesajını ayarla
                If ctrlHeld AndAlso String.IsNullOrEmpty(CurrentCommand) Then StatusLabelSnap.Text = "Çoklu seçim modu (Ctrl)"

                ' Komut satırına odak ver (sol tıkta)
                If e.Button = System.Windows.Forms.MouseButtons.Left AndAlso
                   Not KomutSatiriTextBox.Focused AndAlso
                   Not IsOtherControlActive() AndAlso
                   Not IsComboBoxActive() Then
                    ' A left click returns keyboard focus to the command line, unless another
                    ' input control or a combo box is in use.
                    KomutSatiriTextBox.Focus()
                End If

                ' --- GRIP SÜRÜKLEMeyi BAŞLAT (SEÇİM MODU LEFT CLICK) ---
                If e.Button = System.Windows.Forms.MouseButtons.Left AndAlso String.IsNullOrEmpty(CurrentCommand) Then
                    ' Grip dragging can only start from selection mode (no command) with the left
                    ' button, and it is tested before pan or selection.
                    Dim gripHitTestEntity As Entity = Nothing
                    Dim gripHitTestIndex As Integer = -1

                    ' Grip'lerde hit test yap
                    If HitTestGripViaInteraction(snappedPos, gripHitTestEntity, gripHitTestIndex) Then
                        ' Grip sürükleme modunu başlat
                        isGripDragging = True
                        gripEntity = gripHitTestEntity
                        gripPointIndex = gripHitTestIndex
                        gripDragStartWorld = snappedPos
                        ' The clone keeps the entity as it was before the drag. gripEntity stays
                        ' the live instance that gets edited, and gripDragStartWorld records the
                        ' snapped start.
                        gripOriginalEntity = gripHitTestEntity.Clone()

                        KomutAdiToolStripStatusLabel1.Text = "Grip - Uç noktayı sürükleyin"
                        PanelCanvas.Invalidate()
                        Return
                    End If
                End If

                ' PAN Komutu Kontrolü (Pan)
                If CurrentCommand.ToLower() = "pan" AndAlso e.Button = System.Windows.Forms.MouseButtons.Left Then
                    ' Click-pan reacts to the left button only.
                    HandlePanClick(e, snappedPos)

                    ' ZOOM WINDOW Komutu Kontrolü (ZW)
                ElseIf CurrentCommand.ToLower() = "zoomwindow" Then
                    ' Zoom window handles every button itself: left picks corners and right
                    ' cancels.
                    HandleZoomWindowClick(e, snappedPos)

                Else
                    ' INHATCH (İçini Tara) Komutu Kontrolü - sadece hatch yap, referans döngüsü yok
                    If CurrentCommand.ToLower() = "inhatch" Then
                        If e.Button = System.Windows.Forms.MouseButtons.Left Then
                            ' In-hatch uses the unsnapped click point. A right click ends the
                            ' command with a completion message, not an error.
                            HandleInHatchClick(worldPoint)
                            PanelCanvas.Invalidate()
                            Return
                        ElseIf e.Button = System.Windows.Forms.MouseButtons.Right Then
                            ResetCommand()
                            KomutAdiToolStripStatusLabel1.Text = "İçini Tara tamamlandı"
                            PanelCanvas.Invalidate()
                            Return
                        End If
                    End If

                    ' MIRROR Komutu eksen noktaları
                    If e.Button = System.Windows.Forms.MouseButtons.Left AndAlso CurrentCommand.ToLower() = "mirror" AndAlso mirrorStage >= 2 Then
                        ' Stage 2 takes the first axis point and stage 3 the second. Ortho is
                        ' applied only to the second point, relative to mirrorAxisPoint1.
                        Dim axisPoint = snappedPos
                        If mirrorStage = 3 AndAlso IsEffectiveOrtho() Then
                            axisPoint = ApplyOrthoMode(axisPoint, mirrorAxisPoint1)
                        End If
                        HandleMirrorAxisClick(axisPoint)
                        PanelCanvas.Invalidate()

                    Else
                        ' BAP (Noktada Böl) - İlk tık yakındaki nesneyi tespit eder
                        If cmdLower = "breakatpoint" Then
                            If e.Button = System.Windows.Forms.MouseButtons.Left Then
                                Dim bapTarget = ResolveBreakableTarget(worldPoint, snappedPos, zoomLevel)
                                If bapTarget.Item1 Is Nothing Then
                                    KomutAdiToolStripStatusLabel1.Text = "Noktada Böl (BAP / NB) - Kırılacak nesneye tıklayın (Çıkış: Sağ Tık veya ESC)"
                                    Return
                                End If
                                ApplyBreakAtPointCommand(bapTarget.Item1, bapTarget.Item2)
                                Return
                            ElseIf e.Button = System.Windows.Forms.MouseButtons.Right Then
                                ResetCommand()
                                KomutAdiToolStripStatusLabel1.Text = "Noktada Böl (BAP / NB) sonlandırıldı"
                                PanelCanvas.Invalidate()
                                Return
                            End If
                        End If

                        ' --- BREAK (Böl) Komutu Stageleri ---
                        If CurrentCommand.ToLower() = "break" Then
                            ' Break is a three-stage machine kept in breakStage: 1 picks the
                            ' entity, 2 stores the first point, 3 takes the second point and
                            ' applies the break.
                            If e.Button = System.Windows.Forms.MouseButtons.Left Then

                                ' Stage 1: Target entity seçimi (circle HitTest'ten geçmiyor, ayrı kontrol)
                                If breakStage = 1 Then
                                    Dim hitEnt = _selectionService.HitTest(worldPoint, zoomLevel)
                                    ' Circle HitTest'ten geçmiyor, ayrı kontrol et
                                    If hitEnt Is Nothing Then
                                        hitEnt = FindCircleNearPoint(worldPoint, zoomLevel)
                                    End If
                                    ' A miss or an unsupported type leaves breakStage at 1, so the
                                    ' next click retries the pick.
                                    If hitEnt Is Nothing OrElse Not IsSupportedBreakEntity(hitEnt) Then
                                        KomutAdiToolStripStatusLabel1.Text = "Böl (Break) [1/3] - Line, Circle, Arc veya Polyline seçin"
                                        Return
                                    End If

                                    breakTarget = hitEnt
                                    breakStage = 2
                                    KomutAdiToolStripStatusLabel1.Text = "Böl (Break) [2/3] - İlk kırılma noktasını tıklayın"
                                    PanelCanvas.Invalidate()
                                    Return
                                End If

                                ' Stage 2: İlk kırılma noktası seçimi
                                If breakStage = 2 Then
                                    ' The first break point is the snapped position. The target
                                    ' was stored in breakTarget at stage 1.
                                    breakPt1 = snappedPos
                                    breakStage = 3
                                    KomutAdiToolStripStatusLabel1.Text = "Böl (Break) [3/3] - İkinci kırılma noktasını tıklayın (tek nokta için aynı noktayı tıklayın)"
                                    PanelCanvas.Invalidate()
                                    Return
                                End If

                                ' Stage 3: İkinci kırılma noktası seçimi ve kırma işlemi
                                If breakStage = 3 Then
                                    Dim pt2 = snappedPos
                                    ' Clicking the same spot twice gives pt2 equal to breakPt1,
                                    ' which the stage 3 prompt offers as a single-point break.
                                    ApplyBreakCommand(breakPt1, pt2)
                                    Return
                                End If
                            ElseIf e.Button = System.Windows.Forms.MouseButtons.Right Then
                                ' Sağ tık: Komutu iptal et
                                ResetBreakCommand()
                                ResetCommand()
                                KomutAdiToolStripStatusLabel1.Text = "Böl (Break) iptal edildi"
                                PanelCanvas.Invalidate()
                                Return
                            End If
                        End If

                        ' --- DIVIDE (Eşit Böl) Komutu Akışı ---
                        If CurrentCommand.ToLower() = "divide" Then
                            If e.Button = System.Windows.Forms.MouseButtons.Left Then
                                ' Only stage 1 is mouse-driven. At stage 2 the piece count is
                                ' typed on the command line, so a left click at that stage is not
                                ' consumed here.
                                If divideStage = 1 Then
                                    ' Stage 1: Target entity seçimi
                                    Dim hitEnt = _selectionService.HitTest(worldPoint, zoomLevel)
                                    If hitEnt Is Nothing Then
                                        hitEnt = FindCircleNearPoint(worldPoint, zoomLevel)
                                    End If

                                    ' Like break, a circle missed by HitTest is looked up
                                    ' separately, and rejected picks keep divideStage at 1.
                                    If hitEnt Is Nothing OrElse Not IsSupportedDivideEntity(hitEnt) Then
                                        KomutAdiToolStripStatusLabel1.Text = "Eşit Böl (Divide) [1/2] - Line, Circle, Arc, Polyline veya Rectangle seçin"
                                        Return
                                    End If

                                    divideTarget = hitEnt
                                    ' The pick point is snapped only when snapping is enabled.
                                    ' Otherwise the raw click is kept.
                                    dividePickPoint = If(SnapEnabled, snappedPos, worldPoint)
                                    divideStage = 2
                                    KomutAdiToolStripStatusLabel1.Text = "Eşit Böl (Divide) [2/2] - Parça sayısını komut satırına girin (örn: 4)"
                                    KomutSatiriTextBox.Focus()
                                    PanelCanvas.Invalidate()
                                    Return
                                End If
                            ElseIf e.Button = System.Windows.Forms.MouseButtons.Right Then
                                ' Sağ tık: Komutu iptal et
                                ResetDivideCommand()
                                ResetCommand()
                                KomutAdiToolStripStatusLabel1.Text = "Eşit Böl (Divide) iptal edildi"
                                PanelCanvas.Invalidate()
                                Return
                            End If
                        End If

                        ' --- TEK NOKTADAN KIRMA (Break at point - Kır) Komutu Akışı ---
                        If CurrentCommand.ToLower() = "breakatpoint" Then
                            If e.Button = System.Windows.Forms.MouseButtons.Left Then
                                Dim bapTarget = ResolveBreakableTarget(worldPoint, snappedPos, zoomLevel)
                                If bapTarget.Item1 Is Nothing Then
                                    KomutAdiToolStripStatusLabel1.Text = "Tek Noktadan Kır - Kırılacak nesneye tıklayın (Çıkış: ESC ya da Sağ Tık)"
                                    Return
                                End If

                                ApplyBreakAtPointCommand(bapTarget.Item1, bapTarget.Item2)
                                Return
                            ElseIf e.Button = System.Windows.Forms.MouseButtons.Right Then
                                ResetCommand()
                                KomutAdiToolStripStatusLabel1.Text = "Tek Noktadan Kır sonlandırıldı"
                                PanelCanvas.Invalidate()
                                Return
                            End If
                        End If

                        ' POLYGON (coklugen) komutu: komut nesnesine delege
                        If _polygonCmd IsNot Nothing AndAlso _polygonCmd.IsActive AndAlso
                           (e.Button = MouseButtons.Left OrElse e.Button = MouseButtons.Right) Then
                            ' Sag tik = ENTER alias (finish) ; sol tik = nokta/format secimi
                            Dim isEnter As Boolean = (e.Button = MouseButtons.Right)
                            ' A right click counts as Enter and sends the raw point. A left click
                            ' starts from the snapped point and may be constrained further below.
                            Dim ptToSend = If(isEnter, worldPoint, snappedPos)
                            If Not isEnter Then
                                'Stage 4: dynamic input yonunde tekrar project et.
                                If _polygonCmd.CurrentStage = PolygonDrawCommand.Stage.WaitingRadius Then
                                    ' If any of the X, Y or length locks is on, or the angle lock
                                    ' is on, dynamic-input constraints relative to the centre
                                    ' apply. For example, with only the length locked the first
                                    ' operand is true. With no locks, ortho is applied if
                                    ' effective.
                                    If Not (Not IsXLocked AndAlso Not IsYLocked AndAlso Not IsLengthLocked) OrElse IsAngleLocked Then
                                        ptToSend = ApplyDynamicInputConstraints(snappedPos, _polygonCmd.Center)
                                    Else
                                        If IsEffectiveOrtho() Then ptToSend = ApplyOrthoMode(ptToSend, _polygonCmd.Center)
                                    End If
                                ElseIf _polygonCmd.CurrentStage = PolygonDrawCommand.Stage.WaitingRotation Then
                                    'Stage 5: rotation ancak ortho acikken tam 0/90/180/270 olur.
                                    If IsEffectiveOrtho() Then ptToSend = ApplyOrthoMode(ptToSend, _polygonCmd.Center)
                                End If
                            End If
                            ' The command returns a result object, and ApplyPolygonActionResult
                            ' turns it into form-level effects.
                            Dim poResult = _polygonCmd.OnMouseDown(ptToSend, isEnter)
                            ApplyPolygonActionResult(poResult)


                        Else
                            ' --- Seçim modu ---
                            If e.Button = System.Windows.Forms.MouseButtons.Left AndAlso
                               (String.IsNullOrEmpty(CurrentCommand) OrElse IsInSelectionPhaseForCommand(CurrentCommand)) Then
                                ' Selection works in screen coordinates, not the snapped world
                                ' point. It returns whether anything changed, and the canvas
                                ' repaints only then.
                                Dim sp = New PointF(e.X, e.Y)
                                If _selectionInteraction.HandleMouseDown(sp, e.Button, ctrlHeld, shiftHeld) Then
                                    PanelCanvas.Invalidate()
                                End If
                            Else
                                ' --- Komut ile çizim/ekleme ---
                                If e.Button = System.Windows.Forms.MouseButtons.Left Then
                                    ' Left clicks in a command's drawing phase get the snapped
                                    ' point plus the modifier states.
                                    HandleCommandClick(e, snappedPos, ctrlHeld, shiftHeld)
                                    PanelCanvas.Invalidate()
                                End If

                                ' --- Pan başlatma (normal pan - Tekerlek tuşu) ---
                                If e.Button = System.Windows.Forms.MouseButtons.Middle Then
                                    ' The viewport is saved before a middle-button drag-pan
                                    ' begins. The drag start is kept in screen pixels.
                                    SaveViewportState()
                                    isPanning = True
                                    panStartPoint = New PointF(e.X, e.Y)
                                    PanelCanvas.Cursor = Cursors.Hand
                                End If

                                ' --- Sağ tık: komut iptal, durdur ve seçim modu ---
                                If e.Button = System.Windows.Forms.MouseButtons.Right Then
                                    ' Right-click handling receives the unsnapped world point.
                                    HandleRightClick(e, worldPoint)
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        End If
    End Sub

    ' ========== SINGLE-STAGE CLICK HANDLERS ==========
    Private Sub HandleMirrorAxisClick(worldPoint As PointF)
        ' Stage 2 stores the first axis point and moves to 3. Stage 3 stores the second point and
        ' sets the stage back to 2 before finishing. Any other stage value does nothing.
        Select Case mirrorStage
            Case 2
                mirrorAxisPoint1 = worldPoint
                mirrorFirstPoint = worldPoint
                mirrorStage = 3
                KomutAdiToolStripStatusLabel1.Text = "Aynala - Eksen bitiş noktasını tıklayın (Shift: Ortho)"
                PanelCanvas.Invalidate()

            Case 3
                mirrorAxisPoint2 = worldPoint
                mirrorSecondPoint = worldPoint
                mirrorStage = 2
                CompleteMirrorCommand()
        End Select
    End Sub

    ' ========== SELECTION MANAGER EVENT HANDLERS ==========
    Private Sub OnSelectionChangedInternal(sender As Object, e As EventArgs)
        ' Call the Form1 method for core selection change logic
        OnSelectionChanged()
    End Sub

    ''' <summary>
    ''' With no selection interaction, the out parameters are still set (Nothing and -1), so callers
    ''' never read stale values.
    ''' </summary>
    Private Function HitTestGripViaInteraction(worldPoint As PointF, ByRef hitEntity As Entity, ByRef hitIndex As Integer) As Boolean
        If _selectionInteraction Is Nothing Then
            hitEntity = Nothing
            hitIndex = -1
            Return False
        End If

        Return _selectionInteraction.HitTestGripInSelection(worldPoint, hitEntity, hitIndex)
    End Function

    ''' <summary>
    ''' Two-click rectangle from unsnapped points. A left double-click is ignored only when no
    ''' command is active.
    ''' </summary>
    Private Sub HandlePrintWindowMouseDown(e As MouseEventArgs)
        ' Sol tık çift tıklama engeller
        If e.Button = System.Windows.Forms.MouseButtons.Left AndAlso e.Clicks > 1 AndAlso String.IsNullOrEmpty(CurrentCommand) Then
            Return
        End If

        If e.Button = System.Windows.Forms.MouseButtons.Left Then
            Dim worldPoint = ScreenToWorld(New PointF(e.X, e.Y))

            If Not _printWindowFirstPointSet Then
                ' İlk tık: Köşe noktasını ayarla
                _printWindowStart = worldPoint
                ' End is set to the start on the first click, so the window begins with zero size
                ' until the second click sets the opposite corner.
                _printWindowEnd = worldPoint
                _printWindowFirstPointSet = True
                KomutAdiToolStripStatusLabel1.Text = "Yazdırma alanı - Karşı köşeyi tıklayın (ESC: İptal)"
            Else
                ' İkinci tık: Karşı köşeyi ayarla ve pencereyi onayla
                _printWindowEnd = worldPoint
                FinishPrintWindowSelection()
            End If

            PanelCanvas.Invalidate()
        ElseIf e.Button = System.Windows.Forms.MouseButtons.Right Then
            ' Sağ tık: Seçimi iptal et
            CancelPrintWindowSelection()
        End If
    End Sub

    ''' <summary>
    ''' Takes the reference direction from a line, or from the polyline or multiline segment nearest
    ''' the click. Any other hit, or no hit, leaves found False and only updates the prompt.
    ''' </summary>
    Private Sub HandleParallelRefSelection(e As MouseEventArgs)
        ' Mouse konumunu dünya koordinatına çevir
        Dim mouseWorld = ScreenToWorld(New PointF(e.X, e.Y))

        ' Noktada hit test ile entity varsa bul
        Dim hitEntity As Entity = _selectionService.HitTest(mouseWorld, zoomLevel)

        Dim direction As PointF = PointF.Empty
        Dim found As Boolean = False

        If TypeOf hitEntity Is LineEntity Then
            Dim line = CType(hitEntity, LineEntity)
            direction = GetUnitDirection(line.StartPoint, line.EndPoint)
            found = True
        ElseIf TypeOf hitEntity Is PolylineEntity Then
            Dim poly = CType(hitEntity, PolylineEntity)
            ' Polylinede tıklanan segmenti bul
            Dim closestSegmentIndex As Integer = -1
            ' Starting at Single.MaxValue means the first segment always becomes the candidate.
            ' Example: for points A, B, C, a click nearest BC ends with index 1, so p0 = B and p1
            ' = C. With fewer than two points the loop never runs and index stays -1.
            Dim minDistance As Single = Single.MaxValue

            For i As Integer = 0 To poly.Points.Count - 2
                Dim dist = DistanceToSegment(mouseWorld, poly.Points(i), poly.Points(i + 1))
                If dist < minDistance Then
                    minDistance = dist
                    closestSegmentIndex = i
                End If
            Next

            If closestSegmentIndex >= 0 Then
                Dim p0 = poly.Points(closestSegmentIndex)
                Dim p1 = poly.Points(closestSegmentIndex + 1)
                direction = GetUnitDirection(p0, p1)
                found = True
            End If
        ElseIf TypeOf hitEntity Is MultilineEntity Then
            Dim ml = CType(hitEntity, MultilineEntity)
            ' Multiline'da tıklanan segmenti bul
            If ml.Points IsNot Nothing AndAlso ml.Points.Count >= 2 Then
                Dim closestSegmentIndex As Integer = -1
                Dim minDistance As Single = Single.MaxValue

                For i As Integer = 0 To ml.Points.Count - 2
                    Dim dist = DistanceToSegment(mouseWorld, ml.Points(i), ml.Points(i + 1))
                    If dist < minDistance Then
                        minDistance = dist
                        closestSegmentIndex = i
                    End If
                Next

                If closestSegmentIndex >= 0 Then
                    Dim p0 = ml.Points(closestSegmentIndex)
                    Dim p1 = ml.Points(closestSegmentIndex + 1)
                    direction = GetUnitDirection(p0, p1)
                    found = True
                End If
            End If
        End If

        If found Then
            ' Referans yönünü ayarla ve seçim modunu kapat.
            ' Kaynak nesne _parallelRefSource'da saklanir.
            _parallelRefDirection = direction
            ' Picking finishes here: the ray becomes active, selecting turns off and the source
            ' entity is kept for later use.
            _parallelRefActive = True
            _parallelRefSelecting = False
            _parallelRefSource = hitEntity
            KomutAdiToolStripStatusLabel1.Text = "Paralel Referans - Işın aktif, son noktayı tıklayın"
            ' Flags the mouse-up that follows this pick.
            _suppressNextMouseUp = True
            SetRefButtonState(Btn_ParallelRef, True)
            PanelCanvas.Invalidate()
        Else
            KomutAdiToolStripStatusLabel1.Text = "Paralel Referans - Bir line/polyline/multiline seçin"
        End If
    End Sub

    ''' <summary>
    ''' Two-click pan. The first click saves the viewport and records the screen point; the second
    ''' pans by the screen-pixel delta and ends the command. Example: first click (100,50) and
    ''' second (160,20) give Pan(60, -30).
    ''' </summary>
    Private Sub HandlePanClick(e As MouseEventArgs, worldPoint As PointF)
        ' PAN Komutu: İlk tıklama = başlangıç noktası, İkinci tıklama = bırakma noktası
        If Not isPanningWithClick Then
            ' İlk tıklama: Nokta seçimi, pan modunu başlat
            SaveViewportState()
            panFirstClickWorld = worldPoint
            panFirstClickScreen = New PointF(e.X, e.Y)
            isPanningWithClick = True
            PanelCanvas.Cursor = Cursors.Hand
            KomutAdiToolStripStatusLabel1.Text = "Pan - Bırakma noktasını tıklayın (ESC: İptal)"
        Else
            ' İkinci tıklama: Kaydır ve komutu sonlandır
            Dim dx As Single = e.X - panFirstClickScreen.X
            Dim dy As Single = e.Y - panFirstClickScreen.Y

            ' Mevcut görüntü alanına pan işlemini uygula
            viewport.Pan(dx, dy)

            ' Komut durumunu sıfırla
            isPanningWithClick = False
            ' The stored world point is reset, but this handler uses only the screen points for
            ' the shift.
            panFirstClickWorld = PointF.Empty
            panFirstClickScreen = PointF.Empty
            PanelCanvas.Cursor = Cursors.Default
            ResetCommand()
            KomutAdiToolStripStatusLabel1.Text = "Pan tamamlandı"
        End If
        PanelCanvas.Invalidate()
    End Sub

    Private Sub HandleZoomWindowClick(e As MouseEventArgs, worldPoint As PointF)
        ' ZOOM WINDOW Komutu: 2-Tık Pencere Seçimi
        If e.Button = System.Windows.Forms.MouseButtons.Left Then
            ' PointF.Empty stands for "no first corner yet". The first click sets IsDrawing, and
            ' the second calls CompleteZoomWindow at once.
            If zoomWindowStart = PointF.Empty Then
                ' İlk tıklama: Köşe noktasını ayarla
                zoomWindowStart = worldPoint
                IsDrawing = True
                KomutAdiToolStripStatusLabel1.Text = "Zoom Window - Pencerenin karşı köşesini tıklayın"
            Else
                ' İkinci tıklama: Anında zoom işlemini gerçekleştir ve komutu sonlandır
                zoomWindowEnd = worldPoint
                CompleteZoomWindow()
            End If

            PanelCanvas.Invalidate()
        ElseIf e.Button = System.Windows.Forms.MouseButtons.Right Then
            ' Sağ tık: Komutu iptal et
            ResetCommand()
            PanelCanvas.Invalidate()
        End If
    End Sub

    ' === Snap Checkbox Event Handlers ===

    Private Function IsSnapTypeActive(snapType As String) As Boolean
        ' Belirtilen snap tipinin aktif olup olmadığını kontrol et
        Select Case snapType.ToLower().Trim()
            ' The type name is trimmed and lowercased before matching, so " Midpoint " matches.
            ' Unknown names return False.
            Case "endpoint" : Return SnapEndpointEnabled
            Case "midpoint" : Return SnapMidpointEnabled
            Case "center" : Return SnapCenterEnabled
            Case "intersection" : Return SnapIntersectionEnabled
            Case Else : Return False
        End Select
    End Function

    Private Sub ChxBx_MidpointSnap_CheckedChanged(sender As Object, e As EventArgs) Handles ChxBx_MidpointSnap.CheckedChanged
        ' The checkbox state is copied into the snap flag, and the canvas repaints so the markers
        ' change at once. The Nothing check covers the event firing before the canvas exists.
        SnapMidpointEnabled = ChxBx_MidpointSnap.Checked
        ' Anında güncelle
        If PanelCanvas IsNot Nothing Then
            PanelCanvas.Invalidate()
        End If
    End Sub

    Private Sub ChxBx_EndpointSnap_CheckedChanged(sender As Object, e As EventArgs) Handles ChxBx_EndpointSnap.CheckedChanged
        ' Same pattern as the midpoint handler, for endpoint snapping.
        SnapEndpointEnabled = ChxBx_EndpointSnap.Checked
        ' Anında güncelle
        If PanelCanvas IsNot Nothing Then
            PanelCanvas.Invalidate()
        End If
    End Sub

    Private Sub ChxBx_CenterSnap_CheckedChanged(sender As Object, e As EventArgs) Handles ChxBx_CenterSnap.CheckedChanged
        ' Same pattern as the midpoint handler, for centre snapping.
        SnapCenterEnabled = ChxBx_CenterSnap.Checked
        ' Anında güncelle
        If PanelCanvas IsNot Nothing Then
            PanelCanvas.Invalidate()
        End If
    End Sub

    ' === Ribbon Event Handlers ===

    ''' <summary>
    ''' Explode Komutu - Seçili nesneleri temel nesnelere patlatır
    ''' </summary>
    Private Sub ExplodeSelectedEntities()

        ' With nothing selected, only the prompt changes and the drawing is left alone.
        If _selectionManager Is Nothing OrElse _selectionManager.Count = 0 Then
            KomutAdiToolStripStatusLabel1.Text = "Explode - Önce nesne seçin"
        Else
            ' The current selection is pushed before anything changes, so the previous set can
            ' still be recalled after the explode.
            _selectionManager.PushPreviousSelection()

            Dim explodedCount As Integer = 0
            Dim newEntities As New List(Of Entity)
            Dim originalsToRemove As New List(Of Entity)

            ' Iterates a snapshot copy, so the selection can change during the loop without
            ' breaking the iteration.
            For Each ent In _selectionManager.Selected.ToList()
                Dim exploded = ExplodeEntity(ent)
                ' An entity is replaced only when its explode gives at least one piece. Entities
                ' that give Nothing or an empty list stay as they are.
                If exploded IsNot Nothing AndAlso exploded.Count > 0 Then
                    originalsToRemove.Add(ent)
                    newEntities.AddRange(exploded)
                    explodedCount += 1
                End If
            Next

            If explodedCount = 0 Then
                KomutAdiToolStripStatusLabel1.Text = "Explode - Seçili nesneler patlatılamaz veya boş"
            Else
                ' Originals are removed before the pieces are added. Example: two polylines of
                ' three segments each plus one circle give explodedCount 2 and six new entities,
                ' and the circle stays.
                For Each ent In originalsToRemove
                    Entities.Remove(ent)
                Next
                For Each ent In newEntities
                    Entities.Add(ent)
                Next

                ' The new pieces become the selection. State is saved and the spatial grid marked
                ' dirty, so later hit tests rebuild it with the new geometry.
                _selectionManager.SetEntities(newEntities, False)
                SaveState()
                MarkSpatialGridDirty()
                PanelCanvas.Invalidate()
                KomutAdiToolStripStatusLabel1.Text = $"Explode - {explodedCount} nesne {newEntities.Count} parçaya ayrıldı"
            End If
        End If
    End Sub

    ''' <summary>
    ''' Tek bir entity'yi patlatır ve temel nesnelerini döndürür
    ''' </summary>
    Private Function ExplodeEntity(ent As Entity) As List(Of Entity)

        ' PolygonEntity
        If TypeOf ent Is PolygonEntity Then
            ' The first matching type wins. Types not listed return Nothing, which the caller
            ' treats as not explodable.
            Return CType(ent, PolygonEntity).Explode()

            ' RectangleEntity
        ElseIf TypeOf ent Is RectangleEntity Then
            Return CType(ent, RectangleEntity).Explode()

            ' MultilineEntity
        ElseIf TypeOf ent Is MultilineEntity Then
            Return CType(ent, MultilineEntity).Explode()

            ' PolylineEntity
        ElseIf TypeOf ent Is PolylineEntity Then
            Return CType(ent, PolylineEntity).Explode()

            ' BlockEntity
        ElseIf TypeOf ent Is BlockEntity Then
            Return CType(ent, BlockEntity).Explode()

            ' BlockReference
        ElseIf TypeOf ent Is BlockReference Then
            Dim blockRef = CType(ent, BlockReference)
            Dim exploded = blockRef.Explode()

            ' Empty or failed block explodes write their own status text naming the block, and
            ' still return the result unchanged.
            If exploded Is Nothing OrElse exploded.Count = 0 Then
                KomutAdiToolStripStatusLabel1.Text = $"Explode - Blok patlatılamadı veya boş: {blockRef.BlockName}"
            End If

            Return exploded

            ' MTextEntity
        ElseIf TypeOf ent Is MTextEntity Then
            Return CType(ent, MTextEntity).Explode()

            ' HatchEntity
        ElseIf TypeOf ent Is HatchEntity Then
            Return CType(ent, HatchEntity).Explode(False)

            ' DimensionEntity
        ElseIf TypeOf ent Is LinearDimensionEntity Then
            Return CType(ent, LinearDimensionEntity).Explode()
        ElseIf TypeOf ent Is AlignedDimensionEntity Then
            Return CType(ent, AlignedDimensionEntity).Explode()
        ElseIf TypeOf ent Is AngularDimensionEntity Then
            Return CType(ent, AngularDimensionEntity).Explode()
        End If

        ' Diğer nesneler patlatılamaz
        Return Nothing
    End Function

    ''' <summary>
    ''' Writes one closed LWPOLYLINE as DXF group-code/value line pairs. It writes nothing for
    ''' Nothing or for fewer than three vertices, since such a shape cannot be a closed area.
    ''' </summary>
    Private Sub WritePolygonDxf(sw As StreamWriter, poly As PolygonEntity)
        If poly Is Nothing Then Return
        Dim vertices = poly.GetVertices()
        If vertices Is Nothing OrElse vertices.Count < 3 Then Return

        ' An empty or missing layer name falls back to the DXF default layer "0".
        Dim lyr As String = If(String.IsNullOrEmpty(poly.Layer), "0", poly.Layer)
        sw.WriteLine("0") : sw.WriteLine("LWPOLYLINE")
        sw.WriteLine("8") : sw.WriteLine(lyr)
        ' Group code 90 is the vertex count and code 70 with value 1 marks the polyline closed.
        ' Both are written in invariant culture.
        sw.WriteLine("90") : sw.WriteLine(vertices.Count.ToString(CultureInfo.InvariantCulture))
        sw.WriteLine("70") : sw.WriteLine("1") ' Closed flag
        For Each pt In vertices
            ' Codes 10 and 20 carry X and Y, with at most six decimals and no trailing zeros: 1.5
            ' gives "1.5", 2 gives "2" and 0.1234567 gives "0.123457". The invariant culture keeps
            ' the decimal point a dot.
            sw.WriteLine("10") : sw.WriteLine(pt.X.ToString("0.######", CultureInfo.InvariantCulture))
            sw.WriteLine("20") : sw.WriteLine(pt.Y.ToString("0.######", CultureInfo.InvariantCulture))
        Next
    End Sub

    ' Komut Butonları (Sağ Panel)
    Private Sub BtnExplode_Click(sender As Object, e As EventArgs) Handles BtnExplode.Click
        ' The button checks SelectedEntities before running the explode, and focus returns to the
        ' command line only after an explode attempt.
        If SelectedEntities.Count = 0 Then
            KomutAdiToolStripStatusLabel1.Text = "Explode - Önce nesne seçin"
        Else
            ExplodeSelectedEntities()
            KomutSatiriTextBox.Focus()
        End If
    End Sub

    Private Sub BtnOffset_Click(sender As Object, e As EventArgs) Handles BtnOffset.Click
        ' Starts the offset command, then moves keyboard focus to the command line for its input.
        StartOffsetCommand()
        KomutSatiriTextBox.Focus()
    End Sub

    ' Polyline
    Private Sub Btn_Polyline_Click(sender As Object, e As EventArgs) Handles Btn_Polyline.Click
        ' The command is set by its lowercase name "polyline", the same form the mouse handler
        ' compares against.
        SetCurrentCommand("polyline")
        KomutSatiriTextBox.Focus()
    End Sub


End Class
