<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class DynamicInputForm
    Inherits Form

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
        Label1 = New Label()
        TxtKoorX = New TextBox()
        TxtKoorY = New TextBox()
        Labelim = New Label()
        txtL = New TextBox()
        Label2 = New Label()
        txtAci = New TextBox()
        Label3 = New Label()
        BtnDynamicSabitleme = New Button()
        SuspendLayout()
        ' 
        ' Label1
        ' 
        Label1.AutoSize = True
        Label1.Location = New Point(6, 10)
        Label1.Name = "Label1"
        Label1.Size = New Size(18, 20)
        Label1.TabIndex = 0
        Label1.Text = "X"
        ' 
        ' TxtKoorX
        ' 
        TxtKoorX.Location = New Point(29, 3)
        TxtKoorX.Margin = New Padding(3, 4, 3, 4)
        TxtKoorX.Name = "TxtKoorX"
        TxtKoorX.Size = New Size(57, 27)
        TxtKoorX.TabIndex = 1
        ' 
        ' TxtKoorY
        ' 
        TxtKoorY.Location = New Point(30, 35)
        TxtKoorY.Margin = New Padding(3, 4, 3, 4)
        TxtKoorY.Name = "TxtKoorY"
        TxtKoorY.Size = New Size(57, 27)
        TxtKoorY.TabIndex = 3
        ' 
        ' Labelim
        ' 
        Labelim.AutoSize = True
        Labelim.Location = New Point(7, 41)
        Labelim.Name = "Labelim"
        Labelim.Size = New Size(17, 20)
        Labelim.TabIndex = 2
        Labelim.Text = "Y"
        ' 
        ' txtL
        ' 
        txtL.Location = New Point(116, 35)
        txtL.Margin = New Padding(3, 4, 3, 4)
        txtL.Name = "txtL"
        txtL.Size = New Size(57, 27)
        txtL.TabIndex = 7
        ' 
        ' Label2
        ' 
        Label2.AutoSize = True
        Label2.Location = New Point(94, 41)
        Label2.Name = "Label2"
        Label2.Size = New Size(16, 20)
        Label2.TabIndex = 6
        Label2.Text = "L"
        ' 
        ' txtAci
        ' 
        txtAci.Location = New Point(115, 3)
        txtAci.Margin = New Padding(3, 4, 3, 4)
        txtAci.Name = "txtAci"
        txtAci.Size = New Size(57, 27)
        txtAci.TabIndex = 5
        ' 
        ' Label3
        ' 
        Label3.AutoSize = True
        Label3.Location = New Point(93, 10)
        Label3.Name = "Label3"
        Label3.Size = New Size(19, 20)
        Label3.TabIndex = 4
        Label3.Text = "A"
        ' 
        ' BtnDynamicSabitleme
        ' 
        BtnDynamicSabitleme.Cursor = Cursors.Hand
        BtnDynamicSabitleme.FlatStyle = FlatStyle.Flat
        BtnDynamicSabitleme.Location = New Point(7, 69)
        BtnDynamicSabitleme.Name = "BtnDynamicSabitleme"
        BtnDynamicSabitleme.Size = New Size(167, 36)
        BtnDynamicSabitleme.TabIndex = 8
        BtnDynamicSabitleme.TabStop = False
        BtnDynamicSabitleme.Text = "📌 Konumu Sabitle"
        BtnDynamicSabitleme.UseVisualStyleBackColor = False
        ' 
        ' DynamicInputForm
        ' 
        AutoScaleDimensions = New SizeF(8F, 20F)
        AutoScaleMode = AutoScaleMode.Font
        AutoSizeMode = AutoSizeMode.GrowAndShrink
        ClientSize = New Size(185, 110)
        Controls.Add(BtnDynamicSabitleme)
        Controls.Add(txtL)
        Controls.Add(Label2)
        Controls.Add(txtAci)
        Controls.Add(Label3)
        Controls.Add(TxtKoorY)
        Controls.Add(Labelim)
        Controls.Add(TxtKoorX)
        Controls.Add(Label1)
        FormBorderStyle = FormBorderStyle.FixedDialog
        Margin = New Padding(3, 4, 3, 4)
        Name = "DynamicInputForm"
        Text = "Özellik jalmelio"
        ResumeLayout(False)
        PerformLayout()
    End Sub
    Friend WithEvents Label1 As Label
    Friend WithEvents TxtKoorX As TextBox
    Friend WithEvents TxtKoorY As TextBox
    Friend WithEvents Labelim As Label
    Friend WithEvents txtL As TextBox
    Friend WithEvents Label2 As Label
    Friend WithEvents txtAci As TextBox
    Friend WithEvents Label3 As Label
    Friend WithEvents BtnDynamicSabitleme As Button
End Class
