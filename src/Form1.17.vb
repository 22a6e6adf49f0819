Imports System.Collections.Generic
Imports System.Collections.Concurrent
Imports System.Linq
Imports System.Text
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports System.Drawing.Printing
Imports System.Drawing
Imports System.Text.Json
Imports System.Diagnostics
Imports System.Security.Cryptography
Imports System.IO
Partial Public Class Form1
    Inherits Form

    Private Sub TogglePropertiesPanel()
        ' PropertiesForm global değişken olduğundan Nothing kontrolü yeterli olacaktır.
        If propertiesForm Is Nothing OrElse propertiesForm.IsDisposed Then
            ' With no live panel this path still requires a selection, otherwise only the message
            ' is shown.
            ShowPropertiesPanel()
        Else
            If propertiesForm.Visible Then
                propertiesForm.Hide()
            Else
                ' Re-shows the panel as it was last filled; it is not refilled from the current
                ' selection.
                propertiesForm.Show()
                propertiesForm.BringToFront()
            End If
        End If
    End Sub
    Public Sub ShowPropertiesPanel()
        ' With nothing selected the panel is neither created nor updated.
        If SelectedEntities.Count = 0 Then
            MessageBox.Show("Özelliklerini görüntülemek için bir nesne seçin.", "Bilgi", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        ' Yeni bir Properties Panel oluştur ve formu göster
        If propertiesForm Is Nothing OrElse propertiesForm.IsDisposed Then
            ' The panel receives the current selection list when it is created; a live panel is
            ' refilled through UpdateProperties instead.
            propertiesForm = New PropertiesForm(SelectedEntities)
            ' With an owner, the panel stays above the main window and minimizes with it.
            propertiesForm.Owner = Me
            AddHandler propertiesForm.FormClosed, AddressOf PropertiesForm_Closed
        Else
            propertiesForm.UpdateProperties(SelectedEntities)
        End If

        propertiesForm.Show()
        propertiesForm.BringToFront()
    End Sub

    Private Sub PropertiesForm_Closed(sender As Object, e As FormClosedEventArgs)
        ' Clearing the reference makes the next request build a fresh panel instead of touching a
        ' disposed one.
        propertiesForm = Nothing ' Form kapandığında nesneyi serbest bırak
    End Sub

    Private Sub PropertiesToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles PropertiesToolStripMenuItem.Click
        ShowPropertiesPanel()
    End Sub

    Private Sub PerformOffset(clickPoint As PointF)
        If _selectionManager Is Nothing OrElse _selectionManager.Count = 0 Then
            KomutAdiToolStripStatusLabel1.Text = "Offset - Önce bir nesne seçin"
            Return
        End If

        ' Only the first selected entity is offset, even when several are selected.
        Dim selectedEntity As Entity = _selectionManager.Selected(0)
        If selectedEntity Is Nothing Then Return

        Dim distance As Single = GetOffsetDistanceFromUser()

        ' Cancel comes back as -1, so this single test rejects cancel, zero and negative input
        ' alike.
        If distance <= 0 Then
            KomutAdiToolStripStatusLabel1.Text = "Offset - Geçersiz mesafe"
            Return
        End If

        ' Kilitli bir uzunluk varsa onu kullan
        If lockedLength.HasValue Then
            ' A locked length replaces the typed value, but the prompt still runs first and a
            ' cancel or non-positive entry aborts before the lock is applied.
            distance = lockedLength.Value
        End If

        ' Offset yönünü belirle (tıklanan nokta nesnenin hangi tarafında ise)
        Dim offsetDirection As String = DetermineOffsetDirection(selectedEntity, clickPoint)

        ' Offset işlemini gerçekleştir
        Dim offsetEntity As Entity = OffsetOperation.OffsetEntity(selectedEntity, distance, offsetDirection)

        ' A Nothing result leaves the drawing, the undo history and the last used distance
        ' unchanged.
        If offsetEntity IsNot Nothing Then
            ' Yeni nesneyi ekle
            Entities.Add(offsetEntity)

            ' Undo/Redo işlemleri için durumu kaydet
            SaveState()

            ' Çizimi yenile
            PanelCanvas.Invalidate()

            ' Status bar güncelle
            KomutAdiToolStripStatusLabel1.Text = $"Offset tamamlandı - Mesafe: {distance}, Yön: {offsetDirection}"

            ' Son kullanılan değeri kaydet
            lastOffsetDistance = distance
        Else
            KomutAdiToolStripStatusLabel1.Text = "Offset başarısız - Geçersiz mesafe veya nesne"
        End If
    End Sub

    Private Function GetOffsetDistanceFromUser() As Single
        Dim distance As Single = PromptLengthFromUser("Offset mesafesini girin", lastOffsetDistance)

        ' Eğer kullanıcı iptal ettiyse -1 döndür
        If Single.IsNaN(distance) Then
            Return -1 ' İptal edildi
        End If

        Return distance
    End Function
    Private Sub InitializeMeterCoordinateSystem()
        ' Grid üzerinde (0,0) noktası sol-alt köşeye gelecek şekilde offset ayarla
        panOffset = New PointF(0, PanelCanvas.Height) ' Y yönünde yukarı sıfırla
        currentUnits = DrawingUnits.Meters
        BirimsecComboBox.SelectedItem = "Meters" ' UI güncelleme
        PanelCanvas.Invalidate() ' Grid yeniden çizildi
    End Sub
    Private Sub InitializeCustomControls()
        ' Layer Kontrolü
        LayerComboBox = New LayerComboBoxControl() With {
            .Location = New Point(8, 40),
            .Size = New Size(290, 36),
            .LayerManager = LayerManagerRef
        }
        Controls.Add(LayerComboBox)
        LayerRenkComboBox1.Visible = True
        LayerCizgiTipComboBox1.Visible = True
        LayerCizgiKalinlikComboBox1.Visible = True
        ' Kontrolleri öne getir
        LayerComboBox.BringToFront()
        LayerComboBox.LoadLayers()
    End Sub

    Private Sub InitializeLayerControls()

        ' Mevcut katman varsa seç
        If LayerManagerRef.AktifKatman IsNot Nothing Then
            LayerComboBox.SelectedItem = LayerManagerRef.AktifKatman
        End If

        ' Property ComboBox'ları senkronize et
        SyncLayerComboBoxWithManager()

    End Sub

    Private Sub LayerComboBox_SelectedIndexChanged(sender As Object, e As EventArgs) Handles LayerComboBox.SelectedIndexChanged
        ' While the control reports suppression, selection changes are ignored, so a programmatic
        ' selection does not reset the active layer or the property combos.
        If LayerComboBox.IsSuppressingLayerChange Then Return

        Dim selectedLayer As Layer = TryCast(LayerComboBox.SelectedItem, Layer)
        If selectedLayer Is Nothing Then Return

        LayerManagerRef.AktifKatman = selectedLayer

        ' Seçim varsa combolar seçime göre, yoksa ByLayer'a göre ayarlanır
        Dim hasSelection As Boolean = _selectionManager IsNot Nothing AndAlso _selectionManager.Count > 0
        If Not hasSelection Then
            ResetDrawingPropertyCombosToByLayer()
        Else
            SyncCombosToSelection()
        End If

        UpdateStatus()
        PanelCanvas.Invalidate()
    End Sub

    Private Sub LayerManager_Click(sender As Object, e As EventArgs) Handles LayerManager.Click
        Using layerForm As New LayerManagerForm(LayerManagerRef, Me)
            ' Layers are re-synced and a state is saved only when the dialog returns OK; cancel
            ' leaves everything as it was.
            If layerForm.ShowDialog() = DialogResult.OK Then
                SyncLayerComboBoxWithManager()
                SaveState()
                PanelCanvas.Invalidate()
            End If
        End Using
    End Sub

    Friend Sub SyncLayerComboBoxWithManager()
        If LayerComboBox Is Nothing Then Exit Sub

        ' Önce 0 katmanı aktif yap
        LayerManagerRef.SortLayersByName()
        ' Layer "0" becomes active only when the active layer is missing or no longer in the list.
        Dim zeroLayer = LayerManagerRef.GetLayerByName("0")
        If zeroLayer IsNot Nothing AndAlso Not LayerManagerRef.TumKatmanlar.Contains(LayerManagerRef.AktifKatman) Then
            LayerManagerRef.AktifKatman = zeroLayer
        End If

        Dim targetLayerName = LayerManagerRef.AktifKatman?.Name
        LayerComboBox.LoadLayers()

        ' Daha sonra hedef katmanı seçmeye çalış
        If Not String.IsNullOrEmpty(targetLayerName) Then
            LayerComboBox.SetSelectedLayerSilently(targetLayerName)
        End If

    End Sub

    Private Sub UpdateOrthoStatus()
        If OrthoToolStripStatusLabel IsNot Nothing Then
            ' Geçici modifier durumunu kontrol et
            Dim isShiftPressed As Boolean = (Control.ModifierKeys And Keys.Shift) = Keys.Shift
            
            ' Efektif Ortho durumunu al (reverse ortho dahil)
            Dim isOrthoActive As Boolean = IsEffectiveOrtho()
            
            ' Temel durum ve geçici değişim durumunu belirle
            If OrthoMode Then
                If isShiftPressed Then
                    ' Temel: AÇIK, Shift basılı: geçici devre dışı
                    OrthoToolStripStatusLabel.Text = "ORTHO: AÇIK (Shift: geçici KAPALI)"
                    OrthoToolStripStatusLabel.ForeColor = Color.Orange
                Else
                    ' Sadece temel: AÇIK
                    OrthoToolStripStatusLabel.Text = "ORTHO: AÇIK"
                    OrthoToolStripStatusLabel.ForeColor = Color.Blue
                End If
            Else
                If isShiftPressed Then
                    ' Temel: KAPALI, Shift basılı: geçici etkin
                    OrthoToolStripStatusLabel.Text = "ORTHO: KAPALI (Shift: geçici AÇIK)"
                    OrthoToolStripStatusLabel.ForeColor = Color.Orange
                Else
                    ' Sadece temel: KAPALI
                    OrthoToolStripStatusLabel.Text = "ORTHO: KAPALI"
                    OrthoToolStripStatusLabel.ForeColor = Color.Gray
                End If
            End If
        End If

        OrthoToolStripStatusLabel.Invalidate()
    End Sub
    Private Sub PanelCanvas_PreviewKeyDown(sender As Object, e As PreviewKeyDownEventArgs) Handles PanelCanvas.PreviewKeyDown
        If e.KeyCode = Keys.F8 Then
            ' Ortho is toggled once, in Form1_KeyDown (KeyPreview). Marking F8 as an input key
            ' keeps it from being handled as a dialog key and lets the panel receive it.
            e.IsInputKey = True
            Return
        End If
    End Sub

    Private Sub CreateDrawingCursor()
        ' 32x32 boyutunda şeffaf bir bitmap oluştur
        Dim bmp As New Bitmap(32, 32)
        Using g As Graphics = Graphics.FromImage(bmp)
            ' Şeffaf arka plan
            g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
            g.Clear(Color.Transparent)

            ' İmleç merkezi ve eksen uzunluğu
            Dim centerX As Integer = 16
            Dim centerY As Integer = 16
            ' With the centre at 16 the arms run from 4 to 28 pixels, inside the 32-pixel bitmap;
            ' the centre box spans 13 to 19.
            Dim crossSize As Integer = 12

            ' X-ekseni çizgisi (Sarı)
            Using axisPen As New Pen(Color.Yellow, 2)
                axisPen.DashStyle = Drawing2D.DashStyle.Dot
                g.DrawLine(axisPen, centerX, centerY, centerX + crossSize, centerY)
            End Using

            ' Y-ekseni çizgisi (Mavi)
            Using axisPen As New Pen(Color.Blue, 2)
                axisPen.DashStyle = Drawing2D.DashStyle.Dot
                g.DrawLine(axisPen, centerX, centerY, centerX, centerY - crossSize) ' Y yukarı
            End Using

            ' -X-ekseni çizgisi (Yeşil)
            Using axisPen As New Pen(Color.Green, 2)
                axisPen.DashStyle = Drawing2D.DashStyle.Dot
                g.DrawLine(axisPen, centerX, centerY, centerX - crossSize, centerY)
            End Using

            ' -Y-ekseni çizgisi (Kırmızı)
            Using axisPen As New Pen(Color.Red, 2)
                axisPen.DashStyle = Drawing2D.DashStyle.Dot
                g.DrawLine(axisPen, centerX, centerY, centerX, centerY + crossSize)
            End Using

            ' Merkezdeki kutu (Siyah)
            Using boxPen As New Pen(Color.Black, 2)
                g.DrawRectangle(boxPen, centerX - 3, centerY - 3, 6, 6)
            End Using
        End Using

        ' İmleci PanelCanvas'a uygula (Mono'nun X11 imleçleri GDI ikon tanıtıcısı alamaz: orada düz artı imleci kullanılır)
        PanelCanvas.Cursor = If(Type.GetType("Mono.Runtime") Is Nothing, New Cursor(bmp.GetHicon()), Cursors.Cross)
    End Sub
    Private Sub CreateCustomCursor()
        ' İmleç bitmap boyutu
        Const cursorSize As Integer = 128

        ' 128x128 boyutunda şeffaf bitmap oluştur
        Dim bmp As New Bitmap(cursorSize, cursorSize)
        Dim customCursor As Cursor

        ' İmleci temsil edecek Bitmap üzerine çiz
        Using g As Graphics = Graphics.FromImage(bmp)
            ' Antialiasing açarak çizgilerde daha yumuşak geçişler elde et
            g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias

            ' Bitmap'i temizle ve şeffaf bir arka plan oluştur
            g.Clear(Color.Transparent)

            ' İmlecin merkez noktasını ve eksen uzunluğunu hesapla
            Dim centerX As Single = cursorSize / 2.0F
            Dim centerY As Single = cursorSize / 2.0F
            ' The arm length equals half the bitmap, so the arms reach the edges at 0 and 128; the
            ' 12-pixel box spans 58 to 70.
            Dim axisLength As Single = cursorSize / 2.0F ' Eksen uzunluğu (merkezden kenara kadar)

            ' Her eksen için ayrı renkte çizgi çiz
            Using penX As New Pen(Color.Yellow, 1)
                g.DrawLine(penX, centerX, centerY, centerX + axisLength, centerY) '+X eksenini sarı olarak çiz.
            End Using
            Using penY As New Pen(Color.Blue, 1)
                g.DrawLine(penY, centerX, centerY, centerX, centerY - axisLength) 'Y eksenini yukarı doğru mavi olarak çiz.
            End Using
            Using penNegativeX As New Pen(Color.Green, 1)
                g.DrawLine(penNegativeX, centerX, centerY, centerX - axisLength, centerY) '-X eksenini yeşil olarak çiz.
            End Using
            Using penNegativeY As New Pen(Color.Red, 1)
                g.DrawLine(penNegativeY, centerX, centerY, centerX, centerY + axisLength) '-Y eksenini kırmızı olarak çiz.
            End Using

            ' Merkez kutu (siyah)
            Using penBlack As New Pen(Color.Black, 1)
                Dim squareSize As Single = 12 ' Kutu boyutu (12x12 piksel)

                ' Kutuyu merkeze hizala
                Dim rectX As Single = centerX - squareSize / 2
                Dim rectY As Single = centerY - squareSize / 2

                g.DrawRectangle(penBlack, rectX, rectY, squareSize, squareSize) ' Siyah renkte kutuyu çiz.
            End Using
        End Using

        ' Özel bir imleç oluştur ve PanelCanvas'a uygula
        customCursor = If(Type.GetType("Mono.Runtime") Is Nothing, New Cursor(bmp.GetHicon()), Cursors.Cross)
        PanelCanvas.Cursor = customCursor
    End Sub

    Private Sub PanelCanvas_MouseLeave(sender As Object, e As EventArgs) Handles PanelCanvas.MouseLeave
        PanelCanvas.Cursor = Cursors.Default
    End Sub

    Private Sub PanelCanvas_MouseEnter(sender As Object, e As EventArgs) Handles PanelCanvas.MouseEnter
        ' A new cursor is built on every entry; leaving restores the default cursor.
        CreateCustomCursor()
        ' Focus is taken on entry so keys such as F8 reach the panel's PreviewKeyDown.
        PanelCanvas.Focus()
    End Sub

    Public Sub OpenDXFFile(filePath As String)
        Try

            Me.Cursor = Cursors.WaitCursor

            ' Layers are cleared before import so the importer can fill the list from the file;
            ' both the empty-result and exception paths put back the defaults only if the list is
            ' still empty.
            LayerManagerRef.TumKatmanlar.Clear()
            LayerManagerRef.AktifKatman = Nothing

            Dim importedEntities As List(Of Entity) = DxfImporter.ImportFromDxf(filePath, LayerManagerRef)

            If importedEntities IsNot Nothing AndAlso importedEntities.Count > 0 Then

                Entities.Clear()
                UndoStack.Clear()
                RedoStack.Clear()
                CurrentState = New DrawingState()
                If TypeOf Entities Is List(Of Entity) Then
                    ' After Clear the count is 0, so the capacity equals the import size;
                    ' importing 5000 entities reserves 5000 slots in one allocation before
                    ' AddRange.
                    Entities.Capacity = Math.Max(Entities.Count + importedEntities.Count, importedEntities.Count)
                End If

                Entities.AddRange(importedEntities) ' Tek bir AddRange çağrısı

                If LayerManagerRef.AktifKatman Is Nothing AndAlso LayerManagerRef.TumKatmanlar.Count > 0 Then
                    LayerManagerRef.AktifKatman = LayerManagerRef.TumKatmanlar(0)
                End If

                SyncLayerComboBoxWithManager()
                RefreshDrawingPropertyComboBoxes()
                MarkSpatialGridDirty()
                SaveState()
                ZoomExtents() ' Tüm çizimi ekrana sığdır
                PanelCanvas.Invalidate()
                KomutAdiToolStripStatusLabel1.Text = $"DXF yüklendi: {importedEntities.Count} nesne"
                MarkClean()
            Else
                ' Başarısızlık durumunda varsayılan katmanları geri yükle
                If LayerManagerRef.TumKatmanlar.Count = 0 Then
                    InitializeLayerManager()
                End If
                ' The current entities are kept in this case, but the layer list was already
                ' cleared above and now holds whatever the importer added, or the defaults.
                MessageBox.Show("DXF dosyasından okunabilir nesne bulunamadı.", "Uyarı", MessageBoxButtons.OK, MessageBoxIcon.Warning)

            End If

        Catch ex As Exception
            MessageBox.Show($"DXF açılırken hata oluştu:{vbCrLf}{ex.Message}",
                      "Hata", MessageBoxButtons.OK, MessageBoxIcon.Error)
            ' Hata durumunda varsayılan katmanları geri yükle
            If LayerManagerRef.TumKatmanlar.Count = 0 Then
                InitializeLayerManager()
            End If


        Finally
            Me.Cursor = Cursors.Default
            ' The title changes only when a file path was recorded; OpenFileFromCommandLine sets
            ' it before calling this loader.
            If Not String.IsNullOrEmpty(ACILANDOSYA) Then
                Me.Text = AnaformText + "[" & ACILANDOSYA & "]"
            End If
        End Try

    End Sub
    ' Binary DXF dosyası açma metodu
    Public Sub OpenBinaryDXF(filePath As String)
        Try
            Me.Cursor = Cursors.WaitCursor

            ' Binary DXF dosyasını içe aktar
            Dim importedEntities As List(Of Entity) = DXFBinaryImporter.ImportFromDxf(filePath, LayerManagerRef)


            If importedEntities IsNot Nothing AndAlso importedEntities.Count > 0 Then
                ' Çizim temizliği (ancak katmanları temizleme)
                If Entities.Count = 0 Then
                    UndoStack.Clear()
                    RedoStack.Clear()
                    CurrentState = New DrawingState()
                End If

                ' Nesneleri ekle (doğru çizim sırasında)
                For Each importedEntity In importedEntities
                    Entities.Add(importedEntity)
                Next

                ' Aktif katman kontrolü
                If LayerManagerRef.AktifKatman Is Nothing AndAlso LayerManagerRef.TumKatmanlar.Count > 0 Then
                    LayerManagerRef.AktifKatman = LayerManagerRef.TumKatmanlar(0)
                End If

                SyncLayerComboBoxWithManager()
                RefreshDrawingPropertyComboBoxes()

                SaveState()
                ZoomExtents()
                ' Refresh paints at once instead of waiting for a later paint message.
                Me.Refresh()

                KomutAdiToolStripStatusLabel1.Text = $"Binary DXF yüklendi: {importedEntities.Count} nesne"
                MarkClean()
            Else
                MessageBox.Show("Binary DXF dosyası içinde çizilebilir bir nesne (Line, Circle, Polyline vb.) bulunamadı." & vbCrLf & vbCrLf &
                              "Dosya boş olabilir veya sadece desteklenmeyen nesneler (Hatch, Dimension vb.) içeriyor olabilir.",
                              "Nesne Bulunamadı", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End If

        Catch ex As Exception
            MessageBox.Show($"Binary DXF açılırken hata oluştu:{vbCrLf}{ex.Message}",
                          "Hata", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            Me.Cursor = Cursors.Default
        End Try
    End Sub

    ' Komut satırı argümanı için dosya açma metodu
    Public Sub OpenFileFromCommandLine(filePath As String)
        If String.IsNullOrWhiteSpace(filePath) Then Return
        If Not System.IO.File.Exists(filePath) Then Return

        Try
            ' A file passed while the form is still initializing is ignored without a message;
            ' empty or missing paths above are ignored the same way.
            If _isInitializing Then Return

            ' Kirli ise sor
            If _isDirty Then
                Dim result = MessageBox.Show($"Mevcut çizim silinecek ve '{System.IO.Path.GetFileName(filePath)}' yüklenecek. Devam?",
                                             "Dosya Aç", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
                If result <> DialogResult.Yes Then Return
            End If

            ' Everything is cleared only after the dirty-check prompt, so declining leaves the
            ' current drawing untouched.
            Entities.Clear()
            SelectedEntities.Clear()
            _selectionManager?.Clear()
            UndoStack.Clear()
            RedoStack.Clear()
            MarkSpatialGridDirty()

            ' Katman listesini temizle (yükleme sırasında katmanlar geri gelecek)
            LayerManagerRef.TumKatmanlar.Clear()
            LayerManagerRef.AktifKatman = Nothing

            ' Uzantıya göre Jalmelio2d veya DXF yükle
            ACILANDOSYA = filePath
            Dim ext = System.IO.Path.GetExtension(filePath).ToLower()
            ' The extension is lowercased first, so ".JALMELIO2D" and ".Sat2d" also match; every other
            ' extension goes to the DXF loaders.
            If ext = ".jalmelio2d" OrElse ext = ".sat2d" Then
                OpenJalmelio2dFile(filePath)
            Else
                ' Binary DXF mi Ascii DXF mi kontrol et
                If IsBinaryDxfFile(filePath) Then
                    OpenBinaryDXF(filePath)
                Else
                    OpenDXFFile(filePath)
                End If
            End If
            ' Each loader saves an undo state only once it has read the file. With none, the
            ' cleared drawing starts over as a new one, with its layers and no file name.
            If UndoStack.Count = 0 Then NewDrawing() : Return

            ' Shell ardından gelen dosyanın üst pencerede görünmesi için
            Me.Text = AnaformText + "[" & ACILANDOSYA & "]"
            Me.Activate()
            If Me.WindowState = FormWindowState.Minimized Then
                Me.WindowState = FormWindowState.Normal
            End If

            ' Runs after the loader, so whatever the loader changed while filling the canvas does
            ' not leave the drawing marked dirty.
            MarkClean()

        Catch ex As Exception
            MessageBox.Show($"DOSYA AÇILIRKEN KRİTİK HATA:{vbCrLf}{vbCrLf}" &
                           $"Hata Mesajı: {ex.Message}{vbCrLf}{vbCrLf}" &
                           $"Detay (StackTrace):{vbCrLf}{ex.StackTrace}",
                           "Hata", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub ACToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ACToolStripMenuItem.Click
        DosyaAcKisayolu_Click(sender, e)
    End Sub


    ' Jalmelio2d dosyası açma metodu
    ' Jalmelio2d veya SAT2D dosyasını çizime yükler
    ' Dosya uzantısı .sat2d ise LoadSat2d ile okunur
    Private Sub OpenJalmelio2dFile(filePath As String)
        Try
            Dim loadedDrawing As Jalmelio2dDrawing

            ' .sat2d uzantısı kontrolü - sat2d dosyaları Jalmelio2dFileManager.LoadSat2d ile açılır
            Dim ext = System.IO.Path.GetExtension(filePath).ToLower()
            If ext = ".sat2d" Then
                loadedDrawing = Jalmelio2dFileManager.LoadSat2d(filePath)
            Else
                loadedDrawing = Jalmelio2dFileManager.Load(filePath)
            End If

            ' Returns before anything is cleared, so a failed read keeps the current drawing,
            ' layers and history.
            If loadedDrawing Is Nothing Then
                MessageBox.Show("Dosya içeriği okunamadı (boş veya bozuk).", "Hata")
                Return
            End If

            ' Çizimi temizle
            Entities.Clear()
            SelectedEntities.Clear()
            UndoStack.Clear()
            RedoStack.Clear()

            ' Katmanları yükle
            LayerManagerRef.TumKatmanlar.Clear()
            For Each fileLayer In loadedDrawing.Layers
                ' Layer colours are stored as packed ARGB integers and rebuilt here.
                Dim newLayer As New Layer(fileLayer.Name, System.Drawing.Color.FromArgb(fileLayer.ColorArgb), fileLayer.LineWeight, fileLayer.LineType)
                newLayer.LayerVisible = fileLayer.IsVisible
                newLayer.Locked = fileLayer.IsLocked
                newLayer.Frozen = fileLayer.IsFrozen
                LayerManagerRef.AddLayer(newLayer)
            Next

            ' Aktif katmanı ayarla
            LayerManagerRef.AktifKatman = LayerManagerRef.GetLayerByName(loadedDrawing.ActiveLayer)
            If LayerManagerRef.AktifKatman Is Nothing AndAlso LayerManagerRef.TumKatmanlar.Count > 0 Then
                LayerManagerRef.AktifKatman = LayerManagerRef.TumKatmanlar(0)
            End If

            ' Nesneleri yükle
            For Each fileEntity In loadedDrawing.Entities
                Dim loadedEntity = Jalmelio2dFileManager.DeserializeEntity(fileEntity)
                ' Entities that cannot be deserialized are skipped, so the status count can be
                ' lower than the number stored in the file.
                If loadedEntity IsNot Nothing Then
                    Entities.Add(loadedEntity)
                End If
            Next

            ' Spatial grid'i işaretle
            MarkSpatialGridDirty()

            ' Layer manager'ı güncelle
            SyncLayerComboBoxWithManager()

            ' Undo/Redo durumunu kaydet
            SaveState()

            ' Tüm nesneleri kapsayacak şekilde zoom yap
            ZoomExtents()
            MarkClean()

            ' Durum güncelle
            KomutAdiToolStripStatusLabel1.Text = $"Yüklendi: {Entities.Count} nesne"
            PanelCanvas.Invalidate()

        Catch ex As Exception
            MessageBox.Show($"Dosya açma hatası:{vbCrLf}{ex.Message}", "Hata", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub


    ' Binary DXF dosyası mı kontrol et
    Private Function IsBinaryDxfFile(filePath As String) As Boolean
        Try
            Using reader As New FileStream(filePath, FileMode.Open, FileAccess.Read, FileShare.Read)
                ' Binary DXF dosyaları "AutoCAD Binary DXF" ile başlar
                If reader.Length < 22 Then
                    Return False
                End If

                ' İlk 22 byte'ı oku
                Dim buffer(21) As Byte
                Dim bytesRead = reader.Read(buffer, 0, 22)

                If bytesRead < 22 Then
                    Return False
                End If

                ' String'e çevir
                Dim header As String = Encoding.ASCII.GetString(buffer)

                ' AutoCAD DXB kontrolü (desteklenmeyen format)
                If header.StartsWith("AutoCAD DXB") Then
                    MessageBox.Show("Seçtiğiniz dosya bir DXB (Drawing Interchange Binary) dosyasıdır." & vbCrLf & vbCrLf &
                                      "DXB formatı desteklenmemektedir. Lütfen dosyayı AutoCAD'de açıp 'DXF' olarak kaydedin.",
                                      "Desteklenmeyen Format", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    ' Returning False after the warning sends the file on to the ASCII DXF loader,
                    ' which then reports its own error or empty result.
                    Return False
                End If

                ' Binary DXF kontrolü
                Return header.StartsWith("AutoCAD Binary DXF")
            End Using
        Catch
            ' Any read failure, such as a locked or vanished file, also returns False, so the file
            ' is tried as ASCII DXF.
            Return False
        End Try
    End Function

    Private Sub ShowProgressBar()
        ' Calls from a worker thread are marshalled to the UI thread and block until the update
        ' finishes.
        If Me.InvokeRequired Then
            Me.Invoke(Sub() ShowProgressBar())
            Return
        End If

        ProgressBarToolStrip.Visible = True
        ProgressLabelToolStrip.Visible = True
        ProgressBarToolStrip.Value = 0
        ProgressBarToolStrip.Style = ProgressBarStyle.Continuous
        ' DoEvents lets the bar repaint while the UI thread is busy, but it also dispatches
        ' pending input, so other handlers can run before this returns.
        Application.DoEvents()
    End Sub

    ' ProgressBar'ı gizle
    Private Sub HideProgressBar()
        If Me.InvokeRequired Then
            Me.Invoke(Sub() HideProgressBar())
            Return
        End If

        ProgressBarToolStrip.Visible = False
        ProgressLabelToolStrip.Visible = False
        ProgressBarToolStrip.Value = 0
        Application.DoEvents()
    End Sub

    ' ProgressBar'ı güncelle (yüzde olarak)
    Private Sub UpdateProgressBar(value As Integer, Optional progressText As String = "")
        If Me.InvokeRequired Then
            Me.Invoke(Sub() UpdateProgressBar(value, progressText))
            Return
        End If

        ' Değeri sınırla
        If value < 0 Then value = 0
        If value > 100 Then value = 100

        ProgressBarToolStrip.Value = value

        ' Text varsa güncelle
        If Not String.IsNullOrEmpty(progressText) Then
            ProgressLabelToolStrip.Text = progressText
        Else
            ' Without text the label shows the percentage, e.g. 45 becomes "%45".
            ProgressLabelToolStrip.Text = $"%{value}"
        End If

        Application.DoEvents()
    End Sub

    ' Sonsuz döngü modu (marquee) - işlem sürüyor ama yüzde bilinmiyor
    Private Sub UpdateProgressBarMarquee()
        If Me.InvokeRequired Then
            Me.Invoke(Sub() UpdateProgressBarMarquee())
            Return
        End If

        ProgressBarToolStrip.Style = ProgressBarStyle.Marquee
        ProgressLabelToolStrip.Text = "İşleniyor..."
        Application.DoEvents()
    End Sub
    Private Sub ArkaplanRengiToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ArkaplanRengiToolStripMenuItem.Click
        Using colorDlg As New ColorDialog()
            ' The dialog opens on the current colour; cancel leaves the canvas unchanged.
            colorDlg.Color = PanelCanvas.BackColor
            colorDlg.AllowFullOpen = True

            If colorDlg.ShowDialog() = DialogResult.OK Then
                PanelCanvas.BackColor = colorDlg.Color

                PanelCanvas.Invalidate() ' Yeniden çizim isteğinde bulun
                KomutAdiToolStripStatusLabel1.Text = "Arkaplan rengi değiştirildi"
            End If
        End Using
    End Sub
    ' Renk değişikliği için yardımcı metod
    Private Sub UpdateEntityColor(oldColor As String, newColor As String)
        ' Tüm nesneleri tara ve belirtilen renge sahip olanları güncelle
        For Each ent In Entities
            ' Only the entity colour is lowercased, so oldColor must already be lowercase to
            ' match.
            If ent.Color.ToLower() = oldColor Then
                ent.Color = newColor
            End If
        Next
    End Sub

    Private Sub MultilineAyariToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles MultilineAyariToolStripMenuItem.Click
        ' Ayarlar penceresini göster
        ShowMultilineSettings()
    End Sub

    ' MultilineSettingsForm göstermek için yardımcı metod
    Private Sub ShowMultilineSettings()
        Using settingsForm As New MultilineSettingsForm()
            ' Mevcut ayarları yükle (varsa)
            settingsForm.OffsetDistance = GetCurrentMultilineOffset()
            settingsForm.NumberOfLines = GetCurrentMultilineCount()

            ' Formu göster ve sonuç değerlendir
            settingsForm.ShowDialog()
            If settingsForm.DialogResult = DialogResult.OK Then
                ' Ayarlar kaydedildiyse, yeni değerleri kullan
                SetMultilineSettings(settingsForm.OffsetDistance, settingsForm.NumberOfLines)

                ' Kullanıcıya bilgi ver
                MessageBox.Show("Multiline ayarları güncellendi:" & vbCrLf &
                              $"Çizgi aralığı: {settingsForm.OffsetDistance} m" & vbCrLf &
                              $"Çizgi sayısı: {settingsForm.NumberOfLines}",
                              "Ayarlar Kaydedildi", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If
        End Using
    End Sub

    ' Mevcut multiline ayarlarını almak için yardımcı metod
    Private Function GetCurrentMultilineOffset() As Single
        ' Mevcut önizleme nesnesi varsa ve multiline ise
        If PreviewEntity IsNot Nothing AndAlso TypeOf PreviewEntity Is MultilineEntity Then
            Return DirectCast(PreviewEntity, MultilineEntity).OffsetDistance
        End If

        ' Varsayılan değer
        Return 0.2F
    End Function

    Private Function GetCurrentMultilineCount() As Integer
        ' Mevcut önizleme nesnesi varsa ve multiline ise
        If PreviewEntity IsNot Nothing AndAlso TypeOf PreviewEntity Is MultilineEntity Then
            Return DirectCast(PreviewEntity, MultilineEntity).NumberOfLines
        End If

        ' Varsayılan değer
        Return 2
    End Function

    ' Multiline ayarlarını form ve nesneler üzerinde ayarlamak için yardımcı metod
    Private Sub SetMultilineSettings(offsetDistance As Single, numberOfLines As Integer)
        ' Global değişkenlere kaydet (form üzerindeki değerlerle)
        SaveMultilineSettings(offsetDistance, numberOfLines)

        ' Eğer önizleme nesnesi varsa güncelle
        If PreviewEntity IsNot Nothing AndAlso TypeOf PreviewEntity Is MultilineEntity Then
            Dim previewMultiline As MultilineEntity = DirectCast(PreviewEntity, MultilineEntity)
            previewMultiline.OffsetDistance = offsetDistance
            previewMultiline.NumberOfLines = numberOfLines
            PanelCanvas.Invalidate()
        End If

        ' Seçili multiline nesnelerini güncelle
        UpdateSelectedMultilines(offsetDistance, numberOfLines)
    End Sub

    ' Multiline ayarlarını kaydetmek için yardımcı bir metod
    Private Sub SaveMultilineSettings(offsetDistance As Single, numberOfLines As Integer)
        ' Burada global değişkenleri kullan
        currentMultilineOffset = offsetDistance
        currentMultilineCount = numberOfLines
    End Sub

    ' Multiline ayarlarını seçili nesnelere uygulamak için yardımcı bir metod
    Private Sub UpdateSelectedMultilines(offsetDistance As Single, numberOfLines As Integer)
        For Each ent In Entities
            ' Uses each entity's IsSelected flag, not the selection manager, to decide which
            ' multilines change.
            If ent.IsSelected AndAlso TypeOf ent Is MultilineEntity Then
                Dim multiline As MultilineEntity = DirectCast(ent, MultilineEntity)

                ' Multiline ayarlarını güncelle
                multiline.OffsetDistance = offsetDistance
                multiline.NumberOfLines = numberOfLines
            End If
        Next

        ' Canvas'ı güncelle
        PanelCanvas.Invalidate()
    End Sub
End Class
