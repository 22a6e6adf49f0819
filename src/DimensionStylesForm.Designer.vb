<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class DimensionStylesForm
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
        LstStyles = New ListBox()
        LblStilAdi = New Label()
        TxtStyleName = New TextBox()
        LblTextHeight = New Label()
        TxtTextHeight = New TextBox()
        LblArrowSize = New Label()
        TxtArrowSize = New TextBox()
        LblTextGap = New Label()
        TxtTextGap = New TextBox()
        LblExtGap = New Label()
        TxtExtGap = New TextBox()
        LblExtExtend = New Label()
        TxtExtExtend = New TextBox()
        LblScale = New Label()
        TxtScale = New TextBox()
        LblPrecision = New Label()
        CmbPrecision = New ComboBox()
        LblHAlign = New Label()
        CmbHAlign = New ComboBox()
        LblVAlign = New Label()
        CmbVAlign = New ComboBox()
        LblTextStyle = New Label()
        CmbTextStyle = New ComboBox()
        BtnYeni = New Button()
        BtnSil = New Button()
        BtnTamam = New Button()
        BtnIptal = New Button()
        SuspendLayout()
        ' 
        ' LstStyles
        ' 
        LstStyles.FormattingEnabled = True
        LstStyles.ItemHeight = 20
        LstStyles.Location = New Point(12, 15)
        LstStyles.Margin = New Padding(3, 4, 3, 4)
        LstStyles.Name = "LstStyles"
        LstStyles.Size = New Size(200, 564)
        LstStyles.TabIndex = 0
        ' 
        ' LblStilAdi
        ' 
        LblStilAdi.AutoSize = True
        LblStilAdi.Location = New Point(230, 22)
        LblStilAdi.Name = "LblStilAdi"
        LblStilAdi.Size = New Size(60, 20)
        LblStilAdi.TabIndex = 1
        LblStilAdi.Text = "Stil Adı:"
        ' 
        ' TxtStyleName
        ' 
        TxtStyleName.Location = New Point(400, 19)
        TxtStyleName.Margin = New Padding(3, 4, 3, 4)
        TxtStyleName.Name = "TxtStyleName"
        TxtStyleName.Size = New Size(170, 27)
        TxtStyleName.TabIndex = 2
        ' 
        ' LblTextHeight
        ' 
        LblTextHeight.AutoSize = True
        LblTextHeight.Location = New Point(230, 65)
        LblTextHeight.Name = "LblTextHeight"
        LblTextHeight.Size = New Size(108, 20)
        LblTextHeight.TabIndex = 3
        LblTextHeight.Text = "Ölçü Yazı (mm):"
        ' 
        ' TxtTextHeight
        ' 
        TxtTextHeight.Location = New Point(400, 61)
        TxtTextHeight.Margin = New Padding(3, 4, 3, 4)
        TxtTextHeight.Name = "TxtTextHeight"
        TxtTextHeight.Size = New Size(80, 27)
        TxtTextHeight.TabIndex = 4
        TxtTextHeight.Text = "2.5"
        ' 
        ' LblArrowSize
        ' 
        LblArrowSize.AutoSize = True
        LblArrowSize.Location = New Point(230, 108)
        LblArrowSize.Name = "LblArrowSize"
        LblArrowSize.Size = New Size(110, 20)
        LblArrowSize.TabIndex = 5
        LblArrowSize.Text = "Ok Boyutu (mm):"
        ' 
        ' TxtArrowSize
        ' 
        TxtArrowSize.Location = New Point(400, 104)
        TxtArrowSize.Margin = New Padding(3, 4, 3, 4)
        TxtArrowSize.Name = "TxtArrowSize"
        TxtArrowSize.Size = New Size(80, 27)
        TxtArrowSize.TabIndex = 6
        TxtArrowSize.Text = "2.5"
        ' 
        ' LblTextGap
        ' 
        LblTextGap.AutoSize = True
        LblTextGap.Location = New Point(230, 150)
        LblTextGap.Name = "LblTextGap"
        LblTextGap.Size = New Size(137, 20)
        LblTextGap.TabIndex = 7
        LblTextGap.Text = "Metin Boşluğu (mm):"
        ' 
        ' TxtTextGap
        ' 
        TxtTextGap.Location = New Point(400, 146)
        TxtTextGap.Margin = New Padding(3, 4, 3, 4)
        TxtTextGap.Name = "TxtTextGap"
        TxtTextGap.Size = New Size(80, 27)
        TxtTextGap.TabIndex = 8
        TxtTextGap.Text = "0.625"
        ' 
        ' LblExtGap
        ' 
        LblExtGap.AutoSize = True
        LblExtGap.Location = New Point(230, 192)
        LblExtGap.Name = "LblExtGap"
        LblExtGap.Size = New Size(150, 20)
        LblExtGap.TabIndex = 9
        LblExtGap.Text = "Uzatma Boşluğu (mm):"
        ' 
        ' TxtExtGap
        ' 
        TxtExtGap.Location = New Point(400, 189)
        TxtExtGap.Margin = New Padding(3, 4, 3, 4)
        TxtExtGap.Name = "TxtExtGap"
        TxtExtGap.Size = New Size(80, 27)
        TxtExtGap.TabIndex = 10
        TxtExtGap.Text = "0.625"
        ' 
        ' LblExtExtend
        ' 
        LblExtExtend.AutoSize = True
        LblExtExtend.Location = New Point(230, 235)
        LblExtExtend.Name = "LblExtExtend"
        LblExtExtend.Size = New Size(151, 20)
        LblExtExtend.TabIndex = 11
        LblExtExtend.Text = "Uzatma Fazlalığı (mm):"
        ' 
        ' TxtExtExtend
        ' 
        TxtExtExtend.Location = New Point(400, 231)
        TxtExtExtend.Margin = New Padding(3, 4, 3, 4)
        TxtExtExtend.Name = "TxtExtExtend"
        TxtExtExtend.Size = New Size(80, 27)
        TxtExtExtend.TabIndex = 12
        TxtExtExtend.Text = "1.25"
        ' 
        ' LblScale
        ' 
        LblScale.AutoSize = True
        LblScale.Location = New Point(230, 278)
        LblScale.Name = "LblScale"
        LblScale.Size = New Size(108, 20)
        LblScale.TabIndex = 13
        LblScale.Text = "Ölçek Çarpanı:"
        ' 
        ' TxtScale
        ' 
        TxtScale.Location = New Point(400, 274)
        TxtScale.Margin = New Padding(3, 4, 3, 4)
        TxtScale.Name = "TxtScale"
        TxtScale.Size = New Size(80, 27)
        TxtScale.TabIndex = 14
        TxtScale.Text = "1.0"
        ' 
        ' LblPrecision
        ' 
        LblPrecision.AutoSize = True
        LblPrecision.Location = New Point(230, 320)
        LblPrecision.Name = "LblPrecision"
        LblPrecision.Size = New Size(144, 20)
        LblPrecision.TabIndex = 15
        LblPrecision.Text = "Hassasiyet (Ondalık):"
        ' 
        ' CmbPrecision
        ' 
        CmbPrecision.DropDownStyle = ComboBoxStyle.DropDownList
        CmbPrecision.FormattingEnabled = True
        CmbPrecision.Location = New Point(400, 316)
        CmbPrecision.Margin = New Padding(3, 4, 3, 4)
        CmbPrecision.Name = "CmbPrecision"
        CmbPrecision.Size = New Size(80, 28)
        CmbPrecision.TabIndex = 16
        ' 
        ' LblHAlign
        ' 
        LblHAlign.AutoSize = True
        LblHAlign.Location = New Point(230, 362)
        LblHAlign.Name = "LblHAlign"
        LblHAlign.Size = New Size(114, 20)
        LblHAlign.TabIndex = 17
        LblHAlign.Text = "Yatay Hizalama:"
        ' 
        ' CmbHAlign
        ' 
        CmbHAlign.DropDownStyle = ComboBoxStyle.DropDownList
        CmbHAlign.FormattingEnabled = True
        CmbHAlign.Items.AddRange(New Object() {"Left", "Center", "Right"})
        CmbHAlign.Location = New Point(400, 358)
        CmbHAlign.Margin = New Padding(3, 4, 3, 4)
        CmbHAlign.Name = "CmbHAlign"
        CmbHAlign.Size = New Size(170, 28)
        CmbHAlign.TabIndex = 18
        ' 
        ' LblVAlign
        ' 
        LblVAlign.AutoSize = True
        LblVAlign.Location = New Point(230, 404)
        LblVAlign.Name = "LblVAlign"
        LblVAlign.Size = New Size(119, 20)
        LblVAlign.TabIndex = 19
        LblVAlign.Text = "Düşey Hizalama:"
        ' 
        ' CmbVAlign
        ' 
        CmbVAlign.DropDownStyle = ComboBoxStyle.DropDownList
        CmbVAlign.FormattingEnabled = True
        CmbVAlign.Items.AddRange(New Object() {"Top", "Center", "Bottom"})
        CmbVAlign.Location = New Point(400, 400)
        CmbVAlign.Margin = New Padding(3, 4, 3, 4)
        CmbVAlign.Name = "CmbVAlign"
        CmbVAlign.Size = New Size(170, 28)
        CmbVAlign.TabIndex = 20
        ' 
        ' LblTextStyle
        ' 
        LblTextStyle.AutoSize = True
        LblTextStyle.Location = New Point(230, 446)
        LblTextStyle.Name = "LblTextStyle"
        LblTextStyle.Size = New Size(76, 20)
        LblTextStyle.TabIndex = 21
        LblTextStyle.Text = "Yazı Stili:"
        ' 
        ' CmbTextStyle
        ' 
        CmbTextStyle.DropDownStyle = ComboBoxStyle.DropDownList
        CmbTextStyle.FormattingEnabled = True
        CmbTextStyle.Location = New Point(400, 442)
        CmbTextStyle.Margin = New Padding(3, 4, 3, 4)
        CmbTextStyle.Name = "CmbTextStyle"
        CmbTextStyle.Size = New Size(170, 28)
        CmbTextStyle.TabIndex = 22
        ' 
        ' BtnYeni
        ' 
        BtnYeni.Location = New Point(230, 565)
        BtnYeni.Margin = New Padding(3, 4, 3, 4)
        BtnYeni.Name = "BtnYeni"
        BtnYeni.Size = New Size(75, 38)
        BtnYeni.TabIndex = 23
        BtnYeni.Text = "Yeni"
        BtnYeni.UseVisualStyleBackColor = True
        ' 
        ' BtnSil
        ' 
        BtnSil.Location = New Point(311, 565)
        BtnSil.Margin = New Padding(3, 4, 3, 4)
        BtnSil.Name = "BtnSil"
        BtnSil.Size = New Size(75, 38)
        BtnSil.TabIndex = 24
        BtnSil.Text = "Sil"
        BtnSil.UseVisualStyleBackColor = True
        ' 
        ' BtnTamam
        ' 
        BtnTamam.DialogResult = DialogResult.OK
        BtnTamam.Location = New Point(392, 565)
        BtnTamam.Margin = New Padding(3, 4, 3, 4)
        BtnTamam.Name = "BtnTamam"
        BtnTamam.Size = New Size(85, 38)
        BtnTamam.TabIndex = 25
        BtnTamam.Text = "Tamam"
        BtnTamam.UseVisualStyleBackColor = True
        ' 
        ' BtnIptal
        ' 
        BtnIptal.DialogResult = DialogResult.Cancel
        BtnIptal.Location = New Point(483, 565)
        BtnIptal.Margin = New Padding(3, 4, 3, 4)
        BtnIptal.Name = "BtnIptal"
        BtnIptal.Size = New Size(85, 38)
        BtnIptal.TabIndex = 26
        BtnIptal.Text = "İptal"
        BtnIptal.UseVisualStyleBackColor = True
        ' 
        ' DimensionStylesForm
        ' 
        AcceptButton = BtnTamam
        AutoScaleDimensions = New SizeF(8F, 20F)
        AutoScaleMode = AutoScaleMode.Font
        CancelButton = BtnIptal
        ClientSize = New Size(590, 620)
        Controls.Add(BtnIptal)
        Controls.Add(BtnTamam)
        Controls.Add(BtnSil)
        Controls.Add(BtnYeni)
        Controls.Add(CmbTextStyle)
        Controls.Add(LblTextStyle)
        Controls.Add(CmbVAlign)
        Controls.Add(LblVAlign)
        Controls.Add(CmbHAlign)
        Controls.Add(LblHAlign)
        Controls.Add(CmbPrecision)
        Controls.Add(LblPrecision)
        Controls.Add(TxtScale)
        Controls.Add(LblScale)
        Controls.Add(TxtExtExtend)
        Controls.Add(LblExtExtend)
        Controls.Add(TxtExtGap)
        Controls.Add(LblExtGap)
        Controls.Add(TxtTextGap)
        Controls.Add(LblTextGap)
        Controls.Add(TxtArrowSize)
        Controls.Add(LblArrowSize)
        Controls.Add(TxtTextHeight)
        Controls.Add(LblTextHeight)
        Controls.Add(TxtStyleName)
        Controls.Add(LblStilAdi)
        Controls.Add(LstStyles)
        FormBorderStyle = FormBorderStyle.FixedDialog
        Margin = New Padding(3, 4, 3, 4)
        MaximizeBox = False
        MinimizeBox = False
        Name = "DimensionStylesForm"
        ShowInTaskbar = False
        StartPosition = FormStartPosition.CenterScreen
        Text = "Ölçü Stilleri"
        ResumeLayout(False)
        PerformLayout()
    End Sub

    Friend WithEvents LstStyles As ListBox
    Friend WithEvents LblStilAdi As Label
    Friend WithEvents TxtStyleName As TextBox
    Friend WithEvents LblTextHeight As Label
    Friend WithEvents TxtTextHeight As TextBox
    Friend WithEvents LblArrowSize As Label
    Friend WithEvents TxtArrowSize As TextBox
    Friend WithEvents LblTextGap As Label
    Friend WithEvents TxtTextGap As TextBox
    Friend WithEvents LblExtGap As Label
    Friend WithEvents TxtExtGap As TextBox
    Friend WithEvents LblExtExtend As Label
    Friend WithEvents TxtExtExtend As TextBox
    Friend WithEvents LblScale As Label
    Friend WithEvents TxtScale As TextBox
    Friend WithEvents LblPrecision As Label
    Friend WithEvents CmbPrecision As ComboBox
    Friend WithEvents LblHAlign As Label
    Friend WithEvents CmbHAlign As ComboBox
    Friend WithEvents LblVAlign As Label
    Friend WithEvents CmbVAlign As ComboBox
    Friend WithEvents LblTextStyle As Label
    Friend WithEvents CmbTextStyle As ComboBox
    Friend WithEvents BtnYeni As Button
    Friend WithEvents BtnSil As Button
    Friend WithEvents BtnTamam As Button
    Friend WithEvents BtnIptal As Button
End Class
