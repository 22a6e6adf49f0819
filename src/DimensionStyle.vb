''' <summary>
''' Holds the settings of one dimension style: sizes in metres, a scale factor, decimal precision,
''' text alignment and a text style name. The constructor supplies defaults, Clone copies all twelve
''' properties into a new instance, and ToString returns the name so the style shows by name
''' wherever it is converted to text.
''' </summary>
Public Class DimensionStyle
    Public Property Name As String
    ''' <summary>
    ''' The M suffix means metres. The defaults are 2.5 mm for text and arrows, 0.625 mm for the
    ''' text gap and extension-line gap, and 1.25 mm for the extension-line overshoot.
    ''' </summary>
    Public Property TextHeightM As Single        ' Metre
    Public Property ArrowSizeM As Single 
    Public Property TextGapM As Single
    Public Property ExtLineGapM As Single
    Public Property ExtLineExtendM As Single
    Public Property Precision As Integer 
    Public Property Scale As Single
    Public Property TextHorizontalAlignment As String
    Public Property TextVerticalAlignment As String
    Public Property TextStyleName As String
    ''' <summary>
    ''' DimensionStyleManager.RemoveStyle refuses to delete a style that has this flag set.
    ''' </summary>
    Public Property IsReadOnly As Boolean

    Public Sub New()
        Name = "ISO-25"
        TextHeightM = 0.0025
        ArrowSizeM = 0.0025
        TextGapM = 0.000625
        ExtLineGapM = 0.000625
        ExtLineExtendM = 0.00125
        Precision = 0
        Scale = 1.0F
        TextHorizontalAlignment = "Center"
        TextVerticalAlignment = "Top"
        TextStyleName = "Standart"
        IsReadOnly = False
    End Sub

    ''' <summary>
    ''' Every property is a value type or an immutable string, so the clone can be edited without
    ''' affecting the original.
    ''' </summary>
    Public Function Clone() As DimensionStyle
        Return New DimensionStyle() With {
            .Name = Me.Name,
            .TextHeightM = Me.TextHeightM,
            .ArrowSizeM = Me.ArrowSizeM,
            .TextGapM = Me.TextGapM,
            .ExtLineGapM = Me.ExtLineGapM,
            .ExtLineExtendM = Me.ExtLineExtendM,
            .Scale = Me.Scale,
            .TextHorizontalAlignment = Me.TextHorizontalAlignment,
            .TextVerticalAlignment = Me.TextVerticalAlignment,
            .TextStyleName = Me.TextStyleName,
            .IsReadOnly = Me.IsReadOnly,
            .Precision = Me.Precision
        }
    End Function

    Public Overrides Function ToString() As String
        Return Me.Name
    End Function

End Class
