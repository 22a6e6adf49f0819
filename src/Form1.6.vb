' Paints the drawing canvas in fixed layers: the grid and origin marker, then document entities,
' then reference lines, selection feedback and command-specific overlays, each painted over what
' came before. Entities are culled against the visible world rectangle that GetVisibleWorldBounds
' builds from two ScreenToWorld calls. World points go through WorldToScreen one at a time, while
' the cursor is read from Cursor.Position during the paint and converted to panel pixels. Which
' overlays appear depends on shared form state such as CurrentCommand, the per-command stage
' counters and the stored base points. Two helpers compute the area and perimeter of a closed
' point list.
Imports System.Drawing.Drawing2D
Imports System.Drawing.Printing
Imports System.Buffers
Imports Timer = System.Windows.Forms.Timer

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Each overlay block has its own condition, so several can appear in one paint; the order of
    ''' the blocks sets which one lies on top.
    ''' </summary>
    Private Sub PanelCanvas_Paint(sender As Object, e As PaintEventArgs) Handles PanelCanvas.Paint
        Dim g As Graphics = e.Graphics
        ' The transform is cleared so every call below works in raw panel pixels; the
        ' world-to-screen mapping is applied point by point through WorldToScreen, not through the
        ' Graphics object.
        g.ResetTransform()
        g.PageUnit = GraphicsUnit.Pixel
        g.SmoothingMode = SmoothingMode.AntiAlias
        ' The grid is painted first so entities and overlays cover it.
        If GridCheckBox1.Checked Then DrawGrid(g)
        DrawOriginMarker(g)
        ' ── Setup ScreenToWorld for visibility culling ──────────
        Dim _invZoom As Single = Math.Max(Me.zoomLevel, 0.0001F)
        Dim _visBounds As RectangleF = GetVisibleWorldBounds()
        ' The cull margin is 10 divided by the clamped zoom level, so at zoom 2 it is 5 world
        ' units and at zoom 0.5 it is 20. The clamp above keeps this division finite when
        ' zoomLevel is zero or negative.
        Dim _cullPad As Single = 10.0F / _invZoom
        Dim _vL As Single = _visBounds.Left - _cullPad
        Dim _vR As Single = _visBounds.Right + _cullPad
        Dim _vT As Single = _visBounds.Top - _cullPad
        Dim _vB As Single = _visBounds.Bottom + _cullPad
        ' When the visible rectangle has no width or no height, culling is switched off and every
        ' visible entity is drawn.
        Dim _doCull As Boolean = _visBounds.Width > 0 AndAlso _visBounds.Height > 0
        ' Size threshold for skipping tiny entities, scaled the same way: at zoom 1 an entity
        ' whose box is under 0.75 units in both width and height is skipped.
        Dim _minPx As Single = 0.75F / _invZoom
        Dim _drawnCount As Integer = 0
        For Each ent In Entities
            ' Null and hidden entities are skipped before any layer or bounds work; the layer rule
            ' lives in LayerManagerRef.CanDrawEntity.
            If ent Is Nothing OrElse Not ent.IsVisible Then Continue For
            If Not LayerManagerRef.CanDrawEntity(ent) Then Continue For
            ' Visibility culling: skip entities far off-screen
            If _doCull AndAlso (TypeOf ent Is LineEntity OrElse TypeOf ent Is CircleEntity OrElse
               TypeOf ent Is RectangleEntity OrElse TypeOf ent Is PolylineEntity OrElse
               TypeOf ent Is MultilineEntity OrElse TypeOf ent Is ArcEntity OrElse TypeOf ent Is EllipseEntity) Then
                ' Only the listed geometric types are culled; any other entity type always reaches
                ' Draw. An empty cached box also bypasses both culling tests.
                Dim _bb = ent.GetCachedBoundingBox()
                If Not _bb.IsEmpty Then
                    ' An entity is dropped only when its box lies wholly outside the padded view
                    ' on one axis, so anything touching the margin still draws.
                    If _bb.Right < _vL OrElse _bb.Left > _vR OrElse _bb.Bottom < _vT OrElse _bb.Top > _vB Then Continue For
                    ' Tiny entities are dropped only when not selected, so a selected speck stays
                    ' drawn.
                    If Not ent.IsSelected AndAlso _bb.Width < _minPx AndAlso _bb.Height < _minPx Then Continue For
                End If
            End If
            ' Entities are drawn in list order, so later entries paint over earlier ones.
            ent.Draw(g, LayerManagerRef)
            _drawnCount += 1
        Next
        ' ── Parallel reference lines (DODGER BLUE) ──
        If _parallelRefSource IsNot Nothing Then
            ' The source entity picked for parallel tracking is traced over its own geometry in a
            ' thicker dashed pen; only line, polyline and multiline sources are handled.
            Using p As New Pen(Color.DodgerBlue, 2.0F)
                p.DashStyle = Drawing2D.DashStyle.Dash
                ' Highlight source entity
                If TypeOf _parallelRefSource Is LineEntity Then
                    Dim le = DirectCast(_parallelRefSource, LineEntity)
                    g.DrawLine(p, WorldToScreen(le.StartPoint), WorldToScreen(le.EndPoint))
                ElseIf TypeOf _parallelRefSource Is PolylineEntity Then
                    Dim pe = DirectCast(_parallelRefSource, PolylineEntity)
                    g.DrawLines(p, pe.Points.Select(Function(pt As PointF) WorldToScreen(pt)).ToArray())
                ElseIf TypeOf _parallelRefSource Is MultilineEntity Then
                    Dim me2 = DirectCast(_parallelRefSource, MultilineEntity)
                    If me2.Points IsNot Nothing Then g.DrawLines(p, me2.Points.Select(Function(pt As PointF) WorldToScreen(pt)).ToArray())
                End If
            End Using
        End If
        ' Draw parallel tracking line (lime green extended)
        If _parallelRefActive Then
            Using p As New Pen(Color.LimeGreen, 1.5F)
                p.DashStyle = Drawing2D.DashStyle.Dash
                ' The tracking ray runs one way from the base point, 10000 times the direction
                ' vector: base (0,0) with direction (1,0) ends at (10000,0).
                Dim extPt2 As New PointF(
                        _parallelRefBasePoint.X + _parallelRefDirection.X * 10000,
                        _parallelRefBasePoint.Y + _parallelRefDirection.Y * 10000)
                g.DrawLine(p, WorldToScreen(_parallelRefBasePoint), WorldToScreen(extPt2))
            End Using
        End If
        ' ── Perpendicular reference lines (MAGENTA) ──
        If _perpRefSource IsNot Nothing Then
            ' Same source highlight as the parallel case, in magenta, for the perpendicular
            ' reference entity.
            Using p As New Pen(Color.Magenta, 2.0F)
                p.DashStyle = Drawing2D.DashStyle.Dash
                If TypeOf _perpRefSource Is LineEntity Then
                    Dim le = DirectCast(_perpRefSource, LineEntity)
                    g.DrawLine(p, WorldToScreen(le.StartPoint), WorldToScreen(le.EndPoint))
                ElseIf TypeOf _perpRefSource Is PolylineEntity Then
                    Dim pe = DirectCast(_perpRefSource, PolylineEntity)
                    g.DrawLines(p, pe.Points.Select(Function(pt As PointF) WorldToScreen(pt)).ToArray())
                ElseIf TypeOf _perpRefSource Is MultilineEntity Then
                    Dim me2 = DirectCast(_perpRefSource, MultilineEntity)
                    If me2.Points IsNot Nothing Then g.DrawLines(p, me2.Points.Select(Function(pt As PointF) WorldToScreen(pt)).ToArray())
                End If
            End Using
        End If
        ' Draw perpendicular tracking line (magenta extended both directions)
        If _perpRefActive Then
            Using p As New Pen(Color.Magenta, 1.5F)
                p.DashStyle = Drawing2D.DashStyle.Dash
                ' Unlike the parallel ray, the perpendicular guide is extended both forward and
                ' backward from the base point, giving a line of 20000 direction lengths.
                Dim extPtFwd As New PointF(
                        _perpRefBasePoint.X + _perpRefDirection.X * 10000,
                        _perpRefBasePoint.Y + _perpRefDirection.Y * 10000)
                Dim extPtBack As New PointF(
                        _perpRefBasePoint.X - _perpRefDirection.X * 10000,
                        _perpRefBasePoint.Y - _perpRefDirection.Y * 10000)
                g.DrawLine(p, WorldToScreen(_perpRefBasePoint), WorldToScreen(extPtFwd))
                g.DrawLine(p, WorldToScreen(_perpRefBasePoint), WorldToScreen(extPtBack))
            End Using
        End If
        ' Selection highlights come after the entities so they sit on top of the normal strokes.
        If _selectionManager IsNot Nothing Then
            For Each sel In _selectionManager.Selected
                DrawSelectionHighlight(g, sel)
            Next
        End If
        ' The command name is lower-cased before comparing, so any casing of matchprop matches.
        If CurrentCommand.ToLower() = "matchprop" Then
            If matchPropSource IsNot Nothing Then
                DrawMatchPropSource(g, matchPropSource)
            End If
            For Each target In matchPropTargets
                DrawMatchPropTarget(g, target)
            Next
        End If
        ' Line grips appear only when exactly one entity is selected, it is a line, and no drawing
        ' or editing action is in progress.
        If SelectedEntities.Count = 1 AndAlso TypeOf SelectedEntities(0) Is LineEntity AndAlso Not IsDrawing AndAlso Not IsEditing Then
            Dim line = DirectCast(SelectedEntities(0), LineEntity)
            DrawLineGrips(g, line)
        End If
        If _selectionManager IsNot Nothing AndAlso _selectionManager.IsWindowSelecting Then
            Dim screenStart = WorldToScreen(_selectionManager.WindowStart)
            Dim screenEnd = WorldToScreen(_selectionManager.WindowEnd)
            ' WindowMode "Window" gives a blue frame; any other value gives green.
            Dim rectColor = If(_selectionManager.WindowMode = "Window", Color.Blue, Color.Green)
            Using selectionPen As New Pen(rectColor, 2.0!)
                selectionPen.DashStyle = DashStyle.Dash
                ' Min and Abs normalise the corners, so dragging in any direction yields a
                ' rectangle with non-negative size.
                g.DrawRectangle(selectionPen,
                    Math.Min(screenStart.X, screenEnd.X),
                    Math.Min(screenStart.Y, screenEnd.Y),
                    Math.Abs(screenEnd.X - screenStart.X),
                    Math.Abs(screenEnd.Y - screenStart.Y))
            End Using
        End If
        ' The copy-base overlay shows only in stage 3 and only once a base point differs from
        ' PointF.Empty.
        If CurrentCommand.ToLower() = "copybase" AndAlso
                copyBaseStage = 3 AndAlso
                copyBasePoint <> PointF.Empty Then

            ' ── Electronic Measurement Label — CopyBase ──────────────────────
            Dim baseScreen As PointF = WorldToScreen(copyBasePoint)
            ' Cursor.Position is in screen coordinates; PointToClient turns it into panel pixels
            ' so it matches WorldToScreen output.
            Dim cursorClient As Point = PanelCanvas.PointToClient(Cursor.Position)

            ' 1. Dashed blue tether line: Start_Point ──── Current_Cursor
            Using pBasePointTether As New Pen(Color.DodgerBlue, 1.5F)
                pBasePointTether.DashStyle = Drawing2D.DashStyle.Dash
                g.DrawLine(pBasePointTether, baseScreen, cursorClient)
            End Using

            ' 2. Origin Marker: filled red square + dark red outline
            Using bBasePointOrigin As New SolidBrush(Color.Red)
                ' A 10-pixel square centred on the base point: offset by 5 on each side.
                g.FillRectangle(bBasePointOrigin, baseScreen.X - 5, baseScreen.Y - 5, 10, 10)
            End Using
            Using pBasePointOrigin As New Pen(Color.DarkRed, 1.5F)
                g.DrawRectangle(pBasePointOrigin, baseScreen.X - 5, baseScreen.Y - 5, 10, 10)
            End Using

            ' 3. Green crosshair at cursor position
            Using pBasePointCross As New Pen(Color.LimeGreen, 2.0F)
                g.DrawLine(pBasePointCross, cursorClient.X - 6, cursorClient.Y, cursorClient.X + 6, cursorClient.Y)
                g.DrawLine(pBasePointCross, cursorClient.X, cursorClient.Y - 6, cursorClient.X, cursorClient.Y + 6)
            End Using

            ' 4. ΔX / ΔY text: offset slightly, dark blue 9pt Segoe UI Bold
            Dim diemTheGioi As PointF = ScreenToWorld(cursorClient)
            ' Deltas are in world units: base (2,3) with the cursor at world (5,1) gives ΔX 3.00
            ' and ΔY -2.00.
            Dim doLechX As Single = diemTheGioi.X - copyBasePoint.X
            Dim doLechY As Single = diemTheGioi.Y - copyBasePoint.Y

            ' Two decimals, followed by the unit abbreviation from GetUnitAbbreviation.
            Dim vanBanDoLech As String = $"ΔX: {doLechX:F2}  ΔY: {doLechY:F2} {GetUnitAbbreviation()}"
            Using fBasePointInfo As New Font("Segoe UI", 9, FontStyle.Bold)
                Dim kichThuocVanBan As SizeF = g.MeasureString(vanBanDoLech, fBasePointInfo)
                ' The label is placed 15 pixels right of and 20 pixels below the cursor.
                Dim viTri_X As Integer = cursorClient.X + 15
                Dim viTri_Y As Integer = cursorClient.Y + 20
                Using nenTrangMo_BasePoint As New SolidBrush(Color.FromArgb(230, Color.White))
                    ' A near-opaque white box (alpha 230), 4 pixels wider and 2 taller than the
                    ' measured text, keeps the label readable over geometry; the text is inset by
                    ' 2 and 1 pixels.
                    g.FillRectangle(nenTrangMo_BasePoint, viTri_X, viTri_Y, kichThuocVanBan.Width + 4, kichThuocVanBan.Height + 2)
                End Using
                Using vienXanhDuong As New Pen(Color.DodgerBlue, 1.0F)
                    g.DrawRectangle(vienXanhDuong, viTri_X, viTri_Y, kichThuocVanBan.Width + 4, kichThuocVanBan.Height + 2)
                End Using
                g.DrawString(vanBanDoLech, fBasePointInfo, Brushes.DodgerBlue, viTri_X + 2, viTri_Y + 1)
            End Using
        End If

        ' ── Electronic Measurement Label — Stretch ──────────────────────
        If CurrentCommand.ToLower() = "stretch" AndAlso
                stretchStage = 3 AndAlso
                stretchBasePoint <> PointF.Empty Then

            ' Same tether, marker, crosshair and delta label as copy-base, driven by the stretch
            ' stage and stretch base point.
            Dim baseScreen As PointF = WorldToScreen(stretchBasePoint)
            Dim cursorClient As Point = PanelCanvas.PointToClient(Cursor.Position)
            Dim diemTheGioi As PointF = ScreenToWorld(New PointF(cursorClient.X, cursorClient.Y))
            Dim doLechX As Single = diemTheGioi.X - stretchBasePoint.X
            Dim doLechY As Single = diemTheGioi.Y - stretchBasePoint.Y

            ' 1. Dashed blue tether line
            Using pTether As New Pen(Color.DodgerBlue, 1.5F)
                pTether.DashStyle = Drawing2D.DashStyle.Dash
                g.DrawLine(pTether, baseScreen, cursorClient)
            End Using
            ' 2. Origin marker square
            Using bMark As New SolidBrush(Color.Red)
                g.FillRectangle(bMark, baseScreen.X - 5, baseScreen.Y - 5, 10, 10)
            End Using
            Using pMark As New Pen(Color.DarkRed, 1.5F)
                g.DrawRectangle(pMark, baseScreen.X - 5, baseScreen.Y - 5, 10, 10)
            End Using
            ' 3. Green crosshair at cursor
            Using pCross As New Pen(Color.LimeGreen, 2.0F)
                g.DrawLine(pCross, cursorClient.X - 6, cursorClient.Y, cursorClient.X + 6, cursorClient.Y)
                g.DrawLine(pCross, cursorClient.X, cursorClient.Y - 6, cursorClient.X, cursorClient.Y + 6)
            End Using
            ' 4. Delta text
            Dim vanBanDoLech As String = $"ΔX: {doLechX:F2}  ΔY: {doLechY:F2} {GetUnitAbbreviation()}"
            Using fInfo As New Font("Segoe UI", 9, FontStyle.Bold)
                Dim kichThuocVanBan As SizeF = g.MeasureString(vanBanDoLech, fInfo)
                Dim viTri_X As Integer = cursorClient.X + 15
                Dim viTri_Y As Integer = cursorClient.Y + 20
                Using bBg As New SolidBrush(Color.FromArgb(230, Color.White))
                    g.FillRectangle(bBg, viTri_X, viTri_Y, kichThuocVanBan.Width + 4, kichThuocVanBan.Height + 2)
                End Using
                Using pBorder As New Pen(Color.DodgerBlue, 1.0F)
                    g.DrawRectangle(pBorder, viTri_X, viTri_Y, kichThuocVanBan.Width + 4, kichThuocVanBan.Height + 2)
                End Using
                g.DrawString(vanBanDoLech, fInfo, Brushes.DodgerBlue, viTri_X + 2, viTri_Y + 1)
            End Using
        End If

        ' The rotate overlay needs an active edit and a base point; its stage decides whether the
        ' angle is absolute or relative.
        If CurrentCommand.ToLower() = "rotate" AndAlso IsEditing AndAlso EditBasePoint <> PointF.Empty Then

            Dim baseScreen As PointF = WorldToScreen(EditBasePoint)
            Dim cursorClient As Point = PanelCanvas.PointToClient(Cursor.Position)

            ' 1. Origin Point Marker
            Using bRotateOrigin As New SolidBrush(Color.Red)
                ' The rotation centre is marked with an 8-pixel red dot.
                g.FillEllipse(bRotateOrigin, baseScreen.X - 4, baseScreen.Y - 4, 8, 8)
            End Using

            ' 1.5 Reference Point Marker + Tether Line (Stage 2 reference phase)
            If rotateStage = 2 AndAlso rotateRefPoint <> PointF.Empty Then
                Dim refScreen As PointF = WorldToScreen(rotateRefPoint)
                Using pRefTether As New Pen(Color.Orange, 2.0F)
                    pRefTether.DashStyle = Drawing2D.DashStyle.Dash
                    g.DrawLine(pRefTether, baseScreen, refScreen)
                End Using
                Using bRefDot As New SolidBrush(Color.Orange)
                    g.FillEllipse(bRefDot, refScreen.X - 4, refScreen.Y - 4, 8, 8)
                End Using
            End If

            ' 2. Dashed blue tether line: Base_Point ──── Current_Cursor
            Using pRotateTether As New Pen(Color.DodgerBlue, 1.5F)
                pRotateTether.DashStyle = Drawing2D.DashStyle.Dash
                g.DrawLine(pRotateTether, baseScreen, cursorClient)
            End Using

            Dim diemRotateTheGioi As PointF = ScreenToWorld(cursorClient)
            Dim doLechGoc As Single
            ' Stage 2 shows the change from the reference angle: reference 30 and cursor 75 read
            ' 45.0°. The difference is not wrapped, so reference 350 and cursor 10 read -340.0°.
            If rotateStage = 2 Then
                Dim refAngle As Single = GetAngleBetweenPoints(EditBasePoint, rotateRefPoint)
                Dim targetAngle As Single = GetAngleBetweenPoints(EditBasePoint, diemRotateTheGioi)
                doLechGoc = targetAngle - refAngle
            Else
                doLechGoc = GetAngleBetweenPoints(EditBasePoint, diemRotateTheGioi)
            End If
            ' One decimal place with a degree sign.
            Dim vanBanGoc As String = String.Format("{0:F1}°", doLechGoc)
            Using fRotateAngle As New Font("Segoe UI", 9, FontStyle.Bold)
                Dim kichThuocVanBan As SizeF = g.MeasureString(vanBanGoc, fRotateAngle)
                Dim viTri_X As Integer = cursorClient.X + 15
                Dim viTri_Y As Integer = cursorClient.Y + 20
                Using nenTrangMo_Rotate As New SolidBrush(Color.FromArgb(230, Color.White))
                    ' This box pads the text by 6 pixels in width, with the text inset by 3.
                    g.FillRectangle(nenTrangMo_Rotate, viTri_X, viTri_Y, kichThuocVanBan.Width + 6, kichThuocVanBan.Height + 2)
                End Using
                Using vienXanhDuong As New Pen(Color.DodgerBlue, 1.0F)
                    g.DrawRectangle(vienXanhDuong, viTri_X, viTri_Y, kichThuocVanBan.Width + 6, kichThuocVanBan.Height + 2)
                End Using
                g.DrawString(vanBanGoc, fRotateAngle, Brushes.DodgerBlue, viTri_X + 3, viTri_Y + 1)
            End Using
        End If

        ' ── Stretch window rectangle (green crossing window) ──
        If isStretchSelecting AndAlso stretchWindowStart <> PointF.Empty Then
            ' Stretch crossing-window corners converted to screen; the Min and Abs lines below
            ' normalise them as in the selection window.
            Dim sStart = WorldToScreen(stretchWindowStart)
            Dim sEnd = WorldToScreen(stretchWindowEnd)
            Dim rx = Math.Min(sStart.X, sEnd.X)
            Dim ry = Math.Min(sStart.Y, sEnd.Y)
            Dim rw = Math.Abs(sEnd.X - sStart.X)
            Dim rh = Math.Abs(sEnd.Y - sStart.Y)
            ' A faint fill (alpha 35) tints the area without hiding the entities under it.
            Using fillB As New SolidBrush(Color.FromArgb(35, Color.LimeGreen))
                g.FillRectangle(fillB, rx, ry, rw, rh)
            End Using
            ' The 4-pixel white halo goes down before the 2-pixel dashed green frame, so the frame
            ' stays visible on any background; reversing the order would hide the dashes.
            Using haloPen As New Pen(Color.White, 4.0F)
                g.DrawRectangle(haloPen, rx, ry, rw, rh)
            End Using
            Using rectPen As New Pen(Color.LimeGreen, 2.0F)
                rectPen.DashStyle = Drawing2D.DashStyle.Dash
                g.DrawRectangle(rectPen, rx, ry, rw, rh)
            End Using
            Using cornerB As New SolidBrush(Color.DarkGreen)
                ' Corner squares mark the actual start and end points, not the normalised corners.
                g.FillRectangle(cornerB, sStart.X - 4, sStart.Y - 4, 8, 8)
                g.FillRectangle(cornerB, sEnd.X - 4, sEnd.Y - 4, 8, 8)
            End Using
            Using fnt As New Font("Segoe UI", 9, FontStyle.Bold)
                Dim label As String = "STRETCH"
                Dim sz As SizeF = g.MeasureString(label, fnt)
                Dim lx As Single = sStart.X + 6
                ' The label sits above the start corner; if that would put it above the panel top,
                ' it moves below the corner.
                Dim ly As Single = sStart.Y - sz.Height - 4
                If ly < 0 Then ly = sStart.Y + 6
                Using labelBg As New SolidBrush(Color.FromArgb(230, Color.White))
                    g.FillRectangle(labelBg, lx, ly, sz.Width + 6, sz.Height + 2)
                End Using
                Using labelBorder As New Pen(Color.LimeGreen, 1.0F)
                    g.DrawRectangle(labelBorder, lx, ly, sz.Width + 6, sz.Height + 2)
                End Using
                g.DrawString(label, fnt, Brushes.DarkGreen, lx + 3, ly + 1)
            End Using
        End If

        ' The preview entity and mirror axis are drawn after the overlays above, and the snap
        ' marker after them, so the snap marker is the top layer of these.
        If PreviewEntity IsNot Nothing AndAlso PreviewEntity.IsVisible Then PreviewEntity.Draw(g, LayerManagerRef)
        If mirrorAxisLinePreview IsNot Nothing AndAlso mirrorAxisLinePreview.IsVisible Then mirrorAxisLinePreview.Draw(g, LayerManagerRef)
        If SnapEnabled AndAlso closestSnapPoint.HasValue Then DrawSnapPoint(g, closestSnapPoint.Value, True, snapPointType)

        ' This command name is compared as stored, not lower-cased; both corners must be set
        ' before the frame is drawn.
        If CurrentCommand = "zoomwindow" AndAlso IsDrawing AndAlso zoomWindowStart <> PointF.Empty AndAlso zoomWindowEnd <> PointF.Empty Then

            Dim screenStart = WorldToScreen(zoomWindowStart)
            Dim screenEnd = WorldToScreen(zoomWindowEnd)

            Using selectionPen As New Pen(Color.Cyan, 2.0F)
                selectionPen.DashStyle = DashStyle.Dash
                ' The explicit 5-on, 5-off pattern replaces the spacing of the Dash style set just
                ' above.
                selectionPen.DashPattern = New Single() {5, 5}

                Dim rect As New RectangleF(
                Math.Min(screenStart.X, screenEnd.X),
                Math.Min(screenStart.Y, screenEnd.Y),
                Math.Abs(screenEnd.X - screenStart.X),
                Math.Abs(screenEnd.Y - screenStart.Y))

                g.DrawRectangle(selectionPen, rect.X, rect.Y, rect.Width, rect.Height)
            End Using
        End If

        If CurrentCommand.ToLower() = "area" Then
            If areaPoints.Count > 0 Then
                ' Placed area points become screen points, and the live cursor is added as a
                ' trailing rubber-band vertex.
                Dim screenPoints As List(Of PointF) = areaPoints.Select(Function(p As PointF) WorldToScreen(p)).ToList()
                Dim liveCursorScreen As PointF = PanelCanvas.PointToClient(Cursor.Position)
                screenPoints.Add(liveCursorScreen)
                ' With one placed point plus the cursor only a line is drawn; the fill starts at
                ' three vertices, i.e. two placed points plus the cursor.
                If screenPoints.Count > 1 Then
                    Using fillBrush As New SolidBrush(Color.FromArgb(40, 0, 120, 215))
                        Using outlinePen As New Pen(Color.RoyalBlue, 1.5F)
                            outlinePen.DashStyle = Drawing2D.DashStyle.Dash
                            If screenPoints.Count >= 3 Then
                                ' FillPolygon closes the shape implicitly, while DrawLines below
                                ' leaves the outline open between the cursor and the first point.
                                g.FillPolygon(fillBrush, screenPoints.ToArray())
                            End If
                            g.DrawLines(outlinePen, screenPoints.ToArray())
                        End Using
                    End Using
                End If
            End If
        End If

        If CurrentCommand.ToLower() = "pan" AndAlso isPanningWithClick Then
            ' The pan marker uses a stored screen position, so it needs no WorldToScreen
            ' conversion.
            Dim screenPoint As PointF = panFirstClickScreen

            Using panPen As New Pen(Color.Red, 2.0F)
                g.DrawEllipse(panPen, screenPoint.X - 8, screenPoint.Y - 8, 16, 16)
                g.DrawLine(panPen, screenPoint.X - 12, screenPoint.Y, screenPoint.X + 12, screenPoint.Y)
                g.DrawLine(panPen, screenPoint.X, screenPoint.Y - 12, screenPoint.X, screenPoint.Y + 12)
            End Using
        End If

        If CurrentCommand.ToLower() = "arc" AndAlso arcStage = 1 AndAlso PreviewEntity IsNot Nothing Then
            Dim arcPreview = TryCast(PreviewEntity, ArcEntity)
            If arcPreview IsNot Nothing Then
                Dim centerScreen As PointF = WorldToScreen(arcCenter)
                ' The radius end point uses the start angle converted from degrees to radians:
                ' centre (0,0), radius 5 and angle 90 give about (0,5).
                Dim radiusPoint As New PointF(
                    (arcCenter.X + arcPreview.Radius * Math.Cos(arcStartAngle * Math.PI / 180)),
                    (arcCenter.Y + arcPreview.Radius * Math.Sin(arcStartAngle * Math.PI / 180)))
                Dim radiusPointScreen As PointF = WorldToScreen(radiusPoint)
                Using radiusLinePen As New Pen(Color.DodgerBlue, 1.0F)
                    radiusLinePen.DashStyle = DashStyle.Dash
                    g.DrawLine(radiusLinePen, centerScreen, radiusPointScreen)
                End Using
                ' A small blue dot marks the centre and a larger one the radius end.
                g.FillEllipse(Brushes.Blue, centerScreen.X - 3, centerScreen.Y - 3, 6, 6)
                g.FillEllipse(Brushes.DodgerBlue, radiusPointScreen.X - 4, radiusPointScreen.Y - 4, 8, 8)
                Dim radiusText As String = $"R = {arcPreview.Radius:F2}"
                Using radiusFont As New Font("Arial", 9, FontStyle.Bold)
                    ' The radius text is centred on the midpoint of the radius line and raised 20
                    ' pixels.
                    g.DrawString(radiusText, radiusFont, Brushes.DodgerBlue,
                        (centerScreen.X + radiusPointScreen.X) / 2, (centerScreen.Y + radiusPointScreen.Y) / 2 - 20)
                End Using
            End If
        End If

        ' ── Print Layout window selection visualizer ──────────────────────────────────
        If _printWindowSelecting AndAlso _printWindowFirstPointSet Then
            ' The print window draws once its first corner is set; the live end corner comes from
            ' _printWindowEnd.
            Dim s1 = WorldToScreen(_printWindowStart)
            Dim s2 = WorldToScreen(_printWindowEnd)
            Dim rx = Math.Min(s1.X, s2.X)
            Dim ry = Math.Min(s1.Y, s2.Y)
            Dim rw = Math.Abs(s2.X - s1.X)
            Dim rh = Math.Abs(s2.Y - s1.Y)
            ' Same halo-then-dashed-frame stacking as the stretch window, in orange.
            Using fillBr As New SolidBrush(Color.FromArgb(30, Color.DarkOrange))
                g.FillRectangle(fillBr, rx, ry, rw, rh)
            End Using
            Using haloPen As New Pen(Color.White, 4.0F)
                g.DrawRectangle(haloPen, rx, ry, rw, rh)
            End Using
            Using rectPen As New Pen(Color.DarkOrange, 2.0F)
                rectPen.DashStyle = Drawing2D.DashStyle.Dash
                g.DrawRectangle(rectPen, rx, ry, rw, rh)
            End Using
            Using cornerBr As New SolidBrush(Color.OrangeRed)
                Dim cs As Single = 8.0F
                ' Both original corners get an 8-pixel square centred on them.
                For Each cp In {s1, s2}
                    g.FillRectangle(cornerBr, cp.X - cs / 2, cp.Y - cs / 2, cs, cs)
                Next
            End Using
            ' The size is taken from world coordinates, so the label does not change with zoom;
            ' the suffix is the fixed text "m".
            Dim pw = Math.Abs(_printWindowEnd.X - _printWindowStart.X)
            Dim ph = Math.Abs(_printWindowEnd.Y - _printWindowStart.Y)
            Dim dimTxt = $"{pw:F2} × {ph:F2} m"
            Using fnt As New Font("Segoe UI", 9, FontStyle.Bold)
                Dim tsz = g.MeasureString(dimTxt, fnt)
                Dim tx = s1.X + 8
                ' Placed above the first corner, or 8 pixels below it when that would leave the
                ' panel.
                Dim ty = s1.Y - tsz.Height - 8
                If ty < 0 Then ty = s1.Y + 8
                Using bg As New SolidBrush(Color.FromArgb(230, Color.White))
                    g.FillRectangle(bg, tx, ty, tsz.Width + 6, tsz.Height + 2)
                End Using
                Using border As New Pen(Color.DarkOrange, 1.0F)
                    g.DrawRectangle(border, tx, ty, tsz.Width + 6, tsz.Height + 2)
                End Using
                g.DrawString(dimTxt, fnt, Brushes.DarkOrange, tx + 3, ty + 1)
            End Using
        End If

    End Sub

    ''' <summary>
    ''' Shoelace sum over edges from the previous vertex j to vertex i, with j starting at the last
    ''' point so the polygon closes. For the unit square (0,0),(1,0),(1,1),(0,1) the terms are 0, 0,
    ''' -2 and 0, so the result is |-2/2| = 1. Abs makes clockwise and counter-clockwise input
    ''' agree. An empty list, one point or two points all give 0.
    ''' </summary>
    Private Function CalculatePolygonArea(points As List(Of PointF)) As Double
        Dim area As Double = 0
        Dim j As Integer = points.Count - 1
        For i As Integer = 0 To points.Count - 1
            area += (points(j).X + points(i).X) * (points(j).Y - points(i).Y)
            j = i
        Next
        Return Math.Abs(area / 2)
    End Function

    ''' <summary>
    ''' Mod wraps the last vertex back to the first, closing the loop. An empty list skips the loop
    ''' and returns 0 without a modulo by zero. Two points count their segment twice, and a single
    ''' point gives one edge from the point to itself.
    ''' </summary>
    Private Function CalculatePolygonPerimeter(points As List(Of PointF)) As Double
        Dim perimeter As Double = 0
        For i As Integer = 0 To points.Count - 1
            Dim nextIndex As Integer = (i + 1) Mod points.Count
            perimeter += CalculateDistance(points(i), points(nextIndex))
        Next
        Return perimeter
    End Function

    ''' <summary>
    ''' Gets the visible world bounds for view culling (screen-space to world-space).
    ''' Interacts with ScreenToWorld transformation.
    ''' </summary>
    Private Function GetVisibleWorldBounds() As RectangleF
        ' 1. Define the four corners of the visible screen in pixels
        '    Top-Left is (0,0)
        '    Bottom-Right is (Width, Height)
        Dim pLeftTop = ScreenToWorld(New PointF(0, 0))
        ' Only the top-left and bottom-right panel corners are mapped.
        Dim pRightBottom = ScreenToWorld(New PointF(PanelCanvas.Width, PanelCanvas.Height))

        ' 2. Find min/max X and Y (handles negative zoom/flip)
        Dim minX = Math.Min(pLeftTop.X, pRightBottom.X)
        Dim maxX = Math.Max(pLeftTop.X, pRightBottom.X)
        Dim minY = Math.Min(pLeftTop.Y, pRightBottom.Y)
        Dim maxY = Math.Max(pLeftTop.Y, pRightBottom.Y)

        ' 3. Return the Rectangle
        Return New RectangleF(minX, minY, maxX - minX, maxY - minY)
    End Function

End Class
