' Draws a red dashed outline over the selected entity and handles the command-line text box:
' keyboard shortcuts, Space toggles, Enter-submitted input, coordinate parsing and polygon
' creation. DrawSelectionHighlight projects each entity's world geometry with WorldToScreen, drops
' points that fail IsSafeScreenPoint, and keeps shapes within ±30000 pixels before calling GDI+.
' KomutSatiriTextBox_KeyDown handles a key in a fixed priority: Ctrl shortcuts, Space toggles for
' multiline and polygon, F8, and then, for Enter only, delta input, the rectangle size prompt, the
' active polygon command and finally ProcessCommand. Rectangles created here and polygons created
' in FinalizePolygonDrawing follow the same order: apply active drawing properties, add to
' Entities, SaveState, ResetCommand, then report on the status label.
Imports System.Drawing.Drawing2D
Imports System.Globalization

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Returns at once for Nothing. Branches are tested in order and the first matching TypeOf
    ''' wins. Any entity type not listed falls to the final branch, which outlines its snap points.
    ''' </summary>
    Private Sub DrawSelectionHighlight(g As Graphics, ent As Entity)
        ' Geçerli seçili objeyi seçilmesi konusunda kullanıcıyı bilgilendirmek için Kırmızı dsahed çizgiler ile belirginleştiriyoruz.
        If ent Is Nothing Then Return
        ' Any exception raised while drawing the highlight is caught and discarded, so the
        ' highlight is skipped and the caller's paint continues.
        Try
            ' One 2-pixel red dashed pen serves every branch. The Using block disposes it on every
            ' exit, including the early Returns inside the branches.
            Using p As New Pen(Color.Red, 2) With {.DashStyle = DashStyle.Dash}
                If TypeOf ent Is LineEntity Then
                    Dim lin = CType(ent, LineEntity)
                    Dim s = WorldToScreen(lin.StartPoint) : Dim e2 = WorldToScreen(lin.EndPoint)
                    ' The segment is drawn only when both projected ends pass IsSafeScreenPoint;
                    ' otherwise no part of it is drawn.
                    If IsSafeScreenPoint(s) AndAlso IsSafeScreenPoint(e2) Then g.DrawLine(p, s, e2)
                ElseIf TypeOf ent Is CircleEntity Then
                    Dim c = CType(ent, CircleEntity)
                    Dim cScr = WorldToScreen(c.CenterPoint)
                    ' The pixel radius comes from projecting the point one radius to the right of
                    ' the centre and taking the screen X distance, so it follows the current zoom.
                    ' Abs keeps it positive in whichever direction X maps.
                    Dim r2 = WorldToScreen(New PointF(c.CenterPoint.X + c.Radius, c.CenterPoint.Y))
                    Dim rPix = Math.Abs(r2.X - cScr.X)
                    ' Büyük pozitif karaktedede güveensizfeature fix -> Dairenin çok büyük yaklaşılmasından kaynaklı selection highlightı da çok büyük olutuğu için sayfadan çok uzaklaşabiliyor. Karakter hatalarını higlightı engelliyerek düzeltiyoruz.
                    If IsSafeScreenPoint(cScr) AndAlso rPix >= 1 AndAlso rPix <= 30000 AndAlso
                    cScr.X - rPix > -30000 AndAlso cScr.X + rPix < 30000 AndAlso
                    cScr.Y - rPix > -30000 AndAlso cScr.Y + rPix < 30000 Then
                        ' Example: centre at screen (100,100) with rPix 50 gives the bounding box
                        ' (50,50,100,100). Circles under 1 pixel, or reaching past ±30000 on
                        ' either axis, are not drawn.
                        g.DrawEllipse(p, cScr.X - rPix, cScr.Y - rPix, rPix * 2, rPix * 2)
                    End If
                ElseIf TypeOf ent Is ArcEntity Then
                    Dim arc = CType(ent, ArcEntity)
                    ' A zero or negative radius ends the method because there is no arc to
                    ' outline.
                    If arc.Radius <= 0 Then Return
                    Dim arcCScr = WorldToScreen(arc.CenterPoint)
                    If Not IsSafeScreenPoint(arcCScr) Then Return
                    Dim rPt = WorldToScreen(New PointF(arc.CenterPoint.X + arc.Radius, arc.CenterPoint.Y))
                    Dim rPix = Math.Abs(rPt.X - arcCScr.X)
                    ' Daire benzeri FIX -> Ya çok büyük yakınlaşma sonucu daire sayfadan büyüyünce highlight daire de büyüyor ekrandan çıkıyor.
                    If rPix < 0.5 Then Return 'çok küçük -> boyu düşük zoomta üstekinin tersinede olabilir
                    If rPix > 30000 Then Return 'Bu da çok büyük
                    ' World angles run counterclockwise, but GDI+ angles run clockwise on a Y-down
                    ' screen. Mirroring swaps the ends: StartAngle 0 and EndAngle 90 give startGDI
                    ' 270 and endGDI 360, which is a 90° sweep over the upper-right quarter.
                    Dim startGDI As Single = 360 - arc.EndAngle
                    Dim endGDI As Single = 360 - arc.StartAngle
                    Dim sweepGDI As Single = endGDI - startGDI
                    ' Wrapping handles arcs that cross 0°. Start 350 and end 10 give startGDI 350
                    ' and endGDI 10, so the sweep is -340 + 360 = 20.
                    If sweepGDI < 0 Then sweepGDI += 360
                    ' Equal start and end angles give a zero sweep, which is raised to 0.5° so
                    ' that a mark is still drawn.
                    If sweepGDI < 0.5 Then sweepGDI = 0.5
                    ' The diameter is never below one pixel, so DrawArc always gets a non-empty
                    ' rectangle.
                    Dim diamArc As Single = Math.Max(1.0F, CSng(rPix * 2))
                    ' The arc's full bounding square must stay inside ±30000 on both axes, the
                    ' same limit the circle branch uses.
                    If arcCScr.X - rPix > -30000 AndAlso arcCScr.X + rPix < 30000 AndAlso
                                    arcCScr.Y - rPix > -30000 AndAlso arcCScr.Y + rPix < 30000 Then
                        g.DrawArc(p, arcCScr.X - rPix, arcCScr.Y - rPix, diamArc, diamArc, startGDI, sweepGDI)
                    End If
                ElseIf TypeOf ent Is PolylineEntity Then
                    Dim pl = CType(ent, PolylineEntity)
                    ' A polyline needs at least two vertices before projection and at least two
                    ' safe screen points after it.
                    If pl.Points.Count < 2 Then Return
                    ' Vertices that fail IsSafeScreenPoint are removed, not clipped, so the
                    ' outline joins the remaining neighbours directly.
                    Dim screenPts = pl.Points.Select(Function(pt) WorldToScreen(pt)).Where(Function(sp) IsSafeScreenPoint(sp)).ToList()
                    If screenPts.Count < 2 Then Return

                    ' A closed polyline is outlined as a polygon only when at least three safe
                    ' points remain; otherwise it is drawn as open lines.
                    If pl.IsClosed AndAlso screenPts.Count >= 3 Then
                        ' tekrardan FIX :Clipping düzeltmesi, kapanış için son noktayı kaldır
                        If Math.Abs(screenPts(0).X - screenPts(screenPts.Count - 1).X) < 1 AndAlso
                           Math.Abs(screenPts(0).Y - screenPts(screenPts.Count - 1).Y) < 1 Then
                            ' DrawPolygon closes the shape itself. A last point that repeats the
                            ' first within 1 pixel is removed so the closing edge is not doubled.
                            screenPts.RemoveAt(screenPts.Count - 1)
                        End If
                        ' The count is checked again because the removal can leave only two
                        ' points; in that case nothing is drawn.
                        If screenPts.Count >= 3 Then g.DrawPolygon(p, screenPts.ToArray())
                    Else
                        ' Open polylines, and closed ones with exactly two safe points, are drawn
                        ' as a connected line strip.
                        g.DrawLines(p, screenPts.ToArray())
                    End If
                ElseIf TypeOf ent Is PolygonEntity Then
                    Dim poly = CType(ent, PolygonEntity)
                    ' Polygon outlines use the vertices from GetVertices. Nothing, or fewer than
                    ' three vertices, ends the method.
                    Dim verts = poly.GetVertices()
                    If verts Is Nothing OrElse verts.Count < 3 Then Return
                    Dim screenPts = verts.Select(Function(pt) WorldToScreen(pt)).Where(Function(sp) IsSafeScreenPoint(sp)).ToList()
                    If screenPts.Count >= 3 Then g.DrawPolygon(p, screenPts.ToArray())
                ElseIf TypeOf ent Is MultilineEntity Then
                    Dim ml = CType(ent, MultilineEntity)
                    ' Every line of the multiline is derived from ScreenPoints, so without two
                    ' base points there is nothing to highlight.
                    If ml.ScreenPoints Is Nothing OrElse ml.ScreenPoints.Count < 2 Then Return

                    ' Each of the NumberOfLines lines gets its own outline, offset from the base
                    ' path by GetLineOffset.
                    For li As Integer = 0 To ml.NumberOfLines - 1
                        Dim lineOffset = ml.GetLineOffset(li)
                        Dim linePts As List(Of PointF)
                        ' An offset under 0.0001 reuses the base points directly instead of
                        ' computing a parallel copy.
                        If Math.Abs(lineOffset) < 0.0001F Then
                            linePts = ml.ScreenPoints
                        Else
                            linePts = ml.CalculateParallelOffset(ml.ScreenPoints, lineOffset)
                        End If

                        ' Continue For skips only this line, so one failed offset or unprojectable
                        ' line does not hide the other lines.
                        If linePts Is Nothing OrElse linePts.Count < 2 Then Continue For
                        Dim screenPts = linePts.Select(Function(pt) WorldToScreen(pt)).Where(Function(sp) IsSafeScreenPoint(sp)).ToList()
                        If screenPts.Count < 2 Then Continue For

                        ' Both calls draw the same shape; exactly two points use DrawLine and
                        ' longer paths use DrawLines.
                        If screenPts.Count > 2 Then
                            g.DrawLines(p, screenPts.ToArray())
                        Else
                            g.DrawLine(p, screenPts(0), screenPts(1))
                        End If
                    Next
                ElseIf TypeOf ent Is TextEntity Then
                    ' ── Text highlight ────────────────────────────────────────────────
                    Dim t = CType(ent, TextEntity)
                    Dim ptScr = WorldToScreen(t.Position)
                    If Not IsSafeScreenPoint(ptScr) Then Return
                    ' The highlight box takes its size from the text measured in pixels. Sizes of
                    ' 0.5 pixel or less, or above 30000, end the method.
                    Dim szTxt = t.MeasureTextInPixels()
                    If szTxt.Width <= 0.5F OrElse szTxt.Height <= 0.5F OrElse
                                    szTxt.Width > 30000 OrElse szTxt.Height > 30000 Then Return
                    ' Hizalamaya göre metni piksel olarak konumlandırıyoruz ki Text highlight kısmı metinle aynı konuma göre ve şekile göre gelsin kullanıcı tam olarak neyi seçtiğini görsün
                    Dim tHigLeft As Single = ptScr.X
                    Dim tHigTop As Single = ptScr.Y
                    ' The anchor point is moved to the box's top-left corner according to
                    ' alignment. Example: MiddleCenter text 100×20 anchored at (200,50) gives a
                    ' box at (150,40). TopLeft, and any alignment not listed, keeps the anchor as
                    ' the corner.
                    Select Case t.Alignment
                        Case TextEntity.TextAlignment.TopCenter
                            tHigLeft -= szTxt.Width / 2
                        Case TextEntity.TextAlignment.TopRight
                            tHigLeft -= szTxt.Width
                        Case TextEntity.TextAlignment.MiddleLeft
                            tHigTop -= szTxt.Height / 2
                        Case TextEntity.TextAlignment.MiddleCenter
                            tHigLeft -= szTxt.Width / 2
                            tHigTop -= szTxt.Height / 2
                        Case TextEntity.TextAlignment.MiddleRight
                            tHigLeft -= szTxt.Width
                            tHigTop -= szTxt.Height / 2
                        Case TextEntity.TextAlignment.BottomLeft
                            tHigTop -= szTxt.Height
                        Case TextEntity.TextAlignment.BottomCenter
                            tHigLeft -= szTxt.Width / 2
                            tHigTop -= szTxt.Height
                        Case TextEntity.TextAlignment.BottomRight
                            tHigLeft -= szTxt.Width
                            tHigTop -= szTxt.Height
                    End Select
                    Dim tHigRectScr = New RectangleF(tHigLeft, tHigTop, szTxt.Width, szTxt.Height)
                    ' Çözüm denemesi -> Dönüş için Highlight->Rectangle çizsin dönsün diye
                    If Math.Abs(t.Rotation) > 0.01F Then
                        ' Rotations above 0.01° rotate the box about the text anchor: translate to
                        ' it, rotate by the negated angle, then translate back. Restore in Finally
                        ' puts the graphics state back even if drawing throws.
                        Dim stHl = g.Save()
                        Try
                            g.TranslateTransform(ptScr.X, ptScr.Y)
                            g.RotateTransform(-t.Rotation)
                            g.TranslateTransform(-ptScr.X, -ptScr.Y)
                            g.DrawRectangle(p, tHigRectScr.X, tHigRectScr.Y, tHigRectScr.Width, tHigRectScr.Height)
                        Finally
                            g.Restore(stHl)
                        End Try
                    Else
                        g.DrawRectangle(p, tHigRectScr.X, tHigRectScr.Y, tHigRectScr.Width, tHigRectScr.Height)
                    End If
                ElseIf TypeOf ent Is BlockReference Then
                    ' ── BlockManual highlight (bounding rectangle) ──────────────────
                    Dim brHl = CType(ent, BlockReference)
                    ' Block references are outlined by the screen bounding box of their safe snap
                    ' points.
                    Dim snapPts = brHl.GetSnapPoints()
                    If snapPts IsNot Nothing AndAlso snapPts.Count > 0 Then
                        Dim screenPts = snapPts.Select(Function(pt) WorldToScreen(pt)).Where(Function(sp) IsSafeScreenPoint(sp)).ToList()
                        If screenPts.Count > 0 Then
                            Dim xMin = screenPts.Min(Function(pt) pt.X)
                            Dim xMax = screenPts.Max(Function(pt) pt.X)
                            Dim yMin = screenPts.Min(Function(pt) pt.Y)
                            Dim yMax = screenPts.Max(Function(pt) pt.Y)
                            Dim brW = xMax - xMin
                            Dim brH = yMax - yMin
                            ' A box under one pixel wide or high is skipped. For example, snap
                            ' points that all lie on one horizontal line give brH 0, and no box is
                            ' drawn.
                            If brW >= 1 AndAlso brH >= 1 AndAlso brW < 30000 AndAlso brH < 30000 Then
                                g.DrawRectangle(p, xMin, yMin, brW, brH)
                            End If
                        End If
                    End If
                ElseIf TypeOf ent Is RectangleEntity Then
                    ' ── Rectangle highlight ──────────────────────────────────────
                    Dim rect = CType(ent, RectangleEntity)
                    ' Each corner is projected separately so the outline follows the mapping
                    ' WorldToScreen applies. The outline is drawn only when all four corners are
                    ' safe.
                    Dim wr = rect.WorldRect
                    Dim corners() As PointF = {
                        WorldToScreen(New PointF(wr.Left, wr.Top)),
                        WorldToScreen(New PointF(wr.Right, wr.Top)),
                        WorldToScreen(New PointF(wr.Right, wr.Bottom)),
                        WorldToScreen(New PointF(wr.Left, wr.Bottom))
                    }
                    If corners.All(Function(sp) IsSafeScreenPoint(sp)) Then
                        g.DrawPolygon(p, corners)
                    End If
                ElseIf TypeOf ent Is LinearDimensionEntity Then
                    'YGenelleştirme amaçlı highlight engine patch -> artık tüm entity geometri noktalarını reuse etmiyoruz HiglightSelected için ama boyutlarada selection engine desteği veriyoruz şimdi.
                    Dim ld = DirectCast(ent, LinearDimensionEntity)
                    ' Draws three segments: the two extension lines from the measured points to
                    ' the dimension line's ends, and the dimension line between them.
                    Dim dimLinePts = ld.GetDimensionLinePosition()
                    Dim ptStartScr = WorldToScreen(ld.StartPoint)
                    Dim ptEndScr = WorldToScreen(ld.EndPoint)
                    Dim ptP1Scr = WorldToScreen(dimLinePts.Item1)
                    Dim ptP2Scr = WorldToScreen(dimLinePts.Item2)

                    If IsSafeScreenPoint(ptStartScr) AndAlso IsSafeScreenPoint(ptEndScr) AndAlso IsSafeScreenPoint(ptP1Scr) AndAlso IsSafeScreenPoint(ptP2Scr) Then
                        g.DrawLine(p, ptStartScr, ptP1Scr)
                        g.DrawLine(p, ptEndScr, ptP2Scr)
                        g.DrawLine(p, ptP1Scr, ptP2Scr)
                    End If
                ElseIf TypeOf ent Is AngularDimensionEntity Then
                    Dim ad = CType(ent, AngularDimensionEntity)
                    ' A radius of 0.0001 or less has no visible arc, so the method returns.
                    If ad.ArcRadius <= 0.0001F Then Return
                    Dim adVertScr = WorldToScreen(ad.VertexPoint)
                    ' The pixel radius is measured the same way as for circles, from a point one
                    ' ArcRadius to the right of the vertex.
                    Dim adRimScr = WorldToScreen(New PointF(ad.VertexPoint.X + ad.ArcRadius, ad.VertexPoint.Y))
                    Dim adRPix = Math.Abs(adRimScr.X - adVertScr.X)

                    Dim ray1A = ad.GetRay1AngleDeg()
                    Dim ray2A = ad.GetRay2AngleDeg()
                    ' The double Mod brings the difference into 0..360. The smaller of the two
                    ' angles between the rays is then drawn. Example: ray1 100 and ray2 30 give
                    ' -70 → 290; since 290 > 180, the arc starts at 30 and sweeps 70.
                    Dim sweepA = ((ray2A - ray1A) Mod 360 + 360) Mod 360
                    Dim adStartWcs = If(sweepA <= 180, ray1A, ray2A)
                    Dim adSweepWcs = If(sweepA <= 180, sweepA, 360 - sweepA)
                    ' Projecting (0,1) and (0,0) shows whether world Y points up on screen. If it
                    ' does, both angles are negated so that the counterclockwise world sweep
                    ' becomes a GDI+ sweep in the matching direction.
                    Dim yFlipA = If(WorldToScreen(New PointF(0, 1)).Y < WorldToScreen(New PointF(0, 0)).Y, -1.0F, 1.0F)
                    Dim adStartGdi = adStartWcs * yFlipA
                    Dim adSweepGdi = adSweepWcs * yFlipA

                    If IsSafeScreenPoint(adVertScr) AndAlso adRPix >= 1 AndAlso adRPix <= 30000 AndAlso
                        adVertScr.X - adRPix > -30000 AndAlso adVertScr.X + adRPix < 30000 AndAlso
                        adVertScr.Y - adRPix > -30000 AndAlso adVertScr.Y + adRPix < 30000 AndAlso
                        Math.Abs(adSweepWcs) >= 0.001F Then
                        ' The arc is drawn only when the vertex is safe, the radius is between 1
                        ' and 30000 pixels, the full circle stays within ±30000, and the sweep is
                        ' not essentially zero.
                        g.DrawArc(p, adVertScr.X - adRPix, adVertScr.Y - adRPix, adRPix * 2, adRPix * 2, adStartGdi, adSweepGdi)
                    End If
                ElseIf TypeOf ent Is AlignedDimensionEntity Then
                    Dim al = CType(ent, AlignedDimensionEntity)
                    Dim sStart = al.ScreenStart
                    Dim sEnd = al.ScreenEnd
                    Dim adx = sEnd.X - sStart.X
                    Dim ady = sEnd.Y - sStart.Y
                    ' Coincident end points give zero length, so nothing is drawn and no division
                    ' by zero occurs.
                    Dim aLen = CSng(Math.Sqrt(adx * adx + ady * ady))
                    If aLen > 0.0001F Then
                        ' (px, py) is the unit normal to the start→end direction, turned 90° from
                        ' (adx, ady). Example: start (0,0) and end (10,0) give (0,1).
                        Dim px = -ady / aLen
                        Dim py = adx / aLen
                        ' Both ends are shifted along the normal by DimensionLineOffset.
                        ' Continuing the example, an offset of 2 puts the dimension line from
                        ' (0,2) to (10,2).
                        Dim dimSS = New PointF(sStart.X + px * al.DimensionLineOffset, sStart.Y + py * al.DimensionLineOffset)
                        Dim dimSE = New PointF(sEnd.X + px * al.DimensionLineOffset, sEnd.Y + py * al.DimensionLineOffset)
                        ' All four points are passed through WorldToScreen, and the three segments
                        ' are drawn only when every projected point is safe.
                        Dim pDefStart = WorldToScreen(sStart) : Dim pDefEnd = WorldToScreen(sEnd)
                        Dim pDimStart = WorldToScreen(dimSS) : Dim pDimEnd = WorldToScreen(dimSE)
                        If IsSafeScreenPoint(pDefStart) AndAlso IsSafeScreenPoint(pDefEnd) AndAlso
                           IsSafeScreenPoint(pDimStart) AndAlso IsSafeScreenPoint(pDimEnd) Then
                            g.DrawLine(p, pDefStart, pDimStart)
                            g.DrawLine(p, pDefEnd, pDimEnd)
                            g.DrawLine(p, pDimStart, pDimEnd)
                        End If
                    End If
                ElseIf TypeOf ent Is EllipseEntity Then
                    Dim elli = CType(ent, EllipseEntity)
                    If elli Is Nothing Then Return
                    Dim majLen = elli.MajorAxisLength ' merkezden büyük eksen uç noktasına kadar dünya birimi mesafesi
                    ' A near-zero major axis or a non-positive axis ratio leaves no ellipse to
                    ' outline.
                    If majLen <= 0.0001F OrElse elli.MinorAxisRatio <= 0 Then Return
                    Dim ctrS = WorldToScreen(elli.CenterPoint)
                    If Not IsSafeScreenPoint(ctrS) Then Return
                    Dim majEndS = WorldToScreen(elli.MajorAxisEndPoint)
                    ' The semi-major axis in pixels is the screen distance from the centre to the
                    ' projected major-axis end. Because of this, zoom affects both axes through
                    ' the ratio.
                    Dim semA = CSng(Math.Sqrt((majEndS.X - ctrS.X) ^ 2 + (majEndS.Y - ctrS.Y) ^ 2)) 'ekran üreinde büyük pixel uzunluğu
                    Dim semB = semA * elli.MinorAxisRatio 'pixel cinsinden küçük eksen uzunluğu
                    ' Daire gibi karakter güvsengili fix 
                    If semA < 1 OrElse semB < 1 Then Return
                    ' Axes under one pixel or above 30000 pixels end the method before any
                    ' transform is applied.
                    If semA > 30000 OrElse semB > 30000 Then Return
                    ' Highlight ellipse'i ana entity'nin yaptığı gibi çiziyoruz: save -> translate -> rotate -> draw ellipse (-semA,-semB,2*semAx2*semB)
                    Dim sH = g.Save()
                    ' The transforms are applied only inside this Try, so the Finally Restore
                    ' always removes them.
                    Try
                        g.TranslateTransform(ctrS.X, ctrS.Y)
                        ' The rotation is applied about the centre, after the translate and the
                        ' flip of screen Y to world Y, and the ellipse is then drawn around the origin.
                        g.ScaleTransform(1.0F, -1.0F)
                        ' The rotation is applied after the Y flip, so RotationAngle turns the
                        ' ellipse counterclockwise in world terms.
                        g.RotateTransform(elli.RotationAngle)
                        ' A span of about 360°, or exactly 0 to 360, is drawn as a whole ellipse.
                        ' Any other span is drawn as a sampled partial arc.
                        Dim isFullH = (Math.Abs(elli.EndAngle - elli.StartAngle) >= 359.9F OrElse
                                       (Math.Abs(elli.StartAngle) < 0.001F AndAlso Math.Abs(elli.EndAngle - 360.0F) < 0.001F))
                        If isFullH Then
                            g.DrawEllipse(p, -semA, -semB, semA * 2, semB * 2)
                        Else
                            ' Both angles are reduced into 0..360. A non-positive sweep wraps by
                            ' 360, so start 300 and end 60 give a sweep of 120.
                            Dim stH = elli.StartAngle Mod 360 : If stH < 0 Then stH += 360
                            Dim enH = elli.EndAngle Mod 360 : If enH < 0 Then enH += 360
                            Dim swH = enH - stH : If swH <= 0 Then swH += 360
                            ' Roughly one segment per 3° is used, with at least 32. A 90° sweep
                            ' gives 32 segments (33 points), and 270° gives 90.
                            Dim segs = Math.Max(32, CInt(swH / 3))
                            Dim pts(segs) As PointF
                            For i As Integer = 0 To segs
                                ' Points are computed in the ellipse's own frame: cosine along the
                                ' major axis and sine along the minor axis, each scaled by its
                                ' semi-axis.
                                Dim aD = stH + swH * i / segs
                                Dim aR As Single = aD * CSng(Math.PI / 180)
                                pts(i) = New PointF(semA * CSng(Math.Cos(aR)), semB * CSng(Math.Sin(aR)))
                            Next
                            g.DrawLines(p, pts)
                        End If
                    Finally
                        ' Restore removes the translate, flip and rotate so later painting is not
                        ' affected by this ellipse.
                        g.Restore(sH)
                    End Try

                Else
                    ' Fallback for other entity types: more than two safe snap points are outlined
                    ' as a closed polygon, and exactly two as a line.
                    Dim snapPts = ent.GetSnapPoints()
                    If snapPts Is Nothing OrElse snapPts.Count < 2 Then Return
                    Dim screenPts = snapPts.Select(Function(pt) WorldToScreen(pt)).Where(Function(sp) IsSafeScreenPoint(sp)).ToList()
                    If screenPts.Count > 2 Then
                        g.DrawPolygon(p, screenPts.ToArray())
                    ElseIf screenPts.Count = 2 Then
                        g.DrawLine(p, screenPts(0), screenPts(1))
                    End If
                End If
            End Using
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Each branch that acts sets Handled and SuppressKeyPress and then returns, so the TextBox
    ''' never receives the key and no later branch runs.
    ''' </summary>
    Private Sub KomutSatiriTextBox_KeyDown(sender As Object, e As KeyEventArgs) Handles KomutSatiriTextBox.KeyDown
        ' CTRL+Z ve CTRL+Y kısayollarını yakalama
        If e.Control Then
            ' Ctrl shortcuts are checked first, so Ctrl+Z, Ctrl+A and the others act even while
            ' text is being typed. Ctrl with any other key falls through to the checks below.
            Select Case e.KeyCode
                Case Keys.Z
                    Undo()
                    e.Handled = True
                    e.SuppressKeyPress = True  ' OS system beep'in önüne geçmesi lazım
                    Return
                Case Keys.Y
                    Redo()
                    e.Handled = True
                    e.SuppressKeyPress = True
                    Return
                Case Keys.A
                    SelectAllEntities()
                    e.Handled = True
                    e.SuppressKeyPress = True  ' TextBox "beep"ini öncelikli engellemediğimiz için en alt satırda çalışamayacak suppresskeypress basıyoruz.
                    Return
                Case Keys.X
                    If e.Shift Then
                        ' Ctrl+Shift+X → Cut Selection as Block
                        CutSelectionForBlock()
                    Else
                        ' Ctrl+X → Standart kopyala-sil
                        CutToolStripMenuItem_Click(Nothing, Nothing)
                    End If
                    ' Shift selects the block variant for X and V. Without Shift, the menu
                    ' handlers run as if clicked, with Nothing as sender and event arguments.
                    e.Handled = True
                    e.SuppressKeyPress = True
                    Return
                Case Keys.V
                    If e.Shift Then
                        ' Ctrl+Shift+V → Paste Block
                        StartPasteBlockMode()
                    Else
                        ' Ctrl+V → Normal yapıştır
                        PasteToolStripMenuItem_Click(Nothing, Nothing)
                    End If
                    e.Handled = True
                    e.SuppressKeyPress = True
                    Return
                Case Keys.B
                    BlokYapToolStripMenuItem_Click(Nothing, Nothing)
                    e.Handled = True
                    e.SuppressKeyPress = True
                    Return
                Case Keys.P
                    StartPrintCommand()
                    e.Handled = True
                    e.SuppressKeyPress = True
                    Return
                Case Keys.O
                    ACToolStripMenuItem_Click(Nothing, Nothing)
                    e.Handled = True
                    e.SuppressKeyPress = True
                    Return
                Case Keys.I
                    InvertSelectionAction()
                    e.Handled = True
                    e.SuppressKeyPress = True
                    Return
            End Select
        End If

        'veri girişi: Komut istemine projeles yap veya yatay ve düşey distance değerlerini vs yazdığımızda
        'enterla birlikte özellikle gönderiyoruzki işlensin. Yani onaylamak için kullanılıyor yoksa enter atmadan işlemi iptal etemyiz

        ' Bunu multiline için kullanmak istiyorum. Space tuşuna basıldığında komut hangi üst yada alt kısımdan distance verilecek ise ona göre değişecek. Bu; Normal kullanımda
        ' Notepaddeki multiline gibi olacak.
        If e.KeyCode = Keys.Space AndAlso CurrentCommand.ToLower() = "multiline" AndAlso IsDrawing AndAlso String.IsNullOrEmpty(KomutSatiriTextBox.Text) Then

            ' Space to toggle justification
            Select Case currentMultilineJustification.ToLower()
                ' Space cycles Center → Top → Bottom → Center. Case Else also turns any other
                ' stored value into Center. Space only toggles while the text box is empty, so it
                ' can still be typed inside input.
                Case "center" : currentMultilineJustification = "Top"
                    KomutAdiToolStripStatusLabel1.Text = "Multiline Yönü: ÜST (Top) [Space: Değiştir]"
                Case "top" : currentMultilineJustification = "Bottom"
                    KomutAdiToolStripStatusLabel1.Text = "Multiline Yönü: ALT (Bottom) [Space: Değiştir]"
                Case Else : currentMultilineJustification = "Center"
                    KomutAdiToolStripStatusLabel1.Text = "Multiline Yönü: ORTA (Center) [Space: Değiştir]"
            End Select

            ' Update preview entity if exists
            If TypeOf PreviewEntity Is MultilineEntity Then
                ' The live preview receives the new justification and the canvas is repainted, so
                ' the change is visible before the next click.
                Dim prev = CType(PreviewEntity, MultilineEntity)
                prev.Justification = currentMultilineJustification
                PanelCanvas.Invalidate()
            End If

            e.Handled = True
            e.SuppressKeyPress = True
            Return
        End If

        ' ── Polygon: Enter sides count as text, then optionally inscribed/circumscribed, Space toggle, Enter to go to Center, Enter to go to Radius ──
        If e.KeyCode = Keys.Space AndAlso _polygonCmd.IsActive AndAlso String.IsNullOrEmpty(KomutSatiriTextBox.Text) Then
            ' Space to toggle inscribed/circumscribed during drawing
            Dim result = _polygonCmd.HandleSpaceKey()
            ' For the polygon command, HandleSpaceKey decides what Space means, and
            ' ApplyPolygonActionResult applies its result to the UI.
            ApplyPolygonActionResult(result)
            e.Handled = True
            e.SuppressKeyPress = True
            Return
        End If

        ' F8 ile ortho modu açılıp kapatılır.
        If e.KeyCode = Keys.F8 Then
            ' F8 toggles ortho regardless of the active command or the text typed.
            ToggleOrtho()
            e.Handled = True
            e.SuppressKeyPress = True
            Return
        End If

        ' Every key other than Enter ends here, so it is typed into the text box normally.
        If Not e.KeyCode = Keys.Enter Then Return

        'Nullable düzeltmesi mahiyetinde currentinde değer check etmek yerine text de değer olsa bile behaviour gerekkiyor: Örn. Enter ile polygon çiz -> Center point (enter) -> text->space-> enter -> radius (enter)
        Dim rawInput = If(KomutSatiriTextBox.Text, "").Trim()
        ' The trimmed raw text is kept for delta and polygon input; the lowercase copy is used for
        ' command matching.
        Dim inputLower = rawInput.ToLower()


        If Not String.IsNullOrEmpty(rawInput) Then
            ' Delta input is tried before anything else, so text it accepts never reaches the
            ' rectangle, polygon or ProcessCommand paths.
            If TryApplyDeltaInput(rawInput) Then  ' ── DELTA: try to apply each user entry to the canvas first
                KomutSatiriTextBox.Text = ""
                e.Handled = True
                e.SuppressKeyPress = True
                Return
            End If
        End If

        ' ── Rectangle: empty input with Enter while drawing -> ask width and height ──
        If String.IsNullOrEmpty(inputLower) _
            AndAlso CurrentCommand.ToLower() = "rectangle" _
            AndAlso IsDrawing AndAlso PreviewEntity IsNot Nothing Then

            ' Only a RectangleEntity preview is sized this way; any other preview falls through to
            ' the checks below.
            Dim preview = TryCast(PreviewEntity, RectangleEntity)
            If preview IsNot Nothing Then
                ' Capture the anchor (first corner) user already clicked
                Dim anchor = preview.OriginalStartPoint

                ' Ask user for width and height always in World Coordinate System wcs not in display
                Dim wcsWidth As Single = PromptLengthFromUser("Dikdörtgen genişliği", 0.3F)
                ' NaN from the prompt ends handling without a message, while zero or a negative
                ' value shows an invalid-width status. In both cases the command stays active.
                If Single.IsNaN(wcsWidth) OrElse wcsWidth <= 0 Then
                    If Single.IsNaN(wcsWidth) Then
                        e.Handled = True : e.SuppressKeyPress = True : Return
                    End If
                    KomutAdiToolStripStatusLabel1.Text = "Geçersiz genişlik"
                    e.Handled = True : e.SuppressKeyPress = True : Return
                End If
                ' Height goes through the same checks as width.
                Dim wcsHeight As Single = PromptLengthFromUser("Dikdörtgen yüksekliği", 0.6F)
                If Single.IsNaN(wcsHeight) OrElse wcsHeight <= 0 Then
                    If Single.IsNaN(wcsHeight) Then
                        e.Handled = True : e.SuppressKeyPress = True : Return
                    End If
                    KomutAdiToolStripStatusLabel1.Text = "Geçersiz yükseklik"
                    e.Handled = True : e.SuppressKeyPress = True : Return
                End If

                ' Determine anchor corner: If mouse is to the right / bottom of anchor, rectangle grows right/down
                Dim mouseWorld As PointF = ScreenToWorld(PanelCanvas.PointToClient(Cursor.Position))
                ' The rectangle grows from the anchor toward the cursor's side. Example: anchor
                ' (10,10), width 4, cursor at X 5 gives goRight False and startX 6.
                Dim goRight As Boolean = (mouseWorld.X >= anchor.X)
                Dim goDown As Boolean = (mouseWorld.Y >= anchor.Y)

                Dim startX As Single = If(goRight, anchor.X, anchor.X - wcsWidth)
                Dim startY As Single = If(goDown, anchor.Y, anchor.Y - wcsHeight)

                ' Build the real permanent rectangle
                Dim rect As New RectangleEntity(New RectangleF(startX, startY, wcsWidth, wcsHeight)) With {
                    .Layer = preview.Layer,
                    .Color = preview.Color,
                    .LineType = preview.LineType,
                    .LineWeight = preview.LineWeight
                }
                ' Active drawing properties are applied after the preview's style is copied.
                ' SaveState is called after the rectangle is added, and ResetCommand then ends the
                ' command.
                ApplyActiveDrawingProperties(rect)
                Entities.Add(rect)
                SaveState()
                ResetCommand()
                KomutAdiToolStripStatusLabel1.Text =
                    $"Dikdörtgen oluşturuldu: {FormatWCSToUserUnit(wcsWidth)} × {FormatWCSToUserUnit(wcsHeight)} {GetUnitAbbreviation()}"
                e.Handled = True : e.SuppressKeyPress = True
                Return
            End If
        End If

        ' ── Polygon: dispatch text input via PolygonDrawCommand ──
        If (Not _polygonCmd Is Nothing AndAlso _polygonCmd.IsActive) Then
            ' The polygon command receives the raw text, even when it is empty, because an empty
            ' Enter moves it to its next step.
            Dim result = _polygonCmd.HandleTextInput(rawInput)
            KomutSatiriTextBox.Text = ""
            ApplyPolygonActionResult(result)
            e.Handled = True
            e.SuppressKeyPress = True
            Return
        End If

        ' An empty Enter with no command to act on returns without setting Handled.
        If String.IsNullOrEmpty(inputLower) Then Return

        ' ProcessCommand always receives lowercase text, so command names match regardless of
        ' case.
        ProcessCommand(inputLower)

        KomutSatiriTextBox.Text = ""
        e.Handled = True
        e.SuppressKeyPress = True

    End Sub

    ''' <summary>
    ''' Reads two numbers as a point. It returns False, with result set to PointF.Empty, for blank
    ''' text, a count other than two, or a number that fails to parse.
    ''' </summary>
    Private Function TryParseCoordinate(rawText As String, ByRef result As PointF) As Boolean
        result = PointF.Empty
        If String.IsNullOrWhiteSpace(rawText) Then Return False

        Dim normalized = rawText.Trim()
        Dim parts() As String = Nothing

        ' Szpace, tab, comma, semicolon dönüşüm için: Punctualliy varsa onlardan başla Kullanılıyor Örn: 5,5 ile 5;5 eşittir
        If normalized.Contains(";"c) Then
            ' The separator is chosen in priority order: semicolon, then comma, then whitespace.
            ' "5,5" splits on the comma into 5 and 5, while "1,5;2,5" splits on the semicolon.
            parts = normalized.Split(";"c)
        ElseIf normalized.Contains(","c) Then
            parts = normalized.Split(","c)
        Else
            ' Only the whitespace split removes empty entries. After a semicolon or comma split,
            ' "5;" gives an empty second part, which fails to parse.
            parts = normalized.Split({" ", vbTab}, StringSplitOptions.RemoveEmptyEntries)
        End If

        ' Exactly two parts are required. "1,5 2,5" splits on commas into three parts and is
        ' rejected.
        If parts Is Nothing OrElse parts.Length <> 2 Then Return False

        ' Commas left inside a part act as decimal marks, so "1,5;2,5" gives 1.5 and 2.5 under the
        ' invariant culture.
        Dim xStr = parts(0).Trim().Replace(","c, "."c)
        Dim yStr = parts(1).Trim().Replace(","c, "."c)

        Dim x As Single
        Dim y As Single

        ' Culture parse sebebi: 5,5•5.5 form allows -> invariant sayesinde.
        If Single.TryParse(xStr, NumberStyles.Float, CultureInfo.InvariantCulture, x) AndAlso
           Single.TryParse(yStr, NumberStyles.Float, CultureInfo.InvariantCulture, y) Then
            ' The result is assigned only on success, so a failed parse leaves it as PointF.Empty.
            result = New PointF(x, y)
            Return True
        End If

        Return False
    End Function

    ' Creates the polygon entity and adds it to the drawing
    Private Sub FinalizePolygonDrawing(radius As Single, angleDeg As Single)
        ' Centre, side count and inscribed mode come from the _polygon fields filled earlier by
        ' the command, so they must be set before this is called.
        Dim pe As New PolygonEntity(_polygonCenter, radius, _polygonSides, angleDeg) With {
            .IsInscribed = _polygonIsInscribed
        }

        ApplyActiveDrawingProperties(pe)
        Entities.Add(pe)
        ' SaveState follows Add, and ResetCommand then clears the command. The status message
        ' reads the side count back from the new entity.
        SaveState()
        ResetCommand()
        KomutAdiToolStripStatusLabel1.Text =
            $"Çokgen ({pe.Sides} kenar) oluşturuldu — Yarıçap: {FormatWCSToUserUnit(radius)} {GetUnitAbbreviation()}, Açı: {angleDeg:F1}°"
    End Sub

    ''' <summary>
    ''' Selecting all text when the box gains focus means the next typed entry replaces the previous
    ''' one.
    ''' </summary>
    Private Sub KomutSatiriTextBox_Enter(sender As Object, e As EventArgs) Handles KomutSatiriTextBox.Enter
        ' NOT: Aktif olan komut satırında tüm satırı seçiyoruz:
        KomutSatiriTextBox.SelectAll()
    End Sub

    Private Sub KomutSatiriTextBox_Leave(sender As Object, e As EventArgs) Handles KomutSatiriTextBox.Leave

    End Sub

End Class
