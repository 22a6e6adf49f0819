Imports System.Drawing.Drawing2D
Imports Newtonsoft.Json
Imports System.Drawing.Printing

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

#Region "Değişkenler ve Özellikler"


    ' Seçim penceresi için değişkenler

    ' Düzenleme için değişkenler

    ' Zoom Previous için önceki viewport durumlarını tutan stack

    ' Perpendicular için base çizgi noktası tutucu

    ' Komut satırı TextBox'ı
    ' Komut durum etiketi
    ' Bir sonraki MouseUp olayının yok sayılıp sayılmayacağını izler.

    ' Copy Base command state (Kopyala baz noktası belirt)

    ' DimAligned (Eğik Boyutlandırma) command state

    ' Area hesaplama komutu için değişkenler

    ' DimLinear (Doğrusal Boyutlandırma) command state

#End Region
#Region "Çizim Olayları"

    ''' <summary>
    ''' Spline çizimini yönetir
    ''' Çok noktalı spline: tıklamalar ile kontrol noktaları ekleniyor
    ''' Minimum 2 kontrol noktası gerektirir
    ''' </summary>
    Private Sub HandleSplineClick(e As MouseEventArgs, worldPoint As PointF)
        ' İlk nokta: spline başlat
        If Not IsDrawing Then
            polylinePoints.Clear()
            polylinePoints.Add(worldPoint)
            IsDrawing = True
            _perpendicularBasePoint = worldPoint
            ShowDynamicInputForm(New Point(e.X, e.Y))
            KomutAdiToolStripStatusLabel1.Text = "Spline - İkinci kontrol noktasını belirleyin (Enter: Bitir, Sağ Tık: Bitir)"
            Return
        End If

        ' Sonraki noktalar: ortho + Dynamic Input uygula
        Dim finalPoint As PointF = worldPoint

        ' Ortho and the locks are both measured from the last accepted point, not the first.
        If IsEffectiveOrtho() Then
            Dim lastPoint As PointF = polylinePoints(polylinePoints.Count - 1)
            finalPoint = ApplyOrthoMode(finalPoint, lastPoint)
        End If

        If dynamicInputForm IsNot Nothing AndAlso dynamicInputForm.Visible AndAlso (dynamicInputForm.IsXLocked OrElse dynamicInputForm.IsYLocked OrElse dynamicInputForm.IsLengthLocked OrElse dynamicInputForm.IsAngleLocked) Then
            Dim lastPoint As PointF = polylinePoints(polylinePoints.Count - 1)
            finalPoint = ApplyDynamicInputConstraints(finalPoint, lastPoint)
        End If

        ' Minimum mesafe kontrolü - çok yakın noktalar eklenmez
        Dim lastPt As PointF = polylinePoints(polylinePoints.Count - 1)
        If CalculateDistance(finalPoint, lastPt) < 0.0001F Then
            ' If ortho or a Dynamic Input lock collapsed the point onto the last one, the raw
            ' cursor position is tried instead. Ortho is reapplied but the locks are not, so the
            ' point can still be added.
            Dim screenPt As PointF = ScreenToWorld(New PointF(CSng(e.X), CSng(e.Y)))
            finalPoint = screenPt
            If IsEffectiveOrtho() Then
                finalPoint = ApplyOrthoMode(finalPoint, lastPt)
            End If
            ' The point is rejected only when even the unconstrained cursor lands within 0.0001 of
            ' the last point. The spline keeps waiting for another click.
            If CalculateDistance(finalPoint, lastPt) < 0.0001F Then
                KomutAdiToolStripStatusLabel1.Text = "Spline - Nokta çok yakın, başka bir noktaya tıklayın"
                Return
            End If
        End If

        polylinePoints.Add(finalPoint)
        ' The last accepted point becomes the reference for perpendicular snapping.
        _perpendicularBasePoint = polylinePoints(polylinePoints.Count - 1)

        ' Önizleme: minimum 2 nokta yeterli
        If polylinePoints.Count >= 2 Then
            ' The point list is copied so later clicks don't change the preview. A single point
            ' gives no preview.
            PreviewEntity = New SplineEntity(New List(Of PointF)(polylinePoints), 3) With {
                .Layer = LayerManagerRef.AktifKatman.Name,
                .Color = "ByLayer",
                .LineType = "ByLayer"
            }
        End If

        ShowDynamicInputForm(New Point(e.X, e.Y))
        KomutAdiToolStripStatusLabel1.Text = $"Spline - {polylinePoints.Count}. kontrol noktası eklendi (Enter: Bitir)"
    End Sub

    ''' <summary>
    ''' Hatch (Tarama) tipi çizer
    ''' </summary>
    Private Sub HandleHatchClick(e As MouseEventArgs, worldPoint As PointF)
        If Not IsDrawing Then
            hatchBoundaryPoints.Clear()
            hatchBoundaryPoints.Add(worldPoint)
            ' The preview exists from the first click with a single vertex. Later clicks replace
            ' its boundary list.
            PreviewEntity = New HatchEntity(New List(Of PointF)(hatchBoundaryPoints)) With {
                .Layer = LayerManagerRef.AktifKatman.Name,
                .Color = "ByLayer",
                .LineType = "ByLayer",
                .HatchPattern = hatchPattern,
                .PatternScale = currentHatchScale,
                .PatternAngle = currentHatchAngle
            }
            IsDrawing = True
            _perpendicularBasePoint = worldPoint
            KomutAdiToolStripStatusLabel1.Text = "Hatch - Sonraki noktayı tıklayın (Enter: Tamamla, Sağ Tık: İptal)"
        Else

            ' Ortho mode uygula
            Dim finalPoint = worldPoint
            If IsEffectiveOrtho() Then
                ' Ortho is anchored on the most recent boundary vertex, not the first one, despite
                ' the variable name.
                Dim firstPoint = hatchBoundaryPoints(hatchBoundaryPoints.Count - 1)
                finalPoint = ApplyOrthoMode(finalPoint, firstPoint)
            End If


            ' Dynamic Input uygula
            If dynamicInputForm IsNot Nothing AndAlso dynamicInputForm.Visible AndAlso (dynamicInputForm.IsXLocked OrElse dynamicInputForm.IsYLocked OrElse dynamicInputForm.IsLengthLocked OrElse dynamicInputForm.IsAngleLocked) Then
                Dim firstPoint = hatchBoundaryPoints(hatchBoundaryPoints.Count - 1)
                finalPoint = ApplyDynamicInputConstraints(finalPoint, firstPoint)
            End If

            ' Minimum mesafe kontrolü - çok yakın noktalar
            If CalculateDistance(finalPoint, hatchBoundaryPoints(hatchBoundaryPoints.Count - 1)) < 0.0001F Then
                ' Same fallback as the spline: if the constraints collapsed the point onto the
                ' last vertex, use the cursor position with ortho only.
                Dim screenPt = ScreenToWorld(New PointF(e.X, e.Y))
                finalPoint = screenPt
                ' Ortho'yu tekrar uygula
                If IsEffectiveOrtho() Then
                    Dim prevPt As PointF = hatchBoundaryPoints(hatchBoundaryPoints.Count - 1)
                    finalPoint = ApplyOrthoMode(finalPoint, prevPt)
                End If
                If CalculateDistance(finalPoint, hatchBoundaryPoints(hatchBoundaryPoints.Count - 1)) < 0.0001F Then
                    KomutAdiToolStripStatusLabel1.Text = "Hatch - Nokta çok yakın, başka bir noktaya tıklayın"
                    Return
                End If
            End If

            hatchBoundaryPoints.Add(finalPoint)
            _perpendicularBasePoint = finalPoint
            ' Assumes PreviewEntity is still the HatchEntity created on the first click. A copy is
            ' assigned so the preview never shares hatchBoundaryPoints.
            CType(PreviewEntity, HatchEntity).BoundaryPoints = New List(Of PointF)(hatchBoundaryPoints)
            KomutAdiToolStripStatusLabel1.Text = $"Hatch - {hatchBoundaryPoints.Count}. nokta eklendi (Enter: Tamamla)"

        End If
    End Sub

    ''' <summary>
    ''' Area Hesaplama Komutu - Alan ölçümü için nokta ekler
    ''' </summary>
    Private Sub HandleAreaClick(worldPoint As PointF)
        ' Nokta ekle
        areaPoints.Add(worldPoint)

        ' Area points get no ortho, constraint or spacing check. Duplicate clicks are kept.
        KomutAdiToolStripStatusLabel1.Text = $"{areaPoints.Count}. nokta eklendi. Sonraki noktayı tıklayın (Bitirmek için Sağ Tık):"

        ' Canvas'ı yenile
        PanelCanvas.Invalidate()
    End Sub

    ''' <summary>
    ''' DimAligned (Eğik Boyutlandırma) Çizim Metodu
    ''' Üç aşamalı işlem: İlk nokta -> İkinci nokta -> Offset noktası
    ''' </summary>
    Private Sub HandleDimAlignedClick(e As MouseEventArgs, worldPoint As PointF)
        Select Case dimAlignedStage
            Case 0
                ' İlk tanımlama noktası seçimi
                dimAlignedStart = worldPoint
                dimAlignedStage = 1
                KomutAdiToolStripStatusLabel1.Text = "Hizalı Ölçü [1/3] - İkinci noktayı seçin"

            Case 1
                ' İkinci tanımlama noktası seçimi
                dimAlignedEnd = worldPoint

                ' Points closer than 0.001 end the command instead of making a zero-length
                ' dimension.
                Dim distance As Single = CalculateDistance(dimAlignedStart, dimAlignedEnd)
                If distance < 0.001F Then
                    ' Çok yakın noktalar - iptal et
                    KomutAdiToolStripStatusLabel1.Text = "Hizalı Ölçü - İki nokta çakışıyor"
                    dimAlignedStage = 0
                    ResetCommand()
                    Exit Sub
                End If

                ' Offset noktası bekliyoruz
                dimAlignedStage = 2

                ' Preview oluştur
                Dim currentStyle As DimensionStyle = DimensionStyleManager.Instance.ActiveStyle
                ' The initial offset of 0.15 is only for the preview. The real offset is set from
                ' the third click.
                PreviewEntity = New AlignedDimensionEntity(dimAlignedStart, dimAlignedEnd) With {
                    .ScreenEnd = dimAlignedEnd,
                    .Layer = LayerManagerRef.AktifKatman.Name,
                    .Color = "ByLayer",
                    .LineType = "ByLayer",
                    .DimensionStyleName = currentStyle.Name,
                    .DimensionLineOffset = 0.15F
                }
                IsDrawing = True
                KomutAdiToolStripStatusLabel1.Text = "Hizalı Ölçü [2/3] - Ölçü çizgisinin konumunu seçin"

            Case 2
                ' Offset noktasını seçme aşaması
                Dim dimEntity As AlignedDimensionEntity = TryCast(PreviewEntity, AlignedDimensionEntity)
                If dimEntity Is Nothing Then
                    dimAlignedStage = 0
                    ResetCommand()
                    Exit Sub
                End If

                ' ScreenEnd jalmelio
                dimEntity.ScreenEnd = dimAlignedEnd

                Dim ptStart As PointF = dimAlignedStart
                Dim ptEnd As PointF = dimAlignedEnd

                ' Base vektör hesaplama - offset noktasını ayarla
                Dim dx As Single = ptEnd.X - ptStart.X
                Dim dy As Single = ptEnd.Y - ptStart.Y
                Dim length As Single = CSng(Math.Sqrt(dx * dx + dy * dy))

                ' Stage 2 is only reached after the 0.001 check, so this guard is normally not
                ' hit. It still protects the divisions below.
                If length < 0.0001F Then
                    dimAlignedStage = 0
                    ResetCommand()
                    Exit Sub
                End If

                ' Dik vektör hesaplama (offset yönü için)
                Dim perpX As Single = -dy / length
                Dim perpY As Single = dx / length

                ' Mouse hangi tarafta?
                Dim mdx As Single = worldPoint.X - ptStart.X
                Dim mdy As Single = worldPoint.Y - ptStart.Y
                ' Signed distance of the cursor from the measured line along the unit normal (-dy,
                ' dx)/length. From (0,0) to (10,0) the normal is (0,1), so a cursor at (3,4) gives
                ' 4 and at (3,-4) gives -4. The sign picks the side of the dimension line.
                Dim offset As Single = mdx * perpX + mdy * perpY

                ' NaN kontrolü
                If Single.IsNaN(offset) OrElse Single.IsInfinity(offset) Then
                    ' A non-finite offset would break drawing, so a small fixed offset is used.
                    offset = 0.005F  ' Default offset
                End If

                ' Offset jalmelio
                dimEntity.DimensionLineOffset = offset

                ' Ölçüyü ekle
                Entities.Add(dimEntity)

                ' State Kayıt
                SaveState()

                ' Reset et
                ResetCommand()

                ' The reported length is the distance between the two definition points, in world
                ' units.
                KomutAdiToolStripStatusLabel1.Text = $"Hizalı Ölçü tamamlandı ({length:F2} {GetUnitAbbreviation()})"
                PanelCanvas.Invalidate()
        End Select
    End Sub

    ''' <summary>
    ''' DimLinear (Doğrusal Boyutlandırma) çizim metodu
    ''' Üç aşamalı işlem: İlk nokta -> İkinci nokta -> Offset noktası
    ''' Aligned'den farklı olarak orientation (yatay/dikey/hizalı) seçilebilir
    ''' </summary>
    Private Sub HandleDimLinearClick(e As MouseEventArgs, worldPoint As PointF)
        Select Case dimLinearStage
            Case 0
                ' İlk ölçü noktası seçimi
                dimLinearStart = worldPoint
                dimLinearStage = 1
                KomutAdiToolStripStatusLabel1.Text = "Ölçü [1/3] - İkinci noktayı seçin"

            Case 1
                ' İkinci ölçü noktası seçimi
                dimLinearEnd = worldPoint

                Dim distance As Single = CalculateDistance(dimLinearStart, dimLinearEnd)
                If distance < 0.001F Then
                    ' Çok yakın noktalar - iptal et
                    KomutAdiToolStripStatusLabel1.Text = "Ölçü - İki nokta çakışıyor, iptal edildi"
                    dimLinearStage = 0
                    ResetCommand()
                    Exit Sub
                End If

                ' Offset noktası bekliyoruz
                dimLinearStage = 2

                ' Preview oluştur - varsayılan olarak "aligned" orientation
                PreviewEntity = New LinearDimensionEntity(dimLinearStart, dimLinearEnd) With {
                    .Layer = LayerManagerRef.AktifKatman.Name,
                    .Color = "ByLayer",
                    .LineType = "ByLayer",
                    .DimensionOrientation = "aligned"  ' Default: İki nokta arasındaki gibi
                }
                IsDrawing = True
                KomutAdiToolStripStatusLabel1.Text = "Ölçü [2/3] - Ölçü çizgisinin konumunu seçin (fare ile yön belirleyin)"

            ' The CType assumes stage 1 left a LinearDimensionEntity in PreviewEntity. Any other
            ' value throws.
            Case 2
                ' Offset noktasını yani ölçü çizgisinin konumunu seçme aşaması
                Dim dimEntity As LinearDimensionEntity = CType(PreviewEntity, LinearDimensionEntity)

                ' Orientation aligned ise yön iki nokta arasındaki farka göre belirlenir
                If dimEntity.DimensionOrientation = "aligned" Then
                    Dim dx As Single = dimLinearEnd.X - dimLinearStart.X
                    Dim dy As Single = dimLinearEnd.Y - dimLinearStart.Y

                    ' Axis choice uses a factor of 2. From (0,0) to (10,3), 10 > 6 gives
                    ' horizontal. To (10,6), neither 10 > 12 nor 6 > 20 holds, so the dimension
                    ' stays aligned.
                    If Math.Abs(dx) > Math.Abs(dy) * 2 Then
                        ' Yatay ölçü (X orientasyonu)
                        dimEntity.DimensionOrientation = "horizontal"
                        ' For a horizontal dimension the offset is the cursor's vertical distance
                        ' from the first point, so it is negative below it.
                        dimEntity.DimensionLineOffset = worldPoint.Y - dimLinearStart.Y
                    ElseIf Math.Abs(dy) > Math.Abs(dx) * 2 Then
                        ' Dikey ölçü (Y orientasyonu)
                        dimEntity.DimensionOrientation = "vertical"
                        ' For a vertical dimension the offset is the cursor's horizontal distance
                        ' from the first point.
                        dimEntity.DimensionLineOffset = worldPoint.X - dimLinearStart.X
                    Else
                        ' Hizalı ölçü (Aligned)
                        Dim length As Single = CSng(Math.Sqrt(dx * dx + dy * dy))
                        ' Below 0.0001 the offset is not set and keeps whatever value the entity
                        ' already had.
                        If length > 0.0001F Then
                            Dim perpX As Single = -dy / length
                            Dim perpY As Single = dx / length
                            Dim mdx As Single = worldPoint.X - dimLinearStart.X
                            Dim mdy As Single = worldPoint.Y - dimLinearStart.Y
                            dimEntity.DimensionLineOffset = mdx * perpX + mdy * perpY
                        End If
                    End If
                Else
                    ' Yön zaten belirlenmişse
                    ' Yeni ölçü konumunu offset olarak ayarla
                    If dimEntity.DimensionOrientation = "horizontal" Then
                        dimEntity.DimensionLineOffset = worldPoint.Y - dimLinearStart.Y
                    ElseIf dimEntity.DimensionOrientation = "vertical" Then
                        dimEntity.DimensionLineOffset = worldPoint.X - dimLinearStart.X
                    End If
                End If

                ' NaN kontrolü
                If Single.IsNaN(dimEntity.DimensionLineOffset) OrElse Single.IsInfinity(dimEntity.DimensionLineOffset) Then
                    dimEntity.DimensionLineOffset = 0.005F  ' Default offset
                End If

                ' Ölçüyü ekle
                Entities.Add(dimEntity)

                ' State Kayıt
                SaveState()

                ' Reset et
                PreviewEntity = Nothing
                ' Stage and drawing flags are cleared here as well as through ResetCommand.
                IsDrawing = False
                dimLinearStage = 0

                ' The distance is read from dimEntity, which is still valid after PreviewEntity
                ' has been cleared.
                Dim distance = dimEntity.GetMeasuredDistance()
                ResetCommand()

                PanelCanvas.Invalidate()
                KomutAdiToolStripStatusLabel1.Text = $"Ölçü tamamlandı ({distance:F2} {GetUnitAbbreviation()})"
        End Select
    End Sub

#End Region

#Region "Edit Olayları"

    ''' <summary>
    ''' Move komutunu başlatır (Buton/Menü tetikli)
    ''' </summary>
    Private Sub StartMoveCommand()
        SetCurrentCommand("move")
        IsEditing = False
        EditBasePoint = PointF.Empty
        PreviewEntity = Nothing

        ' With objects already selected, the command skips selection and asks for the base point.
        If _selectionManager IsNot Nothing AndAlso _selectionManager.Count > 0 Then
            KomutAdiToolStripStatusLabel1.Text = $"Taşıma [2/3] - {_selectionManager.Count} nesne seçili. Base point için tıklayın"
        Else
            KomutAdiToolStripStatusLabel1.Text = "Taşıma [1/3] - Taşınacak nesneleri seçin (pencere veya tıklama, onay için sağ tık / Enter)"
        End If
        PanelCanvas.Cursor = Cursors.SizeAll
        PanelCanvas.Focus()
        PanelCanvas.Invalidate()
    End Sub

    ''' <summary>
    ''' Taşıma Butonuna Tıklama Olayı
    ''' </summary>
    Private Sub BtnMove_Click(sender As Object, e As EventArgs) Handles BtnMove.Click
        StartMoveCommand()
    End Sub


    ''' <summary>
    ''' Nesne seçme komutunu başlatır (buton/menü)
    ''' </summary>
    Private Sub StartSelectCommand()
        SetCurrentCommand("select")
        IsDrawing = False
        IsEditing = False
        PreviewEntity = Nothing

        ' Clears any half-drawn selection window left by the previous command.
        If _selectionManager IsNot Nothing Then
            _selectionManager.ResetWindow()
        End If

        KomutAdiToolStripStatusLabel1.Text = "Seçim [1/2] - Nesneleri tıklayın veya pencere çizin (Ctrl: çoklu, onay için sağ tık / Enter)"
        PanelCanvas.Cursor = Cursors.Cross
        PanelCanvas.Focus()
        PanelCanvas.Invalidate()
    End Sub

    ''' <summary>
    ''' Seç menü öğesi tetikleyicisi - StartSelectCommand'ı çağırır
    ''' </summary>
    Private Sub SelectToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles SelectToolStripMenuItem.Click
        StartSelectCommand()
    End Sub

    ' Tüm katmanların kilidini açmak için buton olayı
    Private Sub BtnTumKatmanKilitAc_Click(sender As Object, e As EventArgs) Handles BtnTumKatmanKilitAc.Click
        ' aktif katman dışındaki tüm katmanların kilidini açar.
        If LayerManagerRef Is Nothing OrElse LayerManagerRef.TumKatmanlar Is Nothing Then
            KomutAdiToolStripStatusLabel1.Text = "Katman yöneticisi hazır değil"
            Return
        End If

        ' Boş liste koruması
        If LayerManagerRef.TumKatmanlar.Count = 0 Then
            KomutAdiToolStripStatusLabel1.Text = "Kilidi açılacak katman yok"
            Return
        End If

        Dim kilidAcilanSayisi As Integer = 0

        ' The active layer is skipped by reference, not by name. If AktifKatman is Nothing,
        ' nothing is skipped and every layer is unlocked.
        For Each katman As Layer In LayerManagerRef.TumKatmanlar
            If katman Is Nothing Then Continue For
            ' Aktif katman atlanır
            If katman Is LayerManagerRef.AktifKatman Then Continue For
            If katman.Locked Then
                katman.Locked = False
                kilidAcilanSayisi += 1
            End If
        Next

        ' Combobox'ı yenile ve yönetici ile eşitle
        RefreshLayerComboBox()
        SyncLayerComboBoxWithManager()

        ' LayerComboBox'ın görselini güncelle
        If LayerComboBox IsNot Nothing Then
            LayerComboBox.LoadLayers()
            LayerComboBox.Refresh()
        End If

        ' Undo/Redo kaydı
        SaveState()

        PanelCanvas.Invalidate()
        UpdateStatus()
        MarkSpatialGridDirty()

        ' AktifKatman may be Nothing in this handler, so the name is read with ?. to avoid an
        ' exception.
        KomutAdiToolStripStatusLabel1.Text = $"{kilidAcilanSayisi} katmanın kilidi açıldı (aktif: '{LayerManagerRef.AktifKatman?.Name}' korundu)"
    End Sub
    ' Tüm katmanları kilitle butonu
    Private Sub Btn_TumKatmanKilitle_Click(sender As Object, e As EventArgs) Handles Btn_TumKatmanKilitle.Click
        ' aktif katman dışındaki tüm katmanları kilitler.

        If LayerManagerRef Is Nothing OrElse LayerManagerRef.TumKatmanlar Is Nothing Then
            KomutAdiToolStripStatusLabel1.Text = "Katman yöneticisi hazır değil"
            Return
        End If

        ' Boş liste koruması
        If LayerManagerRef.TumKatmanlar.Count = 0 Then
            KomutAdiToolStripStatusLabel1.Text = "Kilitlenecek katman yok"
            Return
        End If

        ' Aktif katman zorunlu (seçilmemişse uyar)
        Dim aktifKatman As Layer = LayerManagerRef.AktifKatman
        ' Without an active layer, no layer would match the skip test and every layer would be
        ' locked. The command stops here instead.
        If aktifKatman Is Nothing Then
            KomutAdiToolStripStatusLabel1.Text = "Aktif katman yok - önce bir katman seçin"
            Return
        End If

        Dim kilitlenenSayisi As Integer = 0

        For Each katman As Layer In LayerManagerRef.TumKatmanlar
            If katman Is Nothing Then Continue For
            If katman Is aktifKatman Then Continue For
            ' Already locked layers are skipped, so the count only covers layers whose state
            ' changed.
            If katman.Locked Then Continue For  ' Zaten kilitli - atlandı
            katman.Locked = True
            kilitlenenSayisi += 1
        Next

        ' Combobox'ı yenile ve yönetici ile eşitle
        RefreshLayerComboBox()
        SyncLayerComboBoxWithManager()

        ' LayerComboBox'ın görselini güncelle
        If LayerComboBox IsNot Nothing Then
            LayerComboBox.LoadLayers()
            LayerComboBox.Refresh()
        End If

        ' Undo/Redo kaydı
        SaveState()

        PanelCanvas.Invalidate()
        UpdateStatus()
        MarkSpatialGridDirty()

        KomutAdiToolStripStatusLabel1.Text = $"{kilitlenenSayisi} katman kilitlendi (aktif: '{aktifKatman.Name}' açık kaldı)"
    End Sub

    ''' <summary>
    ''' Özellikli Seçim (Quick Select) formunu açar.
    ''' Filtreleri uygular, seçimi günceller.
    ''' İptal edilirse seçime dokunmaz.
    ''' </summary>
    Private Sub ShowQuickSelectForm()
        If _selectionManager Is Nothing Then
            MessageBox.Show("Seçim altyapısı henüz hazır değil.", "Uyarı")
            Return
        End If

        Try
            ' Mevcut seçimi kopyala
            Dim mevcutSecim As IReadOnlyList(Of Entity) = _selectionManager.Selected.ToList()

            ' The dialog gets a list copy of the selection, so later selection changes do not
            ' reach it. Using disposes the form even on the early Return.
            Using frm As New QuickSelectForm(Entities, LayerManagerRef, mevcutSecim)
                ' Any result other than OK leaves the selection untouched.
                If frm.ShowDialog(Me) <> DialogResult.OK Then Return

                ' Sorguyu uygula
                Dim secilenler As List(Of Entity) = QuickSelectForm.FilterEntities(
                    Entities, LayerManagerRef, frm.SelectedProperty, frm.SelectedValue)

                ' Seçimi güncelle - tek toplu olarak SetEntities ile
                _selectionManager.SetEntities(secilenler, False)

                Dim secilenSayisi As Integer = secilenler.Count
                PanelCanvas.Invalidate()

                If secilenSayisi > 0 Then
                    KomutAdiToolStripStatusLabel1.Text = $"Özellikli Seçim: {frm.SelectedProperty} = '{frm.SelectedValue}' → {secilenSayisi} nesne"
                Else
                    KomutAdiToolStripStatusLabel1.Text = $"Özellikli Seçim: {frm.SelectedProperty} = '{frm.SelectedValue}' → eşleşen yok"
                End If
            End Using
        Catch ex As Exception
            ' Any failure while opening, filtering or applying is reported with its stack trace
            ' and does not propagate.
            MessageBox.Show($"Quick Select hatası:{vbCrLf}{ex.Message}{vbCrLf}{vbCrLf}{ex.StackTrace}", "Hata", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Önceki seçimi geri yükler.
    ''' </summary>
    Private Sub RestorePreviousSelectionAction()
        If _selectionManager Is Nothing Then
            KomutAdiToolStripStatusLabel1.Text = "Seçim altyapısı hazır değil"
            Return
        End If

        ' Checked first so the status bar explains why nothing happened.
        If Not _selectionManager.HasPreviousSelection Then
            KomutAdiToolStripStatusLabel1.Text = "↶ Önceki seçim yok"
            Return
        End If

        Dim geriYuklenenSayisi As Integer = _selectionManager.RestorePreviousSelection()
        ' Restoring changes the selection outside the usual click path, so listeners are notified.
        OnSelectionChanged()
        PanelCanvas.Invalidate()
        KomutAdiToolStripStatusLabel1.Text = $"↶ Önceki seçim geri yüklendi: {geriYuklenenSayisi} nesne"
    End Sub

    ''' <summary>
    ''' Önceki Seçim (Previous Selection) Butonuna Tıklama Olayı
    ''' Önceki seçim set'ini geri yükler.
    ''' </summary>
    Private Sub BtnOncekiSecim_Click(sender As Object, e As EventArgs) Handles BtnOncekiSecim.Click
        RestorePreviousSelectionAction()
        KomutSatiriTextBox.Focus()
    End Sub

    ''' <summary>
    ''' ZoomPrevious Context Menu Click olayı
    ''' </summary>
    Private Sub ZoomPreviousToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ZoomPreviousToolStripMenuItem.Click
        ZoomPreviousAction()
    End Sub

    ''' <summary>
    ''' Görüntü (viewport) durumunu Zoom Previous için saklar.
    ''' Maksimum 10 önceki görünüm saklanır.
    ''' </summary>
    Private Sub SaveViewportState()
        ' ViewportHistory is not checked here, so it must be created before this is called.
        If viewport Is Nothing Then Return

        ' Duplicate kontrolü: En son kaydedilen ile aynı ise kaydetme
        If ViewportHistory.Count > 0 Then
            Dim lastState As ViewportState = ViewportHistory.Peek()
            ' A view within 0.0001 of the top entry's scale and within 0.001 of its center on both
            ' axes counts as a duplicate and is not pushed. Without this, repeated saves of the
            ' same view would fill the 10 slots.
            If Math.Abs(lastState.Scale - viewport.Scale) < 0.0001F AndAlso
               Math.Abs(lastState.WorldCenter.X - viewport.WorldCenter.X) < 0.001F AndAlso
               Math.Abs(lastState.WorldCenter.Y - viewport.WorldCenter.Y) < 0.001F Then
                Return  ' Aynı görünüm, kaydetme
            End If
        End If

        ' Yeni state'i kaydet
        ViewportHistory.Push(New ViewportState() With {
            .Scale = viewport.Scale,
            .WorldCenter = viewport.WorldCenter
        })

        ' Maksimum sınır aşıldıysa en eskisini çıkar
        If ViewportHistory.Count > MAX_VIEWPORT_HISTORY Then
            ' Stack'tan en eskisini çıkar - stack sırası değiştirilemediği için ara dizi
            Dim kalanlar = ViewportHistory.ToArray()
            ' A Stack can't drop its bottom item, so it is rebuilt. ToArray lists newest first, so
            ' pushing indices 9 down to 0 puts the newest back on top and leaves out index 10, the
            ' oldest. With 11 entries, only kalanlar(10) is lost and the history is capped at 10.
            ViewportHistory.Clear()
            For i = MAX_VIEWPORT_HISTORY - 1 To 0 Step -1
                ViewportHistory.Push(kalanlar(i))
            Next
        End If
    End Sub

    ''' <summary>
    ''' ZoomPrevious Butonuna Tıklama Olayı
    ''' </summary>
    Private Sub Btn_ZoomPrevious_Click(sender As Object, e As EventArgs) Handles Btn_ZoomPrevious.Click
        ZoomPreviousAction()
    End Sub

    ''' <summary>
    ''' ZoomPrevious komutunu çalıştırır.
    ''' Önceki görünüm durumuna geri döner.
    ''' </summary>
    Private Sub ZoomPreviousAction()
        If ViewportHistory Is Nothing OrElse ViewportHistory.Count = 0 Then
            KomutAdiToolStripStatusLabel1.Text = "Zoom Previous - Önceki görünüm yok"
            Return
        End If

        ' Önceki görünüm durumunu al ve uygula
        Dim prevState As ViewportState = ViewportHistory.Pop()

        viewport.Scale = prevState.Scale
        viewport.WorldCenter = prevState.WorldCenter
        ' zoomLevel is kept equal to viewport.Scale after the jump.
        zoomLevel = viewport.Scale

        ' Görüntüyü güncelle
        PanelCanvas.Invalidate()
        KomutAdiToolStripStatusLabel1.Text = $"Zoom Previous (kalan: {ViewportHistory.Count})"
    End Sub

    ''' <summary>
    ''' Copy Base komutunu başlatır
    ''' Üç aşamalı çalışma sistemi:
    ''' 1. Kopyalanacak nesneler seçilir (pencere/tıklama)
    ''' 2. Base (referans) noktası kullanıcıdan alınır
    ''' 3. Hedef nokta alınınca kopyalanır
    ''' </summary>
    Private Sub StartCopyBaseCommand()
        ' Copy-base state is cleared before the general reset, then any window selection and input
        ' locks left over from another command.
        ResetCopyBaseCommand()
        ResetCommand()
        If _selectionManager IsNot Nothing Then _selectionManager.ResetWindow()
        IsWindowSelecting = False
        SelectionWindowStart = PointF.Empty
        SelectionWindowEnd = PointF.Empty
        ' In a single-line If, both statements after Then are conditional. The form is hidden and
        ' its locks are cleared only when it exists.
        If dynamicInputForm IsNot Nothing Then dynamicInputForm.Hide() : dynamicInputForm.ClearAllLocks()
        _suppressNextMouseUp = False
        ' State sıfırla
        PreviewEntity = Nothing
        IsDrawing = False
        IsEditing = False

        SetCurrentCommand("copybase")
        copyBasePoint = PointF.Empty
        copySourceEntities.Clear()
        copyPreviewList.Clear()

        ' An existing selection skips stage 1 and goes straight to the base point.
        If _selectionManager IsNot Nothing AndAlso _selectionManager.Count > 0 Then
            ' Seçim zaten var - base point bekleniyor
            copyBaseStage = 2
            KomutAdiToolStripStatusLabel1.Text = $"Kopyala (base) [2/3] - {_selectionManager.Count} nesne seçili. Base point için tıklayın"
        Else
            ' Seçim yok - önce seçim yap
            copyBaseStage = 1
            KomutAdiToolStripStatusLabel1.Text = "Kopyala (base) [1/3] - Kopyalanacak nesneleri seçin (onay: sağ tık)"
        End If
        PanelCanvas.Cursor = Cursors.Cross
        PanelCanvas.Focus()
        PanelCanvas.Invalidate()
    End Sub

    ''' <summary>
    ''' Copy Base modunda tıklamayı işler
    ''' Stage 1: Seçim varsa stage 2'ye geçer, yoksa seçim ister
    ''' Stage 2: Base point alır, copyBasePoint kaydeder
    ''' Stage 3: Hedef point alır, offset hesaplar, kopyalama yapar
    ''' </summary>
    Private Sub HandleCopyBaseClick(worldPoint As PointF)
        Select Case copyBaseStage
            Case 1 ' Selection mode - seçim window tarafından yönetilir
                If _selectionManager IsNot Nothing AndAlso _selectionManager.Count > 0 Then
                    copyBaseStage = 2
                    KomutAdiToolStripStatusLabel1.Text = "Kopyala (base) [2/3] - Base point için tıklayın"
                Else
                    KomutAdiToolStripStatusLabel1.Text = "Kopyala (base) [1/3] - Kopyalanacak nesneleri seçin (onay: sağ tık / Enter)"
                End If
                Return

            Case 2 ' Base point seçiliyor
                ' Base point kaydet
                copyBasePoint = worldPoint

                ' Seçili nesneleri klonla
                copySourceEntities.Clear()
                ' Clones are taken when the base point is picked. Later edits to the originals do
                ' not change what gets copied.
                For Each ent As Entity In _selectionManager.Selected
                    Dim clone As Entity = ent.Clone()
                    If clone IsNot Nothing Then
                        copySourceEntities.Add(clone)
                    End If
                Next

                ' Stage 2 can be reached with an empty selection, or with clones that were all
                ' Nothing. In that case the command ends here rather than waiting for a target.
                If copySourceEntities.Count = 0 Then
                    KomutAdiToolStripStatusLabel1.Text = "Kopyala (base) - Seçili nesne yok, komut iptal edildi"
                    ResetCopyBaseCommand()
                    ResetCommand()
                    Return
                End If

                ' Hedef noktayı bekle
                copyBaseStage = 3
                KomutAdiToolStripStatusLabel1.Text = $"Kopyala (base) [3/3] - {copySourceEntities.Count} nesne hazır. Hedef noktayı tıklayın (ESC: İptal)"
                PanelCanvas.Invalidate() ' Preview'ı göster
                Return

            Case 3 ' Hedef nokta seçiliyor - kopyalama yap
                ' Ortho uygula
                Dim targetPoint As PointF = worldPoint
                ' Ortho is measured from the base point, so the copy moves only along X or Y.
                If IsEffectiveOrtho() Then
                    targetPoint = ApplyOrthoMode(targetPoint, copyBasePoint)
                End If

                ' Offset hesapla
                Dim offsetDx As Single = targetPoint.X - copyBasePoint.X
                ' Offset from base to target. Base (2,3) and target (7,3) give dx 5 and dy 0.
                Dim offsetDy As Single = targetPoint.Y - copyBasePoint.Y

                ' Offset geçerli mi kontrol et
                If Math.Abs(offsetDx) < 0.0001F AndAlso Math.Abs(offsetDy) < 0.0001F Then
                    ' A zero offset would drop copies on top of the originals. The command stays
                    ' in stage 3 and waits for another target.
                    KomutAdiToolStripStatusLabel1.Text = "Kopyala (base) - Hedef base ile aynı, başka bir nokta tıklayın"
                    Return
                End If

                ' Copy işlemi yap
                Dim copiedEntities As New List(Of Entity)()
                For Each sourceEnt As Entity In copySourceEntities
                    ' Each source snapshot is cloned again before moving, so copySourceEntities
                    ' always stays at the base position.
                    Dim clone As Entity = sourceEnt.Clone()
                    If clone Is Nothing Then Continue For
                    ' Offset uygula
                    MoveEntityForPreview(clone, offsetDx, offsetDy)
                    ' The clone's geometry has just moved, so its cached bounds are out of date.
                    clone.InvalidateBoundsCache()
                    ' Entities'e ekle
                    Entities.Add(clone)
                    copiedEntities.Add(clone)
                Next

                ' Seçimi kopyalanan nesnelere taşı
                If _selectionManager IsNot Nothing Then
                    ' After copying, the selection moves to the new entities, so the next command
                    ' acts on the copies.
                    _selectionManager.SetEntities(copiedEntities, False)
                End If

                ' Sonlandır
                SaveState()
                MarkSpatialGridDirty()
                PanelCanvas.Invalidate()
                KomutAdiToolStripStatusLabel1.Text = $"Kopyala (base) tamamlandı - {copiedEntities.Count} nesne bırakıldı"
                ' Only one copy is placed per run. The command resets after the first valid
                ' target.
                ResetCopyBaseCommand()
                ResetCommand()
        End Select
    End Sub

    ''' <summary>
    ''' Copy Base komutunu sıfırlar ve state'i temizler
    ''' </summary>
    Private Sub ResetCopyBaseCommand()
        copyBaseStage = 0
        copyBasePoint = PointF.Empty
        copySourceEntities.Clear()
        copyPreviewList.Clear()
    End Sub

    ''' <summary>
    ''' Kopyala Baz butonu click handler
    ''' </summary>
    Private Sub BtnCopyBasem_Click(sender As Object, e As EventArgs) Handles BtnCopyBasem.Click
        StartCopyBaseCommand()
    End Sub

    ''' <summary>
    ''' Seçimi tersine çevirme butonu click handler
    ''' </summary>
    Private Sub BtnIvertSelection_Click(sender As Object, e As EventArgs) Handles BtnIvertSelection.Click
        InvertSelectionAction()
    End Sub

    ''' <summary>
    ''' Tersine çevir (Invert Selection) işlemini yapar.
    ''' </summary>
    Private Sub InvertSelectionAction()
        If _selectionManager Is Nothing Then
            KomutAdiToolStripStatusLabel1.Text = "Seçim altyapısı hazır değil"
            Return
        End If

        ' With no entities there is nothing to invert, and the selection is left as it is.
        If Entities Is Nothing OrElse Entities.Count = 0 Then
            KomutAdiToolStripStatusLabel1.Text = "Ters çevrilecek nesne yok"
            Return
        End If

        ' İşlem yapılmadan önce seçim sayısını kaydet
        Dim beforeCount As Integer = _selectionManager.Count
        ' beforeCount is captured first so the status shows both counts. The layer manager is
        ' passed along to InvertSelection.
        _selectionManager.InvertSelection(Entities, LayerManagerRef)

        OnSelectionChanged()
        PanelCanvas.Invalidate()

        Dim afterCount As Integer = _selectionManager.Count
        KomutAdiToolStripStatusLabel1.Text = $"↔ Seçim ters çevrildi: {beforeCount} → {afterCount} nesne"
        Return
    End Sub

#End Region

End Class
