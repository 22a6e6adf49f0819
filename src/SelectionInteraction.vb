''' <summary>
''' مدیریت تعاملات کاربر با عناصر برای انتخاب (SelectionInteraction)
''' این کلاس تمام منطق trigger شدن MouseDown/MouseMove/MouseUp مربوط به Selection و Windowing
'''   را اداره می‌کند تا فرم اصلی بسیار سبک‌تر شود.
''' طراحی:
'''   - فقط با Delegate و تابع‌های فرم جواب‌تعامل را منتقل می‌کند.
'''   - هیچ وابستگی به فرم (جز Delegate) ندارد.
''' </summary>
Public Class SelectionInteraction

    Private ReadOnly _manager As SelectionManager
    Private ReadOnly _service As SelectionService
    Private ReadOnly _screenToWorld As Func(Of PointF, PointF)
    Private ReadOnly _worldToScreen As Func(Of PointF, PointF)
    Private ReadOnly _getZoom As Func(Of Single)
    Private ReadOnly _getCurrentCommand As Func(Of String)
    Private ReadOnly _isInSelectionPhase As Func(Of String, Boolean)
    Private ReadOnly _onWindowStateChanged As Action
    Private ReadOnly _invalidate As Action

    ''' <summary>
    ''' A threshold in screen pixels, not world units, so click tolerance does not change with zoom.
    ''' </summary>
    Public Property MinWindowSizePx As Single = 3.0F

    Public Sub New(manager As SelectionManager,
                   service As SelectionService,
                   screenToWorld As Func(Of PointF, PointF),
                   worldToScreen As Func(Of PointF, PointF),
                   getZoom As Func(Of Single),
                   getCurrentCommand As Func(Of String),
                   isInSelectionPhase As Func(Of String, Boolean),
                   onWindowStateChanged As Action,
                   invalidate As Action)
        ' Every dependency is required; a missing one fails at construction and not later during
        ' mouse handling.
        If manager Is Nothing Then Throw New ArgumentNullException(NameOf(manager))
        If service Is Nothing Then Throw New ArgumentNullException(NameOf(service))
        If screenToWorld Is Nothing Then Throw New ArgumentNullException(NameOf(screenToWorld))
        If worldToScreen Is Nothing Then Throw New ArgumentNullException(NameOf(worldToScreen))
        If getZoom Is Nothing Then Throw New ArgumentNullException(NameOf(getZoom))
        If getCurrentCommand Is Nothing Then Throw New ArgumentNullException(NameOf(getCurrentCommand))
        If isInSelectionPhase Is Nothing Then Throw New ArgumentNullException(NameOf(isInSelectionPhase))
        If onWindowStateChanged Is Nothing Then Throw New ArgumentNullException(NameOf(onWindowStateChanged))
        If invalidate Is Nothing Then Throw New ArgumentNullException(NameOf(invalidate))

        _manager = manager
        _service = service
        _screenToWorld = screenToWorld
        _worldToScreen = worldToScreen
        _getZoom = getZoom
        _getCurrentCommand = getCurrentCommand
        _isInSelectionPhase = isInSelectionPhase
        _onWindowStateChanged = onWindowStateChanged
        _invalidate = invalidate
    End Sub

    ''' <summary>
    ''' مدیریت MouseDown روی Canvas در وضعیت Select بدون دستور فعال:
    ''' - اگر روی عنصر کلیک شود، ApplyClickSelection اجرا می‌شود.
    ''' - اگر کلیک خالی باشد، Window Selection شروع می‌شود (Crossing پیش‌فرض در حالت بدون دستور).
    ''' </summary>
    Public Function HandleMouseDown(screenPoint As PointF, button As MouseButtons, isCtrl As Boolean, Optional isShift As Boolean = False) As Boolean
        If button <> MouseButtons.Left Then Return False

        Dim worldPoint = _screenToWorld(screenPoint)
        Dim command = SafeCommand()

        ' 1) اگر در حالت انتخاب نیستیم: Click Selection یا Window Selection
        If Not _isInSelectionPhase(command) Then
            ' With a command running that is not in its selection phase, nothing is handled and
            ' False lets the caller process the click.
            If String.IsNullOrEmpty(command) Then
                Dim hit = _service.HitTest(worldPoint, _getZoom())
                If hit IsNot Nothing Then
                    _manager.ApplyClickSelection(hit, isCtrl, isShift)
                    _invalidate()
                    Return True
                End If

                ' Empty space with no modifiers starts a window that defaults to Crossing; later
                ' mouse moves can change it by drag direction.
                If Not isCtrl AndAlso Not isShift Then
                    _manager.StartWindow(worldPoint, "Crossing")
                    _onWindowStateChanged()
                    _invalidate()
                    Return True
                End If

                ' With Ctrl or Shift, a click on empty space is consumed without starting a
                ' window, so the current selection is kept.
                If isCtrl OrElse isShift Then
                    Return True
                End If
            End If
            Return False
        End If

        ' 2) در حالت انتخاب (SELECT): Click Selection یا Window Selection
        Dim hitObj = _service.HitTest(worldPoint, _getZoom())
        If hitObj IsNot Nothing Then
            _manager.ApplyClickSelection(hitObj, isCtrl, isShift)
            _invalidate()
            Return True
        End If

        Dim mode = "Crossing"
        ' The command text is already lowercased by SafeCommand. Any other selection-phase command
        ' keeps the Crossing default.
        If command = "windowselect" Then mode = "Window"
        If command = "crossingselect" Then mode = "Crossing"

        _manager.StartWindow(worldPoint, mode)
        _onWindowStateChanged()
        _invalidate()
        Return True
    End Function

    ''' <summary>
    ''' MouseMove هنگام Window Selection فعال:
    ''' - به‌روزرسانی پنجره
    ''' - محاسبه Window/Crossing بر اساس جهت درگ (در صورتی که حالت معین نباشد)
    ''' - اطلاع‌رسانی برای Invalidate / نمایش روابط
    ''' </summary>
    Public Function HandleMouseMove(screenPoint As PointF) As Boolean
        If Not _manager.IsWindowSelecting Then Return False

        Dim worldPoint = _screenToWorld(screenPoint)
        _manager.UpdateWindow(worldPoint)

        Dim command = SafeCommand()
        ' Commands that fix the mode keep it; otherwise the mode follows the drag direction,
        ' measured in screen pixels.
        If command <> "windowselect" AndAlso command <> "crossingselect" Then
            _manager.WindowMode = DetermineWindowModeByDrag(_worldToScreen(_manager.WindowStart), screenPoint)
        End If

        _onWindowStateChanged()
        ' Only the state-change callback is raised here; no invalidate is called on move.
        Return True
    End Function

    ''' <summary>
    ''' MouseUp: پایان Window Selection یا تایید Click Selection
    ''' </summary>
    Public Function HandleMouseUp(screenPoint As PointF, button As MouseButtons, isCtrl As Boolean, Optional isShift As Boolean = False) As Boolean
        If button <> MouseButtons.Left Then Return False
        If Not _manager.IsWindowSelecting Then Return False

        ' Final update window before window selection انجام شود
        _manager.UpdateWindow(_screenToWorld(screenPoint))

        Dim start = _worldToScreen(_manager.WindowStart)
        Dim dx As Single = Math.Abs(screenPoint.X - start.X)
        Dim dy As Single = Math.Abs(screenPoint.Y - start.Y)

        ' Movement under the threshold on both axes counts as a click. For example, a 2x2 px drag
        ' with the default of 3 does this. With no command and no modifiers it clears the
        ' selection.
        If dx < MinWindowSizePx AndAlso dy < MinWindowSizePx Then
            _manager.ResetWindow()
            Dim cmd = SafeCommand()
            If String.IsNullOrEmpty(cmd) AndAlso Not isCtrl AndAlso Not isShift Then
                _manager.Clear()
            End If
            _onWindowStateChanged()
            _invalidate()
            Return True
        End If

        ' Finalize window mode before selecting
        Dim command = SafeCommand()
        If command <> "windowselect" AndAlso command <> "crossingselect" Then
            ' The mode is recomputed from the release point, since the last move may differ from
            ' it.
            _manager.WindowMode = DetermineWindowModeByDrag(start, screenPoint)
        End If

        Dim windowRect = _manager.GetWindowRect()
        Dim selected = _service.SelectInWindow(windowRect, _manager.WindowMode)
        _manager.ApplyWindowSelection(selected, isCtrl, isShift)

        ' The reset comes after GetWindowRect and selection, because both need the active window.
        _manager.ResetWindow()
        _onWindowStateChanged()
        _invalidate()

        Return True
    End Function

    ''' <summary>
    ''' HitTest grip و بازگشت index grip.
    ''' </summary>
    Public Function HitTestGrip(worldPoint As PointF, entity As Entity) As Integer
        Return _service.HitTestGrip(worldPoint, entity, _worldToScreen)
    End Function

    ''' <summary>
    ''' برای قابلیت Hover / نمایش grip در حالت شبه-انتخاب (قبل از Selection فعلی).
    ''' </summary>
    Public Function HitTestGripInSelection(worldPoint As PointF, ByRef hitEntity As Entity, ByRef hitIndex As Integer) As Boolean
        hitEntity = Nothing
        hitIndex = -1

        If _manager Is Nothing Then Return False

        ' The first selected entity with a grip hit wins, in the order of Selected.
        For Each entity In _manager.Selected
            Dim idx = _service.HitTestGrip(worldPoint, entity, _worldToScreen)
            If idx >= 0 Then
                hitEntity = entity
                hitIndex = idx
                Return True
            End If
        Next

        Return False
    End Function

    ''' <summary>
    ''' خواندن نام فرمان فعلی به صورت ایمن (مقاوم در برابر استثنا)
    ''' </summary>
    Private Function SafeCommand() As String
        Try
            Dim cmd = _getCurrentCommand()
            ' Lowercasing makes the command checks case-insensitive, and Nothing becomes "", which
            ' means no command.
            Return If(cmd Is Nothing, "", cmd.ToLower())
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' حالت Crossing/Window را بر اساس جهت درگ تعیین می‌کند.
    ''' </summary>
    Private Function DetermineWindowModeByDrag(startScreen As PointF, currentScreen As PointF) As String
        ' A left-to-right drag (including X equal to the start) gives Window; right-to-left gives
        ' Crossing. For example, a start at X=100 and current X=80 gives Crossing.
        Return If(currentScreen.X >= startScreen.X, "Window", "Crossing")
    End Function
End Class
