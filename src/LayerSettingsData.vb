''' <summary>
''' Bir katmanın ayarlarını depolayan veri sınıfı.
''' Bu sınıfın her bir örneği, CustomLayerManager'daki bir EnhancedLayer nesnesine karşılık gelir.
''' </summary>
Public Class LayerSettingsData
    ''' <summary>
    ''' Katmanın adı.
    ''' </summary>
    Public Property Name As String

    ''' <summary>
    ''' Katman rengini ARGB formatında depolar (örneğin, Color.ToArgb() ile alınabilir).
    ''' </summary>
    Public Property ColorArgb As Integer

    ''' <summary>
    ''' Katman çizgi kalınlığı (örneğin, mm cinsinden).
    ''' </summary>
    Public Property LineWeight As Single

    ''' <summary>
    ''' Katmanın çizgi tipini depolar (örneğin, "Continuous", "Dashed").
    ''' </summary>
    Public Property LineType As String

    ''' <summary>
    ''' Katmanın görünürlük durumunu gösterir (true ise görünür).
    ''' </summary>
    Public Property IsVisible As Boolean

    ''' <summary>
    ''' Katmanın kilitlenme durumunu gösterir (true ise kilitli).
    ''' </summary>
    Public Property IsLocked As Boolean

    ''' <summary>
    ''' Katmanın donma durumunu gösterir (true ise donmuş).
    ''' </summary>
    Public Property IsFrozen As Boolean
End Class
