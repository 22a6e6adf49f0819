Public Class MirrorOperation
    ''' <summary>
    ''' Mirrors an entity across a line defined by two points.
    ''' </summary>
    ''' <param name="originalEntity">The entity to mirror</param>
    ''' <param name="mirrorLineStart">First point defining the mirror line</param>
    ''' <param name="mirrorLineEnd">Second point defining the mirror line</param>
    ''' <returns>A new mirrored entity</returns>
    Public Shared Function MirrorEntity(originalEntity As Entity, mirrorLineStart As PointF, mirrorLineEnd As PointF) As Entity
        ' A null input gives Nothing without entering the type dispatch.
        If originalEntity Is Nothing Then Return Nothing

        Try
            ' Handle different entity types
            If TypeOf originalEntity Is LineEntity Then
                Return MirrorLine(DirectCast(originalEntity, LineEntity), mirrorLineStart, mirrorLineEnd)
            ElseIf TypeOf originalEntity Is CircleEntity Then
                Return MirrorCircle(DirectCast(originalEntity, CircleEntity), mirrorLineStart, mirrorLineEnd)
            ElseIf TypeOf originalEntity Is RectangleEntity Then
                Return MirrorRectangle(DirectCast(originalEntity, RectangleEntity), mirrorLineStart, mirrorLineEnd)
            ElseIf TypeOf originalEntity Is PolygonEntity Then
                Return MirrorPolygon(DirectCast(originalEntity, PolygonEntity), mirrorLineStart, mirrorLineEnd)
            ElseIf TypeOf originalEntity Is PolylineEntity Then
                Return MirrorPolyline(DirectCast(originalEntity, PolylineEntity), mirrorLineStart, mirrorLineEnd)
            ElseIf TypeOf originalEntity Is MultilineEntity Then
                Return MirrorMultiline(DirectCast(originalEntity, MultilineEntity), mirrorLineStart, mirrorLineEnd)
            ElseIf TypeOf originalEntity Is TextEntity Then
                Return MirrorText(DirectCast(originalEntity, TextEntity), mirrorLineStart, mirrorLineEnd)
            ElseIf TypeOf originalEntity Is PointEntity Then
                Return MirrorPoint(DirectCast(originalEntity, PointEntity), mirrorLineStart, mirrorLineEnd)
            ElseIf TypeOf originalEntity Is ArcEntity Then
                Return MirrorArc(DirectCast(originalEntity, ArcEntity), mirrorLineStart, mirrorLineEnd)
            ElseIf TypeOf originalEntity Is EllipseEntity Then
                Return MirrorEllipse(DirectCast(originalEntity, EllipseEntity), mirrorLineStart, mirrorLineEnd)
            ElseIf TypeOf originalEntity Is SplineEntity Then
                Return MirrorSpline(DirectCast(originalEntity, SplineEntity), mirrorLineStart, mirrorLineEnd)
            ElseIf TypeOf originalEntity Is HatchEntity Then
                Return MirrorHatch(DirectCast(originalEntity, HatchEntity), mirrorLineStart, mirrorLineEnd)
            ElseIf TypeOf originalEntity Is LinearDimensionEntity Then
                Return MirrorLinearDimension(DirectCast(originalEntity, LinearDimensionEntity), mirrorLineStart, mirrorLineEnd)
            ElseIf TypeOf originalEntity Is AlignedDimensionEntity Then
                Return MirrorAlignedDimension(DirectCast(originalEntity, AlignedDimensionEntity), mirrorLineStart, mirrorLineEnd)
            ElseIf TypeOf originalEntity Is AngularDimensionEntity Then
                Return MirrorAngularDimension(DirectCast(originalEntity, AngularDimensionEntity), mirrorLineStart, mirrorLineEnd)
            ElseIf TypeOf originalEntity Is BlockReference Then
                Return MirrorBlockReference(DirectCast(originalEntity, BlockReference), mirrorLineStart, mirrorLineEnd)
            Else
                ' For other entities, use bounding box approach
                Return MirrorGenericEntity(originalEntity, mirrorLineStart, mirrorLineEnd)
            End If
        Catch ex As Exception
            ' Any exception while mirroring ends up here, so callers get Nothing both for a null
            ' input and for a failure. They must check for Nothing before adding the result to a
            ' drawing.
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Mirrors a line entity across the specified line.
    ''' </summary>
    Private Shared Function MirrorLine(line As LineEntity, mirrorLineStart As PointF, mirrorLineEnd As PointF) As LineEntity
        ' Mirror both endpoints of the line
        Dim mirroredStart = MirrorPoint(line.StartPoint, mirrorLineStart, mirrorLineEnd)
        Dim mirroredEnd = MirrorPoint(line.EndPoint, mirrorLineStart, mirrorLineEnd)

        ' Create mirrored line with same properties
        Return New LineEntity(mirroredStart, mirroredEnd) With {
            .Layer = line.Layer,
            .Color = line.Color,
            .LineType = line.LineType,
            .LineWeight = line.LineWeight
        }
    End Function

    ''' <summary>
    ''' Mirrors a circle entity across the specified line.
    ''' </summary>
    Private Shared Function MirrorCircle(circle As CircleEntity, mirrorLineStart As PointF, mirrorLineEnd As PointF) As CircleEntity
        ' Mirror the center point
        Dim mirroredCenter = MirrorPoint(circle.CenterPoint, mirrorLineStart, mirrorLineEnd)

        ' Create mirrored circle with same radius
        Return New CircleEntity(mirroredCenter, circle.Radius) With {
            .Layer = circle.Layer,
            .Color = circle.Color,
            .LineType = circle.LineType,
            .LineWeight = circle.LineWeight
        }
    End Function

    ''' <summary>
    ''' Mirrors a rectangle entity across the specified line.
    ''' The resulting rectangle may become axis-aligned if the mirror line is axis-aligned.
    ''' </summary>
    Private Shared Function MirrorRectangle(rect As RectangleEntity, mirrorLineStart As PointF, mirrorLineEnd As PointF) As Entity
        ' Get the 4 corners of the rectangle
        Dim corners() As PointF = {
            New PointF(rect.WorldRect.Left, rect.WorldRect.Top),
            New PointF(rect.WorldRect.Right, rect.WorldRect.Top),
            New PointF(rect.WorldRect.Right, rect.WorldRect.Bottom),
            New PointF(rect.WorldRect.Left, rect.WorldRect.Bottom)
        }

        ' Mirror all corners
        Dim mirroredCorners As New List(Of PointF)
        For Each corner In corners
            ' Corners stay in Left-Top, Right-Top, Right-Bottom, Left-Bottom order, so the
            ' polyline below traces the same outline.
            mirroredCorners.Add(MirrorPoint(corner, mirrorLineStart, mirrorLineEnd))
        Next

        ' Check if mirror line is axis-aligned (vertical or horizontal)
        Dim isVertical = Math.Abs(mirrorLineStart.X - mirrorLineEnd.X) < 0.0001F
        Dim isHorizontal = Math.Abs(mirrorLineStart.Y - mirrorLineEnd.Y) < 0.0001F

        ' Reflecting across a vertical or horizontal line keeps the edges axis-aligned, so the
        ' min/max box of the mirrored corners is the exact result. Example: the rectangle
        ' (0,0,2,1) mirrored across x = 5 has corners at x = 10 and x = 8, giving (8,0,2,1).
        If isVertical OrElse isHorizontal Then
            ' Mirror line is axis-aligned: result is a rectangle with axis-aligned bounds
            Dim minX = mirroredCorners.Min(Function(p) p.X)
            Dim minY = mirroredCorners.Min(Function(p) p.Y)
            Dim maxX = mirroredCorners.Max(Function(p) p.X)
            Dim maxY = mirroredCorners.Max(Function(p) p.Y)

            Dim rectBounds As New RectangleF(minX, minY, maxX - minX, maxY - minY)

            ' Create a RectangleEntity (axis-aligned)
            Return New RectangleEntity(rectBounds) With {
                .Layer = rect.Layer,
                .Color = rect.Color,
                .LineType = rect.LineType,
                .LineWeight = rect.LineWeight,
                .OriginalStartPoint = MirrorPoint(rect.OriginalStartPoint, mirrorLineStart, mirrorLineEnd)
            }
        Else
            ' Mirror line is not axis-aligned: result is a rotated rectangle (polyline with 4 points)
            ' Create as PolylineEntity (rotated rectangle)
            Return New PolylineEntity(mirroredCorners, False) With {
                .Layer = rect.Layer,
                .Color = rect.Color,
                .LineType = rect.LineType,
                .LineWeight = rect.LineWeight,
                .IsClosed = True
            }
        End If
    End Function

    ''' <summary>
    ''' Mirrors a polygon entity across the specified line.
    ''' </summary>
    Private Shared Function MirrorPolygon(poly As PolygonEntity, mirrorLineStart As PointF, mirrorLineEnd As PointF) As PolygonEntity
        ' Mirror the center point
        Dim mirroredCenter = MirrorPoint(poly.CenterPoint, mirrorLineStart, mirrorLineEnd)

        ' Mirror the rotation angle
        ' Calculate where the first vertex would be, mirror it, and extract the angle
        Dim angleRad = poly.RotationAngle * (Math.PI / 180)
        Dim firstVertex = New PointF(
            poly.CenterPoint.X + CSng(Math.Cos(angleRad)) * poly.Radius,
            poly.CenterPoint.Y + CSng(Math.Sin(angleRad)) * poly.Radius
        )
        ' A regular polygon's orientation is set by its first vertex. Mirroring that vertex and
        ' measuring its angle from the mirrored centre gives the new rotation. Example: rotation
        ' 30 mirrored across the x-axis gives -30, stored as 330.
        Dim mirroredFirstVertex = MirrorPoint(firstVertex, mirrorLineStart, mirrorLineEnd)

        ' Calculate the new rotation angle from center to mirrored vertex
        Dim dx As Double = mirroredFirstVertex.X - mirroredCenter.X
        Dim dy As Double = mirroredFirstVertex.Y - mirroredCenter.Y
        Dim mirroredAngle = CSng(Math.Atan2(dy, dx) * (180 / Math.PI))
        ' Keeps the rotation in [0, 360).
        If mirroredAngle < 0 Then mirroredAngle += 360

        ' Create mirrored polygon with preserved properties
        Return New PolygonEntity(mirroredCenter, poly.Radius, poly.Sides, mirroredAngle) With {
            .IsInscribed = poly.IsInscribed,
            .Layer = poly.Layer,
            .Color = poly.Color,
            .LineType = poly.LineType,
            .LineWeight = poly.LineWeight,
            .LineWeightIsByLayer = poly.LineWeightIsByLayer,
            .LineTypeScale = poly.LineTypeScale,
            .IsVisible = poly.IsVisible
        }
    End Function

    ''' <summary>
    ''' Mirrors a polyline entity across the specified line.
    ''' </summary>
    Private Shared Function MirrorPolyline(polyline As PolylineEntity, mirrorLineStart As PointF, mirrorLineEnd As PointF) As PolylineEntity
        ' Mirror all points in the polyline
        Dim mirroredPoints As New List(Of PointF)
        For Each point In polyline.Points
            ' Point order is kept, so the mirrored polyline is traced in the same vertex order.
            mirroredPoints.Add(MirrorPoint(point, mirrorLineStart, mirrorLineEnd))
        Next

        ' Create mirrored polyline with same properties
        Return New PolylineEntity(mirroredPoints, False) With {
            .Layer = polyline.Layer,
            .Color = polyline.Color,
            .LineType = polyline.LineType,
            .LineWeight = polyline.LineWeight,
            .IsClosed = polyline.IsClosed
        }
    End Function

    ''' <summary>
    ''' Mirrors a text entity across the specified line.
    ''' The text will be readable (not mirrored/reversed).
    ''' </summary>
    Private Shared Function MirrorText(text As TextEntity, mirrorLineStart As PointF, mirrorLineEnd As PointF) As TextEntity
        ' Mirror the position
        Dim mirroredPos = MirrorPoint(text.Position, mirrorLineStart, mirrorLineEnd)

        ' Calculate the angle of the mirror line
        Dim mirrorAngle = CalculateMirrorAngle(mirrorLineStart, mirrorLineEnd)

        ' Mirror the rotation angle (so text remains readable)
        ' The text should not be reversed
        Dim mirroredRotation = (2 * mirrorAngle - text.Rotation) Mod 360
        If mirroredRotation < 0 Then mirroredRotation += 360

        ' Create mirrored text with same properties
        Return New TextEntity(mirroredPos, text.TextString) With {
            .Layer = text.Layer,
            .Color = text.Color,
            .LineType = text.LineType,
            .LineWeight = text.LineWeight,
            .FontFamily = text.FontFamily,
            .TextHeight = text.TextHeight,
            .FontStyle = text.FontStyle,
            .Alignment = text.Alignment,
            .Rotation = mirroredRotation
        }
    End Function

    ''' <summary>
    ''' Mirrors a point entity across the specified line.
    ''' </summary>
    Private Shared Function MirrorPoint(pointEnt As PointEntity, mirrorLineStart As PointF, mirrorLineEnd As PointF) As PointEntity
        ' Mirror the position
        Dim mirroredPos = MirrorPoint(pointEnt.Position, mirrorLineStart, mirrorLineEnd)

        ' Create mirrored point with same properties
        Return New PointEntity(mirroredPos) With {
            .Layer = pointEnt.Layer,
            .Color = pointEnt.Color,
            .LineType = pointEnt.LineType,
            .LineWeight = pointEnt.LineWeight
        }
    End Function

    ''' <summary>
    ''' Generic mirror operation using bounding box approach.
    ''' Used as fallback for entity types not explicitly handled.
    ''' </summary>
    Private Shared Function MirrorGenericEntity(entity As Entity, mirrorLineStart As PointF, mirrorLineEnd As PointF) As Entity
        ' Get the bounding box of the entity (in world coordinates)
        Dim bounds = entity.GetBoundingBox()

        ' An entity with an empty bounding box is returned as an unmoved clone.
        If bounds.IsEmpty Then Return entity.Clone()

        ' Get the four corners of the bounding box
        Dim corners() As PointF = {
            New PointF(bounds.Left, bounds.Top),
            New PointF(bounds.Right, bounds.Top),
            New PointF(bounds.Right, bounds.Bottom),
            New PointF(bounds.Left, bounds.Bottom)
        }

        ' Mirror all four corners
        Dim mirroredCorners() As PointF = corners.Select(Function(corner) MirrorPoint(corner, mirrorLineStart, mirrorLineEnd)).ToArray()

        ' Calculate new bounding box from mirrored corners
        Dim newBounds = GetBoundingBoxFromPoints(mirroredCorners)

        ' Clone the entity and move it to the mirrored location
        Dim mirroredEntity = entity.Clone()

        ' Special handling for entities where we can move the start point
        If TypeOf mirroredEntity Is LineEntity Then
            Dim line = DirectCast(mirroredEntity, LineEntity)
            line.StartPoint = MirrorPoint(line.StartPoint, mirrorLineStart, mirrorLineEnd)
            line.EndPoint = MirrorPoint(line.EndPoint, mirrorLineStart, mirrorLineEnd)
        ElseIf TypeOf mirroredEntity Is CircleEntity Then
            Dim circle = DirectCast(mirroredEntity, CircleEntity)
            circle.CenterPoint = MirrorPoint(circle.CenterPoint, mirrorLineStart, mirrorLineEnd)
        End If

        Return mirroredEntity
    End Function

    ''' <summary>
    ''' Mirrors a point across a line defined by two points.
    ''' </summary>
    Public Shared Function MirrorPoint(point As PointF, lineStart As PointF, lineEnd As PointF) As PointF
        ' Calculate the line's direction vector
        Dim dx As Single = lineEnd.X - lineStart.X
        Dim dy As Single = lineEnd.Y - lineStart.Y

        ' Calculate the line's length squared
        Dim lengthSquared As Single = dx * dx + dy * dy

        ' If line length is zero, return original point
        If lengthSquared = 0 Then Return point

        ' Calculate projection of point onto the line
        Dim t As Single = ((point.X - lineStart.X) * dx + (point.Y - lineStart.Y) * dy) / lengthSquared

        ' Calculate the closest point on the line
        Dim closestPoint As New PointF(lineStart.X + t * dx, lineStart.Y + t * dy)

        ' Calculate the mirrored point
        Return New PointF(
            2 * closestPoint.X - point.X,
            2 * closestPoint.Y - point.Y
        )
    End Function

    ''' <summary>
    ''' Helper to get corner points from a rectangle.
    ''' </summary>
    Private Shared Function GetRectangleCorners(rect As RectangleF) As PointF()
        Return {
            New PointF(rect.Left, rect.Top),
            New PointF(rect.Right, rect.Top),
            New PointF(rect.Right, rect.Bottom),
            New PointF(rect.Left, rect.Bottom)
        }
    End Function

    ''' <summary>
    ''' Helper to calculate bounding box from an array of points.
    ''' </summary>
    Private Shared Function GetBoundingBoxFromPoints(points() As PointF) As RectangleF
        ' An empty point array gives RectangleF.Empty instead of letting Min/Max throw on an empty
        ' sequence.
        If points.Length = 0 Then Return RectangleF.Empty

        Dim minX = points.Min(Function(p) p.X)
        Dim minY = points.Min(Function(p) p.Y)
        Dim maxX = points.Max(Function(p) p.X)
        Dim maxY = points.Max(Function(p) p.Y)

        Return New RectangleF(minX, minY, maxX - minX, maxY - minY)
    End Function

    ''' <summary>
    ''' Helper to calculate the angle of a mirror line.
    ''' </summary>
    Private Shared Function CalculateMirrorAngle(mirrorLineStart As PointF, mirrorLineEnd As PointF) As Single
        Dim dx = mirrorLineEnd.X - mirrorLineStart.X
        Dim dy = mirrorLineEnd.Y - mirrorLineStart.Y
        ' The result is in (-180, 180], not normalised to [0, 360).
        Return CSng(Math.Atan2(dy, dx) * 180 / Math.PI)
    End Function

    ''' <summary>
    ''' Mirrors a block reference across the specified line by creating a temporary mirrored block.
    ''' </summary>
    Private Shared Function MirrorBlockReference(blockRef As BlockReference, mirrorLineStart As PointF, mirrorLineEnd As PointF) As BlockEntity
        ' A BlockEntity with its own shapes carries them already placed; otherwise the block
        ' definition is used.
        Dim inlineBlock = TryCast(blockRef, BlockEntity)
        Dim hasInline = inlineBlock IsNot Nothing AndAlso inlineBlock.Entities.Count > 0
        Dim originalBlock = BlockManager.GetBlock(blockRef.BlockName)
        If originalBlock Is Nothing AndAlso Not hasInline Then Return Nothing

        ' Create a temporary mirrored version of the block
        ' First, place copies of the block's entities as the reference shows them: Explode
        ' applies its scale, rotation and insertion point.
        Dim localMirroredEnts As New List(Of Entity)
        ' The block's entities are cloned, so the stored definition is never modified.
        For Each ent In If(hasInline, inlineBlock.Entities, blockRef.Explode())
            Dim localEnt = ent.Clone()
            localMirroredEnts.Add(localEnt)
        Next

        ' Now mirror these local entities
        Dim mirroredLocalEnts As New List(Of Entity)
        For Each ent In localMirroredEnts
            ' This recurses through MirrorEntity. A nested BlockReference therefore creates its
            ' own temporary block, and any child that fails to mirror is left out of the new
            ' block.
            Dim mirroredEnt = MirrorEntity(ent, mirrorLineStart, mirrorLineEnd)
            If mirroredEnt IsNot Nothing Then
                mirroredLocalEnts.Add(mirroredEnt)
            End If
        Next

        ' Create a temporary mirrored block
        Dim tempBlockName = blockRef.BlockName & "_M_" & Guid.NewGuid().ToString("N").Substring(0, 6)
        Dim mirroredInsertionPoint = MirrorPoint(blockRef.InsertionPoint, mirrorLineStart, mirrorLineEnd)
        ' The mirrored entities are in world coordinates and are registered with the mirrored
        ' insertion point as the block's base point.
        BlockManager.CreateBlock(tempBlockName, mirroredInsertionPoint, mirroredLocalEnts)

        ' Create a new block with the mirrored block; it carries the mirrored entities as placed,
        ' so its scale stays 1, as the temporary block holds them.
        Dim mirroredBlock As New BlockEntity() With {
            .BlockName = tempBlockName,
            .InsertionPoint = mirroredInsertionPoint,
            .Rotation = 0,
            .Layer = blockRef.Layer,
            .Color = blockRef.Color,
            .LineType = blockRef.LineType,
            .LineWeight = blockRef.LineWeight
        }
        mirroredBlock.Entities.AddRange(mirroredLocalEnts)
        Return mirroredBlock
    End Function

    ''' <summary>
    ''' Helper method to move an entity by delta (for local coordinate transformations)
    ''' </summary>
    Private Shared Sub MoveEntityLocal(ent As Entity, dx As Single, dy As Single)
        If ent Is Nothing Then Return

        If TypeOf ent Is LineEntity Then
            Dim l = DirectCast(ent, LineEntity)
            l.StartPoint = New PointF(l.StartPoint.X + dx, l.StartPoint.Y + dy)
            l.EndPoint = New PointF(l.EndPoint.X + dx, l.EndPoint.Y + dy)
        ElseIf TypeOf ent Is CircleEntity Then
            Dim c = DirectCast(ent, CircleEntity)
            c.CenterPoint = New PointF(c.CenterPoint.X + dx, c.CenterPoint.Y + dy)
        ElseIf TypeOf ent Is RectangleEntity Then
            Dim r = DirectCast(ent, RectangleEntity)
            r.WorldRect = New RectangleF(r.WorldRect.X + dx, r.WorldRect.Y + dy, r.WorldRect.Width, r.WorldRect.Height)
        ElseIf TypeOf ent Is PolygonEntity Then
            Dim p = DirectCast(ent, PolygonEntity)
            p.CenterPoint = New PointF(p.CenterPoint.X + dx, p.CenterPoint.Y + dy)
        ElseIf TypeOf ent Is PolylineEntity Then
            Dim pl = DirectCast(ent, PolylineEntity)
            For i = 0 To pl.Points.Count - 1
                pl.Points(i) = New PointF(pl.Points(i).X + dx, pl.Points(i).Y + dy)
            Next
        ElseIf TypeOf ent Is MultilineEntity Then
            Dim ml = DirectCast(ent, MultilineEntity)
            For i = 0 To ml.Points.Count - 1
                ml.Points(i) = New PointF(ml.Points(i).X + dx, ml.Points(i).Y + dy)
            Next
        ElseIf TypeOf ent Is TextEntity Then
            Dim t = DirectCast(ent, TextEntity)
            t.Position = New PointF(t.Position.X + dx, t.Position.Y + dy)
        ElseIf TypeOf ent Is ArcEntity Then
            Dim a = DirectCast(ent, ArcEntity)
            a.CenterPoint = New PointF(a.CenterPoint.X + dx, a.CenterPoint.Y + dy)
        ElseIf TypeOf ent Is EllipseEntity Then
            Dim e = DirectCast(ent, EllipseEntity)
            e.CenterPoint = New PointF(e.CenterPoint.X + dx, e.CenterPoint.Y + dy)
            e.MajorAxisEndPoint = New PointF(e.MajorAxisEndPoint.X + dx, e.MajorAxisEndPoint.Y + dy)
        ElseIf TypeOf ent Is SplineEntity Then
            Dim s = DirectCast(ent, SplineEntity)
            For i = 0 To s.ControlPoints.Count - 1
                s.ControlPoints(i) = New PointF(s.ControlPoints(i).X + dx, s.ControlPoints(i).Y + dy)
            Next
        ElseIf TypeOf ent Is PointEntity Then
            Dim point = DirectCast(ent, PointEntity)
            point.Position = New PointF(point.Position.X + dx, point.Position.Y + dy)
        ElseIf TypeOf ent Is LinearDimensionEntity Then
            Dim ld = DirectCast(ent, LinearDimensionEntity)
            ld.StartPoint = New PointF(ld.StartPoint.X + dx, ld.StartPoint.Y + dy)
            ld.EndPoint = New PointF(ld.EndPoint.X + dx, ld.EndPoint.Y + dy)
        ElseIf TypeOf ent Is AlignedDimensionEntity Then
            Dim ad = DirectCast(ent, AlignedDimensionEntity)
            ad.ScreenStart = New PointF(ad.ScreenStart.X + dx, ad.ScreenStart.Y + dy)
            ad.ScreenEnd = New PointF(ad.ScreenEnd.X + dx, ad.ScreenEnd.Y + dy)
        ElseIf TypeOf ent Is AngularDimensionEntity Then
            Dim ang = DirectCast(ent, AngularDimensionEntity)
            ang.VertexPoint = New PointF(ang.VertexPoint.X + dx, ang.VertexPoint.Y + dy)
            ang.Ray1Point = New PointF(ang.Ray1Point.X + dx, ang.Ray1Point.Y + dy)
            ang.Ray2Point = New PointF(ang.Ray2Point.X + dx, ang.Ray2Point.Y + dy)
            ' The text override position is optional and only moved when it is set, so an unset
            ' override stays unset.
            If ang.TextPositionOverride.HasValue Then
                ang.TextPositionOverride = New PointF(ang.TextPositionOverride.Value.X + dx, ang.TextPositionOverride.Value.Y + dy)
            End If
        ElseIf TypeOf ent Is HatchEntity Then
            Dim h = DirectCast(ent, HatchEntity)
            h.TransformBoundary(Function(p) New PointF(p.X + dx, p.Y + dy))
        End If
    End Sub

    ''' <summary>
    ''' Mirrors an arc entity across the specified line.
    ''' </summary>
    Private Shared Function MirrorArc(arc As ArcEntity, mirrorLineStart As PointF, mirrorLineEnd As PointF) As ArcEntity
        ' Mirror the center point
        Dim mirroredCenter = MirrorPoint(arc.CenterPoint, mirrorLineStart, mirrorLineEnd)

        ' Calculate the actual start and end points of the arc in world coordinates
        Dim startPoint = New PointF(
            arc.CenterPoint.X + arc.Radius * CSng(Math.Cos(arc.StartAngle * Math.PI / 180)),
            arc.CenterPoint.Y + arc.Radius * CSng(Math.Sin(arc.StartAngle * Math.PI / 180))
        )
        Dim endPoint = New PointF(
            arc.CenterPoint.X + arc.Radius * CSng(Math.Cos(arc.EndAngle * Math.PI / 180)),
            arc.CenterPoint.Y + arc.Radius * CSng(Math.Sin(arc.EndAngle * Math.PI / 180))
        )

        ' Mirror the start and end points
        Dim mirroredStartPoint = MirrorPoint(startPoint, mirrorLineStart, mirrorLineEnd)
        Dim mirroredEndPoint = MirrorPoint(endPoint, mirrorLineStart, mirrorLineEnd)

        ' Calculate the angles from the center to the mirrored points
        Dim mirroredStartAngle = CalculateAngleFromCenter(mirroredCenter, mirroredStartPoint)
        Dim mirroredEndAngle = CalculateAngleFromCenter(mirroredCenter, mirroredEndPoint)

        ' Determine which angle should be start and which should be end
        ' based on the original angular extent
        Dim originalExtent = arc.EndAngle - arc.StartAngle
        If originalExtent < 0 Then originalExtent += 360

        ' Calculate the extent from mirrored start to mirrored end
        Dim mirroredExtent = mirroredEndAngle - mirroredStartAngle
        If mirroredExtent < 0 Then mirroredExtent += 360

        ' The mirroring operation reverses the direction of the arc.
        ' If the extent doesn't match, swap the angles.
        Dim finalStartAngle As Single
        Dim finalEndAngle As Single

        ' Reflection reverses the sweep direction. Example: an arc from 0 to 90 mirrored across
        ' the x-axis gives mirrored angles 0 and 270, an extent of 270. That is further from the
        ' original 90 than from 360 - 90, so the ends are swapped to give 270 to 0, which again
        ' spans 90 degrees.
        ' A half circle is as near to both, and it is swapped too.
        If Math.Abs(mirroredExtent - originalExtent) >= Math.Abs(mirroredExtent - (360 - originalExtent)) Then
            ' The mirrored arc goes in the wrong direction, swap angles
            finalStartAngle = mirroredEndAngle
            finalEndAngle = mirroredStartAngle
        Else
            finalStartAngle = mirroredStartAngle
            finalEndAngle = mirroredEndAngle
        End If

        ' Create mirrored arc with calculated angles
        Return New ArcEntity(mirroredCenter, arc.Radius, finalStartAngle, finalEndAngle) With {
            .Layer = arc.Layer,
            .Color = arc.Color,
            .LineType = arc.LineType,
            .LineWeight = arc.LineWeight
        }
    End Function

    ''' <summary>
    ''' Helper to calculate angle from center to a point (in degrees, 0-360).
    ''' </summary>
    Private Shared Function CalculateAngleFromCenter(center As PointF, point As PointF) As Single
        Dim dx = point.X - center.X
        Dim dy = point.Y - center.Y
        Dim angle = Math.Atan2(dy, dx) * 180 / Math.PI
        If angle < 0 Then angle += 360
        Return CSng(angle)
    End Function

    ''' <summary>
    ''' Mirrors a multiline entity across the specified line.
    ''' </summary>
    Private Shared Function MirrorMultiline(ml As MultilineEntity, mirrorLineStart As PointF, mirrorLineEnd As PointF) As MultilineEntity
        ' Mirror all points in the multiline
        Dim mirroredPoints As New List(Of PointF)
        For Each point In ml.Points
            ' Point order is kept, and the offset distance and line count are copied unchanged.
            mirroredPoints.Add(MirrorPoint(point, mirrorLineStart, mirrorLineEnd))
        Next

        ' Create mirrored multiline with same properties
        Return New MultilineEntity(mirroredPoints, ml.OffsetDistance, ml.NumberOfLines, "Center") With {
            .Layer = ml.Layer,
            .Color = ml.Color,
            .LineType = ml.LineType,
            .LineWeight = ml.LineWeight
        }
    End Function

    ''' <summary>
    ''' Mirrors an ellipse entity across the specified line.
    ''' </summary>
    Private Shared Function MirrorEllipse(el As EllipseEntity, mirrorLineStart As PointF, mirrorLineEnd As PointF) As EllipseEntity
        ' Mirror the center point and major axis end point
        Dim mirroredCenter = MirrorPoint(el.CenterPoint, mirrorLineStart, mirrorLineEnd)
        ' The major axis end point is an absolute position, so it is mirrored like any other
        ' point. Its offset from the centre is not reflected separately.
        Dim mirroredMajorAxis = MirrorPoint(el.MajorAxisEndPoint, mirrorLineStart, mirrorLineEnd)

        ' Calculate mirrored start and end angles
        ' The mirrored minor axis points the other way, so a parameter t becomes -t.
        Dim mirroredEndAngle = (360 - el.EndAngle) Mod 360
        Dim mirroredStartAngle = (360 - el.StartAngle) Mod 360

        If mirroredEndAngle < 0 Then mirroredEndAngle += 360
        If mirroredStartAngle < 0 Then mirroredStartAngle += 360

        ' Create mirrored ellipse
        Return New EllipseEntity(mirroredCenter, mirroredMajorAxis, el.MinorAxisRatio, mirroredEndAngle, mirroredStartAngle) With {
            .Layer = el.Layer,
            .Color = el.Color,
            .LineType = el.LineType,
            .LineWeight = el.LineWeight
        }
    End Function

    ''' <summary>
    ''' Mirrors a spline entity across the specified line.
    ''' </summary>
    Private Shared Function MirrorSpline(sp As SplineEntity, mirrorLineStart As PointF, mirrorLineEnd As PointF) As SplineEntity
        ' Mirror all control points
        Dim mirroredControlPoints As New List(Of PointF)
        For Each controlPoint In sp.ControlPoints
            ' Control points keep their order and the degree is copied, so the curve is the exact
            ' mirror image of the original.
            mirroredControlPoints.Add(MirrorPoint(controlPoint, mirrorLineStart, mirrorLineEnd))
        Next

        ' Create mirrored spline with same properties
        Return New SplineEntity(mirroredControlPoints, sp.Degree) With {
            .Layer = sp.Layer,
            .Color = sp.Color,
            .LineType = sp.LineType,
            .LineWeight = sp.LineWeight,
            .IsClosed = sp.IsClosed
        }
    End Function

    ''' <summary>
    ''' Mirrors a hatch entity across the specified line.
    ''' </summary>
    Private Shared Function MirrorHatch(hatch As HatchEntity, mirrorLineStart As PointF, mirrorLineEnd As PointF) As HatchEntity
        ' Mirror all boundary points of every loop
        Dim mirroredLoops = hatch.GetActiveLoops().Select(Function(l) l.Select(Function(p) MirrorPoint(p, mirrorLineStart, mirrorLineEnd)).ToList()).ToList()

        ' Boundary points keep their order, and the pattern name, scale and angle are copied
        ' unchanged.
        Return New HatchEntity(mirroredLoops) With {
            .Layer = hatch.Layer,
            .Color = hatch.Color,
            .LineType = hatch.LineType,
            .LineWeight = hatch.LineWeight,
            .HatchPattern = hatch.HatchPattern,
            .PatternScale = hatch.PatternScale,
            .PatternAngle = hatch.PatternAngle
        }
    End Function

    ''' <summary>
    ''' Mirrors a linear dimension entity across the specified line.
    ''' </summary>
    Private Shared Function MirrorLinearDimension(dimEnt As LinearDimensionEntity, mirrorLineStart As PointF, mirrorLineEnd As PointF) As LinearDimensionEntity
        ' Mirror both dimension points
        Dim mirroredStart = MirrorPoint(dimEnt.StartPoint, mirrorLineStart, mirrorLineEnd)
        Dim mirroredEnd = MirrorPoint(dimEnt.EndPoint, mirrorLineStart, mirrorLineEnd)

        ' Invert the dimension line offset
        Dim mirroredOffset = -dimEnt.DimensionLineOffset

        ' Create mirrored dimension with same properties
        Return New LinearDimensionEntity(mirroredStart, mirroredEnd) With {
            .Layer = dimEnt.Layer,
            .Color = dimEnt.Color,
            .LineType = dimEnt.LineType,
            .LineWeight = dimEnt.LineWeight,
            .DimensionLineOffset = mirroredOffset,
            .TextOverride = dimEnt.TextOverride,
            .TextHeight = dimEnt.TextHeight
        }
    End Function

    ''' <summary>
    ''' Mirrors an aligned dimension entity across the specified line.
    ''' </summary>
    Private Shared Function MirrorAlignedDimension(dimEnt As AlignedDimensionEntity, mirrorLineStart As PointF, mirrorLineEnd As PointF) As AlignedDimensionEntity
        ' Mirror both screen points
        Dim mirroredStart = MirrorPoint(dimEnt.ScreenStart, mirrorLineStart, mirrorLineEnd)
        Dim mirroredEnd = MirrorPoint(dimEnt.ScreenEnd, mirrorLineStart, mirrorLineEnd)

        ' Create mirrored dimension with same properties
        Return New AlignedDimensionEntity(mirroredStart, mirroredEnd) With {
            .ScreenEnd = mirroredEnd,
            .Layer = dimEnt.Layer,
            .Color = dimEnt.Color,
            .LineType = dimEnt.LineType,
            .LineWeight = dimEnt.LineWeight,
            .DimensionLineOffset = -dimEnt.DimensionLineOffset,
            .TextOverride = dimEnt.TextOverride,
            .TextHeight = dimEnt.TextHeight
        }
    End Function

    ''' <summary>
    ''' Mirrors an angular dimension entity across the specified line.
    ''' </summary>
    Private Shared Function MirrorAngularDimension(dimEnt As AngularDimensionEntity, mirrorLineStart As PointF, mirrorLineEnd As PointF) As AngularDimensionEntity
        ' Mirror all three points (vertex and the two rays)
        Dim mirroredVertex = MirrorPoint(dimEnt.VertexPoint, mirrorLineStart, mirrorLineEnd)
        Dim mirroredRay1 = MirrorPoint(dimEnt.Ray1Point, mirrorLineStart, mirrorLineEnd)
        Dim mirroredRay2 = MirrorPoint(dimEnt.Ray2Point, mirrorLineStart, mirrorLineEnd)

        ' Create mirrored angular dimension with same properties
        Dim mirroredDim = New AngularDimensionEntity(mirroredVertex, mirroredRay1, mirroredRay2, dimEnt.ArcRadius) With {
            .Layer = dimEnt.Layer,
            .Color = dimEnt.Color,
            .LineType = dimEnt.LineType,
            .LineWeight = dimEnt.LineWeight,
            .LineWeightIsByLayer = dimEnt.LineWeightIsByLayer,
            .LineTypeScale = dimEnt.LineTypeScale,
            .TextHeight = dimEnt.TextHeight,
            .TextOverride = dimEnt.TextOverride,
            .DimensionStyleName = dimEnt.DimensionStyleName,
            .IsVisible = dimEnt.IsVisible
        }

        ' Mirror the optional text position override if it exists
        If dimEnt.TextPositionOverride.HasValue Then
            mirroredDim.TextPositionOverride = MirrorPoint(dimEnt.TextPositionOverride.Value, mirrorLineStart, mirrorLineEnd)
        End If

        Return mirroredDim
    End Function
End Class
