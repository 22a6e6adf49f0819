''' <summary>
''' Drives Form1 through its private menu handlers, ProcessCmdKey and typed commands. The tests
''' check that a settings dialog feeds the next command, that menu items start commands or toggle
''' modes, and what Escape ends: a command, a pan or a selection. The zoom-speed test writes its
''' value through the dialog and reads it back in a second form. So it saves the user's
''' UserSettings.json first and restores it, or deletes it if it was absent.
''' </summary>
Public Class SettingsAndCommandTests

    ''' <summary>
    ''' Escape goes to ProcessCmdKey by reflection with an empty Message; DoEvents lets the UI work
    ''' this queues run before the caller checks state.
    ''' </summary>
    Private Shared Sub PressEscape(f As Form1)
        CallPrivate(f, "ProcessCmdKey", New Message(), Keys.Escape)
        Application.DoEvents()
    End Sub

    <Fact>
    Public Sub MultilineSettingsReachTheNextMultiline()
        Dim f = NewForm()
        Try
            Answering(Sub(d)
                          If TypeOf d Is MultilineSettingsForm Then
                              ' Offset 0.5 and 3 lines, checked on the created entity below.
                              AllControls(d).First(Function(c) c.Name = "txtOffset").Text = "0.5"
                              AllControls(d).First(Function(c) c.Name = "txtLines").Text = "3"
                          End If
                          ' OK is pressed on every dialog, whichever form it is.
                          Press(d, "OK")
                      End Sub,
                      Sub() CallPrivate(f, "MultilineAyariToolStripMenuItem_Click", Nothing, EventArgs.Empty))
            Type(f, "multiline")
            Click(f, New PointF(0, 0))
            Click(f, New PointF(10, 0))
            ' Two points, then a right click ends the multiline.
            Click(f, New PointF(10, 0), MouseButtons.Right)
            Dim ml = f.Entities.OfType(Of MultilineEntity)().Single()
            Assert.Equal(3, ml.NumberOfLines)
            Assert.Equal(0.5F, ml.OffsetDistance)
        Finally
            Close(f)
        End Try
    End Sub

    <Fact>
    Public Sub MultilineAndOrthoMenuItemsStartTheirCommands()
        Dim f = NewForm()
        Try
            DirectCast(GetField(f, "MultilineToolStripMenuItem"), ToolStripMenuItem).PerformClick()
            Assert.Equal("multiline", GetField(f, "CurrentCommand"))
            ' Reading the starting value first lets the check hold whichever way it starts: one
            ' click must invert it.
            Dim ortho = CBool(GetField(f, "OrthoMode"))
            DirectCast(GetField(f, "OrthoToolStripMenuItem"), ToolStripMenuItem).PerformClick()
            Assert.Equal(Not ortho, CBool(GetField(f, "OrthoMode")))
        Finally
            Close(f)
        End Try
    End Sub

    <Fact>
    Public Sub EscapeDuringPolygonLeavesNoPolygonAndNoCommand()
        Dim f = NewForm()
        Try
            Type(f, "polygon")
            ' The typed 5 answers the polygon command before the click starts it.
            Type(f, "5")
            Click(f, New PointF(0, 0))
            Assert.True(DirectCast(GetField(f, "_polygonCmd"), PolygonDrawCommand).IsActive)
            PressEscape(f)
            ' Escape must undo all of it: command inactive, CurrentCommand empty, no preview and
            ' no entity added.
            Assert.False(DirectCast(GetField(f, "_polygonCmd"), PolygonDrawCommand).IsActive)
            Assert.True(String.IsNullOrEmpty(CStr(GetField(f, "CurrentCommand"))))
            Assert.Null(GetField(f, "PreviewEntity"))
            Assert.Empty(f.Entities)
        Finally
            Close(f)
        End Try
    End Sub

    <Fact>
    Public Sub EscapeWithNoCommandEndsPanOrClearsTheSelection()
        Dim f = NewForm()
        Try
            f.Entities.Add(New LineEntity(New PointF(0, 0), New PointF(1, 1)))
            Type(f, "pan")
            ' With pan running, Escape must end both the pan and the command.
            PressEscape(f)
            Assert.True(String.IsNullOrEmpty(CStr(GetField(f, "CurrentCommand"))))
            Assert.False(CBool(GetField(f, "isPanning")))
            CallPrivate(f, "SelectAllEntities")
            ' With no command left, Escape clears the selection instead, and the status line says
            ' so.
            PressEscape(f)
            Assert.Equal("Seçim temizlendi", Status(f))
        Finally
            Close(f)
        End Try
    End Sub

    <Fact>
    Public Sub SavedZoomSpeedIsInUseAfterANewStart()
        ' The user settings file under application data; its text is kept so Finally can write it
        ' back.
        Dim path = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "WelveZa", "UserSettings.json")
        Dim saved = If(IO.File.Exists(path), IO.File.ReadAllText(path), Nothing)
        Try
            Dim f = NewForm()
            Try
                Answering(Sub(d)
                              ' The zoom speed dialog's first TextBox takes 1.7.
                              AllControls(d).OfType(Of TextBox)().First().Text = "1.7"
                              Press(d, "OK")
                          End Sub,
                          Sub() CallPrivate(f, "ZoomHIZIToolStripMenuItem_Click", Nothing, EventArgs.Empty))
            Finally
                Close(f)
            End Try
            ' A fresh form can only have 1.7 from what was saved.
            Dim f2 = NewForm()
            Try
                Assert.Equal(1.7F, f2.ZoomHizi)
            Finally
                Close(f2)
            End Try
        Finally
            If saved Is Nothing Then IO.File.Delete(path) Else IO.File.WriteAllText(path, saved)
        End Try
    End Sub

End Class
