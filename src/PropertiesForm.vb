' Tool window that shows the current selection in a PropertyGrid. One entity is wrapped in
' EntityPropertiesWrapper, several in MultipleSelectionProperties, and none clears the grid. The
' owner pushes new selections through UpdateProperties. After each edit, an owning Form1 is told
' to drop cached bounds, save state, resync layers and repaint.
Imports System.Drawing
Imports System.Windows.Forms

''' <summary>
''' QCAD tarzı Özellikler paneli.
''' Seçilen nesnelerin özelliklerini gösterir ve düzenlemeye olanak tanır.
''' </summary>
Partial Public Class PropertiesForm
    Inherits Form

    ''' <summary>
    ''' The list is kept by reference and must not be Nothing, since LoadProperties reads Count and
    ''' the change handler iterates it.
    ''' </summary>
    Private selectedEntities As List(Of Entity)

    Public Sub New(entities As List(Of Entity))
        selectedEntities = entities
        InitializeForm()
        LoadProperties()
    End Sub

    Private Sub InitializeForm()
        Me.Text = "Özellikler"
        Me.Size = New Size(350, 600)
        Me.StartPosition = FormStartPosition.Manual

        ' Sağ üst köşeye yapıştır — monitör genişliğini kullan
        Dim screenWidth = Screen.PrimaryScreen.WorkingArea.Width
        ' The window is placed 20 px from the primary screen's right edge; on a 1920 px working
        ' area, x = 1920-350-20 = 1550 and y = 100.
        Me.Location = New Point(screenWidth - Me.Width - 20, 100)
        Me.FormBorderStyle = FormBorderStyle.SizableToolWindow
        propertyGrid.Dock = DockStyle.Fill
        propertyGrid.ToolbarVisible = True
        propertyGrid.HelpVisible = True
        AddHandler propertyGrid.PropertyValueChanged, AddressOf PropertyGrid_PropertyValueChanged

        btnClose.Text = "Kapat"
        btnClose.Dock = DockStyle.Bottom
        btnClose.Height = 30

        Me.Controls.Add(propertyGrid)
        Me.Controls.Add(btnClose)
    End Sub

    Public Sub UpdateProperties(entities As List(Of Entity))
        selectedEntities = entities
        LoadProperties()
    End Sub

    Private Sub LoadProperties()
        If selectedEntities.Count = 1 Then
            Dim entity = selectedEntities(0)
            ' Nesne tipine göre özellikleri yükle
            propertyGrid.SelectedObject = New EntityPropertiesWrapper(entity)
            ' The title strips "Entity" from the type name, so a type named LineEntity shows as
            ' "Line".
            Me.Text = $"Özellikler - {entity.GetType().Name.Replace("Entity", "")}"
        ElseIf selectedEntities.Count > 1 Then
            ' Birden fazla nesne: ortak özellikleri göster
            propertyGrid.SelectedObject = New MultipleSelectionProperties(selectedEntities)
            Me.Text = $"Özellikler - {selectedEntities.Count} nesne"
        Else
            ' Hiç seçilmemiş
            propertyGrid.SelectedObject = Nothing
            Me.Text = "Özellikler - Seçim yok"
        End If
    End Sub

    ''' <summary>
    ''' Özellik değiştiğinde bildir.
    ''' </summary>
    Private Sub PropertyGrid_PropertyValueChanged(sender As Object, e As PropertyValueChangedEventArgs)
        ' Edits are propagated only when the owner is Form1. Otherwise entities change, but
        ' nothing is saved or redrawn.
        If Me.Owner IsNot Nothing AndAlso TypeOf Me.Owner Is Form1 Then
            Dim mainForm = CType(Me.Owner, Form1)
            ' The grid's setters move geometry without clearing the cached bounds.
            For Each ent In selectedEntities
                ent.InvalidateBoundsCache()
            Next
            ' Bounds are invalidated before the spatial grid is marked dirty, saved and repainted,
            ' so those steps see current geometry.
            mainForm.MarkSpatialGridDirty()
            mainForm.SaveState()
            mainForm.SyncLayerComboBoxWithManager()
            mainForm.PanelCanvas.Invalidate()
            mainForm.UpdatePropertiesPanel()
        End If
    End Sub

    Private Sub btnClose_Click(sender As Object, e As EventArgs) Handles btnClose.Click
        Me.Close()
    End Sub

    Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
        ' Only the base behaviour runs; closing is never cancelled here.
        MyBase.OnFormClosing(e)
    End Sub
End Class
