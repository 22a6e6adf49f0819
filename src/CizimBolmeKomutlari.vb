' Break and divide geometry. BreakEntity removes the stretch between two picks, BreakEntityAtPoint
' cuts at one pick, and DivideEntity returns equally spaced PointEntity markers. Each dispatches
' on the entity's type and builds new entities that carry the source's style through CopyStyle.
' Lines are handled with a projection parameter, circles and arcs with angles in degrees
' normalized to [0, 360), and polylines and rectangles with distance along the path.
' ProjectOntoPolyline turns a pick into a segment index and cumulative distance, PointAtDistance
' turns such a distance back into a point, and unsupported types or degenerate inputs yield an
' empty list.
Imports System.Drawing

''' <summary>
''' Kırma (Break) ve Bölme (Divide) komutları için saf geometri yardımcıları.
''' Kendisi UI/çizim yapmaz.
''' </summary>
Public Module CizimBolmeKomutlari

    ' -----------------------------------------------------------------------
    '  SABİTLER
    ' -----------------------------------------------------------------------
    Private Const Eps As Double = 0.000001

    ''' <summary>Yeni parça için stili hedefe kopyalar.</summary>
    Private Sub CopyStyle(ByVal source As Entity, ByVal target As Entity)
        ' Copies seven style and visibility properties but not IsSelected. A Nothing source or
        ' target leaves the target untouched.
        If source Is Nothing OrElse target Is Nothing Then Exit Sub
        target.Layer = source.Layer
        target.Color = source.Color
        target.LineType = source.LineType
        target.LineWeight = source.LineWeight
        target.LineWeightIsByLayer = source.LineWeightIsByLayer
        target.LineTypeScale = source.LineTypeScale
        target.IsVisible = source.IsVisible
    End Sub

    ' -----------------------------------------------------------------------
    '  KIRMA (BREAK)
    ' -----------------------------------------------------------------------

    ''' <summary>
    ''' Bir varlığı pt1 ve pt2 noktalarında keser; kırma sonrası kullanılacak
    ''' parçaları döner. Orijinal varlık silinmez, çağıran karar verir.
    ''' Desteklenen tipler: LineEntity, CircleEntity, ArcEntity, PolylineEntity.
    ''' </summary>
    Public Function BreakEntity(ByVal ent As Entity, ByVal pt1 As PointF, ByVal pt2 As PointF) As List(Of Entity)
        ' Types other than the four cases below fall through the Select Case and yield an empty
        ' list.
        Dim results As New List(Of Entity)()
        If ent Is Nothing Then Return results
        Select Case True
            Case TypeOf ent Is LineEntity
                BreakLine(TryCast(ent, LineEntity), pt1, pt2, results)
            Case TypeOf ent Is CircleEntity
                BreakCircle(TryCast(ent, CircleEntity), pt1, pt2, results)
            Case TypeOf ent Is ArcEntity
                BreakArc(TryCast(ent, ArcEntity), pt1, pt2, results)
            Case TypeOf ent Is PolylineEntity
                BreakPolyline(TryCast(ent, PolylineEntity), pt1, pt2, results)
        End Select
        Return results
    End Function

    ''' <summary>
    ''' Tek noktadan bölme (Break at Point): varlığı pt noktasında iki parçaya böler.
    ''' Açık Line/Polyline: 2 parça. Kapalı Circle: 1 açık Arc. Kapalı Polyline: 1 açık Polyline.
    ''' </summary>
    Public Function BreakEntityAtPoint(ByVal ent As Entity, ByVal pt As PointF) As List(Of Entity)
        Dim results As New List(Of Entity)()
        If ent Is Nothing Then Return results
        Select Case True
            Case TypeOf ent Is LineEntity
                Dim ln = TryCast(ent, LineEntity)
                Dim ldx As Double = ln.EndPoint.X - ln.StartPoint.X, ldy As Double = ln.EndPoint.Y - ln.StartPoint.Y
                Dim llen2 = ldx * ldx + ldy * ldy
                ' A line whose squared length is below Eps has no direction to project onto, so
                ' nothing is returned.
                If llen2 < Eps Then Return results
                ' Projects pt onto the line as a parameter t and clamps it to [0, 1]. For
                ' (0,0)-(10,0) and pt (4,3), t is 0.4 and the split point is (4,0).
                Dim tp = ((pt.X - ln.StartPoint.X) * ldx + (pt.Y - ln.StartPoint.Y) * ldy) / llen2
                tp = Math.Max(0.0, Math.Min(1.0, tp))
                ' Picks within 0.0001 of either end in parameter terms would leave a zero-length
                ' piece, so they return an empty list.
                If tp <= 0.0001 OrElse tp >= 0.9999 Then Return results
                Dim sp = New PointF(CSng(ln.StartPoint.X + tp * ldx), CSng(ln.StartPoint.Y + tp * ldy))
                Dim l1 = New LineEntity(ln.StartPoint, sp)
                Dim l2 = New LineEntity(sp, ln.EndPoint)
                CopyStyle(ln, l1) : CopyStyle(ln, l2)
                results.Add(l1) : results.Add(l2)

            Case TypeOf ent Is CircleEntity
                Dim circ = TryCast(ent, CircleEntity)
                If circ.Radius <= 0.0001F Then Return results
                ' The pick's angle around the center, in degrees mapped to [0, 360), becomes where
                ' the circle opens.
                Dim ca = NormalizeAngleDeg(CSng(Math.Atan2(pt.Y - circ.CenterPoint.Y, pt.X - circ.CenterPoint.X) * 180.0 / Math.PI))
                ' The arc spans 359.99 degrees rather than 360, so its start and end stay
                ' distinct. Its end angle can exceed 360; a pick at 90 degrees gives 90 to 449.99.
                Dim ca2 = New ArcEntity(circ.CenterPoint, circ.Radius, ca, ca + 359.99F)
                CopyStyle(circ, ca2) : results.Add(ca2)

            Case TypeOf ent Is ArcEntity
                Dim arc = TryCast(ent, ArcEntity)
                If arc.Radius <= 0.0001F Then Return results
                Dim sAngArc = NormalizeAngleDeg(arc.StartAngle)
                ' An arc whose end equals its start after normalization is treated as a full
                ' 360-degree sweep.
                Dim sweepArc = NormalizeAngleDeg(arc.EndAngle - arc.StartAngle) : If sweepArc < 0.01F Then sweepArc = 360.0F
                Dim ptAngArc = NormalizeAngleDeg(CSng(Math.Atan2(pt.Y - arc.CenterPoint.Y, pt.X - arc.CenterPoint.X) * 180.0 / Math.PI))
                Dim relPt = NormalizeAngleDeg(ptAngArc - sAngArc)
                ' relPt is the pick's angle measured from the arc start. Picks within half a
                ' degree of either end, or outside the arc (where relPt exceeds the sweep), return
                ' nothing. An arc from 30 to 120 picked at 75 degrees becomes 30–75 and 75–120.
                If relPt <= 0.5F OrElse relPt >= sweepArc - 0.5F Then Return results
                Dim h1 = New ArcEntity(arc.CenterPoint, arc.Radius, sAngArc, sAngArc + relPt)
                Dim h2 = New ArcEntity(arc.CenterPoint, arc.Radius, sAngArc + relPt, sAngArc + sweepArc)
                CopyStyle(arc, h1) : CopyStyle(arc, h2)
                results.Add(h1) : results.Add(h2)

            Case TypeOf ent Is PolylineEntity
                Dim pl = TryCast(ent, PolylineEntity)
                If pl.Points Is Nothing OrElse pl.Points.Count < 2 Then Return results
                Dim pts As New List(Of PointF)(pl.Points)
                ' A closed polyline gets its first point appended so the closing segment is
                ' projected like any other.
                If pl.IsClosed Then pts.Add(pl.Points(0))
                Dim hp = ProjectOntoPolyline(pts, pt)
                ' The ring is reopened at the hit point. The new open polyline starts at the hit,
                ' runs through the vertices after it, wraps through vertex 0 up to the hit
                ' segment, and ends back at the hit.
                If pl.IsClosed Then
                    Dim rot As New List(Of PointF)()
                    rot.Add(hp.Point)
                    Dim rotStart = hp.SegIndex + 1
                    ' When the hit lands on the next vertex, that vertex is skipped so the output
                    ' has no zero-length first segment.
                    If Distance(hp.Point, pts(rotStart)) <= 0.0001F Then rotStart += 1
                    ' The last item of pts is the appended copy of vertex 0, so this loop stops
                    ' one short and vertex 0 enters only through the second loop.
                    For i = rotStart To pts.Count - 2 : rot.Add(pts(i)) : Next
                    For i = 0 To hp.SegIndex : rot.Add(pts(i)) : Next
                    If Distance(rot(rot.Count - 1), hp.Point) > 0.0001F Then rot.Add(hp.Point)
                    If rot.Count >= 2 Then
                        Dim rp = New PolylineEntity(rot, False) : rp.IsClosed = False
                        CopyStyle(pl, rp) : results.Add(rp)
                    End If
                Else
                    ' For an open polyline (0,0),(10,0),(10,10) and pt (10,4), the hit lies on
                    ' segment 1, giving parts (0,0),(10,0),(10,4) and (10,4),(10,10). The hit
                    ' point joins a part only when it is not already that part's end vertex.
                    Dim part1 As New List(Of PointF)()
                    For i = 0 To hp.SegIndex : part1.Add(pts(i)) : Next
                    If Distance(part1(part1.Count - 1), hp.Point) > 0.0001F Then part1.Add(hp.Point)
                    Dim part2 As New List(Of PointF)()
                    If Distance(hp.Point, pts(hp.SegIndex + 1)) > 0.0001F Then part2.Add(hp.Point)
                    For i = hp.SegIndex + 1 To pts.Count - 1 : part2.Add(pts(i)) : Next
                    ' A hit at either end vertex leaves one part with a single point, and then
                    ' neither part is returned.
                    If part1.Count >= 2 AndAlso part2.Count >= 2 Then
                        Dim r1 = New PolylineEntity(part1, False) : r1.IsClosed = False
                        Dim r2 = New PolylineEntity(part2, False) : r2.IsClosed = False
                        CopyStyle(pl, r1) : CopyStyle(pl, r2)
                        results.Add(r1) : results.Add(r2)
                    End If
                End If
        End Select
        Return results
    End Function

    ''' <summary>
    ''' Removes the stretch between two picks. Both picks are projected as clamped parameters and
    ''' sorted, then the piece before the lower one and the piece after the higher one are kept. For
    ''' (0,0)-(10,0) with picks at x = 3 and x = 7 this yields (0,0)-(3,0) and (7,0)-(10,0); a pick
    ''' beyond an end clamps to it, so that side yields no piece.
    ''' </summary>
    Private Sub BreakLine(ByVal ln As LineEntity, ByVal pt1 As PointF, ByVal pt2 As PointF,
                          ByVal result As List(Of Entity))
        Dim dx As Double = ln.EndPoint.X - ln.StartPoint.X
        Dim dy As Double = ln.EndPoint.Y - ln.StartPoint.Y
        Dim len2 = dx * dx + dy * dy
        If len2 < Eps Then Exit Sub

        Dim t1 = ((pt1.X - ln.StartPoint.X) * dx + (pt1.Y - ln.StartPoint.Y) * dy) / len2
        Dim t2 = ((pt2.X - ln.StartPoint.X) * dx + (pt2.Y - ln.StartPoint.Y) * dy) / len2
        t1 = Math.Max(0.0, Math.Min(1.0, t1))
        t2 = Math.Max(0.0, Math.Min(1.0, t2))

        Dim tA = Math.Min(t1, t2)
        Dim tB = Math.Max(t1, t2)

        ' Picks closer than 0.0001 in parameter remove nothing, so the line is split in two at
        ' that point instead. Nothing is added when that point lies at an end.
        If Math.Abs(tB - tA) < 0.0001 Then
            ' Neredeyse aynı nokta; çizgiyi bu noktada ikiye böl
            If tA > 0.0001 AndAlso tA < 0.9999 Then
                Dim mid = New PointF(CSng(ln.StartPoint.X + tA * dx),
                                     CSng(ln.StartPoint.Y + tA * dy))
                Dim m1 = New LineEntity(ln.StartPoint, mid)
                Dim m2 = New LineEntity(mid, ln.EndPoint)
                CopyStyle(ln, m1) : CopyStyle(ln, m2)
                result.Add(m1) : result.Add(m2)
            End If
            Exit Sub
        End If

        ' Each remaining piece is added only if it is longer than 0.0001 in parameter, so a pick
        ' at an end produces no zero-length line.
        If tA > 0.0001 Then
            Dim ip1 = New PointF(CSng(ln.StartPoint.X + tA * dx),
                                  CSng(ln.StartPoint.Y + tA * dy))
            Dim p1 = New LineEntity(ln.StartPoint, ip1)
            CopyStyle(ln, p1) : result.Add(p1)
        End If
        If tB < 0.9999 Then
            Dim ip2 = New PointF(CSng(ln.StartPoint.X + tB * dx),
                                  CSng(ln.StartPoint.Y + tB * dy))
            Dim p2 = New LineEntity(ip2, ln.EndPoint)
            CopyStyle(ln, p2) : result.Add(p2)
        End If
    End Sub

    ''' <summary>
    ''' Keeps the arc running in increasing angle from the second pick round to the first and drops
    ''' the stretch from the first pick to the second. Pick order therefore chooses which side goes;
    ''' picks at 0 and 90 degrees keep the arc from 90 to 360.
    ''' </summary>
    Private Sub BreakCircle(ByVal circ As CircleEntity, ByVal pt1 As PointF, ByVal pt2 As PointF,
                            ByVal result As List(Of Entity))
        If circ.Radius <= 0.0001F Then Exit Sub
        Dim a1 = NormalizeAngleDeg(CSng(Math.Atan2(pt1.Y - circ.CenterPoint.Y,
                                                    pt1.X - circ.CenterPoint.X) * 180.0 / Math.PI))
        Dim a2 = NormalizeAngleDeg(CSng(Math.Atan2(pt2.Y - circ.CenterPoint.Y,
                                                    pt2.X - circ.CenterPoint.X) * 180.0 / Math.PI))
        ' Equal angles remove nothing: the circle itself is returned, so the caller keeps it.
        If Math.Abs(a1 - a2) < 0.01F Then result.Add(circ) : Exit Sub
        ' sweepAB is the removed span in [0, 360), measured in increasing angle from a1 to a2. The
        ' kept arc covers the remaining 360 - sweepAB degrees, starting at a2.
        Dim sweepAB = NormalizeAngleDeg(a2 - a1)
        Dim startAng = NormalizeAngleDeg(a2)
        Dim sweepBA = 360.0F - sweepAB
        ' A removed span within 0.01 degree of the full circle leaves nothing to keep, so no arc
        ' is added.
        If sweepBA > 0.01F Then
            Dim arc = New ArcEntity(circ.CenterPoint, circ.Radius, startAng, startAng + sweepBA)
            CopyStyle(circ, arc) : result.Add(arc)
        End If
    End Sub

    ''' <summary>
    ''' Both picks become offsets in degrees from the arc start, clamped to the sweep. The part
    ''' before the smaller offset and the part after the larger are kept. For an arc from 0 to 180
    ''' with picks at 45 and 135, the results are arcs 0–45 and 135–180.
    ''' </summary>
    Private Sub BreakArc(ByVal arc As ArcEntity, ByVal pt1 As PointF, ByVal pt2 As PointF,
                         ByVal result As List(Of Entity))
        If arc.Radius <= 0.0001F Then Exit Sub

        Dim sAng = NormalizeAngleDeg(arc.StartAngle)
        Dim sweep = NormalizeAngleDeg(arc.EndAngle - arc.StartAngle)
        If sweep < 0.01F Then sweep = 360.0F

        Dim t1 = NormalizeAngleDeg(CSng(Math.Atan2(pt1.Y - arc.CenterPoint.Y,
                                                    pt1.X - arc.CenterPoint.X) * 180.0 / Math.PI))
        Dim t2 = NormalizeAngleDeg(CSng(Math.Atan2(pt2.Y - arc.CenterPoint.Y,
                                                    pt2.X - arc.CenterPoint.X) * 180.0 / Math.PI))

        Dim off1 = NormalizeAngleDeg(t1 - sAng)
        Dim off2 = NormalizeAngleDeg(t2 - sAng)
        ' A pick outside the arc's span has an offset past the sweep and clamps to the arc end,
        ' not to the nearer end. On an arc from 0 to 90, a pick at 350 degrees counts as 90.
        off1 = Math.Max(0.0F, Math.Min(sweep, off1))
        off2 = Math.Max(0.0F, Math.Min(sweep, off2))

        Dim offA = Math.Min(off1, off2)
        Dim offB = Math.Max(off1, off2)

        ' Pieces of half a degree or less are dropped, so a pick at the start keeps nothing on
        ' that side.
        If offA > 0.5F Then
            Dim a1 = New ArcEntity(arc.CenterPoint, arc.Radius, sAng, sAng + offA)
            CopyStyle(arc, a1) : result.Add(a1)
        End If
        If (sweep - offB) > 0.5F Then
            Dim a2 = New ArcEntity(arc.CenterPoint, arc.Radius, sAng + offB, sAng + sweep)
            CopyStyle(arc, a2) : result.Add(a2)
        End If
    End Sub

    ''' <summary>
    ''' Keeps the path from the first vertex up to the nearer pick and from the farther pick to the
    ''' last vertex. A closed polyline is walked from vertex 0 round to vertex 0 again and is not
    ''' rejoined. Its two remaining pieces are therefore returned as separate open polylines that
    ''' both touch vertex 0.
    ''' </summary>
    Private Sub BreakPolyline(ByVal pl As PolylineEntity, ByVal pt1 As PointF, ByVal pt2 As PointF,
                              ByVal result As List(Of Entity))
        If pl.Points Is Nothing OrElse pl.Points.Count < 2 Then Exit Sub

        Dim pts As New List(Of PointF)(pl.Points)
        If pl.IsClosed Then pts.Add(pl.Points(0))

        Dim hit1 = ProjectOntoPolyline(pts, pt1)
        Dim hit2 = ProjectOntoPolyline(pts, pt2)

        ' cumDist'e göre sırala: lo ilk, hi sonra
        Dim lo = hit1, hi = hit2
        ' Ordering by distance along the path, rather than by segment index alone, keeps two picks
        ' on the same segment in the right order.
        If hi.CumDist < lo.CumDist Then lo = hit2 : hi = hit1

        ' Parça A: lo.Point'e kadar
        Dim partA As New List(Of PointF)()
        For i = 0 To lo.SegIndex : partA.Add(pts(i)) : Next
        If Distance(partA(partA.Count - 1), lo.Point) > 0.0001F Then partA.Add(lo.Point)
        If partA.Count >= 2 Then
            Dim rA = New PolylineEntity(partA, False) : rA.IsClosed = False
            CopyStyle(pl, rA) : result.Add(rA)
        End If

        ' Parça B: hi.Point'ten son noktaya
        Dim partB As New List(Of PointF)()
        ' hi.SegIndex + 1 is a valid index because ProjectOntoPolyline returns at most the index
        ' of the last segment.
        If Distance(hi.Point, pts(hi.SegIndex + 1)) > 0.0001F Then partB.Add(hi.Point)
        For i = hi.SegIndex + 1 To pts.Count - 1 : partB.Add(pts(i)) : Next
        If partB.Count >= 2 Then
            Dim rB = New PolylineEntity(partB, False) : rB.IsClosed = False
            CopyStyle(pl, rB) : result.Add(rB)
        End If
    End Sub

    ' -----------------------------------------------------------------------
    '  BÖLME (DIVIDE)  – noktalar arada eşit aralıklı yerleştirilir
    ' -----------------------------------------------------------------------

    ''' <summary>
    ''' Varlığı partsCount eşit parçaya böler; açık varlıklarda parça_sayısı-1,
    ''' kapalı varlıklarda parça_sayısı adet PointEntity döner.
    ''' startPoint verilmişse kapalı varlıklarda birinci bölme noktası en yakın olan noktadan başlar.
    ''' Desteklenen tipler: LineEntity, CircleEntity, ArcEntity, PolylineEntity, RectangleEntity.
    ''' </summary>
    Public Function DivideEntity(ByVal ent As Entity,
                                 ByVal partsCount As Integer,
                                 Optional ByVal startPoint As System.Nullable(Of PointF) = Nothing) _
                                 As List(Of PointEntity)
        Dim results As New List(Of PointEntity)()
        ' Fewer than two parts has no division point, so an empty list is returned.
        If ent Is Nothing OrElse partsCount < 2 Then Return results

        Select Case True
            Case TypeOf ent Is LineEntity
                Dim ln = TryCast(ent, LineEntity)
                For i = 1 To partsCount - 1
                    ' Division points sit at i/n along the line; four parts on (0,0)-(8,0) give
                    ' (2,0), (4,0) and (6,0).
                    Dim t = CSng(i) / CSng(partsCount)
                    Dim p = New PointF(ln.StartPoint.X + (ln.EndPoint.X - ln.StartPoint.X) * t,
                                       ln.StartPoint.Y + (ln.EndPoint.Y - ln.StartPoint.Y) * t)
                    Dim pe = New PointEntity(p) : CopyStyle(ln, pe) : results.Add(pe)
                Next

            Case TypeOf ent Is CircleEntity
                Dim circ = TryCast(ent, CircleEntity)
                If circ.Radius <= 0.0001F Then Return results
                Dim baseAngle As Double = 0
                If startPoint.HasValue Then
                    Dim sdx As Double = startPoint.Value.X - circ.CenterPoint.X
                    Dim sdy As Double = startPoint.Value.Y - circ.CenterPoint.Y
                    ' A start point at the center gives no direction, so the first point stays at
                    ' angle 0, on the +X side.
                    If sdx * sdx + sdy * sdy > Eps Then baseAngle = Math.Atan2(sdy, sdx)
                End If
                Dim stepRad As Double = 2.0 * Math.PI / CDbl(partsCount)
                For i = 0 To partsCount - 1
                    ' Points step in decreasing angle from the base. With radius 1 at the origin,
                    ' four parts and no start point, they are (1,0), (0,-1), (-1,0), (0,1).
                    Dim ang = baseAngle - i * stepRad
                    Dim p = New PointF(
                        circ.CenterPoint.X + CSng(Math.Cos(ang)) * circ.Radius,
                        circ.CenterPoint.Y + CSng(Math.Sin(ang)) * circ.Radius)
                    Dim pe = New PointEntity(p) : CopyStyle(circ, pe) : results.Add(pe)
                Next

            Case TypeOf ent Is ArcEntity
                Dim arc = TryCast(ent, ArcEntity)
                If arc.Radius <= 0.0001F Then Return results
                ' The sweep is normalized, but points are placed from the raw StartAngle, giving
                ' partsCount - 1 interior points. A zero sweep counts as a full circle.
                Dim sweep = NormalizeAngleDeg(arc.EndAngle - arc.StartAngle)
                If sweep < 0.01F Then sweep = 360.0F
                For i = 1 To partsCount - 1
                    Dim angDeg As Double = arc.StartAngle + sweep * CSng(i) / CSng(partsCount)
                    Dim angRad = angDeg * (Math.PI / 180.0)
                    Dim p = New PointF(
                        arc.CenterPoint.X + CSng(Math.Cos(angRad)) * arc.Radius,
                        arc.CenterPoint.Y + CSng(Math.Sin(angRad)) * arc.Radius)
                    Dim pe = New PointEntity(p) : CopyStyle(arc, pe) : results.Add(pe)
                Next

            Case TypeOf ent Is PolylineEntity
                Dim pl = TryCast(ent, PolylineEntity)
                If pl.Points Is Nothing OrElse pl.Points.Count < 2 Then Return results
                If pl.IsClosed Then
                    ' The perimeter includes the closing segment back to the first vertex.
                    Dim pts As New List(Of PointF)(pl.Points) : pts.Add(pl.Points(0))
                    Dim totalLen As Double = 0
                    For i = 0 To pts.Count - 2 : totalLen += Distance(pts(i), pts(i + 1)) : Next
                    If totalLen < Eps Then Return results
                    Dim baseDist As Double = 0
                    If startPoint.HasValue Then baseDist = ProjectOntoPolyline(pts, startPoint.Value).CumDist
                    For i = 0 To partsCount - 1
                        ' Points step backward along the path from the start point's distance and
                        ' wrap with Mod. VB's Mod keeps the dividend's sign, hence the correction
                        ' below. A perimeter of 40 with four parts and base 5 gives distances 5,
                        ' 35, 25 and 15.
                        Dim targetDist As Double = (baseDist - totalLen * i / CDbl(partsCount)) Mod totalLen
                        If targetDist < 0 Then targetDist += totalLen
                        Dim p = PointAtDistance(pts, targetDist)
                        Dim pe = New PointEntity(p) : CopyStyle(pl, pe) : results.Add(pe)
                    Next
                Else
                    Dim totalLen As Double = 0
                    For i = 0 To pl.Points.Count - 2 : totalLen += Distance(pl.Points(i), pl.Points(i + 1)) : Next
                    If totalLen < Eps Then Return results
                    For i = 1 To partsCount - 1
                        ' Open polylines get partsCount - 1 points at equal path lengths, measured
                        ' from the first vertex.
                        Dim targetDist As Double = totalLen * i / CDbl(partsCount)
                        Dim p = PointAtDistance(pl.Points, targetDist)
                        Dim pe = New PointEntity(p) : CopyStyle(pl, pe) : results.Add(pe)
                    Next
                End If

            Case TypeOf ent Is RectangleEntity
                Dim rect = TryCast(ent, RectangleEntity)
                Dim r As RectangleF = rect.WorldRect
                If r.Width <= 0.0001F OrElse r.Height <= 0.0001F Then Return results
                ' Corners run Left-Top, Right-Top, Right-Bottom, Left-Bottom and back to the
                ' first, so the walk closes.
                Dim corners As New List(Of PointF)() From {
                    New PointF(r.Left, r.Top), New PointF(r.Right, r.Top),
                    New PointF(r.Right, r.Bottom), New PointF(r.Left, r.Bottom),
                    New PointF(r.Left, r.Top)
                }
                Dim totalLen As Double = 2.0 * (CDbl(r.Width) + CDbl(r.Height))
                If totalLen < Eps Then Return results
                Dim baseDist As Double = 0
                If startPoint.HasValue Then baseDist = ProjectOntoPolyline(corners, startPoint.Value).CumDist
                For i = 0 To partsCount - 1
                    ' Unlike circles and closed polylines, rectangle points step forward from the
                    ' start point's distance. Both terms are non-negative, so Mod alone keeps the
                    ' distance in range.
                    Dim targetDist As Double = (baseDist + totalLen * i / CDbl(partsCount)) Mod totalLen
                    Dim p = PointAtDistance(corners, targetDist)
                    Dim pe = New PointEntity(p) : CopyStyle(rect, pe) : results.Add(pe)
                Next

        End Select

        Return results
    End Function

    ' -----------------------------------------------------------------------
    '  YARDIMCI GEOMETRİ FONKSİYONLARI
    ' -----------------------------------------------------------------------

    Private Structure PolyHit
        Public SegIndex As Integer   ' isabet segmentinin indeksi
        ''' <summary>
        ''' Projection of the target onto segment SegIndex.
        ''' </summary>
        Public Point As PointF
        Public CumDist As Double  ' baştan isabet noktasına kümülatif uzaklık
    End Structure

    ''' <summary>Polyline üzerinde en yakın projeksiyonu ve kümülatif mesafeyi döner.</summary>
    Private Function ProjectOntoPolyline(ByVal pts As List(Of PointF), ByVal target As PointF) As PolyHit
        ' Expects at least one point. The search starts from the first vertex at distance 0 and
        ' keeps the segment projection with the smallest squared distance to the target.
        Dim best As New PolyHit()
        best.SegIndex = 0
        best.Point = pts(0)
        best.CumDist = 0.0
        Dim bestDist As Double = Double.MaxValue
        Dim cumDist As Double = 0.0

        For i = 0 To pts.Count - 2
            Dim p0 = pts(i), p1 = pts(i + 1)
            Dim sx As Double = p1.X - p0.X, sy As Double = p1.Y - p0.Y
            Dim sLen2 As Double = sx * sx + sy * sy
            Dim t As Double = 0.0
            ' A segment shorter than the square root of Eps keeps t = 0, so its start vertex
            ' stands in for the whole segment.
            If sLen2 > Eps Then
                t = ((target.X - p0.X) * sx + (target.Y - p0.Y) * sy) / sLen2
                t = Math.Max(0.0, Math.Min(1.0, t))
            End If
            Dim proj = New PointF(CSng(p0.X + t * sx), CSng(p0.Y + t * sy))
            Dim dxT As Double = target.X - proj.X, dyT As Double = target.Y - proj.Y
            Dim d2 As Double = dxT * dxT + dyT * dyT
            ' The comparison is strict, so on a tie, such as at a shared vertex, the earlier
            ' segment wins. For (0,0),(10,0),(10,10) and target (12,5), the best is segment 1 at
            ' (10,5) with CumDist 15.
            If d2 < bestDist Then
                bestDist = d2
                best = New PolyHit() With {
                    .SegIndex = i,
                    .Point = proj,
                    .CumDist = cumDist + Math.Sqrt(sLen2) * t
                }
            End If
            cumDist += Math.Sqrt(sLen2)
        Next
        Return best
    End Function

    ''' <summary>Polyline üzerinde uzunluğun targetDist’ine karşılık gelen noktayı döner.</summary>
    Private Function PointAtDistance(ByVal pts As List(Of PointF), ByVal targetDist As Double) As PointF
        ' Walks the segments, adding lengths until the target falls inside one, then interpolates.
        ' For (0,0),(10,0),(10,10), a distance of 15 gives (10,5).
        Dim cum As Double = 0.0
        For i = 0 To pts.Count - 2
            Dim p0 = pts(i), p1 = pts(i + 1)
            Dim segLen As Double = Distance(p0, p1)
            ' Zero-length segments are skipped, so t never divides by zero.
            If cum + segLen >= targetDist AndAlso segLen > Eps Then
                Dim t = (targetDist - cum) / segLen
                Return New PointF(CSng(p0.X + (p1.X - p0.X) * t), CSng(p0.Y + (p1.Y - p0.Y) * t))
            End If
            cum += segLen
        Next
        ' Distances past the total length, or paths made only of zero-length segments, give the
        ' last point.
        Return pts(pts.Count - 1)
    End Function

    ''' <summary>Dereceyi 0–360 aralığına normalize eder.</summary>
    Private Function NormalizeAngleDeg(ByVal deg As Single) As Single
        ' Mod keeps the sign of deg, so negative results need 360 added: -30 becomes 330, and 725
        ' becomes 5.
        Dim r = deg Mod 360.0F
        If r < 0 Then r += 360.0F
        Return r
    End Function

    ''' <summary>İki nokta arasındaki Öklid mesafesi (dosya genelinde kullanılır).</summary>
    Private Function Distance(ByVal p1 As PointF, ByVal p2 As PointF) As Single
        ' Differences are squared in Double and the result is narrowed back to Single.
        Dim dx = CDbl(p2.X - p1.X), dy = CDbl(p2.Y - p1.Y)
        Return CSng(Math.Sqrt(dx * dx + dy * dy))
    End Function

End Module
