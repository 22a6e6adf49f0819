' Routes each canvas click to the handler of the active command and holds several of those
' multi-click handlers. Each handler is a small state machine driven by form-level stage fields
' such as rotateStage, scaleStage, stretchStage, matchPropStage, _polygonStage and
' extendFirstClick, which successive clicks advance in a fixed order. Typed values on the command
' line fill the stages where a click only refocuses KomutSatiriTextBox. Handlers that change the
' drawing call SaveState and invalidate PanelCanvas, progress is reported in
' KomutAdiToolStripStatusLabel1, and a finished command usually ends with ResetCommand.
Imports System.Drawing.Drawing2D

Partial Public Class Form1
    Inherits Form



    Private Sub HandleCommandClick(e As MouseEventArgs, worldPoint As PointF, isCtrl As Boolean, isShift As Boolean)
        ' Matching is case-insensitive because the command is lowered first, so "ALAN" and "Aa"
        ' both reach HandleAreaClick. Names with empty bodies (copy, trimselect, select,
        ' windowselect, crossingselect) and names not listed do nothing here.
        Select Case CurrentCommand.ToLower()
            Case "objlayerclose"
                HandleObjLayerClose(worldPoint)

            Case "matchprop"
                HandleMatchPropClick(worldPoint)

            Case "paste"
                CommitPaste(worldPoint)

            Case "copy"

            Case "copybase"
                HandleCopyBaseClick(worldPoint)

            Case "pasteblock"
                ' pasteblock, text and mtext are single-click commands, so the command is reset
                ' right after the one action.
                PasteAsBlock(worldPoint)
                ResetCommand()

            Case "trimselect"

            Case "trim"
                ' Clicks before isTrimCuttingStage is set are ignored here; only the cutting stage
                ' trims at the clicked point.
                If isTrimCuttingStage Then
                    PerformTrim(worldPoint)
                    PanelCanvas.Invalidate()
                End If

            Case "boundary"
                HandleBoundaryClick(worldPoint)

            Case "point"
                HandlePointClick(worldPoint)

            Case "text"
                AddTextEntity(worldPoint)
                ResetCommand()

            Case "mtext"
                AddMTextEntity(worldPoint)
                ResetCommand()

            Case "circle"
                HandleCircleClick(e, worldPoint)

            Case "rectangle"
                HandleRectangleClick(e, worldPoint)

            Case "line"
                HandleLineClick(e, worldPoint)

            Case "polyline"
                HandlePolylineClick(e, worldPoint)

            Case "multiline"
                HandleMultilineClick(e, worldPoint)

            Case "arc"
                HandleArcClick(e, worldPoint)

            Case "ellipse"
                HandleEllipseClick(e, worldPoint)

            Case "spline"
                HandleSplineClick(e, worldPoint)

            Case "hatch"
                HandleHatchClick(e, worldPoint)

            Case "inhatch1"
                HandleInHatch1(worldPoint)
            Case "inhatch2"
                HandleInHatch2(worldPoint)

            Case "select", "windowselect", "crossingselect"

            Case "dimlinear"
                HandleDimLinearClick(e, worldPoint)

            Case "dimaligned"
                HandleDimAlignedClick(e, worldPoint)

            Case "dimcontinue"
                HandleDimContinueClick(e, worldPoint)

            Case "area", "alan", "aa"
                HandleAreaClick(worldPoint)

            Case "fastarea"
                HandleFastAreaClick(worldPoint)

            Case "move"
                HandleMoveClick(worldPoint)

            Case "offset"
                HandleOffsetClick(worldPoint)

            Case "rotate"
                HandleRotateClick(e, worldPoint)

            Case "extend"
                HandleExtendClick(worldPoint)

            Case "fillet"
                PerformFillet(worldPoint)

            Case "chamfer"
                PerformChamfer(worldPoint)

            Case "scale"
                HandleScaleClick(e, worldPoint)

            Case "stretch"
                HandleStretchClick(e, worldPoint)

            Case "dimangular"
                ' Without a viewport the dimension scale falls back to 1. The entity list, layer
                ' manager and active layer name are passed so the angular command works from its
                ' own state across clicks.
                Dim dimScale0 = If(viewport IsNot Nothing, viewport.Scale, 1.0F)
                If _angularDimCmd.OnMouseDown(worldPoint, Entities, LayerManagerRef, dimScale0, GetActiveLayerNameSafe()) Then Return

            Case "polygon"

                ' Stage 2 takes the centre, stage 3 takes a radius point, and stage 4 takes only a
                ' rotation, reusing _polygonRadius that is already held. Any other stage ignores
                ' the click.
                Select Case _polygonStage

                    Case 2
                        _polygonCenter = worldPoint
                        _polygonStage = 3
                        IsDrawing = True
                        ' The preview starts with a near-zero radius of 0.001 and angle 0, so
                        ' there is something to draw before the mouse moves.
                        PreviewEntity = New PolygonEntity(_polygonCenter, 0.001F, _polygonSides, 0.0F) With {
                            .IsInscribed = _polygonIsInscribed
                        }
                        ApplyActiveDrawingProperties(PreviewEntity)
                        KomutAdiToolStripStatusLabel1.Text = "ÇOKGEN [3/4] — Yarıçap noktasına tıklayın veya yarıçap girin [Space: İç/Dış teğet]"

                    Case 3

                        Dim r As Single = CalculateDistance(worldPoint, _polygonCenter)
                        ' A radius of 0.0001 or less is rejected and the stage stays 3, so the
                        ' next click simply retries. Exit Select leaves only the inner Select.
                        If r <= 0.0001F Then
                            KomutAdiToolStripStatusLabel1.Text = "Yarıçap çok küçük — farklı bir nokta seçin"
                            Exit Select
                        End If
                        ' One click sets both the size and the orientation, because the angle from
                        ' the centre to the click is passed along with the radius.
                        Dim a As Single = CalculateAngle(_polygonCenter, worldPoint)
                        FinalizePolygonDrawing(r, a)

                    Case 4

                        Dim ang As Single = CalculateAngle(_polygonCenter, worldPoint)
                        FinalizePolygonDrawing(_polygonRadius, ang)

                End Select
        End Select
    End Sub

    ''' <summary>
    ''' Shows the multiline text dialog prefilled with a two-line sample. Cancel or empty text adds
    ''' nothing. A stored font size above 5 is treated as scaled by 100, so 250 becomes a text
    ''' height of 2.5 while 4 passes through unchanged. The entity keeps the raw textFontSize as
    ''' FontSize and takes its TextHeight from the dialog.
    ''' </summary>
    Private Sub AddMTextEntity(position As PointF)
        Using dialog As New MultilineTextForm()

            dialog.TextValue = "Çok satırlı metin" & vbLf & "İkinci satır"
            dialog.FontFamily = textFontFamily
            dialog.TextHeight = If(textFontSize > 5, textFontSize / 100, textFontSize)
            dialog.Alignment = textAlignment

            If dialog.ShowDialog(Me) <> DialogResult.OK OrElse String.IsNullOrEmpty(dialog.TextValue) Then
                Return
            End If

            Dim mtx As New MTextEntity(position, dialog.TextValue) With {
                .Layer = LayerManagerRef.AktifKatman.Name,
                .Color = "ByLayer",
                .LineType = "ByLayer",
                .FontFamily = dialog.FontFamily,
                .FontSize = textFontSize,
                .FontStyle = FontStyle.Regular,
                .Alignment = dialog.Alignment,
                .TextHeight = dialog.TextHeight,
                .LineSpacingFactor = 1.0F
            }

            ' This runs after the initializer, so any property it sets replaces the ByLayer
            ' defaults and the active-layer name assigned above.
            ApplyActiveDrawingProperties(mtx)

            Entities.Add(mtx)
            ' State is saved only after the entity is in Entities, so the saved state includes the
            ' new text.
            SaveState()
            PanelCanvas.Invalidate()
            KomutAdiToolStripStatusLabel1.Text = "MTEXT eklendi"
        End Using
    End Sub

    ''' <summary>
    ''' Stage 1 hit-tests for a source and moves to stage 2 only when one is found. In stage 2 each
    ''' click toggles a target in or out of matchPropTargets; the source itself and empty space are
    ''' ignored. Nothing is applied here, only collected.
    ''' </summary>
    Private Sub HandleMatchPropClick(worldPoint As PointF)
        If matchPropStage = 1 Then
            Dim source = _selectionService.HitTest(worldPoint, zoomLevel)
            If source IsNot Nothing Then
                matchPropSource = source
                matchPropStage = 2
                KomutAdiToolStripStatusLabel1.Text =
                    $"Özellik Eşle - Kaynak: {source.GetType().Name} [{source.Layer}]. Şimdi hedef nesneleri seçin (Enter: Onayla, ESC: İptal)"
                PanelCanvas.Invalidate()
            Else
                KomutAdiToolStripStatusLabel1.Text = "Özellik Eşle - Geçerli bir kaynak nesne seçin"
            End If
        ElseIf matchPropStage = 2 Then

            Dim target = _selectionService.HitTest(worldPoint, zoomLevel)
            If target IsNot Nothing AndAlso target IsNot matchPropSource Then
                If matchPropTargets.Contains(target) Then
                    matchPropTargets.Remove(target)
                Else
                    matchPropTargets.Add(target)
                End If
                KomutAdiToolStripStatusLabel1.Text =
                    $"Özellik Eşle - {matchPropTargets.Count} hedef seçili (Enter: Uygula, ESC: İptal)"
                PanelCanvas.Invalidate()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Finds the entity under the click in up to three tries. A regular hit test comes first, then
    ''' a manual scan within 15 screen pixels converted to world units; at zoom 2 the radius is 7.5
    ''' units. If both fail, a wider 30-pixel count is reported. The found entity's layer is hidden,
    ''' never the active one.
    ''' </summary>
    Private Sub HandleObjLayerClose(worldPoint As PointF)

        Dim clicked As Entity = _selectionService.HitTest(worldPoint, zoomLevel)

        If clicked Is Nothing Then
            Dim searchRadius As Single = 15.0F / zoomLevel
            Dim closest As Entity = Nothing
            Dim minDistance As Single = searchRadius
            ' The scan runs from the end of the list and replaces the candidate only on a strictly
            ' smaller distance, so on a tie the entity later in Entities wins.
            For i As Integer = Entities.Count - 1 To 0 Step -1
                Dim candidate = Entities(i)
                If candidate Is Nothing Then Continue For
                Try
                    If candidate.IsPointOnEntity(worldPoint, searchRadius) Then
                        Dim dist = CalculateDistanceToEntity(worldPoint, candidate)
                        If dist < minDistance Then
                            minDistance = dist
                            closest = candidate
                        End If
                    End If
                Catch
                End Try
            Next
            clicked = closest
        End If

        ' The command is not reset on a miss, so the user can click again. The count of entities
        ' within 30 pixels is only a hint in the status text.
        If clicked Is Nothing Then
            Dim count As Integer = 0
            Dim searchR As Single = 30.0F / zoomLevel
            For Each candidate In Entities
                If candidate IsNot Nothing AndAlso candidate.IsPointOnEntity(worldPoint, searchR) Then count += 1
            Next
            KomutAdiToolStripStatusLabel1.Text = $"Katman Kapat - Nesne bulunamadı (30px içinde {count} nesne var)"
            PanelCanvas.Invalidate()
            Return
        End If

        Dim layerName As String = clicked.Layer
        ' An entity with no layer name, or a name the manager does not know, ends the command
        ' outright.
        If String.IsNullOrEmpty(layerName) Then
            KomutAdiToolStripStatusLabel1.Text = "Katman Kapat - Nesnenin katmanı tanımsız"
            ResetCommand()
            Return
        End If

        Dim targetLayer = LayerManagerRef.GetLayerByName(layerName)
        If targetLayer Is Nothing Then
            KomutAdiToolStripStatusLabel1.Text = $"Katman Kapat - '{layerName}' katmanı bulunamadı"
            ResetCommand()
            Return
        End If

        ' Clicking an object on the active layer is refused but keeps the command running, so
        ' another object can be picked.
        If targetLayer Is LayerManagerRef.AktifKatman Then
            KomutAdiToolStripStatusLabel1.Text = $"Katman Kapat - '{layerName}' aktif katman, kapatılamaz. Başka bir nesneye tıklayın."
            PanelCanvas.Invalidate()
            Return
        End If

        ' The layer is only made invisible, not removed. The combo box, saved state, canvas,
        ' status and spatial grid are all refreshed so every view agrees it is hidden.
        targetLayer.LayerVisible = False

        SyncLayerComboBoxWithManager()

        SaveState()

        PanelCanvas.Invalidate()

        UpdateStatus()
        MarkSpatialGridDirty()

        KomutAdiToolStripStatusLabel1.Text = $"'{layerName}' katmanı kapatıldı"
        ResetCommand()
    End Sub

    ''' <summary>
    ''' Stage 0 needs a non-empty selection and takes the base point. With nothing selected, the
    ''' click does nothing. Stage 1 takes a reference point and stage 2 takes the new direction. The
    ''' rotation is the difference of the two angles measured from the base point: a reference at
    ''' 30° and a new point at 75° rotate by 45°.
    ''' </summary>
    Private Sub HandleRotateClick(e As MouseEventArgs, worldPoint As PointF)

        If rotateStage = 0 AndAlso (_selectionManager IsNot Nothing AndAlso _selectionManager.Count > 0) Then
            IsEditing = True
            EditBasePoint = worldPoint
            rotateStage = 1
            rotateRefPoint = PointF.Empty
            KomutAdiToolStripStatusLabel1.Text = "Döndür [1/3] - Referans açı noktasını seçin (veya açı değeri girin)"
            ShowDynamicInputForm(New Point(e.X, e.Y))
            dynamicInputForm.SetCommandType("rotate")
            UpdateRotatePreview(worldPoint)

        ElseIf rotateStage = 1 Then

            Dim refWorld As PointF = worldPoint
            ' Ortho snapping is taken relative to the base point, so the reference direction is
            ' locked to the axes through it.
            If IsEffectiveOrtho() Then
                refWorld = ApplyOrthoMode(refWorld, EditBasePoint)
            End If
            rotateRefPoint = refWorld
            rotateStage = 2

            Dim refAngle As Single = GetAngleBetweenPoints(EditBasePoint, rotateRefPoint)
            KomutAdiToolStripStatusLabel1.Text = $"Döndür [2/3] - Referans: {refAngle:F2}°. Yeni açı konumunu tıklayın"
            PanelCanvas.Invalidate()

        ElseIf rotateStage = 2 Then

            Dim newWorld As PointF = worldPoint
            If IsEffectiveOrtho() Then
                ' The same ortho snapping is applied as in stage 1, so both angles are measured on
                ' the same terms.
                newWorld = ApplyOrthoMode(newWorld, EditBasePoint)
            End If

            Dim refAngle As Single = GetAngleBetweenPoints(EditBasePoint, rotateRefPoint)
            Dim newAngle As Single = GetAngleBetweenPoints(EditBasePoint, newWorld)
            Dim deltaAngle As Single = newAngle - refAngle

            RotateEntities(deltaAngle)

            ' The rotate state is cleared before SaveState and ResetCommand, so a later Rotate
            ' starts again at stage 0 with no stale reference point.
            IsEditing = False
            rotateStage = 0
            rotateRefPoint = PointF.Empty
            PreviewEntity = Nothing

            SaveState()
            ResetCommand()
            KomutAdiToolStripStatusLabel1.Text = $"Döndürme tamamlandı - Açı: {deltaAngle:F2}°"
            PanelCanvas.Invalidate()
        End If
    End Sub

    ''' <summary>
    ''' The first click picks the boundary; if it misses, extendFirstClick stays True. After that
    ''' every click tries a target. A miss, or clicking the boundary itself, leaves the command
    ''' waiting for another target instead of resetting.
    ''' </summary>
    Private Sub HandleExtendClick(worldPoint As PointF)
        If extendFirstClick Then
            extendBoundaryEntity = _selectionService.HitTest(worldPoint, zoomLevel)
            If extendBoundaryEntity IsNot Nothing Then
                extendFirstClick = False
                KomutAdiToolStripStatusLabel1.Text = "Uzat - Uzatılacak nesneyi seçin"
            Else
                KomutAdiToolStripStatusLabel1.Text = "Uzat - Geçerli bir sınır nesnesi seçin"
            End If
        Else
            extendTargetEntity = _selectionService.HitTest(worldPoint, zoomLevel)
            If extendTargetEntity IsNot Nothing AndAlso extendTargetEntity IsNot extendBoundaryEntity Then
                CompleteExtendCommand()
            Else
                KomutAdiToolStripStatusLabel1.Text = "Uzat - Geçerli bir hedef nesne seçin"
            End If
        End If
    End Sub

    Private Sub HandleScaleClick(e As MouseEventArgs, worldPoint As PointF)
        ' Stages 1, 3 and 7 only update the prompt or refocus the command line, because their
        ' values come from the selection or from typed input. Stage 6 ignores clicks. Stages 4 and
        ' 5 are the two clicks of reference mode.
        Select Case scaleStage
            Case 1

                If _selectionManager IsNot Nothing AndAlso _selectionManager.Count > 0 Then
                    KomutAdiToolStripStatusLabel1.Text = $"Ölçekle [1/6] - {_selectionManager.Count} nesne seçili. Onay: Enter / sağ tık"
                Else
                    KomutAdiToolStripStatusLabel1.Text = "Ölçekle [1/6] - Nesneleri seçin (onay: sağ tık / Enter)"
                End If

            Case 2

                If _selectionManager Is Nothing OrElse _selectionManager.Count = 0 Then
                    KomutAdiToolStripStatusLabel1.Text = "Ölçekle - Önce nesne seçin"
                    scaleStage = 1
                    Return
                End If

                scaleBasePoint = worldPoint
                scaleStage = 3

                ' Clones of the selection are kept as the pre-scale originals. Entities whose
                ' Clone returns Nothing are skipped, and if none survive the command is cancelled.
                scaleOriginalEntities.Clear()
                For Each selectedEntity In _selectionManager.Selected
                    Dim clonedEntity = selectedEntity.Clone()
                    If clonedEntity IsNot Nothing Then scaleOriginalEntities.Add(clonedEntity)
                Next

                If scaleOriginalEntities.Count = 0 Then
                    KomutAdiToolStripStatusLabel1.Text = "Ölçekle - Seçili nesne yok, iptal edildi"
                    ResetScaleCommand()
                    ResetCommand()
                    Return
                End If

                KomutAdiToolStripStatusLabel1.Text = "Ölçekle [3/6] - Faktör (örn: 2) | 'R' (referans) | 'O' (oran) girin"
                KomutSatiriTextBox.Focus()
                KomutSatiriTextBox.SelectAll()

            Case 3

                KomutAdiToolStripStatusLabel1.Text = "Ölçekle - Komut satırına değer girin: sayı | R | O"
                KomutSatiriTextBox.Focus()
                KomutSatiriTextBox.SelectAll()

            Case 4

                Dim refPt1 As PointF = worldPoint
                ' The first reference point must not coincide with the base, which keeps refDist
                ' non-zero for the division in stage 5.
                If CalculateDistance(scaleBasePoint, refPt1) < 0.0001F Then
                    KomutAdiToolStripStatusLabel1.Text = "Ölçekle (R) - 1. nokta base ile çakışamaz, başka bir noktaya tıklayın"
                    Return
                End If

                scaleRefPoint1 = refPt1
                scaleStage = 5
                KomutAdiToolStripStatusLabel1.Text = "Ölçekle (R) [2/2] - 2. noktayı tıklayın (base'ten aynı ışın üzerinde)"

            Case 5

                Dim refPt2 As PointF = worldPoint
                Dim refPt1 = scaleRefPoint1
                Dim basePt = scaleBasePoint

                ' In reference mode the factor is the distance from the base to the second point
                ' divided by the distance to the first. With base (0,0), first (2,0) and second
                ' (5,0), the factor is 5/2 = 2.5.
                Dim refDist As Single = CalculateDistance(basePt, refPt1)
                Dim newDist As Single = CalculateDistance(basePt, refPt2)

                If newDist < 0.0001F Then
                    KomutAdiToolStripStatusLabel1.Text = "Ölçekle (R) - 2. nokta base ile çakışamaz, başka bir noktaya tıklayın"
                    Return
                End If

                Dim v1x = refPt1.X - basePt.X
                Dim v1y = refPt1.Y - basePt.Y
                Dim v2x = refPt2.X - basePt.X
                Dim v2y = refPt2.Y - basePt.Y
                Dim crossRaw = v1x * v2y - v1y * v2x
                ' The cross product divided by both lengths is the sine of the angle between the
                ' two rays. Anything above 0.001, about 0.057°, counts as off the line and is
                ' rejected.
                Dim crossNorm = Math.Abs(crossRaw) / (refDist * newDist)
                If crossNorm > 0.001F Then
                    KomutAdiToolStripStatusLabel1.Text = "Ölçekle (R) - 2. nokta, base ve 1. nokta ile aynı doğrultuda olmalı"
                    Return
                End If

                Dim dot = v1x * v2x + v1y * v2y
                ' A non-positive dot product means the second point lies on the opposite side of
                ' the base, for example (-4,0) against (2,0). Rejecting it keeps the factor
                ' positive.
                If dot <= 0.0F Then
                    KomutAdiToolStripStatusLabel1.Text = "Ölçekle (R) - 2. nokta, base'ten çıkan aynı ışın üzerinde olmalı (zıt yön kabul edilmez)"
                    Return
                End If

                Dim calcFactor As Single = newDist / refDist
                ' This is a final guard, so a degenerate division never reaches ApplyScale as
                ' zero, NaN or infinity.
                If calcFactor <= 0.0F OrElse Single.IsNaN(calcFactor) OrElse Single.IsInfinity(calcFactor) Then
                    KomutAdiToolStripStatusLabel1.Text = "Ölçekle (R) - Geçersiz oran"
                    Return
                End If

                ApplyScale(calcFactor)

            Case 6
                Return

            Case 7

                KomutAdiToolStripStatusLabel1.Text = "Ölçekle (O) - Komut satırına '3/5' formatında oran girin"
                KomutSatiriTextBox.Focus()
                KomutSatiriTextBox.SelectAll()
        End Select
    End Sub

    ''' <summary>
    ''' Stage 1 takes two clicks for a crossing window: the first sets both corners and raises
    ''' isStretchSelecting, and the second closes the window and hands off selection. Stage 2 fixes
    ''' the base point, and stage 3 takes the target.
    ''' </summary>
    Private Sub HandleStretchClick(e As MouseEventArgs, worldPoint As PointF)
        Select Case stretchStage
            Case 1
                If Not isStretchSelecting Then

                    stretchWindowStart = worldPoint
                    stretchWindowEnd = worldPoint
                    isStretchSelecting = True
                    KomutAdiToolStripStatusLabel1.Text = "Esnet [1/3] - Pencereyi tamamlayın (Crossing: değenler seçilir)"
                Else
                    stretchWindowEnd = worldPoint
                    isStretchSelecting = False
                    CompleteStretchWindowSelection()
                End If

            Case 2

                stretchBasePoint = worldPoint
                ' A copy of each selected entity is stored as it stands at the base-point click;
                ' clones that come back Nothing are left out.
                stretchOriginalEntities.Clear()
                For Each selectedEntity In stretchSelectedEntities
                    Dim clone = selectedEntity.Clone()
                    If clone IsNot Nothing Then stretchOriginalEntities.Add(clone)
                Next
                stretchStage = 3
                KomutAdiToolStripStatusLabel1.Text = "Esnet [3/3] - Hedef noktayı tıklayın"

            Case 3
                Dim basePoint = stretchBasePoint
                Dim targetPoint As PointF = worldPoint

                ' The copies are taken again at the final click, replacing the stage-2 ones. This
                ' happens before the zero-move check, so a rejected click still refreshes them.
                stretchOriginalEntities.Clear()
                For Each selectedEntity In stretchSelectedEntities
                    Dim clone = selectedEntity.Clone()
                    If clone IsNot Nothing Then stretchOriginalEntities.Add(clone)
                Next

                ' The move is target minus base, so a base of (1,1) and a target of (4,3) stretch
                ' by (3,2).
                Dim deltaX As Single = targetPoint.X - basePoint.X
                Dim deltaY As Single = targetPoint.Y - basePoint.Y

                ' A move under 0.0001 on both axes is rejected and the stage stays 3, waiting for
                ' another target click.
                If Math.Abs(deltaX) < 0.0001F AndAlso Math.Abs(deltaY) < 0.0001F Then
                    KomutAdiToolStripStatusLabel1.Text = "Esnet - Hedef base ile aynı, başka bir nokta tıklayın"
                    Return
                End If

                ApplyStretch(deltaX, deltaY)
        End Select
    End Sub

End Class
