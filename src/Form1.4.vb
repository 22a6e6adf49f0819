' Turns each mouse move over the drawing canvas into a view pan, a snapped world coordinate and a
' live preview for whichever command or selection is in progress. The handler first pans, or drops
' events that land on the same pixel or arrive within 25 ms of the last accepted one. It then
' converts the cursor to world space, runs object snap and passes through a chain of command and
' stage checks. Some of those checks return early; others fall through, so more than one block can
' touch PreviewEntity in one call. Static locals keep the throttle timestamp, the last screen
' position and a snap-jitter filter across calls, and that filter decides whether the canvas is
' repainted at the end.
Imports Newtonsoft.Json.Linq
Imports System.Text.Json
Imports System.Math
Imports System.Runtime.InteropServices
Imports System.Drawing.Drawing2D


Partial Public Class Form1
    Inherits Form

    ''' <summary>
    ''' Each Static local below is set up once, on the first call, and keeps its value across every
    ''' later call. The handler reads the form's command, stage and selection fields set elsewhere
    ''' and writes back PreviewEntity, the snap fields and the status labels. The order of the
    ''' checks decides precedence: panning beats everything, DimTextMove dragging beats snapping,
    ''' and the print-window selection replaces the whole normal path.
    ''' </summary>
    Private Sub PanelCanvas_MouseMove(sender As Object, e As MouseEventArgs) Handles PanelCanvas.MouseMove
        ' The first call sets this, so a move that arrives within 25 ms of that first call is
        ' dropped by the throttle below.
        Static lastTime As DateTime = DateTime.Now
        ' PointF.Empty serves as "no previous position". A real cursor position of exactly (0,0)
        ' compares equal to it, so the same-pixel check is skipped at that spot.
        Static lastScreenPos As PointF = PointF.Empty
        ' ✅ Snap jitter filtresi: son snap noktasının koordinatları
        Static lastFilteredX As Single = Single.NaN
        ' NaN in these two fields means no snap position has been accepted yet. The jitter test
        ' checks lastFilteredX with Single.IsNaN before comparing distances.
        Static lastFilteredY As Single = Single.NaN
        ' Records whether the last accepted move had a snap. A snap that disappears then causes
        ' one repaint to erase the marker.
        Static prevSnapState As Boolean = False

        ' Panning skips deduplication, throttling and snapping. The delta is measured from the
        ' last handled position, so a press at (100,50) followed by a move to (104,47) calls
        ' Pan(4,-3).
        If isPanning Then
            ' ✅ ENHANCED PAN: Delta-based panning
            Dim deltaX As Single = e.X - panStartPoint.X
            Dim deltaY As Single = e.Y - panStartPoint.Y

            viewport.Pan(deltaX, deltaY)
            ' Moving the anchor to the current position keeps each delta incremental. Without it,
            ' every move would re-apply the whole distance from the press point.
            panStartPoint = New PointF(e.X, e.Y)

            PanelCanvas.Invalidate()
            Return
        End If
        Dim screenPos As New PointF(e.X, e.Y)

        ' ⚡ PERFORMANS: Ayni veya cok yakin konumda tekrar cizim yapma
        If lastScreenPos <> PointF.Empty Then
            ' e.X and e.Y are integers, so a difference under 1 on both axes means the cursor is
            ' on the same pixel. Going from (200,100) to (201,100) gives a difference of exactly 1
            ' and is processed.
            If System.Math.Abs(screenPos.X - lastScreenPos.X) < 1 AndAlso System.Math.Abs(screenPos.Y - lastScreenPos.Y) < 1 Then
                Return
            End If
        End If

        ' ⚡ ENHANCED THROTTLING: 25ms throttle for optimal performance
        Dim timeDiff As TimeSpan = DateTime.Now - lastTime

        ' lastTime and lastScreenPos are updated only after both filters pass, so dropped events
        ' do not restart the 25 ms window. If the cursor stops inside that window, its final
        ' position is handled only when another move event arrives.
        If timeDiff.TotalMilliseconds < 25 Then
            Return ' 25ms throttle for smoother performance
        End If

        ' The comparison point for the same-pixel filter and the start of the next throttle window
        ' are both stored here, only for accepted moves.
        lastScreenPos = screenPos
        lastTime = DateTime.Now

        ' ⚡ PERFORMANS: Focus kontrolu - KOMUT satirina focus verme durumlarini atla
        If Not IsOtherControlActive() AndAlso Not IsComboBoxActive() Then
            ' Keyboard focus is sent back to the command-line text box after each accepted move,
            ' except when IsOtherControlActive or IsComboBoxActive reports true.
            KomutSatiriTextBox.Focus()
        End If

        ' worldPoint is the raw, unsnapped cursor position in world units. Dynamic-input
        ' constraints, reference-line projection, hatch boundaries, dimension offsets, extend and
        ' zoom window all read this value, while most other previews read the snapped point.
        Dim worldPoint As PointF = ScreenToWorld(screenPos)

        ' ========================================
        ' ✅ DIMTEXTMOVE REAL-TIME DRAG UPDATE
        ' ========================================
        If _currentEditMode = EditMode.DimTextMove AndAlso _dimTextEditor.IsDragging Then
            ' Update text position based on mouse movement
            _dimTextEditor.UpdateDrag(worldPoint)
            ' Returning here skips snapping and the status update, so the dimension text follows
            ' the raw cursor while it is dragged.
            PanelCanvas.Invalidate()
            Return  ' Skip other mouse move processing when dragging dimension text
        End If

        ' ✅ Print Window Selection (Yazdırma Alanı Seçimi)
        If _printWindowSelecting Then
            ' The rest of the handler sits in the Else branch of this check. While a print area is
            ' being picked, snapping, previews and status labels are not updated; only the second
            ' corner follows the cursor once the first corner exists.
            If _printWindowFirstPointSet Then
                _printWindowEnd = worldPoint
                PanelCanvas.Invalidate()
            End If
        Else
            ' Normal snap işlemleri
            Dim mouseWorldPoint = worldPoint
            Dim snappedWorldPoint = mouseWorldPoint

            If SnapEnabled Then
                ' Clearing this before SnapPointWCS means any non-empty value read below was set
                ' during this call, not left over from an earlier move.
                _lastSnapType = "" ' Reset before check

                Dim snapResult As PointF = SnapPointWCS(mouseWorldPoint, Nothing)

                ' A snap is detected only when the result differs from the input. A snap target
                ' lying exactly under the cursor counts as no snap, and the marker and type are
                ' cleared.
                If snapResult <> mouseWorldPoint Then
                    ' Snapped!
                    snappedWorldPoint = snapResult
                    closestSnapWorld = snapResult
                    ' The snap is kept in both spaces: closestSnapWorld in world units, and
                    ' closestSnapPoint in screen pixels for the marker and the jitter filter
                    ' further down. Both are nullable, and Nothing means no current snap.
                    closestSnapPoint = WorldToScreen(snapResult)

                    If Not String.IsNullOrEmpty(_lastSnapType) Then
                        snapPointType = _lastSnapType
                    Else
                        ' When the snap search left no type name, the type is looked up again from
                        ' the snapped world point.
                        snapPointType = GetSnapPointTypeAtPointWCS(snapResult)
                    End If
                Else
                    ' No snap
                    closestSnapWorld = Nothing
                    closestSnapPoint = Nothing
                    snapPointType = ""
                End If
            Else
                ' Snap disabled
                closestSnapWorld = Nothing
                closestSnapPoint = Nothing
                snapPointType = ""
            End If

            ' ✅ Edit: Dinamik Scaling Preview Logic
            If isStretchSelecting Then
                ' The stretch window's moving corner follows the snapped point. Width and height
                ' are absolute values, so a start of (2,3) and a cursor at (5,1) show W 3.00 and H
                ' 2.00 whichever way the user drags.
                stretchWindowEnd = snappedWorldPoint ' Use snapped point

                Dim stretchWidth As Single = System.Math.Abs(stretchWindowEnd.X - stretchWindowStart.X)
                Dim stretchHeight As Single = System.Math.Abs(stretchWindowEnd.Y - stretchWindowStart.Y)
                StatusLabelX.Text = $"W: {stretchWidth:F2} {GetUnitAbbreviation()}"
                StatusLabelY.Text = $"H: {stretchHeight:F2} {GetUnitAbbreviation()}"

                PanelCanvas.Invalidate()
                Return
            End If

            ' Window selection
            If IsWindowSelecting Then
                ' There are two selection paths. The selection manager receives screen coordinates
                ' and its window state is copied back into the form; the legacy path stores the
                ' world point directly.
                If _selectionManager IsNot Nothing AndAlso _selectionManager.IsWindowSelecting Then
                    ' ✅ New selection engine
                    _selectionInteraction.HandleMouseMove(screenPos)
                    SyncWindowStateFromManager()
                    PanelCanvas.Invalidate()
                Else
                    ' Legacy fallback
                    SelectionWindowEnd = worldPoint

                    ' ✅ Cross Selection Logic (Preview): Sağa gidiyorsa Window, sola gidiyorsa Crossing
                    If String.IsNullOrEmpty(CurrentCommand) Then
                        ' Window or crossing mode is chosen in screen space and only when no
                        ' command is active. With the start corner at screen x=300, a cursor at
                        ' x=250 gives "Crossing" and a cursor at x=300 or more gives "Window".
                        Dim startScreen As PointF = WorldToScreen(SelectionWindowStart)
                        ' screenPos = (e.X, e.Y)
                        If screenPos.X >= startScreen.X Then
                            SelectionWindowMode = "Window"
                        Else
                            SelectionWindowMode = "Crossing"
                        End If
                    End If

                    PanelCanvas.Invalidate()
                End If
                Return
            End If

            ' ✅ POLYGON CMD: WaitingRadius / WaitingRotation
            If _polygonCmd IsNot Nothing AndAlso _polygonCmd.IsActive AndAlso
               (_polygonCmd.CurrentStage = PolygonDrawCommand.Stage.WaitingRadius OrElse
                _polygonCmd.CurrentStage = PolygonDrawCommand.Stage.WaitingRotation) Then

                ' In the radius stage, any dynamic-input lock takes precedence and is applied to
                ' the raw world point. Ortho is applied to the snapped point only when no lock is
                ' set. The rotation stage applies ortho only, both times relative to the polygon
                ' center.
                Dim pcSnapped As PointF = snappedWorldPoint
                If _polygonCmd.CurrentStage = PolygonDrawCommand.Stage.WaitingRadius Then
                    ' Dynamic Input (X, Y, L, A) — constraint varsa ortho istisna
                    If IsXLocked OrElse IsYLocked OrElse IsLengthLocked OrElse IsAngleLocked Then
                        pcSnapped = ApplyDynamicInputConstraints(worldPoint, _polygonCmd.Center)
                    ElseIf IsEffectiveOrtho() Then
                        pcSnapped = ApplyOrthoMode(pcSnapped, _polygonCmd.Center)
                    End If
                ElseIf _polygonCmd.CurrentStage = PolygonDrawCommand.Stage.WaitingRotation Then
                    If IsEffectiveOrtho() Then
                        pcSnapped = ApplyOrthoMode(pcSnapped, _polygonCmd.Center)
                    End If
                End If

                StatusLabelX.Text = String.Format("X: {0:F2} {1}", pcSnapped.X, GetUnitAbbreviation())
                StatusLabelY.Text = String.Format("Y: {0:F2} {1}", pcSnapped.Y, GetUnitAbbreviation())

                ' The polygon command produces the action result and ApplyPolygonActionResult
                ' carries it out. The Return skips the general status update below, because the
                ' labels were already filled from the constrained point.
                Dim pcResult = _polygonCmd.OnMouseMove(pcSnapped)
                ApplyPolygonActionResult(pcResult)
                Return
            End If

            ' Komut ismi uppercase "LINE" veya lowercase "line" olabilir
            Dim cmdLower As String = (If(CurrentCommand, "")).ToLower()

            ' In stage 1 the offset is chosen so the new dimension line lines up with the source
            ' dimension's line. For "horizontal", a source line at Y=10 and a last end at Y=4 give
            ' an offset of 6. This block does not return, so the checks below still run in the
            ' same call.
            If cmdLower = "dimcontinue" AndAlso dimContinueStage = 1 Then
                ' Ölçü değeri seçildiğinde (Preview için)
                Dim contDelta As Single
                If dimContinueSource IsNot Nothing Then
                    Dim srcDimInfo = dimContinueSource.GetDimensionLinePosition()
                    Dim srcP1 = srcDimInfo.Item1
                    Select Case dimContinueOrientation.ToLower()
                        Case "horizontal"
                            contDelta = srcP1.Y - dimContinueLastEnd.Y
                        Case "vertical"
                            contDelta = srcP1.X - dimContinueLastEnd.X
                        Case Else
                            ' For any orientation other than horizontal or vertical, the source's
                            ' own DimensionLineOffset is reused.
                            contDelta = dimContinueSource.DimensionLineOffset
                    End Select
                Else
                    contDelta = dimContinueOffset
                End If
                ' A NaN or infinite delta, for example from a degenerate source position, falls
                ' back to the stored dimContinueOffset.
                If Single.IsNaN(contDelta) OrElse Single.IsInfinity(contDelta) Then contDelta = dimContinueOffset
                PreviewEntity = New LinearDimensionEntity(dimContinueLastEnd, snappedWorldPoint) With {
                    .Layer = dimContinueLayer,
                    .Color = "Blue",
                    .LineType = "Dash",
                    .DimensionOrientation = dimContinueOrientation,
                    .DimensionLineOffset = contDelta,
                    .DimensionStyleName = dimContinueStyleName
                }
            End If

            ' Stage 3 needs at least one source entity and a base point other than PointF.Empty.
            ' Every clone is shifted by the cursor minus the base point, so a base of (1,1) and a
            ' cursor at (4,3) shift each clone by (3,2).
            If cmdLower = "copybase" AndAlso copyBaseStage = 3 AndAlso copySourceEntities.Count > 0 AndAlso copyBasePoint <> PointF.Empty Then
                ' ✅ 3. tık sonrası: Seçili nesneler kaynak noktadan verilen noktaya taşınır
                Dim targetPoint As PointF = snappedWorldPoint
                ' ORTHO MODU: Base point'e göre kısıtla
                If IsEffectiveOrtho() Then targetPoint = ApplyOrthoMode(targetPoint, copyBasePoint)

                Dim translateX As Single = targetPoint.X - copyBasePoint.X
                Dim translateY As Single = targetPoint.Y - copyBasePoint.Y
                copyPreviewList.Clear()
                For Each original As Entity In copySourceEntities
                    ' Clone may return Nothing; such entities are left out of the preview rather
                    ' than failing the whole move.
                    Dim e2 As Entity = original.Clone()
                    If e2 IsNot Nothing Then
                        MoveEntityForPreview(e2, translateX, translateY)
                        Try
                            ' An error while applying the blue dashed preview style is swallowed,
                            ' and the clone is still added in its own style.
                            e2.Color = "Blue" : e2.LineType = "Dash"
                        Catch : End Try
                        copyPreviewList.Add(e2)
                    End If
                Next
                ' copyPreviewList is cleared and refilled on every move. When no clone survives,
                ' the previous PreviewEntity is left in place.
                If copyPreviewList.Count > 0 Then
                    PreviewEntity = New CompositeEntity(copyPreviewList)
                End If
                PanelCanvas.Invalidate()
            End If

            ' Paste applies no ortho or dynamic input. The offset is the snapped cursor minus
            ' pasteBasePoint, and the Return skips the general status update because the labels
            ' are set inside this block.
            If cmdLower = "paste" AndAlso GetActiveClipboard() IsNot Nothing Then
                ' Calculate delta from stored base point
                Dim pastePoint = snappedWorldPoint
                Dim deltaX = pastePoint.X - pasteBasePoint.X
                Dim deltaY = pastePoint.Y - pasteBasePoint.Y

                ' ✅ OPTIMIZED: Reuse list instead of creating new ones
                pastePreviewEntities.Clear()

                ' Reconstruct preview list
                For Each obj In GetActiveClipboard()
                    ' Each clipboard object is cloned before it is moved, so the clipboard
                    ' contents keep their positions between moves.
                    Dim preview = obj.Clone()
                    MoveEntityForPreview(preview, deltaX, deltaY)
                    Try
                        preview.LineType = "Dash"
                        preview.Color = "Blue"
                    Catch
                    End Try
                    pastePreviewEntities.Add(preview)
                Next

                ' Create composite preview
                PreviewEntity = New CompositeEntity(pastePreviewEntities)

                ' Dynamic Input tracking - use WCS coordinates consistently
                StatusLabelX.Text = String.Format("X: {0:F2} {1}", pastePoint.X, GetUnitAbbreviation())
                StatusLabelY.Text = String.Format("Y: {0:F2} {1}", pastePoint.Y, GetUnitAbbreviation())

                PanelCanvas.Invalidate()
                Return
            End If

            ' Cizgi grip preview
            If isGripDragging AndAlso gripEntity IsNot Nothing Then
                ' Grip preview assumes gripEntity is a LineEntity; the casts below throw for any
                ' other type. gripPointIndex 0 moves the start point and any other value moves the
                ' end point, and ortho is measured from the end that stays fixed.
                Dim previewPoint As PointF = snappedWorldPoint

                ' Ortho mode uygulanıyor (LINE event handler'daki ortho snapping gibi)
                If IsEffectiveOrtho() Then
                    ' Bağlı noktayı belirle (start veya end)
                    Dim otherPoint As PointF
                    If Me.gripPointIndex = 0 Then
                        ' Start point gripleniyor, end point sabit
                        otherPoint = CType(gripEntity, LineEntity).EndPoint
                    Else
                        ' End point gripleniyor, start point sabit
                        otherPoint = CType(gripEntity, LineEntity).StartPoint
                    End If

                    ' Ortho snapping uygulanıyor
                    previewPoint = ApplyOrthoMode(previewPoint, otherPoint)
                End If

                ' Preview line oluştur (ortho sonucu)
                Dim previewLine As LineEntity = CType(gripEntity.Clone(), LineEntity)
                If gripPointIndex = 0 Then
                    previewLine.StartPoint = previewPoint
                Else
                    previewLine.EndPoint = previewPoint
                End If

                ' There is no Return here, so the reference-line, drawing and status blocks below
                ' still run in this call.
                PreviewEntity = previewLine

                PanelCanvas.Invalidate()
            End If

            ' Parallel / Perpendicular reference line tracking (preview overlay)
            If (_parallelRefActive OrElse _perpRefActive) AndAlso IsDrawing Then
                ' Perpendicular takes precedence over parallel when both are active. The raw
                ' cursor is projected onto the infinite line through the base point along the
                ' direction, which overrides object snap.
                Dim refDir As PointF = If(_perpRefActive, _perpRefDirection, _parallelRefDirection)
                Dim refBase As PointF = If(_perpRefActive, _perpRefBasePoint, _parallelRefBasePoint)
                Dim refSnapped = ProjectOnInfiniteLine(refBase, refDir, worldPoint)

                ' Status display
                StatusLabelX.Text = String.Format("X: {0:F2} {1}", refSnapped.X, GetUnitAbbreviation())
                StatusLabelY.Text = String.Format("Y: {0:F2} {1}", refSnapped.Y, GetUnitAbbreviation())
                ' The projected point is shown instead of the snapped one. The Return at the end
                ' of this block skips the general label update that would otherwise overwrite
                ' these labels.
                StatusLabelSnap.Text = If(_perpRefActive, "Dik Referans", "Paralel Referans")

                ' Update preview entity with reference-snapped point
                If cmdLower = "line" AndAlso TypeOf PreviewEntity Is LineEntity Then
                    Dim pLine = DirectCast(PreviewEntity, LineEntity)
                    PreviewEntity = New LineEntity(pLine.StartPoint, refSnapped) With {
                        .Layer = pLine.Layer, .Color = pLine.Color,
                        .LineType = pLine.LineType, .LineWeight = pLine.LineWeight
                    }
                ElseIf (cmdLower = "polyline" OrElse cmdLower = "multiline") AndAlso polylinePoints.Count > 0 Then
                    ' The preview gets a copy of the committed vertices plus the projected point,
                    ' so polylinePoints itself is not changed until a click adds a vertex.
                    Dim refPts As New List(Of PointF)(polylinePoints)
                    refPts.Add(refSnapped)
                    If cmdLower = "polyline" Then
                        PreviewEntity = New PolylineEntity(refPts, False) With {
                            .Layer = LayerManagerRef.AktifKatman.Name, .Color = "ByLayer", .LineType = "ByLayer"
                        }
                    Else
                        PreviewEntity = New MultilineEntity(refPts, currentMultilineOffset, currentMultilineCount, "Center") With {
                            .Layer = LayerManagerRef.AktifKatman.Name, .Color = "ByLayer", .LineType = "ByLayer"
                        }
                    End If
                End If

                PanelCanvas.Invalidate()
                Return
            End If

            ' Edit: Dinamik Scaling Preview Logic
            If cmdLower = "stretch" AndAlso stretchStage = 3 Then
                ' 3. Aşama: Ölçekleme İşlemi
                Dim currentPoint As PointF = snappedWorldPoint

                ' ORTHO MODU: Base point'e göre kısıtla
                If IsEffectiveOrtho() Then
                    currentPoint = ApplyOrthoMode(currentPoint, stretchBasePoint)
                End If

                ' The translation is the cursor, after ortho, minus the stretch base point, and
                ' StretchEntity applies it to each clone.
                Dim translateX As Single = currentPoint.X - stretchBasePoint.X
                Dim translateY As Single = currentPoint.Y - stretchBasePoint.Y

                ' Orijinal referans penceresi
                Dim stretchRect As New RectangleF(
                System.Math.Min(stretchWindowStart.X, stretchWindowEnd.X),
                System.Math.Min(stretchWindowStart.Y, stretchWindowEnd.Y),
                System.Math.Abs(stretchWindowEnd.X - stretchWindowStart.X),
                System.Math.Abs(stretchWindowEnd.Y - stretchWindowStart.Y))

                ' The reference window is normalised from its two corners, so corners (5,5) and
                ' (2,8) give a rectangle at X 2, Y 5 with width and height 3. Each clone is
                ' stretched against this rectangle, and a new list is built on every move.
                Dim previewList As New List(Of Entity)
                For Each original As Entity In stretchOriginalEntities
                    Dim e2 As Entity = original.Clone()
                    If e2 Is Nothing Then Continue For

                    ' Her kopyaya pencereye göre uzatma uygulanır
                    StretchEntity(e2, stretchRect, translateX, translateY)

                    Try
                        e2.Color = "Blue" : e2.LineType = "Dash"
                    Catch
                    End Try
                    previewList.Add(e2)
                Next

                If previewList.Count > 0 Then
                    PreviewEntity = New CompositeEntity(previewList)
                End If
                PanelCanvas.Invalidate()
                Return
            End If

            ' Angular dimension preview (2nd click: angle readout)
            If cmdLower = "dimangular" AndAlso _angularDimCmd.Stage = 2 Then
                ' The angular dimension command handles its own preview from the snapped point.
                ' This block neither returns nor repaints; repainting is left to the checks at the
                ' end.
                _angularDimCmd.OnMouseMove(snappedWorldPoint, GetActiveLayerNameSafe())
            End If

            ' Aligned dimension preview (2. tık sonrası - döndürülmüş dikdörtgen önizlemesi)
            If cmdLower = "dimaligned" AndAlso dimAlignedStage = 1 Then
                ' This preview runs from the first picked point to the cursor, using ortho
                ' relative to that point and a fixed offset of 0.005. It is replaced by the
                ' stage-2 handling in the drawing block once dimAlignedStage reaches 2.
                Dim alignedDimPoint As PointF = snappedWorldPoint

                ' ORTHO MODU: İlk noktaya göre kısıtla (Dimension commands NO dynamic input support)
                If IsEffectiveOrtho() Then
                    alignedDimPoint = ApplyOrthoMode(alignedDimPoint, dimAlignedStart)
                End If

                PreviewEntity = New AlignedDimensionEntity(dimAlignedStart, alignedDimPoint) With {
                    .Layer = LayerManagerRef.AktifKatman.Name, .Color = "Blue", .LineType = "Dash",
                    .DimensionLineOffset = 0.005F ' Metre birimi için optimize edilmiş
                }
                PanelCanvas.Invalidate()
            End If

            ' Break preview (3. tık sonrası - kırılacak parçaları göster)
            If cmdLower = "break" AndAlso breakStage = 3 AndAlso breakTarget IsNot Nothing Then
                ' Preview parts
                Dim previewPoints = CizimBolmeKomutlari.BreakEntity(breakTarget, breakPt1, snappedWorldPoint)

                ' Apply transient styles to preview entities
                If previewPoints IsNot Nothing AndAlso previewPoints.Count > 0 Then
                    ' The pieces that BreakEntity returns for the target, the first break point
                    ' and the cursor are each given the dashed blue preview style. A failure to
                    ' style one piece is ignored.
                    For Each pEnt In previewPoints
                        Try
                            pEnt.Color = "Blue"
                            pEnt.LineType = "Dash"
                        Catch
                        End Try
                    Next
                    ' Bypass caching mechanism for transient preview
                    PreviewEntity = New CompositeEntity(previewPoints)
                Else
                    ' A null or empty break result clears the preview, so no stale pieces stay on
                    ' screen.
                    PreviewEntity = Nothing
                End If

                PanelCanvas.Invalidate()
            End If

            ' Preview for 2+ point drawing (including arc)
            ' Performance optimization - use snapped point directly if no dynamic constraints
            ' Dinamik input için figür önizlemesi (line, circle, arc, rectangle vb.)
            If IsDrawing AndAlso PreviewEntity IsNot Nothing Then
                ' Figür tipine göre ilerlet

                If TypeOf PreviewEntity Is LineEntity Then
                    ' Each branch reads the previous preview for its settings and builds a
                    ' replacement that follows the cursor. The ellipse branch also changes the old
                    ' object first, and the two dimension branches change the existing preview in
                    ' place.
                    Dim lineEnt As LineEntity = CType(PreviewEntity, LineEntity)
                    Dim targetPoint As PointF = snappedWorldPoint ' 1. Snap uygula

                    ' 2. Dynamic Input / Ortho kısıtı uygula
                    Dim hasDynamicConstraints As Boolean = (dynamicInputForm IsNot Nothing AndAlso dynamicInputForm.Visible AndAlso (dynamicInputForm.IsXLocked OrElse dynamicInputForm.IsYLocked OrElse dynamicInputForm.IsLengthLocked OrElse dynamicInputForm.IsAngleLocked))

                    ' For lines, constraints count only when the dynamic-input form is visible and
                    ' has a lock set. The constraint is applied to the raw cursor and replaces
                    ' both snap and ortho; otherwise ortho is applied to the snapped point.
                    If hasDynamicConstraints Then
                        targetPoint = ApplyDynamicInputConstraints(worldPoint, lineEnt.StartPoint)
                    ElseIf IsEffectiveOrtho() Then
                        targetPoint = ApplyOrthoMode(targetPoint, lineEnt.StartPoint)
                    End If

                    PreviewEntity = New LineEntity(lineEnt.StartPoint, targetPoint) With {
                        .Layer = lineEnt.Layer, .Color = lineEnt.Color,
                        .LineType = lineEnt.LineType, .LineWeight = lineEnt.LineWeight
                    }
                ElseIf TypeOf PreviewEntity Is CircleEntity Then
                    Dim circleEnt As CircleEntity = CType(PreviewEntity, CircleEntity)
                    ' Mouse pozisyonu yarıçapı kontrol etsin (dinamik input kısıtı olsa bile)
                    Dim radius = CalculateDistance(snappedWorldPoint, circleEnt.CenterPoint)
                    ' The circle radius is the distance from the center to the snapped cursor.
                    ' Neither ortho nor dynamic-input locks are applied here.
                    PreviewEntity = New CircleEntity(circleEnt.CenterPoint, radius) With {
                        .Layer = circleEnt.Layer, .Color = circleEnt.Color,
                        .LineType = circleEnt.LineType, .LineWeight = circleEnt.LineWeight
                    }
                ElseIf TypeOf PreviewEntity Is RectangleEntity Then
                    Dim rectEnt As RectangleEntity = CType(PreviewEntity, RectangleEntity)
                    ' Onizlemeyi mouse imleci ile direkt dogru formatta tutalim
                    Dim startX As Single = rectEnt.OriginalStartPoint.X
                    Dim startY As Single = rectEnt.OriginalStartPoint.Y
                    Dim secondPoint As PointF = snappedWorldPoint
                    If IsEffectiveOrtho() Then
                        secondPoint = ApplyOrthoMode(secondPoint, rectEnt.OriginalStartPoint)
                    End If
                    ' The rectangle is normalised, while OriginalStartPoint is carried forward so
                    ' the first click survives. A start of (4,4) and a cursor at (1,6) give X 1, Y
                    ' 4, W 3, H 2, with the start point still (4,4).
                    Dim rect As RectangleF = New RectangleF(Min(startX, secondPoint.X),
                                                         Min(startY, secondPoint.Y),
                                                         System.Math.Abs(secondPoint.X - startX),
                                                         System.Math.Abs(secondPoint.Y - startY))
                    PreviewEntity = New RectangleEntity(rect) With {
                        .Layer = rectEnt.Layer, .Color = rectEnt.Color,
                        .LineType = rectEnt.LineType, .LineWeight = rectEnt.LineWeight,
                        .OriginalStartPoint = rectEnt.OriginalStartPoint
                    } ' Layer rengini kullan
                ElseIf TypeOf PreviewEntity Is PolylineEntity Then
                    Dim polylineEnt As PolylineEntity = CType(PreviewEntity, PolylineEntity)
                    ' For polylines, update the last segment to follow cursor
                    If polylinePoints.Count > 0 Then
                        ' With no committed vertices the previous preview is kept. Otherwise the
                        ' cursor becomes a temporary last vertex.
                        Dim newPoint As PointF = snappedWorldPoint
                        Dim lastPoint As PointF = polylinePoints(polylinePoints.Count - 1)

                        ' Önce ortho, sonra dynamic input
                        If IsEffectiveOrtho() Then
                            newPoint = ApplyOrthoMode(newPoint, lastPoint)
                        End If
                        ' Dynamic input is applied to the point that ortho already adjusted, so a
                        ' locked length or angle acts on top of ortho here. The line branch works
                        ' differently: a lock there replaces ortho.
                        If IsXLocked OrElse IsYLocked OrElse IsLengthLocked OrElse IsAngleLocked Then
                            newPoint = ApplyDynamicInputConstraints(newPoint, lastPoint)
                        End If

                        ' Create preview with current progress
                        Dim previewPoints As New List(Of PointF)(polylinePoints)
                        previewPoints.Add(newPoint)
                        PreviewEntity = New PolylineEntity(previewPoints, False) With {
                            .Layer = polylineEnt.Layer, .Color = polylineEnt.Color,
                            .LineType = polylineEnt.LineType, .LineWeight = polylineEnt.LineWeight
                        }
                    End If
                ElseIf TypeOf PreviewEntity Is MultilineEntity Then
                    Dim mlineEnt As MultilineEntity = CType(PreviewEntity, MultilineEntity)
                    If polylinePoints.Count > 0 Then
                        Dim newPoint As PointF = snappedWorldPoint
                        Dim lastPoint As PointF = polylinePoints(polylinePoints.Count - 1)

                        ' Önce ortho, sonra dynamic input
                        If IsEffectiveOrtho() Then
                            newPoint = ApplyOrthoMode(newPoint, lastPoint)
                        End If
                        If IsXLocked OrElse IsYLocked OrElse IsLengthLocked OrElse IsAngleLocked Then
                            newPoint = ApplyDynamicInputConstraints(newPoint, lastPoint)
                        End If

                        Dim previewPoints As New List(Of PointF)(polylinePoints)
                        previewPoints.Add(newPoint)
                        ' Multiline preview olustur
                        ' previewPoints = Cizilen noktalar + Yeni Mouse Noktasi
                        PreviewEntity = New MultilineEntity(previewPoints, currentMultilineOffset, currentMultilineCount, "Center") With {
                            .Layer = mlineEnt.Layer, .Color = mlineEnt.Color,
                            .LineType = mlineEnt.LineType, .LineWeight = mlineEnt.LineWeight
                        }
                    End If
                ElseIf TypeOf PreviewEntity Is ArcEntity Then
                    ' Arc preview handling
                    ' Dinamik input öncelikli, constraint yoksa snap'li nokta
                    Dim cursorPoint As PointF = If(IsXLocked OrElse IsYLocked OrElse IsLengthLocked OrElse IsAngleLocked,
                                                  ApplyDynamicInputConstraints(worldPoint, arcCenter),
                                                  snappedWorldPoint)

                    ' In stage 1 the placeholder radius is half the cursor's distance from the
                    ' center, so a cursor 10 units away shows radius 5. A locked length of 8 gives
                    ' radius 4.
                    If arcStage = 1 Then
                        ' Stage 1: Show placeholder arc (2. tıklamaya kadar)
                        ' Mouse konumuna göre varsayılan yarıçap hesapla
                        Dim defaultRadius = CalculateDistance(cursorPoint, arcCenter) / 2

                        ' Dynamic input için uzunluk kontrolü
                        If dynamicInputForm IsNot Nothing AndAlso dynamicInputForm.IsLengthLocked Then
                            Dim lockedRadius As Single
                            ' The locked length is parsed with the current culture, and a failed
                            ' parse or a value of zero or less keeps the cursor-based radius.
                            If Single.TryParse(dynamicInputForm.LengthValue, lockedRadius) AndAlso lockedRadius > 0 Then
                                defaultRadius = lockedRadius / 2
                            End If
                        End If

                        ' At a radius of 0.001 or less the preview is not replaced, so the
                        ' previous preview stays until the cursor moves away from the center.
                        If defaultRadius > 0.001F Then ' Minimum arc boyutu kontrolü
                            ' Yay önizlemesi (0° - 359.9°)
                            PreviewEntity = New ArcEntity(arcCenter, defaultRadius, 0, 359.9F) With {
                                .Layer = LayerManagerRef.AktifKatman.Name,
                                .Color = "ByLayer",
                                .LineType = "Dash"
                            }
                        End If

                    ElseIf arcStage = 2 Then
                        ' Stage 2: Update arc with mouse position as end angle (3. tıklamaya kadar)

                        ' Calculate end angle from center to cursor point
                        Dim endAngle As Single = CalculateAngle(arcCenter, cursorPoint)

                        ' Eğer end angle = start angle ise küçük offset ekle (tam daire değil)
                        If System.Math.Abs(endAngle - arcStartAngle) < 0.5F Then
                            ' An end angle within 0.5° of the start is pushed 0.5° past it, so the
                            ' preview is never empty. A start of 359.8 gives 360.3, which wraps to
                            ' 0.3.
                            endAngle = arcStartAngle + 0.5F
                            If endAngle >= 360 Then endAngle -= 360
                        End If

                        PreviewEntity = New ArcEntity(arcCenter, arcRadius, arcStartAngle, endAngle) With {
                            .Layer = LayerManagerRef.AktifKatman.Name,
                            .Color = "ByLayer",
                            .LineType = "ByLayer"
                        }
                    End If
                ElseIf TypeOf PreviewEntity Is EllipseEntity Then
                    Dim ellipseEnt As EllipseEntity = CType(PreviewEntity, EllipseEntity)
                    ' Dinamik input kısıtlarını uygula
                    Dim secondPoint As PointF = snappedWorldPoint
                    If IsXLocked OrElse IsYLocked OrElse IsLengthLocked OrElse IsAngleLocked Then
                        secondPoint = ApplyDynamicInputConstraints(secondPoint, ellipseEnt.CenterPoint)
                    End If

                    ' While the major-axis end still equals the center, the cursor sets that end
                    ' directly; this changes the old preview object before it is rebuilt. Only
                    ' after that does the cursor control the minor-axis ratio.
                    If ellipseEnt.MajorAxisEndPoint = ellipseEnt.CenterPoint Then
                        ellipseEnt.MajorAxisEndPoint = secondPoint
                    Else
                        Dim majorLength = ellipseEnt.MajorAxisLength
                        If majorLength > 0 Then
                            Dim perpDist = CalculatePerpendicularDistance(secondPoint, ellipseEnt.CenterPoint, ellipseEnt.MajorAxisEndPoint)
                            ' The ratio is the perpendicular distance divided by the major-axis
                            ' length, kept between 0.1 and 1. With a major length of 10, a
                            ' distance of 3 gives 0.3, a distance of 0.5 is raised to 0.1 and a
                            ' distance of 15 is capped at 1.
                            Dim newRatio = System.Math.Abs(perpDist / majorLength)
                            ellipseEnt.MinorAxisRatio = Max(0.1F, Min(1.0F, newRatio))
                        End If
                    End If
                    PreviewEntity = New EllipseEntity(ellipseEnt.CenterPoint, ellipseEnt.MajorAxisEndPoint, ellipseEnt.MinorAxisRatio, ellipseEnt.StartAngle, ellipseEnt.EndAngle) With {
                        .Layer = ellipseEnt.Layer, .Color = ellipseEnt.Color,
                        .LineType = ellipseEnt.LineType, .LineWeight = ellipseEnt.LineWeight
                    }
                ElseIf TypeOf PreviewEntity Is SplineEntity Then
                    Dim splineEnt As SplineEntity = CType(PreviewEntity, SplineEntity)

                    ' Splines follow the polyline rules: ortho first, then any dynamic-input lock.
                    ' The previous preview's Degree and IsClosed are kept.
                    If polylinePoints.Count > 0 Then
                        Dim newPoint As PointF = snappedWorldPoint
                        Dim lastPoint As PointF = polylinePoints(polylinePoints.Count - 1)
                        If IsEffectiveOrtho() Then
                            newPoint = ApplyOrthoMode(newPoint, lastPoint)
                        End If
                        If IsXLocked OrElse IsYLocked OrElse IsLengthLocked OrElse IsAngleLocked Then
                            newPoint = ApplyDynamicInputConstraints(newPoint, lastPoint)
                        End If

                        Dim previewPoints As New List(Of PointF)(polylinePoints)
                        previewPoints.Add(newPoint)
                        PreviewEntity = New SplineEntity(previewPoints, splineEnt.Degree) With {
                            .Layer = splineEnt.Layer, .Color = splineEnt.Color,
                            .LineType = splineEnt.LineType, .LineWeight = splineEnt.LineWeight,
                            .IsClosed = splineEnt.IsClosed
                        }
                    End If
                ElseIf TypeOf PreviewEntity Is HatchEntity Then
                    Dim hatchEnt As HatchEntity = CType(PreviewEntity, HatchEntity)
                    ' The hatch boundary preview appends the raw cursor, with no snap, ortho or
                    ' dynamic input.
                    If hatchBoundaryPoints.Count > 0 Then
                        Dim previewPoints As New List(Of PointF)(hatchBoundaryPoints)
                        previewPoints.Add(worldPoint)
                        PreviewEntity = New HatchEntity(previewPoints) With {
                            .Layer = hatchEnt.Layer, .Color = hatchEnt.Color,
                            .LineType = hatchEnt.LineType, .LineWeight = hatchEnt.LineWeight,
                            .HatchPattern = hatchEnt.HatchPattern
                        }
                    End If
                ElseIf TypeOf PreviewEntity Is LinearDimensionEntity Then
                    ' Mouse 2. aşamadaysa, dinamik offset hesapla
                    If dimLinearStage = 2 Then
                        ' In stage 2 the orientation comes from the measured segment. If |dx| is
                        ' more than twice |dy| the dimension is horizontal with offset cursor Y
                        ' minus start Y; the reverse case is vertical; anything in between is
                        ' aligned.
                        Dim dimEnt As LinearDimensionEntity = CType(PreviewEntity, LinearDimensionEntity)
                        ' Yon (DimensionOrientation) ve Offseti sürekli revize ediyoruz
                        Dim dx = dimLinearEnd.X - dimLinearStart.X
                        Dim dy = dimLinearEnd.Y - dimLinearStart.Y
                        ' lenSq holds the segment length, since the square root is already
                        ' applied, and it is used to normalise the perpendicular vector.
                        Dim lenSq As Single = CSng(System.Math.Sqrt(dx * dx + dy * dy))

                        ' Mouse pozisyonuna göre dinamik varyasyon (Projeksiyon yerine mutlak offset)
                        ' Offset her zaman ortogonal mesafedir.

                        If Math.Abs(dx) > Math.Abs(dy) * 2 Then
                            dimEnt.DimensionOrientation = "horizontal"
                            ' A start of (0,0) and an end of (10,3) count as horizontal because 10
                            ' is more than 6, so a cursor at Y=2.5 gives an offset of 2.5.
                            dimEnt.DimensionLineOffset = worldPoint.Y - dimLinearStart.Y
                        ElseIf Math.Abs(dy) > Math.Abs(dx) * 2 Then
                            dimEnt.DimensionOrientation = "vertical"
                            dimEnt.DimensionLineOffset = worldPoint.X - dimLinearStart.X
                        Else
                            ' Aligned durumu
                            dimEnt.DimensionOrientation = "aligned" ' Eğik olabilir
                            ' Dikdortgen cizimi için PERPENDICULAR distance (dik mesafe) kullan
                            If lenSq > 0.0001F Then
                                ' Perpendicular vector hesapla (normalized)
                                Dim perpX = -dy / lenSq
                                Dim perpY = dx / lenSq

                                ' Mouse noktası ile start/end arasındaki düz çizgiye dik mesafe hesapla
                                dimEnt.DimensionLineOffset = (worldPoint.X - dimLinearStart.X) * perpX + (worldPoint.Y - dimLinearStart.Y) * perpY
                            End If
                        End If
                        PanelCanvas.Invalidate() ' Redraw the preview
                    End If
                ElseIf TypeOf PreviewEntity Is AlignedDimensionEntity Then
                    ' Aligned dimension preview: Mouse döndürülmüş dikdörtgeni belirler
                    If dimAlignedStage = 2 Then
                        ' The offset is the signed perpendicular distance from the cursor to the
                        ' line p1–p2. With p1 (0,0), p2 (3,4) and the cursor at (0,5), the length
                        ' is 5, the unit normal is (-0.8,0.6) and the offset is 3. A segment of
                        ' length 0.0001 or less leaves the preview unchanged.
                        Dim dimEnt As AlignedDimensionEntity = CType(PreviewEntity, AlignedDimensionEntity)

                        ' PERPENDICULAR DISTANCE: mouse noktası ile aligned line (start-end arasındaki düz çizgi) arasındaki mesafe
                        Dim p1 = dimAlignedStart
                        Dim p2 = dimAlignedEnd

                        Dim dx = p2.X - p1.X
                        Dim dy = p2.Y - p1.Y
                        Dim lenSq As Single = CSng(System.Math.Sqrt(dx * dx + dy * dy))

                        If lenSq > 0.0001F Then
                            ' Perpendicular vector (normalized)
                            Dim perpX = -dy / lenSq
                            Dim perpY = dx / lenSq

                            ' Mouse noktasından aligned line'a dik mesafe (dimension offset)
                            Dim perpOffset = (worldPoint.X - p1.X) * perpX + (worldPoint.Y - p1.Y) * perpY


                            ' A distance below 0.001 either way becomes +0.005, so the preview
                            ' never collapses onto the measured line.
                            If System.Math.Abs(perpOffset) < 0.001F Then perpOffset = 0.005F ' Minimum offset

                            ' Entity'yi güncelle (ana property'leri koru, veri kaybetmesin)
                            dimEnt.ScreenStart = p1
                            ' The world points p1 and p2 are written into the ScreenStart and
                            ' ScreenEnd properties.
                            dimEnt.ScreenEnd = p2
                            dimEnt.DimensionLineOffset = perpOffset

                            PanelCanvas.Invalidate()
                        End If
                    End If
                End If
            End If

            ' ✅ OFFSET PREVIEW: Dinamik mouse takibi
            If cmdLower = "offset" AndAlso IsDrawing AndAlso PreviewEntity IsNot Nothing Then
                ' Delta = snappedWorldPoint - PreviewEntity.BoundingBox.Location

                Dim previewRect = PreviewEntity.GetCachedBoundingBox()
                ' The preview is moved so the top-left corner of its cached bounding box lands on
                ' the snapped cursor. A box at (2,2) and a cursor at (5,1) move it by (3,-1).
                Dim dx = snappedWorldPoint.X - previewRect.X
                Dim dy = snappedWorldPoint.Y - previewRect.Y

                Dim tempList = New List(Of Entity) From {PreviewEntity}
                MoveEntitiesForPreview(tempList, dx, dy)
                ' The element is read back from the list after MoveEntitiesForPreview, so the
                ' preview is whatever the list holds once the move is done.
                PreviewEntity = tempList(0)
            End If

            ' Move preview (mouse hareketine gore dinamik onizleme)
            If cmdLower = "move" AndAlso IsEditing AndAlso SelectedEntities.Count > 0 Then
                ' Every selected entity is cloned and shifted by the cursor, after ortho, minus
                ' EditBasePoint. The selection itself never moves during preview.
                Dim movePoint As PointF = snappedWorldPoint

                ' ORTHO MODU: Base point'e göre kısıtla
                If IsEffectiveOrtho() Then
                    movePoint = ApplyOrthoMode(movePoint, EditBasePoint)
                End If

                Dim deltaX As Single = movePoint.X - EditBasePoint.X
                Dim deltaY As Single = movePoint.Y - EditBasePoint.Y

                Dim movePreviewList As New List(Of Entity)(SelectedEntities.Count)
                For Each selEntity As Entity In SelectedEntities
                    Dim movedEntity As Entity = selEntity.Clone()
                    If movedEntity IsNot Nothing Then
                        MoveEntityForPreview(movedEntity, deltaX, deltaY)


                        ' Polygon için IsPreview = True set et (filled olmamak için)
                        If TypeOf movedEntity Is PolygonEntity Then
                            ' The IsPreview flag is set only for polygon and angular-dimension
                            ' clones; other types are only restyled.
                            CType(movedEntity, PolygonEntity).IsPreview = True
                        ElseIf TypeOf movedEntity Is AngularDimensionEntity Then
                            CType(movedEntity, AngularDimensionEntity).IsPreview = True
                        End If

                        Try
                            movedEntity.Color = "Blue"
                            movedEntity.LineType = "Dash"
                        Catch
                        End Try
                        movePreviewList.Add(movedEntity)
                    End If
                Next
                ' If every Clone returned Nothing, the previous preview is left as it was.
                If movePreviewList.Count > 0 Then
                    PreviewEntity = New CompositeEntity(movePreviewList)
                End If
            End If

            ' Rotate preview - her iki aşama için de dinamik önizleme
            If cmdLower = "rotate" AndAlso IsEditing AndAlso SelectedEntities.Count > 0 Then
                ' Ortho is applied relative to the base point before the angle is measured, in
                ' both stages.
                Dim rotateCurrent As PointF = snappedWorldPoint

                ' ORTHO MODU: Base point'e göre kısıtla
                If IsEffectiveOrtho() Then
                    rotateCurrent = ApplyOrthoMode(rotateCurrent, EditBasePoint)
                End If

                ' Stage 1 rotates by the absolute angle from the base point to the cursor. Stage 2
                ' rotates by the difference from the reference direction, so a reference at 30°
                ' and a cursor at 75° rotate by 45°.
                If rotateStage = 1 Then
                    ' Stage 1: Açı tipi - doğrudan açı hesapla
                    Dim currentAngle As Single = GetAngleBetweenPoints(EditBasePoint, rotateCurrent)
                    UpdateRotatePreviewWithAngle(currentAngle)
                ElseIf rotateStage = 2 Then
                    ' Stage 2: Referans tipi - göreli açı hesapla
                    Dim refAngle As Single = GetAngleBetweenPoints(EditBasePoint, rotateRefPoint)
                    Dim currentAngle As Single = GetAngleBetweenPoints(EditBasePoint, rotateCurrent)
                    Dim deltaAngle As Single = currentAngle - refAngle
                    UpdateRotatePreviewWithAngle(deltaAngle)
                End If
            End If

            ' Mirror preview (cizgi gorunur olmali)
            If cmdLower = "mirror" Then
                ' In stage 3 the second axis point follows the cursor, with ortho relative to the
                ' first axis point. Both mirrorSecondPoint and mirrorAxisPoint2 hold it, and the
                ' mirrored result is rebuilt only when the selection manager holds entities.
                If mirrorStage = 3 Then
                    ' 1. ve 2. tıklamadan sonra - mouse hareket ettirildiğinde önizleme güncelleniyor
                    Dim m3Point = snappedWorldPoint
                    If IsEffectiveOrtho() Then m3Point = ApplyOrthoMode(m3Point, mirrorAxisPoint1)
                    mirrorSecondPoint = m3Point
                    mirrorAxisPoint2 = m3Point
                    ' Mirror cizgisini preview'da goster
                    mirrorAxisLinePreview = New LineEntity(mirrorAxisPoint1, m3Point) With {
                        .Layer = LayerManagerRef.AktifKatman.Name, .Color = "Blue", .LineType = "Dash"
                    }
                    ' Sonra Mirror preview'unu update et
                    If _selectionManager IsNot Nothing AndAlso _selectionManager.Count > 0 Then
                        UpdateMirrorPreview(m3Point, Nothing)
                    End If
                    PanelCanvas.Invalidate()
                ElseIf mirrorStage = 2 Then
                    ' İmlecin altındaki çizgiyi ayna ekseni olarak vurgula
                    Dim pickedEntity As Entity = SelectEntityAtPoint(snappedWorldPoint)
                    ' In stage 2 the line under the cursor is offered as the mirror axis and
                    ' highlighted in magenta. Its end point and start point are passed to
                    ' UpdateMirrorPreview in that order.
                    If TypeOf pickedEntity Is LineEntity Then
                        Dim ln As LineEntity = CType(pickedEntity, LineEntity)
                        mirrorAxisLinePreview = New LineEntity(ln.StartPoint, ln.EndPoint) With {
                            .Layer = ln.Layer, .Color = "Magenta", .LineType = "Dash"
                        }
                        ' Eğer nesneler seçiliyse, mirror preview'u güncelleyerek gerçek zamanlı göster
                        If _selectionManager IsNot Nothing AndAlso _selectionManager.Count > 0 Then
                            UpdateMirrorPreview(ln.EndPoint, ln.StartPoint)
                        End If
                    Else
                        mirrorAxisLinePreview = Nothing
                        PreviewEntity = Nothing ' SelectEntityAtPoint bizim preview entity'mizi de secebilir, bu yuzden null yapilir
                    End If
                    PanelCanvas.Invalidate()
                End If
            End If

            ' Extend: hareket eden mouse ile hedef bias'i otomatik yeniden sec
            If cmdLower = "extend" Then
                ' Extend receives the raw cursor and repaints on every accepted move.
                UpdateExtendPreview(worldPoint)
                PanelCanvas.Invalidate()
            End If

            ' The zoom window's second corner follows the raw cursor, not the snapped one.
            If cmdLower = "zoomwindow" AndAlso IsDrawing Then
                zoomWindowEnd = worldPoint
                PanelCanvas.Invalidate()
            End If

            ' These labels show the snapped point before any ortho or dynamic-input adjustment.
            ' Branches that returned earlier set their own values.
            StatusLabelX.Text = String.Format("X: {0:F2} {1}", snappedWorldPoint.X, GetUnitAbbreviation())
            StatusLabelY.Text = String.Format("Y: {0:F2} {1}", snappedWorldPoint.Y, GetUnitAbbreviation())

            ' closestSnapPoint is nullable, so this checks whether a snap was found in this call.
            If closestSnapPoint IsNot Nothing Then
                StatusLabelSnap.Text = String.Format("Snap: {0}",
                GetSnapTypeDisplayName(snapPointType))
            Else
                StatusLabelSnap.Text = "Snap: Off"
            End If

            ' While panning with a click, the canvas repaints every time and the jitter filter
            ' below is skipped.
            If isPanningWithClick Then
                PanelCanvas.Invalidate()
                Return
            End If

            ' ✅ MULTI-SNAP SYSTEM: Güvenilir OSNAP detection
            Dim needsInvalidation As Boolean = False

            ' Snap tespit edildiyse
            If closestSnapPoint.HasValue Then
                ' The jitter filter works in screen pixels, using the snap marker's position.
                Dim curX = closestSnapPoint.Value.X
                Dim curY = closestSnapPoint.Value.Y

                ' Jitter korumasi: Sagsol mikro titremeleri ayikla
                Dim jitter As Boolean = prevSnapState AndAlso Not Single.IsNaN(lastFilteredX) AndAlso Not (System.Math.Abs(curX - lastFilteredX) > 3.0F) AndAlso Not (System.Math.Abs(curY - lastFilteredY) > 3.0F)

                ' A move counts as jitter when the previous move also snapped and the marker is
                ' within 3 px of the last stored position on both axes. The stored position
                ' changes only on a real move, so from a stored (100,100), a move to (102,101) is
                ' filtered and a move to (104,100) repaints and is stored.
                If Not jitter Then
                    ' Gercek hareket veya yeni snap noktasi
                    needsInvalidation = True
                    lastFilteredX = curX
                    lastFilteredY = curY
                    prevSnapState = True
                End If

            ElseIf prevSnapState Then
                ' Snap kayboldu
                needsInvalidation = True
                ' Losing the snap causes one repaint to remove the marker and resets the filter,
                ' so the next snap always counts as new.
                lastFilteredX = Single.NaN
                lastFilteredY = Single.NaN
                prevSnapState = False
            End If

            ' Çizim/düzenleme sırasında önizleme için her zaman yeniden çiz;
            ' aksi halde yalnızca snap değiştiğinde ve bir komut aktifken
            If IsDrawing OrElse IsEditing OrElse isMirroring OrElse dimAlignedStage > 0 OrElse dimLinearStage > 0 OrElse dimAngularStage > 0 OrElse (cmdLower = "break" AndAlso breakStage >= 2) Then
                ' During drawing, editing, mirroring, any dimension stage or break from stage 2,
                ' the canvas repaints on every accepted move whatever the jitter filter says.
                PanelCanvas.Invalidate()
            ElseIf needsInvalidation AndAlso Not String.IsNullOrEmpty(CurrentCommand) Then
                ' Otherwise a snap change repaints only while a command is active. With no
                ' command, a change in the snap marker does not cause a repaint in this handler.
                PanelCanvas.Invalidate()
            End If

        End If ' Print Window Selection Else bloğu sonu
    End Sub

End Class
