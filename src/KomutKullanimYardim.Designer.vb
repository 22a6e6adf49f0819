<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class KomutKullanimYardim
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

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(KomutKullanimYardim))
        Panel1 = New Panel()
        Panel2 = New Panel()
        Button1 = New Button()
        Panel3 = New Panel()
        Panel4 = New Panel()
        RichTextBox1 = New RichTextBox()
        Panel2.SuspendLayout()
        SuspendLayout()
        ' 
        ' Panel1
        ' 
        Panel1.BackColor = SystemColors.ActiveCaption
        Panel1.Dock = DockStyle.Top
        Panel1.Location = New Point(0, 0)
        Panel1.Margin = New Padding(3, 2, 3, 2)
        Panel1.Name = "Panel1"
        Panel1.Size = New Size(700, 20)
        Panel1.TabIndex = 0
        ' 
        ' Panel2
        ' 
        Panel2.BackColor = SystemColors.ActiveCaption
        Panel2.Controls.Add(Button1)
        Panel2.Dock = DockStyle.Bottom
        Panel2.Location = New Point(0, 306)
        Panel2.Margin = New Padding(3, 2, 3, 2)
        Panel2.Name = "Panel2"
        Panel2.Size = New Size(700, 32)
        Panel2.TabIndex = 1
        ' 
        ' Button1
        ' 
        Button1.Location = New Point(300, 0)
        Button1.Margin = New Padding(3, 2, 3, 2)
        Button1.Name = "Button1"
        Button1.Size = New Size(82, 30)
        Button1.TabIndex = 2
        Button1.Text = "Tamam"
        Button1.UseVisualStyleBackColor = True
        ' 
        ' Panel3
        ' 
        Panel3.BackColor = SystemColors.ActiveCaption
        Panel3.Dock = DockStyle.Left
        Panel3.Location = New Point(0, 20)
        Panel3.Name = "Panel3"
        Panel3.Size = New Size(20, 286)
        Panel3.TabIndex = 3
        ' 
        ' Panel4
        ' 
        Panel4.BackColor = SystemColors.ActiveCaption
        Panel4.Dock = DockStyle.Right
        Panel4.Location = New Point(680, 20)
        Panel4.Name = "Panel4"
        Panel4.Size = New Size(20, 286)
        Panel4.TabIndex = 4
        ' 
        ' RichTextBox1
        ' 
        RichTextBox1.Dock = DockStyle.Fill
        RichTextBox1.Font = New Font("Segoe UI", 10F, FontStyle.Regular, GraphicsUnit.Point, CByte(162))
        RichTextBox1.ImeMode = ImeMode.NoControl
        RichTextBox1.Location = New Point(20, 20)
        RichTextBox1.Margin = New Padding(10)
        RichTextBox1.Name = "RichTextBox1"
        RichTextBox1.ReadOnly = True
        RichTextBox1.ScrollBars = RichTextBoxScrollBars.ForcedVertical
        RichTextBox1.Size = New Size(660, 286)
        RichTextBox1.TabIndex = 5
        RichTextBox1.Text = resources.GetString("RichTextBox1.Text")
        ' 
        ' KomutKullanimYardim
        ' 
        AutoScaleDimensions = New SizeF(7F, 15F)
        AutoScaleMode = AutoScaleMode.Font
        ClientSize = New Size(700, 338)
        Controls.Add(RichTextBox1)
        Controls.Add(Panel4)
        Controls.Add(Panel3)
        Controls.Add(Panel2)
        Controls.Add(Panel1)
        Icon = CType(resources.GetObject("$this.Icon"), Icon)
        Margin = New Padding(3, 2, 3, 2)
        Name = "KomutKullanimYardim"
        Text = "Komut Kullanim Yardim"
        Panel2.ResumeLayout(False)
        ResumeLayout(False)
    End Sub
    Friend WithEvents Panel1 As Panel
    Friend WithEvents Panel2 As Panel
    Friend WithEvents Button1 As Button
    Friend WithEvents Panel3 As Panel
    Friend WithEvents Panel4 As Panel
    Friend WithEvents RichTextBox1 As RichTextBox
End Class
