''' <summary>
''' Represents an inserted block entity.
''' Inherits placement support from BlockReference.
''' </summary>
Public Class BlockEntity
    Inherits BlockReference

    ''' <summary>
    ''' Cached entities from inline block definition (BLOCK...ENDBLK within tables).
    ''' Stored directly in the file when block entity has no corresponding BlockDefinition.
    ''' </summary>
    Public Property Entities As List(Of Entity)

    ''' <summary>Block base point taken from the inline BLOCK definition point (group 10/20). (0,0) for standard blocks.</summary>
    Public Property BlockBasePoint As New PointF(0, 0)

    ''' <summary>
    ''' Cached snapshot of the most recently resolved fallback block entities.
    ''' Backing store for <see cref="GetOrBuildFallbackEntities"/>.
    ''' </summary>
    Private _cachedFallbackEntities As List(Of Entity) = Nothing
    ''' <summary>
    ''' Cache key for <see cref="_cachedFallbackEntities"/>; combines block name and insertion
    ''' point so the cached snapshot is returned only when nothing else is changed.
    ''' </summary>
    Private _cachedFallbackKey As String = Nothing

    ''' <summary>
    ''' Creates a new inserted block entity.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        ' Starts empty rather than Nothing, so Clone can set Capacity directly and every other
        ' path falls back to BlockManager until entities are added.
        Me.Entities = New List(Of Entity)()
    End Sub

    ''' <summary>
    ''' Invalidates cached block entities and bounds.
    ''' Must be called whenever the entity's geometry changes (move, rotate, scale)
    ''' so the next <see cref="Draw"/> call re-resolves from BlockManager.
    ''' </summary>
    Public Sub InvalidateBlockCache()
        ' The cache key holds only block name and insertion point, so a scale or rotation change
        ' would still hit the old snapshot unless this is called.
        _cachedFallbackEntities = Nothing
        _cachedFallbackKey = Nothing
        InvalidateBoundsCache()
    End Sub

    ''' <summary>Draws the block contents through BlockReference placement.</summary>
    Public Overrides Sub Draw(g As Graphics, layerManager As LayerManager)
        If Not ShouldDraw(layerManager) Then Return
        ' Block-level culling: skip immediately off-screen blocks without expanding nested entities.
        Dim cachedBbox = GetCachedBoundingBox()
        ' An empty box skips culling and draws everything.
        If Not cachedBbox.IsEmpty Then
            Dim s1 = WorldToScreen(New PointF(cachedBbox.Left, cachedBbox.Top))
            Dim s2 = WorldToScreen(New PointF(cachedBbox.Right, cachedBbox.Bottom))
            ' Sorting the corners keeps the overlap test right whichever way WorldToScreen orients
            ' the axes.
            Dim sx1 = Math.Min(s1.X, s2.X), sx2 = Math.Max(s1.X, s2.X)
            Dim sy1 = Math.Min(s1.Y, s2.Y), sy2 = Math.Max(s1.Y, s2.Y)
            Dim vr = g.VisibleClipBounds
            ' The whole block lies outside the visible clip area.
            If sx2 < vr.Left OrElse sx1 > vr.Right OrElse sy2 < vr.Top OrElse sy1 > vr.Bottom Then Return
            ' Blocks under 0.75 pixel in both directions are skipped, but a selected block is
            ' still drawn.
            If Not IsSelected AndAlso (sx2 - sx1) < 0.75F AndAlso (sy2 - sy1) < 0.75F Then Return
        End If

        ' Entities held directly by this instance.
        If Entities IsNot Nothing AndAlso Entities.Count > 0 Then
            For Each ent In Entities
                If ent IsNot Nothing Then ent.Draw(g, layerManager)
            Next
            ' Inline entities take precedence; the BlockManager definition is never drawn on top
            ' of them.
            Return
        End If

        ' Fallback to the block definition registered in BlockManager; the cloned snapshot
        ' is cached on this instance so the clone cost is paid only once.
        ' InvalidateBlockCache() resets it when geometry changes.
        Dim fallback = GetOrBuildFallbackEntities()
        If fallback IsNot Nothing Then
            For Each ent In fallback
                If ent IsNot Nothing Then ent.Draw(g, layerManager)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Resolves the fallback block entities for this BlockEntity in world coordinates,
    ''' using an instance-level cache that is reused while the block name and insertion
    ''' point stay the same.
    ''' </summary>
    Private Function GetOrBuildFallbackEntities() As List(Of Entity)
        ' Example: block "DOOR" at (10, 5) gives key "DOOR|10|5". Scale and rotation are not part
        ' of the key.
        Dim fallbackKey As String = $"{BlockName}|{InsertionPoint.X}|{InsertionPoint.Y}"
        If _cachedFallbackEntities IsNot Nothing AndAlso _cachedFallbackKey = fallbackKey Then
            Return _cachedFallbackEntities
        End If

        ' Resolve the block definition; returns Nothing if the block is unknown or has no entity list.
        Dim blockDef = BlockManager.GetBlock(BlockName)
        ' Nothing is cached on this path, so every call repeats the lookup until the block is
        ' registered.
        If blockDef Is Nothing OrElse blockDef.Entities Is Nothing Then Return Nothing

        Dim built = New List(Of Entity)(blockDef.Entities.Count)
        ' Each clone is moved so the base point sits at the origin, then scaled, rotated and
        ' placed at the insertion point, as Explode does.
        Dim blkOffset As New PointF(-blockDef.BasePoint.X, -blockDef.BasePoint.Y)
        Dim sx As Single = If(Math.Abs(ScaleX) < 0.0001F, 1.0F, ScaleX)
        Dim sy As Single = If(Math.Abs(ScaleY) < 0.0001F, 1.0F, ScaleY)
        Dim uniformScale As Single = Math.Max(Math.Abs(sx), Math.Abs(sy))
        Dim angleRad As Double = Rotation * Math.PI / 180.0
        Dim cosA As Single = CSng(Math.Cos(angleRad))
        Dim sinA As Single = CSng(Math.Sin(angleRad))
        For Each ent In blockDef.Entities
            If ent Is Nothing Then Continue For
            ' The definition's entities are shared, so only clones are moved.
            Dim clone = ent.Clone()
            OffsetClonedEntity(clone, blkOffset)
            ApplyBlockTransformToClonedEntity(clone, sx, sy, cosA, sinA, uniformScale)
            built.Add(clone)
        Next
        _cachedFallbackEntities = built
        _cachedFallbackKey = fallbackKey
        Return _cachedFallbackEntities
    End Function

    ''' <summary>Computes the transformed content bounds for this block instance.</summary>
    Protected Overrides Function ComputeBoundingBox() As RectangleF
        Dim hasEntities As Boolean = Entities IsNot Nothing AndAlso Entities.Count > 0
        Dim entList = Entities
        Dim blkOffset = PointF.Empty
        ' The offset stays zero: inline entities are in world coordinates and the fallback
        ' path uses the placed clones built for Draw.
        If Not hasEntities Then
            ' Fallback for entities without BlockManager registration.
            Dim bd = BlockManager.GetBlock(BlockName)
            If bd IsNot Nothing AndAlso bd.Entities IsNot Nothing AndAlso bd.Entities.Count > 0 Then
                ' The placed clones already carry the insertion, scale and rotation.
                entList = GetOrBuildFallbackEntities()
            End If
        End If
        ' An empty result makes Draw skip its culling test.
        If entList Is Nothing OrElse entList.Count = 0 Then Return RectangleF.Empty
        Dim inf As Single = Single.MaxValue
        Dim minXWorld As Single = inf, minYWorld As Single = inf
        Dim maxXWorld As Single = Single.MinValue, maxYWorld As Single = Single.MinValue
        Dim hasBounds As Boolean = False
        For Each ent In entList
            If ent Is Nothing Then Continue For
            Dim entBbox = ent.GetCachedBoundingBox()
            ' Children with no box add nothing; a zero-width or zero-height box still counts.
            If entBbox.Equals(RectangleF.Empty) Then Continue For
            ' Translate entity bbox from block-local world coords to world coords.
            Dim worldLeft = entBbox.Left + blkOffset.X
            Dim worldTop = entBbox.Top + blkOffset.Y
            Dim worldRight = entBbox.Right + blkOffset.X
            Dim worldBottom = entBbox.Bottom + blkOffset.Y
            If worldLeft < minXWorld Then minXWorld = worldLeft
            If worldTop < minYWorld Then minYWorld = worldTop
            If worldRight > maxXWorld Then maxXWorld = worldRight
            If worldBottom > maxYWorld Then maxYWorld = worldBottom
            hasBounds = True
        Next
        ' When every child box is empty, a 1 x 1 box centred on the insertion point is returned so
        ' the instance keeps a hit area. Example: insertion (10, 5) gives (9.5, 4.5, 1, 1).
        If Not hasBounds Then Return New RectangleF(InsertionPoint.X - 0.5F, InsertionPoint.Y - 0.5F, 1F, 1F)
        Return New RectangleF(minXWorld, minYWorld, maxXWorld - minXWorld, maxYWorld - minYWorld)
    End Function

    ''' <summary>Returns snap points derived from contained entities.</summary>
    Public Overrides Function GetSnapPoints() As List(Of PointF)
        Dim snaps = New List(Of PointF)()
        ' Always include the insertion point as a snap point (OSNAP Node).
        snaps.Add(InsertionPoint)
        ' Expose nested entity snap points (OSNAP Endpoint/Midpoint/Intersection).
        ' Without entities on this instance, fall back to the same lazily-built
        ' entity list used by Draw.
        Dim snapEntList = If(Entities IsNot Nothing AndAlso Entities.Count > 0, Entities, GetOrBuildFallbackEntities())
        If snapEntList IsNot Nothing Then
            For Each ent In snapEntList
                If ent Is Nothing Then Continue For
                Dim pts = ent.GetSnapPoints()
                If pts IsNot Nothing Then snaps.AddRange(pts)
            Next
        End If
        Return snaps
    End Function

    ''' <summary>Creates a deep copy of the block instance, including nested entities.</summary>
    Public Overrides Function Clone() As Entity
        ' Only inline entities are copied. The fallback cache is not, so the copy rebuilds it on
        ' first use.
        Dim cloned As New BlockEntity() With {
            .BlockName = Me.BlockName,
            .InsertionPoint = Me.InsertionPoint,
            .ScaleX = Me.ScaleX,
            .ScaleY = Me.ScaleY,
            .Rotation = Me.Rotation,
            .Layer = Me.Layer,
            .Color = Me.Color,
            .LineType = Me.LineType,
            .LineWeight = Me.LineWeight,
            .LineWeightIsByLayer = Me.LineWeightIsByLayer,
            .IsVisible = Me.IsVisible,
            .IsSelected = Me.IsSelected,
            .BlockBasePoint = Me.BlockBasePoint
        }
        If Me.Entities IsNot Nothing Then
            cloned.Entities.Capacity = Me.Entities.Count
            For Each ent In Me.Entities
                If ent IsNot Nothing Then
                    Dim clonedEnt = ent.Clone()
                    ' Nothing entries and failed clones are dropped, so the copy may hold fewer
                    ' entities than the source.
                    If clonedEnt IsNot Nothing Then cloned.Entities.Add(clonedEnt)
                End If
            Next
        End If
        Return cloned
    End Function

    ''' <summary>Moves one cloned nested entity by the supplied world offset.</summary>
    Private Sub OffsetClonedEntity(ent As Entity, offset As PointF)
        ' Mutates the entity in place, so callers pass clones only. Unlisted types are not moved
        ' but still get their bounds cache cleared.
        If ent Is Nothing Then Return
        If TypeOf ent Is LineEntity Then
            Dim l = DirectCast(ent, LineEntity)
            l.StartPoint = New PointF(l.StartPoint.X + offset.X, l.StartPoint.Y + offset.Y)
            l.EndPoint = New PointF(l.EndPoint.X + offset.X, l.EndPoint.Y + offset.Y)
        ElseIf TypeOf ent Is CircleEntity Then
            Dim c = DirectCast(ent, CircleEntity)
            c.CenterPoint = New PointF(c.CenterPoint.X + offset.X, c.CenterPoint.Y + offset.Y)
        ElseIf TypeOf ent Is RectangleEntity Then
            Dim r = DirectCast(ent, RectangleEntity)
            r.WorldRect = New RectangleF(r.WorldRect.X + offset.X, r.WorldRect.Y + offset.Y, r.WorldRect.Width, r.WorldRect.Height)
        ElseIf TypeOf ent Is PolylineEntity Then
            Dim p = DirectCast(ent, PolylineEntity)
            For i As Integer = 0 To p.Points.Count - 1
                p.Points(i) = New PointF(p.Points(i).X + offset.X, p.Points(i).Y + offset.Y)
            Next
        ElseIf TypeOf ent Is MultilineEntity Then
            Dim m = DirectCast(ent, MultilineEntity)
            For i As Integer = 0 To m.Points.Count - 1
                m.Points(i) = New PointF(m.Points(i).X + offset.X, m.Points(i).Y + offset.Y)
            Next
        ElseIf TypeOf ent Is TextEntity Then
            Dim txt = DirectCast(ent, TextEntity)
            txt.Position = New PointF(txt.Position.X + offset.X, txt.Position.Y + offset.Y)
        ElseIf TypeOf ent Is ArcEntity Then
            Dim a = DirectCast(ent, ArcEntity)
            a.CenterPoint = New PointF(a.CenterPoint.X + offset.X, a.CenterPoint.Y + offset.Y)
        ElseIf TypeOf ent Is EllipseEntity Then
            Dim e = DirectCast(ent, EllipseEntity)
            e.CenterPoint = New PointF(e.CenterPoint.X + offset.X, e.CenterPoint.Y + offset.Y)
            e.MajorAxisEndPoint = New PointF(e.MajorAxisEndPoint.X + offset.X, e.MajorAxisEndPoint.Y + offset.Y)
        ElseIf TypeOf ent Is SplineEntity Then
            Dim s = DirectCast(ent, SplineEntity)
            For i As Integer = 0 To s.ControlPoints.Count - 1
                s.ControlPoints(i) = New PointF(s.ControlPoints(i).X + offset.X, s.ControlPoints(i).Y + offset.Y)
            Next
            ' The spline keeps data derived from its control points, which must be rebuilt after
            ' the move.
            s.InvalidateCache()
        ElseIf TypeOf ent Is HatchEntity Then
            Dim h = DirectCast(ent, HatchEntity)
            If h.BoundaryPoints IsNot Nothing Then
                For i As Integer = 0 To h.BoundaryPoints.Count - 1
                    h.BoundaryPoints(i) = New PointF(h.BoundaryPoints(i).X + offset.X, h.BoundaryPoints(i).Y + offset.Y)
                Next
            End If
            If h.BoundaryLoops IsNot Nothing Then
                For Each lp In h.BoundaryLoops
                    ' A loop that is the same list as BoundaryPoints was already shifted above;
                    ' shifting it again would double the offset.
                    If lp Is Nothing OrElse ReferenceEquals(lp, h.BoundaryPoints) Then Continue For
                    For i As Integer = 0 To lp.Count - 1
                        lp(i) = New PointF(lp(i).X + offset.X, lp(i).Y + offset.Y)
                    Next
                Next
            End If
        ElseIf TypeOf ent Is PointEntity Then
            Dim ptEnt = DirectCast(ent, PointEntity)
            ptEnt.Position = New PointF(ptEnt.Position.X + offset.X, ptEnt.Position.Y + offset.Y)
        ElseIf TypeOf ent Is LinearDimensionEntity Then
            Dim ld = DirectCast(ent, LinearDimensionEntity)
            ld.StartPoint = New PointF(ld.StartPoint.X + offset.X, ld.StartPoint.Y + offset.Y)
            ld.EndPoint = New PointF(ld.EndPoint.X + offset.X, ld.EndPoint.Y + offset.Y)
        ElseIf TypeOf ent Is AlignedDimensionEntity Then
            Dim ad = DirectCast(ent, AlignedDimensionEntity)
            ad.ScreenStart = New PointF(ad.ScreenStart.X + offset.X, ad.ScreenStart.Y + offset.Y)
            ad.ScreenEnd = New PointF(ad.ScreenEnd.X + offset.X, ad.ScreenEnd.Y + offset.Y)
        ElseIf TypeOf ent Is BlockEntity Then
            Dim nested = DirectCast(ent, BlockEntity)
            ' Move the nested insertion point, then its children.
            nested.InsertionPoint = New PointF(nested.InsertionPoint.X + offset.X, nested.InsertionPoint.Y + offset.Y)
            If nested.Entities IsNot Nothing Then
                For Each child In nested.Entities
                    OffsetClonedEntity(child, offset)
                Next
            End If
        End If
        ' Bounds cached before the move would be stale.
        ent.InvalidateBoundsCache()
    End Sub

    ''' <summary>
    ''' Hit-tests the selectable block geometry contained in this inserted block.
    ''' </summary>
    Public Overrides Function IsPointOnEntity(point As PointF, tolerance As Single) As Boolean
        ' A click near the insertion point counts as a hit even where the block has no geometry.
        If CalculateDistance(point, InsertionPoint) <= tolerance Then Return True
        ' Prefer the entities held by this instance; fall back to the block definition.
        Dim entList = If(Entities IsNot Nothing AndAlso Entities.Count > 0, Entities, GetOrBuildFallbackEntities())
        If entList IsNot Nothing AndAlso entList.Count > 0 Then
            For Each ent In entList
                If ent IsNot Nothing AndAlso ent.IsPointOnEntity(point, tolerance) Then Return True
            Next
            ' When entities exist, a miss on all of them is final; the base test is not tried.
            Return False
        End If
        Return MyBase.IsPointOnEntity(point, tolerance)
    End Function

    ''' <summary>
    ''' Gets the nearest nested geometry point for hover and snap helper feedback.
    ''' </summary>
    Public Overrides Function GetNearestPoint(point As PointF) As PointF
        ' Prefer the entities held by this instance; fall back to the block definition.
        Dim entList = If(Entities IsNot Nothing AndAlso Entities.Count > 0, Entities, GetOrBuildFallbackEntities())
        If entList IsNot Nothing AndAlso entList.Count > 0 Then
            Dim nearest = InsertionPoint
            ' The insertion point is the starting candidate. The strict comparison below keeps the
            ' earlier point on ties.
            Dim bestDistSq As Single = DistSq(point, InsertionPoint)

            For Each ent In entList
                If ent Is Nothing Then Continue For
                Dim candidate = ent.GetNearestPoint(point)
                Dim candidateDistSq = DistSq(point, candidate)
                If candidateDistSq < bestDistSq Then
                    bestDistSq = candidateDistSq
                    nearest = candidate
                End If
            Next

            Return nearest
        End If

        Return MyBase.GetNearestPoint(point)
    End Function

    ''' <summary>
    ''' Squared distance keeps the same ordering as true distance without a square root.
    ''' </summary>
    Private Shared Function DistSq(a As PointF, b As PointF) As Single
        Dim dx As Single = a.X - b.X
        Dim dy As Single = a.Y - b.Y
        Return dx * dx + dy * dy
    End Function

    ''' <summary>
    ''' Explodes the block instance into standalone entities.
    ''' Uses the inline Entities (populated during ENDBLK capture) whenever available.
    ''' Falls back to BlockManager (-EXPLODE style path for pre-registered blocks),
    ''' where the instance transform is baked in.
    ''' </summary>
    Public Function Explode() As List(Of Entity)
        Dim result As New List(Of Entity)()

        ' Prefer inline entities (captured directly from the ENDBLK stream).
        If Entities IsNot Nothing AndAlso Entities.Count > 0 Then
            result.Capacity = Entities.Count
            For Each ent In Entities
                If ent Is Nothing Then Continue For
                Dim cloned = ent.Clone()
                If cloned Is Nothing Then Continue For
                ' Inline entities are in world coordinates and are drawn where they are, so the
                ' copies stay there too, whatever BlockBasePoint holds.
                ' Children on layer "0", in any case, or with no layer take the instance's layer.
                If String.IsNullOrEmpty(cloned.Layer) OrElse String.Equals(cloned.Layer, "0", StringComparison.OrdinalIgnoreCase) Then
                    cloned.Layer = Me.Layer
                End If
                cloned.InvalidateBoundsCache()
                result.Add(cloned)
            Next
            Return result
        End If

        ' Fall back to BlockManager for pre-registered block definitions.
        Dim blockDef = BlockManager.GetBlock(BlockName)
        ' Returns an empty list, never Nothing.
        If blockDef Is Nothing OrElse blockDef.Entities Is Nothing OrElse blockDef.Entities.Count = 0 Then Return result

        ' A scale near zero is treated as 1 so the exploded geometry does not collapse to a point.
        ' Example: ScaleX 0 becomes 1.
        Dim sx As Single = If(Math.Abs(ScaleX) < 0.0001F, 1.0F, ScaleX)
        Dim sy As Single = If(Math.Abs(ScaleY) < 0.0001F, 1.0F, ScaleY)
        ' Circles, arcs and text cannot take two different scale factors, so the larger absolute
        ' one is used. Example: sx 2, sy -3 gives 3, and radii stay positive.
        Dim uniformScale As Single = Math.Max(Math.Abs(sx), Math.Abs(sy))
        ' Rotation is in degrees.
        Dim angleRad As Double = Rotation * Math.PI / 180.0
        Dim cosA As Single = CSng(Math.Cos(angleRad))
        Dim sinA As Single = CSng(Math.Sin(angleRad))

        result.Capacity = blockDef.Entities.Count
        For Each ent In blockDef.Entities
            If ent Is Nothing Then Continue For
            Dim cloned = ent.Clone()
            If cloned Is Nothing Then Continue For

            ' Moving to the base-point origin first makes scaling and rotation pivot on the base
            ' point; doing it after the transform would pivot on the definition's origin.
            OffsetClonedEntity(cloned, New PointF(-blockDef.BasePoint.X, -blockDef.BasePoint.Y))
            ApplyBlockTransformToClonedEntity(cloned, sx, sy, cosA, sinA, uniformScale)

            If String.IsNullOrEmpty(cloned.Layer) OrElse
               String.Equals(cloned.Layer, "0", StringComparison.OrdinalIgnoreCase) Then
                cloned.Layer = Me.Layer
            End If
            cloned.InvalidateBoundsCache()
            result.Add(cloned)
        Next
        Return result
    End Function

    ''' <summary>
    ''' Applies the block instance transform to a cloned entity before insertion into the model space.
    ''' </summary>
    Private Sub ApplyBlockTransformToClonedEntity(ent As Entity, sx As Single, sy As Single, cosA As Single, sinA As Single, uniformScale As Single)
        If ent Is Nothing Then Return

        Dim transformPoint As Func(Of PointF, PointF) =
            Function(pt As PointF) As PointF
                ' Scale, then rotate, then translate. Example: (1, 0) with sx 2 and Rotation 90
                ' becomes (0, 2), then InsertionPoint is added.
                Dim rsx = pt.X * sx
                Dim rsy = pt.Y * sy
                Dim rx = rsx * cosA - rsy * sinA
                Dim ry = rsx * sinA + rsy * cosA
                Return New PointF(rx + InsertionPoint.X, ry + InsertionPoint.Y)
            End Function

        If TypeOf ent Is LineEntity Then
            Dim l = DirectCast(ent, LineEntity)
            l.StartPoint = transformPoint(l.StartPoint)
            l.EndPoint = transformPoint(l.EndPoint)
        ElseIf TypeOf ent Is CircleEntity Then
            Dim c = DirectCast(ent, CircleEntity)
            c.CenterPoint = transformPoint(c.CenterPoint)
            c.Radius *= uniformScale
        ElseIf TypeOf ent Is ArcEntity Then
            Dim a = DirectCast(ent, ArcEntity)
            a.CenterPoint = transformPoint(a.CenterPoint)
            a.Radius *= uniformScale
            ' VB Mod keeps the sign of the dividend, so a negative sum stays negative. Example:
            ' -30 Mod 360 is -30.
            MirrorArcAngles(a, sx, sy)
            a.StartAngle = (a.StartAngle + Rotation) Mod 360.0F
            a.EndAngle = (a.EndAngle + Rotation) Mod 360.0F
        ElseIf TypeOf ent Is PolylineEntity Then
            Dim pl = DirectCast(ent, PolylineEntity)
            For i As Integer = 0 To pl.Points.Count - 1
                pl.Points(i) = transformPoint(pl.Points(i))
            Next
        ElseIf TypeOf ent Is MultilineEntity Then
            Dim ml = DirectCast(ent, MultilineEntity)
            If ml.Points IsNot Nothing Then
                For i As Integer = 0 To ml.Points.Count - 1
                    ml.Points(i) = transformPoint(ml.Points(i))
                Next
            End If
        ElseIf TypeOf ent Is TextEntity Then
            Dim txt = DirectCast(ent, TextEntity)
            txt.Position = transformPoint(txt.Position)
            ' Text height uses the same single factor as radii, so mirrored or non-uniform scales
            ' are not reflected in the text.
            txt.TextHeight *= uniformScale
            txt.Rotation = (txt.Rotation + Rotation) Mod 360.0F
        ElseIf TypeOf ent Is PointEntity Then
            Dim p = DirectCast(ent, PointEntity)
            p.Position = transformPoint(p.Position)
        ElseIf TypeOf ent Is SplineEntity Then
            Dim sp = DirectCast(ent, SplineEntity)
            If sp.ControlPoints IsNot Nothing Then
                For i As Integer = 0 To sp.ControlPoints.Count - 1
                    sp.ControlPoints(i) = transformPoint(sp.ControlPoints(i))
                Next
                ' The control points changed, so data derived from them must be rebuilt.
                sp.InvalidateCache()
            End If
        ElseIf TypeOf ent Is RectangleEntity Then
            Dim r = DirectCast(ent, RectangleEntity)
            Dim c1 = transformPoint(New PointF(r.WorldRect.Left, r.WorldRect.Top))
            Dim c2 = transformPoint(New PointF(r.WorldRect.Right, r.WorldRect.Top))
            Dim c3 = transformPoint(New PointF(r.WorldRect.Right, r.WorldRect.Bottom))
            Dim c4 = transformPoint(New PointF(r.WorldRect.Left, r.WorldRect.Bottom))
            Dim rMinX = Math.Min(Math.Min(c1.X, c2.X), Math.Min(c3.X, c4.X))
            Dim rMinY = Math.Min(Math.Min(c1.Y, c2.Y), Math.Min(c3.Y, c4.Y))
            Dim rMaxX = Math.Max(Math.Max(c1.X, c2.X), Math.Max(c3.X, c4.X))
            Dim rMaxY = Math.Max(Math.Max(c1.Y, c2.Y), Math.Max(c3.Y, c4.Y))
            r.WorldRect = RectangleF.FromLTRB(rMinX, rMinY, rMaxX, rMaxY)
        ElseIf TypeOf ent Is EllipseEntity Then
            Dim el = DirectCast(ent, EllipseEntity)
            el.CenterPoint = transformPoint(el.CenterPoint)
            el.MajorAxisEndPoint = transformPoint(el.MajorAxisEndPoint)
        ElseIf TypeOf ent Is HatchEntity Then
            DirectCast(ent, HatchEntity).TransformBoundary(transformPoint)
        ElseIf TypeOf ent Is LinearDimensionEntity Then
            Dim ld = DirectCast(ent, LinearDimensionEntity)
            ld.StartPoint = transformPoint(ld.StartPoint)
            ld.EndPoint = transformPoint(ld.EndPoint)
        ElseIf TypeOf ent Is AlignedDimensionEntity Then
            Dim ad = DirectCast(ent, AlignedDimensionEntity)
            ad.ScreenStart = transformPoint(ad.ScreenStart)
            ad.ScreenEnd = transformPoint(ad.ScreenEnd)
        ElseIf TypeOf ent Is BlockEntity Then
            Dim nb = DirectCast(ent, BlockEntity)
            nb.InsertionPoint = transformPoint(nb.InsertionPoint)
            nb.ScaleX *= sx
            nb.ScaleY *= sy
            nb.Rotation = (nb.Rotation + Rotation) Mod 360.0F
            If nb.Entities IsNot Nothing Then
                For Each child In nb.Entities
                    ApplyBlockTransformToClonedEntity(child, sx, sy, cosA, sinA, uniformScale)
                Next
            End If
            nb.InvalidateBlockCache()
        End If
    End Sub
End Class
