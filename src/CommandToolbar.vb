''' <summary>
''' A 30-pixel strip docked to the top holds a command text box and a row of six labelled buttons.
''' All seven controls are public and declared WithEvents, so the form that hosts the toolbar can
''' handle their events directly.
''' </summary>
Public Class CommandToolbar
    Inherits Panel

    Public WithEvents TxtCommand As New TextBox
    Public WithEvents BtnLine As New Button
    Public WithEvents BtnCircle As New Button
    Public WithEvents BtnPolyline As New Button
    Public WithEvents BtnMove As New Button
    Public WithEvents BtnRotate As New Button
    Public WithEvents BtnText As New Button

    Public Sub New()
        Me.Dock = DockStyle.Top
        Me.Height = 30
        Me.BackColor = Color.LightGray

        ' Command TextBox
        TxtCommand.Width = 300
        TxtCommand.Location = New Point(0, 3)
        Me.Controls.Add(TxtCommand)

        ' Toolbar Buttons
        Dim x As Integer = 310
        ' The buttons start 10 pixels after the 300-wide text box and are 60 wide with a 5-pixel
        ' gap. The sixth button therefore starts at 310 + 5×65 = 635 and ends at 695.
        For Each btn As Button In {BtnLine, BtnCircle, BtnPolyline, BtnMove, BtnRotate, BtnText}
            btn.Width = 60
            btn.Height = 24
            btn.Location = New Point(x, 3)
            Me.Controls.Add(btn)
            x += 65
        Next

        BtnLine.Text = "Line"
        BtnCircle.Text = "Circle"
        BtnPolyline.Text = "Polyline"
        BtnMove.Text = "Move"
        BtnRotate.Text = "Rotate"
        BtnText.Text = "Text"
    End Sub

End Class
