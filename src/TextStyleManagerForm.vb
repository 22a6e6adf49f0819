''' <summary>
''' Lists the text styles held by the shared TextStyleManager instance and lets the user add, edit,
''' delete and activate them. Every change is applied straight to the manager and followed by
''' RefreshList, which rebuilds the list, reselects the active style by name and updates the buttons
''' and info label through OnSelectionChanged. Adding and editing both reuse TextSettingsForm for
''' font family, size, style and alignment, and adding then asks for a name. Read-only styles can be
''' selected and made active, but the edit and delete paths refuse them.
''' </summary>
Public Class TextStyleManagerForm

#Region "Kurucu"

    Public Sub New()
        InitializeComponent()
        ' The list is filled in the constructor, so it is already populated when the form is first
        ' shown.
        RefreshList()
    End Sub

#End Region

#Region "Load"

    Private Sub TextStyleManagerForm_Load(sender As Object, e As EventArgs) Handles MyBase.Load
    End Sub

#End Region

#Region "Liste"

    Private Sub RefreshList()
        LstStyles.BeginUpdate()
        LstStyles.Items.Clear()
        For Each style As TextStyle In TextStyleManager.Instance.Styles
            ' The items are the TextStyle objects themselves, so the handlers can cast
            ' SelectedItem straight back to TextStyle.
            LstStyles.Items.Add(style)
        Next
        LstStyles.EndUpdate()
        ' Aktif stili seç
        Dim active = TextStyleManager.Instance.ActiveStyle
        ' The active style is matched by Name, not by reference. If none matches, nothing is
        ' selected, because Items.Clear removed the earlier selection.
        If active IsNot Nothing Then
            For i As Integer = 0 To LstStyles.Items.Count - 1
                If DirectCast(LstStyles.Items(i), TextStyle).Name = active.Name Then
                    LstStyles.SelectedIndex = i
                    Exit For
                End If
            Next
        End If
        ' Setting SelectedIndex already raises SelectedIndexChanged. This explicit call covers the
        ' case where nothing was selected, so the buttons are disabled and the label is cleared.
        OnSelectionChanged(Nothing, EventArgs.Empty)
    End Sub

#End Region

#Region "Seçim"

    Private Sub LstStyles_SelectedIndexChanged(sender As Object, e As EventArgs) _
        Handles LstStyles.SelectedIndexChanged
        OnSelectionChanged(sender, e)
    End Sub

    Private Sub OnSelectionChanged(sender As Object, e As EventArgs)
        Dim style As TextStyle = TryCast(LstStyles.SelectedItem, TextStyle)
        If style Is Nothing Then
            BtnDuzenle.Enabled = False
            BtnSil.Enabled = False
            BtnAktifYap.Enabled = False
            LblInfo.Text = ""
        Else
            BtnDuzenle.Enabled = Not style.IsReadOnly
            BtnSil.Enabled = Not style.IsReadOnly
            ' With no active style, the left side is Nothing, which VB string comparison treats as
            ' an empty string, so the button is enabled for any named style.
            BtnAktifYap.Enabled = (TextStyleManager.Instance.ActiveStyle?.Name <> style.Name)
            Dim aktifMi = If(TextStyleManager.Instance.ActiveStyle?.Name = style.Name, "  ★ AKTİF", "")
            LblInfo.Text = $"{style.FontFamily}, {style.FontSize}pt, Yük: {style.TextHeight}m{aktifMi}"
        End If
    End Sub

#End Region

#Region "+ Yeni"

    Private Sub BtnYeni_Click(sender As Object, e As EventArgs) Handles BtnYeni.Click
        ' 1) Varsayılan isim oluştur
        Dim defaultName As String = "Yeni Stil"
        Dim counter As Integer = 1
        ' The loop tries "Yeni Stil", then "Yeni Stil 2", "Yeni Stil 3" and so on. If the first
        ' two names exist, it runs twice and ends at "Yeni Stil 3".
        While TextStyleManager.Instance.GetStyleByName(defaultName) IsNot Nothing
            counter += 1
            defaultName = $"Yeni Stil {counter}"
        End While
        ' 2) TextSettingsForm'u aç — aynı ayarlar formunu kullanıyoruz
        Dim newStyle As New TextStyle(defaultName, "Arial", 12.0F, FontStyle.Regular, 0.25F)
        ' The fifth constructor argument is passed as TextHeight in EditClicked. The settings form
        ' does not expose it, so a new style keeps 0.25.
        Using form As New WelveZa.TextSettingsForm()
            form.FontFamily = newStyle.FontFamily
            form.FontSize = newStyle.FontSize
            form.FontStyle = newStyle.FontStyle
            form.Alignment = newStyle.Alignment

            If form.ShowDialog(Me) = DialogResult.OK Then
                newStyle.FontFamily = form.FontFamily
                newStyle.FontSize = form.FontSize
                newStyle.FontStyle = form.FontStyle
                newStyle.Alignment = form.Alignment

                ' 3) Şimdi isim sor
                Dim styleName As String = AskStyleName(defaultName)
                ' When the name prompt is cancelled or left blank, the add is dropped silently and
                ' the font choices are lost.
                If String.IsNullOrWhiteSpace(styleName) Then Return

                ' The user may replace the generated name, so uniqueness is checked again on the
                ' trimmed name the style will be saved under.
                If TextStyleManager.Instance.GetStyleByName(styleName.Trim()) IsNot Nothing Then
                    MessageBox.Show("Bu isimde bir stil zaten var.", "Hata",
                                    MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    Return
                End If

                newStyle.Name = styleName.Trim()
                TextStyleManager.Instance.AddStyle(newStyle)
                RefreshList()

                ' RefreshList reselects only the active style, so this loop selects the newly
                ' added one instead.
                For i As Integer = 0 To LstStyles.Items.Count - 1
                    If DirectCast(LstStyles.Items(i), TextStyle).Name = newStyle.Name Then
                        LstStyles.SelectedIndex = i
                        Exit For
                    End If
                Next
            End If
        End Using
    End Sub

#End Region

#Region "Düzenle"

    Private Sub BtnDuzenle_Click(sender As Object, e As EventArgs) Handles BtnDuzenle.Click
        EditClicked(sender, e)
    End Sub

    Private Sub LstStyles_DoubleClick(sender As Object, e As EventArgs) Handles LstStyles.DoubleClick
        EditClicked(sender, e)
    End Sub

    Private Sub EditClicked(sender As Object, e As EventArgs)
        Dim style As TextStyle = TryCast(LstStyles.SelectedItem, TextStyle)
        ' This guard also covers the double-click path, which does not depend on the Edit button
        ' being enabled.
        If style Is Nothing OrElse style.IsReadOnly Then Return
        Using form As New WelveZa.TextSettingsForm()
            form.FontFamily = style.FontFamily
            form.FontSize = style.FontSize
            form.FontStyle = style.FontStyle
            form.Alignment = style.Alignment

            If form.ShowDialog(Me) = DialogResult.OK Then
                ' A fresh TextStyle is built instead of changing the selected one. Name,
                ' TextHeight and IsReadOnly are kept from the original, and only the font and
                ' alignment come from the form.
                Dim updated As New TextStyle(style.Name, form.FontFamily,
                                             form.FontSize, form.FontStyle, style.TextHeight) With {
                    .Alignment = form.Alignment,
                    .IsReadOnly = style.IsReadOnly
                }

                ' UpdateStyle is looked up by the original name. When it returns False, the list
                ' is not refreshed.
                If Not TextStyleManager.Instance.UpdateStyle(style.Name, updated) Then
                    MessageBox.Show("Güncelleme başarısız.", "Hata",
                                    MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    Return
                End If

                RefreshList()

            End If
        End Using
    End Sub

#End Region

#Region "Sil"

    Private Sub BtnSil_Click(sender As Object, e As EventArgs) Handles BtnSil.Click
        Dim style As TextStyle = TryCast(LstStyles.SelectedItem, TextStyle)
        ' The Delete button is already disabled for read-only styles, and this check enforces the
        ' same rule for the handler itself.
        If style Is Nothing OrElse style.IsReadOnly Then Return

        Dim result = MessageBox.Show(
                $"'{style.Name}' stili silinsin mi?", "Sil",
                MessageBoxButtons.YesNo, MessageBoxIcon.Question)

        If result = DialogResult.Yes Then
            TextStyleManager.Instance.RemoveStyle(style.Name)
            RefreshList()
        End If
    End Sub

#End Region

#Region "Aktif Yap"

    Private Sub BtnAktifYap_Click(sender As Object, e As EventArgs) Handles BtnAktifYap.Click
        Dim style As TextStyle = TryCast(LstStyles.SelectedItem, TextStyle)
        If style Is Nothing Then Return
        TextStyleManager.Instance.ActiveStyle = style
        RefreshList()
    End Sub

#End Region

#Region "Kapat"

    Private Sub BtnKapat_Click(sender As Object, e As EventArgs) Handles BtnKapat.Click
        ' OK is returned whatever happened, because every change was already applied to the
        ' manager.
        DialogResult = DialogResult.OK
        Close()
    End Sub

#End Region

#Region "Yardımcı — basit isim sorma"

    Private Function AskStyleName(defaultName As String) As String
        ' InputBox returns an empty string when cancelled, and the caller treats that as
        ' abandoning the new style.
        Return InputBox("Stil adı:", "Yeni Yazı Stili", defaultName)
    End Function

#End Region

End Class
