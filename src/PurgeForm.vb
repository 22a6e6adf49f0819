' =====================================================================
'  PurgeForm — kullanılmayan tanımları seçilmiş filtreye göre temizler.
'  ShowDialog sonrası PurgeResult üzerinden sonuç okunur.
' =====================================================================

Public Class PurgeForm

    ''' <summary>
    ''' This stays Nothing when the dialog is cancelled or the confirmation is declined. Read it
    ''' only after DialogResult.OK.
    ''' </summary>
    Public Property PurgeResult As PurgeManager.PurgeResult

    ''' <summary>
    ''' The form only passes this list on to the PurgeManager functions and never changes it itself.
    ''' </summary>
    Private ReadOnly _entities As List(Of Entity)
    Private ReadOnly _layerManager As LayerManager

    Public Sub New(ByVal entities As List(Of Entity), ByVal layerManager As LayerManager)
        InitializeComponent()
        _entities = entities
        _layerManager = layerManager
    End Sub

    ''' <summary>
    ''' The handlers are attached here rather than in the designer, so every checkbox toggle reruns
    ''' LoadPreview. The first call fills the list before the dialog is shown.
    ''' </summary>
    Private Sub PurgeForm_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' Filtre değişimlerinde önizleme otomatik. Designer'da handle bağlanmış
        ' olmayan event'leri runtime'da ekle.
        AddHandler ChkLayers.CheckedChanged, AddressOf OnFilterChanged
        AddHandler ChkTextStyles.CheckedChanged, AddressOf OnFilterChanged
        AddHandler ChkDimStyles.CheckedChanged, AddressOf OnFilterChanged
        AddHandler ChkBlocks.CheckedChanged, AddressOf OnFilterChanged

        LoadPreview()
    End Sub

    Private Sub OnFilterChanged(sender As Object, e As EventArgs)
        LoadPreview()
    End Sub

    ''' <summary>
    ''' Silinecek tüm tanımları LstOnizleme'ye etiketli olarak listeler.
    ''' </summary>
    Private Sub LoadPreview()
        ' Clearing first keeps repeated filter toggles from stacking old entries on top of new
        ' ones.
        LstOnizleme.Items.Clear()
        Dim items As New List(Of String)

        ' These keep rules match the layer section of PurgeAll, so the preview lists the same
        ' layers the purge removes. Names compare case-insensitively, so an entity on layer
        ' "WALLS" protects a layer named "Walls".
        If ChkLayers.Checked AndAlso _layerManager IsNot Nothing AndAlso _layerManager.TumKatmanlar IsNot Nothing Then
            Dim used = PurgeManager.GetUsedLayerNames(_entities)
            Dim keep As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {"0"}
            If _layerManager.AktifKatman IsNot Nothing Then keep.Add(_layerManager.AktifKatman.Name)
            keep.UnionWith(used)

            For Each k As Layer In _layerManager.TumKatmanlar
                If k Is Nothing OrElse keep.Contains(k.Name) Then Continue For
                items.Add($"[KATMAN] '{k.Name}'")
            Next
        End If

        ' Read-only styles are skipped here just as PurgeAll skips them, so they never show in the
        ' preview.
        If ChkTextStyles.Checked AndAlso TextStyleManager.Instance IsNot Nothing AndAlso TextStyleManager.Instance.Styles IsNot Nothing Then
            Dim used = PurgeManager.GetUsedTextStyleNames(_entities)
            Dim keep As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            If TextStyleManager.Instance.ActiveStyle IsNot Nothing Then keep.Add(TextStyleManager.Instance.ActiveStyle.Name)
            keep.UnionWith(used)

            For Each ts As TextStyle In TextStyleManager.Instance.Styles
                If ts Is Nothing OrElse ts.IsReadOnly OrElse keep.Contains(ts.Name) Then Continue For
                items.Add($"[YAZI STİLİ] '{ts.Name}'")
            Next
        End If

        ' Dimension styles follow the text-style pattern, but their used names come only from
        ' linear and aligned dimension entities.
        If ChkDimStyles.Checked AndAlso DimensionStyleManager.Instance IsNot Nothing AndAlso DimensionStyleManager.Instance.Styles IsNot Nothing Then
            Dim used = PurgeManager.GetUsedDimensionStyleNames(_entities)
            Dim keep As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            If DimensionStyleManager.Instance.ActiveStyle IsNot Nothing Then keep.Add(DimensionStyleManager.Instance.ActiveStyle.Name)
            keep.UnionWith(used)

            For Each ds As DimensionStyle In DimensionStyleManager.Instance.Styles
                If ds Is Nothing OrElse ds.IsReadOnly OrElse keep.Contains(ds.Name) Then Continue For
                items.Add($"[ÖLÇÜ STİLİ] '{ds.Name}'")
            Next
        End If

        ' Blocks have no active-item exception. A block is protected only when GetUsedBlockNames
        ' returns its name.
        If ChkBlocks.Checked AndAlso BlockManager.Blocks IsNot Nothing Then
            Dim used = PurgeManager.GetUsedBlockNames(_entities)
            For Each bn As String In New List(Of String)(BlockManager.Blocks.Keys)
                If String.IsNullOrEmpty(bn) OrElse used.Contains(bn) Then Continue For
                items.Add($"[BLOK] '{bn}'")
            Next
        End If

        ' With nothing to list, a placeholder line is shown and the purge button is disabled, so
        ' PurgeAll cannot run from an empty preview.
        If items.Count = 0 Then
            LstOnizleme.Items.Add("(Silinecek öğe yok — çizim zaten temiz)")
            BtnPurge.Enabled = False
        Else
            For Each it As String In items
                LstOnizleme.Items.Add(it)
            Next
            BtnPurge.Enabled = True
        End If
    End Sub

    Private Sub BtnPurge_Click(sender As Object, e As EventArgs) Handles BtnPurge.Click
        ' Son kez kullanıcı onayı al. Geri alınamaz.
        Dim dr As DialogResult = MessageBox.Show(
            "Seçili öğeler kalıcı olarak silinecek." & vbCrLf & vbCrLf &
            "Devam etmek istiyor musunuz?",
            "PURGE Onayı",
            MessageBoxButtons.YesNo,
            MessageBoxIcon.Question)

        ' Any answer other than Yes leaves the dialog open with PurgeResult still Nothing.
        If dr <> DialogResult.Yes Then Exit Sub

        ' PurgeAll works out its own removal list from the same checkbox states; it does not use
        ' the preview strings. Its counts only include removals that succeeded, so a style whose
        ' RemoveStyle returns False is listed in the preview but not counted.
        PurgeResult = PurgeManager.PurgeAll(_entities, _layerManager,
                                            ChkLayers.Checked,
                                            ChkTextStyles.Checked,
                                            ChkDimStyles.Checked,
                                            ChkBlocks.Checked)
        ' Setting OK here is what tells the caller that PurgeResult now holds a value.
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub

    ''' <summary>
    ''' Cancel never assigns PurgeResult, so the caller must check for DialogResult.OK before
    ''' reading it.
    ''' </summary>
    Private Sub BtnIptal_Click(sender As Object, e As EventArgs) Handles BtnIptal.Click
        Me.DialogResult = DialogResult.Cancel
        Me.Close()
    End Sub

End Class
