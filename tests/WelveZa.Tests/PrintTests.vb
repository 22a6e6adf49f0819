Imports System.Drawing.Printing

Public Class PrintTests

    ' A line from (0,0) to (10,5) drawn with the line command.
    Private Shared Function FormWithLine() As Form1
        Dim f = NewForm()
        Type(f, "line")
        Click(f, New PointF(0, 0))
        Click(f, New PointF(10, 5))
        ' Type(f, "") follows the two clicks, so the form this helper returns holds exactly one
        ' LineEntity from (0,0) to (10,5), which the tests below rely on.
        Type(f, "")
        Return f
    End Function

    ' Dosya > Yazdır opens the modeless settings dialog.
    Private Shared Function OpenPrintDialog(f As Form1) As PrintSettingsForm
        ' The menu handler is invoked directly with no sender. DoEvents then lets the modeless
        ' dialog show and register in OpenForms before it is looked up, and Last takes the most
        ' recently opened instance.
        CallPrivate(f, "YazdirToolStripMenuItem_Click", Nothing, EventArgs.Empty)
        Application.DoEvents()
        Return Application.OpenForms.OfType(Of PrintSettingsForm)().Last()
    End Function

    <Fact>
    Public Sub PrintedPageHasTheLineWhereScaleAndPaperPutIt()
        Dim f = FormWithLine()
        Try
            Dim line = f.Entities.OfType(Of LineEntity)().Single()
            ' An upper half circle around the line's middle, inside the line's extent.
            f.Entities.Add(New ArcEntity(New PointF(5, 2.5F), 1, 0, 180) With {.Layer = "0"})
            Dim a4 As New PaperSize("A4", 827, 1169)
            ' The print area is computed the same way the form computes it for printing: portrait
            ' A4 at 827 x 1169 hundredths of an inch, scale "1:100".
            Dim area = DirectCast(CallPrivate(f, "ComputePrintAreaForSettings", f.Entities, a4, False, "1:100"), RectangleF)
            Using settings As New PrintSettingsForm With {.PrintEntities = f.Entities, .PrintLayerManager = DirectCast(GetField(f, "LayerManagerRef"), LayerManager)}
                Using bmp As New Bitmap(827, 1169), g = Graphics.FromImage(bmp)
                    ' Each margin is 50 px, since 50 + 727 + 50 = 827 and 50 + 1069 + 50 = 1169.
                    Dim margins As New Rectangle(50, 50, 727, 1069)
                    CallPrivate(f, "PrintLayout", Nothing, New PrintPageEventArgs(g, margins, New Rectangle(0, 0, 827, 1169), Nothing),
                                area, "1:100", a4, False, settings)
                    ' A4 at 1:100 covers 21.0 m across; the drawing's centre sits in the middle of the
                    ' margins, world Y upward.
                    Dim s = 727 / (827 * 0.254F / 10)
                    Dim c As New PointF((line.StartPoint.X + line.EndPoint.X) / 2, (line.StartPoint.Y + line.EndPoint.Y) / 2)
                    ' The centre c = (5,2.5) lands at (413.5, 584.5). Y is subtracted so that
                    ' larger world Y moves up the page.
                    Dim onPage = Function(p As PointF) New PointF(50 + 727 / 2.0F + (p.X - c.X) * s, 50 + 1069 / 2.0F - (p.Y - c.Y) * s)
                    ' Any pixel darker than 0.8 brightness within a 5 x 5 block counts as ink,
                    ' which tolerates rounding and thin strokes.
                    Dim inked = Function(p As PointF) As Boolean
                                    For dx = -2 To 2
                                        For dy = -2 To 2
                                            If bmp.GetPixel(CInt(p.X) + dx, CInt(p.Y) + dy).GetBrightness() < 0.8 Then Return True
                                        Next
                                    Next
                                    Return False
                                End Function
                    ' quarter is (2.5,1.25), which maps to about (327, 628); its mirror image
                    ' (2.5,3.75) maps to about (327, 541), well away from any printed stroke.
                    Dim quarter As New PointF(line.StartPoint.X + (line.EndPoint.X - line.StartPoint.X) / 4,
                                              line.StartPoint.Y + (line.EndPoint.Y - line.StartPoint.Y) / 4)
                    Assert.True(inked(onPage(quarter)))
                    ' The end point (10,5) maps to about (586.6, 498), so a print that clipped or
                    ' shifted the drawing would miss it.
                    Assert.True(inked(onPage(line.EndPoint)))
                    ' Not mirrored top to bottom.
                    Assert.False(inked(onPage(New PointF(quarter.X, 2 * c.Y - quarter.Y))))
                    ' The arc is printed as the arc, ending level with its centre, and so is it in
                    ' the dialog's page preview.
                    Assert.True(inked(onPage(New PointF(c.X - 1, c.Y))))
                    ' The page is wiped first so that this check sees only what the preview
                    ' routine draws, using the same page mapping.
                    g.Clear(Color.White)
                    CallPrivate(settings, "DrawEntityForPreview", g, f.Entities.OfType(Of ArcEntity)().Single(), New Func(Of PointF, PointF)(AddressOf onPage.Invoke), 1.0F)
                    Assert.True(inked(onPage(New PointF(c.X - 1, c.Y))))
                End Using
            End Using
        Finally
            Close(f)
        End Try
    End Sub

    <Fact>
    Public Sub EachDialogResultRunsItsBranchAndClosesTheDialog()
        Dim f = FormWithLine()
        Try
            ' İptal: nothing opens, the dialog closes.
            Dim dlg = OpenPrintDialog(f)
            ' Each window raised while the action runs is closed by the first delegate. For
            ' Cancel, the collection Answering returns must stay empty.
            Assert.Empty(Answering(Sub(d) d.Close(), Sub() Press(dlg, "İptal")))
            Assert.True(dlg.IsDisposed)

            ' Closing the window counts as Cancel too.
            dlg = OpenPrintDialog(f)
            Assert.Empty(Answering(Sub(d) d.Close(), Sub() dlg.Close()))
            Assert.True(dlg.IsDisposed)

            ' Tamam: the full-screen preview.
            dlg = OpenPrintDialog(f)
            Dim seen = Answering(Sub(d) d.Close(), Sub() Press(dlg, "Tamam"))
            ' Exactly one window may appear, and its text identifies the preview.
            Assert.StartsWith("Baskı Önizleme", seen.Single())
            Assert.True(dlg.IsDisposed)

            ' Print: doc.Print, its success message, and the page lands as a PDF (CUPS's PDF printer, ~/PDF).
            Dim pdfDir = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile), "PDF")
            ' PDFs already present are counted, so that an older file is not taken as this run's
            ' output.
            Dim before = If(IO.Directory.Exists(pdfDir), IO.Directory.GetFiles(pdfDir, "*.pdf").Length, 0)
            dlg = OpenPrintDialog(f)
            ' This is called before NotifyFinish, so that the print branch reads properties
            ' matching the dialog's current controls.
            CallPrivate(dlg, "ApplySettingsToProperties")
            seen = Answering(Sub(d) d.Close(), Sub() dlg.NotifyFinish(DialogResult.OK, True))
            Assert.StartsWith("Başarılı:", seen.Single())
            Assert.True(dlg.IsDisposed)
            Dim landed = Function() IO.Directory.Exists(pdfDir) AndAlso IO.Directory.GetFiles(pdfDir, "*.pdf").Length > before
            Dim waited = Stopwatch.StartNew()
            ' The PDF can appear after NotifyFinish returns. The folder is therefore polled every
            ' 200 ms for up to 20 s.
            While Not landed() AndAlso waited.ElapsedMilliseconds < 20000
                Threading.Thread.Sleep(200)
            End While
            Assert.True(landed(), "no printed PDF in " & pdfDir)
        Finally
            Close(f)
        End Try
    End Sub

    <Fact>
    Public Sub ALeftDoubleClickOnThePreviewTurnsFullScreenOn()
        Using doc As New PrintDocument(), preview As New PrintPreviewFullScreenForm(doc, "")
            preview.Show()
            Dim ctl = DirectCast(GetField(preview, "_previewControl"), Control)
            ' Both messages are fed straight into the control's WndProc, so no real mouse input is
            ' needed. The button-up follows the double-click as it would in a real click sequence.
            For Each msg In {&H203, &H202} ' WM_LBUTTONDBLCLK, WM_LBUTTONUP
                CallPrivate(ctl, "WndProc", Message.Create(ctl.Handle, msg, New IntPtr(1), IntPtr.Zero))
            Next
            Assert.True(CBool(GetField(preview, "_isFullScreen")))
        End Using
    End Sub

    <Fact>
    Public Sub AreaPickOnTheCanvasReachesTheDialogAndRightClickCancelsIt()
        Dim f = FormWithLine()
        Try
            Dim dlg = OpenPrintDialog(f)
            ' The pick button is pressed with the window option selected.
            DirectCast(GetField(dlg, "rdoWindow"), RadioButton).Checked = True
            Press(dlg, "Alan Seç...")
            ' The dialog stays hidden while points are picked on the canvas.
            Assert.False(dlg.Visible)
            Dim p1 = Click(f, New PointF(-1, -1))
            Dim p2 = Click(f, New PointF(4, 3))
            Application.DoEvents()
            ' The expected area starts at the first picked point and extends to the second, so
            ' picking lower-left then upper-right gives positive width and height.
            Assert.Equal(New RectangleF(p1.X, p1.Y, p2.X - p1.X, p2.Y - p1.Y), dlg.SelectedWindowArea)
            Assert.True(dlg.Visible)

            Press(dlg, "Alan Seç...")
            ' A right click in the middle of a pick ends picking mode, leaves the area empty and
            ' brings the dialog back.
            Click(f, New PointF(2, 2), MouseButtons.Right)
            Application.DoEvents()
            Assert.False(CBool(GetField(f, "_printWindowSelecting")))
            Assert.True(dlg.SelectedWindowArea.IsEmpty)
            Assert.True(dlg.Visible)
            dlg.Close()
        Finally
            Close(f)
        End Try
    End Sub

    <Fact>
    Public Sub ColorPenTableShowsAndKeepsTheDialogsTable()
        Dim f = FormWithLine()
        Try
            Dim dlg = OpenPrintDialog(f)
            DirectCast(GetField(dlg, "rdoWeightByColor"), RadioButton).Checked = True
            Dim rows As Integer = -1
            ' The table window's grid rows are counted before Tamam accepts it. The dialog's
            ' ColorPenTable must then still hold the same 11 entries.
            Answering(Sub(d)
                          rows = AllControls(d).OfType(Of DataGridView)().Single().Rows.Count
                          Press(d, "Tamam")
                      End Sub,
                      Sub() Press(dlg, "Renk-Kalem Tablosu..."))
            Assert.Equal(11, rows)
            Assert.Equal(11, dlg.ColorPenTable.Count)
            dlg.Close()
        Finally
            Close(f)
        End Try
    End Sub

End Class
