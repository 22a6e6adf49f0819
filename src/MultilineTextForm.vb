''' <summary>
''' Modal dialog for editing a text entity's content, font family, text height and alignment. The
''' caller fills the public properties before showing it, `OnLoad` copies them into the controls,
''' and OK copies the controls back and closes with `DialogResult.OK`. Cancel closes without
''' touching the properties. The font list is filled in the constructor so `OnLoad` can check the
''' incoming family against it. Alignment travels as a combo index from 0 to 9, so both `Select
''' Case` blocks must match the order of the `cmbAlign` items.
''' </summary>
Public Class MultilineTextForm

    Public Property TextValue As String = ""
    Public Property FontFamily As String = "Arial"
    Public Property FontSize As Single = 12.0F
    Public Property TextHeight As Single = 0.12F
    Public Property Alignment As TextEntity.TextAlignment = TextEntity.TextAlignment.MiddleLeft

    Public Sub New()
        InitializeComponent()
        LoadSystemFonts()
    End Sub

    ''' <summary>
    ''' Lists installed families through a `Graphics` made from this form, sorted by name.
    ''' `BeginUpdate`/`EndUpdate` stop the combo redrawing on each add. If anything throws, the
    ''' combo may stay empty and `OnLoad` selects no font.
    ''' </summary>
    Private Sub LoadSystemFonts()
        Try
            Using g As Graphics = Me.CreateGraphics()
                Dim fontNames As New List(Of String)
                Dim fontFamilies As Drawing.FontFamily() = Drawing.FontFamily.GetFamilies(g)

                For Each ff As Drawing.FontFamily In fontFamilies
                    fontNames.Add(ff.Name)
                Next

                fontNames.Sort()
                cmbFont.BeginUpdate()
                cmbFont.Items.Clear()
                For Each name As String In fontNames
                    cmbFont.Items.Add(name)
                Next
                cmbFont.EndUpdate()
            End Using
        Catch
            ' Font yükleme hatası — sessizce devam et
        End Try
    End Sub

    Protected Overrides Sub OnLoad(e As EventArgs)
        MyBase.OnLoad(e)

        txtContent.Text = TextValue

        ' An unknown or empty family falls back to "Arial", and only when the list has items.
        If Not String.IsNullOrEmpty(FontFamily) AndAlso
           cmbFont.Items.Contains(FontFamily) Then
            cmbFont.SelectedItem = FontFamily
        ElseIf cmbFont.Items.Count > 0 Then
            cmbFont.SelectedItem = "Arial"
        End If

        Try
            ' Forces the stored height to at least 0.01 and then into the numeric control's range;
            ' for example, 0 becomes 0.01 and is raised to `Minimum` if that is higher. `NaN` or
            ' infinity make `CDec` throw, and the catch uses `Minimum` instead.
            Dim heightVal As Decimal = CDec(Math.Max(0.01F, TextHeight))
            If heightVal < numHeight.Minimum Then heightVal = numHeight.Minimum
            If heightVal > numHeight.Maximum Then heightVal = numHeight.Maximum
            numHeight.Value = heightVal
        Catch
            numHeight.Value = numHeight.Minimum
        End Try

        ' Any value outside the nine named cases shows as index 4 (`MiddleCenter`).
        Select Case Alignment
            Case TextEntity.TextAlignment.TopLeft : cmbAlign.SelectedIndex = 0
            Case TextEntity.TextAlignment.TopCenter : cmbAlign.SelectedIndex = 1
            Case TextEntity.TextAlignment.TopRight : cmbAlign.SelectedIndex = 2
            Case TextEntity.TextAlignment.MiddleLeft : cmbAlign.SelectedIndex = 3
            Case TextEntity.TextAlignment.MiddleCenter : cmbAlign.SelectedIndex = 4
            Case TextEntity.TextAlignment.MiddleRight : cmbAlign.SelectedIndex = 5
            Case TextEntity.TextAlignment.BottomLeft : cmbAlign.SelectedIndex = 6
            Case TextEntity.TextAlignment.BottomCenter : cmbAlign.SelectedIndex = 7
            Case TextEntity.TextAlignment.BottomRight : cmbAlign.SelectedIndex = 8
            Case Else : cmbAlign.SelectedIndex = 4
        End Select

        ' Focuses the text box with the caret after the last character, so typing appends.
        txtContent.Select()
        txtContent.SelectionStart = txtContent.Text.Length
    End Sub

    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        TextValue = txtContent.Text

        ' With no font selected, the previous `FontFamily` is kept.
        If cmbFont.SelectedItem IsNot Nothing Then
            FontFamily = cmbFont.SelectedItem.ToString()
        End If

        TextHeight = Convert.ToSingle(numHeight.Value)

        ' If nothing is selected (index -1), `Alignment` keeps its previous value.
        Select Case cmbAlign.SelectedIndex
            Case 0 : Alignment = TextEntity.TextAlignment.TopLeft
            Case 1 : Alignment = TextEntity.TextAlignment.TopCenter
            Case 2 : Alignment = TextEntity.TextAlignment.TopRight
            Case 3 : Alignment = TextEntity.TextAlignment.MiddleLeft
            Case 4 : Alignment = TextEntity.TextAlignment.MiddleCenter
            Case 5 : Alignment = TextEntity.TextAlignment.MiddleRight
            Case 6 : Alignment = TextEntity.TextAlignment.BottomLeft
            Case 7 : Alignment = TextEntity.TextAlignment.BottomCenter
            Case 8 : Alignment = TextEntity.TextAlignment.BottomRight
        End Select

        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        Me.DialogResult = DialogResult.Cancel
        Me.Close()
    End Sub

    ''' <summary>
    ''' Plain Enter still inserts a line break, while Ctrl+Enter accepts. `SuppressKeyPress` keeps
    ''' the key from also reaching the text box.
    ''' </summary>
    Private Sub txtContent_KeyDown(sender As Object, e As KeyEventArgs) Handles txtContent.KeyDown
        If e.Control AndAlso e.KeyCode = Keys.Enter Then
            btnOK_Click(sender, e)
            e.Handled = True
            e.SuppressKeyPress = True
        ElseIf e.KeyCode = Keys.Escape Then
            btnCancel_Click(sender, e)
            e.Handled = True
            e.SuppressKeyPress = True
        End If
    End Sub

End Class
