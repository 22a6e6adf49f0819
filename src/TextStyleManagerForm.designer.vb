<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class TextStyleManagerForm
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
        Me.LblBaslik = New System.Windows.Forms.Label()
        Me.LstStyles = New System.Windows.Forms.ListBox()
        Me.LblInfo = New System.Windows.Forms.Label()
        Me.BtnYeni = New System.Windows.Forms.Button()
        Me.BtnDuzenle = New System.Windows.Forms.Button()
        Me.BtnSil = New System.Windows.Forms.Button()
        Me.BtnAktifYap = New System.Windows.Forms.Button()
        Me.BtnKapat = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'LblBaslik
        '
        Me.LblBaslik.AutoSize = True
        Me.LblBaslik.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Bold)
        Me.LblBaslik.Location = New System.Drawing.Point(15, 12)
        Me.LblBaslik.Name = "LblBaslik"
        Me.LblBaslik.Size = New System.Drawing.Size(140, 20)
        Me.LblBaslik.TabIndex = 0
        Me.LblBaslik.Text = "Tanımlı Yazı Stilleri:"
        '
        'LstStyles
        '
        Me.LstStyles.Font = New System.Drawing.Font("Segoe UI", 10.0!)
        Me.LstStyles.FormattingEnabled = True
        Me.LstStyles.IntegralHeight = False
        Me.LstStyles.ItemHeight = 23
        Me.LstStyles.Location = New System.Drawing.Point(15, 35)
        Me.LstStyles.Name = "LstStyles"
        Me.LstStyles.Size = New System.Drawing.Size(375, 340)
        Me.LstStyles.TabIndex = 1
        '
        'LblInfo
        '
        Me.LblInfo.AutoSize = True
        Me.LblInfo.ForeColor = System.Drawing.Color.Gray
        Me.LblInfo.Location = New System.Drawing.Point(15, 380)
        Me.LblInfo.Name = "LblInfo"
        Me.LblInfo.Size = New System.Drawing.Size(0, 20)
        Me.LblInfo.TabIndex = 2
        '
        'BtnYeni
        '
        Me.BtnYeni.Location = New System.Drawing.Point(15, 405)
        Me.BtnYeni.Name = "BtnYeni"
        Me.BtnYeni.Size = New System.Drawing.Size(80, 30)
        Me.BtnYeni.TabIndex = 3
        Me.BtnYeni.Text = "+ Yeni"
        Me.BtnYeni.UseVisualStyleBackColor = True
        '
        'BtnDuzenle
        '
        Me.BtnDuzenle.Location = New System.Drawing.Point(100, 405)
        Me.BtnDuzenle.Name = "BtnDuzenle"
        Me.BtnDuzenle.Size = New System.Drawing.Size(80, 30)
        Me.BtnDuzenle.TabIndex = 4
        Me.BtnDuzenle.Text = "Düzenle"
        Me.BtnDuzenle.UseVisualStyleBackColor = True
        '
        'BtnSil
        '
        Me.BtnSil.Location = New System.Drawing.Point(185, 405)
        Me.BtnSil.Name = "BtnSil"
        Me.BtnSil.Size = New System.Drawing.Size(80, 30)
        Me.BtnSil.TabIndex = 5
        Me.BtnSil.Text = "Sil"
        Me.BtnSil.UseVisualStyleBackColor = True
        '
        'BtnAktifYap
        '
        Me.BtnAktifYap.Location = New System.Drawing.Point(270, 405)
        Me.BtnAktifYap.Name = "BtnAktifYap"
        Me.BtnAktifYap.Size = New System.Drawing.Size(120, 30)
        Me.BtnAktifYap.TabIndex = 6
        Me.BtnAktifYap.Text = "Aktif Yap"
        Me.BtnAktifYap.UseVisualStyleBackColor = True
        '
        'BtnKapat
        '
        Me.BtnKapat.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.BtnKapat.Location = New System.Drawing.Point(310, 440)
        Me.BtnKapat.Name = "BtnKapat"
        Me.BtnKapat.Size = New System.Drawing.Size(80, 28)
        Me.BtnKapat.TabIndex = 7
        Me.BtnKapat.Text = "Kapat"
        Me.BtnKapat.UseVisualStyleBackColor = True
        '
        'TextStyleManagerForm
        '
        Me.AcceptButton = Me.BtnKapat
        Me.AutoScaleDimensions = New System.Drawing.SizeF(8.0!, 20.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.BtnKapat
        Me.ClientSize = New System.Drawing.Size(420, 480)
        Me.Controls.Add(Me.BtnKapat)
        Me.Controls.Add(Me.BtnAktifYap)
        Me.Controls.Add(Me.BtnSil)
        Me.Controls.Add(Me.BtnDuzenle)
        Me.Controls.Add(Me.BtnYeni)
        Me.Controls.Add(Me.LblInfo)
        Me.Controls.Add(Me.LstStyles)
        Me.Controls.Add(Me.LblBaslik)
        Me.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "TextStyleManagerForm"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Yazı Stilleri"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents LblBaslik As Label
    Friend WithEvents LstStyles As ListBox
    Friend WithEvents LblInfo As Label
    Friend WithEvents BtnYeni As Button
    Friend WithEvents BtnDuzenle As Button
    Friend WithEvents BtnSil As Button
    Friend WithEvents BtnAktifYap As Button
    Friend WithEvents BtnKapat As Button
End Class
