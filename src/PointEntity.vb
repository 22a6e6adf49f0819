' Represents a single point in world coordinates and handles how it is drawn, hit-tested, snapped
' to and copied. Draw maps the position to screen space through CurrentForm.WorldToScreen, works
' out a color, then draws a cross with a filled dot at its center. Clone copies the shared entity
' properties and clears the bounds cache. The hit test, bounding box and single snap point all
' derive from Position alone.
Imports System.Collections.Generic
Imports System.Drawing

Public Class PointEntity
    Inherits Entity

    ' Specific property for Point
    Public Property Position As PointF

    Public Sub New()
        Position = PointF.Empty
    End Sub

    Public Sub New(position As PointF)
        ' Chaining to the parameterless constructor keeps its initialization in one place before
        ' the supplied position replaces the empty default.
        Me.New()
        Me.Position = position
    End Sub

    Public Sub New(x As Single, y As Single)
        Me.New()
        Position = New PointF(x, y)
    End Sub

    ''' <summary>
    ''' Overrides the base class method to calculate the bounding box.
    ''' For a PointEntity, this is a small rectangle around its position.
    ''' </summary>
    Protected Overrides Function ComputeBoundingBox() As RectangleF
        Dim smallSize As Single = 0.05F ' A very small size in world units for intersection checks
        ' For a position of (10, 20), this gives a rectangle at (9.95, 19.95) with width and
        ' height 0.1, centered on the point.
        Return New RectangleF(Me.Position.X - smallSize, Me.Position.Y - smallSize, smallSize * 2, smallSize * 2)
    End Function

    Public Overrides Sub Draw(g As Graphics, layerManager As LayerManager)
        Dim screenPos As PointF = CurrentForm.WorldToScreen(Position)

        Dim drawColor As System.Drawing.Color
        ' "ByLayer" is matched case-insensitively and is resolved only when a layer manager is
        ' given. A layer that cannot be found falls back to black. Without a manager, the name
        ' lookup returns LightGray for "ByLayer".
        If String.Equals(Me.Color, "ByLayer", StringComparison.OrdinalIgnoreCase) AndAlso layerManager IsNot Nothing Then
            Dim foundLayer As Layer = layerManager.GetLayerByName(Me.Layer)
            drawColor = If(foundLayer IsNot Nothing, foundLayer.Color, System.Drawing.Color.Black)
        Else
            drawColor = ColorFromName(Me.Color)
        End If

        ' The size is added to screen coordinates, so each cross arm spans 5 screen units on
        ' either side whatever the world scale.
        Dim pointSize As Single = 5
        Dim penWidth As Single = GetDrawPenWidth(layerManager)

        Using pen As New Pen(drawColor, penWidth)
            g.DrawLine(pen, screenPos.X - pointSize, screenPos.Y, screenPos.X + pointSize, screenPos.Y)
            g.DrawLine(pen, screenPos.X, screenPos.Y - pointSize, screenPos.X, screenPos.Y + pointSize)
        End Using

        Using brush As New SolidBrush(drawColor)
            ' The 4-by-4 ellipse is offset by 2 so that it is centered on the screen position.
            g.FillEllipse(brush, screenPos.X - 2, screenPos.Y - 2, 4, 4)
        End Using
    End Sub

    Private Function ColorFromName(colorName As String) As System.Drawing.Color
        If String.IsNullOrEmpty(colorName) Then Return System.Drawing.Color.Black

        ' Names are lowercased and trimmed before matching, so " Red " resolves to red. Any
        ' unrecognized name gives black.
        Select Case colorName.ToLower().Trim()
            Case "red" : Return System.Drawing.Color.Red
            Case "yellow" : Return System.Drawing.Color.Yellow
            Case "green" : Return System.Drawing.Color.Green
            Case "cyan" : Return System.Drawing.Color.Cyan
            Case "blue" : Return System.Drawing.Color.Blue
            Case "magenta" : Return System.Drawing.Color.Magenta
            Case "white" : Return System.Drawing.Color.White
            Case "black" : Return System.Drawing.Color.Black
            Case "gray", "grey" : Return System.Drawing.Color.Gray
            Case "lightgray", "lightgrey" : Return System.Drawing.Color.LightGray
            Case "darkgray", "darkgrey" : Return System.Drawing.Color.DarkGray
            Case "orange" : Return System.Drawing.Color.Orange
            Case "purple" : Return System.Drawing.Color.Purple
            Case "bylayer", "byblock" : Return System.Drawing.Color.LightGray
            Case Else : Return System.Drawing.Color.Black
        End Select
    End Function

    Public Overrides Function GetSnapPoints() As List(Of PointF)
        Return New List(Of PointF) From {Position}
    End Function

    Public Overrides Function Clone() As Entity
        Dim cloned As New PointEntity(Me.Position) With {
            .Layer = Me.Layer,
            .Color = Me.Color,
            .LineType = Me.LineType,
            .LineWeight = Me.LineWeight,
            .LineWeightIsByLayer = Me.LineWeightIsByLayer,
            .IsSelected = Me.IsSelected
        }
        ' A new instance does not share the source's cached bounds.
        cloned.InvalidateBoundsCache() ' Ensure bounds are recalculated for the clone
        Return cloned
    End Function

    Public Overrides Function IsPointOnEntity(point As PointF, tolerance As Single) As Boolean
        ' The comparison is inclusive. For example, a point at distance 5 with a tolerance of 5
        ' counts as a hit.
        Return CalculateDistance(point, Me.Position) <= tolerance
    End Function

    Private Function CalculateDistance(p1 As PointF, p2 As PointF) As Single
        Dim dx As Single = p2.X - p1.X
        Dim dy As Single = p2.Y - p1.Y
        Return CSng(Math.Sqrt(dx * dx + dy * dy))
    End Function

    Public Overrides Function ToString() As String
        ' Coordinates are shown to two decimals, for example "Point (1.50, 2.00)".
        Return $"Point ({Position.X:F2}, {Position.Y:F2})"
    End Function
End Class
