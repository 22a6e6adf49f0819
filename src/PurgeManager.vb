' =====================================================================
'  PurgeManager — çizimde kullanılmayan tanımları (katman, yazı stili,
'  ölçü stili, blok) temizler.
' =====================================================================

Public Module PurgeManager

    ''' <summary>
    ''' Purge sonucu — kaç tanım silindi, kaç blok silindi.
    ''' </summary>
    Public Class PurgeResult
        ''' <summary>Silinen katman sayısı</summary>
        Public LayersPurged As Integer
        ''' <summary>Silinen yazı stili sayısı</summary>
        Public TextStylesPurged As Integer
        ''' <summary>Silinen ölçü stili sayısı</summary>
        Public DimStylesPurged As Integer
        ''' <summary>Silinen blok tanım sayısı</summary>
        Public BlocksPurged As Integer
        ''' <summary>Toplam kaç entity parçası temizlendi</summary>
        Public EntitiesCleaned As Integer
        Public ReadOnly Property TotalCount As Integer
            Get
                Return LayersPurged + TextStylesPurged + DimStylesPurged + BlocksPurged
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Listede geçen entity'lerin kullandığı katman adlarını toplar.
    ''' </summary>
    Public Function GetUsedLayerNames(ByVal entities As List(Of Entity)) As HashSet(Of String)
        ' Names are compared without regard to case, so an entity on layer "walls" keeps a layer
        ' named "WALLS". The same rule holds in every name set in this module.
        Dim [set] As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        ' With no entity list nothing counts as used, so PurgeAll then removes every definition
        ' that is not protected in some other way.
        If entities Is Nothing Then Return [set]
        For Each entity As Entity In entities
            If entity IsNot Nothing AndAlso Not String.IsNullOrEmpty(entity.Layer) Then
                [set].Add(entity.Layer)
            End If
        Next
        ' Layers used only inside block definitions count as used too.
        If BlockManager.Blocks IsNot Nothing Then
            For Each blockDef As Block In BlockManager.Blocks.Values
                If blockDef Is Nothing OrElse blockDef.Entities Is Nothing Then Continue For
                For Each bEnt As Entity In blockDef.Entities
                    If bEnt IsNot Nothing AndAlso Not String.IsNullOrEmpty(bEnt.Layer) Then [set].Add(bEnt.Layer)
                Next
            Next
        End If
        Return [set]
    End Function

    ''' <summary>
    ''' Listede geçen text stili adlarını toplar. Hem TextEntity hem MTextEntity
    ''' entity'lerinin FontFamily özelliği kullanılır — FontFamily değeri
    ''' karşılık gelen yazı stilinin adıdır.
    ''' </summary>
    Public Function GetUsedTextStyleNames(ByVal entities As List(Of Entity)) As HashSet(Of String)
        Dim [set] As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        If entities Is Nothing Then Return [set]

        For Each entity As Entity In entities
            If entity Is Nothing Then Continue For

            ' FontFamily is taken as the style name, so an entity whose FontFamily matches no
            ' style protects nothing.
            If TypeOf entity Is TextEntity Then
                Dim t = DirectCast(entity, TextEntity)
                If Not String.IsNullOrEmpty(t.FontFamily) Then [set].Add(t.FontFamily)
            ElseIf TypeOf entity Is MTextEntity Then
                Dim m = DirectCast(entity, MTextEntity)
                If Not String.IsNullOrEmpty(m.FontFamily) Then [set].Add(m.FontFamily)
            End If
        Next

        ' Boyutun kendi stilleri de "kullanılıyor" sayılmalı.
        If DimensionStyleManager.Instance IsNot Nothing Then
            ' PurgeAll removes text styles before dimension styles. A text style used only by a
            ' dimension style that is removed in the same run therefore stays until the next
            ' purge.
            For Each ds As DimensionStyle In DimensionStyleManager.Instance.Styles
                If ds Is Nothing Then Continue For
                If Not String.IsNullOrEmpty(ds.TextStyleName) Then
                    [set].Add(ds.TextStyleName)
                End If
            Next
        End If

        Return [set]
    End Function

    ''' <summary>
    ''' Listede geçen dimension stillerini toplar (Linear/Aligned Dimension
    ''' entity'lerinden).
    ''' </summary>
    Public Function GetUsedDimensionStyleNames(ByVal entities As List(Of Entity)) As HashSet(Of String)
        Dim [set] As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        If entities Is Nothing Then Return [set]

        For Each entity As Entity In entities
            If entity Is Nothing Then Continue For

            ' Only these two entity types are read, so a dimension style counts as used only
            ' through one of them.
            If TypeOf entity Is LinearDimensionEntity Then
                Dim d = DirectCast(entity, LinearDimensionEntity)
                If Not String.IsNullOrEmpty(d.DimensionStyleName) Then [set].Add(d.DimensionStyleName)
            ElseIf TypeOf entity Is AlignedDimensionEntity Then
                Dim a = DirectCast(entity, AlignedDimensionEntity)
                If Not String.IsNullOrEmpty(a.DimensionStyleName) Then [set].Add(a.DimensionStyleName)
            End If
        Next

        Return [set]
    End Function

    ''' <summary>
    ''' Çizimde BlockReference olarak geçen blok adlarını toplar. INSERT
    ''' edilmemiş ama tanımı olan blok'lar (BlockEntity, layer/self-DXF
    ''' broadcast — import_dxf'dan akan IsLayerBlock marker'lı block_info)
    ''' de koruma listesine girer; aksi halde purge her layer/self-broadcast
    ''' import sonrası onlari siler ve diger layer'lar bosalir.
    ''' </summary>
    Public Function GetUsedBlockNames(ByVal entities As List(Of Entity)) As HashSet(Of String)
        Dim [set] As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        If entities Is Nothing Then Return [set]

        For Each entity As Entity In entities
            If entity Is Nothing Then Continue For

            If TypeOf entity Is BlockReference Then
                Dim br = DirectCast(entity, BlockReference)
                If Not String.IsNullOrEmpty(br.BlockName) Then [set].Add(br.BlockName)
            ElseIf TypeOf entity Is BlockEntity Then
                ' Layer placeholder ve self-DXF broadcast block'ları gibi
                ' INSERT edilmemiş ama definition'ı olan blok entity'leri de
                ' "kullanılıyor" say
                Dim be = DirectCast(entity, BlockEntity)
                If Not String.IsNullOrEmpty(be.BlockName) Then [set].Add(be.BlockName)
            End If
        Next

        ' Blok tanımları içindeki iç içe blok referanslarını da ekle
        For Each kvp In BlockManager.Blocks
            If kvp.Value Is Nothing OrElse kvp.Value.Entities Is Nothing Then Continue For
            For Each bEnt As Entity In kvp.Value.Entities
                Dim nbr = TryCast(bEnt, BlockReference)
                If nbr IsNot Nothing AndAlso Not String.IsNullOrEmpty(nbr.BlockName) Then [set].Add(nbr.BlockName)
            Next
        Next

        Return [set]
    End Function

    ''' <summary>
    ''' Tüm tanımları kullanımda olmayanlardan temizleyen ana API.
    ''' Not geri alınamaz; UI bu işlem öncesi kullanıcı onayı almalı.
    ''' </summary>
    ''' <param name="entities">Çizimdeki tüm entity listesi (silinmez).</param>
    ''' <param name="layerManager">Katman yöneticisi (sistem katmanları korunur).</param>
    Public Function PurgeAll(ByVal entities As List(Of Entity),
                             ByVal layerManager As LayerManager,
                             ByVal purgeLayers As Boolean,
                             ByVal purgeTextStyles As Boolean,
                             ByVal purgeDimStyles As Boolean,
                             ByVal purgeBlocks As Boolean) As PurgeResult

        ' Every count starts at zero, so a category that is not chosen, or whose manager is
        ' missing, reports 0.
        Dim result As New PurgeResult

        ' ----- KATMANLAR -----
        If purgeLayers AndAlso layerManager IsNot Nothing AndAlso layerManager.TumKatmanlar IsNot Nothing Then
            Dim usedLayers = GetUsedLayerNames(entities)

            ' Korunanlar: aktif katman + varsayılan "0" + entity'lerin kullandıkları.
            Dim keep As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {"0"}
            If layerManager.AktifKatman IsNot Nothing Then
                keep.Add(layerManager.AktifKatman.Name)
            End If
            keep.UnionWith(usedLayers)

            ' Names are gathered first and deleted in a second loop so that TumKatmanlar is not
            ' changed while it is being enumerated.
            Dim toRemove As New List(Of String)
            For Each k As Layer In layerManager.TumKatmanlar
                If k Is Nothing Then Continue For
                If keep.Contains(k.Name) Then Continue For
                toRemove.Add(k.Name)
            Next

            For Each name In toRemove
                ' "0" and the active layer are kept above, so RemoveLayer does not refuse these.
                layerManager.RemoveLayer(name)
                result.LayersPurged += 1
            Next
        End If

        ' ----- YAZI STİLLERİ -----
        If purgeTextStyles AndAlso TextStyleManager.Instance IsNot Nothing AndAlso TextStyleManager.Instance.Styles IsNot Nothing Then
            Dim usedStyles = GetUsedTextStyleNames(entities)
            ' Korunanlar: kullanımda olanlar + aktif stil.
            Dim keep As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            If TextStyleManager.Instance.ActiveStyle IsNot Nothing Then
                keep.Add(TextStyleManager.Instance.ActiveStyle.Name)
            End If
            keep.UnionWith(usedStyles)

            ' Styles are collected before removal for the same reason as the layers. Read-only
            ' styles are never removed, even when unused.
            Dim toRemove As New List(Of TextStyle)
            For Each ts As TextStyle In TextStyleManager.Instance.Styles
                If ts Is Nothing OrElse ts.IsReadOnly Then Continue For
                If keep.Contains(ts.Name) Then Continue For
                toRemove.Add(ts)
            Next

            For Each ts In toRemove
                If TextStyleManager.Instance.RemoveStyle(ts.Name) Then
                    result.TextStylesPurged += 1
                End If
            Next
        End If

        ' ----- ÖLÇÜ STİLLERİ -----
        If purgeDimStyles AndAlso DimensionStyleManager.Instance IsNot Nothing AndAlso DimensionStyleManager.Instance.Styles IsNot Nothing Then
            Dim usedDims = GetUsedDimensionStyleNames(entities)
            Dim keep As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            ' As with text styles, the active dimension style survives even when no entity uses
            ' it.
            If DimensionStyleManager.Instance.ActiveStyle IsNot Nothing Then
                keep.Add(DimensionStyleManager.Instance.ActiveStyle.Name)
            End If
            keep.UnionWith(usedDims)

            Dim toRemove As New List(Of DimensionStyle)
            For Each ds As DimensionStyle In DimensionStyleManager.Instance.Styles
                If ds Is Nothing OrElse ds.IsReadOnly Then Continue For
                If keep.Contains(ds.Name) Then Continue For
                toRemove.Add(ds)
            Next

            For Each ds In toRemove
                If DimensionStyleManager.Instance.RemoveStyle(ds) Then
                    result.DimStylesPurged += 1
                End If
            Next
        End If

        ' ----- BLOKLAR -----
        If purgeBlocks AndAlso BlockManager.Blocks IsNot Nothing Then
            Dim usedBlocks = GetUsedBlockNames(entities)

            ' The keys are copied because Remove changes Blocks during the loop.
            Dim blockNames = New List(Of String)(BlockManager.Blocks.Keys)
            For Each bn In blockNames
                If String.IsNullOrEmpty(bn) Then Continue For
                ' A block is kept only when its name appears on a BlockReference or BlockEntity in
                ' the entity list.
                If usedBlocks.Contains(bn) Then Continue For

                ' A failed Remove leaves the block in place and adds nothing to BlocksPurged.
                If BlockManager.Blocks.Remove(bn) Then
                    result.BlocksPurged += 1
                End If
            Next
        End If

        Return result
    End Function

End Module
