''' <summary>
''' Shows and edits the layers of a LayerManager that this form shares with the main Form1. The grid
''' is rebuilt from TumKatmanlar by LoadLayers, and each row keeps its Layer object in Tag. Buttons
''' add, delete, activate and refresh layers, checkbox edits write straight into the Layer flags,
''' and a double click opens the edit dialog. After a change that matters, the code reloads the
''' grid, syncs the main form's layer combo box and redraws its canvas. The isUpdating flag stops
''' the code's own cell writes from being handled as user edits.
''' </summary>
Public Class LayerManagerForm
    Private ReadOnly layerManager As LayerManager
    Private ReadOnly mainForm As Form1
    ''' <summary>
    ''' True while the code itself writes cells, so DgvLayers_CellValueChanged ignores those writes
    ''' instead of pushing them back into layers or showing warnings.
    ''' </summary>
    Private isUpdating As Boolean = False
    ''' <summary>
    ''' One bold font is shared by every active row on every reload, and it is disposed when the
    ''' form is disposed.
    ''' </summary>
    Private ReadOnly aktifSatirFont As New Font("Segoe UI", 9, FontStyle.Bold)

    Public Sub New(layerMgr As LayerManager, parent As Form1)
        InitializeComponent()
        layerManager = layerMgr
        mainForm = parent

        ' DataGridView ayarları
        dgvLayers.RowTemplate.Height = 26
        dgvLayers.ColumnHeadersDefaultCellStyle.Font = New Font("Segoe UI", 9, FontStyle.Bold)
        dgvLayers.DefaultCellStyle.Font = New Font("Segoe UI", 9)

        LoadLayers()
    End Sub

    Private Sub LoadLayers()
        ' Must be set before Clear and Add, because filling cells raises CellValueChanged.
        isUpdating = True
        dgvLayers.Rows.Clear()

        For Each layer In layerManager.TumKatmanlar
            ' The active layer is found by reference, not by name.
            Dim isActive As Boolean = (layer Is layerManager.AktifKatman)
            Dim rowIndex = dgvLayers.Rows.Add()
            Dim row = dgvLayers.Rows(rowIndex)

            row.Cells("colStatus").Value = If(isActive, "●", "")
            row.Cells("colName").Value = layer.Name
            row.Cells("colVisible").Value = layer.LayerVisible
            row.Cells("colFrozen").Value = layer.Frozen
            row.Cells("colLocked").Value = layer.Locked
            row.Cells("colColor").Value = ""
            row.Cells("colLineType").Value = layer.LineType
            ' Invariant culture keeps a dot as the separator whatever the system locale is, so
            ' 0.25 shows as "0.25" and never "0,25".
            row.Cells("colLineWeight").Value = layer.LineWeight.ToString("0.00", Globalization.CultureInfo.InvariantCulture)

            ' Aktif katmanı kalın göster
            If isActive Then
                row.DefaultCellStyle.Font = aktifSatirFont
            End If

            ' Layer referansını sakla
            row.Tag = layer

            ' Renk hücresini renklendir
            row.Cells("colColor").Style.BackColor = layer.Color
            row.Cells("colColor").Style.SelectionBackColor = layer.Color

            ' Kontrast için text rengi
            Dim luminance = 0.299 * layer.Color.R + 0.587 * layer.Color.G + 0.114 * layer.Color.B
            row.Cells("colColor").Style.ForeColor = If(luminance > 128, Color.Black, Color.White)
            ' Selection colours copy the normal ones so a selected row still shows the layer's
            ' colour swatch.
            row.Cells("colColor").Style.SelectionForeColor = row.Cells("colColor").Style.ForeColor
        Next

        UpdateStatusLabel()
        isUpdating = False
    End Sub

    ''' <summary>
    ''' Builds the text from the manager and the grid; "(yok)" stands in when there is no active
    ''' layer, and the selection part appears only when rows are selected, e.g. "Aktif katman: 0 |
    ''' Toplam: 3 | Seçili: 2".
    ''' </summary>
    Private Sub UpdateStatusLabel()
        Dim aktifAd = If(layerManager.AktifKatman IsNot Nothing, layerManager.AktifKatman.Name, "(yok)")
        Dim secilenSayi = dgvLayers.SelectedRows.Count
        Dim katmanSayi = layerManager.TumKatmanlar.Count
        Dim secilenInfo = If(secilenSayi > 0, $" | Seçili: {secilenSayi}", "")
        lblStatus.Text = $"Aktif katman: {aktifAd} | Toplam: {katmanSayi}{secilenInfo}"
    End Sub

    Private Sub BtnNew_Click(sender As Object, e As EventArgs) Handles btnNew.Click
        Using dlg As New LayerDialog()
            If dlg.ShowDialog(Me) = DialogResult.OK Then
                ' A duplicate name stops the add, so no second layer with that name is created.
                If layerManager.GetLayerByName(dlg.LayerName) IsNot Nothing Then
                    MessageBox.Show($"'{dlg.LayerName}' adında bir katman zaten var.",
                                  "Uyarı", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    Return
                End If

                Dim yeniKatman As New Layer(dlg.LayerName, dlg.LayerColor, dlg.LayerThickness, dlg.LineType)
                layerManager.AddLayer(yeniKatman)
                LoadLayers()
                mainForm.SyncLayerComboBoxWithManager()
                lblStatus.Text = $"'{yeniKatman.Name}' katmanı eklendi"
            End If
        End Using
    End Sub

    ''' <summary>
    ''' The first pass only collects names for the confirmation message, and the second pass does
    ''' the deleting. Layer "0" and the active layer are never removed and count as failures. A
    ''' layer that still holds entities needs a second confirmation to move them to "0".
    ''' </summary>
    Private Sub BtnDelete_Click(sender As Object, e As EventArgs) Handles btnDelete.Click
        If dgvLayers.SelectedRows.Count = 0 Then
            MessageBox.Show("Silmek için bir katman seçin.", "Bilgi",
                          MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        ' Seçili katmanları topla
        Dim seciliKatmanlar As New List(Of String)
        For Each row As DataGridViewRow In dgvLayers.SelectedRows
            Dim ly = TryCast(row.Tag, Layer)
            If ly IsNot Nothing Then
                seciliKatmanlar.Add(ly.Name)
            End If
        Next

        ' Onay al
        Dim onay = MessageBox.Show($"{seciliKatmanlar.Count} katman silinsin mi?{vbCrLf}{vbCrLf}" &
                                   String.Join(", ", seciliKatmanlar),
                                  "Katman Sil",
                                  MessageBoxButtons.YesNo, MessageBoxIcon.Question)
        If onay <> DialogResult.Yes Then Return

        Dim silinen = 0
        Dim basarisiz = 0

        ' The loop works on a snapshot list of the selected rows rather than the live SelectedRows
        ' collection.
        For Each row As DataGridViewRow In dgvLayers.SelectedRows.Cast(Of DataGridViewRow).ToList()
            Dim katman = TryCast(row.Tag, Layer)
            If katman Is Nothing Then Continue For

            ' Varsayılan katman silinemez
            If katman.Name = "0" Then
                basarisiz += 1
                Continue For
            End If

            ' Aktif katman silinemez
            If katman Is layerManager.AktifKatman Then
                basarisiz += 1
                Continue For
            End If

            ' Bu katmandaki nesneleri kontrol et
            Dim nesnesayi = mainForm.Entities.Where(Function(ent) ent IsNot Nothing AndAlso String.Equals(ent.Layer, katman.Name, StringComparison.OrdinalIgnoreCase)).Count()
            If nesnesayi > 0 Then
                Dim tasimaOnay = MessageBox.Show($"'{katman.Name}' katmanında {nesnesayi} nesne var.{vbCrLf}" &
                                                   "Nesneleri '0' katmanına taşıyıp katmanı sileyim mi?",
                                                  "Katman Sil",
                                                  MessageBoxButtons.YesNo, MessageBoxIcon.Warning)
                If tasimaOnay = DialogResult.Yes Then
                    ' Nesneleri 0 katmanına taşı
                    For Each ent In mainForm.Entities
                        If ent IsNot Nothing AndAlso String.Equals(ent.Layer, katman.Name, StringComparison.OrdinalIgnoreCase) Then
                            ent.Layer = "0"
                        End If
                    Next
                Else
                    ' Declining leaves both the layer and its entities in place, and counts as a
                    ' failure.
                    basarisiz += 1
                    Continue For
                End If
            End If

            ' The layer is removed directly from the TumKatmanlar list, not through a manager
            ' method.
            layerManager.TumKatmanlar.Remove(katman)
            silinen += 1
        Next

        ' The grid is refreshed once after the loop, so rows and their Tags stay valid while the
        ' loop runs.
        LoadLayers()
        mainForm.SyncLayerComboBoxWithManager()
        mainForm.PanelCanvas.Invalidate()

        Dim msg As String = $"{silinen} katman silindi"
        ' For example, with three rows selected and one of them "0", the label reads "2 katman
        ' silindi (1 katman silinemedi)".
        If basarisiz > 0 Then msg += $" ({basarisiz} katman silinemedi)"
        lblStatus.Text = msg
    End Sub

    Private Sub BtnSetActive_Click(sender As Object, e As EventArgs) Handles btnSetActive.Click
        If dgvLayers.SelectedRows.Count = 0 Then Return

        ' Only the first selected row is used, even when several rows are selected.
        Dim katman = TryCast(dgvLayers.SelectedRows(0).Tag, Layer)
        If katman Is Nothing Then Return

        ' Dondurulmuş katmanlar aktif yapılamaz
        If katman.Frozen Then
            MessageBox.Show("Dondurulmuş katman aktif yapılamaz. Önce dondurmayı kaldırın.", "Uyarı", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        ' Kapalı katmanlar aktif yapılamaz
        If Not katman.LayerVisible Then
            MessageBox.Show("Kapalı katman aktif yapılamaz. Önce görünür yapın.", "Uyarı", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        ' Reloading after this assignment moves the bullet and the bold font to the new row.
        layerManager.AktifKatman = katman
        LoadLayers()
        mainForm.SyncLayerComboBoxWithManager()
        mainForm.PanelCanvas.Invalidate()
        lblStatus.Text = $"Aktif katman: {katman.Name}"
    End Sub

    Private Sub BtnRefresh_Click(sender As Object, e As EventArgs) Handles btnRefresh.Click
        LoadLayers()
        lblStatus.Text = "Liste yenilendi"
    End Sub

    ''' <summary>
    ''' Turns checkbox toggles into Layer flag changes. The active layer can't be hidden, frozen or
    ''' locked; such a change is reverted in the cell and nothing is applied.
    ''' </summary>
    Private Sub DgvLayers_CellValueChanged(sender As Object, e As DataGridViewCellEventArgs) Handles dgvLayers.CellValueChanged
        If isUpdating Then Return
        ' RowIndex is -1 for the header row.
        If e.RowIndex < 0 OrElse e.RowIndex >= dgvLayers.Rows.Count Then Return

        Dim row = dgvLayers.Rows(e.RowIndex)
        Dim katman = TryCast(row.Tag, Layer)
        If katman Is Nothing Then Return

        Dim kolon = dgvLayers.Columns(e.ColumnIndex).Name
        ' A cell with no value counts as False.
        Dim yeniDeger = CBool(If(row.Cells(e.ColumnIndex).Value, False))

        Select Case kolon
            Case "colVisible"
                ' Aktif katman görünmez yapılamaz
                If katman Is layerManager.AktifKatman AndAlso Not yeniDeger Then
                    MessageBox.Show("Aktif katman kapatılamaz.", "Uyarı", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    ' The flag is raised around the revert so that writing the cell back doesn't
                    ' re-enter this handler.
                    isUpdating = True
                    row.Cells(e.ColumnIndex).Value = True
                    isUpdating = False
                    Return
                End If
                katman.LayerVisible = yeniDeger
            Case "colFrozen"
                ' Aktif katman dondurulamaz
                If katman Is layerManager.AktifKatman AndAlso yeniDeger Then
                    MessageBox.Show("Aktif katman dondurulamaz.", "Uyarı", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    isUpdating = True
                    row.Cells(e.ColumnIndex).Value = False
                    isUpdating = False
                    Return
                End If
                katman.Frozen = yeniDeger
            Case "colLocked"
                ' Aktif katman kilitlenemez
                If katman Is layerManager.AktifKatman AndAlso yeniDeger Then
                    MessageBox.Show("Aktif katman kilitlenemez.", "Uyarı", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    isUpdating = True
                    row.Cells(e.ColumnIndex).Value = False
                    isUpdating = False
                    Return
                End If
                katman.Locked = yeniDeger
            Case Else
                ' Other columns change no layer flag, so the canvas isn't redrawn.
                Return
        End Select

        mainForm.PanelCanvas.Invalidate()
        UpdateStatusLabel()
    End Sub

    ''' <summary>
    ''' A checkbox cell normally commits only when focus leaves it; committing while it is dirty
    ''' makes CellValueChanged fire on the click itself.
    ''' </summary>
    Private Sub DgvLayers_CurrentCellDirtyStateChanged(sender As Object, e As EventArgs) Handles dgvLayers.CurrentCellDirtyStateChanged
        If dgvLayers.IsCurrentCellDirty Then
            If TypeOf dgvLayers.CurrentCell Is DataGridViewCheckBoxCell Then
                dgvLayers.CommitEdit(DataGridViewDataErrorContexts.Commit)
            End If
        End If
    End Sub

    Private Sub DgvLayers_CellDoubleClick(sender As Object, e As DataGridViewCellEventArgs) Handles dgvLayers.CellDoubleClick
        If e.RowIndex < 0 Then Return
        Dim kolon = dgvLayers.Columns(e.ColumnIndex).Name
        ' The flag columns are excluded so that double-clicking a checkbox only toggles it and
        ' doesn't open the dialog.
        If kolon = "colVisible" OrElse kolon = "colFrozen" OrElse kolon = "colLocked" Then Return

        Dim katman = TryCast(dgvLayers.Rows(e.RowIndex).Tag, Layer)
        If katman Is Nothing Then Return

        Using dlg As New LayerDialog(katman)
            If dlg.ShowDialog(Me) = DialogResult.OK Then
                ' The comparison ignores case, so a change that differs only in case, such as
                ' "walls" to "Walls", is never applied.
                If Not String.Equals(katman.Name, dlg.LayerName, StringComparison.OrdinalIgnoreCase) Then
                    If katman.Name = "0" Then
                        MessageBox.Show("'0' katmanı yeniden adlandırılamaz.", "Uyarı", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                        ' Layer "0" keeps its name, but the colour, weight and line type from the
                        ' dialog are still applied below.
                        dlg.LayerName = "0"
                    Else
                        If layerManager.GetLayerByName(dlg.LayerName) IsNot Nothing Then
                            MessageBox.Show($"'{dlg.LayerName}' adında bir katman zaten var.",
                                          "Uyarı", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                            ' Returning here discards every change from the dialog, including
                            ' colour and line type.
                            Return
                        End If

                        ' Nesnelerin katman adını güncelle
                        Dim eskiAd = katman.Name
                        katman.Name = dlg.LayerName
                        For Each ent In mainForm.Entities
                            If ent IsNot Nothing AndAlso String.Equals(ent.Layer, eskiAd, StringComparison.OrdinalIgnoreCase) Then
                                ent.Layer = dlg.LayerName
                            End If
                        Next
                    End If
                End If

                ' These properties are applied on every OK path except the duplicate-name
                ' rejection.
                katman.Color = dlg.LayerColor
                katman.LineWeight = dlg.LayerThickness
                katman.LineType = dlg.LineType
                LoadLayers()
                mainForm.SyncLayerComboBoxWithManager()
                mainForm.PanelCanvas.Invalidate()
                lblStatus.Text = $"'{katman.Name}' katmanı güncellendi"
            End If
        End Using
    End Sub

    Private Sub DgvLayers_SelectionChanged(sender As Object, e As EventArgs) Handles dgvLayers.SelectionChanged
        UpdateStatusLabel()
    End Sub

    Private Sub LayerManagerForm_Disposed(sender As Object, e As EventArgs) Handles Me.Disposed
        aktifSatirFont.Dispose()
    End Sub

End Class
