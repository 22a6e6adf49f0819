<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class BulDegistirFormu
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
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
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Dim resources As ComponentModel.ComponentResourceManager = New ComponentModel.ComponentResourceManager(GetType(BulDegistirFormu))
        LblFind = New Label()
        TxtFind = New TextBox()
        BtnFind = New Button()
        LblReplace = New Label()
        TxtReplace = New TextBox()
        BtnReplaceOne = New Button()
        ChkCase = New CheckBox()
        BtnReplaceAll = New Button()
        LstResults = New ListBox()
        LblStatus = New Label()
        BtnClose = New Button()
        ZoomInButton = New Button()
        ZoomOutButton = New Button()
        SuspendLayout()
        ' 
        ' LblFind
        ' 
        LblFind.AutoSize = True
        LblFind.Font = New Font("Segoe UI", 9F)
        LblFind.Location = New Point(10, 14)
        LblFind.Name = "LblFind"
        LblFind.Size = New Size(59, 15)
        LblFind.TabIndex = 0
        LblFind.Text = "Aranacak:"
        ' 
        ' TxtFind
        ' 
        TxtFind.Font = New Font("Segoe UI", 10F)
        TxtFind.Location = New Point(85, 10)
        TxtFind.Name = "TxtFind"
        TxtFind.Size = New Size(240, 25)
        TxtFind.TabIndex = 1
        ' 
        ' BtnFind
        ' 
        BtnFind.Font = New Font("Segoe UI", 9.5F, FontStyle.Bold)
        BtnFind.Location = New Point(332, 9)
        BtnFind.Name = "BtnFind"
        BtnFind.Size = New Size(96, 30)
        BtnFind.TabIndex = 2
        BtnFind.Text = "Bul"
        BtnFind.UseVisualStyleBackColor = True
        ' 
        ' LblReplace
        ' 
        LblReplace.AutoSize = True
        LblReplace.Font = New Font("Segoe UI", 9F)
        LblReplace.Location = New Point(10, 50)
        LblReplace.Name = "LblReplace"
        LblReplace.Size = New Size(32, 15)
        LblReplace.TabIndex = 3
        LblReplace.Text = "Yeni:"
        ' 
        ' TxtReplace
        ' 
        TxtReplace.Font = New Font("Segoe UI", 10F)
        TxtReplace.Location = New Point(85, 46)
        TxtReplace.Name = "TxtReplace"
        TxtReplace.Size = New Size(240, 25)
        TxtReplace.TabIndex = 4
        ' 
        ' BtnReplaceOne
        ' 
        BtnReplaceOne.Font = New Font("Segoe UI", 9.5F, FontStyle.Bold)
        BtnReplaceOne.ForeColor = Color.DarkGreen
        BtnReplaceOne.Location = New Point(332, 45)
        BtnReplaceOne.Name = "BtnReplaceOne"
        BtnReplaceOne.Size = New Size(96, 30)
        BtnReplaceOne.TabIndex = 5
        BtnReplaceOne.Text = "Değiştir"
        BtnReplaceOne.UseVisualStyleBackColor = True
        ' 
        ' ChkCase
        ' 
        ChkCase.AutoSize = True
        ChkCase.Font = New Font("Segoe UI", 9F)
        ChkCase.Location = New Point(10, 84)
        ChkCase.Name = "ChkCase"
        ChkCase.Size = New Size(159, 19)
        ChkCase.TabIndex = 6
        ChkCase.Text = "Büyük/küçük harf duyarlı"
        ChkCase.UseVisualStyleBackColor = True
        ' 
        ' BtnReplaceAll
        ' 
        BtnReplaceAll.BackColor = Color.FromArgb(CByte(255), CByte(245), CByte(225))
        BtnReplaceAll.Font = New Font("Segoe UI", 9.5F, FontStyle.Bold)
        BtnReplaceAll.ForeColor = Color.DarkOrange
        BtnReplaceAll.Location = New Point(286, 78)
        BtnReplaceAll.Name = "BtnReplaceAll"
        BtnReplaceAll.Size = New Size(142, 32)
        BtnReplaceAll.TabIndex = 7
        BtnReplaceAll.Text = "Tümünü Değiştir"
        BtnReplaceAll.UseVisualStyleBackColor = False
        ' 
        ' LstResults
        ' 
        LstResults.DrawMode = DrawMode.OwnerDrawFixed
        LstResults.Font = New Font("Consolas", 9F)
        LstResults.FormattingEnabled = True
        LstResults.IntegralHeight = False
        LstResults.ItemHeight = 22
        LstResults.Location = New Point(10, 118)
        LstResults.Name = "LstResults"
        LstResults.Size = New Size(418, 340)
        LstResults.TabIndex = 8
        ' 
        ' LblStatus
        ' 
        LblStatus.Font = New Font("Segoe UI", 8.5F)
        LblStatus.ForeColor = Color.DimGray
        LblStatus.Location = New Point(10, 466)
        LblStatus.Name = "LblStatus"
        LblStatus.Size = New Size(300, 80)
        LblStatus.TabIndex = 9
        LblStatus.Text = "Hazır."
        ' 
        ' BtnClose
        ' 
        BtnClose.Location = New Point(332, 480)
        BtnClose.Name = "BtnClose"
        BtnClose.Size = New Size(96, 34)
        BtnClose.TabIndex = 10
        BtnClose.Text = "Kapat"
        BtnClose.UseVisualStyleBackColor = True
        ' 
        ' ZoomInButton
        ' 
        ZoomInButton.BackgroundImage = CType(resources.GetObject("ZoomInButton.BackgroundImage"), Image)
        ZoomInButton.BackgroundImageLayout = ImageLayout.Stretch
        ZoomInButton.Location = New Point(241, 83)
        ZoomInButton.Margin = New Padding(2, 3, 2, 3)
        ZoomInButton.Name = "ZoomInButton"
        ZoomInButton.Size = New Size(23, 27)
        ZoomInButton.TabIndex = 11
        ZoomInButton.UseVisualStyleBackColor = True
        ' 
        ' ZoomOutButton
        ' 
        ZoomOutButton.BackgroundImage = CType(resources.GetObject("ZoomOutButton.BackgroundImage"), Image)
        ZoomOutButton.BackgroundImageLayout = ImageLayout.Stretch
        ZoomOutButton.Location = New Point(214, 83)
        ZoomOutButton.Margin = New Padding(2, 3, 2, 3)
        ZoomOutButton.Name = "ZoomOutButton"
        ZoomOutButton.Size = New Size(23, 27)
        ZoomOutButton.TabIndex = 12
        ZoomOutButton.UseVisualStyleBackColor = True
        ' 
        ' BulDegistirFormu
        ' 
        ClientSize = New Size(440, 560)
        Controls.Add(ZoomOutButton)
        Controls.Add(ZoomInButton)
        Controls.Add(LblFind)
        Controls.Add(TxtFind)
        Controls.Add(BtnFind)
        Controls.Add(LblReplace)
        Controls.Add(TxtReplace)
        Controls.Add(BtnReplaceOne)
        Controls.Add(ChkCase)
        Controls.Add(BtnReplaceAll)
        Controls.Add(LstResults)
        Controls.Add(LblStatus)
        Controls.Add(BtnClose)
        FormBorderStyle = FormBorderStyle.FixedToolWindow
        KeyPreview = True
        MaximizeBox = False
        MinimizeBox = False
        Name = "BulDegistirFormu"
        ShowInTaskbar = False
        StartPosition = FormStartPosition.Manual
        Text = "Bul ve Değiştir"
        ResumeLayout(False)
        PerformLayout()
    End Sub
    Friend WithEvents LblFind As System.Windows.Forms.Label
    Friend WithEvents TxtFind As System.Windows.Forms.TextBox
    Friend WithEvents BtnFind As System.Windows.Forms.Button
    Friend WithEvents LblReplace As System.Windows.Forms.Label
    Friend WithEvents TxtReplace As System.Windows.Forms.TextBox
    Friend WithEvents BtnReplaceOne As System.Windows.Forms.Button
    Friend WithEvents ChkCase As System.Windows.Forms.CheckBox
    Friend WithEvents BtnReplaceAll As System.Windows.Forms.Button
    Friend WithEvents LstResults As System.Windows.Forms.ListBox
    Friend WithEvents LblStatus As System.Windows.Forms.Label
    Friend WithEvents BtnClose As System.Windows.Forms.Button
    Friend WithEvents ZoomInButton As Button
    Friend WithEvents ZoomOutButton As Button
End Class
