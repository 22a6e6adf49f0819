' Finds closed boundaries in the drawing and tests points and polygons against them. It keeps a
' snapshot-based undo/redo history, sets the mouse-wheel zoom speed, and runs the polygon, angular
' dimension, break and divide commands on the shared Entities list. CollectAllClosedLoops turns
' rectangles, circles and closed polylines straight into vertex loops, and pools lines and open
' polyline pieces for ExtractClosedChainsFromSegments to stitch together. Every command that
' changes Entities ends with SaveState, which pushes a snapshot and clears RedoStack. Undo and
' Redo move snapshots between the two stacks and rebuild Entities through RestoreFromSnapshot. The
' break and divide commands keep their progress in the breakStage/breakTarget/breakPt1 and
' divideStage/divideTarget fields between clicks.
Imports System.Globalization

Partial Public Class Form1
    Inherits Form



    ' Hatırlama değişkenleri (başlangıçta opsiyonel)


    ' -----------------------------------------------------------
    ' Form1.vb – Form1 Class
    ' -----------------------------------------------------------
    ' ============================================
    ' KÖŞE KESİŞİM TESPİTİ
    ' ============================================

    Private Function TrySegmentIntersection(a1 As PointF, a2 As PointF,
                                             b1 As PointF, b2 As PointF,
                                             ByRef interPt As PointF) As Boolean
        ' Each segment is written as start plus a parameter times its direction, so segment A is
        ' a1 + t*(adx, ady) and segment B is b1 + u*(bdx, bdy).
        Dim adx As Double = a2.X - a1.X, ady As Double = a2.Y - a1.Y
        Dim bdx As Double = b2.X - b1.X, bdy As Double = b2.Y - b1.Y
        ' The denominator is the cross product of the two directions. Near zero the segments are
        ' parallel or collinear, and the method returns False even when collinear segments
        ' overlap.
        Dim denom As Double = adx * bdy - ady * bdx
        If Math.Abs(denom) < 1.0E-07 Then Return False
        Dim dx As Double = b1.X - a1.X, dy As Double = b1.Y - a1.Y
        ' t and u are solved with Cramer's rule. For A from (0,0) to (2,0) and B from (1,-1) to
        ' (1,1): denom = 2*2 = 4, dx = 1, dy = -1, t = (1*2 - 0)/4 = 0.5 and u = (0 + 1*2)/4 =
        ' 0.5, which gives the point (1,0).
        Dim t As Double = (dx * bdy - dy * bdx) / denom
        Dim u As Double = (dx * ady - dy * adx) / denom
        ' The 0.0001 slack on both parameters lets segments that only touch at an endpoint still
        ' count despite float rounding.
        If t < -0.0001 OrElse t > 1.0001 OrElse u < -0.0001 OrElse u > 1.0001 Then Return False
        ' The point is built from segment A's parameter alone. interPt is left unchanged whenever
        ' the function returns False.
        interPt = New PointF(CSng(a1.X + t * adx), CSng(a1.Y + t * ady))
        Return True
    End Function


    ''' <summary>
    ''' Returns every closed outline as a vertex list with no repeated closing point. Passing
    ''' Nothing for lm turns off the layer filter, so every visible entity is used.
    ''' </summary>
    Private Function CollectAllClosedLoops(lm As LayerManager) As List(Of List(Of PointF))
        Dim allRects As New List(Of List(Of PointF))
        Dim openSegs As New List(Of (PointF, PointF))

        For Each ent In Entities
            If ent Is Nothing OrElse Not ent.IsVisible Then Continue For
            If lm IsNot Nothing AndAlso Not lm.CanDrawEntity(ent) Then Continue For

            If TypeOf ent Is RectangleEntity Then
                Dim rr = DirectCast(ent, RectangleEntity).WorldRect
                ' Rectangles thinner than 0.0001 on either axis are skipped. The others become
                ' four corners, ordered left-top, right-top, right-bottom, left-bottom.
                If rr.Width > 0.0001F AndAlso rr.Height > 0.0001F Then
                    allRects.Add(New List(Of PointF) From {
                    New PointF(rr.Left, rr.Top), New PointF(rr.Right, rr.Top),
                    New PointF(rr.Right, rr.Bottom), New PointF(rr.Left, rr.Bottom)})
                End If

            ElseIf TypeOf ent Is CircleEntity Then
                Dim c = DirectCast(ent, CircleEntity)
                If c.Radius > 0.0001F Then
                    ' A circle is approximated by 48 vertices spaced 7.5 degrees apart, starting
                    ' at angle 0 on the +X side of the centre. Point-in-polygon tests against a
                    ' circle are therefore against this polygon.
                    Dim pts As New List(Of PointF)(48)
                    For ki = 0 To 47
                        Dim ang = ki * 2.0 * Math.PI / 48.0
                        pts.Add(New PointF(c.CenterPoint.X + c.Radius * CSng(Math.Cos(ang)),
                                           c.CenterPoint.Y + c.Radius * CSng(Math.Sin(ang))))
                    Next
                    allRects.Add(pts)
                End If

            ElseIf TypeOf ent Is PolylineEntity Then
                Dim pe = DirectCast(ent, PolylineEntity)
                If pe.Points Is Nothing OrElse pe.Points.Count < 2 Then Continue For
                Dim st = pe.Points(0)
                Dim en = pe.Points(pe.Points.Count - 1)
                ' A polyline counts as closed when its flag says so, or when it has at least 4
                ' points and its first and last points lie within 0.002 of each other, which is at
                ' least a triangle plus the repeated start.
                Dim isC = pe.IsClosed OrElse
                      (pe.Points.Count >= 4 AndAlso
                       Math.Abs(st.X - en.X) <= 0.002F AndAlso
                       Math.Abs(st.Y - en.Y) <= 0.002F)
                If isC Then
                    ' Kapalı polyline → direkt loop
                    Dim loop_ As New List(Of PointF)(pe.Points)
                    ' The duplicated end point is dropped so loops never repeat their first
                    ' vertex. A polyline flagged closed whose ends do not coincide keeps all its
                    ' points.
                    If Math.Abs(st.X - en.X) <= 0.002F AndAlso
                   Math.Abs(st.Y - en.Y) <= 0.002F Then
                        loop_.RemoveAt(loop_.Count - 1)
                    End If
                    ' Fewer than 3 remaining vertices cannot bound an area, so the loop is
                    ' discarded.
                    If loop_.Count >= 3 Then allRects.Add(loop_)
                Else
                    ' Açık polyline → her segment ayrı chain bileşeni
                    Dim ki = 0
                    ' An open polyline is split into its consecutive segments. This lets it join
                    ' with lines or other open polylines to form a loop.
                    Do While ki < pe.Points.Count - 1
                        openSegs.Add((pe.Points(ki), pe.Points(ki + 1)))
                        ki = ki + 1
                    Loop

                End If

            ElseIf TypeOf ent Is LineEntity Then
                Dim ln = DirectCast(ent, LineEntity)
                ' Zero-length lines would match any neighbouring endpoint and could bridge chains
                ' wrongly, so only lines longer than 0.0001 on some axis are pooled.
                If Math.Abs(ln.StartPoint.X - ln.EndPoint.X) > 0.0001F OrElse
               Math.Abs(ln.StartPoint.Y - ln.EndPoint.Y) > 0.0001F Then
                    openSegs.Add((ln.StartPoint, ln.EndPoint))
                End If
            End If
        Next

        ' Açık segmentlerden kapalı zincirleri bul
        If openSegs.Count >= 3 Then
            allRects.AddRange(ExtractClosedChainsFromSegments(openSegs, 0.002F))
        End If

        Return allRects
    End Function
    ''' <summary>
    ''' Düz segment listesinden endpoint eşleştirmesiyle kapalı zincir döndürür.
    ''' LINE-LINE kapalı alan tespiti için kullanılır.
    ''' </summary>
    Private Function ExtractClosedChainsFromSegments(
    segments As List(Of (Start As PointF, [End] As PointF)),
    tol As Single) As List(Of List(Of PointF))

        ' Seeds a chain from each unused segment and grows it greedily from its last point until
        ' it returns to its start or dead-ends.
        Dim loops As New List(Of List(Of PointF))
        ' usedSeg is set only for segments of a chain that actually closed. Segments from a failed
        ' attempt stay available as seeds or links for later chains.
        Dim usedSeg(segments.Count - 1) As Boolean

        For si = 0 To segments.Count - 1
            If usedSeg(si) Then Continue For
            ' The seed segment fixes the chain's direction: it starts at the seed's Start and
            ' grows from its End.
            Dim chain As New List(Of PointF) From {segments(si).Start, segments(si).[End]}
            ' usedSet stops a segment from being reused inside the current attempt, since usedSeg
            ' is not set until the chain closes.
            Dim usedSet As New List(Of Integer) From {si}
            Dim closed As Boolean = False

            While True
                Dim last = chain(chain.Count - 1)
                Dim first = chain(0)

                ' Requiring 4 points means at least three segments are joined before closure is
                ' accepted. The matching end point is removed so the loop has no duplicate vertex.
                If chain.Count >= 4 AndAlso
                Math.Abs(last.X - first.X) <= tol AndAlso
                Math.Abs(last.Y - first.Y) <= tol Then
                    chain.RemoveAt(chain.Count - 1)
                    closed = True
                    Exit While
                End If

                Dim found As Boolean = False
                Dim bestIdx As Integer = -1
                Dim bestOther As PointF = PointF.Empty

                ' Links are chosen first-fit in list order, not nearest-first. At a junction where
                ' several segments meet, the lowest index wins, which can send the chain down a
                ' branch that never closes. Example square (0,0)-(1,0), (1,1)-(1,0), (0,1)-(1,1),
                ' (0,0)-(0,1): the chain grows to (0,0),(1,0),(1,1),(0,1),(0,0), then drops the
                ' last point and closes with 4 vertices.
                For j = 0 To segments.Count - 1
                    If usedSeg(j) OrElse usedSet.Contains(j) Then Continue For
                    Dim js = segments(j).Start
                    Dim je = segments(j).[End]

                    If Math.Abs(js.X - last.X) <= tol AndAlso
                    Math.Abs(js.Y - last.Y) <= tol Then
                        bestIdx = j : bestOther = je : found = True : Exit For
                    End If
                    ' When the candidate's End touches the chain, the segment is taken reversed
                    ' and its Start becomes the next vertex.
                    If Math.Abs(je.X - last.X) <= tol AndAlso
                    Math.Abs(je.Y - last.Y) <= tol Then
                        bestIdx = j : bestOther = js : found = True : Exit For
                    End If
                Next

                ' With no touching segment left, the chain is open and is abandoned.
                If Not found Then Exit While
                usedSet.Add(bestIdx)
                chain.Add(bestOther)
            End While

            ' Only closed chains are kept, and only their segments are marked used for the
            ' remaining seeds.
            If closed AndAlso chain.Count >= 3 Then
                For Each idx In usedSet
                    usedSeg(idx) = True
                Next
                loops.Add(chain)
            End If
        Next

        Return loops
    End Function
    ' -----------------------------------------------------------
    ' DOĞRUSUZ ÇOKGEN POINT-WITHIN-POLYGON (Ray-Casting)
    ' -----------------------------------------------------------

    ''' <summary>
    ''' Bir noktanın polygon içinde olup olmadığını kontrol eder.
    ''' </summary>
    Private Function IsPointInsidePolygon(pt As PointF, poly As List(Of PointF)) As Boolean
        ' Even-odd ray casting: a ray goes from pt toward +X and the inside flag flips once for
        ' each polygon edge it crosses. Points exactly on an edge may land on either side.
        If poly Is Nothing OrElse poly.Count < 3 Then Return False

        Dim inside As Boolean = False
        Dim n As Integer = poly.Count
        Dim j As Integer = n - 1

        For i As Integer = 0 To n - 1
            ' Only edges whose endpoints straddle pt.Y are tested, which also keeps the division's
            ' Y difference from being zero. Square (0,0),(2,0),(2,2),(0,2) with pt (1,1): the edge
            ' at x=0 is not to the right, the edge at x=2 is, so there is one flip and the result
            ' is inside.
            If ((poly(i).Y > pt.Y) <> (poly(j).Y > pt.Y)) AndAlso
              (pt.X < (poly(j).X - poly(i).X) * (pt.Y - poly(i).Y) / (poly(j).Y - poly(i).Y) + poly(i).X) Then
                inside = Not inside
            End If
            ' j trails i by one, so the first pass pairs the last vertex with the first and closes
            ' the polygon.
            j = i
        Next

        Return inside
    End Function

    ''' <summary>
    ''' Bir çokgenin BAŞKA bir çokgenin içinde olup olmadığını kontrol eder.
    ''' </summary>
    Private Function IsPolygonInsidePolygon(innerPoly As List(Of PointF), outerPoly As List(Of PointF)) As Boolean
        ' Only the inner vertices are tested; edges of the inner polygon crossing a concave outer
        ' boundary are not checked. A null or too-small outer polygon makes every point test
        ' False.
        If innerPoly Is Nothing OrElse innerPoly.Count < 3 Then Return False

        ' İç çokgenin tüm noktalarının dış çokgen içinde olup olmadığını kontrol et
        For Each pt As PointF In innerPoly
            If Not IsPointInsidePolygon(pt, outerPoly) Then
                Return False
            End If
        Next

        Return True
    End Function

    ''' <summary>
    ''' Çokgenin alanını hesaplar (işaretli alan - döngü yönünü belirtir)
    ''' </summary>
    Private Function CalculatePolygonSignedArea(poly As List(Of PointF)) As Double
        ' Shoelace sum, with coordinates widened to Double before multiplying. The sign follows
        ' vertex order: (0,0),(2,0),(2,2),(0,2) sums 0+4+4+0 = 8, giving +4, and the reverse order
        ' gives -4.
        If poly Is Nothing OrElse poly.Count < 3 Then Return 0

        Dim area As Double = 0
        Dim n As Integer = poly.Count

        For i As Integer = 0 To n - 1
            Dim j As Integer = (i + 1) Mod n
            area += CDbl(poly(i).X) * CDbl(poly(j).Y) - CDbl(poly(j).X) * CDbl(poly(i).Y)
        Next

        Return area * 0.5
    End Function

    ''' <summary>
    ''' The three hatch buttons only pick an entry point. The area-click and inner-gaps modes share
    ''' StartInHatchCommand and differ only in its flag.
    ''' </summary>
    Private Sub BtnSinirlaHatch_Click(sender As Object, e As EventArgs) Handles BtnSinirlaHatch.Click
        Me.StartHatchCommand()
    End Sub

    Private Sub Btn_TiklananAlanHatch_Click(sender As Object, e As EventArgs) Handles Btn_TiklananAlanHatch.Click
        Me.StartInHatchCommand(True)   ' True = sadece noktanın bulunduğu alan
    End Sub

    Private Sub Btn_IcBosluklariTarama_Click(sender As Object, e As EventArgs) Handles Btn_IcBosluklariTarama.Click
        Me.StartInHatchCommand(False)  ' False = tüm iç boşluklar
    End Sub


    ''' <summary>
    ''' Returns the visible canvas area in world coordinates, widened by a small margin, or
    ''' RectangleF.Empty when the panel has no size.
    ''' </summary>
    Private Function GetViewportWorldBounds() As RectangleF
        ' Görünüm alanı yoksa kutu üretme
        If PanelCanvas.ClientSize.Width <= 0 OrElse PanelCanvas.ClientSize.Height <= 0 Then
            Return RectangleF.Empty
        End If

        ' Köşe noktalarını mevcut zoom/pan durumuna göre world'e çevir
        Dim topLeft As PointF = ScreenToWorld(New PointF(0, 0))
        Dim bottomRight As PointF = ScreenToWorld(
        New PointF(CSng(PanelCanvas.ClientSize.Width), CSng(PanelCanvas.ClientSize.Height)))

        ' Pixel cinsinden küçük bir margin; noktalar tam köşede olduğundan
        ' sınır üzerinden geçse bile dışarıda kalsın diye biraz genişletiyoruz.
        Dim marginPx As Single = 5.0F
        ' The pixel margin is converted to world units by dividing by the zoom, with the zoom
        ' floored to avoid division by zero. At zoom 2 the 5 px margin becomes 2.5 units.
        Dim m As Single = marginPx / Math.Max(zoomLevel, 0.0001F)

        ' Min and Abs keep the box valid whichever way ScreenToWorld orients the Y axis.
        Dim minX As Single = Math.Min(topLeft.X, bottomRight.X) - m
        Dim minY As Single = Math.Min(topLeft.Y, bottomRight.Y) - m
        Dim w As Single = Math.Abs(bottomRight.X - topLeft.X) + m * 2.0F
        Dim h As Single = Math.Abs(bottomRight.Y - topLeft.Y) + m * 2.0F

        Return New RectangleF(minX, minY, w, h)
    End Function


    ''' <summary>
    ''' Builds an undo snapshot: entities are stored as clones, and layers only as property copies
    ''' keyed by name. Null entities and failed clones are left out, so the snapshot may hold fewer
    ''' entities than the drawing.
    ''' </summary>
    Private Function CaptureCurrentSnapshot() As DrawingState
        Dim state As New DrawingState()

        ' Entity'ler
        If Entities IsNot Nothing AndAlso Entities.Count > 0 Then
            state.Entities.Capacity = Entities.Count
            For i As Integer = 0 To Entities.Count - 1
                Dim ent = Entities(i)
                If ent Is Nothing Then Continue For

                Dim clone As Entity = ent.Clone()
                If clone IsNot Nothing Then state.Entities.Add(clone)
            Next
        End If

        ' Katman özellikleri
        If LayerManagerRef IsNot Nothing AndAlso LayerManagerRef.TumKatmanlar IsNot Nothing Then
            For Each l As Layer In LayerManagerRef.TumKatmanlar
                If l Is Nothing Then Continue For

                ' The Layer objects themselves are not stored, only their display and lock
                ' properties. Layers created or deleted later are therefore not part of the
                ' history.
                state.LayerStates.Add(New LayerSnapshot With {
            .Name = l.Name,
            .LayerVisible = l.LayerVisible,
            .Locked = l.Locked,
            .Frozen = l.Frozen,
            .Color = l.Color,
            .LineType = l.LineType,
            .LineWeight = l.LineWeight
        })
            Next

            ' The active layer is remembered by name so RestoreFromSnapshot can look it up again.
            If LayerManagerRef.AktifKatman IsNot Nothing Then
                state.ActiveLayerName = LayerManagerRef.AktifKatman.Name
            End If
        End If

        Return state
    End Function

    ''' <summary>
    ''' Replaces the current entities with fresh clones of the snapshot. Cloning again keeps the
    ''' stored snapshot untouched by later edits, so the same state can be restored repeatedly by
    ''' undo and redo.
    ''' </summary>
    Private Sub RestoreFromSnapshot(state As DrawingState)
        If state Is Nothing Then Exit Sub

        ' Entity'leri geri yükle
        Entities.Clear()

        If state.Entities IsNot Nothing AndAlso state.Entities.Count > 0 Then
            ' Capacity is only raised, never shrunk, so the list avoids reallocating while adding.
            Entities.Capacity = Math.Max(Entities.Capacity, state.Entities.Count)

            For i As Integer = 0 To state.Entities.Count - 1
                Dim ent = state.Entities(i)
                If ent Is Nothing Then Continue For

                Dim clone As Entity = ent.Clone()
                If clone IsNot Nothing Then Entities.Add(clone)
            Next
        End If

        ' Katman özelliklerini geri yükle (katman listesi yeniden kurulmuyor)
        If LayerManagerRef IsNot Nothing AndAlso state.LayerStates IsNot Nothing Then
            ' Layers are matched by name. A snapshot layer that no longer exists is skipped, and a
            ' layer not in the snapshot keeps its current settings.
            For Each ls In state.LayerStates
                Dim l = LayerManagerRef.GetLayerByName(ls.Name)
                If l Is Nothing Then Continue For

                l.LayerVisible = ls.LayerVisible
                l.Locked = ls.Locked
                l.Frozen = ls.Frozen
                l.Color = ls.Color
                l.LineType = ls.LineType
                l.LineWeight = ls.LineWeight
            Next

            ' The active layer changes only when the stored name still resolves to a layer;
            ' otherwise the current active layer stays.
            If Not String.IsNullOrEmpty(state.ActiveLayerName) Then
                Dim activeLayer = LayerManagerRef.GetLayerByName(state.ActiveLayerName)
                If activeLayer IsNot Nothing Then
                    LayerManagerRef.AktifKatman = activeLayer
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Records the state after a change, so the top of UndoStack always equals the current drawing.
    ''' Callers must invoke it after modifying Entities or layers, not before.
    ''' </summary>
    Friend Sub SaveState()
        ' Snapshot al
        Dim snapshot As DrawingState = Me.CaptureCurrentSnapshot()

        ' === SINIRSIZ değil → LIMIT KONTROLÜ ===
        ' Undo stack limit kontrolü (sabit 25)
        If UndoStack.Count >= MAX_UNDO_STEPS Then
            ' En eskiyi çıkar (BOTTOM'daki)
            Dim temp = UndoStack.ToArray()
            ' Stack.ToArray lists the newest item first. Pushing indices MAX_UNDO_STEPS-2 down to
            ' 0 rebuilds the stack with only the newest MAX_UNDO_STEPS-1 entries in their original
            ' order. If MAX_UNDO_STEPS is 25 and 25 are stored, 24 are kept, and the push below
            ' brings the count back to 25.
            UndoStack.Clear()
            For i As Integer = Math.Min(MAX_UNDO_STEPS - 2, temp.Length - 1) To 0 Step -1
                UndoStack.Push(temp(i))
            Next
        End If

        ' Yeni state'i ekle
        UndoStack.Push(snapshot)
        CurrentState = snapshot

        ' Redo temizle
        RedoStack.Clear()

        ' UI güncelleme
        Me.UpdateUndoRedoButtons()

        ' Spatial grid dirty
        Me.MarkSpatialGridDirty()

        ' Dirty bayrağı (init sırasında değil)
        If Not _isInitializing Then
            Me.MarkDirty()
        End If
    End Sub




    ''' <summary>
    ''' The top of UndoStack is the current state, so undo needs at least one older entry below it.
    ''' With S0, S1, S2 stacked, S2 moves to RedoStack and S1 is restored.
    ''' </summary>
    Public Sub Undo()
        ' En az 2 durum olmalı (ilk durum + bir işlem sonrası durum)
        If UndoStack.Count < 2 Then
            KomutAdiToolStripStatusLabel1.Text = "Geri alınacak işlem yok"
            Exit Sub
        End If

        ' Son işlemi geri al
        Dim poppedState = UndoStack.Pop()
        ' Geri alınan işlem için redo eklenir (limitsiz olabilir, sadece memory)
        RedoStack.Push(poppedState)

        ' Bir önceki duruma geri dön
        Dim previousState = UndoStack.Peek()
        CurrentState = previousState

        ' Durumu geri yükle (clear + add + layer set)
        RestoreFromSnapshot(previousState)

        ' SEÇİMİ TEMİZLE
        If _selectionManager IsNot Nothing Then
            _selectionManager.Clear()
        End If
        ' Restoring replaces every entity with a new clone, so existing selections would refer to
        ' objects no longer in Entities.
        SelectedEntities.Clear()

        ' Katman ComboBox'ını senkronize et
        SyncLayerComboBoxWithManager()

        MarkSpatialGridDirty()
        UpdateStatus()

        ' Canvas'ı yenile, işlem durumunu göster
        PanelCanvas.Invalidate()
        KomutAdiToolStripStatusLabel1.Text =
        $"↶ Geri alındı ({Entities.Count} nesne, {previousState.LayerStates.Count} katman)"

        UpdateUndoRedoButtons()
    End Sub

    ''' <summary>
    ''' The popped state is pushed back onto UndoStack and becomes the current top. The
    ''' MAX_UNDO_STEPS trim runs only in SaveState, not here.
    ''' </summary>
    Public Sub Redo()
        If RedoStack.Count = 0 Then
            KomutAdiToolStripStatusLabel1.Text = "İleri alınacak işlem yok"
            Exit Sub
        End If

        ' Redo stack'ten son durumu çıkar ve undo stack'e geri koy
        Dim nextState = RedoStack.Pop()
        UndoStack.Push(nextState)
        CurrentState = nextState

        ' Duruma geri dön
        RestoreFromSnapshot(nextState)

        ' SEÇİMİ TEMİZLE
        If _selectionManager IsNot Nothing Then
            _selectionManager.Clear()
        End If
        SelectedEntities.Clear()

        ' Katman ComboBox'ını senkronize et
        SyncLayerComboBoxWithManager()

        MarkSpatialGridDirty()
        UpdateStatus()

        ' Canvas'ı yenile, işlem durumunu göster
        PanelCanvas.Invalidate()
        KomutAdiToolStripStatusLabel1.Text =
        $"↷ İleri alındı ({Entities.Count} nesne, {nextState.LayerStates.Count} katman)"

        UpdateUndoRedoButtons()
    End Sub


    Private Sub ZoomHIZIToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ZoomHIZIToolStripMenuItem.Click
        ' Kullanıcıya giriş kutusu göster (örnek: 1.25)
        Dim varsayilan As String = Me.ZoomHizi.ToString("0.00", System.Globalization.CultureInfo.InvariantCulture)
        Dim inputText As String = InputBox(
        "Mouse tekerlek zoom hız çarpanını girin (1.05 - 2.50 arası, örn: 1.25):" & vbCrLf &
        "• 1.10 : Hassas" & vbCrLf &
        "• 1.25 : Orta / Hızlı" & vbCrLf &
        "• 1.50 : Çok hızlı",
        "Zoom Hızı Ayarı",
        varsayilan)

        If String.IsNullOrWhiteSpace(inputText) Then Return

        Dim newZoomHizi As Single
        ' Locale farklarında noktalı / virgüllü giriş için basit normalizasyon
        Dim temp As String = inputText.Trim().Replace(",", ".")
        If Not Single.TryParse(temp, NumberStyles.Float, CultureInfo.InvariantCulture, newZoomHizi) Then
            MessageBox.Show("Lütfen geçerli bir sayısal değer girin (örneğin 1.25 veya 1.35).",
                        "Geçersiz Değer", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        ' Aralık sınırlı
        If newZoomHizi < 1.05F OrElse newZoomHizi > 2.5F Then
            MessageBox.Show("Zoom hızı 1.05 ile 2.50 arasında olmalıdır. Değer güvenli sınıra çekilecektir.",
                        "Aralık Uyarısı", MessageBoxButtons.OK, MessageBoxIcon.Information)
            newZoomHizi = Math.Max(1.05F, Math.Min(2.5F, newZoomHizi))
        End If

        ' The new speed takes effect before saving, so it stays in use for this session even if
        ' writing the settings fails.
        Me.ZoomHizi = newZoomHizi
        Try

            If JsonSettingsManager.Instance IsNot Nothing AndAlso JsonSettingsManager.Instance.Current IsNot Nothing Then
                JsonSettingsManager.Instance.Current.ZoomHizi = Me.ZoomHizi
                JsonSettingsManager.Instance.Save()
            End If
        Catch ex As Exception
            MessageBox.Show("Ayar kaydedilirken hata oluştu: " & ex.Message,
                        "Uyarı", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try

        KomutAdiToolStripStatusLabel1.Text = $"Zoom hızı: {Me.ZoomHizi:0.00}x"
    End Sub

    ' -----------------------------------------------------------
    ' 5. Polyline Komutları (Çokgen çizimi)
    ' -----------------------------------------------------------
    Private Sub ApplyPolygonActionResult(res As PolygonDrawCommand.ActionResult)
        ' Applies one step's outcome from the polygon command to the form. Results that were not
        ' handled are ignored.
        If res Is Nothing OrElse Not res.Handled Then Return

        ' message
        If Not String.IsNullOrEmpty(res.StatusMessage) Then
            KomutAdiToolStripStatusLabel1.Text = res.StatusMessage
        End If

        ' preview / drawing flag
        If res.PreviewEntity IsNot Nothing Then
            ApplyActiveDrawingProperties(res.PreviewEntity)
            PreviewEntity = res.PreviewEntity
            IsDrawing = True
        ElseIf res.IsFinished OrElse res.IsCancelled Then
            PreviewEntity = Nothing
            IsDrawing = False
        End If

        ' completed entity
        If res.CompletedEntity IsNot Nothing Then
            ApplyActiveDrawingProperties(res.CompletedEntity)
            Entities.Add(res.CompletedEntity)
            SaveState()
        End If

        If res.RequiresRedraw Then
            PanelCanvas.Invalidate()
        End If

        ' The command is reset last, after any completed entity has been added and saved.
        If res.IsFinished OrElse res.IsCancelled Then
            ResetCommand()
        End If
    End Sub

    ''' <summary>
    ''' Starts the polygon command with a default side count, shows its first prompt through
    ''' ApplyPolygonActionResult, and moves focus to the command line.
    ''' </summary>
    Private Sub StartPolygonCommand(Optional defaultSides As Integer = 6)
        SetCurrentCommand("polygon")
        lastCommand = "polygon"
        Dim startRes = _polygonCmd.Start(defaultSides)
        ApplyPolygonActionResult(startRes)
        ' BeginInvoke defers focusing until the current click event has finished, so the button or
        ' menu that started the command does not keep focus.
        KomutSatiriTextBox.BeginInvoke(Sub()
                                           KomutSatiriTextBox.Focus()
                                           KomutSatiriTextBox.SelectAll()
                                       End Sub)
    End Sub

    Private Sub PoligonToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles PoligonToolStripMenuItem.Click
        StartPolygonCommand()
    End Sub

    Private Sub BtnPoligon_Click(sender As Object, e As EventArgs) Handles BtnPoligon.Click
        StartPolygonCommand()
    End Sub

    Private Function GetActiveLayerNameSafe() As String
        ' Falls back to the name "0" when there is no layer manager or no active layer.
        Return If(LayerManagerRef IsNot Nothing AndAlso LayerManagerRef.AktifKatman IsNot Nothing,
               LayerManagerRef.AktifKatman.Name, "0")
    End Function

    ' -----------------------------------------------------------
    ' 3. Yardımcılar & Event Handler'lar
    ' -----------------------------------------------------------
    Private Sub _angularDimCmd_StatusMessageRequested(message As String) Handles _angularDimCmd.StatusMessageRequested
        KomutAdiToolStripStatusLabel1.Text = message
    End Sub

    ''' <summary>
    ''' The angular dimension command pushes its preview and drawing flag here, and the canvas draws
    ''' them.
    ''' </summary>
    Private Sub _angularDimCmd_PreviewUpdated(preview As AngularDimensionEntity, isDrawingFlag As Boolean) Handles _angularDimCmd.PreviewUpdated
        PreviewEntity = preview
        IsDrawing = isDrawingFlag
    End Sub

    ''' <summary>
    ''' A completed dimension is styled with the active properties, added, saved as an undo step and
    ''' marked for spatial indexing, then the command ends.
    ''' </summary>
    Private Sub _angularDimCmd_DimensionCompleted(finalDimension As AngularDimensionEntity) Handles _angularDimCmd.DimensionCompleted
        If finalDimension Is Nothing Then Return

        ' Tamamlanan entity'nin property'lerini uygula (rengi, layer'ı, line weight'ı vb.)
        ApplyActiveDrawingProperties(finalDimension)

        Entities.Add(finalDimension)
        SaveState()
        MarkSpatialGridDirty()
        ResetCommand()
    End Sub

    Private Sub _angularDimCmd_CommandCancelled(message As String) Handles _angularDimCmd.CommandCancelled
        KomutAdiToolStripStatusLabel1.Text = message
        ResetCommand()
    End Sub

    Private Sub _angularDimCmd_InvalidateRequested() Handles _angularDimCmd.InvalidateRequested
        PanelCanvas.Invalidate()
    End Sub

    Private Sub Btn_DimAngular_Click(sender As Object, e As EventArgs) Handles Btn_DimAngular.Click
        ' The button and the menu item both go through the text command "dimangular", so they
        ' share the command-line handling.
        ProcessCommand("dimangular")
    End Sub

    Private Sub AciOlcerDimAngularToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles AciOlcerDimAngularToolStripMenuItem.Click
        ProcessCommand("dimangular")
    End Sub

    Private Sub ExplodePatlatToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ExplodePatlatToolStripMenuItem.Click
        ' Explode works only on the current selection, so nothing happens without one.
        If SelectedEntities.Count = 0 Then
            KomutAdiToolStripStatusLabel1.Text = "Explode - Önce nesne seçin"
            Return
        End If

        ExplodeSelectedEntities()

        KomutSatiriTextBox.Focus()
    End Sub

    Private Sub BellekKullanımıToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles BellekKullanımıToolStripMenuItem.Click
        ToggleMemoryMonitor()
    End Sub

    Private Sub ModifiersPanelToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ModifiersPanelToolStripMenuItem.Click
        ' The menu text always names the opposite of the panel's current visibility.
        If DegistirPaneli.Visible Then
            DegistirPaneli.Visible = False
            ModifiersPanelToolStripMenuItem.Text = "Değiştir panelini göster"
        Else
            DegistirPaneli.Visible = True
            ModifiersPanelToolStripMenuItem.Text = "Değiştir panelini gizle"
        End If
    End Sub

    Private Sub YazdirmakToolStripMenuItem1_Click(sender As Object, e As EventArgs) Handles YazdirmakToolStripMenuItem1.Click
        StartPrintCommand()
    End Sub

    ''' <summary>
    ''' Break is a three-stage command: the clicks advance breakStage and fill breakTarget and
    ''' breakPt1, and ApplyBreakCommand uses the target.
    ''' </summary>
    Private Sub StartBreakCommand()
        ' Break başlarken her stage'i sıfırla
        breakStage = 1
        breakTarget = Nothing
        breakPt1 = PointF.Empty
        SetCurrentCommand("break")
        KomutAdiToolStripStatusLabel1.Text = "Böl (Break) [1/3] - Bölünecek nesneyi tıklayın"
    End Sub

    ''' <summary>
    ''' Divide has two stages: pick the object, then give the part count that ApplyDivideCommand
    ''' receives.
    ''' </summary>
    Private Sub StartDivideCommand()
        divideStage = 1
        divideTarget = Nothing
        SetCurrentCommand("divide")
        KomutAdiToolStripStatusLabel1.Text = "Eşit Böl (Divide) [1/2] - Bölünecek nesneyi tıklayın"
    End Sub

    Private Sub ApplyDivideCommand(partCount As Integer)
        ' Fewer than 2 parts produces no division, so the command just ends without changing the
        ' drawing.
        If divideTarget Is Nothing OrElse partCount < 2 Then
            ResetCommand()
            Return
        End If

        ' DivideEntity returns entities to add, such as the division points, and the target itself
        ' stays. SaveState runs only when something was added.
        Dim points = CizimBolmeKomutlari.DivideEntity(divideTarget, partCount, dividePickPoint)
        If points IsNot Nothing AndAlso points.Count > 0 Then
            Entities.AddRange(points)
            If _selectionManager IsNot Nothing Then _selectionManager.Clear()
            SaveState()
            KomutAdiToolStripStatusLabel1.Text = $"Eşit Böl (Divide) - {partCount} parça için {points.Count} bölme noktası eklendi"
        Else
            KomutAdiToolStripStatusLabel1.Text = "Eşit Böl (Divide) - Bölme noktası oluşturulamadı"
        End If

        ResetCommand()
        PanelCanvas.Invalidate()
    End Sub

    ''' <summary>
    ''' Replaces breakTarget with the pieces between pt1 and pt2. Nothing means the break failed,
    ''' while an empty list removes the target and adds nothing.
    ''' </summary>
    Private Sub ApplyBreakCommand(pt1 As PointF, pt2 As PointF)
        If breakTarget Is Nothing Then
            ResetBreakCommand()
            ResetCommand()
            Return
        End If

        Dim parts = CizimBolmeKomutlari.BreakEntity(breakTarget, pt1, pt2)
        If parts Is Nothing Then
            KomutAdiToolStripStatusLabel1.Text = "Böl (Break) - Seçilen nesne kırılamadı"
            ResetBreakCommand()
            ResetCommand()
            Return
        End If
        ' The pieces are inserted at the target's index so draw order is kept. If the target is no
        ' longer in the list, the pieces go to the end.
        Dim idx As Integer = Entities.IndexOf(breakTarget)
        If idx >= 0 Then
            Entities.RemoveAt(idx)
            If parts.Count > 0 Then Entities.InsertRange(idx, parts)
        Else
            Entities.Remove(breakTarget)
            If parts.Count > 0 Then Entities.AddRange(parts)
        End If

        If _selectionManager IsNot Nothing Then _selectionManager.Clear()
        SaveState()
        ' Both the break stage fields and the general command state are cleared, so the next click
        ' starts a new command.
        ResetBreakCommand()
        ResetCommand()
        KomutAdiToolStripStatusLabel1.Text = "Böl (Break) - İşlem tamamlandı"
        PanelCanvas.Invalidate()
    End Sub

    Private Sub ResetBreakCommand()
        breakStage = 0
        breakTarget = Nothing
        breakPt1 = PointF.Empty
    End Sub

    Private Sub ResetDivideCommand()
        divideStage = 0
        divideTarget = Nothing
    End Sub

    Private Function IsSupportedBreakEntity(ent As Entity) As Boolean
        ' Break accepts lines, circles, arcs and polylines. Divide below also accepts rectangles.
        Return TypeOf ent Is LineEntity OrElse TypeOf ent Is CircleEntity OrElse TypeOf ent Is ArcEntity OrElse TypeOf ent Is PolylineEntity
    End Function

    Private Function IsSupportedDivideEntity(ent As Entity) As Boolean
        Return TypeOf ent Is LineEntity OrElse TypeOf ent Is CircleEntity OrElse TypeOf ent Is ArcEntity OrElse
               TypeOf ent Is PolylineEntity OrElse TypeOf ent Is RectangleEntity
    End Function
    Private Sub BtnDivide_Click(sender As Object, e As EventArgs) Handles BtnDivide.Click
        StartDivideCommand()
        KomutSatiriTextBox.Focus()
    End Sub

    Private Sub EsitParcalaraBolDivideToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles EsitParcalaraBolDivideToolStripMenuItem.Click
        StartDivideCommand()
        KomutSatiriTextBox.Focus()
    End Sub

    Private Sub BreakMiktarliToolStripMenuItem1_Click(sender As Object, e As EventArgs) Handles BreakMiktarliToolStripMenuItem1.Click
        StartBreakCommand()
    End Sub

    Private Sub Btn_BreakMiktarli_Click(sender As Object, e As EventArgs) Handles Btn_BreakMiktarli.Click
        StartBreakCommand()
    End Sub

    ''' <summary>
    ''' Splits target at one click point and, unlike ApplyBreakCommand, leaves the command running
    ''' so the user can keep breaking. A Nothing or empty result leaves the drawing untouched and
    ''' only updates the prompt.
    ''' </summary>
    Private Sub ApplyBreakAtPointCommand(target As Entity, clickPt As PointF)
        If target Is Nothing Then Return

        Dim parts = CizimBolmeKomutlari.BreakEntityAtPoint(target, clickPt)
        If parts Is Nothing OrElse parts.Count = 0 Then
            KomutAdiToolStripStatusLabel1.Text = "Tek Noktadan Kır - Bu noktadan bölünemedi; başka bir nokta veya nesne seçin (Çıkış: ESC veya Sağ Tık)"
            Return
        End If

        ' Same in-place replacement as ApplyBreakCommand, keeping the pieces at the original draw
        ' position.
        Dim idx As Integer = Entities.IndexOf(target)
        If idx >= 0 Then
            Entities.RemoveAt(idx)
            Entities.InsertRange(idx, parts)
        Else
            Entities.Remove(target)
            Entities.AddRange(parts)
        End If

        If _selectionManager IsNot Nothing Then _selectionManager.Clear()
        SaveState()

        KomutAdiToolStripStatusLabel1.Text = "Tek Noktadan Kır - Bölündü. Devam edin veya çıkmak için ESC ya da Sağ Tık yapın"
        PanelCanvas.Invalidate()
    End Sub

    Private Function ResolveBreakableTarget(rawPt As PointF, snapPt As PointF,
                                        zLevel As Single) As (Entity, PointF)
        ' The effective point follows snapping, but the hit test uses the raw click position.
        Dim effectivePt As PointF = If(SnapEnabled, snapPt, rawPt)
        Dim hitEntity As Entity = _selectionService.HitTest(rawPt, zLevel)
        ' A click that misses, or hits a point entity such as a divide marker, falls back to
        ' searching near the effective point. For point hits it always uses the snap point, and
        ' circles are tried last.
        If hitEntity Is Nothing OrElse TypeOf hitEntity Is PointEntity Then
            If TypeOf hitEntity Is PointEntity Then effectivePt = snapPt
            hitEntity = FindBreakableEntityNearPoint(effectivePt, zLevel)
            If hitEntity Is Nothing Then hitEntity = FindCircleNearPoint(effectivePt, zLevel)
        End If
        ' Unsupported types come back as Nothing with the effective point, so callers can still
        ' report where the click landed.
        If hitEntity Is Nothing OrElse Not IsSupportedBreakEntity(hitEntity) Then
            Return (Nothing, effectivePt)
        End If
        Return (hitEntity, effectivePt)
    End Function


    ''' <summary>
    ''' Verilen noktaya en yakın CircleEntity'yi döndürür. Yoksa Nothing.
    ''' FindHatchBoundaryAtWorld yalnızca geçerli kapalı tespiti yapar; bu ise
    ''' daire sınırına tıklanmış olsa bile direkt o daireyi getirir.
    ''' </summary>
    Private Function FindCircleNearPoint(pt As PointF, zLevel As Single) As CircleEntity
        ' Picks the circle whose outline, not centre, is closest to pt within the selection
        ' tolerance. A click deep inside a large circle is therefore not a hit.
        If Entities Is Nothing OrElse Entities.Count = 0 Then Return Nothing

        ' Piksel cinsinden seçim toleransını world birimine çevir
        Dim selectionTolPx As Single = If(_selectionService IsNot Nothing, _selectionService.HitTolerancePx, 25.0F)
        ' Pixel tolerance becomes world units through the zoom and is clamped to 2..500. With 25
        ' px at zoom 5 it is 5 units, and at zoom 0.01 the 2500 result is capped to 500. A zoom at
        ' or below 0.0001 uses the pixel value unchanged.
        Dim tolWorld As Single = If(zLevel > 0.0001F, Math.Min(selectionTolPx / zLevel, 500.0F), selectionTolPx)
        tolWorld = Math.Max(tolWorld, 2.0F)

        Dim best As CircleEntity = Nothing
        Dim bestDist As Single = Single.MaxValue

        ' Searching from the end of the list and replacing only on a strictly smaller distance
        ' means that, among equally close circles, the last-drawn one wins.
        For ki = Entities.Count - 1 To 0 Step -1
            Dim circle As CircleEntity = TryCast(Entities(ki), CircleEntity)
            If circle Is Nothing OrElse Not circle.IsVisible Then Continue For

            Dim dx As Single = pt.X - circle.CenterPoint.X
            Dim dy As Single = pt.Y - circle.CenterPoint.Y
            Dim distCenter As Single = CSng(Math.Sqrt(dx * dx + dy * dy))
            Dim distBoundary As Single = Math.Abs(distCenter - circle.Radius)

            If distBoundary <= tolWorld AndAlso distBoundary < bestDist Then
                bestDist = distBoundary
                best = circle
            End If
        Next

        Return best
    End Function

End Class
