<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class LayerDialog
    Inherits System.Windows.Forms.Form

    'Form, Dispose metodunu geçersiz kılarak bileşen listesini temizler.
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

    'Windows Form Designer tarafından gerekli
    Private components As System.ComponentModel.IContainer

    'NOT: Aşağıdaki yordam Windows Form Tasarımcısı için gereklidir.
    'Windows Form Tasarımcısı kullanılarak değiştirilebilir.  
    'Kod düzenleyicisini kullanarak değiştirmeyin.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.lblName = New System.Windows.Forms.Label()
        Me.txtName = New System.Windows.Forms.TextBox()
        Me.lblColor = New System.Windows.Forms.Label()
        Me.btnColor = New System.Windows.Forms.Button()
        Me.pnlColorPreview = New System.Windows.Forms.Panel()
        Me.lblThickness = New System.Windows.Forms.Label()
        Me.numThickness = New System.Windows.Forms.NumericUpDown()
        Me.lblLineType = New System.Windows.Forms.Label()
        Me.cmbLineType = New System.Windows.Forms.ComboBox()
        Me.btnOk = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        CType(Me.numThickness, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'lblName
        '
        Me.lblName.AutoSize = True
        Me.lblName.Location = New System.Drawing.Point(20, 23)
        Me.lblName.Name = "lblName"
        Me.lblName.Size = New System.Drawing.Size(28, 15)
        Me.lblName.TabIndex = 0
        Me.lblName.Text = "Ad:"
        '
        'txtName
        '
        Me.txtName.Location = New System.Drawing.Point(140, 20)
        Me.txtName.Name = "txtName"
        Me.txtName.Size = New System.Drawing.Size(230, 23)
        Me.txtName.TabIndex = 1
        '
        'lblColor
        '
        Me.lblColor.AutoSize = True
        Me.lblColor.Location = New System.Drawing.Point(20, 57)
        Me.lblColor.Name = "lblColor"
        Me.lblColor.Size = New System.Drawing.Size(36, 15)
        Me.lblColor.TabIndex = 2
        Me.lblColor.Text = "Renk:"
        '
        'btnColor
        '
        Me.btnColor.Location = New System.Drawing.Point(140, 53)
        Me.btnColor.Name = "btnColor"
        Me.btnColor.Size = New System.Drawing.Size(160, 27)
        Me.btnColor.TabIndex = 3
        Me.btnColor.Text = "Renk Seç..."
        Me.btnColor.UseVisualStyleBackColor = True
        '
        'pnlColorPreview
        '
        Me.pnlColorPreview.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.pnlColorPreview.Location = New System.Drawing.Point(310, 53)
        Me.pnlColorPreview.Name = "pnlColorPreview"
        Me.pnlColorPreview.Size = New System.Drawing.Size(60, 27)
        Me.pnlColorPreview.TabIndex = 4
        '
        'lblThickness
        '
        Me.lblThickness.AutoSize = True
        Me.lblThickness.Location = New System.Drawing.Point(20, 91)
        Me.lblThickness.Name = "lblThickness"
        Me.lblThickness.Size = New System.Drawing.Size(84, 15)
        Me.lblThickness.TabIndex = 5
        Me.lblThickness.Text = "Kalınlık (mm):"
        '
        'numThickness
        '
        Me.numThickness.DecimalPlaces = 2
        Me.numThickness.Increment = New Decimal(New Integer() {5, 0, 0, 131072})
        Me.numThickness.Location = New System.Drawing.Point(140, 88)
        Me.numThickness.Maximum = New Decimal(New Integer() {5, 0, 0, 0})
        Me.numThickness.Name = "numThickness"
        Me.numThickness.Size = New System.Drawing.Size(120, 23)
        Me.numThickness.TabIndex = 6
        '
        'lblLineType
        '
        Me.lblLineType.AutoSize = True
        Me.lblLineType.Location = New System.Drawing.Point(20, 125)
        Me.lblLineType.Name = "lblLineType"
        Me.lblLineType.Size = New System.Drawing.Size(63, 15)
        Me.lblLineType.TabIndex = 7
        Me.lblLineType.Text = "Çizgi Tipi:"
        '
        'cmbLineType
        '
        Me.cmbLineType.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbLineType.FormattingEnabled = True
        Me.cmbLineType.Location = New System.Drawing.Point(140, 122)
        Me.cmbLineType.Name = "cmbLineType"
        Me.cmbLineType.Size = New System.Drawing.Size(230, 23)
        Me.cmbLineType.TabIndex = 8
        '
        'btnOk
        '
        Me.btnOk.Location = New System.Drawing.Point(210, 170)
        Me.btnOk.Name = "btnOk"
        Me.btnOk.Size = New System.Drawing.Size(75, 30)
        Me.btnOk.TabIndex = 9
        Me.btnOk.Text = "Tamam"
        Me.btnOk.UseVisualStyleBackColor = True
        '
        'btnCancel
        '
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Location = New System.Drawing.Point(295, 170)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(75, 30)
        Me.btnCancel.TabIndex = 10
        Me.btnCancel.Text = "İptal"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'LayerDialog
        '
        Me.AcceptButton = Me.btnOk
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 15.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New System.Drawing.Size(390, 215)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnOk)
        Me.Controls.Add(Me.cmbLineType)
        Me.Controls.Add(Me.lblLineType)
        Me.Controls.Add(Me.numThickness)
        Me.Controls.Add(Me.lblThickness)
        Me.Controls.Add(Me.pnlColorPreview)
        Me.Controls.Add(Me.btnColor)
        Me.Controls.Add(Me.lblColor)
        Me.Controls.Add(Me.txtName)
        Me.Controls.Add(Me.lblName)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "LayerDialog"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Katman Özellikleri"
        CType(Me.numThickness, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents lblName As Label
    Friend WithEvents txtName As TextBox
    Friend WithEvents lblColor As Label
    Friend WithEvents btnColor As Button
    Friend WithEvents pnlColorPreview As Panel
    Friend WithEvents lblThickness As Label
    Friend WithEvents numThickness As NumericUpDown
    Friend WithEvents lblLineType As Label
    Friend WithEvents cmbLineType As ComboBox
    Friend WithEvents btnOk As Button
    Friend WithEvents btnCancel As Button
End Class
