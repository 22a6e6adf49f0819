' Supports a CAD-style drawing form: picking an entity for the break-at-point command, gating
' startup on IsSktExpired, and holding the undo snapshot types. Form1_Load runs the expiry gate
' first, then sets up settings, fonts, snaps, combo boxes, viewport and the first undo state while
' _isInitializing is True. FindBreakableEntityNearPoint ranks hits with
' CalculateDistanceToEntityFallback. CheckSktAndBlockIfExpired closes any splash through
' CloseSplashBeforeDialog and CloseFormThreadSafe before its modal dialog. DrawingState and
' LayerSnapshot produce independent copies through their DeepClone methods.
Imports System.ComponentModel
Imports System.Net.Http
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports System.Text.Json
Imports System.Text.Json.Serialization
Imports System.Globalization
Imports System.Drawing.Drawing2D
Imports System.Drawing.Printing
Imports System.IO
Imports System.Threading
Imports Newtonsoft.Json
Imports System.IO.Compression

Partial Public Class Form1
    Inherits Form

    '<----------------------------- Entity Geometry and Management Class 
#Enable Warning BC42355

    ''' <summary>
    ''' Returns the candidate closest to pt within a zoom-scaled pick tolerance, or Nothing when no
    ''' visible supported entity is hit.
    ''' </summary>
    Private Function FindBreakableEntityNearPoint(pt As PointF, zLevel As Single) As Entity
        If Entities Is Nothing OrElse Entities.Count = 0 Then Return Nothing

        ' The selection service's pixel tolerance is used when present, otherwise a fixed 25
        ' pixels.
        Dim basePx As Single = If(_selectionService IsNot Nothing, _selectionService.HitTolerancePx, 25.0F)
        ' Converts pixels to world units by dividing by the zoom, clamped to 0.25..500. For
        ' example, 25 px at zoom 200 gives 0.125, raised to 0.25; at zoom 0.01 it gives 2500,
        ' capped at 500. A zoom at or below 0.0001 skips the division.
        Dim tol As Single = If(zLevel > 0.0001F, Math.Max(Math.Min(basePx / zLevel, 500.0F), 0.25F), Math.Max(basePx, 0.25F))

        Dim result As Entity = Nothing
        ' Seeding with tol means a hit is accepted only if its fallback distance is within the
        ' tolerance.
        Dim minDist As Single = tol

        ' Walks from the end of the list. Because the test below is <=, an entity at a lower index
        ' with an equal distance replaces an earlier pick.
        For i = Entities.Count - 1 To 0 Step -1
            Dim ent As Entity = Entities(i)
            If ent Is Nothing OrElse Not ent.IsVisible Then Continue For
            If Not IsSupportedBreakEntity(ent) Then Continue For

            If ent.IsPointOnEntity(pt, tol) Then
                ' Non-circle entities always score 0 here, so any of them that passes
                ' IsPointOnEntity beats a circle at a positive distance.
                Dim dist As Single = CalculateDistanceToEntityFallback(pt, ent)
                If dist <= minDist Then
                    minDist = dist
                    result = ent
                End If

            End If
        Next

        Return result
    End Function
    ''' <summary>
    ''' Unsigned distance from pt to a circle's outline. Every other entity type falls through to 0.
    ''' </summary>
    Private Function CalculateDistanceToEntityFallback(pt As PointF, ent As Entity) As Single
        Dim kind As Boolean = True
        ' Select Case True runs the first Case whose expression evaluates to True.
        Select Case kind
            Case TypeOf ent Is CircleEntity
                Dim circ As CircleEntity = DirectCast(ent, CircleEntity)
                Dim dx2 As Single = pt.X - circ.CenterPoint.X
                Dim dy2 As Single = pt.Y - circ.CenterPoint.Y
                ' Distance to the center minus the radius. For a center at (0,0) with radius 5, pt
                ' (3,4) gives |5-5| = 0, and pt (6,8) gives |10-5| = 5.
                Return Math.Abs(CSng(Math.Sqrt(dx2 * dx2 + dy2 * dy2)) - circ.Radius)

        End Select
        Return 0F
    End Function

    Private Sub BtnBreakAtPoint_Click(sender As Object, e As EventArgs) Handles BtnBreakAtPoint.Click
        ' The toolbar button and the menu item below start the same command. Focus on the canvas
        ' routes keys there, and Invalidate redraws it for the new command.
        SetCurrentCommand("breakatpoint")
        PanelCanvas.Focus()
        PanelCanvas.Invalidate()
    End Sub

    Private Sub BreakAtPointToolStripMenuItem1_Click(sender As Object, e As EventArgs) Handles BreakAtPointToolStripMenuItem1.Click
        SetCurrentCommand("breakatpoint")
        PanelCanvas.Focus()
        PanelCanvas.Invalidate()
    End Sub

    ''' <summary>
    ''' Closes every open form named SplashForm plus the My.Forms default instance, then pumps
    ''' messages so the closes take effect before a dialog appears.
    ''' </summary>
    Private Sub CloseSplashBeforeDialog()
        ' Runtime splash penceresi
        For Each f As Form In Application.OpenForms.Cast(Of Form).ToList()
            If String.Equals(f.Name, "SplashForm", StringComparison.OrdinalIgnoreCase) Then
                ' OpenForms is copied with ToList first, because closing a form removes it from
                ' the collection being walked.
                If Not f.IsDisposed Then CloseFormThreadSafe(f)
            End If
        Next

        ' My.Forms SplashForm referansı
        Try
            ' Any exception from reading the default instance is swallowed.
            Dim sf As Form = My.Forms.SplashForm
            If sf IsNot Nothing AndAlso Not sf.IsDisposed Then CloseFormThreadSafe(sf)
        Catch
        End Try

        ' UI thread'ini biraz nefes aldır
        Try
            If Me.InvokeRequired Then
                ' DoEvents is marshalled to the UI thread when called from another thread.
                Me.Invoke(Sub() Application.DoEvents())
            Else
                Application.DoEvents()
            End If
        Catch
        End Try
    End Sub

    ' Belirtilen formu thread-safe şekilde kapatır ve dispose eder
    Private Sub CloseFormThreadSafe(targetForm As Form)
        If targetForm Is Nothing OrElse targetForm.IsDisposed Then Return
        Try
            ' Close and Dispose run on the thread that owns the form. Close is attempted only when
            ' a handle exists, and Dispose runs either way.
            If targetForm.InvokeRequired Then
                targetForm.Invoke(Sub()
                                      If targetForm.IsHandleCreated AndAlso Not targetForm.IsDisposed Then targetForm.Close()
                                      If Not targetForm.IsDisposed Then targetForm.Dispose()
                                  End Sub)
            Else
                If targetForm.IsHandleCreated AndAlso Not targetForm.IsDisposed Then targetForm.Close()
                If Not targetForm.IsDisposed Then targetForm.Dispose()
            End If
        Catch ex As ObjectDisposedException
            ' Zaten kapatılmış/disposed
        Catch ex As InvalidOperationException
            ' Form kapatılamıyor (nadir durumlar)
        End Try
    End Sub

    ' Süresi dolduysa splash'i kapat, uyarıyı göster ve uygulamayı kapat
    Private Function CheckSktAndBlockIfExpired() As Boolean
        ' Nothing happens when the check passes. Otherwise the splash is removed so the modal
        ' dialog isn't hidden behind it.
        If Not IsSktExpired() Then Return False
        CloseSplashBeforeDialog()
        Dim shower As Action =
            Sub()
                ' The dialog is built and shown on the UI thread and disposed when it closes.
                ' Errors while showing it are ignored so shutdown still happens.
                Using frm As Form = New HataBildirimForm(True, SonKullanmaTarihi)
                    frm.ShowDialog()
                End Using
            End Sub
        Try
            If Me.InvokeRequired Then
                Me.Invoke(shower)
            Else
                shower.Invoke()
            End If
        Catch
        End Try
        Application.Exit()
        ' Environment.Exit ends the process, so code after it, and the caller's early Return, act
        ' only as a guard.
        Environment.Exit(0)
        Return True
    End Function

    'GERİ ALMA FONSİYONLARI 1+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
    Private Sub UstMenu_Undocu_Click(sender As Object, e As EventArgs) Handles UstMenu_Undocu.Click
        ' Both menu handlers only forward to Undo and Redo.
        Undo()
    End Sub

    Private Sub UstMenu_Redocu_Click_1(sender As Object, e As EventArgs) Handles UstMenu_Redocu.Click
        Redo()
    End Sub
    ''' <summary>
    ''' Defaults are two lines spaced 10 units apart.
    ''' </summary>
    Private Class MultilineSettings
        Public Property OffsetDistance As Single = 10.0F
        Public Property NumberOfLines As Integer = 2
    End Class
    ''' <summary>
    ''' One undo or redo snapshot: the entities, the layer states and the active layer name.
    ''' </summary>
    Public Class DrawingState
        Public Property Entities As New List(Of Entity)()
        Public Property LayerStates As New List(Of LayerSnapshot)()
        Public Property ActiveLayerName As String

        Public Function DeepClone() As DrawingState
            Dim newState As New DrawingState()
            newState.ActiveLayerName = Me.ActiveLayerName
            For Each ent As Entity In Me.Entities
                ' Entities whose Clone returns Nothing are left out, so the copy can hold fewer
                ' entities than the source.
                Dim clonedEntity As Entity = ent.Clone()
                If clonedEntity IsNot Nothing Then
                    newState.Entities.Add(clonedEntity)
                End If
            Next
            For Each layer As LayerSnapshot In Me.LayerStates
                newState.LayerStates.Add(layer.DeepClone())
            Next
            Return newState
        End Function
    End Class

    ''' <summary>
    ''' A snapshot of the current state of all layers
    ''' </summary>
    Public Class LayerSnapshot
        Public Property Name As String
        Public Property LayerVisible As Boolean
        Public Property Locked As Boolean
        Public Property Frozen As Boolean
        Public Property Color As Color
        Public Property LineType As String
        Public Property LineWeight As Single

        Public Function DeepClone() As LayerSnapshot
            ' Every member is a value type or an immutable string, so a member-wise copy is
            ' independent of the source.
            Return New LayerSnapshot() With {
                .Name = Me.Name,
                .LayerVisible = Me.LayerVisible,
                .Locked = Me.Locked,
                .Frozen = Me.Frozen,
                .Color = Me.Color,
                .LineType = Me.LineType,
                .LineWeight = Me.LineWeight
            }
        End Function
    End Class

    Private Async Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' The expiry check must come first, so nothing is initialized when the application is
        ' about to exit.
        If CheckSktAndBlockIfExpired() Then Return
        Me.AllowDrop = True
        _isInitializing = True
        ' ---> YENİ EKLENDİ: Kullanıcı ayarlarını tek noktadan yükle
        JsonSettingsManager.Instance.Load()
        ' ---> KESİN ÇÖZÜM: Özel font ailelerini global olarak kaydet
        TextEntity.LoadCustomFonts()
        ' Scrollbar'ları devre dışı bırak
        Me.AutoScroll = False
        PanelCanvas.AutoScroll = False
        ' Scrollable parent varsa onu da devre dışı bırak
        If PanelCanvas.Parent IsNot Nothing AndAlso TypeOf PanelCanvas.Parent Is ScrollableControl Then
            DirectCast(PanelCanvas.Parent, ScrollableControl).AutoScroll = False
        End If

        ' Enable double buffering on PanelCanvas for smooth rendering
        Dim dbProperty = GetType(Panel).GetProperty("DoubleBuffered", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        ' DoubleBuffered is protected on Panel, so it is set through reflection. If the property
        ' isn't found, the canvas stays single-buffered.
        If dbProperty IsNot Nothing Then dbProperty.SetValue(PanelCanvas, True, Nothing)
        ' Başlık barına  programin ismini yaz ve sürümünü ver.
        AnaformText = "WelveZa " & YAZILIMSURUMU & " "
        Me.Text = AnaformText

        ApplicationContext.CurrentForm = Me
        Entity.CurrentForm = Me
        Me.KeyPreview = True
        ChkBxLWTONOFF.Checked = True ' Lwt visibility toggle
        _lwtDisplayEnabled = True
        SnapEndpointEnabled = True
        SnapMidpointEnabled = True
        SnapCenterEnabled = True
        SnapIntersectionEnabled = True
        SnapEnabled = True ' Enable snap by default
        ' Endpoint, midpoint, center and intersection snaps start on. Nearest snap starts off,
        ' with its checkbox kept in step.
        ChxBxNearest.Checked = False ' Nearest snap is OFF by default
        NearestSnapEnabled = False
        InitializeCustomControls()
        InitializeSelectionInfrastructure()
        InitializeFocusManagement()

        ' Initialize TextStyle ComboBox
        InitializeTextStyleComboBox()

        ' ComboBox'ları dinamik dolduruyoruz
        LayerRenkComboBox1.DrawMode = DrawMode.OwnerDrawFixed
        ' The three layer combo boxes are owner-drawn with a fixed 22-pixel item height.
        ' DropDownList stops free text, so only listed values can be chosen.
        LayerRenkComboBox1.ItemHeight = 22
        LayerRenkComboBox1.DropDownStyle = ComboBoxStyle.DropDownList
        LayerCizgiTipComboBox1.DrawMode = DrawMode.OwnerDrawFixed
        LayerCizgiTipComboBox1.ItemHeight = 22
        LayerCizgiTipComboBox1.DropDownStyle = ComboBoxStyle.DropDownList
        LayerCizgiKalinlikComboBox1.DrawMode = DrawMode.OwnerDrawFixed
        LayerCizgiKalinlikComboBox1.ItemHeight = 22
        LayerCizgiKalinlikComboBox1.DropDownStyle = ComboBoxStyle.DropDownList

        ' Çizim özelliklerini senkronize etmek için

        LoadDefaultDrawingProperties()
        RefreshDimStylesComboBox()
        UpdateDrawingPropertiesStatus()
        UpdateOrthoStatus()
        ' ---> BİRİM SİSTEMİNİ ARAYÜZ İLE TAM SENKRONİZE ET (Sıralama Kritik)
        If BirimsecComboBox IsNot Nothing AndAlso BirimsecComboBox.Items.Contains(currentUnits.ToString()) Then
            ' The unit selection is applied only when the current unit's text is an existing item.
            BirimsecComboBox.SelectedItem = currentUnits.ToString()
        End If

        SyncLayerComboBoxWithManager()

        ' ---> 1. Renk ComboBox Senkronizasyonu
        If LayerRenkComboBox1.Items.Contains(currentDrawingColor) Then
            LayerRenkComboBox1.SelectedItem = currentDrawingColor
        End If

        ' ---> 2. Çizgi Tipi ComboBox Senkronizasyonu
        If LayerCizgiTipComboBox1.Items.Contains(currentDrawingLineType) Then
            LayerCizgiTipComboBox1.SelectedItem = currentDrawingLineType
        End If

        ' A line weight of 0 maps to "ByLayer", and others use two invariant decimals (0.3 gives
        ' "0.30"). The value is selected only if that exact text is listed.
        Dim textLwStr As String = If(currentDrawingLineWeight = 0.0F, "ByLayer", currentDrawingLineWeight.ToString("0.00", CultureInfo.InvariantCulture))
        If LayerCizgiKalinlikComboBox1.Items.Contains(textLwStr) Then
            LayerCizgiKalinlikComboBox1.SelectedItem = textLwStr
        End If

        ' Font özelliklerini senkronize et (varsayılan stilden)
        Dim activeStyle As TextStyle = TextStyleManager.Instance.ActiveStyle
        If activeStyle IsNot Nothing Then
            textFontFamily = activeStyle.FontFamily
            textFontSize = activeStyle.FontSize
            textFontStyle = activeStyle.FontStyle
            textAlignment = activeStyle.Alignment
        End If
        ' The viewport starts at scale 200 with the origin at the bottom left and world point
        ' (0,0) at the center. zoomLevel mirrors the scale.
        viewport.ViewSize = PanelCanvas.ClientSize
        viewport.Scale = 200.0F
        zoomLevel = viewport.Scale
        viewport.SetOriginToBottomLeft()
        viewport.WorldCenter = New PointF(0, 0)
        KomutSatiriTextBox.AcceptsReturn = False
        KomutSatiriTextBox.Font = New Font("Consolas", 10.0F)

        CreateCustomCursor()
        ' Records the empty drawing as the first undo state before the buttons are refreshed.
        SaveState()
        UpdateUndoRedoButtons()
        RebuildSpatialGrid()
        UpdateStatus()
        PanelCanvas.Focus()
        PanelCanvas.Invalidate() ' Çizimi yenile
        ' Initialization ends here, after which MarkClean runs.
        _isInitializing = False
        MarkClean()
        OrtalaMenu()
        MenuGuncellemeMetniniGuncelle()
        ' Dosya komut satırı ile geliyorsa açılıştaki güncelleme kontrolü ertelenir.
        Dim hasCommandLineFile As Boolean = False
        Try
            ' args(0) is the executable path, so a file argument is args(1), with surrounding
            ' quotes trimmed.
            Dim args = Environment.GetCommandLineArgs()
            If args IsNot Nothing AndAlso args.Length > 1 Then
                Dim filePath = args(1).Trim(""""c)
                If System.IO.File.Exists(filePath) Then
                    ' Form1_Shown opens it through My.Application's pending path.
                    hasCommandLineFile = True
                End If
            End If
        Catch ex As Exception
            ' ignore
        End Try

        ' Eğer komut satırında bir dosya varsa ona göre davran, yoksa sadece açılışta kontrol yap
        If AcilistaGuncellemeKontroluYapilacakMi() Then
            If hasCommandLineFile Then
                ' With a file to open, the update check is queued through BeginInvoke so it starts
                ' after Load returns. Otherwise it starts immediately without being awaited.
                BeginInvoke(Sub() CheckForUpdatesAsync(False, False))
            Else
                CheckForUpdatesAsync(False, False)
            End If
        End If
    End Sub


    ''' <summary>
    ''' After 3 seconds, moves focus to the command line only if the form still exists, already
    ''' holds focus, command focus isn't suspended, and no other control or combo box is active.
    ''' </summary>
    Private Async Sub TimerDelayFocus()
        Await Task.Delay(3000)

        If IsHandleCreated AndAlso Not IsDisposed Then
            ' GÜVENLİ FOCUS METODLARINI KULLANALIM
            If Not _suspendCommandFocus AndAlso
           Not IsOtherControlActive() AndAlso
           Me.ContainsFocus AndAlso
           Not IsComboBoxActive() Then

                ' ignoreNextFocusLoss is True only for the span of the Focus and SelectAll calls.
                ignoreNextFocusLoss = True
                KomutSatiriTextBox.Focus()
                KomutSatiriTextBox.SelectAll()
                ignoreNextFocusLoss = False
            End If
        End If
    End Sub

    Private Async Sub GuncellemeleriKontrolEtToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles GuncellemeleriKontrolEtToolStripMenuItem.Click
        Dim clickedMenuItem = TryCast(sender, ToolStripMenuItem)
        ' The menu item stays disabled while the check runs so it can't be started twice. Finally
        ' re-enables it even when the check throws.
        If clickedMenuItem IsNot Nothing Then clickedMenuItem.Enabled = False
        Try
            Await CheckForUpdatesAsync(False, True)
        Finally
            If clickedMenuItem IsNot Nothing Then clickedMenuItem.Enabled = True
        End Try
    End Sub
End Class
