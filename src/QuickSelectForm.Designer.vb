<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class QuickSelectForm
    Inherits System.Windows.Forms.Form

    Friend WithEvents lblOzellik As Label
    Friend WithEvents CmbOzellik As ComboBox
    Friend WithEvents lblDeger As Label
    Friend WithEvents CmbDeger As ComboBox
    Friend WithEvents BtnTamam As Button
    Friend WithEvents BtnIptal As Button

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
        Me.lblOzellik = New System.Windows.Forms.Label()
        Me.CmbOzellik = New System.Windows.Forms.ComboBox()
        Me.lblDeger = New System.Windows.Forms.Label()
        Me.CmbDeger = New System.Windows.Forms.ComboBox()
        Me.BtnTamam = New System.Windows.Forms.Button()
        Me.BtnIptal = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'lblOzellik
        '
        Me.lblOzellik.AutoSize = True
        Me.lblOzellik.Location = New System.Drawing.Point(15, 18)
        Me.lblOzellik.Name = "lblOzellik"
        Me.lblOzellik.Size = New System.Drawing.Size(46, 15)
        Me.lblOzellik.TabIndex = 0
        Me.lblOzellik.Text = "Özellik:"
        '
        'CmbOzellik
        '
        Me.CmbOzellik.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.CmbOzellik.FormattingEnabled = True
        Me.CmbOzellik.Location = New System.Drawing.Point(80, 15)
        Me.CmbOzellik.Name = "CmbOzellik"
        Me.CmbOzellik.Size = New System.Drawing.Size(220, 23)
        Me.CmbOzellik.TabIndex = 1
        '
        'lblDeger
        '
        Me.lblDeger.AutoSize = True
        Me.lblDeger.Location = New System.Drawing.Point(15, 52)
        Me.lblDeger.Name = "lblDeger"
        Me.lblDeger.Size = New System.Drawing.Size(39, 15)
        Me.lblDeger.TabIndex = 2
        Me.lblDeger.Text = "Değer:"
        '
        'CmbDeger
        '
        Me.CmbDeger.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.CmbDeger.FormattingEnabled = True
        Me.CmbDeger.Location = New System.Drawing.Point(80, 49)
        Me.CmbDeger.Name = "CmbDeger"
        Me.CmbDeger.Size = New System.Drawing.Size(220, 23)
        Me.CmbDeger.TabIndex = 3
        '
        'BtnTamam
        '
        Me.BtnTamam.Location = New System.Drawing.Point(134, 90)
        Me.BtnTamam.Name = "BtnTamam"
        Me.BtnTamam.Size = New System.Drawing.Size(80, 28)
        Me.BtnTamam.TabIndex = 4
        Me.BtnTamam.Text = "Tamam"
        Me.BtnTamam.UseVisualStyleBackColor = True
        '
        'BtnIptal
        '
        Me.BtnIptal.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.BtnIptal.Location = New System.Drawing.Point(220, 90)
        Me.BtnIptal.Name = "BtnIptal"
        Me.BtnIptal.Size = New System.Drawing.Size(80, 28)
        Me.BtnIptal.TabIndex = 5
        Me.BtnIptal.Text = "İptal"
        Me.BtnIptal.UseVisualStyleBackColor = True
        '
        'QuickSelectForm
        '
        Me.AcceptButton = Me.BtnTamam
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 15.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.BtnIptal
        Me.ClientSize = New System.Drawing.Size(318, 132)
        Me.Controls.Add(Me.BtnIptal)
        Me.Controls.Add(Me.BtnTamam)
        Me.Controls.Add(Me.CmbDeger)
        Me.Controls.Add(Me.lblDeger)
        Me.Controls.Add(Me.CmbOzellik)
        Me.Controls.Add(Me.lblOzellik)
        Me.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "QuickSelectForm"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Özellikli Seçim (Quick Select)"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
