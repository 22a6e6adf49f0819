' Sets up the main drawing form. The constructor gives every command's state field a starting
' value, then builds the designer controls and fills the layer list, the property combo boxes and
' the unit list before the first status refresh. The three property combo boxes share one path:
' unless _suppressComboHandlers is set, a change stores the pick as the current drawing colour,
' line type or weight, passes it to ApplyPropertyToSelection and rewrites the property status
' text. Other helpers report the coordinate locks, register a file extension in the registry, pad
' the top menu so its items sit centred, and write command, layer and unit text to the status bar.
Imports Newtonsoft.Json
Imports System.Text.Json
Imports System.IO.Compression
Imports System.ComponentModel
Imports System.Globalization
Imports System.Runtime.InteropServices.Marshal
Imports System.Windows.Forms.VisualStyles.VisualStyleElement
Imports Microsoft.Win32

Partial Public Class Form1
    Inherits Form

    ''' <summary>
    ''' Declared WithEvents so Handles clauses in the class can bind to its events; the constructor
    ''' creates the instance.
    ''' </summary>
    Private WithEvents _angularDimCmd As AngularDimensionCommand

    ''' <summary>Durum çubuğundaki komut satırı metnini günceller.</summary>
    Public Sub SetStatusText(text As String)
        ' Returns quietly if the label has not been created yet, so the call is harmless before
        ' InitializeComponent runs.
        If KomutAdiToolStripStatusLabel1 IsNot Nothing Then
            KomutAdiToolStripStatusLabel1.Text = text
        End If
    End Sub

    ''' <summary>
    ''' Each lock property is True only while its nullable lock field holds a value. The constructor
    ''' sets all four fields to Nothing, so no lock is active when the form opens.
    ''' </summary>
    Public ReadOnly Property IsXLocked As Boolean
        Get
            Return lockedX.HasValue
        End Get
    End Property

    Public ReadOnly Property IsYLocked As Boolean
        Get
            Return lockedY.HasValue
        End Get
    End Property

    Public ReadOnly Property IsLengthLocked As Boolean
        Get
            Return lockedLength.HasValue
        End Get
    End Property

    Public ReadOnly Property IsAngleLocked As Boolean
        Get
            Return lockedAngle.HasValue
        End Get
    End Property

    ''' <summary>
    ''' Every field is reset before InitializeComponent, so control creation and any events it
    ''' raises see defined values. The calls after it depend on that order: the combo boxes and
    ''' labels must exist first, and UpdateStatus reads the active layer, so InitializeLayerManager
    ''' must run before it.
    ''' </summary>
    Public Sub New()
        SonKullanmaTarihi = New DateTime(2026, 12, 31, 23, 59, 59)
        breakStage = 0
        breakTarget = Nothing
        breakPt1 = PointF.Empty
        divideStage = 0
        divideTarget = Nothing
        _bulDegistirFormu = Nothing
        _suspendCommandFocus = False
        _suppressComboHandlers = False
        _memoryMonitor = Nothing
        ' Both handle counters start at 100: _dxfHandleCounter here, with an empty set of used
        ' handles, and _handleCounter, a Long, further down.
        _dxfHandleCounter = 100
        _dxfUsedHandles = New HashSet(Of String)()
        CurrentUnit = DrawingUnits.Meters
        _isDirty = False
        LisansEposta = "Tasarım Lisansı/Beta-Tester"
        ' Nothing in this constructor sets _isInitializing back to False, so it is still True when
        ' the constructor returns.
        _isInitializing = True
        viewport = New Viewport()
        dividePickPoint = Nothing
        AnaformText = "WelveZa"
        zoomWindowStart = PointF.Empty
        zoomWindowEnd = PointF.Empty
        isZoomWindowing = False
        LayerManagerRef = New LayerManager()
        IsDrawing = False
        _currentEditMode = EditMode.None
        _dimTextEditor = New DimensionTextEditor()
        isTrimCuttingStage = False
        CurrentCommand = ""
        SnapEnabled = True
        NearestSnapEnabled = False
        GridSnapEnabled = False
        OrthoMode = False
        isShiftPressed = False
        _lwtDisplayEnabled = True
        _trimBoundaryPhase = False
        _trimBoundaries = New List(Of Entity)()
        Entities = New List(Of Entity)()
        PreviewEntity = Nothing
        polylinePoints = New List(Of PointF)()
        _polygonSides = 6
        _polygonCenter = PointF.Empty
        _polygonHasCenter = False
        _polygonIsInscribed = True
        _polygonStage = 0
        _polygonRadius = 1.0F
        _polygonAngle = 0.0F
        _polygonCmd = New PolygonDrawCommand()
        ' With every lock field set to Nothing, IsXLocked, IsYLocked, IsLengthLocked and
        ' IsAngleLocked all start as False.
        lockedX = Nothing
        lockedY = Nothing
        lockedLength = Nothing
        lockedAngle = Nothing
        SelectedEntities = New List(Of Entity)()
        _lastDimAlignedClickTime = DateTime.MinValue
        _lastDimAlignedClickPos = PointF.Empty
        SelectionStart = PointF.Empty
        IsSelecting = False
        SelectionWindowStart = PointF.Empty
        SelectionWindowEnd = PointF.Empty
        IsWindowSelecting = False
        SelectionWindowMode = "Crossing"
        EditBasePoint = PointF.Empty
        IsEditing = False
        CopiedEntities = New List(Of Entity)()
        pasteBasePoint = PointF.Empty
        pastePreviewEntities = New List(Of Entity)()
        rotateStage = 0
        rotateRefPoint = PointF.Empty
        UndoStack = New Stack(Of DrawingState)()
        RedoStack = New Stack(Of DrawingState)()
        CurrentState = New DrawingState()
        zoomLevel = 1.0F
        zoomCenter = PointF.Empty
        zoomFactor = 1.2F
        panOffset = PointF.Empty
        isPanning = False
        panStartPoint = PointF.Empty
        ViewportHistory = New Stack(Of ViewportState)()
        _zoomSubCommandActive = False
        _zoomHizi = 1.25F
        dimContinueStage = 0
        dimContinueSource = Nothing
        dimContinueLastEnd = PointF.Empty
        dimContinueOrientation = "horizontal"
        dimContinueOffset = 0.005F
        dimContinueStyleName = ""
        dimContinueLayer = "0"
        dimContinueColor = "ByLayer"
        dimContinueLineType = "ByLayer"
        dimContinueLineWeight = 0.0F
        dimContinueCount = 0
        dimContinueAbsoluteLevel = 0.0F
        dimAngularStage = 0
        dimAngularLine1 = Nothing
        dimAngularLine2 = Nothing
        dimAngularPick1 = PointF.Empty
        dimAngularPick2 = PointF.Empty
        dimAngularVertex = PointF.Empty
        _angularDimCmd = New AngularDimensionCommand()
        closestSnapPoint = Nothing
        closestSnapWorld = Nothing
        snapPointType = ""
        SnapEndpointEnabled = True
        SnapMidpointEnabled = True
        SnapCenterEnabled = True
        SnapIntersectionEnabled = True
        SnapThresholdWCS = 20.0F
        SnapPerpendicularEnabled = True
        _perpendicularBasePoint = Nothing
        _lastSnapType = ""
        _suppressNextMouseUp = False
        _parallelRefActive = False
        _parallelRefDirection = PointF.Empty
        _parallelRefBasePoint = PointF.Empty
        _parallelRefSource = Nothing
        _parallelRefSelecting = False
        _perpRefActive = False
        _perpRefDirection = PointF.Empty
        _perpRefBasePoint = PointF.Empty
        _perpRefSource = Nothing
        _perpRefSelecting = False
        multilineSettingsi = New MultilineSettings()
        currentMultilineJustification = "Center"
        arcStage = 0
        arcCenter = PointF.Empty
        arcRadius = 0.0F
        arcStartAngle = 0.0F
        lastActiveControl = Nothing
        ignoreNextFocusLoss = False
        offsetDistance = 10.0F
        lastOffsetDistance = 10.0F
        isOffsetPreviewActive = False
        offsetFirstStage = True
        hatchBoundaryPoints = New List(Of PointF)()
        hatchPattern = "LINE45"
        includeInnerAreas = True
        currentHatchScale = 1.0F
        currentHatchAngle = 45.0F
        currentHatchColor = Color.Black
        _inHatchIgnoreIslands = False
        mirrorFirstPoint = PointF.Empty
        mirrorSecondPoint = PointF.Empty
        isMirroring = False
        mirrorOriginalEntities = New List(Of Entity)()
        extendBoundaryEntity = Nothing
        extendTargetEntity = Nothing
        extendFirstClick = True
        extendPreviewEntity = Nothing
        scaleStage = 0
        scaleBasePoint = PointF.Empty
        scaleMode = "factor"
        scaleRefPoint1 = PointF.Empty
        scaleRefPoint2 = PointF.Empty
        scaleRefDistance = 0.0F
        scaleOriginalEntities = New List(Of Entity)()
        stretchStage = 0
        stretchBasePoint = PointF.Empty
        stretchWindowStart = PointF.Empty
        stretchWindowEnd = PointF.Empty
        isStretchSelecting = False
        stretchSelectedEntities = New List(Of Entity)()
        stretchOriginalEntities = New List(Of Entity)()
        cutEntities = New List(Of Entity)()
        cutBasePoint = PointF.Empty
        copyBaseStage = 0
        copyBasePoint = PointF.Empty
        copySourceEntities = New List(Of Entity)()
        copyPreviewList = New List(Of Entity)()
        matchPropStage = 0
        matchPropSource = Nothing
        matchPropTargets = New List(Of Entity)()
        dimAlignedStage = 0
        currentUnits = DrawingUnits.Meters
        currentDrawingColor = "ByLayer"
        currentDrawingLineType = "ByLayer"
        currentDrawingLineWeight = 0.0F
        clipboardSource = ClipboardSourceType.None
        isPanningWithClick = False
        panFirstClickWorld = PointF.Empty
        panFirstClickScreen = PointF.Empty
        areaPoints = New List(Of PointF)()
        _handleCounter = 100L
        isGripDragging = False
        gripEntity = Nothing
        ' -1 is not a valid list index, so no grip point is picked at the start.
        gripPointIndex = -1
        gripDragStartWorld = PointF.Empty
        gripOriginalEntity = Nothing
        mirrorStage = 0
        mirrorAxisPoint1 = PointF.Empty
        mirrorAxisPoint2 = PointF.Empty
        mirrorAxisLine = Nothing
        mirrorAxisLinePreview = Nothing
        ' The spatial grid and the intersection cache start marked dirty, and the cache list
        ' starts empty.
        _spatialGridDirty = True
        _intersectionCache = New List(Of PointF)()
        _intersectionCacheDirty = True
        dimLinearStage = 0
        dimLinearStart = PointF.Empty
        dimLinearEnd = PointF.Empty
        lastCommand = ""
        lastCommandTime = DateTime.MinValue
        _printWindowSelecting = False
        _printWindowStart = PointF.Empty
        _printWindowEnd = PointF.Empty
        _printWindowCallback = Nothing
        _printWindowFirstPointSet = False
        _lastSelectedPrintArea = RectangleF.Empty
        filletRadius = 0.5F
        chamferDistance1 = 0.5F
        chamferDistance2 = 0.5F
        filletFirstLine = Nothing
        chamferFirstLine = Nothing
        filletPickPoint1 = PointF.Empty
        chamferPickPoint1 = PointF.Empty
        _ellipseStep = 0
        _ellipseCenter = PointF.Empty
        _ellipseAxisStart = PointF.Empty
        _ellipseAxisEnd = PointF.Empty
        SnapThresholdValue = 12.0F
        textFontFamily = "Arial"
        textFontSize = 12.0F
        textFontStyle = FontStyle.Regular
        textAlignment = TextEntity.TextAlignment.MiddleLeft
        propertiesForm = Nothing
        currentMultilineOffset = 0.2F
        currentMultilineCount = 2
        _boundaryIncludeInner = False

        InitializeComponent()
        ' Entity.CurrentForm is shared, so a second Form1 instance would replace this reference
        ' for all entities.
        Entity.CurrentForm = Me
        InitializeDynamicInputForm()
        InitializeLayerManager()
        InitializeComboboxValues()
        InitializeUnitComboBox()
        UpdateStatus()
        ' Double buffering paints into memory first, which avoids flicker when the canvas is
        ' redrawn often.
        Me.DoubleBuffered = True
    End Sub

    ''' <summary>
    ''' Rebuilds the layer list from scratch, so a repeat call discards any layers added since. The
    ''' active layer is cleared before the nine default layers are added, and "0" is made active
    ''' last.
    ''' </summary>
    Private Sub InitializeLayerManager()
        If LayerManagerRef Is Nothing Then LayerManagerRef = New LayerManager()
        LayerManagerRef.TumKatmanlar.Clear()
        LayerManagerRef.AktifKatman = Nothing
        LayerManagerRef.AddLayer(New Layer("0", Color.Black, 0.25F, "Solid"))
        LayerManagerRef.AddLayer(New Layer("Duvar", Color.Green, 0.4F, "Solid"))
        LayerManagerRef.AddLayer(New Layer("Kapı", Color.Yellow, 0.3F, "Solid"))
        LayerManagerRef.AddLayer(New Layer("Kolon", Color.Blue, 0.6F, "Solid"))
        LayerManagerRef.AddLayer(New Layer("Ölçülendirme", Color.Red, 0.3F, "Solid"))
        LayerManagerRef.AddLayer(New Layer("Pencere", Color.Magenta, 0.3F, "Solid"))
        LayerManagerRef.AddLayer(New Layer("Tarama", Color.Azure, 0.3F, "Solid"))
        LayerManagerRef.AddLayer(New Layer("Tefriş", Color.Bisque, 0.3F, "Solid"))
        LayerManagerRef.AddLayer(New Layer("Yazı", Color.Aqua, 0.3F, "Solid"))
        LayerManagerRef.AktifKatman = LayerManagerRef.GetLayerByName("0")
    End Sub

    Private Sub InitializeDynamicInputForm()
        ' Reuses an existing instance instead of creating a second one, and keeps it hidden until
        ' a command shows it.
        If dynamicInputForm Is Nothing Then dynamicInputForm = New DynamicInputForm()
        dynamicInputForm.Hide()
    End Sub

    Private Sub InitializeUnitComboBox()
        ' The items are the enum's member names as strings, so selecting the string "Meters"
        ' matches the DrawingUnits.Meters value already set in CurrentUnit and currentUnits.
        BirimsecComboBox.Items.AddRange([Enum].GetNames(GetType(DrawingUnits)))
        BirimsecComboBox.SelectedItem = "Meters"
    End Sub

    ''' <summary>
    ''' Each box is filled and set to index 0 ("ByLayer") before its handler is attached, so these
    ''' starting selections never reach ApplyPropertyToSelection.
    ''' </summary>
    Private Sub InitializeComboboxValues()
        LayerRenkComboBox1.Items.Clear()
        LayerRenkComboBox1.Items.AddRange(New Object() {"ByLayer", "Black", "White", "Red", "Green", "Blue", "Yellow", "Cyan", "Magenta", "Orange", "Purple", "Gray"})
        LayerRenkComboBox1.SelectedIndex = 0

        LayerCizgiTipComboBox1.Items.Clear()
        LayerCizgiTipComboBox1.Items.AddRange(New Object() {"ByLayer", "Solid", "Dash", "Dot", "DashDot", "DashDotDot"})
        LayerCizgiTipComboBox1.SelectedIndex = 0

        LayerCizgiKalinlikComboBox1.Items.Clear()
        LayerCizgiKalinlikComboBox1.Items.AddRange(New Object() {"ByLayer", "0.05", "0.09", "0.13", "0.15", "0.18", "0.20", "0.25", "0.30", "0.35", "0.40", "0.50", "0.53", "0.60", "0.70", "0.80", "1.00"})
        LayerCizgiKalinlikComboBox1.SelectedIndex = 0

        ' RemoveHandler is a no-op when the handler is not attached, so removing before adding
        ' keeps exactly one subscription per box, even if this method runs again.
        RemoveHandler LayerRenkComboBox1.SelectedIndexChanged, AddressOf LayerRenkComboBox1_SelectedIndexChanged
        RemoveHandler LayerCizgiTipComboBox1.SelectedIndexChanged, AddressOf LayerCizgiTipComboBox1_SelectedIndexChanged
        RemoveHandler LayerCizgiKalinlikComboBox1.SelectedIndexChanged, AddressOf LayerCizgiKalinlikComboBox1_SelectedIndexChanged
        AddHandler LayerRenkComboBox1.SelectedIndexChanged, AddressOf LayerRenkComboBox1_SelectedIndexChanged
        AddHandler LayerCizgiTipComboBox1.SelectedIndexChanged, AddressOf LayerCizgiTipComboBox1_SelectedIndexChanged
        AddHandler LayerCizgiKalinlikComboBox1.SelectedIndexChanged, AddressOf LayerCizgiKalinlikComboBox1_SelectedIndexChanged
    End Sub

    Private Sub LayerRenkComboBox1_SelectedIndexChanged(sender As Object, e As EventArgs)
        If _suppressComboHandlers Then Return
        ' TryCast gives Nothing for a non-string item, and the empty check then stops the handler
        ' before any property changes.
        Dim selectedColor As String = TryCast(LayerRenkComboBox1.SelectedItem, String)
        If String.IsNullOrEmpty(selectedColor) Then Return
        currentDrawingColor = selectedColor
        ApplyPropertyToSelection("Color", selectedColor)
        UpdateDrawingPropertiesStatus()
    End Sub

    Private Sub LayerCizgiTipComboBox1_SelectedIndexChanged(sender As Object, e As EventArgs)
        If _suppressComboHandlers Then Return
        Dim selectedLineType As String = TryCast(LayerCizgiTipComboBox1.SelectedItem, String)
        If String.IsNullOrEmpty(selectedLineType) Then Return
        currentDrawingLineType = selectedLineType
        ApplyPropertyToSelection("LineType", selectedLineType)
        UpdateDrawingPropertiesStatus()
    End Sub

    ''' <summary>
    ''' A weight of 0 stands for ByLayer in currentDrawingLineWeight. "ByLayer" keeps weight at 0,
    ''' while "0.25" parses to 0.25F and is sent on as the invariant text "0.25".
    ''' </summary>
    Private Sub LayerCizgiKalinlikComboBox1_SelectedIndexChanged(sender As Object, e As EventArgs)
        If _suppressComboHandlers Then Return
        Dim selectedWeight As String = TryCast(LayerCizgiKalinlikComboBox1.SelectedItem, String)
        If String.IsNullOrEmpty(selectedWeight) Then Return
        Dim weight As Single = 0.0F
        Dim isByLayer As Boolean = selectedWeight.Equals("ByLayer", StringComparison.OrdinalIgnoreCase)
        ' Turning a comma into a dot lets "0,25" parse the same as "0.25" under the invariant
        ' culture. A failed TryParse leaves weight at 0, which is then treated as ByLayer.
        If Not isByLayer Then Single.TryParse(selectedWeight.Replace(","c, "."c), NumberStyles.Float, CultureInfo.InvariantCulture, weight)
        currentDrawingLineWeight = weight
        If isByLayer Then
            ApplyPropertyToSelection("LineWeight", "ByLayer")
        Else
            ApplyPropertyToSelection("LineWeight", weight.ToString(CultureInfo.InvariantCulture))
        End If
        UpdateDrawingPropertiesStatus()
    End Sub

    Private Sub UpdateDrawingPropertiesStatus()
        Dim colorText As String = currentDrawingColor
        Dim lineTypeText As String = currentDrawingLineType
        ' A weight of 0 is shown as "ByLayer"; any other weight gets two decimals, so 0.5 is shown
        ' as "0.50".
        Dim weightText As String = If(currentDrawingLineWeight = 0.0F, "ByLayer", currentDrawingLineWeight.ToString("0.00", CultureInfo.InvariantCulture))
        ' Colour, line type and weight are written into StatusLabelSnap as a single line.
        StatusLabelSnap.Text = String.Format("Renk: {0} | Çizgi: {1} | Kalınlık: {2}", colorText, lineTypeText, weightText)
    End Sub

    ''' <summary>
    ''' Associates a file extension with the application under HKEY_CLASSES_ROOT. The extension
    ''' points to progId, and progId holds the description, the open command, the icon and an Open
    ''' With entry. Exceptions from these writes are not caught here; only the UserChoice step is
    ''' wrapped.
    ''' </summary>
    Private Sub RegisterExtension(extension As String, progId As String, description As String, appPath As String)
        Using classesRoot As RegistryKey = Registry.ClassesRoot
            Using extKey As RegistryKey = classesRoot.CreateSubKey(extension)
                extKey.SetValue("", progId)
            End Using
            Using progKey As RegistryKey = classesRoot.CreateSubKey(progId)
                progKey.SetValue("", description)
            End Using
            Using commandKey As RegistryKey = classesRoot.CreateSubKey(progId & "\shell\open\command")
                ' Quoting both the path and %1 keeps paths with spaces intact, and Explorer
                ' replaces %1 with the path of the file being opened.
                commandKey.SetValue("", """" & appPath & """ ""%1""")
            End Using
            Using iconKey As RegistryKey = classesRoot.CreateSubKey(progId & "\DefaultIcon")
                ' ",0" after the quoted executable path selects the first icon resource in that
                ' file.
                iconKey.SetValue("", """" & appPath & """,0")
            End Using
            Using openWithKey As RegistryKey = classesRoot.CreateSubKey(extension & "\OpenWithProgids")
                ' The value name carries the meaning here: an empty byte array of kind None
                ' creates a value named progId with no data, which lists it as an Open With
                ' handler.
                openWithKey.SetValue(progId, New Byte() {}, RegistryValueKind.None)
            End Using
            ' Removing the per-user UserChoice key clears an earlier user choice for this
            ' extension. Any failure here is swallowed, so the class entries already written stay
            ' in place.
            Try
                Using userChoiceKey As RegistryKey = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Windows\CurrentVersion\Explorer\FileExts\" & extension, True)
                    ' Passing False to DeleteSubKeyTree means a missing UserChoice key is not an
                    ' error.
                    If userChoiceKey IsNot Nothing Then userChoiceKey.DeleteSubKeyTree("UserChoice", False)
                End Using
            Catch ex As Exception
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Centres the top menu by splitting the spare client width equally into left and right
    ''' padding. For example, a client width of 1000 with items totalling 600 leaves 400, giving 200
    ''' on each side with top 3 and bottom 8. When the items fill or exceed the width, fixed padding
    ''' of 5, 3, 0, 3 is used instead.
    ''' </summary>
    Private Sub OrtalaMenu()
        If UstMenu Is Nothing Then Return
        Dim totalWidth As Integer = 0
        For Each item As ToolStripItem In UstMenu.Items
            totalWidth += item.Width
        Next
        Dim clientWidth As Integer = Me.ClientSize.Width
        Dim remaining As Integer = clientWidth - totalWidth
        If remaining > 0 Then
            ' Integer division drops an odd pixel, so 401 spare pixels give 200 on each side.
            Dim half As Integer = remaining \ 2
            UstMenu.Padding = New Padding(half, 3, half, 8)
        Else
            UstMenu.Padding = New Padding(5, 3, 0, 3)
        End If
    End Sub

    ''' <summary>
    ''' Writes the command and layer labels. The ?. operator turns a missing active layer into an
    ''' empty name rather than an exception. The unit text comes from currentUnits, not CurrentUnit.
    ''' </summary>
    Private Sub UpdateStatus()
        KomutAdiToolStripStatusLabel1.Text = String.Format("Komut: {0}", CurrentCommand)
        StatusLabelKatman.Text = String.Format("Katman: {0}", LayerManagerRef.AktifKatman?.Name)
        ' Only while the current command is exactly "multiline" does StatusLabelX show the
        ' multiline line count and offset instead of the unit.
        If CurrentCommand = "multiline" Then
            StatusLabelX.Text = String.Format("Multiline: Çizgi={0}, Offset={1}", multilineSettingsi.NumberOfLines, multilineSettingsi.OffsetDistance)
        Else
            StatusLabelX.Text = String.Format("Birim: {0}", currentUnits)
        End If
    End Sub
End Class
