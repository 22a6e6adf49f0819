<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class TextEditForm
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
        Me.TextBoxContent = New System.Windows.Forms.TextBox()
        Me.ComboBoxFontFamily = New System.Windows.Forms.ComboBox()
        Me.ComboBoxFontStyle = New System.Windows.Forms.ComboBox()
        Me.ComboBoxAlignment = New System.Windows.Forms.ComboBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.PanelPreview = New System.Windows.Forms.Panel()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.ButtonCancel = New System.Windows.Forms.Button()
        Me.ButtonOK = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'TextBoxContent
        '
        Me.TextBoxContent.Location = New System.Drawing.Point(65, 7)
        Me.TextBoxContent.Name = "TextBoxContent"
        Me.TextBoxContent.Size = New System.Drawing.Size(230, 23)
        Me.TextBoxContent.TabIndex = 0
        '
        'ComboBoxFontFamily
        '
        Me.ComboBoxFontFamily.FormattingEnabled = True
        Me.ComboBoxFontFamily.Location = New System.Drawing.Point(65, 36)
        Me.ComboBoxFontFamily.Name = "ComboBoxFontFamily"
        Me.ComboBoxFontFamily.Size = New System.Drawing.Size(121, 23)
        Me.ComboBoxFontFamily.TabIndex = 1
        '
        'ComboBoxFontStyle
        '
        Me.ComboBoxFontStyle.FormattingEnabled = True
        Me.ComboBoxFontStyle.Location = New System.Drawing.Point(65, 65)
        Me.ComboBoxFontStyle.Name = "ComboBoxFontStyle"
        Me.ComboBoxFontStyle.Size = New System.Drawing.Size(121, 23)
        Me.ComboBoxFontStyle.TabIndex = 2
        '
        'ComboBoxAlignment
        '
        Me.ComboBoxAlignment.FormattingEnabled = True
        Me.ComboBoxAlignment.Location = New System.Drawing.Point(65, 94)
        Me.ComboBoxAlignment.Name = "ComboBoxAlignment"
        Me.ComboBoxAlignment.Size = New System.Drawing.Size(121, 23)
        Me.ComboBoxAlignment.TabIndex = 3
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(1, 10)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(58, 15)
        Me.Label1.TabIndex = 4
        Me.Label1.Text = "Metni yaz"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(1, 53)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(51, 15)
        Me.Label2.TabIndex = 5
        Me.Label2.Text = "Font seç"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(1, 97)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(56, 15)
        Me.Label3.TabIndex = 6
        Me.Label3.Text = "Hizalama"
        '
        'PanelPreview
        '
        Me.PanelPreview.Location = New System.Drawing.Point(3, 143)
        Me.PanelPreview.Name = "PanelPreview"
        Me.PanelPreview.Size = New System.Drawing.Size(312, 131)
        Me.PanelPreview.TabIndex = 7
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(3, 125)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(57, 15)
        Me.Label4.TabIndex = 8
        Me.Label4.Text = "Önizleme"
        '
        'ButtonCancel
        '
        Me.ButtonCancel.Location = New System.Drawing.Point(28, 286)
        Me.ButtonCancel.Name = "ButtonCancel"
        Me.ButtonCancel.Size = New System.Drawing.Size(75, 23)
        Me.ButtonCancel.TabIndex = 9
        Me.ButtonCancel.Text = "İPTAL"
        Me.ButtonCancel.UseVisualStyleBackColor = True
        '
        'ButtonOK
        '
        Me.ButtonOK.Location = New System.Drawing.Point(234, 286)
        Me.ButtonOK.Name = "ButtonOK"
        Me.ButtonOK.Size = New System.Drawing.Size(75, 23)
        Me.ButtonOK.TabIndex = 10
        Me.ButtonOK.Text = "UYGULA"
        Me.ButtonOK.UseVisualStyleBackColor = True
        '
        'TextEditForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 15.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(321, 317)
        Me.Controls.Add(Me.ButtonOK)
        Me.Controls.Add(Me.ButtonCancel)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.PanelPreview)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.ComboBoxAlignment)
        Me.Controls.Add(Me.ComboBoxFontStyle)
        Me.Controls.Add(Me.ComboBoxFontFamily)
        Me.Controls.Add(Me.TextBoxContent)
        Me.Name = "TextEditForm"
        Me.Text = "Metin düzenleme"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents TextBoxContent As TextBox
    Friend WithEvents ComboBoxFontFamily As ComboBox
    Friend WithEvents ComboBoxFontStyle As ComboBox
    Friend WithEvents ComboBoxAlignment As ComboBox
    Friend WithEvents Label1 As Label
    Friend WithEvents Label2 As Label
    Friend WithEvents Label3 As Label
    Friend WithEvents PanelPreview As Panel
    Friend WithEvents Label4 As Label
    Friend WithEvents ButtonCancel As Button
    Friend WithEvents ButtonOK As Button
End Class
