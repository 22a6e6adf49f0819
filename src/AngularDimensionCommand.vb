''' <summary>
''' Runs an interactive three-click angular dimension command that the host drives by forwarding key
''' and mouse input and answers through events. The first two clicks each pick an edge, which is
''' either a real LineEntity or a segment of a polygon or polyline. The command rejects a pick on
''' the same segment or on a parallel edge, then stores the intersection of the two infinite lines
''' as the vertex. In the last stage, mouse moves rebuild a preview whose arc radius follows the
''' cursor. The final click emits the finished AngularDimensionEntity and deactivates the command.
''' All progress lives in _stage, the two edges and _vertex, and OnMouseDown is the only place that
''' advances them.
''' </summary>
Public Class AngularDimensionCommand

    Public Event StatusMessageRequested(message As String)
    Public Event InvalidateRequested()
    Public Event PreviewUpdated(previewEntity As Entity, isVisible As Boolean)
    Public Event DimensionCompleted(dimEntity As AngularDimensionEntity)
    Public Event CommandCancelled(message As String)

    Public Property IsCommandActive As Boolean = False

    ''' <summary>
    ''' 0 waits for the first edge, 1 for the second, and 2 for arc placement; ResetState returns it
    ''' to 0.
    ''' </summary>
    Private _stage As Integer = 0

    ''' <summary>
    ''' These can be entities from the drawing or LineEntity objects built on the fly from polygon
    ''' or polyline segments that belong to no drawing.
    ''' </summary>
    Private _line1 As LineEntity = Nothing
    Private _line2 As LineEntity = Nothing

    ''' <summary>
    ''' Click positions at which each edge was picked; ResetState clears them.
    ''' </summary>
    Private _pick1 As PointF = PointF.Empty
    Private _pick2 As PointF = PointF.Empty
    ''' <summary>
    ''' Intersection of the infinite lines through both edges, set in stage 1; it may lie outside
    ''' both segments.
    ''' </summary>
    Private _vertex As PointF = PointF.Empty

    Public ReadOnly Property Stage As Integer
        Get
            Return _stage
        End Get
    End Property

    ''' <summary>
    ''' Any stale preview is cleared before the first prompt, so a restart never shows leftovers
    ''' from an earlier run.
    ''' </summary>
    Public Sub Start()
        ResetState()
        IsCommandActive = True
        _stage = 0
        RaiseEvent PreviewUpdated(Nothing, False)
        RaiseEvent StatusMessageRequested("Açı Ölçer [1/3] - İlk çizgi, çokgen veya polyline kenarını seçin")
        RaiseEvent InvalidateRequested()
    End Sub

    ''' <summary>
    ''' Returns early when inactive, so a stray Escape raises no events; state is reset and
    ''' deactivated before handlers run, so they see an idle command.
    ''' </summary>
    Public Sub Cancel()
        If Not IsCommandActive Then Return

        Dim msg As String = "Açı Ölçer komutu iptal edildi"
        ResetState()
        IsCommandActive = False

        RaiseEvent PreviewUpdated(Nothing, False)
        RaiseEvent StatusMessageRequested(msg)
        RaiseEvent CommandCancelled(msg)
        RaiseEvent InvalidateRequested()
    End Sub

    ''' <summary>
    ''' IsCommandActive is left alone; callers decide whether the command stays active.
    ''' </summary>
    Public Sub ResetState()
        _stage = 0
        _line1 = Nothing
        _line2 = Nothing
        _pick1 = PointF.Empty
        _pick2 = PointF.Empty
        _vertex = PointF.Empty
    End Sub

    ''' <summary>
    ''' Returns True only when Escape was consumed by cancelling; every other key goes back to the
    ''' host.
    ''' </summary>
    Public Function OnKeyDown(keyData As Keys) As Boolean
        If Not IsCommandActive Then Return False

        If keyData = Keys.Escape Then
            Cancel()
            Return True
        End If

        Return False
    End Function

    Public Function OnMouseMove(worldPt As PointF, activeLayerName As String) As Boolean
        If Not IsCommandActive Then Return False

        ' In stage 2 the move counts as handled even if no preview could be built.
        If _stage = 2 Then
            Dim preview As AngularDimensionEntity = BuildDimension(worldPt, activeLayerName, True, worldPt)
            If preview IsNot Nothing Then
                RaiseEvent PreviewUpdated(preview, True)
                RaiseEvent InvalidateRequested()
            End If
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Every click while active returns True, even a rejected pick, so the host should not apply
    ''' its own selection to it.
    ''' </summary>
    Public Function OnMouseDown(
        worldPt As PointF,
        entities As IEnumerable(Of Entity),
        layerManager As LayerManager,
        viewportScale As Single,
        activeLayerName As String) As Boolean

        If Not IsCommandActive Then Return False

        If _stage = 0 Then
            Dim line As LineEntity = FindAngularEdgeLineAtPoint(worldPt, entities, layerManager, viewportScale)
            If line Is Nothing Then
                RaiseEvent StatusMessageRequested("Açı Ölçer [1/3] - Geçerli bir çizgi, çokgen veya polyline kenarına tıklayın")
                Return True
            End If

            _line1 = line
            _pick1 = worldPt
            _stage = 1

            RaiseEvent StatusMessageRequested("Açı Ölçer [2/3] - İkinci kenarı seçin")
            RaiseEvent InvalidateRequested()
            Return True
        End If

        If _stage = 1 Then
            Dim line2 As LineEntity = FindAngularEdgeLineAtPoint(worldPt, entities, layerManager, viewportScale)
            If line2 Is Nothing Then
                RaiseEvent StatusMessageRequested("Açı Ölçer [2/3] - İkinci kenara tıklayın")
                Return True
            End If

            ' A segment taken from a polygon is a new object on each pick, so coordinates are
            ' compared, not only references.
            If IsSameEdgeSegment(_line1, line2) Then
                RaiseEvent StatusMessageRequested("Açı Ölçer [2/3] - İlk kenardan farklı bir kenar seçin")
                Return True
            End If

            ' For example, edges (0,0)-(10,0) and (12,2)-(12,10) give the vertex (12,0), although
            ' neither segment contains it.
            Dim intersection As PointF? = GetInfiniteLineIntersection(_line1.StartPoint, _line1.EndPoint, line2.StartPoint, line2.EndPoint)
            If Not intersection.HasValue Then
                RaiseEvent StatusMessageRequested("Açı Ölçer - Seçilen kenarlar paralel, kesişim yok")
                Return True
            End If

            _line2 = line2
            _pick2 = worldPt
            _vertex = intersection.Value
            _stage = 2

            ' The first preview uses the second click, so its radius equals the distance from the
            ' vertex to that click.
            Dim previewDim As AngularDimensionEntity = BuildDimension(worldPt, activeLayerName, True, worldPt)
            RaiseEvent PreviewUpdated(previewDim, True)
            RaiseEvent StatusMessageRequested("Açı Ölçer [3/3] - Açı yazısının ve yayın yerini gösterip tıklayın")
            RaiseEvent InvalidateRequested()
            Return True
        End If

        If _stage = 2 Then
            ' Built before ResetState, because BuildDimension reads _line1, _line2 and _vertex,
            ' which the reset clears.
            Dim [dim] As AngularDimensionEntity = BuildDimension(worldPt, activeLayerName, False, worldPt)
            ResetState()
            IsCommandActive = False

            If [dim] IsNot Nothing Then
                RaiseEvent DimensionCompleted([dim])
                RaiseEvent StatusMessageRequested(String.Format("Açı Ölçer eklendi ({0:0.#}°)", [dim].GetMeasuredAngleDeg()))
            End If

            RaiseEvent PreviewUpdated(Nothing, False)
            RaiseEvent InvalidateRequested()
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' The radius is the distance from the vertex to targetPt; for example, vertex (0,0) and target
    ''' (3,4) give radius 5. Each arm uses the edge endpoint farther from the vertex. textPos is
    ''' applied only to the final entity, so previews keep the entity's own text placement.
    ''' </summary>
    Private Function BuildDimension(
        targetPt As PointF,
        activeLayerName As String,
        isPreview As Boolean,
        Optional textPos As PointF? = Nothing) As AngularDimensionEntity

        If _line1 Is Nothing OrElse _line2 Is Nothing Then Return Nothing

        Dim vertex As PointF = _vertex
        Dim dx As Double = targetPt.X - vertex.X
        Dim dy As Double = targetPt.Y - vertex.Y
        Dim radius As Single = CSng(Math.Sqrt(dx * dx + dy * dy))
        ' Keeps the arc from collapsing when the cursor sits on the vertex.
        If radius < 0.05F Then radius = 0.05F

        Dim p1 As PointF = PickFartherEndPoint(vertex, _line1.StartPoint, _line1.EndPoint)
        Dim p2 As PointF = PickFartherEndPoint(vertex, _line2.StartPoint, _line2.EndPoint)

        Dim [dim] As New AngularDimensionEntity(vertex, p1, p2, radius) With {
            .IsPreview = isPreview,
            .Layer = If(Not String.IsNullOrEmpty(activeLayerName), activeLayerName, _line1.Layer)
        }

        ' If the style manager or its active style is missing, the entity keeps its default style
        ' name.
        If DimensionStyleManager.Instance?.ActiveStyle IsNot Nothing Then
            [dim].DimensionStyleName = DimensionStyleManager.Instance.ActiveStyle.Name
        End If

        If textPos.HasValue AndAlso Not isPreview Then
            [dim].SetTextPosition(textPos.Value)
        End If

        Return [dim]
    End Function

    ''' <summary>
    ''' A real LineEntity within tolerance always wins, even if a polygon or polyline edge is
    ''' nearer. The pick tolerance is 8 screen units converted to world units; at scale 2 that is 4
    ''' world units.
    ''' </summary>
    Private Function FindAngularEdgeLineAtPoint(
        worldPt As PointF,
        entities As IEnumerable(Of Entity),
        layerManager As LayerManager,
        viewportScale As Single) As LineEntity

        Dim lineHit As LineEntity = FindLineAtPoint(worldPt, entities, layerManager, viewportScale)
        If lineHit IsNot Nothing Then Return lineHit
        If entities Is Nothing Then Return Nothing

        ' Clamping and Abs keep the division finite for zero or negative scales.
        Dim scale As Double = Math.Max(0.0001, Math.Abs(viewportScale))
        Dim hitRadiusWorld As Double = 8.0 / scale
        Dim bestDist As Double = Double.MaxValue
        Dim bestLine As LineEntity = Nothing

        For Each ent As Entity In entities
            If ent Is Nothing OrElse Not ent.IsVisible Then Continue For
            If layerManager IsNot Nothing AndAlso Not layerManager.CanDrawEntity(ent) Then Continue For

            Dim vertices As List(Of PointF) = Nothing
            Dim isClosed As Boolean = False

            If TypeOf ent Is PolygonEntity Then
                vertices = DirectCast(ent, PolygonEntity).GetVertices()
                isClosed = True
            ElseIf TypeOf ent Is PolylineEntity Then
                Dim poly As PolylineEntity = DirectCast(ent, PolylineEntity)
                vertices = poly.Points
                isClosed = poly.IsClosed
            End If

            If vertices Is Nothing OrElse vertices.Count < 2 Then Continue For

            ' Closed shapes add the wrap-around segment; with 4 vertices, i = 3 pairs vertex 3
            ' with vertex 0, while an open polyline gets 3 segments.
            Dim segCount As Integer = If(isClosed, vertices.Count, vertices.Count - 1)
            For i As Integer = 0 To segCount - 1
                Dim segStart As PointF = vertices(i)
                Dim segEnd As PointF = vertices(CInt((i + 1) Mod vertices.Count))

                Dim dist As Double = DistancePointToSegment(worldPt, segStart, segEnd)
                If dist <= hitRadiusWorld AndAlso dist < bestDist Then
                    bestDist = dist
                    ' The new line copies the source entity's layer, colour and line style, so the
                    ' dimension can inherit the layer.
                    bestLine = New LineEntity(segStart, segEnd) With {
                        .Layer = ent.Layer,
                        .Color = ent.Color,
                        .LineType = ent.LineType,
                        .LineWeight = ent.LineWeight,
                        .LineWeightIsByLayer = ent.LineWeightIsByLayer
                    }
                End If
            Next
        Next

        Return bestLine
    End Function

    ''' <summary>
    ''' Returns the nearest LineEntity instance within the tolerance, or Nothing; other entity types
    ''' are ignored.
    ''' </summary>
    Private Function FindLineAtPoint(
        worldPt As PointF,
        entities As IEnumerable(Of Entity),
        layerManager As LayerManager,
        viewportScale As Single) As LineEntity

        If entities Is Nothing Then Return Nothing

        Dim scale As Double = Math.Max(0.0001, Math.Abs(viewportScale))
        Dim hitRadiusWorld As Double = 8.0 / scale
        Dim bestDist As Double = Double.MaxValue
        Dim bestLine As LineEntity = Nothing

        For Each ent As Entity In entities
            If ent Is Nothing OrElse Not ent.IsVisible Then Continue For
            If layerManager IsNot Nothing AndAlso Not layerManager.CanDrawEntity(ent) Then Continue For

            If TypeOf ent Is LineEntity Then
                Dim line As LineEntity = DirectCast(ent, LineEntity)
                Dim d As Double = DistancePointToSegment(worldPt, line.StartPoint, line.EndPoint)
                If d <= hitRadiusWorld AndAlso d < bestDist Then
                    bestDist = d
                    bestLine = line
                End If
            End If
        Next

        Return bestLine
    End Function

    ''' <summary>
    ''' Uses the determinant form of two-line intersection. A near-zero denominator, from parallel
    ''' or coincident lines or a zero-length edge, yields Nothing.
    ''' </summary>
    Private Function GetInfiniteLineIntersection(p1 As PointF, p2 As PointF, p3 As PointF, p4 As PointF) As PointF?
        Dim x1 As Double = p1.X
        Dim y1 As Double = p1.Y
        Dim x2 As Double = p2.X
        Dim y2 As Double = p2.Y
        Dim x3 As Double = p3.X
        Dim y3 As Double = p3.Y
        Dim x4 As Double = p4.X
        Dim y4 As Double = p4.Y

        Dim den As Double = (x1 - x2) * (y3 - y4) - (y1 - y2) * (x3 - x4)
        If Math.Abs(den) < 0.0000001 Then Return Nothing

        Dim px As Double = ((x1 * y2 - y1 * x2) * (x3 - x4) - (x1 - x2) * (x3 * y4 - y3 * x4)) / den
        Dim py As Double = ((x1 * y2 - y1 * x2) * (y3 - y4) - (y1 - y2) * (x3 * y4 - y3 * x4)) / den

        Return New PointF(CSng(px), CSng(py))
    End Function

    ''' <summary>
    ''' On equal distances the first point is returned.
    ''' </summary>
    Private Function PickFartherEndPoint(vertex As PointF, p1 As PointF, p2 As PointF) As PointF
        Dim dx1 As Double = p1.X - vertex.X
        Dim dy1 As Double = p1.Y - vertex.Y
        Dim dx2 As Double = p2.X - vertex.X
        Dim dy2 As Double = p2.Y - vertex.Y

        Dim d1 As Double = Math.Sqrt(dx1 * dx1 + dy1 * dy1)
        Dim d2 As Double = Math.Sqrt(dx2 * dx2 + dy2 * dy2)

        Return If(d1 >= d2, p1, p2)
    End Function

    ''' <summary>
    ''' Matches the same object, or endpoints within 0.0001 in either orientation, so a reversed
    ''' copy of an edge also counts as the same.
    ''' </summary>
    Private Function IsSameEdgeSegment(a As LineEntity, b As LineEntity) As Boolean
        If a Is Nothing OrElse b Is Nothing Then Return False
        If a Is b Then Return True

        Dim tol As Single = 0.0001F
        Dim sameDirection As Boolean =
            Math.Abs(a.StartPoint.X - b.StartPoint.X) < tol AndAlso
            Math.Abs(a.StartPoint.Y - b.StartPoint.Y) < tol AndAlso
            Math.Abs(a.EndPoint.X - b.EndPoint.X) < tol AndAlso
            Math.Abs(a.EndPoint.Y - b.EndPoint.Y) < tol

        Dim oppositeDirection As Boolean =
            Math.Abs(a.StartPoint.X - b.EndPoint.X) < tol AndAlso
            Math.Abs(a.StartPoint.Y - b.EndPoint.Y) < tol AndAlso
            Math.Abs(a.EndPoint.X - b.StartPoint.X) < tol AndAlso
            Math.Abs(a.EndPoint.Y - b.StartPoint.Y) < tol

        Return sameDirection OrElse oppositeDirection
    End Function

    ''' <summary>
    ''' Projects pt onto the segment and clamps the parameter to [0,1]; for a = (0,0), b = (10,0)
    ''' and pt = (15,3), t = 1.5 clamps to 1 and the distance is sqrt(25 + 9) ≈ 5.83.
    ''' </summary>
    Private Function DistancePointToSegment(pt As PointF, a As PointF, b As PointF) As Double
        Dim dx As Double = b.X - a.X
        Dim dy As Double = b.Y - a.Y
        Dim px As Double = pt.X - a.X
        Dim py As Double = pt.Y - a.Y

        Dim lenSq As Double = dx * dx + dy * dy
        ' A degenerate segment is treated as the point a.
        If lenSq < 0.00000001 Then
            Return Math.Sqrt(px * px + py * py)
        End If

        Dim t As Double = (px * dx + py * dy) / lenSq
        t = Math.Max(0.0, Math.Min(1.0, t))

        Dim projX As Double = a.X + t * dx
        Dim projY As Double = a.Y + t * dy
        Dim ex As Double = pt.X - projX
        Dim ey As Double = pt.Y - projY

        Return Math.Sqrt(ex * ex + ey * ey)
    End Function

End Class
