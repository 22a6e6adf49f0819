' Editing commands for the drawing form: paste, erase, make block, the drawing-tools panel toggle,
' scale, stretch, move to layer and match properties. The scale, stretch and match-properties
' commands keep their progress in form fields (a stage number, a base point, window corners, lists
' of entities). A Start method arms that state, and canvas input moves the stages forward. An
' Apply method then writes the result into Entities and follows the same commit order: SaveState,
' MarkSpatialGridDirty, PanelCanvas.Invalidate. After that it clears the command's fields with its
' Reset method and then calls ResetCommand.
Partial Public Class Form1

    Inherits Form


    Private Sub BtnPaste_Click(sender As Object, e As EventArgs) Handles BtnPaste.Click

        ' An empty clipboard is treated like a missing one; the status bar asks for a copy or cut
        ' first and paste mode is never entered.
        Dim clip = GetActiveClipboard()
        If clip Is Nothing OrElse clip.Count = 0 Then
            KomutAdiToolStripStatusLabel1.Text = "Pano boş - Önce Ctrl+C veya Ctrl+X"
            Return
        End If


        ' Clears any preview left from an earlier command so the paste preview starts empty.
        pastePreviewEntities.Clear()
        PreviewEntity = Nothing


        ' The bottom-left corner of the copied shapes becomes the anchor that follows the cursor.
        pasteBasePoint = GetEntitiesBottomLeft(clip)

        ' PointF.Empty is (0,0), so a real bottom-left at the origin also takes this fallback. For
        ' example, if the first clipboard entity's cached box starts at (5,2), the anchor becomes
        ' (5,2).
        If pasteBasePoint = PointF.Empty AndAlso clip.Count > 0 Then
            pasteBasePoint = clip(0).GetCachedBoundingBox().Location
        End If


        ' Only paste mode is armed here and no entity is added; the status text tells the user to
        ' place the copy with a left click or cancel with ESC.
        SetCurrentCommand("paste")


        PanelCanvas.Cursor = Cursors.Cross


        ' Gives the canvas keyboard focus so an ESC press reaches it.
        PanelCanvas.Focus()



        KomutAdiToolStripStatusLabel1.Text = "Yapıştır - Fareyi gezdirin, sol tıkla bırakın (ESC: İptal)"
    End Sub

    Private Sub BtnErase_Click(sender As Object, e As EventArgs) Handles BtnErase.Click

        DeleteSelectedEntities()
    End Sub

    Private Sub BtnMakeBlock_Click(sender As Object, e As EventArgs) Handles BtnMakeBlock.Click

        ' With nothing selected there is nothing to turn into a block, so no block name is used
        ' up.
        If SelectedEntities.Count = 0 Then
            MessageBox.Show("Blok oluşturmak için nesneleri seçin.", "Bilgi", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If


        ' The same name and base point go to both calls below, so the new reference points at the
        ' definition just made and is anchored where the definition is.
        Dim blockName = GenerateUniqueBlockName()


        Dim basePoint = CalculateSelectionCenter()

        ' The definition is built from the selection first, and only then is the selection
        ' replaced by a reference to it.
        CreateBlockFromSelection(blockName, basePoint)

        ReplaceSelectionWithBlockReference(blockName, basePoint)

        KomutAdiToolStripStatusLabel1.Text = $"Blok oluşturuldu: {blockName}"
    End Sub
    Private Sub CizimAraclariPaneliniGizlegosterToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles CizimAraclariPaneliniGizlegosterToolStripMenuItem.Click


        ' The menu text always names the opposite action, so after each click it describes what
        ' the next click will do.
        If EntityPaneli.Visible Then
            EntityPaneli.Visible = False
            CizimAraclariPaneliniGizlegosterToolStripMenuItem.Text = "Çizim araçları panelini göster"
        Else
            EntityPaneli.Visible = True
            CizimAraclariPaneliniGizlegosterToolStripMenuItem.Text = "Çizim araçları panelini gizle"
        End If


    End Sub


    Private Sub StartScaleCommand()

        ' Running the command again in the middle of a scale only refreshes the status text, so
        ' the stage and the points already picked are kept.
        If CurrentCommand.ToLower() = "scale" AndAlso scaleStage > 0 Then
            KomutAdiToolStripStatusLabel1.Text = $"Ölçekle - Aşama {scaleStage}: Devam edin (ESC: İptal)"
            Return
        End If

        SetCurrentCommand("scale")


        ' These are the same starting values that ResetScaleCommand sets, so a scale always starts
        ' from one known state.
        scaleBasePoint = PointF.Empty
        scaleMode = "factor"
        scaleRefPoint1 = PointF.Empty
        scaleRefPoint2 = PointF.Empty
        scaleRefDistance = 0
        scaleOriginalEntities.Clear()


        ' An existing selection skips the picking stage and goes straight to stage 2, choosing the
        ' base point.
        If _selectionManager IsNot Nothing AndAlso _selectionManager.Count > 0 Then

            scaleStage = 2
            KomutAdiToolStripStatusLabel1.Text = $"Ölçekle [2/6] - {_selectionManager.Count} nesne zaten seçili. Taban noktası için tıklayın (ESC: İptal)"
        Else

            scaleStage = 1
            KomutAdiToolStripStatusLabel1.Text = "Ölçekle [1/6] - Nesneleri seçin (tıkla veya pencere çiz, onay: Enter/sağ tık)"
        End If


        PanelCanvas.Invalidate()
    End Sub


    Private Sub ApplyScale(factor As Single)
        ' The previous selection is pushed before any check runs, so it is stored even when the
        ' command then stops early.
        _selectionManager.PushPreviousSelection()

        If _selectionManager Is Nothing OrElse _selectionManager.Count = 0 Then
            KomutAdiToolStripStatusLabel1.Text = "Ölçekle - Nesne seçilmedi"
            ResetScaleCommand()
            ResetCommand()
            Return
        End If
        ' Zero, negative, NaN and infinite factors are refused. Every path out of this method
        ' resets both the scale state and the general command state.
        If factor <= 0 OrElse Single.IsNaN(factor) OrElse Single.IsInfinity(factor) Then
            KomutAdiToolStripStatusLabel1.Text = "Ölçekle - Ölçek faktörü 0'dan büyük olmalı"
            ResetScaleCommand()
            ResetCommand()
            Return
        End If


        ' New entities are built from clones of scaleOriginalEntities, the list StartScaleCommand
        ' clears, so that list must be filled before this is called. A clone that comes back
        ' Nothing is skipped.
        Dim scaledEntities As New List(Of Entity)
        For Each origEnt In scaleOriginalEntities
            Dim clonedEnt = origEnt.Clone()
            If clonedEnt Is Nothing Then Continue For

            ScaleEntity(clonedEnt, scaleBasePoint, factor)
            clonedEnt.InvalidateBoundsCache()
            scaledEntities.Add(clonedEnt)
        Next


        If scaledEntities.Count = 0 Then
            KomutAdiToolStripStatusLabel1.Text = "Ölçekle - Ölçeklenecek nesne hazırlanamadı"
            ResetScaleCommand()
            ResetCommand()
            Return
        End If


        ' The selected entities are taken out and the scaled clones are added in their place.
        ' ToList takes a copy, so the loop reads the selection while Entities is being changed.
        For Each ent In _selectionManager.Selected.ToList()
            Entities.Remove(ent)
        Next


        Entities.AddRange(scaledEntities)


        ' The clones become the new selection, so the scaled result stays selected after the
        ' command ends.
        _selectionManager.SetEntities(scaledEntities, False)


        SaveState()
        MarkSpatialGridDirty()
        PanelCanvas.Invalidate()


        ' F4 shows the factor with four decimals, for example 0.5 shows as 0.5000.
        KomutAdiToolStripStatusLabel1.Text = $"Ölçekleme tamamlandı - Faktör: {factor:F4}"


        ResetScaleCommand()
        ResetCommand()
    End Sub


    ''' <summary>
    ''' Puts every scale field back to idle, stage 0. Callers also call ResetCommand so that the
    ''' general command state ends as well.
    ''' </summary>
    Private Sub ResetScaleCommand()
        scaleStage = 0
        scaleBasePoint = PointF.Empty
        scaleMode = "factor"
        scaleRefPoint1 = PointF.Empty
        scaleRefPoint2 = PointF.Empty
        scaleRefDistance = 0
        scaleOriginalEntities.Clear()
        PreviewEntity = Nothing

    End Sub


    ''' <summary>
    ''' Changes the entity in place. Points are moved about basePoint with ScalePointAbout, and
    ''' sizes such as radius, text height, offsets and pattern scale are multiplied by the factor.
    ''' An entity whose layer stops it from being selected is returned unchanged, and a type that no
    ''' branch matches is also left as it is.
    ''' </summary>
    Private Sub ScaleEntity(ent As Entity, basePoint As PointF, factor As Single)
        If Not LayerManagerRef.CanSelectEntity(ent) Then Return

        If TypeOf ent Is LineEntity Then
            Dim line As LineEntity = DirectCast(ent, LineEntity)
            line.StartPoint = ScalePointAbout(line.StartPoint, basePoint, factor)
            line.EndPoint = ScalePointAbout(line.EndPoint, basePoint, factor)

        ElseIf TypeOf ent Is CircleEntity Then
            Dim circle As CircleEntity = DirectCast(ent, CircleEntity)
            circle.CenterPoint = ScalePointAbout(circle.CenterPoint, basePoint, factor)
            circle.Radius *= factor

        ElseIf TypeOf ent Is RectangleEntity Then
            Dim rect As RectangleEntity = DirectCast(ent, RectangleEntity)
            ' The two corners are scaled separately and then sorted with Min and Abs, so the
            ' stored rectangle always has a top-left origin and a width and height that are not
            ' negative.
            Dim p1 = ScalePointAbout(New PointF(rect.WorldRect.Left, rect.WorldRect.Top), basePoint, factor)
            Dim p2 = ScalePointAbout(New PointF(rect.WorldRect.Right, rect.WorldRect.Bottom), basePoint, factor)
            rect.WorldRect = New RectangleF(Math.Min(p1.X, p2.X), Math.Min(p1.Y, p2.Y),
                               Math.Abs(p2.X - p1.X), Math.Abs(p2.Y - p1.Y))

        ElseIf TypeOf ent Is PolylineEntity Then
            Dim polyline As PolylineEntity = DirectCast(ent, PolylineEntity)
            For i As Integer = 0 To polyline.Points.Count - 1
                polyline.Points(i) = ScalePointAbout(polyline.Points(i), basePoint, factor)
            Next

        ElseIf TypeOf ent Is MultilineEntity Then
            Dim multiline As MultilineEntity = DirectCast(ent, MultilineEntity)
            For i As Integer = 0 To multiline.Points.Count - 1
                multiline.Points(i) = ScalePointAbout(multiline.Points(i), basePoint, factor)
            Next
            multiline.OffsetDistance *= factor

        ElseIf TypeOf ent Is ArcEntity Then
            Dim arc As ArcEntity = DirectCast(ent, ArcEntity)
            arc.CenterPoint = ScalePointAbout(arc.CenterPoint, basePoint, factor)
            arc.Radius *= factor

        ElseIf TypeOf ent Is EllipseEntity Then
            Dim ellipse As EllipseEntity = DirectCast(ent, EllipseEntity)
            ellipse.CenterPoint = ScalePointAbout(ellipse.CenterPoint, basePoint, factor)
            ' Both the centre and the end of the major axis go through the point scaling, so the
            ' ellipse keeps its shape and moves in proportion to the base point.
            ellipse.MajorAxisEndPoint = ScalePointAbout(ellipse.MajorAxisEndPoint, basePoint, factor)

        ElseIf TypeOf ent Is SplineEntity Then
            Dim spline As SplineEntity = DirectCast(ent, SplineEntity)
            For i As Integer = 0 To spline.ControlPoints.Count - 1
                spline.ControlPoints(i) = ScalePointAbout(spline.ControlPoints(i), basePoint, factor)
            Next

        ElseIf TypeOf ent Is TextEntity Then
            Dim txt As TextEntity = DirectCast(ent, TextEntity)
            txt.Position = ScalePointAbout(txt.Position, basePoint, factor)
            txt.TextHeight *= factor

        ElseIf TypeOf ent Is PointEntity Then
            Dim pt As PointEntity = DirectCast(ent, PointEntity)
            pt.Position = ScalePointAbout(pt.Position, basePoint, factor)

        ElseIf TypeOf ent Is HatchEntity Then
            Dim hatch As HatchEntity = DirectCast(ent, HatchEntity)
            hatch.TransformBoundary(Function(p) ScalePointAbout(p, basePoint, factor))
            hatch.PatternScale *= factor

        ElseIf TypeOf ent Is LinearDimensionEntity Then
            Dim dim2 As LinearDimensionEntity = DirectCast(ent, LinearDimensionEntity)
            dim2.StartPoint = ScalePointAbout(dim2.StartPoint, basePoint, factor)
            dim2.EndPoint = ScalePointAbout(dim2.EndPoint, basePoint, factor)
            dim2.DimensionLineOffset *= factor
            dim2.TextHeight *= factor

        ElseIf TypeOf ent Is AlignedDimensionEntity Then
            Dim [dim] As AlignedDimensionEntity = DirectCast(ent, AlignedDimensionEntity)
            [dim].ScreenStart = ScalePointAbout([dim].ScreenStart, basePoint, factor)
            [dim].ScreenEnd = ScalePointAbout([dim].ScreenEnd, basePoint, factor)
            [dim].DimensionLineOffset *= factor
            [dim].TextHeight *= factor

        ElseIf TypeOf ent Is AngularDimensionEntity Then
            Dim adim As AngularDimensionEntity = DirectCast(ent, AngularDimensionEntity)
            adim.VertexPoint = ScalePointAbout(adim.VertexPoint, basePoint, factor)
            adim.Ray1Point = ScalePointAbout(adim.Ray1Point, basePoint, factor)
            adim.Ray2Point = ScalePointAbout(adim.Ray2Point, basePoint, factor)
            ' Arc radius and text height are kept at 0.01 or more, so a very small factor cannot
            ' make them zero.
            adim.ArcRadius = Math.Max(0.01F, adim.ArcRadius * factor)
            adim.TextHeight = Math.Max(0.01F, adim.TextHeight * factor)
            If adim.TextPositionOverride.HasValue Then
                adim.TextPositionOverride = ScalePointAbout(adim.TextPositionOverride.Value, basePoint, factor)
            End If
            adim.InvalidateBoundsCache()

        ElseIf TypeOf ent Is BlockReference Then
            Dim blockRef As BlockReference = DirectCast(ent, BlockReference)
            ' The insertion point moves about the base point and both axis scales grow by the
            ' factor. For example, a reference at scale 1 becomes scale 2 when the factor is 2.
            blockRef.InsertionPoint = ScalePointAbout(blockRef.InsertionPoint, basePoint, factor)
            blockRef.ScaleX *= factor
            blockRef.ScaleY *= factor
            ' A BlockEntity's own shapes are scaled about the same point.
            If TypeOf ent Is BlockEntity Then
                For Each child In DirectCast(ent, BlockEntity).Entities
                    ' Child shapes go through this same method one by one, so a locked child layer
                    ' also skips that child. Each child's bounds cache is cleared, then the
                    ' block's own cache is cleared.
                    ScaleEntity(child, basePoint, factor)
                    child.InvalidateBoundsCache()
                Next
                DirectCast(ent, BlockEntity).InvalidateBlockCache()
            End If
        End If
    End Sub


    ''' <summary>
    ''' Scales the offset from basePoint and adds it back. For example, p=(14,13), base=(10,10) and
    ''' factor=2 give (10+4*2, 10+3*2) = (18,16). A factor of 1 returns p unchanged.
    ''' </summary>
    Private Function ScalePointAbout(p As PointF, basePoint As PointF, factor As Single) As PointF
        Return New PointF(
        basePoint.X + (p.X - basePoint.X) * factor,
        basePoint.Y + (p.Y - basePoint.Y) * factor
    )
    End Function

    Private Sub BtnScale_Click(sender As Object, e As EventArgs) Handles BtnScale.Click

        StartScaleCommand()


        ' This Focus call runs after StartScaleCommand, so keyboard input such as a typed factor
        ' goes to the command line text box.
        KomutSatiriTextBox.Focus()

    End Sub

    Private Sub StartStretchCommand()
        ' Sets both command fields directly instead of calling SetCurrentCommand.
        lastCommand = "stretch"
        CurrentCommand = "stretch"

        If _selectionManager IsNot Nothing Then
            ' Any existing selection is dropped, because stretch picks its entities with its own
            ' crossing window.
            _selectionManager.Clear()
        End If
        stretchSelectedEntities.Clear()
        stretchOriginalEntities.Clear()

        ' Stage 1 is the window pick. CompleteStretchWindowSelection moves the command to stage 2,
        ' where the base point is picked.
        stretchStage = 1
        stretchBasePoint = PointF.Empty
        stretchWindowStart = PointF.Empty
        stretchWindowEnd = PointF.Empty
        isStretchSelecting = False
        PreviewEntity = Nothing

        IsDrawing = False
        IsEditing = False
        UpdateCommandUI()

        PanelCanvas.Cursor = Cursors.Cross
        PanelCanvas.Focus()
        PanelCanvas.Invalidate()

        KomutAdiToolStripStatusLabel1.Text = "Esnet - Esnetilecek nesneleri CROSSING penceresiyle seçin (sağ tık: Onayla)"
    End Sub

    Private Sub CompleteStretchWindowSelection()
        ' The drag size is measured in screen pixels, so a drag shorter than 3 pixels on both axes
        ' counts as a click at any zoom. The window is cleared and the user is asked to drag
        ' again.
        Dim s1 = WorldToScreen(stretchWindowStart)
        Dim s2 = WorldToScreen(stretchWindowEnd)
        If Math.Abs(s2.X - s1.X) < 3 AndAlso Math.Abs(s2.Y - s1.Y) < 3 Then
            isStretchSelecting = False
            stretchWindowStart = PointF.Empty
            stretchWindowEnd = PointF.Empty
            KomutAdiToolStripStatusLabel1.Text = "Esnet [1/3] - Pencereyi sürükleyip bırakın"
            PanelCanvas.Invalidate()
            Return
        End If

        ' The window is normalized with Min and Abs, so dragging in any direction gives the same
        ' world rectangle.
        Dim selectionRect As New RectangleF(
        Math.Min(stretchWindowStart.X, stretchWindowEnd.X), Math.Min(stretchWindowStart.Y, stretchWindowEnd.Y),
        Math.Abs(stretchWindowEnd.X - stretchWindowStart.X), Math.Abs(stretchWindowEnd.Y - stretchWindowStart.Y))


        stretchSelectedEntities.Clear()
        For Each ent As Entity In Entities
            ' A crossing test collects entities that touch the window as well as those fully
            ' inside it.
            If IsEntityInSelection(ent, selectionRect, "Crossing") Then
                stretchSelectedEntities.Add(ent)
            End If
        Next

        ' An empty window sends the user back to stage 1 and clears its corners. A window that
        ' found entities keeps its corners, because ApplyStretch rebuilds the rectangle from them.
        If stretchSelectedEntities.Count = 0 Then
            isStretchSelecting = False
            stretchWindowStart = PointF.Empty
            stretchWindowEnd = PointF.Empty
            KomutAdiToolStripStatusLabel1.Text = "Esnet [1/3] - Pencere boş, nesne bulunamadı. Tekrar sürükleyin."
            PanelCanvas.Invalidate()
            Return
        End If
        If _selectionManager IsNot Nothing Then
            ' The found entities are shown as the selection so the user can see what will be
            ' stretched.
            _selectionManager.SetEntities(stretchSelectedEntities, False)
        End If
        stretchStage = 2

        KomutAdiToolStripStatusLabel1.Text = $"Esnet [2/3] - {stretchSelectedEntities.Count} nesne seçili. Base point için tıklayın"
        PanelCanvas.Invalidate()
    End Sub

    Private Sub ApplyStretch(dx As Single, dy As Single)
        _selectionManager.PushPreviousSelection()

        ' Without any original entities there is nothing to stretch, so the command simply ends.
        If stretchOriginalEntities.Count = 0 Then
            ResetStretchCommand()
            ResetCommand()
            Return
        End If


        ' This rebuilds the same rectangle CompleteStretchWindowSelection used, from the stored
        ' window corners. The corners must therefore still be set when this method runs.
        Dim selectionRect As New RectangleF(
        Math.Min(stretchWindowStart.X, stretchWindowEnd.X), Math.Min(stretchWindowStart.Y, stretchWindowEnd.Y),
        Math.Abs(stretchWindowEnd.X - stretchWindowStart.X), Math.Abs(stretchWindowEnd.Y - stretchWindowStart.Y))


        Dim count As Integer = 0
        For Each ent As Entity In stretchOriginalEntities
            Dim matchedMainEnt As Entity = Nothing
            For i As Integer = 0 To Entities.Count - 1
                If Entities(i).GetCachedBoundingBox() = ent.GetCachedBoundingBox() Then
                End If
            Next
            ' Each original is matched to its live entity through FindEntityReference, and only
            ' the live entity is changed. An original that has no match is skipped.
            matchedMainEnt = FindEntityReference(ent)
            If matchedMainEnt Is Nothing Then Continue For
            Dim changed = StretchEntity(matchedMainEnt, selectionRect, dx, dy)
            ' The count only includes entities where at least one point actually moved.
            If changed Then count += 1
        Next


        SaveState()
        MarkSpatialGridDirty()
        PanelCanvas.Invalidate()

        KomutAdiToolStripStatusLabel1.Text = $"Esnet tamamlandı - {count} nesne etkilendi"


        ResetStretchCommand()
        ResetCommand()
    End Sub


    ''' <summary>
    ''' Relies on stretchOriginalEntities and stretchSelectedEntities being in the same order. The
    ''' item at position i in the first list maps to position i in the second. When the index is out
    ''' of range, Nothing is returned.
    ''' </summary>
    Private Function FindEntityReference(original As Entity) As Entity

        Dim idx = stretchOriginalEntities.IndexOf(original)
        If idx >= 0 AndAlso idx < stretchSelectedEntities.Count Then
            Return stretchSelectedEntities(idx)
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Moves by (dx,dy) only those defining points that lie inside selectionRect. Returns True if
    ''' anything moved. RectangleF.Contains includes the left and top edges and excludes the right
    ''' and bottom edges, so a point lying exactly on the far edge stays in place.
    ''' </summary>
    Private Function StretchEntity(ent As Entity, selectionRect As RectangleF,
                               dx As Single, dy As Single) As Boolean
        Dim changed As Boolean = False

        If TypeOf ent Is LineEntity Then
            Dim line As LineEntity = DirectCast(ent, LineEntity)
            If selectionRect.Contains(line.StartPoint) Then
                line.StartPoint = New PointF(line.StartPoint.X + dx, line.StartPoint.Y + dy)
                changed = True
            End If
            If selectionRect.Contains(line.EndPoint) Then
                line.EndPoint = New PointF(line.EndPoint.X + dx, line.EndPoint.Y + dy)
                changed = True
            End If

        ElseIf TypeOf ent Is CircleEntity Then
            Dim circle As CircleEntity = DirectCast(ent, CircleEntity)
            ' Circles and arcs move as a whole when their centre is inside the window. Their
            ' radius never changes here.
            If selectionRect.Contains(circle.CenterPoint) Then
                circle.CenterPoint = New PointF(circle.CenterPoint.X + dx, circle.CenterPoint.Y + dy)
                changed = True
            End If

        ElseIf TypeOf ent Is RectangleEntity Then
            Dim rect As RectangleEntity = DirectCast(ent, RectangleEntity)
            Dim p1 As New PointF(rect.WorldRect.Left, rect.WorldRect.Top)
            Dim p2 As New PointF(rect.WorldRect.Right, rect.WorldRect.Bottom)
            Dim p1Inside = selectionRect.Contains(p1)
            Dim p2Inside = selectionRect.Contains(p2)

            ' Each corner moves on its own. For example, rect (0,0,10,10) with only the corner
            ' (10,10) inside and dx=dy=5 becomes (0,0,15,15). When both corners are inside, the
            ' whole rectangle moves.
            If p1Inside Then p1 = New PointF(p1.X + dx, p1.Y + dy)
            If p2Inside Then p2 = New PointF(p2.X + dx, p2.Y + dy)

            If p1Inside OrElse p2Inside Then
                rect.WorldRect = New RectangleF(
                Math.Min(p1.X, p2.X), Math.Min(p1.Y, p2.Y),
                Math.Abs(p2.X - p1.X), Math.Abs(p2.Y - p1.Y))
                changed = True
            End If

        ElseIf TypeOf ent Is PolylineEntity Then
            Dim polyline As PolylineEntity = DirectCast(ent, PolylineEntity)
            For i As Integer = 0 To polyline.Points.Count - 1
                If selectionRect.Contains(polyline.Points(i)) Then
                    polyline.Points(i) = New PointF(polyline.Points(i).X + dx, polyline.Points(i).Y + dy)
                    changed = True
                End If
            Next

        ElseIf TypeOf ent Is MultilineEntity Then
            Dim multiline As MultilineEntity = DirectCast(ent, MultilineEntity)
            For i As Integer = 0 To multiline.Points.Count - 1
                If selectionRect.Contains(multiline.Points(i)) Then
                    multiline.Points(i) = New PointF(multiline.Points(i).X + dx, multiline.Points(i).Y + dy)
                    changed = True
                End If
            Next

        ElseIf TypeOf ent Is ArcEntity Then
            Dim arc As ArcEntity = DirectCast(ent, ArcEntity)
            If selectionRect.Contains(arc.CenterPoint) Then
                arc.CenterPoint = New PointF(arc.CenterPoint.X + dx, arc.CenterPoint.Y + dy)
                changed = True
            End If

        ElseIf TypeOf ent Is EllipseEntity Then
            Dim ellipse As EllipseEntity = DirectCast(ent, EllipseEntity)
            ' The axis end moves by the same offset as the centre, so the ellipse keeps its size
            ' and direction.
            If selectionRect.Contains(ellipse.CenterPoint) Then
                ellipse.CenterPoint = New PointF(ellipse.CenterPoint.X + dx, ellipse.CenterPoint.Y + dy)
                ellipse.MajorAxisEndPoint = New PointF(ellipse.MajorAxisEndPoint.X + dx, ellipse.MajorAxisEndPoint.Y + dy)
                changed = True
            End If

        ElseIf TypeOf ent Is SplineEntity Then
            Dim spline As SplineEntity = DirectCast(ent, SplineEntity)
            For i As Integer = 0 To spline.ControlPoints.Count - 1
                If selectionRect.Contains(spline.ControlPoints(i)) Then
                    spline.ControlPoints(i) = New PointF(spline.ControlPoints(i).X + dx, spline.ControlPoints(i).Y + dy)
                    changed = True
                End If
            Next

        ElseIf TypeOf ent Is TextEntity Then
            Dim txt As TextEntity = DirectCast(ent, TextEntity)
            If selectionRect.Contains(txt.Position) Then
                txt.Position = New PointF(txt.Position.X + dx, txt.Position.Y + dy)
                changed = True
            End If

        ElseIf TypeOf ent Is PointEntity Then
            Dim pt As PointEntity = DirectCast(ent, PointEntity)
            If selectionRect.Contains(pt.Position) Then
                pt.Position = New PointF(pt.Position.X + dx, pt.Position.Y + dy)
                changed = True
            End If

        ElseIf TypeOf ent Is LinearDimensionEntity Then
            Dim dim2 As LinearDimensionEntity = DirectCast(ent, LinearDimensionEntity)
            Dim startInside = selectionRect.Contains(dim2.StartPoint)
            Dim endInside = selectionRect.Contains(dim2.EndPoint)
            If startInside Then dim2.StartPoint = New PointF(dim2.StartPoint.X + dx, dim2.StartPoint.Y + dy)
            If endInside Then dim2.EndPoint = New PointF(dim2.EndPoint.X + dx, dim2.EndPoint.Y + dy)
            ' Only the anchor points move. Offsets and text height are kept, so the dimension
            ' follows its new endpoints.
            If startInside OrElse endInside Then
                changed = True
            End If

        ElseIf TypeOf ent Is AlignedDimensionEntity Then
            Dim [dim] As AlignedDimensionEntity = DirectCast(ent, AlignedDimensionEntity)
            Dim startInside = selectionRect.Contains([dim].ScreenStart)
            Dim endInside = selectionRect.Contains([dim].ScreenEnd)
            If startInside Then [dim].ScreenStart = New PointF([dim].ScreenStart.X + dx, [dim].ScreenStart.Y + dy)
            If endInside Then [dim].ScreenEnd = New PointF([dim].ScreenEnd.X + dx, [dim].ScreenEnd.Y + dy)
            If startInside OrElse endInside Then
                changed = True
            End If
        ElseIf TypeOf ent Is HatchEntity Then
            Dim hatch As HatchEntity = DirectCast(ent, HatchEntity)
            Dim allInside = True
            ' A hatch moves only when every point of its active loops is inside the window. Even
            ' one outside point leaves it unchanged.
            For Each pt As PointF In hatch.GetActiveLoops().SelectMany(Function(l) l)
                If Not selectionRect.Contains(pt) Then
                    allInside = False
                    Exit For
                End If
            Next
            If allInside Then
                hatch.TransformBoundary(Function(p) New PointF(p.X + dx, p.Y + dy))
                changed = True
            End If

        ElseIf TypeOf ent Is BlockReference Then
            Dim blockRef As BlockReference = DirectCast(ent, BlockReference)
            ' The insertion point decides whether the block reference moves.
            ' BlockManager.ShiftEntity then does the shift.
            If selectionRect.Contains(blockRef.InsertionPoint) Then
                ' A BlockEntity's own shapes move with its insertion point.
                BlockManager.ShiftEntity(blockRef, dx, dy)
                changed = True
            End If
        End If

        ' The bounds cache is cleared only for an entity that changed, so unchanged entities keep
        ' their cached boxes.
        If changed Then
            ent.InvalidateBoundsCache()
        End If

        Return changed
    End Function


    ''' <summary>
    ''' Returns every stretch field to idle. This also clears both parallel lists together, which
    ''' keeps FindEntityReference's index matching valid for the next run.
    ''' </summary>
    Private Sub ResetStretchCommand()
        stretchStage = 0
        stretchBasePoint = PointF.Empty
        stretchWindowStart = PointF.Empty
        stretchWindowEnd = PointF.Empty
        isStretchSelecting = False
        stretchSelectedEntities.Clear()
        stretchOriginalEntities.Clear()
        PreviewEntity = Nothing
    End Sub

    Private Sub BtnStrech_Click(sender As Object, e As EventArgs) Handles BtnStrech.Click

        ' StartStretchCommand focuses the canvas, and this handler then moves focus on to the
        ' command line text box.
        StartStretchCommand()
        KomutSatiriTextBox.Focus()

    End Sub

    Public Sub MoveSelectedEntitiesToLayer(layerName As String)
        ' A null or empty layer name, or an empty selection, returns at once without changing
        ' anything.
        If String.IsNullOrEmpty(layerName) Then
            Return
        End If

        If SelectedEntities.Count = 0 Then
            Return
        End If

        Dim movedCount As Integer = 0
        Dim lockedCount As Integer = 0

        For Each ent In SelectedEntities
            ' Entities already on the target layer are skipped, ignoring letter case, so they add
            ' to neither count.
            If String.Equals(ent.Layer, layerName, StringComparison.OrdinalIgnoreCase) Then
                Continue For
            End If

            ' Entities that LayerManagerRef will not allow to be selected are counted as locked
            ' and keep their layer.
            If Not LayerManagerRef.CanSelectEntity(ent) Then
                lockedCount += 1
                Continue For
            End If

            ent.Layer = layerName
            movedCount += 1
        Next

        ' State is saved and the status text is set only when at least one entity moved. When
        ' nothing moved, the status bar stays as it was.
        If movedCount > 0 Then
            SaveState()
            MarkSpatialGridDirty()
            OnSelectionChanged()
            PanelCanvas.Invalidate()

            Dim msg As String = $"{movedCount} nesne '{layerName}' katmanına taşındı"
            If lockedCount > 0 Then
                msg &= $" ({lockedCount} kilitli atlandı)"
            End If
            KomutAdiToolStripStatusLabel1.Text = msg
        End If
    End Sub


    Private Sub StartMatchPropCommand()
        lastCommand = "matchprop"
        ' Stage 1 waits for the source entity. matchPropSource and matchPropTargets are filled by
        ' canvas input before ApplyMatchProp runs.
        CurrentCommand = "matchprop"
        matchPropStage = 1
        matchPropSource = Nothing
        matchPropTargets.Clear()

        If _selectionManager IsNot Nothing Then
            _selectionManager.Clear()
        End If
        PreviewEntity = Nothing
        IsDrawing = False
        IsEditing = False

        UpdateCommandUI()
        PanelCanvas.Cursor = Cursors.Cross
        PanelCanvas.Focus()
        PanelCanvas.Invalidate()
        KomutAdiToolStripStatusLabel1.Text = "Özellik Eşle [Katman + Renk + Çizgi Tipi + Çizgi Kalınlığı + Açı] - Kaynak nesneyi seçin"
    End Sub

    Private Sub ResetMatchPropCommand()
        matchPropStage = 0
        matchPropSource = Nothing
        matchPropTargets.Clear()
    End Sub

    Private Sub ApplyMatchProp()
        ' A missing source or an empty target list ends the command without saving and without a
        ' status message.
        If matchPropSource Is Nothing OrElse matchPropTargets.Count = 0 Then
            ResetMatchPropCommand()
            ResetCommand()
            Return
        End If
        Dim appliedCount As Integer = 0
        Dim lockedSkipped As Integer = 0
        For Each target In matchPropTargets
            ' Locked targets are counted and skipped. Every other target takes the source's layer,
            ' color, line type, line weight and angle.
            If Not LayerManagerRef.CanSelectEntity(target) Then
                lockedSkipped += 1
                Continue For
            End If
            target.Layer = matchPropSource.Layer
            target.Color = matchPropSource.Color
            target.LineType = matchPropSource.LineType
            target.LineWeight = matchPropSource.LineWeight
            CopyAngleProperty(matchPropSource, target)
            target.InvalidateBoundsCache()
            appliedCount += 1
        Next
        ' A save only happens when at least one target changed. The status message, though, is
        ' always shown, even with a count of zero.
        If appliedCount > 0 Then
            SaveState()
            MarkSpatialGridDirty()
            PanelCanvas.Invalidate()
        End If
        Dim msg As String = $"Özellik Eşle - {appliedCount} nesneye özellik aktarıldı"
        If lockedSkipped > 0 Then
            msg &= $" ({lockedSkipped} kilitli atlandı)"
        End If
        KomutAdiToolStripStatusLabel1.Text = msg
        ResetMatchPropCommand()
        ResetCommand()
    End Sub


End Class
