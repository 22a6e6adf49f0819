<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class TextSettingsForm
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
        Me.ComboBoxFontFamily = New System.Windows.Forms.ComboBox()
        Me.ComboBoxFontStyle = New System.Windows.Forms.ComboBox()
        Me.ComboBoxAlignment = New System.Windows.Forms.ComboBox()
        Me.NumericFontSize = New System.Windows.Forms.NumericUpDown()
        Me.ButtonCancel = New System.Windows.Forms.Button()
        Me.ButtonOK = New System.Windows.Forms.Button()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        CType(Me.NumericFontSize, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'ComboBoxFontFamily
        '
        Me.ComboBoxFontFamily.FormattingEnabled = True
        Me.ComboBoxFontFamily.Location = New System.Drawing.Point(116, 12)
        Me.ComboBoxFontFamily.Name = "ComboBoxFontFamily"
        Me.ComboBoxFontFamily.Size = New System.Drawing.Size(121, 23)
        Me.ComboBoxFontFamily.TabIndex = 0
        '
        'ComboBoxFontStyle
        '
        Me.ComboBoxFontStyle.FormattingEnabled = True
        Me.ComboBoxFontStyle.Location = New System.Drawing.Point(116, 44)
        Me.ComboBoxFontStyle.Name = "ComboBoxFontStyle"
        Me.ComboBoxFontStyle.Size = New System.Drawing.Size(121, 23)
        Me.ComboBoxFontStyle.TabIndex = 1
        '
        'ComboBoxAlignment
        '
        Me.ComboBoxAlignment.FormattingEnabled = True
        Me.ComboBoxAlignment.Location = New System.Drawing.Point(92, 77)
        Me.ComboBoxAlignment.Name = "ComboBoxAlignment"
        Me.ComboBoxAlignment.Size = New System.Drawing.Size(145, 23)
        Me.ComboBoxAlignment.TabIndex = 2
        '
        'NumericFontSize
        '
        Me.NumericFontSize.Location = New System.Drawing.Point(117, 117)
        Me.NumericFontSize.Name = "NumericFontSize"
        Me.NumericFontSize.Size = New System.Drawing.Size(120, 23)
        Me.NumericFontSize.TabIndex = 3
        '
        'ButtonCancel
        '
        Me.ButtonCancel.Location = New System.Drawing.Point(22, 195)
        Me.ButtonCancel.Name = "ButtonCancel"
        Me.ButtonCancel.Size = New System.Drawing.Size(75, 23)
        Me.ButtonCancel.TabIndex = 4
        Me.ButtonCancel.Text = "İptal"
        Me.ButtonCancel.UseVisualStyleBackColor = True
        '
        'ButtonOK
        '
        Me.ButtonOK.Location = New System.Drawing.Point(162, 195)
        Me.ButtonOK.Name = "ButtonOK"
        Me.ButtonOK.Size = New System.Drawing.Size(75, 23)
        Me.ButtonOK.TabIndex = 5
        Me.ButtonOK.Text = "Uygula"
        Me.ButtonOK.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(22, 15)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(51, 15)
        Me.Label1.TabIndex = 6
        Me.Label1.Text = "Font seç"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(22, 44)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(51, 15)
        Me.Label2.TabIndex = 7
        Me.Label2.Text = "Font tipi"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(22, 85)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(56, 15)
        Me.Label3.TabIndex = 8
        Me.Label3.Text = "Hizalama"
        '
        'TextSettingsForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 15.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(261, 246)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.ButtonOK)
        Me.Controls.Add(Me.ButtonCancel)
        Me.Controls.Add(Me.NumericFontSize)
        Me.Controls.Add(Me.ComboBoxAlignment)
        Me.Controls.Add(Me.ComboBoxFontStyle)
        Me.Controls.Add(Me.ComboBoxFontFamily)
        Me.Name = "TextSettingsForm"
        Me.Text = "Metin özelliklerini belirle"
        CType(Me.NumericFontSize, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents ComboBoxFontFamily As ComboBox
    Friend WithEvents ComboBoxFontStyle As ComboBox
    Friend WithEvents ComboBoxAlignment As ComboBox
    Friend WithEvents NumericFontSize As NumericUpDown
    Friend WithEvents ButtonCancel As Button
    Friend WithEvents ButtonOK As Button
    Friend WithEvents Label1 As Label
    Friend WithEvents Label2 As Label
    Friend WithEvents Label3 As Label
End Class
