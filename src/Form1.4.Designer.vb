Partial Class Form1
    Inherits System.Windows.Forms.Form

    Friend WithEvents LayerCizgiTipComboBox1 As ComboBox
    Friend WithEvents LayerRenkComboBox1 As ComboBox
    Friend WithEvents LayerCizgiKalinlikComboBox1 As ComboBox
    Friend WithEvents ArkaplanRengiToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents Btn_Polyline As Button
    Friend WithEvents Label1 As Label
    Friend WithEvents ProgressBarToolStrip As ToolStripProgressBar
    Friend WithEvents ProgressLabelToolStrip As ToolStripStatusLabel
    Friend WithEvents ToolStripMenuItem_Strech As ToolStripMenuItem
    Friend WithEvents ExtendToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents Btn_ZoomExtends As Button
    Friend WithEvents BtnEllips As Button
    Friend WithEvents BtnSpline As Button
    Friend WithEvents BtnArc As Button
    Friend WithEvents ArcToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents EllipseToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents SplineToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents BlokYapToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents CMS_Snaps As ContextMenuStrip
    Friend WithEvents EndpointToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ChxBx_CenterSnap As CheckBox
    Friend WithEvents ChxBx_MidpointSnap As CheckBox
    Friend WithEvents ChxBx_EndpointSnap As CheckBox
    Friend WithEvents BtnExplode As Button
    Friend WithEvents ToolStripMenuItem3 As ToolStripMenuItem
    Friend WithEvents ModifiersPanelToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents TextStyleComboBox As ComboBox
    Friend WithEvents YaziStilleriToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents YazdirToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ChkBx_Kesisim As CheckBox
    Friend WithEvents ChkBx_Perpendicular As CheckBox
    Friend WithEvents Btn_ParallelRef As Button
    Friend WithEvents DegistirPaneli As Panel
    Friend WithEvents BtnScale As Button
    Friend WithEvents BtnStrech As Button
    Friend WithEvents BtnExtend As Button
    Friend WithEvents BtnChamfer As Button
    Friend WithEvents BtnPaste As Button
    Friend WithEvents BtnFillet As Button
    Friend WithEvents BtnCopy As Button
    Friend WithEvents BtnRotate As Button
    Friend WithEvents BtnCut As Button
    Friend WithEvents BtnMirror As Button
End Class
