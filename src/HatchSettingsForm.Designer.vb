<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class HatchSettingsForm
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
        Me.lblPattern = New System.Windows.Forms.Label()
        Me.cmbPattern = New System.Windows.Forms.ComboBox()
        Me.lblScale = New System.Windows.Forms.Label()
        Me.numScale = New System.Windows.Forms.NumericUpDown()
        Me.lblAngle = New System.Windows.Forms.Label()
        Me.numAngle = New System.Windows.Forms.NumericUpDown()
        Me.lblColor = New System.Windows.Forms.Label()
        Me.btnColor = New System.Windows.Forms.Button()
        Me.picPreview = New System.Windows.Forms.PictureBox()
        Me.btnOK = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.lblPreview = New System.Windows.Forms.Label()
        Me.grpGeneral = New System.Windows.Forms.GroupBox()
        CType(Me.numScale, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.numAngle, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.picPreview, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.grpGeneral.SuspendLayout()
        Me.SuspendLayout()
        '
        'lblPattern
        '
        Me.lblPattern.AutoSize = True
        Me.lblPattern.Location = New System.Drawing.Point(15, 30)
        Me.lblPattern.Name = "lblPattern"
        Me.lblPattern.Size = New System.Drawing.Size(42, 15)
        Me.lblPattern.TabIndex = 0
        Me.lblPattern.Text = "Desen:"
        '
        'cmbPattern
        '
        Me.cmbPattern.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbPattern.Location = New System.Drawing.Point(100, 27)
        Me.cmbPattern.Name = "cmbPattern"
        Me.cmbPattern.Size = New System.Drawing.Size(159, 23)
        Me.cmbPattern.TabIndex = 1
        '
        'lblScale
        '
        Me.lblScale.AutoSize = True
        Me.lblScale.Location = New System.Drawing.Point(15, 65)
        Me.lblScale.Name = "lblScale"
        Me.lblScale.Size = New System.Drawing.Size(40, 15)
        Me.lblScale.TabIndex = 2
        Me.lblScale.Text = "Ölçek:"
        '
        'numScale
        '
        Me.numScale.DecimalPlaces = 2
        Me.numScale.Increment = New Decimal(New Integer() {25, 0, 0, 131072})
        Me.numScale.Location = New System.Drawing.Point(100, 63)
        Me.numScale.Maximum = New Decimal(New Integer() {1000, 0, 0, 0})
        Me.numScale.Minimum = New Decimal(New Integer() {10, 0, 0, 131072})
        Me.numScale.Name = "numScale"
        Me.numScale.Size = New System.Drawing.Size(80, 23)
        Me.numScale.TabIndex = 2
        Me.numScale.Value = New Decimal(New Integer() {100, 0, 0, 131072})
        '
        'lblAngle
        '
        Me.lblAngle.AutoSize = True
        Me.lblAngle.Location = New System.Drawing.Point(15, 100)
        Me.lblAngle.Name = "lblAngle"
        Me.lblAngle.Size = New System.Drawing.Size(43, 15)
        Me.lblAngle.TabIndex = 3
        Me.lblAngle.Text = "Açı (°):"
        '
        'numAngle
        '
        Me.numAngle.DecimalPlaces = 1
        Me.numAngle.Location = New System.Drawing.Point(100, 98)
        Me.numAngle.Maximum = New Decimal(New Integer() {360, 0, 0, 0})
        Me.numAngle.Name = "numAngle"
        Me.numAngle.Size = New System.Drawing.Size(80, 23)
        Me.numAngle.TabIndex = 3
        Me.numAngle.Value = New Decimal(New Integer() {45, 0, 0, 0})
        '
        'lblColor
        '
        Me.lblColor.AutoSize = True
        Me.lblColor.Location = New System.Drawing.Point(15, 135)
        Me.lblColor.Name = "lblColor"
        Me.lblColor.Size = New System.Drawing.Size(36, 15)
        Me.lblColor.TabIndex = 4
        Me.lblColor.Text = "Renk:"
        '
        'btnColor
        '
        Me.btnColor.BackColor = System.Drawing.Color.DodgerBlue
        Me.btnColor.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnColor.Location = New System.Drawing.Point(100, 133)
        Me.btnColor.Name = "btnColor"
        Me.btnColor.Size = New System.Drawing.Size(80, 23)
        Me.btnColor.TabIndex = 4
        Me.btnColor.UseVisualStyleBackColor = False
        '
        'picPreview
        '
        Me.picPreview.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.picPreview.Location = New System.Drawing.Point(289, 35)
        Me.picPreview.Name = "picPreview"
        Me.picPreview.Size = New System.Drawing.Size(238, 157)
        Me.picPreview.TabIndex = 5
        Me.picPreview.TabStop = False
        '
        'btnOK
        '
        Me.btnOK.Location = New System.Drawing.Point(289, 209)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(105, 30)
        Me.btnOK.TabIndex = 6
        Me.btnOK.Text = "Tamam"
        Me.btnOK.UseVisualStyleBackColor = True
        '
        'btnCancel
        '
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Location = New System.Drawing.Point(419, 209)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(105, 30)
        Me.btnCancel.TabIndex = 7
        Me.btnCancel.Text = "İptal"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'lblPreview
        '
        Me.lblPreview.AutoSize = True
        Me.lblPreview.Location = New System.Drawing.Point(289, 15)
        Me.lblPreview.Name = "lblPreview"
        Me.lblPreview.Size = New System.Drawing.Size(60, 15)
        Me.lblPreview.TabIndex = 1
        Me.lblPreview.Text = "Önizleme:"
        '
        'grpGeneral
        '
        Me.grpGeneral.Controls.Add(Me.lblPattern)
        Me.grpGeneral.Controls.Add(Me.cmbPattern)
        Me.grpGeneral.Controls.Add(Me.lblScale)
        Me.grpGeneral.Controls.Add(Me.numScale)
        Me.grpGeneral.Controls.Add(Me.lblAngle)
        Me.grpGeneral.Controls.Add(Me.numAngle)
        Me.grpGeneral.Controls.Add(Me.lblColor)
        Me.grpGeneral.Controls.Add(Me.btnColor)
        Me.grpGeneral.Location = New System.Drawing.Point(12, 12)
        Me.grpGeneral.Name = "grpGeneral"
        Me.grpGeneral.Size = New System.Drawing.Size(270, 180)
        Me.grpGeneral.TabIndex = 0
        Me.grpGeneral.TabStop = False
        Me.grpGeneral.Text = "Tarama Ayarları"
        '
        'HatchSettingsForm
        '
        Me.AcceptButton = Me.btnOK
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 15.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New System.Drawing.Size(542, 251)
        Me.Controls.Add(Me.grpGeneral)
        Me.Controls.Add(Me.lblPreview)
        Me.Controls.Add(Me.picPreview)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.btnCancel)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "HatchSettingsForm"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Hatch Ayarları"
        CType(Me.numScale, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.numAngle, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.picPreview, System.ComponentModel.ISupportInitialize).EndInit()
        Me.grpGeneral.ResumeLayout(False)
        Me.grpGeneral.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lblPattern As System.Windows.Forms.Label
    Friend WithEvents cmbPattern As System.Windows.Forms.ComboBox
    Friend WithEvents lblScale As System.Windows.Forms.Label
    Friend WithEvents numScale As System.Windows.Forms.NumericUpDown
    Friend WithEvents lblAngle As System.Windows.Forms.Label
    Friend WithEvents numAngle As System.Windows.Forms.NumericUpDown
    Friend WithEvents lblColor As System.Windows.Forms.Label
    Friend WithEvents btnColor As System.Windows.Forms.Button
    Friend WithEvents picPreview As System.Windows.Forms.PictureBox
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents lblPreview As System.Windows.Forms.Label
    Friend WithEvents grpGeneral As System.Windows.Forms.GroupBox

End Class
