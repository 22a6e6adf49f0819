' Routes the form's keyboard input to the drawing commands and keeps the status bar, selection
' views and canvas in step with the result. Form1_KeyDown is one priority chain. Print-window
' selection swallows every key first. After that, Space, grip-drag cancel, Ctrl shortcuts, Delete,
' Escape, F8, Shift and Enter are tested in that order, and most branches set Handled and
' SuppressKeyPress and exit at once, so a key usually triggers one action. Escape and empty Enter
' each walk a list of command states, given by CurrentCommand plus per-command stage fields such
' as scaleStage or mirrorStage; the first matching state takes the key and later ones never see
' it. OnKeyDown catches Ctrl+1 before the KeyDown event is raised, and OnSelectionChanged and
' UpdatePropertiesPanel push SelectedEntities into the properties form, combos and status bar
' after a selection change.
Option Strict On
Option Explicit On
Imports System.Runtime.InteropServices
Imports Drawing2D = System.Drawing.Drawing2D
Imports System.Drawing.Drawing2D
Imports WF = System.Windows.Forms
Partial Public Class Form1
    Inherits System.Windows.Forms.Form

#Region "Keyboard Events"

    ' ==================== KLAVYE İŞLEMLERİ ====================
    Private Sub Form1_KeyDown(sender As Object, e As WF.KeyEventArgs) Handles Me.KeyDown
        ' ===== PRINT WINDOW SELECTION MODE =====
        If _printWindowSelecting Then
            ' While a print window is being picked, every key is swallowed here so no drawing
            ' shortcut can fire; only Escape does anything, cancelling the pick.
            If e.KeyCode = Keys.Escape Then
                CancelPrintWindowSelection()
            End If
            e.Handled = True
            e.SuppressKeyPress = True
            Exit Sub
        End If

        ' ===== CTRL+N: YENİ ÇİZİM =====
        If e.Control AndAlso e.KeyCode = Keys.N Then
            ' Handled is set but the method does not exit, so Ctrl+N still reaches the grip-drag
            ' check below, which also treats Ctrl+N as a cancel.
            NewDrawing()
            e.Handled = True
        End If

        ' ===== SPACE: KOMUT TEKRARLA veya TEXT ONAYLA =====
        If e.KeyCode = Keys.Space AndAlso Not e.Control AndAlso Not e.Alt AndAlso Not e.Shift Then
            ' 1. Eğer komut satırında text varsa, Space ile onayla
            Dim textValue As String = If(KomutSatiriTextBox.Text, "").Trim()
            ' Space counts only with no modifier keys. Typed text takes priority: a trimmed,
            ' non-empty command-line value is submitted and the box is cleared, so Space acts as a
            ' confirm key while typing.
            If Not String.IsNullOrEmpty(textValue) Then
                ' Polygon aktifse Space ile yaricap olarak onayla
                If _polygonCmd IsNot Nothing AndAlso _polygonCmd.IsActive Then
                    ' An active polygon command receives the raw text itself instead of
                    ' ProcessCommand, and the result it returns is applied through
                    ' ApplyPolygonActionResult.
                    Dim polyResult = _polygonCmd.HandleTextInput(textValue)
                    KomutSatiriTextBox.Text = ""
                    ApplyPolygonActionResult(polyResult)
                    e.Handled = True
                    e.SuppressKeyPress = True
                    Exit Sub
                End If
                ' Outside a polygon, the text is lowercased before dispatch, so "LINE" and "line"
                ' reach ProcessCommand the same way.
                ProcessCommand(textValue.ToLower())
                KomutSatiriTextBox.Text = ""
                e.Handled = True
                e.SuppressKeyPress = True
                Exit Sub
            End If

            ' 2. Polygon aktifse: Space ile nokta ekle
            If _polygonCmd IsNot Nothing AndAlso _polygonCmd.IsActive Then
                ' With an empty command line, Space goes to the active polygon command through
                ' HandleSpaceKey.
                Dim polyResult = _polygonCmd.HandleSpaceKey()
                ApplyPolygonActionResult(polyResult)
                e.Handled = True
                e.SuppressKeyPress = True
                Exit Sub
            End If

            ' 3. Multiline modunda: Space ile hizalama değiştir
            If CurrentCommand.ToLower = "multiline" AndAlso IsDrawing Then
                ' Cycles the multiline justification Center, Top, Bottom, then back to Center. The
                ' match is case-insensitive and any unrecognised value falls back to Center; for
                ' example "Bottom" becomes "Center".
                Select Case currentMultilineJustification.ToLower()
                    Case "center"
                        currentMultilineJustification = "Top"
                        KomutAdiToolStripStatusLabel1.Text = "Multiline Yönü: ÜST (Top) [Space: Değiştir]"
                    Case "top"
                        currentMultilineJustification = "Bottom"
                        KomutAdiToolStripStatusLabel1.Text = "Multiline Yönü: ALT (Bottom) [Space: Değiştir]"
                    Case Else
                        currentMultilineJustification = "Center"
                        KomutAdiToolStripStatusLabel1.Text = "Multiline Yönü: ORTA (Center) [Space: Değiştir]"
                End Select

                ' An existing multiline preview gets the new justification in place and the canvas
                ' is repainted, so the change shows without another mouse move.
                If TypeOf Me.PreviewEntity Is MultilineEntity Then
                    Dim ml = CType(Me.PreviewEntity, MultilineEntity)
                    ml.Justification = currentMultilineJustification
                    PanelCanvas.Invalidate()
                End If
                e.Handled = True
                e.SuppressKeyPress = True
                Exit Sub
            End If

            ' Aktif komut varsa veya çizim/edit/window selection modundaysak, Space önceki komutu tekrarlamasın
            ' Pan komutu aktifse Space'i engelle (toggle yapmasin)
            If String.IsNullOrEmpty(CurrentCommand) AndAlso Not IsDrawing AndAlso Not IsEditing AndAlso Not IsWindowSelecting AndAlso Not isPanningWithClick Then
                ' Space repeats the previous command only when the editor is fully idle: no
                ' command, and no drawing, editing, window selection or click-pan in progress.
                RepeatLastCommand()
                e.Handled = True
                e.SuppressKeyPress = True
                Exit Sub
            Else
                ' In any busy state Space is still swallowed, so it never reaches the canvas or a
                ' focused control as a plain keystroke.
                e.Handled = True
                e.SuppressKeyPress = True
                Exit Sub
            End If
        End If

        ' ===== GRIP MODE KEY HANDLING =====

        ' Grip drag'i iptal et
        If (e.KeyCode = Keys.Escape OrElse (e.Control AndAlso e.KeyCode = Keys.N)) AndAlso isGripDragging AndAlso gripOriginalEntity IsNot Nothing Then
            ' Orijinal konuma geri dön
            If TypeOf gripOriginalEntity Is LineEntity AndAlso TypeOf gripEntity Is LineEntity Then
                ' Only a dragged line is put back, by copying start and end points from the
                ' gripOriginalEntity snapshot; for other entity types the drag state below is
                ' cleared without restoring geometry.
                Dim origLine = CType(gripOriginalEntity, LineEntity)
                Dim gripLine = CType(gripEntity, LineEntity)
                gripLine.StartPoint = origLine.StartPoint
                gripLine.EndPoint = origLine.EndPoint
            End If

            ' State'i sıfırla
            isGripDragging = False
            ' All four grip fields are cleared together to return to the non-dragging state, with
            ' gripPointIndex -1 meaning no grip; the preview is dropped as well.
            gripEntity = Nothing
            gripPointIndex = -1
            gripOriginalEntity = Nothing
            PreviewEntity = Nothing
            PanelCanvas.Invalidate()

            KomutAdiToolStripStatusLabel1.Text = "Grip iptal edildi"
            e.Handled = True
            e.SuppressKeyPress = True
            Exit Sub
        End If

        ' CTRL+Z, CTRL+Y, CTRL+A, CTRL+X, CTRL+C, CTRL+V ve CTRL+E kısayolları - CTRL kontrolü İLK yapılmalı!
        If e.Control Then
            ' Ctrl+Shift+M toggles the memory monitor and exits before the shortcut table below is
            ' consulted.
            If (e.KeyCode = Keys.M AndAlso e.Shift) Then
                ToggleMemoryMonitor()
                e.Handled = True
                e.SuppressKeyPress = True
                Exit Sub
            End If
            ' The Ctrl shortcuts call the same handlers as the menu items, and the menu click
            ' handlers are called with Nothing for both sender and event arguments.
            Select Case e.KeyCode
                Case Keys.Z
                    Undo()
                    e.Handled = True
                    e.SuppressKeyPress = True
                    Exit Sub
                Case Keys.Y
                    Redo()
                    e.Handled = True
                    e.SuppressKeyPress = True
                    Exit Sub
                Case Keys.A
                    SelectAllEntities()
                    e.Handled = True
                    e.SuppressKeyPress = True
                    Exit Sub
                Case Keys.X
                    ' Shift turns cut and paste into their block variants: Ctrl+Shift+X cuts for a
                    ' block, and Ctrl+Shift+V starts the block-paste mode.
                    If e.Shift Then
                        CutSelectionForBlock()
                    Else
                        CutToolStripMenuItem_Click(Nothing, Nothing)
                    End If
                    e.Handled = True
                    e.SuppressKeyPress = True
                    Exit Sub
                Case Keys.V
                    If e.Shift Then
                        StartPasteBlockMode()
                    Else
                        PasteToolStripMenuItem_Click(Nothing, Nothing)
                    End If
                    e.Handled = True
                    e.SuppressKeyPress = True
                    Exit Sub
                Case Keys.B
                    BlokYapToolStripMenuItem_Click(Nothing, Nothing)
                    e.Handled = True
                    e.SuppressKeyPress = True

                Case Keys.P
                    StartPrintCommand()
                    e.Handled = True
                    e.SuppressKeyPress = True
                    Exit Sub
                Case Keys.O
                    ' CTRL+O: AÇ
                    ACToolStripMenuItem_Click(Nothing, Nothing)
                    e.Handled = True
                    e.SuppressKeyPress = True
                    Exit Sub
                Case Keys.S
                    ' CTRL+S: KAYDET, CTRL+SHIFT+S: FARKLI KAYDET
                    If e.Shift Then
                        ' Ctrl+Shift+S opens Save As; plain Ctrl+S saves.
                        FarkliKaydetToolStripMenuItem_Click(Nothing, Nothing)
                    Else
                        KaydetToolStripMenuItem_Click(Nothing, Nothing)
                    End If
                    e.Handled = True
                    e.SuppressKeyPress = True
                    Exit Sub
                Case Keys.E
                    ' CTRL+E: DXF EXPORT
                    ExportToDxfWithDialog()
                    e.Handled = True
                    e.SuppressKeyPress = True
                    Exit Sub
                ' These Ctrl keys match empty cases and do nothing here; they continue to the
                ' checks below without being marked handled.
                Case Keys.C
                    ' CTRL+C artık kullanılmıyor
                Case Keys.D
                    ' CTRL+D artık kullanılmıyor
                Case Keys.Q
                    ' CTRL+Q artık kullanılmıyor
                Case Keys.R
                    ' CTRL+R artık kullanılmıyor
                Case Keys.T
                    ' CTRL+T artık kullanılmıyor
                Case Keys.U
                    ' CTRL+U artık kullanılmıyor
                Case Keys.W
                    ' CTRL+W artık kullanılmıyor
            End Select
        End If

        ' ===== DELETE TUŞU: SEÇİLİ NESNELERİ SİL =====
        If e.KeyCode = Keys.Delete AndAlso Not (KomutSatiriTextBox.Focused AndAlso KomutSatiriTextBox.TextLength > 0) Then
            ' Delete removes the selected entities unless the command line is focused and holds
            ' text; in that case the key is left to edit that text.
            DeleteSelectedEntities()
            e.Handled = True
            e.SuppressKeyPress = True
            Exit Sub
        End If

        ' ===== ESC TUŞU: İPTAL =====
        If e.KeyCode = Keys.Escape Then
            ' AngularDim seçim modu ESC kontrolü
            If _angularDimCmd.IsCommandActive Then
                ' Escape is resolved in priority order: angular dimension, polygon, dimension-text
                ' move, zoom sub-command, window selection, command-specific cancels, generic
                ' command cancel, pan, and finally clearing the selection. The first active state
                ' takes the key.
                _angularDimCmd.Cancel()
                e.Handled = True
                e.SuppressKeyPress = True
                Exit Sub
            End If

            ' Polygon ESC kontrolu
            If _polygonCmd IsNot Nothing AndAlso _polygonCmd.IsActive Then
                ' The command line is cleared before the polygon's Cancel result is applied, so a
                ' partly typed value does not survive the cancel.
                Dim cancelResult = _polygonCmd.Cancel()
                KomutSatiriTextBox.Text = ""
                ApplyPolygonActionResult(cancelResult)
                e.Handled = True
                e.SuppressKeyPress = True
                Exit Sub
            End If

            ' DimTextMove modunda ESC: taşımayı iptal et ve modu kapat
            If _currentEditMode = EditMode.DimTextMove Then
                ' The message depends on whether a dimension text was being dragged: an active
                ' drag is reported as cancelled, otherwise only leaving the mode is reported.
                Dim helpMsg As String = If(_dimTextEditor.IsDragging,
                    "Ölçü yazısı taşıma iptal edildi",
                    "Ölçü yazısı taşıma modundan çıkıldı")
                ExitDimTextMoveMode(helpMsg)
                e.Handled = True
                e.SuppressKeyPress = True
                Exit Sub
            End If

            ' Zoom alt-komut aktifse ESC: Zoom'dan çık
            If _zoomSubCommandActive Then
                ' Escape leaves the zoom sub-command: the flag is cleared and the whole command is
                ' reset.
                _zoomSubCommandActive = False
                ResetCommand()
                KomutAdiToolStripStatusLabel1.Text = "Zoom iptal edildi"
                e.Handled = True
                e.SuppressKeyPress = True
                Exit Sub
            End If

            ' SAĞ TIK SEÇİM PENCERESİ DURDURMA (Önce kontrol et)
            If IsWindowSelecting OrElse (_selectionManager IsNot Nothing AndAlso _selectionManager.IsWindowSelecting) Then
                ' Pencere seçimini durdur ve çizimini temizle
                IsWindowSelecting = False
                ' Both the form's own window fields and the selection manager are reset, since the
                ' check above treats either one as an active window.
                SelectionWindowStart = PointF.Empty
                SelectionWindowEnd = PointF.Empty

                ' SelectionManager'ı sıfırla
                If _selectionManager IsNot Nothing Then
                    _selectionManager.ResetWindow()
                End If

                ' Ekranı yenile
                PanelCanvas.Invalidate()

                KomutAdiToolStripStatusLabel1.Text = "Pencere seçimi iptal edildi"
                e.Handled = True
                e.SuppressKeyPress = True
                Exit Sub
            End If

            ' OBJLAYERCLOSE komutu async - ESC ile iptal
            If CurrentCommand.ToLower() = "objlayerclose" Then
                ' Escape abandons OBJLAYERCLOSE by resetting the command and repainting.
                ResetCommand()
                KomutAdiToolStripStatusLabel1.Text = "Katman Kapat iptal edildi"
                PanelCanvas.Invalidate()
                e.Handled = True
                e.SuppressKeyPress = True
                Exit Sub
            End If

            ' DimContinue modunda ESC: Modu komple bitir
            If CurrentCommand.ToLower() = "dimcontinue" Then
                ' The message reports how many continued dimensions were added; for example, three
                ' placed dimensions give "DimContinue tamamlandı - 3 ölçü eklendi". With zero
                ' added, it is reported as cancelled instead.
                If dimContinueCount > 0 Then
                    KomutAdiToolStripStatusLabel1.Text = $"DimContinue tamamlandı - {dimContinueCount} ölçü eklendi"
                Else
                    KomutAdiToolStripStatusLabel1.Text = "DimContinue iptal edildi"
                End If
                ' DimContinue's own state is reset before the general command reset, and the
                ' preview is dropped so no half-built dimension stays on screen.
                ResetDimContinueState()
                ResetCommand()
                PreviewEntity = Nothing
                PanelCanvas.Invalidate()
                e.Handled = True
                e.SuppressKeyPress = True
                Exit Sub
            End If

            ' Özellik Eşle modunda ESC: İşlemi iptal ve ana komuttan çık
            If CurrentCommand.ToLower() = "matchprop" Then
                ' Match-properties state is reset first and then the main command, so Escape ends
                ' the command entirely instead of only leaving its current stage.
                ResetMatchPropCommand()
                ResetCommand() ' Ana komutu sıfırla
                KomutAdiToolStripStatusLabel1.Text = "Özellik Eşle iptal edildi"
                PanelCanvas.Invalidate()
                e.Handled = True
                e.SuppressKeyPress = True
                Exit Sub
            End If

            ' Paralel Referans seçim aşamasında ESC: İptal et ve referans modunu devre dışı bırak
            If _parallelRefSelecting Then
                ' Parallel reference has two levels. While its source is being picked, Escape only
                ' stops picking; once the reference is active, Escape removes it along with its
                ' source entity.
                _parallelRefSelecting = False
                KomutAdiToolStripStatusLabel1.Text = "Paralel Referans iptal edildi"
                PanelCanvas.Invalidate()
                e.Handled = True
                e.SuppressKeyPress = True
                Exit Sub
            End If

            ' Paralel Referans aktifken ESC: Referansı kaldır, normal moda dön
            If _parallelRefActive Then
                _parallelRefActive = False
                _parallelRefSource = Nothing
                KomutAdiToolStripStatusLabel1.Text = "Paralel Referans kaldırıldı (normal çizim)"
                PanelCanvas.Invalidate()
                e.Handled = True
                e.SuppressKeyPress = True
                Exit Sub
            End If

            ' Komut varsa iptal et
            If Not String.IsNullOrEmpty(CurrentCommand) Then
                ' Any other active command is simply reset.
                ResetCommand()
                KomutAdiToolStripStatusLabel1.Text = "Komut iptal edildi"
            ElseIf CurrentCommand.ToLower() = "pan" OrElse isPanning Then
                ' With no command set, an active pan is stopped and the default cursor restored
                ' before the reset; otherwise Escape falls through to clearing the selection.
                isPanning = False
                PanelCanvas.Cursor = Cursors.Default
                ResetCommand()
                KomutAdiToolStripStatusLabel1.Text = "Pan iptal edildi"
            Else
                ' Komut yoksa seçimi temizle
                ClearSelection()
            End If
            ' Escape is consumed on every path through this block.
            e.Handled = True
            e.SuppressKeyPress = True
            Exit Sub
        End If

        ' ===== ORTHO MOD (F8) =====
        If e.KeyCode = Keys.F8 Then
            ' F8 and the Ortho menu item share ToggleOrtho.
            ToggleOrtho()
            e.Handled = True
            e.SuppressKeyPress = True
            Exit Sub
        End If

        ' Pressing Shift only refreshes the ortho status display; the key is not marked handled,
        ' and nothing below matches ShiftKey.
        If e.KeyCode = Keys.ShiftKey Then

            UpdateOrthoStatus()
        End If

        ' ENTER: Komut satırındaki direkt girişi uygula (interactive giriş desteği)
        If e.KeyCode = Keys.Enter Then
            ' Null command-line text is treated as empty before trimming, so the checks below
            ' never see Nothing.
            Dim enterValue As String = If(KomutSatiriTextBox.Text, "").Trim()

            ' Polygon aktifse Enter ile yaricap olarak onayla
            If _polygonCmd IsNot Nothing AndAlso _polygonCmd.IsActive Then
                ' An active polygon command gets Enter before anything else, even when the value
                ' is empty; the polygon command decides what an empty entry means.
                Dim polyEnterResult = _polygonCmd.HandleTextInput(enterValue)
                KomutSatiriTextBox.Text = ""
                ApplyPolygonActionResult(polyEnterResult)
                e.Handled = True
                e.SuppressKeyPress = True
                Exit Sub
            End If

            ' Typed text is consumed first. A delta entry in the @dx,dy form is tried first, and
            ' only if TryApplyDeltaInput rejects it does the text go on to ProcessCommand.
            If Not String.IsNullOrEmpty(enterValue) Then
                ' Delta input (@dx,dy) direkt olarak uygula
                If TryApplyDeltaInput(enterValue) Then
                    KomutSatiriTextBox.Text = ""
                    e.Handled = True
                    e.SuppressKeyPress = True
                    Exit Sub
                End If

                ' Scale komutunda hem factor hem reference girildiginde sadece adim adim gidilsin
                If CurrentCommand.ToLower() = "scale" AndAlso (scaleStage = 3 OrElse scaleStage = 6) Then
                    ' Scale stages 3 and 6 take the typed value through ProcessCommand here, ahead
                    ' of the general dispatch below.
                    ProcessCommand(enterValue.ToLower())
                    KomutSatiriTextBox.Text = ""
                    e.Handled = True
                    e.SuppressKeyPress = True
                    Exit Sub
                End If

                ' Komut satırında bir değer varsa, komutu hemen çalıştır
                ProcessCommand(enterValue.ToLower())
                ' Any other non-empty value is dispatched in lowercase and the command line is
                ' cleared, so every branch after this one handles only an empty Enter.
                KomutSatiriTextBox.Text = ""
                e.Handled = True
                e.SuppressKeyPress = True
                Exit Sub
            End If

            ' Copy base aşamasında boş ENTER: Base point sor
            If CurrentCommand.ToLower() = "copybase" AndAlso copyBaseStage = 1 Then
                ' From here on, an empty Enter advances multi-stage commands. Copy-with-base moves
                ' from stage 1 to stage 2 only when the selection manager holds at least one
                ' entity; otherwise it stays at stage 1 and asks for a selection.
                If _selectionManager IsNot Nothing AndAlso _selectionManager.Count > 0 Then
                    copyBaseStage = 2
                    KomutAdiToolStripStatusLabel1.Text = $"Kopyala (base) [2/3] - {_selectionManager.Count} nesne seçili. Base point için tıklayın"
                    PanelCanvas.Invalidate()
                Else
                    KomutAdiToolStripStatusLabel1.Text = "Kopyala (base) - En az bir nesne seçin"
                End If
                e.Handled = True
                e.SuppressKeyPress = True
                Exit Sub
            End If


            ' Özellik Eşle modunda Enter: Formattingı uygula ve bitir
            If CurrentCommand.ToLower() = "matchprop" Then
                ' Match properties applies only at stage 2 with at least one target collected;
                ' earlier, Enter only reports that a target is needed.
                If matchPropStage = 2 AndAlso matchPropTargets.Count > 0 Then
                    ApplyMatchProp()
                Else
                    KomutAdiToolStripStatusLabel1.Text = "Özellik Eşle - Önce en az bir hedef seçin"
                End If
                e.Handled = True
                e.SuppressKeyPress = True
                Exit Sub
            End If

            ' Scale komutu ENTER handling
            If CurrentCommand.ToLower() = "scale" AndAlso scaleStage = 1 Then
                ' Stage 1'de Enter → Base point'e geç
                If _selectionManager IsNot Nothing AndAlso _selectionManager.Count > 0 Then
                    ' Scale advances from selection (stage 1) to base point (stage 2) only when
                    ' the selection manager holds a non-empty selection; the status text shows
                    ' stage 2 of 6.
                    scaleStage = 2
                    KomutAdiToolStripStatusLabel1.Text = $"Ölçekle [2/6] - {_selectionManager.Count} nesne seçili. Taban noktası için tıklayın"
                    PanelCanvas.Invalidate()
                Else
                    KomutAdiToolStripStatusLabel1.Text = "Ölçekle - En az bir nesne seçin"
                End If
                e.Handled = True
                e.SuppressKeyPress = True
                Exit Sub
            End If

            ' Stretch komutu ENTER handling
            If CurrentCommand.ToLower() = "stretch" AndAlso stretchStage = 1 Then
                ' Stage 1'de Enter → Base point'e geç
                If stretchSelectedEntities.Count > 0 AndAlso Not isStretchSelecting Then
                    ' Stretch needs entities already picked, and no window selection still in
                    ' progress, before it moves to the base-point stage.
                    stretchStage = 2
                    KomutAdiToolStripStatusLabel1.Text = $"Esnet - {stretchSelectedEntities.Count} nesne seçili. Base point için tıklayın"
                    PanelCanvas.Invalidate()
                Else
                    KomutAdiToolStripStatusLabel1.Text = "Esnet - Önce pencereyle nesne seçin"
                End If
                e.Handled = True
                e.SuppressKeyPress = True
                Exit Sub
            End If


            If CurrentCommand.ToLower() = "copy" Then
                ' Copy komutu: Seçili objeleri clipboard'a ekle
                If SelectedEntities.Count > 0 Then
                    ' Copy replaces the clipboard contents with clones of the current selection
                    ' rather than the selected entities themselves, and records Copy as the
                    ' clipboard source before the command is reset.
                    CopiedEntities.Clear()
                    For Each ent In SelectedEntities
                        CopiedEntities.Add(ent.Clone())
                    Next
                    clipboardSource = ClipboardSourceType.Copy
                    KomutAdiToolStripStatusLabel1.Text = $"{CopiedEntities.Count} nesne kopyalandı (Ctrl+V ile yapıştır)"
                Else
                    KomutAdiToolStripStatusLabel1.Text = "Kopyala - Hiç nesne seçilmedi"
                End If
                ResetCommand()
                PanelCanvas.Invalidate()
                e.Handled = True
                e.SuppressKeyPress = True
                Exit Sub
            End If


            ' Paste and block paste are placed by mouse click, so Enter is swallowed without
            ' effect while either one is active.
            If CurrentCommand.ToLower = "pasteblock" Then
                ' PASTEBLOCK komutu - artık ENTER ile çalışmıyor, interactive moda dönüştürüldü
                ' Kullanıcı ENTER'a bastığında hiçbir şey yapma, mouse tıklamasıyla yapıştır
                e.Handled = True
                e.SuppressKeyPress = True
                Exit Sub
            ElseIf CurrentCommand.ToLower = "paste" Then
                ' PASTE komutu - artık ENTER ile çalışmıyor, interactive moda dönüştürüldü
                ' Kullanıcı ENTER'a bastığında hiçbir şey yapma, mouse tıklamasıyla yapıştır
                e.Handled = True
                e.SuppressKeyPress = True
                Exit Sub
            End If


            ' Enter ends an in-progress line command; no further entity is added here.
            If CurrentCommand.ToLower = "line" AndAlso IsDrawing Then
                ' LINE komutu çiziliyor - ENTER ile sonlandır
                ResetCommand()
                KomutAdiToolStripStatusLabel1.Text = "Çizgi tamamlandı"
                PanelCanvas.Invalidate()
                e.Handled = True
                e.SuppressKeyPress = True
                Exit Sub
            End If


            ' A polyline is kept only with at least two points. The DirectCast requires the
            ' preview to be a PolylineEntity. The collected points are copied into it, that
            ' preview object itself is stored, and SaveState runs after the add, so the undo
            ' snapshot includes it. With fewer points the command is still reset and nothing is
            ' added.
            If CurrentCommand.ToLower = "polyline" AndAlso IsDrawing Then
                ' POLYLINE komutu çiziliyor - ENTER ile sonlandır
                If polylinePoints.Count >= 2 Then
                    ' Polyline'ı tamamla
                    DirectCast(PreviewEntity, PolylineEntity).Points = New List(Of PointF)(polylinePoints)
                    Entities.Add(PreviewEntity)
                    SaveState()
                    KomutAdiToolStripStatusLabel1.Text = "Polyline tamamlandı"
                End If
                ResetCommand()
                PanelCanvas.Invalidate()
                e.Handled = True
                e.SuppressKeyPress = True
                Exit Sub
            End If

            If CurrentCommand.ToLower() = "multiline" AndAlso IsDrawing Then
                ' Multiline also needs at least two points. It is built from a copy of the points
                ' with the current offset, line count, and the justification chosen by the Space
                ' toggle above.
                If polylinePoints.Count >= 2 Then
                    Dim ml As New MultilineEntity(New List(Of PointF)(polylinePoints), currentMultilineOffset, currentMultilineCount, currentMultilineJustification) With {
                        .Layer = LayerManagerRef.AktifKatman.Name,
                        .Color = "ByLayer",
                        .LineType = "ByLayer"
                    }
                    ' The initializer first sets the active layer and ByLayer values, then
                    ' ApplyActiveDrawingProperties runs; because it runs afterwards, any property
                    ' it sets replaces the initializer's value.
                    ApplyActiveDrawingProperties(ml)
                    Entities.Add(ml)
                    SaveState()
                    KomutAdiToolStripStatusLabel1.Text = "Multiline tamamlandı"
                End If
                ResetCommand()
                PanelCanvas.Invalidate()
                e.Handled = True
                e.SuppressKeyPress = True
                Exit Sub
            End If


            ' Spline also needs two points and is created with 3 as its second constructor
            ' argument. It is given polylinePoints directly, and unlike multiline and hatch,
            ' ApplyActiveDrawingProperties is not called on it.
            If CurrentCommand.ToLower() = "spline" AndAlso IsDrawing Then
                ' SPLINE komutu çiziliyor - ENTER ile sonlandır (En az 2 nokta gerekli)
                If polylinePoints.Count >= 2 Then
                    ' Spline'ı tamamla
                    Dim spl As New SplineEntity(polylinePoints, 3) With {
                        .Layer = LayerManagerRef.AktifKatman.Name,
                        .Color = "ByLayer",
                        .LineType = "ByLayer"
                    }
                    Entities.Add(spl)
                    SaveState()
                    KomutAdiToolStripStatusLabel1.Text = "Spline tamamlandı"
                End If
                ResetCommand()
                PanelCanvas.Invalidate()
                e.Handled = True
                e.SuppressKeyPress = True
                Exit Sub
            End If


            ' Hatch needs at least three boundary points. The current pattern, scale and angle are
            ' copied onto the entity, and after SaveState the spatial grid is marked dirty for the
            ' new entity. With fewer points only a message is shown, and the command is still
            ' reset.
            If CurrentCommand.ToLower() = "hatch" AndAlso IsDrawing Then
                ' HATCH komutu çiziliyor - ENTER ile sonlandır (En az 3 nokta gerekli)
                If hatchBoundaryPoints.Count >= 3 Then
                    ' Hatch oluştur ve tamamla
                    Dim hatchEntity As New HatchEntity(New List(Of PointF)(hatchBoundaryPoints)) With {
                        .Layer = LayerManagerRef.AktifKatman.Name,
                        .Color = "ByLayer",
                        .LineType = "ByLayer",
                        .HatchPattern = hatchPattern,
                        .PatternScale = currentHatchScale,
                        .PatternAngle = currentHatchAngle
                    }
                    ApplyActiveDrawingProperties(hatchEntity)
                    Entities.Add(hatchEntity)
                    SaveState()
                    MarkSpatialGridDirty()
                    KomutAdiToolStripStatusLabel1.Text = $"Hatch oluşturuldu ({hatchBoundaryPoints.Count} nokta)"
                Else
                    KomutAdiToolStripStatusLabel1.Text = "Hatch için en az 3 nokta gerekli"
                End If
                ResetCommand()
                PanelCanvas.Invalidate()
                e.Handled = True
                e.SuppressKeyPress = True
                Exit Sub
            End If


            ' This path applies only when no _trimCmd object exists. Enter ends boundary selection
            ' and switches to the cutting stage, or resets the command when no boundary was
            ' selected.
            If CurrentCommand.ToLower() = "trim" AndAlso Not isTrimCuttingStage AndAlso _trimCmd Is Nothing Then
                ' TRIM komutu boundary seçim aşamasındaysa, Enter ile cutting stage'e geç
                If SelectedEntities.Count > 0 Then
                    isTrimCuttingStage = True
                    KomutAdiToolStripStatusLabel1.Text = $"Trim - {SelectedEntities.Count} sınır seçili. Kesilecek nesneye tıklayın"
                    PanelCanvas.Invalidate()
                Else
                    KomutAdiToolStripStatusLabel1.Text = "Trim - Hiç sınır seçilmedi"
                    ResetCommand()
                End If
                e.Handled = True
                e.SuppressKeyPress = True
                Exit Sub
            End If

            ' Mirror takes clones of the selection when Enter is pressed, so
            ' mirrorOriginalEntities holds copies made before any axis is chosen in stage 2.
            If CurrentCommand.ToLower() = "mirror" AndAlso mirrorStage = 1 Then
                ' MIRROR: Enter ile aktif et - seçilen objeleri kaydet ve ekseni seç
                If SelectedEntities.Count > 0 Then
                    mirrorOriginalEntities.Clear()
                    For Each ent In SelectedEntities
                        mirrorOriginalEntities.Add(ent.Clone())
                    Next
                    mirrorStage = 2
                    KomutAdiToolStripStatusLabel1.Text = "Aynala - İki nokta tıklayın VEYA bir çizgiye tıklayın (eksen)"
                    PanelCanvas.Invalidate()
                Else
                    KomutAdiToolStripStatusLabel1.Text = "Aynala - En az bir nesne seçin"
                End If
                e.Handled = True
                e.SuppressKeyPress = True
                Exit Sub
            End If

            ' Move changes no stage here; Enter only reports the selection count and repaints. The
            ' IsEditing guard keeps this branch out of edits that were started elsewhere.
            If CurrentCommand.ToLower() = "move" AndAlso Not IsEditing Then
                ' MOVE komutunda Enter'a basılınca base point'e geç (seçim yapılmışsa)
                ' IsEditing kontrolü: DIMTEDIT (ExtensionCommands) tarafından başlatılmış edit sırasında
                ' çift Enter'ı engeller - ilk Enter seçimi aktif eder, ikinci Enter base point'e geçirir
                If SelectedEntities.Count > 0 Then
                    KomutAdiToolStripStatusLabel1.Text = $"Taşıma - {SelectedEntities.Count} nesne seçili. Base point için tıklayın"
                    PanelCanvas.Invalidate()
                Else
                    KomutAdiToolStripStatusLabel1.Text = "Taşıma - En az bir nesne seçin"
                End If
                e.Handled = True
                e.SuppressKeyPress = True
                Exit Sub
            End If


            If CurrentCommand.ToLower() = "rotate" AndAlso rotateStage = 0 AndAlso Not IsEditing Then
                ' Rotate komutunda nesneler zaten seçili, Enter'a basınca base point'e geç
                If SelectedEntities.Count > 0 Then
                    ' rotateStage stays 0 here, so Enter only refreshes the status text and
                    ' repaints.
                    rotateStage = 0 ' Pick base point
                    KomutAdiToolStripStatusLabel1.Text = $"Döndür - {SelectedEntities.Count} nesne seçili. Base point için tıklayın"
                    PanelCanvas.Invalidate()
                Else
                    KomutAdiToolStripStatusLabel1.Text = "Döndür - En az bir nesne seçin"
                End If
                e.Handled = True
                e.SuppressKeyPress = True
                Exit Sub
            End If

            If CurrentCommand.ToLower() = "offset" AndAlso offsetFirstStage = True Then
                ' Offset komutunda nesneler zaten seçili, Enter'a basınca direction'a geç
                If SelectedEntities.Count > 0 Then
                    ' Clearing offsetFirstStage moves offset from selection to picking the
                    ' direction by click.
                    offsetFirstStage = False
                    KomutAdiToolStripStatusLabel1.Text = "Offset - Yönü belirleyin (tıklayın)"
                    PanelCanvas.Invalidate()
                Else
                    KomutAdiToolStripStatusLabel1.Text = "Offset - En az bir nesne seçin"
                End If
                e.Handled = True
                e.SuppressKeyPress = True
                Exit Sub
            End If

            ' DYNAMIC INPUT: RECTANGLE komutunda preview varsa Enter ile onay bekleme
            If CurrentCommand.ToLower() = "rectangle" AndAlso IsDrawing AndAlso PreviewEntity IsNot Nothing Then
                ' Preview'da dikdörtgen var, fare tıklaması ile onaylayacak, Enter'ı yutmayalım
                Exit Sub
            End If

            ' DYNAMIC INPUT: Komut aktifken ENTER'ı yut
            If Not String.IsNullOrEmpty(CurrentCommand) AndAlso Not (CurrentCommand.ToLower() = "trim" AndAlso _trimCmd IsNot Nothing) Then
                ' An active command swallows any remaining Enter so it never reaches a focused
                ' control. Trim with a _trimCmd is excluded so its Enter can reach the trim block
                ' below. A rectangle with a preview has already exited above without setting
                ' Handled, which leaves that key unsuppressed.
                e.Handled = True
                e.SuppressKeyPress = True
                Exit Sub
            End If
        End If

        ' TRIM komutu için Enter/Escape
        If CurrentCommand.ToLower() = "trim" AndAlso _trimCmd IsNot Nothing Then
            ' An empty Enter during trim with a _trimCmd arrives here and is passed to
            ' OnEnterOrRightClick, the same entry point used for a right click.
            If e.KeyCode = Keys.Enter Then
                _trimCmd.OnEnterOrRightClick()
                e.Handled = True
                e.SuppressKeyPress = True
                Exit Sub
            ElseIf e.KeyCode = Keys.Escape Then
                _trimCmd.OnEscape()
                ResetCommand()
                e.Handled = True
                Exit Sub
            End If
        End If

    End Sub
#End Region

    ' ========================================
    '   ORTHO MODU KONTROLÜ
    ' ========================================
    Private Sub ToggleOrtho() Handles OrthoToolStripMenuItem.Click
        ' Flips OrthoMode, then refreshes the ortho indicator and repaints so the change shows at
        ' once; the same routine serves the menu item and F8.
        OrthoMode = Not OrthoMode
        UpdateOrthoStatus()
        PanelCanvas.Invalidate() ' Ekranı yenile

        ' Kullanıcı geri bildirimi
        KomutAdiToolStripStatusLabel1.Text = If(OrthoMode, "ORTHO: AÇIK", "ORTHO: KAPALI")
    End Sub


    ' ========================================
    '   SEÇİM DEĞİŞTİĞİNDE PANELİ GÜNCELLE
    ' ========================================
    Public Sub OnSelectionChanged()
        ' Refreshes the selection-dependent views in order: properties panel, then the layer, line
        ' type and color combos, then the status text and a repaint. Any exception silently stops
        ' the remaining steps.
        Try

            ' SelectedEntities null check - initialize if needed
            If SelectedEntities Is Nothing Then
                ' A missing list is replaced by an empty one, so the panel update and the count
                ' below always receive a list.
                SelectedEntities = New List(Of Entity)()
            End If

            ' Properties panel'i güncelle
            UpdatePropertiesPanel()

            ' Layer/LineType/Color combo'larını seçime göre güncelle
            SyncCombosToSelection()

            ' Seçili nesne sayısını durum çubuğuna yaz
            If SelectedEntities.Count > 0 Then
                ' With a selection, the status shows its count, for example "3 nesne seçili". With
                ' none, it shows the active layer, and the null-conditional leaves the name blank
                ' when no active layer exists.
                StatusLabelKatman.Text = $"{SelectedEntities.Count} nesne seçili"
            Else
                StatusLabelKatman.Text = $"Katman: {LayerManagerRef.AktifKatman?.Name}"
            End If
            PanelCanvas.Invalidate()

        Catch ex As Exception
            ' Errors are swallowed without a message, so a failure in one step leaves the later
            ' steps, including the repaint, undone.
            Exit Sub

        End Try
    End Sub

#Region "Unıt Operatıon"
    ' ========================================
    '   PANEL GÜNCELLEMESİ
    ' ========================================
    Public Sub UpdatePropertiesPanel()
        ' PropertiesPanelForm'u güncelle
        If propertiesForm IsNot Nothing AndAlso propertiesForm.Visible AndAlso Not propertiesForm.IsDisposed Then
            ' The properties form is updated only when it exists, is visible and is not disposed,
            ' so a hidden panel keeps its old contents until a later update reaches it.
            propertiesForm.UpdateProperties(SelectedEntities)
        End If
    End Sub


#End Region

    ' CTRL+1: Özellikler panelini aç/kapat
    Protected Overrides Sub OnKeyDown(e As KeyEventArgs)
        ' Ctrl+1 is caught in this override before the KeyDown event is raised, so Form1_KeyDown
        ' never sees it. Every other key is passed to the base method, which raises KeyDown.
        If e.Control AndAlso e.KeyCode = Keys.D1 Then
            TogglePropertiesPanel()
            e.Handled = True
            e.SuppressKeyPress = True
        Else
            MyBase.OnKeyDown(e)
        End If
    End Sub

End Class
