''' <summary>
''' Shows a string in a text box for editing and returns the result through EditedText, with the OK
''' or Cancel button setting DialogResult so callers know whether to use it.
''' </summary>
Public Class TextEditForm

    Sub New()
        InitializeComponent()
    End Sub

    Public Sub New(textContent As String)
        ' Runs InitializeComponent first so TextBoxContent exists before its text is set.
        Me.New()
        TextBoxContent.Text = textContent
    End Sub

    Public ReadOnly Property EditedText As String
        Get
            Return TextBoxContent.Text
        End Get
    End Property

    Private Sub ButtonOK_Click(sender As Object, e As EventArgs) Handles ButtonOK.Click
        DialogResult = DialogResult.OK
        Close()
    End Sub

    Private Sub ButtonCancel_Click(sender As Object, e As EventArgs) Handles ButtonCancel.Click
        DialogResult = DialogResult.Cancel
        Close()
    End Sub

    Private Sub TextEditForm_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Selecting everything lets the user's first keystroke replace the initial text.
        TextBoxContent.SelectAll()
        TextBoxContent.Focus()
    End Sub
End Class
