' Two-line corner editing (fillet and chamfer), paste commit and cancel, copy and cut,
' whole-entity translation and ribbon handlers for the drawing form. A Start method prompts for
' the radius or distances, stores them in fields and sets the current command. Each following
' canvas click goes to the matching Perform method, which acts as a two-click state machine using
' filletFirstLine/chamferFirstLine and their pick points. The second click runs the Apply method,
' which edits Entities and then calls SaveState, MarkSpatialGridDirty and PanelCanvas.Invalidate.
' Copy and cut fill their clone lists and set clipboardSource, and CommitPaste reads back
' whichever list GetActiveClipboard chooses.
Imports System.Drawing
Imports System.Drawing.Drawing2D

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

#Region "Fillet Komutu"

    ''' <summary>
    ''' Starts a fillet and clears any half-finished first pick, so the next canvas click is treated
    ''' as the first line. The previous filletRadius is offered as the prompt default, so a radius
    ''' carries over between runs.
    ''' </summary>
    Private Sub StartFilletCommand()
        SetCurrentCommand("fillet")
        filletFirstLine = Nothing
        filletPickPoint1 = PointF.Empty
        SelectedEntities.Clear()

        Dim defaultR = filletRadius
        Dim r = PromptLengthFromUser("Fillet yarıçapı", defaultR)
        ' NaN comes back from a cancelled prompt. NaN and negative radii both end the command
        ' here, while a radius of 0 is accepted.
        If Single.IsNaN(r) OrElse r < 0 Then
            KomutAdiToolStripStatusLabel1.Text = "Fillet - Geçersiz yarıçap"
            ResetCommand()
            Return
        End If

        filletRadius = r
        KomutAdiToolStripStatusLabel1.Text = $"Fillet (R={r:F3}) - 1. çizgiyi seçin"
    End Sub

    ''' <summary>
    ''' The first click stores a line and its click point, and the second click completes the
    ''' fillet. Clicking anything that is not a LineEntity keeps the current stage and only updates
    ''' the status text.
    ''' </summary>
    Private Sub PerformFillet(clickPoint As PointF)
        If filletFirstLine Is Nothing Then
            Dim ent = SelectEntityAtPoint(clickPoint)
            If TypeOf ent Is LineEntity Then
                filletFirstLine = CType(ent, LineEntity)
                filletPickPoint1 = clickPoint
                KomutAdiToolStripStatusLabel1.Text = $"Fillet (R={filletRadius:F3}) - 2. çizgiyi seçin"
            Else
                KomutAdiToolStripStatusLabel1.Text = "Fillet - Lütfen bir çizgi seçin"
            End If
            Return
        End If

        Dim ent2 = SelectEntityAtPoint(clickPoint)
        ' Picking the same line twice would give no corner, so the second pick must be a different
        ' LineEntity. On failure the stored first line is kept and the user can click again.
        If TypeOf ent2 IsNot LineEntity OrElse ent2 Is filletFirstLine Then
            KomutAdiToolStripStatusLabel1.Text = "Fillet - Farklı bir çizgi seçin"
            Return
        End If

        Dim line2 = CType(ent2, LineEntity)
        ' The fields are cleared only after ApplyFillet, even when it rejects the pair (parallel
        ' or collinear). In that case the user must restart the command.
        ApplyFillet(filletFirstLine, line2, filletPickPoint1, clickPoint, filletRadius)

        filletFirstLine = Nothing
        filletPickPoint1 = PointF.Empty
        ResetCommand()
    End Sub

    ''' <summary>
    ''' The corner P comes from extending both lines, so they do not need to touch. From the angle θ
    ''' between the kept directions, the tangent points lie R/tan(θ/2) from P and the centre lies
    ''' R/sin(θ/2) along the bisector. Example: lines on the +X and +Y axes with R=2 give θ=90°,
    ''' T1=(2,0), T2=(0,2) and C=(2,2).
    ''' </summary>
    Private Sub ApplyFillet(line1 As LineEntity, line2 As LineEntity, pick1 As PointF, pick2 As PointF, radius As Single)
        Dim isect = GetLineLineInfiniteIntersection(line1.StartPoint, line1.EndPoint, line2.StartPoint, line2.EndPoint)
        If Not isect.HasValue Then
            KomutAdiToolStripStatusLabel1.Text = "Fillet - Çizgiler paralel, kesişim yok"
            Return
        End If
        Dim P = isect.Value
        ' Each direction points along its line from P toward its pick. The tangent points and the
        ' kept part of each line lie on that side.
        Dim u1 = GetUnitDirectionToward(P, line1.StartPoint, line1.EndPoint, pick1)
        Dim u2 = GetUnitDirectionToward(P, line2.StartPoint, line2.EndPoint, pick2)
        ' Both directions are unit vectors, so dot is cos θ. A value beyond ±0.9999 (about 0.8°)
        ' means the lines are nearly collinear and no finite fillet exists.
        Dim dot = u1.X * u2.X + u1.Y * u2.Y
        If dot > 0.9999F Then
            KomutAdiToolStripStatusLabel1.Text = "Fillet - Çizgiler aynı yönde"
            Return
        End If
        If dot < -0.9999F Then
            KomutAdiToolStripStatusLabel1.Text = "Fillet - Çizgiler zıt yönde (180°)"
            Return
        End If
        ' The clamp keeps Acos inside its domain when float rounding pushes dot slightly past ±1.
        Dim halfAngle = CSng(Math.Acos(Math.Max(-1.0, Math.Min(1.0, CDbl(dot))))) / 2.0F
        Dim tanHalf = CSng(Math.Tan(halfAngle))
        If tanHalf < 0.0001F Then
            KomutAdiToolStripStatusLabel1.Text = "Fillet - Açı çok küçük"
            Return
        End If
        ' tDist is the distance from P to each tangent point. With R=0 both tangent points and the
        ' centre fall on P, so the lines are trimmed to the sharp corner and a zero-radius arc is
        ' still added.
        Dim tDist = CSng(radius / tanHalf)
        Dim T1 = New PointF(P.X + u1.X * tDist, P.Y + u1.Y * tDist)
        Dim T2 = New PointF(P.X + u2.X * tDist, P.Y + u2.Y * tDist)
        ' u1+u2 points along the angle bisector into the corner, which is where the arc centre
        ' sits.
        Dim bX = u1.X + u2.X, bY = u1.Y + u2.Y
        Dim bLen = CSng(Math.Sqrt(bX * bX + bY * bY))
        If bLen < 0.0001F Then Return
        bX /= bLen : bY /= bLen
        Dim dC = radius / CSng(Math.Sin(halfAngle))
        Dim C = New PointF(P.X + bX * dC, P.Y + bY * dC)
        ' Angles are measured from C to each tangent point in degrees and normalised to 0–360. In
        ' the axis example, T1 gives 270 and T2 gives 180.
        Dim startAngle = CSng(Math.Atan2(T1.Y - C.Y, T1.X - C.X) * 180 / Math.PI)
        Dim endAngle = CSng(Math.Atan2(T2.Y - C.Y, T2.X - C.X) * 180 / Math.PI)
        If startAngle < 0 Then startAngle += 360
        If endAngle < 0 Then endAngle += 360
        ' sweep is measured counter-clockwise from startAngle to endAngle. In the example, 180−270
        ' = −90 becomes 270, which is more than 180, so the pair is swapped to start 180 and end
        ' 270. That choice keeps the minor 90° arc between the tangent points.
        Dim sweep = endAngle - startAngle
        If sweep < 0 Then sweep += 360
        Dim finalStart As Single, finalEnd As Single
        If sweep <= 180 Then
            finalStart = startAngle : finalEnd = endAngle
        Else
            finalStart = endAngle : finalEnd = startAngle
        End If
        Dim newLine1 = TrimLineToPoint(line1, P, pick1, T1)
        Dim newLine2 = TrimLineToPoint(line2, P, pick2, T2)
        ' The originals are removed before the trimmed copies are added. A trimmed line shorter
        ' than 0.0001 comes back as Nothing, so that line disappears entirely.
        Entities.Remove(line1) : Entities.Remove(line2)
        If newLine1 IsNot Nothing Then Entities.Add(newLine1)
        If newLine2 IsNot Nothing Then Entities.Add(newLine2)
        ' The arc copies layer, colour, line type and weight from the first picked line only.
        Dim arc As New ArcEntity(C, radius, finalStart, finalEnd) With {.Layer = line1.Layer, .Color = line1.Color, .LineType = line1.LineType, .LineWeight = line1.LineWeight}
        Entities.Add(arc)
        SaveState() : MarkSpatialGridDirty()
        PanelCanvas.Invalidate()
        KomutAdiToolStripStatusLabel1.Text = $"Fillet tamamlandı (R={radius:F3})"
    End Sub

    ''' <summary>
    ''' Returns the unit direction of segment s→e, flipped when the pick lies behind P. Example: a
    ''' line from (5,0) to (-5,0) with P=(0,0) and pick (3,0) gives d=(-10,0) and a dot of -30, so
    ''' it flips to (1,0). A zero-length line falls back to (1,0).
    ''' </summary>
    Private Function GetUnitDirectionToward(P As PointF, s As PointF, e As PointF, pick As PointF) As PointF
        Dim d1 = e.X - s.X, d2 = e.Y - s.Y
        If (pick.X - P.X) * d1 + (pick.Y - P.Y) * d2 < 0 Then d1 = -d1 : d2 = -d2
        Dim len = CSng(Math.Sqrt(d1 * d1 + d2 * d2))
        If len < 0.0001F Then Return New PointF(1, 0)
        Return New PointF(d1 / len, d2 / len)
    End Function

    ''' <summary>
    ''' Returns the unit vector from P toward whichever endpoint is closer to the pick. When that
    ''' endpoint coincides with P, it falls back to (1,0).
    ''' </summary>
    Private Function GetUnitDirectionAwayFrom(P As PointF, s As PointF, e As PointF, pick As PointF) As PointF
        Dim ds = CalculateDistance(pick, s), de = CalculateDistance(pick, e)
        Dim near = If(ds < de, s, e)
        Dim d1 = near.X - P.X, d2 = near.Y - P.Y
        Dim len = CSng(Math.Sqrt(d1 * d1 + d2 * d2))
        If len < 0.0001F Then Return New PointF(1, 0)
        Return New PointF(d1 / len, d2 / len)
    End Function

    Private Function TrimLineToPoint(line As LineEntity, P As PointF, pick As PointF, T As PointF) As LineEntity
        ' ds and de are how far each endpoint lies from P toward the pick; the lower one, on the
        ' corner side, is replaced by T.
        Dim ds = (line.StartPoint.X - P.X) * (pick.X - P.X) + (line.StartPoint.Y - P.Y) * (pick.Y - P.Y)
        Dim de = (line.EndPoint.X - P.X) * (pick.X - P.X) + (line.EndPoint.Y - P.Y) * (pick.Y - P.Y)
        Dim newS As PointF, newE As PointF
        ' Example: a line from (-3,0) to (10,0) with P=(0,0) and pick (6,0) gives ds=-18 and
        ' de=60, so the start becomes T and (10,0) is kept. A line that stops short of the corner,
        ' such as (2,0)-(10,0) with T=(1,0), is extended to T instead.
        If ds < de Then newS = T : newE = line.EndPoint Else newS = line.StartPoint : newE = T
        If CalculateDistance(newS, newE) < 0.0001F Then Return Nothing
        ' A new LineEntity is returned with the style copied, so the caller removes the original
        ' rather than editing it in place.
        Return New LineEntity(newS, newE) With {.Layer = line.Layer, .Color = line.Color, .LineType = line.LineType, .LineWeight = line.LineWeight}
    End Function

#End Region


#Region "Chamfer Komutu"

    ''' <summary>
    ''' Unlike the fillet, the command is set only after both distances are valid. The previous
    ''' chamfer distances are the prompt defaults.
    ''' </summary>
    Private Sub StartChamferCommand()
        chamferFirstLine = Nothing
        chamferPickPoint1 = PointF.Empty
        SelectedEntities.Clear()
        Dim d1 = PromptLengthFromUser("Chamfer 1. mesafe", chamferDistance1)
        ' Cancel returns NaN and ends the command before the second distance prompt.
        If Single.IsNaN(d1) OrElse d1 < 0 Then KomutAdiToolStripStatusLabel1.Text = "Chamfer iptal edildi" : Return
        Dim d2 = PromptLengthFromUser("Chamfer 2. mesafe", chamferDistance2)
        ' Cancelling the second prompt returns without a status message and leaves both stored
        ' distances unchanged.
        If Single.IsNaN(d2) OrElse d2 < 0 Then Return
        chamferDistance1 = d1 : chamferDistance2 = d2
        SetCurrentCommand("chamfer")
        KomutAdiToolStripStatusLabel1.Text = $"Chamfer ({d1:F3} / {d2:F3}) - 1. çizgiyi seçin"
        ' PanelCanvas gets focus here, but the menu and button handlers then move focus to
        ' KomutSatiriTextBox.
        PanelCanvas.Focus()
    End Sub

    ''' <summary>
    ''' Uses the same two-click flow as PerformFillet with the chamfer fields. The distances were
    ''' already fixed by StartChamferCommand.
    ''' </summary>
    Private Sub PerformChamfer(clickPoint As PointF)
        If chamferFirstLine Is Nothing Then
            Dim ent = SelectEntityAtPoint(clickPoint)
            If TypeOf ent Is LineEntity Then
                chamferFirstLine = CType(ent, LineEntity) : chamferPickPoint1 = clickPoint
                KomutAdiToolStripStatusLabel1.Text = "Chamfer - 2. çizgiyi seçin"
            Else
                KomutAdiToolStripStatusLabel1.Text = "Chamfer - Lütfen bir çizgi seçin"
            End If
            Return
        End If
        Dim ent2 = SelectEntityAtPoint(clickPoint)
        If TypeOf ent2 IsNot LineEntity OrElse ent2 Is chamferFirstLine Then KomutAdiToolStripStatusLabel1.Text = "Chamfer - Farklı bir çizgi seçin" : Return
        Dim line2 = CType(ent2, LineEntity)
        ApplyChamfer(chamferFirstLine, line2, chamferPickPoint1, clickPoint, chamferDistance1, chamferDistance2)
        chamferFirstLine = Nothing : chamferPickPoint1 = PointF.Empty
        ResetCommand()
    End Sub

    ''' <summary>
    ''' Chamfer: LineEntity sınıfı kullanıyor.
    ''' </summary>
    Private Sub ApplyChamfer(line1 As LineEntity, line2 As LineEntity, pick1 As PointF, pick2 As PointF, d1 As Single, d2 As Single)
        Dim isect = GetLineLineInfiniteIntersection(line1.StartPoint, line1.EndPoint, line2.StartPoint, line2.EndPoint)
        ' Only parallel (or zero-length) lines are rejected here. No angle checks are made as in
        ' ApplyFillet.
        If Not isect.HasValue Then KomutAdiToolStripStatusLabel1.Text = "Chamfer - Çizgiler paralel" : Return
        Dim P = isect.Value
        Dim u1 = GetUnitDirectionToward(P, line1.StartPoint, line1.EndPoint, pick1)
        Dim u2 = GetUnitDirectionToward(P, line2.StartPoint, line2.EndPoint, pick2)
        ' d1 is measured along the first picked line and d2 along the second, both from the corner
        ' P. Example: with the axis lines, d1=2 and d2=3 give T1=(2,0) and T2=(0,3), and the new
        ' segment joins them.
        Dim T1 = New PointF(P.X + u1.X * d1, P.Y + u1.Y * d1)
        Dim T2 = New PointF(P.X + u2.X * d2, P.Y + u2.Y * d2)
        Dim newLine1 = TrimLineAtPickSide(line1, P, pick1, T1)
        Dim newLine2 = TrimLineAtPickSide(line2, P, pick2, T2)
        Entities.Remove(line1) : Entities.Remove(line2)
        If newLine1 IsNot Nothing Then Entities.Add(newLine1)
        If newLine2 IsNot Nothing Then Entities.Add(newLine2)
        ' The chamfer segment takes its style from the first picked line.
        Dim chamferLine As New LineEntity(T1, T2) With {.Layer = line1.Layer, .Color = line1.Color, .LineType = line1.LineType, .LineWeight = line1.LineWeight}
        Entities.Add(chamferLine)
        SaveState() : MarkSpatialGridDirty() : PanelCanvas.Invalidate()
        KomutAdiToolStripStatusLabel1.Text = $"Chamfer tamamlandı ({d1:F3} / {d2:F3})"
    End Sub

    ''' <summary>Line trim — fillet ile aynı mantık.</summary>
    Private Function TrimLineAtPickSide(line As LineEntity, P As PointF, pick As PointF, T As PointF) As LineEntity
        Return TrimLineToPoint(line, P, pick, T)
    End Function

#End Region

#Region "Yardımcı Fonksiyonlar"

    Private Function GetLineLineInfiniteIntersection(p1 As PointF, p2 As PointF, p3 As PointF, p4 As PointF) As PointF?
        ' Sonsuz doğrular arasındaki kesişim noktasını hesapla
        Dim dx1 = p2.X - p1.X
        Dim dy1 = p2.Y - p1.Y
        Dim dx2 = p4.X - p3.X
        Dim dy2 = p4.Y - p3.Y

        ' denom is the 2D cross product of the two direction vectors. It is zero for parallel
        ' lines and also when either segment has zero length.
        Dim denom = dx1 * dy2 - dy1 * dx2

        ' Paralel doğrular için denominator sıfıra yakın olur
        If Math.Abs(denom) < 0.0000001F Then
            Return Nothing ' Paralel doğrular - kesişim yok
        End If

        ' t parametresi çizgi 1 üzerindeki konum
        Dim t = ((p3.X - p1.X) * dy2 - (p3.Y - p1.Y) * dx2) / denom

        ' Kesişim noktasını hesapla (p1 + t * (p2-p1))
        Dim intersectionX = p1.X + t * dx1
        Dim intersectionY = p1.Y + t * dy1

        Return New PointF(intersectionX, intersectionY)
    End Function

    ''' <summary>
    ''' The menu items and the ribbon buttons (BtnChamfer, BtnFillet) run the same start method and
    ''' then focus the command-line text box.
    ''' </summary>
    Private Sub ChamferToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ChamferToolStripMenuItem.Click
        StartChamferCommand()
        KomutSatiriTextBox.Focus()
    End Sub

    Private Sub FilletToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles FilletToolStripMenuItem.Click
        StartFilletCommand()
        KomutSatiriTextBox.Focus()
    End Sub

#End Region

#Region "Entity Bounds - Yapıştırma için"

    ''' <summary>
    ''' Returns the smallest Left and Top found over all cached bounding boxes.
    ''' </summary>
    Private Function GetEntitiesBottomLeft(ents As List(Of Entity)) As PointF
        ' An empty or Nothing list returns PointF.Empty, which cannot be told apart from a real
        ' corner at (0,0).
        If ents Is Nothing OrElse ents.Count = 0 Then Return PointF.Empty
        Dim minX As Single = Single.MaxValue
        Dim minY As Single = Single.MaxValue
        Dim valid = False

        For Each ent In ents
            If ent Is Nothing Then Continue For
            Dim bounds = ent.GetCachedBoundingBox()
            ' Only boxes with both width and height at zero or below are skipped. A horizontal or
            ' vertical line still counts, while a zero-size box such as a single point does not.
            If bounds.Width <= 0 AndAlso bounds.Height <= 0 Then Continue For

            minX = Math.Min(minX, bounds.Left)
            minY = Math.Min(minY, bounds.Top)
            valid = True
        Next

        If Not valid Then Return PointF.Empty
        Return New PointF(minX, minY)
    End Function

#End Region


#Region "Paste Commit / Cancel"

    ''' <summary>
    ''' Places the active clipboard so that pasteBasePoint lands on the release point, snapped first
    ''' when SnapEnabled. Example: base (10,10) and release (15,12) shift every clone by (5,2).
    ''' </summary>
    Private Sub CommitPaste(releasePoint As PointF)
        Dim activeClipboard As List(Of Entity) = GetActiveClipboard()
        If activeClipboard Is Nothing OrElse activeClipboard.Count = 0 Then
            ResetCommand()
            Return
        End If

        Dim targetPoint = releasePoint
        If SnapEnabled Then
            targetPoint = SnapPointWCS(releasePoint, Nothing)
        End If

        Dim deltaX = targetPoint.X - pasteBasePoint.X
        Dim deltaY = targetPoint.Y - pasteBasePoint.Y

        Dim newEntities As New List(Of Entity)()
        For Each original In activeClipboard
            ' Clones are moved and added, so the clipboard keeps its original positions and can
            ' be pasted again.
            Dim cloned = original.Clone()
            MoveEntityForPreview(cloned, deltaX, deltaY)
            ' The bounds cache is reset after the move, before the clone goes into Entities, so
            ' later hit tests and grid rebuilds see the new position.
            cloned.InvalidateBoundsCache()
            Entities.Add(cloned)
            newEntities.Add(cloned)
        Next

        If _selectionManager IsNot Nothing Then
            ' The pasted clones become the current selection, so a following move or delete acts
            ' on them.
            _selectionManager.SetEntities(newEntities, False)
        End If

        ' Preview state is cleared before SaveState, so only the committed entities are recorded.
        pastePreviewEntities.Clear()
        PreviewEntity = Nothing
        pasteBasePoint = PointF.Empty
        SaveState()
        MarkSpatialGridDirty()
        PanelCanvas.Invalidate()

        ResetCommand()
        KomutAdiToolStripStatusLabel1.Text = $"{newEntities.Count} nesne yapıştırıldı"
    End Sub

    ''' <summary>
    ''' Performs the same preview cleanup as CommitPaste, but adds nothing and does not call
    ''' SaveState.
    ''' </summary>
    Private Sub CancelPaste()
        pastePreviewEntities.Clear()
        PreviewEntity = Nothing
        pasteBasePoint = PointF.Empty
        ResetCommand()
        PanelCanvas.Invalidate()
        KomutAdiToolStripStatusLabel1.Text = "Yapıştırma iptal edildi"
    End Sub

    ''' <summary>
    ''' The list named by clipboardSource wins when it has entries. Otherwise cut entities are
    ''' preferred over copied ones, and Nothing means both lists are empty, which CommitPaste
    ''' handles by ending the command.
    ''' </summary>
    Private Function GetActiveClipboard() As List(Of Entity)
        Select Case clipboardSource
            Case ClipboardSourceType.Cut
                If cutEntities.Count > 0 Then Return cutEntities
            Case ClipboardSourceType.Copy
                If CopiedEntities.Count > 0 Then Return CopiedEntities
        End Select
        If cutEntities.Count > 0 Then
            Return cutEntities
        ElseIf CopiedEntities.Count > 0 Then
            Return CopiedEntities
        Else
            Return Nothing
        End If
    End Function

#End Region

#Region "Ribbon Blok / Snap / Parallel Ref Handlers"

    Private Sub BlokYapToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles BlokYapToolStripMenuItem.Click
        If SelectedEntities.Count = 0 Then
            MessageBox.Show("Blok oluşturmak için nesneleri seçin.", "Bilgi", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        ' The block's base point is the selection centre. The same point is passed when replacing
        ' the selection, so the reference lines up with the geometry it replaces.
        Dim basePoint = CalculateSelectionCenter()
        Dim blockName = BlockManager.CreateBlockFromSelection(SelectedEntities.ToList(), basePoint)
        ReplaceSelectionWithBlockReference(blockName, basePoint)
        KomutAdiToolStripStatusLabel1.Text = $"Blok oluşturuldu: {blockName}"
    End Sub

    Private Sub ChkBx_Kesisim_CheckedChanged(sender As Object, e As EventArgs) Handles ChkBx_Kesisim.CheckedChanged
        ' Only the flag is changed, followed by a repaint so snap markers reflect the new setting
        ' at once.
        SnapIntersectionEnabled = ChkBx_Kesisim.Checked
        If PanelCanvas IsNot Nothing Then PanelCanvas.Invalidate()
    End Sub

    Private Sub ChkBx_Perpendicular_CheckedChanged(sender As Object, e As EventArgs) Handles ChkBx_Perpendicular.CheckedChanged
        SnapPerpendicularEnabled = ChkBx_Perpendicular.Checked
        If PanelCanvas IsNot Nothing Then PanelCanvas.Invalidate()
    End Sub

    ''' <summary>
    ''' Projects onto the segment itself, not the infinite line. Example: the segment (0,0)-(10,0)
    ''' and point (4,3) give t=0.4 and (4,0), while point (12,3) gives t=1.2 and Nothing. A
    ''' degenerate segment also returns Nothing.
    ''' </summary>
    Private Function ProjectPointOnLine(point As PointF, lineStart As PointF, lineEnd As PointF) As PointF?
        Dim dx = lineEnd.X - lineStart.X
        Dim dy = lineEnd.Y - lineStart.Y
        Dim lenSq = dx * dx + dy * dy
        If lenSq < 0.0000001F Then Return Nothing
        Dim t = ((point.X - lineStart.X) * dx + (point.Y - lineStart.Y) * dy) / lenSq
        If t < 0 OrElse t > 1 Then Return Nothing
        Return New PointF(lineStart.X + t * dx, lineStart.Y + t * dy)
    End Function

    Private Sub Btn_ParallelRef_Click(sender As Object, e As EventArgs) Handles Btn_ParallelRef.Click
        ' The same button turns the mode off when it is active or still selecting.
        If _parallelRefActive OrElse _parallelRefSelecting Then
            DeactivateParallelRefMode("Paralel Referans modu KAPATILDI.")
            Return
        End If

        If Not IsDrawing Then
            KomutAdiToolStripStatusLabel1.Text = "Paralel Referans - Önce çizim başlatın ve başlangıç noktasını tıklayın"
            Return
        End If

        Dim cmd = CurrentCommand.ToLower()
        If cmd <> "line" AndAlso cmd <> "polyline" AndAlso cmd <> "multiline" Then
            KomutAdiToolStripStatusLabel1.Text = "Paralel Referans - Sadece line/polyline/multiline için"
            Return
        End If

        Dim basePt As PointF = PointF.Empty
        ' For a line, the base is the start of the rubber-band preview. For a polyline or
        ' multiline, it is the last point placed, so at least one point must have been clicked.
        If cmd = "line" AndAlso TypeOf PreviewEntity Is LineEntity Then
            basePt = CType(PreviewEntity, LineEntity).StartPoint
        ElseIf (cmd = "polyline" OrElse cmd = "multiline") AndAlso polylinePoints.Count > 0 Then
            basePt = polylinePoints(polylinePoints.Count - 1)
        Else
            KomutAdiToolStripStatusLabel1.Text = "Paralel Referans - Önce başlangıç noktasını tıklayın"
            Return
        End If

        ActivateParallelRefMode(basePt)
    End Sub

#End Region

#Region "Rotate/Mirror/Chamfer/Fillet/Copy/Cut Region Handlers"

    ''' <summary>
    ''' Returns the unit vector from p1 to p2. Coincident points return (1,0) instead of dividing by
    ''' zero.
    ''' </summary>
    Private Function GetUnitDirection(p1 As PointF, p2 As PointF) As PointF
        Dim dx = p2.X - p1.X
        Dim dy = p2.Y - p1.Y
        Dim len = CSng(Math.Sqrt(dx * dx + dy * dy))
        If len < 0.0001F Then Return New PointF(1, 0)
        Return New PointF(dx / len, dy / len)
    End Function

    ''' <summary>
    ''' Expects a unit direction, so dot is the distance along the ray. Points behind the base are
    ''' clamped to it; example: base (0,0), direction (1,0) and point (-3,4) give (0,0).
    ''' </summary>
    Private Function ProjectOnRay(basePt As PointF, direction As PointF, point As PointF) As PointF
        Dim ux = direction.X, uy = direction.Y
        Dim dot = (point.X - basePt.X) * ux + (point.Y - basePt.Y) * uy
        If dot < 0 Then dot = 0
        Return New PointF(basePt.X + dot * ux, basePt.Y + dot * uy)
    End Function

    ''' <summary>
    ''' Translates an entity in place by one branch per concrete type. A type with no branch is left
    ''' unmoved, and its bounds cache is still invalidated.
    ''' </summary>
    Private Sub ShiftEntitySafe(ent As Entity, deltaX As Single, deltaY As Single)
        If TypeOf ent Is LineEntity Then
            Dim le = CType(ent, LineEntity)
            le.StartPoint = New PointF(le.StartPoint.X + deltaX, le.StartPoint.Y + deltaY)
            le.EndPoint = New PointF(le.EndPoint.X + deltaX, le.EndPoint.Y + deltaY)
        ElseIf TypeOf ent Is CircleEntity Then
            Dim ce = CType(ent, CircleEntity)
            ce.CenterPoint = New PointF(ce.CenterPoint.X + deltaX, ce.CenterPoint.Y + deltaY)
        ElseIf TypeOf ent Is ArcEntity Then
            Dim ae = CType(ent, ArcEntity)
            ' Only the centre moves, since radius and angles are unchanged by translation.
            ae.CenterPoint = New PointF(ae.CenterPoint.X + deltaX, ae.CenterPoint.Y + deltaY)
        ElseIf TypeOf ent Is RectangleEntity Then
            Dim re = CType(ent, RectangleEntity)
            ' The rectangle is rebuilt with the same width and height, so only its origin shifts.
            re.WorldRect = New RectangleF(re.WorldRect.X + deltaX, re.WorldRect.Y + deltaY, re.WorldRect.Width, re.WorldRect.Height)
        ElseIf TypeOf ent Is PolylineEntity Then
            Dim pe = CType(ent, PolylineEntity)
            For i = 0 To pe.Points.Count - 1
                pe.Points(i) = New PointF(pe.Points(i).X + deltaX, pe.Points(i).Y + deltaY)
            Next
        ElseIf TypeOf ent Is MultilineEntity Then
            Dim ml = CType(ent, MultilineEntity)
            For i = 0 To ml.Points.Count - 1
                ml.Points(i) = New PointF(ml.Points(i).X + deltaX, ml.Points(i).Y + deltaY)
            Next
        ElseIf TypeOf ent Is TextEntity Then
            Dim te = CType(ent, TextEntity)
            te.Position = New PointF(te.Position.X + deltaX, te.Position.Y + deltaY)
        ElseIf TypeOf ent Is LinearDimensionEntity Then
            Dim ld = CType(ent, LinearDimensionEntity)
            ld.StartPoint = New PointF(ld.StartPoint.X + deltaX, ld.StartPoint.Y + deltaY)
            ld.EndPoint = New PointF(ld.EndPoint.X + deltaX, ld.EndPoint.Y + deltaY)
        ElseIf TypeOf ent Is AlignedDimensionEntity Then
            Dim ad = CType(ent, AlignedDimensionEntity)
            ad.ScreenStart = New PointF(ad.ScreenStart.X + deltaX, ad.ScreenStart.Y + deltaY)
            ad.ScreenEnd = New PointF(ad.ScreenEnd.X + deltaX, ad.ScreenEnd.Y + deltaY)
        ElseIf TypeOf ent Is AngularDimensionEntity Then
            Dim ang = CType(ent, AngularDimensionEntity)
            ang.VertexPoint = New PointF(ang.VertexPoint.X + deltaX, ang.VertexPoint.Y + deltaY)
            ang.Ray1Point = New PointF(ang.Ray1Point.X + deltaX, ang.Ray1Point.Y + deltaY)
            ang.Ray2Point = New PointF(ang.Ray2Point.X + deltaX, ang.Ray2Point.Y + deltaY)
            If ang.TextPositionOverride.HasValue Then
                ' The text override is shifted only when one is set. Without an override, the text
                ' position stays whatever the entity derives from its points.
                ang.TextPositionOverride = New PointF(ang.TextPositionOverride.Value.X + deltaX, ang.TextPositionOverride.Value.Y + deltaY)
            End If
        ElseIf TypeOf ent Is HatchEntity Then
            Dim h = CType(ent, HatchEntity)
            h.TransformBoundary(Function(p) New PointF(p.X + deltaX, p.Y + deltaY))
        ElseIf TypeOf ent Is PointEntity Then
            Dim pte = CType(ent, PointEntity)
            pte.Position = New PointF(pte.Position.X + deltaX, pte.Position.Y + deltaY)
        ElseIf TypeOf ent Is EllipseEntity Then
            Dim el = CType(ent, EllipseEntity)
            el.CenterPoint = New PointF(el.CenterPoint.X + deltaX, el.CenterPoint.Y + deltaY)
            ' MajorAxisEndPoint is shifted like the centre, so it is handled as an absolute point.
            el.MajorAxisEndPoint = New PointF(el.MajorAxisEndPoint.X + deltaX, el.MajorAxisEndPoint.Y + deltaY)
        ElseIf TypeOf ent Is SplineEntity Then
            Dim sp = CType(ent, SplineEntity)
            For i = 0 To sp.ControlPoints.Count - 1
                sp.ControlPoints(i) = New PointF(sp.ControlPoints(i).X + deltaX, sp.ControlPoints(i).Y + deltaY)
            Next
        ElseIf TypeOf ent Is BlockReference Then
            Dim br = CType(ent, BlockReference)
            br.InsertionPoint = New PointF(br.InsertionPoint.X + deltaX, br.InsertionPoint.Y + deltaY)
        End If
        ' Runs for every entity so that cached bounds never keep the old position.
        ent.InvalidateBoundsCache()
    End Sub

    Private Sub BtnRotate_Click(sender As Object, e As EventArgs) Handles BtnRotate.Click
        StartRotateCommand()
    End Sub

    Private Sub BtnMirror_Click(sender As Object, e As EventArgs) Handles BtnMirror.Click
        StartMirrorCommand()
    End Sub

    Private Sub BtnChamfer_Click(sender As Object, e As EventArgs) Handles BtnChamfer.Click
        StartChamferCommand()
        KomutSatiriTextBox.Focus()
    End Sub

    Private Sub BtnFillet_Click(sender As Object, e As EventArgs) Handles BtnFillet.Click
        StartFilletCommand()
        KomutSatiriTextBox.Focus()
    End Sub

    Private Sub BtnExtend_Click(sender As Object, e As EventArgs) Handles BtnExtend.Click
        StartExtendCommand()
    End Sub

    Private Sub BtnCopy_Click(sender As Object, e As EventArgs) Handles BtnCopy.Click
        If SelectedEntities.Count > 0 Then
            ' Copying replaces the previous copy list. The clones are taken now, so later edits to
            ' the originals do not change what gets pasted.
            CopiedEntities.Clear()
            For Each ent In SelectedEntities
                CopiedEntities.Add(ent.Clone())
            Next
            clipboardSource = ClipboardSourceType.Copy
            KomutAdiToolStripStatusLabel1.Text = $"{CopiedEntities.Count} nesne kopyalandı (Ctrl+V ile yapıştır)"
            PanelCanvas.Invalidate()
        Else
            ' With nothing selected, a "copy" selection command starts instead, and
            ' clipboardSource is already set to Copy for when it finishes.
            SetCurrentCommand("copy")
            SelectedEntities.Clear()
            KomutAdiToolStripStatusLabel1.Text = "Kopyala - Nesneleri seçin (pencere veya tıklama), onay için sağ tık / Enter"
            PanelCanvas.Focus()
            clipboardSource = ClipboardSourceType.Copy
        End If
    End Sub

    Private Sub BtnCut_Click(sender As Object, e As EventArgs) Handles BtnCut.Click
        If SelectedEntities.Count = 0 Then
            KomutAdiToolStripStatusLabel1.Text = "Kesilecek nesne yok"
            Return
        End If
        ' Clones are taken before the originals are removed. A new cut replaces any earlier cut
        ' list.
        cutEntities.Clear()
        For Each ent In SelectedEntities
            cutEntities.Add(ent.Clone())
        Next
        For Each ent In SelectedEntities
            Entities.Remove(ent)
        Next
        If _selectionManager IsNot Nothing Then
            _selectionManager.Clear()
        End If
        ' SaveState runs after removal so the stored state no longer has the cut entities.
        ' OnSelectionChanged follows the selection manager clear so listeners see the empty
        ' selection.
        SaveState()
        MarkSpatialGridDirty()
        PanelCanvas.Invalidate()
        OnSelectionChanged()
        clipboardSource = ClipboardSourceType.Cut
        KomutAdiToolStripStatusLabel1.Text = $"{cutEntities.Count} nesne kesildi (Ctrl+V ile yapıştır)"
    End Sub

#End Region

End Class
