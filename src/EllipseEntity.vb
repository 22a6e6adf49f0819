' Models an ellipse or elliptical arc as a centre, a major-axis end point and a minor-to-major
' ratio, and builds drawing, bounds, hit testing and snapping on that model. Radii and rotation
' are not stored; they are derived from the two points on each read, so moving MajorAxisEndPoint
' changes both length and orientation. Every method places a parametric angle t at the local point
' (major·cos t, minor·sin t). Snapping, nearest-point and handle code rotate those points out to
' world space, hit testing rotates the test point into the local frame, and Draw lets Graphics
' transforms do the rotation. Arc limits pass through NormalizeAngleDeg and GetSweepAngleDeg, so
' an arc runs from StartAngle toward increasing angles by a sweep in (0, 360].
Imports System.Drawing.Drawing2D

''' <summary>
''' Elips ve yay varlığı. 
''' AutoCAD mantığıyla: Merkez + Ana Eksen Bitiş Noktası + Kısa/Uzun Eksen Oranı.
''' </summary>
Partial Public Class EllipseEntity
    Inherits Entity

#Region "Properties"

    ''' <summary>Elipsin merkez noktası (dünya koordinatları)</summary>
    Public Property CenterPoint As PointF

    ''' <summary>Ana eksenin bir ucu (dünya koordinatları). Büyüklük = ilk yarıçap</summary>
    Public Property MajorAxisEndPoint As PointF

    ''' <summary>Kısa eksen / uzun eksen oranı (0.0-1.0). 1 = daire</summary>
    Public Property MinorAxisRatio As Single

    ''' <summary>Yay başlangıç açısı (derece, 0-360)</summary>
    Public Property StartAngle As Single

    ''' <summary>Yay bitiş açısı (derece, 0-360)</summary>
    Public Property EndAngle As Single

    ''' <summary>Ana yarıçap (merkez ile ana eksen ucu arasındaki uzaklık)</summary>
    Public ReadOnly Property MajorAxisLength As Single
        Get
            ' Coincident centre and end point give 0, which the drawing, bounds, hit, snap and
            ' nearest-point methods treat as degenerate and skip.
            Return CalculateDistance(CenterPoint, MajorAxisEndPoint)
        End Get
    End Property

    ''' <summary>Kısa yarıçap</summary>
    Public ReadOnly Property MinorAxisLength As Single
        Get
            ' The minor radius is derived, not stored: major 10 with ratio 0.5 gives 5, so
            ' changing the major axis rescales it too.
            Return MajorAxisLength * MinorAxisRatio
        End Get
    End Property

    ''' <summary>Elipsin dönüş açısı (derece)</summary>
    Public ReadOnly Property RotationAngle As Single
        Get
            ' Direction of the major axis from the centre in degrees within [0, 360), for example
            ' 90 when the end point lies directly above the centre in world Y.
            Return CalculateAngle(CenterPoint, MajorAxisEndPoint)
        End Get
    End Property

#End Region

#Region "Constructors"

    ''' <summary>
    ''' Defaults describe a full ellipse (0 to 360) at half ratio around the origin, with both
    ''' points at the origin, so the shape is degenerate until points are assigned.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        Me.CenterPoint = PointF.Empty
        Me.MajorAxisEndPoint = PointF.Empty
        Me.MinorAxisRatio = 0.5F
        Me.StartAngle = 0.0F
        Me.EndAngle = 360.0F
    End Sub

    Public Sub New(center As PointF, majorAxisEnd As PointF, ratio As Single,
                   Optional startAngle As Single = 0.0F, Optional endAngle As Single = 360.0F)
        Me.New()
        Me.CenterPoint = center
        Me.MajorAxisEndPoint = majorAxisEnd
        ' The ratio is clamped to [0.1, 1] here only, so 1.5 becomes 1 and 0.02 becomes 0.1; the
        ' property setter accepts any value, which is why other methods still test the ratio for
        ' zero.
        Me.MinorAxisRatio = Math.Max(0.1F, Math.Min(1.0F, ratio))
        Me.StartAngle = startAngle
        Me.EndAngle = endAngle
    End Sub

#End Region

#Region "Core Methods"

    ''' <summary>
    ''' Builds a new instance carrying the geometry plus the layer, colour, line style, selection
    ''' and visibility state; PointF is a structure, so the copy's points are independent values.
    ''' </summary>
    Public Overrides Function Clone() As Entity
        Return New EllipseEntity() With {
            .CenterPoint = Me.CenterPoint,
            .MajorAxisEndPoint = Me.MajorAxisEndPoint,
            .MinorAxisRatio = Me.MinorAxisRatio,
            .StartAngle = Me.StartAngle,
            .EndAngle = Me.EndAngle,
            .Layer = Me.Layer,
            .Color = Me.Color,
            .LineType = Me.LineType,
            .LineWeight = Me.LineWeight,
            .LineWeightIsByLayer = Me.LineWeightIsByLayer,
            .LineTypeScale = Me.LineTypeScale,
            .IsSelected = Me.IsSelected,
            .IsVisible = Me.IsVisible
        }
    End Function

    Public Overrides Sub Draw(g As Graphics, layerManager As LayerManager)
        If layerManager IsNot Nothing AndAlso Not layerManager.CanDrawEntity(Me) Then Return
        If MajorAxisLength <= 0 OrElse MinorAxisRatio <= 0 Then Return

        Dim effectiveColor As Color = GetEffectiveColor(layerManager)
        Dim zoomLevel As Single = GetZoomLevel()
        If zoomLevel <= 0 Then Return

        Dim center As PointF = WorldToScreen(CenterPoint)
        Dim majorEnd As PointF = WorldToScreen(MajorAxisEndPoint)
        Dim dx As Single = majorEnd.X - center.X
        Dim dy As Single = majorEnd.Y - center.Y
        ' The length is measured between the projected points, so whatever scale WorldToScreen
        ' applies is already included in majorLen and minorLen.
        Dim majorLen As Single = CSng(Math.Sqrt(dx * dx + dy * dy))
        Dim minorLen As Single = majorLen * MinorAxisRatio

        ' Shapes under one pixel on either axis are not drawn; if the projected points are 0.6
        ' pixels apart, nothing is rendered.
        If majorLen < 1 OrElse minorLen < 1 Then Return

        Dim penWidth As Single = GetDrawPenWidth(layerManager)
        Dim layerObj As Layer = Nothing
        If layerManager IsNot Nothing AndAlso Not String.IsNullOrEmpty(Me.Layer) Then
            layerObj = layerManager.GetLayerByName(Me.Layer)
        End If
        ' Falls back to "Solid" as the layer line type when there is no layer manager, no layer
        ' name, or no layer object returned.
        Dim layerLineType As String = If(layerObj IsNot Nothing, layerObj.LineType, "Solid")

        ' The transforms below are undone in Finally by restoring this state and the smoothing
        ' mode, even when drawing throws.
        Dim gs As GraphicsState = g.Save()
        Dim savedSmoothing = g.SmoothingMode
        Try
            g.SmoothingMode = SmoothingMode.AntiAlias

            g.TranslateTransform(center.X, center.Y)
            ' After the translate, the origin is the screen centre. Screen Y points down, so it is
            ' flipped to world Y first; the rotation then aligns local X with the major axis, so
            ' the shape can be built axis-aligned.
            g.ScaleTransform(1.0F, -1.0F)
            g.RotateTransform(RotationAngle)

            Using pen As New Pen(effectiveColor, penWidth)
                ' A Nothing pattern means the pen stays solid.
                Dim dashPattern As Single() = GetScaledDashPattern(Me.LineType, layerLineType, penWidth)
                If dashPattern IsNot Nothing Then
                    pen.DashStyle = DashStyle.Custom
                    pen.DashPattern = dashPattern
                Else
                    pen.DashStyle = DashStyle.Solid
                End If

                If IsFullEllipse() Then
                    Using path As New GraphicsPath()
                        ' The rectangle is centred on the transformed origin, so its sides are
                        ' twice each radius along the rotated axes.
                        path.AddEllipse(-majorLen, -minorLen, majorLen * 2, minorLen * 2)
                        g.DrawPath(pen, path)
                    End Using
                Else
                    DrawEllipticalArc(g, pen, majorLen, minorLen, StartAngle, EndAngle)
                End If
            End Using

        Catch ex As Exception
            ' Exceptions are only written to debug output, so a failure here does not escape Draw.
            Debug.WriteLine($"EllipseEntity.Draw hatası: {ex.Message}")
        Finally
            g.SmoothingMode = savedSmoothing
            g.Restore(gs)
        End Try

        ' Handles are drawn after the restore, in untransformed screen space, because
        ' DrawSelectionHighlight projects each point itself.
        If IsSelected Then
            DrawSelectionHighlight(g)
        End If
    End Sub

    ''' <summary>
    ''' Draws an arc as a polyline of parametric angles in the rotated local frame set up by Draw. A
    ''' sweep of at least 359.9 is drawn as a closed ellipse instead.
    ''' </summary>
    Private Sub DrawEllipticalArc(g As Graphics, pen As Pen, majorLen As Single, minorLen As Single, startAngleDeg As Single, endAngleDeg As Single)
        Dim normalizedStart = NormalizeAngleDeg(startAngleDeg)
        Dim sweep = GetSweepAngleDeg(startAngleDeg, endAngleDeg)
        If sweep >= 359.9F Then
            Using path As New GraphicsPath()
                path.AddEllipse(-majorLen, -minorLen, majorLen * 2, minorLen * 2)
                g.DrawPath(pen, path)
            End Using
            Return
        End If

        ' At least 32 segments, otherwise about one per 3 degrees: a 90 degree sweep gives 32, a
        ' 270 degree sweep gives 90.
        Dim segments As Integer = Math.Max(32, CInt(sweep / 3.0F))
        ' VB array bounds are inclusive, so there are segments + 1 points and the last lands
        ' exactly on the end angle.
        Dim pts(segments) As PointF
        For i As Integer = 0 To segments
            Dim angleDeg = normalizedStart + (sweep * i / segments)
            Dim angleRad As Single = angleDeg * CSng(Math.PI / 180.0F)
            Dim x As Single = majorLen * CSng(Math.Cos(angleRad))
            Dim y As Single = minorLen * CSng(Math.Sin(angleRad))
            pts(i) = New PointF(x, y)
        Next
        g.DrawLines(pen, pts)
    End Sub

    ''' <summary>
    ''' Axis-aligned bounds of the rotated full ellipse in world coordinates; the arc angles are not
    ''' used, so an arc gets the box of its whole ellipse.
    ''' </summary>
    Protected Overrides Function ComputeBoundingBox() As RectangleF
        If MajorAxisLength <= 0 OrElse MinorAxisRatio <= 0 Then
            Return RectangleF.Empty
        End If

        Dim rotationRad As Single = RotationAngle * CSng(Math.PI / 180.0F)
        Dim cosR = CSng(Math.Cos(rotationRad))
        Dim sinR = CSng(Math.Sin(rotationRad))
        Dim majorLen = MajorAxisLength
        Dim minorLen = MinorAxisLength

        ' Half extents of a rotated ellipse: with major 10, minor 5 and rotation 90, halfWidth is
        ' 5 and halfHeight is 10.
        Dim halfWidth = CSng(Math.Sqrt((majorLen * cosR) ^ 2 + (minorLen * sinR) ^ 2))
        Dim halfHeight = CSng(Math.Sqrt((majorLen * sinR) ^ 2 + (minorLen * cosR) ^ 2))

        Return New RectangleF(CenterPoint.X - halfWidth, CenterPoint.Y - halfHeight, halfWidth * 2, halfHeight * 2)
    End Function

    ''' <summary>
    ''' Approximates distance to the curve by sampling points along the sweep in the local frame and
    ''' comparing the closest sample with the tolerance; the true distance can be slightly smaller
    ''' than the sampled one.
    ''' </summary>
    Public Overrides Function IsPointOnEntity(worldPoint As PointF, tolerance As Single) As Boolean
        Dim majorLen = MajorAxisLength
        Dim minorLen = MinorAxisLength

        If majorLen <= 0.0001F OrElse minorLen <= 0.0001F Then
            Return False
        End If

        Dim dx = CDbl(worldPoint.X) - CDbl(CenterPoint.X)
        Dim dy = CDbl(worldPoint.Y) - CDbl(CenterPoint.Y)
        ' Rotating by the negative angle puts the major axis on local X, matching how sample
        ' points are generated below.
        Dim rotRad = -CDbl(RotationAngle) * Math.PI / 180.0R
        Dim cosR = Math.Cos(rotRad)
        Dim sinR = Math.Sin(rotRad)
        Dim localX = dx * cosR - dy * sinR
        Dim localY = dx * sinR + dy * cosR

        ' Full-ellipse test repeated inline with the same thresholds as IsFullEllipse.
        Dim sweepCandidate As Single = Math.Abs(EndAngle - StartAngle)
        Dim fullEllipse = sweepCandidate >= 359.9F OrElse
                          (Math.Abs(StartAngle) < 0.001F AndAlso Math.Abs(EndAngle - 360.0F) < 0.001F)

        ' Mod keeps the sign of its operand, so -30 becomes -30 and is then shifted to 330.
        Dim normalizedStart As Double = StartAngle Mod 360.0F
        If normalizedStart < 0 Then normalizedStart += 360.0R

        Dim normalizedEnd As Double = EndAngle Mod 360.0F
        If normalizedEnd < 0 Then normalizedEnd += 360.0R

        Dim sweep = If(fullEllipse, 360.0R, normalizedEnd - normalizedStart)
        ' A wrapping arc, start 300 and end 60, gives -240 and becomes 120; equal start and end
        ' give 0 and become a full 360.
        If Not fullEllipse AndAlso sweep <= 0 Then
            sweep += 360.0R
        End If

        Dim sampleStart = If(fullEllipse, 0.0R, normalizedStart)
        Dim minDistanceSquared = Double.MaxValue
        ' Full ellipses use 2 degree steps (180 segments); arcs use about 2 degrees with a minimum
        ' of 24, so a 30 degree arc still gets 24.
        Dim segments = If(fullEllipse, 180, Math.Max(24, CInt(Math.Ceiling(sweep / 2.0R))))

        For i As Integer = 0 To segments
            Dim angleDeg = sampleStart + (sweep * i / segments)
            Dim angleRad = angleDeg * Math.PI / 180.0R
            Dim xOnEllipse = majorLen * Math.Cos(angleRad)
            Dim yOnEllipse = minorLen * Math.Sin(angleRad)
            Dim diffX = localX - xOnEllipse
            Dim diffY = localY - yOnEllipse
            Dim currentDistanceSquared = diffX * diffX + diffY * diffY

            If currentDistanceSquared < minDistanceSquared Then
                minDistanceSquared = currentDistanceSquared
            End If
        Next

        ' Zero or negative tolerance is raised to 0.0001, so only near-exact hits still match.
        Dim safeTolerance As Double = Math.Max(0.0001F, tolerance)
        Return Math.Sqrt(minDistanceSquared) <= safeTolerance
    End Function

    ''' <summary>
    ''' The centre is always the first snap point; then come four quadrant points for a full ellipse
    ''' or two end points for an arc, or nothing more when degenerate.
    ''' </summary>
    Public Overrides Function GetSnapPoints() As List(Of PointF)
        Dim snapPoints As New List(Of PointF)()
        snapPoints.Add(CenterPoint)

        Dim majorLen = MajorAxisLength
        Dim minorLen = MinorAxisLength

        If majorLen <= 0.0001F OrElse MinorAxisRatio <= 0.0001F Then
            Return snapPoints
        End If

        Dim rotationRad As Single = RotationAngle * CSng(Math.PI / 180.0F)
        Dim cosR = CSng(Math.Cos(rotationRad))
        Dim sinR = CSng(Math.Sin(rotationRad))

        If IsFullEllipse() Then
            ' Angles 0, 90, 180 and 270 give the two major-axis ends and the two minor-axis ends,
            ' in that rotating order.
            For quadrantAngleDeg As Single = 0.0F To 270.0F Step 90.0F
                Dim angleRad As Single = quadrantAngleDeg * CSng(Math.PI / 180.0F)
                Dim lx = majorLen * CSng(Math.Cos(angleRad))
                Dim ly = minorLen * CSng(Math.Sin(angleRad))
                Dim wx = CenterPoint.X + lx * cosR - ly * sinR
                Dim wy = CenterPoint.Y + lx * sinR + ly * cosR
                snapPoints.Add(New PointF(wx, wy))
            Next
            Return snapPoints
        End If

        Dim startDeg = NormalizeAngleDeg(StartAngle)
        Dim sweepDeg = GetSweepAngleDeg(StartAngle, EndAngle)
        ' The end point is derived from start plus sweep, so EndAngle 420 with StartAngle 30
        ' yields 60.
        Dim endpointAngles() As Single = {startDeg, NormalizeAngleDeg(startDeg + sweepDeg)}

        For Each angleDegObj In endpointAngles
            Dim angleDeg As Single = CSng(angleDegObj)
            Dim angleRad As Single = angleDeg * CSng(Math.PI / 180.0F)
            Dim lx As Single = majorLen * CSng(Math.Cos(angleRad))
            Dim ly As Single = minorLen * CSng(Math.Sin(angleRad))
            Dim wx As Single = CenterPoint.X + lx * cosR - ly * sinR
            Dim wy As Single = CenterPoint.Y + lx * sinR + ly * cosR
            snapPoints.Add(New PointF(wx, wy))
        Next

        Return snapPoints
    End Function

    ''' <summary>
    ''' Returns the closest of 129 sampled world points, not an exact projection; on a full ellipse
    ''' samples are 2.8125 degrees apart and the first and last coincide. A degenerate shape returns
    ''' the centre.
    ''' </summary>
    Public Overrides Function GetNearestPoint(point As PointF) As PointF
        If MajorAxisLength <= 0.0001F OrElse MinorAxisRatio <= 0.0001F Then
            Return CenterPoint
        End If

        Dim majorLen = MajorAxisLength
        Dim minorLen = MinorAxisLength
        Dim rotationRad As Single = RotationAngle * CSng(Math.PI / 180.0F)
        Dim cosR = CSng(Math.Cos(rotationRad))
        Dim sinR = CSng(Math.Sin(rotationRad))

        Dim fullEllipse = IsFullEllipse()
        Dim startDeg = If(fullEllipse, 0.0F, NormalizeAngleDeg(StartAngle))
        Dim sweepDeg = If(fullEllipse, 360.0F, GetSweepAngleDeg(StartAngle, EndAngle))
        Dim nearestPoint = CenterPoint
        Dim minDist As Single = Single.MaxValue

        For step_idx As Integer = 0 To 128
            Dim angleDeg = startDeg + (sweepDeg * step_idx / 128.0F)
            Dim angleRad As Single = angleDeg * CSng(Math.PI / 180.0F)
            Dim lx = majorLen * CSng(Math.Cos(angleRad))
            Dim ly = minorLen * CSng(Math.Sin(angleRad))
            Dim wx = CenterPoint.X + lx * cosR - ly * sinR
            Dim wy = CenterPoint.Y + lx * sinR + ly * cosR
            Dim candidatePoint = New PointF(wx, wy)
            Dim dist = CalculateDistance(point, candidatePoint)
            If dist < minDist Then
                minDist = dist
                nearestPoint = candidatePoint
            End If
        Next

        Return nearestPoint
    End Function

    ''' <summary>
    ''' Full when the raw difference reaches 359.9, so start 10 and end 370 count as full, or when
    ''' the angles are effectively 0 and 360.
    ''' </summary>
    Private Function IsFullEllipse() As Boolean
        Dim arcSweep = Math.Abs(EndAngle - StartAngle)
        Return arcSweep >= 359.9F OrElse (Math.Abs(StartAngle) < 0.001F AndAlso Math.Abs(EndAngle - 360.0F) < 0.001F)
    End Function

    ''' <summary>
    ''' Maps any angle into [0, 360): -90 becomes 270 and 720 becomes 0.
    ''' </summary>
    Private Shared Function NormalizeAngleDeg(angleDeg As Single) As Single
        Dim normalized = angleDeg Mod 360.0F
        If normalized < 0 Then normalized += 360.0F
        Return normalized
    End Function

    ''' <summary>
    ''' Returns a sweep in (0, 360]: start 350 and end 10 give -340, then 20.
    ''' </summary>
    Private Shared Function GetSweepAngleDeg(startAngleDeg As Single, endAngleDeg As Single) As Single
        If Math.Abs(endAngleDeg - startAngleDeg) >= 359.9F Then Return 360.0F
        Dim normalizedStart = NormalizeAngleDeg(startAngleDeg)
        Dim normalizedEnd = NormalizeAngleDeg(endAngleDeg)
        Dim sweep = normalizedEnd - normalizedStart
        If sweep <= 0 Then sweep += 360.0F
        Return sweep
    End Function

    ''' <summary>
    ''' True when the angle lies within the sweep measured from the start, with 0.001 slack: start
    ''' 300, end 60 and angle 30 give offset 90 within sweep 120.
    ''' </summary>
    Private Shared Function IsAngleInSweep(angleDeg As Single, startAngleDeg As Single, endAngleDeg As Single) As Boolean
        Dim normalizedAngle = NormalizeAngleDeg(angleDeg)
        Dim normalizedStart = NormalizeAngleDeg(startAngleDeg)
        Dim sweep = GetSweepAngleDeg(startAngleDeg, endAngleDeg)
        Dim offset = normalizedAngle - normalizedStart
        If offset < 0 Then offset += 360.0F
        Return offset <= sweep + 0.001F
    End Function

    ''' <summary>
    ''' Handle positions match GetSnapPoints apart from the centre; each becomes an 8-pixel red dot
    ''' on screen whose size does not follow the zoom level.
    ''' </summary>
    Private Sub DrawSelectionHighlight(g As Graphics)
        If MajorAxisLength <= 0.0001F OrElse MinorAxisRatio <= 0.0001F Then Return
        Dim zoomLevel As Single = GetZoomLevel()
        If zoomLevel <= 0 Then Return

        Dim majorLen = MajorAxisLength
        Dim minorLen = MinorAxisLength
        Dim rotationRad As Single = RotationAngle * CSng(Math.PI / 180.0F)
        Dim cosR = CSng(Math.Cos(rotationRad))
        Dim sinR = CSng(Math.Sin(rotationRad))
        Dim localAngles As New List(Of Single)()

        If IsFullEllipse() Then
            localAngles.Add(0.0F)
            localAngles.Add(90.0F)
            localAngles.Add(180.0F)
            localAngles.Add(270.0F)
        Else
            Dim startDeg = NormalizeAngleDeg(StartAngle)
            Dim sweepDeg = GetSweepAngleDeg(StartAngle, EndAngle)
            localAngles.Add(startDeg)
            localAngles.Add(NormalizeAngleDeg(startDeg + sweepDeg))
        End If

        Using handleBrush As New SolidBrush(System.Drawing.Color.Red)
            For Each angleDeg As Single In localAngles
                Dim angleRad As Single = angleDeg * CSng(Math.PI / 180.0F)
                Dim lx = majorLen * CSng(Math.Cos(angleRad))
                Dim ly = minorLen * CSng(Math.Sin(angleRad))
                Dim wx = CenterPoint.X + lx * cosR - ly * sinR
                Dim wy = CenterPoint.Y + lx * sinR + ly * cosR
                Dim screenPt = WorldToScreen(New PointF(wx, wy))
                g.FillEllipse(handleBrush, screenPt.X - 4, screenPt.Y - 4, 8, 8)
            Next
        End Using
    End Sub

    Private Shared Function CalculateDistance(p1 As PointF, p2 As PointF) As Single
        Dim dx = p2.X - p1.X
        Dim dy = p2.Y - p1.Y
        Return CSng(Math.Sqrt(dx * dx + dy * dy))
    End Function

    ''' <summary>
    ''' Zero-length vectors return 0; negative Atan2 results wrap, so dx 0 and dy -1 give 270.
    ''' </summary>
    Private Shared Function CalculateAngle(dx As Single, dy As Single) As Single
        If dx = 0 AndAlso dy = 0 Then Return 0.0F
        Dim radians = Math.Atan2(dy, dx)
        Dim degrees = radians * (180.0 / Math.PI)
        If degrees < 0 Then degrees += 360.0
        Return CSng(degrees)
    End Function

    Private Shared Function CalculateAngle(fromPoint As PointF, toPoint As PointF) As Single
        Return CalculateAngle(toPoint.X - fromPoint.X, toPoint.Y - fromPoint.Y)
    End Function

#End Region

End Class
