''' <summary>
''' Drives Form1 from outside with typed commands, clicks and scripted answers to its dialogs, then
''' checks the entities, status text and current command left behind. The tests cover the linear,
''' aligned, angular and continued dimension commands, the dimension-text and dimension-style
''' editors, hatching by points or by picked region, and area measurement. A few call the command
''' classes or BoundaryDetector directly to pin down the rules the form commands rest on. Each form
''' is made fresh and closed in Finally. Tests that add a style to the shared
''' DimensionStyleManager.Instance or change its active style undo that in Finally, so the other
''' tests see the original styles.
''' </summary>
Public Class DimensionHatchTests

    ' ---------- helpers ----------

    Private Shared Function Ctl(Of T As Control)(dlg As Form, name As String) As T
        ' First throws when no control has that name, so a renamed dialog control fails the test
        ' here rather than in an assertion.
        Return DirectCast(AllControls(dlg).First(Function(c) c.Name = name), T)
    End Function

    ''' <summary>A 10×10 square with a 2×2 square hole at (4,4).</summary>
    Private Shared Sub AddSquareWithHole(f As Form1)
        f.Entities.Add(New RectangleEntity(New RectangleF(0, 0, 10, 10)) With {.Layer = "0"})
        f.Entities.Add(New RectangleEntity(New RectangleF(4, 4, 2, 2)) With {.Layer = "0"})
    End Sub

    ''' <summary>Answers the hatch settings dialog (optionally with an angle) with Tamam.</summary>
    Private Shared Function HatchDialogOk(Optional angle As Decimal = -1D) As Action(Of Form)
        ' The default angle of -1 leaves the dialog's angle as it is; any value from 0 up, 0
        ' included, is written to numAngle before Tamam is pressed.
        Return Sub(d)
                   If angle >= 0D Then Ctl(Of NumericUpDown)(d, "numAngle").Value = angle
                   Press(d, "Tamam")
               End Sub
    End Function

    Private Shared Function SelectOnly(f As Form1, ent As Entity) As Entity
        ' Clearing first makes ent the only selected entity, so commands and menu handlers act on
        ' it alone.
        Dim sm = DirectCast(GetField(f, "_selectionManager"), SelectionManager)
        sm.Clear()
        sm.AddEntity(ent)
        Return ent
    End Function

    ' ---------- Dimension jobs ----------

    <Fact>
    Public Sub DimLinearMakesAHorizontalDimensionFromThreeClicks()
        Dim f = NewForm()
        Try
            Type(f, "dimlinear")
            Dim p1 = Click(f, New PointF(0, 0))
            ' The second point differs by 4 in X and only 0.2 in Y, so the dimension is expected
            ' to be horizontal, measuring X only.
            Dim p2 = Click(f, New PointF(4, 0.2F))
            Dim p3 = Click(f, New PointF(2, -1))
            Dim d = f.Entities.OfType(Of LinearDimensionEntity)().Single()
            Assert.Equal("horizontal", d.DimensionOrientation)
            ' Expected values come from the points Click returns, not from the literals, so the
            ' test holds whatever point a click resolves to.
            Assert.Equal(p2.X - p1.X, d.GetMeasuredDistance(), 3)
            Assert.Equal(p3.Y - p1.Y, d.DimensionLineOffset, 3)
        Finally
            Close(f)
        End Try
    End Sub

    <Fact>
    Public Sub DimAlignedMakesADimensionAlongTheTwoPoints()
        Dim f = NewForm()
        Try
            Type(f, "dimaligned")
            Dim p1 = Click(f, New PointF(0, 0))
            Dim p2 = Click(f, New PointF(3, 4))
            Click(f, New PointF(-1, 3))
            Dim d = f.Entities.OfType(Of AlignedDimensionEntity)().Single()
            Assert.Equal(p1, d.StartPoint)
            Assert.Equal(p2, d.EndPoint)
            ' (-1,3) lies left of the direction (0,0)→(3,4): the cross product 3·3 − 4·(−1) = 13
            ' is positive.
            Assert.True(d.DimensionLineOffset > 0) ' left of the measured direction
        Finally
            Close(f)
        End Try
    End Sub

    <Fact>
    Public Sub DimAngularMeasuresTheAngleBetweenTwoPickedLines()
        Dim f = NewForm()
        Try
            f.Entities.Add(New LineEntity(New PointF(0, 0), New PointF(4, 0)) With {.Layer = "0"})
            f.Entities.Add(New LineEntity(New PointF(0, 0), New PointF(0, 4)) With {.Layer = "0"})
            Type(f, "dimangular")
            ' (3,0) and (0,3) lie on the two lines, and (1.5,1.5) places the arc in the quadrant
            ' between them, giving 90°.
            Click(f, New PointF(3, 0))
            Click(f, New PointF(0, 3))
            Click(f, New PointF(1.5F, 1.5F))
            Dim d = f.Entities.OfType(Of AngularDimensionEntity)().Single()
            Assert.Equal(90.0F, d.GetMeasuredAngleDeg(), 2)
            Assert.Equal("", CStr(GetField(f, "CurrentCommand")))
            ' a click on a measured line picks only that line
            Click(f, New PointF(1, 0))
            Assert.Equal(New List(Of Entity) From {f.Entities(0)}, DirectCast(GetField(f, "_selectionManager"), SelectionManager).Selected.ToList())
        Finally
            Close(f)
        End Try
    End Sub

    <Fact>
    Public Sub DimContinueChainsFromThePickedDimensionAtTheSameLevel()
        Dim f = NewForm()
        ' A throwaway style added to the shared manager, removed again in Finally.
        Dim st = DimensionStyleManager.Instance.AddStyle(New DimensionStyle With {.Name = "Test top"}) ' text above the line
        Try
            Dim src As New LinearDimensionEntity(New PointF(0, 0), New PointF(2, 0)) With {
                .Layer = "0", .DimensionOrientation = "horizontal", .DimensionLineOffset = -1, .DimensionStyleName = st.Name}
            Add(f, src)
            Type(f, "dc")
            ' The click is at the source dimension line's own Y, so it picks src.
            Click(f, New PointF(1, src.GetDimensionLinePosition().Item1.Y))
            Dim p = Click(f, New PointF(4, 0.5F))
            Dim d = f.Entities.OfType(Of LinearDimensionEntity)().Last()
            Assert.NotSame(src, d)
            Assert.Equal(src.EndPoint, d.StartPoint)
            Assert.Equal(p, d.EndPoint)
            ' The new dimension line sits at src's level even though the click Y of 0.5 differs,
            ' checked to 4 decimal places.
            Assert.Equal(src.GetDimensionLinePosition().Item1.Y, d.GetDimensionLinePosition().Item1.Y, 4)
        Finally
            DimensionStyleManager.Instance.Styles.Remove(st)
            Close(f)
        End Try
    End Sub

    <Fact>
    Public Sub EditDimensionTextSetsTheOverrideFromTheInputBox()
        Dim f = NewForm()
        Try
            Dim d As New LinearDimensionEntity(New PointF(0, 0), New PointF(2, 0)) With {.Layer = "0"}
            f.Entities.Add(d)
            Answering(Sub(dlg)
                          ' "<>" is stored as typed, and the status line echoes the override.
                          AllControls(dlg).OfType(Of TextBox)().First().Text = "L=<>"
                          Press(dlg, "OK")
                      End Sub,
                      Sub() CallPrivate(f, "EditDimensionTextDirect", d))
            Assert.Equal("L=<>", d.TextOverride)
            Assert.Equal("Ölçü yazısı: L=<>", Status(f))
        Finally
            Close(f)
        End Try
    End Sub

    <Fact>
    Public Sub MoveDimensionTextGrabsTheTextAndDropsItOnTheSecondClick()
        Dim f = NewForm()
        Try
            Dim d As New AlignedDimensionEntity(New PointF(0, 0), New PointF(4, 0)) With {.Layer = "0", .DimensionLineOffset = 1}
            f.Entities.Add(d)
            SelectOnly(f, d)
            ' What the context menu item "Ölçü Yazısı Taşı" does.
            f.GetType().GetField("_currentEditMode", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).SetValue(f, Form1.EditMode.DimTextMove)
            ' The centre of these bounds goes through ScreenToWorld, so the bounds are taken at
            ' the form's current zoomLevel.
            Dim b = d.GetEditableTextBounds(CSng(GetField(f, "zoomLevel")))
            Dim textCentre = f.ScreenToWorld(New PointF(b.X + b.Width / 2, b.Y + b.Height / 2))
            Dim grab = Click(f, textCentre)
            Assert.StartsWith("Ölçü yazısı tutuldu", Status(f))
            Dim drop = Click(f, New PointF(grab.X + 1, grab.Y + 2))
            Assert.Equal("Ölçü yazısı yeni konumuna taşındı", Status(f))
            Assert.True(d.TextPositionOverride.HasValue)
            ' The text moves by the grab-to-drop delta: expected = centre + (drop − grab), to 1
            ' decimal place.
            Assert.Equal(textCentre.X + (drop.X - grab.X), d.TextPositionOverride.Value.X, 1)
            Assert.Equal(textCentre.Y + (drop.Y - grab.Y), d.TextPositionOverride.Value.Y, 1)

            ' a second move cancelled with a right-click leaves the text where it was dropped
            Dim dropped = d.TextPositionOverride.Value
            f.GetType().GetField("_currentEditMode", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).SetValue(f, Form1.EditMode.DimTextMove)
            b = d.GetEditableTextBounds(CSng(GetField(f, "zoomLevel")))
            grab = Click(f, f.ScreenToWorld(New PointF(b.X + b.Width / 2, b.Y + b.Height / 2)))
            Assert.StartsWith("Ölçü yazısı tutuldu", Status(f))
            ' A right-click while the text is held cancels the second move.
            Click(f, New PointF(grab.X + 2, grab.Y - 1), MouseButtons.Right)
            Assert.Equal("Ölçü yazısı taşıma iptal edildi", Status(f))
            Assert.Equal(dropped, d.TextPositionOverride)
        Finally
            Close(f)
        End Try
    End Sub

    <Fact>
    Public Sub ResetDimensionTextPositionClearsTheMovedText()
        Dim f = NewForm()
        Try
            Dim d As New LinearDimensionEntity(New PointF(0, 0), New PointF(2, 0)) With {.Layer = "0", .TextPositionOverride = New PointF(5, 5)}
            f.Entities.Add(d)
            SelectOnly(f, d)
            ' The handler is called with a Nothing sender and acts on the selection set just
            ' above; the (5,5) override must be cleared.
            CallPrivate(f, "ResetDimensionTextPosition_Click", Nothing, EventArgs.Empty)
            Assert.False(d.TextPositionOverride.HasValue)
            Assert.Equal("Ölçü yazısı konumu sıfırlandı", Status(f))
        Finally
            Close(f)
        End Try
    End Sub

    <Fact>
    Public Sub DimensionStylesDialogAddsAStyleAndMakesItActive()
        Dim f = NewForm()
        Dim mgr = DimensionStyleManager.Instance
        Dim oldActive = mgr.ActiveStyle
        Dim added As DimensionStyle = Nothing
        Try
            Answering(Sub(dlg)
                          Press(dlg, "Yeni")
                          ' A text height of 0.004 is typed. An empty gap must fall back to the
                          ' default of 0.0008 checked below, to 5 decimal places.
                          Ctl(Of TextBox)(dlg, "TxtTextHeight").Text = "0.004"
                          Ctl(Of TextBox)(dlg, "TxtTextGap").Text = ""        ' left empty: default
                          Press(dlg, "Tamam")
                      End Sub,
                      Sub() CallPrivate(f, "DimensionStylesToolStripMenuItem_Click", Nothing, EventArgs.Empty))
            added = mgr.ActiveStyle
            Assert.StartsWith("Yeni Ölçü Stili", added.Name)
            Assert.Equal(0.004F, added.TextHeightM, 5)
            Assert.Equal(0.0008F, added.TextGapM, 5)
            Assert.Same(added, DirectCast(GetField(f, "Cmbx_DimStyles"), ComboBox).SelectedItem)
        Finally
            ' The style is removed only if it is not the one that was active before, then the old
            ' active style is restored and settings are saved, so the saved settings keep the old
            ' active style.
            If added IsNot Nothing AndAlso added IsNot oldActive Then mgr.Styles.Remove(added)
            mgr.ActiveStyle = oldActive
            JsonSettingsManager.Instance.Save()
            Close(f)
        End Try
    End Sub

    <Fact>
    Public Sub DimStyleComboSetsTheStyleOfNewDimensions()
        Dim f = NewForm()
        Dim mgr = DimensionStyleManager.Instance
        Dim oldActive = mgr.ActiveStyle
        Try
            Dim combo = DirectCast(GetField(f, "Cmbx_DimStyles"), ComboBox)
            ' First needs at least two styles in the combo, or the test throws here.
            Dim other = combo.Items.Cast(Of DimensionStyle)().First(Function(s) s IsNot oldActive)
            combo.SelectedItem = other
            ' Setting SelectedItem in code does not raise SelectionChangeCommitted in WinForms, so
            ' the handler is called directly.
            CallPrivate(f, "Cmbx_DimStyles_SelectionChangeCommitted", combo, EventArgs.Empty)
            Assert.Same(other, mgr.ActiveStyle)
            Type(f, "dimlinear")
            Click(f, New PointF(0, 0))
            Click(f, New PointF(3, 0))
            Click(f, New PointF(1, 1))
            Assert.Equal(other.Name, f.Entities.OfType(Of LinearDimensionEntity)().Single().DimensionStyleName)
        Finally
            mgr.ActiveStyle = oldActive
            Close(f)
        End Try
    End Sub

    ' ---------- Hatch and area jobs ----------

    <Fact>
    Public Sub HatchByBoundaryPointsUsesTheDialogSettings()
        Dim f = NewForm()
        Try
            ' The hatch dialog is answered with a 30° angle. Three clicks and Enter must then give
            ' one hatch with exactly those 3 points.
            Answering(HatchDialogOk(30D), Sub() Type(f, "hatch"))
            Click(f, New PointF(0, 0))
            Click(f, New PointF(4, 0))
            Click(f, New PointF(4, 3))
            CallPrivate(f, "Form1_KeyDown", f, New KeyEventArgs(Keys.Enter))
            Dim h = f.Entities.OfType(Of HatchEntity)().Single()
            Assert.Equal(3, h.BoundaryPoints.Count)
            Assert.Equal(30.0F, h.PatternAngle)
        Finally
            Close(f)
        End Try
    End Sub

    <Fact>
    Public Sub InHatch1HatchesThePickedRegionOverItsIsland()
        Dim f = NewForm()
        Try
            AddSquareWithHole(f)
            Answering(HatchDialogOk(), Sub() Type(f, "inhatch1"))
            ' (1,1) is inside the 10×10 square and outside the 2×2 hole. inhatch1 gives a single
            ' loop here, ignoring the island.
            Click(f, New PointF(1, 1))
            Assert.Single(f.Entities.OfType(Of HatchEntity)().Single().BoundaryLoops)
        Finally
            Close(f)
        End Try
    End Sub

    <Fact>
    Public Sub InHatch2LeavesTheIslandOut()
        Dim f = NewForm()
        Try
            AddSquareWithHole(f)
            Answering(HatchDialogOk(), Sub() Type(f, "inhatch2"))
            Click(f, New PointF(1, 1))
            ' inhatch2 keeps the island out as a second loop: the outer square plus the hole.
            Assert.Equal(2, f.Entities.OfType(Of HatchEntity)().Single().BoundaryLoops.Count)
        Finally
            Close(f)
        End Try
    End Sub

    <Fact>
    Public Sub RotateTurnsAHatchWithItsOutlineKeptOneList()
        Dim f = NewForm()
        Try
            Add(f, New HatchEntity(New List(Of PointF) From {New PointF(0, 0), New PointF(4, 0), New PointF(4, 3)}) With {.Layer = "0"})
            ' (3,1) is inside the triangle, whose hypotenuse at x = 3 is at y = 2.25.
            Click(f, New PointF(3, 1))
            Type(f, "ro")
            Click(f, New PointF(0, 0))
            Type(f, "90")
            Dim h = f.Entities.OfType(Of HatchEntity)().Single()
            ' BoundaryPoints and the first loop must stay the same list object after rotation, not
            ' two copies.
            Assert.Same(h.BoundaryPoints, h.BoundaryLoops(0))
            ' (4,0) turned 90° about (0,0) lands at (0,4), within 0.05.
            Near(New PointF(0, 4), h.BoundaryLoops(0)(1), 0.05F)
        Finally
            Close(f)
        End Try
    End Sub

    <Fact>
    Public Sub MoveCarriesTheHatchIslandWithTheOutline()
        Dim f = NewForm()
        Try
            AddSquareWithHole(f)
            Answering(HatchDialogOk(), Sub() Type(f, "inhatch2"))
            Click(f, New PointF(1, 1))
            CallPrivate(f, "SelectAllEntities")
            Type(f, "move")
            Click(f, New PointF(0, 0))
            ' The move is by (1,0.5), so the hole goes from (4,4)–(6,6) to (5,4.5)–(7,6.5).
            Click(f, New PointF(1, 0.5F))
            Dim h = f.Entities.OfType(Of HatchEntity)().Single()
            ' (4.5,4.2) was in the old hole; it is now inside the moved outer square but left of
            ' the new hole, which starts at x = 5. (6.5,6.2) is inside the new hole.
            Assert.True(h.IsPointOnEntity(New PointF(4.5F, 4.2F), 0)) ' the old hole is filled
            Assert.False(h.IsPointOnEntity(New PointF(6.5F, 6.2F), 0)) ' the moved hole is empty
        Finally
            Close(f)
        End Try
    End Sub

    <Fact>
    Public Sub HatchSettingsMenuKeepsPatternAndScaleForTheHatchCommands()
        Dim f = NewForm()
        Try
            AddSquareWithHole(f)
            Answering(Sub(d)
                          ' Values set here must carry over to the next inhatch1, whose own dialog
                          ' is answered with Tamam and left unchanged.
                          Ctl(Of ComboBox)(d, "cmbPattern").SelectedIndex = 2 ' SOLID
                          Ctl(Of NumericUpDown)(d, "numScale").Value = 4D
                          Press(d, "Tamam")
                      End Sub,
                      Sub() CallPrivate(f, "HatchAyarlariToolStripMenuItem_Click", Nothing, EventArgs.Empty))
            Answering(HatchDialogOk(), Sub() Type(f, "inhatch1"))
            Click(f, New PointF(1, 1))
            Dim h = f.Entities.OfType(Of HatchEntity)().Single()
            Assert.Equal("SOLID", h.HatchPattern)
            Assert.Equal(4.0F, h.PatternScale)
        Finally
            Close(f)
        End Try
    End Sub

    <Fact>
    Public Sub AreaByPointsReportsTheEnclosedArea()
        Dim f = NewForm()
        Try
            Type(f, "area")
            Dim pts = {New PointF(0, 0), New PointF(4, 0), New PointF(4, 3), New PointF(0, 3)}.Select(Function(p) Click(f, p)).ToList()
            Dim shoelace As Double = 0
            For i = 0 To 3
                ' Shoelace sum over the four returned points; for a 4×3 rectangle half its
                ' absolute value is 12.
                shoelace += CDbl(pts(i).X) * pts((i + 1) Mod 4).Y - CDbl(pts((i + 1) Mod 4).X) * pts(i).Y
            Next
            Dim shown As String = Nothing
            Dim seen = Answering(Sub(d)
                                     shown = Status(f)
                                     Press(d, "OK")
                                 End Sub,
                                 Sub() Click(f, New PointF(2, 1), MouseButtons.Right))
            Assert.StartsWith("Alan Hesap Sonucu", seen.Single())
            ' N2 formats in the current culture, the same as the text it is compared with, for
            ' example "12.00".
            Assert.StartsWith($"Hesaplanan Alan: {Math.Abs(shoelace) / 2:N2} ", shown)
        Finally
            Close(f)
        End Try
    End Sub

    <Fact>
    Public Sub FastAreaReportsTheNetAreaOfTheClickedRegion()
        Dim f = NewForm()
        Try
            AddSquareWithHole(f)
            Type(f, "faa")
            Dim shown As String = Nothing
            Answering(Sub(d)
                          shown = Status(f)
                          Press(d, "OK")
                      End Sub,
                      Sub() Click(f, New PointF(1, 1)))
            ' Net area is the 10×10 square minus the 2×2 hole, 100 − 4 = 96, followed by the unit
            ' abbreviation and "2".
            Assert.Equal($"Net Alan: {96.0:N2} {CallPrivate(f, "GetUnitAbbreviation")}2", shown)
        Finally
            Close(f)
        End Try
    End Sub

    ' ---------- rules the jobs rest on ----------

    <Fact>
    Public Sub DimLinearOrientationFollowsTheTwoToOneRuleAndRejectsCoincidentPoints()
        Dim f = NewForm()
        Try
            ' (0.5,4) has dy eight times dx, so vertical. (3,3) has dx = dy, neither twice the
            ' other, so aligned.
            For Each c In {(New PointF(0.5F, 4), "vertical"), (New PointF(3, 3), "aligned")}
                Type(f, "dimlinear")
                Click(f, New PointF(0, 0))
                Click(f, c.Item1)
                Click(f, New PointF(-1, 1))
                Assert.Equal(c.Item2, f.Entities.OfType(Of LinearDimensionEntity)().Last().DimensionOrientation)
            Next
            Type(f, "dimlinear")
            Click(f, New PointF(7, 7))
            Click(f, New PointF(7, 7))
            ' Two clicks on the same point add no third dimension to the two from the loop, and
            ' the command ends.
            Assert.Equal(2, f.Entities.Count)
            Assert.Equal("", CStr(GetField(f, "CurrentCommand")))
        Finally
            Close(f)
        End Try
    End Sub

    <Fact>
    Public Sub AngularCommandRejectsEmptyPicksTheSameEdgeAndParallelEdges()
        Dim cmd As New AngularDimensionCommand()
        Dim msgs As New List(Of String)
        AddHandler cmd.StatusMessageRequested, Sub(m) msgs.Add(m)
        Dim l1 As New LineEntity(New PointF(0, 0), New PointF(10, 0))
        Dim l2 As New LineEntity(New PointF(0, 5), New PointF(10, 5))
        Dim ents As New List(Of Entity) From {l1, l2}
        cmd.Start()
        ' (5,20) picks nothing, so Stage stays 0.
        cmd.OnMouseDown(New PointF(5, 20), ents, Nothing, 50, "0")
        Assert.Equal(0, cmd.Stage)
        cmd.OnMouseDown(New PointF(5, 0), ents, Nothing, 50, "0")
        ' (5,0) and (6,0) both lie on l1, so the second pick is rejected as the same edge.
        cmd.OnMouseDown(New PointF(6, 0), ents, Nothing, 50, "0")
        Assert.Contains("farklı bir kenar", msgs.Last())
        ' l2 is parallel to l1. Stage stays 1, keeping l1 as the first pick.
        cmd.OnMouseDown(New PointF(5, 5), ents, Nothing, 50, "0")
        Assert.Contains("paralel", msgs.Last())
        Assert.Equal(1, cmd.Stage)
    End Sub

    <Fact>
    Public Sub DimensionTextIsTheScaledValueWithOverrideSubstitution()
        Dim mgr = DimensionStyleManager.Instance
        Dim st = mgr.AddStyle(New DimensionStyle With {.Name = "Test x2", .Scale = 2, .Precision = 1})
        Try
            Dim d As New LinearDimensionEntity(New PointF(0, 0), New PointF(3, 4)) With {.DimensionStyleName = st.Name}
            Dim text = Function() d.Explode().OfType(Of TextEntity)().Single().TextString
            ' (0,0)–(3,4) measures 5; scale 2 gives 10, and precision 1 gives "10.0".
            Assert.Equal("10.0", text())
            d.TextOverride = "L=<> m"
            ' "<>" is replaced by the automatic value. An override without "<>", as in the next
            ' case, replaces the text entirely.
            Assert.Equal("L=10.0 m", text())
            d.TextOverride = "X"
            Assert.Equal("X", text())

            Dim ed As New DimensionTextEditor()
            Assert.Equal("", ed.NormalizeUserInput("   "))
            ' Whitespace-only input counts as a change back to the automatic text, stored as "".
            Assert.True(ed.SetText(d, "  "))           ' blank input: back to the automatic value
            Assert.Equal("", d.TextOverride)
            Assert.False(ed.SetText(New LineEntity(), "x"))
            ' d has no moved text here. A LineEntity is refused by SetText.
            Assert.False(ed.ResetTextPositionAllowed(d))
        Finally
            mgr.Styles.Remove(st)
        End Try
    End Sub

    <Fact>
    Public Sub NetAreaInsideAHoleIsTheHoleAndNeedsAnEnclosingBoundary()
        Dim ents As New List(Of Entity) From {
            New RectangleEntity(New RectangleF(0, 0, 10, 10)),
            New RectangleEntity(New RectangleF(4, 4, 2, 2))}
        ' (5,5) lies inside the 2×2 hole, so the net area is the hole's own 4.
        Assert.Equal(4.0F, BoundaryDetector.CalculateNetAreaAtPoint(ents, New PointF(5, 5)).NetArea, 2)
        ' (20,20) is outside every shape, so no outer boundary is found.
        Assert.Null(BoundaryDetector.CalculateNetAreaAtPoint(ents, New PointF(20, 20)).OuterPolygon)
    End Sub

    <Fact>
    Public Sub HatchAndAreaNeedThreePoints()
        Dim f = NewForm()
        Try
            Answering(HatchDialogOk(), Sub() Type(f, "hatch"))
            Click(f, New PointF(0, 0))
            Click(f, New PointF(4, 0))
            Click(f, New PointF(2, 2), MouseButtons.Right)
            ' Two points and a right-click leave the hatch command running with this status and
            ' create nothing.
            Assert.Equal("Hatch için en az 3 nokta gerekli", Status(f))
            Assert.Equal("hatch", CStr(GetField(f, "CurrentCommand")))
            Assert.Empty(f.Entities)

            Type(f, "area")
            Click(f, New PointF(0, 0))
            Click(f, New PointF(4, 0))
            Dim seen = Answering(Sub(d) Press(d, "OK"), Sub() Click(f, New PointF(2, 2), MouseButtons.Right))
            ' With only two area points the right-click shows no dialog and ends the command.
            Assert.Empty(seen)
            Assert.Equal("", CStr(GetField(f, "CurrentCommand")))
        Finally
            Close(f)
        End Try
    End Sub

End Class
