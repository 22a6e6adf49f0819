' Exposes one drawing entity to a PropertyGrid as a flat set of properties that read and write
' straight through to the wrapped object. The general properties (type name, layer, colour, line
' type, weight, scale) act on any entity. Every other property first tests the runtime type with
' TypeOf and acts only on a match; otherwise its getter returns 0, False or "" and its setter does
' nothing, so the grid can list every property for any entity. Derived values such as length,
' angle, area and perimeter are recomputed on each read and never stored. The polyline setters
' also clear the polyline's cached bounds after each edit.
Imports System.ComponentModel

''' <summary>
''' PropertyGrid için entity özelliklerini gösteren wrapper class.
''' Farklı entity tipleri için TÜM ortak ve özel özellikleri döndürür.
''' </summary>
Public Class EntityPropertiesWrapper
    ''' <summary>
    ''' Set once by the constructor and never reassigned, so every edit made through the grid lands
    ''' on the instance the caller passed in. With Nothing, the general properties throw when they
    ''' dereference it, while the type-specific ones fall back to their defaults because TypeOf on
    ''' Nothing is False.
    ''' </summary>
    Private _entity As Entity

    Public Sub New(entity As Entity)
        _entity = entity
    End Sub

    ' ==================================================================
    ' GENEL ÖZELLİKLER (Tüm entity'ler için ortak)
    ' ==================================================================

    <Category("Genel")>
    <Description("Nesne türü")>
    Public ReadOnly Property EntityType As String
        Get
            ' Uses the runtime type, not the declared one, and Replace removes every occurrence of
            ' "Entity", not only a suffix: LineEntity shows as "Line", RectangleEntity as
            ' "Rectangle", and an ExtendEntity as "Extend".
            Return _entity.GetType().Name.Replace("Entity", "")
        End Get
    End Property

    ''' <summary>
    ''' The dropdown entries come from LayerNameConverter. The setter itself accepts any string and
    ''' hands it to the entity unchanged.
    ''' </summary>
    <Category("Katman")>
    <Description("Nesnenin katmanı (açılır listeden seçin)")>
    <TypeConverter(GetType(LayerNameConverter))>
    Public Property Layer As String
        Get
            Return _entity.Layer
        End Get
        Set(value As String)
            _entity.Layer = value
        End Set
    End Property

    ''' <summary>
    ''' Colour and line type are plain strings that are passed through unchecked in both directions,
    ''' so whatever text the grid sends is stored on the entity as typed.
    ''' </summary>
    <Category("Görünüm")>
    <Description("Nesne rengi")>
    Public Property Color As String
        Get
            Return _entity.Color
        End Get
        Set(value As String)
            _entity.Color = value
        End Set
    End Property

    <Category("Görünüm")>
    <Description("Çizgi tipi")>
    Public Property LineType As String
        Get
            Return _entity.LineType
        End Get
        Set(value As String)
            _entity.LineType = value
        End Set
    End Property

    ''' <summary>
    ''' No range check is made, so zero or negative weights reach the entity unchanged.
    ''' </summary>
    <Category("Görünüm")>
    <Description("Çizgi kalınlığı")>
    Public Property LineWeight As Single
        Get
            Return _entity.LineWeight
        End Get
        Set(value As Single)
            _entity.LineWeight = value
        End Set
    End Property

    ''' <summary>
    ''' Passed through without clamping, so zero or negative scales are stored as entered.
    ''' </summary>
    <Category("Görünüm")>
    <DisplayName("Çizgi Tipi Ölçeği")>
    <Description("Bu nesnenin çizgi tipi desen ölçeği. 1.0 = normal, 2.0 = 2× uzun, 0.5 = yarı.")>
    Public Property LineTypeScale As Single
        Get
            Return _entity.LineTypeScale
        End Get
        Set(value As Single)
            _entity.LineTypeScale = value
        End Set
    End Property

    ' ==================================================================
    ' ÇİZGİ ÖZELLİKLERİ (LineEntity)
    ' ==================================================================

    <Category("Çizgi - Başlangıç Noktası")>
    <Description("Başlangıç X koordinatı (WCS)")>
    Public Property StartPointX As Single
        Get
            ' Non-line entities read 0 here so that the grid still has a value to display; the
            ' same fallback pattern repeats for every type-specific property below.
            If TypeOf _entity Is LineEntity Then
                Return CType(_entity, LineEntity).StartPoint.X
            End If
            Return 0
        End Get
        Set(value As Single)
            If TypeOf _entity Is LineEntity Then
                ' PointF is a structure, so a single coordinate cannot be assigned through the
                ' property. A new point is built that keeps the other coordinate and is assigned
                ' back: a start of (3,4) with X set to 10 becomes (10,4).
                With CType(_entity, LineEntity)
                    .StartPoint = New PointF(value, .StartPoint.Y)
                End With
            End If
        End Set
    End Property

    <Category("Çizgi - Başlangıç Noktası")>
    <Description("Başlangıç Y koordinatı (WCS)")>
    Public Property StartPointY As Single
        Get
            If TypeOf _entity Is LineEntity Then
                Return CType(_entity, LineEntity).StartPoint.Y
            End If
            Return 0
        End Get
        Set(value As Single)
            If TypeOf _entity Is LineEntity Then
                With CType(_entity, LineEntity)
                    .StartPoint = New PointF(.StartPoint.X, value)
                End With
            End If
        End Set
    End Property

    <Category("Çizgi - Bitiş Noktası")>
    <Description("Bitiş X koordinatı (WCS)")>
    Public Property EndPointX As Single
        Get
            If TypeOf _entity Is LineEntity Then
                Return CType(_entity, LineEntity).EndPoint.X
            End If
            Return 0
        End Get
        Set(value As Single)
            If TypeOf _entity Is LineEntity Then
                With CType(_entity, LineEntity)
                    .EndPoint = New PointF(value, .EndPoint.Y)
                End With
            End If
        End Set
    End Property

    <Category("Çizgi - Bitiş Noktası")>
    <Description("Bitiş Y koordinatı (WCS)")>
    Public Property EndPointY As Single
        Get
            If TypeOf _entity Is LineEntity Then
                Return CType(_entity, LineEntity).EndPoint.Y
            End If
            Return 0
        End Get
        Set(value As Single)
            If TypeOf _entity Is LineEntity Then
                With CType(_entity, LineEntity)
                    .EndPoint = New PointF(.EndPoint.X, value)
                End With
            End If
        End Set
    End Property

    <Category("Çizgi - Geometri")>
    <DisplayName("Uzunluk")>
    <Description("Çizgi uzunluğu")>
    Public ReadOnly Property LineLength As Single
        Get
            If TypeOf _entity Is LineEntity Then
                With CType(_entity, LineEntity)
                    ' Straight-line distance between the two ends; a line from (0,0) to (3,4)
                    ' reads 5.
                    Return CalculateDistance(.StartPoint, .EndPoint)
                End With
            End If
            Return 0
        End Get
    End Property

    <Category("Çizgi - Geometri")>
    <Description("Çizgi açısı (derece)")>
    Public ReadOnly Property Angle As Single
        Get
            If TypeOf _entity Is LineEntity Then
                With CType(_entity, LineEntity)
                    Dim dx As Single = .EndPoint.X - .StartPoint.X
                    Dim dy As Single = .EndPoint.Y - .StartPoint.Y
                    ' Atan2 returns radians in the range -π to π, and these are converted to
                    ' degrees from -180 to 180, measured from start towards end. For example,
                    ' dx=0, dy=-1 gives -90 and dx=-1, dy=0 gives 180. Swapping the ends shifts
                    ' the result by 180, and a zero-length line reads 0 because Atan2(0,0) is 0.
                    Return CSng(Math.Atan2(dy, dx) * 180 / Math.PI)
                End With
            End If
            Return 0
        End Get
    End Property

    ' ==================================================================
    ' MULTİLİNE ÖZELLİKLERİ (MultilineEntity)
    ' ==================================================================

    <Category("Multiline - Noktalar")>
    <Description("Nokta sayısı")>
    Public ReadOnly Property MultilinePointCount As Integer
        Get
            If TypeOf _entity Is MultilineEntity Then
                ' Reads Count directly, so Points must not be Nothing for a multiline; the
                ' polyline area and perimeter code checks for Nothing, but these properties do
                ' not.
                Return CType(_entity, MultilineEntity).Points.Count
            End If
            Return 0
        End Get
    End Property

    <Category("Multiline - Ayarlar")>
    <Description("Offset mesafesi")>
    Public Property MultilineOffset As Single
        Get
            If TypeOf _entity Is MultilineEntity Then
                Return CType(_entity, MultilineEntity).OffsetDistance
            End If
            Return 0
        End Get
        Set(value As Single)
            If TypeOf _entity Is MultilineEntity Then
                ' Offset and line count are stored exactly as entered; zero or negative values are
                ' not rejected here.
                CType(_entity, MultilineEntity).OffsetDistance = value
            End If
        End Set
    End Property

    <Category("Multiline - Ayarlar")>
    <Description("Çizgi sayısı")>
    Public Property MultilineLineCount As Integer
        Get
            If TypeOf _entity Is MultilineEntity Then
                Return CType(_entity, MultilineEntity).NumberOfLines
            End If
            Return 0
        End Get
        Set(value As Integer)
            If TypeOf _entity Is MultilineEntity Then
                CType(_entity, MultilineEntity).NumberOfLines = value
            End If
        End Set
    End Property

    <Category("Multiline - Başlangıç Noktası")>
    <Description("Başlangıç X koordinatı (WCS)")>
    Public Property MultilineStartX As Single
        Get
            If TypeOf _entity Is MultilineEntity Then
                With CType(_entity, MultilineEntity)
                    ' The start point needs at least one point. An empty list reads 0 and the
                    ' setter silently ignores the edit.
                    If .Points.Count > 0 Then
                        Return .Points(0).X
                    End If
                End With
            End If
            Return 0
        End Get
        Set(value As Single)
            If TypeOf _entity Is MultilineEntity Then
                With CType(_entity, MultilineEntity)
                    If .Points.Count > 0 Then
                        ' Written back through the indexer because the PointF element is a copy;
                        ' changing .X on it in place would not reach the list.
                        .Points(0) = New PointF(value, .Points(0).Y)
                    End If
                End With
            End If
        End Set
    End Property

    <Category("Multiline - Başlangıç Noktası")>
    <Description("Başlangıç Y koordinatı (WCS)")>
    Public Property MultilineStartY As Single
        Get
            If TypeOf _entity Is MultilineEntity Then
                With CType(_entity, MultilineEntity)
                    If .Points.Count > 0 Then
                        Return .Points(0).Y
                    End If
                End With
            End If
            Return 0
        End Get
        Set(value As Single)
            If TypeOf _entity Is MultilineEntity Then
                With CType(_entity, MultilineEntity)
                    If .Points.Count > 0 Then
                        .Points(0) = New PointF(.Points(0).X, value)
                    End If
                End With
            End If
        End Set
    End Property

    <Category("Multiline - Bitiş Noktası")>
    <Description("Bitiş X koordinatı (WCS)")>
    Public Property MultilineEndX As Single
        Get
            If TypeOf _entity Is MultilineEntity Then
                With CType(_entity, MultilineEntity)
                    ' The end point requires at least two points, so a one-point multiline reads
                    ' its end as 0 instead of repeating the start. End edits are ignored in that
                    ' case, which keeps start and end edits from landing on the same element.
                    If .Points.Count > 1 Then
                        Return .Points(.Points.Count - 1).X
                    End If
                End With
            End If
            Return 0
        End Get
        Set(value As Single)
            If TypeOf _entity Is MultilineEntity Then
                With CType(_entity, MultilineEntity)
                    If .Points.Count > 1 Then
                        .Points(.Points.Count - 1) = New PointF(value, .Points(.Points.Count - 1).Y)
                    End If
                End With
            End If
        End Set
    End Property

    <Category("Multiline - Bitiş Noktası")>
    <Description("Bitiş Y koordinatı (WCS)")>
    Public Property MultilineEndY As Single
        Get
            If TypeOf _entity Is MultilineEntity Then
                With CType(_entity, MultilineEntity)
                    If .Points.Count > 1 Then
                        Return .Points(.Points.Count - 1).Y
                    End If
                End With
            End If
            Return 0
        End Get
        Set(value As Single)
            If TypeOf _entity Is MultilineEntity Then
                With CType(_entity, MultilineEntity)
                    If .Points.Count > 1 Then
                        .Points(.Points.Count - 1) = New PointF(.Points(.Points.Count - 1).X, value)
                    End If
                End With
            End If
        End Set
    End Property

    ' ==================================================================
    ' POLYLINE ÖZELLİKLERİ (PolylineEntity)
    ' ==================================================================

    <Category("Polyline - Noktalar")>
    <Description("Nokta sayısı")>
    Public ReadOnly Property PolylinePointCount As Integer
        Get
            If TypeOf _entity Is PolylineEntity Then
                ' As with multilines, Points is dereferenced without a Nothing check, so it must
                ' exist for a polyline.
                Return CType(_entity, PolylineEntity).Points.Count
            End If
            Return 0
        End Get
    End Property

    <Category("Polyline - Geometri")>
    <DisplayName("Kapalı (Closed)")>
    Public Property PolylineIsClosed As Boolean
        Get
            If TypeOf _entity Is PolylineEntity Then
                Return CType(_entity, PolylineEntity).IsClosed
            End If
            Return False
        End Get
        Set(value As Boolean)
            If TypeOf _entity Is PolylineEntity Then
                CType(_entity, PolylineEntity).IsClosed = value
                ' The bounds cache is cleared right after the flag changes, in the same way the
                ' point setters below clear it after moving a vertex.
                CType(_entity, PolylineEntity).InvalidateBoundsCache()
            End If
        End Set
    End Property

    <Category("Polyline - Geometri")>
    <DisplayName("Alan")>
    <Description("Kapalı polyline'ın alanı (birim²).")>
    Public ReadOnly Property PolylineHesaplananAlan As Single
        Get
            If TypeOf _entity Is PolylineEntity Then
                With CType(_entity, PolylineEntity)
                    ' Area is only defined for a closed polyline with at least three points; an
                    ' open one reads 0 even if its outline happens to enclose a region.
                    If .IsClosed AndAlso .Points IsNot Nothing AndAlso .Points.Count >= 3 Then
                        Dim toplam As Double = 0
                        ' j starts at the last index, so the first term pairs the last point with
                        ' the first and closes the ring. This is the shoelace sum. For the square
                        ' (0,0),(1,0),(1,1),(0,1) the terms are 0, 0, -2 and 0, so the total is
                        ' -2, halved and made absolute to give 1. Because of Abs, winding
                        ' direction does not matter. Accumulating in Double limits the rounding
                        ' loss from the Single coordinates.
                        Dim j As Integer = .Points.Count - 1
                        For i As Integer = 0 To .Points.Count - 1
                            toplam += (CDbl(.Points(j).X) + CDbl(.Points(i).X)) *
                                     (CDbl(.Points(j).Y) - CDbl(.Points(i).Y))
                            j = i
                        Next
                        Return CSng(Math.Abs(toplam / 2))
                    End If
                End With
            End If
            Return 0
        End Get
    End Property

    <Category("Polyline - Geometri")>
    <DisplayName("Çevre")>
    <Description("Kapalı polyline'ın toplam çevresi (birim).")>
    Public ReadOnly Property PolylineHesaplananCevre As Single
        Get
            If TypeOf _entity Is PolylineEntity Then
                With CType(_entity, PolylineEntity)
                    ' Needs two points to form a segment. Unlike the area, open polylines also get
                    ' a value: the summed length of their segments.
                    If .Points IsNot Nothing AndAlso .Points.Count >= 2 Then
                        Dim toplam As Double = 0
                        ' The loop runs to Count-2 so that each point is paired with the next one.
                        ' The closing segment from last to first is added only when IsClosed is
                        ' set. For example, (0,0),(3,0),(3,4) gives 3+4=7 when open and 7+5=12
                        ' when closed.
                        For i As Integer = 0 To .Points.Count - 2
                            toplam += CalculateDistance(.Points(i), .Points(i + 1))
                        Next
                        If .IsClosed Then
                            toplam += CalculateDistance(.Points(.Points.Count - 1), .Points(0))
                        End If
                        Return CSng(toplam)
                    End If
                End With
            End If
            Return 0
        End Get
    End Property

    <Category("Polyline - Başlangıç Noktası")>
    <Description("Başlangıç X koordinatı (WCS)")>
    Public Property PolylineStartX As Single
        Get
            If TypeOf _entity Is PolylineEntity Then
                With CType(_entity, PolylineEntity)
                    ' Uses the same rule as the multiline start: one point is enough, and an empty
                    ' list reads 0 and ignores writes.
                    If .Points.Count > 0 Then
                        Return .Points(0).X
                    End If
                End With
            End If
            Return 0
        End Get
        Set(value As Single)
            If TypeOf _entity Is PolylineEntity Then
                With CType(_entity, PolylineEntity)
                    If .Points.Count > 0 Then
                        ' The point is written back through the indexer because PointF is a
                        ' structure. The cached bounds are cleared afterwards.
                        .Points(0) = New PointF(value, .Points(0).Y)
                        .InvalidateBoundsCache()
                    End If
                End With
            End If
        End Set
    End Property

    <Category("Polyline - Başlangıç Noktası")>
    <Description("Başlangıç Y koordinatı (WCS)")>
    Public Property PolylineStartY As Single
        Get
            If TypeOf _entity Is PolylineEntity Then
                With CType(_entity, PolylineEntity)
                    If .Points.Count > 0 Then
                        Return .Points(0).Y
                    End If
                End With
            End If
            Return 0
        End Get
        Set(value As Single)
            If TypeOf _entity Is PolylineEntity Then
                With CType(_entity, PolylineEntity)
                    If .Points.Count > 0 Then
                        .Points(0) = New PointF(.Points(0).X, value)
                        ' The cache is cleared only when a point actually changed; a skipped edit
                        ' on an empty list leaves it intact.
                        .InvalidateBoundsCache()
                    End If
                End With
            End If
        End Set
    End Property

    <Category("Polyline - Bitiş Noktası")>
    <Description("Bitiş X koordinatı (WCS)")>
    Public Property PolylineEndX As Single
        Get
            If TypeOf _entity Is PolylineEntity Then
                With CType(_entity, PolylineEntity)
                    ' The end is taken only when there are at least two points, so a single-point
                    ' polyline never has its start edited through the end properties.
                    If .Points.Count > 1 Then
                        Return .Points(.Points.Count - 1).X
                    End If
                End With
            End If
            Return 0
        End Get
        Set(value As Single)
            If TypeOf _entity Is PolylineEntity Then
                With CType(_entity, PolylineEntity)
                    If .Points.Count > 1 Then
                        .Points(.Points.Count - 1) = New PointF(value, .Points(.Points.Count - 1).Y)
                        .InvalidateBoundsCache()
                    End If
                End With
            End If
        End Set
    End Property

    <Category("Polyline - Bitiş Noktası")>
    <Description("Bitiş Y koordinatı (WCS)")>
    Public Property PolylineEndY As Single
        Get
            If TypeOf _entity Is PolylineEntity Then
                With CType(_entity, PolylineEntity)
                    If .Points.Count > 1 Then
                        Return .Points(.Points.Count - 1).Y
                    End If
                End With
            End If
            Return 0
        End Get
        Set(value As Single)
            If TypeOf _entity Is PolylineEntity Then
                With CType(_entity, PolylineEntity)
                    If .Points.Count > 1 Then
                        .Points(.Points.Count - 1) = New PointF(.Points(.Points.Count - 1).X, value)
                        .InvalidateBoundsCache()
                    End If
                End With
            End If
        End Set
    End Property

    ' ==================================================================
    ' METİN ÖZELLİKLERİ (TextEntity)
    ' ==================================================================

    <Category("Metin - İçerik")>
    <Description("Metin içeriği")>
    Public Property TextString As String
        Get
            If TypeOf _entity Is TextEntity Then
                ' Text properties fall back to an empty string rather than 0 for entities that are
                ' not text.
                Return CType(_entity, TextEntity).TextString
            End If
            Return ""
        End Get
        Set(value As String)
            If TypeOf _entity Is TextEntity Then
                CType(_entity, TextEntity).TextString = value
            End If
        End Set
    End Property

    <Category("Metin - Konum")>
    <Description("Metin konumu X (WCS)")>
    Public Property TextPositionX As Single
        Get
            If TypeOf _entity Is TextEntity Then
                Return CType(_entity, TextEntity).Position.X
            End If
            Return 0
        End Get
        Set(value As Single)
            If TypeOf _entity Is TextEntity Then
                With CType(_entity, TextEntity)
                    ' Position is a PointF structure, so it is rebuilt with the other coordinate
                    ' kept and then assigned back, in the same way as the line end points.
                    .Position = New PointF(value, .Position.Y)
                End With
            End If
        End Set
    End Property

    <Category("Metin - Konum")>
    <Description("Metin konumu Y (WCS)")>
    Public Property TextPositionY As Single
        Get
            If TypeOf _entity Is TextEntity Then
                Return CType(_entity, TextEntity).Position.Y
            End If
            Return 0
        End Get
        Set(value As Single)
            If TypeOf _entity Is TextEntity Then
                With CType(_entity, TextEntity)
                    .Position = New PointF(.Position.X, value)
                End With
            End If
        End Set
    End Property

    <Category("Metin - Yazı Tipi")>
    <Description("Yazı tipi ailesi")>
    Public Property TextFontFamily As String
        Get
            If TypeOf _entity Is TextEntity Then
                Return CType(_entity, TextEntity).FontFamily
            End If
            Return ""
        End Get
        Set(value As String)
            If TypeOf _entity Is TextEntity Then
                CType(_entity, TextEntity).FontFamily = value
            End If
        End Set
    End Property

    <Category("Metin - Yazı Tipi")>
    <Description("Yazı tipi boyutu")>
    Public Property TextFontSize As Single
        Get
            ' FontSize and TextHeight are stored separately and each is passed through on its own;
            ' changing one does not update the other here.
            If TypeOf _entity Is TextEntity Then
                Return CType(_entity, TextEntity).FontSize
            End If
            Return 0
        End Get
        Set(value As Single)
            If TypeOf _entity Is TextEntity Then
                CType(_entity, TextEntity).FontSize = value
            End If
        End Set
    End Property

    <Category("Metin - Yazı Tipi")>
    <Description("Metin yüksekliği (WCS)")>
    Public Property TextHeight As Single
        Get
            If TypeOf _entity Is TextEntity Then
                Return CType(_entity, TextEntity).TextHeight
            End If
            Return 0
        End Get
        Set(value As Single)
            If TypeOf _entity Is TextEntity Then
                CType(_entity, TextEntity).TextHeight = value
            End If
        End Set
    End Property

    <Category("Metin - Yazı Tipi")>
    <Description("Döndürme açısı (derece)")>
    Public Property TextRotation As Single
        Get
            If TypeOf _entity Is TextEntity Then
                Return CType(_entity, TextEntity).Rotation
            End If
            Return 0
        End Get
        Set(value As Single)
            If TypeOf _entity Is TextEntity Then
                ' No normalisation is applied, so 370 stays 370 and negative angles are kept.
                CType(_entity, TextEntity).Rotation = value
            End If
        End Set
    End Property

    ' ==================================================================
    ' NOKTA ÖZELLİKLERİ (PointEntity)
    ' ==================================================================

    <Category("Nokta - Konum")>
    <Description("Nokta X koordinatı (WCS)")>
    Public Property PointPositionX As Single
        Get
            If TypeOf _entity Is PointEntity Then
                Return CType(_entity, PointEntity).Position.X
            End If
            Return 0
        End Get
        Set(value As Single)
            If TypeOf _entity Is PointEntity Then
                With CType(_entity, PointEntity)
                    ' Rebuilds the position in the same way as the text position; only the chosen
                    ' coordinate changes.
                    .Position = New PointF(value, .Position.Y)
                End With
            End If
        End Set
    End Property

    <Category("Nokta - Konum")>
    <Description("Nokta Y koordinatı (WCS)")>
    Public Property PointPositionY As Single
        Get
            If TypeOf _entity Is PointEntity Then
                Return CType(_entity, PointEntity).Position.Y
            End If
            Return 0
        End Get
        Set(value As Single)
            If TypeOf _entity Is PointEntity Then
                With CType(_entity, PointEntity)
                    .Position = New PointF(.Position.X, value)
                End With
            End If
        End Set
    End Property

    ' ==================================================================
    ' DAİRE ÖZELLİKLERİ (CircleEntity)
    ' ==================================================================

    <Category("Daire - Merkez")>
    <Description("Merkez X koordinatı (WCS)")>
    Public Property CircleCenterX As Single
        Get
            If TypeOf _entity Is CircleEntity Then
                Return CType(_entity, CircleEntity).CenterPoint.X
            End If
            Return 0
        End Get
        Set(value As Single)
            If TypeOf _entity Is CircleEntity Then
                With CType(_entity, CircleEntity)
                    ' The centre is rebuilt as a new PointF because the structure cannot be edited
                    ' in place through the property.
                    .CenterPoint = New PointF(value, .CenterPoint.Y)
                End With
            End If
        End Set
    End Property

    <Category("Daire - Merkez")>
    <Description("Merkez Y koordinatı (WCS)")>
    Public Property CircleCenterY As Single
        Get
            If TypeOf _entity Is CircleEntity Then
                Return CType(_entity, CircleEntity).CenterPoint.Y
            End If
            Return 0
        End Get
        Set(value As Single)
            If TypeOf _entity Is CircleEntity Then
                With CType(_entity, CircleEntity)
                    .CenterPoint = New PointF(.CenterPoint.X, value)
                End With
            End If
        End Set
    End Property

    <Category("Daire - Geometri")>
    <Description("Yarıçap")>
    Public Property CircleRadius As Single
        Get
            If TypeOf _entity Is CircleEntity Then
                Return CType(_entity, CircleEntity).Radius
            End If
            Return 0
        End Get
        Set(value As Single)
            If TypeOf _entity Is CircleEntity Then
                ' Radius is stored unchecked. A negative radius still gives a positive area,
                ' because it is squared, but a negative circumference: r=-2 reads about 12.57 for
                ' area and -12.57 for circumference.
                CType(_entity, CircleEntity).Radius = value
            End If
        End Set
    End Property

    <Category("Daire - Geometri")>
    <Description("Çevre")>
    Public ReadOnly Property CircleCircumference As Single
        Get
            If TypeOf _entity Is CircleEntity Then
                ' 2πr computed in Double and narrowed to Single; r=1 reads about 6.2832.
                Return CSng(2 * Math.PI * CType(_entity, CircleEntity).Radius)
            End If
            Return 0
        End Get
    End Property

    <Category("Daire - Geometri")>
    <Description("Alan")>
    Public ReadOnly Property CircleArea As Single
        Get
            If TypeOf _entity Is CircleEntity Then
                With CType(_entity, CircleEntity)
                    Return CSng(Math.PI * .Radius * .Radius)
                End With
            End If
            Return 0
        End Get
    End Property

    ' ==================================================================
    ' DİKDÖRTGEN ÖZELLİKLERİ (RectangleEntity)
    ' ==================================================================

    <Category("Dikdörtgen - Konum")>
    <Description("Sol alt köşe X (WCS)")>
    Public Property RectangleX As Single
        Get
            If TypeOf _entity Is RectangleEntity Then
                ' WorldRect is a RectangleF structure, so each setter below copies it, builds a
                ' new rectangle with one field replaced and assigns that back.
                Return CType(_entity, RectangleEntity).WorldRect.X
            End If
            Return 0
        End Get
        Set(value As Single)
            If TypeOf _entity Is RectangleEntity Then
                With CType(_entity, RectangleEntity)
                    Dim rect = .WorldRect
                    ' Only X changes and Width stays the same, so the whole rectangle shifts:
                    ' (0,0,10,5) with X set to 3 becomes (3,0,10,5), and its right edge moves from
                    ' 10 to 13.
                    .WorldRect = New RectangleF(value, rect.Y, rect.Width, rect.Height)
                End With
            End If
        End Set
    End Property

    <Category("Dikdörtgen - Konum")>
    <Description("Sol alt köşe Y (WCS)")>
    Public Property RectangleY As Single
        Get
            If TypeOf _entity Is RectangleEntity Then
                Return CType(_entity, RectangleEntity).WorldRect.Y
            End If
            Return 0
        End Get
        Set(value As Single)
            If TypeOf _entity Is RectangleEntity Then
                With CType(_entity, RectangleEntity)
                    Dim rect = .WorldRect
                    .WorldRect = New RectangleF(rect.X, value, rect.Width, rect.Height)
                End With
            End If
        End Set
    End Property

    <Category("Dikdörtgen - Boyut")>
    <Description("Genişlik")>
    Public Property RectangleWidth As Single
        Get
            If TypeOf _entity Is RectangleEntity Then
                Return CType(_entity, RectangleEntity).WorldRect.Width
            End If
            Return 0
        End Get
        Set(value As Single)
            If TypeOf _entity Is RectangleEntity Then
                With CType(_entity, RectangleEntity)
                    Dim rect = .WorldRect
                    ' Width and height are not validated, so negative sizes pass through and also
                    ' make the area below negative.
                    .WorldRect = New RectangleF(rect.X, rect.Y, value, rect.Height)
                End With
            End If
        End Set
    End Property

    <Category("Dikdörtgen - Boyut")>
    <Description("Yükseklik")>
    Public Property RectangleHeight As Single
        Get
            If TypeOf _entity Is RectangleEntity Then
                Return CType(_entity, RectangleEntity).WorldRect.Height
            End If
            Return 0
        End Get
        Set(value As Single)
            If TypeOf _entity Is RectangleEntity Then
                With CType(_entity, RectangleEntity)
                    Dim rect = .WorldRect
                    .WorldRect = New RectangleF(rect.X, rect.Y, rect.Width, value)
                End With
            End If
        End Set
    End Property

    <Category("Dikdörtgen - Geometri")>
    <Description("Alan")>
    Public ReadOnly Property RectangleArea As Single
        Get
            If TypeOf _entity Is RectangleEntity Then
                With CType(_entity, RectangleEntity).WorldRect
                    ' Multiplied in Single; a 10 by 5 rectangle reads 50.
                    Return .Width * .Height
                End With
            End If
            Return 0
        End Get
    End Property

    <Category("Dikdörtgen - Geometri")>
    <Description("Çevre")>
    Public ReadOnly Property RectanglePerimeter As Single
        Get
            If TypeOf _entity Is RectangleEntity Then
                With CType(_entity, RectangleEntity).WorldRect
                    ' A 10 by 5 rectangle reads 2*(10+5)=30.
                    Return 2 * (.Width + .Height)
                End With
            End If
            Return 0
        End Get
    End Property

    ' ==================================================================
    ' TARAMA ÖZELLİKLERİ (HatchEntity)
    ' ==================================================================

    <Category("Tarama - Sınır")>
    <Description("Sınır noktası sayısı")>
    Public ReadOnly Property HatchBoundaryPointCount As Integer
        Get
            If TypeOf _entity Is HatchEntity Then
                ' The count of stored boundary points; BoundaryPoints must not be Nothing for a
                ' hatch.
                Return CType(_entity, HatchEntity).BoundaryPoints.Count
            End If
            Return 0
        End Get
    End Property

    <Category("Tarama - Desen")>
    <Description("Tarama deseni")>
    Public Property HatchPattern As String
        Get
            If TypeOf _entity Is HatchEntity Then
                Return CType(_entity, HatchEntity).HatchPattern
            End If
            Return ""
        End Get
        Set(value As String)
            If TypeOf _entity Is HatchEntity Then
                ' The pattern name is stored as entered, with no check that such a pattern exists.
                CType(_entity, HatchEntity).HatchPattern = value
            End If
        End Set
    End Property

    ' ==================================================================
    ' YARDIMCI FONKSİYONLAR
    ' ==================================================================

    Private Function CalculateDistance(p1 As PointF, p2 As PointF) As Single
        ' The Single differences are widened to Double for Pow and Sqrt and the result is narrowed
        ' back. Both LineLength and the polyline perimeter use this helper.
        Return CSng(Math.Sqrt(Math.Pow(p2.X - p1.X, 2) + Math.Pow(p2.Y - p1.Y, 2)))
    End Function

    ''' <summary>
    ''' Orijinal entity'i döndür
    ''' </summary>
    <Browsable(False)>
    Public ReadOnly Property WrappedEntity As Entity
        Get
            ' Hidden from the grid by Browsable(False). It returns the same instance passed to the
            ' constructor, so any edits made through the grid are already present on it.
            Return _entity
        End Get
    End Property
End Class
