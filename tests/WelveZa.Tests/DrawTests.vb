''' <summary>
''' Tests that each drawing command of Form1 builds the right entity. Every test opens a fresh form,
''' drives it through typed command names, canvas clicks, key presses and scripted dialog answers,
''' then inspects f.Entities, and always closes the form in its Finally block. The asserts compare
''' against the points that Click returns rather than the coordinates requested. The private helpers
''' union bounding boxes and compare their edges within 0.01, so the block and boundary tests can
''' check geometry without exact float equality.
''' </summary>
Public Class DrawTests

    ' ---------- helpers ----------

    ''' <summary>Enter as the keyboard sends it: the form sees it first (KeyPreview).</summary>
    Private Shared Sub Enter(f As Form1)
        ' Finishes the commands that collect points until Enter (pline, spline, mline, and the
        ' reference line in the parallel test).
        PressKey(f, Keys.Enter)
    End Sub

    ''' <summary>The text command's dialogs: the settings dialog (Uygula), then the InputBox with the text.</summary>
    Private Shared Function TextDialogs(text As String) As Action(Of Form)
        ' One handler serves both dialogs, so it branches on type: any dialog that is not a
        ' TextSettingsForm is answered with the text.
        Return Sub(d)
                   If TypeOf d Is TextSettingsForm Then Press(d, "Uygula") Else Reply(text)(d)
               End Sub
    End Function

    Private Shared Function Bounds(ents As IEnumerable(Of Entity)) As RectangleF
        ' Aggregate has no seed, so an empty sequence throws InvalidOperationException; callers
        ' always pass at least one entity.
        Return ents.Select(Function(e) e.GetCachedBoundingBox()).Aggregate(Function(a, b) RectangleF.Union(a, b))
    End Function

    Private Shared Function Extent(p As PolylineEntity) As RectangleF
        ' Builds the box from the raw vertices rather than the entity's cached box, so boundary
        ' results are judged by their actual points.
        Dim xs = p.Points.Select(Function(q) q.X), ys = p.Points.Select(Function(q) q.Y)
        Return RectangleF.FromLTRB(xs.Min(), ys.Min(), xs.Max(), ys.Max())
    End Function

    ''' <summary>
    ''' Compares the four edges one by one through the tolerance comparer, so float noise below 0.01
    ''' per edge still passes.
    ''' </summary>
    Private Shared Sub AssertSameBounds(expected As RectangleF, actual As RectangleF)
        Assert.Equal({expected.Left, expected.Top, expected.Right, expected.Bottom},
                     {actual.Left, actual.Top, actual.Right, actual.Bottom}, New ToleranceComparer())
    End Sub

    Private Class ToleranceComparer
        Implements IEqualityComparer(Of Single)
        Public Overloads Function Equals(x As Single, y As Single) As Boolean Implements IEqualityComparer(Of Single).Equals
            ' For example, 9.995 and 10 count as equal, but 9.98 and 10 do not.
            Return Math.Abs(x - y) < 0.01F
        End Function
        Public Overloads Function GetHashCode(obj As Single) As Integer Implements IEqualityComparer(Of Single).GetHashCode
            ' A constant hash puts every value in one bucket, so two tolerance-equal values such
            ' as 9.999 and 10 are never separated by their hashes.
            Return 0
        End Function
    End Class

    ''' <summary>A line and an ellipse, all selected, with the union of their bounds.</summary>
    Private Shared Function SelectLineAndEllipse(f As Form1) As RectangleF
        f.Entities.Add(New LineEntity(New PointF(0, -1), New PointF(2, 0.5F)) With {.Layer = "0"})
        f.Entities.Add(New EllipseEntity(New PointF(5, 0), New PointF(7, 0), 0.5F, 0, 360) With {.Layer = "0"})
        ' Called by reflection so that both shapes are selected. The bounds are taken before a
        ' block replaces the shapes.
        CallPrivate(f, "SelectAllEntities")
        Return Bounds(f.Entities)
    End Function

    ' ---------- Draw jobs ----------

    <Fact>
    Public Sub LineCommandDrawsALineBetweenTwoClicks()
        Dim f = NewForm()
        Try
            Type(f, "line")
            Dim p1 = Click(f, New PointF(0, 0))
            Dim p2 = Click(f, New PointF(10, 5))
            ' An empty command ends the line after its second point, which is why exactly one
            ' segment is expected.
            Type(f, "")
            Dim line = f.Entities.OfType(Of LineEntity)().Single()
            Assert.Equal(p1, line.StartPoint)
            Assert.Equal(p2, line.EndPoint)
        Finally
            Close(f)
        End Try
    End Sub

    <Fact>
    Public Sub CircleTakesCentreAndRadiusClicksAndRefusesAZeroRadius()
        Dim f = NewForm()
        Try
            Type(f, "circle")
            Dim c = Click(f, New PointF(1, 1))
            ' A second click on the centre gives a zero radius. It is refused and the command
            ' keeps waiting for a radius.
            Click(f, New PointF(1, 1))
            Assert.Empty(f.Entities)
            Assert.StartsWith("Daire - Yarıçap geçersiz", Status(f))
            Dim r = Click(f, New PointF(2, 1))
            Dim circle = f.Entities.OfType(Of CircleEntity)().Single()
            Assert.Equal(c, circle.CenterPoint)
            ' With centre (1,1) and a click at (2,1), the radius is 1, checked to 3 decimals.
            Assert.Equal(r.X - c.X, circle.Radius, 3)
        Finally
            Close(f)
        End Try
    End Sub

    <Fact>
    Public Sub RectangleTakesTypedWidthAndHeightAfterTheFirstCorner()
        Dim f = NewForm()
        Try
            Type(f, "rec")
            Dim corner = Click(f, New PointF(1, 1))
            ' The pointer right of and above the corner: the rectangle grows that way
            Dim canvas = DirectCast(GetField(f, "PanelCanvas"), Control)
            ' The world point one unit right of and above the corner is turned into canvas pixels
            ' and then into screen coordinates, which is what Cursor.Position expects.
            Dim beside = f.WorldToScreen(New PointF(corner.X + 1, corner.Y + 1))
            Cursor.Position = canvas.PointToScreen(New Point(CInt(beside.X), CInt(beside.Y)))
            ' Empty input after the corner makes the command ask for the size. A width of 0 is
            ' refused with a status message and nothing is drawn.
            Answering(Reply("0"), Sub() Type(f, ""))
            Assert.Equal("Geçersiz genişlik", Status(f))
            Assert.Empty(f.Entities)
            ' Replies "2" for the width and then "1" for the height.
            Answering(Reply("2", "1"), Sub() Type(f, ""))
            Dim r = f.Entities.OfType(Of RectangleEntity)().Single().WorldRect
            Assert.Equal({2.0F, 1.0F}, {r.Width, r.Height})
            Assert.Equal(corner.X, r.X)
            ' The height is 1, so Y may be either corner.Y or corner.Y - 1, depending on which
            ' edge the stored rectangle starts from.
            Assert.Contains(r.Y, {corner.Y, corner.Y - 1})
        Finally
            Close(f)
        End Try
    End Sub

    <Fact>
    Public Sub PolylineCollectsClicksUntilEnter()
        Dim f = NewForm()
        Try
            Type(f, "pline")
            Dim pts = {Click(f, New PointF(0, 0)), Click(f, New PointF(2, 0)), Click(f, New PointF(2, 1.5F))}
            Enter(f)
            Assert.Equal(pts, f.Entities.OfType(Of PolylineEntity)().Single().Points)
        Finally
            Close(f)
        End Try
    End Sub

    <Fact>
    Public Sub ArcTakesCentreDiameterEndAndEndAngle()
        Dim f = NewForm()
        Try
            Type(f, "arc")
            Dim c = Click(f, New PointF(0, 0))
            ' With the centre at (0,0), this click is 2 away, which makes a diameter of 2 and
            ' therefore a radius of 1.
            Dim d = Click(f, New PointF(2, 0))
            ' (0,2) lies straight above the centre, so the arc runs from 0 to 90 degrees.
            Click(f, New PointF(0, 2))
            Dim arc = f.Entities.OfType(Of ArcEntity)().Single()
            Assert.Equal(c, arc.CenterPoint)
            Assert.Equal((d.X - c.X) / 2, arc.Radius, 3) ' the second click gives the diameter
            Assert.Equal(0.0F, arc.StartAngle, 1)
            Assert.Equal(90.0F, arc.EndAngle, 0)
        Finally
            Close(f)
        End Try
    End Sub

    <Fact>
    Public Sub PolygonAsksSidesCentreRadiusAndRotation()
        Dim f = NewForm()
        Try
            Type(f, "polygon")
            ' Two sides is below the allowed range of 3 to 1024.
            Type(f, "2")
            Assert.Equal("Kenar sayısı 3 ile 1024 arasında olmalıdır", Status(f))
            ' a count too big for an Integer gets the same answer, and the command keeps asking
            Type(f, "99999999999")
            Assert.Equal("Kenar sayısı 3 ile 1024 arasında olmalıdır", Status(f))
            ' The command is read by reflection to show that it is still active after both
            ' refusals.
            Assert.True(DirectCast(GetField(f, "_polygonCmd"), PolygonDrawCommand).IsActive)
            Assert.Empty(f.Entities)
            ' The prompts then take 5 sides, a centre click, radius "2" and rotation "30", in that
            ' order.
            Type(f, "5")
            Dim c = Click(f, New PointF(1, 1))
            Type(f, "2")
            Type(f, "30")
            Dim pg = f.Entities.OfType(Of PolygonEntity)().Single()
            Assert.Equal(c, pg.CenterPoint)
            Assert.Equal({5.0F, 2.0F, 30.0F}, {CSng(pg.Sides), pg.Radius, pg.RotationAngle})
        Finally
            Close(f)
        End Try
    End Sub

    <Fact>
    Public Sub EllipseTakesBothAxisEndsAndTheMinorDistance()
        Dim f = NewForm()
        Try
            Type(f, "ellips")
            Dim a = Click(f, New PointF(0, 0))
            Dim b = Click(f, New PointF(4, 0))
            ' (2,1) lies 1 from the axis, and the half axis is 2, so the minor ratio is 1 / 2 =
            ' 0.5.
            Click(f, New PointF(2, 1))
            Dim el = f.Entities.OfType(Of EllipseEntity)().Single()
            ' The centre is a computed midpoint, (2,0) here, so it is compared with Near rather
            ' than exact equality.
            Near(New PointF((a.X + b.X) / 2, (a.Y + b.Y) / 2), el.CenterPoint)
            Assert.Equal(b, el.MajorAxisEndPoint)
            Assert.Equal(0.5F, el.MinorAxisRatio, 2)
        Finally
            Close(f)
        End Try
    End Sub

    <Fact>
    Public Sub SplineCollectsControlPointsUntilEnter()
        Dim f = NewForm()
        Try
            Type(f, "spline")
            Dim pts = {Click(f, New PointF(0, 0)), Click(f, New PointF(1, 1)), Click(f, New PointF(2, -1)), Click(f, New PointF(3, 0.5F))}
            Enter(f)
            Assert.Equal(pts, f.Entities.OfType(Of SplineEntity)().Single().ControlPoints)
        Finally
            Close(f)
        End Try
    End Sub

    <Fact>
    Public Sub PointAddsOnePointPerClick()
        Dim f = NewForm()
        Try
            Type(f, "point")
            Dim pts = {Click(f, New PointF(0.5F, 0.5F)), Click(f, New PointF(1.5F, 0.7F))}
            ' One PointEntity per click, in click order.
            Assert.Equal(pts, f.Entities.OfType(Of PointEntity)().Select(Function(p) p.Position))
        Finally
            Close(f)
        End Try
    End Sub

    <Fact>
    Public Sub MultilineCollectsClicksUntilEnter()
        Dim f = NewForm()
        Try
            Type(f, "mline")
            Dim pts = {Click(f, New PointF(0, 0)), Click(f, New PointF(3, 0)), Click(f, New PointF(3, 2))}
            Enter(f)
            Dim ml = f.Entities.OfType(Of MultilineEntity)().Single()
            Assert.Equal(pts, ml.Points)
            ' Only points were clicked, so 2 is the line count the command sets on its own.
            Assert.Equal(2, ml.NumberOfLines)
        Finally
            Close(f)
        End Try
    End Sub

    <Fact>
    Public Sub TextAsksForSettingsThenTheTextAndSkipsAnEmptyText()
        Dim f = NewForm()
        Try
            Type(f, "text")
            ' An empty reply to the text prompt leaves no entity.
            Answering(TextDialogs(""), Sub() Click(f, New PointF(1, 1)))
            Assert.Empty(f.Entities)

            Type(f, "text")
            Dim p As PointF
            Answering(TextDialogs("Kapı Ölçüsü"), Sub() p = Click(f, New PointF(1, 1)))
            Dim t = f.Entities.OfType(Of TextEntity)().Single()
            Assert.Equal("Kapı Ölçüsü", t.TextString)
            Assert.Equal(p, t.Position)
        Finally
            Close(f)
        End Try
    End Sub

    <Fact>
    Public Sub MTextTakesTheTextFromItsDialog()
        Dim f = NewForm()
        Try
            Type(f, "mtext")
            Answering(Sub(d)
                          ' The first multiline TextBox receives text with a CRLF inside, and the
                          ' assert checks that the break survives.
                          AllControls(d).OfType(Of TextBox)().First(Function(c) c.Multiline).Text = "Birinci" & vbCrLf & "İkinci"
                          Press(d, "Tamam")
                      End Sub, Sub() Click(f, New PointF(1, 1)))
            Assert.Equal("Birinci" & vbCrLf & "İkinci", f.Entities.OfType(Of MTextEntity)().Single().TextString)
        Finally
            Close(f)
        End Try
    End Sub

    <Fact>
    Public Sub BoundaryTracesTheRegionAroundTheClickAndTheInnerVariantAddsTheHole()
        Dim f = NewForm()
        Try
            f.Entities.Add(New RectangleEntity(New RectangleF(0, 0, 10, 10)) With {.Layer = "0"})
            f.Entities.Add(New RectangleEntity(New RectangleF(4, 4, 2, 2)) With {.Layer = "0"})
            Type(f, "boundary")
            ' (2,2) lies inside the 10×10 square but outside the 2×2 square at (4,4).
            Click(f, New PointF(2, 2))
            Dim outer = f.Entities.OfType(Of PolylineEntity)().Single()
            Assert.True(outer.IsClosed)
            AssertSameBounds(New RectangleF(0, 0, 10, 10), Extent(outer))

            Type(f, "boundaryinner")
            Click(f, New PointF(2, 2))
            ' Skip(1) drops the polyline from the first run. The inner variant adds two loops, and
            ' the narrower one must be the hole.
            Dim added = f.Entities.OfType(Of PolylineEntity)().Skip(1).ToList()
            Assert.Equal(2, added.Count)
            AssertSameBounds(New RectangleF(4, 4, 2, 2), added.Select(Function(p) Extent(p)).OrderBy(Function(b) b.Width).First())
        Finally
            Close(f)
        End Try
    End Sub

    <Fact>
    Public Sub CtrlBMakesABlockThatDrawsWhereTheSelectionWas()
        Dim f = NewForm()
        Try
            Dim before = SelectLineAndEllipse(f)
            ' Ctrl+B turns the two selected shapes into one reference whose block is registered
            ' with BlockManager.
            PressKey(f, Keys.Control Or Keys.B)
            Dim ref = f.Entities.OfType(Of BlockReference)().Single()
            Assert.Single(f.Entities)
            Assert.NotNull(BlockManager.GetBlock(ref.BlockName))
            AssertSameBounds(before, ref.GetCachedBoundingBox())
        Finally
            Close(f)
        End Try
    End Sub

    <Fact>
    Public Sub MakeBlockButtonMakesABlockThatExplodesBackToTheSelection()
        Dim f = NewForm()
        Try
            Dim before = SelectLineAndEllipse(f)
            DirectCast(GetField(f, "BtnMakeBlock"), Button).PerformClick()
            Dim ref = f.Entities.OfType(Of BlockReference)().Single()
            Assert.StartsWith("Blok", ref.BlockName)
            AssertSameBounds(before, ref.GetCachedBoundingBox())
            ' Explode gives back the component shapes, and their union must match the original
            ' selection.
            AssertSameBounds(before, Bounds(ref.Explode()))
        Finally
            Close(f)
        End Try
    End Sub

    <Fact>
    Public Sub CutAsBlockThenPasteAsBlockPlacesTheBlockAtTheClick()
        Dim f = NewForm()
        Try
            f.Entities.Add(New LineEntity(New PointF(1, 1), New PointF(3, 2)) With {.Layer = "0"})
            ' The state is saved before the cut, so one Ctrl+Z has a state with the line to return
            ' to.
            CallPrivate(f, "SaveState")
            CallPrivate(f, "SelectAllEntities")
            PressKey(f, Keys.Control Or Keys.Shift Or Keys.X)
            Assert.Empty(f.Entities)
            ' the cut is one undo step
            PressKey(f, Keys.Control Or Keys.Z)
            Assert.Single(f.Entities)
            ' Ctrl+Y redoes the cut, so the drawing is empty again before the paste.
            PressKey(f, Keys.Control Or Keys.Y)
            Assert.Empty(f.Entities)
            PressKey(f, Keys.Control Or Keys.Shift Or Keys.V)
            Dim p = Click(f, New PointF(5, 5))
            Dim ref = f.Entities.OfType(Of BlockReference)().Single()
            Assert.Equal(p, ref.InsertionPoint)
            Dim line = ref.Explode().OfType(Of LineEntity)().Single()
            Near(p, line.StartPoint)
            ' The line ran from (1,1) to (3,2), an offset of (2,1). Its start lands on the
            ' insertion point, so the block's base sits at (1,1).
            Near(New PointF(p.X + 2, p.Y + 1), line.EndPoint)
        Finally
            Close(f)
        End Try
    End Sub

    <Fact>
    Public Sub ParallelAndPerpendicularReferencesBendTheNextSegment()
        Dim f = NewForm()
        Try
            Type(f, "line")                         ' the reference line
            Click(f, New PointF(0, 3))
            Click(f, New PointF(4, 3))
            Enter(f)
            Dim parallelButton = DirectCast(GetField(f, "Btn_ParallelRef"), Button)
            Dim perpButton = DirectCast(GetField(f, "BtnDikreferans"), Button)

            Type(f, "line")
            Dim start = Click(f, New PointF(0.5F, 0.5F))
            parallelButton.PerformClick()
            Click(f, New PointF(2, 3))              ' picks the reference line
            Dim p = Click(f, New PointF(2.5F, 1.2F))
            ' Last() is used because the reference line is the first LineEntity.
            Dim first = f.Entities.OfType(Of LineEntity)().Last()
            Near(New PointF(p.X, start.Y), first.EndPoint) ' parallel to y = 3
            ' A second press turns parallel mode off before the perpendicular mode is tried.
            parallelButton.PerformClick()

            perpButton.PerformClick()
            Click(f, New PointF(2, 3))
            Dim q = Click(f, New PointF(3.1F, 2.5F))
            Dim second = f.Entities.OfType(Of LineEntity)().Last()
            Near(New PointF(first.EndPoint.X, q.Y), second.EndPoint) ' perpendicular to it
        Finally
            Close(f)
        End Try
    End Sub

    <Fact>
    Public Sub DynamicInputLockedLengthAndAngleFixTheLineEnd()
        Dim f = NewForm()
        Try
            Type(f, "line")
            Dim start = Click(f, New PointF(0.5F, 0.5F))
            Dim dyn = GetField(f, "dynamicInputForm")
            Assert.True(DirectCast(dyn, Form).Visible)
            For Each field In {"txtL", "txtAci"}
                Dim box = DirectCast(GetField(dyn, field), TextBox)
                box.Text = If(field = "txtL", "1.5", "90")
                ' The private KeyDown handler is invoked with Enter to lock each typed value: a
                ' length of 1.5 and an angle of 90.
                CallPrivate(dyn, "TextBox_KeyDown", box, New KeyEventArgs(Keys.Enter))
            Next
            ' The click's own position is not used: 1.5 at 90 degrees puts the end at start + (0,
            ' 1.5).
            Click(f, New PointF(3, 0.7F))
            Dim line = f.Entities.OfType(Of LineEntity)().Single()
            Near(New PointF(start.X, start.Y + 1.5F), line.EndPoint)
        Finally
            Close(f)
        End Try
    End Sub

End Class
