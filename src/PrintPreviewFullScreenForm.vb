' A resizable window shows a preview of the given PrintDocument, with a toolbar for printing, page
' setup, zoom and full-screen mode. The constructor builds the preview control and then the
' toolbar. It wires keyboard, click, double-click and resize events into the shared helpers
' AdjustZoom and ToggleFullScreen. Full-screen mode depends on _isFullScreen together with the
' saved bounds and window state. Those must be captured before entering full screen and restored
' on leaving it. OnShown reattaches the document once the window is visible, so the first preview
' is rendered against the real control.
Imports System.Drawing.Printing

Public Class PrintPreviewFullScreenForm


    Private _document As PrintDocument
    Private _previewControl As PrintPreviewControl

    ''' <summary>
    ''' The saved bounds and window state below are written when entering full screen and read back
    ''' when leaving, so they only hold meaningful values while this flag is True.
    ''' </summary>
    Private _isFullScreen As Boolean = False
    Private _normalBounds As Rectangle
    Private _normalWindowState As FormWindowState
    Private _originalZoom As Double = 1.0

    Private _toolStrip As ToolStrip
    Private _statusLabel As ToolStripStatusLabel

    Public Sub New(document As PrintDocument, title As String)
        _document = document

        Text = If(String.IsNullOrEmpty(title), "Baskı Önizleme", title)
        Size = New Size(1000, 780)
        StartPosition = FormStartPosition.CenterParent
        ' KeyPreview lets the form's KeyDown handler see Escape, F11 and the zoom keys even while
        ' the preview control has focus.
        KeyPreview = True
        DoubleBuffered = True
        Font = New Font("Segoe UI", 9)

        _previewControl = New PrintPreviewControl() With {
        .Document = _document,
        .Dock = DockStyle.Fill,
        .AutoZoom = True,
        .UseAntiAlias = True,
        .BackColor = Color.DarkGray
    }
        ' The preview is added before the toolbar. Docking lays out the later-added toolbar first,
        ' so the Fill-docked preview takes only the space below it.
        Controls.Add(_previewControl)

        BuildToolStrip()

        AddHandler KeyDown, AddressOf OnFormKeyDown
        AddHandler _previewControl.MouseDoubleClick, AddressOf OnPreviewMouseDoubleClick
        AddHandler _previewControl.MouseClick, AddressOf OnPreviewMouseClick
        AddHandler Resize, AddressOf OnFormResize
    End Sub

    Private Sub BuildToolStrip()
        _toolStrip = New ToolStrip() With {
        .GripStyle = ToolStripGripStyle.Hidden,
        .Dock = DockStyle.Top,
        .RenderMode = ToolStripRenderMode.System,
        .Padding = New Padding(4, 2, 4, 2)
    }

        Dim btnPrint As New ToolStripButton("🖨 Yazdır") With {.DisplayStyle = ToolStripItemDisplayStyle.Text}
        AddHandler btnPrint.Click, Sub()
                                       Try
                                           ' Mono's preview control leaves its preview controller on the
                                           ' document, so the printer's controller is set back first.
                                           _document.PrintController = New StandardPrintController()
                                           _document.Print()
                                       Catch ex As Exception
                                           MessageBox.Show("Yazdırma hatası:" & vbCrLf & ex.Message,
                                                           "Hata", MessageBoxButtons.OK, MessageBoxIcon.Error)
                                       End Try
                                   End Sub
        _toolStrip.Items.Add(btnPrint)

        Dim btnPageSetup As New ToolStripButton("Sayfa Ayarları") With {.DisplayStyle = ToolStripItemDisplayStyle.Text}
        AddHandler btnPageSetup.Click, Sub()
                                           Using dlg As New PageSetupDialog()
                                               dlg.Document = _document
                                               If dlg.ShowDialog(Me) = DialogResult.OK Then
                                                   ' Clearing and reassigning the document makes the
                                                   ' preview drop its rendered pages and build them
                                                   ' again with the page settings just chosen in the
                                                   ' dialog.
                                                   _previewControl.Document = Nothing
                                                   _previewControl.Document = _document
                                                   _previewControl.InvalidatePreview()
                                               End If
                                           End Using
                                       End Sub
        _toolStrip.Items.Add(btnPageSetup)

        _toolStrip.Items.Add(New ToolStripSeparator())

        Dim btnZoomIn As New ToolStripButton("🔍+") With {.DisplayStyle = ToolStripItemDisplayStyle.Text}
        AddHandler btnZoomIn.Click, Sub() AdjustZoom(1.25)
        _toolStrip.Items.Add(btnZoomIn)

        Dim btnZoomOut As New ToolStripButton("🔍−") With {.DisplayStyle = ToolStripItemDisplayStyle.Text}
        AddHandler btnZoomOut.Click, Sub() AdjustZoom(0.8)
        _toolStrip.Items.Add(btnZoomOut)

        Dim btnZoomFit As New ToolStripButton("Otomatik") With {.DisplayStyle = ToolStripItemDisplayStyle.Text}
        AddHandler btnZoomFit.Click, Sub()
                                         ' Turning auto-fit back on discards any manual zoom, and
                                         ' the invalidate makes the page be refitted to the
                                         ' current window size.
                                         _previewControl.AutoZoom = True
                                         _originalZoom = 1.0
                                         _previewControl.InvalidatePreview()
                                     End Sub
        _toolStrip.Items.Add(btnZoomFit)

        _toolStrip.Items.Add(New ToolStripSeparator())

        Dim btnFullScreen As New ToolStripButton("⛶ Tam Ekran") With {.DisplayStyle = ToolStripItemDisplayStyle.Text}
        AddHandler btnFullScreen.Click, Sub() ToggleFullScreen()
        _toolStrip.Items.Add(btnFullScreen)

        _toolStrip.Items.Add(New ToolStripSeparator() With {.Alignment = ToolStripItemAlignment.Right})

        Dim btnClose As New ToolStripButton("✖ Kapat") With {.DisplayStyle = ToolStripItemDisplayStyle.Text, .Alignment = ToolStripItemAlignment.Right}
        AddHandler btnClose.Click, Sub() Close()
        _toolStrip.Items.Add(btnClose)

        _statusLabel = New ToolStripStatusLabel("Çift tıkla: tam ekran / ESC: çık") With {
        .Alignment = ToolStripItemAlignment.Right
    }
        _statusLabel.ForeColor = Color.DimGray
        _toolStrip.Items.Add(_statusLabel)

        Controls.Add(_toolStrip)
    End Sub

  
    ''' <summary>
    ''' Multiplies the current zoom and clamps the result to 0.1–10. For example, 1.0 × 1.25 gives
    ''' 1.25, while 9.0 × 1.25 gives 11.25, which is clamped to 10. Because 0.8 is the reciprocal of
    ''' 1.25, one zoom-in followed by one zoom-out returns to the earlier value unless a clamp
    ''' intervened. Auto-fit is switched off first, so the step starts from whatever Zoom the
    ''' control currently reports.
    ''' </summary>
    Private Sub AdjustZoom(factor As Double)
        _previewControl.AutoZoom = False
        Dim newZoom = _previewControl.Zoom * factor
        If newZoom < 0.1 Then newZoom = 0.1
        If newZoom > 10.0 Then newZoom = 10.0
        _previewControl.Zoom = newZoom
        _originalZoom = newZoom
    End Sub

    Private Sub ToggleFullScreen()
        If Not _isFullScreen Then
            _normalBounds = Bounds
            _normalWindowState = WindowState

            ' The window state is forced to Normal before the bounds are set, because a maximized
            ' window would ignore the new bounds. The form is then made borderless, sized to the
            ' screen it is on, and kept topmost.
            WindowState = FormWindowState.Normal
            FormBorderStyle = FormBorderStyle.None
            Bounds = Screen.FromControl(Me).Bounds
            TopMost = True

            _toolStrip.Visible = False
            _isFullScreen = True
            _statusLabel.Text = "Tam ekran — çıkmak için ESC"

        Else
            ' On leaving, the border is restored before the bounds and window state. Applying the
            ' bounds before the state means that restoring a Maximized state still leaves the
            ' saved normal bounds underneath.
            FormBorderStyle = FormBorderStyle.Sizable
            TopMost = False
            Bounds = _normalBounds
            WindowState = _normalWindowState

            _toolStrip.Visible = True
            _isFullScreen = False
            _statusLabel.Text = "Çift tıkla: tam ekran / ESC: çık"
        End If

        _previewControl.InvalidatePreview()
    End Sub

    Private Sub OnPreviewDoubleClick(sender As Object, e As EventArgs)
        ToggleFullScreen()
    End Sub

    Private Sub OnPreviewMouseDoubleClick(sender As Object, e As MouseEventArgs)
        ' Only a left-button double-click toggles full screen; other buttons are ignored.
        If e.Button = MouseButtons.Left Then ToggleFullScreen()
    End Sub

    Private Sub OnPreviewMouseClick(sender As Object, e As MouseEventArgs)
        ' Clicking gives the preview keyboard focus, so its own scrolling keys act on it.
        _previewControl.Focus()
    End Sub

    Private Sub OnFormKeyDown(sender As Object, e As KeyEventArgs)
        Select Case e.KeyCode
            Case Keys.Escape
                ' In full screen, Escape only exits full screen; a second Escape closes the form.
                ' SuppressKeyPress keeps the key from reaching the focused control.
                If _isFullScreen Then ToggleFullScreen() Else Close()
                e.Handled = True : e.SuppressKeyPress = True
            Case Keys.F11
                ToggleFullScreen()
                e.Handled = True : e.SuppressKeyPress = True
            ' Both the numeric-keypad key and the main-keyboard key are accepted for each zoom
            ' direction.
            Case Keys.Add, Keys.Oemplus
                AdjustZoom(1.25) : e.Handled = True
            Case Keys.Subtract, Keys.OemMinus
                AdjustZoom(0.8) : e.Handled = True
        End Select
    End Sub

    Private Sub OnFormResize(sender As Object, e As EventArgs)
        ' A manual zoom does not depend on window size, so a redraw is only needed while auto-fit
        ' is active.
        If _previewControl.AutoZoom Then
            _previewControl.InvalidatePreview()
        End If
    End Sub

    Protected Overrides Sub OnShown(e As EventArgs)
        MyBase.OnShown(e)
        ' Reattaching the document after the form is shown regenerates the pages at the realized
        ' control size. Re-enabling auto-fit means that any zoom set before showing is replaced by
        ' a fitted view.
        If _previewControl IsNot Nothing AndAlso _document IsNot Nothing Then
            _previewControl.Document = Nothing
            _previewControl.Document = _document
            _previewControl.InvalidatePreview()
            _previewControl.AutoZoom = True
        End If
        _previewControl.Focus()
    End Sub

End Class
