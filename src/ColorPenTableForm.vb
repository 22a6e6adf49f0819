' Dialog for editing a table that maps colors to pen widths in millimetres. The caller sets
' PenTable before showing the form, and the Load handler fills the grid from it in ARGB order.
' Add/Update and Remove change PenTable directly and then rebuild the grid, so Cancel does not
' undo them. OK builds a fresh dictionary from the grid's width cells and replaces PenTable with
' it only if at least one row is valid.
Imports System.Windows.Forms

''' <summary>
''' Renk-Kalem Tablosu formu.
''' </summary>
Public Class ColorPenTableForm
    Inherits Form

    ''' <summary>
    ''' Keys are colors and values are widths in mm. It starts as an empty dictionary, and LoadTable
    ''' tolerates Nothing.
    ''' </summary>
    Public Property PenTable As New Dictionary(Of Color, Single)

    Private dgv As DataGridView
    Private btnOK As Button
    Private btnCancel As Button
    Private btnAdd As Button
    Private btnRemove As Button
    Private cboNewColor As ComboBox
    Private txtNewWeight As TextBox

    Public Sub New()
        Me.Text = "Renk-Kalem Tablosu"
        Me.Size = New Size(460, 560)
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Font = New System.Drawing.Font("Segoe UI", 9)

        ' DataGridView
        dgv = New DataGridView With {
            .Location = New Point(12, 12),
            .Size = New Size(420, 400),
            .AllowUserToAddRows = False,
            .AllowUserToDeleteRows = False,
            .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill,
            .RowHeadersVisible = False,
            .SelectionMode = DataGridViewSelectionMode.FullRowSelect,
            .MultiSelect = False
        }
        dgv.Columns.Add(New DataGridViewTextBoxColumn With {.HeaderText = "Renk", .ReadOnly = True, .Width = 200})
        ' This width column is the only editable one. Edits here reach PenTable only when
        ' btnOK_Click reads cell index 1.
        dgv.Columns.Add(New DataGridViewTextBoxColumn With {.HeaderText = "Kalınlık (mm)"})
        Me.Controls.Add(dgv)

        ' Yeni satır ekleme alanı
        Me.Controls.Add(New Label With {.Text = "Yeni renk:", .Location = New Point(12, 425), .AutoSize = True})
        cboNewColor = New ComboBox With {.Location = New Point(90, 422), .Size = New Size(150, 25), .DropDownStyle = ComboBoxStyle.DropDownList}
        ' The list offers only named, non-system colors. Their names go back through
        ' Color.FromName in btnAdd_Click; for example, "Red" becomes Color.FromName("Red").
        For Each knownColorValue As KnownColor In [Enum].GetValues(GetType(KnownColor))
            Dim c = Color.FromKnownColor(knownColorValue)
            If Not c.IsSystemColor Then cboNewColor.Items.Add(c.Name)
        Next
        If cboNewColor.Items.Count > 0 Then cboNewColor.SelectedIndex = 0
        Me.Controls.Add(cboNewColor)

        Me.Controls.Add(New Label With {.Text = "mm:", .Location = New Point(250, 425), .AutoSize = True})
        ' The default width is shown as 0.25 with two decimals in the current culture, which
        ' matches the culture Single.TryParse uses when it is read back.
        txtNewWeight = New TextBox With {.Location = New Point(285, 422), .Size = New Size(60, 25), .Text = (0.25F).ToString("F2")}
        Me.Controls.Add(txtNewWeight)

        btnAdd = New Button With {.Text = "Ekle/Güncelle", .Location = New Point(350, 420), .Size = New Size(82, 28)}
        AddHandler btnAdd.Click, AddressOf btnAdd_Click
        Me.Controls.Add(btnAdd)

        btnRemove = New Button With {.Text = "Seçileni Sil", .Location = New Point(12, 456), .Size = New Size(100, 28)}
        AddHandler btnRemove.Click, AddressOf btnRemove_Click
        Me.Controls.Add(btnRemove)

        ' Butonlar - QCAD tarzı: İptal solda, Tamam sağda
        btnCancel = New Button With {.Text = "İptal", .Location = New Point(255, 488), .Size = New Size(85, 30), .DialogResult = DialogResult.Cancel}
        btnOK = New Button With {.Text = "Tamam", .Location = New Point(347, 488), .Size = New Size(85, 30), .DialogResult = DialogResult.OK}
        AddHandler btnOK.Click, AddressOf btnOK_Click
        Me.Controls.Add(btnCancel)
        Me.Controls.Add(btnOK)
        ' Enter runs btnOK_Click first; the form then closes because btnOK carries
        ' DialogResult.OK.
        Me.AcceptButton = btnOK
        Me.CancelButton = btnCancel
    End Sub

    ' The grid is filled once the caller has set PenTable.
    Private Sub ColorPenTableForm_Load(sender As Object, e As EventArgs) Handles Me.Load
        LoadTable()
    End Sub

    Private Sub LoadTable()
        dgv.Rows.Clear()
        If PenTable Is Nothing Then Exit Sub
        ' Sorting by the signed ARGB value gives a stable order. For opaque colors it orders by
        ' RGB: Black (-16777216) comes before White (-1).
        For Each kvp In PenTable.OrderBy(Function(k) k.Key.ToArgb())
            Dim idx = dgv.Rows.Add(kvp.Key.Name, kvp.Value.ToString("F2"))
            Dim row = dgv.Rows(idx)
            row.DefaultCellStyle.BackColor = kvp.Key
            ' Parlaklığa göre beyaz/siyah yazı
            Dim brightness = kvp.Key.R * 0.299 + kvp.Key.G * 0.587 + kvp.Key.B * 0.114
            row.DefaultCellStyle.ForeColor = If(brightness > 128, Color.Black, Color.White)
            ' The Color itself is kept in Tag, because column 0 shows only the name. Remove and OK
            ' both read the key from here.
            row.Tag = kvp.Key
        Next
    End Sub

    Private Sub btnAdd_Click(sender As Object, e As EventArgs)
        If cboNewColor.SelectedItem Is Nothing Then Exit Sub
        Dim weight As Single
        ' Non-numeric, zero and negative widths are rejected before PenTable is touched.
        If Not Single.TryParse(txtNewWeight.Text, weight) OrElse weight <= 0 Then
            MessageBox.Show("Geçerli bir kalınlık (mm) girin.", "Uyarı", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If
        Dim newColor = Color.FromName(cboNewColor.SelectedItem.ToString())
        ' The indexer adds a new key or overwrites an existing one. A key built from the same RGB
        ' by Color.FromArgb is still a different Color and would not be matched.
        PenTable(newColor) = weight
        ' Rebuilding the grid from PenTable discards any width edits typed into the grid but not
        ' yet applied with OK.
        LoadTable()
    End Sub

    Private Sub btnRemove_Click(sender As Object, e As EventArgs)
        If dgv.SelectedRows.Count = 0 Then Exit Sub
        Dim row = dgv.SelectedRows(0)
        If row.Tag IsNot Nothing AndAlso TypeOf row.Tag Is Color Then
            ' PenTable changes immediately, and the reload also drops any pending grid edits.
            PenTable.Remove(CType(row.Tag, Color))
            LoadTable()
        End If
    End Sub

    Private Sub btnOK_Click(sender As Object, e As EventArgs)
        ' Grid'deki değerleri PenTable'a yaz
        Dim newTable As New Dictionary(Of Color, Single)
        ' Rows whose width cell is empty, non-numeric or not above zero are silently left out of
        ' the new table.
        For Each row As DataGridViewRow In dgv.Rows
            If row.Tag Is Nothing OrElse Not TypeOf row.Tag Is Color Then Continue For
            Dim rowColor As Color = CType(row.Tag, Color)
            Dim weight As Single
            If Single.TryParse(Convert.ToString(row.Cells(1).Value), weight) AndAlso weight > 0 Then
                newTable(rowColor) = weight
            End If
        Next
        ' If no row survives, PenTable is left as it is rather than replaced by an empty
        ' dictionary.
        If newTable.Count > 0 Then PenTable = newTable
    End Sub
End Class
