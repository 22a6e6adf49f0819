''' <summary>
''' Exercises selection and boundary detection, mostly by driving a live Form1 with clicks, drags,
''' keys and typed commands and then reading its private _selectionManager through Selected. Some
''' tests call SelectionManager or BoundaryDetector directly, with no form. Each form-based test
''' closes its form in Finally. EllipseEntity is built from a centre, a major-axis end point, a
''' minor/major ratio and, for arcs, start and end parameters in degrees, as the worked areas below
''' show.
''' </summary>
Public Class SelectionTests

    ''' <summary>
    ''' Copies the private selection into a list for comparison with List(Of Entity) values.
    ''' </summary>
    Private Shared Function Selected(f As Form1) As List(Of Entity)
        Return DirectCast(GetField(f, "_selectionManager"), SelectionManager).Selected.ToList()
    End Function

    <Fact>
    Public Sub ClickOnOverlappingEntitiesPicksTheOneDrawnLast()
        Dim f = NewForm()
        Try
            ' uzun runs far past the click point, so both lines lie under (5,0); the later-added
            ' kisa must win.
            Dim uzun As New LineEntity(New PointF(-1000, 0), New PointF(1000, 0))
            Dim kisa As New LineEntity(New PointF(4, 0), New PointF(6, 0))
            Add(f, uzun)
            Add(f, kisa)
            Click(f, New PointF(5, 0))
            Assert.Equal(New List(Of Entity) From {kisa}, Selected(f))
        Finally
            Close(f)
        End Try
    End Sub

    <Fact>
    Public Sub ClickRulesCtrlTogglesShiftRemovesPlainReplaces()
        Dim a As New LineEntity(New PointF(0, 0), New PointF(1, 0))
        Dim b As New LineEntity(New PointF(0, 1), New PointF(1, 1))
        Dim m As New SelectionManager()
        ' Plain click on an empty selection selects a.
        m.ApplyClickSelection(a, False, False)
        ' Second argument is Ctrl: b joins a instead of replacing it.
        m.ApplyClickSelection(b, True, False)
        Assert.Equal(New List(Of Entity) From {a, b}, m.Selected.ToList())
        ' Ctrl on an already selected entity removes it.
        m.ApplyClickSelection(a, True, False)
        Assert.Equal(New List(Of Entity) From {b}, m.Selected.ToList())
        ' Third argument is Shift, which removes b and leaves nothing.
        m.ApplyClickSelection(b, False, True)
        Assert.Empty(m.Selected)
        m.ApplyClickSelection(a, False, False)
        ' A plain click replaces the whole selection, leaving only b.
        m.ApplyClickSelection(b, False, False)
        Assert.Equal(New List(Of Entity) From {b}, m.Selected.ToList())
    End Sub

    <Fact>
    Public Sub WindowSelectsWhatLiesInsideAndCrossingWhatItTouches()
        Dim f = NewForm()
        Try
            Dim icerde As New LineEntity(New PointF(1, 1), New PointF(2, 1))
            ' tasan starts inside the 0..5 box and runs to x = 50, so it can be crossed but never
            ' enclosed.
            Dim tasan As New LineEntity(New PointF(1, 3), New PointF(50, 3))
            Dim disarda As New LineEntity(New PointF(20, 20), New PointF(30, 20))
            Add(f, icerde)
            Add(f, tasan)
            Add(f, disarda)
            ' Soldan sağa: pencere.
            Drag(f, New PointF(0, 5), New PointF(5, 0))
            Assert.Equal(New List(Of Entity) From {icerde}, Selected(f))
            ' Sağdan sola: temaslı.
            Drag(f, New PointF(5, 0), New PointF(0, 5))
            Assert.Equal(New List(Of Entity) From {icerde, tasan}, Selected(f))
        Finally
            Close(f)
        End Try
    End Sub

    <Fact>
    Public Sub PreviousSelectionBringsBackOnlyWhatIsStillDrawn()
        Dim f = NewForm()
        Try
            Add(f, New LineEntity(New PointF(1, 1), New PointF(3, 1)))
            Dim b = Add(f, New LineEntity(New PointF(1, 3), New PointF(3, 3)))
            ' Both lines lie in the box; the click then keeps only the first, which Delete
            ' removes.
            Drag(f, New PointF(0, 5), New PointF(5, 0))
            Click(f, New PointF(1.5F, 1))
            PressKey(f, Keys.Delete)
            ' The selection just before was only the deleted line, so nothing drawn is left to
            ' bring back.
            Type(f, "ps")
            Assert.Empty(Selected(f))
            ' Of the earlier window selection only b is still drawn, so b alone returns.
            Type(f, "ps")
            Assert.Equal(New List(Of Entity) From {b}, Selected(f))
        Finally
            Close(f)
        End Try
    End Sub

    <Fact>
    Public Sub DeleteWhileTypingInTheCommandBoxKeepsTheSelection()
        Dim f = NewForm()
        Try
            Dim a = Add(f, New LineEntity(New PointF(1, 1), New PointF(3, 1)))
            Click(f, New PointF(2, 1))
            Dim box = DirectCast(GetField(f, "KomutSatiriTextBox"), TextBox)
            box.Text = "abc"
            f.Activate()
            box.Focus()
            ' With text in the box and the caret at 0, Delete has a character to remove there.
            box.SelectionStart = 0
            ' Lets the focus change take effect before Focused is checked.
            Application.DoEvents()
            Assert.True(box.Focused)
            ' the key goes to ProcessCmdKey first, then to the form's key preview
            If Not CBool(CallPrivate(f, "ProcessCmdKey", New Message(), Keys.Delete)) Then PressKey(f, Keys.Delete)
            Assert.Contains(a, f.Entities)
            Assert.Equal(New List(Of Entity) From {a}, Selected(f))
        Finally
            Close(f)
        End Try
    End Sub

    <Fact>
    Public Sub NetAreaInsideAFullEllipseIsTheEllipseArea()
        ' Centre (0,0), axis end (10,0), ratio 0.5: semi-axes 10 and 5, area π·10·5 = 50π ≈
        ' 157.08.
        Dim elips As New EllipseEntity(New PointF(0, 0), New PointF(10, 0), 0.5F)
        Dim r = BoundaryDetector.CalculateNetAreaAtPoint(New List(Of Entity) From {elips}, New PointF(1, 1))
        ' A small tolerance allows for the area being computed from a sampled outline.
        Assert.InRange(r.NetArea, Math.PI * 50 - 0.1, Math.PI * 50 + 0.1)
    End Sub

    <Fact>
    Public Sub BoundaryOnLinesAndAnEllipticalArcMakesTheClosedOutline()
        Dim f = NewForm()
        Try
            ' 10 x 5 dikdörtgenin üstü, yarı eksenleri 5 ve 3 olan yarım elips yayıyla kapanır.
            Add(f, New LineEntity(New PointF(0, 0), New PointF(10, 0)))
            Add(f, New LineEntity(New PointF(10, 0), New PointF(10, 5)))
            Add(f, New LineEntity(New PointF(0, 0), New PointF(0, 5)))
            ' Centre (5,5), axis end (10,5), ratio 0.6: semi-axes 5 and 3; parameters 0..180 run
            ' from (10,5) over the top at y = 8 to (0,5), joining the two side lines.
            Add(f, New EllipseEntity(New PointF(5, 5), New PointF(10, 5), 0.6F, 0F, 180.0F))
            Type(f, "bo")
            ' (5, 6.5) is above the rectangle but under the arc's top, so it lies inside the
            ' outline.
            Click(f, New PointF(5, 6.5F))
            Dim sinir = f.Entities.OfType(Of PolylineEntity)().Single()
            Assert.True(sinir.IsClosed)
            ' Rectangle 10·5 = 50 plus half of π·5·3 ≈ 23.56, about 73.56.
            Dim beklenen = 50 + Math.PI * 5 * 3 / 2
            Assert.InRange(BoundaryDetector.CalculatePolygonArea(sinir.Points), beklenen - 0.05, beklenen + 0.05)
        Finally
            Close(f)
        End Try
    End Sub

    <Fact>
    Public Sub EllipticalArcIsDrawnOnItsWorldSide()
        Dim f = NewForm()
        Try
            ' Yay dünya Y'sinde yukarı bakar (parametre 0..180); ekranda da tepesi yukarıda olmalı.
            Dim s = f.viewport.Scale
            Dim c = f.ScreenToWorld(New PointF(200, 200))
            ' c lies under screen pixel (200,200); 100/s world units is 100 pixels, so the arc
            ' reaches 100 pixels to each side and, at ratio 0.5, 50 pixels up or down.
            Dim yay As New EllipseEntity(c, New PointF(c.X + 100 / s, c.Y), 0.5F, 0F, 180.0F)
            Using bmp As New Bitmap(400, 400), g = Graphics.FromImage(bmp)
                yay.Draw(g, Nothing)
                ' True when any of the seven pixels around row y in column 200 is not transparent.
                Dim ciziliMi = Function(y As Integer) Enumerable.Range(y - 3, 7).Any(Function(yy) bmp.GetPixel(200, yy).A > 0)
                ' World Y up means a smaller screen row, so the arc's top should be near row 150
                ' (200 − 50) and nothing near 250.
                Assert.True(ciziliMi(150))
                Assert.False(ciziliMi(250))
            End Using
        Finally
            Close(f)
        End Try
    End Sub

End Class
