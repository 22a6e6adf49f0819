Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Linq

''' <summary>
''' Geliştirilmiş Hatch (Taralama) varlığı
''' </summary>
Public Class ImprovedHatchEntity
    Inherits Entity

    ' Hatch sınır noktaları
    Public Property BoundaryPoints As List(Of PointF)

    ' Hatch pattern ve ölçek özellikleri
    Public Property HatchPattern As String
    Public Property PatternScale As Single
    Public Property PatternAngle As Single

    ' Hatch renk özellikleri
    Public Property HatchColor As Color

    ' Constructor
    Public Sub New(initialPoints As List(Of PointF))
        Me.BoundaryPoints = initialPoints
        ' Only the exact string "SOLID" selects a solid fill. Other names are upper-cased
        ' before matching, and an unknown name draws the border only.
        Me.HatchPattern = "LINE45" ' Varsayılan pattern 45 derece çizgi
        Me.PatternScale = 1.0F
        Me.PatternAngle = 45.0F
        Me.HatchColor = System.Drawing.Color.Blue ' Varsayılan renk
    End Sub

    ' Çizim metodu
    Public Overrides Sub Draw(g As Graphics, layerManager As LayerManager)
        ' Nothing, or fewer than three points, draws nothing at all, not even the border.
        If BoundaryPoints Is Nothing OrElse BoundaryPoints.Count < 3 Then
            Return ' Geçersiz sınır noktaları
        End If

        Dim effectiveColor = GetEffectiveColor(layerManager)

        ' Eğer pattern solid değilse, hatch pattern çizgilerini oluştur
        If HatchPattern <> "SOLID" Then
            ' Solid fill olmadan pattern çizgileri çiz
            DrawHatchPattern(g, effectiveColor)
        Else
            ' Solid fill yap
            Using fillBrush As New SolidBrush(System.Drawing.Color.FromArgb(128, effectiveColor))
                ' Alpha 128 lays the fill at about half opacity. FillPolygon joins the last
                ' point back to the first.
                g.FillPolygon(fillBrush, BoundaryPoints.ToArray())
            End Using
        End If

        ' Sınır çizgisini çiz
        Using borderPen As New Pen(System.Drawing.Color.Red, 1)
            ' The border is always red and 1 wide, whatever the effective colour or pattern.
            g.DrawPolygon(borderPen, BoundaryPoints.ToArray())
        End Using
    End Sub

    ''' <summary>
    ''' Hatch pattern çizgilerini çizer
    ''' </summary>
    Private Sub DrawHatchPattern(g As Graphics, baseColor As Color)
        ' Hatch pattern stilini al
        Dim patternColor As Color = System.Drawing.Color.FromArgb(200, baseColor)

        ' Pen oluştur
        Using hatchPen As New Pen(patternColor, 0.5F)
            ' Bounding box alınır
            Dim bounds As RectangleF = GetBoundingBox()

            ' Pattern tipine göre çizgi çizimi yapılır
            Select Case HatchPattern.ToUpper()
                Case "LINE45"
                    ' Angles are in degrees. 0 gives horizontal lines and 90 vertical ones, so
                    ' "LINE90" and "VERTICAL" draw the same, and "CROSS" draws both. "LINE45"
                    ' draws at PatternAngle, 45 by default.
                    DrawLinePattern(g, hatchPen, bounds, PatternAngle)
                Case "LINE90"
                    DrawLinePattern(g, hatchPen, bounds, 90)
                Case "LINE135"
                    DrawLinePattern(g, hatchPen, bounds, 135)
                Case "HORIZONTAL"
                    DrawLinePattern(g, hatchPen, bounds, 0)
                Case "VERTICAL"
                    DrawLinePattern(g, hatchPen, bounds, 90)
                Case "CROSS"
                    DrawLinePattern(g, hatchPen, bounds, 0)
                    DrawLinePattern(g, hatchPen, bounds, 90)
            End Select
        End Using
    End Sub

    ''' <summary>
    ''' Çizgi pattern çizer
    ''' </summary>
    Private Sub DrawLinePattern(g As Graphics, linePen As Pen, bounds As RectangleF, angle As Single)
        ' Pattern aralığı (mesafesi)
        Dim spacing As Single = 5.0F * PatternScale
        ' The Double result is narrowed to Single; for example, 45 becomes about 0.785. At
        ' PatternScale 1 the lines are 5 units apart.
        Dim radians As Single = angle * Math.PI / 180.0

        Dim center As PointF = GetCenter(bounds)
        Dim halfDiag As Single = CSng(Math.Sqrt(bounds.Width * bounds.Width + bounds.Height * bounds.Height) / 2)
        Dim count As Integer = If(spacing = 0, 0, CInt(Math.Ceiling(halfDiag / Math.Abs(spacing))))

        ' Çizgiler
        For i = -count To count
            ' Orijinal çizgi
            Dim startPt As PointF = New PointF(center.X - halfDiag, center.Y + i * spacing)
            ' Lines are offset from the box centre up to half the box diagonal each way. Each
            ' line is one box diagonal long, so it still spans the box after rotation.
            Dim endPt As PointF = New PointF(center.X + halfDiag, center.Y + i * spacing)

            ' Açı uygula
            Dim rotatedStart As PointF = RotatePoint(startPt, GetCenter(bounds), radians)
            ' Both ends turn about the same box centre, so the whole set of lines rotates
            ' together and stays parallel.
            Dim rotatedEnd As PointF = RotatePoint(endPt, GetCenter(bounds), radians)

            ' Çizgiyi çiz
            DrawClippedLine(g, linePen, rotatedStart, rotatedEnd)
        Next
    End Sub

    ''' <summary>
    ''' Çizgiyi çizer (kırpma yapılmaz)
    ''' </summary>
    Private Sub DrawClippedLine(g As Graphics, linePen As Pen, lineStart As PointF, lineEnd As PointF)
        ' Basitlik için tüm çizgiyi çiziyoruz
        g.DrawLine(linePen, lineStart, lineEnd)
    End Sub

    ''' <summary>
    ''' Hatch'in bounding box'ını hesaplar
    ''' </summary>
    Private Shadows Function GetBoundingBox() As RectangleF
        ' Shadows hides the base member, so calls made through an Entity reference reach the
        ' base version, not this one.
        If BoundaryPoints.Count = 0 Then Return New RectangleF(0, 0, 0, 0)

        Dim minX As Single = BoundaryPoints.Min(Function(p) p.X)
        Dim minY As Single = BoundaryPoints.Min(Function(p) p.Y)
        Dim maxX As Single = BoundaryPoints.Max(Function(p) p.X)
        Dim maxY As Single = BoundaryPoints.Max(Function(p) p.Y)

        ' For example, the points (1,2), (5,2) and (5,8) give X=1, Y=2, Width=4 and Height=6.
        Return New RectangleF(minX, minY, maxX - minX, maxY - minY)
    End Function

    ''' <summary>
    ''' Dikdörtgenin merkez noktasını döndürür
    ''' </summary>
    Private Function GetCenter(rect As RectangleF) As PointF
        Return New PointF(rect.X + rect.Width / 2, rect.Y + rect.Height / 2)
    End Function

    ''' <summary>
    ''' Noktayı bir merkez etrafında döndürür
    ''' </summary>
    Private Function RotatePoint(point As PointF, center As PointF, angle As Single) As PointF
        Dim cos_a As Single = CSng(Math.Cos(angle))
        Dim sin_a As Single = CSng(Math.Sin(angle))

        Dim dx As Single = point.X - center.X
        Dim dy As Single = point.Y - center.Y

        ' This is a standard 2D rotation: (1,0) turned about the origin by pi/2 becomes (0,1).
        Return New PointF(
            center.X + dx * cos_a - dy * sin_a,
            center.Y + dx * sin_a + dy * cos_a
        )
    End Function

    ' Snap noktaları
    Public Overrides Function GetSnapPoints() As List(Of PointF)
        ' This returns the live list rather than a copy, so a caller that changes it changes
        ' this boundary.
        Return If(BoundaryPoints IsNot Nothing, BoundaryPoints, New List(Of PointF)())
    End Function

    ' Varlığı kopyalar
    Public Overrides Function Clone() As Entity
        ' The point list is copied, so the clone's boundary is independent.
        Return New ImprovedHatchEntity(New List(Of PointF)(BoundaryPoints)) With {
            .Layer = Me.Layer,
            .Color = Me.Color,
            .LineType = Me.LineType,
            .HatchPattern = Me.HatchPattern,
            .PatternScale = Me.PatternScale,
            .PatternAngle = Me.PatternAngle,
            .HatchColor = Me.HatchColor
        }
    End Function

    ' Nokta bu varlık üzerinde mi kontrol eder
    Public Overrides Function IsPointOnEntity(point As PointF, tolerance As Single) As Boolean
        ' Basit bir yaklaşım olarak, noktanın bounding box içinde olup olmadığını kontrol et
        If BoundaryPoints Is Nothing OrElse BoundaryPoints.Count = 0 Then
            Return False
        End If

        Dim minX = BoundaryPoints.Min(Function(p) p.X)
        Dim minY = BoundaryPoints.Min(Function(p) p.Y)
        Dim maxX = BoundaryPoints.Max(Function(p) p.X)
        Dim maxY = BoundaryPoints.Max(Function(p) p.Y)

        ' This tests the bounding box grown by tolerance, not the polygon itself. During
        ' boundary tracing, an existing hatch therefore accepts every candidate inside its
        ' box.
        Return point.X >= minX - tolerance AndAlso
               point.X <= maxX + tolerance AndAlso
               point.Y >= minY - tolerance AndAlso
               point.Y <= maxY + tolerance
    End Function
End Class
