Imports System.Reflection

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Drives Form1 through its own (private) handlers, as a user's keys and clicks do.</summary>
Friend Module FormDriver

    Private Const Flags As BindingFlags = BindingFlags.Instance Or BindingFlags.Static Or BindingFlags.Public Or BindingFlags.NonPublic

    ''' <summary>Form1 created and shown as My.Application does (Load and Shown run).</summary>
    Function NewForm() As Form1
        Dim f As New Form1()
        f.Show()
        Application.DoEvents()
        Return f
    End Function

    Function CallPrivate(target As Object, name As String, ParamArray args As Object()) As Object
        Dim t = If(TypeOf target Is Type, DirectCast(target, Type), target.GetType())
        Dim m = t.GetMethods(Flags).First(Function(mi) mi.Name = name AndAlso mi.GetParameters().Length = args.Length)
        Return m.Invoke(If(TypeOf target Is Type, Nothing, target), args)
    End Function

    Function GetField(target As Object, name As String) As Object
        Dim fi = target.GetType().GetField(name, Flags)
        If fi IsNot Nothing Then Return fi.GetValue(target)
        Return target.GetType().GetProperty(name, Flags).GetValue(target)
    End Function

    ''' <summary>Types a line in the command box and presses Enter.</summary>
    Sub Type(f As Form1, text As String)
        Dim box = DirectCast(GetField(f, "KomutSatiriTextBox"), TextBox)
        box.Text = text
        CallPrivate(f, "KomutSatiriTextBox_KeyDown", box, New KeyEventArgs(Keys.Enter))
        Application.DoEvents()
    End Sub

    ''' <summary>A click on the canvas at the pixel nearest a world point; returns that pixel's world point.</summary>
    Function Click(f As Form1, world As PointF, Optional button As MouseButtons = MouseButtons.Left) As PointF
        Dim canvas = GetField(f, "PanelCanvas")
        Dim s = f.WorldToScreen(world)
        Dim e As New MouseEventArgs(button, 1, CInt(Math.Round(s.X)), CInt(Math.Round(s.Y)), 0)
        Threading.Thread.Sleep(30) ' MouseMove handles at most one move each 25 ms
        CallPrivate(f, "PanelCanvas_MouseMove", canvas, e)
        CallPrivate(f, "PanelCanvas_MouseDown", canvas, e)
        CallPrivate(f, "PanelCanvas_MouseUp", canvas, e)
        Application.DoEvents()
        Return f.ScreenToWorld(New PointF(e.X, e.Y))
    End Function

    ''' <summary>Press at one world point, move and release at another (a drag on the canvas).</summary>
    Sub Drag(f As Form1, fromPt As PointF, toPt As PointF)
        Dim canvas = GetField(f, "PanelCanvas")
        Dim a = f.WorldToScreen(fromPt), b = f.WorldToScreen(toPt)
        Dim down As New MouseEventArgs(MouseButtons.Left, 1, CInt(a.X), CInt(a.Y), 0)
        Dim up As New MouseEventArgs(MouseButtons.Left, 1, CInt(b.X), CInt(b.Y), 0)
        CallPrivate(f, "PanelCanvas_MouseMove", canvas, down)
        CallPrivate(f, "PanelCanvas_MouseDown", canvas, down)
        CallPrivate(f, "PanelCanvas_MouseMove", canvas, up)
        CallPrivate(f, "PanelCanvas_MouseUp", canvas, up)
        Application.DoEvents()
    End Sub

    ''' <summary>A key on the form, as its key preview receives it (Enter on an empty command box, Delete, Ctrl+V…).</summary>
    Sub PressKey(f As Form1, key As Keys)
        CallPrivate(f, "Form1_KeyDown", f, New KeyEventArgs(key))
        Application.DoEvents()
    End Sub

    ''' <summary>The status bar's command label text.</summary>
    Function Status(f As Form1) As String
        Return DirectCast(GetField(f, "KomutAdiToolStripStatusLabel1"), ToolStripStatusLabel).Text
    End Function

    ''' <summary>Puts an entity in the drawing the way the draw commands leave it (grid marked dirty).</summary>
    Function Add(Of T As Entity)(f As Form1, ent As T) As T
        f.Entities.Add(ent)
        CallPrivate(f, "MarkSpatialGridDirty")
        Return ent
    End Function

    ''' <summary>Asserts two points agree within tol on both axes.</summary>
    Sub Near(expected As PointF, actual As PointF, Optional tol As Single = 0.001F)
        Assert.True(Math.Abs(expected.X - actual.X) < tol AndAlso Math.Abs(expected.Y - actual.Y) < tol, $"expected {expected}, got {actual}")
    End Sub

    ''' <summary>
    ''' Runs body; each modal window that opens meanwhile (MessageBox, InputBox, a dialog) is handed to
    ''' answer, which fills it in and closes it. Returns the texts of the windows answered.
    ''' </summary>
    Function Answering(answer As Action(Of Form), body As Action) As List(Of String)
        Dim seen As New List(Of String)
        Dim known = Application.OpenForms.Cast(Of Form)().ToList()
        Dim t As New Timer With {.Interval = 50}
        AddHandler t.Tick, Sub()
                               Dim dlg = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(x) x.Visible AndAlso Not known.Contains(x))
                               If dlg Is Nothing Then Return
                               known.Add(dlg)
                               seen.Add(dlg.Text & ": " & String.Join(" ", AllTexts(dlg)))
                               answer(dlg)
                           End Sub
        t.Start()
        Try
            body()
        Finally
            t.Dispose()
        End Try
        Return seen
    End Function

    ''' <summary>Answers the InputBoxes that open, in turn, with the given texts.</summary>
    Function Reply(ParamArray texts As String()) As Action(Of Form)
        Dim queue As New Queue(Of String)(texts)
        Return Sub(d)
                   AllControls(d).OfType(Of TextBox)().First().Text = queue.Dequeue()
                   Press(d, "OK")
               End Sub
    End Function

    ''' <summary>Presses the dialog's button whose text is given (OK, Evet, Tamam…).</summary>
    Sub Press(dlg As Form, buttonText As String)
        DirectCast(AllControls(dlg).First(Function(c) TypeOf c Is Button AndAlso c.Text.Replace("&", "") = buttonText), Button).PerformClick()
    End Sub

    Function AllControls(c As Control) As IEnumerable(Of Control)
        Return c.Controls.Cast(Of Control)().SelectMany(Function(x) {x}.Concat(AllControls(x)))
    End Function

    Function AllTexts(c As Control) As IEnumerable(Of String)
        Return AllControls(c).Select(Function(x) x.Text).Where(Function(s) Not String.IsNullOrEmpty(s))
    End Function

    Sub Close(f As Form1)
        f.Entities.Clear()
        f.Dispose()
    End Sub

End Module
