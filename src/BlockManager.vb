' Keeps a shared registry of named blocks, each built by cloning entities and translating the
' clones so that a chosen base point becomes the block's origin. CreateBlockFromSelection makes a
' sequential name and passes it to CreateBlock, which clones each entity, shifts it with
' ShiftEntity and stores the result under the name. ShiftEntity moves one entity in place
' according to its type, recursing into nested block entities and clearing cached geometry.
' GetBlock reads a block back by name.
Imports System.Drawing
Public Class BlockManager
    ''' <summary>
    ''' Keys ignore case, so "Door" and "door" refer to the same block.
    ''' </summary>
    Public Shared Blocks As New Dictionary(Of String, Block)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Only CreateBlockFromSelection advances this; it starts at 0, so the first generated name is
    ''' Block1.
    ''' </summary>
    Private Shared blockCounter As Integer = 0

    Public Shared Sub CreateBlock(name As String, basePoint As PointF, entities As List(Of Entity))
        ' A null or empty name, or a null list, leaves the registry unchanged. An empty list still
        ' registers an empty block.
        If String.IsNullOrEmpty(name) OrElse entities Is Nothing Then
            Exit Sub
        End If

        ' The origin stays at (0,0) because the entities are moved by the negated base point
        ' instead.
        Dim newBlock As New Block(name, New PointF(0, 0))
        newBlock.Entities.Capacity = entities.Count

        For i As Integer = 0 To entities.Count - 1
            Dim ent As Entity = entities(i)
            ' Null entries and clones that come back as Nothing are skipped, so the block can hold
            ' fewer entities than were passed.
            If ent Is Nothing Then Continue For
            Dim clone As Entity = ent.Clone()
            If clone Is Nothing Then Continue For
            ' Only the clone moves, so the caller's entities stay where they were. With base point
            ' (10,5), a line from (12,7) to (20,5) is stored as (2,2) to (10,0).
            ShiftEntity(clone, -basePoint.X, -basePoint.Y)
            newBlock.Entities.Add(clone)
        Next

        ' Assigning through the indexer replaces any block already stored under this name instead
        ' of throwing.
        Blocks(name) = newBlock
    End Sub

    Public Shared Function CreateBlockFromSelection(entities As List(Of Entity), basePoint As PointF) As String
        ' The generated name is not checked against the registry, so an existing entry with that
        ' name is replaced.
        blockCounter += 1
        Dim name As String = $"Block{blockCounter}"
        CreateBlock(name, basePoint, entities)
        ' The name is returned even when CreateBlock stored nothing, for example for a null list.
        ' GetBlock then returns Nothing for it.
        Return name
    End Function

    ''' <summary>
    ''' Changes the entity in place. Only positions move: radii and rectangle sizes are kept.
    ''' </summary>
    Public Shared Sub ShiftEntity(ent As Entity, dx As Single, dy As Single)
        If ent Is Nothing Then Exit Sub
        If TypeOf ent Is LineEntity Then
            Dim l = CType(ent, LineEntity)
            l.StartPoint = New PointF(l.StartPoint.X + dx, l.StartPoint.Y + dy)
            l.EndPoint = New PointF(l.EndPoint.X + dx, l.EndPoint.Y + dy)
        ElseIf TypeOf ent Is CircleEntity Then
            Dim c = CType(ent, CircleEntity)
            c.CenterPoint = New PointF(c.CenterPoint.X + dx, c.CenterPoint.Y + dy)
        ElseIf TypeOf ent Is ArcEntity Then
            Dim a = CType(ent, ArcEntity)
            a.CenterPoint = New PointF(a.CenterPoint.X + dx, a.CenterPoint.Y + dy)
        ElseIf TypeOf ent Is RectangleEntity Then
            Dim r = CType(ent, RectangleEntity)
            r.WorldRect = New RectangleF(r.WorldRect.X + dx, r.WorldRect.Y + dy, r.WorldRect.Width, r.WorldRect.Height)
        ElseIf TypeOf ent Is PolylineEntity Then
            Dim p = CType(ent, PolylineEntity)
            If p.Points IsNot Nothing Then
                For i = 0 To p.Points.Count - 1
                    p.Points(i) = New PointF(p.Points(i).X + dx, p.Points(i).Y + dy)
                Next
            End If
        ElseIf TypeOf ent Is MultilineEntity Then
            Dim m = CType(ent, MultilineEntity)
            If m.Points IsNot Nothing Then
                For i = 0 To m.Points.Count - 1
                    m.Points(i) = New PointF(m.Points(i).X + dx, m.Points(i).Y + dy)
                Next
            End If
        ElseIf TypeOf ent Is TextEntity Then
            Dim t = CType(ent, TextEntity)
            t.Position = New PointF(t.Position.X + dx, t.Position.Y + dy)
        ElseIf TypeOf ent Is EllipseEntity Then
            Dim ellipse = CType(ent, EllipseEntity)
            ellipse.CenterPoint = New PointF(ellipse.CenterPoint.X + dx, ellipse.CenterPoint.Y + dy)
            ' The major-axis end point is moved along with the centre, since it is handled here as
            ' an absolute point.
            ellipse.MajorAxisEndPoint = New PointF(ellipse.MajorAxisEndPoint.X + dx, ellipse.MajorAxisEndPoint.Y + dy)
        ElseIf TypeOf ent Is SplineEntity Then
            Dim spline = CType(ent, SplineEntity)
            If spline.ControlPoints IsNot Nothing Then
                For i = 0 To spline.ControlPoints.Count - 1
                    spline.ControlPoints(i) = New PointF(spline.ControlPoints(i).X + dx, spline.ControlPoints(i).Y + dy)
                Next
                spline.InvalidateCache()
            End If
        ElseIf TypeOf ent Is HatchEntity Then
            Dim hatch = CType(ent, HatchEntity)
            If hatch.BoundaryPoints IsNot Nothing Then
                For i = 0 To hatch.BoundaryPoints.Count - 1
                    hatch.BoundaryPoints(i) = New PointF(hatch.BoundaryPoints(i).X + dx, hatch.BoundaryPoints(i).Y + dy)
                Next
            End If
            If hatch.BoundaryLoops IsNot Nothing Then
                For Each [loop] In hatch.BoundaryLoops
                    ' A loop that is the same list object as BoundaryPoints is skipped so that it
                    ' is not shifted twice.
                    If [loop] Is Nothing OrElse ReferenceEquals([loop], hatch.BoundaryPoints) Then Continue For
                    For j = 0 To [loop].Count - 1
                        [loop](j) = New PointF([loop](j).X + dx, [loop](j).Y + dy)
                    Next
                Next
            End If
        ElseIf TypeOf ent Is PointEntity Then
            Dim pt = CType(ent, PointEntity)
            pt.Position = New PointF(pt.Position.X + dx, pt.Position.Y + dy)
        ElseIf TypeOf ent Is LinearDimensionEntity Then
            Dim ld = CType(ent, LinearDimensionEntity)
            ld.StartPoint = New PointF(ld.StartPoint.X + dx, ld.StartPoint.Y + dy)
            ld.EndPoint = New PointF(ld.EndPoint.X + dx, ld.EndPoint.Y + dy)
        ElseIf TypeOf ent Is AlignedDimensionEntity Then
            Dim ad = CType(ent, AlignedDimensionEntity)
            ad.ScreenStart = New PointF(ad.ScreenStart.X + dx, ad.ScreenStart.Y + dy)
            ad.ScreenEnd = New PointF(ad.ScreenEnd.X + dx, ad.ScreenEnd.Y + dy)
        ElseIf TypeOf ent Is BlockEntity Then
            Dim be = CType(ent, BlockEntity)
            be.InsertionPoint = New PointF(be.InsertionPoint.X + dx, be.InsertionPoint.Y + dy)
            ' Shift all child entities recursively
            If be.Entities IsNot Nothing Then
                For i = 0 To be.Entities.Count - 1
                    ' Each child moves by the same offset, and nested block entities recurse
                    ' further.
                    ShiftEntity(be.Entities(i), dx, dy)
                Next
            End If
            ' Invalidate cache after shifting
            be.InvalidateBlockCache()
            be.InvalidateBlockReferenceCache()
        ElseIf TypeOf ent Is BlockReference Then
            Dim br = CType(ent, BlockReference)
            br.InsertionPoint = New PointF(br.InsertionPoint.X + dx, br.InsertionPoint.Y + dy)
            ' Only the insertion point moves. The block definition it refers to is not touched.
            br.InvalidateBlockReferenceCache()
        End If
        ' This runs for every non-null entity, including types that no branch above matched.
        ent.InvalidateBoundsCache()
    End Sub
    Public Shared Function GetBlock(name As String) As Block
        If String.IsNullOrEmpty(name) Then Return Nothing
        Dim b As Block = Nothing
        ' The lookup uses the dictionary's case-insensitive comparer. A missing name returns
        ' Nothing.
        If Blocks.TryGetValue(name, b) Then
            Return b
        Else
            Return Nothing
        End If
    End Function
End Class
