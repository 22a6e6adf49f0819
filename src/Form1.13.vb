' Computes the points where pairs of drawing entities meet, and manages the form's active-command
' state. CalculateIntersectionBetweenEntities breaks block references into their parts. It sends
' each supported type pair to a geometry helper and swaps the arguments for mirrored pairs, so
' each helper handles one ordering. SetCurrentCommand and ResetCommand call each other: issuing
' the active command again resets it through ResetCommand, which clears per-command fields and
' then switches to the empty command. UpdateCommandUI runs inside SetCurrentCommand to set the
' status text and cursor, and later blocks there can overwrite both.
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.Text.Encodings.Web
Imports System.Text.Json
Imports System.Text.Unicode
Imports WelveZa.Commands

Imports System.Windows.Forms.VisualStyles.VisualStyleElement
Imports Microsoft.VisualBasic.ApplicationServices

Partial Public Class Form1


    ''' <summary>
    ''' Gathers every point returned by the helpers for this pair, so a block reference contributes
    ''' the points of all its exploded parts, and points found more than once by different parts
    ''' stay in the list.
    ''' </summary>
    Private Function CalculateIntersectionBetweenEntities(ent1 As Entity, ent2 As Entity) As List(Of PointF)
        Dim intersectionPoints As New List(Of PointF)

        ' A Nothing on either side gives the empty list instead of an exception.
        If ent1 Is Nothing OrElse ent2 Is Nothing Then Return intersectionPoints

        ' if one is a block reference, explode it
        If TypeOf ent1 Is BlockReference Then
            Dim blockRef1 As BlockReference = DirectCast(ent1, BlockReference)
            Dim explodedEnts1 As List(Of Entity) = blockRef1.Explode()
            if explodedEnts1 IsNot Nothing AndAlso explodedEnts1.Count > 0 Then
                For i As Integer = 0 To explodedEnts1.Count - 1
                    Dim subEnt As Entity = explodedEnts1(i)
                    If subEnt IsNot Nothing Then
                        intersectionPoints.AddRange(CalculateIntersectionBetweenEntities(subEnt, ent2))
                    End If
                Next
            End If
            Return intersectionPoints
        end If
        ' Runs only when ent1 is not a block, and mirrors the branch above with the recursion on
        ' the second argument.
        If TypeOf ent2 Is BlockReference Then
            Dim blockRef2 As BlockReference = DirectCast(ent2, BlockReference)
            Dim explodedEnts2 As List(Of Entity) = blockRef2.Explode()
            if explodedEnts2 IsNot Nothing AndAlso explodedEnts2.Count > 0 Then
                For i As Integer = 0 To explodedEnts2.Count - 1
                    Dim subEnt As Entity = explodedEnts2(i)
                    If subEnt IsNot Nothing Then
                        intersectionPoints.AddRange(CalculateIntersectionBetweenEntities(ent1, subEnt))
                    End If
                Next
            End If
            Return intersectionPoints
        End If

        ' Only these orderings are computed directly. Any pair not matched here or by the swaps
        ' below, such as circle with polyline or polyline with rectangle, falls through and
        ' returns an empty list.
        If TypeOf ent1 Is LineEntity AndAlso TypeOf ent2 Is LineEntity Then
            Dim l1 As LineEntity = DirectCast(ent1, LineEntity)
            Dim l2 As LineEntity = DirectCast(ent2, LineEntity)
            Dim intersection As PointF? = GetLineLineIntersection(l1.StartPoint, l1.EndPoint, l2.StartPoint, l2.EndPoint)
            If intersection.HasValue Then intersectionPoints.Add(intersection.Value)

        ElseIf TypeOf ent1 Is LineEntity AndAlso TypeOf ent2 Is CircleEntity Then
            Dim l As LineEntity = DirectCast(ent1, LineEntity)
            Dim c As CircleEntity = DirectCast(ent2, CircleEntity)
            intersectionPoints.AddRange(GetLineCircleIntersections(l.StartPoint, l.EndPoint, c.CenterPoint, c.Radius))

        ElseIf TypeOf ent1 Is LineEntity AndAlso TypeOf ent2 Is RectangleEntity Then
            Dim l As LineEntity = DirectCast(ent1, LineEntity)
            Dim rectEnt As RectangleEntity = DirectCast(ent2, RectangleEntity)
            intersectionPoints.AddRange(GetLineRectangleIntersections(l.StartPoint, l.EndPoint, rectEnt))

        ElseIf TypeOf ent1 Is CircleEntity AndAlso TypeOf ent2 Is CircleEntity Then
            Dim c1 As CircleEntity = DirectCast(ent1, CircleEntity)
            Dim c2 As CircleEntity = DirectCast(ent2, CircleEntity)
            intersectionPoints.AddRange(GetCircleCircleIntersections(c1.CenterPoint, c1.Radius, c2.CenterPoint, c2.Radius))

        ElseIf TypeOf ent1 Is LineEntity AndAlso TypeOf ent2 Is PolylineEntity Then
            Dim line As LineEntity = DirectCast(ent1, LineEntity)
            Dim pLine As PolylineEntity = DirectCast(ent2, PolylineEntity)
            intersectionPoints.AddRange(GetLinePolylineIntersections(line.StartPoint, line.EndPoint, pLine))

        ElseIf TypeOf ent1 Is PolylineEntity AndAlso TypeOf ent2 Is PolylineEntity Then
            Dim p1 As PolylineEntity = DirectCast(ent1, PolylineEntity)
            Dim p2 As PolylineEntity = DirectCast(ent2, PolylineEntity)
            intersectionPoints.AddRange(GetPolylinePolylineIntersections(p1, p2))

        ElseIf TypeOf ent1 Is CircleEntity AndAlso TypeOf ent2 Is RectangleEntity Then
            Dim c As CircleEntity = DirectCast(ent1, CircleEntity)
            Dim rectEnt As RectangleEntity = DirectCast(ent2, RectangleEntity)
            intersectionPoints.AddRange(GetCircleRectangleIntersections(c, rectEnt))

        ElseIf TypeOf ent1 Is RectangleEntity AndAlso TypeOf ent2 Is RectangleEntity Then
            Dim r1 As RectangleEntity = DirectCast(ent1, RectangleEntity)
            Dim r2 As RectangleEntity = DirectCast(ent2, RectangleEntity)
            intersectionPoints.AddRange(GetRectangleRectangleIntersections(r1, r2))

        ElseIf TypeOf ent2 Is LineEntity AndAlso TypeOf ent1 Is CircleEntity Then
            ' Swapping puts the line or circle first, so the recursive call always lands in one of
            ' the direct branches above and never swaps again.
            Return CalculateIntersectionBetweenEntities(ent2, ent1)
        ElseIf TypeOf ent2 Is LineEntity AndAlso TypeOf ent1 Is RectangleEntity Then
            Return CalculateIntersectionBetweenEntities(ent2, ent1)
        ElseIf TypeOf ent2 Is LineEntity AndAlso TypeOf ent1 Is PolylineEntity Then
            Return CalculateIntersectionBetweenEntities(ent2, ent1)
        ElseIf TypeOf ent2 Is CircleEntity AndAlso TypeOf ent1 Is RectangleEntity Then
            Return CalculateIntersectionBetweenEntities(ent2, ent1)
        End If

        Return intersectionPoints
    End Function
    ' Helper functions for specific intersections
    Private Function GetLineCircleIntersections(lineStart As PointF, lineEnd As PointF, center As PointF, radius As Single) As List(Of PointF)
        ' Writes the segment as S + t·(E − S) and puts it into |P − C|² = r², which gives a·t² +
        ' b·t + c = 0. For example, a segment from (0,0) to (10,0) and a circle at (5,0) with
        ' radius 2 give a = 100, b = −100, c = 21 and discriminant 1600. That yields t = 0.7 and t
        ' = 0.3, so the points are (7,0) and (3,0).
        Dim points As New List(Of PointF)()

        Dim dx As Single = lineEnd.X - lineStart.X
        Dim dy As Single = lineEnd.Y - lineStart.Y
        Dim a As Single = dx * dx + dy * dy
        Dim b As Single = 2 * (dx * (lineStart.X - center.X) + dy * (lineStart.Y - center.Y))
        Dim c As Single = (lineStart.X - center.X) * (lineStart.X - center.X) +
                         (lineStart.Y - center.Y) * (lineStart.Y - center.Y) - radius * radius

        ' A negative discriminant means the infinite line misses the circle, so the list stays
        ' empty.
        Dim discriminant As Single = b * b - 4 * a * c

        If discriminant >= 0 Then
            Dim t1 As Single = (-b + CSng(Math.Sqrt(discriminant))) / (2 * a)
            Dim t2 As Single = (-b - CSng(Math.Sqrt(discriminant))) / (2 * a)

            ' A root outside [0,1] lies on the line's extension past the segment's ends and is
            ' dropped, so a segment lying wholly inside the circle returns no points.
            If t1 >= 0 AndAlso t1 <= 1 Then
                points.Add(New PointF(lineStart.X + t1 * dx, lineStart.Y + t1 * dy))
            End If

            If t2 >= 0 AndAlso t2 <= 1 Then
                points.Add(New PointF(lineStart.X + t2 * dx, lineStart.Y + t2 * dy))
            End If
        End If

        Return points
    End Function

    Private Function GetLineRectangleIntersections(lineStart As PointF, lineEnd As PointF, rectEntity As RectangleEntity) As List(Of PointF)
        ' Tests the segment against the four edges of WorldRect, using the same segment–segment
        ' routine as the line–line case.
        Dim points As New List(Of PointF)()

        Dim rectLeft As Single = rectEntity.WorldRect.X
        Dim rectTop As Single = rectEntity.WorldRect.Y
        Dim rectRight As Single = rectEntity.WorldRect.X + rectEntity.WorldRect.Width
        Dim rectBottom As Single = rectEntity.WorldRect.Y + rectEntity.WorldRect.Height

        ' Edges run along Y, along X + Width, along Y + Height and along X, built from the two
        ' opposite corners of WorldRect.
        Dim rectLines = New List(Of (PointF, PointF)) From {
        (New PointF(rectLeft, rectTop), New PointF(rectRight, rectTop)),
        (New PointF(rectRight, rectTop), New PointF(rectRight, rectBottom)),
        (New PointF(rectLeft, rectBottom), New PointF(rectRight, rectBottom)),
        (New PointF(rectLeft, rectTop), New PointF(rectLeft, rectBottom))
    }

        For Each lineSegment In rectLines
            Dim intersection As PointF? = GetLineLineIntersection(lineStart, lineEnd, lineSegment.Item1, lineSegment.Item2)
            ' The exact-equality check drops a point another edge already returned with identical
            ' coordinates, such as a corner shared by two edges.
            If intersection.HasValue AndAlso Not points.Contains(intersection.Value) Then
                points.Add(intersection.Value)
            End If
        Next

        Return points
    End Function

    ''' <summary>
    ''' Copies the selection manager's window state into the form's own fields. When no window is
    ''' being dragged, the corners are reset to PointF.Empty but SelectionWindowMode keeps its last
    ''' value.
    ''' </summary>
    Private Sub SyncWindowStateFromManager()
        If _selectionManager Is Nothing Then Return

        If Not _selectionManager.IsWindowSelecting Then
            IsWindowSelecting = False
            SelectionWindowStart = PointF.Empty
            SelectionWindowEnd = PointF.Empty
        Else
            SelectionWindowStart = _selectionManager.WindowStart
            SelectionWindowEnd = _selectionManager.WindowEnd
            IsWindowSelecting = _selectionManager.IsWindowSelecting
            SelectionWindowMode = _selectionManager.WindowMode
        End If
    End Sub
    ''' <summary>
    ''' SetCurrentCommand runs first, so the status text set here replaces the one it wrote, and the
    ''' manager's selection is cleared after the command switch.
    ''' </summary>
    Private Sub PencereIleSecToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles PencereIleSecToolStripMenuItem.Click
        SetCurrentCommand("windowselect")
        _selectionManager.Clear()
        SelectionWindowMode = "Window"
        KomutAdiToolStripStatusLabel1.Text = "Pencere ile seç"

    End Sub

    ''' <summary>
    ''' Same sequence as the window-select handler, but with crossing mode and its own status text.
    ''' </summary>
    Private Sub TemasliSecToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles TemasliSecToolStripMenuItem.Click
        SetCurrentCommand("crossingselect")
        _selectionManager.Clear()
        SelectionWindowMode = "Crossing"
        KomutAdiToolStripStatusLabel1.Text = "Temaslı pencere ile seç"

    End Sub
    ''' <summary>
    ''' Matching is on the lowercased command, so the command name's case does not matter. Unknown
    ''' commands show their raw name. The cursor depends only on whether a command is active:
    ''' default when CurrentCommand is empty, crosshair otherwise.
    ''' </summary>
    Private Sub UpdateCommandUI()
        Select Case CurrentCommand.ToLower()
            Case "line"
                KomutAdiToolStripStatusLabel1.Text = "Komut: Çizgi - Başlangıç noktasını belirleyin"

            Case "circle"
                KomutAdiToolStripStatusLabel1.Text = "Komut: Daire - Merkez noktasını belirleyin"

            Case "rectangle"
                KomutAdiToolStripStatusLabel1.Text = "Komut: Dikdörtgen - İlk köşeyi belirleyin"

            Case "polyline"
                KomutAdiToolStripStatusLabel1.Text = "Komut: Polyline - İlk noktayı belirleyin"
            Case "multiline"
                KomutAdiToolStripStatusLabel1.Text = "Komut: Multiline - İlk noktayı belirleyin"
            Case "select"
                KomutAdiToolStripStatusLabel1.Text = "Komut: Seçim - Nesneleri seçin"
            Case "move"
                KomutAdiToolStripStatusLabel1.Text = "Komut: Taşı - Nesne seçin"
            Case "rotate"
                KomutAdiToolStripStatusLabel1.Text = "Komut: Döndür - Nesne seçin"
            Case "mirror"
                KomutAdiToolStripStatusLabel1.Text = "Komut: Aynala - Nesne seçin"
            Case "copy"
                KomutAdiToolStripStatusLabel1.Text = "Komut: Kopyala - Nesne seçin"
            Case "scale"
                KomutAdiToolStripStatusLabel1.Text = "Komut: Ölçekle - Nesne seçin"


            Case ""
                KomutAdiToolStripStatusLabel1.Text = "Komut: Hazır"

            Case Else
                KomutAdiToolStripStatusLabel1.Text = $"Komut: {CurrentCommand}"
        End Select
        PanelCanvas.Cursor = If(String.IsNullOrEmpty(CurrentCommand), Cursors.Default, Cursors.Cross)
    End Sub

    ''' <summary>
    ''' Dimension stages and the zoom sub-command flag are cleared before the early return, so they
    ''' are reset even when no command is running.
    ''' </summary>
    Public Sub ResetCommand()

        _zoomSubCommandActive = False
        dimLinearStage = 0
        dimLinearStart = PointF.Empty
        dimLinearEnd = PointF.Empty
        dimAlignedStage = 0
        dimAlignedStart = PointF.Empty
        dimAlignedEnd = PointF.Empty
        ' With no command, no drawing in progress and no preview, only the cursor is reset and the
        ' rest of the state is left as it is.
        If String.IsNullOrEmpty(CurrentCommand) AndAlso Not IsDrawing AndAlso PreviewEntity Is Nothing Then
            PanelCanvas.Cursor = Cursors.Default
            Return
        End If

        ' Current command'a özel işlemler
        If CurrentCommand = "zoomwindow" Then
            IsDrawing = False
            zoomWindowStart = PointF.Empty
            zoomWindowEnd = PointF.Empty
        End If

        _inHatchIgnoreIslands = False
        PanelCanvas.Cursor = Cursors.Default
        IsDrawing = False
        PreviewEntity = Nothing
        ' The nested SetCurrentCommand("") does not loop back into a full reset. If a command was
        ' active, the empty string differs from it. If none was, IsDrawing and PreviewEntity are
        ' already cleared, so the inner ResetCommand takes the early return.
        SetCurrentCommand("")
        polylinePoints.Clear()
        copyBaseStage = 0
        copyBasePoint = PointF.Empty
        copySourceEntities.Clear()
        copyPreviewList.Clear()
        offsetFirstStage = True
        isOffsetPreviewActive = False
        arcStage = 0
        arcCenter = PointF.Empty
        arcRadius = 0
        arcStartAngle = 0
        isTrimCuttingStage = False
        If _polygonCmd IsNot Nothing Then _polygonCmd.Reset()
        _polygonHasCenter = False
        _polygonCenter = PointF.Empty
        _polygonStage = 0
        mirrorStage = 0
        mirrorFirstPoint = PointF.Empty
        mirrorSecondPoint = PointF.Empty
        mirrorAxisPoint1 = PointF.Empty
        mirrorAxisPoint2 = PointF.Empty
        mirrorAxisLine = Nothing
        mirrorAxisLinePreview = Nothing
        mirrorOriginalEntities.Clear()
        scaleStage = 0
        scaleBasePoint = PointF.Empty
        scaleMode = "factor"
        scaleRefPoint1 = PointF.Empty
        scaleRefPoint2 = PointF.Empty
        scaleRefDistance = 0.0F
        scaleOriginalEntities.Clear()

        stretchStage = 0
        stretchBasePoint = PointF.Empty
        stretchWindowStart = PointF.Empty
        stretchWindowEnd = PointF.Empty
        isStretchSelecting = False
        stretchSelectedEntities.Clear()
        stretchOriginalEntities.Clear()
        ResetDimContinueState()

        If dynamicInputForm IsNot Nothing Then
            dynamicInputForm.Hide()
            dynamicInputForm.ClearAllLocks()
            dynamicInputForm.ResetPositionLock()
        End If
        ClearAllLocks() ' Kilitlileri temizle
        pastePreviewEntities.Clear()
        pasteBasePoint = PointF.Empty
        ' Parallel-reference mode is torn down only when one of its flags or its source is set.
        ' The perpendicular-reference check below follows the same rule.
        If _parallelRefActive OrElse _parallelRefSelecting OrElse _parallelRefSource IsNot Nothing Then
            DeactivateParallelRefMode("")
        End If
        If _perpRefActive OrElse _perpRefSelecting OrElse _perpRefSource IsNot Nothing Then
            DeactivatePerpendicularRefMode("")
        End If
        If BtnDikreferans IsNot Nothing Then
            BtnDikreferans.BackColor = SystemColors.Control
        End If
        ' The command line is focused and selected here, and its text is cleared further down, so
        ' it ends up empty and ready for typing.
        KomutSatiriTextBox.Focus()
        KomutSatiriTextBox.SelectAll()
        ResetMatchPropCommand()
        rotateStage = 0
        rotateRefPoint = PointF.Empty
        ResetBreakCommand()
        ResetDivideCommand()

        ' Komut adını temizle
        CurrentCommand = String.Empty
        divideStage = 0
        divideTarget = Nothing
        dividePickPoint = Nothing
        ' Komut satırını temizle
        KomutSatiriTextBox.Clear()
        ' Canvas'ı güncelle
        PanelCanvas.Invalidate()

    End Sub

    ''' <summary>
    ''' cmd must not be Nothing, because it is lowercased unconditionally further down. Each call
    ''' clears the drawing, preview, polyline, editing and window-selection state before switching,
    ''' so every command starts from a clean slate.
    ''' </summary>
    Public Sub SetCurrentCommand(cmd As String)
        If Not String.IsNullOrEmpty(cmd) Then
            ' lastCommand keeps its previous value when cmd is empty, pan or zoomwindow, so only
            ' other commands replace it.
            Select Case cmd.ToLower()
                Case "pan", "zoomwindow"
                Case Else
                    lastCommand = cmd
            End Select
        End If

        ' Issuing the active command again first runs the full ResetCommand, which ends with
        ' CurrentCommand empty, and the lines below then restart the same command from scratch.
        If CurrentCommand = cmd Then
            ResetCommand()
        End If
        offsetFirstStage = True
        isOffsetPreviewActive = False
        CurrentCommand = cmd
        IsDrawing = False
        PreviewEntity = Nothing
        polylinePoints.Clear()
        IsEditing = False
        IsWindowSelecting = False
        If _selectionManager IsNot Nothing Then _selectionManager.ResetWindow()
        If _parallelRefActive OrElse _parallelRefSelecting OrElse _parallelRefSource IsNot Nothing Then
            DeactivateParallelRefMode("")
        End If
        If _perpRefActive OrElse _perpRefSelecting OrElse _perpRefSource IsNot Nothing Then
            DeactivatePerpendicularRefMode("")
        End If
        ' Order matters: UpdateCommandUI sets a first status text and cursor, and each later block
        ' here runs after it and can overwrite them.
        UpdateCommandUI() ' <--- cursor ve status burada ayarlanıyor
        KomutSatiriTextBox.Focus()
        KomutSatiriTextBox.SelectAll()
        If cmd.ToLower() = "text" Then
            KomutAdiToolStripStatusLabel1.Text = "Metin - Çizim alanında bir noktaya tıklayın"
        End If
        If cmd.ToLower() = "line" Then
            KomutAdiToolStripStatusLabel1.Text = "Çizgi - Başlangıç noktasını belirleyin"
            PanelCanvas.Cursor = Cursors.Cross
        End If

        ' Switches on CurrentCommand, which now equals cmd. For "line", the cursor set just above
        ' is replaced again by this block.
        Select Case CurrentCommand.ToLower()
            Case ""
                CreateCustomCursor()
            Case "line", "circle", "rectangle", "polyline", "multiline", "arc", "text", "point", "hatch", "inhatch", "dimlinear", "dimaligned", "dimangular", "dimcontinue", "polygon"
                CreateDrawingCursor()
            Case "move"
                PanelCanvas.Cursor = Cursors.SizeAll
            Case "rotate"
                PanelCanvas.Cursor = Cursors.SizeWE
            Case "zoom"
                PanelCanvas.Cursor = Cursors.SizeNS
            Case "pan"
                PanelCanvas.Cursor = Cursors.Hand
            Case Else
                CreateCustomCursor()
        End Select

        ' Runs last, so for the selection, break and divide commands this status text is the one
        ' left showing.
        Select Case cmd.ToLower()
            Case "select"
                CreateCustomCursor()
                KomutAdiToolStripStatusLabel1.Text = "Seçim - Nesneleri seçin veya pencere oluşturun"

            Case "windowselect"
                CreateCustomCursor()
                KomutAdiToolStripStatusLabel1.Text = "Pencere ile Seç - Sol->Sağ: Tam içindekiler"
                SelectionWindowMode = "Window"

            Case "crossingselect"
                CreateCustomCursor()
                KomutAdiToolStripStatusLabel1.Text = "Temaslı Seç - Sağ->Sol: Değenler"
                SelectionWindowMode = "Crossing"
            Case "break"
                CreateCustomCursor()
                KomutAdiToolStripStatusLabel1.Text = "Böl (Break) - Bölünecek nesneyi seçin"
            Case "divide"
                CreateCustomCursor()
                KomutAdiToolStripStatusLabel1.Text = "Eşit Böl (Divide) - Bölünecek nesneyi seçin"
        End Select

    End Sub
    ''' <summary>
    ''' Euclidean distance: from (0,0) to (3,4) gives sqrt(9 + 16) = 5.
    ''' </summary>
    Public Function CalculateDistance(p1 As PointF, p2 As PointF) As Single

        Return CSng(Math.Sqrt(Math.Pow(p2.X - p1.X, 2) + Math.Pow(p2.Y - p1.Y, 2)))
    End Function
    ''' <summary>
    ''' Any units value outside the five listed gives the generic label "unit".
    ''' </summary>
    Private Function GetUnitAbbreviation() As String
        Select Case currentUnits
            Case DrawingUnits.Millimeters
                Return "mm"
            Case DrawingUnits.Centimeters
                Return "cm"
            Case DrawingUnits.Meters
                Return "m"
            Case DrawingUnits.Inches
                Return "in"
            Case DrawingUnits.Feet
                Return "ft"
            Case Else
                Return "unit"
        End Select
    End Function
    ''' <summary>
    ''' Hit-tests against the segment, not the infinite line. The point is projected onto the
    ''' segment and the projection parameter is clamped to [0,1]. A zero-length segment falls back
    ''' to the distance from its start point.
    ''' </summary>
    Private Function IsPointNearLine(point As PointF, lineStart As PointF, lineEnd As PointF, tolerance As Single) As Boolean
        Dim lineVec As New PointF(lineEnd.X - lineStart.X, lineEnd.Y - lineStart.Y)
        Dim pointVec As New PointF(point.X - lineStart.X, point.Y - lineStart.Y)
        Dim lineLengthSquared As Single = lineVec.X * lineVec.X + lineVec.Y * lineVec.Y

        If lineLengthSquared = 0 Then Return CalculateDistance(point, lineStart) <= tolerance

        ' For example, a segment from (0,0) to (10,0) and point (15,2) give t = 150/100 = 1.5,
        ' which is clamped to 1. The projection is then (10,0) and the distance is about 5.39.
        ' With a tolerance of 3 this returns False, although the distance to the infinite line is
        ' only 2.
        Dim t As Single = (pointVec.X * lineVec.X + pointVec.Y * lineVec.Y) / lineLengthSquared
        t = Math.Max(0.0F, Math.Min(1.0F, t))
        Dim projection As New PointF(lineStart.X + t * lineVec.X, lineStart.Y + t * lineVec.Y)
        Return CalculateDistance(point, projection) <= tolerance
    End Function

End Class
