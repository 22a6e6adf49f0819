Imports System.Drawing.Drawing2D

''' <summary>
''' Angles are in degrees, counterclockwise from +X, and the arc runs from StartAngle to EndAngle.
''' </summary>
Public Class ArcEntity
    Inherits Entity

    Public Property CenterPoint As PointF
    Public Property Radius As Single
    Public Property StartAngle As Single
    Public Property EndAngle As Single

    ' Highlight dash pattern - static to avoid allocation per draw call
    Private Shared ReadOnly _highlightDashPattern() As Single = {4.0F, 3.0F}

    ' Calculate sweep angle for arc
    Public ReadOnly Property SweepAngle As Single
        Get
            Dim sweep As Single = EndAngle - StartAngle
            ' Handles arcs crossing 0 degrees, e.g. start 350 and end 10 gives -340 + 360 = 20.
            ' Equal angles give a sweep of 0.
            If sweep < 0 Then sweep += 360 ' Ensure counterclockwise
            Return sweep
        End Get
    End Property

    ' Constructor - initialize with default values
    Public Sub New()
        MyBase.New()
        CenterPoint = PointF.Empty
        Radius = 0
        StartAngle = 0
        ' The defaults are a full circle with zero radius, which Draw, bounds and snap points
        ' treat as empty.
        EndAngle = 360
    End Sub

    ' Constructor with points - chains to the default constructor
    Public Sub New(center As PointF, radius As Single, startAngle As Single, endAngle As Single)
        Me.New()
        Me.CenterPoint = center
        Me.Radius = radius
        Me.StartAngle = startAngle
        Me.EndAngle = endAngle
    End Sub

    ' Clone the arc
    Public Overrides Function Clone() As Entity
        Return New ArcEntity() With {
            .CenterPoint = Me.CenterPoint,
            .Radius = Me.Radius,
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

    ' Draw the arc - PERF: uses uniform zoom for pens, screen-radius-based LOD
    Public Overrides Sub Draw(g As Graphics, layerManager As LayerManager)
        If layerManager IsNot Nothing AndAlso Not layerManager.CanDrawEntity(Me) Then Return
        If Radius <= 0 Then Return

        ' --- Early exit: skip if arc is too small to see on screen ---
        Dim screenCenter = WorldToScreen(CenterPoint)
        Dim screenRadius = Radius * GetZoomLevel()
        ' Arcs under half a pixel are skipped unless selected, so a selected arc stays visible at
        ' any zoom.
        If screenRadius < 0.5F AndAlso Not IsSelected Then
            Return
        End If

        ' --- Resolve properties ---
        Dim drawColor = GetEffectiveColor(layerManager)
        Dim drawWeight = GetDrawPenWidth(layerManager)

        Dim arcLayer As Layer = Nothing
        If layerManager IsNot Nothing AndAlso Not String.IsNullOrEmpty(Me.Layer) Then arcLayer = layerManager.GetLayerByName(Me.Layer)
        Dim layerLineType As String = If(arcLayer IsNot Nothing, arcLayer.LineType, "Solid")
        Dim scaledPattern As Single() = GetScaledDashPattern(LineType, layerLineType, drawWeight)

        Dim arcPen As Pen = GdiResourceCache.GetPen(drawColor, drawWeight, scaledPattern)

        ' --- Convert to GDI+ angles ---
        ' GDI+ uses clockwise from positive X
        ' We use counterclockwise, so we need to convert
        Dim adjustedStart As Single = 360 - EndAngle
        ' Screen Y points down, so counterclockwise world angles become clockwise GDI+ angles. For
        ' example, start 30 and end 90 become a GDI+ start of 270 with a sweep of 60.
        Dim adjustedEnd As Single = 360 - StartAngle
        Dim arcSweep As Single = adjustedEnd - adjustedStart
        If arcSweep < 0 Then arcSweep += 360
        ' A zero sweep would draw nothing, so equal start and end angles still leave a short
        ' visible stroke.
        If arcSweep < 0.5F Then arcSweep = 0.5F ' min sweep to keep arc visible

        ' Draw the arc using pre-calculated screen values
        Dim diameter As Single = Math.Max(1.0F, screenRadius * 2)
        ' If DrawArc throws, a full ellipse is drawn instead, so the shape never disappears.
        Try
            g.DrawArc(arcPen, screenCenter.X - screenRadius, screenCenter.Y - screenRadius,
                     diameter, diameter, adjustedStart, arcSweep)
        Catch
            ' GDI+ DrawArc can throw for zero-size circles or invalid sweep angles
            ' Fallback to ellipse drawing
            g.DrawEllipse(arcPen, screenCenter.X - screenRadius, screenCenter.Y - screenRadius,
                         diameter, diameter)
        End Try

    End Sub

    ' Calculate bounding box for the arc
    Protected Overrides Function ComputeBoundingBox() As RectangleF
        If Radius <= 0 Then
            Return RectangleF.Empty
        End If

        ' Include the start and end points
        Dim startPt = GetPointAtAngle(StartAngle)
        Dim endPt = GetPointAtAngle(EndAngle)

        Dim minX = Math.Min(startPt.X, endPt.X)
        Dim minY = Math.Min(startPt.Y, endPt.Y)
        Dim maxX = Math.Max(startPt.X, endPt.X)
        Dim maxY = Math.Max(startPt.Y, endPt.Y)

        ' Check cardinal directions to include extrema
        If IsAngleInArc(0) Then ' Right side
            Dim px = CenterPoint.X + Radius
            If px > maxX Then maxX = px
        End If
        If IsAngleInArc(90) Then ' Top
            ' This matches GetPointAtAngle, where 90 degrees is +Y.
            Dim py = CenterPoint.Y + Radius
            If py > maxY Then maxY = py
        End If
        If IsAngleInArc(180) Then ' Left side
            Dim px = CenterPoint.X - Radius
            If px < minX Then minX = px
        End If
        If IsAngleInArc(270) Then ' Bottom
            Dim py = CenterPoint.Y - Radius
            If py < minY Then minY = py
        End If

        Return New RectangleF(minX, minY, maxX - minX, maxY - minY)
    End Function

    ' Check if point is on the arc
    Public Overrides Function IsPointOnEntity(point As PointF, tolerance As Single) As Boolean
        ' Check distance from center
        Dim dist = CalculateDistance(point, CenterPoint)
        ' The point must lie in a ring of width 2 × tolerance around the circle before the angle
        ' is tested.
        If Math.Abs(dist - Radius) > tolerance Then Return False

        ' Check angle is within arc range
        Dim angle = CalculateAngle(CenterPoint, point)
        Return IsAngleInArc(angle)
    End Function

    ' Get snap points (center, quadrant points, and endpoints)
    Public Overrides Function GetSnapPoints() As List(Of PointF)
        ' Capacity 8 covers the center, two endpoints, the midpoint and up to four quadrant
        ' points.
        Dim points As New List(Of PointF)(8)
        If Radius <= 0 Then Return points

        ' Add center point
        points.Add(CenterPoint)

        ' Add endpoints of the arc
        points.Add(GetPointAtAngle(StartAngle))
        points.Add(GetPointAtAngle(EndAngle))

        ' Add middle point (useful for snapping)
        Dim midAngle = StartAngle + SweepAngle / 2
        ' Using SweepAngle keeps the midpoint correct across 0. For example, 350 to 10 gives 360,
        ' the point at 0 degrees.
        points.Add(GetPointAtAngle(midAngle))

        ' Add quadrant points if within arc
        For cardinal As Single = 0 To 270 Step 90
            If IsAngleInArc(cardinal) Then
                points.Add(GetPointAtAngle(cardinal))
            End If
        Next

        Return points
    End Function

    ' Get nearest point on the arc
    Public Overrides Function GetNearestPoint(point As PointF) As PointF
        If Radius <= 0 Then Return CenterPoint

        ' Calculate angle from center to point
        Dim dx = point.X - CenterPoint.X
        Dim dy = point.Y - CenterPoint.Y
        Dim dist = CSng(Math.Sqrt(dx * dx + dy * dy))

        ' The center is equally far from every arc point, and dividing by dist would blow up, so
        ' the arc midpoint is returned.
        If dist < 0.0001F Then ' Point is at center
            Dim midAngle = StartAngle + SweepAngle / 2
            Return GetPointAtAngle(midAngle)
        End If

        ' Calculate angle to the point
        Dim angle = CSng(Math.Atan2(dy, dx) * 180 / Math.PI)
        If angle < 0 Then angle += 360 ' Normalize to 0-360

        ' If angle is within arc range, project on circle
        If IsAngleInArc(angle) Then
            ' Project point onto the circle
            Return New PointF(CenterPoint.X + dx / dist * Radius, CenterPoint.Y + dy / dist * Radius)
        Else
            ' Angle is outside arc range, return nearest endpoint
            Dim p1 = GetPointAtAngle(StartAngle)
            Dim p2 = GetPointAtAngle(EndAngle)
            Dim dist1 = CalculateDistance(point, p1)
            Dim dist2 = CalculateDistance(point, p2)
            Return If(dist1 < dist2, p1, p2)
        End If
    End Function

    ' Helper: Get point on arc at specified angle
    Private Function GetPointAtAngle(angle As Single) As PointF
        Dim rad As Single = angle * (CSng(Math.PI) / 180.0F)
        Return New PointF(CenterPoint.X + Radius * CSng(Math.Cos(rad)), CenterPoint.Y + Radius * CSng(Math.Sin(rad)))
    End Function

    ' Helper: Check if angle is within arc range
    Private Function IsAngleInArc(angle As Single) As Boolean
        ' Normalize angles to 0-360 range
        Dim a = angle Mod 360
        ' VB Mod keeps the sign of the dividend, e.g. -30 Mod 360 = -30, which becomes 330.
        If a < 0 Then a += 360

        Dim start = StartAngle Mod 360
        If start < 0 Then start += 360

        ' EndAngle 360 reduces to 0 here, so full circles are caught by the raw-difference test
        ' below, not by these values.
        Dim [end] = EndAngle Mod 360
        If [end] < 0 Then [end] += 360

        ' Check if arc spans more than 359.999 degrees (full circle)
        ' Use epsilon for floating-point precision when comparing to 360
        If Math.Abs(EndAngle - StartAngle) >= 359.999F Then Return True

        ' Handle zero-radius degenerate case
        If Radius <= 0 Then Return False

        ' Check if angle is within the arc
        If start <= [end] Then
            Return a >= start AndAlso a <= [end]
        Else
            ' The arc wraps past 0. For example, start 350 and end 10 accepts 355 and 5 but not
            ' 180.
            Return a >= start OrElse a <= [end]
        End If
    End Function

    ' Helper: Angle in degrees (0-360) from center to point
    Private Shared Function CalculateAngle(center As PointF, point As PointF) As Single
        Dim dx As Single = point.X - center.X
        Dim dy As Single = point.Y - center.Y
        Dim radians As Double = Math.Atan2(dy, dx)
        Dim degrees As Double = radians * (180 / Math.PI)
        ' Atan2 gives -180..180, and this shifts it to 0..360 to match IsAngleInArc.
        If degrees < 0 Then degrees += 360
        Return CSng(degrees)
    End Function
End Class
