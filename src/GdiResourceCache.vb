Imports System.Drawing

''' <summary>
''' GDI+ Pooling Manager to avoid GC pressure caused by constantly re-allocating 
''' Pen, Font, and Brush objects during Paint loops.
''' </summary>
Public NotInheritable Class GdiResourceCache

    Private Shared ReadOnly _penCache As New Dictionary(Of String, Pen)(512)
    Private Shared ReadOnly _fontCache As New Dictionary(Of String, Font)(128)
    Private Shared ReadOnly _brushCache As New Dictionary(Of Integer, SolidBrush)(128)

    ' Private constructor to prevent instantiation
    Private Sub New()
    End Sub

    ' Gets an existing pen or creates a new one if it doesn't exist.
    ' Dash patterns are quantized. 
    Public Shared Function GetPen(color As Color, width As Single, Optional dashPattern() As Single = Nothing) As Pen
        ' Quantize width to 2 decimals for cache key
        Dim safeWidth = CSng(Math.Round(Math.Max(0.5F, width), 2))

        ' Cache key is color(argb) + width + dash
        Dim patternStr As String
        ' Widths below 0.5 are raised to 0.5, then rounded to two decimals. For example, 1.234
        ' becomes 1.23, and opaque red at width 2 gets the key "-65536_2_S".
        If dashPattern Is Nothing OrElse dashPattern.Length = 0 Then
            patternStr = $"{color.ToArgb()}_{safeWidth}_S" ' S = Solid
        Else
            ' Quantize dash floats
            Dim quantizedPattern = String.Join(",", Array.ConvertAll(dashPattern, Function(v) Math.Round(v, 1).ToString(Globalization.CultureInfo.InvariantCulture)))
            ' Dash values are rounded to one decimal only for the key. The pen keeps the array it
            ' was first created with, so later patterns that round alike reuse that pen.
            patternStr = $"{color.ToArgb()}_{safeWidth}_C_{quantizedPattern}" ' C = Custom
        End If

        If Not _penCache.TryGetValue(patternStr, Nothing) Then
            ' Past 2000 entries every cached pen is disposed, including ones handed out earlier,
            ' so a returned pen should not be kept beyond the current paint.
            If _penCache.Count > 2000 Then
                For Each p In _penCache.Values
                    p.Dispose()
                Next
                _penCache.Clear()
            End If

            Dim newPen As New Pen(color, safeWidth)
            If dashPattern IsNot Nothing AndAlso dashPattern.Length > 0 Then
                newPen.DashStyle = Drawing2D.DashStyle.Custom
                newPen.DashPattern = dashPattern
            Else
                newPen.DashStyle = Drawing2D.DashStyle.Solid
            End If
            _penCache(patternStr) = newPen
        End If

        ' The instance is shared, so disposing or changing it affects every later caller using the
        ' same key.
        Return _penCache(patternStr)
    End Function

    ' Gets a solid brush from the pool.
    Public Shared Function GetBrush(color As Color) As SolidBrush
        Dim colorArgb = color.ToArgb()
        ' This cache has no size limit. It holds one brush per distinct ARGB value until ClearAll.
        If Not _brushCache.TryGetValue(colorArgb, Nothing) Then
            Dim newBrush As New SolidBrush(color)
            _brushCache(colorArgb) = newBrush
        End If
        Return _brushCache(colorArgb)
    End Function

    ' Gets a font from the pool. 
    Public Shared Function GetFont(familyName As String, emSize As Single, Optional style As FontStyle = FontStyle.Regular) As Font
        ' Sizes below 1 are raised to 1 and rounded to one decimal, so 12.34 becomes 12.3.
        Dim safeFamily = If(String.IsNullOrWhiteSpace(familyName), "Arial", familyName)
        Dim safeSize = CSng(Math.Round(Math.Max(1.0F, emSize), 1))

        ' The family is lowercased, so "Arial" and "arial" share one entry.
        Dim fontKey = $"{safeFamily.ToLowerInvariant()}_{safeSize}_{CInt(style)}"

        If Not _fontCache.TryGetValue(fontKey, Nothing) Then
            Dim newFont As Font
            Try
                newFont = New Font(safeFamily, safeSize, style, GraphicsUnit.Pixel)
            Catch
                ' Fallback in case font is strictly unavailable
                newFont = New Font("Arial", safeSize, style, GraphicsUnit.Pixel)
            End Try
            ' A fallback font is stored under the requested family's key, so later requests for
            ' that family get Arial without retrying.
            _fontCache(fontKey) = newFont
        End If
        Return _fontCache(fontKey)
    End Function

    ' Disposes of all cached resources. CALL ON FORM CLOSE!
    Public Shared Sub ClearAll()
        ' Objects handed out earlier are disposed here. Later Get calls create new ones.
        For Each p In _penCache.Values : p.Dispose() : Next
        _penCache.Clear()
        For Each b In _brushCache.Values : b.Dispose() : Next
        _brushCache.Clear()
        For Each f In _fontCache.Values : f.Dispose() : Next
        _fontCache.Clear()
    End Sub

End Class
