' =====================================================================
'  QuickSelectForm — Özellikli Seçim (Quick Select).
'  Kullanıcı bir özellik ve çizimde bulunan değerlerinden birini seçer;
'  ShowDialog sonrası SelectedProperty / SelectedValue okunur,
'  eşleşen nesneler FilterEntities ile bulunur.
' =====================================================================

Public Class QuickSelectForm

    ' Özellik adları: CmbOzellik'te görünen ve SelectedProperty olarak dönen metinler.
    Public Const OzellikNesneTuru As String = "Nesne Türü"
    Public Const OzellikKatman As String = "Katman"
    Public Const OzellikRenk As String = "Renk"
    Public Const OzellikCizgiTipi As String = "Çizgi Tipi"
    Public Const OzellikCizgiKalinligi As String = "Çizgi Kalınlığı"

    ''' <summary>
    ''' Renk adları, renk açılır listesindeki ve Entity.GetEffectiveColor'daki adlarla aynıdır.
    ''' Aynı ARGB değerine sahip renk (adlı ya da FromArgb ile oluşturulmuş) hep aynı ada düşer.
    ''' </summary>
    Private Shared ReadOnly RenkAdlari As String() = {
        "Black", "White", "Red", "Green", "Blue", "Yellow", "Cyan", "Magenta", "Orange", "Purple", "Gray"
    }

    ''' <summary>
    ''' Both are set only when Tamam is pressed; after İptal they stay Nothing.
    ''' </summary>
    Public Property SelectedProperty As String
    Public Property SelectedValue As String

    Private ReadOnly _entities As List(Of Entity)
    Private ReadOnly _layerManager As LayerManager
    ''' <summary>
    ''' Only used to pre-choose a value: the first selected entity's value for the chosen property.
    ''' </summary>
    Private ReadOnly _mevcutSecim As IReadOnlyList(Of Entity)

    Public Sub New(ByVal entities As List(Of Entity), ByVal layerManager As LayerManager, ByVal mevcutSecim As IReadOnlyList(Of Entity))
        InitializeComponent()
        _entities = entities
        _layerManager = layerManager
        _mevcutSecim = mevcutSecim
    End Sub

    Private Sub QuickSelectForm_Load(sender As Object, e As EventArgs) Handles Me.Load
        CmbOzellik.Items.Clear()
        CmbOzellik.Items.AddRange(New Object() {OzellikNesneTuru, OzellikKatman, OzellikRenk, OzellikCizgiTipi, OzellikCizgiKalinligi})
        ' Setting the index raises SelectedIndexChanged, which fills the value list.
        CmbOzellik.SelectedIndex = 0
    End Sub

    Private Sub CmbOzellik_SelectedIndexChanged(sender As Object, e As EventArgs) Handles CmbOzellik.SelectedIndexChanged
        LoadValues()
    End Sub

    ''' <summary>
    ''' Seçili özelliğin çizimdeki farklı değerlerini CmbDeger'e sıralı olarak doldurur.
    ''' </summary>
    Private Sub LoadValues()
        CmbDeger.Items.Clear()
        Dim ozellik As String = TryCast(CmbOzellik.SelectedItem, String)

        ' Values are distinct ignoring case, since FilterEntities compares them that way.
        Dim degerler As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        If _entities IsNot Nothing AndAlso ozellik IsNot Nothing Then
            For Each ent As Entity In _entities
                If ent Is Nothing Then Continue For
                Dim deger As String = GetPropertyValue(ent, _layerManager, ozellik)
                If Not String.IsNullOrEmpty(deger) Then degerler.Add(deger)
            Next
        End If
        CmbDeger.Items.AddRange(degerler.OrderBy(Function(d) d, StringComparer.CurrentCultureIgnoreCase).ToArray())

        ' Mevcut seçim varsa ilk seçili nesnenin değeri ön seçilir, yoksa ilk değer.
        Dim secilecek As Integer = If(CmbDeger.Items.Count > 0, 0, -1)
        If _mevcutSecim IsNot Nothing AndAlso _mevcutSecim.Count > 0 AndAlso _mevcutSecim(0) IsNot Nothing AndAlso ozellik IsNot Nothing Then
            Dim secimDegeri As String = GetPropertyValue(_mevcutSecim(0), _layerManager, ozellik)
            For i As Integer = 0 To CmbDeger.Items.Count - 1
                If String.Equals(CStr(CmbDeger.Items(i)), secimDegeri, StringComparison.OrdinalIgnoreCase) Then
                    secilecek = i
                    Exit For
                End If
            Next
        End If
        CmbDeger.SelectedIndex = secilecek

        ' Boş çizimde seçilecek değer yoktur.
        BtnTamam.Enabled = CmbDeger.Items.Count > 0
    End Sub

    Private Sub BtnTamam_Click(sender As Object, e As EventArgs) Handles BtnTamam.Click
        If CmbOzellik.SelectedItem Is Nothing OrElse CmbDeger.SelectedItem Is Nothing Then Return
        SelectedProperty = CStr(CmbOzellik.SelectedItem)
        SelectedValue = CStr(CmbDeger.SelectedItem)
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub

    ''' <summary>
    ''' Verilen özelliği verilen değere eşit olan tüm nesneleri döndürür.
    ''' ByLayer değerler, çizim kodundaki gibi katman yöneticisinden çözülür.
    ''' Bilinmeyen özellik veya boş değer boş liste verir.
    ''' </summary>
    Public Shared Function FilterEntities(ByVal entities As List(Of Entity), ByVal layerManager As LayerManager, ByVal propertyName As String, ByVal value As String) As List(Of Entity)
        Dim sonuc As New List(Of Entity)
        If entities Is Nothing OrElse String.IsNullOrEmpty(propertyName) OrElse String.IsNullOrEmpty(value) Then Return sonuc

        For Each ent As Entity In entities
            If ent Is Nothing Then Continue For
            ' The same GetPropertyValue fills the value list, so a listed value always matches.
            If String.Equals(GetPropertyValue(ent, layerManager, propertyName), value, StringComparison.OrdinalIgnoreCase) Then
                sonuc.Add(ent)
            End If
        Next
        Return sonuc
    End Function

    ''' <summary>
    ''' Nesnenin özellik değerini metin olarak verir. Renk, çizgi tipi ve kalınlık, nesnenin
    ''' çizimde kullandığı GetEffectiveColor / GetEffectiveLineType / GetEffectiveLineWeight ile
    ''' çözülür; böylece ByLayer değerler katmanın değeri olur. Bilinmeyen özellik Nothing verir.
    ''' </summary>
    Private Shared Function GetPropertyValue(ByVal ent As Entity, ByVal layerManager As LayerManager, ByVal propertyName As String) As String
        Select Case propertyName
            Case OzellikNesneTuru
                ' Özellikler panelindeki tür adı: "LineEntity" → "Line".
                Return ent.GetType().Name.Replace("Entity", "")
            Case OzellikKatman
                Return If(ent.Layer, "")
            Case OzellikRenk
                ' GetEffectiveColor swaps black and white against the canvas background, so the
                ' two show as one value, as they do on screen.
                Return RenkMetni(ent.GetEffectiveColor(layerManager))
            Case OzellikCizgiTipi
                ' DashStyle adı: "Solid", "Dash", "Dot", "DashDot", "DashDotDot" ("Continuous" → "Solid").
                Return ent.GetEffectiveLineType(layerManager).ToString()
            Case OzellikCizgiKalinligi
                ' Kalınlık listesindeki biçim, ör. 0.25 → "0.25".
                Return ent.GetEffectiveLineWeight(layerManager).ToString("0.00", Globalization.CultureInfo.InvariantCulture)
            Case Else
                Return Nothing
        End Select
    End Function

    ''' <summary>
    ''' Renk listesindeki bir renkle aynı ARGB ise onun adı, değilse "R,G,B" (ör. "255,128,0").
    ''' </summary>
    Private Shared Function RenkMetni(ByVal renk As Color) As String
        For Each ad As String In RenkAdlari
            If Color.FromName(ad).ToArgb() = renk.ToArgb() Then Return ad
        Next
        Return $"{renk.R},{renk.G},{renk.B}"
    End Function

End Class
