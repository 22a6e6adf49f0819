Imports System.Collections.Generic

''' <summary>
''' Kullanıcı ayarlarını temsil eden sınıf.
''' </summary>
Public Class UserSettings
    ''' <summary>
    ''' Both lists start empty, so they are never Nothing on a new instance. By default
    ''' Newtonsoft.Json fills an existing list instead of replacing it, so loaded items are
    ''' added to these.
    ''' </summary>
    Public Property TextStyles As New List(Of TextStyle)
    Public Property DimensionStyles As New List(Of DimensionStyle)
    ''' <summary>
    ''' These defaults stay in place when the loaded JSON leaves the property out.
    ''' </summary>
    Public Property ActiveTextStyleName As String = "Standart"
    Public Property ActiveDimStyleName As String = "Plan (1/50)"
    ''' <summary>
    ''' Uygulama kapatılırken veya yeni bir belge oluşturulurken
    ''' hatırlanması gereken son çizim dosyasının yolu.
    ''' </summary>
    Public Property LastOpenedFile As String = ""

    ''' <summary>
    ''' Ekranın arka plan rengi (ARGB olarak Int).
    ''' Color.ToArgb() ile kaydedilmeli,
    ''' yüklerken Color.FromArgb() ile geri oluşturulmalı.
    ''' </summary>
    Public Property BackgroundColorArgb As Int32 = System.Drawing.Color.White.ToArgb()

    ''' <summary>
    ''' Aktif ölçü birimi string karşılığı (örneğin "Meters", "Centimeters").
    ''' </summary>
    Public Property ActiveUnit As String = "Meters"

    ''' <summary>
    ''' Aktif katman adı.
    ''' </summary>
    Public Property ActiveLayerName As String = "0"

    ''' <summary>
    ''' Çizim sırasındaki varsayılan renk.
    ''' Genellikle "ByLayer" veya spesifik bir renk değeri.
    ''' </summary>
    Public Property CurrentDrawingColor As String = "ByLayer"

    ''' <summary>
    ''' Çizim sırasındaki varsayılan çizgi tipi.
    ''' Genellikle "ByLayer" veya spesifik bir çizgi tipi adı.
    ''' </summary>
    Public Property CurrentDrawingLineType As String = "ByLayer"

    ''' <summary>
    ''' Çizim sırasındaki varsayılan çizgi kalınlığı.
    ''' </summary>
    Public Property CurrentDrawingLineWeight As Single = 0.0F

    ''' <summary>
    ''' Zoom hızı değeri.
    ''' </summary>
    Public Property ZoomHizi As Single = 1.25F
End Class
