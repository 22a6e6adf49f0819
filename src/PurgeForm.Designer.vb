<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class PurgeForm
    Inherits System.Windows.Forms.Form

    Friend WithEvents lblInfo As Label
    Friend WithEvents ChkLayers As CheckBox
    Friend WithEvents ChkTextStyles As CheckBox
    Friend WithEvents ChkDimStyles As CheckBox
    Friend WithEvents ChkBlocks As CheckBox
    Friend WithEvents lblPreview As Label
    Friend WithEvents LstOnizleme As ListBox
    Friend WithEvents BtnPurge As Button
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
        Me.lblInfo = New System.Windows.Forms.Label()
        Me.ChkLayers = New System.Windows.Forms.CheckBox()
        Me.ChkTextStyles = New System.Windows.Forms.CheckBox()
        Me.ChkDimStyles = New System.Windows.Forms.CheckBox()
        Me.ChkBlocks = New System.Windows.Forms.CheckBox()
        Me.lblPreview = New System.Windows.Forms.Label()
        Me.LstOnizleme = New System.Windows.Forms.ListBox()
        Me.BtnPurge = New System.Windows.Forms.Button()
        Me.BtnIptal = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'lblInfo
        '
        Me.lblInfo.AutoSize = True
        Me.lblInfo.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Italic)
        Me.lblInfo.ForeColor = System.Drawing.Color.DimGray
        Me.lblInfo.Location = New System.Drawing.Point(15, 10)
        Me.lblInfo.Name = "lblInfo"
        Me.lblInfo.Size = New System.Drawing.Size(447, 15)
        Me.lblInfo.TabIndex = 0
        Me.lblInfo.Text = "Kullanılmayan tanımlar temizlenecek. Silinmeyecek öğeleri seçimle kısıtlayabilirsi" &
    "niz."
        '
        'ChkLayers
        '
        Me.ChkLayers.AutoSize = True
        Me.ChkLayers.Checked = True
        Me.ChkLayers.CheckState = System.Windows.Forms.CheckState.Checked
        Me.ChkLayers.Location = New System.Drawing.Point(18, 40)
        Me.ChkLayers.Name = "ChkLayers"
        Me.ChkLayers.Size = New System.Drawing.Size(174, 19)
        Me.ChkLayers.TabIndex = 1
        Me.ChkLayers.Text = "Kullanılmayan katmanları sil"
        Me.ChkLayers.UseVisualStyleBackColor = True
        '
        'ChkTextStyles
        '
        Me.ChkTextStyles.AutoSize = True
        Me.ChkTextStyles.Checked = True
        Me.ChkTextStyles.CheckState = System.Windows.Forms.CheckState.Checked
        Me.ChkTextStyles.Location = New System.Drawing.Point(18, 68)
        Me.ChkTextStyles.Name = "ChkTextStyles"
        Me.ChkTextStyles.Size = New System.Drawing.Size(182, 19)
        Me.ChkTextStyles.TabIndex = 2
        Me.ChkTextStyles.Text = "Kullanılmayan yazı stillerini sil"
        Me.ChkTextStyles.UseVisualStyleBackColor = True
        '
        'ChkDimStyles
        '
        Me.ChkDimStyles.AutoSize = True
        Me.ChkDimStyles.Checked = True
        Me.ChkDimStyles.CheckState = System.Windows.Forms.CheckState.Checked
        Me.ChkDimStyles.Location = New System.Drawing.Point(18, 96)
        Me.ChkDimStyles.Name = "ChkDimStyles"
        Me.ChkDimStyles.Size = New System.Drawing.Size(185, 19)
        Me.ChkDimStyles.TabIndex = 3
        Me.ChkDimStyles.Text = "Kullanılmayan ölçü stillerini sil"
        Me.ChkDimStyles.UseVisualStyleBackColor = True
        '
        'ChkBlocks
        '
        Me.ChkBlocks.AutoSize = True
        Me.ChkBlocks.Checked = True
        Me.ChkBlocks.CheckState = System.Windows.Forms.CheckState.Checked
        Me.ChkBlocks.Location = New System.Drawing.Point(18, 124)
        Me.ChkBlocks.Name = "ChkBlocks"
        Me.ChkBlocks.Size = New System.Drawing.Size(201, 19)
        Me.ChkBlocks.TabIndex = 4
        Me.ChkBlocks.Text = "Kullanılmayan blok tanımlarını sil"
        Me.ChkBlocks.UseVisualStyleBackColor = True
        '
        'lblPreview
        '
        Me.lblPreview.AutoSize = True
        Me.lblPreview.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Bold)
        Me.lblPreview.Location = New System.Drawing.Point(15, 155)
        Me.lblPreview.Name = "lblPreview"
        Me.lblPreview.Size = New System.Drawing.Size(161, 15)
        Me.lblPreview.TabIndex = 5
        Me.lblPreview.Text = "Silinecek öğeler (önizleme):"
        '
        'LstOnizleme
        '
        Me.LstOnizleme.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.LstOnizleme.Font = New System.Drawing.Font("Consolas", 9.0!)
        Me.LstOnizleme.FormattingEnabled = True
        Me.LstOnizleme.ItemHeight = 14
        Me.LstOnizleme.Location = New System.Drawing.Point(18, 178)
        Me.LstOnizleme.Name = "LstOnizleme"
        Me.LstOnizleme.Size = New System.Drawing.Size(560, 214)
        Me.LstOnizleme.TabIndex = 6
        '
        'BtnPurge
        '
        Me.BtnPurge.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.BtnPurge.Location = New System.Drawing.Point(370, 405)
        Me.BtnPurge.Name = "BtnPurge"
        Me.BtnPurge.Size = New System.Drawing.Size(140, 30)
        Me.BtnPurge.TabIndex = 7
        Me.BtnPurge.Text = "Temizle (PURGE)"
        Me.BtnPurge.UseVisualStyleBackColor = True
        '
        'BtnIptal
        '
        Me.BtnIptal.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.BtnIptal.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.BtnIptal.Location = New System.Drawing.Point(518, 405)
        Me.BtnIptal.Name = "BtnIptal"
        Me.BtnIptal.Size = New System.Drawing.Size(80, 30)
        Me.BtnIptal.TabIndex = 8
        Me.BtnIptal.Text = "İptal"
        Me.BtnIptal.UseVisualStyleBackColor = True
        '
        'PurgeForm
        '
        Me.AcceptButton = Me.BtnPurge
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 15.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.BtnIptal
        Me.ClientSize = New System.Drawing.Size(610, 450)
        Me.Controls.Add(Me.BtnIptal)
        Me.Controls.Add(Me.BtnPurge)
        Me.Controls.Add(Me.LstOnizleme)
        Me.Controls.Add(Me.lblPreview)
        Me.Controls.Add(Me.ChkBlocks)
        Me.Controls.Add(Me.ChkDimStyles)
        Me.Controls.Add(Me.ChkTextStyles)
        Me.Controls.Add(Me.ChkLayers)
        Me.Controls.Add(Me.lblInfo)
        Me.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "PurgeForm"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "PURGE — Kullanılmayan Tanımları Temizle"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
