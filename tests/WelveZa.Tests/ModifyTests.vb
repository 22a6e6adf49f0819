''' <summary>Modify jobs (Değiştir menu), each driven as a user does: typed command, clicks, keys, dialogs.</summary>
Public Class ModifyTests

    ''' <summary>
    ''' Builds a LineEntity from (x1, y1) to (x2, y2), so each test can state its geometry as four
    ''' numbers.
    ''' </summary>
    Private Shared Function Line(x1 As Single, y1 As Single, x2 As Single, y2 As Single) As LineEntity
        Return New LineEntity(New PointF(x1, y1), New PointF(x2, y2))
    End Function

    ''' <summary>
    ''' Reads the form's private _selectionManager field through the GetField helper; the DirectCast
    ''' throws if that field holds any other type.
    ''' </summary>
    Private Shared Function Selection(f As Form1) As SelectionManager
        Return DirectCast(GetField(f, "_selectionManager"), SelectionManager)
    End Function

    <Fact>
    Public Sub MoveShiftsTheSelectionFromBaseToTarget()
        Dim f = NewForm()
        Try
            Add(f, Line(0, 0, 1, 0))
            Click(f, New PointF(0.5F, 0))
            Type(f, "move")
            Click(f, New PointF(0, 0))
            Click(f, New PointF(0.3F, 0.7F))
            Dim m = f.Entities.OfType(Of LineEntity)().Single()
            Near(New PointF(0.3F, 0.7F), m.StartPoint, 0.01F)
            Near(New PointF(1.3F, 0.7F), m.EndPoint, 0.01F)
        Finally
            Close(f)
        End Try
    End Sub

    <Fact>
    Public Sub CopyBaseLeavesTheOriginalAndPlacesACopy()
        Dim f = NewForm()
        Try
            Add(f, Line(0, 0, 1, 0))
            Click(f, New PointF(0.5F, 0))
            Type(f, "cb")
            Click(f, New PointF(0, 0))
            Click(f, New PointF(0, 1))
            Dim lines = f.Entities.OfType(Of LineEntity)().ToList()
            Assert.Equal(2, lines.Count)
            Near(New PointF(0, 0), lines(0).StartPoint, 0.01F)
            Near(New PointF(1, 1), lines(1).EndPoint, 0.01F)
        Finally
            Close(f)
        End Try
    End Sub

    <Fact>
    Public Sub RotateTurnsTheSelectionByTheTypedAngle()
        Dim f = NewForm()
        Try
            Add(f, Line(0, 0, 1, 0))
            Click(f, New PointF(0.5F, 0))
            Type(f, "ro")
            Click(f, New PointF(0, 0))
            Type(f, "90")
            Near(New PointF(0, 1), f.Entities.OfType(Of LineEntity)().Single().EndPoint, 0.01F)
        Finally
            Close(f)
        End Try
    End Sub

    <Fact>
    Public Sub MirrorAddsAMirroredCopyAcrossTheClickedAxis()
        Dim f = NewForm()
        Try
            Add(f, Line(0.2F, 0, 1, 0.5F))
            Click(f, New PointF(0.6F, 0.25F))
            Type(f, "mi")
            Click(f, New PointF(0, -1))
            Click(f, New PointF(0, 1))
            Dim lines = f.Entities.OfType(Of LineEntity)().ToList()
            Assert.Equal(2, lines.Count)
            Near(New PointF(-0.2F, 0), lines(1).StartPoint, 0.01F)
            Near(New PointF(-1, 0.5F), lines(1).EndPoint, 0.01F)
        Finally
            Close(f)
        End Try
    End Sub

    <Fact>
    Public Sub OffsetCopiesTheLineToTheClickedSideAtTheTypedDistance()
        Dim f = NewForm()
        Try
            Add(f, Line(0, 0, 1, 0))
            Type(f, "o")
            Click(f, New PointF(0.5F, 0))
            PressKey(f, Keys.Enter)
            ' seen collects what came up while the side was clicked; exactly one entry is
            ' expected, so only the distance is asked.
            Dim seen = Answering(Reply("0.25"), Sub() Click(f, New PointF(0.5F, 0.5F)))
            Assert.Single(seen)
            Dim lines = f.Entities.OfType(Of LineEntity)().ToList()
            Assert.Equal(2, lines.Count)
            Near(New PointF(0, 0.25F), lines(1).StartPoint, 0.01F)
        Finally
            Close(f)
        End Try
    End Sub

    <Fact>
    Public Sub ScaleTakesAFactorAReferenceOrARatio()
        Dim f = NewForm()
        Try
            Add(f, Line(0, 0, 1, 0))
            ' factor
            Click(f, New PointF(0.5F, 0))
            Type(f, "sc")
            Click(f, New PointF(0, 0))
            Type(f, "2")
            ' A factor of 2 about base (0,0) takes the end (1,0) to (2,0).
            Near(New PointF(2, 0), f.Entities.OfType(Of LineEntity)().Single().EndPoint, 0.01F)
            ' Reference: base, then two points on one ray from it; the factor is their distance ratio
            Type(f, "sc")
            Click(f, New PointF(0, 0))
            Type(f, "r")
            Click(f, New PointF(1, 0))
            Click(f, New PointF(0.5F, 0))
            ' The reference points (1,0) and (0.5,0) are 1 and 0.5 from the base, so the factor is
            ' 0.5 and the end goes from (2,0) back to (1,0).
            Near(New PointF(1, 0), f.Entities.OfType(Of LineEntity)().Single().EndPoint, 0.01F)
            ' Ratio a/b scales by b/a
            Type(f, "sc")
            Click(f, New PointF(0, 0))
            Type(f, "o")
            Type(f, "1/3")
            ' "1/3" is read as a/b = 1/3, so the factor is b/a = 3 and the end goes from (1,0) to
            ' (3,0).
            Near(New PointF(3, 0), f.Entities.OfType(Of LineEntity)().Single().EndPoint, 0.01F)
        Finally
            Close(f)
        End Try
    End Sub

    <Fact>
    Public Sub StretchMovesOnlyThePointsInsideTheWindow()
        Dim f = NewForm()
        Try
            Add(f, Line(0, 0, 1, 0))
            Type(f, "str")
            Drag(f, New PointF(0.8F, -0.2F), New PointF(1.2F, 0.2F))
            Click(f, New PointF(1, 0))
            Click(f, New PointF(1.5F, 0.5F))
            Dim l = f.Entities.OfType(Of LineEntity)().Single()
            Near(New PointF(0, 0), l.StartPoint, 0.01F)
            Near(New PointF(1.5F, 0.5F), l.EndPoint, 0.01F)
        Finally
            Close(f)
        End Try
    End Sub

    <Fact>
    Public Sub TrimCutsTheClickedPieceAtTheCrossing()
        Dim f = NewForm()
        Try
            Add(f, Line(-1, 0, 1, 0))
            Add(f, Line(0, -1, 0, 1))
            Type(f, "tr")
            Click(f, New PointF(0.5F, 0))
            ' The exact test Y = 0 is enough to pick the horizontal line, because the vertical
            ' line's ends sit at y = -1 and y = 1.
            Dim horizontal = f.Entities.OfType(Of LineEntity)().Where(Function(x) x.StartPoint.Y = 0 AndAlso x.EndPoint.Y = 0).Single()
            Near(New PointF(-1, 0), horizontal.StartPoint, 0.01F)
            Near(New PointF(0, 0), horizontal.EndPoint, 0.01F)
            Assert.Equal(2, f.Entities.Count)
        Finally
            Close(f)
        End Try
    End Sub

    <Fact>
    Public Sub ExtendRunsTheTargetLineToTheBoundary()
        Dim f = NewForm()
        Try
            Add(f, Line(2, -1, 2, 1))
            Add(f, Line(0, 0, 1, 0))
            Type(f, "ex")
            Click(f, New PointF(2, 0.5F))
            Click(f, New PointF(0.8F, 0))
            ' The boundary starts at y = -1, so StartPoint.Y = 0 leaves only the target line.
            Dim target = f.Entities.OfType(Of LineEntity)().Where(Function(x) x.StartPoint.Y = 0).Single()
            Near(New PointF(2, 0), target.EndPoint, 0.01F)
        Finally
            Close(f)
        End Try
    End Sub

    <Fact>
    Public Sub FilletRoundsTheCornerWithTheTypedRadius()
        Dim f = NewForm()
        Try
            ' The lines stop short of their corner (1.2, 0); each is picked away from it, on the part to keep
            Add(f, Line(0, 0, 1, 0))
            Add(f, Line(1.2F, 0.2F, 1.2F, 1.2F))
            Assert.Single(Answering(Reply("0.5"), Sub() Type(f, "f")))
            Click(f, New PointF(0.3F, 0))
            Click(f, New PointF(1.2F, 1.0F))
            Dim arc = f.Entities.OfType(Of ArcEntity)().Single()
            Near(New PointF(0.7F, 0.5F), arc.CenterPoint, 0.01F)
            Assert.Equal(0.5F, arc.Radius, 3)
            Dim lines = f.Entities.OfType(Of LineEntity)().ToList()
            Near(New PointF(0, 0), lines(0).StartPoint, 0.01F)
            Near(New PointF(0.7F, 0), lines(0).EndPoint, 0.01F)
            Near(New PointF(1.2F, 0.5F), lines(1).StartPoint, 0.01F)
            Near(New PointF(1.2F, 1.2F), lines(1).EndPoint, 0.01F)
        Finally
            Close(f)
        End Try
    End Sub

    <Fact>
    Public Sub ChamferCutsTheCornerAtTheTypedDistances()
        Dim f = NewForm()
        Try
            Add(f, Line(0, 0, 1, 0))
            Add(f, Line(0, 0, 0, 1))
            ' Cancel at the first distance ends the command
            Assert.Single(Answering(Sub(d) Press(d, "Cancel"), Sub() Type(f, "cha")))
            Assert.Equal("", GetField(f, "CurrentCommand"))
            ' one question per distance
            Assert.Equal(2, Answering(Reply("0.2", "0.3"), Sub() Type(f, "cha")).Count)
            ' The horizontal line is picked first, so it gets the 0.2 distance.
            Click(f, New PointF(0.3F, 0))
            Click(f, New PointF(0, 0.4F))
            ' The horizontal start moves to (0.2,0) and the vertical start to (0,0.3). The bevel
            ' joining those two points is appended third.
            Dim lines = f.Entities.OfType(Of LineEntity)().ToList()
            Assert.Equal(3, lines.Count)
            Near(New PointF(0.2F, 0), lines(0).StartPoint, 0.01F)
            Near(New PointF(0, 0.3F), lines(1).StartPoint, 0.01F)
            Near(New PointF(0.2F, 0), lines(2).StartPoint, 0.01F)
            Near(New PointF(0, 0.3F), lines(2).EndPoint, 0.01F)
        Finally
            Close(f)
        End Try
    End Sub

    <Fact>
    Public Sub ExplodeSplitsARectangleIntoItsFourSides()
        Dim f = NewForm()
        Try
            Add(f, New RectangleEntity(New RectangleF(0, 0, 1, 0.5F)))
            Click(f, New PointF(0.5F, 0))
            Type(f, "x")
            ' Four lines make up the whole drawing, so the rectangle itself has been replaced
            ' rather than kept.
            Assert.Equal(4, f.Entities.OfType(Of LineEntity)().Count())
            Assert.Equal(4, f.Entities.Count)
        Finally
            Close(f)
        End Try
    End Sub

    <Fact>
    Public Sub ExplodeKeepsMultilineTextLinesWhereTheyWereDrawn()
        Dim f = NewForm()
        Try
            Add(f, New MTextEntity(New PointF(0, 10), "a" & vbLf & "b") With {.Alignment = TextEntity.TextAlignment.TopLeft, .TextHeight = 1, .LineSpacingFactor = 1})
            ' Calls the private select-all routine directly, so no pick point on the text is
            ' needed.
            CallPrivate(f, "SelectAllEntities")
            Type(f, "explode")
            Assert.Equal({9.0F, 8.0F}, f.Entities.OfType(Of TextEntity)().Select(Function(t) t.Position.Y))
            ' a block's own shapes, whatever base point it was read with
            Dim blk = Add(f, New BlockEntity() With {.BlockName = "B", .BlockBasePoint = New PointF(1, 1), .Layer = "0"})
            blk.Entities.Add(Line(2, 2, 3, 2))
            ' The part at (2,2)-(3,2) comes out at (2,2) even though the block's base point is
            ' (1,1), so Explode does not shift the shapes by the base point.
            Dim piece = DirectCast(blk.Explode().Single(), LineEntity)
            Near(New PointF(2, 2), piece.StartPoint)
        Finally
            Close(f)
        End Try
    End Sub

    <Fact>
    Public Sub EraseRemovesTheSelectionByTypedCommandOrDeleteKey()
        Dim f = NewForm()
        Try
            Add(f, Line(0, 0, 1, 0))
            Dim kept = Add(f, Line(0, 1, 1, 1))
            Type(f, "e")
            Assert.Equal("Sil - Önce nesne seçin", Status(f))
            Click(f, New PointF(0.5F, 0))
            Type(f, "e")
            Assert.Same(kept, f.Entities.Single())
            Click(f, New PointF(0.5F, 1))
            ' The Delete key erases the selection just as the typed command does.
            PressKey(f, Keys.Delete)
            Assert.Empty(f.Entities)
        Finally
            Close(f)
        End Try
    End Sub

    <Fact>
    Public Sub BreakRemovesThePartBetweenTwoPoints()
        Dim f = NewForm()
        Try
            Add(f, Line(0, 0, 2, 0))
            Type(f, "br")
            Click(f, New PointF(1, 0))
            Click(f, New PointF(0.5F, 0))
            Click(f, New PointF(1.5F, 0))
            Dim parts = f.Entities.OfType(Of LineEntity)().ToList()
            Assert.Equal(2, parts.Count)
            Near(New PointF(0.5F, 0), parts(0).EndPoint, 0.01F)
            Near(New PointF(1.5F, 0), parts(1).StartPoint, 0.01F)
        Finally
            Close(f)
        End Try
    End Sub

    <Fact>
    Public Sub BreakAtPointSplitsTheLineWhereClicked()
        Dim f = NewForm()
        Try
            Add(f, Line(0, 0, 2, 0))
            Type(f, "bap")
            Click(f, New PointF(0.5F, 0))
            Dim parts = f.Entities.OfType(Of LineEntity)().ToList()
            Assert.Equal(2, parts.Count)
            Near(New PointF(0.5F, 0), parts(0).EndPoint, 0.01F)
            Near(New PointF(0.5F, 0), parts(1).StartPoint, 0.01F)
        Finally
            Close(f)
        End Try
    End Sub

    <Fact>
    Public Sub DivideMarksEqualPartsWithPoints()
        Dim f = NewForm()
        Try
            Add(f, Line(0, 0, 2, 0))
            Type(f, "div")
            Click(f, New PointF(0.3F, 0))
            Type(f, "1")
            Assert.Empty(f.Entities.OfType(Of PointEntity)())
            Type(f, "4")
            ' The points are sorted by X, because the order they were added in is not checked.
            Dim pts = f.Entities.OfType(Of PointEntity)().Select(Function(p) p.Position.X).OrderBy(Function(x) x).ToList()
            Assert.Equal(3, pts.Count)
            Assert.Equal(0.5F, pts(0), 3)
            Assert.Equal(1.5F, pts(2), 3)
        Finally
            Close(f)
        End Try
    End Sub

    <Fact>
    Public Sub MatchPropertiesCopiesTheSourceStyleToTheTargets()
        Dim f = NewForm()
        Try
            Dim src = Add(f, New LineEntity(New PointF(0, 0), New PointF(1, 0)) With {.Color = "Red", .LineType = "Dash"})
            Dim dst = Add(f, Line(0, 1, 1, 1))
            Type(f, "mp")
            Click(f, New PointF(0.5F, 0))
            Click(f, New PointF(0.5F, 1))
            PressKey(f, Keys.Enter)
            Assert.Equal("Red", dst.Color)
            Assert.Equal("Dash", dst.LineType)
        Finally
            Close(f)
        End Try
    End Sub

    <Fact>
    Public Sub FindAndReplaceChangesTheFoundText()
        Dim f = NewForm()
        Try
            Dim t = Add(f, New TextEntity(New PointF(0, 0), "Kat 1 plan"))
            Add(f, New TextEntity(New PointF(0, 1), "Çatı"))
            Type(f, "bul")
            Dim dlg = DirectCast(GetField(f, "_bulDegistirFormu"), BulDegistirFormu)
            ' The lowercase "kat 1" still finds "Kat 1 plan", so the search ignores case. "Çatı"
            ' does not match, so there is one result.
            DirectCast(GetField(dlg, "TxtFind"), TextBox).Text = "kat 1"
            Assert.Equal(1, DirectCast(GetField(dlg, "LstResults"), ListBox).Items.Count)
            DirectCast(GetField(dlg, "TxtReplace"), TextBox).Text = "Zemin"
            ' Only the matched span is replaced and the rest of the text is kept, which gives
            ' "Zemin plan".
            DirectCast(GetField(dlg, "BtnReplaceOne"), Button).PerformClick()
            Assert.Equal("Zemin plan", t.TextString)
            dlg.Close()
        Finally
            Close(f)
        End Try
    End Sub

    <Fact>
    Public Sub DoubleClickOnTextEditsIt()
        Dim f = NewForm()
        Try
            Dim t = Add(f, New TextEntity(New PointF(0, 0), "Eski"))
            ' (0.05,0) lies just right of the text's insertion point. It is turned into screen
            ' pixels so the handler can hit-test the text.
            Dim s = f.WorldToScreen(New PointF(0.05F, 0))
            Dim e As New MouseEventArgs(MouseButtons.Left, 2, CInt(s.X), CInt(s.Y), 0)
            ' The double-click handler is called directly with a click count of 2. The single
            ' question it brings up is answered with the new text.
            Dim seen = Answering(Reply("Yeni"), Sub() CallPrivate(f, "PanelCanvas_MouseDoubleClick", GetField(f, "PanelCanvas"), e))
            Assert.Single(seen)
            Assert.Equal("Yeni", t.TextString)
        Finally
            Close(f)
        End Try
    End Sub

    <Fact>
    Public Sub ContextMenuBringsTheSelectedEntityToTheFront()
        Dim f = NewForm()
        Try
            Dim first = Add(f, Line(0, 0, 1, 0))
            Add(f, Line(0, 1, 1, 1))
            Click(f, New PointF(0.5F, 0))
            Click(f, New PointF(0.5F, 0), MouseButtons.Right)
            Dim menu = ShownContextMenu()
            menu.Items.OfType(Of ToolStripMenuItem)().Single(Function(i) i.Text = "En Öne Getir").PerformClick()
            menu.Close()
            ' After the item is clicked, the first line has moved to the end of Entities, which is
            ' where this item puts an entity.
            Assert.Same(first, f.Entities.Last())
        Finally
            Close(f)
        End Try
    End Sub

    ''' <summary>The context menu on screen (Mono keeps every ToolStrip in ToolStripManager.toolstrips).</summary>
    Private Shared Function ShownContextMenu() As ContextMenuStrip
        ' Reads the private static list that Mono's ToolStripManager keeps of its strips. The list
        ' holds weak references, so a collected strip gives Nothing and the TryCast filters it out
        ' along with non-menu strips.
        Dim refs = DirectCast(GetType(ToolStripManager).GetField("toolstrips", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).GetValue(Nothing), List(Of WeakReference))
        ' Takes the last visible ContextMenuStrip. Last throws if no context menu is showing.
        Return refs.Select(Function(r) TryCast(r.Target, ContextMenuStrip)).Last(Function(m) m IsNot Nothing AndAlso m.Visible)
    End Function

    <Fact>
    Public Sub CopyCutAndPastePlaceTheClipboardWhereClicked()
        Dim f = NewForm()
        Try
            Add(f, Line(0, 0, 1, 0))
            Click(f, New PointF(0.5F, 0))
            Type(f, "copy")
            PressKey(f, Keys.Enter)
            ' Ctrl+V is followed by a click, which gives the place to put the copy.
            PressKey(f, Keys.Control Or Keys.V)
            Click(f, New PointF(0, 1))
            Assert.Equal(2, f.Entities.Count)
            Near(New PointF(1, 1), DirectCast(f.Entities(1), LineEntity).EndPoint, 0.01F)
            ' cut the pasted copy, paste it elsewhere
            PressKey(f, Keys.Control Or Keys.X)
            Assert.Single(f.Entities)
            PressKey(f, Keys.Control Or Keys.V)
            ' The copy is pasted again at (0,2), so its end lands on (1,2).
            Click(f, New PointF(0, 2))
            Assert.Equal(2, f.Entities.Count)
            Near(New PointF(1, 2), DirectCast(f.Entities(1), LineEntity).EndPoint, 0.01F)
            ' after a cut, Değiştir>Copy of another entity is what the next paste places
            Add(f, New CircleEntity(New PointF(3, 0), 0.25F))
            Click(f, New PointF(3.25F, 0))
            ' Calls the menu's Copy handler directly on the picked circle. The asserts show it
            ' replaces the clipboard content that the cut had set.
            CallPrivate(f, "CopyToolStripMenuItem_Click", Nothing, EventArgs.Empty)
            PressKey(f, Keys.Control Or Keys.V)
            Click(f, New PointF(0, 3))
            ' The circle at (3,0) with radius 0.25 has its lower-left bound at (2,75,-0.25).
            ' Moving that corner to (0,3) is a shift of (-2.75,3.25), which takes the centre to
            ' (0.25,3.25).
            Near(New PointF(0.25F, 3.25F), DirectCast(f.Entities.Last(), CircleEntity).CenterPoint, 0.01F)
        Finally
            Close(f)
        End Try
    End Sub

    <Fact>
    Public Sub ClearEmptiesTheDrawing()
        Dim f = NewForm()
        Try
            Add(f, Line(0, 0, 1, 0))
            Add(f, Line(0, 1, 1, 1))
            Click(f, New PointF(0.5F, 0))
            Type(f, "temizle")
            Assert.Empty(f.Entities)
            Assert.Equal(0, Selection(f).Count)
        Finally
            Close(f)
        End Try
    End Sub

    <Fact>
    Public Sub UndoAndRedoStepThroughADrawnLine()
        Dim f = NewForm()
        Try
            Type(f, "line")
            Click(f, New PointF(0, 0))
            Click(f, New PointF(1, 0))
            PressKey(f, Keys.Escape)
            Assert.Single(f.Entities)
            Type(f, "u")
            Assert.Empty(f.Entities)
            Type(f, "ileri")
            Assert.Single(f.Entities)
            PressKey(f, Keys.Control Or Keys.Z)
            Assert.Empty(f.Entities)
            PressKey(f, Keys.Control Or Keys.Y)
            Assert.Single(f.Entities)
        Finally
            Close(f)
        End Try
    End Sub

    ' ---------- rules, branches and error paths the jobs rest on ----------

    <Fact>
    Public Sub OffsetGoesToTheClickedSide()
        Dim l = Line(0, 0, 2, 0)
        Near(New PointF(0, 0.5F), DirectCast(OffsetOperation.OffsetEntity(l, 0.5F, "left"), LineEntity).StartPoint, 0.01F)
        Near(New PointF(0, -0.5F), DirectCast(OffsetOperation.OffsetEntity(l, 0.5F, "right"), LineEntity).StartPoint, 0.01F)
        Dim c As New CircleEntity(New PointF(0, 0), 1)
        Assert.Equal(0.75F, DirectCast(OffsetOperation.OffsetEntity(c, 0.25F, "inside"), CircleEntity).Radius, 3)
        Assert.Equal(1.25F, DirectCast(OffsetOperation.OffsetEntity(c, 0.25F, "outside"), CircleEntity).Radius, 3)
        Assert.Null(OffsetOperation.OffsetEntity(c, 1, "inside"))
        Dim r As New RectangleEntity(New RectangleF(0, 0, 2, 1))
        ' Going inside by 0.1 moves every edge of (0,0,2,1) in, which gives x = 0.1, y = 0.1,
        ' width 2-0.2 and height 1-0.2.
        Assert.Equal(New RectangleF(0.1F, 0.1F, 1.8F, 0.8F), DirectCast(OffsetOperation.OffsetEntity(r, 0.1F, "inside"), RectangleEntity).WorldRect)
        Assert.Equal(New RectangleF(-0.1F, -0.1F, 2.2F, 1.2F), DirectCast(OffsetOperation.OffsetEntity(r, 0.1F, "outside"), RectangleEntity).WorldRect)
        Assert.Null(OffsetOperation.OffsetEntity(l, 0, "left"))
        ' a right-angle corner goes to where both offset sides meet
        Dim pl As New PolylineEntity(New List(Of PointF) From {New PointF(0, 0), New PointF(2, 0), New PointF(2, 2)}, False)
        ' The first side moves left to y = 0.5. The second side runs in +y, so its left is -x and
        ' it moves to x = 1.5. The corner where they meet is (1.5,0.5).
        Near(New PointF(1.5F, 0.5F), DirectCast(OffsetOperation.OffsetEntity(pl, 0.5F, "left"), PolylineEntity).Points(1), 0.01F)
    End Sub

    <Fact>
    Public Sub MirrorKeepsEachKindOnTheMirroredSide()
        Dim a As New PointF(0, -1), b As New PointF(0, 1) ' the y axis
        ' an upper half circle stays upper
        Dim arc = MirrorOperation.MirrorEntity(New ArcEntity(New PointF(1, 0), 1, 0, 180), a, b)
        ' The upper half of the circle at (1,0) has its top at (1,1). Mirrored, the centre is
        ' (-1,0) and the top (-1,1) must still be on the arc.
        Assert.True(arc.IsPointOnEntity(New PointF(-1, 1), 0.01F))
        ' an elliptical arc keeps its quarter
        Dim el = MirrorOperation.MirrorEntity(New EllipseEntity(New PointF(2, 0), New PointF(3, 0), 0.5F, 0, 90), a, b)
        ' At 45°, the ellipse with centre (2,0), major radius 1 and ratio 0.5 passes (2+cos45°,
        ' 0.5·sin45°) ≈ (2.707,0.354). Its mirror image has x = -2.707.
        Assert.True(el.IsPointOnEntity(New PointF(-2.707F, 0.354F), 0.05F))
        ' an aligned dimension line stays above the points it measures
        Dim d = DirectCast(MirrorOperation.MirrorEntity(New AlignedDimensionEntity(New PointF(1, 0), New PointF(3, 0)) With {.DimensionLineOffset = 0.5F}, a, b), AlignedDimensionEntity)
        ' The points go from (1,0),(3,0) to (-1,0),(-3,0), so the direction from start to end
        ' flips. The offset's sign flips with it, to keep the dimension line on the same side.
        Assert.Equal(-0.5F, d.DimensionLineOffset) ' the mirrored end lies left of its start
        ' a block placed turned by 90°
        BlockManager.CreateBlock("Turned", PointF.Empty, New List(Of Entity) From {Line(0, 0, 1, 0)})
        ' Turned by 90° and placed at (5,0), the block's line (0,0)-(1,0) sits at (5,0)-(5,1) in
        ' the drawing.
        Dim ref As New BlockEntity() With {.BlockName = "Turned", .InsertionPoint = New PointF(5, 0), .Rotation = 90}
        Dim mirrored = DirectCast(MirrorOperation.MirrorEntity(ref, a, b), BlockEntity)
        ' Both the source block and the block that mirroring added are taken out of the shared
        ' table before the assert, so a failing check cannot leave them for other tests.
        BlockManager.Blocks.Remove("Turned") : BlockManager.Blocks.Remove(mirrored.BlockName)
        ' The world end (5,1) mirrors to (-5,1).
        Near(New PointF(-5, 1), mirrored.Entities.OfType(Of LineEntity)().Single().EndPoint, 0.01F)
    End Sub

    <Fact>
    Public Sub TrimRemovesOnlyThePieceBetweenTheNearestCrossings()
        Dim f = NewForm()
        Try
            Dim target = Add(f, Line(0, 0, 3, 0))
            Add(f, Line(1, -1, 1, 1))
            Add(f, Line(2, -1, 2, 1))
            Dim lone = Add(f, Line(0, 2, 3, 2))
            Dim trim As New TrimCommand(f, DirectCast(GetField(f, "KomutAdiToolStripStatusLabel1"), ToolStripStatusLabel))
            trim.Start()
            ' The nearest crossings either side of x = 1.5 are x = 1 and x = 2, so only [1,2]
            ' goes. The clicked line is swapped for new pieces, which is why the original object
            ' is gone.
            trim.OnMouseDown(New PointF(1.5F, 0), False)
            Assert.DoesNotContain(target, f.Entities)
            ' clicking the gap again finds nothing left to cut
            trim.OnMouseDown(New PointF(1.5F, 0), False)
            Dim pieces = f.Entities.OfType(Of LineEntity)().Where(Function(x) x.StartPoint.Y = 0 AndAlso x.EndPoint.Y = 0).ToList()
            Assert.Equal(2, pieces.Count)
            Near(New PointF(1, 0), pieces(0).EndPoint, 0.01F)
            Near(New PointF(2, 0), pieces(1).StartPoint, 0.01F)
            ' a line nothing crosses stays as it is; a click on empty space says so
            trim.OnMouseDown(New PointF(1.5F, 2), False)
            Assert.Contains(lone, f.Entities)
            trim.OnMouseDown(New PointF(1.5F, 5), False)
            Assert.Equal("Trim - Bu noktada nesne yok", Status(f))
        Finally
            Close(f)
        End Try
    End Sub

    <Fact>
    Public Sub TrimCutsOnlyAtCrossingsThatStillExist()
        ' Cutting H1 left of V1 and then between V1 and V2 leaves only its piece from x = 3 to x =
        ' 4.
        Dim f = NewForm()
        Try
            ' a # of lines: H1 y=2, H2 y=0, V1 x=0, V2 x=3
            Add(f, Line(-1, 2, 4, 2))
            Add(f, Line(-1, 0, 4, 0))
            Add(f, Line(0, -1, 0, 3))
            Add(f, Line(3, -1, 3, 3))
            Dim trim As New TrimCommand(f, DirectCast(GetField(f, "KomutAdiToolStripStatusLabel1"), ToolStripStatusLabel))
            trim.Start()
            trim.OnMouseDown(New PointF(-0.5F, 2), False)
            trim.OnMouseDown(New PointF(1.5F, 2), False)
            ' top returns the highest Y among the vertical lines whose two ends have the given X.
            Dim top = Function(x As Single) f.Entities.OfType(Of LineEntity)().Where(Function(l) l.StartPoint.X = x AndAlso l.EndPoint.X = x).Max(Function(l) Math.Max(l.StartPoint.Y, l.EndPoint.Y))
            ' H1 no longer crosses V1, so V1's top is cut at H2
            trim.OnMouseDown(New PointF(0, 2.5F), False)
            Assert.Equal(0.0F, top(0), 3)
            ' the piece of H1 right of V2 still cuts V2 at y=2
            trim.OnMouseDown(New PointF(3, 2.5F), False)
            Assert.Equal(2.0F, top(3), 3)
        Finally
            Close(f)
        End Try
    End Sub

    <Fact>
    Public Sub TrimCutsAnArcThatRunsThroughZeroDegrees()
        Dim f = NewForm()
        Try
            Add(f, New ArcEntity(New PointF(0, 0), 2, 300, 60))
            Add(f, Line(0, 0, 3, 1.732F))
            Dim trim As New TrimCommand(f, DirectCast(GetField(f, "KomutAdiToolStripStatusLabel1"), ToolStripStatusLabel))
            trim.Start()
            trim.OnMouseDown(New PointF(2 * CSng(Math.Cos(Math.PI / 18)), 2 * CSng(Math.Sin(Math.PI / 18))), False)
            Dim arc = f.Entities.OfType(Of ArcEntity)().Single()
            Assert.Equal(30.0F, arc.StartAngle, 1)
            Assert.Equal(60.0F, arc.EndAngle, 1)
        Finally
            Close(f)
        End Try
    End Sub

    <Fact>
    Public Sub ExtendMovesTheEndThatReachesTheBoundary()
        ' In each case, only the line end nearer the boundary moves. A boundary at x = 3 moves the
        ' end and one at x = -2 moves the start. PointF.Empty is what these calls pass for the
        ' pick point.
        Dim toRight = DirectCast(ExtendOperation.ExtendEntity(Line(0, 0, 1, 0), Line(3, -1, 3, 1), PointF.Empty), LineEntity)
        Near(New PointF(0, 0), toRight.StartPoint, 0.01F)
        Near(New PointF(3, 0), toRight.EndPoint, 0.01F)
        Dim toLeft = DirectCast(ExtendOperation.ExtendEntity(Line(0, 0, 1, 0), Line(-2, -1, -2, 1), PointF.Empty), LineEntity)
        Near(New PointF(-2, 0), toLeft.StartPoint, 0.01F)
        Near(New PointF(1, 0), toLeft.EndPoint, 0.01F)
        Dim toCircle = DirectCast(ExtendOperation.ExtendEntity(Line(0, 0, 1, 0), New CircleEntity(New PointF(0, 0), 2), PointF.Empty), LineEntity)
        ' A circle of radius 2 centred on the origin takes one end of the line out to |x| = 2.
        Assert.Equal(2.0F, Math.Max(Math.Abs(toCircle.StartPoint.X), Math.Abs(toCircle.EndPoint.X)), 3)
        ' The boundary here is parallel, so it is never reached and the result is Nothing. A
        ' circle as the thing to extend also returns Nothing.
        Assert.Null(ExtendOperation.ExtendEntity(Line(0, 0, 1, 0), Line(0, 1, 1, 1), PointF.Empty))
        Assert.Null(ExtendOperation.ExtendEntity(New CircleEntity(New PointF(0, 0), 1), Line(3, -1, 3, 1), PointF.Empty))
        ' a line that already crosses the boundary is not shortened to it
        Assert.Null(ExtendOperation.ExtendEntity(Line(0, 0, 4, 0), Line(2, -1, 2, 1), PointF.Empty))
        Assert.Null(ExtendOperation.ExtendEntity(Line(0, 0, 4, 0), New CircleEntity(New PointF(2, 0), 1), PointF.Empty))
    End Sub

    <Fact>
    Public Sub FilletAndChamferRefuseParallelOrRepeatedLines()
        Dim f = NewForm()
        Try
            Dim a = Add(f, Line(0, 0, 1, 0))
            Dim b = Add(f, Line(0, 1, 1, 1))
            Answering(Reply("0.2"), Sub() Type(f, "f"))
            Click(f, New PointF(0.5F, 0))
            Click(f, New PointF(0.5F, 0))
            Assert.Equal("Fillet - Farklı bir çizgi seçin", Status(f))
            Click(f, New PointF(0.5F, 1))
            Answering(Reply("0.2", "0.2"), Sub() Type(f, "cha"))
            Click(f, New PointF(0.5F, 0))
            Click(f, New PointF(0.5F, 1))
            ' Checks that the same two objects remain, in their original order.
            Assert.Equal({a, b}, f.Entities.ToArray())
            Assert.Equal("", GetField(f, "CurrentCommand"))
        Finally
            Close(f)
        End Try
    End Sub

    <Fact>
    Public Sub ScaleKeepsAskingAfterABadFactorRatioOrReferencePoint()
        Dim f = NewForm()
        Try
            Dim l = Add(f, Line(0, 0, 1, 0))
            Click(f, New PointF(0.5F, 0))
            Type(f, "sc")
            Click(f, New PointF(0, 0))
            Type(f, "0")
            Assert.Equal(3, GetField(f, "scaleStage"))
            Type(f, "o")
            Type(f, "1/0")
            Assert.Equal(7, GetField(f, "scaleStage"))
            PressKey(f, Keys.Escape)
            Type(f, "sc")
            Click(f, New PointF(0, 0))
            Type(f, "r")
            Click(f, New PointF(1, 0))
            ' (0,1) is not on the ray from base (0,0) through (1,0), so the scale stays at stage
            ' 5. (-1,0) lies on the opposite ray and is turned down the same way.
            Click(f, New PointF(0, 1))
            Assert.Equal(5, GetField(f, "scaleStage"))
            Click(f, New PointF(-1, 0))
            Assert.Equal(5, GetField(f, "scaleStage"))
            ' None of the refused inputs changed the line, which is still the same object ending
            ' at (1,0).
            Assert.Same(l, f.Entities.Single())
            Near(New PointF(1, 0), l.EndPoint, 0.01F)
        Finally
            Close(f)
        End Try
    End Sub

    <Fact>
    Public Sub BreakAndDivideWorkOnCirclesAndKeepThemOnASinglePointBreak()
        ' Breaking between 0° at (1,0) and 90° at (0,1) removes that quarter, leaving the arc from
        ' 90° to 360°.
        Dim c As New CircleEntity(New PointF(0, 0), 1)
        Dim arc = DirectCast(CizimBolmeKomutlari.BreakEntity(c, New PointF(1, 0), New PointF(0, 1)).Single(), ArcEntity)
        Assert.Equal(90.0F, arc.StartAngle, 2)
        Assert.Equal(360.0F, arc.EndAngle, 2)
        ' Giving the same point twice returns the very circle unchanged, while a line given the
        ' same point twice still splits in two.
        Assert.Same(c, CizimBolmeKomutlari.BreakEntity(c, New PointF(1, 0), New PointF(1, 0)).Single())
        Assert.Equal(2, CizimBolmeKomutlari.BreakEntity(Line(0, 0, 2, 0), New PointF(1, 0), New PointF(1, 0)).Count)
        ' Breaking a circle at one point gives one arc, and breaking a line at its end point gives
        ' nothing.
        Assert.Single(CizimBolmeKomutlari.BreakEntityAtPoint(c, New PointF(0, 1)).OfType(Of ArcEntity)())
        Assert.Empty(CizimBolmeKomutlari.BreakEntityAtPoint(Line(0, 0, 2, 0), New PointF(0, 0)))
        ' A closed circle divided into 4 gets 4 points, where the open line earlier got n-1 of
        ' them.
        Assert.Equal(4, CizimBolmeKomutlari.DivideEntity(c, 4, New PointF(1, 0)).Count)
    End Sub

    <Fact>
    Public Sub ModifyCommandsAskForASelectionFirst()
        Dim f = NewForm()
        Try
            Add(f, Line(0, 0, 1, 0))
            Type(f, "move")
            PressKey(f, Keys.Enter)
            Assert.Equal("Taşıma - En az bir nesne seçin", Status(f))
            PressKey(f, Keys.Escape)
            Type(f, "mi")
            PressKey(f, Keys.Enter)
            Assert.Equal("Aynala - En az bir nesne seçin", Status(f))
            PressKey(f, Keys.Escape)
            Type(f, "x")
            Assert.Equal("Explode - Önce nesne seçin", Status(f))
            ' With nothing selected, Ctrl+X only sets a status message.
            PressKey(f, Keys.Control Or Keys.X)
            Assert.Equal("Kesilecek nesne yok", Status(f))
            Type(f, "br")
            ' A click on empty space keeps break at stage 1, which is picking, and removes
            ' nothing.
            Click(f, New PointF(0.5F, 3))
            Assert.Equal(1, GetField(f, "breakStage"))
            Assert.Single(f.Entities)
        Finally
            Close(f)
        End Try
    End Sub

    <Fact>
    Public Sub UndoStepsBackToTheStateBeforeEachChangeAndRedoForward()
        Dim f = NewForm()
        Try
            Type(f, "u")
            Assert.Equal("Geri alınacak işlem yok", Status(f))
            Type(f, "line")
            Click(f, New PointF(0, 0))
            Click(f, New PointF(1, 0))
            PressKey(f, Keys.Escape)
            Dim t = Add(f, New TextEntity(New PointF(0, 1), "A"))
            ' The text was added straight into the drawing, so the state is recorded by hand here
            ' before the steps that follow.
            CallPrivate(f, "SaveState")
            ' Delete, then undo brings it back and redo deletes it again
            Click(f, New PointF(0.5F, 0))
            PressKey(f, Keys.Delete)
            Assert.Single(f.Entities)
            Type(f, "u")
            Assert.Equal(2, f.Entities.Count)
            Type(f, "redo")
            Assert.Single(f.Entities)
            ' text edit: undo gives the old text, redo the new one
            Dim s = f.WorldToScreen(New PointF(0.05F, 1))
            ' The edit runs through the double-click handler with the new text "B".
            Answering(Reply("B"), Sub() CallPrivate(f, "PanelCanvas_MouseDoubleClick", GetField(f, "PanelCanvas"), New MouseEventArgs(MouseButtons.Left, 2, CInt(s.X), CInt(s.Y), 0)))
            Type(f, "u")
            Assert.Equal("A", f.Entities.OfType(Of TextEntity)().Single().TextString)
            Type(f, "redo")
            Assert.Equal("B", f.Entities.OfType(Of TextEntity)().Single().TextString)
            ' clear: undo brings the whole drawing back, redo clears it again
            Type(f, "clear")
            Type(f, "u")
            Assert.Equal("B", f.Entities.OfType(Of TextEntity)().Single().TextString)
            Type(f, "redo")
            Assert.Empty(f.Entities)
            ' a new change after undo drops the redo steps
            Type(f, "u")
            Type(f, "clear")
            Type(f, "redo")
            Assert.Equal("İleri alınacak işlem yok", Status(f))
            ' at most 25 steps are kept
            For i = 1 To 30
                CallPrivate(f, "SaveState")
            Next
            Assert.Equal(25, DirectCast(GetField(f, "UndoStack"), ICollection).Count)
        Finally
            Close(f)
        End Try
    End Sub

End Class
