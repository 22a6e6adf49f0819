''' <summary>
''' Keeps one shared, lazily created instance that holds the list of dimension styles and the active
''' style. The private constructor adds four preset styles and makes the first one active. Name
''' lookup ignores case, adding a style renames it if the name is already taken, and removal always
''' leaves at least one style.
''' </summary>
Public Class DimensionStyleManager
    Private Shared _instance As DimensionStyleManager
    Public Shared ReadOnly Property Instance As DimensionStyleManager
        Get
            ' The instance is created on first access and reused after that.
            If _instance Is Nothing Then _instance = New DimensionStyleManager()
            Return _instance
        End Get
    End Property

    Public Property Styles As List(Of DimensionStyle)
    Public Property ActiveStyle As DimensionStyle

    Private Sub New()
        Styles = New List(Of DimensionStyle)()
        ' The four presets differ only in name and Scale. Scale is measured against the 1/50 plan
        ' style, so 1/200 gives 4, 1/20 gives 0.4 and 1/25 gives 0.5. None of them is marked
        ' IsReadOnly, so all can be removed.
        Styles.Add(New DimensionStyle With {
            .Name = "Plan (1/50)",
            .Scale = 1.0,
            .TextHeightM = 0.0025,
            .ArrowSizeM = 0.0015,
            .TextGapM = 0.0008,
            .ExtLineGapM = 0.000625,
            .ExtLineExtendM = 0.00125,
            .Precision = 2,
            .TextHorizontalAlignment = "Center",           
            .TextVerticalAlignment = "Top",
            .TextStyleName = "Standart"
        })
        Styles.Add(New DimensionStyle With {
            .Name = "Vaziyet (1/200)",
            .Scale = 4.0,
            .TextHeightM = 0.0025,
            .ArrowSizeM = 0.0015,
            .TextGapM = 0.0008,
            .ExtLineGapM = 0.000625,
            .ExtLineExtendM = 0.00125,
            .Precision = 2,
            .TextHorizontalAlignment = "Center",
            .TextVerticalAlignment = "Top",
            .TextStyleName = "Standart"
        })
        Styles.Add(New DimensionStyle With {
            .Name = "Detay (1/20)",
            .Scale = 0.4,
            .TextHeightM = 0.0025,
            .ArrowSizeM = 0.0015,
            .TextGapM = 0.0008,
            .ExtLineGapM = 0.000625,
            .ExtLineExtendM = 0.00125,
            .Precision = 2,
            .TextHorizontalAlignment = "Center",
            .TextVerticalAlignment = "Top",
            .TextStyleName = "Standart"
        })
        Styles.Add(New DimensionStyle With {
            .Name = "Detay (1/25)",
            .Scale = 0.5,
            .TextHeightM = 0.0025,
            .ArrowSizeM = 0.0015,
            .TextGapM = 0.0008,
            .ExtLineGapM = 0.000625,
            .ExtLineExtendM = 0.00125,
            .Precision = 2,
            .TextHorizontalAlignment = "Center",
            .TextVerticalAlignment = "Top",
            .TextStyleName = "Standart"
        })
        ActiveStyle = Styles(0)  ' İlk stil varsayılan
    End Sub
    Public Function GetStyleByName(styleName As String) As DimensionStyle
        If String.IsNullOrEmpty(styleName) Then Return Nothing
        ' Uses ordinal, case-insensitive comparison, so "plan (1/50)" finds "Plan (1/50)". Returns
        ' Nothing when no style matches.
        Return Styles.FirstOrDefault(Function(s) String.Equals(s.Name, styleName, StringComparison.OrdinalIgnoreCase))
    End Function

    Public Sub SetActiveStyle(styleName As String)
        Dim style = GetStyleByName(styleName)
        ' An unknown, null or empty name leaves the current active style in place.
        If style IsNot Nothing Then
            ActiveStyle = style
        End If
    End Sub

    Public Function AddStyle(newStyle As DimensionStyle) As DimensionStyle
        If newStyle Is Nothing Then Return Nothing
        ' A nameless style gets a default name, which then goes through the same uniqueness check
        ' as any other name.
        If String.IsNullOrEmpty(newStyle.Name) Then
            newStyle.Name = "Yeni Ölçü Stili"
        End If

        ' Aynı isim varsa benzersiz yap
        Dim baseName As String = newStyle.Name
        Dim counter As Integer = 1
        ' The number is always added to the original base name, not stacked on earlier attempts.
        ' Adding "Plan (1/50)" gives "Plan (1/50) 1", or "Plan (1/50) 2" if that name also exists.
        ' The search gives up after 10000 tries.
        While Styles.Any(Function(s) String.Equals(s.Name, newStyle.Name, StringComparison.OrdinalIgnoreCase))
            newStyle.Name = $"{baseName} {counter}"
            counter += 1
            If counter > 10000 Then Exit While
        End While

        ' The caller's object itself is stored and returned, possibly renamed, not a copy.
        Styles.Add(newStyle)
        Return newStyle
    End Function

    Public Function RemoveStyle(style As DimensionStyle) As Boolean
        If style Is Nothing OrElse style.IsReadOnly Then Return False
        ' Refusing to delete the last style guarantees that Styles(0) exists when the active style
        ' is reassigned below.
        If Styles.Count <= 1 Then Return False ' En az bir stil kalmalı
        ' DimensionStyle does not override Equals, so this checks for the same instance, not an
        ' equal name.
        If Not Styles.Contains(style) Then Return False
        Styles.Remove(style)
        ' If the active style was the one removed, the active style falls back to the first
        ' remaining one.
        If ActiveStyle Is style Then
            ActiveStyle = Styles(0)
        End If
        Return True
    End Function

End Class
