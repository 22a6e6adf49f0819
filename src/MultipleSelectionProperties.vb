' Presents several selected entities as one object for a property grid. Each getter reports a
' shared value when every entity agrees, and each setter writes the value to every entity in the
' list. The list is held by reference, so changes to it are reflected on the next read.
Imports System.ComponentModel

Public Class MultipleSelectionProperties
    Private _entities As List(Of Entity)

    Public Sub New(entities As List(Of Entity))
        _entities = entities
    End Sub

    ' ════════════════ Selection Category ════════════════
    <Category("Seçim")>
    <Description("Seçili nesne sayısı")>
    Public ReadOnly Property SelectedCount As Integer
        Get
            Return _entities.Count
        End Get
    End Property

    <Category("Seçim")>
    <Description("Nesne türleri")>
    Public ReadOnly Property EntityTypes As String
        Get
            ' Groups by runtime type name and strips "Entity" from it. For example, two
            ' `LineEntity` and one `CircleEntity` give "Line(2), Circle(1)", listed in first-seen
            ' order.
            Return String.Join(", ", _entities.GroupBy(Function(e) e.GetType().Name).[Select](Function(g) $"{g.Key.Replace("Entity", "")}({g.Count()})"))
        End Get
    End Property

    ' Ortak Layer - seçili tüm entity'lerin layer'ı farklıysa "Çoklu" döner
    <Category("Katman")>
    <Description("Ortak katman (açılır listeden seçin)")>
    <TypeConverter(GetType(LayerNameConverter))>
    Public Property CommonLayer As String
        Get
            ' Differing layers, or an empty selection, give zero or several distinct values and
            ' show "Çoklu".
            Dim layers = _entities.Select(Function(e) e.Layer).Distinct().ToList()
            If layers.Count = 1 Then Return layers(0)
            Return "Çoklu"
        End Get
        Set(value As String)
            ' Writing back the "Çoklu" placeholder is ignored, so re-committing an untouched grid
            ' row leaves the mixed layers as they are.
            If value <> "Çoklu" Then
                For Each item In _entities
                    item.Layer = value
                Next
            End If
        End Set
    End Property

    ' Ortak Color - seçili tüm entity'lerin renk name'i farklıysa "Çoklu" döner
    <Category("Katman")>
    <Description("Ortak renk")>
    Public Property CommonColor As String
        Get
            ' Same rule as the layer: one distinct color is shown, anything else shows "Çoklu".
            Dim colors = _entities.Select(Function(e) e.Color).Distinct().ToList()
            If colors.Count = 1 Then Return colors(0)
            Return "Çoklu"
        End Get
        Set(value As String)
            If value <> "Çoklu" Then
                For Each item In _entities
                    item.Color = value
                Next
            End If
        End Set
    End Property

    ' Ortak LineTypeScale - seçili tüm entity'lerin ölçeği farklıysa varsayılan 1.0 döner
    <Category("Görünüm")>
    <DisplayName("Çizgi Tipi Ölçeği")>
    <Description("Seçili tüm nesnelerin çizgi tipi ölçeği.")>
    Public Property CommonLineTypeScale As Single
        Get
            ' Mixed scales, or no entities, read as 1.0 rather than a marker. Because the setter
            ' has no placeholder check, any committed value, 1.0 included, overwrites every
            ' entity's scale.
            Dim scales = _entities.Select(Function(e) e.LineTypeScale).Distinct().ToList()
            If scales.Count = 1 Then Return scales(0)
            Return 1.0F ' Varsayılan değer
        End Get
        Set(value As Single)
            For Each item In _entities
                item.LineTypeScale = value
            Next
        End Set
    End Property

End Class
