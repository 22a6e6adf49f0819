' Declares the state of a Windows Forms form that edits a list of drawing entities. It holds
' WithEvents buttons, a check box and menu items, plus private fields for each multi-step
' operation. Most operations keep an Integer stage together with the points and entities it
' collects, such as breakStage with breakTarget and breakPt1, so progress survives between calls.
' The shared document state is Entities, SelectedEntities, the Undo and Redo stacks of
' DrawingState, and the public zoom and pan fields. No field has an initializer, so each starts at
' its type's default: 0, False, Nothing or an empty PointF.
Imports System.Text.Json
Imports System.Drawing.Drawing2D
Imports System.Net.Http
Imports System.Diagnostics.Eventing.Reader
Imports System.Net


<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

#Region "View menüsü"
#End Region

    ''' <summary>
    ''' Declaring these WithEvents lets handlers with a Handles clause follow the field. Assigning a
    ''' new control detaches the old object's handlers and attaches the same handlers to the new
    ''' one.
    ''' </summary>
    Friend WithEvents CopybasecbToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents BtnDikreferans As Button
    Friend WithEvents PurgeToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents BtnPurge As Button
    Friend WithEvents Btn_DimContinue As Button
    Friend WithEvents DimcontineuToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ChxBxNearest As CheckBox
    Friend WithEvents BtnQuickSelect As Button
    Friend WithEvents OzellikleSecimQSToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents AcilistaGuncellemeAyarToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents KaydetKisayolu As ToolStripMenuItem
    Friend WithEvents DosyaAcKisayolu As ToolStripMenuItem
    Friend WithEvents YeniCizimKisayolu As ToolStripMenuItem
    Friend WithEvents Bosluk1 As ToolStripMenuItem
    Friend WithEvents FarkliKaydetKisayolu As ToolStripMenuItem

    ''' <summary>
    ''' These are also WithEvents. Setting one of them to Nothing silently unhooks its Handles-based
    ''' handlers rather than raising an error.
    ''' </summary>
    Friend WithEvents Btn_IcBosluklariTarama As Button
    Friend WithEvents Btn_TiklananAlanHatch As Button
    Friend WithEvents BtnSinirlaHatch As Button
    Friend WithEvents ZoomHIZIToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents BtnPoligon As Button
    Friend WithEvents PoligonToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents Btn_DimAngular As Button
    Friend WithEvents AciOlcerDimAngularToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ExplodePatlatToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents BellekKullanımıToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents YazdirmakToolStripMenuItem1 As ToolStripMenuItem
    Friend WithEvents BtnDivide As Button
    Friend WithEvents EsitParcalaraBolDivideToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents BreakMiktarliToolStripMenuItem1 As ToolStripMenuItem
    Friend WithEvents Btn_BreakMiktarli As Button
    Friend WithEvents BtnBreakAtPoint As Button
    Friend WithEvents BreakAtPointToolStripMenuItem1 As ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem1 As ToolStripMenuItem
    Friend WithEvents UstMenu_Undocu As ToolStripMenuItem
    Friend WithEvents UstMenu_Redocu As ToolStripMenuItem




    ''' <summary>
    ''' Being ReadOnly, this can be assigned only in its declaration or in a Form1 constructor.
    ''' Without that it stays DateTime.MinValue.
    ''' </summary>
    Private ReadOnly SonKullanmaTarihi As DateTime
    ''' <summary>
    ''' Fields keep their values between method calls. A stage Integer starts at 0 and the entity
    ''' reference starts at Nothing.
    ''' </summary>
    Private breakStage As Integer
    Private breakTarget As Entity
    Private breakPt1 As PointF
    Private divideStage As Integer
    Private divideTarget As Entity
    ''' <summary>
    ''' Holds one instance of the form, so a single reference is reused rather than creating a new
    ''' form each time. It is Nothing until assigned.
    ''' </summary>
    Private _bulDegistirFormu As BulDegistirFormu

    ' Flag to suppress CurInputTextBox focus stealing
    Private _suspendCommandFocus As Boolean

    ' Flag to suppress ComboBox event handlers during programmatic property application
    Private _suppressComboHandlers As Boolean

    ' Memory monitor form (opened lazily)
    Private _memoryMonitor As MemoryMonitorForm
    ' DWG/DXF saving handle manager (basic implementation for AutoCAD/Correl/Bricscad compatibility)
    Private _dxfHandleCounter As Integer
    ''' <summary>
    ''' A HashSet(Of String) keeps each handle string once; calling Add on a string already present
    ''' returns False instead of adding it. The set is Nothing until constructed, so calling Add or
    ''' Contains before then throws NullReferenceException.
    ''' </summary>
    Private _dxfUsedHandles As HashSet(Of String)


#Region "Olculendirme"
    ''' <summary>
    ''' Both flags start False when the form object is created.
    ''' </summary>
    Private _isDirty As Boolean
    Private _isInitializing As Boolean
#End Region


    Private ACILANDOSYA As String

    Public viewport As Viewport
    ''' <summary>
    ''' Being nullable lets Nothing mean that no pick has been stored. A real pick at (0,0) then
    ''' still has HasValue = True and is not mistaken for "no point".
    ''' </summary>
    Private dividePickPoint As PointF?
    Private AnaformText As String
    Private zoomWindowStart As PointF
    Private zoomWindowEnd As PointF
    Private isZoomWindowing As Boolean
    Friend LayerManagerRef As LayerManager
    Private IsDrawing As Boolean
    Private _currentEditMode As EditMode
    Private _dimTextEditor As DimensionTextEditor
    Private isTrimCuttingStage As Boolean
    Private CurrentCommand As String
    Private SnapEnabled As Boolean
    Private NearestSnapEnabled As Boolean
    Private GridSnapEnabled As Boolean
    Private OrthoMode As Boolean
    Private isShiftPressed As Boolean
    Private _lwtDisplayEnabled As Boolean
    Private _trimCmd As TrimCommand
    Private _trimBoundaryPhase As Boolean
    Private _trimBoundaries As List(Of Entity)
    ''' <summary>
    ''' Public, so any other class can replace the list or change its items. Code holding an older
    ''' reference keeps seeing the old list after a replacement.
    ''' </summary>
    Public Entities As List(Of Entity)
    Private PreviewEntity As Entity
    Private startPoint As PointF
    Private polylinePoints As List(Of PointF)
    Private _polygonSides As Integer
    Private _polygonCenter As PointF
    Private _polygonHasCenter As Boolean
    Private _polygonIsInscribed As Boolean
    Private _polygonStage As Integer
    Private _polygonRadius As Single
    Private _polygonAngle As Single
    ''' <summary>
    ''' ReadOnly fixes the reference, which can be set only in a Form1 constructor. The
    ''' PolygonDrawCommand object it points to can still change its own state.
    ''' </summary>
    Private ReadOnly _polygonCmd As PolygonDrawCommand
    Private dynamicInputForm As DynamicInputForm
    ''' <summary>
    ''' These four are Single? so that a locked value of 0 is told apart from no lock. Check
    ''' HasValue, not the number: lockedX = 0 has HasValue True, while Nothing has HasValue False.
    ''' </summary>
    Private lockedX As Single?
    Private lockedY As Single?
    Private lockedLength As Single?
    Private lockedAngle As Single?
    Private SelectedEntities As List(Of Entity)
    Private _lastDimAlignedClickTime As DateTime
    Private _lastDimAlignedClickPos As PointF
    Friend _selectionManager As SelectionManager
    Private _selectionService As SelectionService
    Private _selectionInteraction As SelectionInteraction
    Private SelectionStart As PointF
    Private IsSelecting As Boolean
    Private SelectionWindowStart As PointF
    Private SelectionWindowEnd As PointF
    Private IsWindowSelecting As Boolean
    Private SelectionWindowMode As String
    Private EditBasePoint As PointF
    Private IsEditing As Boolean
    Private CopiedEntities As List(Of Entity)
    Private pasteBasePoint As PointF
    Private pastePreviewEntities As List(Of Entity)
    Private rotateStage As Integer
    Private rotateRefPoint As PointF
    ''' <summary>
    ''' Stack(Of T) is last-in-first-out, so Pop returns the DrawingState pushed most recently. The
    ''' class has no size limit of its own, so a cap such as MAX_UNDO_STEPS takes effect only where
    ''' code checks Count when pushing.
    ''' </summary>
    Private UndoStack As Stack(Of DrawingState)
    Private RedoStack As Stack(Of DrawingState)
    Private CurrentState As DrawingState
    ''' <summary>
    ''' A Const is fixed at compile time and copied into each place that uses it.
    ''' </summary>
    Private Const MAX_UNDO_STEPS As Integer = 25
    ''' <summary>
    ''' These view fields are Public, so other classes can read and write zoom and pan directly. A
    ''' zoomLevel or zoomFactor of 0 is its default value.
    ''' </summary>
    Public zoomLevel As Single
    Public zoomCenter As PointF
    Public zoomFactor As Single
    Public panOffset As PointF
    Public isPanning As Boolean
    Public panStartPoint As PointF

#Region "Oncekı komutun tekrari"
    ' ----------------------------------------
    ' ✅ Enter ile Son Komutu Tekrarla + Text Boxtakı yazıyı temizler
    ' ----------------------------------------
    Private lastCommand As String
    ''' <summary>
    ''' DateTime defaults to DateTime.MinValue. Any gap measured from this field before it is first
    ''' set is therefore very large, far above a 300 ms window.
    ''' </summary>
    Private lastCommandTime As DateTime
    ''' <summary>
    ''' The value 300 in the unit named by MS is 0.3 seconds.
    ''' </summary>
    Private Const COMMAND_REPEAT_TIMEOUT_MS As Integer = 300

#End Region

    Private _printWindowSelecting As Boolean
    Private _printWindowStart As PointF
    Private _printWindowEnd As PointF
    ''' <summary>
    ''' This field holds a delegate that receives a RectangleF. Invoking it while it is Nothing
    ''' throws NullReferenceException, whereas _printWindowCallback?.Invoke(rect) does nothing in
    ''' that case.
    ''' </summary>
    Private _printWindowCallback As Action(Of RectangleF)
    Private _printWindowFirstPointSet As Boolean
    ''' <summary>
    ''' RectangleF defaults to RectangleF.Empty, which has zero width and height at (0,0).
    ''' </summary>
    Private _lastSelectedPrintArea As RectangleF
    ' Ana PictureOx çizim araçları ve nesneler
    Private filletRadius As Single
    ''' <summary>
    ''' Both distances start at 0 until assigned.
    ''' </summary>
    Private chamferDistance1 As Single
    Private chamferDistance2 As Single
    ' Değişkenler
    Dim filletFirstLine As LineEntity
    Private chamferFirstLine As LineEntity
    ''' <summary>
    ''' Dim at class level declares a Private field, the same as the Private on chamferFirstLine.
    ''' PointF fields default to (0,0).
    ''' </summary>
    Dim filletPickPoint1 As PointF
    Dim chamferPickPoint1 As PointF
    Private _ellipseStep As Integer
    Private _ellipseCenter As PointF
    Private _ellipseAxisStart As PointF
    Private _ellipseAxisEnd As PointF

    ' Snap ayarları



    Private SnapThresholdValue As Single

#Region "TEXT ENTİTY ÖZELLİKLERI"
    Private textFontFamily As String
    Private textFontSize As Single
    Private textFontStyle As FontStyle

    ' Yeni alindırma
    Private textAlignment As TextEntity.TextAlignment
#End Region

    ''' <summary>
    ''' The field name is spelled multilineSettingsi here, and any other use must spell it the same
    ''' way.
    ''' </summary>
    Private multilineSettingsi As MultilineSettings
    ''' <summary>
    ''' A class-level Dim is Private, so propertiesForm cannot be reached from outside Form1.
    ''' </summary>
    Dim propertiesForm As PropertiesForm

#Region "moduller"

    Private currentMultilineJustification As String
    Private currentMultilineOffset As Single
    ''' <summary>
    ''' Also Private through Dim. Its Integer default of 0 means no lines until it is set.
    ''' </summary>
    Dim currentMultilineCount As Integer
    Private _boundaryIncludeInner As Boolean

    Private arcStage As Integer
    Private arcCenter As PointF
    Private arcRadius As Single
    Private arcStartAngle As Single

    Private lastActiveControl As Control
    Private ignoreNextFocusLoss As Boolean

    ' Offset komutu için değişkenler
    Private offsetDistance As Single
    Private lastOffsetDistance As Single
    Private isOffsetPreviewActive As Boolean
    Private offsetFirstStage As Boolean

    ' Hatch için değişkenler
    Private hatchBoundaryPoints As List(Of PointF)
    ''' <summary>
    ''' A String field starts as Nothing, not as "". Calling a method on it before assignment throws
    ''' NullReferenceException.
    ''' </summary>
    Private hatchPattern As String
    Private includeInnerAreas As Boolean
    Private currentHatchScale As Single
    Private currentHatchAngle As Single
    ''' <summary>
    ''' A Color field starts as Color.Empty, whose alpha is 0 and for which IsEmpty is True.
    ''' </summary>
    Private currentHatchColor As Color
    Private _inHatchIgnoreIslands As Boolean


    ' Mirror için değişkenler
    Private mirrorFirstPoint As PointF
    Private mirrorSecondPoint As PointF
    Private isMirroring As Boolean
    ''' <summary>
    ''' These lists start as Nothing. A New List(Of Entity) is needed before Add.
    ''' </summary>
    Private mirrorOriginalEntities As List(Of Entity)

    ' Extend için değişkenler
    Private extendBoundaryEntity As Entity
    Private extendTargetEntity As Entity
    Private extendFirstClick As Boolean
    Private extendPreviewEntity As Entity

    Private scaleStage As Integer
    Private scaleBasePoint As PointF
    Private scaleMode As String  ' "Fit" veya "Strech"
    Private scaleRefPoint1 As PointF ' Strech için referans nokta 1
    Private scaleRefPoint2 As PointF ' Strech için referans nokta 2
    Private scaleRefDistance As Single ' Strech için referans mesafe
    ''' <summary>
    ''' List(Of Entity) holds references. Putting the same entities in two lists shares the objects,
    ''' and a separate copy exists only if Clone-style code creates one.
    ''' </summary>
    Private scaleOriginalEntities As List(Of Entity)

    ' Stretch için değişkenler
    Private stretchStage As Integer
    Private stretchBasePoint As PointF
    Private stretchWindowStart As PointF
    Private stretchWindowEnd As PointF
    Private isStretchSelecting As Boolean
    ''' <summary>
    ''' Same reference rule for the stretch lists: the selected and original lists share entity
    ''' objects unless new ones are made.
    ''' </summary>
    Private stretchSelectedEntities As List(Of Entity)
    Private stretchOriginalEntities As List(Of Entity)

    ' Cut için değişkenler
    Private cutEntities As List(Of Entity)
    Private cutBasePoint As PointF  ' DWG paste için cut entity'lerinin base point'i

    ' CopyBase için state machine
    Private copyBaseStage As Integer
    ''' <summary>
    ''' copyPreviewList is a separate list from copySourceEntities, but the two can still point at
    ''' the same entity objects.
    ''' </summary>
    Private copyBasePoint As PointF
    Private copySourceEntities As List(Of Entity)
    Private copyPreviewList As List(Of Entity)

    ' Match Properties için state machine
    Private matchPropStage As Integer
    Private matchPropSource As Entity
    Private matchPropTargets As List(Of Entity)

    ' Aligned Dim için state machine
    Private dimAlignedStage As Integer ' 0=seçim, 1=start, 2=end, 3=mesafe
    Private dimAlignedStart As PointF
    Private dimAlignedEnd As PointF

#Region "Birim Secimi"
    ' ----------------------------------------
    ' ✅ Değişken Tanımları (Üst kısma)
    ' ----------------------------------------
    Friend currentUnits As DrawingUnits
    ''' <summary>
    ''' Friend makes these readable and writable from any code in the same assembly.
    ''' </summary>
    Friend currentDrawingColor As String
    Friend currentDrawingLineType As String
    Friend currentDrawingLineWeight As Single

    ''' <summary>
    ''' A Dim field at class level is Private.
    ''' </summary>
    Dim clipboardSource As ClipboardSourceType
    ' ---- Alan hesaplama (AreaCalc) için durum değişkenleri ----
    Private isPanningWithClick As Boolean
    Private panFirstClickWorld As PointF
    Private panFirstClickScreen As PointF

    ''' <summary>
    ''' A List(Of PointF) keeps insertion order and allows repeated points.
    ''' </summary>
    Private areaPoints As List(Of PointF)
#End Region
#End Region

#Region "Grips"
    ' ── Grip ──
    Private _handleCounter As Long
    ''' <summary>
    ''' GRIP_SIZE and GRIP_HIT_TOLERANCE below are Single Consts. Their values are copied where they
    ''' are used, so changing 7.0F or 8.0F takes effect only after a rebuild.
    ''' </summary>
    Private isGripDragging As Boolean
    Private gripEntity As Entity
    Private gripPointIndex As Integer
    Private gripDragStartWorld As PointF
    Private gripOriginalEntity As Entity
    Private Const GRIP_SIZE As Single = 7.0F
    Private Const GRIP_HIT_TOLERANCE As Single = 8.0F


#End Region

#Region "polyline" 'Polyline Aynası Düzeltmesi
    ' Polyline aynalama için değişkenler
    Private mirrorStage As Integer
    ''' <summary>
    ''' mirrorStage starts at 0, and both axis points start at (0,0).
    ''' </summary>
    Private mirrorAxisPoint1 As PointF
    Private mirrorAxisPoint2 As PointF
    Private mirrorAxisLine As LineEntity
    Private mirrorAxisLinePreview As LineEntity
#End Region


    ''' <summary>
    ''' _spatialGrid starts as Nothing and _spatialGridDirty starts False.
    ''' </summary>
    Private _spatialGrid As SpatialGrid
    Private _spatialGridDirty As Boolean
#Region "Instersection optimization"
    ''' <summary>
    ''' A List(Of PointF) keeps duplicate points, so two entries can hold the same coordinates.
    ''' </summary>
    Private _intersectionCache As List(Of PointF)
    Private _intersectionCacheDirty As Boolean
    Private Const SPATIAL_CELL_SIZE As Single = 5.0F
#End Region

    Private dimLinearStage As Integer
    Private dimLinearStart As PointF
    Private dimLinearEnd As PointF
    Private _zoomSubCommandActive As Boolean
    Private _zoomHizi As Single

    ' DimContinue state
    Private dimContinueStage As Integer
    ''' <summary>
    ''' This holds one LinearDimensionEntity reference, and changing that object changes the entity
    ''' it points to. dimContinueCount starts at 0.
    ''' </summary>
    Private dimContinueSource As LinearDimensionEntity
    Private dimContinueLastEnd As PointF
    Private dimContinueOrientation As String
    Private dimContinueOffset As Single
    Private dimContinueStyleName As String
    Private dimContinueLayer As String
    Private dimContinueColor As String
    Private dimContinueLineType As String
    Private dimContinueLineWeight As Single
    Private dimContinueCount As Integer
    Private dimContinueAbsoluteLevel As Single

    ' DimAngular state
    Private dimAngularStage As Integer
    ''' <summary>
    ''' Both lines and the vertex start as Nothing and (0,0) until assigned.
    ''' </summary>
    Private dimAngularLine1 As LineEntity
    Private dimAngularLine2 As LineEntity
    Private dimAngularPick1 As PointF
    Private dimAngularPick2 As PointF
    Private dimAngularVertex As PointF

#Region "ZOOM PREWİOUS"
    '----- 25.11.07 Version 
    '    Öncki Çizime geçiştir.

    ' Viewport history stack
    Private ViewportHistory As Stack(Of ViewportState)
    ''' <summary>
    ''' Like UndoStack, the ViewportHistory stack does not enforce this 10 by itself.
    ''' </summary>
    Private Const MAX_VIEWPORT_HISTORY As Integer = 10

#End Region


#Region "SNAP noktalarını belirleyen degiskenler"
    ' ----------------------------------------
    ' ✅ Snap Nokta Modülü için değişkenler
    ' ----------------------------------------
    Private closestSnapPoint As PointF?   ' Snap edilen en yakın nokta (screen)
    Private closestSnapWorld As PointF?   ' Snap edilen en yakın nokta (world)
    Private snapPointType As String      ' "Endpoint", "Midpoint", "Center"
    ''' <summary>
    ''' Every snap toggle starts False, so no snap type is on until one is set.
    ''' </summary>
    Private SnapEndpointEnabled As Boolean
    Private SnapMidpointEnabled As Boolean
    Private SnapCenterEnabled As Boolean
    Private SnapIntersectionEnabled As Boolean

    Private SnapThresholdWCS As Single ' World koordinat cinsinden eşik mesafede snap

    ' Perpendicular
    Private SnapPerpendicularEnabled As Boolean

#End Region

    ' Snap Perpendicular için
    Private _perpendicularBasePoint As PointF?
    'line closest
    Private _lastSnapType As String




    ' ✅ Parallel referans modu
    Private _suppressNextMouseUp As Boolean
    ''' <summary>
    ''' _parallelRefDirection is a PointF and not nullable. An unset direction reads as (0,0), not
    ''' Nothing.
    ''' </summary>
    Private _parallelRefActive As Boolean
    Private _parallelRefDirection As PointF      ' Unit direction vector
    Private _parallelRefBasePoint As PointF      ' Start point of reference
    Private _parallelRefSource As Entity         ' Entity to match
    Private _parallelRefSelecting As Boolean  ' True if waiting for object selection

    ''' <summary>
    ''' The perpendicular reference fields have the same types and defaults as the parallel ones
    ''' above: Boolean False, PointF (0,0) and Entity Nothing.
    ''' </summary>
    Private _perpRefActive As Boolean
    Private _perpRefDirection As PointF
    Private _perpRefBasePoint As PointF
    Private _perpRefSource As Entity
    Private _perpRefSelecting As Boolean

End Class
