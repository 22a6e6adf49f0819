Imports System.Drawing

''' <summary>
''' Gelişmiş Flood Fill tabanlı kapalı alan sınır tespiti
''' Ray casting ve boundary tracing teknikleri ile
''' </summary>
Public Class ImprovedFloodFillBoundaryDetector

    ''' <summary>
    ''' Bir noktada kapalı alan için sınır tespit eder
    ''' </summary>
    ''' <param name="entities">Tüm varlıklar</param>
    ''' <param name="startPoint">Başlangıç noktası (tıklanan nokta)</param>
    ''' <returns>Kapalı alan sınır noktaları veya bulunamazsa Nothing</returns>
    Public Shared Function FindClosedBoundaryAtPoint(entities As List(Of Entity), startPoint As PointF) As List(Of PointF)
        ' The list made here is replaced by TraceBoundary's result; the caller gets either at
        ' least three points or Nothing.
        Dim resultBoundary As New List(Of PointF)

        ' 1. Tıklanan noktanın gerçekten kapalı bir alanın içinde olduğunu doğrula
        If Not IsPointInClosedArea(entities, startPoint) Then
            ' The even-odd test runs first, so tracing never starts from a point that no drawn
            ' shape encloses.
            Return Nothing
        End If

        ' 2. Sınır noktalarını tespit et
        resultBoundary = TraceBoundary(entities, startPoint)

        ' 3. Çok büyük sınır noktaları listesini optimize et
        If resultBoundary IsNot Nothing AndAlso resultBoundary.Count > 10 Then
            ' Only lists over 10 points go through SimplifyBoundary, which hands back the same
            ' list; the 0.1 tolerance is passed through.
            resultBoundary = SimplifyBoundary(resultBoundary, 0.1F)
        End If

        ' 4. Boş sınırları kontrol et
        If resultBoundary Is Nothing OrElse resultBoundary.Count < 3 Then
            ' Three points are the least that enclose an area; this also catches Nothing from
            ' a trace that stalled or used up its steps.
            Return Nothing
        End If

        Return resultBoundary
    End Function

    ''' <summary>
    ''' Bir noktanın kapalı bir alanın içinde olup olmadığını Ray Casting yöntemiyle kontrol eder
    ''' </summary>
    Private Shared Function IsPointInClosedArea(entities As List(Of Entity), point As PointF) As Boolean
        ' Sağa doğru bir yatay ışın oluştur
        Dim rayEnd As New PointF(point.X + 10000, point.Y)

        ' Only LineEntity and PolylineEntity segments change the count. The ray ends 10000
        ' units right of the point, so edges farther right are never counted. A closed square
        ' around the point gives 1 crossing (inside); a square entirely to the right gives 2
        ' (outside).
        Dim intersectionCount As Integer = 0

        ' Tüm varlıkları kontrol et
        For Each ent In entities
            If TypeOf ent Is LineEntity Then
                Dim line = DirectCast(ent, LineEntity)
                If LineIntersectsRay(line.StartPoint, line.EndPoint, point, rayEnd) Then
                    intersectionCount += 1
                End If
            ElseIf TypeOf ent Is PolylineEntity Then
                Dim polyline = DirectCast(ent, PolylineEntity)
                ' Each consecutive pair of points is one segment, so a polyline with 0 or 1
                ' points adds nothing. The segment from the last point back to the first is
                ' tested only if the list repeats the first point.
                For i As Integer = 0 To polyline.Points.Count - 2
                    If LineIntersectsRay(polyline.Points(i), polyline.Points(i + 1), point, rayEnd) Then
                        intersectionCount += 1
                    End If
                Next
            End If
        Next

        ' Tek sayıda kesişim varsa, nokta alanın içindedir
        Return (intersectionCount Mod 2) = 1
    End Function

    ''' <summary>
    ''' Sınır noktalarını tespit etmek için boundary tracing yapar
    ''' </summary>
    Private Shared Function TraceBoundary(entities As List(Of Entity), startPoint As PointF) As List(Of PointF)
        Dim boundary As New List(Of PointF)
        Dim currentPoint As PointF = startPoint
        Dim stepSize As Single = 0.5F
        ' At stepSize 0.5 this caps the walk at about 5000 units of path before giving up with
        ' Nothing.
        Dim maxSteps As Integer = 10000 ' Sonsuz döngüyü önle

        ' The click lies inside the area, so walk right from it until an edge is reached.
        Dim approachSteps As Integer = 0
        While approachSteps < maxSteps AndAlso Not IsPointOnAnyEntity(currentPoint, entities, stepSize / 2)
            currentPoint = New PointF(currentPoint.X + stepSize, currentPoint.Y)
            approachSteps += 1
        End While

        ' Boundary tracing algoritması
        For step_itr As Integer = 0 To maxSteps - 1
            ' Mevcut noktayı sınıra ekle
            boundary.Add(currentPoint)

            ' Sonraki nokta aranır
            Dim nextPoint As PointF = GetNextUnvisitedBoundaryPoint(currentPoint, stepSize, entities, boundary)

            ' Either case leaves the loop and returns Nothing; only the closing test below
            ' returns a boundary.
            If nextPoint = currentPoint OrElse (boundary.Contains(nextPoint) AndAlso Not (boundary.Count > 2 AndAlso nextPoint = boundary(0))) Then
                ' Yeni nokta bulunamadı ya da döngü tespit edildi
                Exit For
            End If

            ' Sonraki noktaya git
            currentPoint = nextPoint

            ' Başlangıç noktasına ulaşılmışsa döngü tamamlandı
            If CalculateDistance(currentPoint, boundary(0)) < stepSize Then
                ' Kapalı döngü tamamlandı, başlangıç noktasını ekleyerek kapatılır
                boundary.Add(boundary(0))
                ' The walk must come back within stepSize (0.5) of the first point. The first
                ' point is then appended again, so the list ends where it starts.
                Return boundary
            End If
        Next

        ' Geçerli bir sınır bulunamadı
        Return Nothing
    End Function

    ''' <summary>
    ''' Bir çizgi ile bir ışının kesişip kesişmediğini kontrol eder (ray casting için)
    ''' </summary>
    Private Shared Function LineIntersectsRay(lineStart As PointF, lineEnd As PointF, rayStart As PointF, rayEnd As PointF) As Boolean
        ' d is the cross product of the ray and segment directions. For this horizontal ray it
        ' reduces to -(ray length) * (segment dY), so horizontal segments give d near 0 and
        ' are never counted.
        Dim d = (rayEnd.Y - rayStart.Y) * (lineEnd.X - lineStart.X) - (rayEnd.X - rayStart.X) * (lineEnd.Y - lineStart.Y)

        ' Işın ve çizgi paraleldir
        If Math.Abs(d) < 0.0001F Then
            Return False
        End If

        ' t is the crossing's position along the segment and u its position along the ray. Ray
        ' (0,0)-(10,0) and segment (5,-1)-(5,1) give d = -20, t = 0.5 and u = 0.5, which is
        ' the crossing at x = 5. A segment counts only when exactly one of its ends lies above
        ' the ray, so a vertex shared by two segments that the boundary passes through counts once.
        Dim t = ((rayEnd.X - rayStart.X) * (lineStart.Y - rayStart.Y) - (rayEnd.Y - rayStart.Y) * (lineStart.X - rayStart.X)) / d
        Dim u = ((lineEnd.X - lineStart.X) * (lineStart.Y - rayStart.Y) - (lineEnd.Y - lineStart.Y) * (lineStart.X - rayStart.X)) / d

        ' t, [0,1] aralığında olmalı (çizgi üzerinde)
        ' u, pozitif olmalı (ışının başlangıç noktasından ileri doğru)
        Return (t >= 0 AndAlso t <= 1 AndAlso u >= 0 AndAlso (lineStart.Y > rayStart.Y) <> (lineEnd.Y > rayStart.Y))
    End Function

    ''' <summary>
    ''' Mevcut noktadan sonraki sınır noktasını bulur
    ''' </summary>
    Private Shared Function GetNextBoundaryPoint(currentPoint As PointF, stepSize As Single, entities As List(Of Entity)) As PointF
        ' Dört yönde kontrol et (önce sağa, sonra diğer yönlere)
        Dim directions(3) As PointF
        ' These four candidates are all stepSize away, so the strict < below keeps the
        ' earliest of them that touches an entity: right, left, +Y, then -Y.
        directions(0) = New PointF(currentPoint.X + stepSize, currentPoint.Y)
        directions(1) = New PointF(currentPoint.X - stepSize, currentPoint.Y)
        directions(2) = New PointF(currentPoint.X, currentPoint.Y + stepSize)
        directions(3) = New PointF(currentPoint.X, currentPoint.Y - stepSize)

        ' Her yön için en yakın çizgi parçasını bul
        Dim closestDist As Single = Single.MaxValue
        Dim closestPoint As PointF = currentPoint

        ' A candidate counts when it is within stepSize/2 (0.25 units) of any entity.
        For Each candidate In directions
            ' Bu noktanın bir çizgi parçası üzerinde olup olmadığını kontrol et
            If IsPointOnAnyEntity(candidate, entities, stepSize / 2) Then
                Dim dist = CalculateDistance(currentPoint, candidate)
                If dist < closestDist Then
                    closestDist = dist
                    closestPoint = candidate
                End If
            End If
        Next

        ' Returning currentPoint means that no candidate touched an entity; TraceBoundary treats
        ' it as a dead end.
        Return closestPoint
    End Function

    ''' <summary>
    ''' Mevcut noktadan, henüz ziyaret edilmemiş sonraki sınır noktasını bulur
    ''' </summary>
    Private Shared Function GetNextUnvisitedBoundaryPoint(currentPoint As PointF, stepSize As Single, entities As List(Of Entity), boundary As List(Of PointF)) As PointF
        Dim candidates() As PointF = {
            New PointF(currentPoint.X + stepSize, currentPoint.Y),
            New PointF(currentPoint.X - stepSize, currentPoint.Y),
            New PointF(currentPoint.X, currentPoint.Y + stepSize),
            New PointF(currentPoint.X, currentPoint.Y - stepSize)}
        ' Unvisited candidates on an entity come first; once more than two points are
        ' recorded, a step back to the first point closes the loop.
        For Each candidate In candidates
            If IsPointOnAnyEntity(candidate, entities, stepSize / 2) AndAlso
                Not boundary.Exists(Function(p) CalculateDistance(p, candidate) < stepSize / 2) Then
                Return candidate
            End If
        Next
        For Each candidate In candidates
            If boundary.Count > 2 AndAlso CalculateDistance(candidate, boundary(0)) < stepSize / 2 Then
                Return candidate
            End If
        Next
        Return GetNextBoundaryPoint(currentPoint, stepSize, entities)
    End Function

    ''' <summary>
    ''' Bir noktanın herhangi bir varlık üzerinde olup olmadığını kontrol eder
    ''' </summary>
    Private Shared Function IsPointOnAnyEntity(point As PointF, entities As List(Of Entity), tolerance As Single) As Boolean
        For Each ent In entities
            ' The first entity that reports a hit ends the search. Any entity type counts,
            ' including hatches, whose test uses their bounding box.
            If ent.IsPointOnEntity(point, tolerance) Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Sınır noktalarını değiştirmeden döndürür
    ''' </summary>
    Private Shared Function SimplifyBoundary(boundary As List(Of PointF), tolerance As Single) As List(Of PointF)
        If boundary.Count < 3 Then
            Return boundary
        End If

        Return boundary
    End Function

    ''' <summary>
    ''' İki nokta arasındaki mesafeyi hesaplar
    ''' </summary>
    Private Shared Function CalculateDistance(p1 As PointF, p2 As PointF) As Single
        Dim dx As Single = p2.X - p1.X
        Dim dy As Single = p2.Y - p1.Y
        Return CSng(Math.Sqrt(dx * dx + dy * dy))
    End Function
End Class
