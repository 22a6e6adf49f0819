Public Class TrimCommand
    ' Seçili sınır nesneleri (kesicilik yapanlar)
    Private ReadOnly _host As Form1
    Private ReadOnly _boundaries As New List(Of Entity) ' seçilmiş sınır nesneleri
    Private ReadOnly _statusLabel As ToolStripStatusLabel

    Public Sub New(host As Form1, statusLabel As ToolStripStatusLabel)
        _host = host
        _statusLabel = statusLabel
    End Sub

    ''' <summary>
    ''' The boundary list is built once when the command starts. Trimmed entities leave it and the
    ''' pieces that replace them join it, so only geometry that still exists acts as a cutter.
    ''' </summary>
    Public Sub Start()
        _boundaries.Clear()

        ' Tüm görünür nesneleri sınır olarak kabul et
        For Each ent In _host.Entities
            ' Only entities that are visible and drawable on their layer act as cutters.
            If ent.IsVisible AndAlso _host.LayerManagerRef.CanDrawEntity(ent) Then
                _boundaries.Add(ent)
            End If
        Next


        UpdateStatus("Trim - Kesilecek parçaya tıklayın (Enter: bitir)")
    End Sub

    Public Sub OnMouseDown(worldPoint As PointF, isSnapActive As Boolean)
        ' Sol tık = kesilecek parçayı seç, ona en yakın kesişimde kes
        PerformTrim(worldPoint)
    End Sub

    Public Sub OnEnterOrRightClick()
        _boundaries.Clear()
        _host.ResetCommand()
        UpdateStatus("Hazır")
    End Sub

    Public Sub OnEscape()
        _boundaries.Clear()
        _host.ResetCommand()
        UpdateStatus("Trim iptal edildi")
    End Sub

    '--- trim mantığı -------------------------------------------------------

    Private Sub PerformTrim(trimPoint As PointF)
        ' Tıklanan noktaya en yakın trimlenebilir nesneyi bul
        Dim hitEntities = _host.SelectEntitiesAtPoint(trimPoint)
        If hitEntities Is Nothing OrElse hitEntities.Count = 0 Then
            UpdateStatus("Trim - Bu noktada nesne yok")
            Return
        End If

        ' Shapes of other types under the cursor are dropped before the nearest one is chosen, so
        ' they never block a trimmable shape.
        Dim validTypes As New List(Of Entity)()
        For Each e As Entity In hitEntities
            ' Arc, Circle, Line, Rectangle, Polygon, Polyline, Ellipse
            If TypeOf e Is LineEntity OrElse
               TypeOf e Is CircleEntity OrElse
               TypeOf e Is ArcEntity OrElse
               TypeOf e Is RectangleEntity OrElse
               TypeOf e Is PolygonEntity OrElse
               TypeOf e Is PolylineEntity OrElse
               TypeOf e Is EllipseEntity Then
                validTypes.Add(e)
            End If
        Next

        If validTypes.Count = 0 Then
            UpdateStatus("Trim - Bu tip nesne trimlenemiyor")
            Return
        End If

        ' En yakın nesneyi bul (tıklanan noktaya minimum mesafe)
        Dim nearest As Entity = Nothing
        Dim minDist As Single = Single.MaxValue
        For Each e As Entity In validTypes
            ' Her nesne için kendi sınırına olan mesafe
            Dim dist As Single
            If TypeOf e Is EllipseEntity Then
                dist = DistanceToEllipseBoundary(CType(e, EllipseEntity), trimPoint)
            Else
                ' Shapes other than ellipses are ranked by the distance from the click to their own
                ' outline. An ellipse is ranked by the distance to its outline too.
                dist = DistanceToEntityOutline(e, trimPoint)
            End If
            If dist < minDist Then
                minDist = dist
                nearest = e
            End If
        Next

        ' nearest stays Nothing when every candidate scored Single.MaxValue, for example when only
        ' degenerate ellipses were hit.
        If nearest Is Nothing Then Return

        ' Nesnenin tipine göre kesme işlemini yap
        Dim trimmed As Boolean = False
        Dim countBefore As Integer = _host.Entities.Count

        ' Select Case True runs the first Case whose TypeOf test is true.
        Select Case True
            Case TypeOf nearest Is LineEntity
                trimmed = TrimLine(CType(nearest, LineEntity), trimPoint)
            Case TypeOf nearest Is CircleEntity
                trimmed = TrimCircle(CType(nearest, CircleEntity), trimPoint)
            Case TypeOf nearest Is ArcEntity
                trimmed = TrimArc(CType(nearest, ArcEntity), trimPoint)
            Case TypeOf nearest Is RectangleEntity
                trimmed = TrimRectangle(CType(nearest, RectangleEntity), trimPoint)
            Case TypeOf nearest Is PolygonEntity
                trimmed = TrimPolygon(CType(nearest, PolygonEntity), trimPoint)
            Case TypeOf nearest Is PolylineEntity
                trimmed = TrimPolyline(CType(nearest, PolylineEntity), trimPoint)
            Case TypeOf nearest Is EllipseEntity
                trimmed = TrimEllipse(CType(nearest, EllipseEntity), trimPoint)
        End Select

        ' SaveState, cache invalidation and repaint happen only after a change. A failed trim
        ' leaves state and status as they were.
        If trimmed Then
            _boundaries.Remove(nearest)
            For k As Integer = countBefore - 1 To _host.Entities.Count - 1
                _boundaries.Add(_host.Entities(k))
            Next
            ' Geometri değişti, önbellekleri dirty yap
            _host.SaveState()
            _host.MarkSpatialGridDirty()
            _host.PanelCanvas.Invalidate()
            UpdateStatus("Trim - Kesildi (Devam etmek için tıklayın, bitirmek için Enter)")
        End If
    End Sub

    ''' <summary>
    ''' Dönmeli bir elipsten bir noktaya en yakın mesafeyi bulur.
    ''' Noktayı elipsin yerel koordinatlarına çevirip sınır üzerindeki örnek noktalarla karşılaştırır.
    ''' </summary>
    Private Function DistanceToEllipseBoundary(ellipse As EllipseEntity, pt As PointF) As Single
        If ellipse Is Nothing Then Return Single.MaxValue

        Dim a = ellipse.MajorAxisLength
        Dim b = ellipse.MinorAxisLength
        ' Degenerate axes return Single.MaxValue, so such an ellipse never beats another
        ' candidate.
        If a <= 0.0001F OrElse b <= 0.0001F Then Return Single.MaxValue

        ' Merkeze göre noktanın elipsin local koordinatları
        Dim dx = CDbl(pt.X) - CDbl(ellipse.CenterPoint.X)
        Dim dy = CDbl(pt.Y) - CDbl(ellipse.CenterPoint.Y)

        ' Elipsi düzeltmek için ters dönüş
        Dim angleRad = -CDbl(ellipse.RotationAngle) * Math.PI / 180.0
        Dim cosA = Math.Cos(angleRad)
        Dim sinA = Math.Sin(angleRad)

        ' Rotating by the negated angle undoes the ellipse rotation, so the outline is
        ' axis-aligned in local coordinates.
        Dim localX = (dx * cosA) - (dy * sinA)
        Dim localY = (dx * sinA) + (dy * cosA)

        ' Elipsin sınırında noktalar bulalım ve en kısası alalım
        Dim minDistSq As Double = Double.MaxValue

        ' Elipsin parametrik noktalarından biri
        For i As Integer = 0 To 180 ' 2 derece adımlarla
            ' i runs 0 to 180, giving 181 samples 2° apart; t = 0 and t = 2π are the same point.
            ' The distance is the closest sample, not the exact perpendicular distance.
            Dim t = i / 180.0 * 2 * Math.PI
            Dim ex = a * Math.Cos(t)
            Dim ey = b * Math.Sin(t)
            Dim distSq = (localX - ex) * (localX - ex) + (localY - ey) * (localY - ey)
            If distSq < minDistSq Then minDistSq = distSq
        Next

        Return CType(Math.Sqrt(minDistSq), Single)
    End Function

    ' Tıklanan noktanın nesnenin kendi çizgisine olan mesafesi (elips hariç)
    Private Function DistanceToEntityOutline(e As Entity, pt As PointF) As Single
        Dim segs As List(Of LineEntity)
        If TypeOf e Is LineEntity Then
            Dim l = CType(e, LineEntity)
            Return CSng(_host.DistanceToSegment(pt, l.StartPoint, l.EndPoint))
        ElseIf TypeOf e Is CircleEntity Then
            Dim c = CType(e, CircleEntity)
            Return CSng(Math.Abs(CSng(_host.CalculateDistance(pt, c.CenterPoint)) - c.Radius))
        ElseIf TypeOf e Is ArcEntity Then
            Dim ar = CType(e, ArcEntity)
            If IsAngleOnArc(_host.CalculateAngle(ar.CenterPoint, pt), ar.StartAngle, ar.EndAngle) Then
                Return CSng(Math.Abs(CSng(_host.CalculateDistance(pt, ar.CenterPoint)) - ar.Radius))
            End If
            Dim sr = ar.StartAngle * Math.PI / 180.0
            Dim er = ar.EndAngle * Math.PI / 180.0
            Dim sp As New PointF(ar.CenterPoint.X + ar.Radius * CSng(Math.Cos(sr)), ar.CenterPoint.Y + ar.Radius * CSng(Math.Sin(sr)))
            Dim ep As New PointF(ar.CenterPoint.X + ar.Radius * CSng(Math.Cos(er)), ar.CenterPoint.Y + ar.Radius * CSng(Math.Sin(er)))
            Return Math.Min(CSng(_host.CalculateDistance(pt, sp)), CSng(_host.CalculateDistance(pt, ep)))
        ElseIf TypeOf e Is RectangleEntity Then
            segs = RectangleToLines(CType(e, RectangleEntity))
        ElseIf TypeOf e Is PolygonEntity Then
            segs = PolygonToLines(CType(e, PolygonEntity))
        ElseIf TypeOf e Is PolylineEntity Then
            segs = PolylineToLines(CType(e, PolylineEntity))
        Else
            Return Single.MaxValue
        End If
        Dim best As Single = Single.MaxValue
        For Each s In segs
            best = Math.Min(best, CSng(_host.DistanceToSegment(pt, s.StartPoint, s.EndPoint)))
        Next
        Return best
    End Function

    ''' <summary>İki doğru parçasının kesişim noktasını bulur.</summary>
    Private Function GetLineLineIntersection(p1 As PointF, p2 As PointF,
                                             p3 As PointF, p4 As PointF) As PointF?
        ' denom is the cross product of the two directions. It is near zero for parallel or
        ' collinear segments, so overlapping collinear segments report no crossing. The threshold
        ' is absolute, so it scales with the product of both lengths.
        Dim denom = (p2.X - p1.X) * (p4.Y - p3.Y) - (p2.Y - p1.Y) * (p4.X - p3.X)
        If Math.Abs(denom) < 0.0001F Then Return Nothing

        Dim ua = ((p3.X - p1.X) * (p4.Y - p3.Y) - (p3.Y - p1.Y) * (p4.X - p3.X)) / denom
        Dim ub = ((p3.X - p1.X) * (p2.Y - p1.Y) - (p3.Y - p1.Y) * (p2.X - p1.X)) / denom

        ' Yalnızca her iki doğru parçasının da iç tarafında olan kesişimleri al
        If ua >= -0.0001F AndAlso ua <= 1.0001F AndAlso ub >= -0.0001F AndAlso ub <= 1.0001F Then
            Return New PointF(p1.X + ua * (p2.X - p1.X), p1.Y + ua * (p2.Y - p1.Y))
        End If

        ' Kesişim parçanın iç tarafında değil
        Return Nothing
    End Function

    ''' <summary>Doğru ile çemberin kesişim noktalarını bulur.</summary>
    Private Function GetLineCircleIntersections(lineStart As PointF, lineEnd As PointF,
                                                center As PointF, radius As Single) As List(Of PointF)
        Dim results As New List(Of PointF)()
        Dim dx = lineEnd.X - lineStart.X
        Dim dy = lineEnd.Y - lineStart.Y
        Dim a = dx * dx + dy * dy

        ' Sıfır uzunluğundaki çizgi için hesaplama yapma
        If a < 0.0000001F Then Return results

        ' Solves a·t² + b·t + c = 0 for the line parameter t. Example: line (−2,0)–(2,0) and a
        ' unit circle at the origin give a = 16, b = −16, c = 3, discriminant 64, t = 0.75 and
        ' 0.25, points x = 1 and x = −1.
        Dim b = 2 * (dx * (lineStart.X - center.X) + dy * (lineStart.Y - center.Y))
        Dim c = CType(Math.Pow(lineStart.X - center.X, 2) + Math.Pow(lineStart.Y - center.Y, 2) - radius * radius, Single)
        Dim discriminant = b * b - 4 * a * c

        ' Kesişim yok
        If discriminant < -0.0001F Then Return results

        ' Küçük negatif değer kontrolü
        If discriminant < 0 Then discriminant = 0

        Dim sqrtDisc = CType(Math.Sqrt(discriminant), Single)
        Dim t1 = (-b + sqrtDisc) / (2 * a)
        Dim t2 = (-b - sqrtDisc) / (2 * a)

        ' Parametrik doğru denkleminiyle kesişim noktaları hesaplanır
        ' Çember kesişimi: hem doğru parçasında HEM de çember yayı üzerinde olmalı
        ' NOT: Burada sadece parametrik aralık kontrolü yapıyoruz,
        ' açısal kontrol çağıran fonksiyonda yapılmalı

        ' Daha geniş bir tolerans ile kesişim noktalarını kontrol et
        If t1 >= -0.0001F AndAlso t1 <= 1.0001F Then
            Dim pt As New PointF(lineStart.X + t1 * dx, lineStart.Y + t1 * dy)
            results.Add(pt)
        End If

        If t2 >= -0.0001F AndAlso t2 <= 1.0001F Then
            Dim pt As New PointF(lineStart.X + t2 * dx, lineStart.Y + t2 * dy)
            results.Add(pt)
        End If

        Return results
    End Function

    ''' <summary>İki çemberin kesişim noktalarını bulur.</summary>
    Private Function GetCircleCircleIntersections(c1 As PointF, r1 As Single,
                                                  c2 As PointF, r2 As Single) As List(Of PointF)
        Dim results As New List(Of PointF)()
        Dim dx = c2.X - c1.X
        Dim dy = c2.Y - c1.Y
        Dim d = CType(Math.Sqrt(dx * dx + dy * dy), Single)

        ' Kesişim yok, eşmerkez, veya bir çember diğerinin içinde
        If d < 0.0001F OrElse d > r1 + r2 + 0.0001F OrElse d < Math.Abs(r1 - r2) - 0.0001F Then
            Return results
        End If

        ' Kesişim noktaları için değerlerin hesaplanması
        Dim a = (r1 * r1 - r2 * r2 + d * d) / (2 * d)
        Dim h = r1 * r1 - a * a
        ' Within the tolerance band a can slightly exceed r1, so h is clamped to keep Sqrt
        ' defined.
        If h < 0 Then h = 0

        Dim hSqrt = CType(Math.Sqrt(h), Single)
        Dim px = c1.X + a * dx / d
        Dim py = c1.Y + a * dy / d

        ' Tek nokta kesişimi (tam teğet) için özel durum
        If hSqrt < 0.0001F Then
            results.Add(New PointF(px, py))
            Return results
        End If

        ' İki kesişim noktasını hesapla
        results.Add(New PointF(px + hSqrt * dy / d, py - hSqrt * dx / d))
        results.Add(New PointF(px - hSqrt * dy / d, py + hSqrt * dx / d))

        Return results
    End Function

    ''' <summary>Çizgi, Daire, Yay, Dikdörtgen, Poligon, Poliçizgi ve Elips arasındaki tüm kesişim noktalarını döndürür.</summary>
    Private Function GetEntityIntersections(e1 As Entity, e2 As Entity) As List(Of PointF)
        Dim results As New List(Of PointF)()
        If e1 Is Nothing OrElse e2 Is Nothing OrElse e1 Is e2 Then Return results

        ' Poligon -> Çizgi dizisi -> Her Çizgi ile diğerlerinin kesişimi
        If TypeOf e1 Is PolygonEntity Then
            Dim poly = CType(e1, PolygonEntity)
            For Each l In PolygonToLines(poly)
                results.AddRange(GetEntityIntersections(l, e2))
            Next
            Return results
        End If
        If TypeOf e2 Is PolygonEntity Then
            Dim poly = CType(e2, PolygonEntity)
            For Each l In PolygonToLines(poly)
                results.AddRange(GetEntityIntersections(e1, l))
            Next
            Return results
        End If

        ' Dikdörtgen -> Doğru parçalarına dönüştür ve recurse et
        If TypeOf e1 Is RectangleEntity Then
            For Each l In RectangleToLines(CType(e1, RectangleEntity))
                results.AddRange(GetEntityIntersections(l, e2))
            Next
            Return results
        End If
        If TypeOf e2 Is RectangleEntity Then
            For Each l In RectangleToLines(CType(e2, RectangleEntity))
                results.AddRange(GetEntityIntersections(e1, l))
            Next
            Return results
        End If

        ' Poliçizgi -> doğru parçalarına dönüştür ve recurse et
        If TypeOf e1 Is PolylineEntity Then
            For Each l In PolylineToLines(CType(e1, PolylineEntity))
                results.AddRange(GetEntityIntersections(l, e2))
            Next
            Return results
        End If
        If TypeOf e2 Is PolylineEntity Then
            For Each l In PolylineToLines(CType(e2, PolylineEntity))
                results.AddRange(GetEntityIntersections(e1, l))
            Next
            Return results
        End If

        ' Elips -> Çizgi/diğer nesnelere ayrıştır (robustness için)
        If TypeOf e1 Is EllipseEntity Then
            ' Elips segment-segment kesişim hesabı için özelleşmiş rutin kullanılıyor
            If TypeOf e2 Is LineEntity Then
                For Each h In GetEllipseSegmentIntersections(CType(e1, EllipseEntity), CType(e2, LineEntity).StartPoint, CType(e2, LineEntity).EndPoint)
                    results.Add(h.Pt)
                Next
                Return results
            Else
                ' Diğer nesne tiplerinde elipsi çizgilere ayırıp dene
                For Each l In EllipseToLines(CType(e1, EllipseEntity))
                    results.AddRange(GetEntityIntersections(l, e2))
                Next
                Return results
            End If
        End If

        ' e1 is known not to be an ellipse here, so the swapped call enters the ellipse branch
        ' above and cannot loop back to this point.
        If TypeOf e2 Is EllipseEntity Then
            ' Sadece sırayı değiştirip tekrar çağır
            Return GetEntityIntersections(e2, e1)
        End If

        ' Temel tip-kesişim kontrolleri
        If TypeOf e1 Is LineEntity AndAlso TypeOf e2 Is LineEntity Then
            Dim pt = GetLineLineIntersection(CType(e1, LineEntity).StartPoint, CType(e1, LineEntity).EndPoint,
                                             CType(e2, LineEntity).StartPoint, CType(e2, LineEntity).EndPoint)
            If pt.HasValue Then results.Add(pt.Value)
            Return results
        End If
        If TypeOf e1 Is LineEntity AndAlso TypeOf e2 Is CircleEntity Then
            Return GetLineCircleIntersections(CType(e1, LineEntity).StartPoint, CType(e1, LineEntity).EndPoint,
                                              CType(e2, CircleEntity).CenterPoint, CType(e2, CircleEntity).Radius)
        End If
        If TypeOf e2 Is LineEntity AndAlso TypeOf e1 Is CircleEntity Then
            Return GetLineCircleIntersections(CType(e2, LineEntity).StartPoint, CType(e2, LineEntity).EndPoint,
                                              CType(e1, CircleEntity).CenterPoint, CType(e1, CircleEntity).Radius)
        End If
        If TypeOf e1 Is LineEntity AndAlso TypeOf e2 Is ArcEntity Then
            Return GetLineArcIntersections(CType(e1, LineEntity), CType(e2, ArcEntity))
        End If
        If TypeOf e2 Is LineEntity AndAlso TypeOf e1 Is ArcEntity Then
            Return GetLineArcIntersections(CType(e2, LineEntity), CType(e1, ArcEntity))
        End If

        If TypeOf e1 Is CircleEntity AndAlso TypeOf e2 Is CircleEntity Then
            Return GetCircleCircleIntersections(CType(e1, CircleEntity).CenterPoint, CType(e1, CircleEntity).Radius,
                                                CType(e2, CircleEntity).CenterPoint, CType(e2, CircleEntity).Radius)
        End If
        If TypeOf e1 Is CircleEntity AndAlso TypeOf e2 Is ArcEntity Then
            Return GetCircleArcIntersections(CType(e1, CircleEntity), CType(e2, ArcEntity))
        End If
        If TypeOf e2 Is CircleEntity AndAlso TypeOf e1 Is ArcEntity Then
            Return GetCircleArcIntersections(CType(e2, CircleEntity), CType(e1, ArcEntity))
        End If
        If TypeOf e1 Is ArcEntity AndAlso TypeOf e2 Is ArcEntity Then
            Return GetArcArcIntersections(CType(e1, ArcEntity), CType(e2, ArcEntity))
        End If

        ' A pair with no matching branch yields no crossings.
        Return results
    End Function


    ''' <summary>Doğru ile yayın kesişimlerini bulur.</summary>
    Private Function GetLineArcIntersections(line As LineEntity, arc As ArcEntity) As List(Of PointF)
        ' Önce çember-çizgi kesişimini bul ama sadece yay üzerindeki noktaları al
        Dim results As New List(Of PointF)()
        For Each intPt In GetLineCircleIntersections(line.StartPoint, line.EndPoint, arc.CenterPoint, arc.Radius)
            If IsAngleOnArc(_host.CalculateAngle(arc.CenterPoint, intPt), arc.StartAngle, arc.EndAngle) Then
                results.Add(intPt)
            End If
        Next
        Return results
    End Function

    ''' <summary>Çember ile yayın kesişimlerini bulur.</summary>
    Private Function GetCircleArcIntersections(circ As CircleEntity, arc As ArcEntity) As List(Of PointF)
        ' İki çember arasındaki kesişim noktalarını bul ama sadece yay üzerindeki noktları al
        Dim results As New List(Of PointF)()
        For Each intPt In GetCircleCircleIntersections(circ.CenterPoint, circ.Radius, arc.CenterPoint, arc.Radius)
            If IsAngleOnArc(_host.CalculateAngle(arc.CenterPoint, intPt), arc.StartAngle, arc.EndAngle) Then
                results.Add(intPt)
            End If
        Next
        Return results
    End Function

    ''' <summary>İki yayın kesişimlerini bulur.</summary>
    Private Function GetArcArcIntersections(a1 As ArcEntity, a2 As ArcEntity) As List(Of PointF)
        ' İki çember arasındaki kesişim noktalarını bul, sonra hem a1 hem de a2 yayında olanları al
        Dim results As New List(Of PointF)()
        For Each intPt In GetCircleCircleIntersections(a1.CenterPoint, a1.Radius, a2.CenterPoint, a2.Radius)
            If IsAngleOnArc(_host.CalculateAngle(a1.CenterPoint, intPt), a1.StartAngle, a1.EndAngle) AndAlso
               IsAngleOnArc(_host.CalculateAngle(a2.CenterPoint, intPt), a2.StartAngle, a2.EndAngle) Then
                results.Add(intPt)
            End If
        Next
        Return results
    End Function

    ''' <summary>
    ''' Bir açının yay aralığı içinde olup olmadığını kontrol eder.
    ''' </summary>
    ''' <param name="angleDeg">Kontrol edilecek açı</param>
    ''' <param name="startDeg">Yayın başlangıç açısı</param>
    ''' <param name="endDeg">Yayın bitiş açısı</param>
    ''' <returns>Açı yayın içindeyse True</returns>
    Private Function IsAngleOnArc(angleDeg As Single, startDeg As Single, endDeg As Single) As Boolean
        ' Başlangıca göre açı farkı ve sweep açısı (0-360 aralığına getirilmiş)
        Dim angleOffset As Single = ((angleDeg - startDeg) Mod 360.0F + 360.0F) Mod 360.0F
        Dim sweep As Single = ((endDeg - startDeg) Mod 360.0F + 360.0F) Mod 360.0F

        ' Başlangıç ve bitiş aynı → Tam çember
        If sweep < 0.001F Then Return True

        ' Açının yay sınırlarında olup olmadığını kontrolü (0.01 derece tolerans ile)
        Return angleOffset <= sweep + 0.01F
    End Function

    ' Sınır olarak kullanılan nesnelerin test edilebilir yaklaşımları: dikdörtgen kenarlarını doğru parçaları yap
    Private Function RectangleToLines(rect As RectangleEntity) As List(Of LineEntity)
        Dim bbox = rect.WorldRect
        ' The edges come in a fixed order (top, right, bottom, left) and always four of them.
        ' TrimRectangle indexes them 0–3. A corner crossing appears on two edges.
        Return New List(Of LineEntity) From {
            New LineEntity(New PointF(bbox.Left, bbox.Top), New PointF(bbox.Right, bbox.Top)),
            New LineEntity(New PointF(bbox.Right, bbox.Top), New PointF(bbox.Right, bbox.Bottom)),
            New LineEntity(New PointF(bbox.Right, bbox.Bottom), New PointF(bbox.Left, bbox.Bottom)),
            New LineEntity(New PointF(bbox.Left, bbox.Bottom), New PointF(bbox.Left, bbox.Top))
        }
    End Function

    ' Poligon kenarlarını doğru parçası yap
    Private Function PolygonToLines(poly As PolygonEntity) As List(Of LineEntity)
        Dim lines As New List(Of LineEntity)()
        If poly Is Nothing Then Return lines
        Dim pts = poly.GetVertices()
        If pts Is Nothing OrElse pts.Count < 3 Then Return lines
        For i As Integer = 0 To pts.Count - 1
            Dim p1 = pts(i)
            ' Mod closes the polygon with an edge from the last vertex back to the first. Fewer
            ' than three vertices give no edges.
            Dim p2 = pts((i + 1) Mod pts.Count)
            lines.Add(New LineEntity(p1, p2))
        Next
        Return lines
    End Function

    ' Poliçizgi segmentlerini çizgilere dönüştür
    Private Function PolylineToLines(pl As PolylineEntity) As List(Of LineEntity)
        Dim lines As New List(Of LineEntity)()
        If pl.Points Is Nothing OrElse pl.Points.Count < 2 Then Return lines
        ' A polyline is open, so there is no closing edge.
        For i As Integer = 0 To pl.Points.Count - 2
            lines.Add(New LineEntity(pl.Points(i), pl.Points(i + 1)))
        Next
        Return lines
    End Function

    ''' <summary>Geliştirilmiş: Tüm kesişimleri ayrı çizgi parçalarına böl.
    ''' Diğer nesnelerle kesişmiş tek bir çizgi, birçok parçaya ayrılabilir.</summary>
    Private Function SplitLineWithIntersections(line As LineEntity, intersections As List(Of PointF)) As List(Of (Start As PointF, [End] As PointF))
        ' Both endpoints are included so the outer pieces exist. A crossing at an endpoint yields
        ' a zero-length piece, which TrimLine skips when it re-adds the pieces.
        Dim pts As New List(Of PointF) From {line.StartPoint, line.EndPoint}
        pts.AddRange(intersections)
        ' Başlangıç noktasına yakınlığa göre sırala
        pts.Sort(Function(p1, p2) _host.CalculateDistance(p1, line.StartPoint).CompareTo(_host.CalculateDistance(p2, line.StartPoint)))

        Dim results As New List(Of (Start As PointF, [End] As PointF))
        For i As Integer = 0 To pts.Count - 2
            results.Add((pts(i), pts(i + 1)))
        Next
        Return results
    End Function

    ''' <summary>Noktaları hassasiyet içinde tüm yakın yinelenenlerden kaldır.</summary>
    Private Function DeduplicatePoints(pts As List(Of PointF), tol As Single) As List(Of PointF)
        Dim results As New List(Of PointF)()
        For Each p In pts
            ' The first of each near-equal group is kept. The check runs against points already
            ' kept, so chained points more than tol apart from each other all stay.
            If Not results.Any(Function(q) _host.CalculateDistance(p, q) < tol) Then
                results.Add(p)
            End If
        Next
        Return results
    End Function

    '--- Ellipse yardımcı fonksiyonlar ----------------------------------------------

    Friend Shared Function GetEllipsePointAtAngle(ellipse As EllipseEntity, angleDeg As Single) As PointF
        Dim a = ellipse.MajorAxisLength
        Dim b = ellipse.MinorAxisLength
        Dim angleRad = ellipse.RotationAngle * Math.PI / 180.0
        Dim cosA = CSng(Math.Cos(angleRad))
        Dim sinA = CSng(Math.Sin(angleRad))
        ' angleDeg is the ellipse parameter, not a polar angle. The point is built on the axes,
        ' then rotated by RotationAngle and moved to the centre.
        Dim t = angleDeg * Math.PI / 180.0
        Dim localX = a * CSng(Math.Cos(t))
        Dim localY = b * CSng(Math.Sin(t))
        Return New PointF(
            ellipse.CenterPoint.X + (localX * cosA) - (localY * sinA),
            ellipse.CenterPoint.Y + (localX * sinA) + (localY * cosA)
        )
    End Function

    Friend Shared Function IsFullEllipseEntity(ellipse As EllipseEntity) As Boolean
        Dim span As Single = Math.Abs(ellipse.EndAngle - ellipse.StartAngle)
        ' Spans of 359.9° or more, or exactly 0 to 360, count as full.
        Return span >= 359.9! OrElse (Math.Abs(ellipse.StartAngle) < 0.001F AndAlso Math.Abs(ellipse.EndAngle - 360.0F) < 0.001F)
    End Function

    Friend Shared Function GetEllipseSpanDeg(ellipse As EllipseEntity) As (Start As Single, Sweep As Single)
        If IsFullEllipseEntity(ellipse) Then Return (0.0F, 360.0F)
        Dim s = Form1.NormalizeAngle(ellipse.StartAngle)
        Dim e = Form1.NormalizeAngle(ellipse.EndAngle)
        Dim sweep = e - s
        ' When the normalized end is not past the start, the span wraps through 0. Example: start
        ' 300, end 60 gives sweep 120.
        If sweep <= 0 Then sweep += 360.0F
        Return (s, sweep)
    End Function

    Private Function IsAngleInEllipseSpan(angleDeg As Single, startDeg As Single, sweepDeg As Single) As Boolean
        If sweepDeg >= 359.9F Then Return True
        Dim a = _host.NormalizeAngle(angleDeg)
        Dim s = _host.NormalizeAngle(startDeg)
        Dim d = a - s
        If d < 0 Then d += 360.0F
        Return d <= sweepDeg + 0.01F
    End Function

    Friend Shared Function EllipseToLines(ellipse As EllipseEntity) As List(Of LineEntity)
        Dim lines As New List(Of LineEntity)()
        If ellipse Is Nothing OrElse ellipse.MajorAxisLength <= 0.0001F OrElse ellipse.MinorAxisLength <= 0.0001F Then Return lines

        Dim span = GetEllipseSpanDeg(ellipse)
        Dim isFull = IsFullEllipseEntity(ellipse)
        ' A full ellipse gets 360 chords of 1°. A partial one gets one chord per degree with at
        ' least 24. CInt rounds to nearest even, so a sweep of 90.4 gives 90.
        Dim segs As Integer = If(isFull, 360, Math.Max(24, CInt(span.Sweep / 1.0F)))

        Dim lastPt As PointF = PointF.Empty
        Dim startPt As PointF = PointF.Empty
        For i As Integer = 0 To segs
            Dim ang = span.Start + (span.Sweep * i / segs)
            Dim pt = GetEllipsePointAtAngle(ellipse, ang)
            If i = 0 Then
                startPt = pt
            Else
                lines.Add(New LineEntity(lastPt, pt))
            End If
            lastPt = pt
        Next
        ' The points at 0 and 360 may differ by rounding, so a closing chord is added only when
        ' they are not exactly equal.
        If isFull AndAlso lastPt <> startPt Then
            lines.Add(New LineEntity(lastPt, startPt))
        End If
        Return lines
    End Function

    ''' <summary>Line segment'inin dönmeli elipsle tam t kesişimlerini hesapla.</summary>
    Private Function GetEllipseSegmentIntersections(ellipse As EllipseEntity, segStart As PointF, segEnd As PointF) As List(Of EllipseHit)
        Dim results As New List(Of EllipseHit)()
        If ellipse Is Nothing OrElse ellipse.MajorAxisLength <= 0.0001F OrElse ellipse.MinorAxisLength <= 0.0001F Then Return results

        Dim span = GetEllipseSpanDeg(ellipse)
        Dim a = Math.Max(0.0001F, ellipse.MajorAxisLength)
        Dim b = Math.Max(0.0001F, ellipse.MinorAxisLength)
        Dim angleRad = CDbl(ellipse.RotationAngle) * Math.PI / 180.0
        Dim cosA = CSng(Math.Cos(-angleRad))
        Dim sinA = CSng(Math.Sin(-angleRad))

        ' Segment koordinatlarını elipsin local koordinat sistemine dönüştür
        Dim lsx As Single = (segStart.X - ellipse.CenterPoint.X) * cosA - (segStart.Y - ellipse.CenterPoint.Y) * sinA
        Dim lsy As Single = (segStart.X - ellipse.CenterPoint.X) * sinA + (segStart.Y - ellipse.CenterPoint.Y) * cosA
        Dim lex As Single = (segEnd.X - ellipse.CenterPoint.X) * cosA - (segEnd.Y - ellipse.CenterPoint.Y) * sinA
        Dim ley As Single = (segEnd.X - ellipse.CenterPoint.X) * sinA + (segEnd.Y - ellipse.CenterPoint.Y) * cosA

        ' Segment delta
        Dim dx = lex - lsx
        Dim dy = ley - lsy

        ' Elipsi birim çembere dönüştür: elipse point = (x/a)^2 + (y/b)^2 = 1
        ' Denklem: ((sx + t*dx)/a)^2 + ((sy + t*dy)/b)^2 = 1
        Dim invA2 = 1.0F / (a * a)
        Dim invB2 = 1.0F / (b * b)
        Dim aCoef = dx * dx * invA2 + dy * dy * invB2
        Dim bCoef = 2 * (lsx * dx * invA2 + lsy * dy * invB2)
        Dim cCoef = lsx * lsx * invA2 + lsy * lsy * invB2 - 1.0F

        ' Sıfır uzunluklu segment (çözüm yok) durumu
        If Math.Abs(aCoef) < 0.0000001F Then Return results

        Dim discriminant = bCoef * bCoef - 4 * aCoef * cCoef
        ' Geniş tolerans ile kontrol et (negatif için -0.0001 dahil)
        If discriminant < -0.0001F Then Return results
        ' Küçük negatif değerler için toleransı kullan
        If discriminant < 0 Then discriminant = 0

        Dim sqrtD = CType(Math.Sqrt(discriminant), Single)
        Dim t1 = (-bCoef + sqrtD) / (2 * aCoef)
        Dim t2 = (-bCoef - sqrtD) / (2 * aCoef)

        ' Her iki t değeri için geniş tolerans aralığı kontrol et
        For Each t In {t1, t2}
            If t >= -0.0001F AndAlso t <= 1.0001F Then
                ' The rotation is linear, so the t solved in local coordinates also applies to the
                ' world segment, and the world point is rebuilt from the original endpoints.
                Dim wx = segStart.X + t * (segEnd.X - segStart.X)
                Dim wy = segStart.Y + t * (segEnd.Y - segStart.Y)
                Dim lx = (wx - ellipse.CenterPoint.X) * cosA - (wy - ellipse.CenterPoint.Y) * sinA
                Dim ly = (wx - ellipse.CenterPoint.X) * sinA + (wy - ellipse.CenterPoint.Y) * cosA
                ' Dividing by the semi-axes before Atan2 gives the parameter t with (a·cos t,
                ' b·sin t) equal to the local point, the same convention GetEllipsePointAtAngle
                ' uses. It is not the polar angle of the point.
                Dim ang = _host.NormalizeAngle(CSng(Math.Atan2(ly / b, lx / a) * 180.0 / Math.PI))
                ' Elipsin aralığında kontrol et
                If IsAngleInEllipseSpan(ang, span.Start, span.Sweep) Then
                    ' Çok yakın açılar için - noktaları ayrı sayma
                    Dim existingAngles = results.Select(Function(h) h.AngleDeg)
                    ' The lambda parameter is named a0 because a Visual Basic lambda parameter may
                    ' not reuse the name of the local a. A tangent gives t1 = t2, and this check
                    ' keeps it as one hit.
                    Dim nearExisting = existingAngles.Any(Function(a0) Math.Abs(a0 - ang) < 0.1F)
                    If Not nearExisting Then
                        Dim hit As New EllipseHit()
                        hit.Pt = New PointF(wx, wy)
                        hit.AngleDeg = ang
                        results.Add(hit)
                    End If
                End If
            End If
        Next

        Return results
    End Function

    ''' <summary>Ellipse'i diğer bir entity'yle kesiştirmek için kesişim noktalarını bulur.</summary>
    Private Function GetEllipseEntityIntersections(ellipse As EllipseEntity, other As Entity) As List(Of EllipseHit)
        Dim results As New List(Of EllipseHit)()
        If ellipse Is Nothing OrElse other Is Nothing OrElse ellipse Is other Then Return results

        ' Her şekil tipi için elips-hedef kesişimini ayrı ayrı hesaplarız.
        If TypeOf other Is LineEntity Then
            Dim l = CType(other, LineEntity)
            results.AddRange(GetEllipseSegmentIntersections(ellipse, l.StartPoint, l.EndPoint))

        ElseIf TypeOf other Is RectangleEntity Then
            For Each l In RectangleToLines(CType(other, RectangleEntity))
                results.AddRange(GetEllipseSegmentIntersections(ellipse, l.StartPoint, l.EndPoint))
            Next

        ElseIf TypeOf other Is PolygonEntity Then
            For Each l In PolygonToLines(CType(other, PolygonEntity))
                results.AddRange(GetEllipseSegmentIntersections(ellipse, l.StartPoint, l.EndPoint))
            Next

        ElseIf TypeOf other Is PolylineEntity Then
            For Each l In PolylineToLines(CType(other, PolylineEntity))
                results.AddRange(GetEllipseSegmentIntersections(ellipse, l.StartPoint, l.EndPoint))
            Next

        ElseIf TypeOf other Is CircleEntity Then
            Dim ci = CType(other, CircleEntity)
            ' The circle is approximated by 180 chords of 2° each, so hits lie on chords, not on
            ' the true circle. A chord strays from the arc by up to r·(1 − cos 1°) ≈ 0.000152·r;
            ' for r = 100 that is about 0.015.
            Dim resolution = 180
            Dim lastPt As PointF = PointF.Empty
            For i = 0 To resolution
                Dim t = CDbl(i) / resolution * 2 * Math.PI
                Dim pt = New PointF(ci.CenterPoint.X + ci.Radius * CSng(Math.Cos(t)), ci.CenterPoint.Y + ci.Radius * CSng(Math.Sin(t)))
                If i > 0 Then results.AddRange(GetEllipseSegmentIntersections(ellipse, lastPt, pt))
                lastPt = pt
            Next

        ElseIf TypeOf other Is ArcEntity Then
            Dim ar = CType(other, ArcEntity)
            Dim sweep = ar.EndAngle - ar.StartAngle
            If sweep <= 0 Then sweep += 360.0F
            ' The arc is approximated by one chord per 2° of sweep, with at least 16. Example:
            ' start 300, end 30 gives −270 + 360 = 90°, so 45 chords.
            Dim segs As Integer = Math.Max(16, CInt(sweep / 2.0F))
            Dim lastPt = PointF.Empty
            For i = 0 To segs
                Dim ang = ar.StartAngle + (sweep * i / segs)
                Dim r = ang * Math.PI / 180.0
                Dim pt = New PointF(ar.CenterPoint.X + ar.Radius * CSng(Math.Cos(r)), ar.CenterPoint.Y + ar.Radius * CSng(Math.Sin(r)))
                If i > 0 Then results.AddRange(GetEllipseSegmentIntersections(ellipse, lastPt, pt))
                lastPt = pt
            Next

        ' Elips -> Elips (yaklaşık)
        ElseIf TypeOf other Is EllipseEntity Then
            Dim e2 = CType(other, EllipseEntity)
            ' The other ellipse is approximated by 720 chords across its span, 0.5° of parameter
            ' per chord for a full ellipse.
            Dim segs = 720
            Dim span = GetEllipseSpanDeg(e2)
            Dim lastPt As PointF = PointF.Empty
            For i = 0 To segs
                Dim ang = span.Start + (span.Sweep * i / segs)
                Dim pt = GetEllipsePointAtAngle(e2, ang)
                If i > 0 Then results.AddRange(GetEllipseSegmentIntersections(ellipse, lastPt, pt))
                lastPt = pt
            Next
        End If

        ' Duplicate azalt: aynı açılardaki noktaları kaldır
        Dim unique As New List(Of EllipseHit)()
        For Each h In results
            Dim exists = False
            For Each u In unique
                If Math.Abs(u.AngleDeg - h.AngleDeg) < 0.1F Then exists = True : Exit For
            Next
            If Not exists Then unique.Add(h)
        Next

        Return unique
    End Function

    ''' <summary>Elips'i tıklanan noktadan uygun noktada kırp.</summary>
    Private Function TrimEllipse(ellipse As EllipseEntity, trimPoint As PointF) As Boolean
        If ellipse Is Nothing OrElse ellipse.MajorAxisLength <= 0.0001F OrElse ellipse.MinorAxisLength <= 0.0001F Then Return False

        ' Tüm kesişim noktalarını al (faydalı açı değerleriyle beraber)
        Dim hits As New List(Of EllipseHit)()
        For Each b In _boundaries
            If b Is ellipse Then Continue For
            hits.AddRange(GetEllipseEntityIntersections(ellipse, b))
        Next
        If hits.Count = 0 Then Return False

        Dim span = GetEllipseSpanDeg(ellipse)
        Dim isFull = IsFullEllipseEntity(ellipse)

        ' Elipsin yay aralığına göreceli (relative) cut açılarını hesapla
        Dim cutRel As New List(Of Single)()
        ' A partial ellipse counts its own ends (offset 0 and the sweep) as cuts, so the piece
        ' between an end and the nearest crossing can be trimmed. A full ellipse has only the
        ' crossings, so it needs at least two.
        If Not isFull Then cutRel.Add(0.0F) : cutRel.Add(span.Sweep)
        For Each h In hits
            Dim r = _host.NormalizeAngle(h.AngleDeg - span.Start)
            ' r is the hit angle relative to the span start, in the same offset space as the
            ' ArcRange values.
            If r < 0 Then r += 360.0F
            If Not cutRel.Any(Function(existing) Math.Abs(existing - r) < 0.1F) Then cutRel.Add(r)
        Next
        cutRel = cutRel.OrderBy(Function(x) x).ToList()
        ' A full ellipse with a single crossing leaves one cut, and one cut cannot bound a
        ' removable piece.
        If cutRel.Count < 2 Then Return False

        ' Trim noktasının yakın noktasını bul (parametrik)
        Dim tol = ellipse.GetNearestPoint(trimPoint)
        ' Lokal ters dönüş: elipsi birim çembere indir
        Dim lx As Single = CSng(tol.X - ellipse.CenterPoint.X)
        Dim ly As Single = CSng(tol.Y - ellipse.CenterPoint.Y)
        Dim rx = CSng(Math.Cos(-ellipse.RotationAngle * Math.PI / 180.0))
        Dim ry = CSng(Math.Sin(-ellipse.RotationAngle * Math.PI / 180.0))
        Dim local_x = lx * rx - ly * ry
        Dim local_y = lx * ry + ly * rx
        ' tol is the point on the ellipse nearest the click. Undoing the rotation and dividing by
        ' the axes turns it into the same parametric angle as the hit angles, so the two can be
        ' compared.
        Dim angleFromTol = _host.NormalizeAngle(CSng(Math.Atan2(local_y / Math.Max(0.0001F, ellipse.MinorAxisLength), local_x / Math.Max(0.0001F, ellipse.MajorAxisLength)) * 180.0 / Math.PI))
        ' Tıklanan nokta elipsin yay aralığında mı kontrol et
        If Not IsAngleInEllipseSpan(angleFromTol, span.Start, span.Sweep) Then Return False
        Dim relTrim = _host.NormalizeAngle(angleFromTol - span.Start)
        If relTrim < 0 Then relTrim += 360.0F

        ' Relative range'leri (aralıkları) oluştur
        Dim ranges As New List(Of ArcRange)()
        If isFull Then
            For i = 0 To cutRel.Count - 1
                Dim rs = cutRel(i)
                ' Son cut, ilk cut + 360 ile eşit olabiliyor (floating tolerance)
                Dim re = If(i = cutRel.Count - 1, cutRel(0) + 360.0F, cutRel(i + 1))
                If re <= rs Then re += 360.0F
                ' Ranges of 0.1° or less are dropped.
                If re - rs > 0.1F Then ranges.Add(New ArcRange() With {.StartOff = rs, .EndOff = re})
            Next
        Else
            For i = 0 To cutRel.Count - 2
                Dim s = cutRel(i)
                Dim e = cutRel(i + 1)
                If e - s > 0.1F Then ranges.Add(New ArcRange() With {.StartOff = s, .EndOff = e})
            Next
        End If
        If ranges.Count = 0 Then Return False

        ' Tıklanan noktanın düştüğü aralığı bul ve o segmenti kaldır
        Dim removeIdx As Integer = -1
        For i = 0 To ranges.Count - 1
            Dim rs = ranges(i).StartOff
            Dim re = ranges(i).EndOff
            Dim tctest = relTrim
            ' Wrap-around durumunu ele al (0-360 geçişi)
            If isFull AndAlso tctest < rs - 0.001F AndAlso re > 360.0F Then tctest += 360.0F
            If tctest >= rs - 0.001F AndAlso tctest <= re + 0.001F Then
                removeIdx = i
                Exit For
            End If
        Next
        If removeIdx < 0 Then Return False

        ' Elipsi kaldır, kalan aralıklara göre yeni elipsler oluştur (aynı özellikleri koru)
        _host.Entities.Remove(ellipse)
        For i = 0 To ranges.Count - 1
            If i = removeIdx Then Continue For
            Dim absStart = _host.NormalizeAngle(span.Start + ranges(i).StartOff)
            Dim localSweep = ranges(i).EndOff - ranges(i).StartOff
            Dim absEnd = _host.NormalizeAngle(absStart + localSweep)
            If Math.Abs(localSweep) > 0.1F Then
                _host.Entities.Add(New EllipseEntity(ellipse.CenterPoint, ellipse.MajorAxisEndPoint, ellipse.MinorAxisRatio, absStart, absEnd) With {
                    .Layer = ellipse.Layer, .Color = ellipse.Color, .LineType = ellipse.LineType, .LineWeight = ellipse.LineWeight,
                    .LineWeightIsByLayer = ellipse.LineWeightIsByLayer, .LineTypeScale = ellipse.LineTypeScale, .IsVisible = ellipse.IsVisible
                })
            End If
        Next

        Return True
    End Function

    ''' <summary>Çizgiyi tıklanan noktadan uygun kesişimde kes.</summary>
    Private Function TrimLine(line As LineEntity, trimPoint As PointF) As Boolean
        ' Tüm sınır nesneleriyle KESİŞİM noktalarını bul
        Dim intersectionPts As New List(Of PointF)()
        For Each boundary In _boundaries
            If boundary Is line Then Continue For
            For Each pt In GetEntityIntersections(line, boundary)
                ' Kesişim noktası çizgi üzerinde olmalı
                If _host.DistanceToSegment(pt, line.StartPoint, line.EndPoint) < 0.001F Then
                    intersectionPts.Add(pt)
                End If
            Next
        Next

        ' Yinelenen kesişimleri kaldır
        intersectionPts = DeduplicatePoints(intersectionPts, 0.001F)

        ' A line with no crossings cannot be trimmed and is left unchanged.
        If intersectionPts.Count = 0 Then Return False

        ' Kesişim noktalarından çizgiyi parçalara böl
        Dim segments = SplitLineWithIntersections(line, intersectionPts)
        If segments Is Nothing OrElse segments.Count = 0 Then Return False

        ' Tıklanan segmenti bul
        Dim clickedIdx As Integer = -1
        For i As Integer = 0 To segments.Count - 1
            ' The first piece within 5 / zoomLevel wins, not the closest one. The world tolerance
            ' shrinks as zoomLevel grows; at zoomLevel 2 it is 2.5 units.
            If _host.DistanceToSegment(trimPoint, segments(i).Item1, segments(i).Item2) < 5 / _host.zoomLevel Then
                clickedIdx = i
                Exit For
            End If
        Next

        If clickedIdx < 0 Then Return False

        ' Tıklanan segmenti kaldır (kes), diğerlerini ekle
        segments.RemoveAt(clickedIdx)
        ' The original line is removed only after a clicked piece is found, so every failure path
        ' leaves it in place. Replacement lines copy only Layer, Color, LineType and LineWeight.
        _host.Entities.Remove(line)

        For Each seg In segments
            ' Zero-length pieces, from crossings at an endpoint, are not re-added.
            If _host.CalculateDistance(seg.Item1, seg.Item2) > 0.001F Then
                _host.Entities.Add(New LineEntity(seg.Item1, seg.Item2) With {
                    .Layer = line.Layer, .Color = line.Color,
                    .LineType = line.LineType, .LineWeight = line.LineWeight
                })
            End If
        Next

        Return True
    End Function

    ''' <summary>Çemberi tıklanan noktadan uygun noktada kes.</summary>
    Private Function TrimCircle(circle As CircleEntity, trimPoint As PointF) As Boolean
        ' Çember üzerindeki kesişim NOKTALARINI topla
        Dim intersectionPts As New List(Of PointF)()

        ' Tüm sınır nesneleriyle kesişim noktalarını bul (bunlar çember üzerinde OLMALI)
        For Each boundary In _boundaries
            If boundary Is circle Then Continue For
            intersectionPts.AddRange(GetEntityIntersections(circle, boundary))
        Next

        ' Intersection noktalarını normalize açılara dönüştür
        Dim intersectionAngles As New List(Of Single)()
        For Each ipt In intersectionPts
            ' Intersection noktasının çember üzerinde olduğunu doğrula
            Dim distToCenter = _host.CalculateDistance(ipt, circle.CenterPoint)
            ' The check against the radius uses an absolute 0.001 that does not depend on radius
            ' or zoom. Points that fail it are dropped as cuts.
            If Math.Abs(distToCenter - circle.Radius) < 0.001F Then
                ' Bu nokta çember üzerinde, onun açısını al
                intersectionAngles.Add(_host.NormalizeAngle(_host.CalculateAngle(circle.CenterPoint, ipt)))
            End If
        Next

        ' Duplicate açıları kaldır ve sırala
        intersectionAngles = intersectionAngles.Distinct().OrderBy(Function(x) x).ToList()

        ' Eğer yeterli kesişim noktası yoksa trimleme yapma
        If intersectionAngles.Count < 2 Then Return False

        ' Tıklanan noktanın açısı (normalize edilmiş)
        Dim clickAngle = _host.NormalizeAngle(_host.CalculateAngle(circle.CenterPoint, trimPoint))

        ' Kesişim açılarının hangi aralığında? (hangi arc segmentinde?)
        Dim clickedRangeIdx As Integer = -1
        For i As Integer = 0 To intersectionAngles.Count - 1
            Dim ang1 = intersectionAngles(i)
            ' The ranges are cyclic: the last one runs from the largest angle to the smallest plus
            ' 360.
            Dim ang2 = If(i = intersectionAngles.Count - 1, intersectionAngles(0) + 360.0F, intersectionAngles(i + 1))

            ' Tıklanan açısını kontrol et (wrap-around da dikkate alarak)
            Dim testAngle = clickAngle
            ' A click below the range start is shifted up by 360 so it can fall in the wrapping
            ' range. Example: crossings at 45, 135 and 270 with a click at 10 test 370, which
            ' lands in 270–405.
            If testAngle < ang1 Then testAngle += 360.0F

            If testAngle >= ang1 - 0.01F AndAlso testAngle <= ang2 + 0.01F Then
                clickedRangeIdx = i
                Exit For
            End If
        Next

        If clickedRangeIdx < 0 Then Return False

        ' Tıklanan range'i kaldır (kes), diğerlerini yay olarak ekle
        _host.Entities.Remove(circle)

        For i As Integer = 0 To intersectionAngles.Count - 1
            If i = clickedRangeIdx Then Continue For ' Bu range'i atla (kesilen parça)

            Dim ang1 = intersectionAngles(i)
            Dim ang2 = If(i = intersectionAngles.Count - 1, intersectionAngles(0) + 360.0F, intersectionAngles(i + 1))

            ' Range'in geçerli olup olmadığını kontrol et
            If ang2 <= ang1 Then ang2 += 360.0F

            ' Wrap-around durumunda yay oluştur
            If ang2 > 360.0F Then
                _host.Entities.Add(New ArcEntity(circle.CenterPoint, circle.Radius, ang1, 360.0F) With {
                    .Layer = circle.Layer, .Color = circle.Color,
                    .LineType = circle.LineType, .LineWeight = circle.LineWeight
                })
                _host.Entities.Add(New ArcEntity(circle.CenterPoint, circle.Radius, 0.0F, ang2 - 360.0F) With {
                    .Layer = circle.Layer, .Color = circle.Color,
                    .LineType = circle.LineType, .LineWeight = circle.LineWeight
                })
            Else
                _host.Entities.Add(New ArcEntity(circle.CenterPoint, circle.Radius, ang1, ang2) With {
                    .Layer = circle.Layer, .Color = circle.Color,
                    .LineType = circle.LineType, .LineWeight = circle.LineWeight
                })
            End If
        Next

        Return True
    End Function

    ''' <summary>Yayı tıklanan noktadan uygun noktada kes.</summary>
    Private Function TrimArc(arc As ArcEntity, trimPoint As PointF) As Boolean
        ' Yay üzerindeki kesişim NOKTALARINI topla
        Dim intersectionPts As New List(Of PointF)()

        ' Tüm sınır nesneleriyle kesişim noktalarını bul (bunlar çember üzerinde OLMALI)
        For Each boundary In _boundaries
            If boundary Is arc Then Continue For
            intersectionPts.AddRange(GetEntityIntersections(arc, boundary))
        Next

        ' Intersection noktalarını normalize açılara dönüştür
        Dim intersectionAngles As New List(Of Single)()
        For Each ipt In intersectionPts
            ' Intersection noktasının yay (çember) üzerinde olduğunu doğrula
            Dim distToCenter = _host.CalculateDistance(ipt, arc.CenterPoint)
            If Math.Abs(distToCenter - arc.Radius) < 0.001F Then
                ' Bu nokta yayda, onun açısını al
                intersectionAngles.Add(_host.NormalizeAngle(_host.CalculateAngle(arc.CenterPoint, ipt)))
            End If
        Next

        ' Duplicate açıları kaldır ve sırala
        intersectionAngles = intersectionAngles.Distinct().OrderBy(Function(x) x).ToList()

        ' Yay başlangıç ve bitiş açıları
        Dim arcStartAngle = _host.NormalizeAngle(arc.StartAngle)
        Dim arcEndAngle = _host.NormalizeAngle(arc.EndAngle)

        ' Yay üzerindeki kesişimleri filtrele ve yeni listeyi oluştur
        Dim arcIntersections As New List(Of Single)()
        ' The arc's own start and end act as cut positions, so the piece between an end and the
        ' nearest crossing can be removed.
        arcIntersections.Add(arcStartAngle)

        For Each ang In intersectionAngles
            ' Only crossings inside the arc's span are kept as cuts.
            If IsAngleOnArc(ang, arcStartAngle, arcEndAngle) Then
                arcIntersections.Add(ang)
            End If
        Next

        arcIntersections.Add(arcEndAngle)

        ' Duplicates ve sırala
        arcIntersections = arcIntersections.Distinct().OrderBy(Function(x) ((x - arcStartAngle) Mod 360.0F + 360.0F) Mod 360.0F).ToList()

        ' Eğer yeterli kesişim noktası yoksa trimleme yapma
        If arcIntersections.Count < 2 Then Return False

        ' Tıklanan noktanın açısı (normalize edilmiş)
        Dim clickAngle = _host.NormalizeAngle(_host.CalculateAngle(arc.CenterPoint, trimPoint))

        ' Tıklanan nokta yay üzerinde mi?
        If Not IsAngleOnArc(clickAngle, arcStartAngle, arcEndAngle) Then Return False

        ' Kesişim açılarının hangi aralığında?
        Dim clickedRangeIdx As Integer = -1
        For i As Integer = 0 To arcIntersections.Count - 2
            Dim ang1 = arcIntersections(i)
            Dim ang2 = arcIntersections(i + 1)
            If ang2 < ang1 Then ang2 += 360.0F

            ' Tıklanan açısını kontrol et (wrap-around da dikkate alarak)
            Dim testAngle = clickAngle
            If testAngle < ang1 Then testAngle += 360.0F

            If testAngle >= ang1 - 0.01F AndAlso testAngle <= ang2 + 0.01F Then
                clickedRangeIdx = i
                Exit For
            End If
        Next

        If clickedRangeIdx < 0 Then Return False

        ' Tıklanan range'i kaldır (kes), diğerlerini yay olarak ekle
        _host.Entities.Remove(arc)

        For i As Integer = 0 To arcIntersections.Count - 2
            If i = clickedRangeIdx Then Continue For ' Bu range'i atla (kesilen parça)

            Dim ang1 = arcIntersections(i)
            Dim ang2 = arcIntersections(i + 1)

            ' Geçerli range'i ekle
            If Math.Abs(ang2 - ang1) > 0.01F Then
                _host.Entities.Add(New ArcEntity(arc.CenterPoint, arc.Radius, ang1, ang2) With {
                    .Layer = arc.Layer, .Color = arc.Color,
                    .LineType = arc.LineType, .LineWeight = arc.LineWeight
                })
            End If
        Next

        Return True
    End Function

    ''' <summary>Dikdörtgeni tıklanan noktadan uygun kesişimde kes.</summary>
    Private Function TrimRectangle(rect As RectangleEntity, trimPoint As PointF) As Boolean
        Dim rectLines = RectangleToLines(rect)

        ' Tıklanan noktaya en yakın kenarı bul
        Dim clickedEdgeIdx As Integer = -1
        Dim minDistToEdge As Single = Single.MaxValue

        ' Exactly four edges, matching RectangleToLines.
        For i As Integer = 0 To 3
            Dim dist = _host.DistanceToSegment(trimPoint, rectLines(i).StartPoint, rectLines(i).EndPoint)
            If dist < minDistToEdge Then
                minDistToEdge = dist
                clickedEdgeIdx = i
            End If
        Next

        If clickedEdgeIdx < 0 OrElse minDistToEdge > 5 / _host.zoomLevel Then Return False

        ' Tüm kesişim noktaları topla
        Dim intersectionPts As New List(Of PointF)()
        For Each boundary In _boundaries
            If boundary Is rect Then Continue For
            intersectionPts.AddRange(GetEntityIntersections(rect, boundary))
        Next

        intersectionPts = DeduplicatePoints(intersectionPts, 0.001F)

        ' Sadece tıklanan kenar üzerindeki kesişim noktalarını filtrele ve deduplicate et
        Dim edgeIntersections As New List(Of PointF)()
        For Each ipt In intersectionPts
            If _host.DistanceToSegment(ipt, rectLines(clickedEdgeIdx).StartPoint, rectLines(clickedEdgeIdx).EndPoint) < 0.001F Then
                edgeIntersections.Add(ipt)
            End If
        Next

        ' Yinelenen kesişimleri kaldır
        edgeIntersections = DeduplicatePoints(edgeIntersections, 0.001F)
        If edgeIntersections.Count = 0 Then Return False

        ' Orijinal dikdörtgeni kaldır
        _host.Entities.Remove(rect)

        ' Her kenarı işle
        For i As Integer = 0 To 3
            ' The clicked edge always has crossings here, so only the other edges reach the Else
            ' branch.
            If i = clickedEdgeIdx AndAlso edgeIntersections.Count > 0 Then
                ' Tıklanan kenar: kesişimlerle böl
                Dim edgePts As New List(Of PointF) From {rectLines(i).StartPoint}
                edgePts.AddRange(edgeIntersections)
                edgePts.Add(rectLines(i).EndPoint)
                edgePts.Sort(Function(p1, p2) _host.CalculateDistance(p1, rectLines(i).StartPoint).CompareTo(_host.CalculateDistance(p2, rectLines(i).StartPoint)))

                ' Kesilecek segment'i bul (tıklanana en yakın)
                Dim removeSegIdx As Integer = -1
                ' The first piece within the click tolerance is chosen. If none is close enough,
                ' removeSegIdx stays −1 and every piece is re-added.
                For j As Integer = 0 To edgePts.Count - 2
                    If _host.DistanceToSegment(trimPoint, edgePts(j), edgePts(j + 1)) < 5 / _host.zoomLevel Then
                        removeSegIdx = j
                        Exit For
                    End If
                Next

                ' Tıklanan segmenti kaldır, diğerlerini ekle
                For j As Integer = 0 To edgePts.Count - 2
                    If j = removeSegIdx Then Continue For
                    If _host.CalculateDistance(edgePts(j), edgePts(j + 1)) > 0.001F Then
                        _host.Entities.Add(New LineEntity(edgePts(j), edgePts(j + 1)) With {
                            .Layer = rect.Layer, .Color = rect.Color,
                            .LineType = rect.LineType, .LineWeight = rect.LineWeight
                        })
                    End If
                Next
            Else
                ' Diğer kenarlar aynen kalsın
                _host.Entities.Add(New LineEntity(rectLines(i).StartPoint, rectLines(i).EndPoint) With {
                    .Layer = rect.Layer, .Color = rect.Color,
                    .LineType = rect.LineType, .LineWeight = rect.LineWeight
                })
            End If
        Next

        Return True
    End Function

    ''' <summary>Poligonu tıklanan noktadan uygun kesişimde kes.</summary>
    Private Function TrimPolygon(poly As PolygonEntity, trimPoint As PointF) As Boolean
        Dim polyLines = PolygonToLines(poly)
        If polyLines.Count < 3 Then Return False

        ' Tıklanan noktaya en yakın kenarı bul
        Dim clickedEdgeIdx As Integer = -1
        Dim minDistToEdge As Single = Single.MaxValue

        For i As Integer = 0 To polyLines.Count - 1
            Dim dist = _host.DistanceToSegment(trimPoint, polyLines(i).StartPoint, polyLines(i).EndPoint)
            If dist < minDistToEdge Then
                minDistToEdge = dist
                clickedEdgeIdx = i
            End If
        Next

        ' A click more than 5 / zoomLevel from every edge leaves the polygon unchanged.
        If clickedEdgeIdx < 0 OrElse minDistToEdge > 5 / _host.zoomLevel Then Return False

        ' Tüm kesişim noktaları
        Dim intersectionPts As New List(Of PointF)()
        For Each boundary In _boundaries
            If boundary Is poly Then Continue For
            intersectionPts.AddRange(GetEntityIntersections(poly, boundary))
        Next

        intersectionPts = DeduplicatePoints(intersectionPts, 0.001F)

        ' Kesişim noktaları topla ve deduplicate et
        Dim edgeIntersections As New List(Of PointF)()
        For Each ipt In intersectionPts
            If _host.DistanceToSegment(ipt, polyLines(clickedEdgeIdx).StartPoint, polyLines(clickedEdgeIdx).EndPoint) < 0.001F Then
                edgeIntersections.Add(ipt)
            End If
        Next

        edgeIntersections = DeduplicatePoints(edgeIntersections, 0.001F)
        ' As with the rectangle, a polygon with no crossing on the clicked edge is left unchanged.
        ' The check comes before any removal.
        If edgeIntersections.Count = 0 Then Return False

        ' Orijinal poligonu kaldır
        _host.Entities.Remove(poly)

        ' Kenar çizgilerini işle
        For i As Integer = 0 To polyLines.Count - 1
            If i = clickedEdgeIdx Then
                ' Tıklanan kenar: segmentleri ayır
                Dim edgePts As New List(Of PointF) From {polyLines(i).StartPoint}
                edgePts.AddRange(edgeIntersections)
                edgePts.Add(polyLines(i).EndPoint)
                edgePts.Sort(Function(p1, p2) _host.CalculateDistance(p1, polyLines(i).StartPoint).CompareTo(_host.CalculateDistance(p2, polyLines(i).StartPoint)))

                ' Kesilecek segmenti bul
                Dim removeSegIdx As Integer = -1
                For j As Integer = 0 To edgePts.Count - 2
                    If _host.DistanceToSegment(trimPoint, edgePts(j), edgePts(j + 1)) < 5 / _host.zoomLevel Then
                        removeSegIdx = j
                        Exit For
                    End If
                Next

                ' Tıklanan segmenti kaldır, diğerlerini ekle
                For j As Integer = 0 To edgePts.Count - 2
                    If j = removeSegIdx Then Continue For
                    If _host.CalculateDistance(edgePts(j), edgePts(j + 1)) > 0.001F Then
                        _host.Entities.Add(New LineEntity(edgePts(j), edgePts(j + 1)) With {
                            .Layer = poly.Layer, .Color = poly.Color,
                            .LineType = poly.LineType, .LineWeight = poly.LineWeight
                        })
                    End If
                Next
            Else
                ' Diğer kenarlar aynen kalsın
                _host.Entities.Add(New LineEntity(polyLines(i).StartPoint, polyLines(i).EndPoint) With {
                    .Layer = poly.Layer, .Color = poly.Color,
                    .LineType = poly.LineType, .LineWeight = poly.LineWeight
                })
            End If
        Next

        Return True
    End Function

    ''' <summary>Poliçizgiyi tıklanan noktadan uygun segmentte kes.</summary>
    Private Function TrimPolyline(pl As PolylineEntity, trimPoint As PointF) As Boolean
        Return False
    End Function

    Private Sub UpdateStatus(msg As String)
        ' A missing status label is allowed; messages are then dropped.
        If _statusLabel IsNot Nothing Then
            _statusLabel.Text = msg
        End If
    End Sub

    ' Yardımcı tip: elips kesişim noktası ve elips üzerindeki açısı
    Private Structure EllipseHit
        Public Pt As PointF
        Public AngleDeg As Single
    End Structure

    ' Yardımcı tip: elips üzerindeki göreceli açı aralığı
    Private Structure ArcRange
        Public StartOff As Single
        Public EndOff As Single
    End Structure
End Class
