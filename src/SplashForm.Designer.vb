<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class SplashForm
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        LblTitle = New Label()
        LblVersion = New Label()
        SuspendLayout()
        ' 
        ' LblTitle
        ' 
        LblTitle.Font = New Font("Segoe UI", 24.0F, FontStyle.Bold)
        LblTitle.ForeColor = Color.White
        LblTitle.Location = New Point(20, 40)
        LblTitle.Name = "LblTitle"
        LblTitle.Size = New Size(360, 50)
        LblTitle.Text = "WelveZa"
        LblTitle.TextAlign = ContentAlignment.MiddleCenter
        ' 
        ' LblVersion
        ' 
        LblVersion.Font = New Font("Segoe UI", 10.0F)
        LblVersion.ForeColor = Color.Gainsboro
        LblVersion.Location = New Point(20, 100)
        LblVersion.Name = "LblVersion"
        LblVersion.Size = New Size(360, 24)
        LblVersion.TextAlign = ContentAlignment.MiddleCenter
        ' 
        ' SplashForm
        ' 
        AutoScaleMode = AutoScaleMode.None
        BackColor = Color.FromArgb(40, 44, 52)
        ClientSize = New Size(400, 170)
        Controls.Add(LblTitle)
        Controls.Add(LblVersion)
        FormBorderStyle = FormBorderStyle.None
        Name = "SplashForm"
        ShowInTaskbar = False
        StartPosition = FormStartPosition.CenterScreen
        Text = "WelveZa"
        ResumeLayout(False)
    End Sub

    Friend WithEvents LblTitle As Label
    Friend WithEvents LblVersion As Label
End Class
