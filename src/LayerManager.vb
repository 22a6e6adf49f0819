Public Class LayerManager
    ''' <summary>
    ''' Katmanların listesi.
    ''' </summary>
    Public Property Katmanlar As New List(Of Layer)

    ''' <summary>
    ''' Aktif katmanı temsil eder.
    ''' </summary>
    Public Property AktifKatman As Layer
    ''' <summary>
    ''' Tüm katmanların bir listesini sağlar.
    ''' </summary>
    Public ReadOnly Property TumKatmanlar As List(Of Layer)
        Get
            ' This returns the live list, not a copy, so items added through it skip AddLayer's
            ' duplicate and empty-name checks.
            Return Katmanlar
        End Get
    End Property

    ''' <summary>
    ''' LayerManager sınıfının yapıcı metodu.
    ''' </summary>
    Public Sub New()
        ' Varsayılan olarak '0' katmanı
        InitializeDefaultLayers()
    End Sub

    ''' <summary>
    ''' Varsayılan katmanları ekleyen metod.
    ''' </summary>
    Private Sub InitializeDefaultLayers()
        ' The default layer uses a 0.25 line weight and the "Continuous" line type, matching the
        ' defaults in GetOrCreateLayer.
        Dim varsayilanKatman As New Layer("0", Color.Black, 0.25F, "Continuous")
        Katmanlar.Add(varsayilanKatman)
        AktifKatman = varsayilanKatman
    End Sub

    ''' <summary>
    ''' Yeni bir katman ekleyen metod.
    ''' </summary>
    Public Sub AddLayer(layer As Layer)
        If layer Is Nothing OrElse String.IsNullOrEmpty(layer.Name) Then
            Return ' Ekleme yapılamaz
        End If

        ' Names are compared ordinally ignoring case, so "Duvar" and "DUVAR" count as the same
        ' layer and the second one is silently dropped.
        If Katmanlar.Any(Function(k) String.Equals(k.Name, layer.Name, StringComparison.OrdinalIgnoreCase)) Then
            Return ' Katman zaten mevcut
        End If

        Katmanlar.Add(layer)

        ' The constructor always sets layer "0" as active, so this only applies after AktifKatman
        ' has been set to Nothing through its public setter.
        If AktifKatman Is Nothing Then
            AktifKatman = layer
        End If
    End Sub

    ''' <summary>
    ''' Katman bulma işlemini gerçekleştiren metod.
    ''' </summary>
    ''' <param name="layerName">Aranacak katmanın adı.</param>
    ''' <returns>Bulunan katman.</returns>
    Public Function GetLayerByName(layerName As String) As Layer
        If String.IsNullOrEmpty(layerName) Then Return Nothing

        ' This returns the first case-insensitive match in list order.
        For Each katman As Layer In TumKatmanlar
            If String.Equals(katman.Name, layerName, StringComparison.OrdinalIgnoreCase) Then
                Return katman
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Katmanı bulup yoksa oluşturan metod.
    ''' </summary>
    Public Function GetOrCreateLayer(layerName As String, Optional color As Color = Nothing, Optional lineWeight As Single = 0.25F, Optional lineType As String = "Continuous") As Layer
        ' An empty name resolves to the default layer "0" rather than creating an unnamed layer.
        If String.IsNullOrEmpty(layerName) Then
            layerName = "0"
        End If

        Dim existing = GetLayerByName(layerName)
        If existing IsNot Nothing Then
            Return existing
        End If

        ' Color is a structure, so an omitted colour arrives as Color.Empty and is replaced with
        ' black; passing Color.Empty explicitly also gives black.
        Dim katman As New Layer(layerName, If(color = Nothing, Color.Black, color), lineWeight, If(String.IsNullOrEmpty(lineType), "Continuous", lineType))
        Katmanlar.Add(katman)
        If AktifKatman Is Nothing Then
            AktifKatman = katman
        End If
        Return katman
    End Function

    ''' <summary>
    ''' Katman silme işlemini gerçekleştiren metod.
    ''' </summary>
    ''' <param name="layerName">Silinecek katmanın adı.</param>
    Public Sub RemoveLayer(layerName As String)
        Dim katman As Layer = GetLayerByName(layerName)
        ' An unknown or empty name is a no-op rather than an error.
        If katman IsNot Nothing Then
            ' Layer "0" and the active layer are protected. The active check compares by
            ' reference, so the current layer must be changed before it can be removed.
            If katman.Name = "0" Then
                Throw New InvalidOperationException("Varsayılan '0' katmanı silinemez.")
            End If
            If katman Is AktifKatman Then
                Throw New InvalidOperationException("Aktif katman silinemez.")
            End If
            Katmanlar.Remove(katman)
        End If
    End Sub

    ''' <summary>
    ''' Aktif katmanı değiştiren metod.
    ''' </summary>
    ''' <param name="layerName">Aktif olarak ayarlanacak katmanın adı.</param>
    Public Sub SetCurrentLayer(layerName As String)
        Dim katman As Layer = GetLayerByName(layerName)
        If katman IsNot Nothing Then
            AktifKatman = katman
        Else
            ' Unlike RemoveLayer, an unknown or empty name throws here, and the active layer stays
            ' unchanged.
            Throw New ArgumentException($"'{layerName}' adında bir katman bulunamadı.")
        End If
    End Sub

    ''' <summary>
    ''' Tüm katmanları görünür yapan metod.
    ''' </summary>
    Public Sub ShowAllLayers()
        For Each layer As Layer In Katmanlar
            layer.LayerVisible = True
        Next
    End Sub

    ''' <summary>
    ''' Tüm katmanları gizleyen metod.
    ''' </summary>
    Public Sub HideAllLayers()
        For Each layer As Layer In Katmanlar
            ' Varsayılan '0' katmanı gizlenmesin
            If layer.Name <> "0" Then
                layer.LayerVisible = False
            End If
        Next
    End Sub

    ''' <summary>
    ''' Tüm katmanları eritir (dondurmaz).
    ''' </summary>
    Public Sub ThawAllLayers()
        For Each layer As Layer In Katmanlar
            layer.Frozen = False
        Next
    End Sub

    ''' <summary>
    ''' Tüm katmanları kilitler.
    ''' </summary>
    Public Sub LockAllLayers()
        For Each layer As Layer In Katmanlar
            layer.Locked = True
        Next
    End Sub

    ''' <summary>
    ''' Tüm katmanların kilidini kaldırır.
    ''' </summary>
    Public Sub UnlockAllLayers()
        For Each layer As Layer In Katmanlar
            layer.Locked = False
        Next
    End Sub

    ''' <summary>
    ''' Görünür olan katmanları filtreler ve listeler.
    ''' </summary>
    ''' <returns>Görünür katmanları içeren bir liste.</returns>
    Public Function GetVisibleLayers() As List(Of Layer)
        Return Katmanlar.Where(Function(k) k.LayerVisible).ToList()
    End Function

    ''' <summary>
    ''' Dondurulmamış katmanları filtreler ve listeler.
    ''' </summary>
    ''' <returns>Dondurulmamış katmanları içeren bir liste.</returns>
    Public Function GetThawedLayers() As List(Of Layer)
        Return Katmanlar.Where(Function(k) Not k.Frozen).ToList()
    End Function

    ''' <summary>
    ''' Kilidi açık olan katmanları filtreler ve listeler.
    ''' </summary>
    ''' <returns>Kilidi açık olan katmanları içeren bir liste.</returns>
    Public Function GetUnlockedLayers() As List(Of Layer)
        Return Katmanlar.Where(Function(k) Not k.Locked).ToList()
    End Function

    ''' <summary>
    ''' Katman üzerindeki nesnelerin çizilebilirliğini kontrol eder.
    ''' </summary>
    ''' <param name="entity">Kontrol edilecek nesne</param>
    ''' <returns>Çiziliyorsa True, değilse False</returns>
    Public Function CanDrawEntity(entity As Entity) As Boolean
        ' An entity with no layer, or with a layer name not in the list, is treated as drawable.
        If entity Is Nothing OrElse entity.Layer Is Nothing Then Return True

        Dim katman As Layer = GetLayerByName(entity.Layer)
        If katman Is Nothing Then Return True

        Return katman.IsAvailable
    End Function

    ''' <summary>
    ''' Kullanıcının bir nesneyi seçebilmesini kontrol eder.
    ''' </summary>
    ''' <param name="entity">Kontrol edilecek nesne</param>
    ''' <returns>Seçilebiliyorsa True, değilse False</returns>
    Public Function CanSelectEntity(entity As Entity) As Boolean
        ' The same fallback applies to selection: missing or unknown layers never block selecting.
        If entity Is Nothing OrElse entity.Layer Is Nothing Then Return True

        Dim katman As Layer = GetLayerByName(entity.Layer)
        If katman Is Nothing Then Return True

        Return katman.IsEditable
    End Function

    ''' <summary>
    ''' Katman durumu hakkında bir rapor üretir.
    ''' </summary>
    Public Function GetLayerStatusReport() As String
        Dim rapor As New List(Of String)
        rapor.Add($"Toplam Katman: {Katmanlar.Count}")
        rapor.Add($"Görünür: {GetVisibleLayers().Count}")
        ' Frozen and locked are counted independently, so one layer can appear in several of these
        ' lines.
        rapor.Add($"Dondurulmuş: {Katmanlar.Where(Function(k) k.Frozen).Count()}")
        rapor.Add($"Kilitli: {Katmanlar.Where(Function(k) k.Locked).Count()}")
        If AktifKatman IsNot Nothing Then
            rapor.Add($"Aktif Katman: {AktifKatman.Name}")
        Else
            rapor.Add("Aktif Katman: (yok)")
        End If
        ' This produces five CRLF-separated lines in a fixed order.
        Return String.Join(vbCrLf, rapor)
    End Function

    ''' <summary>
    ''' Katmanları isme göre sıralar.
    ''' </summary>
    Public Sub SortLayersByName()
        ' This assigns a new list instead of sorting in place, so any list reference obtained
        ' earlier no longer reflects later changes. The default string comparer is
        ' culture-sensitive, unlike the ordinal, case-insensitive name lookups.
        Katmanlar = Katmanlar.OrderBy(Function(k) k.Name).ToList()
    End Sub

    ''' <summary>
    ''' Katmanları renge göre sıralar.
    ''' </summary>
    Public Sub SortLayersByColor()
        ' ToArgb puts alpha in the high byte of a signed integer, so opaque colours are negative
        ' and sort before translucent ones. For example, black is -16777216 and white is -1.
        Katmanlar = Katmanlar.OrderBy(Function(k) k.Color.ToArgb()).ToList()
    End Sub

    ''' <summary>
    ''' Belirtilen katmanı kopyalar.
    ''' </summary>
    ''' <param name="originalLayer">Kopyalanacak katman.</param>
    ''' <param name="newName">Kopya katmanın adı.</param>
    ''' <returns>Yeni kopyalanan katman.</returns>
    Public Function CloneLayer(originalLayer As Layer, newName As String) As Layer
        ' Unlike AddLayer, a duplicate name here throws instead of being ignored, and the clone
        ' never becomes the active layer.
        If Katmanlar.Any(Function(k) String.Equals(k.Name, newName, StringComparison.OrdinalIgnoreCase)) Then
            Throw New ArgumentException($"'{newName}' adında bir katman zaten mevcut.")
        End If

        ' Visibility, freeze and lock state are copied after construction, so the clone starts in
        ' the same state as the original.
        Dim yeniKatman As New Layer(newName, originalLayer.Color, originalLayer.LineWeight, originalLayer.LineType)
        yeniKatman.LayerVisible = originalLayer.LayerVisible
        yeniKatman.Frozen = originalLayer.Frozen
        yeniKatman.Locked = originalLayer.Locked

        Katmanlar.Add(yeniKatman)
        Return yeniKatman
    End Function

    ''' <summary>
    ''' Katmanları belirli bir kritere göre filtreleyen metod.
    ''' </summary>
    ''' <param name="isVisible">Katmanın görünürlüğü.</param>
    ''' <returns>Görünürlüğe göre filtrelenmiş katmanların listesi.</returns>
    Public Function FilterLayersByVisibility(isVisible As Boolean) As List(Of Layer)
        Return Katmanlar.Where(Function(k) k.LayerVisible = isVisible).ToList()
    End Function

    ''' <summary>
    ''' Katmanları belirli bir kritere göre filtreleyen metod.
    ''' </summary>
    ''' <param name="isFrozen">Katmanın dondurulup dondurulmadığı.</param>
    ''' <returns>Donma durumuna göre filtrelenmiş katmanların listesi.</returns>
    Public Function FilterLayersByFreezeState(isFrozen As Boolean) As List(Of Layer)
        Return Katmanlar.Where(Function(k) k.Frozen = isFrozen).ToList()
    End Function

    ''' <summary>
    ''' Katmanları belirli bir kritere göre filtreleyen metod.
    ''' </summary>
    ''' <param name="isLocked">Katmanın kilitli olup olmadığı.</param>
    ''' <returns>Kilitlilik durumuna göre filtrelenmiş katmanların listesi.</returns>
    Public Function FilterLayersByLockState(isLocked As Boolean) As List(Of Layer)
        Return Katmanlar.Where(Function(k) k.Locked = isLocked).ToList()
    End Function

    ''' <summary>
    ''' Katmanların görünürlüğünü belirten metod.
    ''' </summary>
    ''' <param name="layerNames">Görünürlüğü değiştirilecek katmanların isimleri.</param>
    ''' <param name="isVisible">Görünürlük durumu.</param>
    Public Sub SetVisibilityForLayers(layerNames As List(Of String), isVisible As Boolean)
        ' Unknown names are skipped silently. The other bulk setters below behave the same way.
        For Each layerName As String In layerNames
            Dim katman As Layer = GetLayerByName(layerName)
            If katman IsNot Nothing Then
                katman.LayerVisible = isVisible
            End If
        Next
    End Sub

    ''' <summary>
    ''' Katmanların donma durumunu ayarlayan metod.
    ''' </summary>
    ''' <param name="layerNames">Donma durumu değiştirilecek katmanların isimleri.</param>
    ''' <param name="isFrozen">Donma durumu.</param>
    Public Sub SetFreezeStateForLayers(layerNames As List(Of String), isFrozen As Boolean)
        For Each layerName As String In layerNames
            Dim katman As Layer = GetLayerByName(layerName)
            If katman IsNot Nothing Then
                katman.Frozen = isFrozen
            End If
        Next
    End Sub

    ''' <summary>
    ''' Katmanların kilit durumunu ayarlayan metod.
    ''' </summary>
    ''' <param name="layerNames">Kilit durumu değiştirilecek katmanların isimleri.</param>
    ''' <param name="isLocked">Kilit durumu.</param>
    Public Sub SetLockStateForLayers(layerNames As List(Of String), isLocked As Boolean)
        For Each layerName As String In layerNames
            Dim katman As Layer = GetLayerByName(layerName)
            If katman IsNot Nothing Then
                katman.Locked = isLocked
            End If
        Next
    End Sub
End Class
