' Handles several drawing-window commands: the nearest-snap toggle, leaving dimension-text move
' mode, circle–circle intersection math, a startup-update setting kept in the current user's
' registry, save/open/save-as routing by file extension, starting the zoom-window command, and the
' "İçini Tara" click-to-hatch fill. The hatch fill runs as a pipeline. HandleInHatchClick asks
' CollectAllBoundarySegments for straight segments from the visible, drawable entities.
' ExtractPlanarCells splits those segments at every crossing into a planar graph and traces its
' minimal closed faces. The click handler then picks the smallest face around the click,
' optionally adds first-level island faces, and appends one HatchEntity to the shared Entities
' list. The registry helpers all read the same value and treat a trimmed, case-insensitive "E" as
' on and anything else, including a missing value, as off.
Imports System
Imports System.Collections.Generic
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms
Imports System.IO
Imports System.Linq
Imports Microsoft.Win32

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ' ==================== ÇİZİM KOMUTLARI ====================

    ' Tüm nesneler burada tutulur (paylaşımlı liste)

    ' Pencere ile seçim için

    ' Hatch/Tarama ayarları

    ' "İçini Tara 2" komutu için kullanılan hayalet parametre

#Region "BOUNDARY MANAGER (SINIRLAR YÖNETİCİSİ - MAT İÇİN)"

    ''' <summary>
    ''' Copies the checkbox into NearestSnapEnabled and reports it in the status bar. The canvas is
    ''' invalidated so the next paint uses the new setting; the null check covers the handler firing
    ''' before the canvas exists.
    ''' </summary>
    Private Sub ChxBxNearest_CheckedChanged(sender As Object, e As EventArgs) Handles ChxBxNearest.CheckedChanged
        NearestSnapEnabled = ChxBxNearest.Checked
        If NearestSnapEnabled Then
            KomutAdiToolStripStatusLabel1.Text = "Nearest Snap: AÇIK"
        Else
            KomutAdiToolStripStatusLabel1.Text = "Nearest Snap: KAPALI"
        End If
        If PanelCanvas IsNot Nothing Then PanelCanvas.Invalidate()
    End Sub

    ''' <summary>
    ''' Cancels any drag in progress before resetting the edit mode, so the text editor is not left
    ''' holding a pending drag once the mode is None. A null or empty message leaves the current
    ''' status text untouched.
    ''' </summary>
    Private Sub ExitDimTextMoveMode(message As String)
        If _dimTextEditor IsNot Nothing AndAlso _dimTextEditor.IsDragging Then
            _dimTextEditor.CancelDrag()
        End If
        _currentEditMode = EditMode.None
        PanelCanvas.Cursor = Cursors.Default
        If Not String.IsNullOrEmpty(message) Then
            KomutAdiToolStripStatusLabel1.Text = message
        End If
        PanelCanvas.Invalidate()
    End Sub
#End Region

    ''' <summary>
    ''' Returns zero, one or two intersection points of two circles. d is the distance between the
    ''' centres. a is the distance from c1 to the chord's midpoint along the centre line, and h is
    ''' half the chord length. Example: c1=(0,0), r1=5, c2=(8,0), r2=5 gives d=8, a=(25-25+64)/16=4,
    ''' h=3 and midpoint (4,0), so the points are (4,-3) and (4,3).
    ''' </summary>
    Private Function GetCircleCircleIntersections(c1 As PointF, r1 As Single, c2 As PointF, r2 As Single) As List(Of PointF)
        Dim result As New List(Of PointF)
        Dim vx As Single = c2.X - c1.X
        Dim vy As Single = c2.Y - c1.Y
        Dim d As Single = CSng(Math.Sqrt(vx * vx + vy * vy))
        ' Coincident centres give no usable direction, because dividing by d would fail.
        ' Concentric circles therefore always return an empty list.
        If d < 0.0001F Then
            Return result
        End If
        ' The 0.0001 tolerance lets exactly tangent circles through; without it, rounding would
        ' reject them as just too far apart or just nested.
        If d > r1 + r2 + 0.0001F Then Return result
        If d < Math.Abs(r1 - r2) - 0.0001F Then Return result

        Dim a As Single = (r1 * r1 - r2 * r2 + d * d) / (2 * d)
        Dim temp As Single = r1 * r1 - a * a
        ' With the tolerance above, r1² - a² can come out slightly negative for tangent circles,
        ' so it is clamped before the square root to avoid NaN.
        If temp < 0 Then temp = 0
        Dim h As Single = CSng(Math.Sqrt(temp))
        Dim px As Single = c1.X + a * vx / d
        Dim py As Single = c1.Y + a * vy / d

        ' A near-zero half-chord means the circles touch at one point, so a single point is
        ' returned instead of two duplicates.
        If h < 0.0001F Then
            result.Add(New PointF(px, py))
        Else
            result.Add(New PointF(px + h * vy / d, py - h * vx / d))
            result.Add(New PointF(px - h * vy / d, py + h * vx / d))
        End If

        Return result
    End Function

    Private Sub OzellikleSecimQSToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles OzellikleSecimQSToolStripMenuItem.Click
        ShowQuickSelectForm()
    End Sub

    Private Sub BtnQuickSelect_Click(sender As Object, e As EventArgs) Handles BtnQuickSelect.Click
        ShowQuickSelectForm()
    End Sub

    Private Sub Form1_Resize(sender As Object, e As EventArgs) Handles Me.Resize
        OrtalaMenu()
    End Sub

    ''' <summary>
    ''' Reports whether the update check should run at startup. The key is opened read-only, and the
    ''' result is True only when the value exists and trims to "E" in any case. A missing key, a
    ''' missing value or any exception yields False.
    ''' </summary>
    Private Function AcilistaGuncellemeKontroluYapilacakMi() As Boolean
        Try
            Dim binReg As RegistryKey = RegistryKey.OpenBaseKey(RegistryHive.CurrentUser, RegistryView.Default)
            Dim WelveZaReg As Microsoft.Win32.RegistryKey = binReg.OpenSubKey("SOFTWARE\ZalvoVia\WelveZa", False)

            If WelveZaReg IsNot Nothing Then
                Dim guncellemeKontrol = WelveZaReg.GetValue("Açılışta Güncelle")
                If guncellemeKontrol IsNot Nothing Then
                    Dim deger As String = guncellemeKontrol.ToString().Trim()
                    If deger.Equals("E", StringComparison.OrdinalIgnoreCase) Then
                        ' Both handles are closed before the early return, because the shared
                        ' close calls below are skipped on this path.
                        WelveZaReg.Close()
                        binReg.Close()
                        Return True
                    End If
                End If
                WelveZaReg.Close()
            End If

            binReg.Close()

        Catch ex As Exception
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Flips the stored startup-update flag between "E" and "H". The key is opened writable, and a
    ''' missing key shows an error instead of being created. A missing value counts as "H", so the
    ''' first toggle writes "E".
    ''' </summary>
    Private Sub AcilistaGuncellemeAyarToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles AcilistaGuncellemeAyarToolStripMenuItem.Click
        Try
            Dim binReg As RegistryKey = RegistryKey.OpenBaseKey(RegistryHive.CurrentUser, RegistryView.Default)
            Dim WelveZaReg As Microsoft.Win32.RegistryKey = binReg.OpenSubKey("SOFTWARE\ZalvoVia\WelveZa", True)

            If WelveZaReg Is Nothing Then
                MessageBox.Show("Registry anahtarı bulunamadı.", "Hata", MessageBoxButtons.OK, MessageBoxIcon.Error)
                binReg.Close()
                Return
            End If

            Dim guncellemeKontrol = WelveZaReg.GetValue("Açılışta Güncelle")
            Dim mevcutDurum As String = "H"

            If guncellemeKontrol IsNot Nothing Then
                mevcutDurum = guncellemeKontrol.ToString().Trim()
            End If

            Dim yeniDurum As String
            If mevcutDurum.Equals("E", StringComparison.OrdinalIgnoreCase) Then
                yeniDurum = "H"
            Else
                yeniDurum = "E"
            End If

            WelveZaReg.SetValue("Açılışta Güncelle", yeniDurum, RegistryValueKind.String)
            WelveZaReg.Close()
            binReg.Close()

            ' The menu is refreshed from the registry after writing, so its text and check mark
            ' show the value that was actually stored.
            MenuGuncellemeMetniniGuncelle()

            Dim yeniDurumPretty As String = If(yeniDurum = "E", "AÇIK", "KAPALI")
            KomutAdiToolStripStatusLabel1.Text = $"Açılışta Güncelleme Kontrolü: {yeniDurumPretty}"

            MessageBox.Show($"Açılışta güncelleme kontrolü artık {yeniDurumPretty} durumunda.",
                        "Ayar Değiştirildi", MessageBoxButtons.OK, MessageBoxIcon.Information)

        Catch ex As Exception
            MessageBox.Show("Ayar değiştirilirken hata oluştu:" & vbCrLf & ex.Message,
                        "Hata", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Sets the menu item's text and check state from the registry. The default of "H" means an
    ''' unreadable key or value shows as off. It uses the same "E" rule as
    ''' AcilistaGuncellemeKontroluYapilacakMi, so the menu agrees with startup behaviour.
    ''' </summary>
    Private Sub MenuGuncellemeMetniniGuncelle()
        If AcilistaGuncellemeAyarToolStripMenuItem Is Nothing Then Return

        Dim mevcutDurum As String = "H"

        Try
            Dim binReg As RegistryKey = RegistryKey.OpenBaseKey(RegistryHive.CurrentUser, RegistryView.Default)
            Dim WelveZaReg As Microsoft.Win32.RegistryKey = binReg.OpenSubKey("SOFTWARE\ZalvoVia\WelveZa", False)

            If WelveZaReg IsNot Nothing Then
                Dim guncellemeKontrol = WelveZaReg.GetValue("Açılışta Güncelle")
                If guncellemeKontrol IsNot Nothing Then
                    mevcutDurum = guncellemeKontrol.ToString().Trim()
                End If
                WelveZaReg.Close()
            End If
            binReg.Close()
        Catch ex As Exception
        End Try

        Dim durumPretty As String = If(mevcutDurum.Equals("E", StringComparison.OrdinalIgnoreCase), "AÇIK", "KAPALI")
        AcilistaGuncellemeAyarToolStripMenuItem.Text = $"Açılışta Güncelleme: {durumPretty}"
        AcilistaGuncellemeAyarToolStripMenuItem.Checked = mevcutDurum.Equals("E", StringComparison.OrdinalIgnoreCase)
    End Sub

    ''' <summary>
    ''' Saves in place when ACILANDOSYA names an existing file; otherwise it asks for a path. The
    ''' extension picks the writer: .dxf goes through ExportToDXF, and the two native extensions go
    ''' through SaveDrawingToFile.
    ''' </summary>
    Private Sub KaydetKisayolu_Click(ByVal sender As Object, ByVal e As EventArgs) Handles KaydetKisayolu.Click
        If String.IsNullOrEmpty(ACILANDOSYA) OrElse Not File.Exists(ACILANDOSYA) Then
            Using dialog As New SaveFileDialog()
            dialog.Title = "Çizimi Kaydet"
            dialog.Filter = "WelveZa Çizim Dosyası (*.jalmelio2d)|*.jalmelio2d|Sıkıştırılmış WelveZa Çizim Dosyası (*.sat2d)|*.sat2d|DXF Dosyası (*.dxf)|*.dxf"
            dialog.FilterIndex = 1
            dialog.AddExtension = True
            dialog.DefaultExt = "jalmelio2d"
            dialog.RestoreDirectory = True

            If Not String.IsNullOrEmpty(ACILANDOSYA) Then
                dialog.FileName = IO.Path.GetFileName(ACILANDOSYA)
            End If

            If dialog.ShowDialog() = DialogResult.OK Then
                Dim fileName = dialog.FileName
                ' The extension is lower-cased so ".DXF" or ".Sat2d" match the comparisons below.
                Dim ext = IO.Path.GetExtension(fileName).ToLower()

                If ext = ".dxf" Then
                    ExportToDXF(fileName)
                    ' In the DXF branch the title, status text and MarkClean are set here right
                    ' after the export.
                    ACILANDOSYA = fileName
                    Me.Text = AnaformText + "[" + ACILANDOSYA + "]"
                    KomutAdiToolStripStatusLabel1.Text = "DXF kaydedildi: " & ACILANDOSYA
                    MarkClean()
                ElseIf ext = ".jalmelio2d" OrElse ext = ".sat2d" Then
                    ' For the native formats, ACILANDOSYA is assigned before SaveDrawingToFile is
                    ' called.
                    ACILANDOSYA = fileName
                    SaveDrawingToFile(fileName)
                End If
            Else
                Return
            End If
            End Using
        Else
            ' An existing file whose extension is not one of the three known ones gets a warning
            ' and is then passed to the Save As handler with Nothing for both arguments.
            Dim ext = IO.Path.GetExtension(ACILANDOSYA).ToLower()
            If ext = ".dxf" Then
                ExportToDXF(ACILANDOSYA)
                Me.Text = AnaformText + "[" + ACILANDOSYA + "]"
                KomutAdiToolStripStatusLabel1.Text = "DXF kaydedildi: " & ACILANDOSYA
                MarkClean()
            ElseIf ext = ".jalmelio2d" OrElse ext = ".sat2d" Then
                SaveDrawingToFile(ACILANDOSYA)
            Else
                MessageBox.Show("Bilinmeyen dosya uzantısı. Lütfen Farklı Kaydet kullanın.",
                                "Uyarı", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                FarkliKaydetToolStripMenuItem_Click(Nothing, Nothing)
            End If
        End If
    End Sub

    ''' <summary>
    ''' The chosen file is routed through OpenFileFromCommandLine, so opening from the dialog takes
    ''' the same path as opening at launch. The last filter lets any file through to that method.
    ''' </summary>
    Private Sub DosyaAcKisayolu_Click(ByVal sender As Object, ByVal e As EventArgs) Handles DosyaAcKisayolu.Click
        Using ofd As New OpenFileDialog()
            ofd.Filter = "WelveZa Çizim (*.jalmelio2d;*.sat2d)|*.jalmelio2d;*.sat2d|WelveZa (*.jalmelio2d)|*.jalmelio2d|Sıkıştırılmış WelveZa (*.sat2d)|*.sat2d|DXF Çizim (*.dxf)|*.dxf|Tüm Dosyalar (*.*)|*.*"
            ofd.Title = "Çizim Aç"

            If ofd.ShowDialog() <> DialogResult.OK Then Return

            OpenFileFromCommandLine(ofd.FileName)
        End Using
    End Sub

    ''' <summary>
    ''' FilterIndex is 1-based, so 2 preselects the compressed .sat2d entry. The suggested name
    ''' drops the extension, and AddExtension appends the one for the selected filter. With no open
    ''' file, the default name is "Cizim1".
    ''' </summary>
    Private Sub FarkliKaydetKisayolu_Click(sender As Object, e As EventArgs) Handles FarkliKaydetKisayolu.Click
        Using sfd As New SaveFileDialog()
            sfd.Filter = "WelveZa Çizim (*.jalmelio2d)|*.jalmelio2d|Sıkıştırılmış WelveZa (*.sat2d)|*.sat2d|DXF Çizim (*.dxf)|*.dxf"
            sfd.FilterIndex = 2
            sfd.AddExtension = True
            sfd.Title = "Çizimi Kaydet"

            If Not String.IsNullOrEmpty(ACILANDOSYA) Then
                sfd.InitialDirectory = IO.Path.GetDirectoryName(ACILANDOSYA)
                sfd.FileName = IO.Path.GetFileNameWithoutExtension(ACILANDOSYA)
            Else
                sfd.FileName = "Cizim1"
            End If

            If sfd.ShowDialog() = DialogResult.OK Then
                ' ACILANDOSYA takes the new path before the writer runs. Any extension other than
                ' .dxf goes to SaveDrawingToFile.
                ACILANDOSYA = sfd.FileName

                Dim ext = IO.Path.GetExtension(sfd.FileName).ToLower()
                If ext = ".dxf" Then
                    ExportToDXF(sfd.FileName)
                    Me.Text = AnaformText + "[" + ACILANDOSYA + "]"
                    KomutAdiToolStripStatusLabel1.Text = "DXF kaydedildi: " & ACILANDOSYA
                Else
                    SaveDrawingToFile(sfd.FileName)
                End If
            End If
        End Using
    End Sub

    Private Sub YeniCizimKisayolu_Click(sender As Object, e As EventArgs) Handles YeniCizimKisayolu.Click
        NewDrawing()
    End Sub

    ''' <summary>
    ''' Starts the zoom-window command. Any active command is reset first, and the drawing and
    ''' window-selection flags are cleared so the next clicks are read as corner points.
    ''' </summary>
    Private Sub BtnZoomWindow_Click(sender As Object, e As EventArgs) Handles BtnZoomWindow.Click
        If Not String.IsNullOrEmpty(CurrentCommand) Then
            ResetCommand()
        End If

        CurrentCommand = "zoomwindow"
        IsDrawing = False
        IsWindowSelecting = False

        KomutAdiToolStripStatusLabel1.Text = "Zoom Window - İlk köşe noktasını tıklayın"
        PanelCanvas.Cursor = Cursors.Cross

        ' Focus goes to the command line when it can take it; otherwise the canvas takes focus so
        ' it still receives keyboard input.
        If KomutSatiriTextBox IsNot Nothing AndAlso KomutSatiriTextBox.CanFocus Then
            KomutSatiriTextBox.Focus()
        Else
            PanelCanvas.Focus()
        End If
    End Sub

    ''' <summary>
    ''' Fills the smallest closed area around clickPt with one hatch. The active layer must be
    ''' editable; with no layer manager, activeLayer is Nothing and the check is skipped.
    ''' </summary>
    Private Sub HandleInHatchClick(clickPt As PointF)
        Dim lm = LayerManagerRef
        Dim activeLayer As Layer = If(lm?.AktifKatman, Nothing)
        If activeLayer IsNot Nothing AndAlso Not activeLayer.IsEditable Then
            KomutAdiToolStripStatusLabel1.Text = $"İçini Tara - Aktif katman ({activeLayer.Name}) gizli, dondurulmuş veya kilitli!"
            Return
        End If

        ' --- DATA GATHERING ---
        Dim rawSegments As List(Of (P1 As PointF, P2 As PointF)) = CollectAllBoundarySegments(lm)
        ' Fewer than three segments cannot enclose an area, so the slower face extraction is
        ' skipped.
        If rawSegments.Count < 3 Then
            KomutAdiToolStripStatusLabel1.Text = "İçini Tara - Görünür katmanlarda yeterli sınır çizgisi bulunamadı"
            Return
        End If

        ' --- EXTRACT ALL MINIMAL PLANAR CELLS ---
        Dim allCells As List(Of List(Of PointF)) = ExtractPlanarCells(rawSegments)

        ' --- UNAMBIGUOUSLY DETECT THE INNERMOST CLOSED AREA CONTAINING THE PICK POINT ---
        Dim containingCells As New List(Of (Polygon As List(Of PointF), Area As Double))()
        ' Every face containing the click is kept with its absolute area. Faces of 0.0001 or less
        ' are degenerate and excluded.
        For Each cell In allCells
            If IsPointInsidePolygon(clickPt, cell) Then
                Dim absoluteArea = Math.Abs(CalculatePolygonSignedArea(cell))
                If absoluteArea > 0.0001 Then
                    containingCells.Add((cell, absoluteArea))
                End If
            End If
        Next

        If containingCells.Count = 0 Then
            KomutAdiToolStripStatusLabel1.Text = "İçini Tara - Tıklanan nokta kapalı bir alanın içinde değil"
            Return
        End If

        ' An ascending sort by area puts the innermost containing face first. Example: a click
        ' inside a 2×2 square drawn inside a 10×10 square lies in faces of area 4 and 100, so the
        ' area-4 face becomes the outer loop.
        containingCells.Sort(Function(a, b) a.Area.CompareTo(b.Area))
        Dim outer = containingCells(0).Polygon
        Dim outerAbsArea = containingCells(0).Area
        Dim allLoops As New List(Of List(Of PointF)) From {outer}

        ' --- ISLANDS: SMALLER CELLS INSIDE OUTER THAT ARE NOT HOSTED BY AN INTERMEDIATE CELL ---
        If Not _inHatchIgnoreIslands Then
            For Each cell In allCells
                ' Is compares references, which works because outer is one of the same list
                ' objects being iterated.
                If cell Is outer Then Continue For
                Dim cellAbsArea = Math.Abs(CalculatePolygonSignedArea(cell))
                If cellAbsArea <= 0.0001 OrElse cellAbsArea >= outerAbsArea Then Continue For

                If IsPolygonInsidePolygon(cell, outer) Then
                    If Not IsPointInsidePolygon(clickPt, cell) Then
                        ' Check completeness of hosting in this smaller cell
                        Dim isFullyHosted As Boolean = False
                        For Each potentialHost In allCells
                            If potentialHost Is outer OrElse potentialHost Is cell Then Continue For
                            Dim pAbsArea = Math.Abs(CalculatePolygonSignedArea(potentialHost))
                            If pAbsArea > cellAbsArea AndAlso pAbsArea < outerAbsArea Then
                                If IsPolygonInsidePolygon(cell, potentialHost) AndAlso IsPolygonInsidePolygon(potentialHost, outer) Then
                                    isFullyHosted = True
                                    Exit For
                                End If
                            End If
                        Next
                        If Not isFullyHosted Then
                            allLoops.Add(cell)
                        End If
                    End If
                End If
            Next
        End If

        ' --- CREATE A SINGLE HATCH ENTITY ---
        Dim activeLayerName As String = If(activeLayer IsNot Nothing, activeLayer.Name, "0")
        ' An empty or transparent colour means ByLayer. Named colours are stored by name; others
        ' as "R,G,B", so Color.FromArgb(255,128,0) becomes "255,128,0".
        Dim activeColorStr As String = "ByLayer"
        If currentHatchColor <> Color.Empty AndAlso currentHatchColor <> Color.Transparent Then
            activeColorStr = If(currentHatchColor.IsNamedColor, currentHatchColor.Name, $"{currentHatchColor.R},{currentHatchColor.G},{currentHatchColor.B}")
        End If

        Dim newHatch As New HatchEntity(allLoops)
        newHatch.Layer = activeLayerName
        newHatch.Color = activeColorStr
        newHatch.LineType = "ByLayer"
        ' The line weight comes from the active layer, or 0.25 when there is none, and is flagged
        ' as ByLayer.
        newHatch.LineWeight = If(activeLayer IsNot Nothing, activeLayer.LineWeight, 0.25F)
        newHatch.LineWeightIsByLayer = True
        newHatch.HatchPattern = hatchPattern
        newHatch.PatternScale = currentHatchScale
        newHatch.PatternAngle = currentHatchAngle

        ' After the hatch is appended, SaveState is called and the spatial grid is marked dirty
        ' because Entities has changed; then the canvas is repainted.
        Entities.Add(newHatch)
        SaveState()
        MarkSpatialGridDirty()
        PanelCanvas.Invalidate()

        ' Every loop after the first is an island, so the count excludes the outer boundary. In
        ' ignore-islands mode allLoops holds only outer and no count is shown.
        Dim islandsFilled As Integer = allLoops.Count - 1
        KomutAdiToolStripStatusLabel1.Text = If(_inHatchIgnoreIslands,
            "İçini Tara 1 - Kapalı alan tarandı",
            $"İçini Tara 2 - Alan tarandı ({islandsFilled} ada boşluğu hariç tutuldu)")
    End Sub

    ''' <summary>
    ''' Turns the visible entities into straight boundary segments. Null or invisible entities,
    ''' entities the layer manager will not draw, and existing hatches are skipped. Only lines,
    ''' rectangles, polylines and circles contribute; any other entity type adds nothing.
    ''' </summary>
    Private Function CollectAllBoundarySegments(lm As LayerManager) As List(Of (P1 As PointF, P2 As PointF))
        Dim segs As New List(Of (P1 As PointF, P2 As PointF))()
        For Each ent In Entities
            If ent Is Nothing OrElse Not ent.IsVisible Then Continue For
            If lm IsNot Nothing AndAlso Not lm.CanDrawEntity(ent) Then Continue For
            If TypeOf ent Is HatchEntity Then Continue For ' Ignore existing hatches as boundaries

            If TypeOf ent Is LineEntity Then
                Dim line = CType(ent, LineEntity)
                AddSegmentIfValid(segs, line.StartPoint, line.EndPoint)
            ElseIf TypeOf ent Is RectangleEntity Then
                ' Rectangle treated as 4 independent lines
                Dim r = CType(ent, RectangleEntity).WorldRect
                Dim tl As New PointF(r.Left, r.Top)
                Dim tr As New PointF(r.Right, r.Top)
                Dim br As New PointF(r.Right, r.Bottom)
                Dim bl As New PointF(r.Left, r.Bottom)
                AddSegmentIfValid(segs, tl, tr)
                AddSegmentIfValid(segs, tr, br)
                AddSegmentIfValid(segs, br, bl)
                AddSegmentIfValid(segs, bl, tl)
            ElseIf TypeOf ent Is PolylineEntity Then
                Dim poly = CType(ent, PolylineEntity)
                If poly.Points IsNot Nothing AndAlso poly.Points.Count >= 2 Then
                    For i As Integer = 0 To poly.Points.Count - 2
                        AddSegmentIfValid(segs, poly.Points(i), poly.Points(i + 1))
                    Next
                    ' The closing edge is added only for closed polylines with at least three
                    ' points; two points would repeat the single existing edge.
                    If poly.IsClosed AndAlso poly.Points.Count >= 3 Then
                        AddSegmentIfValid(segs, poly.Points(poly.Points.Count - 1), poly.Points(0))
                    End If
                End If
            ElseIf TypeOf ent Is CircleEntity Then
                ' Circle treated as 48 independent short line segments
                Dim com = CType(ent, CircleEntity)
                If com.Radius > 0.0001F Then
                    ' Each of the 48 chords spans 7.5 degrees. Intersections with circles are
                    ' therefore found on this polygon, not on the true curve.
                    For i = 0 To 47
                        Dim a1 = (i * 2 * Math.PI) / 48
                        Dim a2 = ((i + 1) * 2 * Math.PI) / 48
                        Dim p1 As New PointF(com.CenterPoint.X + com.Radius * CType(Math.Cos(a1), Single),
                                             com.CenterPoint.Y + com.Radius * CType(Math.Sin(a1), Single))
                        Dim p2 As New PointF(com.CenterPoint.X + com.Radius * CType(Math.Cos(a2), Single),
                                             com.CenterPoint.Y + com.Radius * CType(Math.Sin(a2), Single))
                        AddSegmentIfValid(segs, p1, p2)
                    Next
                End If
            End If
        Next
        Return segs
    End Function

    ''' <summary>
    ''' The squared-length test against 0.000001 keeps only segments longer than 0.001, so
    ''' zero-length edges never reach the graph.
    ''' </summary>
    Private Sub AddSegmentIfValid(segs As List(Of (P1 As PointF, P2 As PointF)), p1 As PointF, p2 As PointF)
        Dim dx As Single = p2.X - p1.X
        Dim dy As Single = p2.Y - p1.Y
        If dx * dx + dy * dy > 0.000001F Then
            segs.Add((p1, p2))
        End If
    End Sub

    ''' <summary>
    ''' Builds a planar graph from the segments and returns its bounded minimal faces as point
    ''' lists. First, every segment collects its own endpoints plus each crossing with every other
    ''' segment, which is a pairwise O(n²) pass.
    ''' </summary>
    Private Function ExtractPlanarCells(rawSegments As List(Of (P1 As PointF, P2 As PointF))) As List(Of List(Of PointF))
        ' --- PRIVATE BUILDING HELPERS (Closure style) ---
        Dim verticesArr(rawSegments.Count - 1) As List(Of PointF)
        For i As Integer = 0 To rawSegments.Count - 1
            verticesArr(i) = New List(Of PointF) From {rawSegments(i).P1, rawSegments(i).P2}
        Next

        For i As Integer = 0 To rawSegments.Count - 2
            Dim a1 = rawSegments(i).P1
            Dim a2 = rawSegments(i).P2
            For j As Integer = i + 1 To rawSegments.Count - 1
                Dim b1 = rawSegments(j).P1
                Dim b2 = rawSegments(j).P2
                Dim intersection As PointF
                If TrySegmentIntersection(a1, a2, b1, b2, intersection) Then
                    verticesArr(i).Add(intersection)
                    verticesArr(j).Add(intersection)
                End If
            Next
        Next

        ' Points within 0.001 of an existing node reuse that node's index, so a crossing computed
        ' separately from two segments becomes one vertex. The search is linear over all nodes.
        Dim uniquePoints As New List(Of PointF)()
        Dim addUniquePointIndex As Func(Of PointF, Integer) = Function(pt As PointF) As Integer
            For idx As Integer = 0 To uniquePoints.Count - 1
                Dim p = uniquePoints(idx)
                Dim dx = p.X - pt.X
                Dim dy = p.Y - pt.Y
                If dx * dx + dy * dy <= 0.000001F Then
                    Return idx
                End If
            Next
            uniquePoints.Add(pt)
            Return uniquePoints.Count - 1
        End Function

        ' Each undirected edge is packed into a Long with one index in the high 32 bits and the
        ' other in the low bits. Both orders are stored so overlapping segments cannot add the
        ' same edge twice. Example: 3 and 5 give 3<<32 Or 5 = 12884901893.
        Dim uniqueKeys As New HashSet(Of Long)()
        Dim adjacencyList As New Dictionary(Of Integer, List(Of Integer))()

        Dim addAdjacencyEdge As Action(Of Integer, Integer) = Sub(i1 As Integer, i2 As Integer)
            Dim diffX = uniquePoints(i1).X - uniquePoints(i2).X
            Dim diffY = uniquePoints(i1).Y - uniquePoints(i2).Y
            ' Two indices whose points coincide would form a zero-length edge, so no edge is
            ' added.
            If diffX * diffX + diffY * diffY <= 0.000001F Then
                Return
            End If

            Dim e1 = CLng(i1) << 32 Or CLng(i2)
            Dim e2 = CLng(i2) << 32 Or CLng(i1)
            If uniqueKeys.Contains(e1) OrElse uniqueKeys.Contains(e2) Then
                Return
            End If

            uniqueKeys.Add(e1)
            uniqueKeys.Add(e2)

            If Not adjacencyList.ContainsKey(i1) Then adjacencyList(i1) = New List(Of Integer)()
            If Not adjacencyList(i1).Contains(i2) Then adjacencyList(i1).Add(i2)
            If Not adjacencyList.ContainsKey(i2) Then adjacencyList(i2) = New List(Of Integer)()
            If Not adjacencyList(i2).Contains(i1) Then adjacencyList(i2).Add(i1)
        End Sub

        ' Each segment's vertices are ordered by their projection t along the segment, with 0 at
        ' P1 and 1 at P2. Consecutive vertices are then joined, which splits the segment at every
        ' crossing. Example: (0,0)-(10,0) with crossings at (7,0) and (3,0) gives t = 0, 0.3, 0.7,
        ' 1 and three edges.
        For s As Integer = 0 To rawSegments.Count - 1
            Dim segStart = rawSegments(s).P1
            Dim segEnd = rawSegments(s).P2
            Dim segDX = segEnd.X - segStart.X
            Dim segDY = segEnd.Y - segStart.Y
            Dim segLenSq = segDX * segDX + segDY * segDY
            If segLenSq < 0.0000001 Then Continue For

            Dim vertsWithParam = verticesArr(s).Select(Function(pt)
                                                           Dim px = pt.X - segStart.X
                                                           Dim py = pt.Y - segStart.Y
                                                           Dim t = (px * segDX + py * segDY) / segLenSq
                                                           Return (pt, t)
                                                       End Function).OrderBy(Function(item) item.Item2).ToList()

            For i As Integer = 0 To vertsWithParam.Count - 2
                Dim i1 = addUniquePointIndex(vertsWithParam(i).pt)
                Dim i2 = addUniquePointIndex(vertsWithParam(i + 1).pt)
                addAdjacencyEdge(i1, i2)
            Next
        Next

        ' Each node's neighbours are sorted by increasing Atan2 angle around it. The face walk
        ' below depends on this cyclic order.
        For Each kvp In adjacencyList
            Dim idx = kvp.Key
            Dim pt = uniquePoints(idx)
            kvp.Value.Sort(Function(neighbor1, neighbor2)
                               Dim angle1 = Math.Atan2(uniquePoints(neighbor1).Y - pt.Y, uniquePoints(neighbor1).X - pt.X)
                               Dim angle2 = Math.Atan2(uniquePoints(neighbor2).Y - pt.Y, uniquePoints(neighbor2).X - pt.X)
                               Return angle1.CompareTo(angle2)
                           End Function)
        Next

        ' Face tracing uses every directed edge at most once. Edges consumed by an abandoned walk
        ' stay marked, so they are not retried.
        Dim visitedEdges As New HashSet(Of Long)()
        Dim cells As New List(Of List(Of PointF))()

        For Each kvp In adjacencyList
            Dim startNode = kvp.Key
            For Each neighNode In kvp.Value
                Dim edgeKey = CLng(startNode) << 32 Or CLng(neighNode)
                If visitedEdges.Contains(edgeKey) Then Continue For

                Dim currentPolygon As New List(Of PointF)()
                Dim curr = startNode
                Dim nxt = neighNode
                Dim cycleComplete = False

                Dim safety As Integer = 0
                ' The 2000-step cap bounds each walk even if the turn rule never returns to its
                ' starting edge.
                While safety < 2000
                    safety += 1
                    Dim directed = CLng(curr) << 32 Or nxt
                    If visitedEdges.Contains(directed) Then
                        If curr = startNode AndAlso nxt = neighNode AndAlso currentPolygon.Count >= 3 Then
                            cycleComplete = True
                        End If
                        Exit While
                    End If
                    visitedEdges.Add(directed)
                    currentPolygon.Add(uniquePoints(curr))

                    Dim neighList = adjacencyList(nxt)
                    ' A dead-end node has no turn to take, so the walk is abandoned and no face is
                    ' produced.
                    If neighList.Count < 2 Then Exit While

                    Dim idxOfCurr = neighList.IndexOf(curr)
                    If idxOfCurr = -1 Then Exit While

                    ' The next edge leaves nxt toward the neighbour just before curr in angular
                    ' order, wrapping at the start. Example: with neighbours [A, curr, B] the
                    ' index is 1, so A is chosen. If curr were at index 0 of three, (0-1+3) Mod 3
                    ' = 2 selects the last neighbour.
                    Dim incomingIdx = (idxOfCurr - 1 + neighList.Count) Mod neighList.Count
                    Dim nextNext = neighList(incomingIdx)
                    curr = nxt
                    nxt = nextNext
                End While

                ' A walk counts as a face only if it came back to its starting directed edge with
                ' at least three vertices. Faces with signed area at or below 0.0001 are dropped,
                ' which removes degenerate faces and every face traced with the opposite
                ' orientation.
                If cycleComplete AndAlso currentPolygon.Count >= 3 Then
                    Dim area = CalculatePolygonSignedArea(currentPolygon)
                    If area > 0.0001 Then
                        cells.Add(currentPolygon)
                    End If
                End If
            Next
        Next

        Return cells
    End Function

End Class
