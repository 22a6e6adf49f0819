' Keeps keyboard focus on the command-line text box (KomutSatiriTextBox), except while a combo
' box, the dynamic input form, a toolbar button or the top menu is in use. It also holds the
' drawing-command helpers that drive the canvas. Focus events feed IsOtherControlActive and the
' ignoreNextFocusLoss flag to decide whether focus returns to the text box, either at once or
' through TimerDelayFocus. The offset helpers turn a click point into a direction keyword.
' GetSnapPointType classifies a point near an entity as "endpoint", "midpoint", "center" or
' "point". StartHatchCommand, StartInHatchCommand and StartAreaCommand reset shared drawing state
' such as PreviewEntity and IsDrawing before setting the current command.
Imports System.Windows.Forms

Partial Public Class Form1
    Inherits Form

#Region "Focus Management System"

    ''' <summary>
    ''' Must run after the designer has created the controls, because it attaches handlers to them.
    ''' It ends by giving the command line the first focus.
    ''' </summary>
    Private Sub InitializeFocusManagement()
        ' === PENCERE EVENT HANDLER'LARI ===
        AddHandler Me.Activated, AddressOf Form_Activated
        AddHandler Me.Deactivate, AddressOf Form_Deactivated

        ' === KONTROL EVENT HANDLER'LARI ===
        AddHandler KomutSatiriTextBox.LostFocus, AddressOf KomutSatiriTextBox_LostFocus
        AddHandler KomutSatiriTextBox.GotFocus, AddressOf KomutSatiriTextBox_GotFocus

        ' A mouse press on the canvas sends focus back to the command line unless another control
        ' is in use.
        AddHandler PanelCanvas.MouseDown, AddressOf AnyControl_FocusCheck

        ' === COMBOBOX EVENT HANDLER'LARı ===
        ' GotFocus olayları
        AddHandler LayerComboBox.GotFocus, AddressOf ComboBox_GotFocus
        ' The five combo boxes here share one GotFocus/LostFocus handler pair. TextStyleComboBox
        ' and Cmbx_DimStyles get no focus handlers here, but the mouse-over check still covers
        ' them.
        AddHandler LayerRenkComboBox1.GotFocus, AddressOf ComboBox_GotFocus
        AddHandler LayerCizgiTipComboBox1.GotFocus, AddressOf ComboBox_GotFocus
        AddHandler LayerCizgiKalinlikComboBox1.GotFocus, AddressOf ComboBox_GotFocus
        AddHandler BirimsecComboBox.GotFocus, AddressOf ComboBox_GotFocus

        ' LostFocus olayları
        AddHandler LayerComboBox.LostFocus, AddressOf ComboBox_LostFocus
        AddHandler LayerRenkComboBox1.LostFocus, AddressOf ComboBox_LostFocus
        AddHandler LayerCizgiTipComboBox1.LostFocus, AddressOf ComboBox_LostFocus
        AddHandler LayerCizgiKalinlikComboBox1.LostFocus, AddressOf ComboBox_LostFocus
        AddHandler BirimsecComboBox.LostFocus, AddressOf ComboBox_LostFocus

        ' Focus() on a form that is not yet shown may not take effect; Form_Activated covers that
        ' case by refocusing on activation.
        KomutSatiriTextBox.Focus()
    End Sub

#End Region
#Region "Combobox & Focus Event Handlers"
    ''' <summary>
    ''' Records the combo box and raises ignoreNextFocusLoss, so the command line's LostFocus does
    ''' not call TimerDelayFocus while the user works in the list.
    ''' </summary>
    Private Sub ComboBox_GotFocus(sender As Object, e As EventArgs)
        lastActiveControl = DirectCast(sender, Control)
        ignoreNextFocusLoss = True
    End Sub

    ''' <summary>
    ''' Clears the flag first, so later command-line focus losses are handled normally again, then
    ''' hands off to TimerDelayFocus.
    ''' </summary>
    Private Sub ComboBox_LostFocus(sender As Object, e As EventArgs)
        ignoreNextFocusLoss = False
        TimerDelayFocus()
    End Sub

#End Region

#Region "Event Handlers"
    ' === AYARLAR ===

    ' === FORM EVENT HANDLER'LARI ===
    Private Sub Form_Activated(sender As Object, e As EventArgs)
        ' Runs each time the window becomes active, for example on switching back from another
        ' application.
        If Not IsOtherControlActive() Then KomutSatiriTextBox.Focus()
    End Sub

    Private Sub Form_Deactivated(sender As Object, e As EventArgs)
    End Sub

    ' === KOMUT SATIRI EVENT HANDLER'LARI ===
    Private Sub KomutSatiriTextBox_LostFocus(sender As Object, e As EventArgs)
        ' Both guards must pass. A focus loss while a combo box holds the flag, or while another
        ' control is active, is left alone.
        If Not ignoreNextFocusLoss AndAlso Not IsOtherControlActive() Then TimerDelayFocus()
    End Sub

    Private Sub KomutSatiriTextBox_GotFocus(sender As Object, e As EventArgs)
        ' Selecting all text on entry means the next typed command replaces the old one instead of
        ' appending to it.
        KomutSatiriTextBox.SelectAll()
    End Sub

    ' === GENEL EVENT HANDLER'LARI ===
    Private Sub OtherControl_GotFocus(sender As Object, e As EventArgs)
        lastActiveControl = DirectCast(sender, Control)
    End Sub

    Private Sub AnyControl_FocusCheck(sender As Object, e As EventArgs)
        ' Shared by canvas MouseDown. It uses the same test as Form_Activated, so a click on the
        ' canvas pulls focus back to the command line.
        If Not IsOtherControlActive() Then KomutSatiriTextBox.Focus()
    End Sub

#End Region

#Region "Control State Checks"
    ' === CONTROL DURUM KONTROL FONKSİYONLARI ===

    Private Function IsComboBoxActive() As Boolean
        ' Combobox'lar aktif mi kontrol et
        Dim combos As Control() = {LayerComboBox, LayerRenkComboBox1, LayerCizgiTipComboBox1,
                 LayerCizgiKalinlikComboBox1, BirimsecComboBox, TextStyleComboBox, Cmbx_DimStyles}

        ' Null entries are skipped, so a combo box that has not been created does not throw. The
        ' first focused one ends the search.
        For Each combo In combos
            If combo IsNot Nothing AndAlso combo.Focused Then
                Return True
            End If
        Next

        Return False
    End Function

#End Region

#Region "Examples for command CLASS "
    ' ! START COMMAND SAMPLES 
    Private Sub OffsetToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles OffsetToolStripMenuItem.Click
        StartOffsetCommand()
    End Sub

    ''' <summary>
    ''' Offset runs in two stages, picking the entity and then clicking the side. offsetFirstStage
    ''' records which stage is active, and isOffsetPreviewActive starts False on each start.
    ''' </summary>
    Private Sub StartOffsetCommand()
        SetCurrentCommand("offset")
        offsetFirstStage = True
        isOffsetPreviewActive = False

        ' If something is already selected, the pick stage is skipped and the command goes
        ' straight to asking for the direction.
        If _selectionManager Is Nothing OrElse _selectionManager.Count = 0 Then
            KomutAdiToolStripStatusLabel1.Text = "Offset - Ofsetlenecek nesneyi seçin"
        Else
            offsetFirstStage = False
            KomutAdiToolStripStatusLabel1.Text = "Offset - Yönü belirleyin (tıklayın)"
        End If

        KomutSatiriTextBox.Focus()
    End Sub

    ''' <summary>
    ''' Dispatches on the runtime type to a per-shape rule. Lines and polylines yield
    ''' "left"/"right", while circles and rectangles yield "inside"/"outside".
    ''' </summary>
    Private Function DetermineOffsetDirection(originalEntity As Entity, clickPoint As PointF) As String

        If TypeOf originalEntity Is LineEntity Then
            Return DetermineLineOffsetDirection(DirectCast(originalEntity, LineEntity), clickPoint)
        ElseIf TypeOf originalEntity Is CircleEntity Then
            Return DetermineCircleOffsetDirection(DirectCast(originalEntity, CircleEntity), clickPoint)
        ElseIf TypeOf originalEntity Is RectangleEntity Then
            Return DetermineRectangleOffsetDirection(DirectCast(originalEntity, RectangleEntity), clickPoint)
        ElseIf TypeOf originalEntity Is PolylineEntity Then
            Return DeterminePolylineOffsetDirection(DirectCast(originalEntity, PolylineEntity), clickPoint)
        End If

        ' Any other entity type, and a Nothing entity, falls through to "right".
        Return "right" ' Varsayılan
    End Function

    Private Function DetermineLineOffsetDirection(line As LineEntity, worldClickPoint As PointF) As String
        ' The 2D cross product of the line direction and the start-to-click vector. For a line
        ' (0,0)→(10,0) and a click at (5,3): 10·3 − 0·5 = 30 > 0, so the result is "left". A click
        ' exactly on the line gives 0 and returns "right".
        Dim cross = (line.EndPoint.X - line.StartPoint.X) * (worldClickPoint.Y - line.StartPoint.Y) -
                (line.EndPoint.Y - line.StartPoint.Y) * (worldClickPoint.X - line.StartPoint.X)
        Return If(cross > 0, "left", "right")
    End Function

    Private Function DetermineCircleOffsetDirection(circle As CircleEntity, worldClickPoint As PointF) As String
        Dim distance = CalculateDistance(worldClickPoint, circle.CenterPoint)
        ' A click exactly on the circumference (distance = radius) counts as "outside".
        Return If(distance < circle.Radius, "inside", "outside")
    End Function

    Private Function DetermineRectangleOffsetDirection(rect As RectangleEntity, worldClickPoint As PointF) As String
        Dim worldRect As New RectangleF(rect.WorldRect.X, rect.WorldRect.Y, rect.WorldRect.Width, rect.WorldRect.Height)
        ' RectangleF.Contains includes the left and top edges but excludes the right and bottom
        ' edges. A click on the right edge therefore returns "outside".
        Return If(worldRect.Contains(worldClickPoint), "inside", "outside")
    End Function

    Private Function DeterminePolylineOffsetDirection(polyline As PolylineEntity, worldClickPoint As PointF) As String
        ' With fewer than two points there is no segment to measure, so the default side is
        ' returned.
        If polyline.Points.Count < 2 Then Return "right"

        ' En yakın segmenti bul
        Dim closestSegmentIndex As Integer = -1
        Dim minDistance As Single = Single.MaxValue

        ' Checks every consecutive vertex pair. The strict "<" keeps the first segment when two
        ' are equally close.
        For i = 0 To polyline.Points.Count - 2
            Dim p1 = polyline.Points(i)
            Dim p2 = polyline.Points(i + 1)

            Dim distance = DistanceToSegment(worldClickPoint, p1, p2)

            If distance < minDistance Then
                minDistance = distance
                closestSegmentIndex = i
            End If
        Next

        ' Sadece en yakın segmentin yönünü belirle
        If closestSegmentIndex >= 0 Then
            ' Wraps the nearest segment in a temporary LineEntity so the same cross-product rule
            ' decides the side.
            Return DetermineLineOffsetDirection(New LineEntity(polyline.Points(closestSegmentIndex),
                                                              polyline.Points(closestSegmentIndex + 1)), worldClickPoint)
        End If

        Return "right"
    End Function

    ''' <summary>
    ''' Projects the point onto the segment's line and clamps the projection into the segment, so
    ''' points beyond either end measure to that endpoint.
    ''' </summary>
    Friend Function DistanceToSegment(point As PointF, segStart As PointF, segEnd As PointF) As Single
        Dim segDx = segEnd.X - segStart.X
        Dim segDy = segEnd.Y - segStart.Y

        Dim ptToStartDx = point.X - segStart.X
        Dim ptToStartDy = point.Y - segStart.Y

        Dim segLengthSq = segDx * segDx + segDy * segDy

        ' A zero-length segment would divide by zero below, so the distance to its single point is
        ' returned instead.
        If segLengthSq = 0 Then
            Return CalculateDistance(point, segStart)
        End If

        ' t is the position along the segment, from 0 at the start to 1 at the end. Example:
        ' segment (0,0)→(10,0) and point (15,5) give t = 150/100 = 1.5, which is clamped to 1, so
        ' the measurement is taken from (10,0).
        Dim t = (ptToStartDx * segDx + ptToStartDy * segDy) / segLengthSq
        t = Math.Max(0, Math.Min(1, t))

        Dim closestPoint = New PointF(
        segStart.X + t * segDx,
        segStart.Y + t * segDy
    )

        Return CalculateDistance(point, closestPoint)
    End Function

    ''' <summary>
    ''' Returns offset to its pick stage and drops the preview and selection before the shared
    ''' ResetCommand runs.
    ''' </summary>
    Private Sub ResetOffsetCommand()
        offsetFirstStage = True
        isOffsetPreviewActive = False
        PreviewEntity = Nothing
        _selectionManager?.Clear()
        ResetCommand()
    End Sub

#End Region

#Region " START COMMAND SAMPLES"

    ''' <summary>
    ''' True means another UI element should keep focus, so callers skip refocusing the command
    ''' line. While _suspendCommandFocus is set, every caller treats another control as active.
    ''' </summary>
    Private Function IsOtherControlActive() As Boolean
        ' Update iken asla focus alma
        If _suspendCommandFocus Then
            Return True
        End If

        ' 1. Dinamik input aktif mi? (FORM'un kendi özelliği)
        If dynamicInputForm IsNot Nothing AndAlso dynamicInputForm.Visible AndAlso dynamicInputForm.ContainsFocus OrElse
                    Not (Not IsMouseOverButtons() AndAlso Not IsMouseOverMenu()) Then
            ' AndAlso binds tighter than OrElse, so this fires when the dynamic input form is
            ' visible and holds focus, or when the mouse is over a listed button or the menu. The
            ' Not(Not … AndAlso Not …) form is simply "over buttons OrElse over menu".
            Return True
        End If

        ' 2. ComboBox'lar aktif mi? (YENİ kontrol)
        If IsMouseOverComboBoxes() Then
            ' Hovering over any visible combo box also counts as another control being active.
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Converts the screen cursor position to form-client coordinates and tests it against each
    ''' control's Bounds. Bounds are measured relative to the control's parent.
    ''' </summary>
    Private Function IsMouseOverComboBoxes() As Boolean
        Dim mousePos = Me.PointToClient(Cursor.Position)

        Dim comboboxes As Control() = {LayerComboBox, LayerRenkComboBox1, LayerCizgiTipComboBox1,
                     LayerCizgiKalinlikComboBox1, BirimsecComboBox, Cmbx_DimStyles, TextStyleComboBox}

        For Each ctrl In comboboxes
            If ctrl IsNot Nothing AndAlso ctrl.Visible AndAlso ctrl.Bounds.Contains(mousePos) Then
                Return True
            End If
        Next
        Return False

    End Function

    ''' <summary>
    ''' Same hover test as for the combo boxes, applied to the drawing and dimension toolbar
    ''' buttons. Hidden or null buttons are ignored.
    ''' </summary>
    Private Function IsMouseOverButtons() As Boolean
        Dim mousePos = Me.PointToClient(Cursor.Position)

        Dim buttons As Control() = {Btn_Line, Btn_Circle, BtnRectang, Btn_Text, Btn_MultiLine,
                   BtnOffset, Btn_ZoomExtends, BtnDimLinear, BtnDimAligned}
        For Each ctrl In buttons
            If ctrl IsNot Nothing AndAlso ctrl.Visible AndAlso ctrl.Bounds.Contains(mousePos) Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Tests only UstMenu's bounds. With no menu strip it returns False.
    ''' </summary>
    Private Function IsMouseOverMenu() As Boolean
        Dim mousePos = Me.PointToClient(Cursor.Position)

        ' UstMenu (MenuStrip) için özel kontrol
        If UstMenu IsNot Nothing AndAlso UstMenu.Bounds.Contains(mousePos) Then
            Return True
        End If

        If UstMenu IsNot Nothing AndAlso UstMenu.Bounds.Contains(mousePos) Then
            Return True
        End If
        Return False
    End Function


    ''' <summary>
    ''' Hit-tests entities at a screen point and reports the result in the status bar. It returns
    ''' Nothing when nothing is within reach.
    ''' </summary>
    Private Function SelectEntityAtScreenPoint(screenPoint As PointF) As Entity
        Dim worldPoint As PointF = ScreenToWorld(screenPoint)

        ' Walks from the end of Entities, so the most recently added entity wins where several
        ' overlap.
        For i = Entities.Count - 1 To 0 Step -1
            Dim ent As Entity = Entities(i)
            Dim ThresholdPixels As Single = 10.0F
            ' Keeps the pick tolerance at 10 screen pixels whatever the zoom. At zoomLevel 2 it is
            ' 5 world units, and at 0.5 it is 20.
            Dim ThresholdWorld As Single = ThresholdPixels / zoomLevel

            If ent.IsPointOnEntity(worldPoint, ThresholdWorld) Then
                KomutAdiToolStripStatusLabel1.Text = $"Seçildi: {ent.GetType().Name}"
                Return ent
            End If
        Next

        KomutAdiToolStripStatusLabel1.Text = "Geçerli bir nesne seçin"
        Return Nothing
    End Function

    ''' <summary>
    ''' Saves the viewport state before changing it, so the stored state is the view before this
    ''' zoom.
    ''' </summary>
    Public Sub ZoomAtPoint(center As PointF, factor As Single)
        ' Önce mevcut durumu kaydet
        SaveViewportState()
        viewport.ZoomAtPoint(center, factor)
        ' zoomLevel is copied from the viewport so picking tolerances elsewhere use the new scale.
        zoomLevel = viewport.Scale


        PanelCanvas.Invalidate()
        ' Shows Scale as a percentage with one decimal; a Scale of 1.5 appears as "Zoom: 150.0%".
        StatusLabelKatman.Text = $"Zoom: {viewport.Scale * 100:F1}%"

    End Sub


#End Region

#Region "EXTERNAL EVENTS"

#Region "Hatch INHATCH1 INHATCH2 Commands"

    ''' <summary>
    ''' Opens the settings dialog seeded with the current hatch values. Only an OK result starts
    ''' boundary picking.
    ''' </summary>
    Private Sub StartHatchCommand()

        Using hatchSettings As New HatchSettingsForm()
            hatchSettings.SelectedPattern = hatchPattern
            hatchSettings.PatternScale = currentHatchScale
            hatchSettings.PatternAngle = currentHatchAngle
            hatchSettings.PatternColor = currentHatchColor

            ' Cancel returns before SetCurrentCommand, so the previous command and hatch settings
            ' stay as they were.
            If hatchSettings.ShowDialog(Me) = DialogResult.OK Then
                hatchPattern = hatchSettings.SelectedPattern
                currentHatchScale = hatchSettings.PatternScale
                currentHatchAngle = hatchSettings.PatternAngle
                currentHatchColor = hatchSettings.PatternColor
            Else
                Return
            End If
        End Using
        ' Starts each hatch with an empty boundary list and no preview, so points from an earlier
        ' hatch are not reused.
        SetCurrentCommand("hatch")
        hatchBoundaryPoints.Clear()
        IsDrawing = False
        PreviewEntity = Nothing
        KomutAdiToolStripStatusLabel1.Text = "Hatch - Kapalı alanın ilk noktasını tıklayın"

    End Sub

    ''' <summary>
    ''' Same dialog flow as StartHatchCommand. The ignoreIslands argument is stored in
    ''' _inHatchIgnoreIslands for the "inhatch" command to read later.
    ''' </summary>
    Private Sub StartInHatchCommand(ignoreIslands As Boolean)

        ' Hatch ayarları formunu aç
        Using hatchSettings As New HatchSettingsForm()
            hatchSettings.SelectedPattern = hatchPattern
            hatchSettings.PatternScale = currentHatchScale
            hatchSettings.PatternAngle = currentHatchAngle
            hatchSettings.PatternColor = currentHatchColor

            If hatchSettings.ShowDialog(Me) = DialogResult.OK Then
                hatchPattern = hatchSettings.SelectedPattern
                currentHatchScale = hatchSettings.PatternScale
                currentHatchAngle = hatchSettings.PatternAngle
                currentHatchColor = hatchSettings.PatternColor
            Else
                Return
            End If
        End Using

        ' Mod: "ada dahil" (inhatch/inhatch1) veya "ada hariç" (inhatch2)
        _inHatchIgnoreIslands = ignoreIslands

        ' Both in-hatch variants share the single "inhatch" command name and differ only by
        ' _inHatchIgnoreIslands.
        SetCurrentCommand("inhatch")

        IsDrawing = False
        PreviewEntity = Nothing
        Me.PanelCanvas.Cursor = Cursors.Cross

        ' True shows the "Adalar Dahil" (islands included) label and False shows "Adalar Hariç"
        ' (islands excluded), following the flag as passed in.
        Dim modeText As String = If(ignoreIslands, "İçini Tara 1 (Adalar Dahil)", "İçini Tara 2 (Adalar Hariç)")
        KomutAdiToolStripStatusLabel1.Text = $"{modeText} - Taranacak kapalı alanın içine tıklayın"

    End Sub


    Private Sub HatchToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles HatchToolStripMenuItem.Click
        StartHatchCommand()
    End Sub

    Private Sub InHatch1ToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles InHatch1ToolStripMenuItem.Click
        ' InHatch1 passes True and InHatch2 passes False.
        StartInHatchCommand(ignoreIslands:=True)
    End Sub

    Private Sub InHatch2ToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles InHatch2ToolStripMenuItem.Click
        StartInHatchCommand(ignoreIslands:=False)
    End Sub

    ''' <summary>
    ''' Changes only the stored hatch settings. No command is started and drawing state is
    ''' untouched.
    ''' </summary>
    Private Sub HatchAyarlariToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles HatchAyarlariToolStripMenuItem.Click
        ' Sadece ayarları değiştirmek için form aç
        Using hatchSettings As New HatchSettingsForm()
            hatchSettings.SelectedPattern = hatchPattern
            hatchSettings.PatternScale = currentHatchScale
            hatchSettings.PatternAngle = currentHatchAngle
            hatchSettings.PatternColor = currentHatchColor
            ' Unlike the other two hatch dialogs, this one is shown without the form as owner.
            If hatchSettings.ShowDialog() = DialogResult.OK Then
                hatchPattern = hatchSettings.SelectedPattern
                currentHatchScale = hatchSettings.PatternScale
                currentHatchAngle = hatchSettings.PatternAngle
                currentHatchColor = hatchSettings.PatternColor
            End If
        End Using
    End Sub

#End Region

#Region "AREA Command"

    ''' <summary>
    ''' Assigns CurrentCommand directly rather than through SetCurrentCommand. IsDrawing is set to
    ''' True, so point collection into the cleared areaPoints begins at once.
    ''' </summary>
    Private Sub StartAreaCommand()
        areaPoints.Clear()
        CurrentCommand = "area"
        IsDrawing = True
        KomutAdiToolStripStatusLabel1.Text = "Alan için 1. noktayı tıklayın (Bitirmek için Sağ Tık / Enter):"
    End Sub

    Private Sub AreaCalcToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles AreaCalcToolStripMenuItem.Click
        StartAreaCommand()
    End Sub


#End Region

#End Region

#Region "SNAP"
    ''' <summary>
    ''' Returns the first snap kind found, in a fixed per-type order. "point" means nothing was
    ''' within the world-space threshold, and callers compare against that string.
    ''' </summary>
    Private Function GetSnapPointType(ent As Entity, point As PointF) As String
        ' The threshold comes from GetSnapThresholdWCS and is in world units, the same units as
        ' the entity coordinates compared below.
        Dim snapThresholdWCS = GetSnapThresholdWCS()

        ' Line için özel kontrol
        If TypeOf ent Is LineEntity Then
            Dim line = DirectCast(ent, LineEntity)
            Dim distToStart = CalculateDistance(point, line.StartPoint)
            Dim distToEnd = CalculateDistance(point, line.EndPoint)
            Dim midPoint = New PointF((line.StartPoint.X + line.EndPoint.X) / 2,
                                  (line.StartPoint.Y + line.EndPoint.Y) / 2)
            Dim distToMid = CalculateDistance(point, midPoint)

            ' Endpoints are tested before the midpoint, so on a line shorter than about twice the
            ' threshold an endpoint wins.
            If distToStart < snapThresholdWCS Then Return "endpoint"
            If distToEnd < snapThresholdWCS Then Return "endpoint"
            If distToMid < snapThresholdWCS Then Return "midpoint"

        ElseIf TypeOf ent Is CircleEntity Then
            Dim cir = DirectCast(ent, CircleEntity)

            ' 1. Merkez noktası
            Dim distToCenter = CalculateDistance(point, cir.CenterPoint)
            ' Center is tested before the quadrant points. A circle smaller than the threshold
            ' therefore always snaps to "center".
            If distToCenter < snapThresholdWCS Then Return "center"

            ' 2. Dörtlük noktalar (0°, 90°, 180°, 270°)
            Dim quadPoints = cir.GetSnapPoints()
            For Each pt In quadPoints
                Dim dist = CalculateDistance(point, pt)
                If dist < snapThresholdWCS Then
                    ' Quadrant points are reported as "endpoint", since no separate quadrant kind
                    ' is returned.
                    Return "endpoint" ' Dörtlük noktaları için endpoint olarak işaretle
                End If
            Next

        ElseIf TypeOf ent Is RectangleEntity Then
            Dim rect As RectangleEntity = DirectCast(ent, RectangleEntity)

            ' 1. Köşe noktaları kontrolü
            Dim corners = New PointF() {
                New PointF(rect.WorldRect.X, rect.WorldRect.Y),
                New PointF(rect.WorldRect.X + rect.WorldRect.Width, rect.WorldRect.Y),
                New PointF(rect.WorldRect.X, rect.WorldRect.Y + rect.WorldRect.Height),
                New PointF(rect.WorldRect.X + rect.WorldRect.Width, rect.WorldRect.Y + rect.WorldRect.Height)
            }

            ' The four corners are derived from WorldRect. Corners take priority over the edge
            ' midpoints checked next.
            For Each corner In corners
                If CalculateDistance(point, corner) < snapThresholdWCS Then
                    Return "endpoint"
                End If
            Next


            ' 2. Kenar orta noktaları kontrolü (Dörtlük)
            Dim midPoints = New PointF() {
            New PointF(rect.WorldRect.X + rect.WorldRect.Width / 2, rect.WorldRect.Y), ' Üst kenar
            New PointF(rect.WorldRect.X + rect.WorldRect.Width, rect.WorldRect.Y + rect.WorldRect.Height / 2), ' Sağ kenar
            New PointF(rect.WorldRect.X + rect.WorldRect.Width / 2, rect.WorldRect.Y + rect.WorldRect.Height), ' Alt kenar
            New PointF(rect.WorldRect.X, rect.WorldRect.Y + rect.WorldRect.Height / 2) ' Sol kenar
        }

            For Each midPoint In midPoints
                If CalculateDistance(point, midPoint) < snapThresholdWCS Then
                    Return "midpoint"
                End If
            Next

        ElseIf TypeOf ent Is PolylineEntity Then
            Dim poly = DirectCast(ent, PolylineEntity)

            ' 1. Köşe noktaları kontrolü
            For i = 0 To poly.Points.Count - 1
                ' All vertices are tested before any segment midpoint. An empty polyline skips
                ' both loops and ends at "point".
                If CalculateDistance(point, poly.Points(i)) < snapThresholdWCS Then
                    Return "endpoint"
                End If
            Next

            ' 2. Kenar ortası noktaları kontrolü
            For i = 0 To poly.Points.Count - 2
                ' Each midpoint is the average of two consecutive vertices. No closing segment
                ' from the last vertex back to the first is tested.
                Dim midPoint = New PointF(
                (poly.Points(i).X + poly.Points(i + 1).X) / 2,
                (poly.Points(i).Y + poly.Points(i + 1).Y) / 2
            )

                If CalculateDistance(point, midPoint) < snapThresholdWCS Then
                    Return "midpoint"
                End If
            Next


        ElseIf TypeOf ent Is MultilineEntity Then

            Dim mlineEnt = DirectCast(ent, MultilineEntity)

            ' Without ScreenPoints this branch returns "point" straight away, even if Points is
            ' set.
            If mlineEnt.ScreenPoints Is Nothing Then

                Return "point"

            End If


            For i = 0 To mlineEnt.NumberOfLines - 1

                ' Spreads the lines symmetrically about the centre path. With 3 lines and
                ' OffsetDistance 2 the offsets are −2, 0 and 2. With 2 lines they are −1 and 1.
                Dim currentOffset = (i - (mlineEnt.NumberOfLines - 1) / 2.0F) * mlineEnt.OffsetDistance

                Dim currentLinePoints As List(Of PointF)

                ' A near-zero offset uses the original path, so CalculateParallelOffset is not
                ' called for the centre line.
                If Math.Abs(currentOffset) < 0.0001F Then

                    currentLinePoints = mlineEnt.Points

                Else

                    currentLinePoints = mlineEnt.CalculateParallelOffset(mlineEnt.Points, currentOffset)

                End If


                ' A failed or empty offset result skips only that line, and the remaining lines
                ' are still tested.
                If currentLinePoints Is Nothing OrElse currentLinePoints.Count = 0 Then Continue For


                ' Köşe noktaları
                For Each pt In currentLinePoints

                    Dim dist = CalculateDistance(point, pt)

                    If dist < snapThresholdWCS Then Return "endpoint"

                Next


                ' Orta noktalar

                For j = 0 To currentLinePoints.Count - 2

                    Dim midPoint = New PointF(
                    (currentLinePoints(j).X + currentLinePoints(j + 1).X) / 2,
                    (currentLinePoints(j).Y + currentLinePoints(j + 1).Y) / 2
                )

                    Dim dist = CalculateDistance(point, midPoint)

                    If dist < snapThresholdWCS Then Return "midpoint"

                Next

            Next

            ' The multiline branch returns here directly and does not fall through to the final
            ' return.
            Return "point"

        ElseIf TypeOf ent Is TextEntity Then
            Dim txt = DirectCast(ent, TextEntity)
            ' Text snaps only at its Position.
            If CalculateDistance(point, txt.Position) < snapThresholdWCS Then
                Return "endpoint"
            End If

        ElseIf TypeOf ent Is LinearDimensionEntity Then
            Dim dim1 = DirectCast(ent, LinearDimensionEntity)
            ' Dimension entities supply their own snap points through GetSnapPoints. Any hit is
            ' reported as "endpoint".
            For Each pt In dim1.GetSnapPoints()
                If CalculateDistance(point, pt) < snapThresholdWCS Then Return "endpoint"
            Next

        ElseIf TypeOf ent Is AlignedDimensionEntity Then
            Dim alignedDim = DirectCast(ent, AlignedDimensionEntity)
            For Each pt In alignedDim.GetSnapPoints()
                If CalculateDistance(point, pt) < snapThresholdWCS Then Return "endpoint"
            Next

        ElseIf TypeOf ent Is AngularDimensionEntity Then
            Dim angularDim = DirectCast(ent, AngularDimensionEntity)
            For Each pt In angularDim.GetSnapPoints()
                If CalculateDistance(point, pt) < snapThresholdWCS Then Return "endpoint"
            Next

        ElseIf TypeOf ent Is PointEntity Then
            Dim pt1 As PointEntity = DirectCast(ent, PointEntity)
            Dim dist = CalculateDistance(point, pt1.Position)
            If dist < snapThresholdWCS Then
                Return "endpoint" ' Nokta bir endpoint olarak değerlendirilir
            End If


        ElseIf TypeOf ent Is HatchEntity Then
            ' YENİ BLOK
            Dim hatch = DirectCast(ent, HatchEntity)
            ' Only boundary vertices snap. The hatch fill and boundary midpoints are not tested.
            For Each pt In hatch.BoundaryPoints ' Sadece sınır noktalarını yakala
                If CalculateDistance(point, pt) < snapThresholdWCS Then
                    Return "endpoint"
                End If
            Next

        ElseIf TypeOf ent Is ArcEntity Then

            Dim arc = DirectCast(ent, ArcEntity)

            ' 1. Merkez noktası

            Dim distToCenter = CalculateDistance(point, arc.CenterPoint)

            ' Arcs test center first, then the two ends, then the middle of the sweep.
            If distToCenter < snapThresholdWCS Then Return "center"

            ' 2. Başlangıç ve bitiş noktaları
            Dim startPoint As New PointF(
                arc.CenterPoint.X + arc.Radius * CSng(Math.Cos(arc.StartAngle * Math.PI / 180)),
                arc.CenterPoint.Y + arc.Radius * CSng(Math.Sin(arc.StartAngle * Math.PI / 180)))

            ' Angles are in degrees and are converted to radians for Math.Cos and Math.Sin.
            Dim endPoint As New PointF(
                arc.CenterPoint.X + arc.Radius * CSng(Math.Cos(arc.EndAngle * Math.PI / 180)),
                arc.CenterPoint.Y + arc.Radius * CSng(Math.Sin(arc.EndAngle * Math.PI / 180)))

            If CalculateDistance(point, startPoint) < snapThresholdWCS Then Return "endpoint"
            If CalculateDistance(point, endPoint) < snapThresholdWCS Then Return "endpoint"

            ' 3. Orta nokta (kavisin tam ortası)
            Dim angleDiff = arc.EndAngle - arc.StartAngle
            ' Handles sweeps that cross 0°. With start 350 and end 10 the difference is −340 + 360
            ' = 20, so the midpoint lies at 360°, which is the same as 0°.
            If angleDiff < 0 Then angleDiff += 360
            Dim midAngle = arc.StartAngle + angleDiff / 2
            Dim midPoint As New PointF(
                arc.CenterPoint.X + arc.Radius * CSng(Math.Cos(midAngle * Math.PI / 180)),
                arc.CenterPoint.Y + arc.Radius * CSng(Math.Sin(midAngle * Math.PI / 180)))

            If CalculateDistance(point, midPoint) < snapThresholdWCS Then Return "midpoint"

        ElseIf TypeOf ent Is EllipseEntity Then

            ' Ellipses snap only at their center.
            Dim ellipse = DirectCast(ent, EllipseEntity)

            ' Merkez noktası

            If CalculateDistance(point, ellipse.CenterPoint) < snapThresholdWCS Then

                Return "center"

            End If

        ElseIf TypeOf ent Is SplineEntity Then
            ' Snaps to the spline's control points and to midpoints of the control polygon, not to
            ' points on the curve itself. A Nothing ControlPoints list gives "point".
            Dim spline = DirectCast(ent, SplineEntity)
            ' Kontrol noktaları
            If spline.ControlPoints IsNot Nothing Then
                For Each pt In spline.ControlPoints
                    If CalculateDistance(point, pt) < snapThresholdWCS Then
                        Return "endpoint"
                    End If
                Next
                ' Çizgi ortaları kontrolü
                For i = 0 To spline.ControlPoints.Count - 2
                    Dim midPoint As New PointF(
                    (spline.ControlPoints(i).X + spline.ControlPoints(i + 1).X) / 2,
                    (spline.ControlPoints(i).Y + spline.ControlPoints(i + 1).Y) / 2
                )
                    If CalculateDistance(point, midPoint) < snapThresholdWCS Then
                        Return "midpoint"
                    End If
                Next



            End If


        ElseIf TypeOf ent Is PolygonEntity Then
            Dim poly As PolygonEntity = DirectCast(ent, PolygonEntity)
            ' Polygon snap candidates come from the polygon's own GetSnapPoints, and every hit is
            ' "endpoint".
            Dim snapPoints = poly.GetSnapPoints()
            For Each pt In snapPoints
                If CalculateDistance(point, pt) < snapThresholdWCS Then
                    Return "endpoint"
                End If
            Next


        ElseIf TypeOf ent Is BlockReference Then
            ' A block snaps first at its insertion point and then at snap points of its
            ' definition's entities, shifted to where the block is placed.
            Dim block = DirectCast(ent, BlockReference)
            ' 1. Ekleme noktasını kontrol et
            If CalculateDistance(point, block.InsertionPoint) < snapThresholdWCS Then
                Return "endpoint" ' Ekleme noktası bir köşe gibi kabul edilir
            End If

            ' 2. Bloğun içindeki nesnelerin köşe noktalarını kontrol et
            Dim blockDef = BlockManager.GetBlock(block.BlockName)
            ' An unknown block name or a definition without entities gives only the
            ' insertion-point check.
            If blockDef IsNot Nothing AndAlso blockDef.Entities IsNot Nothing Then
                ' Ofset hesapla
                Dim dx = block.InsertionPoint.X - blockDef.BasePoint.X
                ' The shift is insertion point minus base point. With base (0,0) and insertion
                ' (100,50), each sub-entity moves by (100,50).
                Dim dy = block.InsertionPoint.Y - blockDef.BasePoint.Y

                For Each subEnt As Entity In blockDef.Entities
                    If subEnt Is Nothing Then Continue For
                    ' Alt nesnenin kopyasını al ve gerçek konumuna taşı
                    Dim movedSubEnt = subEnt.Clone()
                    ' The shift is applied to the Clone result, not to the entity held in
                    ' blockDef.Entities. A Nothing clone is skipped.
                    If movedSubEnt IsNot Nothing Then
                        MoveEntityForPreview(movedSubEnt, dx, dy)
                        ' Alt nesne üzerinde snap kontrolü yap
                        Dim subSnapType = GetSnapPointType(movedSubEnt, point)
                        ' The recursive call also handles nested BlockReferences. The first
                        ' sub-entity with a real snap decides the result.
                        If subSnapType <> "point" Then
                            Return subSnapType ' Eğer alt nesnede bir snap bulunursa onu döndür
                        End If
                    End If
                Next
            End If
        End If

        ' Reached when no branch found a snap, or when the entity type is not listed above.
        Return "point"

    End Function


#End Region

End Class
