''' <summary>
''' Pencere Dışı (Modeless) Bul ve Değiştir Formu.
'''
''' Entegrasyon: MainForm metodları (GetAllTextEntitiesForSearch, ReplaceInTextEntity,
'''   ReplaceInTextEntities, ZoomAndSelectTextEntity, ZoomAroundTextEntity) çağırılır.
'''
''' UX:
'''   * Liste elemanları owner-draw: metin önizlemesi + Layer'ı muted olarak sağda.
'''   * Esc → form kapanır. Arama kutusunda Enter → arama, Yeni kutusunda Enter → değiştir.
''' </summary>
Public Class BulDegistirFormu

    ''' <summary>
    ''' Stays Nothing until AttachToMainForm is called, and every search, replace, zoom and
    ''' close-notify path returns or is skipped while it is Nothing, so the form does nothing useful
    ''' before it is attached.
    ''' </summary>
    Private _mainForm As Form1 = Nothing

    ' Listede gösterilen önizleme metni bu kadar karakterle sınırlanır.
    Private Const PREVIEW_MAX As Integer = 45

    ' Son yakınlaştırılan nesne — zoom butonları tarafından kullanılır.
    Private _lastZoomedEntity As Entity = Nothing

    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Focus moves to the search box once the form is shown, and the old query is selected so that
    ''' typing replaces it at once.
    ''' </summary>
    Protected Overrides Sub OnShown(e As EventArgs)
        MyBase.OnShown(e)
        TxtFind.Focus()
        TxtFind.SelectAll()
    End Sub

    ''' <summary>
    ''' Pencereyi MainForm'un pencere köşesine taşı (üst-sağ).
    ''' </summary>
    Public Sub AttachToMainForm(main As Form1)
        _mainForm = main
        ' Üst-sağ köşeye taşıma; negatif konumlar 0'a sabitlenir.
        Dim x As Integer = Math.Max(0, main.Right - Me.Width - 30)
        Dim y As Integer = Math.Max(0, main.Top + 100)
        Me.Location = New Point(x, y)
    End Sub

    ''' <summary>
    ''' Arama kutusuna odaklan ve metni seç.
    ''' </summary>
    Public Sub FocusFindBox()
        TxtFind.Focus()
        TxtFind.SelectAll()
    End Sub

    ' ----------------------------------------------------------------------
    '  CORE: SEARCH EXECUTION
    ' ----------------------------------------------------------------------

    Private Sub RunSearch()
        If _mainForm Is Nothing Then Return
        ' The query is trimmed, so leading and trailing spaces are never part of what is searched
        ' for. Empty or whitespace-only input clears the list instead of matching everything.
        Dim find As String = If(TxtFind.Text, "").Trim()
        If String.IsNullOrEmpty(find) Then
            LstResults.Items.Clear()
            LblStatus.Text = "Aranacak metni yazın."
            Return
        End If

        ' When the box is checked, matching is exact (Ordinal). Otherwise "abc" also matches
        ' "ABC".
        Dim cmp As StringComparison = If(ChkCase.Checked, StringComparison.Ordinal, StringComparison.OrdinalIgnoreCase)
        Dim all = _mainForm.GetAllTextEntitiesForSearch()

        ' BeginUpdate/EndUpdate stop the list from repainting once per added item while it is
        ' rebuilt.
        LstResults.BeginUpdate()
        LstResults.Items.Clear()
        For Each obj As Entity In all
            ' Only TextEntity objects with non-empty text can match, whatever else the main form's
            ' list contains.
            If TypeOf obj IsNot TextEntity Then Continue For
            Dim str = (CType(obj, TextEntity).TextString)
            If String.IsNullOrEmpty(str) Then Continue For
            ' The entity object itself is stored as the list item. DrawItem, ReplaceOne,
            ' ReplaceAllResults and the selection handler all cast items back to Entity.
            If str.IndexOf(find, cmp) >= 0 Then LstResults.Items.Add(obj)
        Next
        LstResults.EndUpdate()

        If LstResults.Items.Count > 0 Then
            LblStatus.Text = $"{LstResults.Items.Count} sonuç bulundu."
            ' Clear left the selection at -1, so selecting row 0 raises SelectedIndexChanged,
            ' which zooms the main form to the first match.
            LstResults.SelectedIndex = 0
        Else
            LblStatus.Text = "Sonuç bulunamadı."
        End If
    End Sub

    Private Sub ReplaceOne()
        If _mainForm Is Nothing Then Return
        If LstResults.SelectedIndex < 0 Then
            LblStatus.Text = "Önce listeden bir sonuç seçin."
            Return
        End If
        Dim find As String = If(TxtFind.Text, "").Trim()
        If String.IsNullOrEmpty(find) Then
            LblStatus.Text = "Aranacak metin boş."
            Return
        End If

        ' The selected item is handed back to the main form as the same Entity object that
        ' RunSearch stored.
        Dim z = LstResults.Items(LstResults.SelectedIndex)
        Dim ent = TryCast(z, Entity)
        If ent Is Nothing Then Return

        ' The trimmed search text, the untrimmed replacement text and the case flag are passed
        ' through. The result tells whether anything in this entity changed.
        Dim done = _mainForm.ReplaceInTextEntity(ent, find, TxtReplace.Text, ChkCase.Checked)
        If done Then
            LblStatus.Text = "1 nesne değiştirildi."
            ' RunSearch clears the list and reselects row 0, so the old row index is saved and
            ' restored if it is still in range. If the edited entity no longer matches, that index
            ' now points at the result that followed it, provided the order is kept. For example,
            ' row 2 of 5 becomes the former row 3 of 4.
            Dim keepIndex As Integer = LstResults.SelectedIndex
            RunSearch()
            If keepIndex >= 0 AndAlso keepIndex < LstResults.Items.Count Then
                LstResults.SelectedIndex = keepIndex
            End If
        Else
            LblStatus.Text = "Bu satırda değiştirilecek eşleşme kalmadı."
        End If
    End Sub

    Private Sub ReplaceAllResults()
        If _mainForm Is Nothing Then Return
        If LstResults.Items.Count = 0 Then
            LblStatus.Text = "Değiştirilecek sonuç yok."
            Return
        End If
        Dim find As String = If(TxtFind.Text, "").Trim()
        If String.IsNullOrEmpty(find) Then
            LblStatus.Text = "Aranacak metin boş."
            Return
        End If

        ' Any answer other than Yes leaves every entity untouched.
        Dim confirm As DialogResult = MessageBox.Show(
            $"{LstResults.Items.Count} nesnede " &
            $"'{find}' → '{TxtReplace.Text}' değişikliği yapılacak." & vbCrLf & vbCrLf &
            "Devam edilsin mi? (Tek Ctrl+Z ile geri alınabilir)",
            "Tümünü Değiştir",
            MessageBoxButtons.YesNo, MessageBoxIcon.Question)
        If confirm <> DialogResult.Yes Then Return

        Dim entities As New List(Of Entity)
        ' Only list items that are Entity objects are collected, in list order, and handed over in
        ' a single call.
        For Each objParam As Object In LstResults.Items
            Dim tmp As Entity = TryCast(objParam, Entity)
            If tmp IsNot Nothing Then entities.Add(tmp)
        Next

        ' The returned count is the number of entities actually changed. At 0 the list is left as
        ' it was, without a new search.
        Dim changed = _mainForm.ReplaceInTextEntities(entities, find, TxtReplace.Text, ChkCase.Checked)
        If changed > 0 Then
            LblStatus.Text = $"{changed} nesne değiştirildi (tek Undo ile geri alınabilir)."
            RunSearch()
        Else
            LblStatus.Text = "Hiçbir nesnede değişiklik yapılmadı."
        End If
    End Sub

    ' ----------------------------------------------------------------------
    '  EVENT WIRING
    ' ----------------------------------------------------------------------

    Private Sub TxtFind_TextChanged(sender As Object, e As EventArgs) Handles TxtFind.TextChanged
        ' The search reruns on every keystroke, so the result list always reflects the current
        ' query.
        RunSearch()
    End Sub

    ''' <summary>
    ''' Toggling case sensitivity changes which entities match, so the list is rebuilt.
    ''' </summary>
    Private Sub ChkCase_CheckedChanged(sender As Object, e As EventArgs) Handles ChkCase.CheckedChanged
        RunSearch()
    End Sub

    Private Sub TxtFind_KeyDown(sender As Object, e As KeyEventArgs) Handles TxtFind.KeyDown
        ' Enter also moves focus into the result list. SuppressKeyPress keeps the Enter key press
        ' from reaching the text box.
        If e.KeyCode = Keys.Enter Then
            RunSearch()
            If LstResults.Items.Count > 0 Then
                LstResults.SelectedIndex = 0
                LstResults.Focus()
            End If
            e.Handled = True
            e.SuppressKeyPress = True
        End If
    End Sub

    Private Sub TxtReplace_KeyDown(sender As Object, e As KeyEventArgs) Handles TxtReplace.KeyDown
        If e.KeyCode = Keys.Enter Then
            ' Enter in the replacement box acts like the Replace One button, on the row currently
            ' selected.
            ReplaceOne()
            e.Handled = True
            e.SuppressKeyPress = True
        End If
    End Sub

    Private Sub BtnFind_Click(sender As Object, e As EventArgs) Handles BtnFind.Click
        RunSearch()
        ' RunSearch already selects row 0 when there are results, so this only repeats that
        ' selection.
        If LstResults.Items.Count > 0 Then LstResults.SelectedIndex = 0
    End Sub

    Private Sub BtnReplaceOne_Click(sender As Object, e As EventArgs) Handles BtnReplaceOne.Click
        ReplaceOne()
    End Sub

    Private Sub BtnReplaceAll_Click(sender As Object, e As EventArgs) Handles BtnReplaceAll.Click
        ReplaceAllResults()
    End Sub

    Private Sub BtnClose_Click(sender As Object, e As EventArgs) Handles BtnClose.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' LstResults: Liste elemanlarını çizer (metin önizlemesi + sağda soluk katman adı).
    ''' </summary>
    Private Sub LstResults_DrawItem(sender As Object, e As DrawItemEventArgs) Handles LstResults.DrawItem
        ' An index of -1 arrives when the list has no items. Any out-of-range index draws nothing.
        If e.Index < 0 OrElse e.Index >= LstResults.Items.Count Then Return
        e.DrawBackground()

        Dim ent = TryCast(LstResults.Items(e.Index), Entity)
        ' If the item is not an Entity, only the background is painted and the row stays blank.
        If ent Is Nothing Then Return

        Dim txtPreview As String = ""
        If TypeOf ent Is TextEntity Then
            txtPreview = CType(ent, TextEntity).TextString
        End If
        ' CRLF is replaced first so a Windows line break becomes one space rather than two. A
        ' 50-character text shows as its first 45 characters plus "…".
        txtPreview = txtPreview.Replace(vbCrLf, " ").Replace(vbLf, " ").Replace(vbCr, " ")
        If txtPreview.Length > PREVIEW_MAX Then
            txtPreview = txtPreview.Substring(0, PREVIEW_MAX) & "…"
        End If

        Dim isSel As Boolean = (e.State And DrawItemState.Selected) = DrawItemState.Selected
        Dim txtColor As Color = If(isSel, SystemColors.HighlightText, SystemColors.ControlText)
        ' The text column ends 106 px before the right edge, and the layer column occupies the
        ' last 100 px, less a 4 px margin. On a 300 px row at X = 0, text spans 4–194 and the
        ' layer spans 200–296.
        Dim textRect As New Rectangle(e.Bounds.X + 4, e.Bounds.Y, e.Bounds.Width - 110, e.Bounds.Height)
        Using br As New SolidBrush(txtColor)
            e.Graphics.DrawString("▸ " & txtPreview, e.Font, br, textRect, StringFormat.GenericDefault)
        End Using

        Dim layerRect As New Rectangle(e.Bounds.Right - 100, e.Bounds.Y, 96, e.Bounds.Height)
        ' The layer name uses the same colour as the text with reduced alpha, 130 normally and 220
        ' when the row is selected, so it looks muted.
        Using br2 As New SolidBrush(Color.FromArgb(If(isSel, 220, 130), txtColor))
            e.Graphics.DrawString($"[{ent.Layer}]", e.Font, br2, layerRect, StringFormat.GenericDefault)
        End Using

        e.DrawFocusRectangle()
    End Sub

    ''' <summary>
    ''' Listede seçim değişince MainForm üzerinde seçili nesneye yakınlaştır ve seç.
    ''' </summary>
    Private Sub LstResults_SelectedIndexChanged(sender As Object, e As EventArgs) Handles LstResults.SelectedIndexChanged
        ' SelectedIndex is -1 after the list is cleared, and that case does nothing.
        If LstResults.SelectedIndex < 0 Then Return
        Dim ent = TryCast(LstResults.Items(LstResults.SelectedIndex), Entity)
        If ent IsNot Nothing AndAlso _mainForm IsNot Nothing Then
            ' The entity is remembered so the zoom buttons keep working on it even after focus
            ' leaves the list.
            _lastZoomedEntity = ent
            _mainForm.ZoomAndSelectTextEntity(ent)
        End If
    End Sub

    ''' <summary>
    ''' Form kapatılınca MainForm'a bildir.
    ''' </summary>
    Protected Overrides Sub OnFormClosed(e As FormClosedEventArgs)
        MyBase.OnFormClosed(e)
        If _mainForm IsNot Nothing Then
            ' The main form is told about the close only if this form was attached to it.
            _mainForm.OnBulDegistirFormuClosed()
        End If
    End Sub

    Protected Overrides Sub OnKeyDown(e As KeyEventArgs)
        ' ESC pencereyi kapatır.
        If e.KeyCode = Keys.Escape Then
            ' Escape closes the form and is marked handled so the base class does not process it
            ' further.
            Me.Close()
            e.Handled = True
            Return
        End If
        MyBase.OnKeyDown(e)
    End Sub

    ''' <summary>
    ''' ZoomIn/ZoomOut butonları: listeden seçilen son sonuç etrafında yakınlaştırır/uzaklaştırır.
    ''' </summary>
    Private Sub ZoomInButton_Click(sender As Object, e As EventArgs) Handles ZoomInButton.Click
        ' Zoom needs both an attached main form and an entity previously chosen from the list.
        If _mainForm Is Nothing OrElse _lastZoomedEntity Is Nothing Then
            LblStatus.Text = "Zoom için önce listeden bir sonuç seçin."
            Return
        End If
        _mainForm.ZoomAroundTextEntity(_lastZoomedEntity, 1.5F)
        LblStatus.Text = "Zoom: + (yaklaştırıldı)"
    End Sub

    Private Sub ZoomOutButton_Click(sender As Object, e As EventArgs) Handles ZoomOutButton.Click
        If _mainForm Is Nothing OrElse _lastZoomedEntity Is Nothing Then
            LblStatus.Text = "Zoom için önce listeden bir sonuç seçin."
            Return
        End If
        ' The zoom-out factor is the reciprocal of the zoom-in factor 1.5, about 0.667.
        _mainForm.ZoomAroundTextEntity(_lastZoomedEntity, 1.0F / 1.5F)
        LblStatus.Text = "Zoom: − (uzaklaştırıldı)"
    End Sub

End Class
