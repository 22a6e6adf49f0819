''' <summary>
''' Finds closed regions in a drawing around the point a user clicks, and measures them. Visible
''' entities are flattened into straight segments, each segment is split where other segments meet
''' it, nearby endpoints are welded into shared vertices, and an undirected adjacency list is built
''' over those vertices. Faces are walked by taking the smallest counter-clockwise turn at each
''' vertex, with a set of directed edges shared across walks so no edge starts a second walk, and
''' repeat faces are dropped by comparing area and interior point. The smallest face containing the
''' seed is the boundary, smaller faces inside it are its islands, and the net-area query subtracts
''' the islands' area.
''' </summary>
Public Class BoundaryDetector

    ''' <summary>
    ''' Overload without a layer filter; it resolves to the two-argument version below.
    ''' </summary>
    Private Shared Function ExtractLinesFromEntities(ByVal entities As List(Of Entity)) As List(Of LineEntity)
        Return ExtractLinesFromEntities(entities, Nothing)
    End Function

    ''' <summary>
    ''' Lines pass through as they are, rectangles, polygons and polylines become their edges,
    ''' circles and arcs are sampled into chords, and ellipses are delegated to EntityLineExtractor.
    ''' A Nothing list gives an empty result, and entity types not listed here add nothing.
    ''' </summary>
    Private Shared Function ExtractLinesFromEntities(ByVal entities As List(Of Entity), Optional ByVal layerManager As LayerManager = Nothing) As List(Of LineEntity)
        Dim lines As New List(Of LineEntity)()

        If entities Is Nothing Then Return lines

        For Each ent As Entity In entities
            ' Hidden entities are skipped, and so are entities the layer manager says cannot be
            ' drawn, so neither can form part of a boundary.
            If ent Is Nothing OrElse Not ent.IsVisible Then Continue For
            If layerManager IsNot Nothing AndAlso Not layerManager.CanDrawEntity(ent) Then Continue For

            If TypeOf ent Is LineEntity Then
                lines.Add(DirectCast(ent, LineEntity))
            ElseIf TypeOf ent Is RectangleEntity Then
                Dim rect As RectangleEntity = DirectCast(ent, RectangleEntity)
                Dim r = rect.WorldRect
                ' Top, right, bottom and left edges in order, each ending where the next begins,
                ' so the four corners become shared vertices.
                lines.Add(New LineEntity(New PointF(r.Left, r.Top), New PointF(r.Right, r.Top)))
                lines.Add(New LineEntity(New PointF(r.Right, r.Top), New PointF(r.Right, r.Bottom)))
                lines.Add(New LineEntity(New PointF(r.Right, r.Bottom), New PointF(r.Left, r.Bottom)))
                lines.Add(New LineEntity(New PointF(r.Left, r.Bottom), New PointF(r.Left, r.Top)))
            ElseIf TypeOf ent Is PolygonEntity Then
                Dim polygon As PolygonEntity = DirectCast(ent, PolygonEntity)
                Dim verts = polygon.GetVertices()
                ' Fewer than three vertices cannot enclose an area, so such polygons add nothing.
                If verts Is Nothing OrElse verts.Count < 3 Then Continue For
                For i As Integer = 0 To verts.Count - 1
                    ' The Mod wraps the last index to 0, adding the closing edge: with 4 vertices,
                    ' i = 3 pairs vertex 3 with vertex 0.
                    lines.Add(New LineEntity(verts(i), verts((i + 1) Mod verts.Count)))
                Next
            ElseIf TypeOf ent Is PolylineEntity Then
                Dim poly As PolylineEntity = DirectCast(ent, PolylineEntity)
                If poly.Points Is Nothing Then Continue For
                ' Using Count - 2 as the bound gives one segment per consecutive pair; with zero
                ' or one point the loop does not run.
                For i As Integer = 0 To poly.Points.Count - 2
                    lines.Add(New LineEntity(poly.Points(i), poly.Points(i + 1)))
                Next
                ' The closing segment is added only for closed polylines with more than two
                ' points, because two points would only retrace the single segment.
                If poly.IsClosed AndAlso poly.Points.Count > 2 Then
                    lines.Add(New LineEntity(poly.Points(poly.Points.Count - 1), poly.Points(0)))
                End If
            ElseIf TypeOf ent Is CircleEntity Then
                Dim circle As CircleEntity = DirectCast(ent, CircleEntity)
                ' 72 segments gives one chord per 5 degrees of the full circle.
                Const segmentCount As Integer = 72
                Dim first As PointF = PointF.Empty
                Dim prev As PointF = PointF.Empty
                ' The loop includes segmentCount, so the last sample at 2π lands back on the first
                ' point and the chords already form a ring.
                For i As Integer = 0 To segmentCount
                    Dim angle As Double = i / CDbl(segmentCount) * 2 * Math.PI
                    Dim x As Single = circle.CenterPoint.X + circle.Radius * CSng(Math.Cos(angle))
                    Dim y As Single = circle.CenterPoint.Y + circle.Radius * CSng(Math.Sin(angle))
                    Dim current As New PointF(x, y)
                    If i = 0 Then
                        first = current
                    Else
                        lines.Add(New LineEntity(prev, current))
                    End If
                    prev = current
                Next
                If first <> PointF.Empty AndAlso prev <> PointF.Empty Then
                    lines.Add(New LineEntity(prev, first))
                End If
            ElseIf TypeOf ent Is ArcEntity Then
                Dim arc As ArcEntity = DirectCast(ent, ArcEntity)
                ' Angles are in degrees. A difference of zero or less is taken to wrap past 360:
                ' start 350 and end 10 give a sweep of 20, and equal angles give a full 360.
                Dim sweep As Single = arc.EndAngle - arc.StartAngle
                If sweep <= 0 Then sweep += 360
                ' About one chord per 5 degrees, with at least 8. A 90-degree sweep gives 18
                ' chords, and a 20-degree sweep rounds to 4 and is raised to 8.
                Dim segments As Integer = Math.Max(8, CInt(Math.Round(sweep / 5.0F)))
                Dim prev As PointF = PointF.Empty
                ' Sampling includes i = segments, so the last chord ends exactly at EndAngle. The
                ' first sample only sets prev, and no chord joins the two ends of the arc.
                For i As Integer = 0 To segments
                    Dim a As Single = arc.StartAngle + sweep * i / segments
                    Dim rad As Double = a * Math.PI / 180.0
                    Dim x As Single = arc.CenterPoint.X + arc.Radius * CSng(Math.Cos(rad))
                    Dim y As Single = arc.CenterPoint.Y + arc.Radius * CSng(Math.Sin(rad))
                    Dim current As New PointF(x, y)
                    If i > 0 Then
                        lines.Add(New LineEntity(prev, current))
                    End If
                    prev = current
                Next
            ElseIf TypeOf ent Is EllipseEntity Then
                lines.AddRange(EntityLineExtractor.ExtractLines(ent))
            End If
        Next

        Return lines

    End Function

    ''' <summary>
    ''' 返回包含点击点的最小封闭边界。
    ''' 由线段图遍历小面环，轮廓必须完整闭合。
    ''' </summary>
    Public Shared Function FindClosedBoundariesAtPoint(ByVal entities As List(Of Entity),
                                                       ByVal seedPoint As PointF,
                                                       ByVal includeInner As Boolean,
                                                       Optional ByVal tolerance As Single = 0.01F,
                                                       Optional ByVal layerManager As LayerManager = Nothing) _
        As List(Of List(Of PointF))

        Dim result As New List(Of List(Of PointF))
        Dim lines As List(Of LineEntity) = ExtractLinesFromEntities(entities, layerManager)
        ' At least three segments are needed to enclose an area. The same minimum is checked again
        ' after splitting and again after welding, because those steps can drop or merge pieces.
        If lines.Count < 3 Then Return result

        ' Splitting uses a fixed 0.0001, while welding uses the caller's tolerance. Crossings are
        ' located finely and then merged with any endpoints near them.
        Dim splitLines As List(Of LineEntity) = SplitLinesAtIntersections(lines, 0.0001F)
        If splitLines.Count < 3 Then Return result

        Dim verts As List(Of PointF) = BuildVertices(splitLines, tolerance)
        If verts.Count < 3 Then Return result

        Dim adj As List(Of List(Of Integer)) = BuildAdjacency(splitLines, verts, tolerance)
        Dim allFaces As New List(Of List(Of PointF))
        ' One set is shared by every TraverseFace call, so a directed edge (i, j) that any walk
        ' has used is never started again. The two directions of one undirected edge are tried
        ' separately.
        Dim visitedEdges As New HashSet(Of (Integer, Integer))

        For i As Integer = 0 To verts.Count - 1
            For Each j As Integer In adj(i)
                If visitedEdges.Contains((i, j)) Then Continue For
                Dim face As List(Of PointF) = TraverseFace(verts, adj, i, j, visitedEdges)
                If face IsNot Nothing AndAlso face.Count >= 3 Then
                    Dim area As Single = CalculatePolygonArea(face)
                    ' Near-zero areas are dropped. The duplicate test removes a region found
                    ' twice: for a lone rectangle, walks started in each direction visit the same
                    ' four corners and give equal area and centroid.
                    If area > 0.0001F AndAlso Not IsDuplicateFace(allFaces, face, area) Then
                        allFaces.Add(face)
                    End If
                End If
            Next
        Next

        Dim primaryFace As List(Of PointF) = Nothing
        Dim smallestArea As Single = Single.MaxValue
        ' The smallest face containing the seed is the innermost enclosure. Larger faces around
        ' it, such as an overall outline, lose to it.
        For Each face As List(Of PointF) In allFaces
            If IsPointInPolygon(seedPoint, face) Then
                Dim area As Single = CalculatePolygonArea(face)
                If area < smallestArea Then
                    smallestArea = area
                    primaryFace = face
                End If
            End If
        Next

        If primaryFace IsNot Nothing AndAlso primaryFace.Count >= 3 Then
            Dim unique As New List(Of PointF)
            Dim eps As Single = 0.001F
            For Each pt In primaryFace
                ' Consecutive points closer than 0.001 collapse into one, which removes near-zero
                ' edges left by sampling or welding.
                If unique.Count = 0 OrElse DistanceBetween(unique(unique.Count - 1), pt) > eps Then
                    unique.Add(pt)
                End If
            Next
            ' If the last point repeats the first, it is removed, so the ring is returned without
            ' a repeated closing point.
            If unique.Count > 2 AndAlso DistanceBetween(unique(0), unique(unique.Count - 1)) < eps Then
                unique.RemoveAt(unique.Count - 1)
            End If
            If unique.Count >= 3 Then result.Add(unique)
        End If

        ' With includeInner, the islands inside that boundary are returned after it.
        If includeInner AndAlso result.Count > 0 Then result.AddRange(FindAllFacesAtPoint(entities, seedPoint, tolerance, layerManager).AllFaces)

        Return result

    End Function

    ''' <summary>
    ''' PrimaryBoundary is the smallest face containing the seed. AllFaces holds the smaller faces
    ''' that lie inside it and do not themselves cover the seed. With too few segments or vertices,
    ''' or no face around the seed, PrimaryBoundary is Nothing and AllFaces is empty.
    ''' </summary>
    Public Shared Function FindAllFacesAtPoint(ByVal entities As List(Of Entity),
                                               ByVal seedPoint As PointF,
                                               Optional ByVal tolerance As Single = 0.01F,
                                               Optional ByVal layerManager As LayerManager = Nothing) _
        As (PrimaryBoundary As List(Of PointF), AllFaces As List(Of List(Of PointF)))

        Dim primaryFace As List(Of PointF) = Nothing
        Dim allFaces As New List(Of List(Of PointF))()
        Dim lines As List(Of LineEntity) = ExtractLinesFromEntities(entities, layerManager)

        If lines.Count < 3 Then Return (Nothing, allFaces)

        Dim splitLines As List(Of LineEntity) = SplitLinesAtIntersections(lines, 0.0001F)
        Dim verts As List(Of PointF) = BuildVertices(splitLines, tolerance)
        If verts.Count < 3 Then Return (Nothing, allFaces)

        Dim adj As List(Of List(Of Integer)) = BuildAdjacency(splitLines, verts, tolerance)
        Dim faceList As New List(Of List(Of PointF))
        Dim visitedEdges As New HashSet(Of (Integer, Integer))

        ' This is the same face walk and filter as in FindClosedBoundariesAtPoint. Every face is
        ' collected before any seed test.
        For i As Integer = 0 To verts.Count - 1
            For Each j As Integer In adj(i)
                If visitedEdges.Contains((i, j)) Then Continue For
                Dim face As List(Of PointF) = TraverseFace(verts, adj, i, j, visitedEdges)
                If face IsNot Nothing AndAlso face.Count >= 3 Then
                    Dim area As Single = CalculatePolygonArea(face)
                    If area > 0.0001F AndAlso Not IsDuplicateFace(faceList, face, area) Then
                        faceList.Add(face)
                    End If
                End If
            Next
        Next

        Dim candidateTraversalFaces As New List(Of List(Of PointF))()

        For Each face As List(Of PointF) In faceList
            If IsPointInPolygon(seedPoint, face) Then
                candidateTraversalFaces.Add(face)
            End If
        Next

        If candidateTraversalFaces.Count = 0 Then
            Return (Nothing, allFaces)
        End If

        ' Ordering by area and taking the first picks the smallest enclosing face. Its area is
        ' computed once and reused below.
        primaryFace = candidateTraversalFaces.OrderBy(Function(f) CalculatePolygonArea(f)).First()
        Dim primaryArea As Single = CalculatePolygonArea(primaryFace)

        For Each face As List(Of PointF) In faceList
            ' Is compares references, so only the chosen list is skipped here. Faces equal to it
            ' but stored as separate lists are left to the area test below.
            If face Is primaryFace Then
                Continue For
            End If

            Dim area As Single = CalculatePolygonArea(face)
            ' A face at least as large as the primary cannot lie inside it. The 0.001 floor here
            ' is stricter than the 0.0001 used when faces were collected.
            If area <= 0.001F OrElse area >= primaryArea Then Continue For
            If IsDuplicateFace(allFaces, face, area) Then Continue For
            ' A face that also covers the seed is another enclosure of the click, not an island.
            If IsPointInPolygon(seedPoint, face) Then Continue For

            ' One interior point inside the primary is a quick first filter. The vertex loop below
            ' then requires the whole outline to lie inside the primary or on its edge.
            Dim representativePoint As PointF = GetPolygonInteriorPoint(face)
            If Not IsPointInPolygon(representativePoint, primaryFace) Then
                Continue For
            End If

            Dim vertexCovered As Boolean = True
            For Each pt As PointF In face
                If Not IsPointInPolygon(pt, primaryFace) AndAlso
                   Not IsPointOnPolygonEdge(pt, primaryFace, Math.Max(tolerance, 0.01F)) Then
                    vertexCovered = False
                    Exit For
                End If
            Next

            If vertexCovered Then
                allFaces.Add(face)
            End If
        Next

        Return (primaryFace, allFaces)
    End Function

    ''' <summary>
    ''' 计算点击点处净面积：轮廓面积减去内部可选面域面积。
    ''' </summary>
    Public Shared Function CalculateNetAreaAtPoint(ByVal entities As List(Of Entity),
                                                  ByVal seedPoint As PointF,
                                                  Optional ByVal tolerance As Single = 0.01F,
                                                  Optional ByVal layerManager As LayerManager = Nothing) _
        As (OuterArea As Single, InnerArea As Single, NetArea As Single, OuterPolygon As List(Of PointF), InnerFaces As List(Of List(Of PointF)))

        ' Example: a 10 by 10 outline around the seed with one 2 by 3 island inside gives outer
        ' 100, inner 6 and net 94.
        Dim faces = FindAllFacesAtPoint(entities, seedPoint, tolerance, layerManager)
        If faces.PrimaryBoundary Is Nothing OrElse faces.PrimaryBoundary.Count < 3 Then
            Return (0F, 0F, 0F, Nothing, New List(Of List(Of PointF))())
        End If

        Dim outerArea As Single = CalculatePolygonArea(faces.PrimaryBoundary)
        Dim innerArea As Single = 0.0F

        If faces.AllFaces IsNot Nothing Then
            For Each innerFace In faces.AllFaces
                If innerFace IsNot Nothing AndAlso innerFace.Count >= 3 Then
                    innerArea += CalculatePolygonArea(innerFace)
                End If
            Next
        End If

        ' The result is clamped so the net area is never reported below zero.
        Dim netArea As Single = Math.Max(0.0F, outerArea - innerArea)
        Return (outerArea, innerArea, netArea, faces.PrimaryBoundary, faces.AllFaces)
    End Function

    ''' <summary>
    ''' 沿线段图走小面的标准算法：
    ''' - 对每条有向半边计算它在终点处转到的最左边的边，
    ''' - 即选择相对入边形成最小逆时针转角的下一条边，
    ''' - 沿该路径遍历，直到返回起始边，构成一个面。
    ''' </summary>
    Private Shared Function TraverseFace(ByVal verts As List(Of PointF),
                                        ByVal adj As List(Of List(Of Integer)),
                                        ByVal startVertex As Integer,
                                        ByVal nextVertex As Integer,
                                        ByVal visitedEdges As HashSet(Of (Integer, Integer))) As List(Of PointF)
        ' For each directed edge walked, face records the vertex the edge starts from, so the
        ' first point is the start vertex.
        Dim face As New List(Of PointF)
        Dim prevVertex As Integer = startVertex
        Dim currentVertex As Integer = nextVertex
        ' The walk is capped at ten steps per vertex, so one that never reaches a used edge stops
        ' and returns Nothing.
        Dim maxIter As Integer = verts.Count * 10

        While maxIter > 0
            maxIter -= 1
            ' 已经遍历到起始边，闭合成功
            If visitedEdges.Contains((prevVertex, currentVertex)) Then
                ' A closing is accepted only when the repeated edge leaves the start vertex and at
                ' least three points were collected. Reaching an edge that an earlier walk used
                ' abandons this walk instead.
                If prevVertex = startVertex AndAlso face.Count >= 3 Then
                    Return face
                End If
                Return Nothing
            End If

            ' The edge is marked before the next edge is chosen. If this walk later fails, its
            ' edges are still marked and are not walked again.
            visitedEdges.Add((prevVertex, currentVertex))
            face.Add(verts(prevVertex))

            ' angle points from the current vertex back toward prevVertex. Each candidate
            ' direction is measured counter-clockwise from it.
            Dim angle As Single = AngleOf(verts(currentVertex), verts(prevVertex))
            Dim bestAngle As Single = Single.MaxValue
            Dim bestNext As Integer = -1

            ' 从所有邻边中选出最左转角度最小的边
            For Each candidate As Integer In adj(currentVertex)
                Dim candidateAngle As Single = AngleOf(verts(currentVertex), verts(candidate))
                Dim relative As Single = NormalizeAngle(candidateAngle - angle)
                ' A relative angle near zero is the edge back to prevVertex, so that edge is never
                ' taken, and a vertex with no other edge ends the walk. Example: with the back
                ' direction at 180 degrees, a neighbour at 90 gives 270 and a neighbour at -90
                ' gives 90, so the -90 neighbour wins.
                If relative > 0.0001F AndAlso relative < bestAngle Then
                    bestAngle = relative
                    bestNext = candidate
                End If
            Next

            If bestNext = -1 Then
                Return Nothing
            End If

            prevVertex = currentVertex
            currentVertex = bestNext
        End While

        Return Nothing
    End Function

    ''' <summary>
    ''' Each line is cut wherever another line meets it, including touches at an endpoint, so that
    ''' every crossing becomes a graph vertex. Every pair of lines is tested, so the work grows with
    ''' the square of the line count.
    ''' </summary>
    Private Shared Function SplitLinesAtIntersections(ByVal lines As List(Of LineEntity), ByVal eps As Single) As List(Of LineEntity)
        Dim result As New List(Of LineEntity)()

        For i As Integer = 0 To lines.Count - 1
            Dim current As LineEntity = lines(i)
            ' The line's own endpoints seed the list, so the pieces still cover the whole line.
            Dim splitPoints As New List(Of PointF) From {current.StartPoint, current.EndPoint}

            For j As Integer = 0 To lines.Count - 1
                If i = j Then Continue For
                Dim other As LineEntity = lines(j)
                Dim intersect As PointF? = GetLineLineIntersection(current.StartPoint, current.EndPoint, other.StartPoint, other.EndPoint, eps)
                If intersect.HasValue Then
                    Dim duplicate As Boolean = False
                    For Each pt As PointF In splitPoints
                        ' A crossing within eps of a point already in the list is ignored, so
                        ' shared endpoints and repeated crossings add nothing.
                        If DistanceBetween(pt, intersect.Value) < eps Then
                            duplicate = True
                            Exit For
                        End If
                    Next
                    If Not duplicate Then
                        splitPoints.Add(intersect.Value)
                    End If
                End If
            Next

            ' All the split points lie on the line, so sorting them by distance from StartPoint
            ' orders them along it. Consecutive pairs then form the pieces.
            splitPoints.Sort(Function(p1, p2) DistanceBetween(current.StartPoint, p1).CompareTo(DistanceBetween(current.StartPoint, p2)))

            For k As Integer = 0 To splitPoints.Count - 2
                ' Pieces no longer than eps are dropped.
                If DistanceBetween(splitPoints(k), splitPoints(k + 1)) > eps Then
                    result.Add(New LineEntity(splitPoints(k), splitPoints(k + 1)))
                End If
            Next
        Next

        Return result

    End Function

    ''' <summary>
    ''' A point within tol of an existing vertex reuses that vertex; otherwise it becomes a new one.
    ''' The first point seen in a cluster keeps its position, and each check scans every vertex
    ''' found so far.
    ''' </summary>
    Private Shared Function BuildVertices(ByVal lines As List(Of LineEntity), ByVal tol As Single) As List(Of PointF)
        Dim verts As New List(Of PointF)()

        For Each line As LineEntity In lines
            If Not verts.Any(Function(p) DistanceBetween(p, line.StartPoint) < tol) Then
                verts.Add(line.StartPoint)
            End If
            If Not verts.Any(Function(p) DistanceBetween(p, line.EndPoint) < tol) Then
                verts.Add(line.EndPoint)
            End If
        Next

        Return verts

    End Function

    Private Shared Function BuildAdjacency(ByVal lines As List(Of LineEntity), ByVal verts As List(Of PointF), ByVal tol As Single) As List(Of List(Of Integer))
        Dim adj As New List(Of List(Of Integer))()
        For i As Integer = 0 To verts.Count - 1
            adj.Add(New List(Of Integer)())
        Next

        For Each line As LineEntity In lines
            ' Each endpoint maps to the first vertex within tol. Every endpoint has such a vertex,
            ' because BuildVertices applied the same test to these same lines.
            Dim a As Integer = verts.FindIndex(Function(p) DistanceBetween(p, line.StartPoint) < tol)
            Dim b As Integer = verts.FindIndex(Function(p) DistanceBetween(p, line.EndPoint) < tol)
            ' A segment whose two ends weld to the same vertex adds no edge, and a repeated
            ' segment adds its undirected edge only once.
            If a >= 0 AndAlso b >= 0 AndAlso a <> b Then
                If Not adj(a).Contains(b) Then adj(a).Add(b)
                If Not adj(b).Contains(a) Then adj(b).Add(a)
            End If
        Next

        Return adj

    End Function

    Private Shared Function GetLineLineIntersection(ByVal p1 As PointF, ByVal p2 As PointF, ByVal p3 As PointF, ByVal p4 As PointF, ByVal eps As Single) As PointF?
        Dim x1 As Single = p1.X, y1 As Single = p1.Y
        Dim x2 As Single = p2.X, y2 As Single = p2.Y
        Dim x3 As Single = p3.X, y3 As Single = p3.Y
        Dim x4 As Single = p4.X, y4 As Single = p4.Y

        ' This is the cross product of the two directions. Below eps the segments count as
        ' parallel, including collinear overlaps, and no point is returned.
        Dim denominator As Single = (x1 - x2) * (y3 - y4) - (y1 - y2) * (x3 - x4)
        If Math.Abs(denominator) < eps Then Return Nothing

        ' ua and ub are fractions along the first and second segment. For (0,0)-(2,0) against
        ' (1,-1)-(1,1), the denominator is 4, both fractions are 0.5, and the point is (1,0).
        Dim ua As Single = ((x1 - x3) * (y3 - y4) - (y1 - y3) * (x3 - x4)) / denominator
        Dim ub As Single = ((x1 - x3) * (y1 - y2) - (y1 - y3) * (x1 - x2)) / denominator

        ' The eps slack at both ends lets segments that only touch at an endpoint still count as
        ' meeting.
        If ua >= -eps AndAlso ua <= 1 + eps AndAlso ub >= -eps AndAlso ub <= 1 + eps Then
            Return New PointF(x1 + ua * (x2 - x1), y1 + ua * (y2 - y1))
        End If
        Return Nothing

    End Function

    ''' <summary>
    ''' Ray casting: each edge that crosses a horizontal ray running right from pt flips inside, so
    ''' an odd count means inside. Vertex order and orientation do not matter, and a point exactly
    ''' on an edge may come out either way.
    ''' </summary>
    Private Shared Function IsPointInPolygon(ByVal pt As PointF, ByVal poly As List(Of PointF)) As Boolean
        Dim inside As Boolean = False
        Dim j As Integer = poly.Count - 1
        For i As Integer = 0 To poly.Count - 1
            ' The first test requires the edge to straddle pt.Y, so the division below never has
            ' equal Y values.
            If (poly(i).Y > pt.Y) <> (poly(j).Y > pt.Y) AndAlso
               pt.X < (poly(j).X - poly(i).X) * (pt.Y - poly(i).Y) / (poly(j).Y - poly(i).Y) + poly(i).X Then
                inside = Not inside
            End If
            j = i
        Next

        Return inside

    End Function

    ''' <summary>
    ''' The shoelace sum is taken in Double and made absolute, so either winding gives the same
    ''' positive area and an empty list gives 0. For the unit square (0,0),(1,0),(1,1),(0,1) the sum
    ''' is -2, which halves to 1 after Abs.
    ''' </summary>
    Public Shared Function CalculatePolygonArea(ByVal poly As List(Of PointF)) As Single
        Dim area As Double = 0.0
        Dim j As Integer = poly.Count - 1
        For i As Integer = 0 To poly.Count - 1
            area += (CDbl(poly(j).X) + poly(i).X) * (CDbl(poly(j).Y) - poly(i).Y)
            j = i
        Next
        Return CSng(Math.Abs(area / 2.0))

    End Function

    ''' <summary>
    ''' Atan2 gives the direction from fromPt to toPt, converted here to degrees between -180 and
    ''' 180.
    ''' </summary>
    Private Shared Function AngleOf(ByVal fromPt As PointF, ByVal toPt As PointF) As Single
        Return CSng(Math.Atan2(toPt.Y - fromPt.Y, toPt.X - fromPt.X) * 180.0 / Math.PI)

    End Function

    Private Shared Function NormalizeAngle(ByVal a As Single) As Single
        ' Mod on a Single keeps the sign of a, so negative results are shifted up into [0, 360):
        ' -270 becomes 90.
        a = a Mod 360
        If a < 0 Then a += 360
        Return a

    End Function

    Private Shared Function DistanceBetween(ByVal p1 As PointF, ByVal p2 As PointF) As Single
        Dim dx As Single = p2.X - p1.X
        Dim dy As Single = p2.Y - p1.Y
        Return CSng(Math.Sqrt(dx * dx + dy * dy))

    End Function

    ''' <summary>
    ''' Two faces count as the same when their areas differ by less than 0.001 and their interior
    ''' points lie within 0.01. Vertex lists are not compared, so the same region found from another
    ''' start or in the other direction still matches.
    ''' </summary>
    Private Shared Function IsDuplicateFace(ByVal faceList As List(Of List(Of PointF)), ByVal candidate As List(Of PointF), ByVal candidateArea As Single) As Boolean
        Dim candidatePoint As PointF = GetPolygonInteriorPoint(candidate)
        For Each face As List(Of PointF) In faceList
            Dim area As Single = CalculatePolygonArea(face)
            If Math.Abs(area - candidateArea) < 0.001F Then
                Dim point As PointF = GetPolygonInteriorPoint(face)
                If DistanceBetween(point, candidatePoint) < 0.01F Then
                    Return True
                End If
            End If
        Next

        Return False

    End Function

    ''' <summary>
    ''' Returns the vertex average if the ring contains it. Otherwise it tries the centroids of fan
    ''' triangles from vertex 0 in turn, and falls back to the average. An empty list gives
    ''' PointF.Empty, and fewer than three points gives the first point.
    ''' </summary>
    Private Shared Function GetPolygonInteriorPoint(ByVal poly As List(Of PointF)) As PointF
        If poly Is Nothing OrElse poly.Count = 0 Then Return PointF.Empty
        If poly.Count < 3 Then Return poly(0)

        Dim sumX As Double = 0.0R
        Dim sumY As Double = 0.0R
        For Each pt In poly
            sumX += pt.X
            sumY += pt.Y
        Next

        Dim center As PointF = New PointF(CSng(sumX / poly.Count), CSng(sumY / poly.Count))
        If IsPointInPolygon(center, poly) Then Return center

        ' The average can fall outside a concave ring. Then triangles (0, i, i+1) are tried in
        ' turn, and the first centroid inside is used.
        For i As Integer = 1 To poly.Count - 2
            Dim candidate As PointF = New PointF((poly(0).X + poly(i).X + poly(i + 1).X) / 3.0F,
                                                 (poly(0).Y + poly(i).Y + poly(i + 1).Y) / 3.0F)
            If IsPointInPolygon(candidate, poly) Then Return candidate
        Next

        Return center
    End Function

    ''' <summary>
    ''' Every edge is checked, including the closing edge from the last vertex to the first, by
    ''' measuring the distance to the nearest point on it.
    ''' </summary>
    Private Shared Function IsPointOnPolygonEdge(ByVal pt As PointF, ByVal poly As List(Of PointF), ByVal eps As Single) As Boolean
        If poly Is Nothing OrElse poly.Count < 2 Then Return False

        For i As Integer = 0 To poly.Count - 1
            Dim a As PointF = poly(i)
            Dim b As PointF = poly((i + 1) Mod poly.Count)
            Dim nearest As PointF = GetNearestPointOnSegment(pt, a, b)
            If DistanceBetween(pt, nearest) <= eps Then
                Return True
            End If
        Next

        Return False
    End Function

    Private Shared Function GetNearestPointOnSegment(ByVal point As PointF, ByVal p1 As PointF, ByVal p2 As PointF) As PointF
        Dim dx As Single = p2.X - p1.X
        Dim dy As Single = p2.Y - p1.Y
        Dim len2 As Single = dx * dx + dy * dy
        ' A segment of near-zero length is treated as its start point, which avoids dividing by
        ' len2.
        If len2 < 1.0E-6F Then Return p1
        ' t is the projection of point onto the segment as a fraction of its length. Clamping t to
        ' 0..1 keeps the result on the segment, so beyond either end the nearer endpoint is
        ' returned.
        Dim t As Single = ((point.X - p1.X) * dx + (point.Y - p1.Y) * dy) / len2
        t = Math.Max(0.0F, Math.Min(1.0F, t))
        Return New PointF(p1.X + t * dx, p1.Y + t * dy)
    End Function

End Class
