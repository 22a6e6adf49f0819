' Handles a group of canvas actions on the main form: drawing the world-origin marker, setting up
' the viewport when the form is first shown, creating point and boundary-polyline entities from
' clicks, measuring net area, reordering the first selected entity, building the right-click menu,
' editing dimension text, applying typed move/copy/stretch offsets, and keeping the
' dimension-style combo box in sync. Most actions share the form's Entities list,
' _selectionManager, LayerManagerRef and the status label. Actions that add entities follow the
' same order: change Entities, call SaveState, mark the spatial grid dirty, then invalidate
' PanelCanvas. Click handlers such as HandlePointClick and HandleBoundaryClick only run after a
' menu or button has set the matching current command.
Imports System.Drawing.Drawing2D
Imports System.Globalization

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

#Region "Unit-Aware Panning Logic"


#End Region


#Region "Properties Fields and Constant"

#End Region



    ' --- EDIT MOVE COMMAND DEĞİŞKENLERİ ---

    ' --- COPY-BASE KOMUTU ---

    ' --- BİRİM SİSTEMİ ---
    ' Form'dan global erişilebilir birim_Sistemi

    ' === ORİJİN İŞARETİ ===
    Private Sub DrawOriginMarker(g As Graphics)
        ' 0,0 noktasını ekran koordinatlarına çevir
        Dim originScreen As PointF = Me.WorldToScreen(New PointF(0, 0))

        ' Ekran dışındaysa çizme
        If originScreen.X < -100 OrElse originScreen.X > Me.PanelCanvas.Width + 100 OrElse
           originScreen.Y < -100 OrElse originScreen.Y > Me.PanelCanvas.Height + 100 Then
            ' The origin is converted to screen space first. Drawing is skipped only when it lies
            ' more than 100 px outside the panel. The margin keeps the 70 px axes and the label
            ' partly visible when the origin is just off an edge.
            Return
        End If

        ' Sabit ekran boyutları
        Dim axisLen As Single = 70.0F
        ' All marker sizes are screen pixels, not world units, so the marker looks the same at
        ' every zoom level.
        Dim dotRadius As Single = 2.5F
        Dim originRadius As Single = 4.0F

        ' X Ekseni (Kırmızı — sağa)
        Using rPen As New Pen(Color.FromArgb(200, 180, 30, 30), 2.0F)
            ' The X axis runs right from the origin. Its arrowhead is two strokes that go back 5
            ' px from the tip and 4 px to either side.
            g.DrawLine(rPen, originScreen.X, originScreen.Y, originScreen.X + axisLen, originScreen.Y)
            ' Ok başı
            g.DrawLine(rPen, originScreen.X + axisLen, originScreen.Y, originScreen.X + axisLen - 5, originScreen.Y - 4)
            g.DrawLine(rPen, originScreen.X + axisLen, originScreen.Y, originScreen.X + axisLen - 5, originScreen.Y + 4)
        End Using

        ' Y Ekseni (Yeşil — yukarı)
        Using gPen As New Pen(Color.FromArgb(200, 30, 140, 30), 2.0F)
            ' Screen Y grows downward, so subtracting axisLen makes the Y axis point up. For
            ' example, an origin at (100,300) gives a tip at (100,230).
            g.DrawLine(gPen, originScreen.X, originScreen.Y, originScreen.X, originScreen.Y - axisLen)
            ' Ok başı
            g.DrawLine(gPen, originScreen.X, originScreen.Y - axisLen, originScreen.X - 4, originScreen.Y - axisLen + 5)
            g.DrawLine(gPen, originScreen.X, originScreen.Y - axisLen, originScreen.X + 4, originScreen.Y - axisLen + 5)
        End Using


        ' Orijin noktası (Turuncu nokta)
        Using originBrush As New SolidBrush(Color.FromArgb(230, 255, 140, 0))
            ' FillEllipse takes a bounding box's top-left corner and its size, so subtracting the
            ' radius centres the 5 px dot on the origin.
            g.FillEllipse(originBrush, originScreen.X - dotRadius, originScreen.Y - dotRadius, dotRadius * 2, dotRadius * 2)
        End Using

        ' Orijin etrafında daire (Gri kesik çizgi)
        Using originCirclePen As New Pen(Color.FromArgb(200, 80, 80, 80), 1.0F) With {
            .DashStyle = System.Drawing.Drawing2D.DashStyle.Dash
        }
            ' The dashed circle has radius 4, so it surrounds the 2.5 px dot with a small gap.
            g.DrawEllipse(originCirclePen, originScreen.X - originRadius, originScreen.Y - originRadius, originRadius * 2, originRadius * 2)
        End Using

        ' Etiket "0,0" (Orijin noktası sağ altında)
        Using labelFont As New Font("Segoe UI", 8, FontStyle.Bold)
            Dim label As String = "0,0"
            ' The measured text size sets the size of the semi-transparent white plate drawn
            ' behind the label.
            Dim labelSize As SizeF = g.MeasureString(label, labelFont)
            ' The label starts 4 px right of the circle and 2 px below the origin. For example, an
            ' origin at (100,300) gives a top-left corner of (108,302).
            Dim labelX As Single = originScreen.X + originRadius + 4
            Dim labelY As Single = originScreen.Y + 2

            ' Arka plan
            Using bgBrush As New SolidBrush(Color.FromArgb(180, Color.White))
                ' The plate is 2 px wider than the text, which leaves room for the 1 px text inset
                ' on both sides.
                g.FillRectangle(bgBrush, labelX, labelY, labelSize.Width + 2, labelSize.Height)
            End Using
            ' Çerçeve
            Using bgPen As New Pen(Color.FromArgb(120, Color.Gray), 0.5F)
                g.DrawRectangle(bgPen, labelX, labelY, labelSize.Width + 2, labelSize.Height)
            End Using
            ' Metin
            Using textBrush As New SolidBrush(Color.FromArgb(220, 60, 60, 60))
                ' The text is drawn after the plate and frame, so it sits on top of them.
                g.DrawString(label, labelFont, textBrush, labelX + 1, labelY)
            End Using
        End Using
    End Sub


    ''' <summary>
    ''' Shown fires once the form is laid out, so ClientSize here is the canvas's real size. The
    ''' origin is placed only after both ViewSize and Scale are assigned. zoomLevel is copied from
    ''' the viewport so the form and the viewport start at the same zoom.
    ''' </summary>
    Private Sub Form1_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        ' 1. Formun fiziksel boyutunu al.
        Dim visibleSize As Size = PanelCanvas.ClientSize

        ' 2. Bu boyutu Viewport'a bildir.
        viewport.ViewSize = visibleSize

        ' 3. Scale'i ayarla
        viewport.Scale = 200.0F ' Başlangıç zoom
        ' Zoom seviyesini de Form'dan Viewport'a senkronize et
        zoomLevel = viewport.Scale

        ' 4. Orijini ayarla.
        viewport.SetOriginToBottomLeft()

        ' 5. 'PanelCanvas.Paint' olayını tetiklemek için çizdirme isteği gönder.
        PanelCanvas.Invalidate()

        ' 6. Bekleyen dosya varsa aç
        Dim pendingFile As String = My.MyApplication.GetPendingFilePath()
        ' The pending path is cleared before OpenFileFromCommandLine runs, so it is used once even
        ' if opening it shows a dialog or fails.
        If Not String.IsNullOrWhiteSpace(pendingFile) Then
            My.MyApplication.ClearPendingFilePath()
            OpenFileFromCommandLine(pendingFile)
        End If

    End Sub

    ''' <summary>
    ''' Opens the report form as a modal dialog through its default instance.
    ''' </summary>
    Private Sub SorunSorunİletToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles SorunSorunİletToolStripMenuItem.Click
        HataBildirimForm.ShowDialog()
    End Sub

    Private Sub BtnKatmanAyarlari_Click(sender As Object, e As EventArgs) Handles BtnKatmanAyarlari.Click
        ' The layer manager dialog gets the shared layer manager and this form. Using disposes the
        ' dialog once the modal call returns.
        Using lm As New LayerManagerForm(LayerManagerRef, Me)
            lm.ShowDialog(Me)
        End Using

        ' Yeni/silinen/yeniden adlandırılan katmanları UI'da güncelle
        RefreshLayerComboBox()
        ' The state is saved and the canvas redrawn every time the dialog closes, whether or not
        ' anything was changed in it.
        SaveState()
        PanelCanvas.Invalidate()
    End Sub

    ''' <summary>
    ''' Only the command name is set here. Clicks on the canvas are then routed by that name.
    ''' </summary>
    Private Sub BtnMTEXT_Click(sender As Object, e As EventArgs) Handles BtnMTEXT.Click
        ' 1. Mevcut çizim komutunu 'mtext' olarak ayarla
        SetCurrentCommand("mtext")
    End Sub


    Private Sub PointToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles PointToolStripMenuItem.Click

        ' This menu item and BtnPoint both start the same "point" command.
        SetCurrentCommand("point")

    End Sub

    ''' <summary>
    ''' Point komutu tıklama işleyicisi.
    ''' Tek tıkla nokta nesnesi oluşturur ve çizime ekler.
    ''' </summary>
    Private Sub HandlePointClick(worldPoint As PointF)
        ' The point starts on the active layer with ByLayer colour and line type.
        Dim pointEnt As New PointEntity(worldPoint) With {
            .Layer = LayerManagerRef.AktifKatman.Name,
            .Color = "ByLayer",
            .LineType = "ByLayer"
        }
        ' ApplyActiveDrawingProperties runs after the initializer, so any values it assigns
        ' replace the ByLayer defaults.
        ApplyActiveDrawingProperties(pointEnt)
        Entities.Add(pointEnt)

        ' Every path in this file that adds entities or reorders the list calls
        ' MarkSpatialGridDirty after changing Entities. Edits that only change dimension text do
        ' not.
        SaveState()
        MarkSpatialGridDirty()
        PanelCanvas.Invalidate()
        ' F2 formats with two decimals in the current culture, so (3.14159, 2) shows as "3.14,
        ' 2.00" under a dot-decimal culture.
        KomutAdiToolStripStatusLabel1.Text = $"Nokta eklendi: {worldPoint.X:F2}, {worldPoint.Y:F2}"
    End Sub

    ''' <summary>
    ''' PointButton (ToolStripButton) tıklama olayı.
    ''' </summary>
    Private Sub BtnPoint_Click(sender As Object, e As EventArgs) Handles BtnPoint.Click
        ' Same command as the Point menu item.
        SetCurrentCommand("point")
    End Sub

    Private Sub StartBoundaryCommand(Optional includeInner As Boolean = False)
        ' With an empty or missing entity list the method returns before any command state is
        ' touched, so the previous command stays as it was.
        If Entities Is Nothing OrElse Entities.Count = 0 Then
            KomutAdiToolStripStatusLabel1.Text = "Boundary - Çizimde nesne yok"
            Return
        End If

        ' The flag is stored in a field because HandleBoundaryClick reads it later, when the user
        ' clicks inside an area.
        _boundaryIncludeInner = includeInner
        SetCurrentCommand("boundary")
        ' Drawing, editing and preview state are cleared so nothing left over from an earlier
        ' command shows while the user picks an area.
        IsDrawing = False
        IsEditing = False
        PreviewEntity = Nothing
        PanelCanvas.Cursor = Cursors.Cross
        PanelCanvas.Focus()
        PanelCanvas.Invalidate()

        ' The suffix only appears when inner areas are included. It changes the prompt text, not
        ' the behaviour.
        Dim modeText As String = If(includeInner, " (iç alanlar dahil)", "")
        KomutAdiToolStripStatusLabel1.Text = $"Boundary{modeText} - Kapalı alanın İÇİNE tıklayın (ESC: İptal)"
    End Sub

    Private Sub HandleBoundaryClick(worldPoint As PointF)
        ' BoundaryDetector kullanarak kapalı alan tespit et
        ' Not: Şu anki BoundaryDetector yüzeyel kesişimleri tespit ediyor.
        ' Eğer sadece nesnelerin üzerine tek tıkla alan oluşturulmak istenirse, 
        ' tıklanan noktanın hangi nesnenin içinde olduğu kontrol edilmelidir.

        Dim tolerance As Single = 0.01F ' Çok daha hassas (hata payı azaltıldı)
        ' Tolerance is in world units and is passed straight to the detector along with the stored
        ' inner-area flag.
        Dim boundaries = BoundaryDetector.FindClosedBoundariesAtPoint(Entities, worldPoint, _boundaryIncludeInner, tolerance, Nothing)

        ' When nothing is found the command stays active and ResetCommand is not called, so the
        ' next click tries again at a new point.
        If boundaries Is Nothing OrElse boundaries.Count = 0 Then
            KomutAdiToolStripStatusLabel1.Text = "Boundary - Kapalı alan bulunamadı. (Kesişimlerde kopukluk olabilir)"
            ' Command iptal etme, kullanıcı farklı yerden tıklamak isteyebilir.
            Return
        End If

        ' Her alan için bir Polyline oluştur
        Dim createdCount As Integer = 0

        ' Each returned point list becomes its own closed polyline. Lists with fewer than three
        ' points are skipped.
        For Each boundaryPoints In boundaries

            ' Nokta sayısı kontrolü (Üçgen en az 3)
            If boundaryPoints Is Nothing OrElse boundaryPoints.Count < 3 Then Continue For

            ' İlk ve son noktayı temizle (Polyline genellikle kapalı tutulabilir ya da noktalar tekil bırakılır)
            If boundaryPoints.Count >= 2 AndAlso CalculateDistance(boundaryPoints(0), boundaryPoints(boundaryPoints.Count - 1)) < 0.001F Then
                ' A closing vertex within 0.001 of the first one is dropped because closure comes
                ' from IsClosed. For example, a square returned as five points with p4 = p0
                ' becomes four vertices. This edits the list returned by the detector in place.
                boundaryPoints.RemoveAt(boundaryPoints.Count - 1)
            End If

            ' PolylineEntity oluştur ve kapalılığı zorla aç
            Dim polyline As New PolylineEntity(boundaryPoints, False) With {
                .Layer = LayerManagerRef.AktifKatman.Name,
                .Color = currentDrawingColor,
                .LineType = currentDrawingLineType,
                .LineWeight = currentDrawingLineWeight,
                .IsClosed = True
            }
            ' IsClosed is set again after ApplyActiveDrawingProperties, so the polyline ends up
            ' closed whatever that call assigns. The bounds cache is invalidated because the
            ' properties changed after construction.
            ApplyActiveDrawingProperties(polyline)
            polyline.IsClosed = True
            polyline.InvalidateBoundsCache()
            Entities.Add(polyline)
            createdCount += 1
        Next

        ' State is saved and the grid marked dirty only when at least one polyline was added.
        If createdCount > 0 Then
            SaveState()
            MarkSpatialGridDirty()
            PanelCanvas.Invalidate()
            KomutAdiToolStripStatusLabel1.Text = $"Boundary - {createdCount} kapalı alan oluşturuldu"
        Else
            KomutAdiToolStripStatusLabel1.Text = "Boundary - Geçerli alan oluşturulamadı"
        End If

        ' Unlike the not-found case, any click that returned boundaries ends the command, even if
        ' every list was too short to use.
        ResetCommand()
    End Sub

    ''' <summary>
    ''' Boundary menu item tıklama olayı
    ''' </summary>
    Private Sub BoundryToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles BoundryToolStripMenuItem.Click
        ' From the menu, the command runs without inner areas (includeInner defaults to False).
        StartBoundaryCommand()
    End Sub

    ''' <summary>
    ''' İki nokta arasındaki mesafeyi hesaplar
    ''' </summary>
    Private Function BoundaryDiagnosticsDistance(p1 As PointF, p2 As PointF) As Single
        ' Euclidean distance. For example, (0,0) to (3,4) gives 5. The sum is computed in Single
        ' and the square root in Double.
        Dim dx As Single = p2.X - p1.X
        Dim dy As Single = p2.Y - p1.Y
        Return CSng(Math.Sqrt(dx * dx + dy * dy))
    End Function

    ''' <summary>
    ''' Seçili nesneyi bir öne taşır (Z-order)
    ''' </summary>
    Private Sub BringForward()
        ' All four z-order methods act only on the first selected entity. Position in Entities is
        ' drawing order, and the end of the list is the front, as BringToFront shows by appending.
        If _selectionManager Is Nothing OrElse _selectionManager.Count = 0 Then Return

        Dim ent = _selectionManager.Selected(0)
        Dim index = Entities.IndexOf(ent)

        ' Nothing happens for an entity that is already last or not in the list (index -1). For
        ' example, index 2 of 5 moves to 3, swapping with the next entity.
        If index >= 0 AndAlso index < Entities.Count - 1 Then
            Entities.RemoveAt(index)
            Entities.Insert(index + 1, ent)
            MarkSpatialGridDirty()
            PanelCanvas.Invalidate()
            KomutAdiToolStripStatusLabel1.Text = "Nesne bir adım öne getirildi"
        End If
    End Sub

    ''' <summary>
    ''' Seçili nesneyi bir geriye gönderir (Z-order)
    ''' </summary>
    Private Sub SendBackward()
        If _selectionManager Is Nothing OrElse _selectionManager.Count = 0 Then Return

        Dim ent = _selectionManager.Selected(0)
        Dim index = Entities.IndexOf(ent)

        ' index > 0 rules out both the first position and an entity missing from the list.
        If index > 0 Then
            Entities.RemoveAt(index)
            Entities.Insert(index - 1, ent)
            MarkSpatialGridDirty()
            PanelCanvas.Invalidate()
            KomutAdiToolStripStatusLabel1.Text = "Nesne bir adım geriye gönderildi"
        End If
    End Sub

    ''' <summary>
    ''' Seçili nesneyi en öne getirir (Z-order)
    ''' </summary>
    Private Sub BringToFront()
        If _selectionManager Is Nothing OrElse _selectionManager.Count = 0 Then Return

        Dim ent = _selectionManager.Selected(0)
        Dim index = Entities.IndexOf(ent)

        If index >= 0 AndAlso index < Entities.Count - 1 Then
            Entities.RemoveAt(index)
            ' Add places the entity at the end of the list, which is the frontmost drawing
            ' position.
            Entities.Add(ent)
            MarkSpatialGridDirty()
            PanelCanvas.Invalidate()
            KomutAdiToolStripStatusLabel1.Text = "Nesne en öne getirildi"
        End If
    End Sub

    ''' <summary>
    ''' Seçili nesneyi en geriye gönderir (Z-order)
    ''' </summary>
    Private Sub SendToBack()
        If _selectionManager Is Nothing OrElse _selectionManager.Count = 0 Then Return

        Dim ent = _selectionManager.Selected(0)
        Dim index = Entities.IndexOf(ent)

        If index > 0 Then
            Entities.RemoveAt(index)
            ' Insert at 0 makes the entity the first one drawn, so every other entity draws over
            ' it.
            Entities.Insert(0, ent)
            MarkSpatialGridDirty()
            PanelCanvas.Invalidate()
            KomutAdiToolStripStatusLabel1.Text = "Nesne en alta gönderildi"
        End If
    End Sub



    ''' <summary>
    ''' AutoCAD uyumlu sağ tık bağlam menüsü gösterir.
    ''' Seçili nesnelere göre dinamik içerik sunar.
    ''' </summary>
    ''' <param name="screenPoint">Menünün görüntüleneceği ekran koordinatı</param>
    Private Sub ShowContextMenu(screenPoint As Point)
        ' Seçimi kontrol et
        If _selectionManager Is Nothing OrElse _selectionManager.Count = 0 Then
            ' With no selection, no menu is shown.
            Return
        End If

        Dim hasSingleEntity As Boolean = (_selectionManager.Count = 1)
        ' singleEntity is Nothing when more than one entity is selected. TypeOf on Nothing is
        ' False, so the dimension items only appear for a single selected dimension.
        Dim singleEntity As Entity = If(hasSingleEntity, _selectionManager.Selected(0), Nothing)
        ' Ölçü nesnesi mi kontrol et (LinearDimensionEntity, AlignedDimensionEntity, AngularDimensionEntity)
        Dim isDimension As Boolean = TypeOf singleEntity Is LinearDimensionEntity OrElse
                                      TypeOf singleEntity Is AlignedDimensionEntity OrElse
                                      TypeOf singleEntity Is AngularDimensionEntity

        ' Ana bağlam menüsü oluştur
        Dim contextMenu As New ContextMenuStrip()
        ' A new menu and fonts are created on each right-click and released by the Closed handler
        ' below.
        Dim menuFont As New Font("Segoe UI", 9.5F)
        Dim boldFont As Font = Nothing

        ' Font ayarla
        contextMenu.Font = menuFont

        ' Menü kapandıktan sonra menüyü ve yazı tiplerini serbest bırak
        AddHandler contextMenu.Closed,
            Sub(s, ev)
                ' BeginInvoke delays disposal to a later message, so the menu and fonts are not
                ' disposed while the Closed event is still being raised.
                Me.BeginInvoke(New Action(Sub()
                                              contextMenu.Dispose()
                                              menuFont.Dispose()
                                              ' The lambda reads the boldFont variable itself, so
                                              ' it sees the font assigned later in the dimension
                                              ' branch.
                                              If boldFont IsNot Nothing Then boldFont.Dispose()
                                          End Sub))
            End Sub

        ' --- DİNAMİK MENÜ ---

        ' Ölçü nesnesi ise "Ölçü Yazısı Düzenle" seçeneği
        If isDimension Then
            Dim dimEditItem As New ToolStripMenuItem("Ölçü Yazısı Düzenle...")
            ' The bold font is created only when the dimension items are added. Otherwise it stays
            ' Nothing and is skipped at disposal.
            boldFont = New Font(menuFont, FontStyle.Bold)
            dimEditItem.Font = boldFont
            dimEditItem.ForeColor = Color.DarkBlue
            ' The lambda holds the entity as it was when the menu was built, not the selection at
            ' the time of the click.
            AddHandler dimEditItem.Click, Sub(s, ev) EditDimensionTextDirect(singleEntity)
            contextMenu.Items.Add(dimEditItem)

            ' Ölçü Yazısı Taşı
            Dim dimTextMoveItem As New ToolStripMenuItem("Ölçü Yazısı Taşı")
            AddHandler dimTextMoveItem.Click,
                Sub(s, ev)
                    ' Only the edit mode, cursor and prompt are set here. Picking and dragging the
                    ' text happens in the canvas mouse handlers.
                    _currentEditMode = EditMode.DimTextMove
                    PanelCanvas.Cursor = Cursors.Cross
                    KomutAdiToolStripStatusLabel1.Text = "Ölçü yazısını tutmak için yazının üzerine tıklayın (ESC: İptal)"
                    PanelCanvas.Invalidate()
                End Sub
            contextMenu.Items.Add(dimTextMoveItem)

            ' Konumunu sıfırla — yalnızca izin veriliyorsa göster

            If _dimTextEditor.ResetTextPositionAllowed(singleEntity) Then
                Dim resetItem As New ToolStripMenuItem("Konumu Sıfırla")
                ' This handler reads the selection again when clicked instead of using
                ' singleEntity.
                AddHandler resetItem.Click, AddressOf ResetDimensionTextPosition_Click
                contextMenu.Items.Add(resetItem)
            End If

            ' Ayırıcı
            contextMenu.Items.Add(New ToolStripSeparator())
        End If

        ' Taşı (Move)
        Dim moveItem As New ToolStripMenuItem("Taşı (Move)")
        ' Move, rotate and copy-base are offered for any number of selected entities.
        AddHandler moveItem.Click, Sub(ss, ev) StartMoveCommand()
        contextMenu.Items.Add(moveItem)

        ' Döndür (Rotate)
        Dim rotateItem As New ToolStripMenuItem("Döndür (Rotate)")
        AddHandler rotateItem.Click, Sub(ss, ev) StartRotateCommand()
        contextMenu.Items.Add(rotateItem)

        ' Kopyala - Base (CopyBase)
        Dim copyBaseItem As New ToolStripMenuItem("Kopyala - Base (CopyBase)")
        AddHandler copyBaseItem.Click, Sub(ss, ev) StartCopyBaseCommand()
        contextMenu.Items.Add(copyBaseItem)

        ' Ayırıcı
        contextMenu.Items.Add(New ToolStripSeparator())

        ' Z-Sıra Menüleri
        Dim bringTopItem As New ToolStripMenuItem("En Öne Getir")
        AddHandler bringTopItem.Click, Sub(ss, ev) BringToFront()
        ' The z-order items are disabled unless exactly one entity is selected, because those
        ' methods only act on Selected(0).
        bringTopItem.Enabled = hasSingleEntity
        contextMenu.Items.Add(bringTopItem)

        Dim bringForwardItem As New ToolStripMenuItem("Bir Öne Getir")
        AddHandler bringForwardItem.Click, Sub(ss, ev) BringForward()
        bringForwardItem.Enabled = hasSingleEntity
        contextMenu.Items.Add(bringForwardItem)

        Dim sendBackwardItem As New ToolStripMenuItem("Bir Alta Gönder")
        AddHandler sendBackwardItem.Click, Sub(ss, ev) SendBackward()
        sendBackwardItem.Enabled = hasSingleEntity
        contextMenu.Items.Add(sendBackwardItem)

        Dim sendBottomItem As New ToolStripMenuItem("En Alta Gönder")
        AddHandler sendBottomItem.Click, Sub(ss, ev) SendToBack()
        sendBottomItem.Enabled = hasSingleEntity
        contextMenu.Items.Add(sendBottomItem)

        ' Ayırıcı
        contextMenu.Items.Add(New ToolStripSeparator())

        ' Sil (Erase)
        Dim deleteItem As New ToolStripMenuItem("Sil (Erase)")
        ' Delete works on the whole selection. The menu is then shown at screenPoint, which is
        ' taken as a position relative to PanelCanvas.
        deleteItem.ForeColor = Color.Red
        AddHandler deleteItem.Click, Sub(ss, ev) DeleteSelectedEntities()
        contextMenu.Items.Add(deleteItem)

        ' Menü göster
        contextMenu.Show(PanelCanvas, screenPoint)
    End Sub

    Private Sub EditDimensionTextDirect(dimEnt As Entity)
        ' Returns at once when given Nothing.
        If dimEnt Is Nothing Then Return

        ' Mevcut metin override'ı al (varsa)
        Dim currentOverride As String = _dimTextEditor.GetTextOverride(dimEnt)

        ' Otomatik değer
        Dim autoValue As String = _dimTextEditor.GetAutoText(dimEnt)

        ' Birim
        Dim unitAbbr As String = If(TypeOf dimEnt Is AngularDimensionEntity, "°", GetUnitAbbreviation())

        ' Kullanıcıya mevcut metni göster/düzenlet
        Dim prompt As String = "Ölçü yazısını düzenleyin:" & vbCrLf & vbCrLf &
                               "Otomatik değer: " & autoValue & " " & unitAbbr & vbCrLf &
                               "Otomatik değere dönmek için BOŞ bırakın." & vbCrLf & vbCrLf &
                               "<> = ölçülen değer (örn: 'L=<>' → 'L=" & autoValue & "')"

        ' The box is prefilled with the current override. The prompt shows the automatic value
        ' with its unit: the degree sign for angular dimensions, otherwise the drawing unit
        ' abbreviation.
        Dim userInput As String = InputBox(prompt, "Ölçü Yazısı Düzenle", currentOverride)

        ' InputBox returns an empty string for both Cancel and empty input, so clearing an
        ' existing override is confirmed first. A confirmed empty string goes on to clear it.
        If userInput Is Nothing Then Return
        ' The confirmation only appears when an override exists. If there was none, an empty
        ' answer goes straight to normalisation. Answering No keeps the current text.
        If userInput.Length = 0 AndAlso Not String.IsNullOrEmpty(currentOverride) AndAlso
           MessageBox.Show("Ölçü yazısı otomatik değere döndürülsün mü?", "Ölçü Yazısı Düzenle",
                           MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then Return

        ' Kullanıcı girişini normalleştir
        Dim newText As String = _dimTextEditor.NormalizeUserInput(userInput)

        ' Metni uygula
        If _dimTextEditor.SetText(dimEnt, newText) Then
            ' The state is saved and the canvas redrawn only when SetText reports success. An
            ' empty normalised text means the automatic value is shown again.
            SaveState()
            PanelCanvas.Invalidate()
            If String.IsNullOrEmpty(newText) Then
                KomutAdiToolStripStatusLabel1.Text = "Ölçü yazısı otomatik değere döndü"
            Else
                KomutAdiToolStripStatusLabel1.Text = "Ölçü yazısı: " & newText
            End If
        End If
    End Sub

    Private Sub ResetDimensionTextPosition_Click(sender As Object, e As EventArgs)
        If _selectionManager.Count <> 1 Then Return
        ' Works only with exactly one selected entity, which is checked again at click time.
        If _dimTextEditor.ResetTextPosition(_selectionManager.Selected(0)) Then
            SaveState()
            PanelCanvas.Invalidate()
            KomutAdiToolStripStatusLabel1.Text = "Ölçü yazısı konumu sıfırlandı"
        End If
    End Sub

    ' --- HIZLI ALAN KOMUTU - Hazır Nesnelerin Üzerine Tıklayınca Alanı Hesaplar ---
    ' Grafik Teorisi kullanılır (iç boşlukları bulur)
    Private Sub HandleFastAreaClick(worldPoint As PointF)
        Dim tolerance As Single = 0.01F ' Yüksek hassasiyet
        ' The net area is computed at the clicked point with a tolerance of 0.01 world units. The
        ' layer manager is passed to the detector as well.
        Dim result = BoundaryDetector.CalculateNetAreaAtPoint(Entities, worldPoint, tolerance, LayerManagerRef)

        ' Without an outer polygon the method returns without ResetCommand, so the command stays
        ' active for another click.
        If result.OuterPolygon Is Nothing Then
            KomutAdiToolStripStatusLabel1.Text = "Hızlı Alan - Tıkladığınız noktada geçerli bir dış sınır bulunamadı."
            Return
        End If

        Dim outerArea As Double = result.OuterArea
        Dim innerArea As Double = result.InnerArea
        Dim netAreaUnits As Double = result.NetArea
        ' A missing InnerFaces list counts as zero holes.
        Dim innerCount As Integer = If(result.InnerFaces IsNot Nothing, result.InnerFaces.Count, 0)

        Dim unitAbbr As String = GetUnitAbbreviation()
        ' The area unit is the length abbreviation plus "2", for example "m" becomes "m2".
        Dim areaUnitName As String = $"{unitAbbr}2"

        ' N2 adds group separators in the current culture, for example 1234.5 shows as "1,234.50"
        ' under en-US.
        Dim msg As String = $"Net Alan: {netAreaUnits:N2} {areaUnitName}{vbCrLf}" &
                            $"----------------------------{vbCrLf}" &
                            $"Dış Sınır: {outerArea:N2} {areaUnitName}{vbCrLf}" &
                            $"İç Boşluklar: {innerArea:N2} {areaUnitName} ({innerCount} adet)"

        ' Komut çubuğunda da özet ver
        KomutAdiToolStripStatusLabel1.Text = $"Net Alan: {netAreaUnits:N2} {areaUnitName}"

        ' Kullanıcıya bir pencere göster
        MessageBox.Show(msg, "Hızlı Alan Hesabı (Graf Yöntemi)", MessageBoxButtons.OK, MessageBoxIcon.Information)

        ' The command ends only after the modal result box is closed.
        ResetCommand()
        PanelCanvas.Invalidate()
    End Sub

    ''' <summary>
    ''' Opens the command-usage help form as a modal dialog.
    ''' </summary>
    Private Sub KomutKullanımİpuçarıToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles KomutKullanımİpuçarıToolStripMenuItem.Click
        KomutKullanimYardim.ShowDialog()
    End Sub

    Private Function TryParseDeltaInput(input As String, ByRef outDx As Single, ByRef outDy As Single) As Boolean
        ' The outputs are zeroed first, so every False return leaves (0,0).
        outDx = 0
        outDy = 0

        ' A leading "@" is stripped, so "@10,5" and "10,5" give the same result.
        If String.IsNullOrWhiteSpace(input) Then Return False

        Dim value = input.Trim()

        ' @ prefix'i kaldır (AutoCAD rölatif_koordinat formatı)
        If value.StartsWith("@") Then value = value.Substring(1).Trim()

        ' An input of "@" alone ends up empty here and is rejected.
        If String.IsNullOrEmpty(value) Then Return False

        ' Numbers are parsed with the invariant culture. In polar form a comma inside a number is
        ' read as a decimal point, so "2,5<30" means length 2.5.
        Dim inv = Globalization.CultureInfo.InvariantCulture

        ' Polar format: "5<30"
        If value.Contains("<") Then
            ' Exactly one "<" is allowed, so "5<30<2" is rejected.
            Dim parts = value.Split({"<"c}, StringSplitOptions.None)
            If parts.Length <> 2 Then Return False

            Dim lengthVal As Single
            If Not Single.TryParse(parts(0).Trim().Replace(","c, "."c), Globalization.NumberStyles.Float, inv, lengthVal) Then Return False

            Dim angleVal As Single
            If Not Single.TryParse(parts(1).Trim().Replace(","c, "."c), Globalization.NumberStyles.Float, inv, angleVal) Then Return False

            ' Polar to Cartesian
            Dim radAngle As Double = angleVal * Math.PI / 180.0
            ' The angle is in degrees, counter-clockwise from +X. For example, "10<30" gives ΔX
            ' 8.660 and ΔY 5.000.
            outDx = lengthVal * CSng(Math.Cos(radAngle))
            outDy = lengthVal * CSng(Math.Sin(radAngle))
            Return True
        End If

        ' Cartesian format: "10.5,20.3"
        Dim coords = value.Split(New Char() {","c, " "c, ";"c}, StringSplitOptions.RemoveEmptyEntries)
        ' Comma, space or semicolon split the two values, and empty pieces are dropped. So "10 5"
        ' and "10;5" work, while "1,2,3" is rejected.
        If coords.Length <> 2 Then Return False

        Dim x As Single
        If Not Single.TryParse(coords(0).Trim().Replace(","c, "."c), Globalization.NumberStyles.Float, inv, x) Then Return False

        Dim y As Single
        If Not Single.TryParse(coords(1).Trim().Replace(","c, "."c), Globalization.NumberStyles.Float, inv, y) Then Return False

        ' Cartesian input is used as it stands, as a relative offset.
        outDx = x
        outDy = y
        Return True
    End Function

    Private Function TryApplyDeltaInput(input As String) As Boolean
        ' Returns True when the input was consumed, either applied or answered with a message.
        ' Returns False when the current command, or its stage, does not take typed offsets. The
        ' command name is compared in lower case.
        Select Case CurrentCommand.ToLower()
            Case "move"
                ' PointF.Empty equals (0,0), so a move base point exactly at the origin also
                ' counts as not set.
                If IsEditing AndAlso EditBasePoint <> PointF.Empty Then
                    Dim dx As Single, dy As Single
                    If TryParseDeltaInput(input, dx, dy) Then
                        ' An offset under 0.0001 on both axes is refused but still consumed, so
                        ' the command stays active.
                        If Math.Abs(dx) < 0.0001F AndAlso Math.Abs(dy) < 0.0001F Then
                            KomutAdiToolStripStatusLabel1.Text = "Taşıma - Delta 0 olamaz"
                            Return True
                        End If
                        ' The entities are moved before editing and preview state are cleared.
                        ' State is saved before ResetCommand, and the status text is written after
                        ' it.
                        MoveEntities(dx, dy)
                        IsEditing = False
                        PreviewEntity = Nothing
                        SaveState()
                        ResetCommand()
                        KomutAdiToolStripStatusLabel1.Text = $"Taşıma tamamlandı - ΔX: {dx:F3}, ΔY: {dy:F3}"
                        PanelCanvas.Invalidate()
                        Return True
                    End If
                    ' Text that does not parse is still consumed, and a format hint is shown.
                    KomutAdiToolStripStatusLabel1.Text = "Taşıma - Format: '5,3' (ΔX,ΔY) veya '5<30' (uzunluk<açı)"
                    Return True
                End If

            Case "copybase"
                ' Typed offsets apply only in copy-base stage 3, once a base point has been set.
                If copyBaseStage = 3 AndAlso copyBasePoint <> PointF.Empty Then
                    Dim dx As Single, dy As Single
                    If TryParseDeltaInput(input, dx, dy) Then
                        If Math.Abs(dx) < 0.0001F AndAlso Math.Abs(dy) < 0.0001F Then
                            KomutAdiToolStripStatusLabel1.Text = "Kopyala (base) - Delta 0 olamaz"
                            Return True
                        End If
                        ' Kopyaları oluştur

                        Dim copies As New List(Of Entity)
                        For Each srcEnt In copySourceEntities
                            ' The originals stay in place. Each clone is shifted and added, and a
                            ' clone of Nothing is skipped.
                            Dim clone = srcEnt.Clone()
                            If clone Is Nothing Then Continue For
                            MoveEntityForPreview(clone, dx, dy)
                            clone.InvalidateBoundsCache()
                            Entities.Add(clone)
                            copies.Add(clone)
                        Next

                        ' The selection is replaced with the new copies.
                        If _selectionManager IsNot Nothing Then _selectionManager.SetEntities(copies, False)

                        SaveState()
                        MarkSpatialGridDirty()
                        PanelCanvas.Invalidate()
                        KomutAdiToolStripStatusLabel1.Text = $"Kopyala (base) tamamlandı - {copies.Count} nesne (ΔX: {dx:F3}, ΔY: {dy:F3})"
                        ' Both the copy-base state and the general command state are reset.
                        ResetCopyBaseCommand()
                        ResetCommand()
                        Return True
                    End If
                    KomutAdiToolStripStatusLabel1.Text = "Kopyala (base) - Format: '5,3' veya '5<30'"
                    Return True
                End If

            Case "stretch"
                ' Stretch accepts typed offsets only in stage 3 with a base point set.
                If stretchStage = 3 AndAlso stretchBasePoint <> PointF.Empty Then
                    Dim dx As Single, dy As Single
                    If TryParseDeltaInput(input, dx, dy) Then
                        If Math.Abs(dx) < 0.0001F AndAlso Math.Abs(dy) < 0.0001F Then
                            KomutAdiToolStripStatusLabel1.Text = "Esnet - Delta 0 olamaz"
                            Return True
                        End If
                        ' This branch itself calls neither SaveState nor ResetCommand.
                        ApplyStretch(dx, dy)
                        Return True
                    End If
                    KomutAdiToolStripStatusLabel1.Text = "Esnet - Format: '5,3' veya '5<30'"
                    Return True
                End If
        End Select

        ' Reached when the command is not move, copybase or stretch, or when its stage check
        ' fails. For example, "move" with IsEditing False falls out of the Select.
        Return False
    End Function

    Private Sub ChkBxLWTONOFF_CheckedChanged(sender As Object, e As EventArgs) Handles ChkBxLWTONOFF.CheckedChanged

        ' The flag is stored in a field and the panel is repainted so the new line-weight setting
        ' takes effect.
        _lwtDisplayEnabled = ChkBxLWTONOFF.Checked

        ' Geri bildirim
        If _lwtDisplayEnabled Then
            KomutAdiToolStripStatusLabel1.Text = "LWT: AÇIK — Kalem kalınlıkları görünür"
        Else
            KomutAdiToolStripStatusLabel1.Text = "LWT: KAPALI — Tüm çizgiler ince görünür"
        End If

        ' Canvas'ı yeniden çiz (LWT görselleştirmesi için)
        If PanelCanvas IsNot Nothing Then
            ' The Nothing check guards the case where this handler runs before the panel exists.
            PanelCanvas.Invalidate()
        End If
    End Sub

    ''' <summary>
    ''' Ölçü stili combobox seçimi değiştirildiğinde DimensionStyleManager'a aktif stili bildirir.
    ''' Yeni değerlerin birim bilgisi birim sistemi ile senkronize edilir.
    ''' </summary>
    Private Sub Cmbx_DimStyles_SelectionChangeCommitted(sender As Object, e As EventArgs) Handles Cmbx_DimStyles.SelectionChangeCommitted
        ' SelectionChangeCommitted is raised only for user choices, not for the programmatic
        ' SelectedItem changes in RefreshDimStylesComboBox.
        Dim selected As DimensionStyle = TryCast(Cmbx_DimStyles.SelectedItem, DimensionStyle)
        If selected Is Nothing Then Return

        DimensionStyleManager.Instance.ActiveStyle = selected

        ' Seçilen stilin değerlerini aktif birime dönüştürerek statusbar'da göster
        Dim displayTextHeight As Single = ConvertFromMeters(selected.TextHeightM, currentUnits)
        Dim displayArrowSize As Single = ConvertFromMeters(selected.ArrowSizeM, currentUnits)
        Dim unitAbbr As String = GetUnitAbbreviation()
        Dim fmt As String = If(unitAbbr = "m", "F4", "F2")

        ' The invariant culture always uses a dot as the decimal separator.
        KomutAdiToolStripStatusLabel1.Text = $"Ölçü Stili: {selected.Name} | " &
            $"Yazı: {displayTextHeight.ToString(fmt, System.Globalization.CultureInfo.InvariantCulture)} {unitAbbr} | " &
            $"Ok: {displayArrowSize.ToString(fmt, System.Globalization.CultureInfo.InvariantCulture)} {unitAbbr} | " &
            $"Ölçek Çarpanı: {selected.Scale.ToString("F2", System.Globalization.CultureInfo.InvariantCulture)}"
    End Sub

    ''' <summary>
    ''' Combobox'ı DimensionStyleManager.Styles listesiyle senkronize eder.
    ''' Aktif stili seçili durumda tutar.
    ''' </summary>
    Private Sub RefreshDimStylesComboBox()
        If Cmbx_DimStyles Is Nothing Then Return

        ' BeginUpdate and EndUpdate sit in Try/Finally, so the combo box starts redrawing again
        ' even if filling it throws.
        Cmbx_DimStyles.BeginUpdate()
        Try
            Cmbx_DimStyles.Items.Clear()

            For Each style As DimensionStyle In DimensionStyleManager.Instance.Styles
                Cmbx_DimStyles.Items.Add(style)
            Next

            ' Each item is a DimensionStyle object shown by its Name property.
            Cmbx_DimStyles.DisplayMember = "Name"

            ' Aktif stili geri seç
            Dim activeSty As DimensionStyle = DimensionStyleManager.Instance.ActiveStyle
            If activeSty IsNot Nothing Then
                For Each item As Object In Cmbx_DimStyles.Items
                    ' Items are matched by Name rather than by reference, and the first match
                    ' wins. If no name matches, nothing is selected.
                    If TypeOf item Is DimensionStyle AndAlso DirectCast(item, DimensionStyle).Name = activeSty.Name Then
                        Cmbx_DimStyles.SelectedItem = item
                        Exit For
                    End If
                Next
            ElseIf Cmbx_DimStyles.Items.Count > 0 Then
                ' With no active style the first item is selected. That does not raise
                ' SelectionChangeCommitted, so ActiveStyle stays Nothing.
                Cmbx_DimStyles.SelectedIndex = 0
            End If
        Finally
            Cmbx_DimStyles.EndUpdate()
        End Try
    End Sub

    ''' <summary>
    ''' Dosya menüsü: Kaydet
    ''' </summary>
    Private Sub KaydetToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles KaydetToolStripMenuItem.Click
        ' Passes the call to the keyboard shortcut's save handler with the same sender and
        ' arguments.
        KaydetKisayolu_Click(sender, e)
    End Sub

    ''' <summary>
    ''' Dosya menüsü: Farklı Kaydet
    ''' </summary>
    Private Sub FarkliKaydetToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles FarkliKaydetToolStripMenuItem.Click
        ' Passes the call to the save-as shortcut handler in the same way.
        FarkliKaydetKisayolu_Click(sender, e)
    End Sub

End Class
