''' <summary>
''' Removes unused drawing definitions in four independent passes: layers, text styles, dimension
''' styles and blocks. PurgeAll runs the selected passes in that fixed order and passes each one the
''' same entity list and one shared Details list. Each pass gathers the names in use into a
''' case-insensitive set, skips protected or read-only items, and collects what is left into a
''' separate list. Only then does it remove those items from the owning collection and log one line
''' per removal. The layer pass reads the block definitions before the block pass can delete any, so
''' a layer used only inside an unused block survives the current run.
''' </summary>
Public Class PurgeManager

    ''' <summary>
    ''' Kullanılmayan Katman, Yazı Stili, Ölçü Stili ve Blokları temizler.
    ''' </summary>
    Public Shared Function PurgeAll(entities As List(Of Entity),
                                    layerManager As LayerManager,
                                    includeLayers As Boolean,
                                    includeTextStyles As Boolean,
                                    includeDimStyles As Boolean,
                                    includeBlocks As Boolean) As PurgeResult

        ' The result starts with zero counts, and a disabled category leaves its count at zero.
        Dim result As New PurgeResult()
        ' A missing entity list counts as an empty drawing, so every unprotected item is unused.
        If entities Is Nothing Then entities = New List(Of Entity)()

        ' --- KATMANLARI TEMİZLE ---
        If includeLayers Then
            ' Each pass appends to result.Details, so its lines follow the pass order: layers,
            ' then text styles, dimension styles and blocks.
            result.LayersPurged = PurgeLayers(entities, layerManager, result.Details)
        End If

        ' --- YAZI STİLLERİNİ TEMİZLE ---
        If includeTextStyles Then
            result.TextStylesPurged = PurgeTextStyles(entities, result.Details)
        End If

        ' --- ÖLÇÜ STİLLERİNİ TEMİZLE ---
        If includeDimStyles Then
            result.DimStylesPurged = PurgeDimStyles(entities, result.Details)
        End If

        ' --- BLOKLARI TEMİZLE ---
        If includeBlocks Then
            result.BlocksPurged = PurgeBlocks(entities, result.Details)
        End If

        ' When no flag is set, the result holds only zeros and an empty Details list.
        Return result
    End Function

    ' =============================================
    ' KATMAN TEMİZLEME
    ' =============================================
    Private Shared Function PurgeLayers(entities As List(Of Entity),
                                        layerManager As LayerManager,
                                        details As List(Of String)) As Integer

        ' Without a layer manager or layer list there is nothing to compare, so the pass reports
        ' zero and adds no detail line.
        If layerManager Is Nothing OrElse layerManager.TumKatmanlar Is Nothing Then
            Return 0
        End If

        ' Kullanılan katmanları topla (büyük/küçük harf duyarlı değil)
        Dim usedLayerNames As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        ' A layer counts as used when any top-level entity names it, compared without regard to
        ' case.
        For Each ent As Entity In entities
            ' Nothing entries and empty layer names are skipped.
            If ent IsNot Nothing AndAlso Not String.IsNullOrEmpty(ent.Layer) Then
                usedLayerNames.Add(ent.Layer)
            End If
        Next

        ' Blok tanımı içindeki entity'lerin katmanlarını da ekle
        If BlockManager.Blocks IsNot Nothing Then
            ' Entities stored inside block definitions also mark their layers as used, even if no
            ' reference to that block exists.
            For Each kvp In BlockManager.Blocks
                If kvp.Value Is Nothing Then Continue For
                Dim blockDef As Block = kvp.Value
                ' An exception while reading one definition is swallowed, so that block adds only
                ' the names gathered before the failure.
                Try
                    If blockDef.Entities IsNot Nothing Then
                        For Each bEnt As Entity In blockDef.Entities
                            If bEnt IsNot Nothing AndAlso Not String.IsNullOrEmpty(bEnt.Layer) Then
                                usedLayerNames.Add(bEnt.Layer)
                            End If
                        Next
                    End If
                Catch
                End Try
            Next
        End If

        ' Aktif katman ve "0" katmanı korunacak
        Dim protectedLayers As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        ' Layer "0" and the active layer are kept even when nothing is drawn on them.
        protectedLayers.Add("0")
        If layerManager.AktifKatman IsNot Nothing Then
            protectedLayers.Add(layerManager.AktifKatman.Name)
        End If

        ' Layers are collected first and removed afterwards, because removing items from
        ' TumKatmanlar while enumerating it would break the For Each.
        Dim layersToRemove As New List(Of Layer)

        ' Example: with layers "0", "Walls", "Dims" and "Temp", active layer "Walls" and one
        ' entity on "dims", only "Temp" is selected, because "dims" matches "Dims" without regard
        ' to case.
        For Each lyr As Layer In layerManager.TumKatmanlar
            If lyr Is Nothing Then Continue For
            If protectedLayers.Contains(lyr.Name) Then Continue For
            If usedLayerNames.Contains(lyr.Name) Then Continue For
            layersToRemove.Add(lyr)
        Next

        For Each lyr As Layer In layersToRemove
            layerManager.TumKatmanlar.Remove(lyr)
            details.Add($"Katman silindi: '{lyr.Name}'")
        Next

        ' The count equals the number of layers selected and logged.
        Return layersToRemove.Count
    End Function

    ' =============================================
    ' YAZI STİLİ TEMİZLEME
    ' =============================================
    Private Shared Function PurgeTextStyles(entities As List(Of Entity),
                                            details As List(Of String)) As Integer

        ' The text style pass reads the shared TextStyleManager instance and does nothing if it or
        ' its style list is missing.
        Dim manager = TextStyleManager.Instance
        If manager Is Nothing OrElse manager.Styles Is Nothing Then
            Return 0
        End If

        ' Kullanılan yazı stillerini topla
        ' – Doğrudan TextEntity veya MTextEntity entity'lerden
        ' – Ölçü stillerinin TextStyleName'inden de
        Dim usedStyleNames As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        ' A text or multiline text entity marks the style whose name equals its FontFamily. Other
        ' entity types mark no text style.
        For Each ent As Entity In entities
            If ent Is Nothing Then Continue For

            ' Yazı entity'lerden topla
            If TypeOf ent Is TextEntity Then
                Dim te As TextEntity = CType(ent, TextEntity)
                If Not String.IsNullOrEmpty(te.FontFamily) Then
                    usedStyleNames.Add(te.FontFamily)
                End If
            ElseIf TypeOf ent Is MTextEntity Then
                Dim mte As MTextEntity = CType(ent, MTextEntity)
                If Not String.IsNullOrEmpty(mte.FontFamily) Then
                    usedStyleNames.Add(mte.FontFamily)
                End If
            End If
        Next

        ' Ölçü stillerinden de text stilleri topla
        If DimensionStyleManager.Instance IsNot Nothing Then
            ' The TextStyleName of each dimension style counts as a use, even for dimension styles
            ' that the dimension pass may delete later in the same call.
            For Each dimStyle In DimensionStyleManager.Instance.Styles
                If dimStyle IsNot Nothing AndAlso Not String.IsNullOrEmpty(dimStyle.TextStyleName) Then
                    usedStyleNames.Add(dimStyle.TextStyleName)
                End If
            Next
        End If

        ' Aktif stil korunacak
        Dim protectedStyles As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        If manager.ActiveStyle IsNot Nothing Then
            protectedStyles.Add(manager.ActiveStyle.Name)
        End If

        Dim stylesToRemove As New List(Of TextStyle)

        For Each ts As TextStyle In manager.Styles
            If ts Is Nothing Then Continue For
            ' Read-only styles are never removed, whatever their usage.
            If ts.IsReadOnly Then Continue For ' Standard sabit stili silme
            If protectedStyles.Contains(ts.Name) Then Continue For
            If usedStyleNames.Contains(ts.Name) Then Continue For
            stylesToRemove.Add(ts)
        Next

        ' As with layers, removal happens only after enumeration of manager.Styles has finished.
        For Each ts As TextStyle In stylesToRemove
            manager.Styles.Remove(ts)
            details.Add($"Yazı stili silindi: '{ts.Name}'")
        Next

        Return stylesToRemove.Count
    End Function

    ' =============================================
    ' ÖLÇÜ STİLİ TEMİZLEME
    ' =============================================
    Private Shared Function PurgeDimStyles(entities As List(Of Entity),
                                           details As List(Of String)) As Integer

        ' Dimension styles come from the shared DimensionStyleManager instance, the same one the
        ' text style pass reads.
        Dim manager = DimensionStyleManager.Instance
        If manager Is Nothing OrElse manager.Styles Is Nothing Then
            Return 0
        End If

        ' Kullanılan stil adlarını entity'lerden topla
        Dim usedStyleNames As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        For Each ent As Entity In entities
            If ent Is Nothing Then Continue For

            ' Only linear and aligned dimension entities are checked. A dimension style used only
            ' by another entity type counts as unused.
            If TypeOf ent Is LinearDimensionEntity Then
                Dim lde As LinearDimensionEntity = CType(ent, LinearDimensionEntity)
                If Not String.IsNullOrEmpty(lde.DimensionStyleName) Then
                    usedStyleNames.Add(lde.DimensionStyleName)
                End If
            ElseIf TypeOf ent Is AlignedDimensionEntity Then
                Dim ade As AlignedDimensionEntity = CType(ent, AlignedDimensionEntity)
                If Not String.IsNullOrEmpty(ade.DimensionStyleName) Then
                    usedStyleNames.Add(ade.DimensionStyleName)
                End If
            End If
        Next

        ' Aktif stil korunacak
        Dim protectedStyles As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        ' The active dimension style is protected by name, in the same way as the active layer and
        ' the active text style.
        If manager.ActiveStyle IsNot Nothing Then
            protectedStyles.Add(manager.ActiveStyle.Name)
        End If

        Dim stylesToRemove As New List(Of DimensionStyle)

        ' Dimension styles that are read-only, active or used are kept, and each remaining style
        ' is queued for removal.
        For Each dimStyle As DimensionStyle In manager.Styles
            If dimStyle Is Nothing Then Continue For
            If dimStyle.IsReadOnly Then Continue For
            If protectedStyles.Contains(dimStyle.Name) Then Continue For
            If usedStyleNames.Contains(dimStyle.Name) Then Continue For
            stylesToRemove.Add(dimStyle)
        Next

        For Each dimStyle As DimensionStyle In stylesToRemove
            manager.Styles.Remove(dimStyle)
            details.Add($"Ölçü stili silindi: '{dimStyle.Name}'")
        Next

        Return stylesToRemove.Count
    End Function

    ' =============================================
    ' BLOK TEMİZLEME
    ' =============================================
    Private Shared Function PurgeBlocks(entities As List(Of Entity),
                                        details As List(Of String)) As Integer

        ' The block pass has no active or read-only protection, so any definition that nothing
        ' references is removed.
        If BlockManager.Blocks Is Nothing Then
            Return 0
        End If

        ' Kullanılan blok referanslarını topla
        Dim usedBlockNames As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        ' Both BlockReference and BlockEntity count as uses through their BlockName.
        For Each ent As Entity In entities
            If TypeOf ent Is BlockReference Then
                Dim br As BlockReference = CType(ent, BlockReference)
                If Not String.IsNullOrEmpty(br.BlockName) Then
                    usedBlockNames.Add(br.BlockName)
                End If
            ElseIf TypeOf ent Is BlockEntity Then
                Dim be As BlockEntity = CType(ent, BlockEntity)
                If Not String.IsNullOrEmpty(be.BlockName) Then
                    usedBlockNames.Add(be.BlockName)
                End If
            End If
        Next

        ' Blok tanımları içindeki iç içe blok referanslarını da ekle
        For Each kvp In BlockManager.Blocks
            ' References nested inside any definition count as uses, including those in
            ' definitions removed in this same pass. Example: if unused block A contains the only
            ' reference to B, A is removed and B is kept until a later purge.
            If kvp.Value Is Nothing OrElse kvp.Value.Entities Is Nothing Then Continue For
            For Each bEnt As Entity In kvp.Value.Entities
                If TypeOf bEnt Is BlockReference Then
                    Dim nbr As BlockReference = CType(bEnt, BlockReference)
                    If Not String.IsNullOrEmpty(nbr.BlockName) Then usedBlockNames.Add(nbr.BlockName)
                ElseIf TypeOf bEnt Is BlockEntity Then
                    Dim nbe As BlockEntity = CType(bEnt, BlockEntity)
                    If Not String.IsNullOrEmpty(nbe.BlockName) Then usedBlockNames.Add(nbe.BlockName)
                End If
            Next
        Next

        ' Temizlenecek blokları belirle
        Dim toRemove As New List(Of String)
        ' Keys.ToList() takes a snapshot, so the later removals cannot disturb this enumeration.
        For Each blockName In BlockManager.Blocks.Keys.ToList()
            ' Definitions with an empty key are never selected.
            If String.IsNullOrEmpty(blockName) Then Continue For
            If usedBlockNames.Contains(blockName) Then Continue For
            toRemove.Add(blockName)
        Next

        For Each blockName As String In toRemove
            Try
                ' A failure while removing one block is swallowed, and no detail line is added for
                ' it.
                BlockManager.Blocks.Remove(blockName)
                details.Add($"Blok silindi: '{blockName}'")
            Catch
            End Try
        Next

        ' The count is the number of names selected for removal.
        Return toRemove.Count
    End Function

    ''' <summary>
    ''' Temizleme işlemlerinin sonucunu taşıyan iç sınıf.
    ''' </summary>
    Public Class PurgeResult
        ''' <summary>
        ''' Each count holds the number of items one pass removed. It stays zero when the pass was
        ''' not requested.
        ''' </summary>
        Public Property LayersPurged As Integer = 0
        Public Property TextStylesPurged As Integer = 0
        Public Property DimStylesPurged As Integer = 0
        Public Property BlocksPurged As Integer = 0
        ''' <summary>
        ''' Details starts as an empty list, and the passes fill it in the order they run.
        ''' </summary>
        Public Property Details As New List(Of String)()

        ''' <summary>
        ''' Example: 2 layers, 1 text style, 0 dimension styles and 3 blocks give a TotalCount of 6.
        ''' </summary>
        Public ReadOnly Property TotalCount As Integer
            Get
                Return LayersPurged + TextStylesPurged + DimStylesPurged + BlocksPurged
            End Get
        End Property
    End Class

End Class
