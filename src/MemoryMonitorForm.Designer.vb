<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class MemoryMonitorForm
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
        Me.components = New System.ComponentModel.Container()
        Dim ChartArea1 As System.Windows.Forms.DataVisualization.Charting.ChartArea = New System.Windows.Forms.DataVisualization.Charting.ChartArea()
        Dim Series1 As System.Windows.Forms.DataVisualization.Charting.Series = New System.Windows.Forms.DataVisualization.Charting.Series()
        Me.ChartRAM = New System.Windows.Forms.DataVisualization.Charting.Chart()
        Me.LstStats = New System.Windows.Forms.ListView()
        Me.ColMetric = New System.Windows.Forms.ColumnHeader()
        Me.ColValue = New System.Windows.Forms.ColumnHeader()
        Me.ColStatus = New System.Windows.Forms.ColumnHeader()
        Me.BottomPanel = New System.Windows.Forms.Panel()
        Me.BtnPanel = New System.Windows.Forms.FlowLayoutPanel()
        Me.BtnGC = New System.Windows.Forms.Button()
        Me.BtnExport = New System.Windows.Forms.Button()
        Me.BtnReset = New System.Windows.Forms.Button()
        Me.LblStatus = New System.Windows.Forms.Label()
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        CType(Me.ChartRAM, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.BottomPanel.SuspendLayout()
        Me.BtnPanel.SuspendLayout()
        Me.SuspendLayout()
        '
        'ChartRAM
        '
        Me.ChartRAM.BorderlineColor = System.Drawing.Color.LightGray
        Me.ChartRAM.BorderlineDashStyle = System.Windows.Forms.DataVisualization.Charting.ChartDashStyle.Solid
        ChartArea1.BackColor = System.Drawing.Color.White
        ChartArea1.Name = "ChartAreaMain"
        Me.ChartRAM.ChartAreas.Add(ChartArea1)
        Me.ChartRAM.Dock = System.Windows.Forms.DockStyle.Top
        Me.ChartRAM.Location = New System.Drawing.Point(0, 0)
        Me.ChartRAM.Name = "ChartRAM"
        Series1.BorderWidth = 2
        Series1.ChartArea = "ChartAreaMain"
        Series1.ChartType = System.Windows.Forms.DataVisualization.Charting.SeriesChartType.FastLine
        Series1.Color = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(120, Byte), Integer), CType(CType(215, Byte), Integer))
        Series1.Name = "RAM"
        Me.ChartRAM.Series.Add(Series1)
        Me.ChartRAM.Size = New System.Drawing.Size(560, 260)
        Me.ChartRAM.TabIndex = 0
        '
        'LstStats
        '
        Me.LstStats.BackColor = System.Drawing.Color.White
        Me.LstStats.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.ColMetric, Me.ColValue, Me.ColStatus})
        Me.LstStats.Dock = System.Windows.Forms.DockStyle.Fill
        Me.LstStats.Font = New System.Drawing.Font("Consolas", 9.0!)
        Me.LstStats.FullRowSelect = True
        Me.LstStats.GridLines = True
        Me.LstStats.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.Nonclickable
        Me.LstStats.Location = New System.Drawing.Point(0, 260)
        Me.LstStats.MultiSelect = False
        Me.LstStats.Name = "LstStats"
        Me.LstStats.Size = New System.Drawing.Size(560, 280)
        Me.LstStats.TabIndex = 1
        Me.LstStats.UseCompatibleStateImageBehavior = False
        Me.LstStats.View = System.Windows.Forms.View.Details
        '
        'ColMetric
        '
        Me.ColMetric.Text = "Metrik"
        Me.ColMetric.Width = 220
        '
        'ColValue
        '
        Me.ColValue.Text = "Değer"
        Me.ColValue.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.ColValue.Width = 140
        '
        'ColStatus
        '
        Me.ColStatus.Text = "Durum"
        Me.ColStatus.Width = 140
        '
        'BottomPanel
        '
        Me.BottomPanel.BackColor = System.Drawing.Color.FromArgb(CType(CType(240, Byte), Integer), CType(CType(240, Byte), Integer), CType(CType(245, Byte), Integer))
        Me.BottomPanel.Controls.Add(Me.BtnPanel)
        Me.BottomPanel.Controls.Add(Me.LblStatus)
        Me.BottomPanel.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.BottomPanel.Location = New System.Drawing.Point(0, 540)
        Me.BottomPanel.Name = "BottomPanel"
        Me.BottomPanel.Padding = New System.Windows.Forms.Padding(8)
        Me.BottomPanel.Size = New System.Drawing.Size(560, 80)
        Me.BottomPanel.TabIndex = 2
        '
        'BtnPanel
        '
        Me.BtnPanel.Controls.Add(Me.BtnGC)
        Me.BtnPanel.Controls.Add(Me.BtnExport)
        Me.BtnPanel.Controls.Add(Me.BtnReset)
        Me.BtnPanel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.BtnPanel.Location = New System.Drawing.Point(8, 32)
        Me.BtnPanel.Name = "BtnPanel"
        Me.BtnPanel.Size = New System.Drawing.Size(544, 40)
        Me.BtnPanel.TabIndex = 1
        '
        'BtnGC
        '
        Me.BtnGC.BackColor = System.Drawing.Color.FromArgb(CType(CType(200, Byte), Integer), CType(CType(80, Byte), Integer), CType(CType(80, Byte), Integer))
        Me.BtnGC.Cursor = System.Windows.Forms.Cursors.Hand
        Me.BtnGC.FlatAppearance.BorderSize = 0
        Me.BtnGC.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.BtnGC.Font = New System.Drawing.Font("Segoe UI", 8.5!, System.Drawing.FontStyle.Bold)
        Me.BtnGC.ForeColor = System.Drawing.Color.White
        Me.BtnGC.Location = New System.Drawing.Point(3, 3)
        Me.BtnGC.Name = "BtnGC"
        Me.BtnGC.Size = New System.Drawing.Size(120, 32)
        Me.BtnGC.TabIndex = 0
        Me.BtnGC.Text = "🗑 GC Zorla"
        Me.BtnGC.UseVisualStyleBackColor = False
        '
        'BtnExport
        '
        Me.BtnExport.BackColor = System.Drawing.Color.FromArgb(CType(CType(80, Byte), Integer), CType(CType(140, Byte), Integer), CType(CType(200, Byte), Integer))
        Me.BtnExport.Cursor = System.Windows.Forms.Cursors.Hand
        Me.BtnExport.FlatAppearance.BorderSize = 0
        Me.BtnExport.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.BtnExport.Font = New System.Drawing.Font("Segoe UI", 8.5!, System.Drawing.FontStyle.Bold)
        Me.BtnExport.ForeColor = System.Drawing.Color.White
        Me.BtnExport.Location = New System.Drawing.Point(129, 3)
        Me.BtnExport.Name = "BtnExport"
        Me.BtnExport.Size = New System.Drawing.Size(120, 32)
        Me.BtnExport.TabIndex = 1
        Me.BtnExport.Text = "💾 CSV Export"
        Me.BtnExport.UseVisualStyleBackColor = False
        '
        'BtnReset
        '
        Me.BtnReset.BackColor = System.Drawing.Color.Gray
        Me.BtnReset.Cursor = System.Windows.Forms.Cursors.Hand
        Me.BtnReset.FlatAppearance.BorderSize = 0
        Me.BtnReset.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.BtnReset.Font = New System.Drawing.Font("Segoe UI", 8.5!, System.Drawing.FontStyle.Bold)
        Me.BtnReset.ForeColor = System.Drawing.Color.White
        Me.BtnReset.Location = New System.Drawing.Point(255, 3)
        Me.BtnReset.Name = "BtnReset"
        Me.BtnReset.Size = New System.Drawing.Size(120, 32)
        Me.BtnReset.TabIndex = 2
        Me.BtnReset.Text = "↻ Sıfırla"
        Me.BtnReset.UseVisualStyleBackColor = False
        '
        'LblStatus
        '
        Me.LblStatus.Dock = System.Windows.Forms.DockStyle.Top
        Me.LblStatus.Font = New System.Drawing.Font("Segoe UI", 8.0!)
        Me.LblStatus.ForeColor = System.Drawing.Color.DimGray
        Me.LblStatus.Location = New System.Drawing.Point(8, 8)
        Me.LblStatus.Name = "LblStatus"
        Me.LblStatus.Size = New System.Drawing.Size(544, 24)
        Me.LblStatus.TabIndex = 0
        Me.LblStatus.Text = "Hazır"
        Me.LblStatus.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Timer1
        '
        Me.Timer1.Interval = 500
        '
        'MemoryMonitorForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 15.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(245, Byte), Integer), CType(CType(245, Byte), Integer), CType(CType(248, Byte), Integer))
        Me.ClientSize = New System.Drawing.Size(560, 620)
        Me.Controls.Add(Me.LstStats)
        Me.Controls.Add(Me.BottomPanel)
        Me.Controls.Add(Me.ChartRAM)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.SizableToolWindow
        Me.MinimumSize = New System.Drawing.Size(450, 500)
        Me.Name = "MemoryMonitorForm"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "🧠 Bellek İzleyici — WelveZa"
        CType(Me.ChartRAM, System.ComponentModel.ISupportInitialize).EndInit()
        Me.BottomPanel.ResumeLayout(False)
        Me.BtnPanel.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents ChartRAM As System.Windows.Forms.DataVisualization.Charting.Chart
    Friend WithEvents ChartArea1 As System.Windows.Forms.DataVisualization.Charting.ChartArea
    Friend WithEvents SeriesRAM As System.Windows.Forms.DataVisualization.Charting.Series
    Friend WithEvents LstStats As ListView
    Friend WithEvents ColMetric As ColumnHeader
    Friend WithEvents ColValue As ColumnHeader
    Friend WithEvents ColStatus As ColumnHeader
    Friend WithEvents BottomPanel As Panel
    Friend WithEvents BtnPanel As FlowLayoutPanel
    Friend WithEvents BtnGC As Button
    Friend WithEvents BtnExport As Button
    Friend WithEvents BtnReset As Button
    Friend WithEvents LblStatus As Label
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
End Class
