' Models an angular dimension between two rays that share a vertex: it can be built from two
' picked segments, measures the smaller angle between them, and draws an arc, end ticks, optional
' extension lines and one rotated text label. A single start-and-sweep computation (the smaller
' side of the angle, counter-clockwise in world units) feeds drawing, bounds, hit testing,
' snapping, exploding and text-bounds calculation, so all of them agree on which arc is shown.
' Style values come from the dimension and text style manager singletons on each call and are
' looked up by name, falling back to the active style. After geometry or text-position changes the
' base bounds cache must be invalidated, as the constructor and the text-position setters do.
Imports System.Drawing.Drawing2D
Imports System.Globalization

''' <summary>
''' Angular dimension entity.
''' Measures the angle between two segments, draws:
''' - dimension arc between extension lines
''' - ticks at the ends of the arc
''' - 1-2 extension lines from the vertex to the arc
''' - single centered text inscription
'''
''' Features:
''' - style resolution linked to DimensionStyleManager / TextStyleManager
''' - hit test / snap
''' - IsPreview support
''' </summary>
Public Class AngularDimensionEntity
    Inherits Entity

#Region "Properties - Geometry"
    ''' <summary>Apex of the angle (WCS)</summary>
    Public Property VertexPoint As PointF

    ''' <summary>Point on the first side (first extension line endpoint)</summary>
    Public Property Ray1Point As PointF

    ''' <summary>Point on the second side (second extension line endpoint)</summary>
    Public Property Ray2Point As PointF

    ''' <summary>Arc radius (distance from vertex to arc)</summary>
    Public Property ArcRadius As Single = 2.0F
#End Region

#Region "Properties - Text"
    ''' <summary>Fallback text height used when no dimension style is resolved</summary>
    Public Property TextHeight As Single = 0.25F

    ''' <summary>Custom text; "" = automatic angle value; <> is replaced by the computed value</summary>
    Public Property TextOverride As String = ""

    ''' <summary>Name of DimensionStyle used; if not found, uses ActiveStyle</summary>
    Public Property DimensionStyleName As String = "Plan (1/50)"

    ''' <summary>If set, overrides computed text origin</summary>
    Public Property TextPositionOverride As PointF? = Nothing
#End Region

#Region "Properties - Preview"
    ''' <summary>
    ''' When true, Draw paints everything in DodgerBlue instead of the layer or entity colour; no
    ''' other member reads it.
    ''' </summary>
    Public Property IsPreview As Boolean = False
#End Region

#Region "Constructors"

    ''' <summary>Default constructor</summary>
    Public Sub New()
        ' The base constructor runs first so that the geometry and style defaults below are
        ' applied on top of whatever it sets.
        MyBase.New()
        ' Default geometry is a right angle at the origin: ray 1 along +X and ray 2 along +Y, each
        ' 10 units long.
        VertexPoint = New PointF(0, 0)
        Ray1Point = New PointF(10, 0)
        Ray2Point = New PointF(0, 10)
        ' The declared default style name is replaced by the active style's name whenever a
        ' manager and active style exist, so new dimensions follow the current drawing style.
        If DimensionStyleManager.Instance?.ActiveStyle IsNot Nothing Then
            DimensionStyleName = DimensionStyleManager.Instance.ActiveStyle.Name
        End If
    End Sub

    ''' <summary>Constructor with vertex and two ray points</summary>
    Public Sub New(vertex As PointF, ray1 As PointF, ray2 As PointF, radius As Single)
        ' Chains to the default constructor so the style name is taken from the active style
        ' before the geometry is overwritten.
        Me.New()
        VertexPoint = vertex
        Ray1Point = ray1
        Ray2Point = ray2
        ' Radius is clamped to at least 0.01, so zero or negative requests still give a drawable
        ' arc; Draw and IsPointOnEntity treat radii of 0.0001 or less as empty.
        ArcRadius = Math.Max(0.01F, radius)
        ' The bounding box depends on all three points and the radius, so any cached box from
        ' construction is dropped.
        InvalidateBoundsCache()
    End Sub

#End Region

#Region "Factory - create segments"

    ''' <summary>
    ''' Extracts start/end of the nearest segment (Line, Polygon or Polyline side) to the hit point on the entity.
    ''' For polygons and polylines, the segment closest to the clicked point is returned.
    ''' </summary>
    Public Shared Function TryExtractSegmentFromEntity(
        ent As Entity,
        hitPointWcs As PointF,
        ByRef segStart As PointF,
        ByRef segEnd As PointF) As Boolean

        ' Outputs are cleared first so that callers see empty points on every False return.
        segStart = PointF.Empty
        segEnd = PointF.Empty

        ' A null entity yields False with both outputs left empty.
        If ent Is Nothing Then Return False

        ' A line is its own single segment; the hit point is ignored in this case.
        If TypeOf ent Is LineEntity Then
            Dim l = CType(ent, LineEntity)
            segStart = l.StartPoint
            segEnd = l.EndPoint
            Return True
        End If

        Dim verts As List(Of PointF) = Nothing
        Dim closedVerts As Boolean = False

        ' Polygons are always treated as closed, so the edge from the last vertex back to the
        ' first is also a candidate.
        If TypeOf ent Is PolygonEntity Then
            Dim p = CType(ent, PolygonEntity)
            verts = p.GetVertices()
            closedVerts = True
        ElseIf TypeOf ent Is PolylineEntity Then
            Dim pl = CType(ent, PolylineEntity)
            ' Polyline vertices are used directly, and closure follows the polyline's own IsClosed
            ' flag.
            verts = pl.Points
            closedVerts = pl.IsClosed
        End If

        ' Entities of any other type leave verts as Nothing, and fewer than two vertices cannot
        ' form a segment; both return False.
        If verts Is Nothing OrElse verts.Count < 2 Then Return False

        ' A closed ring of n vertices has n edges, an open chain n-1; e.g. 4 vertices give 4 edges
        ' when closed and 3 when open.
        Dim count = If(closedVerts, verts.Count, verts.Count - 1)
        Dim bestD As Double = Double.MaxValue
        Dim found As Boolean = False

        For i = 0 To count - 1
            Dim a = verts(i)
            ' The Mod wraps the last edge of a closed ring back to vertex 0; for open chains i+1
            ' never reaches Count, so it has no effect.
            Dim b = verts((i + 1) Mod verts.Count)
            Dim proj = ClosestPointOnSegmentWcs(hitPointWcs, a, b)
            Dim dx As Double = hitPointWcs.X - proj.X
            Dim dy As Double = hitPointWcs.Y - proj.Y
            ' Squared distances are compared, which ranks edges the same as true distances without
            ' a square root.
            Dim d = dx * dx + dy * dy
            ' Strict less-than keeps the first edge found when two edges are equally close to the
            ' hit point.
            If d < bestD Then
                bestD = d
                segStart = a
                segEnd = b
                found = True
            End If
        Next

        Return found
    End Function

    ''' <summary>Creates AngularDimensionEntity from two segments; dimension style linked via DimensionStyleName.</summary>
    Public Shared Function TryCreateFromSegments(
        seg1Start As PointF, seg1End As PointF,
        seg2Start As PointF, seg2End As PointF,
        requestedRadius As Single,
        Optional layerName As String = Nothing) As AngularDimensionEntity

        ' Compute intersection of two segments
        Dim d1x As Double = seg1End.X - seg1Start.X
        ' Direction vectors of both segments; their lengths and cross product decide whether an
        ' angle can be formed at all.
        Dim d1y As Double = seg1End.Y - seg1Start.Y
        Dim d2x As Double = seg2End.X - seg2Start.X
        Dim d2y As Double = seg2End.Y - seg2Start.Y

        Dim len1 = Math.Sqrt(d1x * d1x + d1y * d1y)
        Dim len2 = Math.Sqrt(d2x * d2x + d2y * d2y)
        ' A segment shorter than 1e-6 has no usable direction, so no dimension is created and
        ' Nothing is returned.
        If len1 < 0.000001 OrElse len2 < 0.000001 Then Return Nothing

        ' den is the 2D cross product d1 x d2; near zero means the segments are parallel or
        ' collinear and have no single vertex.
        Dim den = d1x * d2y - d1y * d2x
        If Math.Abs(den) < 0.000001 Then Return Nothing

        ' Find intersection
        Dim rtol = 0.001
        Dim vertex As PointF
        ' If two endpoints coincide within 0.001 on both axes, that shared corner is used as the
        ' vertex directly, avoiding round-off from the line intersection formula.
        If Math.Abs(seg1Start.X - seg2Start.X) < rtol AndAlso Math.Abs(seg1Start.Y - seg2Start.Y) < rtol Then
            vertex = seg1Start
        ElseIf Math.Abs(seg1Start.X - seg2End.X) < rtol AndAlso Math.Abs(seg1Start.Y - seg2End.Y) < rtol Then
            vertex = seg1Start
        ElseIf Math.Abs(seg1End.X - seg2Start.X) < rtol AndAlso Math.Abs(seg1End.Y - seg2Start.Y) < rtol Then
            vertex = seg1End
        ElseIf Math.Abs(seg1End.X - seg2End.X) < rtol AndAlso Math.Abs(seg1End.Y - seg2End.Y) < rtol Then
            vertex = seg1End
        Else
            ' Otherwise the vertex is where the two infinite lines cross; t is not clamped, so it
            ' may lie outside either segment.
            Dim dx As Double = seg2Start.X - seg1Start.X
            Dim dy As Double = seg2Start.Y - seg1Start.Y
            ' t = cross(seg2Start - seg1Start, d2) / den. Example: seg1 (0,0)-(10,0), seg2
            ' (5,-5)-(5,5): d1=(10,0), d2=(0,10), den=100, dx=5, dy=-5, t=(5*10+5*0)/100=0.5,
            ' giving vertex (5,0).
            Dim t = (dx * d2y - dy * d2x) / den
            vertex = New PointF(CSng(seg1Start.X + t * d1x), CSng(seg1Start.Y + t * d1y))
        End If

        ' Assign extension lines: start from vertex toward endpoints farther from vertex
        Dim r1 = PickFartherEndPoint(vertex, seg1Start, seg1End)
        Dim r2 = PickFartherEndPoint(vertex, seg2Start, seg2End)

        ' Applies the same 0.01 minimum radius that the constructor enforces.
        Dim radius = Math.Max(0.01F, requestedRadius)
        Dim dim_ = New AngularDimensionEntity(vertex, r1, r2, radius)
        ' The layer is set only when a non-empty name is supplied; otherwise the entity keeps the
        ' default from its base class.
        If Not String.IsNullOrEmpty(layerName) Then dim_.Layer = layerName
        Return dim_
    End Function

    ''' <summary>
    ''' Returns the endpoint with the larger distance from the vertex. On a tie p1 wins; e.g. vertex
    ''' (5,0) with endpoints (0,0) and (10,0) returns (0,0).
    ''' </summary>
    Private Shared Function PickFartherEndPoint(vertex As PointF, p1 As PointF, p2 As PointF) As PointF
        Dim d1x As Double = p1.X - vertex.X
        Dim d1y As Double = p1.Y - vertex.Y
        Dim d2x As Double = p2.X - vertex.X
        Dim d2y As Double = p2.Y - vertex.Y
        Dim len1 = Math.Sqrt(d1x * d1x + d1y * d1y)
        Dim len2 = Math.Sqrt(d2x * d2x + d2y * d2y)
        Return If(len1 >= len2, p1, p2)
    End Function

    ''' <summary>
    ''' Projects pt onto segment ab and clamps the parameter to [0,1], so the result always lies on
    ''' the segment itself.
    ''' </summary>
    Private Shared Function ClosestPointOnSegmentWcs(pt As PointF, a As PointF, b As PointF) As PointF
        Dim dx As Double = b.X - a.X
        Dim dy As Double = b.Y - a.Y
        Dim px As Double = pt.X - a.X
        Dim py As Double = pt.Y - a.Y
        Dim lenSq = dx * dx + dy * dy
        ' A segment with squared length below 1e-8 is treated as the point a, which avoids
        ' dividing by zero.
        If lenSq < 0.00000001 Then Return a
        ' t is the projection parameter; e.g. a=(0,0), b=(10,0), pt=(3,4) gives t=0.3 and the
        ' point (3,0), while pt=(-2,1) gives t=-0.2, clamped to 0, i.e. a.
        Dim t = (px * dx + py * dy) / lenSq
        If t < 0 Then t = 0
        If t > 1 Then t = 1
        Return New PointF(CSng(a.X + t * dx), CSng(a.Y + t * dy))
    End Function

    ''' <summary>
    ''' Resolves dimension style and text style linked to this entity.
    ''' Priority: DimensionStyleName -> explicit style; fallback active style.
    ''' </summary>
    Private Function ResolveDimensionStyle(ByRef outTextStyle As TextStyle) As DimensionStyle
        ' Looks up the dimension style by name, ignoring case, and returns the first match; the
        ' text style is returned through outTextStyle.
        Dim dimStyle As DimensionStyle = Nothing
        Dim dimStyles = DimensionStyleManager.Instance?.Styles
        If dimStyles IsNot Nothing Then
            For i As Integer = 0 To dimStyles.Count - 1
                Dim s = dimStyles(i)
                If s IsNot Nothing AndAlso String.Equals(s.Name, DimensionStyleName, StringComparison.OrdinalIgnoreCase) Then
                    dimStyle = s
                    Exit For
                End If
            Next
        End If
        ' If no style with this name exists, or the manager has no style list, the active
        ' dimension style is used; this can still be Nothing.
        If dimStyle Is Nothing Then
            dimStyle = DimensionStyleManager.Instance?.ActiveStyle
        End If

        outTextStyle = Nothing
        Dim textStyles = TextStyleManager.Instance?.Styles
        ' The text style is searched by the dimension style's TextStyleName only when a dimension
        ' style was resolved.
        If dimStyle IsNot Nothing AndAlso textStyles IsNot Nothing Then
            For i As Integer = 0 To textStyles.Count - 1
                Dim ts = textStyles(i)
                If ts IsNot Nothing AndAlso String.Equals(ts.Name, dimStyle.TextStyleName, StringComparison.OrdinalIgnoreCase) Then
                    outTextStyle = ts
                    Exit For
                End If
            Next
        End If
        ' With no matching text style, or no dimension style at all, the active text style is
        ' used; callers must still handle Nothing.
        If outTextStyle Is Nothing Then
            outTextStyle = TextStyleManager.Instance?.ActiveStyle
        End If

        Return dimStyle
    End Function

#End Region

#Region "Geometric calculations"

    ''' <summary>Angle in degrees (math convention, CCW from X+) for ray 1</summary>
    Public Function GetRay1AngleDeg() As Single
        ' Direction of ray 1 measured from the vertex.
        Dim dX = Ray1Point.X - VertexPoint.X
        Dim dY = Ray1Point.Y - VertexPoint.Y
        ' A ray point that lies on the vertex has no direction and reports 0 degrees.
        If Math.Abs(dX) < 0.000001 AndAlso Math.Abs(dY) < 0.000001 Then Return 0.0F
        ' Atan2 returns radians in (-180,180] degrees after conversion; negative results are moved
        ' into [0,360).
        Dim a = Math.Atan2(dY, dX) * (180.0 / Math.PI)
        If a < 0.0 Then a += 360.0
        Return CSng(a)
    End Function

    ''' <summary>Angle in degrees (math convention, CCW from X+) for ray 2</summary>
    Public Function GetRay2AngleDeg() As Single
        ' Same computation as GetRay1AngleDeg, applied to ray 2.
        Dim dX = Ray2Point.X - VertexPoint.X
        Dim dY = Ray2Point.Y - VertexPoint.Y
        ' A ray point on the vertex reports 0 degrees.
        If Math.Abs(dX) < 0.000001 AndAlso Math.Abs(dY) < 0.000001 Then Return 0.0F
        Dim a = Math.Atan2(dY, dX) * (180.0 / Math.PI)
        ' Normalises negative angles into [0,360).
        If a < 0.0 Then a += 360.0
        Return CSng(a)
    End Function

    ''' <summary>
    ''' Returns the measured angle between the two sides (0 to 180 degrees).
    ''' </summary>
    Public Function GetMeasuredAngleDeg() As Single
        ' Both inputs are in [0,360), so the difference handled below is bounded.
        Dim a1 = GetRay1AngleDeg()
        Dim a2 = GetRay2AngleDeg()
        ' VB Mod keeps the sign of the dividend, so 360 is added before a second Mod to get a
        ' counter-clockwise difference in [0,360). Example: a1=350, a2=10 gives -340 Mod 360 =
        ' -340, +360 = 20.
        Dim diff = ((a2 - a1) Mod 360.0F + 360.0F) Mod 360.0F
        ' The reflex side is folded back so the result is the interior angle; e.g. a
        ' counter-clockwise difference of 300 reports 60.
        If diff > 180.0F Then diff = 360.0F - diff
        Return diff
    End Function

    ''' <summary>
    ''' Compute START_ANGLE and SWEEP_ANGLE (WCS, degrees CCW).
    ''' Arc goes from start side by the smaller side of the angle (0 to 180 deg).
    ''' </summary>
    Private Function GetStartAndSweepWcs() As (Single, Single)
        ' Returns the arc's start angle and its counter-clockwise sweep; all arc-based geometry in
        ' this class uses this pair.
        Dim a1 = GetRay1AngleDeg()
        Dim a2 = GetRay2AngleDeg()
        ' Counter-clockwise difference from ray 1 to ray 2, in [0,360), computed as in
        ' GetMeasuredAngleDeg.
        Dim sweep = ((a2 - a1) Mod 360.0F + 360.0F) Mod 360.0F
        ' When ray 2 is within 180 degrees counter-clockwise of ray 1, the arc starts at ray 1.
        If sweep <= 180.0F Then
            Return (a1, sweep)
        Else
            ' Otherwise the arc starts at ray 2. Example: a1=10, a2=350 gives a difference of 340,
            ' so the arc starts at 350 and sweeps 20, ending at 370, i.e. 10 degrees.
            Return (a2, 360.0F - sweep)
        End If
    End Function

    ''' <summary>Formats angle text with decimal precision from the dimension style.</summary>
    Private Function GetFormattedAngleText(dimStyle As DimensionStyle) As String
        ' Decimal places come from the style's Precision, with negatives treated as 0; with no
        ' style, 2 decimals are used.
        Dim prec = If(dimStyle IsNot Nothing, Math.Max(0, dimStyle.Precision), 2)
        Dim fmt = "F" & prec.ToString()
        Dim ang = GetMeasuredAngleDeg()
        ' Invariant culture keeps the decimal point as "." whatever the user's locale is. Example:
        ' 45 with Precision 1 gives "45.0°".
        Dim angText = ang.ToString(fmt, CultureInfo.InvariantCulture) & "°"
        ' An empty override shows the measured value alone.
        If String.IsNullOrEmpty(TextOverride) Then
            Return angText
        ElseIf TextOverride.Contains("<>") Then
            Return TextOverride.Replace("<>", angText)
        Else
            ' An override without "<>" is shown as typed and the measured angle is not displayed.
            Return TextOverride
        End If
    End Function

    ''' <summary>
    ''' Computes text center on screen with alignment offset from the style.
    ''' </summary>
    Private Function GetStyledTextCenterScreen(midArcScreen As PointF,
                                               dimStyle As DimensionStyle,
                                               textSize As SizeF,
                                               fontSizePx As Single,
                                               textGapPx As Single,
                                               rotDeg As Single) As PointF
        ' Missing style or alignment values default to Above and Center; values other than the
        ' ones checked below leave that offset at 0.
        Dim vAlign = If(dimStyle?.TextVerticalAlignment, "Above").Trim()
        Dim hAlign = If(dimStyle?.TextHorizontalAlignment, "Center").Trim()
        Dim gap = textGapPx
        Dim textBlockH = Math.Max(fontSizePx, textSize.Height)
        ' The vertical offset is the text block height plus the gap, and the gap is at least 4 px.
        ' Example: font 11 px, measured height 13 px, gap 2 px gives 13+4=17 px.
        Dim vertOffset = textBlockH + Math.Max(4.0F, gap)

        Dim offLocalY As Single = 0.0F
        If String.Equals(vAlign, "Above", StringComparison.OrdinalIgnoreCase) OrElse
           String.Equals(vAlign, "Top", StringComparison.OrdinalIgnoreCase) Then
            ' Above and Top both move the centre up by the offset in screen pixels (negative Y);
            ' this offset is not rotated with the text.
            offLocalY = -vertOffset
        ElseIf String.Equals(vAlign, "Bottom", StringComparison.OrdinalIgnoreCase) Then
            offLocalY = vertOffset
        ElseIf String.Equals(vAlign, "Center", StringComparison.OrdinalIgnoreCase) Then
            offLocalY = 0.0F
        End If

        Dim offLocalX As Single = 0.0F
        If String.Equals(hAlign, "Left", StringComparison.OrdinalIgnoreCase) Then
            ' Left and Right alignment move the centre by 35% of the text width along the rotated
            ' text direction.
            offLocalX = -textSize.Width * 0.35F
        ElseIf String.Equals(hAlign, "Right", StringComparison.OrdinalIgnoreCase) Then
            offLocalX = textSize.Width * 0.35F
        ElseIf String.Equals(hAlign, "Center", StringComparison.OrdinalIgnoreCase) Then
            offLocalX = 0.0F
        End If

        ' Only the horizontal offset is rotated, by rotDeg; the vertical offset was already added
        ' in plain screen Y.
        Dim rotRad = rotDeg * (Math.PI / 180.0)
        Dim baseCos = CSng(Math.Cos(rotRad)), baseSin = CSng(Math.Sin(rotRad))
        Return New PointF(
            CSng(midArcScreen.X + baseCos * offLocalX),
            CSng(midArcScreen.Y + offLocalY + baseSin * offLocalX))
    End Function

    ''' <summary>
    ''' Default text position in WCS (midpoint of arc, slightly outside).
    ''' </summary>
    Private Function GetDefaultTextPositionWcs(dimStyle As DimensionStyle,
                                               Optional textToDraw As String = Nothing,
                                               Optional measuredTextSizePx As SizeF? = Nothing) As PointF
        ' The label sits on the bisector of the drawn arc, placed in world units.
        Dim spAndSwp = GetStartAndSweepWcs()
        Dim startAngle As Single = spAndSwp.Item1
        Dim sweepAngle As Single = spAndSwp.Item2

        ' Bisector angle; e.g. start 350, sweep 20 gives 360, the direction of +X.
        Dim midAngleDeg = startAngle + sweepAngle * 0.5F
        Dim midRad = midAngleDeg * (Math.PI / 180.0)
        Dim baseCos = CSng(Math.Cos(midRad)), baseSin = CSng(Math.Sin(midRad))

        ' Text height and gap come from the style in world units, with the class fallback values
        ' when no style is resolved, and each has a small floor so the estimate never collapses to
        ' zero.
        Dim textH = Math.Max(0.0005F, If(dimStyle IsNot Nothing, dimStyle.TextHeightM, TextHeight))
        Dim gap = Math.Max(0.0002F, If(dimStyle IsNot Nothing, dimStyle.TextGapM, 0.0008F))
        ' Callers may pass the exact string; otherwise the string is formatted again here.
        Dim txt = If(textToDraw, GetFormattedAngleText(dimStyle))
        ' The zoom is only used to convert a measured pixel width back into world units; its
        ' magnitude is floored at 0.0001 to avoid dividing by zero.
        Dim currentZoom = Math.Max(0.0001F, Math.Abs(GetZoomLevel()))

        Dim textW As Single
        ' A measured pixel width is preferred when it is given and positive.
        If measuredTextSizePx.HasValue AndAlso measuredTextSizePx.Value.Width > 0.0F Then
            textW = measuredTextSizePx.Value.Width / currentZoom
        Else
            ' Without a measurement the width is estimated as 0.65 text heights per character, and
            ' at least 1.5 heights. Example: "45.00°" (6 characters) at height 0.25 gives
            ' 6*0.25*0.65=0.975.
            textW = Math.Max(textH * 1.5F, txt.Length * textH * 0.65F)
        End If

        ' Half the text box's extent along the bisector, so the box clears the arc in any
        ' direction. Example: bisector at 0 degrees gives half the width; at 90 degrees, half the
        ' height.
        Dim halfExtent = Math.Abs(baseCos) * (textW * 0.5F) + Math.Abs(baseSin) * (textH * 0.5F)
        ' Distance from the vertex: arc radius, then the gap, then half the text extent.
        Dim radD = ArcRadius + gap + halfExtent
        Return New PointF(VertexPoint.X + baseCos * radD, VertexPoint.Y + baseSin * radD)
    End Function

#End Region

#Region "Bounding box"

    ''' <summary>
    ''' The box covers the arc's full circle square, both ray points, the default text position and
    ''' any text override, then adds padding.
    ''' </summary>
    Protected Overrides Function ComputeBoundingBox() As RectangleF
        Dim ts As TextStyle = Nothing
        Dim dimStyle = ResolveDimensionStyle(ts)
        ' The default text position is computed with an estimated width, since no Graphics is
        ' available here.
        Dim tp = GetDefaultTextPositionWcs(dimStyle)

        ' The full-circle square around the vertex is used instead of the swept arc, with the
        ' radius floored at 0.05.
        Dim r = Math.Max(0.05F, ArcRadius)
        Dim minX = Math.Min(VertexPoint.X - r, Math.Min(Ray1Point.X, Math.Min(Ray2Point.X, tp.X)))
        Dim minY = Math.Min(VertexPoint.Y - r, Math.Min(Ray1Point.Y, Math.Min(Ray2Point.Y, tp.Y)))
        Dim maxX = Math.Max(VertexPoint.X + r, Math.Max(Ray1Point.X, Math.Max(Ray2Point.X, tp.X)))
        Dim maxY = Math.Max(VertexPoint.Y + r, Math.Max(Ray1Point.Y, Math.Max(Ray2Point.Y, tp.Y)))

        ' A user-placed text position widens the box as well, so moved labels stay inside it.
        If TextPositionOverride.HasValue Then
            minX = Math.Min(minX, TextPositionOverride.Value.X)
            minY = Math.Min(minY, TextPositionOverride.Value.Y)
            maxX = Math.Max(maxX, TextPositionOverride.Value.X)
            maxY = Math.Max(maxY, TextPositionOverride.Value.Y)
        End If

        ' Padding is twice the fallback TextHeight property, not the style's height, and at least
        ' 0.5 world units, which leaves room for text drawn around the label's position point.
        Dim pad = Math.Max(TextHeight * 2.0F, 0.5F)
        Return New RectangleF(CSng(minX - pad), CSng(minY - pad),
                              CSng(maxX - minX + 2.0F * pad), CSng(maxY - minY + 2.0F * pad))
    End Function

#End Region

#Region "Rendering"

    ''' <summary>
    ''' Draws, in order, the extension lines, the arc, the two ticks and the label; sizes are turned
    ''' from world units into pixels with the current zoom.
    ''' </summary>
    Public Overrides Sub Draw(g As Graphics, layerManager As LayerManager)
        ' Nothing is drawn when the entity is hidden or when there is no current form to supply
        ' the view transform.
        If Not IsVisible OrElse CurrentForm Is Nothing Then Return
        ' The layer manager may stop the entity from drawing, for example because of its layer's
        ' state.
        If layerManager IsNot Nothing AndAlso Not layerManager.CanDrawEntity(Me) Then Return
        ' A radius of 0.0001 or less has no visible arc.
        If ArcRadius <= 0.0001F Then Return

        ' The vertex in screen space is the centre of the arc's bounding rectangle.
        Dim pScreen = WorldToScreen(VertexPoint)
        Dim currentZoom = Math.Max(0.0001F, Math.Abs(GetZoomLevel()))

        ' Screen-space radius calculated from separate points along X to avoid flips
        Dim radiusPt2 = New PointF(VertexPoint.X + ArcRadius, VertexPoint.Y)
        ' The radius in pixels is measured from a point offset along world X, so a flipped Y axis
        ' cannot give a negative size.
        Dim radiusScreen = WorldToScreen(radiusPt2)
        Dim rPx = Math.Abs(radiusScreen.X - pScreen.X)

        ' Zoom out guard: skip if radius is less than 2 pixels
        If rPx < 2.0F Then Return

        Dim ts As TextStyle = Nothing
        Dim dimStyle = ResolveDimensionStyle(ts)

        ' Text and arrow sizes are world values multiplied by the zoom to give pixels.
        Dim dimTextH As Single = (If(dimStyle IsNot Nothing, dimStyle.TextHeightM, TextHeight)) * currentZoom
        Dim arrowSizeM As Single = If(dimStyle IsNot Nothing, dimStyle.ArrowSizeM, 0.0015F)
        Dim arrowPx As Single = arrowSizeM * currentZoom

        ' Sanity limit sizes so overly small dimensions stay readable on screen
        Dim textHeightPx = Math.Max(11.0F, dimTextH)
        Dim arrowHeightPx = Math.Max(8.0F, arrowPx)
        Dim textGap = (If(dimStyle IsNot Nothing, dimStyle.TextGapM, 0.0008F)) * currentZoom

        ' Extension line gap and extension come from the dimension style in world units,
        ' scaled by the current zoom.
        Dim extGapPx As Single = (If(dimStyle IsNot Nothing, dimStyle.ExtLineGapM, 0.000625F)) * currentZoom

        ' Distance in pixels by which extension lines run past the arc.
        Dim extExtract As Single = (If(dimStyle IsNot Nothing, dimStyle.ExtLineExtendM, 0.00125F)) * currentZoom

        ' Without a resolved text style the label falls back to Arial, regular.
        Dim fontFam = If(ts IsNot Nothing, ts.FontFamily, "Arial")
        Dim textFontStyle = If(ts IsNot Nothing, ts.FontStyle, FontStyle.Regular)

        Dim col = If(IsPreview, System.Drawing.Color.DodgerBlue, GetEffectiveColor(layerManager))

        ' Line weight resolution
        Dim basePenWidth As Single = 1.0F
        ' Line weight only sets the pen width when there is no form or when the form's line-weight
        ' display is on; otherwise a 1 px pen is used.
        If Form1.CurrentForm Is Nothing OrElse Form1.CurrentForm.LwtDisplayEnabled Then
            ' Half of the effective line weight gives the pen width, with a minimum of 0.75 px.
            basePenWidth = Math.Max(0.75F, GetEffectiveLineWeight(layerManager) * 0.5F)
        End If

        Dim layerEntity As WelveZa.Layer = Nothing
        If layerManager IsNot Nothing AndAlso Not String.IsNullOrEmpty(Me.Layer) Then
            layerEntity = layerManager.GetLayerByName(Me.Layer)
        End If
        ' The layer's line type is passed to GetScaledDashPattern with the entity's own line type;
        ' Solid is used when the layer cannot be found.
        Dim hLineType As String = If(layerEntity IsNot Nothing, layerEntity.LineType, "Solid")
        Dim hPattern = GetScaledDashPattern(Me.LineType, hLineType, basePenWidth)

        ' Use thin pen for extension lines
        Dim thinPen = GdiResourceCache.GetPen(col, Math.Max(0.75F, basePenWidth * 0.8F), hPattern)
        ' Use standard weight pen for the main arc
        Dim arcPen = GdiResourceCache.GetPen(col, basePenWidth, hPattern)

        ' Resolve the arc geometry so the bisector direction is consistent regardless of ray order
        Dim spAndSwpDraw = GetStartAndSweepWcs()
        Dim startAngleDeg As Single = spAndSwpDraw.Item1
        Dim sweepAngleDeg As Single = spAndSwpDraw.Item2

        ' Rays that are collinear or coincident give a sweep near zero and nothing is drawn.
        If sweepAngleDeg < 0.001F Then Return ' Degenerate angle

        ' Compute endpoints in WCS
        Dim startRad = startAngleDeg * (Math.PI / 180.0)
        Dim endRad = (startAngleDeg + sweepAngleDeg) * (Math.PI / 180.0)

        ' Arc endpoints in world space: the start lies on the start ray and the end on the other
        ' ray, both at ArcRadius.
        Dim arc1StartWcs = New PointF(
            VertexPoint.X + CSng(Math.Cos(startRad)) * ArcRadius,
            VertexPoint.Y + CSng(Math.Sin(startRad)) * ArcRadius
        )
        Dim arc2EndWcs = New PointF(
            VertexPoint.X + CSng(Math.Cos(endRad)) * ArcRadius,
            VertexPoint.Y + CSng(Math.Sin(endRad)) * ArcRadius
        )

        Dim arc1StartPix = WorldToScreen(arc1StartWcs)
        Dim arc2EndPix = WorldToScreen(arc2EndWcs)

        ' Y-axis flip between world and screen coordinates
        Dim ptWorld0 = WorldToScreen(New PointF(0, 0))
        Dim ptWorld1 = WorldToScreen(New PointF(0, 1))
        Dim flipSign As Single = If(ptWorld1.Y < ptWorld0.Y, -1.0F, 1.0F)

        ' Determine which ray maps to the canonical start of the arc
        Dim ray1WcsAngle = GetRay1AngleDeg()
        ' Signed angle difference folded into [-180,180); within 1 degree means the arc starts on
        ' ray 1. Example: ray 1 at 10 and start at 350 gives (10-350+540) Mod 360 - 180 = 20, so
        ' the arc starts on ray 2.
        Dim arc1StartsAtRay1 = (Math.Abs(((ray1WcsAngle - startAngleDeg + 540.0F) Mod 360.0F) - 180.0F) < 1.0F)

        ' The ray points are paired with the arc ends they lie on, so each extension line runs
        ' toward the matching end.
        Dim extPt_ArcStart As PointF = If(arc1StartsAtRay1, Ray1Point, Ray2Point)
        Dim extPt_ArcEnd As PointF = If(arc1StartsAtRay1, Ray2Point, Ray1Point)

        Dim dist1 = CalculateDistance(VertexPoint, extPt_ArcStart)
        ' An extension line is drawn only when the arc lies beyond the ray point; it starts at the
        ' ray point with a gap and overshoots the arc.
        If ArcRadius > dist1 + 0.001F Then DrawExtensionLine(g, thinPen, WorldToScreen(extPt_ArcStart), arc1StartPix, extGapPx, extExtract)

        Dim dist2 = CalculateDistance(VertexPoint, extPt_ArcEnd)
        If ArcRadius > dist2 + 0.001F Then DrawExtensionLine(g, thinPen, WorldToScreen(extPt_ArcEnd), arc2EndPix, extGapPx, extExtract)

        ' Arc angles in screen space
        Dim screenStartAngle = startAngleDeg * flipSign
        Dim screenSweepAngle = sweepAngleDeg * flipSign

        Dim rectRadPx As New RectangleF(CSng(pScreen.X - rPx), CSng(pScreen.Y - rPx), CSng(rPx * 2.0F), CSng(rPx * 2.0F))

        ' 4. TEXT CALCULATION & RENDERING
        ' Angular dimensions keep text outside the arc, on the bisector.
        ' The text block is rotated along the arc tangent at the bisector.
        ' The DimensionStyle decides alignment/padding around the default center.

        Dim dimText = GetFormattedAngleText(dimStyle)
        Dim textFont = GdiResourceCache.GetFont(fontFam, textHeightPx, textFontStyle)
        ' The label is measured with the real font; if no font is available its size is estimated
        ' at 0.6 height per character and 1.2 heights tall.
        Dim tSize = If(textFont IsNot Nothing, g.MeasureString(dimText, textFont), New SizeF(dimText.Length * textHeightPx * 0.6F, textHeightPx * 1.2F))

        ' Arc tangent directions (WCS) at the start and end of the arc
        Dim radTDimX As Single = CSng(-Math.Sin(startRad))
        Dim radTDimY As Single = CSng(Math.Cos(startRad))
        Dim radTTextX As Single = CSng(-Math.Sin(endRad))
        Dim radTTextY As Single = CSng(Math.Cos(endRad))

        ' Points one unit along the tangent at each arc end
        Dim spArrowEdge1 = WorldToScreen(New PointF(arc1StartWcs.X + radTDimX, arc1StartWcs.Y + radTDimY))
        Dim spArrowEdge2 = WorldToScreen(New PointF(arc2EndWcs.X + radTTextX, arc2EndWcs.Y + radTTextY))

        ' Unit tangent direction in screen space at the arc start
        Dim dx1 = spArrowEdge1.X - arc1StartPix.X
        Dim dy1 = spArrowEdge1.Y - arc1StartPix.Y
        Dim len1 = CSng(Math.Sqrt(dx1 * dx1 + dy1 * dy1))
        ' Tangents are normalised to unit length in pixels; a near-zero length leaves them
        ' unscaled so the ticks below do not divide by zero.
        If len1 > 0.0001F Then
            dx1 /= len1
            dy1 /= len1
        End If

        Dim dx2 = spArrowEdge2.X - arc2EndPix.X
        Dim dy2 = spArrowEdge2.Y - arc2EndPix.Y
        Dim len2 = CSng(Math.Sqrt(dx2 * dx2 + dy2 * dy2))
        If len2 > 0.0001F Then
            dx2 /= len2
            dy2 /= len2
        End If

        ' 3. ARC LINE

        g.DrawArc(arcPen, rectRadPx, screenStartAngle, screenSweepAngle)

        ' 5. TICKS
        ' Draw ticks at both ends of the arc
        DrawIntegralTick(g, col, basePenWidth, arc1StartPix, dx1, dy1, arrowHeightPx)
        DrawIntegralTick(g, col, basePenWidth, arc2EndPix, dx2, dy2, arrowHeightPx)

        ' 6. TEXT INSCRIPTION Drawing (rotated transformation keeps glyphs upright)
        If textHeightPx < 3.0F OrElse textFont Is Nothing Then Return

        ' Text outside the arc, on the bisector direction, rotated
        ' along the arc tangent to follow the arc curvature.
        Dim midAngleDeg = startAngleDeg + sweepAngleDeg * 0.5F
        Dim midRad = midAngleDeg * (Math.PI / 180.0)
        Dim midArcWcs_ = New PointF(
            VertexPoint.X + CSng(Math.Cos(midRad)) * ArcRadius,
            VertexPoint.Y + CSng(Math.Sin(midRad)) * ArcRadius
        )
        ' Bisector point on the arc in screen space; the styled offset is measured from it.
        Dim midArcScreen = WorldToScreen(midArcWcs_)

        ' The text rotation must incorporate the screen-space flip
        ' (handled by flipSign factor).
        Dim textRotDegBase = (midAngleDeg * flipSign + 90.0F) Mod 360.0F
        If textRotDegBase < 0.0F Then textRotDegBase += 360.0F
        ' Keep readable text orientation: flip rotation when it points "down"
        If textRotDegBase > 90.0F AndAlso textRotDegBase < 270.0F Then
            textRotDegBase -= 180.0F
        End If

        Dim textScreenPos As PointF
        If TextPositionOverride.HasValue Then
            ' A user-placed position is used as the label centre exactly, with no alignment
            ' offset.
            textScreenPos = WorldToScreen(TextPositionOverride.Value)
        Else
            textScreenPos = GetStyledTextCenterScreen(midArcScreen, dimStyle, tSize, textHeightPx, textGap, textRotDegBase)
        End If

        ' Render with translated and rotated graphics state
        Dim textBrush = GdiResourceCache.GetBrush(col)

        ' The transform is saved before translating and rotating and restored in Finally, so later
        ' drawing on g is not rotated even if DrawString throws.
        Dim gState = g.Save()
        Try
            g.TranslateTransform(textScreenPos.X, textScreenPos.Y)
            g.RotateTransform(textRotDegBase)
            ' Drawing at minus half the measured size centres the string on the translated origin.
            g.DrawString(dimText, textFont, textBrush, -tSize.Width * 0.5F, -tSize.Height * 0.5F)
        Finally
            g.Restore(gState)
        End Try

    End Sub

    ''' <summary>
    ''' Draws from fromPt toward toPt in screen pixels, leaving gapSize at the start and running
    ''' extraSize past the end.
    ''' </summary>
    Private Sub DrawExtensionLine(g As Graphics,
                                  linePen As Pen,
                                  fromPt As PointF,
                                  toPt As PointF,
                                  gapSize As Single,
                                  extraSize As Single)
        Dim dirX = toPt.X - fromPt.X
        Dim dirY = toPt.Y - fromPt.Y
        Dim lenScr = CSng(Math.Sqrt(dirX * dirX + dirY * dirY))
        ' Points closer than 0.1 px have no stable direction, so no line is drawn.
        If lenScr < 0.1F Then Return

        Dim uX = dirX / lenScr, uY = dirY / lenScr

        Dim p1 = New PointF(fromPt.X + uX * gapSize, fromPt.Y + uY * gapSize)
        ' Extending past toPt along the same unit vector makes the line overshoot the arc.
        Dim p2 = New PointF(toPt.X + uX * extraSize, toPt.Y + uY * extraSize)

        g.DrawLine(linePen, p1, p2)
    End Sub

    ''' <summary>Draw AutoCAD-style integral tick on screen at the arc endpoint.</summary>
    Private Sub DrawIntegralTick(g As Graphics,
                                 col As Color,
                                 basePenWidth As Single,
                                 tip As PointF,
                                 dirX As Single,
                                 dirY As Single,
                                 tickLength As Single)
        ' Global decorative scale reduces tick width ("skinnier")
        Dim halfTick = tickLength * 0.6F * 0.5F

        ' Perpendicular vector
        Dim pX = -dirY, pY = dirX
        Dim slope = 0.2F

        ' Two endpoints of the tick
        Dim tickStart = New PointF(tip.X - pX * halfTick - dirX * halfTick * slope, tip.Y - pY * halfTick - dirY * halfTick * slope)
        Dim tickEnd = New PointF(tip.X + pX * halfTick + dirX * halfTick * slope, tip.Y + pY * halfTick + dirY * halfTick * slope)

        Dim thinPenW = Math.Max(0.8F, basePenWidth * 0.8F)
        ' Ticks always use a solid pen, with no dash pattern, at 80% of the base width and at
        ' least 0.8 px.
        Dim thinPen = GdiResourceCache.GetPen(col, thinPenW, Nothing)
        g.DrawLine(thinPen, tickStart, tickEnd)
    End Sub

#End Region

#Region "Snap / Hit test"

    ''' <summary>
    ''' Six snap points in fixed order: vertex, ray 1, ray 2, then the arc's start, bisector and end
    ''' points.
    ''' </summary>
    Public Overrides Function GetSnapPoints() As List(Of PointF)
        Dim sp = GetStartAndSweepWcs()
        Dim sRad = sp.Item1 * (Math.PI / 180.0)
        Dim mRad = (sp.Item1 + sp.Item2 * 0.5) * (Math.PI / 180.0)
        Dim eRad = (sp.Item1 + sp.Item2) * (Math.PI / 180.0)

        Dim pts As New List(Of PointF)
        pts.Add(VertexPoint)
        pts.Add(Ray1Point)
        pts.Add(Ray2Point)
        pts.Add(New PointF(VertexPoint.X + CSng(Math.Cos(sRad)) * ArcRadius, VertexPoint.Y + CSng(Math.Sin(sRad)) * ArcRadius))
        pts.Add(New PointF(VertexPoint.X + CSng(Math.Cos(mRad)) * ArcRadius, VertexPoint.Y + CSng(Math.Sin(mRad)) * ArcRadius))
        pts.Add(New PointF(VertexPoint.X + CSng(Math.Cos(eRad)) * ArcRadius, VertexPoint.Y + CSng(Math.Sin(eRad)) * ArcRadius))
        Return pts
    End Function

    Public Overrides Function IsPointOnEntity(point As PointF, tolerance As Single) As Boolean
        ' With no usable radius nothing can be hit.
        If ArcRadius <= 0.0001F Then Return False

        ' 1. Verify if hovering directly near the circular arc
        Dim r = CalculateDistance(point, VertexPoint)
        ' First test: the point lies in a ring of half-width tolerance around the arc's circle.
        If Math.Abs(r - ArcRadius) <= tolerance Then
            Dim pAng = CSng(Math.Atan2(point.Y - VertexPoint.Y, point.X - VertexPoint.X) * 180.0 / Math.PI)
            If pAng < 0.0F Then pAng += 360.0F
            Dim sp = GetStartAndSweepWcs()
            ' Counter-clockwise angle from the arc start, in [0,360); a hit needs it within the
            ' sweep plus 0.5 degrees. Angles just before the start wrap to near 360 and are not
            ' hit.
            Dim deltaAng = ((pAng - sp.Item1) Mod 360.0F + 360.0F) Mod 360.0F
            If deltaAng <= sp.Item2 + 0.5F Then Return True
        End If

        ' 2. Verify if hovering close to any connecting extension lines
        ' Extension lines exist only where the arc lies beyond the ray point, running from the
        ' ray point out to the arc.
        Dim a1Rad = GetRay1AngleDeg() * (Math.PI / 180.0)
        Dim arcPt1 = New PointF(VertexPoint.X + CSng(Math.Cos(a1Rad)) * ArcRadius, VertexPoint.Y + CSng(Math.Sin(a1Rad)) * ArcRadius)
        If ArcRadius > CalculateDistance(VertexPoint, Ray1Point) + 0.001F AndAlso IsPointNearLine(point, Ray1Point, arcPt1, tolerance) Then Return True
        Dim a2Rad = GetRay2AngleDeg() * (Math.PI / 180.0)
        Dim arcPt2 = New PointF(VertexPoint.X + CSng(Math.Cos(a2Rad)) * ArcRadius, VertexPoint.Y + CSng(Math.Sin(a2Rad)) * ArcRadius)
        If ArcRadius > CalculateDistance(VertexPoint, Ray2Point) + 0.001F AndAlso IsPointNearLine(point, Ray2Point, arcPt2, tolerance) Then Return True

        Return False
    End Function

    ''' <summary>
    ''' Projects the point radially onto the full circle of ArcRadius, with no limit to the swept
    ''' range.
    ''' </summary>
    Public Overrides Function GetNearestPoint(point As PointF) As PointF
        Dim dX = point.X - VertexPoint.X
        Dim dY = point.Y - VertexPoint.Y
        Dim d = CSng(Math.Sqrt(dX * dX + dY * dY))
        ' A point on the vertex has no direction and snaps to the vertex itself.
        If d < 0.0001F Then Return VertexPoint
        Return New PointF(VertexPoint.X + dX / d * ArcRadius, VertexPoint.Y + dY / d * ArcRadius)
    End Function

#End Region

#Region "Clone"

    Public Overrides Function Clone() As Entity
        ' The constructor clamps the radius again and resets the bounds cache; the initializer
        ' then overwrites the style name and text settings with this entity's values.
        Dim dim_ As New AngularDimensionEntity(VertexPoint, Ray1Point, Ray2Point, ArcRadius) With {
            .TextHeight = TextHeight,
            .TextOverride = TextOverride,
            .DimensionStyleName = DimensionStyleName,
            .TextPositionOverride = TextPositionOverride,
            .Layer = Layer, .Color = Color, .LineType = LineType,
            .LineWeight = LineWeight, .LineWeightIsByLayer = LineWeightIsByLayer,
            .LineTypeScale = LineTypeScale, .IsSelected = IsSelected, .IsVisible = IsVisible}
        Return dim_
    End Function

#End Region

#Region "Explode"

    ''' <summary>
    ''' Breaks the angular dimension into simple components (LineEntity, TextEntity) in WCS.
    ''' An arc is approximated with N short segments.
    ''' </summary>
    Public Function Explode() As List(Of Entity)
        Dim result As New List(Of Entity)()
        ' Returns an empty list when the radius is too small to form an arc.
        If ArcRadius <= 0.0001F Then Return result

        Dim sp = GetStartAndSweepWcs()
        Dim startDeg = sp.Item1, sweepDeg = sp.Item2
        ' A near-zero sweep gives no arc, so nothing is produced, not even the text.
        If sweepDeg < 0.001F Then Return result

        Dim dimStyle As TextStyle = Nothing
        Dim dimS = ResolveDimensionStyle(dimStyle)
        ' Tick and text sizes use world units with small floors; unlike Draw, there are no pixel
        ' minimums here.
        Dim textH = Math.Max(0.0005F, If(dimS IsNot Nothing, dimS.TextHeightM, TextHeight))
        Dim arrowM As Single = Math.Max(0.0005F, If(dimS IsNot Nothing, dimS.ArrowSizeM, 0.0015F))
        Dim txtStr = GetFormattedAngleText(dimS)

        ' Discretize the arc into segments
        Dim nSeg = Math.Max(8, CInt(Math.Ceiling(sweepDeg / 5.0F)))
        For i = 0 To nSeg - 1
            ' Each segment spans a fraction of the sweep from the start angle, so consecutive
            ' segments share endpoints.
            Dim ang1 = (startDeg + sweepDeg * i / nSeg) * (Math.PI / 180.0)
            Dim ang2 = (startDeg + sweepDeg * (i + 1) / nSeg) * (Math.PI / 180.0)
            Dim pA = New PointF(VertexPoint.X + CSng(Math.Cos(ang1)) * ArcRadius, VertexPoint.Y + CSng(Math.Sin(ang1)) * ArcRadius)
            Dim pB = New PointF(VertexPoint.X + CSng(Math.Cos(ang2)) * ArcRadius, VertexPoint.Y + CSng(Math.Sin(ang2)) * ArcRadius)
            result.Add(New LineEntity(pA, pB) With {.Layer = Layer, .Color = Color,
                .LineType = LineType, .LineWeight = LineWeight, .LineWeightIsByLayer = LineWeightIsByLayer})
        Next

        ' One tick per end
        Dim startRad = startDeg * (Math.PI / 180.0)
        Dim endRad = (startDeg + sweepDeg) * (Math.PI / 180.0)
        Dim tick1Pos = New PointF(VertexPoint.X + CSng(Math.Cos(startRad)) * ArcRadius, VertexPoint.Y + CSng(Math.Sin(startRad)) * ArcRadius)
        Dim tick2Pos = New PointF(VertexPoint.X + CSng(Math.Cos(endRad)) * ArcRadius, VertexPoint.Y + CSng(Math.Sin(endRad)) * ArcRadius)

        ' Ticks are built in world units with the same shape as DrawIntegralTick, using the arc
        ' tangents at both ends.
        AddTickWcs(result, tick1Pos, CSng(-Math.Sin(startRad)), CSng(Math.Cos(startRad)), arrowM)
        AddTickWcs(result, tick2Pos, CSng(-Math.Sin(endRad)), CSng(Math.Cos(endRad)), arrowM)

        ' Without an override the text goes to the default bisector position, using the estimated
        ' text width because there is nothing to measure with.
        Dim textPosWcs = If(TextPositionOverride.HasValue, TextPositionOverride.Value, GetDefaultTextPositionWcs(dimS, txtStr))
        result.Add(New TextEntity(textPosWcs, txtStr) With {.TextHeight = textH, .Layer = Layer,
            .Color = Color, .LineType = LineType, .LineWeight = LineWeight})

        Return result
    End Function

    ''' <summary>
    ''' World-space version of DrawIntegralTick: half length is 30% of tickLength, and each end is
    ''' tilted by 0.2 half-lengths along the tangent.
    ''' </summary>
    Private Sub AddTickWcs(result As List(Of Entity), tip As PointF, dirX As Single, dirY As Single, tickLength As Single)
        Dim halfTick = tickLength * 0.6F * 0.5F
        Dim pX = -dirY, pY = dirX
        Dim slope = 0.2F
        Dim tc1 = New PointF(tip.X - pX * halfTick - dirX * halfTick * slope, tip.Y - pY * halfTick - dirY * halfTick * slope)
        Dim tc2 = New PointF(tip.X + pX * halfTick + dirX * halfTick * slope, tip.Y + pY * halfTick + dirY * halfTick * slope)
        result.Add(New LineEntity(tc1, tc2) With {.Layer = Layer, .Color = Color,
            .LineType = LineType, .LineWeight = LineWeight, .LineWeightIsByLayer = LineWeightIsByLayer})
    End Sub

#End Region

#Region "Edit text"

    ''' <summary>Move text to a specific point in WCS.</summary>
    Public Sub SetTextPosition(worldPos As PointF)
        ' Storing a position fixes the label there; Draw, Explode and GetEditableTextBounds all
        ' use it in place of the computed position.
        TextPositionOverride = worldPos
        ' The bounding box includes the override, so the cache must be refreshed.
        InvalidateBoundsCache()
    End Sub

    ''' <summary>Restore automatic text position (on the arc).</summary>
    Public Sub ResetTextPosition()
        ' Clearing the override brings back the computed bisector position for the label.
        TextPositionOverride = Nothing
        InvalidateBoundsCache()
    End Sub

    ''' <summary>
    ''' Compute angular dimension text bounds in screen coordinates.
    ''' </summary>
    Public Overrides Function GetEditableTextBounds(zoomLevel As Single) As RectangleF
        ' Follows Draw's text sizing and placement, but with the given zoom level, floored at
        ' 0.0001, to give the label's screen rectangle for editing.
        If zoomLevel < 0.0001F Then zoomLevel = 0.0001F
        ' Without a current form there is no view transform, so an empty rectangle is returned.
        If CurrentForm Is Nothing Then Return RectangleF.Empty

        Dim ts As TextStyle = Nothing
        Dim dimStyle = ResolveDimensionStyle(ts)

        Dim textHeightM = If(dimStyle IsNot Nothing, dimStyle.TextHeightM, TextHeight)
        Dim scaledTextHeightPx = textHeightM * zoomLevel
        ' The same 11 px minimum as Draw, so the edit box matches the drawn text size.
        Dim textHeightPx = Math.Max(11.0F, scaledTextHeightPx)
        Dim gapM = If(dimStyle IsNot Nothing, dimStyle.TextGapM, 0.0008F)
        Dim gapPx = gapM * zoomLevel

        ' Font used for the inscription
        Dim fontFam = If(ts IsNot Nothing, ts.FontFamily, "Arial")
        Dim textFontStyle = If(ts IsNot Nothing, ts.FontStyle, FontStyle.Regular)
        Dim dimText = GetFormattedAngleText(dimStyle)
        Dim textFont = GdiResourceCache.GetFont(fontFam, textHeightPx, textFontStyle)
        Dim tSize As SizeF

        ' Measuring prefers the shared measuring Graphics from TextEntity, then a temporary 1x1
        ' bitmap, then an estimate with 20 by 12 px minimums when there is no font.
        Dim viaGraphics = TextEntity.GetMeasureGraphics()
        If viaGraphics IsNot Nothing AndAlso textFont IsNot Nothing Then
            tSize = viaGraphics.MeasureString(dimText, textFont)
        ElseIf textFont IsNot Nothing Then
            ' The temporary bitmap and its Graphics are disposed by the Using blocks as soon as
            ' the text is measured.
            Using bmp = New Bitmap(1, 1)
                Using gtmp = Graphics.FromImage(bmp)
                    tSize = gtmp.MeasureString(dimText, textFont)
                End Using
            End Using
        Else
            tSize = New SizeF(Math.Max(20.0F, dimText.Length * textHeightPx * 0.6F), Math.Max(12.0F, textHeightPx * 1.2F))
        End If

        ' Inscription in rotating mode following the midpoint tangent
        Dim textScr As PointF
        If TextPositionOverride.HasValue Then
            textScr = WorldToScreen(TextPositionOverride.Value)
        Else
            ' Repeats Draw's bisector, flip and upright-rotation steps so the edit rectangle sits
            ' where the label is drawn.
            Dim spTg = GetStartAndSweepWcs()
            Dim sTg = spTg.Item1, swTg = spTg.Item2
            Dim maTg = sTg + swTg * 0.5F
            Dim maRadTg = maTg * (Math.PI / 180.0)
            Dim arcCenterWcs = New PointF(VertexPoint.X + CSng(Math.Cos(maRadTg)) * ArcRadius, VertexPoint.Y + CSng(Math.Sin(maRadTg)) * ArcRadius)
            Dim arcCenterScr = WorldToScreen(arcCenterWcs)

            ' Standard screen Y inversion factor for math vector
            Dim s0 = WorldToScreen(New PointF(0, 0))
            Dim s1 = WorldToScreen(New PointF(0, 1))
            Dim flipTg As Single = CSng(If(s1.Y < s0.Y, -1.0, 1.0))

            Dim textRotTg = (maTg * flipTg + 90.0F) Mod 360.0F
            If textRotTg < 0.0F Then textRotTg += 360.0F
            If textRotTg > 90.0F AndAlso textRotTg < 270.0F Then textRotTg -= 180.0F

            textScr = GetStyledTextCenterScreen(arcCenterScr, dimStyle, tSize, textHeightPx, gapPx, textRotTg)
        End If

        ' A 4 px margin on each side makes the edit rectangle easier to hit than the bare text;
        ' the rectangle itself is not rotated.
        Dim pad As Single = 4.0F
        Return New RectangleF(textScr.X - tSize.Width * 0.5F - pad, textScr.Y - tSize.Height * 0.5F - pad,
                              tSize.Width + pad * 2.0F, tSize.Height + pad * 2.0F)
    End Function

#End Region

End Class
