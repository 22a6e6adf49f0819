<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class AboutForm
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(AboutForm))
        PicIcon = New PictureBox()
        LblTitle = New Label()
        LblVersion = New Label()
        LblDesc = New Label()
        Sep = New Label()
        LblDeveloperKey = New Label()
        LblDeveloperVal = New Label()
        LblEmailKey = New Label()
        LnkEmail = New LinkLabel()
        LblWebKey = New Label()
        LnkWeb = New LinkLabel()
        LblLicenseKey = New Label()
        LblLicenseVal = New Label()
        LblOwnerKey = New Label()
        LblOwnerVal = New Label()
        LblFrameworkKey = New Label()
        LblFrameworkVal = New Label()
        LblCopyright = New Label()
        BtnClose = New Button()
        LblBuild = New Label()
        LblFrameworkBottom = New Label()
        CType(PicIcon, ComponentModel.ISupportInitialize).BeginInit()
        SuspendLayout()
        ' 
        ' PicIcon
        ' 
        PicIcon.BackColor = Color.Transparent
        PicIcon.BackgroundImage = CType(resources.GetObject("PicIcon.BackgroundImage"), Image)
        PicIcon.BackgroundImageLayout = ImageLayout.Stretch
        PicIcon.Location = New Point(46, 11)
        PicIcon.Margin = New Padding(3, 2, 3, 2)
        PicIcon.Name = "PicIcon"
        PicIcon.Size = New Size(130, 72)
        PicIcon.SizeMode = PictureBoxSizeMode.Zoom
        PicIcon.TabIndex = 0
        PicIcon.TabStop = False
        ' 
        ' LblTitle
        ' 
        LblTitle.AutoSize = True
        LblTitle.Font = New Font("Segoe UI", 30F, FontStyle.Bold)
        LblTitle.ForeColor = Color.FromArgb(CByte(0), CByte(120), CByte(215))
        LblTitle.Location = New Point(179, 14)
        LblTitle.Name = "LblTitle"
        LblTitle.Size = New Size(171, 54)
        LblTitle.TabIndex = 1
        LblTitle.Text = "WelveZa"
        ' 
        ' LblVersion
        ' 
        LblVersion.AutoSize = True
        LblVersion.Font = New Font("Segoe UI", 9F, FontStyle.Italic)
        LblVersion.ForeColor = Color.Gray
        LblVersion.Location = New Point(189, 60)
        LblVersion.Name = "LblVersion"
        LblVersion.Size = New Size(55, 15)
        LblVersion.TabIndex = 2
        LblVersion.Text = "Ver. 1.0.0"
        ' 
        ' LblDesc
        ' 
        LblDesc.Font = New Font("Segoe UI", 9F)
        LblDesc.ForeColor = Color.FromArgb(CByte(60), CByte(60), CByte(60))
        LblDesc.Location = New Point(18, 90)
        LblDesc.Name = "LblDesc"
        LblDesc.Size = New Size(385, 45)
        LblDesc.TabIndex = 3
        LblDesc.Text = "AutoCAD benzeri 2D CAD uygulaması" & vbCrLf & "Çizim, düzenleme, DXF içe/dışa aktarma, yazdırma" & vbCrLf & "ve blok yönetimi özelliklerini içerir."
        LblDesc.TextAlign = ContentAlignment.MiddleCenter
        ' 
        ' Sep
        ' 
        Sep.BorderStyle = BorderStyle.Fixed3D
        Sep.Location = New Point(26, 142)
        Sep.Name = "Sep"
        Sep.Size = New Size(368, 2)
        Sep.TabIndex = 4
        ' 
        ' LblDeveloperKey
        ' 
        LblDeveloperKey.Font = New Font("Segoe UI", 9F, FontStyle.Bold)
        LblDeveloperKey.ForeColor = Color.FromArgb(CByte(60), CByte(60), CByte(60))
        LblDeveloperKey.Location = New Point(18, 154)
        LblDeveloperKey.Name = "LblDeveloperKey"
        LblDeveloperKey.Size = New Size(96, 15)
        LblDeveloperKey.TabIndex = 5
        LblDeveloperKey.Text = "Geliştirici:"
        LblDeveloperKey.TextAlign = ContentAlignment.MiddleRight
        ' 
        ' LblDeveloperVal
        ' 
        LblDeveloperVal.Font = New Font("Segoe UI", 9F)
        LblDeveloperVal.Location = New Point(118, 154)
        LblDeveloperVal.Name = "LblDeveloperVal"
        LblDeveloperVal.Size = New Size(280, 15)
        LblDeveloperVal.TabIndex = 6
        LblDeveloperVal.Text = "ÖRNEK STÜDYO"
        LblDeveloperVal.TextAlign = ContentAlignment.MiddleLeft
        ' 
        ' LblEmailKey
        ' 
        LblEmailKey.Font = New Font("Segoe UI", 9F, FontStyle.Bold)
        LblEmailKey.ForeColor = Color.FromArgb(CByte(60), CByte(60), CByte(60))
        LblEmailKey.Location = New Point(18, 172)
        LblEmailKey.Name = "LblEmailKey"
        LblEmailKey.Size = New Size(96, 15)
        LblEmailKey.TabIndex = 7
        LblEmailKey.Text = "E-posta:"
        LblEmailKey.TextAlign = ContentAlignment.MiddleRight
        ' 
        ' LnkEmail
        ' 
        LnkEmail.ActiveLinkColor = Color.FromArgb(CByte(0), CByte(80), CByte(160))
        LnkEmail.Font = New Font("Segoe UI", 9F)
        LnkEmail.LinkBehavior = LinkBehavior.HoverUnderline
        LnkEmail.LinkColor = Color.FromArgb(CByte(0), CByte(120), CByte(215))
        LnkEmail.Location = New Point(118, 172)
        LnkEmail.Name = "LnkEmail"
        LnkEmail.Size = New Size(280, 15)
        LnkEmail.TabIndex = 8
        LnkEmail.TabStop = True
        LnkEmail.Text = "destek@ornekstudyo.example"
        LnkEmail.VisitedLinkColor = Color.FromArgb(CByte(100), CByte(0), CByte(100))
        ' 
        ' LblWebKey
        ' 
        LblWebKey.Font = New Font("Segoe UI", 9F, FontStyle.Bold)
        LblWebKey.ForeColor = Color.FromArgb(CByte(60), CByte(60), CByte(60))
        LblWebKey.Location = New Point(18, 190)
        LblWebKey.Name = "LblWebKey"
        LblWebKey.Size = New Size(96, 15)
        LblWebKey.TabIndex = 9
        LblWebKey.Text = "Web:"
        LblWebKey.TextAlign = ContentAlignment.MiddleRight
        ' 
        ' LnkWeb
        ' 
        LnkWeb.ActiveLinkColor = Color.FromArgb(CByte(0), CByte(80), CByte(160))
        LnkWeb.Font = New Font("Segoe UI", 9F)
        LnkWeb.LinkBehavior = LinkBehavior.HoverUnderline
        LnkWeb.LinkColor = Color.FromArgb(CByte(0), CByte(120), CByte(215))
        LnkWeb.Location = New Point(118, 190)
        LnkWeb.Name = "LnkWeb"
        LnkWeb.Size = New Size(280, 15)
        LnkWeb.TabIndex = 10
        LnkWeb.TabStop = True
        LnkWeb.Text = "https://www.ornekstudyo.example"
        LnkWeb.VisitedLinkColor = Color.FromArgb(CByte(100), CByte(0), CByte(100))
        ' 
        ' LblLicenseKey
        ' 
        LblLicenseKey.Font = New Font("Segoe UI", 9F, FontStyle.Bold)
        LblLicenseKey.ForeColor = Color.FromArgb(CByte(60), CByte(60), CByte(60))
        LblLicenseKey.Location = New Point(18, 208)
        LblLicenseKey.Name = "LblLicenseKey"
        LblLicenseKey.Size = New Size(96, 15)
        LblLicenseKey.TabIndex = 11
        LblLicenseKey.Text = "Lisans:"
        LblLicenseKey.TextAlign = ContentAlignment.MiddleRight
        ' 
        ' LblLicenseVal
        ' 
        LblLicenseVal.Font = New Font("Segoe UI", 9F)
        LblLicenseVal.Location = New Point(118, 208)
        LblLicenseVal.Name = "LblLicenseVal"
        LblLicenseVal.Size = New Size(280, 15)
        LblLicenseVal.TabIndex = 12
        LblLicenseVal.Text = "Ticari / Kişisel"
        LblLicenseVal.TextAlign = ContentAlignment.MiddleLeft
        ' 
        ' LblOwnerKey
        ' 
        LblOwnerKey.Font = New Font("Segoe UI", 9F, FontStyle.Bold)
        LblOwnerKey.ForeColor = Color.FromArgb(CByte(60), CByte(60), CByte(60))
        LblOwnerKey.Location = New Point(18, 226)
        LblOwnerKey.Name = "LblOwnerKey"
        LblOwnerKey.Size = New Size(96, 15)
        LblOwnerKey.TabIndex = 13
        LblOwnerKey.Text = "Lisans sahibi:"
        LblOwnerKey.TextAlign = ContentAlignment.MiddleRight
        ' 
        ' LblOwnerVal
        ' 
        LblOwnerVal.Font = New Font("Segoe UI", 9F)
        LblOwnerVal.Location = New Point(118, 226)
        LblOwnerVal.Name = "LblOwnerVal"
        LblOwnerVal.Size = New Size(280, 15)
        LblOwnerVal.TabIndex = 14
        LblOwnerVal.Text = "beta-tester"
        LblOwnerVal.TextAlign = ContentAlignment.MiddleLeft
        ' 
        ' LblFrameworkKey
        ' 
        LblFrameworkKey.Font = New Font("Segoe UI", 9F, FontStyle.Bold)
        LblFrameworkKey.ForeColor = Color.FromArgb(CByte(60), CByte(60), CByte(60))
        LblFrameworkKey.Location = New Point(18, 244)
        LblFrameworkKey.Name = "LblFrameworkKey"
        LblFrameworkKey.Size = New Size(96, 15)
        LblFrameworkKey.TabIndex = 15
        LblFrameworkKey.Text = "Framework:"
        LblFrameworkKey.TextAlign = ContentAlignment.MiddleRight
        ' 
        ' LblFrameworkVal
        ' 
        LblFrameworkVal.Font = New Font("Segoe UI", 9F)
        LblFrameworkVal.Location = New Point(118, 244)
        LblFrameworkVal.Name = "LblFrameworkVal"
        LblFrameworkVal.Size = New Size(280, 15)
        LblFrameworkVal.TabIndex = 16
        LblFrameworkVal.Text = ".NET 6.0"
        LblFrameworkVal.TextAlign = ContentAlignment.MiddleLeft
        ' 
        ' LblCopyright
        ' 
        LblCopyright.Font = New Font("Segoe UI", 8F)
        LblCopyright.ForeColor = Color.Gray
        LblCopyright.Location = New Point(0, 278)
        LblCopyright.Name = "LblCopyright"
        LblCopyright.Size = New Size(420, 15)
        LblCopyright.TabIndex = 17
        LblCopyright.Text = "© 2026 WelveZa. Tüm hakları saklıdır."
        LblCopyright.TextAlign = ContentAlignment.MiddleCenter
        ' 
        ' BtnClose
        ' 
        BtnClose.BackColor = Color.FromArgb(CByte(0), CByte(120), CByte(215))
        BtnClose.Cursor = Cursors.Hand
        BtnClose.DialogResult = DialogResult.OK
        BtnClose.FlatAppearance.BorderSize = 0
        BtnClose.FlatStyle = FlatStyle.Flat
        BtnClose.ForeColor = Color.White
        BtnClose.Location = New Point(166, 304)
        BtnClose.Margin = New Padding(3, 2, 3, 2)
        BtnClose.Name = "BtnClose"
        BtnClose.Size = New Size(88, 24)
        BtnClose.TabIndex = 18
        BtnClose.Text = "Kapat"
        BtnClose.UseVisualStyleBackColor = False
        ' 
        ' LblBuild
        ' 
        LblBuild.AutoSize = True
        LblBuild.Font = New Font("Segoe UI", 7F)
        LblBuild.ForeColor = Color.Silver
        LblBuild.Location = New Point(7, 350)
        LblBuild.Name = "LblBuild"
        LblBuild.Size = New Size(72, 12)
        LblBuild.TabIndex = 19
        LblBuild.Text = "Build: 20260101"
        ' 
        ' LblFrameworkBottom
        ' 
        LblFrameworkBottom.AutoSize = True
        LblFrameworkBottom.Font = New Font("Segoe UI", 7F)
        LblFrameworkBottom.ForeColor = Color.Silver
        LblFrameworkBottom.Location = New Point(7, 340)
        LblFrameworkBottom.Name = "LblFrameworkBottom"
        LblFrameworkBottom.Size = New Size(75, 12)
        LblFrameworkBottom.TabIndex = 20
        LblFrameworkBottom.Text = ".NET Framework"
        ' 
        ' AboutForm
        ' 
        AcceptButton = BtnClose
        AutoScaleDimensions = New SizeF(7F, 15F)
        AutoScaleMode = AutoScaleMode.Font
        BackColor = Color.White
        CancelButton = BtnClose
        ClientSize = New Size(420, 363)
        Controls.Add(LblFrameworkBottom)
        Controls.Add(LblBuild)
        Controls.Add(BtnClose)
        Controls.Add(LblCopyright)
        Controls.Add(LblFrameworkVal)
        Controls.Add(LblFrameworkKey)
        Controls.Add(LblOwnerVal)
        Controls.Add(LblOwnerKey)
        Controls.Add(LblLicenseVal)
        Controls.Add(LblLicenseKey)
        Controls.Add(LnkWeb)
        Controls.Add(LblWebKey)
        Controls.Add(LnkEmail)
        Controls.Add(LblEmailKey)
        Controls.Add(LblDeveloperVal)
        Controls.Add(LblDeveloperKey)
        Controls.Add(Sep)
        Controls.Add(LblDesc)
        Controls.Add(LblVersion)
        Controls.Add(LblTitle)
        Controls.Add(PicIcon)
        Font = New Font("Segoe UI", 9F)
        FormBorderStyle = FormBorderStyle.FixedDialog
        Margin = New Padding(3, 2, 3, 2)
        MaximizeBox = False
        MinimizeBox = False
        Name = "AboutForm"
        ShowIcon = False
        StartPosition = FormStartPosition.CenterParent
        Text = "WelveZa Hakkında"
        CType(PicIcon, ComponentModel.ISupportInitialize).EndInit()
        ResumeLayout(False)
        PerformLayout()
    End Sub
    Friend WithEvents PicIcon As PictureBox
    Friend WithEvents LblTitle As Label
    Friend WithEvents LblVersion As Label
    Friend WithEvents LblDesc As Label
    Friend WithEvents Sep As Label
    Friend WithEvents LblDeveloperKey As Label
    Friend WithEvents LblDeveloperVal As Label
    Friend WithEvents LblEmailKey As Label
    Friend WithEvents LnkEmail As LinkLabel
    Friend WithEvents LblWebKey As Label
    Friend WithEvents LnkWeb As LinkLabel
    Friend WithEvents LblLicenseKey As Label
    Friend WithEvents LblLicenseVal As Label
    Friend WithEvents LblOwnerKey As Label
    Friend WithEvents LblOwnerVal As Label
    Friend WithEvents LblFrameworkKey As Label
    Friend WithEvents LblFrameworkVal As Label
    Friend WithEvents LblCopyright As Label
    Friend WithEvents BtnClose As Button
    Friend WithEvents LblBuild As Label
    Friend WithEvents LblFrameworkBottom As Label
End Class
