''' <summary>
''' Drives a real Form1 through the FormDriver helpers, as a user would, and checks layers, drawing
''' properties, text styles, view commands, help windows and the saved user settings. Each fact
''' creates its own form with NewForm and clears and disposes it in a Finally block through Close,
''' so one failing fact leaves no open form behind. Modal windows are answered by the callback
''' passed to Answering. Managers that open further dialogs are worked from inside their own message
''' loop through BeginInvoke. The user settings file and the TextStyleManager singleton outlive any
''' form, so facts that change them restore them through KeepingSettings or by hand.
''' </summary>
Public Class LayerViewTests

    ' ---------- helpers ----------

    Private Shared Function Layers(f As Form1) As LayerManager
        ' GetField tries a field first and then a property, so LayerManagerRef is found whichever
        ' of the two the form declares.
        Return DirectCast(GetField(f, "LayerManagerRef"), LayerManager)
    End Function

    ''' <summary>
    ''' Reads a named member of a form, dialog or control and casts it to T. A wrong T fails here
    ''' with an InvalidCastException rather than later in an assertion.
    ''' </summary>
    Private Shared Function Ctl(Of T)(owner As Object, name As String) As T
        Return DirectCast(GetField(owner, name), T)
    End Function

    ''' <summary>A line on the given layer, put in the drawing as a finished command leaves it.</summary>
    Private Shared Function AddLine(f As Form1, a As PointF, b As PointF, Optional layer As String = "0") As LineEntity
        ' Goes through Add, so the spatial grid is marked dirty and a later click can pick the
        ' line. Without a layer argument the line goes on layer "0".
        Return Add(f, New LineEntity(a, b) With {.Layer = layer})
    End Function

    ''' <summary>
    ''' Reads the form's own currentUnits field rather than the combo text, so a unit the combo
    ''' shows but the form ignored would fail the assertion.
    ''' </summary>
    Private Shared Function UnitOf(f As Form1) As Form1.DrawingUnits
        Return CType(GetField(f, "currentUnits"), Form1.DrawingUnits)
    End Function

    ''' <summary>
    ''' Clicking the midpoint hits the body of the line and not an end. For example, (0,0)–(2,1)
    ''' gives (1, 0.5).
    ''' </summary>
    Private Shared Function Mid(line As LineEntity) As PointF
        Return New PointF((line.StartPoint.X + line.EndPoint.X) / 2, (line.StartPoint.Y + line.EndPoint.Y) / 2)
    End Function

    ''' <summary>Runs body with the user's settings file saved beforehand and put back afterwards.</summary>
    Private Shared Sub KeepingSettings(body As Action)
        ' The same path that BrokenOrIncompleteSettingsFileFallsBackToDefaults writes to directly.
        Dim path = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "WelveZa", "UserSettings.json")
        ' Nothing records that no file existed, so the Finally block deletes whatever the body
        ' wrote instead of restoring it.
        Dim saved = If(IO.File.Exists(path), IO.File.ReadAllText(path), Nothing)
        ' Copied with ToList because Styles is cleared and refilled in the Finally block; a live
        ' reference would be emptied with it.
        Dim styles = TextStyleManager.Instance.Styles.ToList()
        Dim activeStyle = TextStyleManager.Instance.ActiveStyle
        Try
            body()
        Finally
            ' Runs even when body throws, so a failed assertion still leaves the user's real
            ' settings as they were.
            If saved Is Nothing Then IO.File.Delete(path) Else IO.File.WriteAllText(path, saved)
            ' Clear and AddRange keep the same list object, so any other holder of Styles sees the
            ' restored contents.
            TextStyleManager.Instance.Styles.Clear()
            TextStyleManager.Instance.Styles.AddRange(styles)
            TextStyleManager.Instance.ActiveStyle = activeStyle
        End Try
    End Sub

    ' ---------- Layers and styles ----------

    <Fact>
    Public Sub LayerManagerAddsALayerAndMakesItActive()
        ' NewForm shows the form and pumps messages, so Load and Shown have run before any
        ' assertion.
        Dim f = NewForm()
        Try
            ' The callback is given each modal window as it appears; the two branches tell the
            ' layer manager apart from the name dialog it opens.
            Answering(Sub(d)
                          If TypeOf d Is LayerDialog Then
                              ' txtName is the name box of the dialog that btnNew opens.
                              Ctl(Of TextBox)(d, "txtName").Text = "Merdiven"
                              Press(d, "Tamam")
                          ElseIf TypeOf d Is LayerManagerForm Then
                              ' Later, from the dialog's own loop, so the layer dialog it opens is answered too.
                              d.BeginInvoke(New Action(
                                  Sub()
                                      ' PerformClick opens the layer dialog modally and only
                                      ' returns once the Answering timer has filled it in and
                                      ' pressed Tamam.
                                      Ctl(Of ToolStripButton)(d, "btnNew").PerformClick()
                                      Dim grid = Ctl(Of DataGridView)(d, "dgvLayers")
                                      grid.ClearSelection()
                                      ' Rows carry their Layer in Tag. Clearing the selection
                                      ' first makes btnSetActive act on Merdiven alone.
                                      grid.Rows.Cast(Of DataGridViewRow)().First(Function(r) DirectCast(r.Tag, Layer).Name = "Merdiven").Selected = True
                                      Ctl(Of ToolStripButton)(d, "btnSetActive").PerformClick()
                                      ' Closing the manager returns control to LayerManager_Click,
                                      ' and only after that are the form's manager and combo
                                      ' checked.
                                      Press(d, "Kapat")
                                  End Sub))
                          End If
                      End Sub,
                      Sub() CallPrivate(f, "LayerManager_Click", Nothing, EventArgs.Empty))
            ' Both the layer manager and the form's layer combo must show the new layer, so the
            ' form has to refresh its combo once the dialog closes.
            Assert.Equal("Merdiven", Layers(f).AktifKatman.Name)
            Assert.Equal("Merdiven", DirectCast(Ctl(Of ComboBox)(f, "LayerComboBox").SelectedItem, Layer).Name)
        Finally
            Close(f)
        End Try
    End Sub

    ''' <summary>
    ''' Exercises the form's custom layer drop-down: its scrolling, a pick with and without a
    ''' selection, and the per-row toggles.
    ''' </summary>
    <Fact>
    Public Sub LayerDropDownReachesTheLastLayerAndMovesASelectionToAPickedLayer()
        Dim f = NewForm()
        Try
            ' Kept as Object because every member used is reached by reflection.
            Dim combo = GetField(f, "LayerComboBox")
            ' layerControls holds one row control per layer, in list order.
            Dim rows = Ctl(Of List(Of LayerItemControl))(combo, "layerControls")
            Dim bar = Ctl(Of VScrollBar)(combo, "scrollBar")
            ' OnClick opens the drop-down, which builds the rows and the scroll bar used next.
            CallPrivate(combo, "OnClick", EventArgs.Empty)
            ' Dragged to the end, the scroll bar brings the last row into the list.
            CallPrivate(combo, "VScrollBar_Scroll", bar, New ScrollEventArgs(ScrollEventType.Last, bar.Maximum - bar.LargeChange + 1))
            ' The scroll sent just before this uses Maximum - LargeChange + 1, the highest value a
            ' thumb can be dragged to (for example 20 - 5 + 1 = 16), so the list is scrolled fully
            ' to the end.
            Dim last = rows.Last()
            ' The centre of the last row must lie inside the visible height of itemsPanel, so
            ' scrolling really brought it into view.
            Assert.InRange(last.Top + last.Height \ 2, 0, Ctl(Of Panel)(combo, "itemsPanel").Height)
            ' With nothing selected, a row click makes its layer the active layer.
            CallPrivate(last, "OnClick", EventArgs.Empty)
            Assert.Same(last.Layer, Layers(f).AktifKatman)

            ' With an object selected, a pick moves it to that layer and the active layer stays.
            Dim line = AddLine(f, New PointF(0, 0), New PointF(2, 1))
            ' Selecting the line changes what a row click means: the next pick moves the selection
            ' instead of changing the active layer.
            CallPrivate(f, "SelectAllEntities")
            CallPrivate(combo, "OnClick", EventArgs.Empty)
            ' Duvar is one of the layers the form starts with, and is also the layer the selected
            ' line ends up on.
            Dim wall = rows.First(Function(r) r.Layer.Name = "Duvar")
            CallPrivate(wall, "OnClick", EventArgs.Empty)
            ' The selected line is moved to Duvar, while the active layer is still the one picked
            ' before.
            Assert.Equal("Duvar", line.Layer)
            Assert.Same(last.Layer, Layers(f).AktifKatman)

            ' The eye and lock toggles of a row.
            CallPrivate(wall, "picEye_Click", Nothing, EventArgs.Empty)
            ' The eye and the lock each flip their flag once, from a visible and unlocked layer to
            ' a hidden and locked one.
            CallPrivate(wall, "picLock_Click", Nothing, EventArgs.Empty)
            Assert.False(wall.Layer.LayerVisible)
            Assert.True(wall.Layer.Locked)
        Finally
            Close(f)
        End Try
    End Sub

    ''' <summary>
    ''' The all-off and all-on buttons; the all-off one must spare the active layer.
    ''' </summary>
    <Fact>
    Public Sub AllLayersOffKeepsTheActiveLayerOnAndActiveAndAllOnShowsThemAgain()
        Dim f = NewForm()
        Try
            Dim lm = Layers(f)
            ' Kolon is made active so the exception the all-off button makes is visible in the
            ' result.
            lm.AktifKatman = lm.GetLayerByName("Kolon")
            CallPrivate(f, "BtnTumKatmanKapa_Click", Nothing, EventArgs.Empty)
            ' Only Kolon remains visible, and it is still the active layer.
            Assert.Equal({"Kolon"}, lm.TumKatmanlar.Where(Function(l) l.LayerVisible).Select(Function(l) l.Name))
            Assert.Equal("Kolon", lm.AktifKatman.Name)
            CallPrivate(f, "BtnTumKatmanlariAc_Click", Nothing, EventArgs.Empty)
            Assert.All(lm.TumKatmanlar, Sub(l) Assert.True(l.LayerVisible))
        Finally
            Close(f)
        End Try
    End Sub

    ''' <summary>
    ''' Mirrors the visibility fact for locks: the active layer Kapı is left unlocked.
    ''' </summary>
    <Fact>
    Public Sub LockAllLocksEveryLayerButTheActiveOneAndUnlockAllFreesThem()
        Dim f = NewForm()
        Try
            Dim lm = Layers(f)
            lm.AktifKatman = lm.GetLayerByName("Kapı")
            CallPrivate(f, "Btn_TumKatmanKilitle_Click", Nothing, EventArgs.Empty)
            ' Every layer except Kapı is locked, and Kapı is still active.
            Assert.Equal({"Kapı"}, lm.TumKatmanlar.Where(Function(l) Not l.Locked).Select(Function(l) l.Name))
            Assert.Equal("Kapı", lm.AktifKatman.Name)
            CallPrivate(f, "BtnTumKatmanKilitAc_Click", Nothing, EventArgs.Empty)
            Assert.All(lm.TumKatmanlar, Sub(l) Assert.False(l.Locked))
        Finally
            Close(f)
        End Try
    End Sub

    ''' <summary>
    ''' Starts the pick-to-hide command, then picks one line on the active layer and one on Duvar.
    ''' </summary>
    <Fact>
    Public Sub PickedObjectsLayerIsTurnedOffButNotTheActiveLayer()
        Dim f = NewForm()
        Try
            Dim lm = Layers(f)
            ' One line is placed on whatever layer is active at start, and one on Duvar.
            Dim onActive = AddLine(f, New PointF(0, 0), New PointF(2, 0), lm.AktifKatman.Name)
            Dim onWall = AddLine(f, New PointF(0, 1), New PointF(2, 1), "Duvar")
            ' The button only arms the command; the clicks that follow do the picking.
            CallPrivate(f, "BtnScNesneKatmanKapa_Click", Nothing, EventArgs.Empty)
            Click(f, Mid(onActive))
            ' Picking the line on the active layer is refused with a status message, and the layer
            ' stays visible.
            Assert.Contains("kapatılamaz", Status(f))
            Assert.True(lm.AktifKatman.LayerVisible)
            Click(f, Mid(onWall))
            ' The Duvar pick hides the whole Duvar layer, not just the picked line.
            Assert.False(lm.GetLayerByName("Duvar").LayerVisible)
        Finally
            Close(f)
        End Try
    End Sub

    ''' <summary>
    ''' With a selection, the colour, linetype and weight combos restyle the selected objects;
    ''' without one, they set what new objects get.
    ''' </summary>
    <Fact>
    Public Sub CurrentColourLinetypeAndWeightGoToTheSelectionAndToNewObjects()
        Dim f = NewForm()
        Try
            Dim line = AddLine(f, New PointF(0, 0), New PointF(2, 1))
            CallPrivate(f, "SelectAllEntities")
            ' Each combo change is applied at once to the selected line, with no further command
            ' needed.
            Ctl(Of ComboBox)(f, "LayerRenkComboBox1").SelectedItem = "Red"
            Ctl(Of ComboBox)(f, "LayerCizgiTipComboBox1").SelectedItem = "Dash"
            Ctl(Of ComboBox)(f, "LayerCizgiKalinlikComboBox1").SelectedItem = "0.50"
            Assert.Equal({"Red", "Dash"}, {line.Color, line.LineType})
            ' The combo text "0.50" reaches the line as a weight of 0.5.
            Assert.Equal(0.5F, line.GetEffectiveLineWeight())

            ' Clearing the selection first means the new line gets its properties from the current
            ' settings, not from the old line.
            CallPrivate(f, "ClearSelection")
            ' The line command takes two picks; typing an empty line then sends Enter on an empty
            ' box, which ends the command.
            Type(f, "line")
            Click(f, New PointF(0, 3))
            Click(f, New PointF(3, 3))
            Type(f, "")
            ' The last LineEntity is the newly drawn one; NotSame guards against finding the first
            ' line again.
            Dim drawn = f.Entities.OfType(Of LineEntity)().Last()
            Assert.NotSame(line, drawn)
            ' The new line gets the same current values the selection got.
            Assert.Equal({"Red", "Dash"}, {drawn.Color, drawn.LineType})
            Assert.Equal(0.5F, drawn.GetEffectiveLineWeight())
        Finally
            Close(f)
        End Try
    End Sub

    ''' <summary>
    ''' Adding a style is written to the settings file and the singleton, so the fact runs inside
    ''' KeepingSettings.
    ''' </summary>
    <Fact>
    Public Sub TextStyleManagerAddsAStyleThatBecomesTheActiveOne()
        KeepingSettings(
            Sub()
                Dim f = NewForm()
                Try
                    Answering(Sub(d)
                                  ' The style manager is worked from its own message loop, so the
                                  ' windows its buttons open are still handed to this callback.
                                  If TypeOf d Is TextStyleManagerForm Then
                                      d.BeginInvoke(New Action(
                                          Sub()
                                              ' The buttons are pressed in this order: a new style
                                              ' is created, made active, and then the manager is
                                              ' closed.
                                              Press(d, "+ Yeni")
                                              Press(d, "Aktif Yap")
                                              Press(d, "Kapat")
                                          End Sub))
                                  ElseIf TypeOf d Is TextSettingsForm Then
                                      ' The text settings form opened along the way is accepted
                                      ' with its current values.
                                      Press(d, "Uygula")
                                  Else
                                      ' Any other window is an input box. Its first text box gets
                                      ' the name Kapak before OK is pressed.
                                      AllControls(d).OfType(Of TextBox)().First().Text = "Kapak"
                                      Press(d, "OK")
                                  End If
                              End Sub,
                              Sub() CallPrivate(f, "YaziStilleriToolStripMenuItem_Click", Nothing, EventArgs.Empty))
                    ' Both the singleton and the form's style combo must show Kapak as the active
                    ' style.
                    Assert.Equal("Kapak", TextStyleManager.Instance.ActiveStyle.Name)
                    Assert.Equal("Kapak", DirectCast(Ctl(Of ComboBox)(f, "TextStyleComboBox").SelectedItem, TextStyle).Name)
                Finally
                    Close(f)
                End Try
            End Sub)
    End Sub

    ''' <summary>
    ''' Menu-driven font defaults; the only window that opens is the text settings form.
    ''' </summary>
    <Fact>
    Public Sub TextSettingsMenuSetsTheDefaultFontForNewText()
        Dim f = NewForm()
        Try
            Answering(Sub(d)
                          ' Size 24 and Italic are set on the dialog's own controls, then applied
                          ' with Uygula.
                          Ctl(Of NumericUpDown)(d, "NumericFontSize").Value = 24
                          Ctl(Of ComboBox)(d, "ComboBoxFontStyle").SelectedItem = "Italic"
                          Press(d, "Uygula")
                      End Sub,
                      Sub() CallPrivate(f, "TextAyarlariToolStripMenuItem_Click", Nothing, EventArgs.Empty))
            ' The form's textFontSize and textFontStyle fields hold the values used for new text.
            Assert.Equal(24.0F, CSng(GetField(f, "textFontSize")))
            Assert.Equal(FontStyle.Italic, CType(GetField(f, "textFontStyle"), FontStyle))
        Finally
            Close(f)
        End Try
    End Sub

    ''' <summary>
    ''' Changing the unit scales the coordinates and the view so the drawing stays put on screen and
    ''' can still be picked.
    ''' </summary>
    <Fact>
    Public Sub UnitComboConvertsTheDrawingAndKeepsItInViewAndSelectable()
        Dim f = NewForm()
        Try
            Dim units = Ctl(Of ComboBox)(f, "BirimsecComboBox")
            ' Meters is set before the line is added, so the line's coordinates are in meters.
            units.SelectedItem = "Meters"
            Dim line = AddLine(f, New PointF(1, 1), New PointF(3, 2))
            ' The screen position is taken before the conversion, to compare with afterwards.
            Dim onScreen = f.WorldToScreen(line.StartPoint)
            units.SelectedItem = "Centimeters"
            ' Meters to centimeters multiplies by 100: (1,1) becomes (100,100) and (3,2) becomes
            ' (300,200).
            Near(New PointF(100, 100), line.StartPoint)
            Near(New PointF(300, 200), line.EndPoint)
            ' The viewport scale is divided by the same factor, so the start point stays within
            ' half a pixel of where it was.
            Near(onScreen, f.WorldToScreen(line.StartPoint), 0.5F)
            ' A click at the new midpoint (200,150) must find the line, so the pick grid follows
            ' the converted coordinates.
            Click(f, Mid(line))
            Assert.Equal(1, f.SelectedCount)
        Finally
            Close(f)
        End Try
    End Sub

    ' ---------- View ----------

    <Fact>
    Public Sub ZoomInAndOutScaleTheView()
        ' zi multiplies the viewport scale by 1.1 and zo divides it again; for example 1 becomes
        ' 1.1 and then 1. The comparison allows 2 decimals.
        Dim f = NewForm()
        Try
            Dim s0 = f.viewport.Scale
            Type(f, "zi")
            Assert.Equal(s0 * 1.1F, f.viewport.Scale, 2)
            Type(f, "zo")
            Assert.Equal(s0, f.viewport.Scale, 2)
        Finally
            Close(f)
        End Try
    End Sub

    <Fact>
    Public Sub ZoomExtentsBringsAFarDrawingIntoViewAndZoomPreviousGoesBack()
        Dim f = NewForm()
        Try
            ' The line is far from the start-up view, so only ze can bring both ends onto the
            ' canvas.
            Dim line = AddLine(f, New PointF(500, 400), New PointF(560, 430))
            Dim before = f.viewport.Scale
            Type(f, "ze")
            Dim area = Ctl(Of Control)(f, "PanelCanvas").ClientRectangle
            ' Both ends must map to pixels inside the canvas client rectangle.
            Dim lineInView = Sub()
                                 For Each p In {line.StartPoint, line.EndPoint}
                                     Dim s = f.WorldToScreen(p)
                                     Assert.True(area.Contains(CInt(s.X), CInt(s.Y)), s.ToString())
                                 Next
                             End Sub
            lineInView()
            ' zp restores the scale ze replaced, checked to 3 decimals.
            Type(f, "zp")
            Assert.Equal(before, f.viewport.Scale, 3)
            ' a horizontal line alone has a box of zero height and still fits
            line.EndPoint = New PointF(560, 400)
            ' The ends are changed directly, so the cached bounds have to be dropped by hand or ze
            ' would fit the old box.
            line.InvalidateBoundsCache()
            ' Now the box has zero height; ze must still produce a finite view that shows the
            ' line.
            Type(f, "ze")
            lineInView()
        Finally
            Close(f)
        End Try
    End Sub

    <Fact>
    Public Sub ZoomWindowFitsThePickedRectangle()
        Dim f = NewForm()
        Try
            Dim before = f.viewport.Scale
            Type(f, "zw")
            ' Click returns the world point of the rounded pixel it used, so the checks below use
            ' the points actually picked.
            Dim a = Click(f, New PointF(1, 1))
            Dim b = Click(f, New PointF(1.5F, 1.3F))
            ' The window is 0.5 by 0.3 world units, far smaller than the start-up view, so the
            ' scale must grow by more than three times.
            Assert.True(f.viewport.Scale > before * 3)
            Dim area = Ctl(Of Control)(f, "PanelCanvas").ClientRectangle
            For Each p In {a, b}
                Dim s = f.WorldToScreen(p)
                Assert.True(area.Contains(CInt(s.X), CInt(s.Y)), s.ToString())
            Next
        Finally
            Close(f)
        End Try
    End Sub

    <Fact>
    Public Sub PanMovesThePickedPointToTheSecondPick()
        Dim f = NewForm()
        Try
            ' Pan takes a base pick and a target pick, and moves the view so the base lands where
            ' the target was on screen.
            Type(f, "pan")
            Dim a = Click(f, New PointF(1, 1))
            ' The target's screen position is taken before the pan moves the view.
            Dim target = f.WorldToScreen(New PointF(2, 1.5F))
            Click(f, New PointF(2, 1.5F))
            ' The tolerance is 1.5 px because both clicks were rounded to whole pixels.
            Near(target, f.WorldToScreen(a), 1.5F)
        Finally
            Close(f)
        End Try
    End Sub

    <Fact>
    Public Sub RegenMakesAnObjectMovedBehindTheProgramsBackPickableAgain()
        Dim f = NewForm()
        Try
            Dim line = AddLine(f, New PointF(0, 0), New PointF(2, 0))
            ' An empty pick away from the line lets the form build its pick grid with the line at
            ' y = 0. ClearSelection resets the state that pick left.
            Click(f, New PointF(1, 3))
            CallPrivate(f, "ClearSelection")
            ' The points are changed without marking the grid dirty, so picking still holds the
            ' old place.
            line.StartPoint = New PointF(0, 1)
            line.EndPoint = New PointF(2, 1)
            Click(f, New PointF(1, 1))
            ' A click at the new place finds nothing, because the grid is stale.
            Assert.Equal(0, f.SelectedCount)
            ' regen rebuilds the grid, and the same click then selects the line.
            Type(f, "regen")
            Click(f, New PointF(1, 1))
            Assert.Equal(1, f.SelectedCount)
        Finally
            Close(f)
        End Try
    End Sub

    <Fact>
    Public Sub F8TogglesOrthoOnceAlsoWhenTheCanvasHasTheFocus()
        Dim f = NewForm()
        Try
            Dim canvas = GetField(f, "PanelCanvas")
            Dim before = CBool(GetField(f, "OrthoMode"))
            ' The focused canvas previews the key, then the form gets it (KeyPreview).
            CallPrivate(f, "PanelCanvas_PreviewKeyDown", canvas, New PreviewKeyDownEventArgs(Keys.F8))
            ' Two toggles would bring OrthoMode back to its start value, so NotEqual proves there
            ' was a single toggle.
            CallPrivate(f, "Form1_KeyDown", f, New KeyEventArgs(Keys.F8))
            Assert.NotEqual(before, CBool(GetField(f, "OrthoMode")))
            ' The status label text follows the new state.
            Assert.Equal(If(before, "ORTHO: KAPALI", "ORTHO: AÇIK"), Ctl(Of ToolStripStatusLabel)(f, "OrthoToolStripStatusLabel").Text)
        Finally
            Close(f)
        End Try
    End Sub

    <Fact>
    Public Sub EndpointSnapCheckBoxDecidesWhetherAPickSnapsToAnEnd()
        Dim f = NewForm()
        Try
            ' The ends of this line, (0,0) and (10,0), are the snap targets.
            AddLine(f, New PointF(0, 0), New PointF(10, 0))
            ' A new line started a few pixels off an end of that line.
            Dim clicked As PointF
            ' Starts the line command and picks 0.03 units off the given end, then a second point
            ' well away. An empty Enter ends the command, and the start of the new line is
            ' returned.
            Dim firstPoint = Function(nearEnd As PointF) As PointF
                                 Type(f, "line")
                                 clicked = Click(f, New PointF(nearEnd.X + 0.03F, nearEnd.Y + 0.03F))
                                 Click(f, New PointF(nearEnd.X + 2, 4))
                                 Type(f, "")
                                 Return f.Entities.OfType(Of LineEntity)().Last().StartPoint
                             End Function
            ' With snap on, the pick near (10,0) starts the new line exactly on that end.
            Assert.Equal(New PointF(10, 0), firstPoint(New PointF(10, 0)))
            Ctl(Of CheckBox)(f, "ChxBx_EndpointSnap").Checked = False
            ' The other end is used here, so the result cannot come from the earlier pick.
            Dim unsnapped = firstPoint(New PointF(0, 0))
            ' With snap off, the start is the very point the click produced.
            Assert.Equal(clicked, unsnapped)
        Finally
            Close(f)
        End Try
    End Sub

    <Fact>
    Public Sub GridGridSnapAndLineWeightCheckBoxes()
        ' The grid, grid snap and line-weight check boxes and the form state they drive.
        Dim f = NewForm()
        Try
            Dim grid = Ctl(Of CheckBox)(f, "GridCheckBox1"), snap = Ctl(Of CheckBox)(f, "ChkBx_GridSnap")
            grid.Checked = True
            snap.Checked = True
            ' Grid snap only takes effect with the grid on, so the grid is checked first.
            Assert.True(CBool(GetField(f, "GridSnapEnabled")))
            ' Turning the grid off also turns grid snap off and greys it out.
            grid.Checked = False
            ' Turning the grid off clears grid snap, disables its box and clears GridSnapEnabled,
            ' all in one assertion.
            Assert.False(snap.Checked OrElse snap.Enabled OrElse CBool(GetField(f, "GridSnapEnabled")))
            Ctl(Of CheckBox)(f, "ChkBxLWTONOFF").Checked = False
            ' Unchecking ChkBxLWTONOFF turns off the form's line-weight display.
            Assert.False(f.LwtDisplayEnabled)
        Finally
            Close(f)
        End Try
    End Sub

    <Fact>
    Public Sub BackgroundColourComesFromTheColourDialog()
        ' The background colour is taken from the colour dialog the menu opens.
        Dim f = NewForm()
        Try
            Dim canvas = Ctl(Of Control)(f, "PanelCanvas")
            Dim picked As Color
            Answering(Sub(d)
                          ' Picks a colour cell of the dialog whose colour differs from the
                          ' current background, so the assertion proves a real change.
                          Dim cell = AllControls(d).First(Function(c) c.GetType().Name = "SmallColorControl" AndAlso
                                                              CType(GetField(c, "InternalColor"), Color).ToArgb() <> canvas.BackColor.ToArgb())
                          picked = CType(GetField(cell, "InternalColor"), Color)
                          ' Clicking the cell chooses its colour, and OK accepts it.
                          CallPrivate(cell, "OnClick", EventArgs.Empty)
                          Press(d, "OK")
                      End Sub,
                      Sub() CallPrivate(f, "ArkaplanRengiToolStripMenuItem_Click", Nothing, EventArgs.Empty))
            ' Compared with ToArgb because Color equality also compares how the colour was named.
            Assert.Equal(picked.ToArgb(), canvas.BackColor.ToArgb())
        Finally
            Close(f)
        End Try
    End Sub

    <Fact>
    Public Sub ViewMenuHidesAndShowsTheModifyAndDrawPanels()
        ' Each menu item toggles its panel, so two rounds hide both panels and then show them
        ' again.
        Dim f = NewForm()
        Try
            Dim modify = Ctl(Of Panel)(f, "DegistirPaneli"), draw = Ctl(Of Panel)(f, "EntityPaneli")
            CallPrivate(f, "ModifiersPanelToolStripMenuItem_Click", Nothing, EventArgs.Empty)
            CallPrivate(f, "CizimAraclariPaneliniGizlegosterToolStripMenuItem_Click", Nothing, EventArgs.Empty)
            Assert.False(modify.Visible OrElse draw.Visible)
            CallPrivate(f, "ModifiersPanelToolStripMenuItem_Click", Nothing, EventArgs.Empty)
            CallPrivate(f, "CizimAraclariPaneliniGizlegosterToolStripMenuItem_Click", Nothing, EventArgs.Empty)
            Assert.True(modify.Visible AndAlso draw.Visible)
        Finally
            Close(f)
        End Try
    End Sub

    <Fact>
    Public Sub CtrlOneShowsAndHidesThePropertiesOfTheSelection()
        ' Ctrl+1 is sent through the form's OnKeyDown override, not the KeyDown handler.
        Dim f = NewForm()
        Try
            Dim ctrl1 = New KeyEventArgs(Keys.Control Or Keys.D1)
            ' With nothing selected only a hint is shown.
            Dim seen = Answering(Sub(d) Press(d, "OK"), Sub() CallPrivate(f, "OnKeyDown", ctrl1))
            ' With nothing selected a single message box appears, titled starting with Bilgi, and
            ' no properties form is created.
            Assert.StartsWith("Bilgi", Assert.Single(seen))
            Assert.Null(GetField(f, "propertiesForm"))

            AddLine(f, New PointF(0, 0), New PointF(2, 1))
            ' Once something is selected, Ctrl+1 creates the properties form and shows it.
            CallPrivate(f, "SelectAllEntities")
            CallPrivate(f, "OnKeyDown", New KeyEventArgs(Keys.Control Or Keys.D1))
            Dim props = Ctl(Of PropertiesForm)(f, "propertiesForm")
            Assert.True(props.Visible)
            ' A second Ctrl+1 hides the same form rather than closing it, so the instance stays in
            ' propertiesForm.
            CallPrivate(f, "OnKeyDown", New KeyEventArgs(Keys.Control Or Keys.D1))
            Assert.False(props.Visible)
        Finally
            Close(f)
        End Try
    End Sub

    <Fact>
    Public Sub MemoryMonitorOpensAndTakesSamples()
        ' The memory monitor opens without a modal window and samples over time.
        Dim f = NewForm()
        Try
            ' An empty list means no modal window opened; the OK answer is only a fallback.
            Assert.Empty(Answering(Sub(d) Press(d, "OK"), Sub() f.ToggleMemoryMonitor()))
            Dim monitor = DirectCast(GetField(f, "_memoryMonitor"), MemoryMonitorForm)
            Assert.True(monitor.Visible)
            ' Read through the non-generic IList, so the element type does not matter here.
            Dim samples = DirectCast(GetField(monitor, "_samples"), IList)
            ' Waits up to three seconds, pumping messages so the monitor's timer can tick, until
            ' it has two samples.
            Dim until = Date.Now.AddSeconds(3)
            Do While samples.Count < 2 AndAlso Date.Now < until
                Application.DoEvents()
                Threading.Thread.Sleep(20)
            Loop
            Assert.True(samples.Count >= 2, $"{samples.Count} samples")
        Finally
            Close(f)
        End Try
    End Sub

    ' ---------- Help and settings ----------

    <Fact>
    Public Sub AboutBoxShowsVersionAndLicence()
        ' The about box is closed with Kapat; its title and control texts are collected in seen.
        Dim f = NewForm()
        Try
            Dim seen = Answering(Sub(d) Press(d, "Kapat"),
                                 Sub() CallPrivate(f, "WelveZaHakkındaToolStripMenuItem_Click", Nothing, EventArgs.Empty))
            Dim about = Assert.Single(seen)
            ' The version text appears, but not after the prefix "Ver. ".
            Assert.Contains(Form1.YAZILIMSURUMU, about)
            Assert.DoesNotContain("Ver. " & Form1.YAZILIMSURUMU, about)
            ' The licence e-mail comes from the form's LisansEposta value.
            Assert.Contains(f.LisansEposta, about)
        Finally
            Close(f)
        End Try
    End Sub

    <Fact>
    Public Sub CommandTipsWindowShowsTheTipsText()
        ' The tips window closes with Tamam, and one of its texts must contain KOMUT KULLANIM.
        Dim f = NewForm()
        Try
            Dim seen = Answering(Sub(d) Press(d, "Tamam"),
                                 Sub() CallPrivate(f, "KomutKullanımİpuçarıToolStripMenuItem_Click", Nothing, EventArgs.Empty))
            Assert.Contains("KOMUT KULLANIM", Assert.Single(seen))
        Finally
            Close(f)
        End Try
    End Sub

    <Fact>
    Public Sub TypedHelpShowsTheCommandList()
        ' Typing help opens one window whose title starts with Komut Yardımı.
        Dim f = NewForm()
        Try
            Dim seen = Answering(Sub(d) Press(d, "OK"), Sub() Type(f, "help"))
            Assert.StartsWith("Komut Yardımı", Assert.Single(seen))
        Finally
            Close(f)
        End Try
    End Sub

    <Fact>
    Public Sub OnlineManualWithoutABrowserOffersToCopyTheAddress()
        ' Answering Yes to the offered window copies the manual address and reports it in the
        ' status bar.
        Dim f = NewForm()
        Try
            Dim seen = Answering(Sub(d) Press(d, "Yes"),
                                 Sub() CallPrivate(f, "OnlineYardimToolStripMenuItem_Click", Nothing, EventArgs.Empty))
            ' Only one window appears, titled starting with Online Yardım.
            Assert.StartsWith("Online Yardım", Assert.Single(seen))
            Assert.Equal("Kılavuz adresi panoya kopyalandı", Status(f))
        Finally
            Close(f)
        End Try
    End Sub

    <Fact>
    Public Sub SettingsSavedOnCloseAreInUseAfterANewStart()
        KeepingSettings(
            Sub()
                Dim f = NewForm()
                Try
                    Dim lm = Layers(f)
                    lm.AktifKatman = lm.GetLayerByName("Kolon")
                    ' The choice is always a unit different from the current one, so the save
                    ' records a change.
                    Ctl(Of ComboBox)(f, "BirimsecComboBox").SelectedItem = If(UnitOf(f) = Form1.DrawingUnits.Inches, "Feet", "Inches")
                    Ctl(Of ComboBox)(f, "LayerRenkComboBox1").SelectedItem = "Blue"
                    Ctl(Of ComboBox)(f, "LayerCizgiTipComboBox1").SelectedItem = "Dot"
                    Ctl(Of ComboBox)(f, "LayerCizgiKalinlikComboBox1").SelectedItem = "0.70"
                    ' The last style is picked so that restoring it cannot pass by default.
                    Ctl(Of ComboBox)(f, "TextStyleComboBox").SelectedItem = TextStyleManager.Instance.Styles.Last()
                    Ctl(Of Control)(f, "PanelCanvas").BackColor = Color.FromArgb(255, 10, 20, 30)
                    ' Unsaved work: the user closes and does not save the drawing.
                    AddLine(f, New PointF(0, 0), New PointF(1, 1))
                    ' MarkDirty makes closing ask about the unsaved drawing; No discards the
                    ' drawing, yet the settings are still saved.
                    CallPrivate(f, "MarkDirty")
                    Answering(Sub(d) Press(d, "No"), Sub() f.Close())
                Finally
                    ' The form is already closed here; Close only clears its entities and disposes
                    ' it.
                    Close(f)
                End Try
                ' The unit is read from the closed form, the one its settings hold.
                Dim unit = UnitOf(f)
                Dim style = TextStyleManager.Instance.Styles.Last().Name
                ' The active style is reset to the first style, so only loading the saved settings
                ' can bring the last one back.
                TextStyleManager.Instance.ActiveStyle = TextStyleManager.Instance.Styles(0)

                ' The new form loads the file the first form wrote.
                Dim f2 = NewForm()
                Try
                    Assert.Equal("Kolon", Layers(f2).AktifKatman.Name)
                    Assert.Equal(unit, UnitOf(f2))
                    ' The saved colour and linetype come back as the form's current drawing
                    ' values.
                    Assert.Equal({"Blue", "Dot"}, {GetField(f2, "currentDrawingColor"), GetField(f2, "currentDrawingLineType")})
                    Assert.Equal(0.7F, CSng(GetField(f2, "currentDrawingLineWeight")))
                    Assert.Equal(style, TextStyleManager.Instance.ActiveStyle.Name)
                    Assert.Equal(Color.FromArgb(255, 10, 20, 30).ToArgb(), Ctl(Of Control)(f2, "PanelCanvas").BackColor.ToArgb())
                Finally
                    Close(f2)
                End Try
            End Sub)
    End Sub

    ' ---------- Rules the jobs rest on ----------

    <Fact>
    Public Sub UnitConversionScalesEveryKindOfObjectAndComesBack()
        ' Unit conversion factors and how each entity kind scales with them.
        Dim f = NewForm()
        Try
            ' 1 inch is 25.4 mm and 1 foot is 12 inches.
            Assert.Equal(25.4F, f.ConvertUnit(1, Form1.DrawingUnits.Inches, Form1.DrawingUnits.Millimeters), 3)
            Assert.Equal(12.0F, f.ConvertUnit(1, Form1.DrawingUnits.Feet, Form1.DrawingUnits.Inches), 3)

            Dim units = Ctl(Of ComboBox)(f, "BirimsecComboBox")
            ' Meters is set before the entities are made, so their numbers are in meters.
            units.SelectedItem = "Meters"
            Dim circle As New CircleEntity(New PointF(1, 2), 0.5F) With {.Layer = "0"}
            Dim arc As New ArcEntity(New PointF(0, 1), 2, 10, 80) With {.Layer = "0"}
            Dim pline As New PolylineEntity(New List(Of PointF) From {New PointF(0, 0), New PointF(1, 0.5F)}, False) With {.Layer = "0"}
            Dim text As New TextEntity(New PointF(2, 3), "a") With {.Layer = "0", .TextHeight = 0.25F}
            Dim rect As New RectangleEntity(New RectangleF(1, 1, 2, 1)) With {.Layer = "0"}
            f.Entities.AddRange({circle, arc, pline, text, rect})

            ' Meters to millimeters multiplies by 1000: centre (1,2) becomes (1000,2000), and the
            ' radii 0.5 and 2 become 500 and 2000. The text height 0.25 becomes 250.
            units.SelectedItem = "Millimeters"
            Near(New PointF(1000, 2000), circle.CenterPoint)
            Assert.Equal({500.0F, 2000.0F, 250.0F}, {circle.Radius, arc.Radius, text.TextHeight})
            ' The second polyline vertex (1,0.5) becomes (1000,500).
            Near(New PointF(1000, 500), pline.Points(1))
            Near(New PointF(2000, 3000), text.Position)
            ' The rectangle scales both its corner and its size: (1,1,2,1) becomes
            ' (1000,1000,2000,1000).
            Assert.Equal(New RectangleF(1000, 1000, 2000, 1000), rect.WorldRect)

            ' Millimeters to feet and back to meters must round-trip within 3 decimals.
            units.SelectedItem = "Feet"
            units.SelectedItem = "Meters"
            Near(New PointF(1, 2), circle.CenterPoint)
            Assert.Equal(0.5F, circle.Radius, 3)
            Assert.Equal(0.25F, text.TextHeight, 3)
        Finally
            Close(f)
        End Try
    End Sub

    <Fact>
    Public Sub HiddenFrozenAndLockedLayersRuleDrawingAndPicking()
        ' A manager made on its own, without a form.
        Dim lm As New LayerManager()
        Dim hidden As New Layer("H", Color.Red, 0.25F, "Solid") With {.LayerVisible = False}
        Dim frozen As New Layer("F", Color.Red, 0.25F, "Solid") With {.Frozen = True}
        Dim locked As New Layer("L", Color.Red, 0.25F, "Solid") With {.Locked = True}
        For Each l In {hidden, frozen, locked}
            lm.AddLayer(l)
        Next
        ' Builds a line on the named layer; "Yok" is a name no layer has.
        Dim onLayer = Function(name As String) New LineEntity(PointF.Empty, New PointF(1, 1)) With {.Layer = name}
        ' Hidden and frozen layers are not drawn; locked, "0" and the unknown name are drawn.
        Assert.Equal({False, False, True, True, True},
                     {"H", "F", "L", "0", "Yok"}.Select(Function(n) lm.CanDrawEntity(onLayer(n))))
        ' Picking also refuses the locked layer; an unknown layer name is still pickable.
        Assert.Equal({False, False, False, True, True},
                     {"H", "F", "L", "0", "Yok"}.Select(Function(n) lm.CanSelectEntity(onLayer(n))))

        ' In the program: a click does not pick an object on a locked layer, and does after unlocking.
        Dim f = NewForm()
        Try
            Dim door = Layers(f).GetLayerByName("Kapı")
            ' Locking Kapı before the click means the line on it must not be selected.
            door.Locked = True
            Dim line = AddLine(f, New PointF(0, 0), New PointF(2, 0), "Kapı")
            Click(f, Mid(line))
            Assert.Equal(0, f.SelectedCount)
            door.Locked = False
            Click(f, Mid(line))
            ' After unlocking, the same click selects the line.
            Assert.Equal(1, f.SelectedCount)
        Finally
            Close(f)
        End Try
    End Sub

    <Fact>
    Public Sub LayerManagerRefusesToHideTheActiveLayerToDeleteZeroAndToRepeatAName()
        Dim lm As New LayerManager()
        lm.AddLayer(New Layer("Duvar", Color.Green, 0.4F, "Solid"))
        ' Together with layer "0", the count of 2 shows that DUVAR, differing only in case, was
        ' refused.
        lm.AddLayer(New Layer("DUVAR", Color.Red, 0.4F, "Solid"))
        Assert.Equal(2, lm.TumKatmanlar.Count)
        Assert.Throws(Of InvalidOperationException)(Sub() lm.RemoveLayer("0"))
        ' SetCurrentLayer matches names without regard to case, and the active layer then cannot
        ' be removed.
        lm.SetCurrentLayer("duvar")
        Assert.Throws(Of InvalidOperationException)(Sub() lm.RemoveLayer("Duvar"))
        ' An unknown name is an ArgumentException, unlike the refusals above.
        Assert.Throws(Of ArgumentException)(Sub() lm.SetCurrentLayer("Yok"))

        Dim f = NewForm()
        Try
            ' Filled in inside the manager's loop and read after Answering returns.
            Dim visibleCell As Object = Nothing, afterDelete As String = Nothing
            Dim seen = Answering(Sub(d)
                                 If TypeOf d Is LayerManagerForm Then
                                     d.BeginInvoke(New Action(
                                         Sub()
                                             Dim grid = Ctl(Of DataGridView)(d, "dgvLayers")
                                             Dim row = grid.Rows.Cast(Of DataGridViewRow)().First(Function(r) r.Tag Is Layers(f).AktifKatman)
                                             ' Hiding the active layer from the grid is refused
                                             ' with a warning, and the cell goes back to True.
                                             row.Cells("colVisible").Value = False
                                             visibleCell = row.Cells("colVisible").Value
                                             grid.ClearSelection()
                                             ' The first row is layer "0"; its deletion is
                                             ' confirmed with Yes and then refused.
                                             grid.Rows(0).Selected = True ' layer "0"
                                             Ctl(Of ToolStripButton)(d, "btnDelete").PerformClick()
                                             ' The refusal is reported in the manager's status
                                             ' label.
                                             afterDelete = Ctl(Of ToolStripStatusLabel)(d, "lblStatus").Text
                                             ' The new layer is named "duvar", which matches Duvar
                                             ' apart from case, so it is refused with a warning.
                                             Ctl(Of ToolStripButton)(d, "btnNew").PerformClick()
                                             Press(d, "Kapat")
                                         End Sub))
                                 ElseIf TypeOf d Is LayerDialog Then
                                     Ctl(Of TextBox)(d, "txtName").Text = "duvar"
                                     Press(d, "Tamam")
                                 Else
                                     ' Only the window titled Katman Sil gets Yes; every other
                                     ' message box gets OK.
                                     Press(d, If(d.Text = "Katman Sil", "Yes", "OK"))
                                 End If
                             End Sub,
                             Sub() CallPrivate(f, "LayerManager_Click", Nothing, EventArgs.Empty))
            ' The window titles in order: the manager, the warning about hiding, the delete
            ' confirmation, the name dialog, and the warning about the duplicate name.
            Assert.Equal({"Katman Yöneticisi", "Uyarı", "Katman Sil", "Katman Özellikleri", "Uyarı"},
                         seen.Select(Function(s) s.Split(":"c)(0)))
            Assert.Equal(True, visibleCell)
            Assert.Contains("silinemedi", afterDelete)
            ' Nine layers show that neither the delete nor the new name changed the list.
            Assert.Equal(9, Layers(f).TumKatmanlar.Count)
            Assert.True(Layers(f).AktifKatman.LayerVisible)
        Finally
            Close(f)
        End Try
    End Sub

    <Fact>
    Public Sub TextStyleRulesKeepStandartAndUniqueNames()
        Dim mgr = TextStyleManager.Instance
        ' The singleton is restored in the Finally block, so later facts see the original styles.
        Dim styles = mgr.Styles.ToList(), active = mgr.ActiveStyle
        Try
            Dim std = mgr.Styles.First(Function(s) s.IsReadOnly)
            ' The read-only style can be neither removed nor updated; both calls return False.
            Assert.False(mgr.RemoveStyle(std.Name))
            Assert.False(mgr.UpdateStyle(std.Name, New TextStyle(std.Name, "Arial", 30, FontStyle.Bold, 1)))
            Dim a As New TextStyle("Deneme", "Arial", 10, FontStyle.Regular, 0.2F)
            Assert.True(mgr.AddStyle(a))
            ' DENEME clashes with Deneme regardless of case.
            Assert.False(mgr.AddStyle(New TextStyle("DENEME", "Arial", 10, FontStyle.Regular, 0.2F)))
            ' Renaming Deneme to the read-only style's name, even in lower case, is refused.
            Assert.False(mgr.UpdateStyle("Deneme", New TextStyle(std.Name.ToLower(), "Arial", 10, FontStyle.Regular, 0.2F)))
            mgr.ActiveStyle = a
            ' Removing the active style, matched regardless of case, makes the first style active.
            Assert.True(mgr.RemoveStyle("deneme"))
            Assert.Same(mgr.Styles(0), mgr.ActiveStyle)
        Finally
            mgr.Styles.Clear()
            mgr.Styles.AddRange(styles)
            mgr.ActiveStyle = active
        End Try
    End Sub

    <Fact>
    Public Sub BrokenOrIncompleteSettingsFileFallsBackToDefaults()
        KeepingSettings(
            Sub()
                ' The same path KeepingSettings saves and restores.
                Dim path = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "WelveZa", "UserSettings.json")
                Dim f = NewForm()
                Try
                    Dim lm = Layers(f)
                    ' Kapı is set as active and the unit is noted before loading, to detect any
                    ' change.
                    lm.AktifKatman = lm.GetLayerByName("Kapı")
                    Dim unit = UnitOf(f)

                    ' Unknown names leave the form as it is; a missing style name falls back to the first style.
                    IO.File.WriteAllText(path, "{""ActiveLayerName"":""Yok"",""ActiveUnit"":""Parsec"",""ActiveTextStyleName"":""Yok""}")
                    ' Reloads the file just written, while the form is open.
                    JsonSettingsManager.Instance.Load()
                    Assert.Equal("Kapı", lm.AktifKatman.Name)
                    Assert.Equal(unit, UnitOf(f))
                    ' An unknown style name falls back to the first style.
                    Assert.Same(TextStyleManager.Instance.Styles(0), TextStyleManager.Instance.ActiveStyle)

                    ' A file that is not JSON: a warning, then the defaults.
                    IO.File.WriteAllText(path, "{ bozuk")
                    ' Invalid JSON gives one warning window, titled starting with Uyarı.
                    Dim seen = Answering(Sub(d) Press(d, "OK"), Sub() JsonSettingsManager.Instance.Load())
                    Assert.StartsWith("Uyarı", Assert.Single(seen))
                    ' After that warning, Current holds the default style name Standart.
                    Assert.Equal("Standart", JsonSettingsManager.Instance.Current.ActiveTextStyleName)

                    ' No file at all: one with the defaults is written.
                    IO.File.Delete(path)
                    ' With no file at all, loading writes one with the defaults.
                    JsonSettingsManager.Instance.Load()
                    Assert.True(IO.File.Exists(path))
                Finally
                    Close(f)
                End Try
            End Sub)
    End Sub

End Class
