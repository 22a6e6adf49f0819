''' <summary>
''' A modal form that edits a layer's name, color, line weight and line type through public
''' properties. Each constructor sets those properties, from defaults or from an existing Layer, and
''' then calls UpdateControls to copy them into the controls. Picking a color writes LayerColor at
''' once. The OK button validates the name, copies the name, thickness and line type back, and
''' closes with DialogResult.OK, so callers should read the properties only after an OK result.
''' </summary>
Public Class LayerDialog
#Region "Public Properties"
    Public Property LayerName As String = ""
    Public Property LayerColor As Color = Color.Black
    Public Property LayerThickness As Single = 0.25F
    Public Property LineType As String = "Solid"
#End Region

#Region "Constructors"
    ''' <summary>
    ''' The order matters: index 1 must be "Solid", because UpdateControls falls back to that index.
    ''' </summary>
    Private Shared ReadOnly LineTypeChoices As String() = {"ByLayer", "Solid", "Dash", "Dot", "DashDot", "DashDotDot"}

    Public Sub New()
        InitializeComponent()

        cmbLineType.Items.AddRange(LineTypeChoices)
        ' Random.Next excludes its upper bound, so the suffix runs from 1 to 999, for example
        ' "Katman42".
        LayerName = "Katman" & New Random().Next(1, 1000).ToString()

        UpdateControls()
    End Sub

    Public Sub New(existingLayer As Layer)
        InitializeComponent()

        cmbLineType.Items.AddRange(LineTypeChoices)

        ' With Nothing, the property defaults stay in place.
        If existingLayer IsNot Nothing Then
            LayerName = existingLayer.Name
            LayerColor = existingLayer.Color
            LayerThickness = existingLayer.LineWeight
            LineType = existingLayer.LineType
        End If

        UpdateControls()
    End Sub
#End Region

#Region "Kontrol Kurulumu"
    Private Sub UpdateControls()
        txtName.Text = LayerName
        btnColor.BackColor = LayerColor
        pnlColorPreview.BackColor = LayerColor

        ' Clamps the thickness into the control's range, because setting Value outside
        ' Minimum..Maximum throws.
        Dim numValue = Math.Max(
            Convert.ToDouble(numThickness.Minimum),
            Math.Min(Convert.ToDouble(numThickness.Maximum), CDbl(LayerThickness)))

        numThickness.Value = CDec(numValue)

        Dim normalizedLineType = NormalizeLineType(LineType)
        Dim index As Integer = Array.IndexOf(LineTypeChoices, normalizedLineType)
        ' A name not in the list, such as "Hidden", comes back unchanged from NormalizeLineType,
        ' gives index -1 and shows as Solid.
        cmbLineType.SelectedIndex = If(index >= 0, index, 1)
    End Sub

    ''' <summary>
    ''' Maps aliases to list entries without regard to case or padding, so " DASHED " becomes
    ''' "Dash". Unknown names are returned untrimmed.
    ''' </summary>
    Private Function NormalizeLineType(name As String) As String
        If String.IsNullOrWhiteSpace(name) Then Return "Solid"

        Dim lower = name.Trim().ToLowerInvariant()
        Select Case lower
            Case "continuous", "solid" : Return "Solid"
            Case "bylayer" : Return "ByLayer"
            Case "dashed", "dash" : Return "Dash"
            Case "dotted", "dot" : Return "Dot"
            Case "dashdot" : Return "DashDot"
            Case "dashdotdot" : Return "DashDotDot"
            Case Else : Return name
        End Select
    End Function
#End Region

#Region "Event Handlers"
    Private Sub BtnColor_Click(sender As Object, e As EventArgs) Handles btnColor.Click
        Using colorDlg As New ColorDialog()
            colorDlg.Color = LayerColor
            colorDlg.FullOpen = True

            If colorDlg.ShowDialog(Me) = DialogResult.OK Then
                LayerColor = colorDlg.Color
                btnColor.BackColor = colorDlg.Color
                pnlColorPreview.BackColor = colorDlg.Color
            End If
        End Using
    End Sub


    Private Sub BtnOk_Click(sender As Object, e As EventArgs) Handles btnOk.Click
        Dim name = If(txtName.Text, "").Trim()

        If String.IsNullOrEmpty(name) Then
            MessageBox.Show("Katman adı boş olamaz. Lütfen bir isim girin.",
                          "Uyarı", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            txtName.Focus()
            Return
        End If

        LayerName = name
        LayerThickness = Convert.ToSingle(numThickness.Value)
        ' With no selection, the previous LineType is kept.
        If cmbLineType.SelectedItem IsNot Nothing Then
            LineType = cmbLineType.SelectedItem.ToString()
        End If

        DialogResult = DialogResult.OK
        Close()
    End Sub
#End Region
End Class
