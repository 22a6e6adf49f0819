' Runs the canvas editing commands of the drawing form: mirror preview, select all, delete and
' clear selection, keyboard shortcuts, the two-step extend command, zoom window, building and
' pasting blocks, and refreshing the layer list. They share the form's state: the Entities list,
' the _selectionManager selection, PreviewEntity and the per-command fields, with results reported
' on KomutAdiToolStripStatusLabel1. Commands that change the drawing edit Entities first and then
' call SaveState for undo. Delete and paste-as-block also mark the spatial grid dirty. Most
' commands end by invalidating PanelCanvas so the change is drawn.
Partial Public Class Form1
    Inherits Form

    ''' <summary>
    ''' Puts every mirror field back to its starting values, including both pairs of points, the
    ''' copied originals, the axis lines and the shared preview, and returns to stage 0.
    ''' </summary>
    Private Sub ResetMirrorCommand()
        isMirroring = False
        mirrorFirstPoint = PointF.Empty
        mirrorSecondPoint = PointF.Empty
        mirrorOriginalEntities.Clear()
        PreviewEntity = Nothing
        mirrorStage = 0
        mirrorAxisPoint1 = PointF.Empty
        mirrorAxisPoint2 = PointF.Empty
        mirrorAxisLine = Nothing
        mirrorAxisLinePreview = Nothing
    End Sub
    Private Sub UpdateMirrorPreview(axisEndPoint As PointF, Optional axisStartPoint As PointF = Nothing)
        ' Ayna önizleme işlemi
        Dim startPoint = If(axisStartPoint = Nothing Or axisStartPoint = PointF.Empty, mirrorFirstPoint, axisStartPoint)

        ' Without a start point or a selection, nothing is rebuilt and PreviewEntity keeps
        ' whatever it held before.
        If startPoint <> PointF.Empty AndAlso _selectionManager IsNot Nothing AndAlso _selectionManager.Count > 0 Then
            Try
                ' Composite entity için liste oluştur
                Dim previewEntities As New List(Of Entity)

                For Each entity In _selectionManager.Selected
                    ' Each selected entity is mirrored across the line from startPoint to
                    ' axisEndPoint; entities for which MirrorEntity returns Nothing are left out
                    ' of the preview.
                    Dim mirrored = MirrorOperation.MirrorEntity(entity, startPoint, axisEndPoint)
                    If mirrored IsNot Nothing Then
                        ' Preview entity oluştur
                        Dim previewEntity = mirrored.Clone()

                        ' Preview style uygula - ESKİ VERSİYONDAKİ GİBİ
                        If TypeOf previewEntity Is LineEntity Then
                            ' Styled previews are dashed blue; only the shape types listed here
                            ' are restyled this way.
                            Dim line = CType(previewEntity, LineEntity)
                            line.LineType = "Dash"
                            line.Color = "Blue"
                        ElseIf TypeOf previewEntity Is CircleEntity Then
                            Dim circle = CType(previewEntity, CircleEntity)
                            circle.LineType = "Dash"
                            circle.Color = "Blue"
                        ElseIf TypeOf previewEntity Is RectangleEntity Then
                            Dim rectangle = CType(previewEntity, RectangleEntity)
                            rectangle.LineType = "Dash"
                            rectangle.Color = "Blue"
                        ElseIf TypeOf previewEntity Is PolylineEntity Then
                            Dim polyline = CType(previewEntity, PolylineEntity)
                            polyline.LineType = "Dash"
                            polyline.Color = "Blue"
                        ElseIf TypeOf previewEntity Is ArcEntity Then
                            Dim arc = CType(previewEntity, ArcEntity)
                            arc.LineType = "Dash"
                            arc.Color = "Blue"
                        ElseIf TypeOf previewEntity Is TextEntity Then
                            ' Text entity için sadece renk ayarla (LineType ve DrawingSize yok)
                            Dim text = CType(previewEntity, TextEntity)
                            text.Color = "Blue"
                        End If

                        ' Types not matched above are added with their own colour and line type.
                        previewEntities.Add(previewEntity)
                    End If
                Next

                ' Wrapping all results in one CompositeEntity lets the single PreviewEntity field
                ' draw the whole mirrored selection.
                If previewEntities.Count > 0 Then
                    PreviewEntity = New CompositeEntity(previewEntities)
                Else
                    PreviewEntity = Nothing
                End If

            Catch ex As Exception
                ' Any error while mirroring drops the preview instead of letting the exception
                ' escape.
                PreviewEntity = Nothing
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Replaces the selection with every non-null entity whose layer allows selection; each early
    ''' exit explains itself on the status label.
    ''' </summary>
    Private Sub SelectAllEntities()
        If _selectionManager Is Nothing Then
            KomutAdiToolStripStatusLabel1.Text = "Seçim altyapısı hazır değil"
            Return
        End If

        If Entities Is Nothing OrElse Entities.Count = 0 Then
            KomutAdiToolStripStatusLabel1.Text = "Seçilecek nesne yok"
            Return
        End If

        ' Sadece seçilebilir layer'lardaki nesneleri seç (Locked ve Hidden layer'ları hariç tut)
        Dim selectableEntities = Entities.Where(Function(e) e IsNot Nothing AndAlso LayerManagerRef.CanSelectEntity(e)).ToList()

        If selectableEntities.Count = 0 Then
            KomutAdiToolStripStatusLabel1.Text = "Seçilebilir nesne yok (tüm katmanlar kilitli/gizli)"
            Return
        End If

        ' The status text reads the count back from the selection manager after it has been
        ' replaced.
        _selectionManager.SetEntities(selectableEntities, False)
        KomutAdiToolStripStatusLabel1.Text = $"Tüm nesneler seçildi ({_selectionManager.Count} nesne)"
        PanelCanvas.Invalidate()
    End Sub
    ''' <summary>
    ''' Removes the selected entities whose layer allows selection and reports how many were deleted
    ''' and how many were skipped.
    ''' </summary>
    Private Sub DeleteSelectedEntities()
        If SelectedEntities.Count = 0 Then
            ' With nothing selected, PushPreviousSelection is called and the user is prompted; no
            ' entity is removed and no undo state is saved.
            _selectionManager.PushPreviousSelection()
            KomutAdiToolStripStatusLabel1.Text = "Silinecek nesne seçin"
            Return
        End If

        ' The loop below walks a ToList snapshot, so removing from Entities does not change the
        ' sequence being iterated.
        Dim deletedCount As Integer = 0
        Dim lockedCount As Integer = 0

        ' Seçili nesneleri sil (sadece seçilebilir layer'lardakileri)
        For Each entity In SelectedEntities.ToList()
            ' Yeni layer sisteminde, seçilemez entity'leri silme
            If Not LayerManagerRef.CanSelectEntity(entity) Then
                ' Entities on layers that refuse selection stay in the drawing and are only
                ' counted.
                lockedCount += 1
                Continue For
            End If

            ' Only entities that were actually found in Entities count as deleted.
            If Entities.Remove(entity) Then
                deletedCount += 1
            End If
        Next

        ' Undo state kaydet
        SaveState()

        ' Selection'ı temizle
        If _selectionManager IsNot Nothing Then
            _selectionManager.Clear()
        End If

        ' Spatial grid'i yeniden oluştur (silinen nesneleri kaldır)
        MarkSpatialGridDirty()

        ' Ekranı yenile
        PanelCanvas.Invalidate()

        ' Bildiri göster
        Dim message As String = $"{deletedCount} nesne silindi"
        ' Example: with 3 selected and 1 on a locked layer, the label reads "2 nesne silindi (1
        ' kilitli nesne atlandı)".
        If lockedCount > 0 Then
            message += $" ({lockedCount} kilitli nesne atlandı)"
        End If

        KomutAdiToolStripStatusLabel1.Text = message
    End Sub
    Private Sub ClearSelection()
        ' PushPreviousSelection runs before Clear, while the manager still holds the selection.
        If _selectionManager IsNot Nothing AndAlso _selectionManager.Count > 0 Then
            _selectionManager.PushPreviousSelection()
            _selectionManager.Clear()
            KomutAdiToolStripStatusLabel1.Text = "Seçim temizlendi"
        Else
            KomutAdiToolStripStatusLabel1.Text = "Seçili nesne yok"
        End If
    End Sub
    ''' <summary>
    ''' Handles shortcuts before the focused control sees them; returning True stops the key there.
    ''' </summary>
    Protected Overrides Function ProcessCmdKey(ByRef msg As System.Windows.Forms.Message, keyData As System.Windows.Forms.Keys) As Boolean

        ' keyData carries the modifier flags, so a case matches only that exact combination:
        ' Ctrl+Shift+A does not match Ctrl+A and goes to the base handler.
        Select Case keyData
            Case Keys.Control Or Keys.Shift Or Keys.M
                ToggleMemoryMonitor()
                Return True
            Case Keys.Control Or Keys.A ' Ctrl+A - Select All
                SelectAllEntities()
                Return True

            Case Keys.Control Or Keys.Z ' Ctrl+Z - Undo
                Undo()
                Return True

            Case Keys.Control Or Keys.Y ' Ctrl+Y - Redo
                Redo()
                Return True

            ' Returning True consumes the key. While the command-line text box has focus and text,
            ' Delete goes to the text box instead of running Erase.
            Case Keys.Delete ' DELETE tuşu - Erase komutunu çalıştır
                If KomutSatiriTextBox.Focused AndAlso KomutSatiriTextBox.TextLength > 0 Then Return MyBase.ProcessCmdKey(msg, keyData)
                ExecuteEraseCommand()
                Return True

            ' Escape cancels panning first. Otherwise it goes on to Form1_KeyDown, which cancels the
            ' active command or mode, or clears the selection when none is active.
            Case Keys.Escape ' ESC tuşu

                ' Önce pan komutu aktifse onu iptal et
                If CurrentCommand.ToLower() = "pan" OrElse isPanning Then
                    ' The command name is compared in lower case, so "Pan" and "pan" both count;
                    ' the pan flag and cursor are reset before ResetCommand.
                    isPanning = False
                    PanelCanvas.Cursor = Cursors.Default
                    ResetCommand()
                    KomutAdiToolStripStatusLabel1.Text = "Pan iptal edildi"
                Else
                    ' Aktif komut/mod iptali veya seçim temizleme Form1_KeyDown'da
                    Form1_KeyDown(Me, New KeyEventArgs(keyData))
                End If
                ' Escape is always consumed here, whichever branch ran.
                Return True

        End Select

        ' Keys not handled above take the normal WinForms path, including menu shortcuts and the
        ' focused control.
        Return MyBase.ProcessCmdKey(msg, keyData)

    End Function
    Private Sub ExtendToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ExtendToolStripMenuItem.Click
        StartExtendCommand()
    End Sub
    ''' <summary>
    ''' The extend command works in two steps: while extendFirstClick is True the boundary is
    ''' picked, and the target is picked after that.
    ''' </summary>
    Private Sub StartExtendCommand()
        SetCurrentCommand("extend")
        extendFirstClick = True
        extendBoundaryEntity = Nothing
        extendTargetEntity = Nothing
        extendPreviewEntity = Nothing
        KomutAdiToolStripStatusLabel1.Text = "Uzat - Sınır nesnesini seçin"
        PanelCanvas.Invalidate()
    End Sub
    Private Sub CompleteExtendCommand()
        ' Runs only when both the boundary and the target are set. The pick point given to
        ' ExtendEntity is the top-left of the target's cached bounding box, whereas the preview
        ' passes the mouse position.
        If extendBoundaryEntity IsNot Nothing AndAlso extendTargetEntity IsNot Nothing Then
            Try
                ' ExtendOperation ile uzatma yap
                Dim extendedEntity = ExtendOperation.ExtendEntity(extendTargetEntity, extendBoundaryEntity, extendTargetEntity.GetCachedBoundingBox.Location)

                If extendedEntity IsNot Nothing Then
                    ' Hedef entity'yi kaldır, uzatılmış olanı ekle
                    Entities.Remove(extendTargetEntity)
                    ' The target is swapped for the extended copy in Entities, and undo state is
                    ' saved only on success.
                    Entities.Add(extendedEntity)

                    ' Geri alma için State kaydet
                    SaveState()
                    PanelCanvas.Invalidate()

                    KomutAdiToolStripStatusLabel1.Text = "Uzatma tamamlandı"
                Else
                    KomutAdiToolStripStatusLabel1.Text = "Uzatma başarısız - kesişim bulunamadı"
                End If

            Catch ex As Exception
                KomutAdiToolStripStatusLabel1.Text = "Uzatma hatası"
            End Try
        End If

        ' Reset runs on success, on failure and after an exception alike.
        ResetExtendCommand()
    End Sub
    ''' <summary>
    ''' Returns the command to its boundary step and clears both previews without changing the
    ''' current command.
    ''' </summary>
    Private Sub ResetExtendCommand()
        extendFirstClick = True
        extendBoundaryEntity = Nothing
        extendTargetEntity = Nothing
        extendPreviewEntity = Nothing
        PreviewEntity = Nothing
    End Sub
    ''' <summary>
    ''' Chooses the hover preview. In the first step a hovered entity is shown in blue. In the
    ''' second step the extended result is shown in green, or the target in red when ExtendEntity
    ''' returns Nothing. When neither step applies, the preview is left as it was.
    ''' </summary>
    Private Sub UpdateExtendPreview(worldPoint As PointF)
        If extendFirstClick Then
            ' Sınır belirleme adımı - eğer üzerine geldiğimiz bir entity varsa göster
            Dim hoveredEntity = SelectEntityAtPoint(worldPoint)
            If hoveredEntity IsNot Nothing Then
                extendPreviewEntity = CreatePreviewEntity(hoveredEntity, Color.Blue)
            Else
                extendPreviewEntity = Nothing
            End If
        ElseIf extendBoundaryEntity IsNot Nothing Then
            ' Uzatılacak nesne seçimi adımı - önizleme göster
            Dim potentialTarget = SelectEntityAtPoint(worldPoint)

            ' Hovering over nothing, or over the boundary itself, clears the preview.
            If potentialTarget IsNot Nothing AndAlso potentialTarget IsNot extendBoundaryEntity Then
                ' Uzatma önizlemesi oluştur
                Dim previewExtended = ExtendOperation.ExtendEntity(potentialTarget, extendBoundaryEntity, worldPoint)

                If previewExtended IsNot Nothing Then
                    extendPreviewEntity = CreatePreviewEntity(previewExtended, Color.Green)
                Else
                    ' Kesişim yoksa sadece seçili göster
                    extendPreviewEntity = CreatePreviewEntity(potentialTarget, Color.Red)
                End If
            Else
                extendPreviewEntity = Nothing
            End If
        End If
    End Sub
    ''' <summary>
    ''' Returns a clone so the real entity keeps its style. Only lines and polylines are recoloured
    ''' and dashed; any other type comes back as an unstyled copy.
    ''' </summary>
    Private Function CreatePreviewEntity(originalEntity As Entity, color As Color) As Entity
        ' Preview entity oluştur
        Dim preview = originalEntity.Clone()

        ' Preview style uygula
        If TypeOf preview Is LineEntity Then
            Dim line = CType(preview, LineEntity)
            ' Color.Name turns a known colour into its name, for example Color.Green gives
            ' "Green".
            line.Color = color.Name ' Renk string olarak saklanıyor
            line.LineType = "Dash"
        ElseIf TypeOf preview Is PolylineEntity Then
            Dim polyline = CType(preview, PolylineEntity)
            polyline.Color = color.Name ' Renk string olarak saklanıyor
            polyline.LineType = "Dash"
        End If
        Return preview

    End Function
    ''' <summary>
    ''' Measures the distance from a point to the infinite line through the two points, since t is
    ''' not clamped to the segment. Example: for the point (2,3) and the line (0,0)-(4,0), t = 0.5,
    ''' the closest point is (2,0) and the distance is 3. For the point (6,1), t = 1.5 and the
    ''' distance is 1, measured beyond the end point.
    ''' </summary>
    Private Function CalculatePerpendicularDistance(point As PointF, lineStart As PointF, lineEnd As PointF) As Single
        Dim lineDirection As New PointF(lineEnd.X - lineStart.X, lineEnd.Y - lineStart.Y)
        Dim pointDirection As New PointF(point.X - lineStart.X, point.Y - lineStart.Y)
        Dim lineLengthSquared As Single = lineDirection.X * lineDirection.X + lineDirection.Y * lineDirection.Y

        ' A zero-length line has no direction, so the distance to its start point is used instead.
        If lineLengthSquared = 0 Then Return CalculateDistance(point, lineStart)

        Dim t As Single = (pointDirection.X * lineDirection.X + pointDirection.Y * lineDirection.Y) / lineLengthSquared
        Dim closestPoint As New PointF(lineStart.X + t * lineDirection.X, lineStart.Y + t * lineDirection.Y)
        Dim distanceVector As New PointF(point.X - closestPoint.X, point.Y - closestPoint.Y)
        Return CSng(Math.Sqrt(distanceVector.X * distanceVector.X + distanceVector.Y * distanceVector.Y))
    End Function
    ''' <summary>
    ''' The drawing buttons and menu items below only set the command and move focus to the command
    ''' line, so the user can type input right away.
    ''' </summary>
    Private Sub BtnArc_Click(sender As Object, e As EventArgs) Handles BtnArc.Click
        SetCurrentCommand("Arc")

        KomutSatiriTextBox.Focus()
    End Sub
    Private Sub BtnEllips_Click(sender As Object, e As EventArgs) Handles BtnEllips.Click
        SetCurrentCommand("Ellipse")

        KomutSatiriTextBox.Focus()
    End Sub
    Private Sub BtnSpline_Click(sender As Object, e As EventArgs) Handles BtnSpline.Click
        SetCurrentCommand("Spline")

        KomutSatiriTextBox.Focus()
    End Sub
    Private Sub ArcToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ArcToolStripMenuItem.Click
        SetCurrentCommand("Arc")

        KomutSatiriTextBox.Focus()
    End Sub
    Private Sub EllipseToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles EllipseToolStripMenuItem.Click
        SetCurrentCommand("Ellipse")

        KomutSatiriTextBox.Focus()
    End Sub
    Private Sub SplineToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles SplineToolStripMenuItem.Click
        SetCurrentCommand("Spline")

        KomutSatiriTextBox.Focus()
    End Sub
    ''' <summary>
    ''' A corner equal to PointF.Empty counts as unset, so a corner at exactly the origin also makes
    ''' this return without zooming.
    ''' </summary>
    Private Sub CompleteZoomWindow()
        If zoomWindowStart = PointF.Empty OrElse zoomWindowEnd = PointF.Empty Then Return

        ' ZOOM WINDOW GEÇMİŞE EKLE
        SaveViewportState()

        ' Pencere sınırlarını hesapla
        Dim windowRect As New RectangleF(
        Math.Min(zoomWindowStart.X, zoomWindowEnd.X),
        Math.Min(zoomWindowStart.Y, zoomWindowEnd.Y),
        Math.Abs(zoomWindowEnd.X - zoomWindowStart.X),
        Math.Abs(zoomWindowEnd.Y - zoomWindowStart.Y))

        ' Minimum pencere boyutu kontrolü
        If windowRect.Width > 0.1 AndAlso windowRect.Height > 0.1 Then
            ' The corners are normalised whichever way the window was dragged. Example: a start of
            ' (10,20) and an end of (4,50) give left 4, top 20, width 6 and height 30. The
            ' viewport state is saved before the size check, so a window that is too small is
            ' still recorded.
            viewport.ZoomToExtents(windowRect.Left, windowRect.Top, windowRect.Right, windowRect.Bottom)

            KomutAdiToolStripStatusLabel1.Text =
                $"Zoom Window: {windowRect.Width:F2} x {windowRect.Height:F2} {GetUnitAbbreviation()}"
        Else
            KomutAdiToolStripStatusLabel1.Text = "Zoom Window çok küçük"
        End If

        ' Zoom window'dan çık
        IsDrawing = False
        ' Both branches leave zoom-window drawing and clear the corners and the command name.
        zoomWindowStart = PointF.Empty
        zoomWindowEnd = PointF.Empty
        CurrentCommand = ""
        PanelCanvas.Invalidate()
    End Sub
    Private Sub ZoomWindowToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ZoomWindowToolStripMenuItem.Click
        StartZoomWindowCommand()
    End Sub
    ''' <summary>
    ''' Sets the command, turns on the zoom-window flag and clears both corners so the next clicks
    ''' start a new window.
    ''' </summary>
    Private Sub StartZoomWindowCommand()
        SetCurrentCommand("zoomwindow")
        isZoomWindowing = True
        zoomWindowStart = PointF.Empty
        zoomWindowEnd = PointF.Empty
        KomutAdiToolStripStatusLabel1.Text = "Zoom Window - Pencerenin ilk köşesini tıklayın"
        PanelCanvas.Invalidate()
    End Sub

    ' ==================== BLOCK COMMAND METHODS ====================

    ' Benzersiz blok adı oluştur (Blok1, Blok2, ...)
    Private Function GenerateUniqueBlockName() As String
        ' Tries Blok1, Blok2 and so on until a name is free, so gaps are filled first: if only
        ' Blok2 exists, the result is Blok1.
        Dim baseName As String = "Blok"
        Dim counter As Integer = 1

        While BlockManager.Blocks.ContainsKey($"{baseName}{counter}")
            counter += 1
        End While

        Return $"{baseName}{counter}"
    End Function

    ' Seçilen nesnelerden blok oluştur (Block komutu)
    Private Sub CreateBlockFromSelection(blockName As String, basePoint As PointF)
        ' Seçili nesneleri klonla ve orijine taşı
        Dim blockEntities As New List(Of Entity)

        ' Each clone is shifted by minus the base point, so the base point becomes the block
        ' origin. Example: with a base of (10,5), a line starting at (12,5) is stored starting at
        ' (2,0). Clones that come back as Nothing are left out.
        For Each entity In SelectedEntities
            Dim clone = entity.Clone()
            If clone IsNot Nothing Then
                ShiftEntitySafe(clone, -basePoint.X, -basePoint.Y)
                blockEntities.Add(clone)
            End If
        Next

        ' Blok oluştur
        BlockManager.CreateBlock(blockName, New PointF(0, 0), blockEntities)
    End Sub

    ' Seçilen nesneleri BlockEntity ile değiştir (Eski nesneleri sil)
    Private Sub ReplaceSelectionWithBlockReference(blockName As String, basePoint As PointF)
        ' Seçili nesneleri sil
        For Each entity In SelectedEntities
            ' The entities leave Entities, but SelectedEntities is read again below to clone them
            ' into the reference.
            Entities.Remove(entity)
        Next

        ' BlockEntity oluştur; silinen nesnelerin kopyaları bloğun içinde yerlerinde kalır
        ' (dosyaya da böyle yazılır)
        Dim blockRef As New BlockEntity() With {
            .BlockName = blockName,
            .InsertionPoint = basePoint,
            .Layer = "0",
            .Color = "ByLayer",
            .LineType = "ByLayer"
        }
        ' These clones keep their world coordinates, unlike the shifted copies stored by
        ' CreateBlockFromSelection.
        blockRef.Entities.AddRange(SelectedEntities.Select(Function(e) e.Clone()))
        ' The block sits at basePoint, on layer "0" with ByLayer style.
        Entities.Add(blockRef)

        ' Yeni bloğu seçili yap
        If _selectionManager IsNot Nothing Then
            ' The selection becomes the new reference only after the clones above have been taken
            ' from SelectedEntities.
            _selectionManager.SetEntities(New List(Of Entity) From {blockRef}, False)
        End If

        ' State kaydet
        SaveState()
        PanelCanvas.Invalidate()
    End Sub
    Private Sub CutSelectionForBlock()
        ' With nothing selected, an information box is shown and nothing is cut.
        If SelectedEntities.Count = 0 Then
            MessageBox.Show(
            "Blok oluşturmak için nesneleri seçin.",
            "Bilgi",
            MessageBoxButtons.OK,
            MessageBoxIcon.Information
        )
            Return
        End If

        ' 2. Kesme güvenliği
        cutEntities.Clear()

        ' Each selected entity is copied into cutEntities and then removed from the drawing;
        ' cutEntities is emptied first so only this cut is held.
        For Each entity In SelectedEntities
            cutEntities.Add(entity.Clone())
            Entities.Remove(entity) ' KESİM burada
        Next

        ' 3. Temel nokta
        cutBasePoint = CalculateSelectionCenter()

        ' 4. Seçimi temizle
        If _selectionManager IsNot Nothing Then
            _selectionManager.Clear()
        End If

        ' 5. UI güncelle
        SaveState()
        PanelCanvas.Invalidate()

        ' 6. Panoyu aktif et
        ' Mode bazlı panoyu aktif et
        clipboardSource = ClipboardSourceType.Cut

        ' clipboardSource set to Cut is what PasteAsBlock checks before it empties cutEntities
        ' after a paste.
        KomutAdiToolStripStatusLabel1.Text =
            $"{cutEntities.Count} nesne kesildi - Blok olarak yapıştırmak için Ctrl+Shift+V"
    End Sub
    ''' <summary>
    ''' Refuses to enter paste-block mode while the active clipboard is missing or empty; otherwise
    ''' the placement click is left to the pasteblock command.
    ''' </summary>
    Private Sub StartPasteBlockMode()
        Dim clipboard = GetActiveClipboard()

        If clipboard Is Nothing OrElse clipboard.Count = 0 Then
            MessageBox.Show(
            "Pano boş. Ctrl+X veya Ctrl+C ile nesneleri kesin/kopyalayın.",
            "Bilgi",
            MessageBoxButtons.OK,
            MessageBoxIcon.Information
        )
            Return
        End If

        ' Mode ayarla (pasteblock = blok olarak yapıştır)
        SetCurrentCommand("pasteblock")
        KomutAdiToolStripStatusLabel1.Text = "Blok yapıştır - Yerleştirme noktasını tıklayın"
    End Sub
    ''' <summary>
    ''' Returns the centre of the union of the selected bounding boxes. Boxes with neither width nor
    ''' height are ignored. Example: boxes at (0,0) of size 4x2 and at (6,1) of size 2x5 span (0,0)
    ''' to (8,6), so the centre is (4,3).
    ''' </summary>
    Private Function CalculateSelectionCenter() As PointF
        If SelectedEntities.Count = 0 Then Return PointF.Empty

        Dim minX As Single = Single.MaxValue
        Dim minY As Single = Single.MaxValue
        Dim maxX As Single = Single.MinValue
        Dim maxY As Single = Single.MinValue

        For Each entity In SelectedEntities
            Dim bb = entity.GetCachedBoundingBox()
            If bb.Width > 0 OrElse bb.Height > 0 Then
                minX = Math.Min(minX, bb.Left)
                minY = Math.Min(minY, bb.Top)
                maxX = Math.Max(maxX, bb.Right)
                maxY = Math.Max(maxY, bb.Bottom)
            End If
        Next

        ' When every box had zero size, the union was never set, so the first entity's box
        ' location is used instead.
        If minX = Single.MaxValue Then Return SelectedEntities(0).GetCachedBoundingBox.Location

        Return New PointF((minX + maxX) / 2, (minY + maxY) / 2)
    End Function
    Private Sub PasteAsBlock(worldPoint As PointF)
        Debug.Print("PasteAsBlock: Başlangıç")

        ' Yapıştırılacak nesneleri al
        Dim previewEntities As List(Of Entity) = GetActiveClipboard()

        If previewEntities Is Nothing OrElse previewEntities.Count = 0 Then
            Debug.Print("PasteAsBlock: Pano boş -> İşlem iptal")
            Return
        End If

        ' The clipboard source is read before anything changes, because it is reset further down.
        Dim wasCutOperation As Boolean = (clipboardSource = ClipboardSourceType.Cut)

        ' Benzersiz blok adı oluştur
        Dim blockName As String = GenerateUniqueBlockName()
        ' The bottom-left of the clipboard content becomes the block base point; if that comes
        ' back as PointF.Empty, the first entity's box location is used instead.
        Dim blockBasePoint As PointF = GetEntitiesBottomLeft(previewEntities)

        ' Fallback
        If blockBasePoint = PointF.Empty Then
            blockBasePoint = previewEntities(0).GetCachedBoundingBox.Location
        End If

        ' BLOK NESNELERİNİ OLUŞTUR VE EKLE
        Dim blockEntities As New List(Of Entity)
        ' The same shapes, placed where the click puts them; the block carries these itself.
        Dim placedEntities As New List(Of Entity)

        ' Önce bloğa eklenecek nesneleri hazırla
        For Each entity In previewEntities
            ' Each entity gets two separate clones: one stored in the block, and one moved by the
            ' click minus the base point. Example: with a base of (10,10) and a click at (50,30),
            ' the offset is (40,20), so a point at (12,10) is placed at (52,30).
            Dim clone = entity.Clone()
            If clone IsNot Nothing Then
                blockEntities.Add(clone)
                placedEntities.Add(clone.Clone())
                MoveEntityForPreview(placedEntities.Last(), worldPoint.X - blockBasePoint.X, worldPoint.Y - blockBasePoint.Y)
            End If
        Next


        ' Blok içeriğini normalize et (base point'e göre taşı)
        For Each entity In blockEntities
            ' Only the block copies are shifted; with a base of (10,10), the same point is stored
            ' as (2,0) in the block.
            ShiftEntitySafe(entity, -blockBasePoint.X, -blockBasePoint.Y)
        Next

        ' BlockManager'a kaydet
        BlockManager.CreateBlock(blockName, New PointF(0, 0), blockEntities)

        ' Blok eklendi - hemen kullanılabilir

        ' BlockEntity oluştur
        Debug.Print($"BlockEntity olusturuluyor: BasePoint=({blockBasePoint.X},{blockBasePoint.Y}) ")
        ' The block is inserted at the clicked point, and the BlockManager content is stored
        ' relative to its bottom-left base.
        Dim blockRef As New BlockEntity() With {
            .BlockName = blockName,
            .InsertionPoint = worldPoint,
            .Layer = "0",
            .Color = "ByLayer",
            .LineType = "ByLayer"
        }
        ' The reference carries the placed copies in world coordinates, next to the base-relative
        ' copies held by BlockManager.
        blockRef.Entities.AddRange(placedEntities)

        Entities.Add(blockRef)

        ' Yeni bloğu seçili yap (İLK NESNE OLARAK)
        If _selectionManager IsNot Nothing Then
            _selectionManager.SetEntities(New List(Of Entity) From {blockRef}, False)
        End If

        ' Eğer CUT operasyonu ise, kesilen nesne listesini ve panoyu temizle
        If wasCutOperation Then
            cutEntities.Clear()
            clipboardSource = ClipboardSourceType.None
        End If

        ' Undo state is saved and the spatial grid marked dirty after the reference is added, so
        ' both include it.
        SaveState()
        MarkSpatialGridDirty()
        PanelCanvas.Invalidate()

        ' Mesaj göster
        Dim operationType As String = If(wasCutOperation, "kesilen", "kopyalanan")
        KomutAdiToolStripStatusLabel1.Text =
        $"Blok yapıştırıldı ({operationType}): {blockName}"
    End Sub


    ' ==================== LAYER VIEW METHODS ====================

    ' Layer ComboBox referansı

    ' Layer ComboBox'ı yenile
    Public Sub RefreshLayerComboBox()
        ' When no layer combo box exists, neither the reload nor the redraw happens.
        If LayerComboBox IsNot Nothing Then
            LayerComboBox.LoadLayers()
            PanelCanvas.Invalidate()
        End If
    End Sub

End Class
