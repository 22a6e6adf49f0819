Partial Class Form1
    Inherits System.Windows.Forms.Form

    Friend WithEvents ZoomExtendsToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents PanToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Friend WithEvents SecimSekliToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents BirimsecComboBox As ComboBox
    Friend WithEvents GridCheckBox1 As CheckBox
    Friend WithEvents SelectToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents AllToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents AyarlarToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents LayerManager As ToolStripMenuItem
    Friend WithEvents MultilineAyariToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents PanelCanvas As Panel
    Friend WithEvents PencereIleSecToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents TemasliSecToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents OrthoToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents EntityPaneli As Panel
    Friend WithEvents Btn_Line As Button
    Friend WithEvents Btn_MultiLine As Button
    Friend WithEvents Btn_Circle As Button
    Friend WithEvents BtnRectang As Button
    Friend WithEvents TextAyarlariToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents Btn_Text As Button
    Friend WithEvents TRIMBUTONU As Button
    Friend WithEvents ÖlçülendirmeToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents DimLinearToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents DimAlignedToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents BtnDimLinear As Button
    Friend WithEvents BtnDimAligned As Button
    Friend WithEvents BtnOffset As Button
    Friend WithEvents PropertiesToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents TaraToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents HatchToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents InHatch1ToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents InHatch2ToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents HatchAyarlariToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents AreaCalcToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents BoundryToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents StatusLabelSnap As ToolStripStatusLabel
    Friend WithEvents OrthoToolStripStatusLabel As ToolStripStatusLabel
End Class
