' Owner-drawn drop-down-list combo box that lists the layers of a LayerManager and replaces the
' native drop-down with its own borderless form of LayerItemControl rows. LoadLayers fills the
' combo's Items and the rows in the same order. A click opens that form, while the native
' show-dropdown message is swallowed. The panel scrolls by shifting each row from the top stored
' in its Tag. Picking a layer either makes it the active one or, when the parent Form1 has
' selected entities, moves them to it while keeping the active layer. The _suppressLayerChange
' flag wraps each programmatic SelectedIndex change so OnSelectedIndexChanged does not rerun that
' logic.
Imports System.Drawing.Drawing2D
Imports System.Runtime.InteropServices

Public Class LayerComboBoxControl
    Inherits ComboBox

    Private Shared ReadOnly BorderColor As Color = Color.FromArgb(200, 200, 200)
    Private Shared ReadOnly FocusBorderColor As Color = Color.FromArgb(0, 120, 215)
    Private Shared ReadOnly HoverColor As Color = Color.FromArgb(240, 245, 250)
    Private Shared ReadOnly ActiveColor As Color = Color.FromArgb(0, 120, 215)
    Private Shared ReadOnly TextDark As Color = Color.FromArgb(40, 40, 40)
    Private Shared ReadOnly TextMuted As Color = Color.FromArgb(120, 120, 120)

    ''' <summary>
    ''' Separate top-level form that serves as the drop-down. It is not in this control's Controls
    ''' collection, so Dispose releases it explicitly.
    ''' </summary>
    Private WithEvents dropDownForm As Form
    Private WithEvents itemsPanel As Panel
    Private WithEvents scrollBar As VScrollBar
    ''' <summary>
    ''' Rows in the same order as Items, so index i in one matches index i in the other.
    ''' </summary>
    Private layerControls As New List(Of LayerItemControl)()

    Private _layerManager As LayerManager
    Private scrollPosition As Integer = 0
    ''' <summary>
    ''' With 25-pixel rows, eight rows give a 200-pixel viewport, which is the cap on the
    ''' drop-down's list height.
    ''' </summary>
    Private maxVisibleItems As Integer = 8
    Private rowHeight As Integer = 25
    ''' <summary>
    ''' Added to the combo box's preferred height when its window height is forced.
    ''' </summary>
    Private Const EXTRA_HEIGHT_PX As Integer = 8

    ''' <summary>
    ''' While True, OnSelectedIndexChanged returns before calling the base method, so neither layer
    ''' logic nor SelectedIndexChanged subscribers run.
    ''' </summary>
    Private _suppressLayerChange As Boolean = False

    Private Const CB_SHOWDROPDOWN As Integer = &H14F
    Private Const WM_LBUTTONDOWN As Integer = &H201

    <DllImport("user32", CharSet:=CharSet.Auto, SetLastError:=True)>
    Private Shared Function SetWindowPos(ByVal hWnd As IntPtr, ByVal hWndInsertAfter As IntPtr,
                              ByVal X As Integer, ByVal Y As Integer,
                              ByVal cx As Integer, ByVal cy As Integer,
                              ByVal uFlags As UInteger) As Boolean
    End Function

    Private Const SWP_NOMOVE As UInteger = &H2
    Private Const SWP_NOZORDER As UInteger = &H4
    Private Const SWP_NOACTIVATE As UInteger = &H10

    ''' <summary>
    ''' Lets outside handlers tell a silent, programmatic selection change apart from a user's
    ''' choice.
    ''' </summary>
    Public ReadOnly Property IsSuppressingLayerChange As Boolean
        Get
            Return _suppressLayerChange
        End Get
    End Property

    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Chains to the parameterless constructor first, so the drop-down exists before the manager is
    ''' stored; rows appear only after LoadLayers.
    ''' </summary>
    Public Sub New(manager As LayerManager)
        Me.New()
        _layerManager = manager
    End Sub

    Private Sub InitializeComponent()
        MyBase.DropDownStyle = ComboBoxStyle.DropDownList
        MyBase.DrawMode = DrawMode.OwnerDrawFixed
        rowHeight = rowHeight
        MyBase.Size = New Size(300, 28)
        Me.Font = New Font("Segoe UI", 9.5F, FontStyle.Regular)
        MyBase.FlatStyle = FlatStyle.Flat
        InitializeDropDown()
    End Sub

    ''' <summary>
    ''' Resizes the native window to PreferredHeight plus 8 pixels. The flags keep its position,
    ''' z-order and activation unchanged, so the zero X and Y are ignored. A handle must exist, so
    ''' it is called from OnHandleCreated and again after every size change.
    ''' </summary>
    Private Sub ApplyForcedHeight()
        If Not MyBase.IsHandleCreated Then Return
        Dim preferred As Integer = MyBase.PreferredHeight
        Dim desired As Integer = preferred + EXTRA_HEIGHT_PX
        SetWindowPos(MyBase.Handle, IntPtr.Zero, 0, 0, MyBase.Width, desired,
                     SWP_NOMOVE Or SWP_NOZORDER Or SWP_NOACTIVATE)
    End Sub

    Protected Overrides Sub OnHandleCreated(e As EventArgs)
        MyBase.OnHandleCreated(e)
        ApplyForcedHeight()
    End Sub

    Protected Overrides Sub WndProc(ByRef m As Message)
        ' Swallowing the show-dropdown message keeps the native list from opening, so only the
        ' custom form shown from OnClick appears.
        If m.Msg = CB_SHOWDROPDOWN Then
            Return
        End If
        MyBase.WndProc(m)
    End Sub

    Protected Overrides Sub OnClick(e As EventArgs)
        MyBase.OnClick(e)
        ShowCustomDropDown()
    End Sub

    ''' <summary>
    ''' Builds the drop-down form once. A container holds itemsPanel, which fills it, and a scroll
    ''' bar docked on the right. AutoScroll is off because scrolling is done by moving the rows
    ''' themselves.
    ''' </summary>
    Private Sub InitializeDropDown()
        dropDownForm = New Form() With {
            .FormBorderStyle = FormBorderStyle.None,
            .StartPosition = FormStartPosition.Manual,
            .ShowInTaskbar = False,
            .BackColor = Color.White,
            .Padding = New Padding(1),
            .Width = MyBase.Width,
            .TopMost = False,
            .MinimizeBox = False,
            .MaximizeBox = False,
            .ControlBox = False,
            .ShowIcon = False
        }

        itemsPanel = New Panel() With {
            .Dock = DockStyle.Fill,
            .AutoScroll = False,
            .BorderStyle = BorderStyle.None,
            .BackColor = Color.White,
            .Width = MyBase.Width - 20
        }

        ' SmallChange is one row and LargeChange one full viewport of eight rows. UpdateScrollBar
        ' replaces the placeholder Maximum once layers are loaded.
        scrollBar = New VScrollBar() With {
            .Dock = DockStyle.Right,
            .Width = 14,
            .Minimum = 0,
            .Maximum = 100,
            .SmallChange = rowHeight,
            .LargeChange = maxVisibleItems * rowHeight
        }
        AddHandler scrollBar.Scroll, AddressOf VScrollBar_Scroll
        AddHandler itemsPanel.MouseWheel, AddressOf Panel_MouseWheel

        Dim container As New Panel() With {
            .Dock = DockStyle.Fill,
            .BackColor = Color.White,
            .Padding = New Padding(1)
        }
        ' Adding the fill panel before the scroll bar lets the bar take the right edge first when
        ' docking, so the panel fills only the rest.
        container.Controls.Add(itemsPanel)
        container.Controls.Add(scrollBar)
        dropDownForm.Controls.Add(container)
    End Sub

    Private Sub VScrollBar_Scroll(sender As Object, e As ScrollEventArgs)
        scrollPosition = e.NewValue
        UpdatePanelPosition()
    End Sub

    ''' <summary>
    ''' Each wheel notch moves exactly one row, whatever the size of e.Delta. The result is clamped
    ''' to zero and to Maximum - LargeChange + rowHeight. For example, with 9 layers (Maximum 236,
    ''' LargeChange 200) the limit is 61, so scrolling down goes 0, 25, 50 and then stops at 61.
    ''' </summary>
    Private Sub Panel_MouseWheel(sender As Object, e As MouseEventArgs)
        Dim delta As Integer = rowHeight
        Dim scrollDelta As Integer = If(e.Delta > 0, -delta, delta)
        Dim newScrollPos As Integer = scrollPosition + scrollDelta

        If newScrollPos < scrollBar.Minimum Then
            newScrollPos = scrollBar.Minimum
        End If
        If newScrollPos > scrollBar.Maximum - scrollBar.LargeChange + rowHeight Then
            ' Math.Max keeps the limit from going negative when the list fits and the bar's range
            ' is small.
            newScrollPos = Math.Max(0, scrollBar.Maximum - scrollBar.LargeChange + rowHeight)
        End If

        scrollPosition = newScrollPos
        scrollBar.Value = scrollPosition
        UpdatePanelPosition()
    End Sub

    ''' <summary>
    ''' Moves every row up by scrollPosition from the top stored in its Tag. Every LayerItemControl
    ''' in the panel must therefore carry an Integer Tag. Layout is suspended so the moves are
    ''' applied as one batch.
    ''' </summary>
    Private Sub UpdatePanelPosition()
        itemsPanel.SuspendLayout()

        For Each ctrl As Control In itemsPanel.Controls
            If TypeOf ctrl Is LayerItemControl Then
                Dim itemCtrl = DirectCast(ctrl, LayerItemControl)
                Dim originalTop As Integer = CInt(itemCtrl.Tag)
                itemCtrl.Top = originalTop - scrollPosition
            End If
        Next

        itemsPanel.ResumeLayout()
        itemsPanel.Invalidate()
    End Sub

    ''' <summary>
    ''' Eight or fewer rows fit, so the bar is hidden and its range is emptied. Either way the list
    ''' is reset to its top.
    ''' </summary>
    Private Sub UpdateScrollBar()
        If layerControls.Count <= maxVisibleItems Then
            scrollBar.Visible = False
            scrollBar.Enabled = False
            scrollBar.Maximum = 0
        Else
            scrollBar.Visible = True
            scrollBar.Enabled = True
            ' The range is the whole list height in pixels, so the largest reachable value
            ' (Maximum - LargeChange + 1) uncovers the last row. For example, 9 layers give 236.
            scrollBar.Maximum = layerControls.Count * (rowHeight + 1) + 2
            scrollBar.LargeChange = maxVisibleItems * rowHeight
        End If
        scrollBar.Value = 0
        scrollPosition = 0
    End Sub

    ''' <summary>
    ''' Assigning a manager does not rebuild the list; LoadLayers must be called afterwards.
    ''' </summary>
    Public Property LayerManager As LayerManager
        Get
            Return _layerManager
        End Get
        Set(value As LayerManager)
            _layerManager = value
        End Set
    End Property

    ''' <summary>
    ''' Rebuilds Items and the row controls from TumKatmanlar. If there is no manager or no list, it
    ''' returns without clearing anything.
    ''' </summary>
    Public Sub LoadLayers()
        If _layerManager Is Nothing Then Return
        If _layerManager.TumKatmanlar Is Nothing Then Return

        ' Items cannot be edited while a DataSource is bound, so any binding is dropped first.
        If Me.DataSource IsNot Nothing Then
            Me.DataSource = Nothing
        End If

        Items.Clear()
        itemsPanel.Controls.Clear()
        layerControls.Clear()

        ' Rows start 2 pixels down and are spaced rowHeight + 1 apart. Each row's starting top
        ' goes into its Tag as the base for scrolling.
        Dim yPos As Integer = 2
        For Each itemLayer As Layer In _layerManager.TumKatmanlar
            Items.Add(itemLayer)

            Dim layerControl As New LayerItemControl(itemLayer, _layerManager) With {
                .Location = New Point(2, yPos),
                .Width = itemsPanel.Width - 4,
                .Height = rowHeight
            }
            layerControl.Tag = yPos

            AddHandler layerControl.LayerSelected, AddressOf LayerControl_Selected
            AddHandler layerControl.VisibilityChanged, AddressOf LayerControl_VisibilityChanged
            AddHandler layerControl.LockChanged, AddressOf LayerControl_LockChanged
            itemsPanel.Controls.Add(layerControl)
            layerControls.Add(layerControl)
            yPos += layerControl.Height + 1
        Next

        ' yPos now holds the content height. For 3 layers it is 2 + 3 * 26 = 80, so the panel is
        ' 80 and the form 86. For 9 layers it is 236, which is capped to 200, giving a form of
        ' 206.
        Dim totalHeight As Integer = yPos
        itemsPanel.Height = Math.Min(totalHeight, maxVisibleItems * rowHeight)
        dropDownForm.Height = itemsPanel.Height + 6

        UpdateScrollBar()

        ' Shows the manager's active layer in the combo box without running the selection logic.
        ' The search matches by reference, not by name.
        If _layerManager.AktifKatman IsNot Nothing Then
            For i As Integer = 0 To Items.Count - 1
                If Items(i) Is _layerManager.AktifKatman Then
                    _suppressLayerChange = True
                    Me.SelectedIndex = i
                    _suppressLayerChange = False
                    Exit For
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Handles a click on a row in the custom drop-down. The click either assigns a new active
    ''' layer or moves the parent form's selected entities to the clicked layer.
    ''' </summary>
    Private Sub LayerControl_Selected(sender As Object, e As EventArgs)
        Dim layerControl As LayerItemControl = DirectCast(sender, LayerItemControl)
        Dim selectedLayer As Layer = layerControl.Layer

        If _layerManager Is Nothing OrElse selectedLayer Is Nothing Then Return

        Dim parentForm As Form = Me.FindForm()
        Dim formInstance As Form1 = Nothing
        If parentForm IsNot Nothing AndAlso TypeOf parentForm Is Form1 Then
            formInstance = CType(parentForm, Form1)
        End If

        Dim hasSelectedEntities As Boolean = (formInstance IsNot Nothing AndAlso formInstance.SelectedCount > 0)

        ' The clicked layer is made active only for the duration of the move and then restored, so
        ' the active layer does not change. If there was no previous active layer, the clicked one
        ' stays active. The combo box is then set back to whatever is active.
        If hasSelectedEntities Then
            Dim currentLayer As Layer = _layerManager.AktifKatman
            _layerManager.AktifKatman = selectedLayer
            formInstance.MoveSelectedEntitiesToLayer(selectedLayer.Name)
            If currentLayer IsNot Nothing Then _layerManager.AktifKatman = currentLayer
            SyncComboBoxToActiveLayer()
        Else
            _layerManager.AktifKatman = selectedLayer
            For i As Integer = 0 To Items.Count - 1
                If Items(i) Is selectedLayer Then
                    _suppressLayerChange = True
                    Me.SelectedIndex = i
                    _suppressLayerChange = False
                    Exit For
                End If
            Next
        End If

        ' The rows are redrawn so their active-layer marking follows the new state. The form is
        ' then closed and the canvas repainted.
        For Each ctrl As LayerItemControl In layerControls
            ctrl.UpdateDisplay()
        Next

        dropDownForm.Hide()
        ClearSelectionsAndRefresh()
    End Sub

    ''' <summary>
    ''' Handles selection changes the combo box makes itself, such as from the keyboard. It uses the
    ''' same move-or-activate rule as a row click but does not close any drop-down.
    ''' </summary>
    Protected Overrides Sub OnSelectedIndexChanged(e As EventArgs)
        If _suppressLayerChange Then Return

        MyBase.OnSelectedIndexChanged(e)
        If _layerManager Is Nothing OrElse SelectedIndex < 0 Then Return
        Dim selectedLayer As Layer = TryCast(SelectedItem, Layer)
        If selectedLayer Is Nothing Then Return

        Dim parentForm As Form = Me.FindForm()
        Dim formInstance As Form1 = Nothing
        If parentForm IsNot Nothing AndAlso TypeOf parentForm Is Form1 Then
            formInstance = CType(parentForm, Form1)
        End If

        Dim hasSelectedEntities As Boolean = (formInstance IsNot Nothing AndAlso formInstance.SelectedCount > 0)

        If hasSelectedEntities Then
            Dim currentLayer As Layer = _layerManager.AktifKatman
            _layerManager.AktifKatman = selectedLayer
            formInstance.MoveSelectedEntitiesToLayer(selectedLayer.Name)
            If currentLayer IsNot Nothing Then _layerManager.AktifKatman = currentLayer
            SyncComboBoxToActiveLayer()
        Else
            _layerManager.AktifKatman = selectedLayer
        End If

        For Each ctrl As LayerItemControl In layerControls
            ctrl.UpdateDisplay()
        Next
    End Sub

    ''' <summary>
    ''' Puts the displayed item back on the manager's active layer, matched by reference.
    ''' SelectedIndex is set only when it differs, and the change is made under the suppress flag.
    ''' </summary>
    Private Sub SyncComboBoxToActiveLayer()
        If _layerManager Is Nothing OrElse _layerManager.AktifKatman Is Nothing Then Return
        For i As Integer = 0 To Items.Count - 1
            If Items(i) Is _layerManager.AktifKatman Then
                If Me.SelectedIndex <> i Then
                    _suppressLayerChange = True
                    Me.SelectedIndex = i
                    _suppressLayerChange = False
                End If
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' Selects a layer by name, ignoring case, without touching AktifKatman or raising the layer
    ''' logic. An empty or unknown name leaves the selection as it is. Try/Finally resets the flag
    ''' even if setting the index throws.
    ''' </summary>
    Public Sub SetSelectedLayerSilently(layerName As String)
        If String.IsNullOrEmpty(layerName) Then Return
        For i As Integer = 0 To Items.Count - 1
            Dim itemLayer As Layer = TryCast(Items(i), Layer)
            If itemLayer IsNot Nothing AndAlso String.Equals(itemLayer.Name, layerName, StringComparison.OrdinalIgnoreCase) Then
                If SelectedIndex <> i Then
                    _suppressLayerChange = True
                    Try
                        SelectedIndex = i
                    Finally
                        _suppressLayerChange = False
                    End Try
                End If
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' Visibility and lock toggles only repaint the canvas on a parent Form1; the layer and entity
    ''' selection are left alone.
    ''' </summary>
    Private Sub LayerControl_VisibilityChanged(sender As Object, e As EventArgs)
        RefreshParentFormWithoutSelectionChange()
    End Sub

    Private Sub LayerControl_LockChanged(sender As Object, e As EventArgs)
        RefreshParentFormWithoutSelectionChange()
    End Sub

    Private Sub RefreshParentFormWithoutSelectionChange()
        Dim parentForm As Form = Me.FindForm()
        If parentForm IsNot Nothing AndAlso TypeOf parentForm Is Form1 Then
            Dim formInstance As Form1 = CType(parentForm, Form1)
            formInstance.RefreshCanvasOnly()
        End If
    End Sub

    Private Sub ClearSelectionsAndRefresh()
        Dim parentForm As Form = Me.FindForm()
        If parentForm IsNot Nothing AndAlso TypeOf parentForm Is Form1 Then
            Dim formInstance As Form1 = CType(parentForm, Form1)
            formInstance.RefreshCanvasOnly()
        End If
    End Sub

    ''' <summary>
    ''' Toggles the drop-down. When opening, it matches the combo box's width and sets a height of
    ''' at most 206 pixels. It places the form at the screen point just below the control's
    ''' bottom-left corner.
    ''' </summary>
    Private Sub ShowCustomDropDown()
        If dropDownForm Is Nothing Then Return

        If dropDownForm.Visible Then
            dropDownForm.Hide()
        Else
            dropDownForm.Width = MyBase.Width
            dropDownForm.Height = Math.Min(itemsPanel.Height + 6, maxVisibleItems * rowHeight + 6)

            Dim screenLocation As Point = MyBase.PointToScreen(New Point(0, MyBase.Height))
            dropDownForm.Location = screenLocation

            ' Rows are refreshed and re-widened each time because layer state or the control's
            ' width may have changed since the last opening.
            For Each ctrl As LayerItemControl In layerControls
                ctrl.UpdateDisplay()
                ctrl.Width = itemsPanel.Width - 4
            Next

            ' Each opening starts at the top of the list.
            scrollPosition = 0
            scrollBar.Value = 0
            UpdatePanelPosition()

            ' Owning the form to the parent form keeps it above that form without making it
            ' TopMost. If the owner cannot be assigned, the drop-down still shows.
            Dim parentForm As Form = MyBase.FindForm()
            If parentForm IsNot Nothing Then
                Try
                    dropDownForm.Owner = parentForm
                Catch
                End Try
            End If

            dropDownForm.Show()
            dropDownForm.BringToFront()
        End If
    End Sub

    ''' <summary>
    ''' Draws one item with this layout: a 3-pixel accent bar for the active layer, eye and lock
    ''' icons at x+8 and x+28, and the name from x+50 to 8 pixels before a color swatch placed 10
    ''' pixels from the right edge. For a 300-wide row at x=0, the swatch starts at 276, so the name
    ''' gets 218 pixels.
    ''' </summary>
    Protected Overrides Sub OnDrawItem(e As DrawItemEventArgs)
        If e.Index < 0 OrElse e.Index >= Items.Count Then Return
        Dim g = e.Graphics
        g.SmoothingMode = SmoothingMode.AntiAlias
        g.TextRenderingHint = System.Drawing.Text.TextRenderingHint.ClearTypeGridFit

        Dim itemLayer As Layer = TryCast(Items(e.Index), Layer)
        If itemLayer Is Nothing Then Return

        Dim isActive As Boolean = (_layerManager IsNot Nothing AndAlso _layerManager.AktifKatman Is itemLayer)
        ' The Selected state is the highlighted item, so the highlight color takes priority over
        ' the active layer's pale background.
        Dim isHover As Boolean = ((e.State And DrawItemState.Selected) = DrawItemState.Selected)

        Dim bg As Color = Color.White
        If isHover Then
            bg = HoverColor
        ElseIf isActive Then
            bg = Color.FromArgb(235, 245, 255)
        End If

        Using bgBrush As New SolidBrush(bg)
            g.FillRectangle(bgBrush, e.Bounds)
        End Using

        If isActive Then
            Using activeBrush As New SolidBrush(ActiveColor)
                g.FillRectangle(activeBrush, e.Bounds.X, e.Bounds.Y, 3, e.Bounds.Height)
            End Using
        End If

        Dim centerY As Single = e.Bounds.Y + e.Bounds.Height / 2.0F
        Dim iconSize As Integer = 14
        Dim iconTop As Single = centerY - iconSize / 2.0F

        Dim eyeRect As New RectangleF(e.Bounds.X + 8, iconTop, iconSize, iconSize)
        DrawEyeIcon(g, eyeRect, itemLayer.LayerVisible)

        Dim lockRect As New RectangleF(e.Bounds.X + 28, iconTop, iconSize, iconSize)
        DrawLockIcon(g, lockRect, itemLayer.Locked)

        Dim swatchSize As Integer = 14
        Dim swatchRect As New RectangleF(e.Bounds.Right - swatchSize - 10, centerY - swatchSize / 2.0F, swatchSize, swatchSize)
        Using swatchPath As GraphicsPath = CreateRoundedRect(swatchRect, 3)
            Using swatchBrush As New SolidBrush(itemLayer.Color)
                g.FillPath(swatchBrush, swatchPath)
            End Using
            Using swatchPen As New Pen(Color.FromArgb(120, 120, 120), 1)
                g.DrawPath(swatchPen, swatchPath)
            End Using
        End Using

        Dim nameX As Single = e.Bounds.X + 50
        Dim nameRight As Single = swatchRect.X - 8
        Dim nameWidth As Single = Math.Max(0, nameRight - nameX)
        Dim nameRect As New RectangleF(nameX, e.Bounds.Y, nameWidth, e.Bounds.Height)

        Dim nameColor As Color = If(isActive, ActiveColor, TextDark)
        ' A new Font is built for each draw so the active layer's name can be bold, and it is
        ' disposed at the end.
        Dim nameFont As New Font(Me.Font, If(isActive, FontStyle.Bold, FontStyle.Regular))
        Using sf As New StringFormat()
            sf.LineAlignment = StringAlignment.Center
            sf.Trimming = StringTrimming.EllipsisCharacter
            sf.FormatFlags = StringFormatFlags.NoWrap
            Using nameBrush As New SolidBrush(nameColor)
                g.DrawString(itemLayer.Name, nameFont, nameBrush, nameRect, sf)
            End Using
        End Using
        nameFont.Dispose()

        If (e.State And DrawItemState.Focus) = DrawItemState.Focus Then
            e.DrawFocusRectangle()
        End If
    End Sub

    ''' <summary>
    ''' Draws an almond outline from two Bezier curves that meet at the left and right midpoints. A
    ''' centered iris fills 42% of the width. Green means visible; red with a diagonal slash means
    ''' hidden. The slash runs 1 pixel past the corners.
    ''' </summary>
    Private Sub DrawEyeIcon(g As Graphics, rect As RectangleF, isVisible As Boolean)
        Dim eyeColor = If(isVisible, Color.FromArgb(0, 150, 80), Color.FromArgb(180, 60, 60))
        Using outlinePen As New Pen(eyeColor, 1.4F)
            Dim path As New GraphicsPath()
            Dim leftMid As New PointF(rect.X, rect.Y + rect.Height / 2)
            Dim rightMid As New PointF(rect.Right, rect.Y + rect.Height / 2)
            path.AddBezier(leftMid,
                           New PointF(rect.X + rect.Width * 0.25F, rect.Y),
                           New PointF(rect.X + rect.Width * 0.75F, rect.Y),
                           rightMid)
            path.AddBezier(rightMid,
                           New PointF(rect.X + rect.Width * 0.75F, rect.Bottom),
                           New PointF(rect.X + rect.Width * 0.25F, rect.Bottom),
                           leftMid)
            g.DrawPath(outlinePen, path)
            path.Dispose()

            Using irisBrush As New SolidBrush(eyeColor)
                Dim irisSize As Single = rect.Width * 0.42F
                g.FillEllipse(irisBrush,
                              rect.X + (rect.Width - irisSize) / 2,
                              rect.Y + (rect.Height - irisSize) / 2,
                              irisSize, irisSize)
            End Using

            If Not isVisible Then
                Using slashPen As New Pen(eyeColor, 1.6F)
                    g.DrawLine(slashPen,
                               rect.X - 1, rect.Bottom + 1,
                               rect.Right + 1, rect.Y - 1)
                End Using
            End If
        End Using
    End Sub

    ''' <summary>
    ''' The body is 85% wide and 55% tall and starts 42% down. In a 14-pixel box it spans 11.9 by
    ''' 7.7 pixels from y+5.88. The shackle is the upper half of an ellipse, drawn from 180 degrees
    ''' through 180 degrees. Only a locked icon gets the white keyhole and the darker color.
    ''' </summary>
    Private Sub DrawLockIcon(g As Graphics, rect As RectangleF, locked As Boolean)
        Dim lockColor = If(locked, Color.FromArgb(80, 80, 80), Color.FromArgb(180, 180, 180))
        Dim bodyHeight As Single = rect.Height * 0.55F
        Dim bodyWidth As Single = rect.Width * 0.85F
        Dim bodyX As Single = rect.X + (rect.Width - bodyWidth) / 2
        Dim bodyY As Single = rect.Y + rect.Height * 0.42F

        Using bodyBrush As New SolidBrush(lockColor)
            g.FillRectangle(bodyBrush, bodyX, bodyY, bodyWidth, bodyHeight)
        End Using

        Using shacklePen As New Pen(lockColor, 1.6F)
            Dim shackleRect As New RectangleF(bodyX + bodyWidth * 0.15F, rect.Y + rect.Height * 0.05F, bodyWidth * 0.7F, rect.Height * 0.6F)
            g.DrawArc(shacklePen, shackleRect, 180.0F, 180.0F)
        End Using

        If locked Then
            Using keyholeBrush As New SolidBrush(Color.White)
                Dim khSize As Single = bodyWidth * 0.25F
                g.FillEllipse(keyholeBrush,
                              bodyX + (bodyWidth - khSize) / 2,
                              bodyY + bodyHeight * 0.25F,
                              khSize, khSize)
            End Using
        End If
    End Sub

    ''' <summary>
    ''' The corner diameter is twice the radius, capped at the width and height so the arcs never
    ''' overlap. The quarter arcs go clockwise from the top-left. A radius of 3 on the 14-pixel
    ''' swatch gives 6-pixel corners.
    ''' </summary>
    Private Function CreateRoundedRect(rect As RectangleF, radius As Single) As GraphicsPath
        Dim path As New GraphicsPath()
        Dim d As Single = radius * 2
        If d > rect.Width Then d = rect.Width
        If d > rect.Height Then d = rect.Height
        path.AddArc(rect.X, rect.Y, d, d, 180, 90)
        path.AddArc(rect.Right - d, rect.Y, d, d, 270, 90)
        path.AddArc(rect.Right - d, rect.Bottom - d, d, d, 0, 90)
        path.AddArc(rect.X, rect.Bottom - d, d, d, 90, 90)
        path.CloseFigure()
        Return path
    End Function

    ''' <summary>
    ''' InitializeComponent sets the size before the drop-down is built, so this can run while
    ''' dropDownForm is still Nothing. The items panel stays 20 pixels narrower than the combo box.
    ''' </summary>
    Protected Overrides Sub OnSizeChanged(e As EventArgs)
        MyBase.OnSizeChanged(e)
        If dropDownForm IsNot Nothing Then
            dropDownForm.Width = MyBase.Width
            itemsPanel.Width = MyBase.Width - 20
        End If
        ApplyForcedHeight()
    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then
            If dropDownForm IsNot Nothing Then
                dropDownForm.Dispose()
                dropDownForm = Nothing
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub
End Class
