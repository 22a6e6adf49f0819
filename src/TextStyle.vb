''' <summary>
''' A named set of text formatting values: font family, size, style, height in metres and alignment,
''' plus a read-only flag. Clone copies all seven properties into a new instance, so editing the
''' copy leaves the original untouched. ToString returns Name, so list controls show the style name.
''' </summary>
Public Class TextStyle
    Public Property Name As String = "Standart"
    Public Property FontFamily As String = "Arial"
    Public Property FontSize As Single = 0.12F      ' Font boyutu
    Public Property FontStyle As Drawing.FontStyle = Drawing.FontStyle.Regular
    Public Property TextHeight As Single = 0.15F    ' m cinsinden yükseklik
    Public Property Alignment As TextEntity.TextAlignment = TextEntity.TextAlignment.MiddleLeft
    Public Property IsReadOnly As Boolean = False ' Varsayılan stil silinemez/düzeltilemez

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Alignment and IsReadOnly are not parameters and keep their defaults, MiddleLeft and False.
    ''' </summary>
    Public Sub New(name As String, fontFamily As String, fontSize As Single, fontStyle As Drawing.FontStyle, textHeight As Single)
        Me.Name = name
        Me.FontFamily = fontFamily
        Me.FontSize = fontSize
        Me.FontStyle = fontStyle
        Me.TextHeight = textHeight
    End Sub

    ' Stili kopyalamak için yardımcı
    Public Function Clone() As TextStyle
        ' A separate instance lets an editor work on the copy, with changes applied later through
        ' TextStyleManager.UpdateStyle.
        Return New TextStyle() With {
            .Name = Me.Name,
            .FontFamily = Me.FontFamily,
            .FontSize = Me.FontSize,
            .FontStyle = Me.FontStyle,
            .TextHeight = Me.TextHeight,
            .Alignment = Me.Alignment,
            .IsReadOnly = Me.IsReadOnly
        }
    End Function
    Public Overrides Function ToString() As String
        Return Name
    End Function
End Class
