' Connects the main form's menus and buttons to drawing commands, keeps the view's zoom and pan
' values, runs a copy/cut/paste clipboard, and writes the whole drawing to a DXF text file. Most
' menu handlers hand off to a command method such as SetCurrentCommand or StartMoveCommand, then
' move keyboard focus to the command line or the canvas. Copy and cut fill two separate lists and
' record clipboardSource; paste reads whichever list GetActiveClipboard returns, fixes a base
' point and switches to the paste command. Export writes group-code/value line pairs section by
' section. Every record handle comes from one counter that is reset at the start of each export,
' and the per-entity writers append to the same StreamWriter.
Imports System.IO

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

#Region "DXF Export Support (EditorControls'den merge)"

    ' Export için yardımcı field'lar

#End Region

#Region "Field Declarations"
    ' Core Components



    ' Birim sistemi

    ' Clipboard kaynağı: Copy mi Cut mi?

#End Region

#Region "Coordinate System & Zoom"

    ''' <summary>
    ''' Scale is the canvas width in pixels, floored at 100, divided by a constant 60. For example,
    ''' a 1200 px panel gives 20, and a 40 px panel is clamped to 100 and gives about 1.67.
    ''' </summary>
    Private Sub ResetCoordinateSystem()
        Dim viewWidth As Single = Math.Max(PanelCanvas.Width, 100)
        Dim viewHeight As Single = 60

        viewport.ViewSize = PanelCanvas.ClientSize
        viewport.Scale = viewWidth / viewHeight

        ' zoomLevel is set equal to viewport.Scale, so code reading either field starts from the
        ' same value after a reset.
        zoomLevel = viewport.Scale

        ' ORİJİN SOL ALTA
        viewport.SetOriginToBottomLeft()
        ' panOffset starts at the panel's bottom-left pixel (0, Height), matching the bottom-left
        ' origin just set on the viewport.
        panOffset = New PointF(0, PanelCanvas.Height)

        ' Invalidate only queues a repaint; the new scale and offset take effect on the next
        ' paint.
        PanelCanvas.Invalidate()
    End Sub

    ''' <summary>
    ''' ZoomExtents için gerekli yardımcı metot
    ''' </summary>
    Private Sub ZoomToExtents(worldRect As RectangleF)
        ' Sıfır yükseklik/genişlikte sorun önler
        If worldRect.Width = 0 OrElse worldRect.Height = 0 Then Return
        ' Fits worldRect using whichever axis is tighter. For example, an 800x600 canvas and a
        ' 100x50 rectangle give scaleX 8 and scaleY 12, so zoomLevel becomes 8 * 0.9 = 7.2.
        Dim scaleX As Single = PanelCanvas.Width / worldRect.Width
        Dim scaleY As Single = PanelCanvas.Height / worldRect.Height
        zoomLevel = Math.Min(scaleX, scaleY) * 0.9F ' %10 margin için zoom
        Dim worldCenterX As Single = worldRect.X + worldRect.Width / 2
        Dim worldCenterY As Single = worldRect.Y + worldRect.Height / 2
        ' Continuing the example with the rectangle at (0,0): its centre is (50,25), so panOffset
        ' becomes (400 - 360, 300 - 180) = (40, 120), which places that centre in the middle of
        ' the canvas. Only zoomLevel and panOffset change here; viewport.Scale is not touched.
        panOffset.X = PanelCanvas.Width / 2 - (worldCenterX * zoomLevel)
        panOffset.Y = PanelCanvas.Height / 2 - (worldCenterY * zoomLevel)
        PanelCanvas.Invalidate()
    End Sub

#End Region


#Region "Tool MenuStrip Handlers"

    ''' <summary>
    ''' Each drawing-tool handler selects a command by its string name, then focuses
    ''' KomutSatiriTextBox so typed input goes to the command line instead of the canvas.
    ''' </summary>
    Private Sub LineToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles LineToolStripMenuItem.Click
        SetCurrentCommand("line")

        ' Komut satırına odaklan - kullanıcı yazmaya başlasın
        KomutSatiriTextBox.Focus()
    End Sub

    Private Sub CircleToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles CircleToolStripMenuItem.Click
        SetCurrentCommand("circle")
        KomutSatiriTextBox.Focus()
    End Sub

    ''' <summary>
    ''' One handler serves both the toolbar button and the menu item, so either starts the same
    ''' multiline command.
    ''' </summary>
    Private Sub Btn_MultiLine_Click(sender As Object, e As EventArgs) Handles Btn_MultiLine.Click, MultilineToolStripMenuItem.Click
        SetCurrentCommand("multiline")
        KomutSatiriTextBox.Focus()
    End Sub

    Private Sub BtnRectang_Click(sender As Object, e As EventArgs) Handles BtnRectang.Click
        SetCurrentCommand("rectangle")
        KomutSatiriTextBox.Focus()
    End Sub

#End Region

#Region "Move Command Handlers"

    ''' <summary>
    ''' Move, rotate and mirror start through dedicated methods. Unlike the drawing tools and scale,
    ''' they do not move focus to the command line.
    ''' </summary>
    Private Sub MoveToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles MoveToolStripMenuItem.Click
        StartMoveCommand()
    End Sub

#End Region

#Region "Rotate Command Handlers"

    Private Sub RotateToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles RotateToolStripMenuItem.Click
        StartRotateCommand()
    End Sub

#End Region


#Region "Mirror Command Handlers"

    Private Sub MirrorToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles MirrorToolStripMenuItem.Click
        StartMirrorCommand()
    End Sub

#End Region

#Region "Copy/Cut/Paste Command Handlers"

    Private Sub CopyToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles CopyToolStripMenuItem.Click
        ' With a selection, copy happens at once. Without one, the copy command is started so the
        ' user picks objects first.
        Dim hasSelection As Boolean = SelectedEntities.Count > 0

        If hasSelection Then
            ' SEÇİM VARSA - Panoya kopyala
            CopiedEntities.Clear()
            ' Each selected entity is stored as the result of its Clone call. CopiedEntities is
            ' emptied first, so a new copy replaces the previous one.
            For Each ent In SelectedEntities
                CopiedEntities.Add(ent.Clone())
            Next
            clipboardSource = ClipboardSourceType.Copy

            KomutAdiToolStripStatusLabel1.Text = $"{CopiedEntities.Count} nesne kopyalandı (Ctrl+V ile yapıştır)"
            PanelCanvas.Invalidate()

        Else
            ' SEÇİM YOKSA - Kopyalama komutunu başlat
            SetCurrentCommand("copy")
            ' The selection is emptied so the copy command starts from an empty pick set.
            ' clipboardSource is set to Copy in both branches.
            SelectedEntities.Clear()
            KomutAdiToolStripStatusLabel1.Text = "Kopyala - Nesneleri seçin (pencere veya tıklama), onay için sağ tık / Enter"
            PanelCanvas.Focus()
            clipboardSource = ClipboardSourceType.Copy
        End If
    End Sub

    Private Sub CutToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles CutToolStripMenuItem.Click
        ' With nothing selected, cut does not start a picking command as copy does. It calls
        ' PushPreviousSelection and only reports that there is nothing to cut.
        If SelectedEntities.Count = 0 Then
            _selectionManager.PushPreviousSelection()
            KomutAdiToolStripStatusLabel1.Text = "Kesilecek nesne yok"
        Else
            ' SEÇİM VARSA - Panoya kopyala ve sil
            cutEntities.Clear()
            ' cutEntities is a different list from CopiedEntities, so a cut does not erase an
            ' earlier copy. Which list paste uses is decided by GetActiveClipboard.
            For Each ent In SelectedEntities
                cutEntities.Add(ent.Clone())
            Next

            ' Orijinal nesneleri listeden ve ekrandan kaldır
            For Each ent In SelectedEntities
                ' Each selected object is removed from the drawing's Entities list by reference,
                ' after its clone has already been taken.
                Entities.Remove(ent)
            Next
            If _selectionManager IsNot Nothing Then
                _selectionManager.Clear()
            End If
            ' SaveState runs once, after all removals, so it sees the drawing with every cut
            ' object already gone rather than being called per entity.
            SaveState()
            ' The spatial grid is marked dirty because entities left the list. The repaint and
            ' OnSelectionChanged follow so the canvas and selection-dependent UI see the emptied
            ' selection.
            MarkSpatialGridDirty()
            PanelCanvas.Invalidate()
            OnSelectionChanged()
            ' clipboardSource becomes Cut only on this branch; an empty cut leaves the previous
            ' source as it was.
            clipboardSource = ClipboardSourceType.Cut
            KomutAdiToolStripStatusLabel1.Text = $"{cutEntities.Count} nesne kesildi (Ctrl+V ile yapıştır)"
        End If
    End Sub

    Private Sub PasteToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles PasteToolStripMenuItem.Click
        ' A Nothing result and an empty list are handled the same way: paste stops with a status
        ' message and no command starts.
        Dim activeClipboard As List(Of Entity) = GetActiveClipboard()

        If activeClipboard Is Nothing OrElse activeClipboard.Count = 0 Then
            KomutAdiToolStripStatusLabel1.Text = "Pano boş - Önce Ctrl+C veya Ctrl+X"
            Exit Sub
        End If

        ' --- ÖNEMLİ: Önceki preview'ı temizle ---
        pastePreviewEntities.Clear()
        ' The old preview objects and the single preview entity are cleared before the new base
        ' point is computed, so pressing paste again does not leave stale previews on screen.
        PreviewEntity = Nothing

        ' --- Baz noktasını (sol alt köşe) hesapla ve SABİTLE ---
        pasteBasePoint = GetEntitiesBottomLeft(activeClipboard)

        ' Eğer başarısız olursa, varsayılan olarak ilk nesnenin noktasını kullan
        If pasteBasePoint = PointF.Empty AndAlso activeClipboard.Count > 0 Then
            ' BoundingBox'un sol üst köşesini al
            pasteBasePoint = activeClipboard(0).GetCachedBoundingBox().Location
        End If

        ' Yapıştırma komutunu başlat
        SetCurrentCommand("paste")
        ' The base point is fixed once, when paste starts. If GetEntitiesBottomLeft returns
        ' PointF.Empty, that result is treated as failure and replaced by the first clipboard
        ' entity's cached bounding-box location. The cross cursor and canvas focus let mouse moves
        ' and clicks drive the paste command set just above.
        PanelCanvas.Cursor = Cursors.Cross
        PanelCanvas.Focus()
        KomutAdiToolStripStatusLabel1.Text = "Yapıştır - Fareyi gezdirin, sol tıkla bırakın (ESC: İptal)"

    End Sub

#End Region

#Region "Scale Command Handlers"

    Private Sub ScaleToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ScaleToolStripMenuItem.Click
        StartScaleCommand()
        ' Scale, like the drawing tools, moves focus to the command line after starting, so typed
        ' input goes there.
        KomutSatiriTextBox.Focus()
    End Sub

#End Region

#Region "Selection MenuStrip Handlers"

    Private Sub AllToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles AllToolStripMenuItem.Click
        SelectAllEntities()
    End Sub

#End Region

#Region "Zoom MenuStrip Handlers"
    ''' <summary>
    ''' The menu zoom items and the ZoomInButton/ZoomOutButton handlers below call the same ZoomIn,
    ''' ZoomOut and ZoomExtents methods, so both routes behave identically.
    ''' </summary>
    Private Sub ZoomInToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ZoomInToolStripMenuItem.Click
        ZoomIn()
    End Sub

    Private Sub ZoomOutToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ZoomOutToolStripMenuItem.Click
        ZoomOut()
    End Sub

    Private Sub ZoomExtendsToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ZoomExtendsToolStripMenuItem.Click
        ZoomExtents()
    End Sub

#End Region

#Region "Undo-Redo MenuStrip Handlers"

    Private Sub BtnUndo_Click(sender As Object, e As EventArgs)
        Undo()
    End Sub

    Private Sub BtnRedo_Click(sender As Object, e As EventArgs)
        Redo()
    End Sub

#End Region

#Region "Grid"

    ''' <summary>
    ''' Grid and snap are tied together. Turning the grid off both unchecks and disables snap.
    ''' Turning it back on only re-enables the checkbox and leaves snap unchecked, so the user must
    ''' tick it again.
    ''' </summary>
    Private Sub GridCheckBox1_CheckedChanged(sender As Object, e As EventArgs) Handles GridCheckBox1.CheckedChanged
        ' Grid görünürlüğü değişti - PanelCanvas_Paint'te otomatik olarak çizilecek
        PanelCanvas.Invalidate()

        ' Eğer Grid KAPATILIYORSA, Snap seçeneğini de KAPAT VE DEVRE DIŞI BIRAK!
        If Not GridCheckBox1.Checked Then
            ' Grid kapalıysa snap yapılamaz
            ChkBx_GridSnap.Checked = False
            ChkBx_GridSnap.Enabled = False
        Else
            ' Grid açılıyorsa snap seçeneğini aktif et
            ChkBx_GridSnap.Enabled = True
        End If
    End Sub

#End Region

#Region "Zoom"
    Private Sub ZoomInButton_Click(sender As Object, e As EventArgs) Handles ZoomInButton.Click
        ZoomIn()
    End Sub

    Private Sub ZoomOutButton_Click(sender As Object, e As EventArgs) Handles ZoomOutButton.Click
        ZoomOut()
    End Sub

#End Region

#Region "Dosya Yeni Oluşturulunca Temizle"
    Private Sub YeniToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles YeniToolStripMenuItem.Click
        ' A new drawing hands all of its clearing work to NewDrawing.
        NewDrawing()
    End Sub

#End Region

#Region "DXF Export"
    ''' <summary>
    ''' DXF formatında dosyaya yazar
    ''' </summary>
    Private Sub ExportToDXF(filePath As String)
        ' Every export step shares one Try. An error anywhere, including the encoding setup, shows
        ' one error message and skips the success steps that follow the Using block.
        Try
            ' Önce provider'ı kaydet (Türkçe karakterler için)
            System.Text.Encoding.RegisterProvider(System.Text.CodePagesEncodingProvider.Instance)
            ' Code page 1254 comes through the CodePagesEncodingProvider registered just above;
            ' without that registration, GetEncoding(1254) throws on .NET Core and later.
            Dim encoding = System.Text.Encoding.GetEncoding(1254)

            ' Handle counter'ı sıfırla
            _dxfHandleCounter = 100
            ' Handle numbering restarts from 100 and the used-handle set is emptied on every
            ' export, so nothing carries over from a previous export in the same session.
            If _dxfUsedHandles IsNot Nothing Then _dxfUsedHandles.Clear()

            ' The file is opened for overwrite (append False) in the chosen encoding, and closing
            ' the Using block flushes it before the success message. Everything written below is a
            ' pair of lines: a DXF group code, then its value.
            Using writer As New StreamWriter(filePath, False, encoding)
                ' DXF Header
                writer.WriteLine("0") ' Grup kodu
                writer.WriteLine("SECTION") ' Section başlangıcı
                ' HEADER holds four variables: ACADVER, INSUNITS, HANDSEED and MEASUREMENT. Each
                ' starts with group 9 and the variable name, followed by the value's group code
                ' and value.
                writer.WriteLine("2")
                writer.WriteLine("HEADER")

                ' DXF sürüm
                writer.WriteLine("9")
                writer.WriteLine("$ACADVER")
                writer.WriteLine("1")
                writer.WriteLine("AC1015") ' AutoCAD 2000 formatı

                ' Birim ayarlarını DXF'e ekle
                writer.WriteLine("9")
                writer.WriteLine("$INSUNITS") ' AutoCAD birim sistemi
                writer.WriteLine("70")
                ' $INSUNITS follows currentUnits through GetDXFUnitCode, while $MEASUREMENT below
                ' is always written as 1 whatever the current units are.
                writer.WriteLine(GetDXFUnitCode(currentUnits)) ' Bizim birimimize göre DXF kodu

                ' Handle seed ekle (AutoCAD uyumluluğu için)
                writer.WriteLine("9")
                writer.WriteLine("$HANDSEED")
                writer.WriteLine("5")
                ' The handle seed is a fixed value; it is not derived from the handles actually
                ' issued by GetNextHandle.
                writer.WriteLine("FFFFFF")

                writer.WriteLine("9") ' Header değişkeni
                writer.WriteLine("$MEASUREMENT")
                writer.WriteLine("70")
                writer.WriteLine("1") ' 0=İmperial(Feet, Inches), 1=Metric(mm)
                writer.WriteLine("0")
                writer.WriteLine("ENDSEC")

                ' TABLES Section - AutoCAD uyumluluğu için kritik
                writer.WriteLine("0")
                ' TABLES comes before BLOCKS and ENTITIES. Its tables are written in a fixed
                ' order: VPORT, LTYPE, LAYER, STYLE, VIEW, UCS, APPID, DIMSTYLE, BLOCK_RECORD.
                writer.WriteLine("SECTION")
                writer.WriteLine("2")
                writer.WriteLine("TABLES")

                ' VPORT Table (Viewport table) - AutoCAD için gerekli
                writer.WriteLine("0")
                ' Each TABLE header gets its own handle from GetNextHandle. Group 70 gives the
                ' number of entries that follow, which is 1 for VPORT.
                writer.WriteLine("TABLE")
                writer.WriteLine("2")
                writer.WriteLine("VPORT")
                writer.WriteLine("5")
                writer.WriteLine(GetNextHandle())
                writer.WriteLine("70")
                writer.WriteLine("1")

                writer.WriteLine("0")
                ' The single *ACTIVE viewport uses fixed values, for example view height 1000 in
                ' group 40 and aspect 1.5 in group 41. They do not depend on the canvas zoom or
                ' pan.
                writer.WriteLine("VPORT")
                writer.WriteLine("5")
                writer.WriteLine(GetNextHandle())
                writer.WriteLine("2")
                writer.WriteLine("*ACTIVE")
                writer.WriteLine("70")
                writer.WriteLine("0")
                writer.WriteLine("10")
                writer.WriteLine("0.0")
                writer.WriteLine("20")
                writer.WriteLine("0.0")
                writer.WriteLine("11")
                writer.WriteLine("1.0")
                writer.WriteLine("21")
                writer.WriteLine("1.0")
                writer.WriteLine("12")
                writer.WriteLine("0.0")
                writer.WriteLine("22")
                writer.WriteLine("0.0")
                writer.WriteLine("13")
                writer.WriteLine("0.0")
                writer.WriteLine("23")
                writer.WriteLine("0.0")
                writer.WriteLine("14")
                writer.WriteLine("1.0")
                writer.WriteLine("24")
                writer.WriteLine("1.0")
                writer.WriteLine("15")
                writer.WriteLine("0.0")
                writer.WriteLine("25")
                writer.WriteLine("0.0")
                writer.WriteLine("16")
                writer.WriteLine("0.0")
                writer.WriteLine("26")
                writer.WriteLine("0.0")
                writer.WriteLine("36")
                writer.WriteLine("1.0")
                writer.WriteLine("17")
                writer.WriteLine("0.0")
                writer.WriteLine("27")
                writer.WriteLine("0.0")
                writer.WriteLine("37")
                writer.WriteLine("0.0")
                writer.WriteLine("40")
                writer.WriteLine("1000.0")
                writer.WriteLine("41")
                writer.WriteLine("1.5")
                writer.WriteLine("42")
                writer.WriteLine("50.0")
                writer.WriteLine("43")
                writer.WriteLine("0.0")
                writer.WriteLine("44")
                writer.WriteLine("0.0")
                writer.WriteLine("50")
                writer.WriteLine("0.0")
                writer.WriteLine("51")
                writer.WriteLine("0.0")
                writer.WriteLine("71")
                writer.WriteLine("0")
                writer.WriteLine("72")
                writer.WriteLine("100")
                writer.WriteLine("73")
                writer.WriteLine("1")
                writer.WriteLine("74")
                writer.WriteLine("3")
                writer.WriteLine("75")
                writer.WriteLine("0")
                writer.WriteLine("76")
                writer.WriteLine("0")
                writer.WriteLine("77")
                writer.WriteLine("0")
                writer.WriteLine("78")
                writer.WriteLine("0")
                writer.WriteLine("0")
                writer.WriteLine("ENDTAB")

                ' LTYPE Table (Line types) - AutoCAD için gerekli
                writer.WriteLine("0")
                ' The LTYPE table declares 5 entries, matching the ByBlock, ByLayer, CONTINUOUS,
                ' DASHED and DOT records written below. Adding or removing a line type means
                ' changing this count too.
                writer.WriteLine("TABLE")
                writer.WriteLine("2")
                writer.WriteLine("LTYPE")
                writer.WriteLine("5")
                writer.WriteLine(GetNextHandle())
                writer.WriteLine("70")
                writer.WriteLine("5")

                ' ByBlock line type
                writer.WriteLine("0")
                writer.WriteLine("LTYPE")
                writer.WriteLine("5")
                writer.WriteLine(GetNextHandle())
                writer.WriteLine("2")
                writer.WriteLine("ByBlock")
                writer.WriteLine("70")
                writer.WriteLine("0")
                writer.WriteLine("3")
                writer.WriteLine("")
                writer.WriteLine("72")
                writer.WriteLine("65")
                writer.WriteLine("73")
                writer.WriteLine("0")
                writer.WriteLine("40")
                writer.WriteLine("0.0")

                ' ByLayer line type
                writer.WriteLine("0")
                writer.WriteLine("LTYPE")
                writer.WriteLine("5")
                writer.WriteLine(GetNextHandle())
                writer.WriteLine("2")
                writer.WriteLine("ByLayer")
                writer.WriteLine("70")
                writer.WriteLine("0")
                writer.WriteLine("3")
                writer.WriteLine("")
                writer.WriteLine("72")
                writer.WriteLine("65")
                writer.WriteLine("73")
                writer.WriteLine("0")
                writer.WriteLine("40")
                writer.WriteLine("0.0")

                ' Continuous line type
                writer.WriteLine("0")
                writer.WriteLine("LTYPE")
                writer.WriteLine("5")
                writer.WriteLine(GetNextHandle())
                writer.WriteLine("2")
                writer.WriteLine("CONTINUOUS")
                writer.WriteLine("70")
                writer.WriteLine("0")
                writer.WriteLine("3")
                writer.WriteLine("Solid line")
                writer.WriteLine("72")
                writer.WriteLine("65")
                writer.WriteLine("73")
                writer.WriteLine("0")
                writer.WriteLine("40")
                writer.WriteLine("0.0")

                ' DASHED line type (Autodesk standard pattern) - if used by layers
                writer.WriteLine("0")
                ' DASHED has two pattern elements (73 = 2): a 0.5 dash and a -0.25 gap. The total
                ' pattern length in group 40 is therefore 0.5 + 0.25 = 0.75, and a negative 49
                ' value marks a gap.
                writer.WriteLine("LTYPE")
                writer.WriteLine("5")
                writer.WriteLine(GetNextHandle())
                writer.WriteLine("2")
                writer.WriteLine("DASHED")
                writer.WriteLine("70")
                writer.WriteLine("0")
                writer.WriteLine("3")
                writer.WriteLine("Dashed __ __ __")
                writer.WriteLine("72")
                writer.WriteLine("65")
                writer.WriteLine("73")
                writer.WriteLine("2")
                writer.WriteLine("40")
                writer.WriteLine("0.75")
                writer.WriteLine("49")
                writer.WriteLine("0.5")
                writer.WriteLine("74")
                writer.WriteLine("0")
                writer.WriteLine("49")
                writer.WriteLine("-0.25")
                writer.WriteLine("74")
                writer.WriteLine("0")

                ' DOT line type (Autodesk standard pattern) - if used by layers
                writer.WriteLine("0")
                ' DOT uses a zero-length element, drawn as a dot, followed by a 0.25 gap, so its
                ' total length in group 40 is 0.25.
                writer.WriteLine("LTYPE")
                writer.WriteLine("5")
                writer.WriteLine(GetNextHandle())
                writer.WriteLine("2")
                writer.WriteLine("DOT")
                writer.WriteLine("70")
                writer.WriteLine("0")
                writer.WriteLine("3")
                writer.WriteLine("Dot . . .")
                writer.WriteLine("72")
                writer.WriteLine("65")
                writer.WriteLine("73")
                writer.WriteLine("2")
                writer.WriteLine("40")
                writer.WriteLine("0.25")
                writer.WriteLine("49")
                writer.WriteLine("0.0")
                writer.WriteLine("74")
                writer.WriteLine("0")
                writer.WriteLine("49")
                writer.WriteLine("-0.25")
                writer.WriteLine("74")
                writer.WriteLine("0")
                ' This group 0 opens the ENDTAB record that closes the LTYPE table.
                writer.WriteLine("0")

                writer.WriteLine("ENDTAB")

                ' LAYER Table
                writer.WriteLine("0")
                writer.WriteLine("TABLE")
                writer.WriteLine("2")
                writer.WriteLine("LAYER")
                writer.WriteLine("5")
                writer.WriteLine(GetNextHandle())
                writer.WriteLine("70")
                ' The LAYER entry count is the size of LayerManagerRef.TumKatmanlar.
                ' WriteLayerToDXF is then called once for each of those layers, in list order.
                writer.WriteLine(LayerManagerRef.TumKatmanlar.Count)

                For Each layer In LayerManagerRef.TumKatmanlar
                    WriteLayerToDXF(writer, layer)
                Next
                writer.WriteLine("0")
                writer.WriteLine("ENDTAB")

                ' STYLE Table (Text styles) - Essential for TEXT entities
                writer.WriteLine("0")
                writer.WriteLine("TABLE")
                writer.WriteLine("2")
                writer.WriteLine("STYLE")
                writer.WriteLine("5")
                writer.WriteLine(GetNextHandle())
                writer.WriteLine("70")
                writer.WriteLine("1") ' Number of styles

                ' Standard text style
                writer.WriteLine("0")
                ' One STANDARD text style is written. Group 40 is 0, which in DXF means no fixed
                ' text height, and the font file is arial.ttf.
                writer.WriteLine("STYLE")
                writer.WriteLine("5")
                writer.WriteLine(GetNextHandle())
                writer.WriteLine("2")
                writer.WriteLine("STANDARD")
                writer.WriteLine("70")
                writer.WriteLine("0")
                writer.WriteLine("40")
                writer.WriteLine("0.0")
                writer.WriteLine("41")
                writer.WriteLine("1.0")
                writer.WriteLine("50")
                writer.WriteLine("0.0")
                writer.WriteLine("71")
                writer.WriteLine("0")
                writer.WriteLine("42")
                writer.WriteLine("2.5")
                writer.WriteLine("3")
                writer.WriteLine("arial.ttf")
                writer.WriteLine("4")
                writer.WriteLine("")

                writer.WriteLine("0")
                writer.WriteLine("ENDTAB")

                ' VIEW Table
                writer.WriteLine("0")
                writer.WriteLine("TABLE")
                writer.WriteLine("2")
                ' VIEW and UCS are written as empty tables (count 0) that carry only their own
                ' table handle.
                writer.WriteLine("VIEW")
                writer.WriteLine("5")
                writer.WriteLine(GetNextHandle())
                writer.WriteLine("70")
                writer.WriteLine("0")
                writer.WriteLine("0")
                writer.WriteLine("ENDTAB")

                ' UCS Table
                writer.WriteLine("0")
                writer.WriteLine("TABLE")
                writer.WriteLine("2")
                writer.WriteLine("UCS")
                writer.WriteLine("5")
                writer.WriteLine(GetNextHandle())
                writer.WriteLine("70")
                writer.WriteLine("0")
                writer.WriteLine("0")
                writer.WriteLine("ENDTAB")

                ' APPID Table (Application IDs) - For extended data
                writer.WriteLine("0")
                writer.WriteLine("TABLE")
                writer.WriteLine("2")
                ' APPID declares one entry, ACAD, with its own handle.
                writer.WriteLine("APPID")
                writer.WriteLine("5")
                writer.WriteLine(GetNextHandle())
                writer.WriteLine("70")
                writer.WriteLine("1")
                writer.WriteLine("0")
                writer.WriteLine("APPID")
                writer.WriteLine("5")
                writer.WriteLine(GetNextHandle())
                writer.WriteLine("2")
                writer.WriteLine("ACAD")
                writer.WriteLine("70")
                writer.WriteLine("0")
                writer.WriteLine("0")
                writer.WriteLine("ENDTAB")

                ' DIMSTYLE Table (Basic)
                writer.WriteLine("0")
                writer.WriteLine("TABLE")
                writer.WriteLine("2")
                ' DIMSTYLE declares one entry, STANDARD, with only its name and flags.
                writer.WriteLine("DIMSTYLE")
                writer.WriteLine("5")
                writer.WriteLine(GetNextHandle())
                writer.WriteLine("70")
                writer.WriteLine("1")
                writer.WriteLine("0")
                writer.WriteLine("DIMSTYLE")
                writer.WriteLine("5")
                writer.WriteLine(GetNextHandle())
                writer.WriteLine("2")
                writer.WriteLine("STANDARD")
                writer.WriteLine("70")
                writer.WriteLine("0")
                writer.WriteLine("0")
                writer.WriteLine("ENDTAB")

                ' BLOCK_RECORD Table - AutoCAD integrity için gerekli
                ' Kullanılan blok isimlerini topla
                Dim usedBlockNames As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
                ' Block names are gathered from the top-level Entities list only, compared
                ' case-insensitively, so "Door" and "DOOR" produce a single record.
                For Each ent In Entities
                    If TypeOf ent Is BlockReference Then
                        usedBlockNames.Add(DirectCast(ent, BlockReference).BlockName)
                    End If
                Next

                ' Toplam blok kaydı: Model_Space + Paper_Space + her blok tanımı için bir kayıt
                writer.WriteLine("0")
                writer.WriteLine("TABLE")
                writer.WriteLine("2")
                writer.WriteLine("BLOCK_RECORD")
                writer.WriteLine("5")
                writer.WriteLine(GetNextHandle())
                writer.WriteLine("70")
                ' The count is 2 fixed space records plus one per distinct block name; for
                ' example, three distinct names give 5.
                writer.WriteLine((2 + usedBlockNames.Count).ToString()) ' Model_Space + Paper_Space + user blocks

                ' Model_Space block record - handle'ı DXF_BLOCKS section'ındaki ile eşleşmeli
                Dim modelSpaceHandle = GetNextHandle()
                writer.WriteLine("0")
                writer.WriteLine("BLOCK_RECORD")
                writer.WriteLine("5")
                writer.WriteLine(modelSpaceHandle)
                writer.WriteLine("2")
                writer.WriteLine("*Model_Space")
                writer.WriteLine("70")
                writer.WriteLine("0")

                ' Paper_Space block record - handle'ı DXF_BLOCKS section'ındaki ile eşleşmeli
                Dim paperSpaceHandle = GetNextHandle()
                writer.WriteLine("0")
                writer.WriteLine("BLOCK_RECORD")
                writer.WriteLine("5")
                writer.WriteLine(paperSpaceHandle)
                writer.WriteLine("2")
                writer.WriteLine("*Paper_Space")
                writer.WriteLine("70")
                writer.WriteLine("0")

                ' Kullanıcı blok kayıtlarını ekle
                For Each blkName In usedBlockNames
                    writer.WriteLine("0")
                    writer.WriteLine("BLOCK_RECORD")
                    writer.WriteLine("5")
                    writer.WriteLine(GetNextHandle())
                    writer.WriteLine("2")
                    writer.WriteLine(blkName)
                    writer.WriteLine("70")
                    writer.WriteLine("0")
                Next

                writer.WriteLine("0")
                writer.WriteLine("ENDTAB")

                writer.WriteLine("0")
                ' This closes TABLES. WriteBlocksSection then writes the BLOCKS section, using the
                ' two space handles captured above, before ENTITIES begins.
                writer.WriteLine("ENDSEC")

                ' BLOCKS Section - AutoCAD için kritik
                WriteBlocksSection(writer, modelSpaceHandle, paperSpaceHandle)

                ' ENTITIES Section
                writer.WriteLine("0")
                writer.WriteLine("SECTION")
                writer.WriteLine("2")
                writer.WriteLine("ENTITIES")

                ' Her nesneyi yaz
                For Each ent In Entities
                    ' The TypeOf chain takes the first matching type, so a type that inherits from
                    ' another listed type must be tested above it. An entity whose type is not
                    ' listed writes nothing to the file.
                    If TypeOf ent Is LineEntity Then
                        WriteLineEntityToDXF(writer, DirectCast(ent, LineEntity))
                    ElseIf TypeOf ent Is TextEntity Then
                        WriteTextEntityToDXF(writer, DirectCast(ent, TextEntity))
                    ElseIf TypeOf ent Is CircleEntity Then
                        WriteCircleEntityToDXF(writer, DirectCast(ent, CircleEntity))
                    ElseIf TypeOf ent Is RectangleEntity Then
                        WriteRectangleEntityToDXF(writer, DirectCast(ent, RectangleEntity))
                    ElseIf TypeOf ent Is PolylineEntity Then
                        WritePolylineEntityToDXF(writer, DirectCast(ent, PolylineEntity))
                    ElseIf TypeOf ent Is MultilineEntity Then
                        WriteMultilineEntityToDXF(writer, DirectCast(ent, MultilineEntity))
                    ElseIf TypeOf ent Is ArcEntity Then
                        WriteArcEntityToDXF(writer, DirectCast(ent, ArcEntity))
                    ElseIf TypeOf ent Is EllipseEntity Then
                        WriteEllipseEntityToDXF(writer, DirectCast(ent, EllipseEntity))
                    ElseIf TypeOf ent Is SplineEntity Then
                        WriteSplineEntityToDXF(writer, DirectCast(ent, SplineEntity))
                    ElseIf TypeOf ent Is HatchEntity Then
                        WriteHatchToDXF(writer, DirectCast(ent, HatchEntity))
                    ElseIf TypeOf ent Is PointEntity Then
                        WritePointEntityToDXF(writer, DirectCast(ent, PointEntity))
                    ElseIf TypeOf ent Is BlockReference Then
                        ' Block references are written as inserts here; their names were already
                        ' collected above for the BLOCK_RECORD table.
                        WriteBlockReferenceToDXF(writer, DirectCast(ent, BlockReference))
                    ElseIf TypeOf ent Is LinearDimensionEntity Then
                        WriteLinearDimensionToDXF(writer, DirectCast(ent, LinearDimensionEntity))
                    ElseIf TypeOf ent Is AlignedDimensionEntity Then
                        WriteAlignedDimensionToDXF(writer, DirectCast(ent, AlignedDimensionEntity))
                    ElseIf TypeOf ent Is AngularDimensionEntity Then
                        WriteAngularDimensionToDXF(writer, DirectCast(ent, AngularDimensionEntity))
                    ElseIf TypeOf ent Is PolygonEntity Then
                        WritePolygonEntityToDXF(writer, DirectCast(ent, PolygonEntity))
                    End If
                Next

                ' End Section
                writer.WriteLine("0")
                writer.WriteLine("ENDSEC")

                ' DXF sonu
                writer.WriteLine("0")
                ' EOF is the last pair, and the Using block closes the file right after it.
                writer.WriteLine("EOF")
            End Using

            ' Başarılı kayıt mesajı
            MessageBox.Show($"Çizim başarıyla kaydedildi: {filePath}", "Kayıt Başarılı", MessageBoxButtons.OK, MessageBoxIcon.Information)
            ' The path is stored in ACILANDOSYA and MarkClean is called only after a complete
            ' write, so a failed export leaves both as they were.
            ACILANDOSYA = filePath
            MarkClean()
            KomutAdiToolStripStatusLabel1.Text = $"DXF kaydedildi: {filePath}"

        Catch ex As Exception
            ' The error path shows the exception message only. Because the stream was opened with
            ' append False, a failure after the file was opened leaves whatever had been written
            ' so far.
            MessageBox.Show("DXF kaydetme hatası: " & ex.Message, "Hata", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

#End Region

#Region "DXF Export Helper"
    ''' <summary>
    ''' PolygonEntity'yi DXF formatında yazar (LWPOLYLINE)
    ''' </summary>
    Private Sub WritePolygonEntityToDXF(writer As StreamWriter, poly As PolygonEntity)
        ' Polygons are written as a closed LWPOLYLINE (70 = 1), so the first vertex is not
        ' repeated at the end. A Nothing polygon, or one with fewer than 3 vertices, writes
        ' nothing.
        If poly Is Nothing Then Return
        Dim verts = poly.GetVertices()
        If verts Is Nothing OrElse verts.Count < 3 Then Return

        ' An empty or missing layer name falls back to "0". Only the layer is written; no color,
        ' line type or line weight codes.
        Dim lyr As String = If(String.IsNullOrEmpty(poly.Layer), "0", poly.Layer)
        ' InvariantCulture keeps '.' as the decimal separator even when the current culture uses
        ' ',', as Turkish does.
        Dim c As System.Globalization.CultureInfo = System.Globalization.CultureInfo.InvariantCulture

        writer.WriteLine("0")
        writer.WriteLine("LWPOLYLINE")
        writer.WriteLine("5")
        writer.WriteLine(GetNextHandle())
        writer.WriteLine("100")
        writer.WriteLine("AcDbEntity")
        writer.WriteLine("8")
        writer.WriteLine(lyr)
        writer.WriteLine("100")
        writer.WriteLine("AcDbPolyline")
        writer.WriteLine("90")
        ' Group 90 gives the vertex count, then each vertex follows as a 10/20 pair.
        writer.WriteLine(verts.Count.ToString(c))
        writer.WriteLine("70")
        writer.WriteLine("1")

        For Each pt In verts
            writer.WriteLine("10")
            ' '0.######' prints at most six decimals and drops trailing zeros: 12.5 gives "12.5",
            ' 3.0 gives "3", and 1.23456789 gives "1.234568".
            writer.WriteLine(pt.X.ToString("0.######", c))
            writer.WriteLine("20")
            writer.WriteLine(pt.Y.ToString("0.######", c))
        Next
    End Sub

#End Region

#Region "WriteAngularDimensionToDXF"
    Private Sub WriteAngularDimensionToDXF(writer As StreamWriter, angDim As AngularDimensionEntity)
        If angDim Is Nothing Then Return
        ' Angular dimensions are exported as their exploded parts, not as a DIMENSION entity. Only
        ' LineEntity and TextEntity parts are written, so any other part type returned by Explode
        ' is dropped.
        Dim exploded As List(Of Entity) = angDim.Explode()
        If exploded Is Nothing Then Return
        For Each part In exploded
            If TypeOf part Is LineEntity Then
                WriteLineEntityToDXF(writer, DirectCast(part, LineEntity))
            ElseIf TypeOf part Is TextEntity Then
                WriteTextEntityToDXF(writer, DirectCast(part, TextEntity))
            End If
        Next
    End Sub

#End Region

    ''' <summary>
    ''' The point, line and circle writers share one layout: handle, AcDbEntity marker, layer, color
    ''' (62), line type (6) and line weight (370). Then comes the type's own subclass marker and its
    ''' coordinates, with Z always written as 0.0.
    ''' </summary>
    Private Sub WritePointEntityToDXF(writer As StreamWriter, pointEnt As PointEntity)
        writer.WriteLine("0")
        writer.WriteLine("POINT")
        writer.WriteLine("5")
        writer.WriteLine(GetNextHandle())
        ' Subclass marker - This is crucial for AutoCAD
        writer.WriteLine("100")
        writer.WriteLine("AcDbEntity")
        writer.WriteLine("8") ' Layer name
        ' The layer is written exactly as stored, without the "0" fallback that the polygon writer
        ' applies.
        writer.WriteLine(pointEnt.Layer)
        writer.WriteLine("62") ' Color
        writer.WriteLine(GetDXFColorCode(pointEnt.Color))
        writer.WriteLine("6") ' Line type
        writer.WriteLine(GetDXFLineTypeCode(pointEnt.LineType))
        writer.WriteLine("370") ' Line weight
        writer.WriteLine(GetSafeLineWeightCode(pointEnt.LineWeight))
        writer.WriteLine("100")
        writer.WriteLine("AcDbPoint")
        writer.WriteLine("10")
        ' Coordinates go through SafeFormat here, unlike the polygon writer's fixed '0.######'
        ' format.
        writer.WriteLine(SafeFormat(pointEnt.Position.X))
        writer.WriteLine("20")
        writer.WriteLine(SafeFormat(pointEnt.Position.Y))
        writer.WriteLine("30")
        writer.WriteLine("0.0")
    End Sub

    Private Sub WriteLineEntityToDXF(writer As StreamWriter, line As LineEntity)
        writer.WriteLine("0")
        writer.WriteLine("LINE")
        writer.WriteLine("5")
        writer.WriteLine(GetNextHandle())
        ' Subclass marker - This is crucial for AutoCAD
        writer.WriteLine("100")
        writer.WriteLine("AcDbEntity")
        writer.WriteLine("8") ' Layer name
        writer.WriteLine(line.Layer)
        writer.WriteLine("62") ' Color
        writer.WriteLine(GetDXFColorCode(line.Color))
        writer.WriteLine("6") ' Line type
        writer.WriteLine(GetDXFLineTypeCode(line.LineType))
        writer.WriteLine("370") ' Line weight
        writer.WriteLine(GetSafeLineWeightCode(line.LineWeight))
        writer.WriteLine("100")
        writer.WriteLine("AcDbLine")
        writer.WriteLine("10")
        ' Groups 10/20/30 hold the start point and 11/21/31 the end point; Z is written as 0.0 for
        ' both ends.
        writer.WriteLine(SafeFormat(line.StartPoint.X))
        writer.WriteLine("20")
        writer.WriteLine(SafeFormat(line.StartPoint.Y))
        writer.WriteLine("30")
        writer.WriteLine("0.0")
        writer.WriteLine("11")
        writer.WriteLine(SafeFormat(line.EndPoint.X))
        writer.WriteLine("21")
        writer.WriteLine(SafeFormat(line.EndPoint.Y))
        writer.WriteLine("31")
        writer.WriteLine("0.0")
    End Sub

    Private Sub WriteCircleEntityToDXF(writer As StreamWriter, circle As CircleEntity)
        writer.WriteLine("0")
        writer.WriteLine("CIRCLE")
        writer.WriteLine("5")
        writer.WriteLine(GetNextHandle())
        ' Subclass marker - This is crucial for AutoCAD
        writer.WriteLine("100")
        writer.WriteLine("AcDbEntity")
        writer.WriteLine("8") ' Layer name
        writer.WriteLine(circle.Layer)
        writer.WriteLine("62") ' Color
        writer.WriteLine(GetDXFColorCode(circle.Color))
        writer.WriteLine("6") ' Line type
        writer.WriteLine(GetDXFLineTypeCode(circle.LineType))
        writer.WriteLine("370") ' Line weight
        writer.WriteLine(GetSafeLineWeightCode(circle.LineWeight))
        writer.WriteLine("100")
        writer.WriteLine("AcDbCircle")
        writer.WriteLine("10")
        writer.WriteLine(SafeFormat(circle.CenterPoint.X))
        writer.WriteLine("20")
        writer.WriteLine(SafeFormat(circle.CenterPoint.Y))
        writer.WriteLine("30")
        writer.WriteLine("0.0")
        writer.WriteLine("40")
        ' Group 40 carries the radius, after the centre's 10/20/30 pairs.
        writer.WriteLine(SafeFormat(circle.Radius))
    End Sub

End Class
