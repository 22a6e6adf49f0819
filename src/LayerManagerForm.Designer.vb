<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class LayerManagerForm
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
        Me.toolStrip = New System.Windows.Forms.ToolStrip()
        Me.btnNew = New System.Windows.Forms.ToolStripButton()
        Me.btnDelete = New System.Windows.Forms.ToolStripButton()
        Me.btnSetActive = New System.Windows.Forms.ToolStripButton()
        Me.sep1 = New System.Windows.Forms.ToolStripSeparator()
        Me.btnRefresh = New System.Windows.Forms.ToolStripButton()
        Me.dgvLayers = New System.Windows.Forms.DataGridView()
        Me.colStatus = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colName = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colVisible = New System.Windows.Forms.DataGridViewCheckBoxColumn()
        Me.colFrozen = New System.Windows.Forms.DataGridViewCheckBoxColumn()
        Me.colLocked = New System.Windows.Forms.DataGridViewCheckBoxColumn()
        Me.colColor = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colLineType = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colLineWeight = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.statusStrip = New System.Windows.Forms.StatusStrip()
        Me.lblStatus = New System.Windows.Forms.ToolStripStatusLabel()
        Me.btnClose = New System.Windows.Forms.Button()
        Me.toolStrip.SuspendLayout()
        CType(Me.dgvLayers, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.statusStrip.SuspendLayout()
        Me.SuspendLayout()
        '
        'toolStrip
        '
        Me.toolStrip.ImageScalingSize = New System.Drawing.Size(20, 20)
        Me.toolStrip.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.btnNew, Me.btnDelete, Me.btnSetActive, Me.sep1, Me.btnRefresh})
        Me.toolStrip.Location = New System.Drawing.Point(0, 0)
        Me.toolStrip.Name = "toolStrip"
        Me.toolStrip.Size = New System.Drawing.Size(760, 27)
        Me.toolStrip.TabIndex = 0
        '
        'btnNew
        '
        Me.btnNew.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.btnNew.Name = "btnNew"
        Me.btnNew.Size = New System.Drawing.Size(85, 24)
        Me.btnNew.Text = "Yeni Katman"
        Me.btnNew.ToolTipText = "Yeni katman ekle"
        '
        'btnDelete
        '
        Me.btnDelete.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.btnDelete.Name = "btnDelete"
        Me.btnDelete.Size = New System.Drawing.Size(35, 24)
        Me.btnDelete.Text = "Sil"
        Me.btnDelete.ToolTipText = "Seçili katmanı sil"
        '
        'btnSetActive
        '
        Me.btnSetActive.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.btnSetActive.Name = "btnSetActive"
        Me.btnSetActive.Size = New System.Drawing.Size(65, 24)
        Me.btnSetActive.Text = "Aktif Yap"
        Me.btnSetActive.ToolTipText = "Seçili katmanı aktif yap"
        '
        'sep1
        '
        Me.sep1.Name = "sep1"
        Me.sep1.Size = New System.Drawing.Size(6, 27)
        '
        'btnRefresh
        '
        Me.btnRefresh.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.btnRefresh.Name = "btnRefresh"
        Me.btnRefresh.Size = New System.Drawing.Size(52, 24)
        Me.btnRefresh.Text = "Yenile"
        Me.btnRefresh.ToolTipText = "Listeyi yenile"
        '
        'dgvLayers
        '
        Me.dgvLayers.AllowUserToAddRows = False
        Me.dgvLayers.AllowUserToDeleteRows = False
        Me.dgvLayers.AllowUserToResizeRows = False
        Me.dgvLayers.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.dgvLayers.BackgroundColor = System.Drawing.SystemColors.Window
        Me.dgvLayers.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.dgvLayers.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgvLayers.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.colStatus, Me.colName, Me.colVisible, Me.colFrozen, Me.colLocked, Me.colColor, Me.colLineType, Me.colLineWeight})
        Me.dgvLayers.EditMode = System.Windows.Forms.DataGridViewEditMode.EditOnEnter
        Me.dgvLayers.Location = New System.Drawing.Point(0, 30)
        Me.dgvLayers.MultiSelect = True
        Me.dgvLayers.Name = "dgvLayers"
        Me.dgvLayers.RowHeadersVisible = False
        Me.dgvLayers.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.dgvLayers.Size = New System.Drawing.Size(760, 350)
        Me.dgvLayers.TabIndex = 1
        '
        'colStatus
        '
        Me.colStatus.HeaderText = ""
        Me.colStatus.Name = "colStatus"
        Me.colStatus.ReadOnly = True
        Me.colStatus.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.colStatus.Width = 30
        '
        'colName
        '
        Me.colName.HeaderText = "Ad"
        Me.colName.Name = "colName"
        Me.colName.ReadOnly = True
        Me.colName.Width = 180
        '
        'colVisible
        '
        Me.colVisible.HeaderText = "Açık"
        Me.colVisible.Name = "colVisible"
        Me.colVisible.Width = 55
        '
        'colFrozen
        '
        Me.colFrozen.HeaderText = "Dondur"
        Me.colFrozen.Name = "colFrozen"
        Me.colFrozen.Width = 65
        '
        'colLocked
        '
        Me.colLocked.HeaderText = "Kilit"
        Me.colLocked.Name = "colLocked"
        Me.colLocked.Width = 55
        '
        'colColor
        '
        Me.colColor.HeaderText = "Renk"
        Me.colColor.Name = "colColor"
        Me.colColor.ReadOnly = True
        Me.colColor.Width = 90
        '
        'colLineType
        '
        Me.colLineType.HeaderText = "Çizgi Tipi"
        Me.colLineType.Name = "colLineType"
        Me.colLineType.ReadOnly = True
        Me.colLineType.Width = 100
        '
        'colLineWeight
        '
        Me.colLineWeight.HeaderText = "Kalınlık"
        Me.colLineWeight.Name = "colLineWeight"
        Me.colLineWeight.ReadOnly = True
        Me.colLineWeight.Width = 70
        '
        'statusStrip
        '
        Me.statusStrip.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.lblStatus})
        Me.statusStrip.Location = New System.Drawing.Point(0, 408)
        Me.statusStrip.Name = "statusStrip"
        Me.statusStrip.Size = New System.Drawing.Size(760, 22)
        Me.statusStrip.TabIndex = 2
        '
        'lblStatus
        '
        Me.lblStatus.Name = "lblStatus"
        Me.lblStatus.Size = New System.Drawing.Size(100, 17)
        Me.lblStatus.Text = "Hazır"
        '
        'btnClose
        '
        Me.btnClose.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnClose.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.btnClose.Location = New System.Drawing.Point(670, 380)
        Me.btnClose.Name = "btnClose"
        Me.btnClose.Size = New System.Drawing.Size(80, 25)
        Me.btnClose.TabIndex = 3
        Me.btnClose.Text = "Kapat"
        Me.btnClose.UseVisualStyleBackColor = True
        '
        'LayerManagerForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 15.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.btnClose
        Me.ClientSize = New System.Drawing.Size(760, 430)
        Me.Controls.Add(Me.btnClose)
        Me.Controls.Add(Me.statusStrip)
        Me.Controls.Add(Me.dgvLayers)
        Me.Controls.Add(Me.toolStrip)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.Sizable
        Me.MaximizeBox = True
        Me.MinimizeBox = False
        Me.MinimumSize = New System.Drawing.Size(600, 400)
        Me.Name = "LayerManagerForm"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Katman Yöneticisi"
        Me.toolStrip.ResumeLayout(False)
        Me.toolStrip.PerformLayout()
        CType(Me.dgvLayers, System.ComponentModel.ISupportInitialize).EndInit()
        Me.statusStrip.ResumeLayout(False)
        Me.statusStrip.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents toolStrip As System.Windows.Forms.ToolStrip
    Friend WithEvents btnNew As ToolStripButton
    Friend WithEvents btnDelete As ToolStripButton
    Friend WithEvents btnSetActive As ToolStripButton
    Friend WithEvents sep1 As ToolStripSeparator
    Friend WithEvents btnRefresh As ToolStripButton
    Friend WithEvents dgvLayers As DataGridView
    Friend WithEvents colStatus As DataGridViewTextBoxColumn
    Friend WithEvents colName As DataGridViewTextBoxColumn
    Friend WithEvents colVisible As DataGridViewCheckBoxColumn
    Friend WithEvents colFrozen As DataGridViewCheckBoxColumn
    Friend WithEvents colLocked As DataGridViewCheckBoxColumn
    Friend WithEvents colColor As DataGridViewTextBoxColumn
    Friend WithEvents colLineType As DataGridViewTextBoxColumn
    Friend WithEvents colLineWeight As DataGridViewTextBoxColumn
    Friend WithEvents statusStrip As System.Windows.Forms.StatusStrip
    Friend WithEvents lblStatus As ToolStripStatusLabel
    Friend WithEvents btnClose As Button
End Class
