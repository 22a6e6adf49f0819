' Shifts drawing entities by a world-space offset for previews, and handles mouse-button release
' and wheel zoom on the canvas. MoveEntityForPreview picks a branch by the entity's concrete type
' and rewrites that type's defining points in place. MoveEntitiesForPreview applies the same
' offset to every entity in a list. The MouseUp handler tests its cases in a fixed priority order:
' stretch window, suppressed click, window selection, grip drag, pan, then right-click. Most
' branches return early, so a release is handled by at most one of them. The handlers share
' form-level state such as the current command, grip fields, reference-mode flags and the
' selection manager.
Partial Public Class Form1
    Inherits Form

    ' =========================================================================
    ' FORM-LEVEL ALANLAR VE PROPERTY'LER
    ' =========================================================================

    ' --- Gelecek Özellikler için Hazırlıklar ---

    ' --- P4-1: Prompt sırasında Enter → özel tıklama "yanma" bayrağı ---

    ' --- Paralel Referans (Akıllı Çizgi v4) ---

    ' --- Dik Referans (Akıllı Çizgi v4) ---

    ' --- Gerilet (Stretch) ---

    ' --- Grip Düzenleme ---

    Private Sub MoveEntityForPreview(ent As Entity, deltaX As Single, deltaY As Single)
        ' A Nothing entity is ignored, so callers can pass unchecked references.
        If ent Is Nothing Then Return

        ' The first matching TypeOf branch wins, and an entity whose type matches no branch is
        ' left unchanged.
        If TypeOf ent Is LineEntity Then
            Dim ln = CType(ent, LineEntity)
            ' PointF is a structure returned by value from the property, so each point is rebuilt
            ' and assigned back rather than edited in place.
            ln.StartPoint = New PointF(ln.StartPoint.X + deltaX, ln.StartPoint.Y + deltaY)
            ln.EndPoint = New PointF(ln.EndPoint.X + deltaX, ln.EndPoint.Y + deltaY)
        ElseIf TypeOf ent Is CircleEntity Then
            Dim c = CType(ent, CircleEntity)
            ' Only the center moves and the radius stays the same; for example, center (10, 5)
            ' with offset (2, -1) becomes (12, 4).
            c.CenterPoint = New PointF(c.CenterPoint.X + deltaX, c.CenterPoint.Y + deltaY)
        ElseIf TypeOf ent Is RectangleEntity Then
            Dim r = CType(ent, RectangleEntity)
            ' Width and height are copied unchanged, so the rectangle keeps its size and only its
            ' corner moves.
            r.WorldRect = New RectangleF(r.WorldRect.X + deltaX, r.WorldRect.Y + deltaY, r.WorldRect.Width, r.WorldRect.Height)
        ElseIf TypeOf ent Is PolygonEntity Then
            Dim p = CType(ent, PolygonEntity)
            p.CenterPoint = New PointF(p.CenterPoint.X + deltaX, p.CenterPoint.Y + deltaY)
            ' The cached bounds are cleared after the center changes, so they are rebuilt from the
            ' new position.
            p.InvalidateBoundsCache()
        ElseIf TypeOf ent Is PolylineEntity Then
            Dim pl = CType(ent, PolylineEntity)
            For i = 0 To pl.Points.Count - 1
                ' Each list element is reassigned through the indexer because the PointF read from
                ' the list is a copy.
                pl.Points(i) = New PointF(pl.Points(i).X + deltaX, pl.Points(i).Y + deltaY)
            Next
        ElseIf TypeOf ent Is MultilineEntity Then
            Dim ml = CType(ent, MultilineEntity)
            For i = 0 To ml.Points.Count - 1
                ml.Points(i) = New PointF(ml.Points(i).X + deltaX, ml.Points(i).Y + deltaY)
            Next
        ElseIf TypeOf ent Is TextEntity Then
            Dim t = CType(ent, TextEntity)
            t.Position = New PointF(t.Position.X + deltaX, t.Position.Y + deltaY)
        ElseIf TypeOf ent Is LinearDimensionEntity Then
            Dim dim2 = CType(ent, LinearDimensionEntity)
            dim2.StartPoint = New PointF(dim2.StartPoint.X + deltaX, dim2.StartPoint.Y + deltaY)
            dim2.EndPoint = New PointF(dim2.EndPoint.X + deltaX, dim2.EndPoint.Y + deltaY)
            ' A manual text position is shifted only when one is set, so it keeps the same offset
            ' from the measured points.
            If dim2.TextPositionOverride.HasValue Then
                Dim tp = dim2.TextPositionOverride.Value
                dim2.TextPositionOverride = New PointF(tp.X + deltaX, tp.Y + deltaY)
            End If
        ElseIf TypeOf ent Is AlignedDimensionEntity Then
            Dim dim3 = CType(ent, AlignedDimensionEntity)
            ' ScreenStart and ScreenEnd receive the same world-space offset as every other type's
            ' points.
            dim3.ScreenStart = New PointF(dim3.ScreenStart.X + deltaX, dim3.ScreenStart.Y + deltaY)
            dim3.ScreenEnd = New PointF(dim3.ScreenEnd.X + deltaX, dim3.ScreenEnd.Y + deltaY)
            If dim3.TextPositionOverride.HasValue Then
                Dim tp = dim3.TextPositionOverride.Value
                dim3.TextPositionOverride = New PointF(tp.X + deltaX, tp.Y + deltaY)
            End If
        ElseIf TypeOf ent Is AngularDimensionEntity Then
            Dim dim4 = CType(ent, AngularDimensionEntity)
            dim4.VertexPoint = New PointF(dim4.VertexPoint.X + deltaX, dim4.VertexPoint.Y + deltaY)
            dim4.Ray1Point = New PointF(dim4.Ray1Point.X + deltaX, dim4.Ray1Point.Y + deltaY)
            dim4.Ray2Point = New PointF(dim4.Ray2Point.X + deltaX, dim4.Ray2Point.Y + deltaY)
            If dim4.TextPositionOverride.HasValue Then
                Dim tp = dim4.TextPositionOverride.Value
                dim4.TextPositionOverride = New PointF(tp.X + deltaX, tp.Y + deltaY)
            End If
            ' Bounds are invalidated only after the vertex, both ray points and any text override
            ' have moved.
            dim4.InvalidateBoundsCache()
        ElseIf TypeOf ent Is HatchEntity Then
            Dim h = CType(ent, HatchEntity)
            ' The boundary is shifted by handing TransformBoundary a function that adds the offset
            ' to each point it is given.
            h.TransformBoundary(Function(p) New PointF(p.X + deltaX, p.Y + deltaY))
        ElseIf TypeOf ent Is PointEntity Then
            Dim pt = CType(ent, PointEntity)
            pt.Position = New PointF(pt.Position.X + deltaX, pt.Position.Y + deltaY)
        ElseIf TypeOf ent Is ArcEntity Then
            Dim arc = CType(ent, ArcEntity)
            ' The radius and angles are untouched, so only the arc's position changes.
            arc.CenterPoint = New PointF(arc.CenterPoint.X + deltaX, arc.CenterPoint.Y + deltaY)
        ElseIf TypeOf ent Is EllipseEntity Then
            Dim el = CType(ent, EllipseEntity)
            el.CenterPoint = New PointF(el.CenterPoint.X + deltaX, el.CenterPoint.Y + deltaY)
            ' The major-axis end point moves with the center, so the vector between them, and with
            ' it the axis length and direction, is preserved.
            el.MajorAxisEndPoint = New PointF(el.MajorAxisEndPoint.X + deltaX, el.MajorAxisEndPoint.Y + deltaY)
        ElseIf TypeOf ent Is SplineEntity Then
            Dim spline = CType(ent, SplineEntity)
            For i = 0 To spline.ControlPoints.Count - 1
                spline.ControlPoints(i) = New PointF(spline.ControlPoints(i).X + deltaX, spline.ControlPoints(i).Y + deltaY)
            Next
            ' The cache is cleared after all control points have moved, so the curve is not
            ' derived from the old ones.
            spline.InvalidateCache()
        ElseIf TypeOf ent Is BlockReference Then
            ' A BlockEntity's own shapes move with its insertion point.
            BlockManager.ShiftEntity(ent, deltaX, deltaY)
        End If
    End Sub

    ''' <summary>
    ''' Each entity is changed in place and independently of the others, so list order does not
    ''' affect the result.
    ''' </summary>
    Private Sub MoveEntitiesForPreview(entities As List(Of Entity), deltaX As Single, deltaY As Single)
        For Each ent In entities
            MoveEntityForPreview(ent, deltaX, deltaY)
        Next
    End Sub

    Private Sub PanelCanvas_MouseUp(sender As Object, e As MouseEventArgs) Handles PanelCanvas.MouseUp
        ' A stretch window in progress takes priority. Its end point is snapped when snapping is
        ' on, and selection completes without running the other branches.
        If isStretchSelecting AndAlso CurrentCommand.ToLower() = "stretch" Then
            Dim worldPoint = ScreenToWorld(New PointF(e.X, e.Y))
            If SnapEnabled Then worldPoint = SnapPointWCS(worldPoint)
            stretchWindowEnd = worldPoint
            ' The flag is cleared before completion runs, so the completion code sees selection as
            ' already finished.
            isStretchSelecting = False
            CompleteStretchWindowSelection()
            Return
        End If

        ' P4-1: Prompt sırasında Enter ile "yanan" işaret dışında tutulan klik.
        If _suppressNextMouseUp Then
            ' The flag is consumed here, so exactly one release is swallowed per set.
            _suppressNextMouseUp = False
            Return
        End If

        ' -----------------------------------------------------------------
        ' 0. Pencere seçimi sürüyorsa MouseUp SelectionInteraction'a iletilir.
        ' -----------------------------------------------------------------
        If (_selectionManager IsNot Nothing) AndAlso _selectionManager.IsWindowSelecting Then
            Dim clickPoint = New PointF(e.X, e.Y)
            ' Modifier keys are read at release time, so Ctrl or Shift pressed during the drag
            ' still count.
            Dim ctrlHeld As Boolean = (Control.ModifierKeys And Keys.Control) = Keys.Control
            Dim shiftHeld As Boolean = (Control.ModifierKeys And Keys.Shift) = Keys.Shift

            ' SelectionInteraction'a yönlendir
            Try
                ' State is reset only when HandleMouseUp reports the gesture finished. Otherwise
                ' the release falls through to the remaining branches.
                If _selectionInteraction IsNot Nothing AndAlso _selectionInteraction.HandleMouseUp(clickPoint, e.Button, ctrlHeld, shiftHeld) Then
                    ' Seçim gesture'ı tamamlandı
                    IsWindowSelecting = False
                    SelectionWindowStart = PointF.Empty
                    SelectionWindowEnd = PointF.Empty

                    KomutAdiToolStripStatusLabel1.Text = $"{_selectionManager.Count} nesne seçili"
                    PanelCanvas.Invalidate()
                    Return
                End If
            Catch ex As Exception
                ' After the error box is shown, handling continues with the grip, pan and
                ' right-click branches.
                MessageBox.Show($"Pencere seçim hatası:{vbCrLf}{ex.Message}{vbCrLf}{ex.StackTrace}", "Hata", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        End If

        Dim worldPtMU = ScreenToWorld(New PointF(e.X, e.Y))

        ' --- GRIP DÜZENLEME SONLANDIRMA ---
        ' Sol tık bırakıldığında ve grip sürükleme modundaysa → Bitir
        If isGripDragging AndAlso e.Button = MouseButtons.Left AndAlso gripEntity IsNot Nothing Then
            ' Grip noktasını fare konumuna taşı
            Dim worldScreenGrip = ScreenToWorld(New PointF(e.X, e.Y))
            ' The released position is snapped first, then constrained by ortho if it is active.
            Dim newGripPoint = worldScreenGrip
            If SnapEnabled Then
                newGripPoint = SnapPointWCS(worldScreenGrip)
            End If
            ' Efektif ortho modu aktifse karşı uç noktaya göre hizala
            If IsEffectiveOrtho() Then
                ' Ortho is measured from the end that is not being dragged: index 0 anchors on
                ' EndPoint, and any other index anchors on StartPoint.
                Dim anchor = If(gripPointIndex = 0,
                        CType(gripEntity, LineEntity).EndPoint,
                        CType(gripEntity, LineEntity).StartPoint)
                newGripPoint = ApplyOrthoMode(newGripPoint, anchor)
            End If

            ' Entity'yi güncelle
            If TypeOf gripEntity Is LineEntity Then
                Dim lineEnt = CType(gripEntity, LineEntity)
                ' Index 0 replaces the start point, and any other index replaces the end point.
                If gripPointIndex = 0 Then
                    lineEnt.StartPoint = newGripPoint
                Else
                    lineEnt.EndPoint = newGripPoint
                End If
            End If

            gripEntity.InvalidateBoundsCache()

            ' Grip state'ini temizle ~ SaveState()'ten ÖNCE
            isGripDragging = False
            gripEntity = Nothing
            gripPointIndex = -1
            gripOriginalEntity = Nothing
            PreviewEntity = Nothing


            ' SaveState runs after the endpoint has been written, so the saved state already
            ' contains the moved point.
            SaveState()

            PanelCanvas.Invalidate()
            KomutAdiToolStripStatusLabel1.Text = "Grip - Uç nokta taşındı"
            Return
        End If

        ' Pan işlemini bitir (orta mouse up)
        If e.Button = MouseButtons.Middle Then
            ' Panning stops on any middle-button release. The command is reset only when pan was
            ' the active command, and processing continues to the repaint at the end.
            isPanning = False
            PanelCanvas.Cursor = Cursors.Default

            ' Pan tamamlandıysa komutu sıfırla
            If CurrentCommand.ToLower() = "pan" Then
                ResetCommand()
                KomutAdiToolStripStatusLabel1.Text = "Pan tamamlandı"
            End If

        End If

        ' --- SAĞ TIK İLE REFERANSı KALDIR ---
        If e.Button = MouseButtons.Right Then
            ' Önce referans modlarını kontrol et - öncelikli
            If _parallelRefActive OrElse _parallelRefSelecting Then
                ' Reference modes take precedence over the context menu. Either the active or the
                ' still-selecting state is cancelled by a right click.
                DeactivateParallelRefMode("Paralel Referans kaldırıldı (sağ tık)")
                Return
            ElseIf _perpRefActive OrElse _perpRefSelecting Then
                DeactivatePerpendicularRefMode("Dik Referans kaldırıldı (sağ tık)")
                Return
            End If

            ' Komut aktif değilse ve seçili nesne varsa context-menu
            If String.IsNullOrEmpty(CurrentCommand) Then
                ' With no selection manager the count is treated as 0, so no menu opens.
                Dim selectedCount = If(_selectionManager IsNot Nothing, _selectionManager.Count, 0)
                If selectedCount > 0 Then
                    ShowContextMenu(New Point(e.X, e.Y))
                End If
            End If
        End If

        ' Every path that reaches the end, including pan and right-click, repaints the canvas.
        PanelCanvas.Invalidate()
    End Sub



    Private Sub PanelCanvas_MouseWheel(sender As Object, e As MouseEventArgs) Handles PanelCanvas.MouseWheel, KomutSatiriTextBox.MouseWheel
        ' Only the sign of Delta is used: each wheel event zooms exactly one step, however far the
        ' wheel turned. Mono gives the wheel to the focused control, and a move over the canvas
        ' focuses the command box, so the pointer is read from the screen and must be on the canvas.
        Dim p = PanelCanvas.PointToClient(Control.MousePosition)
        ' A zero delta, or a pointer outside the canvas client area, causes no zoom.
        If e.Delta = 0 OrElse Not PanelCanvas.ClientRectangle.Contains(p) Then Return

        ' The zoom is centered on the world point under the pointer, so that spot stays fixed on
        ' screen.
        Dim mouseWorld = ScreenToWorld(New PointF(p.X, p.Y))

        If e.Delta > 0 Then
            ' Zooming in uses ZoomHizi and zooming out uses its reciprocal, so one step in
            ' followed by one step out applies factors whose product is 1.
            ZoomAtPoint(mouseWorld, ZoomHizi)
        Else
            ZoomAtPoint(mouseWorld, 1 / ZoomHizi)

        End If

    End Sub


End Class
