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
        CallPrivate(f, "PanelCanvas_MouseMove", canvas, e)
        CallPrivate(f, "PanelCanvas_MouseDown", canvas, e)
        CallPrivate(f, "PanelCanvas_MouseUp", canvas, e)
        Application.DoEvents()
        Return f.ScreenToWorld(New PointF(e.X, e.Y))
    End Function

    Sub Close(f As Form1)
        f.Entities.Clear()
        f.Dispose()
    End Sub

End Module
