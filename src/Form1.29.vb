' Turns a right mouse click on the drawing canvas into a confirm, step-back or cancel action,
' depending on what is active. Parallel and perpendicular reference modes and a pending selection
' window are checked first, and any of them consumes the click. Otherwise the lowercased
' CurrentCommand picks a branch. Multi-stage commands read their own stage field to decide whether
' to confirm the selection and advance, step back one stage, or cancel through their own reset
' routine and then ResetCommand. Point-collecting drawing commands instead finish the entity, add
' it to Entities and call SaveState when enough points exist.
Imports System.Drawing.Drawing2D
Imports System.Drawing.Printing
Imports System.Text.Json

Partial Public Class Form1

    Inherits Form


    ''' <summary>
    ''' Checks run in a fixed priority, and the first match returns, so a single right click only
    ''' ever undoes the innermost active thing. For example, with a parallel reference active during
    ''' a move, the first click only drops the reference and the move command stays active.
    ''' </summary>
    Private Sub HandleRightClick(e As MouseEventArgs, worldPoint As PointF)
        If _parallelRefActive OrElse _parallelRefSelecting Then
            DeactivateParallelRefMode("Paralel Referans kaldırıldı (sağ tık)")
            Return
        End If
        ' The perpendicular reference is checked only after the parallel one, so when both are
        ' somehow set, two right clicks are needed to clear them.
        If _perpRefActive OrElse _perpRefSelecting Then
            DeactivatePerpendicularRefMode("Dik Referans kaldırıldı (sağ tık)")
            Return
        End If
        ' The window can be tracked both on the form and inside the selection manager, so both are
        ' checked and both are cleared, leaving neither side with a half-drawn rectangle.
        If Me.IsWindowSelecting OrElse (_selectionManager IsNot Nothing AndAlso _selectionManager.IsWindowSelecting) Then
            Me.IsWindowSelecting = False
            Me.SelectionWindowStart = PointF.Empty
            Me.SelectionWindowEnd = PointF.Empty
            If _selectionManager IsNot Nothing Then _selectionManager.ResetWindow()
            Me.PanelCanvas.Invalidate()
            KomutAdiToolStripStatusLabel1.Text = "Pencere seçimi iptal edildi"
            Return
        End If
        ' Lowercasing makes the match case-insensitive. Several commands have no Case here and
        ' fall through to Case Else.
        Select Case CurrentCommand.ToLower()
            Case "breakatpoint"
                ResetCommand()
                KomutAdiToolStripStatusLabel1.Text = "Tek Noktadan Kır sonlandırıldı"
                Me.PanelCanvas.Invalidate()

            Case "copybase"
                ' Stage 1 is object picking, so a right click here confirms the selection and only
                ' advances when at least one object is selected. Otherwise it stays at stage 1
                ' with a prompt.
                If Me.copyBaseStage = 1 Then
                    If _selectionManager IsNot Nothing AndAlso _selectionManager.Count > 0 Then
                        Me.copyBaseStage = 2
                        KomutAdiToolStripStatusLabel1.Text = $"Kopyala (base) [2/3] - {_selectionManager.Count} nesne seçili. Base point için tıklayın"
                        Me.PanelCanvas.Invalidate()
                    Else
                        KomutAdiToolStripStatusLabel1.Text = "Kopyala (base) - En az bir nesne seçin (onay: sağ tık)"
                    End If
                ElseIf Me.copyBaseStage = 2 OrElse Me.copyBaseStage = 3 Then
                    Return
                Else
                    ResetCopyBaseCommand()
                    ResetCommand()
                End If

            Case "matchprop"
                ' A right click at stage 1 cancels the command, while at stage 2 it calls
                ' ApplyMatchProp instead. Any other stage value does nothing.
                If Me.matchPropStage = 1 Then
                    ResetMatchPropCommand()
                    ResetCommand()
                    KomutAdiToolStripStatusLabel1.Text = "Özellik Eşle iptal edildi"
                ElseIf Me.matchPropStage = 2 Then
                    ApplyMatchProp()
                End If

            Case "boundary"
                ResetCommand()
                KomutAdiToolStripStatusLabel1.Text = "Boundary iptal edildi"

            Case "paste"
                CancelPaste()

            Case "copy"
                ' The previous clipboard contents are discarded and replaced with the Clone result
                ' of each selected entity. clipboardSource is then marked as Copy, so paste logic
                ' can tell where the entities came from.
                If _selectionManager.Count > 0 Then
                    CopiedEntities.Clear()
                    For Each ent In _selectionManager.Selected
                        CopiedEntities.Add(ent.Clone())
                    Next
                    KomutAdiToolStripStatusLabel1.Text = $"{CopiedEntities.Count} nesne kopyalandı (Ctrl+V ile yapıştır)"
                    ResetCommand()
                    Me.PanelCanvas.Invalidate()
                    clipboardSource = ClipboardSourceType.Copy
                Else
                    KomutAdiToolStripStatusLabel1.Text = "Kopyala - Hiç nesne seçilmedi, iptal edildi"
                    ResetCommand()
                End If

            Case "pan"
                isPanningWithClick = False
                panFirstClickWorld = PointF.Empty
                panFirstClickScreen = PointF.Empty
                ResetCommand()
                KomutAdiToolStripStatusLabel1.Text = "Pan iptal edildi"
            Case "line"
                ' This branch does not call ResetCommand; it clears CurrentCommand directly. When
                ' no segment is being drawn, the right click is ignored and the line command stays
                ' active.
                If IsDrawing Then
                    PreviewEntity = Nothing
                    IsDrawing = False
                    CurrentCommand = ""
                    Me.PanelCanvas.Invalidate()
                    KomutAdiToolStripStatusLabel1.Text = "Komut iptal edildi / sonlandırıldı."
                End If
            Case "dimangular"
                _angularDimCmd.Cancel()

            Case "polyline"
                ' Two points are the minimum for a finished polyline. The entity gets a new list
                ' built from polylinePoints, so it does not share the list the command collects
                ' into. Fewer points just abandon the preview.
                If IsDrawing AndAlso polylinePoints.Count >= 2 Then
                    CType(PreviewEntity, PolylineEntity).Points = New List(Of PointF)(polylinePoints)
                    Entities.Add(PreviewEntity)
                    SaveState()
                    ResetCommand()
                    KomutAdiToolStripStatusLabel1.Text = "Polyline tamamlandı"
                Else
                    ResetCommand()
                End If

            Case "multiline"
                If IsDrawing AndAlso polylinePoints.Count >= 2 Then
                    ' Layer, color and line type are first set to the active layer and ByLayer.
                    ' ApplyActiveDrawingProperties runs afterwards, so whatever it sets takes
                    ' precedence over these defaults.
                    Dim multiline = New MultilineEntity(New List(Of PointF)(polylinePoints), currentMultilineOffset, currentMultilineCount, currentMultilineJustification) With {
                        .Layer = LayerManagerRef.AktifKatman.Name,
                        .Color = "ByLayer",
                        .LineType = "ByLayer"
                    }
                    ApplyActiveDrawingProperties(multiline)
                    ' SaveState follows the Add, so whatever it records is taken after the new
                    ' entity is already in Entities. The same order holds in every finishing
                    ' branch.
                    Entities.Add(multiline)
                    SaveState()
                    ResetCommand()
                    KomutAdiToolStripStatusLabel1.Text = "Multiline çizimi tamamlandı"
                ElseIf IsDrawing AndAlso polylinePoints.Count = 1 Then
                    ResetCommand()
                    KomutAdiToolStripStatusLabel1.Text = "Multiline iptal edildi - en az 2 nokta gerekli"
                Else
                    ResetCommand()
                End If

            Case "arc"
                ' The arc's stage, center, radius and start angle are zeroed here before
                ' ResetCommand, so the next arc starts from stage 0 with no leftover geometry.
                arcStage = 0
                arcCenter = PointF.Empty
                arcRadius = 0
                arcStartAngle = 0
                PreviewEntity = Nothing
                IsDrawing = False
                ResetCommand()
                KomutAdiToolStripStatusLabel1.Text = "Yay iptal edildi"
            Case "ellipse"
                ' For an ellipse, a right click while drawing commits the current preview entity
                ' as it is shown, rather than discarding it.
                If IsDrawing Then
                    ApplyActiveDrawingProperties(PreviewEntity)
                    Entities.Add(PreviewEntity)
                    SaveState()
                    ResetCommand()
                    KomutAdiToolStripStatusLabel1.Text = "Elips tamamlandı"
                Else
                    ResetCommand()
                End If

            Case "spline"
                ' Unlike the polyline and multiline branches, the collected point list is passed
                ' to the constructor as is, not through a new list.
                If IsDrawing AndAlso polylinePoints.Count >= 2 Then
                    Dim spline = New SplineEntity(polylinePoints, 3) With {
                        .Layer = LayerManagerRef.AktifKatman.Name,
                        .Color = "ByLayer",
                        .LineType = "ByLayer"
                    }
                    ApplyActiveDrawingProperties(spline)
                    Entities.Add(spline)
                    SaveState()
                    ResetCommand()
                    KomutAdiToolStripStatusLabel1.Text = "Spline tamamlandı"
                ElseIf IsDrawing AndAlso polylinePoints.Count = 1 Then
                    ResetCommand()
                    KomutAdiToolStripStatusLabel1.Text = "Spline iptal edildi - en az 2 nokta gerekli"
                Else
                    ResetCommand()
                End If

            Case "fillet"
                filletFirstLine = Nothing
                filletPickPoint1 = PointF.Empty
                ResetCommand()
                KomutAdiToolStripStatusLabel1.Text = "Fillet iptal edildi"

            Case "chamfer"
                chamferFirstLine = Nothing
                chamferPickPoint1 = PointF.Empty
                ResetCommand()
                KomutAdiToolStripStatusLabel1.Text = "Chamfer iptal edildi"

            Case "scale"
                ' Stage 1 works as a selection confirm, like copybase: it advances to stage 2 only
                ' with a non-empty selection. With nothing selected, it stays at stage 1 with a
                ' prompt.
                If scaleStage = 1 Then
                    If _selectionManager Is Nothing OrElse _selectionManager.Count = 0 Then
                        KomutAdiToolStripStatusLabel1.Text = "Ölçekle - En az bir nesne seçin"
                    Else
                        scaleStage = 2
                        KomutAdiToolStripStatusLabel1.Text = $"Ölçekle [2/6] - {_selectionManager.Count} nesne seçili. Taban noktası için tıklayın"
                        PanelCanvas.Invalidate()
                    End If
                ElseIf scaleStage = 4 Then
                    ResetScaleCommand()
                    ResetCommand()
                    KomutAdiToolStripStatusLabel1.Text = "Ölçekleme iptal edildi"
                ElseIf scaleStage = 5 Then
                    scaleStage = 4
                    scaleRefPoint1 = PointF.Empty
                    KomutAdiToolStripStatusLabel1.Text = "Ölçekle (R) [1/2] - 1. noktayı tekrar tıklayın"
                ElseIf scaleStage = 7 Then
                    ResetScaleCommand()
                    ResetCommand()
                    KomutAdiToolStripStatusLabel1.Text = "Ölçekleme iptal edildi"
                Else
                    ResetScaleCommand()
                    ResetCommand()
                    KomutAdiToolStripStatusLabel1.Text = "Ölçekleme iptal edildi"
                End If

            Case "stretch"
                If stretchStage = 1 Then
                    ' At stage 1, a window drag in progress is cancelled first and the command
                    ' stays in picking mode. With no window and no picked entities, only a prompt
                    ' is shown. With picked entities, the command moves on to choosing the base
                    ' point.
                    If isStretchSelecting Then
                        isStretchSelecting = False
                        stretchWindowStart = PointF.Empty
                        stretchWindowEnd = PointF.Empty
                        PanelCanvas.Invalidate()
                        KomutAdiToolStripStatusLabel1.Text = "Esnet - Pencere iptal, tekrar seçin"
                    ElseIf stretchSelectedEntities.Count = 0 Then
                        KomutAdiToolStripStatusLabel1.Text = "Esnet - Önce pencereyle nesne seçin"
                    Else
                        stretchStage = 2
                        KomutAdiToolStripStatusLabel1.Text = $"Esnet - {stretchSelectedEntities.Count} nesne seçili. Base point için tıklayın"
                    End If
                Else
                    ResetStretchCommand()
                    ResetCommand()
                    KomutAdiToolStripStatusLabel1.Text = "Esnetme iptal edildi"
                End If

            Case "hatch"
                ' The boundary is closed by appending the first point again. For example, A, B, C
                ' becomes A, B, C, A. Note that this changes hatchBoundaryPoints itself before the
                ' copy is handed to the entity.
                If IsDrawing AndAlso hatchBoundaryPoints.Count >= 3 Then
                    hatchBoundaryPoints.Add(hatchBoundaryPoints(0))
                    CType(PreviewEntity, HatchEntity).BoundaryPoints = New List(Of PointF)(hatchBoundaryPoints)
                    Entities.Add(PreviewEntity)
                    SaveState()
                    ResetCommand()
                    KomutAdiToolStripStatusLabel1.Text = "Hatch oluşturuldu"
                ElseIf IsDrawing AndAlso hatchBoundaryPoints.Count < 3 Then
                    KomutAdiToolStripStatusLabel1.Text = "Hatch için en az 3 nokta gerekli"
                Else
                    ResetCommand()
                End If

            Case "area", "alan", "aa"
                ' At least three points are needed to form a polygon. The result is shown both in
                ' the status label and in a modal message box, with area in squared units from
                ' GetUnitAbbreviation.
                If areaPoints.Count >= 3 Then
                    Dim area As Double = CalculatePolygonArea(areaPoints)
                    Dim perimeter As Double = CalculatePolygonPerimeter(areaPoints)
                    Dim abbr As String = GetUnitAbbreviation()
                    Dim resultText As String = $"Hesaplanan Alan: {area:N2} {abbr}² | Çevre: {perimeter:N2} {abbr}"
                    KomutAdiToolStripStatusLabel1.Text = resultText
                    MessageBox.Show(resultText, "Alan Hesap Sonucu", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Else
                    KomutAdiToolStripStatusLabel1.Text = "Alan hesabı için en az 3 nokta seçmelisiniz!"
                End If
                ' The points are cleared and the command is reset whether or not a result was
                ' produced, so an area command never survives a right click.
                areaPoints.Clear()
                ResetCommand()
                Me.PanelCanvas.Invalidate()

            Case "fastarea"
                ResetCommand()
                KomutAdiToolStripStatusLabel1.Text = "Hızlı Alan iptal edildi."

            Case "move"
                ' With a selection and no edit under way, the right click only re-prompts for the
                ' base point and the move stays active. Otherwise it resets.
                If _selectionManager.Count > 0 AndAlso Not IsEditing Then
                    KomutAdiToolStripStatusLabel1.Text = "Taşıma - Temel noktayı belirleyin"
                Else
                    ResetCommand()
                End If

            Case "rotate"
                If _selectionManager.Count > 0 AndAlso Not IsEditing Then
                    KomutAdiToolStripStatusLabel1.Text = "Döndür - Dönme merkezini belirleyin"
                ElseIf rotateStage = 1 Then
                    rotateStage = 0
                    rotateRefPoint = PointF.Empty
                    IsEditing = False
                    KomutAdiToolStripStatusLabel1.Text = "Döndür - Base point'i tekrar seçin"
                ElseIf rotateStage = 2 Then
                    KomutAdiToolStripStatusLabel1.Text = "Döndür - Yeni açı konumunu tıklayın"
                Else
                    ResetCommand()
                End If

            Case "mirror"
                ' Confirming the selection snapshots a Clone of each selected entity into
                ' mirrorOriginalEntities, after clearing it, so leftovers from an earlier run
                ' cannot mix in. The snapshot is taken before moving to axis picking at stage 2.
                If mirrorStage = 1 Then
                    If _selectionManager.Count = 0 Then
                        KomutAdiToolStripStatusLabel1.Text = "Aynala - En az bir nesne seçin"
                    Else
                        mirrorOriginalEntities.Clear()
                        For Each ent In _selectionManager.Selected
                            mirrorOriginalEntities.Add(ent.Clone())
                        Next
                        mirrorStage = 2
                        KomutAdiToolStripStatusLabel1.Text = "Aynala - İki nokta tıklayın VEYA bir çizgiye tıklayın (eksen)"
                        Me.PanelCanvas.Invalidate()
                    End If
                ElseIf mirrorStage = 2 OrElse mirrorStage = 3 Then
                    ResetMirrorCommand()
                    ResetCommand()
                    KomutAdiToolStripStatusLabel1.Text = "Aynalama iptal edildi"
                End If

            Case "extend"
                ' extendFirstClick selects between leaving the command and only clearing extend
                ' state, which returns the command to boundary picking.
                If extendFirstClick Then
                    ResetCommand()
                Else
                    ResetExtendCommand()
                    KomutAdiToolStripStatusLabel1.Text = "Uzat - Sınır nesnesini seçin"
                End If

            Case "zoomwindow"
                ResetCommand()
                KomutAdiToolStripStatusLabel1.Text = "Zoom Window iptal edildi"

            ' Cancelling boundary picking also empties the selection, because the picked
            ' boundaries are held in the selection manager.
            Case "trimselect"
                ResetCommand()
                _selectionManager.Clear()
                KomutAdiToolStripStatusLabel1.Text = "Trim sınır seçimi iptal edildi"

            Case "trim"
                ' Trim has two phases sharing the selection manager. In the boundary phase, the
                ' right click confirms the boundaries, or cancels if there are none. In the
                ' cutting phase, it ends the command and clears both the boundaries and the phase
                ' flag.
                If Not isTrimCuttingStage Then
                    If _selectionManager.Count = 0 Then
                        KomutAdiToolStripStatusLabel1.Text = "Trim - Hiç sınır seçilmedi, komut iptal edildi"
                        ResetCommand()
                    Else
                        isTrimCuttingStage = True
                        KomutAdiToolStripStatusLabel1.Text = $"Trim - {_selectionManager.Count} sınır seçili. Kesilecek nesneye tıklayın (Sağ tık: Çık)"
                        Me.PanelCanvas.Invalidate()
                    End If
                Else
                    ResetCommand()
                    _selectionManager.Clear()
                    isTrimCuttingStage = False
                    KomutAdiToolStripStatusLabel1.Text = "Trim tamamlandı"
                    Me.PanelCanvas.Invalidate()
                End If

            Case "offset"
                ' Both branches show the same message. Only when offsetFirstStage is false is
                ' ResetOffsetCommand called before ResetCommand.
                If offsetFirstStage Then
                    ResetCommand()
                    KomutAdiToolStripStatusLabel1.Text = "Offset iptal edildi"
                Else
                    ResetOffsetCommand()
                    ResetCommand()
                    KomutAdiToolStripStatusLabel1.Text = "Offset iptal edildi"
                End If


            Case "dimcontinue"
                ' The message reports the number of added dimensions only at stage 1 with at least
                ' one dimension placed. State, command and preview are cleared in every case.
                If dimContinueStage = 1 AndAlso dimContinueCount > 0 Then
                    KomutAdiToolStripStatusLabel1.Text = $"DimContinue tamamlandı - {dimContinueCount} ölçü eklendi"
                Else
                    KomutAdiToolStripStatusLabel1.Text = "DimContinue iptal edildi"
                End If
                ResetDimContinueState()
                ResetCommand()
                PreviewEntity = Nothing
                Me.PanelCanvas.Invalidate()

            Case "select", "windowselect", "crossingselect"
                ' The count in the message is read after ResetCommand has run.
                ResetCommand()
                KomutAdiToolStripStatusLabel1.Text = $"Seçim tamamlandı - {_selectionManager.Count} nesne seçili"

            Case Else
                ' With no active command, a right click does nothing here. Any other unmatched
                ' command is reset.
                If Not String.IsNullOrEmpty(CurrentCommand) Then
                    ResetCommand()
                    KomutAdiToolStripStatusLabel1.Text = "Komut iptal edildi"
                End If

        End Select
    End Sub

End Class
