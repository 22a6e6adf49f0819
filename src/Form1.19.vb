' Rotates drawing entities about a base point by an angle given in degrees, and starts or finishes
' the rotate and mirror commands of the canvas form. The three rotation routines share one chain
' of per-type branches. RotateEntityAndReturn edits the live drawing and may swap a rectangle for
' a polyline, RotateEntity edits in place and keeps a rectangle a rectangle, and
' RotateEntityForPreview skips the layer check and builds a fresh polyline for rectangles. Each
' routine converts degrees to radians once and moves every stored point through RotatePoint, while
' angle properties shift by the same degrees through NormalizeAngle. The command routines set
' stage fields and status text that later input handling reads, and CompleteMirrorCommand adds
' mirrored copies to Entities and records an undo state.
Imports System.Drawing.Drawing2D
Imports System.Drawing
Imports System.Linq
Imports System.Windows.Forms
Imports System.Text.Json
Imports Newtonsoft.Json
Imports WelveZa.Commands

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Rotates one entity for a committed rotate and returns the entity that now stands for it in
    ''' the drawing. Callers must keep the return value, because a rectangle is removed from
    ''' Entities and replaced by a new polyline. An entity that LayerManagerRef refuses for
    ''' selection comes back unchanged. The If chain is tested in order and the first matching type
    ''' wins; a type that matches no branch only has its bounds cache cleared.
    ''' </summary>
    Private Function RotateEntityAndReturn(ent As Entity, basePoint As PointF, angle As Single) As Entity
        If Not LayerManagerRef.CanSelectEntity(ent) Then Return ent

        ' Degrees become radians once for all point rotations, so 90 gives about 1.5708. Angle
        ' properties below still add the degree value.
        Dim radians As Single = CSng(angle * Math.PI / 180.0)

        ' Her nesne tipi için özel döndürme
        If TypeOf ent Is RectangleEntity Then
            ' A rectangle cannot hold a turned shape, so its corners are rotated and become a
            ' polyline. The first corner is listed again at the end, so the outline closes through
            ' its own points while IsClosed stays False.
            Dim rect = CType(ent, RectangleEntity)

            ' Rectangle'ı polyline'a çevir
            Dim pts As New List(Of PointF) From {
                New PointF(rect.WorldRect.Left, rect.WorldRect.Top),
                New PointF(rect.WorldRect.Right, rect.WorldRect.Top),
                New PointF(rect.WorldRect.Right, rect.WorldRect.Bottom),
                New PointF(rect.WorldRect.Left, rect.WorldRect.Bottom),
                New PointF(rect.WorldRect.Left, rect.WorldRect.Top)
            }

            ' Her noktayı döndür
            For i As Integer = 0 To pts.Count - 1
                pts(i) = RotatePoint(pts(i), basePoint, radians)
            Next

            ' Rectangle'ı kaldır, polyline ekle
            Entities.Remove(ent)
            Dim polyline As New PolylineEntity(pts, False) With {
                .Layer = rect.Layer,
                .Color = rect.Color,
                .LineType = rect.LineType,
                .LineWeight = rect.LineWeight,
                .IsClosed = False
            }
            ' The new polyline's cached bounds are cleared so the next hit test or extent reads
            ' the rotated corners.
            polyline.InvalidateBoundsCache()
            ' Removing and re-adding puts the polyline at the end of Entities, after every other
            ' entity, and the old rectangle reference no longer belongs to the drawing.
            Entities.Add(polyline)
            ' Only this branch marks the spatial grid dirty, because only here does an entity
            ' leave Entities and another join it; the other branches only clear the entity's
            ' bounds cache.
            MarkSpatialGridDirty()
            Return polyline

        ElseIf TypeOf ent Is LineEntity Then
            Dim line = CType(ent, LineEntity)
            ' Both endpoints turn about basePoint, so the length stays the same apart from float
            ' rounding.
            line.StartPoint = RotatePoint(line.StartPoint, basePoint, radians)
            line.EndPoint = RotatePoint(line.EndPoint, basePoint, radians)

        ElseIf TypeOf ent Is CircleEntity Then
            ' Döndürmede relative offset
            Dim circle = CType(ent, CircleEntity)
            ' Only the center moves; a circle looks the same at any angle, so its size is left
            ' untouched.
            circle.CenterPoint = RotatePoint(circle.CenterPoint, basePoint, radians)

        ElseIf TypeOf ent Is PolylineEntity Then
            Dim polyline = CType(ent, PolylineEntity)
            ' PointF is a structure, so each rotated point is written back by index rather than
            ' changed through a loop variable.
            For i As Integer = 0 To polyline.Points.Count - 1
                polyline.Points(i) = RotatePoint(polyline.Points(i), basePoint, radians)
            Next
        ElseIf TypeOf ent Is MultilineEntity Then
            Dim mline = CType(ent, MultilineEntity)
            ' A Nothing point list is left as it is; an empty list is replaced by a new empty
            ' list.
            If mline.ScreenPoints IsNot Nothing Then
                Dim rotated As New Collections.Generic.List(Of PointF)(mline.ScreenPoints.Count)
                For Each pt In mline.ScreenPoints
                    rotated.Add(RotatePoint(pt, basePoint, radians))
                Next
                ' The rotated points go into a new list that is assigned back as a whole, instead
                ' of being edited in ScreenPoints in place.
                mline.ScreenPoints = rotated
            End If

        ElseIf TypeOf ent Is TextEntity Then
            Dim txt = CType(ent, TextEntity)
            ' Text both orbits the base point and turns by the same degrees, so it stays lined up
            ' with the geometry around it.
            txt.Position = RotatePoint(txt.Position, basePoint, radians)
            ' Text rotasyonu property
            txt.Rotation = NormalizeAngle(txt.Rotation + angle)

        ElseIf TypeOf ent Is PointEntity Then
            Dim pt = CType(ent, PointEntity)
            pt.Position = RotatePoint(pt.Position, basePoint, radians)

        ElseIf TypeOf ent Is ArcEntity Then
            Dim arc = CType(ent, ArcEntity)
            arc.CenterPoint = RotatePoint(arc.CenterPoint, basePoint, radians)
            ' Arc angles are in degrees and shift by the raw angle. For example, start 30 and end
            ' 120 rotated by 90 become 120 and 210, so the sweep is unchanged.
            arc.StartAngle = NormalizeAngle(arc.StartAngle + angle)
            arc.EndAngle = NormalizeAngle(arc.EndAngle + angle)

        ElseIf TypeOf ent Is EllipseEntity Then
            Dim ellipse = CType(ent, EllipseEntity)
            ellipse.CenterPoint = RotatePoint(ellipse.CenterPoint, basePoint, radians)
            ' Major axis endpoint rotated too
            ellipse.MajorAxisEndPoint = RotatePoint(ellipse.MajorAxisEndPoint, basePoint, radians)
            ' The center and the major axis endpoint both pass through RotatePoint, and the start
            ' and end angles shift by the same degrees.
            ellipse.StartAngle = NormalizeAngle(ellipse.StartAngle + angle)
            ellipse.EndAngle = NormalizeAngle(ellipse.EndAngle + angle)

        ElseIf TypeOf ent Is SplineEntity Then
            Dim spline = CType(ent, SplineEntity)
            If spline.ControlPoints IsNot Nothing Then
                Dim rotated As New List(Of PointF)(spline.ControlPoints.Count)
                For Each pt In spline.ControlPoints
                    rotated.Add(RotatePoint(pt, basePoint, radians))
                Next
                spline.ControlPoints = rotated
            End If
            If spline.FitPoints IsNot Nothing Then
                Dim rotated As New List(Of PointF)(spline.FitPoints.Count)
                For Each pt In spline.FitPoints
                    rotated.Add(RotatePoint(pt, basePoint, radians))
                Next
                spline.FitPoints = rotated
            End If
            ' Once the control and fit points are replaced, InvalidateCache is called so any curve
            ' built from the old points is rebuilt.
            spline.InvalidateCache()
        ElseIf TypeOf ent Is HatchEntity Then
            Dim hatch = CType(ent, HatchEntity)
            ' The boundary is rotated through a lambda that captures basePoint and radians; the
            ' pattern angle then turns by the same degrees so the fill lines follow the boundary.
            hatch.TransformBoundary(Function(pt) RotatePoint(pt, basePoint, radians))
            ' Hatch pattern angle'ı güncelle
            hatch.PatternAngle = NormalizeAngle(hatch.PatternAngle + angle)

        ElseIf TypeOf ent Is LinearDimensionEntity Then
            Dim dim_ent = CType(ent, LinearDimensionEntity)
            ' Only the two measured points rotate; no other point of the dimension is changed
            ' here.
            dim_ent.StartPoint = RotatePoint(dim_ent.StartPoint, basePoint, radians)
            dim_ent.EndPoint = RotatePoint(dim_ent.EndPoint, basePoint, radians)

        ElseIf TypeOf ent Is AlignedDimensionEntity Then
            Dim dim_ent = CType(ent, AlignedDimensionEntity)
            ' The aligned dimension stores its ends as ScreenStart and ScreenEnd, and both go
            ' through the same RotatePoint as every other point.
            dim_ent.ScreenStart = RotatePoint(dim_ent.ScreenStart, basePoint, radians)
            dim_ent.ScreenEnd = RotatePoint(dim_ent.ScreenEnd, basePoint, radians)

        ElseIf TypeOf ent Is BlockEntity Then
            ' Turned with its own shapes; this path adds nothing to Entities.
            Return RotateEntityForPreview(ent, basePoint, angle)

        ElseIf TypeOf ent Is BlockReference Then
            Dim block = CType(ent, BlockReference)
            ' The insertion point orbits basePoint while Rotation adds the angle, so the block's
            ' content turns with it.
            block.InsertionPoint = RotatePoint(block.InsertionPoint, basePoint, radians)
            block.Rotation = NormalizeAngle(block.Rotation + angle)
        End If

        ' Clearing the bounds cache lets the next extent or hit test read the new positions.
        ent.InvalidateBoundsCache()
        Return ent
    End Function

    ''' <summary>
    ''' Uses the same per-type rotation as RotateEntityAndReturn but returns nothing and never swaps
    ''' an entity, so the caller's reference stays valid and Entities is not touched. Here a
    ''' rectangle stays a RectangleEntity, and there is no separate BlockEntity branch.
    ''' </summary>
    Private Sub RotateEntity(ent As Entity, basePoint As PointF, angle As Single)
        If Not LayerManagerRef.CanSelectEntity(ent) Then Exit Sub

        Dim radians As Single = CSng(angle * Math.PI / 180.0)

        ' Her nesne tipi için özel döndürme
        If TypeOf ent Is LineEntity Then
            Dim line = CType(ent, LineEntity)
            line.StartPoint = RotatePoint(line.StartPoint, basePoint, radians)
            line.EndPoint = RotatePoint(line.EndPoint, basePoint, radians)

        ElseIf TypeOf ent Is CircleEntity Then
            ' Döndürmede relative offset
            Dim circle = CType(ent, CircleEntity)
            circle.CenterPoint = RotatePoint(circle.CenterPoint, basePoint, radians)

        ElseIf TypeOf ent Is RectangleEntity Then
            Dim rect = CType(ent, RectangleEntity)
            Dim pts As New List(Of PointF) From {
                New PointF(rect.WorldRect.X, rect.WorldRect.Y),
                New PointF(rect.WorldRect.X + rect.WorldRect.Width, rect.WorldRect.Y),
                New PointF(rect.WorldRect.X + rect.WorldRect.Width, rect.WorldRect.Y + rect.WorldRect.Height),
                New PointF(rect.WorldRect.X, rect.WorldRect.Y + rect.WorldRect.Height)
            }

            ' Her köşeyi döndür
            For i As Integer = 0 To pts.Count - 1
                pts(i) = RotatePoint(pts(i), basePoint, radians)
            Next

            ' Döndürülmüş köşelerin sınır kutusu
            Dim minX As Single = pts.Min(Function(p) p.X)
            Dim minY As Single = pts.Min(Function(p) p.Y)
            Dim maxX As Single = pts.Max(Function(p) p.X)
            Dim maxY As Single = pts.Max(Function(p) p.Y)
            ' The rectangle becomes the axis-aligned box around its rotated corners, so it stays
            ' upright instead of turning. For 0,0,10,20 turned 90 about the origin, the corners go
            ' to (0,0), (0,10), (-20,10) and (-20,0), giving X -20, Y 0, width 20 and height 10.
            ' At 45 degrees the box comes out larger than the original.
            rect.WorldRect = New RectangleF(minX, minY, maxX - minX, maxY - minY)

        ElseIf TypeOf ent Is PolylineEntity Then
            Dim polyline = CType(ent, PolylineEntity)
            For i As Integer = 0 To polyline.Points.Count - 1
                polyline.Points(i) = RotatePoint(polyline.Points(i), basePoint, radians)
            Next

        ElseIf TypeOf ent Is MultilineEntity Then
            Dim mline = CType(ent, MultilineEntity)
            ' This routine skips an empty list as well as Nothing, so only a list with points is
            ' replaced.
            If mline.ScreenPoints IsNot Nothing AndAlso mline.ScreenPoints.Count > 0 Then
                Dim rotated As New List(Of PointF)(mline.ScreenPoints.Count)
                For Each pt In mline.ScreenPoints
                    rotated.Add(RotatePoint(pt, basePoint, radians))
                Next
                mline.ScreenPoints = rotated
            End If

        ElseIf TypeOf ent Is TextEntity Then
            Dim txt = CType(ent, TextEntity)
            txt.Position = RotatePoint(txt.Position, basePoint, radians)
            txt.Rotation = NormalizeAngle(txt.Rotation + angle)

        ElseIf TypeOf ent Is PointEntity Then
            Dim pt = CType(ent, PointEntity)
            pt.Position = RotatePoint(pt.Position, basePoint, radians)

        ElseIf TypeOf ent Is ArcEntity Then
            Dim arc = CType(ent, ArcEntity)
            arc.CenterPoint = RotatePoint(arc.CenterPoint, basePoint, radians)
            arc.StartAngle = NormalizeAngle(arc.StartAngle + angle)
            arc.EndAngle = NormalizeAngle(arc.EndAngle + angle)

        ElseIf TypeOf ent Is EllipseEntity Then
            Dim ellipse = CType(ent, EllipseEntity)
            ellipse.CenterPoint = RotatePoint(ellipse.CenterPoint, basePoint, radians)
            ellipse.MajorAxisEndPoint = RotatePoint(ellipse.MajorAxisEndPoint, basePoint, radians)
            ellipse.StartAngle = NormalizeAngle(ellipse.StartAngle + angle)
            ellipse.EndAngle = NormalizeAngle(ellipse.EndAngle + angle)

        ElseIf TypeOf ent Is SplineEntity Then
            Dim spline = CType(ent, SplineEntity)
            ' Control points and fit points are checked and replaced separately, so a spline that
            ' has only one of the two lists still rotates.
            If spline.ControlPoints IsNot Nothing AndAlso spline.ControlPoints.Count > 0 Then
                Dim rotated As New List(Of PointF)(spline.ControlPoints.Count)
                For Each pt In spline.ControlPoints
                    rotated.Add(RotatePoint(pt, basePoint, radians))
                Next
                spline.ControlPoints = rotated
            End If
            If spline.FitPoints IsNot Nothing AndAlso spline.FitPoints.Count > 0 Then
                Dim rotated As New List(Of PointF)(spline.FitPoints.Count)
                For Each pt In spline.FitPoints
                    rotated.Add(RotatePoint(pt, basePoint, radians))
                Next
                spline.FitPoints = rotated
            End If
            spline.InvalidateCache()

        ElseIf TypeOf ent Is HatchEntity Then
            Dim hatch = CType(ent, HatchEntity)
            hatch.TransformBoundary(Function(pt) RotatePoint(pt, basePoint, radians))
            hatch.PatternAngle = NormalizeAngle(hatch.PatternAngle + angle)

        ElseIf TypeOf ent Is LinearDimensionEntity Then
            Dim dim_ent = CType(ent, LinearDimensionEntity)
            dim_ent.StartPoint = RotatePoint(dim_ent.StartPoint, basePoint, radians)
            dim_ent.EndPoint = RotatePoint(dim_ent.EndPoint, basePoint, radians)

        ElseIf TypeOf ent Is AlignedDimensionEntity Then
            Dim dim_ent = CType(ent, AlignedDimensionEntity)
            dim_ent.ScreenStart = RotatePoint(dim_ent.ScreenStart, basePoint, radians)
            dim_ent.ScreenEnd = RotatePoint(dim_ent.ScreenEnd, basePoint, radians)

        ElseIf TypeOf ent Is BlockReference Then
            Dim block = CType(ent, BlockReference)
            ' The insertion point moves and Rotation gains the angle; the block's own shapes are
            ' not visited here.
            block.InsertionPoint = RotatePoint(block.InsertionPoint, basePoint, radians)
            block.Rotation = NormalizeAngle(block.Rotation + angle)
        End If

        ' Cached bounds are cleared for every type, including one that matched no branch.
        ent.InvalidateBoundsCache()
    End Sub

    ''' <summary>
    ''' Rotates for the live preview with no layer check. Every type except a rectangle is changed
    ''' in place and returned as itself. For a rectangle, the original is left untouched and a new
    ''' closed four-point polyline is returned, which is not added to Entities.
    ''' </summary>
    Private Function RotateEntityForPreview(ent As Entity, basePoint As PointF, angle As Single) As Entity
        Dim radians As Single = CSng(angle * Math.PI / 180.0)

        ' Her nesne tipi için özel döndürme (Preview için)
        If TypeOf ent Is LineEntity Then
            Dim line = CType(ent, LineEntity)
            line.StartPoint = RotatePoint(line.StartPoint, basePoint, radians)
            line.EndPoint = RotatePoint(line.EndPoint, basePoint, radians)

        ElseIf TypeOf ent Is CircleEntity Then
            ' Döndürmede relative offset
            Dim circle = CType(ent, CircleEntity)
            circle.CenterPoint = RotatePoint(circle.CenterPoint, basePoint, radians)

        ElseIf TypeOf ent Is RectangleEntity Then
            ' Rectangle → Polyline'a çevir (preview için)
            Dim rect = CType(ent, RectangleEntity)
            ' This uses four corners with IsClosed True, where RotateEntityAndReturn uses five
            ' points with IsClosed False; both trace the same outline.
            Dim pts As New List(Of PointF) From {
                New PointF(rect.WorldRect.Left, rect.WorldRect.Top),
                New PointF(rect.WorldRect.Right, rect.WorldRect.Top),
                New PointF(rect.WorldRect.Right, rect.WorldRect.Bottom),
                New PointF(rect.WorldRect.Left, rect.WorldRect.Bottom)
            }

            ' Her köşeyi döndür
            For i As Integer = 0 To pts.Count - 1
                pts(i) = RotatePoint(pts(i), basePoint, radians)
            Next

            ' Polyline oluştur (preview için)
            Dim previewPolyline As New PolylineEntity(pts, False) With {
                .Layer = rect.Layer,
                .Color = rect.Color,
                .LineType = rect.LineType,
                .LineWeight = rect.LineWeight,
                .IsClosed = True
            }
            previewPolyline.InvalidateBoundsCache()
            Return previewPolyline

        ElseIf TypeOf ent Is PolylineEntity Then
            Dim polyline = CType(ent, PolylineEntity)
            For i As Integer = 0 To polyline.Points.Count - 1
                polyline.Points(i) = RotatePoint(polyline.Points(i), basePoint, radians)
            Next

        ElseIf TypeOf ent Is MultilineEntity Then
            Dim mline = CType(ent, MultilineEntity)
            If mline.ScreenPoints IsNot Nothing AndAlso mline.ScreenPoints.Count > 0 Then
                Dim rotated As New Collections.Generic.List(Of PointF)(mline.ScreenPoints.Count)
                For Each pt In mline.ScreenPoints
                    rotated.Add(RotatePoint(pt, basePoint, radians))
                Next
                mline.ScreenPoints = rotated
            End If

        ElseIf TypeOf ent Is TextEntity Then
            Dim txt = CType(ent, TextEntity)
            txt.Position = RotatePoint(txt.Position, basePoint, radians)
            ' Text rotasyonu property ile
            txt.Rotation = NormalizeAngle(txt.Rotation + angle)

        ElseIf TypeOf ent Is PointEntity Then
            Dim pt = CType(ent, PointEntity)
            pt.Position = RotatePoint(pt.Position, basePoint, radians)

        ElseIf TypeOf ent Is ArcEntity Then
            Dim arc = CType(ent, ArcEntity)
            arc.CenterPoint = RotatePoint(arc.CenterPoint, basePoint, radians)
            arc.StartAngle = NormalizeAngle(arc.StartAngle + angle)
            arc.EndAngle = NormalizeAngle(arc.EndAngle + angle)

        ElseIf TypeOf ent Is EllipseEntity Then
            Dim ellipse = CType(ent, EllipseEntity)
            ellipse.CenterPoint = RotatePoint(ellipse.CenterPoint, basePoint, radians)
            ellipse.MajorAxisEndPoint = RotatePoint(ellipse.MajorAxisEndPoint, basePoint, radians)
            ellipse.StartAngle = NormalizeAngle(ellipse.StartAngle + angle)
            ellipse.EndAngle = NormalizeAngle(ellipse.EndAngle + angle)

        ElseIf TypeOf ent Is SplineEntity Then
            Dim spline = CType(ent, SplineEntity)
            If spline.ControlPoints IsNot Nothing AndAlso spline.ControlPoints.Count > 0 Then
                Dim rotated As New List(Of PointF)(spline.ControlPoints.Count)
                For Each pt In spline.ControlPoints
                    rotated.Add(RotatePoint(pt, basePoint, radians))
                Next
                spline.ControlPoints = rotated
            End If
            If spline.FitPoints IsNot Nothing AndAlso spline.FitPoints.Count > 0 Then
                Dim rotated As New List(Of PointF)(spline.FitPoints.Count)
                For Each pt In spline.FitPoints
                    rotated.Add(RotatePoint(pt, basePoint, radians))
                Next
                spline.FitPoints = rotated
            End If
            spline.InvalidateCache()

        ElseIf TypeOf ent Is HatchEntity Then
            Dim hatch = CType(ent, HatchEntity)
            hatch.TransformBoundary(Function(pt) RotatePoint(pt, basePoint, radians))
            ' Pattern angle'ı da güncelle
            hatch.PatternAngle = NormalizeAngle(hatch.PatternAngle + angle)

        ElseIf TypeOf ent Is LinearDimensionEntity Then
            Dim dim_ent = CType(ent, LinearDimensionEntity)
            dim_ent.StartPoint = RotatePoint(dim_ent.StartPoint, basePoint, radians)
            dim_ent.EndPoint = RotatePoint(dim_ent.EndPoint, basePoint, radians)

        ElseIf TypeOf ent Is AlignedDimensionEntity Then
            Dim dim_ent = CType(ent, AlignedDimensionEntity)
            dim_ent.ScreenStart = RotatePoint(dim_ent.ScreenStart, basePoint, radians)
            dim_ent.ScreenEnd = RotatePoint(dim_ent.ScreenEnd, basePoint, radians)

        ElseIf TypeOf ent Is BlockReference Then
            Dim block = CType(ent, BlockReference)
            block.InsertionPoint = RotatePoint(block.InsertionPoint, basePoint, radians)
            block.Rotation = NormalizeAngle(block.Rotation + angle)
            ' A BlockEntity's own shapes turn with it (a rectangle comes back as a polyline).
            If TypeOf ent Is BlockEntity Then
                Dim children = DirectCast(ent, BlockEntity).Entities
                For i As Integer = 0 To children.Count - 1
                    ' The recursive result is stored back, so a child rectangle is replaced by its
                    ' polyline and nested blocks turn their own children too.
                    children(i) = RotateEntityForPreview(children(i), basePoint, angle)
                Next
                ' The block cache is cleared after the children change so the block's drawing is
                ' rebuilt from the rotated shapes.
                DirectCast(ent, BlockEntity).InvalidateBlockCache()
            End If
        End If

        ent.InvalidateBoundsCache()
        Return ent
    End Function

    ''' <summary>
    ''' Shifts the point so basePoint becomes the origin, applies the 2D rotation matrix and shifts
    ''' back. With Y pointing up, a positive angle turns counterclockwise. For example, (10,0) about
    ''' (0,0) by pi/2 gives about (0,10), because the Single cosine is near zero rather than exactly
    ''' zero. Sine and cosine are computed again on each call.
    ''' </summary>
    Private Function RotatePoint(point As PointF, basePoint As PointF, radians As Single) As PointF
        Dim cos_angle As Single = CSng(Math.Cos(radians))
        Dim sin_angle As Single = CSng(Math.Sin(radians))

        Dim x As Single = point.X - basePoint.X
        Dim y As Single = point.Y - basePoint.Y

        Dim new_x As Single = x * cos_angle - y * sin_angle
        Dim new_y As Single = x * sin_angle + y * cos_angle

        Return New PointF(new_x + basePoint.X, new_y + basePoint.Y)
    End Function


    ''' <summary>
    ''' Returns the direction from fromPoint to toPoint in degrees using Atan2, so the result lies
    ''' from -180 to 180. For example, (0,0) to (1,1) gives 45, to (-1,0) gives 180 and to (0,-1)
    ''' gives -90; two equal points give 0.
    ''' </summary>
    Friend Function CalculateAngle(fromPoint As PointF, toPoint As PointF) As Single
        Dim dx As Single = toPoint.X - fromPoint.X
        Dim dy As Single = toPoint.Y - fromPoint.Y
        Return CSng(Math.Atan2(dy, dx) * 180 / Math.PI)
    End Function

    ''' <summary>
    ''' Opens the rotate command at stage 0, waiting for the base point. The reference point is
    ''' cleared to PointF.Empty so nothing from an earlier rotate carries over.
    ''' </summary>
    Private Sub StartRotateCommand()
        SetCurrentCommand("rotate")
        rotateStage = 0  ' 0: Base point bekleniyor
        rotateRefPoint = PointF.Empty

        ' Eğer zaten nesne seçili ise base point yazılmasını bekle (onayı beklemeden)
        If _selectionManager.Count > 0 Then
            ' The status text depends only on whether a selection already exists; the stage stays
            ' 0 in both cases.
            Me.KomutAdiToolStripStatusLabel1.Text = $"Döndür - {_selectionManager.Count} nesne seçili. Base point için tıklayın"
        Else
            Me.KomutAdiToolStripStatusLabel1.Text = "Döndür - Döndürülecek nesneleri seçin (Enter ile onaylayın)"
        End If

        ' Focus moves to the command line so typed coordinates or angles go there.
        Me.KomutSatiriTextBox.Focus()
    End Sub

    ''' <summary>
    ''' Opens mirror. With an existing selection it goes straight to stage 2, choosing the axis
    ''' line; otherwise it starts at stage 1, collecting objects.
    ''' </summary>
    Private Sub StartMirrorCommand()
        SetCurrentCommand("mirror")

        ' Önceden seçili nesnelerse doğrudan ayna çizgisi seçimine geç
        If _selectionManager IsNot Nothing AndAlso _selectionManager.Count > 0 Then
            mirrorStage = 2
            Me.KomutAdiToolStripStatusLabel1.Text = $"Aynala - {_selectionManager.Count} nesne seçili. Eksen çizgisini seçin"
        Else
            mirrorStage = 1
            Me.KomutAdiToolStripStatusLabel1.Text = "Aynala - Nesneleri seçin (onay için sağ tık / Enter)"
        End If

        mirrorAxisPoint1 = PointF.Empty
        mirrorAxisPoint2 = PointF.Empty
        mirrorAxisLine = Nothing
        mirrorAxisLinePreview = Nothing
        PreviewEntity = Nothing
        ' Axis points, axis lines and the preview are cleared first, and the repaint removes any
        ' preview left on the canvas.
        PanelCanvas.Invalidate()
    End Sub

    ''' <summary>
    ''' Mirrors each selected entity across the line through mirrorFirstPoint and mirrorSecondPoint
    ''' and adds the copies, keeping the originals. If the line or the selection is missing, it only
    ''' sets the status text and exits, leaving the command active.
    ''' </summary>
    Private Sub CompleteMirrorCommand()
        ' PointF.Empty equals (0,0), so an axis point exactly at the origin counts as unset here.
        If mirrorFirstPoint = PointF.Empty OrElse mirrorSecondPoint = PointF.Empty Then
            Me.KomutAdiToolStripStatusLabel1.Text = "Aynala - Geçerli bir ayna çizgisi belirleyin"
            Exit Sub
        End If

        If _selectionManager Is Nothing OrElse _selectionManager.Count = 0 Then
            Me.KomutAdiToolStripStatusLabel1.Text = "Aynala - Önce nesneleri seçin"
            Exit Sub
        End If

        Try
            Dim mirroredCount As Integer = 0

            ' ToList takes a snapshot of the selection, so the loop walks a fixed list while
            ' Entities grows.
            For Each entity In _selectionManager.Selected.ToList()
                Dim mirrored = MirrorOperation.MirrorEntity(entity, mirrorFirstPoint, mirrorSecondPoint)
                ' A Nothing result from MirrorEntity is skipped and not counted.
                If mirrored IsNot Nothing Then
                    Entities.Add(mirrored)
                    mirroredCount += 1
                End If
            Next

            If mirroredCount > 0 Then
                ' The undo state is saved only when at least one copy was added. If an exception
                ' is thrown mid-loop, copies already added stay in Entities and SaveState is not
                ' reached.
                SaveState()
                Me.KomutAdiToolStripStatusLabel1.Text = $"Aynalama tamamlandı - {mirroredCount} nesne"
            Else
                Me.KomutAdiToolStripStatusLabel1.Text = "Aynalama başarısız"
            End If

        Catch ex As Exception
            Me.KomutAdiToolStripStatusLabel1.Text = "Aynalama hatası - Tekrar deneyin"
        End Try

        ' The reset runs after both success and a caught exception, ending the command, and the
        ' repaint shows the new copies.
        ResetMirrorCommand()
        ResetCommand()
        PanelCanvas.Invalidate()
    End Sub

End Class
