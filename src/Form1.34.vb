' Handles saving drawings, converting lengths between the user's unit and the metre-based world
' coordinates, and several Form1 commands that work on the shared drawing state: closing with an
' unsaved-changes prompt, the memory monitor window, find-and-replace on text entities, and
' applying colour, line type or line weight to the selection. The `_isDirty` flag and
' `ACILANDOSYA` tie the save and close paths together. `MarkDirty` and `MarkClean` keep the title
' bar in step with them. `FormClosing` decides whether a save succeeded by checking afterwards
' whether `_isDirty` was cleared. Edits to entities follow one order: change the entity,
' invalidate its bounds, mark the spatial grid dirty, call `SaveState`, then repaint
' `PanelCanvas`.
Imports System.Threading
Imports System.Threading.Thread
Imports System.Collections.Generic
Imports System.Globalization
Imports System.Security.Permissions
Imports System.IO
Imports System.Linq
Imports System.Text

Imports System.Drawing

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Writes the drawing to `filePath`, choosing the writer from the extension. On success it
    ''' records the path, updates the title and clears the dirty flag. Any exception is shown in a
    ''' message box, and `MarkClean` is then never reached, so `_isDirty` stays True. The close
    ''' handler relies on that to cancel closing when a save fails.
    ''' </summary>
    Private Sub SaveDrawingToFile(ByVal filePath As String)
        Try
            ' Dosya uzantısına göre formatı seç
            Dim ext As String = Path.GetExtension(filePath).ToLower()
            ' A missing active layer is written as layer "0", so the writer always receives a
            ' name.
            Dim activeLayerName As String = If(LayerManagerRef.AktifKatman IsNot Nothing, LayerManagerRef.AktifKatman.Name, "0")

            ' The extension is lower-cased first, so ".SAT2D" also takes this branch. Every other
            ' extension goes to the default `Save` format.
            If ext = ".sat2d" Then
                Jalmelio2dFileManager.SaveSat2d(filePath, Entities, LayerManagerRef, activeLayerName, currentUnits.ToString())
            Else
                Jalmelio2dFileManager.Save(filePath, Entities, LayerManagerRef, activeLayerName, currentUnits.ToString())
            End If
            KomutAdiToolStripStatusLabel1.Text = $"Çizim kaydedildi: {filePath}"

            ' `ACILANDOSYA` becomes the file that later Save and close-time saves write back to.
            ACILANDOSYA = filePath
            ' Başlık çubuğu: "WelveZa[FileName]" biçimi (Benzer format, recent file entegrasyonu için)
            Me.Text = AnaformText & "[" & filePath & "]"

            ' Kaydetme başarılı — dirty flag'i temizle
            MarkClean()

            ' Atlanan okunamaz nesneleri raporla
            If Jalmelio2dFileManager.SkippedCounts.Count > 0 Then
                ' Lists each skipped entity kind with its count, highest count first, in one
                ' warning after the save. The file is still written and still marked clean.
                Dim report As New System.Text.StringBuilder()
                report.AppendLine("Bazı nesneler kaydedilemedi:")
                For Each kvp In Jalmelio2dFileManager.SkippedCounts.OrderByDescending(Function(x) x.Value)
                    report.AppendLine($"  {kvp.Key}: {kvp.Value}")
                Next
                MessageBox.Show(report.ToString(), "Uyarı", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End If
        Catch ex As Exception
            MessageBox.Show($"Kaydetme hatası:{vbCrLf}{ex.Message}", "Hata", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Turns typed text in the current user unit into metres, returning NaN for blank or
    ''' unparseable input. Callers test the result with `Single.IsNaN`.
    ''' </summary>
    Private Function ParseUserLengthToWCS(ByVal text As String) As Single
        If String.IsNullOrWhiteSpace(text) Then
            Return Single.NaN
        End If
        ' A comma decimal separator becomes a dot, so "12,5" and "12.5" both parse as 12.5 under
        ' the invariant culture. Text that already holds both separators, such as "1,234.5",
        ' becomes "1.234.5", fails to parse and yields NaN.
        Dim s As String = text.Trim().Replace(","c, "."c)
        Dim value As Single
        If Not Single.TryParse(s, NumberStyles.Float, CultureInfo.InvariantCulture, value) Then
            Return Single.NaN
        End If
        ' Convert kullanıcı birimi -> metre (WCS)
        Select Case currentUnits
            Case DrawingUnits.Millimeters : Return value / 1000.0!
            Case DrawingUnits.Centimeters : Return value / 100.0!
            Case DrawingUnits.Meters : Return value
            Case DrawingUnits.Inches : Return value * 0.0254!
            Case DrawingUnits.Feet : Return value * 0.3048!
        End Select
        ' A unit value not listed above passes the number through unscaled.
        Return value
    End Function

    ''' <summary>
    ''' The inverse of `ParseUserLengthToWCS`: scales a metre value into `currentUnits` and formats
    ''' it with at most three decimals and no trailing zeros. Example: 0.0125 m in millimetres is
    ''' 12.5, shown as "12.5".
    ''' </summary>
    Private Function FormatWCSToUserUnit(ByVal wcsValue As Single) As String
        ' wcsValue: WCS (m) cinsinden
        Dim displayVal As Single
        Select Case currentUnits
            Case DrawingUnits.Millimeters : displayVal = wcsValue * 1000.0!
            Case DrawingUnits.Centimeters : displayVal = wcsValue * 100.0!
            Case DrawingUnits.Meters : displayVal = wcsValue
            Case DrawingUnits.Inches : displayVal = wcsValue / 0.0254!
            Case DrawingUnits.Feet : displayVal = wcsValue / 0.3048!
            Case Else : displayVal = wcsValue
        End Select
        ' Formatting with the invariant culture always produces a dot decimal, which
        ' `ParseUserLengthToWCS` reads back directly.
        Return displayVal.ToString("0.###", CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Asks for a length in the current unit, pre-filled with the default converted from metres. It
    ''' returns the entered value in metres, or NaN when the user cancels or types an invalid
    ''' number.
    ''' </summary>
    Private Function PromptLengthFromUser(ByVal prompt As String, ByVal defaultValueWCS As Single) As Single
        ' A NaN default leaves the input box empty instead of showing "NaN".
        Dim defaultDisplay As String = If(Single.IsNaN(defaultValueWCS), "", FormatWCSToUserUnit(defaultValueWCS))
        Dim input As String = InputBox($"{prompt} ({GetUnitAbbreviation()}):", "Uzunluk Girişi", defaultDisplay)
        ' `InputBox` returns an empty string on Cancel, so cancelling and clearing the box both
        ' return NaN silently, with no error message.
        If String.IsNullOrEmpty(input) Then Return Single.NaN
        Dim valueWCS As Single = ParseUserLengthToWCS(input)
        If Single.IsNaN(valueWCS) Then
            MessageBox.Show("Geçersiz sayı girdiniz.", "Hata", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return Single.NaN
        End If
        Return valueWCS
    End Function

    ''' <summary>
    ''' Short unit label driven by `CurrentUnit`. An unlisted unit gets an empty label.
    ''' </summary>
    Private Function UnitAbbr() As String
        Select Case CurrentUnit
            Case DrawingUnits.Millimeters : Return "mm"
            Case DrawingUnits.Centimeters : Return "cm"
            Case DrawingUnits.Meters : Return "m"
            Case DrawingUnits.Inches : Return "in"
            Case DrawingUnits.Feet : Return "ft"
            Case Else : Return ""
        End Select
    End Function
    ''' <summary>
    ''' Converts a millimetre value to the unit in `CurrentUnit` for display. Example: 254 mm in
    ''' inches is 254 / 25.4 = 10.
    ''' </summary>
    Private Function MmToDisplay(ByVal mmValue As Single) As Single
        Select Case CurrentUnit
            Case DrawingUnits.Millimeters : Return mmValue
            Case DrawingUnits.Centimeters : Return mmValue / 10.0!
            Case DrawingUnits.Meters : Return mmValue / 1000.0!
            Case DrawingUnits.Inches : Return mmValue / 25.4!
            Case DrawingUnits.Feet : Return mmValue / 304.8!
            Case Else : Return mmValue
        End Select
    End Function
    ''' <summary>
    ''' The exact inverse of `MmToDisplay`, so a round trip returns the original value. Example: 2
    ''' ft gives 2 × 304.8 = 609.6 mm.
    ''' </summary>
    Private Function DisplayToMm(ByVal value As Single) As Single
        Select Case CurrentUnit
            Case DrawingUnits.Millimeters : Return value
            Case DrawingUnits.Centimeters : Return value * 10.0!
            Case DrawingUnits.Meters : Return value * 1000.0!
            Case DrawingUnits.Inches : Return value * 25.4!
            Case DrawingUnits.Feet : Return value * 304.8!
            Case Else : Return value
        End Select
    End Function

#Region "Viewport Settings | Zoom Settings"
#End Region

#Region "Form Settings (Tiltes | Is Save) "
#End Region

#Region "Layer Settings"

#End Region

#Region "ToolStripMenu Altındaki Grid Snap CheckBox Için"

#End Region


#Region " Entities | Objects Setting "
#End Region


#Region " Undo/ Redo Settings"
#End Region


    ' ✅ Zoom seviyesi
    ' Çizim birimi

#Region "DimensionTheme"
    ''' <summary>
    ''' Ölçü Stilleri yönetimi - DimensionStyles butonu için
    ''' </summary>
    Private Sub DimensionStylesToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles DimensionStylesToolStripMenuItem.Click
        ' The dialog is given `currentUnits`, so it works in the drawing's unit. `Using` disposes
        ' it on every exit path.
        Using dialog As New DimensionStylesForm()
            dialog.CurrentUnit = currentUnits

            ' Only an OK result repaints the canvas and reports the change in the status bar.
            If dialog.ShowDialog(Me) = DialogResult.OK Then
                ' ComboBox'ı yeniden doldur ve activestyle'ı koru
                RefreshDimStylesComboBox()

                ' Canvas'ı yenile (görünür ölçü stilleri için)
                PanelCanvas.Invalidate()

                ' `RefreshDimStylesComboBox` also runs again after the `Using` block. The combo is
                ' therefore reloaded on Cancel too, and twice on OK.
                KomutAdiToolStripStatusLabel1.Text = "Ölçü stilleri güncellendi"
            End If
        End Using

        ' Dialog kapanırken yine de çağır (garantili olsun)
        RefreshDimStylesComboBox()

    End Sub

#End Region

    ''' <summary>
    ''' Prompts about unsaved work only when the user or `Application.Exit` closes the form. Other
    ''' close reasons skip the prompt and go straight to cleanup. Cancel and failed saves set
    ''' `e.Cancel` and return before any cleanup, so the form stays fully usable.
    ''' </summary>
    Private Sub Form1_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        If _isDirty Then
            If e.CloseReason = CloseReason.UserClosing OrElse e.CloseReason = CloseReason.ApplicationExitCall Then
                Dim cevap = MessageBox.Show(
                    "Çizimde kaydedilmemiş değişiklikler var." & vbCrLf & vbCrLf &
                    "Çıkmadan önce kaydetmek ister misiniz?",
                    "Kaydedilmemiş Değişiklikler",
                    MessageBoxButtons.YesNoCancel,
                    MessageBoxIcon.Warning)
                ' Cancel keeps the form open and leaves all resources and settings untouched.
                If cevap = DialogResult.Cancel Then
                    e.Cancel = True
                    Return
                ElseIf cevap = DialogResult.Yes Then
                    ' With no file name yet, or if the file has disappeared, Save As runs instead.
                    ' Still being dirty afterwards means the dialog was cancelled or the save
                    ' failed.
                    If String.IsNullOrEmpty(ACILANDOSYA) OrElse Not System.IO.File.Exists(ACILANDOSYA) Then
                        ' Hiç kaydedilmeyen çizim → Farklı Kaydet aç
                        FarkliKaydetToolStripMenuItem_Click(Nothing, Nothing)
                        If _isDirty Then
                            e.Cancel = True
                            Return
                        End If
                    Else
                        ' Daha önce kaydedilmiş → aynı dosyaya kaydet
                        Dim ext As String = Path.GetExtension(ACILANDOSYA).ToLowerInvariant()
                        ' A drawing opened from or last written to a .dxf file is re-exported as
                        ' DXF. Any other extension goes through `SaveDrawingToFile`.
                        If ext = ".dxf" Then
                            ExportToDXF(ACILANDOSYA)
                        Else
                            SaveDrawingToFile(ACILANDOSYA)
                        End If
                        ' The save paths are expected to clear `_isDirty` only on success. Still
                        ' being dirty here is taken as a failure, and the close is stopped.
                        If _isDirty Then
                            ' Kaydetme başarısız olduysa çıkmayı iptal et
                            e.Cancel = True
                            Return
                        End If
                    End If
                ElseIf cevap = DialogResult.No Then
                    ' Declining to save performs the same cleanup and settings save as the normal
                    ' path, then returns early.
                    CleanupFormResources()
                    JsonSettingsManager.Instance.Save()
                    Return
                End If
            End If
        End If

        ' Reached when nothing was unsaved, when the prompt was skipped, or after a successful Yes
        ' save.
        CleanupFormResources()
        JsonSettingsManager.Instance.Save()
    End Sub

    ''' <summary>
    ''' Releases form-wide resources before closing. Each step has its own `Try`, so a failure in
    ''' one step never skips the later ones.
    ''' </summary>
    Private Sub CleanupFormResources()
        If _memoryMonitor IsNot Nothing AndAlso Not _memoryMonitor.IsDisposed Then
            Try
                ' The owner link is cleared before `Close` and `Dispose`, so closing the owned
                ' monitor does not depend on the main form.
                _memoryMonitor.Owner = Nothing
                _memoryMonitor.Close()
                _memoryMonitor.Dispose()
            Catch
            End Try
            ' The field is set to Nothing so a later `ToggleMemoryMonitor` call builds a fresh
            ' window.
            _memoryMonitor = Nothing
        End If

        Try
            GdiResourceCache.ClearAll()
        Catch
        End Try

        Try
            TextEntity.ClearFontCache()
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Keeps the viewport size in step with the panel. A zero width or height, as when the form is
    ''' minimised, is ignored so the viewport never gets an empty size.
    ''' </summary>
    Private Sub PanelCanvas_Resize(sender As Object, e As EventArgs) Handles PanelCanvas.Resize
        If PanelCanvas.ClientSize.Width > 0 AndAlso PanelCanvas.ClientSize.Height > 0 Then
            viewport.ViewSize = PanelCanvas.ClientSize

            ' A non-positive zoom is reset to 200 and pushed to the viewport. A valid zoom is kept
            ' across resizes.
            If zoomLevel <= 0 Then
                zoomLevel = 200.0F
                viewport.Scale = zoomLevel
            End If

            PanelCanvas.Invalidate()
        End If
    End Sub

    ''' <summary>
    ''' Copies the checkbox into `GridSnapEnabled`, reports the new state and repaints so the grid
    ''' display follows.
    ''' </summary>
    Private Sub ChkBx_GridSnap_CheckedChanged(sender As Object, e As EventArgs) Handles ChkBx_GridSnap.CheckedChanged
        GridSnapEnabled = ChkBx_GridSnap.Checked

        If GridSnapEnabled Then
            KomutAdiToolStripStatusLabel1.Text = "Grid Snap (Izgaraya Yapışma): AÇIK"
        Else
            KomutAdiToolStripStatusLabel1.Text = "Grid Snap (Izgaraya Yapışma): KAPALI"
        End If

        PanelCanvas.Invalidate()
    End Sub

    ''' <summary>
    ''' Starts the stretch command, then moves focus to the command line so typed input goes
    ''' straight to the command.
    ''' </summary>
    Private Sub ToolStripMenuItem_Strech_Click(sender As Object, e As EventArgs) Handles ToolStripMenuItem_Strech.Click
        ' Önce seçim yapılmışsa Strech komutunu başlat
        StartStretchCommand()

        KomutSatiriTextBox.Focus() ' Klavyeyle anlık giriş için
    End Sub
    ''' <summary>
    ''' DXF'ye dışa aktar üzerage SaveFileDialog
    ''' </summary>
    Private Sub ExportToDxfWithDialog()
        ' An empty or missing entity list stops here, before any dialog opens.
        If Entities Is Nothing OrElse Entities.Count = 0 Then
            KomutAdiToolStripStatusLabel1.Text = "Dışa aktarılacak nesne yok"
            Return
        End If

        Using saveDialog As New SaveFileDialog()
            saveDialog.Filter = "DXF Çizim (*.dxf)|*.dxf"
            saveDialog.DefaultExt = "dxf"
            saveDialog.AddExtension = True
            saveDialog.Title = "DXF Olarak Dışa Aktar"

            ' Mevcut dosyadan başlat (varsa)
            If Not String.IsNullOrEmpty(ACILANDOSYA) Then
                ' Starts in the current file's folder with its base name. `DefaultExt` and
                ' `AddExtension` then supply ".dxf", so "plan" is saved as "plan.dxf".
                saveDialog.InitialDirectory = System.IO.Path.GetDirectoryName(ACILANDOSYA)
                saveDialog.FileName = System.IO.Path.GetFileNameWithoutExtension(ACILANDOSYA)
            Else
                saveDialog.FileName = "Cizim1"
            End If

            ' Nothing is exported unless the user confirms with OK.
            If saveDialog.ShowDialog() = DialogResult.OK Then
                ExportToDXF(saveDialog.FileName)
            End If
        End Using
    End Sub

#Region "Drawing Save from Others File | Convert to .dxf , .jalmelio2d"
    ' Form başlığında dirty durumu göster; ACILANDOSYA adı biliniyorsa eklenir.
#Region "Balic"
    ''' <summary>
    ''' The early return skips rebuilding the title when the drawing is already dirty, so repeated
    ''' edits cost nothing here.
    ''' </summary>
    Private Sub MarkDirty()
        If _isDirty Then Return
        _isDirty = True
        UpdateWindowTitle()
    End Sub

    ''' <summary>
    ''' Always clears the flag and rebuilds the title, even when the drawing was already clean.
    ''' </summary>
    Private Sub MarkClean()
        _isDirty = False
        UpdateWindowTitle()
    End Sub

    ''' <summary>
    ''' Builds the title from `AnaformText`, the bracketed path if known and " *" while dirty. This
    ''' runs after `SaveDrawingToFile` sets `Me.Text`, so this layout is the one that stays.
    ''' </summary>
    Private Sub UpdateWindowTitle()
        Dim baseName As String = If(String.IsNullOrEmpty(ACILANDOSYA), "", " [" & ACILANDOSYA & "]")
        Dim suffix As String = If(_isDirty, " *", "")
        Me.Text = AnaformText & baseName & suffix
    End Sub
#End Region
#End Region


    ''' <summary>
    ''' Memory Monitor Form'u açar/kapatır. Bir kez açıldığında aynı pencere gizlenip
    ''' gösterilerek canlı veri gösterir (yeniden oluşturulmaz).
    ''' </summary>
    Public Sub ToggleMemoryMonitor()
        ' Creates the monitor once, then only hides or shows it on later calls. A new window is
        ' built only when none exists or the old one was disposed.
        Try
            ' Form yoksa veya kapatılmışsa yeni oluştur
            If _memoryMonitor Is Nothing OrElse _memoryMonitor.IsDisposed Then
                _memoryMonitor = New MemoryMonitorForm()
                _memoryMonitor.Owner = Me

                ' Veri kaynaklarını bağla
                _memoryMonitor.GetEntityCount = Function() Entities.Count
                _memoryMonitor.GetUndoCount = Function() UndoStack.Count
                _memoryMonitor.GetRedoCount = Function() RedoStack.Count
                _memoryMonitor.GetHandleCount = Function() _dxfHandleCounter

                ' Formu sağ üst köşeye yerleştir
                Dim screenX As Integer = Me.Right - _memoryMonitor.Width - 20
                Dim screenY As Integer = Me.Top + 80
                _memoryMonitor.Location = New Point(Math.Max(0, screenX), Math.Max(0, screenY))

                _memoryMonitor.Show()
                _memoryMonitor.BringToFront()
                KomutAdiToolStripStatusLabel1.Text = "🔍 Bellek izleyici açıldı"
            Else
                ' Zaten varsa toggle yap
                If _memoryMonitor.Visible Then
                    _memoryMonitor.Hide()
                    KomutAdiToolStripStatusLabel1.Text = "🔍 Bellek izleyici kapatıldı"
                Else
                    _memoryMonitor.Show()
                    _memoryMonitor.BringToFront()
                    KomutAdiToolStripStatusLabel1.Text = "🔍 Bellek izleyici açık"
                End If
            End If
        Catch ex As Exception
            KomutAdiToolStripStatusLabel1.Text = "Bellek izleyici hatası: " & ex.Message
            MessageBox.Show($"Bellek izleyici açılırken hata oluştu:{vbCrLf}{vbCrLf}{ex.Message}{vbCrLf}{vbCrLf}Detay:{vbCrLf}{ex.StackTrace}", "Hata", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Opens find-and-replace without a modal dialog, so the canvas keeps working underneath.
    ''' `_suspendCommandFocus` stays True until `OnBulDegistirFormuClosed` resets it.
    ''' </summary>
    Private Sub StartBulDegistirCommand()
        ' Modal olmadan aç: pan/zoom vb. yine genel event'lerden geçsin
        _suspendCommandFocus = True

        ' An existing, undisposed window is reused and refocused on its search box, so only one
        ' instance is open at a time.
        If _bulDegistirFormu IsNot Nothing AndAlso Not _bulDegistirFormu.IsDisposed Then
            ' Zaten açık: sadece öne getir
            _bulDegistirFormu.Show()
            _bulDegistirFormu.BringToFront()
            _bulDegistirFormu.FocusFindBox()
        Else
            ' Yeni örnek oluştur ve göster
            _bulDegistirFormu = New BulDegistirFormu()
            ' `AttachToMainForm` runs before `Show`, so the window is already attached to this
            ' form when it first appears.
            _bulDegistirFormu.AttachToMainForm(Me)
            _bulDegistirFormu.Owner = Me ' Main form'a owner ol (modal'ı değil, parent ilişkisi)
            _bulDegistirFormu.Show()
            KomutAdiToolStripStatusLabel1.Text = "Bul ve Değiştir - Aranacak metni yazın"
        End If
    End Sub

    ''' <summary>
    ''' BulDegistirFormu'dan çağrılır: tüm Entity içinde TextEntity'leri döndürür.
    ''' Gizli katman vb. filtreler uygulanır, ancak sözcük filtresi UI'dadır.
    ''' </summary>
    Public Function GetAllTextEntitiesForSearch() As List(Of Entity)
        ' Returns a new list on every call, never `Entities` itself. A missing entity list gives
        ' an empty list.
        Dim list As New List(Of Entity)()
        If Entities Is Nothing Then Return list

        For Each ent In Entities
            If ent Is Nothing Then Continue For
            If Not TypeOf ent Is TextEntity Then Continue For
            ' Text on layers that `CanDrawEntity` rejects is left out, so searches only find text
            ' that can be drawn.
            If Not LayerManagerRef.CanDrawEntity(ent) Then Continue For
            list.Add(ent)
        Next

        Return list
    End Function

    ''' <summary>
    ''' Tek bir TextEntity'yi bul sonucu olarak seçer ve canvas'ı ona zoom eder.
    ''' </summary>
    Public Sub ZoomAndSelectTextEntity(ent As Entity)
        ' Non-text entities are ignored. Otherwise the entity becomes the sole selection and the
        ' view is centred on it with a margin based on its size.
        If ent Is Nothing Then Return
        If Not TypeOf ent Is TextEntity Then Return

        ' Seçimi güncelle
        If _selectionManager IsNot Nothing Then
            _selectionManager.SetEntities(New List(Of Entity) From {ent}, False)
        End If

        Dim txtEnt As TextEntity = CType(ent, TextEntity)

        ' Entity'nin bounding box'unu al — geniş bir çerçeve ile ortala
        Dim r As RectangleF = ent.GetCachedBoundingBox()
        Dim padding As Single
        ' For a missing or near-zero bounding box, the margin is five text heights with a floor of
        ' 0.5. Example: a height of 0.05 gives max(0.25, 0.5) = 0.5.
        If r.IsEmpty OrElse (r.Width <= 0.0001F AndAlso r.Height <= 0.0001F) Then
            padding = Math.Max(txtEnt.TextHeight * 5.0F, 0.5F)
        Else
            ' Bounding box'un 2 katı kadar genişlik ver — yazı rahatça görülebilsin
            padding = Math.Max(Math.Max(r.Width, r.Height) * 0.4F, txtEnt.TextHeight * 3.0F)
        End If

        ' An empty box falls back to the text insertion point as the centre.
        Dim cx As Single = If(r.IsEmpty, txtEnt.Position.X, r.X + r.Width / 2.0F)
        Dim cy As Single = If(r.IsEmpty, txtEnt.Position.Y, r.Y + r.Height / 2.0F)

        ' The viewport gets the current panel size before zooming, so the extents are fitted to
        ' what is actually visible. `zoomLevel` is then copied back from the viewport.
        viewport.ViewSize = PanelCanvas.ClientSize
        viewport.ZoomToExtents(cx - padding, cy - padding, cx + padding, cy + padding)
        zoomLevel = viewport.Scale
        PanelCanvas.Invalidate()

        ' Status bar bilgisi — bulunan metninin ilk 40 karakterini göster
        Dim preview As String = txtEnt.TextString
        If preview Is Nothing Then preview = ""
        ' Truncation happens before line breaks are replaced, so the cut is counted on the raw
        ' text. CRLF is replaced before LF, so each line break becomes a single space.
        If preview.Length > 40 Then preview = preview.Substring(0, 40) & "…"
        preview = preview.Replace(vbCrLf, " ").Replace(vbLf, " ")
        KomutAdiToolStripStatusLabel1.Text = $"Bulundu: [{ent.Layer}] {preview}"
    End Sub

    ''' <summary>
    ''' Tek bir TextEntity içinde find→replace yapar.
    ''' </summary>
    ''' <returns>True eğer en az bir değiştirme yapıldıysa.</returns>
    Public Function ReplaceInTextEntity(ent As Entity, find As String, replace As String, matchCase As Boolean) As Boolean
        ' Replaces every match in one text entity. It returns False, without touching state, for
        ' empty search text, a non-text entity, empty text or no actual change.
        If ent Is Nothing OrElse String.IsNullOrEmpty(find) Then Return False
        If Not TypeOf ent Is TextEntity Then Return False

        Dim txtEnt As TextEntity = CType(ent, TextEntity)
        Dim original As String = txtEnt.TextString
        If original Is Nothing Then original = ""
        If original = "" Then Return False

        Dim newText As String = StringReplaceAll(original, find, replace, matchCase)

        If newText = original Then Return False

        txtEnt.TextString = newText
        txtEnt.InvalidateBoundsCache()
        ' Each successful single replacement calls `SaveState` itself, so each one is recorded
        ' separately.
        MarkSpatialGridDirty()
        SaveState()
        PanelCanvas.Invalidate()
        Return True
    End Function

    ''' <summary>
    ''' Bir dizi TextEntity üzerinde toplu find→replace yapar. Undo için tek adım kaydeder.
    ''' </summary>
    ''' <returns>Toplam kaç Entity etkilendi.</returns>
    Public Function ReplaceInTextEntities(entities As IEnumerable(Of Entity), find As String, replace As String, matchCase As Boolean) As Integer
        ' Batch version of `ReplaceInTextEntity`. It applies the same skips per entity but calls
        ' `MarkSpatialGridDirty`, `SaveState` and the repaint only once, and only if at least one
        ' entity changed.
        If entities Is Nothing OrElse String.IsNullOrEmpty(find) Then Return 0

        Dim affectedCount As Integer = 0
        For Each ent In entities
            If ent Is Nothing Then Continue For
            If Not TypeOf ent Is TextEntity Then Continue For

            Dim txtEnt As TextEntity = CType(ent, TextEntity)
            Dim original As String = txtEnt.TextString
            If original Is Nothing Then original = ""
            If original = "" Then Continue For

            Dim newText As String = StringReplaceAll(original, find, replace, matchCase)
            If newText = original Then Continue For

            txtEnt.TextString = newText
            txtEnt.InvalidateBoundsCache()
            ' Only entities whose text really changed are counted, so the return value is the
            ' number of modified entities.
            affectedCount += 1
        Next

        If affectedCount > 0 Then
            MarkSpatialGridDirty()
            SaveState()
            PanelCanvas.Invalidate()
        End If

        Return affectedCount
    End Function

    ''' <summary>
    ''' Basit string replace helper — matchCase=False için direkt string.Replace kullanmadan çağrılır.
    ''' </summary>
    Private Function StringReplaceAll(source As String, find As String, replace As String, matchCase As Boolean) As String
        ' Replaces all non-overlapping matches from left to right using ordinal comparison,
        ' case-insensitive when `matchCase` is False. Empty `source` or `find` returns `source`
        ' unchanged, which also prevents an endless loop on a zero-length match.
        If String.IsNullOrEmpty(source) OrElse String.IsNullOrEmpty(find) Then Return source
        Dim comparison As StringComparison = If(matchCase, StringComparison.Ordinal, StringComparison.OrdinalIgnoreCase)
        Dim result As New System.Text.StringBuilder()
        Dim searchStart As Integer = 0
        While True
            ' Example: source "abcABC", find "bc", replace "X", `matchCase` False. Matches at 1
            ' and 4 give "a" + "X" + "A" + "X" = "aXAX".
            Dim idx As Integer = source.IndexOf(find, searchStart, comparison)
            If idx < 0 Then
                Exit While
            End If
            If idx > searchStart Then result.Append(source.Substring(searchStart, idx - searchStart))
            result.Append(replace)
            ' Scanning resumes after the matched text in `source`, so inserted replacement text is
            ' never searched again, even when it contains `find`.
            searchStart = idx + find.Length
        End While
        ' Appends the tail after the last match. With no matches at all, this copies the whole
        ' source.
        If searchStart < source.Length Then result.Append(source.Substring(searchStart))
        Return result.ToString()
    End Function

    ''' <summary>
    ''' Sonuç listesi navigasyonu için herhangi bir Entity için zoom — sadece bir factor ile yakınlaştır/uzaklaş.
    ''' factor>1 yakınlaştır, factor&lt;1 uzaklaştır. Merkez: entity centroid.
    ''' </summary>
    Public Sub ZoomAroundTextEntity(ent As Entity, factor As Single)
        ' A non-positive, NaN or infinite factor is rejected before the viewport is touched.
        If ent Is Nothing OrElse factor <= 0 Then Return
        If Single.IsNaN(factor) OrElse Single.IsInfinity(factor) Then Return

        Dim center As PointF
        Dim r As RectangleF = ent.GetCachedBoundingBox()
        If TypeOf ent Is TextEntity Then
            Dim t As TextEntity = CType(ent, TextEntity)
            ' Text with a degenerate box zooms around its insertion point. Any other entity kind
            ' with an empty box returns without zooming.
            If r.IsEmpty OrElse (r.Width <= 0.0001F AndAlso r.Height <= 0.0001F) Then
                center = t.Position
            Else
                center = New PointF(r.X + r.Width / 2.0F, r.Y + r.Height / 2.0F)
            End If
        Else
            If r.IsEmpty Then Return
            center = New PointF(r.X + r.Width / 2.0F, r.Y + r.Height / 2.0F)
        End If

        ' The view size is refreshed before `ZoomAtPoint` so the zoom uses the current panel.
        ' `zoomLevel` is copied back for the status text.
        viewport.ViewSize = PanelCanvas.ClientSize
        viewport.ZoomAtPoint(center, factor)
        zoomLevel = viewport.Scale
        PanelCanvas.Invalidate()
        PanelCanvas.Focus()
        KomutAdiToolStripStatusLabel1.Text = $"Zoom: {zoomLevel:F0} px/m"
    End Sub

    ''' <summary>
    ''' BulDegistirFormu tarafından kapanırken çağrılır — modal olmadığı için
    ''' ShowDialog(Me) sonrası odak otomatik dönmez, manuel restore gerekir.
    ''' </summary>
    Public Sub OnBulDegistirFormuClosed()
        ' Dropping the reference lets `StartBulDegistirCommand` create a new window next time.
        ' `_suspendCommandFocus` is cleared here, ending the state that opening set.
        _bulDegistirFormu = Nothing
        _suspendCommandFocus = False
        KomutAdiToolStripStatusLabel1.Text = "Bul ve Değiştir kapandı - Görünüm korundu"
        ' The handle and disposed checks stop `Focus` from being called while the main form is
        ' itself being torn down.
        If IsHandleCreated AndAlso Not IsDisposed Then
            KomutSatiriTextBox.Focus()
        End If
    End Sub

    ''' <summary>
    ''' Sets one property on every selected entity that `CanSelectEntity` allows and counts the rest
    ''' as skipped. An unknown `propName` changes nothing.
    ''' </summary>
    Private Sub ApplyPropertyToSelection(ByVal propName As String, ByVal value As String)
        If _selectionManager Is Nothing OrElse _selectionManager.Count = 0 Then
            Return
        End If

        Dim changedCount As Integer = 0
        Dim skippedCount As Integer = 0

        For Each ent In _selectionManager.Selected
            If ent Is Nothing Then
                Continue For
            End If

            If Not LayerManagerRef.CanSelectEntity(ent) Then
                skippedCount += 1
                Continue For
            End If

            Dim changed As Boolean = False

            Select Case propName
                Case "Color"
                    ' Yalnızca farklıysa set et; ValidateColor uygulanmaz.
                    If Not String.Equals(ent.Color, value, StringComparison.OrdinalIgnoreCase) Then
                        ent.Color = value
                        changed = True
                    End If

                Case "LineType"
                    If Not String.Equals(ent.LineType, value, StringComparison.OrdinalIgnoreCase) Then
                        ent.LineType = value
                        changed = True
                    End If

                Case "LineWeight"
                    ' "ByLayer" switches the entity to layer line weight with 0 stored, and counts
                    ' as a change only if either part differs.
                    If value.Equals("ByLayer", StringComparison.OrdinalIgnoreCase) Then
                        If Not ent.LineWeightIsByLayer OrElse ent.LineWeight <> 0.0F Then
                            ent.LineWeightIsByLayer = True
                            ent.LineWeight = 0.0F
                            changed = True
                        End If
                    Else
                        Dim valueMM As Single
                        ' Numbers parse with the invariant culture, so "0.25" works. A value such
                        ' as "0,25" fails to parse, and that entity is silently left unchanged.
                        If Single.TryParse(value, NumberStyles.Float, CultureInfo.InvariantCulture, valueMM) Then
                            ' Differences below 0.0001 mm are treated as equal, which avoids a
                            ' false change caused by float rounding.
                            If ent.LineWeightIsByLayer OrElse Math.Abs(ent.LineWeight - valueMM) > 0.0001F Then
                                ent.LineWeightIsByLayer = False
                                ent.LineWeight = valueMM
                                changed = True
                            End If
                        End If
                    End If
            End Select

            If changed Then
                ent.InvalidateBoundsCache()
                changedCount += 1
            End If
        Next

        ' With no entity changed, nothing is recorded and the status bar keeps its previous
        ' message.
        If changedCount > 0 Then
            SaveState()
            MarkSpatialGridDirty()
            PanelCanvas.Invalidate()

            Dim label As String = propName
            Select Case propName
                Case "Color" : label = "Renk"
                Case "LineType" : label = "Çizgi tipi"
                Case "LineWeight" : label = "Kalınlık"
            End Select
            Dim statusMsg As String = $"{changedCount} nesneye {label} = '{value}' uygulandı"
            If skippedCount > 0 Then
                statusMsg &= $" ({skippedCount} kilitli atlandı)"
            End If
            KomutAdiToolStripStatusLabel1.Text = statusMsg
        End If
    End Sub

    ''' <summary>
    ''' Puts the colour, line-type and line-weight combos back to "ByLayer".
    ''' `_suppressComboHandlers` is raised around the `SelectedIndex` changes and is always lowered
    ''' in `Finally`.
    ''' </summary>
    Private Sub ResetDrawingPropertyCombosToByLayer()
        _suppressComboHandlers = True
        Try
            Dim byLayerRenk As Integer = FindComboItemIndex(LayerRenkComboBox1, "ByLayer")
            If byLayerRenk >= 0 Then LayerRenkComboBox1.SelectedIndex = byLayerRenk
            ' The current drawing value is set to ByLayer even when a combo has no "ByLayer" item.
            currentDrawingColor = "ByLayer"

            Dim byLayerLt As Integer = FindComboItemIndex(LayerCizgiTipComboBox1, "ByLayer")
            If byLayerLt >= 0 Then LayerCizgiTipComboBox1.SelectedIndex = byLayerLt
            currentDrawingLineType = "ByLayer"

            Dim byLayerLw As Integer = FindComboItemIndex(LayerCizgiKalinlikComboBox1, "ByLayer")
            If byLayerLw >= 0 Then LayerCizgiKalinlikComboBox1.SelectedIndex = byLayerLw
            currentDrawingLineWeight = 0.0F
        Finally
            _suppressComboHandlers = False
        End Try
        UpdateDrawingPropertiesStatus()
    End Sub

    ''' <summary>
    ''' Returns the index of the first item whose text equals `value`, ignoring case. A missing
    ''' combo or no match gives -1.
    ''' </summary>
    Private Function FindComboItemIndex(ByVal combo As ComboBox, ByVal value As String) As Integer
        If combo Is Nothing Then
            Return -1
        End If
        For i As Integer = 0 To combo.Items.Count - 1
            If String.Equals(combo.Items(i).ToString(), value, StringComparison.OrdinalIgnoreCase) Then
                Return i
            End If
        Next
        Return -1
    End Function

    ''' <summary>
    ''' Makes the layer, colour, line-type and line-weight combos reflect the current selection. The
    ''' layer combo changes only when every selected entity is on the same layer.
    ''' </summary>
    Private Sub SyncCombosToSelection()
        Dim selCount As Integer = If(_selectionManager IsNot Nothing, _selectionManager.Count, 0)
        Dim targetLayer As String = ""

        If selCount = 1 Then
            targetLayer = If(_selectionManager.Selected(0)?.Layer, "")
        ElseIf selCount > 1 Then
            ' Layers are compared ignoring case. Null entries compare as a Nothing layer through
            ' `?.`, so the mix shows no layer.
            Dim firstLayer As String = _selectionManager.Selected(0)?.Layer
            Dim allSame As Boolean = True
            For Each e In _selectionManager.Selected
                If Not String.Equals(e?.Layer, firstLayer, StringComparison.OrdinalIgnoreCase) Then
                    allSame = False
                    Exit For
                End If
            Next
            If allSame Then
                targetLayer = If(firstLayer, "")
            End If
        End If

        ' An empty target, whether from no selection, mixed layers or a blank layer name, leaves
        ' the layer combo as it was.
        If Not String.IsNullOrEmpty(targetLayer) Then
            SetLayerComboBoxByName(targetLayer)
        End If

        Dim commonColor As String = GetCommonValue(Of String)(Function(ent) If(ent?.Color, ""), Function(v) v)
        ' Nothing from `GetCommonValue` leaves that combo and the current drawing value unchanged.
        If commonColor IsNot Nothing Then
            TrySetComboToString(LayerRenkComboBox1, commonColor, False)
            currentDrawingColor = commonColor
        End If

        Dim commonLineType As String = GetCommonValue(Of String)(Function(ent) If(ent?.LineType, ""), Function(v) v)
        If commonLineType IsNot Nothing Then
            TrySetComboToString(LayerCizgiTipComboBox1, commonLineType, False)
            currentDrawingLineType = commonLineType
        End If

        Dim commonLineWeightText As String = GetCommonLineWeight()
        If commonLineWeightText IsNot Nothing Then
            TrySetComboToString(LayerCizgiKalinlikComboBox1, commonLineWeightText, True)
            If commonLineWeightText.Equals("ByLayer", StringComparison.OrdinalIgnoreCase) Then
                currentDrawingLineWeight = 0.0F
            Else
                Dim parsedWeight As Single
                ' If the common weight text fails to parse, `TryParse` leaves `parsedWeight` at 0,
                ' so the current line weight becomes 0.
                Single.TryParse(commonLineWeightText, NumberStyles.Float, CultureInfo.InvariantCulture, parsedWeight)
                currentDrawingLineWeight = parsedWeight
            End If
        End If

        UpdateDrawingPropertiesStatus()
    End Sub
End Class
