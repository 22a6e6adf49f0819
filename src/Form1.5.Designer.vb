Partial Class Form1
    Inherits System.Windows.Forms.Form

    Friend WithEvents BtnMove As Button
    Friend WithEvents BtnErase As Button
    Friend WithEvents BtnMakeBlock As Button
    Friend WithEvents HakkındaToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents WelveZaHakkındaToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents GuncellemeleriKontrolEtToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents OnlineYardimToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents SorunSorunİletToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents CizimAraclariPaneliniGizlegosterToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents BtnMatchPrpperities As Button
    Friend WithEvents MatchProperitiesToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents OzelliklerPenceresiniGsterToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents BtnTumKatmanlariAc As Button
    Friend WithEvents BtnTumKatmanKapa As Button
    Friend WithEvents BtnScNesneKatmanKapa As Button
    Friend WithEvents Btn_TumKatmanKilitle As Button
    Friend WithEvents BtnTumKatmanKilitAc As Button
    Friend WithEvents BtnOncekiSecim As Button
    Friend WithEvents ZoomPreviousToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents Btn_ZoomPrevious As Button
    Friend WithEvents BtnCopyBasem As Button
    Friend WithEvents BtnIvertSelection As Button
    Friend WithEvents BtnKatmanAyarlari As Button
    Friend WithEvents BtnMTEXT As Button
    Friend WithEvents BtnPoint As Button
    Friend WithEvents KomutKullanımİpuçarıToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ChkBxLWTONOFF As CheckBox
    Friend WithEvents DimensionStylesToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents Cmbx_DimStyles As ComboBox
    Friend WithEvents ChkBx_GridSnap As CheckBox
    Friend WithEvents BtnBulDegistir As Button
    Friend WithEvents BulDeğiştirToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents TıklamalıAkıllıAlanfaaToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents BtnZoomWindow As Button
    Friend WithEvents Btn_AlanOlc As Button
    Friend WithEvents Btn_Faa As Button
    Friend WithEvents FastAreafaaToolStripMenuItem As ToolStripMenuItem
End Class
