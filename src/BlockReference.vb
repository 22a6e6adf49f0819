' Places a named block definition into the drawing: BlockName selects the definition from
' BlockManager, and each of its children is cloned, scaled by ScaleX/ScaleY, rotated by Rotation
' degrees and moved to InsertionPoint. Bounds, snapping, hit testing and drawing all read
' GetTransformedWorldEntities, which keeps the transformed clones in a cache keyed by the
' transform and rebuilds them when that key changes. Explode takes a separate path that also
' shifts children by the definition's base point, replaces near-zero scales with 1 and hands back
' entities the caller owns. The transforms here only ever change clones, so the shared definition
' is left as it was.
Imports System.Drawing

Public Class BlockReference
    Inherits Entity

    Public Property BlockName As String
    Public Property InsertionPoint As PointF
    ''' <summary>
    ''' Scale factors along the block's own axes; a negative value mirrors, which MirrorArcAngles
    ''' accounts for on arcs.
    ''' </summary>
    Public Property ScaleX As Single = 1.0
    Public Property ScaleY As Single = 1.0
    ''' <summary>
    ''' Degrees; converted to radians before Sin/Cos, and added directly to the angles of arcs, text
    ''' and nested references.
    ''' </summary>
    Public Property Rotation As Single = 0

    ''' <summary>
    ''' Definition children already placed in world coordinates. Nothing means not built yet or no
    ''' usable definition.
    ''' </summary>
    Private _cachedWorldEntities As List(Of Entity) = Nothing
    ''' <summary>
    ''' String form of the transform the cached list was built for; any change to name, insertion
    ''' point, scales or rotation gives a new key and forces a rebuild.
    ''' </summary>
    Private _cachedTransformKey As String = Nothing

    ''' <summary>
    ''' With the property initializers this gives an identity placement at the origin: scale 1 on
    ''' both axes, rotation 0.
    ''' </summary>
    Public Sub New()
        BlockName = ""
        InsertionPoint = PointF.Empty
    End Sub

    ''' <summary>
    ''' Clears both caches together because ComputeBoundingBox reads the world entities. The key
    ''' does not cover the definition's contents, so an edit to the block definition is only picked
    ''' up after this call.
    ''' </summary>
    Public Sub InvalidateBlockReferenceCache()
        _cachedWorldEntities = Nothing
        _cachedTransformKey = Nothing
        InvalidateBoundsCache()
    End Sub

    ''' <summary>
    ''' The cache fields are not copied, so the clone starts empty and builds its own world entities
    ''' on first use.
    ''' </summary>
    Public Overrides Function Clone() As Entity
        Return New BlockReference() With {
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
            .IsSelected = Me.IsSelected
        }
    End Function

    ''' <summary>
    ''' Returns the cached list when the transform is unchanged, otherwise clones and transforms
    ''' every definition child once. The result is shared by bounds, snapping, hit testing and
    ''' drawing, so callers must not keep or edit its entities.
    ''' </summary>
    Private Function GetTransformedWorldEntities() As List(Of Entity)
        ' For BlockName "A" at (10,20), scale 1 and rotation 90 the key reads "A|10|20|1|1|90".
        Dim transformKey = $"{BlockName}|{InsertionPoint.X}|{InsertionPoint.Y}|{ScaleX}|{ScaleY}|{Rotation}"

        ' A hit requires a built list, so a stored key alone never short-circuits the lookup.
        If _cachedWorldEntities IsNot Nothing AndAlso _cachedTransformKey = transformKey Then
            Return _cachedWorldEntities
        End If

        Dim block = BlockManager.GetBlock(BlockName)
        ' A missing or empty definition yields Nothing; because the check above needs a
        ' non-Nothing list, the lookup is repeated on every later call.
        If block Is Nothing OrElse block.Entities Is Nothing OrElse block.Entities.Count = 0 Then
            _cachedWorldEntities = Nothing
            _cachedTransformKey = transformKey
            Return Nothing
        End If
        ' Sin and Cos are computed once per rebuild and passed down instead of being recomputed
        ' for every point.
        Dim angleRad = Me.Rotation * Math.PI / 180
        Dim cosA = CSng(Math.Cos(angleRad))
        Dim sinA = CSng(Math.Sin(angleRad))
        ' Circles, arcs and text take the larger scale magnitude: ScaleX 2 and ScaleY -3 give 3,
        ' so a circle stays round under unequal scales.
        Dim uniformScale = Math.Max(Math.Abs(ScaleX), Math.Abs(ScaleY))
        Dim transformedEntities As New List(Of Entity)(block.Entities.Count)
        For i As Integer = 0 To block.Entities.Count - 1
            Dim childEntity = block.Entities(i)
            If childEntity Is Nothing Then Continue For


            ' Children whose Clone returns Nothing are dropped, so the list can be shorter than
            ' the definition.
            Dim transformedEntity = TransformEntityToWorld(childEntity, cosA, sinA, uniformScale)
            If transformedEntity IsNot Nothing Then transformedEntities.Add(transformedEntity)
        Next
        _cachedWorldEntities = transformedEntities
        _cachedTransformKey = transformKey
        Return _cachedWorldEntities
    End Function
    ''' <summary>
    ''' Scales first, then rotates about the block origin, then translates. For (1,0), ScaleX 2,
    ''' Rotation 90 and insertion (5,5): scale gives (2,0), rotation about (0,2), translation about
    ''' (5,7).
    ''' </summary>
    Private Function TransformPointFast(blockPt As PointF, cosA As Single, sinA As Single) As PointF

        ' 1. Scale
        Dim scaledX = blockPt.X * Me.ScaleX
        Dim scaledY = blockPt.Y * Me.ScaleY

        ' 2. Rotate
        Dim rotX = scaledX * cosA - scaledY * sinA
        Dim rotY = scaledX * sinA + scaledY * cosA

        ' 3. Translate to world
        Return New PointF(rotX + InsertionPoint.X, rotY + InsertionPoint.Y)
    End Function
    ''' <summary>
    ''' Works on a clone so the definition, shared by every reference to the block, is never moved.
    ''' Types not matched below are returned cloned but unmoved.
    ''' </summary>
    Private Function TransformEntityToWorld(child As Entity,
                                            cosA As Single,
                                            sinA As Single,
                                            uniformScale As Single) As Entity

        Dim cloned As Entity = child.Clone()
        If cloned Is Nothing Then Return Nothing

        If TypeOf cloned Is LineEntity Then
            Dim lineEnt = DirectCast(cloned, LineEntity)
            lineEnt.StartPoint = TransformPointFast(lineEnt.StartPoint, cosA, sinA)
            lineEnt.EndPoint = TransformPointFast(lineEnt.EndPoint, cosA, sinA)

        ElseIf TypeOf cloned Is CircleEntity Then
            Dim circle = DirectCast(cloned, CircleEntity)
            circle.CenterPoint = TransformPointFast(circle.CenterPoint, cosA, sinA)
            circle.Radius *= uniformScale

        ElseIf TypeOf cloned Is ArcEntity Then
            Dim arc = DirectCast(cloned, ArcEntity)
            arc.CenterPoint = TransformPointFast(arc.CenterPoint, cosA, sinA)
            arc.Radius *= uniformScale
            ' Mirroring runs before the rotation is added because its formulas assume angles in
            ' the block's own frame.
            MirrorArcAngles(arc, ScaleX, ScaleY)
            ' VB Mod keeps the dividend's sign: 350 + 30 gives 20, while -90 + 0 stays -90, so
            ' angles can lie between -360 and 360.
            arc.StartAngle = (arc.StartAngle + Rotation) Mod 360
            arc.EndAngle = (arc.EndAngle + Rotation) Mod 360

        ElseIf TypeOf cloned Is PolylineEntity Then
            Dim poly = DirectCast(cloned, PolylineEntity)
            If poly.Points IsNot Nothing Then
                For i As Integer = 0 To poly.Points.Count - 1
                    poly.Points(i) = TransformPointFast(poly.Points(i), cosA, sinA)
                Next
            End If

        ElseIf TypeOf cloned Is MultilineEntity Then
            Dim mline = DirectCast(cloned, MultilineEntity)
            If mline.Points IsNot Nothing Then
                For i As Integer = 0 To mline.Points.Count - 1
                    mline.Points(i) = TransformPointFast(mline.Points(i), cosA, sinA)
                Next
            End If

        ElseIf TypeOf cloned Is SplineEntity Then
            Dim spline = DirectCast(cloned, SplineEntity)
            If spline.ControlPoints IsNot Nothing Then
                For i As Integer = 0 To spline.ControlPoints.Count - 1
                    spline.ControlPoints(i) = TransformPointFast(spline.ControlPoints(i), cosA, sinA)
                Next
                ' Control points changed in place, so any curve data the spline derived from them
                ' must be rebuilt.
                spline.InvalidateCache()
            End If

        ElseIf TypeOf cloned Is HatchEntity Then
            Dim hatch = DirectCast(cloned, HatchEntity)
            If hatch.BoundaryPoints IsNot Nothing Then
                For i = 0 To hatch.BoundaryPoints.Count - 1
                    hatch.BoundaryPoints(i) = TransformPointFast(hatch.BoundaryPoints(i), cosA, sinA)
                Next
            End If
            If hatch.BoundaryLoops IsNot Nothing Then
                For Each loop_ In hatch.BoundaryLoops
                    ' A loop may be the same list object as BoundaryPoints; skipping it stops
                    ' those points from being transformed twice.
                    If loop_ Is Nothing OrElse ReferenceEquals(loop_, hatch.BoundaryPoints) Then Continue For
                    For i = 0 To loop_.Count - 1
                        loop_(i) = TransformPointFast(loop_(i), cosA, sinA)
                    Next
                Next
            End If

        ElseIf TypeOf cloned Is TextEntity Then
            Dim textEnt = DirectCast(cloned, TextEntity)
            textEnt.Position = TransformPointFast(textEnt.Position, cosA, sinA)
            textEnt.TextHeight *= uniformScale
            textEnt.Rotation = (textEnt.Rotation + Rotation) Mod 360

        ElseIf TypeOf cloned Is EllipseEntity Then
            Dim ell = DirectCast(cloned, EllipseEntity)
            ell.CenterPoint = TransformPointFast(ell.CenterPoint, cosA, sinA)
            ell.MajorAxisEndPoint = TransformPointFast(ell.MajorAxisEndPoint, cosA, sinA)

        ElseIf TypeOf cloned Is PointEntity Then
            Dim pointEnt = DirectCast(cloned, PointEntity)
            pointEnt.Position = TransformPointFast(pointEnt.Position, cosA, sinA)

        ElseIf TypeOf cloned Is RectangleEntity Then
            Dim rect = DirectCast(cloned, RectangleEntity)
            ' A rotated rectangle is no longer axis-aligned, so its four transformed corners
            ' become a closed polyline instead.
            Dim corners = New List(Of PointF)(4) From {
                TransformPointFast(New PointF(rect.WorldRect.Left, rect.WorldRect.Top), cosA, sinA),
                TransformPointFast(New PointF(rect.WorldRect.Right, rect.WorldRect.Top), cosA, sinA),
                TransformPointFast(New PointF(rect.WorldRect.Right, rect.WorldRect.Bottom), cosA, sinA),
                TransformPointFast(New PointF(rect.WorldRect.Left, rect.WorldRect.Bottom), cosA, sinA)
            }
            Dim polyRect = New PolylineEntity(corners, True) With {
                .Layer = rect.Layer,
                .Color = rect.Color,
                .LineType = rect.LineType,
                .LineWeight = rect.LineWeight
            }
            ' Returns early with a new entity, so the bounds invalidation below is not needed for
            ' it.
            Return polyRect

        ElseIf TypeOf cloned Is BlockReference Then
            Dim nestedRef = DirectCast(cloned, BlockReference)
            nestedRef.InsertionPoint = TransformPointFast(nestedRef.InsertionPoint, cosA, sinA)
            ' Nested transforms compose: the child's scales are multiplied by this reference's
            ' scales and the rotations are added.
            nestedRef.ScaleX *= Me.ScaleX
            nestedRef.ScaleY *= Me.ScaleY
            nestedRef.Rotation = (nestedRef.Rotation + Me.Rotation) Mod 360
            ' Clears the nested reference's world-entity and bounds caches so they are rebuilt
            ' from its new transform.
            nestedRef.InvalidateBlockReferenceCache()
        End If

        ' Points changed in place, so any bounds computed before the transform are stale.
        cloned.InvalidateBoundsCache()
        Return cloned
    End Function


    ''' <summary>
    ''' Unions the bounding boxes of the world entities: boxes (0,0,2,2) and (5,1,1,3) give minimum
    ''' (0,0) and maximum (6,4), so the result is (0,0,6,4).
    ''' </summary>
    Protected Overrides Function ComputeBoundingBox() As RectangleF
        Dim ents = GetTransformedWorldEntities()
        If ents Is Nothing OrElse ents.Count = 0 Then
            ' With nothing to measure, a 1x1 box centred on the insertion point keeps the
            ' reference findable and selectable.
            Return New RectangleF(InsertionPoint.X - 0.5F, InsertionPoint.Y - 0.5F, 1, 1)
        End If

        Dim minX As Single = Single.MaxValue
        Dim minY As Single = Single.MaxValue
        Dim maxX As Single = Single.MinValue
        Dim maxY As Single = Single.MinValue
        Dim hasBounds = False

        For i As Integer = 0 To ents.Count - 1
            Dim ent = ents(i)
            If ent Is Nothing Then Continue For
            Dim bounds = ent.GetCachedBoundingBox()
            ' A child reporting RectangleF.Empty has no extent and would otherwise pull the box to
            ' the origin.
            If bounds.Equals(RectangleF.Empty) Then Continue For
            If bounds.Left < minX Then minX = bounds.Left
            If bounds.Top < minY Then minY = bounds.Top
            If bounds.Right > maxX Then maxX = bounds.Right
            If bounds.Bottom > maxY Then maxY = bounds.Bottom
            hasBounds = True
        Next

        ' Every child was skipped, so the minimum and maximum still hold their start values and
        ' cannot form a box.
        If Not hasBounds Then
            Return New RectangleF(InsertionPoint.X - 0.5F, InsertionPoint.Y - 0.5F, 1, 1)
        End If

        Return New RectangleF(minX, minY, maxX - minX, maxY - minY)
    End Function

    ''' <summary>
    ''' The insertion point always comes first, followed by the snap points of every world entity in
    ''' list order.
    ''' </summary>
    Public Overrides Function GetSnapPoints() As List(Of PointF)
        Dim snaps = New List(Of PointF) From {InsertionPoint}
        Dim ents = GetTransformedWorldEntities()
        If ents IsNot Nothing Then
            For i As Integer = 0 To ents.Count - 1
                Dim ent = ents(i)
                If ent Is Nothing Then Continue For
                Dim childSnaps = ent.GetSnapPoints()
                If childSnaps IsNot Nothing Then snaps.AddRange(childSnaps)
            Next
        End If
        Return snaps
    End Function

    ''' <summary>
    ''' Starts with the insertion point as the best candidate; because the comparison is strict, the
    ''' insertion point wins ties.
    ''' </summary>
    Public Overrides Function GetNearestPoint(point As PointF) As PointF
        Dim ents = GetTransformedWorldEntities()
        If ents Is Nothing OrElse ents.Count = 0 Then Return InsertionPoint

        Dim best = InsertionPoint
        Dim bestD = DistSq(point, InsertionPoint)
        For i As Integer = 0 To ents.Count - 1
            Dim ent = ents(i)
            If ent Is Nothing Then Continue For
            Dim candidate = ent.GetNearestPoint(point)
            Dim d = DistSq(point, candidate)
            If d < bestD Then
                bestD = d
                best = candidate
            End If
        Next
        Return best
    End Function

    ''' <summary>
    ''' A click near the insertion point hits even when the block has no drawable children.
    ''' </summary>
    Public Overrides Function IsPointOnEntity(point As PointF, tolerance As Single) As Boolean

        If CalculateDistance(point, InsertionPoint) <= tolerance Then
            Return True
        End If

        Dim ents = GetTransformedWorldEntities()
        If ents Is Nothing Then Return False
        For i As Integer = 0 To ents.Count - 1
            Dim ent = ents(i)
            If ent IsNot Nothing AndAlso ent.IsPointOnEntity(point, tolerance) Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' Culls before building world entities: off-screen blocks, and blocks that shrink to under
    ''' 0.75 pixels in both directions, return without drawing.
    ''' </summary>
    Public Overrides Sub Draw(g As Graphics, layerManager As LayerManager)
        If Not ShouldDraw(layerManager) Then Return


        Dim bounds = GetCachedBoundingBox()
        If Not bounds.IsEmpty Then
            Dim tl = WorldToScreen(New PointF(bounds.Left, bounds.Top))
            Dim br = WorldToScreen(New PointF(bounds.Right, bounds.Bottom))

            ' Corners are sorted with Min/Max so the test holds whichever way the world-to-screen
            ' mapping orients the axes.
            Dim screenLeft = Math.Min(tl.X, br.X)
            Dim screenRight = Math.Max(tl.X, br.X)
            Dim screenTop = Math.Min(tl.Y, br.Y)
            Dim screenBottom = Math.Max(tl.Y, br.Y)

            Dim clipBounds = g.VisibleClipBounds
            If screenRight < clipBounds.Left OrElse screenLeft > clipBounds.Right OrElse
               screenBottom < clipBounds.Top OrElse screenTop > clipBounds.Bottom Then
                Return
            End If
            ' Selected blocks skip the size cull so their highlight stays visible at any zoom.
            If Not IsSelected AndAlso screenRight - screenLeft < 0.75F AndAlso screenBottom - screenTop < 0.75F Then
                Return
            End If
        End If
        Dim ents = GetTransformedWorldEntities()
        If ents Is Nothing Then Return

        For i As Integer = 0 To ents.Count - 1
            Dim ent = ents(i)
            If ent IsNot Nothing Then
                ' Children draw their own highlight, so they take the reference's selection state
                ' before each draw.
                ent.IsSelected = Me.IsSelected
                ent.Draw(g, layerManager)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Squared distance keeps the same order as true distance and avoids a square root per
    ''' comparison.
    ''' </summary>
    Private Shared Function DistSq(ByVal a As PointF, ByVal b As PointF) As Single
        Dim dx = a.X - b.X
        Dim dy = a.Y - b.Y
        Return dx * dx + dy * dy
    End Function
    ''' <summary>
    ''' Returns new, independent entities in world coordinates, ready to replace the reference in
    ''' the drawing; an unknown or empty definition gives an empty list.
    ''' </summary>
    Public Function Explode() As List(Of Entity)
        Dim result As New List(Of Entity)()
        Dim blockEntities As List(Of Entity) = Nothing
        Dim baseOffset As PointF = PointF.Empty


        ' A BlockEntity holds its own entities already placed in the drawing (or falls back to
        ' the definition itself), so its own Explode is used; transforming them here would place
        ' them twice.
        Dim blockEnt As BlockEntity = TryCast(Me, BlockEntity)
        If blockEnt IsNot Nothing Then Return blockEnt.Explode()
        Dim blockDef = BlockManager.GetBlock(BlockName)
        If blockDef IsNot Nothing AndAlso blockDef.Entities IsNot Nothing AndAlso blockDef.Entities.Count > 0 Then
            blockEntities = blockDef.Entities
            ' Negating the base point moves it to the block origin, so it lands on InsertionPoint
            ' after transformation.
            baseOffset = New PointF(-blockDef.BasePoint.X, -blockDef.BasePoint.Y)
        End If

        If blockEntities Is Nothing OrElse blockEntities.Count = 0 Then Return result

        ' A scale with magnitude under 0.0001 is treated as 1 so exploded geometry does not
        ' collapse to a point.
        Dim autoCadSX As Single = If(Math.Abs(ScaleX) < 0.0001F, 1.0F, ScaleX)
        Dim autoCadSY As Single = If(Math.Abs(ScaleY) < 0.0001F, 1.0F, ScaleY)
        Dim angleRad As Double = Rotation * Math.PI / 180.0
        Dim cosA As Single = CSng(Math.Cos(angleRad))
        Dim sinA As Single = CSng(Math.Sin(angleRad))
        Dim uniformScale As Single = Math.Max(Math.Abs(autoCadSX), Math.Abs(autoCadSY))

        ' Capacity is set to the child count; skipped children can leave the list shorter.
        result.Capacity = blockEntities.Count
        For i As Integer = 0 To blockEntities.Count - 1
            Dim child = blockEntities(i)
            If child Is Nothing Then Continue For

            Dim clone = child.Clone()
            If clone Is Nothing Then Continue For
            ' At multiples of 90 degrees the rectangle stays axis-aligned and is kept as a
            ' rectangle; at any other angle it becomes a closed polyline before being transformed.
            If TypeOf clone Is RectangleEntity AndAlso Rotation Mod 90 <> 0 Then
                Dim rc = DirectCast(clone, RectangleEntity)
                clone = New PolylineEntity(New List(Of PointF)(4) From {
                    New PointF(rc.WorldRect.Left, rc.WorldRect.Top),
                    New PointF(rc.WorldRect.Right, rc.WorldRect.Top),
                    New PointF(rc.WorldRect.Right, rc.WorldRect.Bottom),
                    New PointF(rc.WorldRect.Left, rc.WorldRect.Bottom)
                }, True) With {
                    .Layer = rc.Layer,
                    .Color = rc.Color,
                    .LineType = rc.LineType,
                    .LineWeight = rc.LineWeight
                }
            End If

            TransformExplodedChild(clone, baseOffset, autoCadSX, autoCadSY, cosA, sinA, uniformScale)
            ' Children on an empty layer or on layer "0" (any case) take the reference's layer;
            ' every other layer is kept.
            If String.IsNullOrEmpty(clone.Layer) OrElse String.Equals(clone.Layer, "0", StringComparison.OrdinalIgnoreCase) Then
                clone.Layer = Me.Layer
            End If
            ' Geometry was changed in place, so stale bounds are discarded before the entity is
            ' returned.
            clone.InvalidateBoundsCache()
            result.Add(clone)
        Next
        Return result
    End Function

    ''' <summary>
    ''' Shifts by the base-point offset, then scales, rotates and translates. With BasePoint (10,5),
    ''' point (12,5), sx 2, Rotation 90 and insertion (100,100): (2,0), then (4,0), then about
    ''' (0,4), then about (100,104).
    ''' </summary>
    Private Function TransformExplodedPoint(ByVal pt As PointF,
                                        ByVal originOffset As PointF,
                                        ByVal sx As Single,
                                        ByVal sy As Single,
                                        ByVal cosA As Single,
                                        ByVal sinA As Single) As PointF

        Dim scaledX = (pt.X + originOffset.X) * sx
        Dim scaledY = (pt.Y + originOffset.Y) * sy
        Dim rotX = scaledX * cosA - scaledY * sinA
        Dim rotY = scaledX * sinA + scaledY * cosA
        Return New PointF(rotX + InsertionPoint.X, rotY + InsertionPoint.Y)
    End Function

    ''' <summary>
    ''' A negative X scale turns an arc angle θ into 180 - θ and a negative Y scale into -θ; a
    ''' mirror in one axis only also swaps start and end, so the arc keeps its side.
    ''' </summary>
    Protected Shared Sub MirrorArcAngles(arc As ArcEntity, sx As Single, sy As Single)
        ' With sx -1 and sy 1 an arc from 0 to 90 becomes 180 to 90 and is then swapped to 90 to
        ' 180. With both scales negative no swap happens and each angle θ ends as θ - 180.
        If sx < 0 Then
            arc.StartAngle = 180 - arc.StartAngle
            arc.EndAngle = 180 - arc.EndAngle
        End If
        If sy < 0 Then
            arc.StartAngle = -arc.StartAngle
            arc.EndAngle = -arc.EndAngle
        End If
        If (sx < 0) Xor (sy < 0) Then
            Dim startA = arc.StartAngle
            arc.StartAngle = arc.EndAngle
            arc.EndAngle = startA
        End If
    End Sub

    ''' <summary>
    ''' Same per-type mapping as TransformEntityToWorld, but through TransformExplodedPoint so the
    ''' base-point offset and the adjusted scales apply. It edits the passed entity in place and
    ''' relies on the caller having cloned it.
    ''' </summary>
    Private Sub TransformExplodedChild(ByVal ent As Entity,
                                       ByVal originOffset As PointF,
                                       ByVal sx As Single,
                                       ByVal sy As Single,
                                       ByVal cosA As Single,
                                       ByVal sinA As Single,
                                       ByVal uniformScale As Single)
        If ent Is Nothing Then Return

        If TypeOf ent Is LineEntity Then
            Dim ln = DirectCast(ent, LineEntity)
            ln.StartPoint = TransformExplodedPoint(ln.StartPoint, originOffset, sx, sy, cosA, sinA)
            ln.EndPoint = TransformExplodedPoint(ln.EndPoint, originOffset, sx, sy, cosA, sinA)

        ElseIf TypeOf ent Is CircleEntity Then
            Dim cc = DirectCast(ent, CircleEntity)
            cc.CenterPoint = TransformExplodedPoint(cc.CenterPoint, originOffset, sx, sy, cosA, sinA)
            cc.Radius *= uniformScale

        ElseIf TypeOf ent Is ArcEntity Then
            Dim arc = DirectCast(ent, ArcEntity)
            arc.CenterPoint = TransformExplodedPoint(arc.CenterPoint, originOffset, sx, sy, cosA, sinA)
            arc.Radius *= uniformScale
            MirrorArcAngles(arc, sx, sy)
            arc.StartAngle = (arc.StartAngle + Me.Rotation) Mod 360
            arc.EndAngle = (arc.EndAngle + Me.Rotation) Mod 360

        ElseIf TypeOf ent Is PolylineEntity Then
            Dim pl = DirectCast(ent, PolylineEntity)
            If pl.Points IsNot Nothing Then
                For i As Integer = 0 To pl.Points.Count - 1
                    pl.Points(i) = TransformExplodedPoint(pl.Points(i), originOffset, sx, sy, cosA, sinA)
                Next
            End If

        ElseIf TypeOf ent Is MultilineEntity Then
            Dim ml = DirectCast(ent, MultilineEntity)
            If ml.Points IsNot Nothing Then
                For i As Integer = 0 To ml.Points.Count - 1
                    ml.Points(i) = TransformExplodedPoint(ml.Points(i), originOffset, sx, sy, cosA, sinA)
                Next
            End If

        ElseIf TypeOf ent Is TextEntity Then
            Dim txt = DirectCast(ent, TextEntity)
            txt.Position = TransformExplodedPoint(txt.Position, originOffset, sx, sy, cosA, sinA)
            txt.TextHeight *= uniformScale
            txt.Rotation = (txt.Rotation + Me.Rotation) Mod 360

        ElseIf TypeOf ent Is EllipseEntity Then
            Dim ell = DirectCast(ent, EllipseEntity)
            ell.CenterPoint = TransformExplodedPoint(ell.CenterPoint, originOffset, sx, sy, cosA, sinA)
            ell.MajorAxisEndPoint = TransformExplodedPoint(ell.MajorAxisEndPoint, originOffset, sx, sy, cosA, sinA)

        ElseIf TypeOf ent Is SplineEntity Then
            Dim sp = DirectCast(ent, SplineEntity)
            If sp.ControlPoints IsNot Nothing Then
                For i As Integer = 0 To sp.ControlPoints.Count - 1
                    sp.ControlPoints(i) = TransformExplodedPoint(sp.ControlPoints(i), originOffset, sx, sy, cosA, sinA)
                Next
                sp.InvalidateCache()
            End If

        ElseIf TypeOf ent Is HatchEntity Then
            Dim h = DirectCast(ent, HatchEntity)
            If h.BoundaryPoints IsNot Nothing Then
                For i As Integer = 0 To h.BoundaryPoints.Count - 1
                    h.BoundaryPoints(i) = TransformExplodedPoint(h.BoundaryPoints(i), originOffset, sx, sy, cosA, sinA)
                Next
            End If
            If h.BoundaryLoops IsNot Nothing Then
                For Each lp In h.BoundaryLoops
                    If lp Is Nothing OrElse ReferenceEquals(lp, h.BoundaryPoints) Then Continue For
                    For i As Integer = 0 To lp.Count - 1
                        lp(i) = TransformExplodedPoint(lp(i), originOffset, sx, sy, cosA, sinA)
                    Next
                Next
            End If

        ElseIf TypeOf ent Is PointEntity Then
            Dim pt = DirectCast(ent, PointEntity)
            pt.Position = TransformExplodedPoint(pt.Position, originOffset, sx, sy, cosA, sinA)

        ElseIf TypeOf ent Is RectangleEntity Then
            Dim rect = DirectCast(ent, RectangleEntity)
            Dim tl = TransformExplodedPoint(New PointF(rect.WorldRect.Left, rect.WorldRect.Top), originOffset, sx, sy, cosA, sinA)
            Dim br = TransformExplodedPoint(New PointF(rect.WorldRect.Right, rect.WorldRect.Bottom), originOffset, sx, sy, cosA, sinA)
            Dim nl = Math.Min(tl.X, br.X)
            Dim nt = Math.Min(tl.Y, br.Y)
            ' Sorting the corners with Min and Abs keeps a positive width and height after a
            ' mirror or a 90, 180 or 270 degree turn swaps the corners.
            rect.WorldRect = New RectangleF(nl, nt, Math.Abs(br.X - tl.X), Math.Abs(br.Y - tl.Y))

        ElseIf TypeOf ent Is BlockReference Then
            Dim ref = DirectCast(ent, BlockReference)
            ref.InsertionPoint = TransformExplodedPoint(ref.InsertionPoint, originOffset, sx, sy, cosA, sinA)
            ' Nested references compose with the scales adjusted for near-zero values, not with
            ' the raw ScaleX and ScaleY.
            ref.ScaleX *= sx
            ref.ScaleY *= sy
            ref.Rotation = (ref.Rotation + Me.Rotation) Mod 360
            ref.InvalidateBlockReferenceCache()
            Dim nestedBlk = TryCast(ref, BlockEntity)
            ' A nested BlockEntity also has its own block cache cleared, so it re-places its
            ' entities under the new transform.
            If nestedBlk IsNot Nothing Then nestedBlk.InvalidateBlockCache()
        End If
    End Sub

End Class
