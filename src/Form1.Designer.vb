Partial Class Form1
    Inherits System.Windows.Forms.Form

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Form1))
        Me.DurumCubugu = New System.Windows.Forms.StatusStrip()
        Me.KomutAdiToolStripStatusLabel1 = New System.Windows.Forms.ToolStripStatusLabel()
        Me.KoordinatBilgisiStatus = New System.Windows.Forms.ToolStripStatusLabel()
        Me.StatusLabelX = New System.Windows.Forms.ToolStripStatusLabel()
        Me.StatusLabelY = New System.Windows.Forms.ToolStripStatusLabel()
        Me.StatusLabelKatman = New System.Windows.Forms.ToolStripStatusLabel()
        Me.StatusLabelSnap = New System.Windows.Forms.ToolStripStatusLabel()
        Me.OrthoToolStripStatusLabel = New System.Windows.Forms.ToolStripStatusLabel()
        Me.ProgressBarToolStrip = New System.Windows.Forms.ToolStripProgressBar()
        Me.ProgressLabelToolStrip = New System.Windows.Forms.ToolStripStatusLabel()
        Me.UstMenu = New System.Windows.Forms.MenuStrip()
        Me.DosyaAcKisayolu = New System.Windows.Forms.ToolStripMenuItem()
        Me.KaydetKisayolu = New System.Windows.Forms.ToolStripMenuItem()
        Me.YeniCizimKisayolu = New System.Windows.Forms.ToolStripMenuItem()
        Me.FarkliKaydetKisayolu = New System.Windows.Forms.ToolStripMenuItem()
        Me.YazdirmakToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem()
        Me.Bosluk1 = New System.Windows.Forms.ToolStripMenuItem()
        Me.UstMenu_Undocu = New System.Windows.Forms.ToolStripMenuItem()
        Me.UstMenu_Redocu = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem()
        Me.DosyaToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem()
        Me.ACToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.YeniToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.KaydetToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.YazdirToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.FarkliKaydetToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.CIKToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.CizToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.LineToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.CircleToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.RectangleToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.PolylineToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ArcToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.PoligonToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.EllipseToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.SplineToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.PointToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.MultilineToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.TextToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.TaraToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.HatchToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.InHatch1ToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.InHatch2ToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.BoundryToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.DegistirToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.MoveToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.RotateToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.MirrorToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.OffsetToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ScaleToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.TrimToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ChamferToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.FilletToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ExtendToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItem_Strech = New System.Windows.Forms.ToolStripMenuItem()
        Me.ExplodePatlatToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.CutToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.CopyToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.PasteToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.BlokYapToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.MatchProperitiesToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.BulDeğiştirToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.CopybasecbToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.PurgeToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.EsitParcalaraBolDivideToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.BreakMiktarliToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem()
        Me.BreakAtPointToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem()
        Me.GoruntuToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ZoomInToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ZoomOutToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ZoomPreviousToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ZoomWindowToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ZoomExtendsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.PanToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.PropertiesToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.SecimSekliToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.SelectToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.AllToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.PencereIleSecToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.TemasliSecToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.OzellikleSecimQSToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ÖlçülendirmeToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.DimLinearToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.DimAlignedToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.AciOlcerDimAngularToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.DimcontineuToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.AreaCalcToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.FastAreafaaToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.AyarlarToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.LayerManager = New System.Windows.Forms.ToolStripMenuItem()
        Me.MultilineAyariToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.OrthoToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.TextAyarlariToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.YaziStilleriToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.HatchAyarlariToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ArkaplanRengiToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.DimensionStylesToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ZoomHIZIToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.AcilistaGuncellemeAyarToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItem3 = New System.Windows.Forms.ToolStripMenuItem()
        Me.ModifiersPanelToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.CizimAraclariPaneliniGizlegosterToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.OzelliklerPenceresiniGsterToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.BellekKullanımıToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.HakkındaToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.WelveZaHakkındaToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.GuncellemeleriKontrolEtToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.OnlineYardimToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.SorunSorunİletToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.KomutKullanımİpuçarıToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.AltPanel = New System.Windows.Forms.Panel()
        Me.ChxBxNearest = New System.Windows.Forms.CheckBox()
        Me.ChkBx_GridSnap = New System.Windows.Forms.CheckBox()
        Me.Cmbx_DimStyles = New System.Windows.Forms.ComboBox()
        Me.ChkBxLWTONOFF = New System.Windows.Forms.CheckBox()
        Me.ChkBx_Perpendicular = New System.Windows.Forms.CheckBox()
        Me.ChkBx_Kesisim = New System.Windows.Forms.CheckBox()
        Me.ChxBx_CenterSnap = New System.Windows.Forms.CheckBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.GridCheckBox1 = New System.Windows.Forms.CheckBox()
        Me.BirimsecComboBox = New System.Windows.Forms.ComboBox()
        Me.ChxBx_MidpointSnap = New System.Windows.Forms.CheckBox()
        Me.KomutSatiriTextBox = New System.Windows.Forms.TextBox()
        Me.ChxBx_EndpointSnap = New System.Windows.Forms.CheckBox()
        Me.BtnDikreferans = New System.Windows.Forms.Button()
        Me.Btn_ParallelRef = New System.Windows.Forms.Button()
        Me.BtnMatchPrpperities = New System.Windows.Forms.Button()
        Me.UstPanel = New System.Windows.Forms.Panel()
        Me.BtnZoomWindow = New System.Windows.Forms.Button()
        Me.BtnKatmanAyarlari = New System.Windows.Forms.Button()
        Me.Btn_ZoomPrevious = New System.Windows.Forms.Button()
        Me.BtnTumKatmanKilitAc = New System.Windows.Forms.Button()
        Me.Btn_TumKatmanKilitle = New System.Windows.Forms.Button()
        Me.BtnScNesneKatmanKapa = New System.Windows.Forms.Button()
        Me.BtnTumKatmanKapa = New System.Windows.Forms.Button()
        Me.BtnTumKatmanlariAc = New System.Windows.Forms.Button()
        Me.TextStyleComboBox = New System.Windows.Forms.ComboBox()
        Me.Btn_ZoomExtends = New System.Windows.Forms.Button()
        Me.LayerCizgiKalinlikComboBox1 = New System.Windows.Forms.ComboBox()
        Me.LayerCizgiTipComboBox1 = New System.Windows.Forms.ComboBox()
        Me.LayerRenkComboBox1 = New System.Windows.Forms.ComboBox()
        Me.PanButton = New System.Windows.Forms.Button()
        Me.ZoomOutButton = New System.Windows.Forms.Button()
        Me.ZoomInButton = New System.Windows.Forms.Button()
        Me.BtnOncekiSecim = New System.Windows.Forms.Button()
        Me.BtnMakeBlock = New System.Windows.Forms.Button()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.Btn_Line = New System.Windows.Forms.Button()
        Me.BtnRectang = New System.Windows.Forms.Button()
        Me.Btn_Circle = New System.Windows.Forms.Button()
        Me.Btn_MultiLine = New System.Windows.Forms.Button()
        Me.Btn_Text = New System.Windows.Forms.Button()
        Me.TRIMBUTONU = New System.Windows.Forms.Button()
        Me.BtnDimLinear = New System.Windows.Forms.Button()
        Me.BtnDimAligned = New System.Windows.Forms.Button()
        Me.BtnOffset = New System.Windows.Forms.Button()
        Me.Btn_Polyline = New System.Windows.Forms.Button()
        Me.BtnEllips = New System.Windows.Forms.Button()
        Me.BtnSpline = New System.Windows.Forms.Button()
        Me.BtnArc = New System.Windows.Forms.Button()
        Me.BtnExplode = New System.Windows.Forms.Button()
        Me.BtnScale = New System.Windows.Forms.Button()
        Me.BtnStrech = New System.Windows.Forms.Button()
        Me.BtnExtend = New System.Windows.Forms.Button()
        Me.BtnChamfer = New System.Windows.Forms.Button()
        Me.BtnPaste = New System.Windows.Forms.Button()
        Me.BtnFillet = New System.Windows.Forms.Button()
        Me.BtnCopy = New System.Windows.Forms.Button()
        Me.BtnRotate = New System.Windows.Forms.Button()
        Me.BtnCut = New System.Windows.Forms.Button()
        Me.BtnMirror = New System.Windows.Forms.Button()
        Me.BtnMove = New System.Windows.Forms.Button()
        Me.BtnErase = New System.Windows.Forms.Button()
        Me.BtnCopyBasem = New System.Windows.Forms.Button()
        Me.BtnIvertSelection = New System.Windows.Forms.Button()
        Me.BtnMTEXT = New System.Windows.Forms.Button()
        Me.BtnPoint = New System.Windows.Forms.Button()
        Me.BtnBulDegistir = New System.Windows.Forms.Button()
        Me.Btn_AlanOlc = New System.Windows.Forms.Button()
        Me.Btn_Faa = New System.Windows.Forms.Button()
        Me.BtnPurge = New System.Windows.Forms.Button()
        Me.Btn_DimContinue = New System.Windows.Forms.Button()
        Me.BtnQuickSelect = New System.Windows.Forms.Button()
        Me.Btn_IcBosluklariTarama = New System.Windows.Forms.Button()
        Me.Btn_TiklananAlanHatch = New System.Windows.Forms.Button()
        Me.BtnSinirlaHatch = New System.Windows.Forms.Button()
        Me.BtnPoligon = New System.Windows.Forms.Button()
        Me.Btn_DimAngular = New System.Windows.Forms.Button()
        Me.BtnDivide = New System.Windows.Forms.Button()
        Me.Btn_BreakMiktarli = New System.Windows.Forms.Button()
        Me.BtnBreakAtPoint = New System.Windows.Forms.Button()
        Me.PanelCanvas = New System.Windows.Forms.Panel()
        Me.DegistirPaneli = New System.Windows.Forms.Panel()
        Me.EntityPaneli = New System.Windows.Forms.Panel()
        Me.DurumCubugu.SuspendLayout()
        Me.UstMenu.SuspendLayout()
        Me.AltPanel.SuspendLayout()
        Me.UstPanel.SuspendLayout()
        Me.PanelCanvas.SuspendLayout()
        Me.DegistirPaneli.SuspendLayout()
        Me.EntityPaneli.SuspendLayout()
        Me.SuspendLayout()
        '
        'DurumCubugu
        '
        Me.DurumCubugu.ImageScalingSize = New System.Drawing.Size(20, 20)
        Me.DurumCubugu.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.KomutAdiToolStripStatusLabel1, Me.KoordinatBilgisiStatus, Me.StatusLabelX, Me.StatusLabelY, Me.StatusLabelKatman, Me.StatusLabelSnap, Me.OrthoToolStripStatusLabel, Me.ProgressBarToolStrip, Me.ProgressLabelToolStrip})
        Me.DurumCubugu.Location = New System.Drawing.Point(0, 769)
        Me.DurumCubugu.Name = "DurumCubugu"
        Me.DurumCubugu.Padding = New System.Windows.Forms.Padding(1, 0, 9, 0)
        Me.DurumCubugu.Size = New System.Drawing.Size(1434, 24)
        Me.DurumCubugu.TabIndex = 0
        Me.DurumCubugu.Text = "StatusStrip1"
        '
        'KomutAdiToolStripStatusLabel1
        '
        Me.KomutAdiToolStripStatusLabel1.Name = "KomutAdiToolStripStatusLabel1"
        Me.KomutAdiToolStripStatusLabel1.Size = New System.Drawing.Size(34, 19)
        Me.KomutAdiToolStripStatusLabel1.Text = "Hazır"
        '
        'KoordinatBilgisiStatus
        '
        Me.KoordinatBilgisiStatus.Name = "KoordinatBilgisiStatus"
        Me.KoordinatBilgisiStatus.Size = New System.Drawing.Size(65, 19)
        Me.KoordinatBilgisiStatus.Text = "Beklemede"
        '
        'StatusLabelX
        '
        Me.StatusLabelX.Name = "StatusLabelX"
        Me.StatusLabelX.Size = New System.Drawing.Size(13, 19)
        Me.StatusLabelX.Text = "0"
        '
        'StatusLabelY
        '
        Me.StatusLabelY.Name = "StatusLabelY"
        Me.StatusLabelY.Size = New System.Drawing.Size(13, 19)
        Me.StatusLabelY.Text = "0"
        '
        'StatusLabelKatman
        '
        Me.StatusLabelKatman.Name = "StatusLabelKatman"
        Me.StatusLabelKatman.Size = New System.Drawing.Size(13, 19)
        Me.StatusLabelKatman.Text = "0"
        '
        'StatusLabelSnap
        '
        Me.StatusLabelSnap.Name = "StatusLabelSnap"
        Me.StatusLabelSnap.Size = New System.Drawing.Size(77, 19)
        Me.StatusLabelSnap.Text = "SnapDurumu"
        '
        'OrthoToolStripStatusLabel
        '
        Me.OrthoToolStripStatusLabel.Name = "OrthoToolStripStatusLabel"
        Me.OrthoToolStripStatusLabel.Size = New System.Drawing.Size(120, 19)
        Me.OrthoToolStripStatusLabel.Text = "ToolStripStatusLabel1"
        '
        'ProgressBarToolStrip
        '
        Me.ProgressBarToolStrip.Name = "ProgressBarToolStrip"
        Me.ProgressBarToolStrip.Size = New System.Drawing.Size(78, 18)
        '
        'ProgressLabelToolStrip
        '
        Me.ProgressLabelToolStrip.Name = "ProgressLabelToolStrip"
        Me.ProgressLabelToolStrip.Size = New System.Drawing.Size(0, 19)
        '
        'UstMenu
        '
        Me.UstMenu.BackColor = System.Drawing.Color.Silver
        Me.UstMenu.Font = New System.Drawing.Font("Segoe UI", 9.5!, System.Drawing.FontStyle.Bold)
        Me.UstMenu.ImageScalingSize = New System.Drawing.Size(20, 20)
        Me.UstMenu.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.DosyaAcKisayolu, Me.KaydetKisayolu, Me.YeniCizimKisayolu, Me.FarkliKaydetKisayolu, Me.YazdirmakToolStripMenuItem1, Me.Bosluk1, Me.UstMenu_Undocu, Me.UstMenu_Redocu, Me.ToolStripMenuItem1, Me.DosyaToolStripMenuItem1, Me.CizToolStripMenuItem, Me.DegistirToolStripMenuItem, Me.GoruntuToolStripMenuItem, Me.SecimSekliToolStripMenuItem, Me.ÖlçülendirmeToolStripMenuItem, Me.AyarlarToolStripMenuItem, Me.ToolStripMenuItem3, Me.HakkındaToolStripMenuItem})
        Me.UstMenu.Location = New System.Drawing.Point(0, 0)
        Me.UstMenu.Margin = New System.Windows.Forms.Padding(0, 0, 0, 2)
        Me.UstMenu.Name = "UstMenu"
        Me.UstMenu.Padding = New System.Windows.Forms.Padding(5, 3, 5, 3)
        Me.UstMenu.ShowItemToolTips = True
        Me.UstMenu.Size = New System.Drawing.Size(1434, 30)
        Me.UstMenu.TabIndex = 1
        '
        'DosyaAcKisayolu
        '
        Me.DosyaAcKisayolu.ForeColor = System.Drawing.Color.Black
        Me.DosyaAcKisayolu.Image = CType(resources.GetObject("DosyaAcKisayolu.Image"), System.Drawing.Image)
        Me.DosyaAcKisayolu.Name = "DosyaAcKisayolu"
        Me.DosyaAcKisayolu.Size = New System.Drawing.Size(32, 24)
        Me.DosyaAcKisayolu.ToolTipText = "Çizim aç (Ctrl-O)"
        '
        'KaydetKisayolu
        '
        Me.KaydetKisayolu.Image = CType(resources.GetObject("KaydetKisayolu.Image"), System.Drawing.Image)
        Me.KaydetKisayolu.Name = "KaydetKisayolu"
        Me.KaydetKisayolu.Size = New System.Drawing.Size(32, 24)
        Me.KaydetKisayolu.ToolTipText = "Kaydet (Ctrl+S)"
        '
        'YeniCizimKisayolu
        '
        Me.YeniCizimKisayolu.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.YeniCizimKisayolu.Image = CType(resources.GetObject("YeniCizimKisayolu.Image"), System.Drawing.Image)
        Me.YeniCizimKisayolu.Name = "YeniCizimKisayolu"
        Me.YeniCizimKisayolu.Size = New System.Drawing.Size(32, 24)
        Me.YeniCizimKisayolu.ToolTipText = "Yeni çizim (Ctrl+N)"
        '
        'FarkliKaydetKisayolu
        '
        Me.FarkliKaydetKisayolu.Image = CType(resources.GetObject("FarkliKaydetKisayolu.Image"), System.Drawing.Image)
        Me.FarkliKaydetKisayolu.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.FarkliKaydetKisayolu.Name = "FarkliKaydetKisayolu"
        Me.FarkliKaydetKisayolu.Size = New System.Drawing.Size(32, 24)
        Me.FarkliKaydetKisayolu.ToolTipText = "Farklı Kaydet (Ctrl-Shift-A)"
        '
        'YazdirmakToolStripMenuItem1
        '
        Me.YazdirmakToolStripMenuItem1.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.YazdirmakToolStripMenuItem1.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.YazdirmakToolStripMenuItem1.ForeColor = System.Drawing.Color.Transparent
        Me.YazdirmakToolStripMenuItem1.Image = CType(resources.GetObject("YazdirmakToolStripMenuItem1.Image"), System.Drawing.Image)
        Me.YazdirmakToolStripMenuItem1.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.YazdirmakToolStripMenuItem1.Name = "YazdirmakToolStripMenuItem1"
        Me.YazdirmakToolStripMenuItem1.Size = New System.Drawing.Size(32, 24)
        Me.YazdirmakToolStripMenuItem1.ToolTipText = "Yazdır (Ctrl-P)"
        '
        'Bosluk1
        '
        Me.Bosluk1.Enabled = False
        Me.Bosluk1.Name = "Bosluk1"
        Me.Bosluk1.Size = New System.Drawing.Size(152, 24)
        Me.Bosluk1.Text = "                                 "
        '
        'UstMenu_Undocu
        '
        Me.UstMenu_Undocu.Image = CType(resources.GetObject("UstMenu_Undocu.Image"), System.Drawing.Image)
        Me.UstMenu_Undocu.Name = "UstMenu_Undocu"
        Me.UstMenu_Undocu.Size = New System.Drawing.Size(32, 24)
        Me.UstMenu_Undocu.ToolTipText = "Undo/Geri Al (Ctrl-Z)"
        '
        'UstMenu_Redocu
        '
        Me.UstMenu_Redocu.Image = CType(resources.GetObject("UstMenu_Redocu.Image"), System.Drawing.Image)
        Me.UstMenu_Redocu.Name = "UstMenu_Redocu"
        Me.UstMenu_Redocu.Size = New System.Drawing.Size(32, 24)
        Me.UstMenu_Redocu.ToolTipText = "Redo/Yinele (Ctrl-Y)"
        '
        'ToolStripMenuItem1
        '
        Me.ToolStripMenuItem1.Enabled = False
        Me.ToolStripMenuItem1.Name = "ToolStripMenuItem1"
        Me.ToolStripMenuItem1.Size = New System.Drawing.Size(68, 24)
        Me.ToolStripMenuItem1.Text = "            "
        '
        'DosyaToolStripMenuItem1
        '
        Me.DosyaToolStripMenuItem1.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ACToolStripMenuItem, Me.YeniToolStripMenuItem, Me.KaydetToolStripMenuItem, Me.YazdirToolStripMenuItem, Me.FarkliKaydetToolStripMenuItem, Me.CIKToolStripMenuItem})
        Me.DosyaToolStripMenuItem1.Font = New System.Drawing.Font("Segoe UI", 9.5!)
        Me.DosyaToolStripMenuItem1.ForeColor = System.Drawing.Color.Black
        Me.DosyaToolStripMenuItem1.Name = "DosyaToolStripMenuItem1"
        Me.DosyaToolStripMenuItem1.Size = New System.Drawing.Size(56, 24)
        Me.DosyaToolStripMenuItem1.Text = "Dosya"
        '
        'ACToolStripMenuItem
        '
        Me.ACToolStripMenuItem.Image = CType(resources.GetObject("ACToolStripMenuItem.Image"), System.Drawing.Image)
        Me.ACToolStripMenuItem.Name = "ACToolStripMenuItem"
        Me.ACToolStripMenuItem.Size = New System.Drawing.Size(225, 22)
        Me.ACToolStripMenuItem.Text = "Aç (Ctrl-O)"
        '
        'YeniToolStripMenuItem
        '
        Me.YeniToolStripMenuItem.Image = CType(resources.GetObject("YeniToolStripMenuItem.Image"), System.Drawing.Image)
        Me.YeniToolStripMenuItem.Name = "YeniToolStripMenuItem"
        Me.YeniToolStripMenuItem.Size = New System.Drawing.Size(225, 22)
        Me.YeniToolStripMenuItem.Text = "Yeni (Ctrl-N)"
        '
        'KaydetToolStripMenuItem
        '
        Me.KaydetToolStripMenuItem.Image = CType(resources.GetObject("KaydetToolStripMenuItem.Image"), System.Drawing.Image)
        Me.KaydetToolStripMenuItem.Name = "KaydetToolStripMenuItem"
        Me.KaydetToolStripMenuItem.Size = New System.Drawing.Size(225, 22)
        Me.KaydetToolStripMenuItem.Text = "Kaydet (Ctrl-S)"
        '
        'YazdirToolStripMenuItem
        '
        Me.YazdirToolStripMenuItem.Image = CType(resources.GetObject("YazdirToolStripMenuItem.Image"), System.Drawing.Image)
        Me.YazdirToolStripMenuItem.Name = "YazdirToolStripMenuItem"
        Me.YazdirToolStripMenuItem.Size = New System.Drawing.Size(225, 22)
        Me.YazdirToolStripMenuItem.Text = "Yazdır (Ctrl-P)"
        '
        'FarkliKaydetToolStripMenuItem
        '
        Me.FarkliKaydetToolStripMenuItem.Image = CType(resources.GetObject("FarkliKaydetToolStripMenuItem.Image"), System.Drawing.Image)
        Me.FarkliKaydetToolStripMenuItem.Name = "FarkliKaydetToolStripMenuItem"
        Me.FarkliKaydetToolStripMenuItem.Size = New System.Drawing.Size(225, 22)
        Me.FarkliKaydetToolStripMenuItem.Text = "Farklı Kaydet (Ctrl-Shift-A)"
        '
        'CIKToolStripMenuItem
        '
        Me.CIKToolStripMenuItem.Image = CType(resources.GetObject("CIKToolStripMenuItem.Image"), System.Drawing.Image)
        Me.CIKToolStripMenuItem.Name = "CIKToolStripMenuItem"
        Me.CIKToolStripMenuItem.Size = New System.Drawing.Size(225, 22)
        Me.CIKToolStripMenuItem.Text = "Çık"
        '
        'CizToolStripMenuItem
        '
        Me.CizToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.LineToolStripMenuItem, Me.CircleToolStripMenuItem, Me.RectangleToolStripMenuItem, Me.PolylineToolStripMenuItem, Me.ArcToolStripMenuItem, Me.PoligonToolStripMenuItem, Me.EllipseToolStripMenuItem, Me.SplineToolStripMenuItem, Me.PointToolStripMenuItem, Me.MultilineToolStripMenuItem, Me.TextToolStripMenuItem, Me.TaraToolStripMenuItem, Me.BoundryToolStripMenuItem})
        Me.CizToolStripMenuItem.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.CizToolStripMenuItem.ForeColor = System.Drawing.Color.Black
        Me.CizToolStripMenuItem.Name = "CizToolStripMenuItem"
        Me.CizToolStripMenuItem.Size = New System.Drawing.Size(35, 24)
        Me.CizToolStripMenuItem.Text = "Çiz"
        '
        'LineToolStripMenuItem
        '
        Me.LineToolStripMenuItem.Image = CType(resources.GetObject("LineToolStripMenuItem.Image"), System.Drawing.Image)
        Me.LineToolStripMenuItem.Name = "LineToolStripMenuItem"
        Me.LineToolStripMenuItem.Size = New System.Drawing.Size(190, 22)
        Me.LineToolStripMenuItem.Text = "Line"
        '
        'CircleToolStripMenuItem
        '
        Me.CircleToolStripMenuItem.Image = CType(resources.GetObject("CircleToolStripMenuItem.Image"), System.Drawing.Image)
        Me.CircleToolStripMenuItem.Name = "CircleToolStripMenuItem"
        Me.CircleToolStripMenuItem.Size = New System.Drawing.Size(190, 22)
        Me.CircleToolStripMenuItem.Text = "Circle"
        '
        'RectangleToolStripMenuItem
        '
        Me.RectangleToolStripMenuItem.Image = CType(resources.GetObject("RectangleToolStripMenuItem.Image"), System.Drawing.Image)
        Me.RectangleToolStripMenuItem.Name = "RectangleToolStripMenuItem"
        Me.RectangleToolStripMenuItem.Size = New System.Drawing.Size(190, 22)
        Me.RectangleToolStripMenuItem.Text = "Rectangle"
        '
        'PolylineToolStripMenuItem
        '
        Me.PolylineToolStripMenuItem.Image = CType(resources.GetObject("PolylineToolStripMenuItem.Image"), System.Drawing.Image)
        Me.PolylineToolStripMenuItem.Name = "PolylineToolStripMenuItem"
        Me.PolylineToolStripMenuItem.Size = New System.Drawing.Size(190, 22)
        Me.PolylineToolStripMenuItem.Text = "Polyline"
        '
        'ArcToolStripMenuItem
        '
        Me.ArcToolStripMenuItem.Image = CType(resources.GetObject("ArcToolStripMenuItem.Image"), System.Drawing.Image)
        Me.ArcToolStripMenuItem.Name = "ArcToolStripMenuItem"
        Me.ArcToolStripMenuItem.Size = New System.Drawing.Size(190, 22)
        Me.ArcToolStripMenuItem.Text = "Arc"
        Me.ArcToolStripMenuItem.ToolTipText = "Arc / Yay"
        '
        'PoligonToolStripMenuItem
        '
        Me.PoligonToolStripMenuItem.Image = CType(resources.GetObject("PoligonToolStripMenuItem.Image"), System.Drawing.Image)
        Me.PoligonToolStripMenuItem.Name = "PoligonToolStripMenuItem"
        Me.PoligonToolStripMenuItem.Size = New System.Drawing.Size(190, 22)
        Me.PoligonToolStripMenuItem.Text = "Poligon, Çokgen (pol)"
        Me.PoligonToolStripMenuItem.ToolTipText = "Poligon, çokgen (plgn, pol"
        '
        'EllipseToolStripMenuItem
        '
        Me.EllipseToolStripMenuItem.Image = CType(resources.GetObject("EllipseToolStripMenuItem.Image"), System.Drawing.Image)
        Me.EllipseToolStripMenuItem.Name = "EllipseToolStripMenuItem"
        Me.EllipseToolStripMenuItem.Size = New System.Drawing.Size(190, 22)
        Me.EllipseToolStripMenuItem.Text = "Ellips"
        Me.EllipseToolStripMenuItem.ToolTipText = "Ellipse / Elips"
        '
        'SplineToolStripMenuItem
        '
        Me.SplineToolStripMenuItem.Image = CType(resources.GetObject("SplineToolStripMenuItem.Image"), System.Drawing.Image)
        Me.SplineToolStripMenuItem.Name = "SplineToolStripMenuItem"
        Me.SplineToolStripMenuItem.Size = New System.Drawing.Size(190, 22)
        Me.SplineToolStripMenuItem.Text = "Spline"
        Me.SplineToolStripMenuItem.ToolTipText = "Spline/ Bükmeli yay"
        '
        'PointToolStripMenuItem
        '
        Me.PointToolStripMenuItem.Image = CType(resources.GetObject("PointToolStripMenuItem.Image"), System.Drawing.Image)
        Me.PointToolStripMenuItem.Name = "PointToolStripMenuItem"
        Me.PointToolStripMenuItem.Size = New System.Drawing.Size(190, 22)
        Me.PointToolStripMenuItem.Text = "Point"
        '
        'MultilineToolStripMenuItem
        '
        Me.MultilineToolStripMenuItem.Image = CType(resources.GetObject("MultilineToolStripMenuItem.Image"), System.Drawing.Image)
        Me.MultilineToolStripMenuItem.Name = "MultilineToolStripMenuItem"
        Me.MultilineToolStripMenuItem.Size = New System.Drawing.Size(190, 22)
        Me.MultilineToolStripMenuItem.Text = "Multiline"
        '
        'TextToolStripMenuItem
        '
        Me.TextToolStripMenuItem.Image = CType(resources.GetObject("TextToolStripMenuItem.Image"), System.Drawing.Image)
        Me.TextToolStripMenuItem.Name = "TextToolStripMenuItem"
        Me.TextToolStripMenuItem.Size = New System.Drawing.Size(190, 22)
        Me.TextToolStripMenuItem.Text = "Text"
        '
        'TaraToolStripMenuItem
        '
        Me.TaraToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.HatchToolStripMenuItem, Me.InHatch1ToolStripMenuItem, Me.InHatch2ToolStripMenuItem})
        Me.TaraToolStripMenuItem.Image = CType(resources.GetObject("TaraToolStripMenuItem.Image"), System.Drawing.Image)
        Me.TaraToolStripMenuItem.Name = "TaraToolStripMenuItem"
        Me.TaraToolStripMenuItem.Size = New System.Drawing.Size(190, 22)
        Me.TaraToolStripMenuItem.Text = "Tara"
        '
        'HatchToolStripMenuItem
        '
        Me.HatchToolStripMenuItem.Image = CType(resources.GetObject("HatchToolStripMenuItem.Image"), System.Drawing.Image)
        Me.HatchToolStripMenuItem.Name = "HatchToolStripMenuItem"
        Me.HatchToolStripMenuItem.Size = New System.Drawing.Size(216, 22)
        Me.HatchToolStripMenuItem.Text = "Sınırları Tıklayarak Tara"
        '
        'InHatch1ToolStripMenuItem
        '
        Me.InHatch1ToolStripMenuItem.Image = CType(resources.GetObject("InHatch1ToolStripMenuItem.Image"), System.Drawing.Image)
        Me.InHatch1ToolStripMenuItem.Name = "InHatch1ToolStripMenuItem"
        Me.InHatch1ToolStripMenuItem.Size = New System.Drawing.Size(216, 22)
        Me.InHatch1ToolStripMenuItem.Text = "İçini Tara (içindekilerle)"
        '
        'InHatch2ToolStripMenuItem
        '
        Me.InHatch2ToolStripMenuItem.Image = CType(resources.GetObject("InHatch2ToolStripMenuItem.Image"), System.Drawing.Image)
        Me.InHatch2ToolStripMenuItem.Name = "InHatch2ToolStripMenuItem"
        Me.InHatch2ToolStripMenuItem.Size = New System.Drawing.Size(216, 22)
        Me.InHatch2ToolStripMenuItem.Text = "İçini Tara (için içini tarama)"
        '
        'BoundryToolStripMenuItem
        '
        Me.BoundryToolStripMenuItem.Name = "BoundryToolStripMenuItem"
        Me.BoundryToolStripMenuItem.Size = New System.Drawing.Size(190, 22)
        Me.BoundryToolStripMenuItem.Text = "Boundry"
        '
        'DegistirToolStripMenuItem
        '
        Me.DegistirToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.MoveToolStripMenuItem, Me.RotateToolStripMenuItem, Me.MirrorToolStripMenuItem, Me.OffsetToolStripMenuItem, Me.ScaleToolStripMenuItem, Me.TrimToolStripMenuItem, Me.ChamferToolStripMenuItem, Me.FilletToolStripMenuItem, Me.ExtendToolStripMenuItem, Me.ToolStripMenuItem_Strech, Me.ExplodePatlatToolStripMenuItem, Me.CutToolStripMenuItem, Me.CopyToolStripMenuItem, Me.PasteToolStripMenuItem, Me.BlokYapToolStripMenuItem, Me.MatchProperitiesToolStripMenuItem, Me.BulDeğiştirToolStripMenuItem, Me.CopybasecbToolStripMenuItem, Me.PurgeToolStripMenuItem, Me.EsitParcalaraBolDivideToolStripMenuItem, Me.BreakMiktarliToolStripMenuItem1, Me.BreakAtPointToolStripMenuItem1})
        Me.DegistirToolStripMenuItem.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.DegistirToolStripMenuItem.ForeColor = System.Drawing.Color.Black
        Me.DegistirToolStripMenuItem.Name = "DegistirToolStripMenuItem"
        Me.DegistirToolStripMenuItem.Size = New System.Drawing.Size(59, 24)
        Me.DegistirToolStripMenuItem.Text = "Değiştir"
        '
        'MoveToolStripMenuItem
        '
        Me.MoveToolStripMenuItem.Image = CType(resources.GetObject("MoveToolStripMenuItem.Image"), System.Drawing.Image)
        Me.MoveToolStripMenuItem.Name = "MoveToolStripMenuItem"
        Me.MoveToolStripMenuItem.Size = New System.Drawing.Size(255, 22)
        Me.MoveToolStripMenuItem.Text = "Move"
        Me.MoveToolStripMenuItem.ToolTipText = "Move/Taşı"
        '
        'RotateToolStripMenuItem
        '
        Me.RotateToolStripMenuItem.Image = CType(resources.GetObject("RotateToolStripMenuItem.Image"), System.Drawing.Image)
        Me.RotateToolStripMenuItem.Name = "RotateToolStripMenuItem"
        Me.RotateToolStripMenuItem.Size = New System.Drawing.Size(255, 22)
        Me.RotateToolStripMenuItem.Text = "Rotate"
        Me.RotateToolStripMenuItem.ToolTipText = "Rotate/Döndür"
        '
        'MirrorToolStripMenuItem
        '
        Me.MirrorToolStripMenuItem.Image = CType(resources.GetObject("MirrorToolStripMenuItem.Image"), System.Drawing.Image)
        Me.MirrorToolStripMenuItem.Name = "MirrorToolStripMenuItem"
        Me.MirrorToolStripMenuItem.Size = New System.Drawing.Size(255, 22)
        Me.MirrorToolStripMenuItem.Text = "Mirror"
        Me.MirrorToolStripMenuItem.ToolTipText = "Mirror/Aynala"
        '
        'OffsetToolStripMenuItem
        '
        Me.OffsetToolStripMenuItem.Image = CType(resources.GetObject("OffsetToolStripMenuItem.Image"), System.Drawing.Image)
        Me.OffsetToolStripMenuItem.Name = "OffsetToolStripMenuItem"
        Me.OffsetToolStripMenuItem.Size = New System.Drawing.Size(255, 22)
        Me.OffsetToolStripMenuItem.Text = "Offset"
        Me.OffsetToolStripMenuItem.ToolTipText = "Offset/Paralel at"
        '
        'ScaleToolStripMenuItem
        '
        Me.ScaleToolStripMenuItem.Image = CType(resources.GetObject("ScaleToolStripMenuItem.Image"), System.Drawing.Image)
        Me.ScaleToolStripMenuItem.Name = "ScaleToolStripMenuItem"
        Me.ScaleToolStripMenuItem.Size = New System.Drawing.Size(255, 22)
        Me.ScaleToolStripMenuItem.Text = "Scale"
        '
        'TrimToolStripMenuItem
        '
        Me.TrimToolStripMenuItem.Image = CType(resources.GetObject("TrimToolStripMenuItem.Image"), System.Drawing.Image)
        Me.TrimToolStripMenuItem.Name = "TrimToolStripMenuItem"
        Me.TrimToolStripMenuItem.Size = New System.Drawing.Size(255, 22)
        Me.TrimToolStripMenuItem.Text = "Trim"
        '
        'ChamferToolStripMenuItem
        '
        Me.ChamferToolStripMenuItem.Image = CType(resources.GetObject("ChamferToolStripMenuItem.Image"), System.Drawing.Image)
        Me.ChamferToolStripMenuItem.Name = "ChamferToolStripMenuItem"
        Me.ChamferToolStripMenuItem.Size = New System.Drawing.Size(255, 22)
        Me.ChamferToolStripMenuItem.Text = "Chamfer"
        '
        'FilletToolStripMenuItem
        '
        Me.FilletToolStripMenuItem.Image = CType(resources.GetObject("FilletToolStripMenuItem.Image"), System.Drawing.Image)
        Me.FilletToolStripMenuItem.Name = "FilletToolStripMenuItem"
        Me.FilletToolStripMenuItem.Size = New System.Drawing.Size(255, 22)
        Me.FilletToolStripMenuItem.Text = "Fillet"
        '
        'ExtendToolStripMenuItem
        '
        Me.ExtendToolStripMenuItem.Image = CType(resources.GetObject("ExtendToolStripMenuItem.Image"), System.Drawing.Image)
        Me.ExtendToolStripMenuItem.Name = "ExtendToolStripMenuItem"
        Me.ExtendToolStripMenuItem.Size = New System.Drawing.Size(255, 22)
        Me.ExtendToolStripMenuItem.Text = "Extend"
        Me.ExtendToolStripMenuItem.ToolTipText = "Extend/Uzat"
        '
        'ToolStripMenuItem_Strech
        '
        Me.ToolStripMenuItem_Strech.Image = CType(resources.GetObject("ToolStripMenuItem_Strech.Image"), System.Drawing.Image)
        Me.ToolStripMenuItem_Strech.Name = "ToolStripMenuItem_Strech"
        Me.ToolStripMenuItem_Strech.Size = New System.Drawing.Size(255, 22)
        Me.ToolStripMenuItem_Strech.Text = "Strech"
        Me.ToolStripMenuItem_Strech.ToolTipText = "Strech/Çek uzat"
        '
        'ExplodePatlatToolStripMenuItem
        '
        Me.ExplodePatlatToolStripMenuItem.Image = CType(resources.GetObject("ExplodePatlatToolStripMenuItem.Image"), System.Drawing.Image)
        Me.ExplodePatlatToolStripMenuItem.Name = "ExplodePatlatToolStripMenuItem"
        Me.ExplodePatlatToolStripMenuItem.Size = New System.Drawing.Size(255, 22)
        Me.ExplodePatlatToolStripMenuItem.Text = "Explode/Patlat"
        '
        'CutToolStripMenuItem
        '
        Me.CutToolStripMenuItem.Image = CType(resources.GetObject("CutToolStripMenuItem.Image"), System.Drawing.Image)
        Me.CutToolStripMenuItem.Name = "CutToolStripMenuItem"
        Me.CutToolStripMenuItem.Size = New System.Drawing.Size(255, 22)
        Me.CutToolStripMenuItem.Text = "Cut (Ctrl-X)"
        '
        'CopyToolStripMenuItem
        '
        Me.CopyToolStripMenuItem.Image = CType(resources.GetObject("CopyToolStripMenuItem.Image"), System.Drawing.Image)
        Me.CopyToolStripMenuItem.Name = "CopyToolStripMenuItem"
        Me.CopyToolStripMenuItem.Size = New System.Drawing.Size(255, 22)
        Me.CopyToolStripMenuItem.Text = "Copy (Ctrl-C)"
        '
        'PasteToolStripMenuItem
        '
        Me.PasteToolStripMenuItem.Image = CType(resources.GetObject("PasteToolStripMenuItem.Image"), System.Drawing.Image)
        Me.PasteToolStripMenuItem.Name = "PasteToolStripMenuItem"
        Me.PasteToolStripMenuItem.Size = New System.Drawing.Size(255, 22)
        Me.PasteToolStripMenuItem.Text = "Paste (Ctrl-V)"
        '
        'BlokYapToolStripMenuItem
        '
        Me.BlokYapToolStripMenuItem.Image = CType(resources.GetObject("BlokYapToolStripMenuItem.Image"), System.Drawing.Image)
        Me.BlokYapToolStripMenuItem.Name = "BlokYapToolStripMenuItem"
        Me.BlokYapToolStripMenuItem.Size = New System.Drawing.Size(255, 22)
        Me.BlokYapToolStripMenuItem.Text = "Blok Yap"
        Me.BlokYapToolStripMenuItem.ToolTipText = "Seçilenleri blok yap"
        '
        'MatchProperitiesToolStripMenuItem
        '
        Me.MatchProperitiesToolStripMenuItem.Image = CType(resources.GetObject("MatchProperitiesToolStripMenuItem.Image"), System.Drawing.Image)
        Me.MatchProperitiesToolStripMenuItem.Name = "MatchProperitiesToolStripMenuItem"
        Me.MatchProperitiesToolStripMenuItem.Size = New System.Drawing.Size(255, 22)
        Me.MatchProperitiesToolStripMenuItem.Text = "Özellik ver / Match Properities"
        '
        'BulDeğiştirToolStripMenuItem
        '
        Me.BulDeğiştirToolStripMenuItem.Image = CType(resources.GetObject("BulDeğiştirToolStripMenuItem.Image"), System.Drawing.Image)
        Me.BulDeğiştirToolStripMenuItem.Name = "BulDeğiştirToolStripMenuItem"
        Me.BulDeğiştirToolStripMenuItem.Size = New System.Drawing.Size(255, 22)
        Me.BulDeğiştirToolStripMenuItem.Text = "Bul/Değiştir"
        '
        'CopybasecbToolStripMenuItem
        '
        Me.CopybasecbToolStripMenuItem.Image = CType(resources.GetObject("CopybasecbToolStripMenuItem.Image"), System.Drawing.Image)
        Me.CopybasecbToolStripMenuItem.Name = "CopybasecbToolStripMenuItem"
        Me.CopybasecbToolStripMenuItem.Size = New System.Drawing.Size(255, 22)
        Me.CopybasecbToolStripMenuItem.Text = "Copybase (cb)"
        Me.CopybasecbToolStripMenuItem.ToolTipText = "Standart copy"
        '
        'PurgeToolStripMenuItem
        '
        Me.PurgeToolStripMenuItem.Image = CType(resources.GetObject("PurgeToolStripMenuItem.Image"), System.Drawing.Image)
        Me.PurgeToolStripMenuItem.Name = "PurgeToolStripMenuItem"
        Me.PurgeToolStripMenuItem.Size = New System.Drawing.Size(255, 22)
        Me.PurgeToolStripMenuItem.Text = "Purge/Temizlik"
        '
        'EsitParcalaraBolDivideToolStripMenuItem
        '
        Me.EsitParcalaraBolDivideToolStripMenuItem.Image = CType(resources.GetObject("EsitParcalaraBolDivideToolStripMenuItem.Image"), System.Drawing.Image)
        Me.EsitParcalaraBolDivideToolStripMenuItem.Name = "EsitParcalaraBolDivideToolStripMenuItem"
        Me.EsitParcalaraBolDivideToolStripMenuItem.Size = New System.Drawing.Size(255, 22)
        Me.EsitParcalaraBolDivideToolStripMenuItem.Text = "Eşit parçalara böl/Divide"
        '
        'BreakMiktarliToolStripMenuItem1
        '
        Me.BreakMiktarliToolStripMenuItem1.Image = CType(resources.GetObject("BreakMiktarliToolStripMenuItem1.Image"), System.Drawing.Image)
        Me.BreakMiktarliToolStripMenuItem1.Name = "BreakMiktarliToolStripMenuItem1"
        Me.BreakMiktarliToolStripMenuItem1.Size = New System.Drawing.Size(255, 22)
        Me.BreakMiktarliToolStripMenuItem1.Text = "Break (Kısa hattı çıkararak)"
        '
        'BreakAtPointToolStripMenuItem1
        '
        Me.BreakAtPointToolStripMenuItem1.Image = CType(resources.GetObject("BreakAtPointToolStripMenuItem1.Image"), System.Drawing.Image)
        Me.BreakAtPointToolStripMenuItem1.Name = "BreakAtPointToolStripMenuItem1"
        Me.BreakAtPointToolStripMenuItem1.Size = New System.Drawing.Size(255, 22)
        Me.BreakAtPointToolStripMenuItem1.Text = "Tek Noktadan Kırma/BreakAtPoint"
        '
        'GoruntuToolStripMenuItem
        '
        Me.GoruntuToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ZoomInToolStripMenuItem, Me.ZoomOutToolStripMenuItem, Me.ZoomPreviousToolStripMenuItem, Me.ZoomWindowToolStripMenuItem, Me.ZoomExtendsToolStripMenuItem, Me.PanToolStripMenuItem, Me.PropertiesToolStripMenuItem})
        Me.GoruntuToolStripMenuItem.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.GoruntuToolStripMenuItem.ForeColor = System.Drawing.Color.Black
        Me.GoruntuToolStripMenuItem.Name = "GoruntuToolStripMenuItem"
        Me.GoruntuToolStripMenuItem.Size = New System.Drawing.Size(63, 24)
        Me.GoruntuToolStripMenuItem.Text = "Görüntü"
        '
        'ZoomInToolStripMenuItem
        '
        Me.ZoomInToolStripMenuItem.Image = CType(resources.GetObject("ZoomInToolStripMenuItem.Image"), System.Drawing.Image)
        Me.ZoomInToolStripMenuItem.Name = "ZoomInToolStripMenuItem"
        Me.ZoomInToolStripMenuItem.Size = New System.Drawing.Size(163, 22)
        Me.ZoomInToolStripMenuItem.Text = "Zoom In"
        Me.ZoomInToolStripMenuItem.ToolTipText = "Zoom In/Yaklaş"
        '
        'ZoomOutToolStripMenuItem
        '
        Me.ZoomOutToolStripMenuItem.Image = CType(resources.GetObject("ZoomOutToolStripMenuItem.Image"), System.Drawing.Image)
        Me.ZoomOutToolStripMenuItem.Name = "ZoomOutToolStripMenuItem"
        Me.ZoomOutToolStripMenuItem.Size = New System.Drawing.Size(163, 22)
        Me.ZoomOutToolStripMenuItem.Text = "Zoom Out"
        Me.ZoomOutToolStripMenuItem.ToolTipText = "Zoom Out/Uzaklaş"
        '
        'ZoomPreviousToolStripMenuItem
        '
        Me.ZoomPreviousToolStripMenuItem.Image = CType(resources.GetObject("ZoomPreviousToolStripMenuItem.Image"), System.Drawing.Image)
        Me.ZoomPreviousToolStripMenuItem.Name = "ZoomPreviousToolStripMenuItem"
        Me.ZoomPreviousToolStripMenuItem.Size = New System.Drawing.Size(163, 22)
        Me.ZoomPreviousToolStripMenuItem.Text = "Zoom Previous"
        Me.ZoomPreviousToolStripMenuItem.ToolTipText = "Önceki zoom/Zoom Previous"
        '
        'ZoomWindowToolStripMenuItem
        '
        Me.ZoomWindowToolStripMenuItem.Image = CType(resources.GetObject("ZoomWindowToolStripMenuItem.Image"), System.Drawing.Image)
        Me.ZoomWindowToolStripMenuItem.Name = "ZoomWindowToolStripMenuItem"
        Me.ZoomWindowToolStripMenuItem.Size = New System.Drawing.Size(163, 22)
        Me.ZoomWindowToolStripMenuItem.Text = "Zoom Window"
        Me.ZoomWindowToolStripMenuItem.ToolTipText = "Zoom Windows/Pencereyi büyüt"
        '
        'ZoomExtendsToolStripMenuItem
        '
        Me.ZoomExtendsToolStripMenuItem.Image = CType(resources.GetObject("ZoomExtendsToolStripMenuItem.Image"), System.Drawing.Image)
        Me.ZoomExtendsToolStripMenuItem.Name = "ZoomExtendsToolStripMenuItem"
        Me.ZoomExtendsToolStripMenuItem.Size = New System.Drawing.Size(163, 22)
        Me.ZoomExtendsToolStripMenuItem.Text = "Zoom Extends"
        Me.ZoomExtendsToolStripMenuItem.ToolTipText = "Zoom Extends/Ekrana Sığdır"
        '
        'PanToolStripMenuItem
        '
        Me.PanToolStripMenuItem.Image = CType(resources.GetObject("PanToolStripMenuItem.Image"), System.Drawing.Image)
        Me.PanToolStripMenuItem.Name = "PanToolStripMenuItem"
        Me.PanToolStripMenuItem.Size = New System.Drawing.Size(163, 22)
        Me.PanToolStripMenuItem.Text = "Pan"
        Me.PanToolStripMenuItem.ToolTipText = "Pan/Kaydır"
        '
        'PropertiesToolStripMenuItem
        '
        Me.PropertiesToolStripMenuItem.Image = CType(resources.GetObject("PropertiesToolStripMenuItem.Image"), System.Drawing.Image)
        Me.PropertiesToolStripMenuItem.Name = "PropertiesToolStripMenuItem"
        Me.PropertiesToolStripMenuItem.Size = New System.Drawing.Size(163, 22)
        Me.PropertiesToolStripMenuItem.Text = "Özellikler (Ctrl-1)"
        '
        'SecimSekliToolStripMenuItem
        '
        Me.SecimSekliToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.SelectToolStripMenuItem, Me.AllToolStripMenuItem, Me.PencereIleSecToolStripMenuItem, Me.TemasliSecToolStripMenuItem, Me.OzellikleSecimQSToolStripMenuItem})
        Me.SecimSekliToolStripMenuItem.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.SecimSekliToolStripMenuItem.ForeColor = System.Drawing.Color.Black
        Me.SecimSekliToolStripMenuItem.Name = "SecimSekliToolStripMenuItem"
        Me.SecimSekliToolStripMenuItem.Size = New System.Drawing.Size(51, 24)
        Me.SecimSekliToolStripMenuItem.Text = "Seçim"
        '
        'SelectToolStripMenuItem
        '
        Me.SelectToolStripMenuItem.Name = "SelectToolStripMenuItem"
        Me.SelectToolStripMenuItem.Size = New System.Drawing.Size(194, 22)
        Me.SelectToolStripMenuItem.Text = "Select"
        '
        'AllToolStripMenuItem
        '
        Me.AllToolStripMenuItem.Name = "AllToolStripMenuItem"
        Me.AllToolStripMenuItem.Size = New System.Drawing.Size(194, 22)
        Me.AllToolStripMenuItem.Text = "All Select (Ctrl-A)"
        '
        'PencereIleSecToolStripMenuItem
        '
        Me.PencereIleSecToolStripMenuItem.Name = "PencereIleSecToolStripMenuItem"
        Me.PencereIleSecToolStripMenuItem.Size = New System.Drawing.Size(194, 22)
        Me.PencereIleSecToolStripMenuItem.Text = "Pencere ile seç"
        '
        'TemasliSecToolStripMenuItem
        '
        Me.TemasliSecToolStripMenuItem.Name = "TemasliSecToolStripMenuItem"
        Me.TemasliSecToolStripMenuItem.Size = New System.Drawing.Size(194, 22)
        Me.TemasliSecToolStripMenuItem.Text = "Temaslı Pencere ile seç"
        '
        'OzellikleSecimQSToolStripMenuItem
        '
        Me.OzellikleSecimQSToolStripMenuItem.Name = "OzellikleSecimQSToolStripMenuItem"
        Me.OzellikleSecimQSToolStripMenuItem.Size = New System.Drawing.Size(194, 22)
        Me.OzellikleSecimQSToolStripMenuItem.Text = "Özelllikle seçim (QS)"
        '
        'ÖlçülendirmeToolStripMenuItem
        '
        Me.ÖlçülendirmeToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.DimLinearToolStripMenuItem, Me.DimAlignedToolStripMenuItem, Me.AciOlcerDimAngularToolStripMenuItem, Me.DimcontineuToolStripMenuItem, Me.AreaCalcToolStripMenuItem, Me.FastAreafaaToolStripMenuItem})
        Me.ÖlçülendirmeToolStripMenuItem.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.ÖlçülendirmeToolStripMenuItem.ForeColor = System.Drawing.Color.Black
        Me.ÖlçülendirmeToolStripMenuItem.Name = "ÖlçülendirmeToolStripMenuItem"
        Me.ÖlçülendirmeToolStripMenuItem.Size = New System.Drawing.Size(91, 24)
        Me.ÖlçülendirmeToolStripMenuItem.Text = "Ölçülendirme"
        '
        'DimLinearToolStripMenuItem
        '
        Me.DimLinearToolStripMenuItem.Image = CType(resources.GetObject("DimLinearToolStripMenuItem.Image"), System.Drawing.Image)
        Me.DimLinearToolStripMenuItem.Name = "DimLinearToolStripMenuItem"
        Me.DimLinearToolStripMenuItem.Size = New System.Drawing.Size(230, 22)
        Me.DimLinearToolStripMenuItem.Text = "Doğrusal"
        '
        'DimAlignedToolStripMenuItem
        '
        Me.DimAlignedToolStripMenuItem.Image = CType(resources.GetObject("DimAlignedToolStripMenuItem.Image"), System.Drawing.Image)
        Me.DimAlignedToolStripMenuItem.Name = "DimAlignedToolStripMenuItem"
        Me.DimAlignedToolStripMenuItem.Size = New System.Drawing.Size(230, 22)
        Me.DimAlignedToolStripMenuItem.Text = "Hizalı"
        '
        'AciOlcerDimAngularToolStripMenuItem
        '
        Me.AciOlcerDimAngularToolStripMenuItem.Image = CType(resources.GetObject("AciOlcerDimAngularToolStripMenuItem.Image"), System.Drawing.Image)
        Me.AciOlcerDimAngularToolStripMenuItem.Name = "AciOlcerDimAngularToolStripMenuItem"
        Me.AciOlcerDimAngularToolStripMenuItem.Size = New System.Drawing.Size(230, 22)
        Me.AciOlcerDimAngularToolStripMenuItem.Text = "Açı ölçer (Dim Angular)"
        '
        'DimcontineuToolStripMenuItem
        '
        Me.DimcontineuToolStripMenuItem.Image = CType(resources.GetObject("DimcontineuToolStripMenuItem.Image"), System.Drawing.Image)
        Me.DimcontineuToolStripMenuItem.Name = "DimcontineuToolStripMenuItem"
        Me.DimcontineuToolStripMenuItem.Size = New System.Drawing.Size(230, 22)
        Me.DimcontineuToolStripMenuItem.Text = "Sürekli ölçü (Dimcontineu)"
        Me.DimcontineuToolStripMenuItem.ToolTipText = "dc"
        '
        'AreaCalcToolStripMenuItem
        '
        Me.AreaCalcToolStripMenuItem.Image = CType(resources.GetObject("AreaCalcToolStripMenuItem.Image"), System.Drawing.Image)
        Me.AreaCalcToolStripMenuItem.Name = "AreaCalcToolStripMenuItem"
        Me.AreaCalcToolStripMenuItem.Size = New System.Drawing.Size(230, 22)
        Me.AreaCalcToolStripMenuItem.Text = "Alan Ölç (aa)"
        '
        'FastAreafaaToolStripMenuItem
        '
        Me.FastAreafaaToolStripMenuItem.Image = CType(resources.GetObject("FastAreafaaToolStripMenuItem.Image"), System.Drawing.Image)
        Me.FastAreafaaToolStripMenuItem.Name = "FastAreafaaToolStripMenuItem"
        Me.FastAreafaaToolStripMenuItem.Size = New System.Drawing.Size(230, 22)
        Me.FastAreafaaToolStripMenuItem.Text = "Tek Tıklamalı Akıllı Alan Ölçer"
        '
        'AyarlarToolStripMenuItem
        '
        Me.AyarlarToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.LayerManager, Me.MultilineAyariToolStripMenuItem, Me.OrthoToolStripMenuItem, Me.TextAyarlariToolStripMenuItem, Me.HatchAyarlariToolStripMenuItem, Me.ArkaplanRengiToolStripMenuItem, Me.DimensionStylesToolStripMenuItem, Me.ZoomHIZIToolStripMenuItem, Me.AcilistaGuncellemeAyarToolStripMenuItem})
        Me.AyarlarToolStripMenuItem.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.AyarlarToolStripMenuItem.ForeColor = System.Drawing.Color.Black
        Me.AyarlarToolStripMenuItem.Name = "AyarlarToolStripMenuItem"
        Me.AyarlarToolStripMenuItem.Size = New System.Drawing.Size(56, 24)
        Me.AyarlarToolStripMenuItem.Text = "Ayarlar"
        '
        'LayerManager
        '
        Me.LayerManager.Image = CType(resources.GetObject("LayerManager.Image"), System.Drawing.Image)
        Me.LayerManager.Name = "LayerManager"
        Me.LayerManager.Size = New System.Drawing.Size(206, 22)
        Me.LayerManager.Text = "Katman Ayarları"
        '
        'MultilineAyariToolStripMenuItem
        '
        Me.MultilineAyariToolStripMenuItem.Image = CType(resources.GetObject("MultilineAyariToolStripMenuItem.Image"), System.Drawing.Image)
        Me.MultilineAyariToolStripMenuItem.Name = "MultilineAyariToolStripMenuItem"
        Me.MultilineAyariToolStripMenuItem.Size = New System.Drawing.Size(206, 22)
        Me.MultilineAyariToolStripMenuItem.Text = "Multiline Ayarı"
        '
        'OrthoToolStripMenuItem
        '
        Me.OrthoToolStripMenuItem.Image = CType(resources.GetObject("OrthoToolStripMenuItem.Image"), System.Drawing.Image)
        Me.OrthoToolStripMenuItem.Name = "OrthoToolStripMenuItem"
        Me.OrthoToolStripMenuItem.Size = New System.Drawing.Size(206, 22)
        Me.OrthoToolStripMenuItem.Text = "Ortho(F8)"
        '
        'TextAyarlariToolStripMenuItem
        '
        Me.TextAyarlariToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.YaziStilleriToolStripMenuItem})
        Me.TextAyarlariToolStripMenuItem.Image = CType(resources.GetObject("TextAyarlariToolStripMenuItem.Image"), System.Drawing.Image)
        Me.TextAyarlariToolStripMenuItem.Name = "TextAyarlariToolStripMenuItem"
        Me.TextAyarlariToolStripMenuItem.Size = New System.Drawing.Size(206, 22)
        Me.TextAyarlariToolStripMenuItem.Text = "Text Ayarları"
        '
        'YaziStilleriToolStripMenuItem
        '
        Me.YaziStilleriToolStripMenuItem.Name = "YaziStilleriToolStripMenuItem"
        Me.YaziStilleriToolStripMenuItem.Size = New System.Drawing.Size(129, 22)
        Me.YaziStilleriToolStripMenuItem.Text = "Yazı Stilleri"
        '
        'HatchAyarlariToolStripMenuItem
        '
        Me.HatchAyarlariToolStripMenuItem.Image = CType(resources.GetObject("HatchAyarlariToolStripMenuItem.Image"), System.Drawing.Image)
        Me.HatchAyarlariToolStripMenuItem.Name = "HatchAyarlariToolStripMenuItem"
        Me.HatchAyarlariToolStripMenuItem.Size = New System.Drawing.Size(206, 22)
        Me.HatchAyarlariToolStripMenuItem.Text = "Tarama Ayarları"
        '
        'ArkaplanRengiToolStripMenuItem
        '
        Me.ArkaplanRengiToolStripMenuItem.Image = CType(resources.GetObject("ArkaplanRengiToolStripMenuItem.Image"), System.Drawing.Image)
        Me.ArkaplanRengiToolStripMenuItem.Name = "ArkaplanRengiToolStripMenuItem"
        Me.ArkaplanRengiToolStripMenuItem.Size = New System.Drawing.Size(206, 22)
        Me.ArkaplanRengiToolStripMenuItem.Text = "Arkaplan rengi"
        '
        'DimensionStylesToolStripMenuItem
        '
        Me.DimensionStylesToolStripMenuItem.Image = CType(resources.GetObject("DimensionStylesToolStripMenuItem.Image"), System.Drawing.Image)
        Me.DimensionStylesToolStripMenuItem.Name = "DimensionStylesToolStripMenuItem"
        Me.DimensionStylesToolStripMenuItem.Size = New System.Drawing.Size(206, 22)
        Me.DimensionStylesToolStripMenuItem.Text = "Dimension Styles"
        '
        'ZoomHIZIToolStripMenuItem
        '
        Me.ZoomHIZIToolStripMenuItem.Image = CType(resources.GetObject("ZoomHIZIToolStripMenuItem.Image"), System.Drawing.Image)
        Me.ZoomHIZIToolStripMenuItem.Name = "ZoomHIZIToolStripMenuItem"
        Me.ZoomHIZIToolStripMenuItem.Size = New System.Drawing.Size(206, 22)
        Me.ZoomHIZIToolStripMenuItem.Text = "Zoom Hızını değiştir"
        '
        'AcilistaGuncellemeAyarToolStripMenuItem
        '
        Me.AcilistaGuncellemeAyarToolStripMenuItem.Image = CType(resources.GetObject("AcilistaGuncellemeAyarToolStripMenuItem.Image"), System.Drawing.Image)
        Me.AcilistaGuncellemeAyarToolStripMenuItem.Name = "AcilistaGuncellemeAyarToolStripMenuItem"
        Me.AcilistaGuncellemeAyarToolStripMenuItem.Size = New System.Drawing.Size(206, 22)
        Me.AcilistaGuncellemeAyarToolStripMenuItem.Text = "Açılışta güncelleme AÇIK"
        '
        'ToolStripMenuItem3
        '
        Me.ToolStripMenuItem3.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ModifiersPanelToolStripMenuItem, Me.CizimAraclariPaneliniGizlegosterToolStripMenuItem, Me.OzelliklerPenceresiniGsterToolStripMenuItem, Me.BellekKullanımıToolStripMenuItem})
        Me.ToolStripMenuItem3.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.ToolStripMenuItem3.ForeColor = System.Drawing.Color.Black
        Me.ToolStripMenuItem3.Name = "ToolStripMenuItem3"
        Me.ToolStripMenuItem3.Size = New System.Drawing.Size(70, 24)
        Me.ToolStripMenuItem3.Text = "Görünüm"
        '
        'ModifiersPanelToolStripMenuItem
        '
        Me.ModifiersPanelToolStripMenuItem.Image = CType(resources.GetObject("ModifiersPanelToolStripMenuItem.Image"), System.Drawing.Image)
        Me.ModifiersPanelToolStripMenuItem.Name = "ModifiersPanelToolStripMenuItem"
        Me.ModifiersPanelToolStripMenuItem.Size = New System.Drawing.Size(217, 22)
        Me.ModifiersPanelToolStripMenuItem.Text = "Değiştir panelini gizle"
        '
        'CizimAraclariPaneliniGizlegosterToolStripMenuItem
        '
        Me.CizimAraclariPaneliniGizlegosterToolStripMenuItem.Image = CType(resources.GetObject("CizimAraclariPaneliniGizlegosterToolStripMenuItem.Image"), System.Drawing.Image)
        Me.CizimAraclariPaneliniGizlegosterToolStripMenuItem.Name = "CizimAraclariPaneliniGizlegosterToolStripMenuItem"
        Me.CizimAraclariPaneliniGizlegosterToolStripMenuItem.Size = New System.Drawing.Size(217, 22)
        Me.CizimAraclariPaneliniGizlegosterToolStripMenuItem.Text = "Çizim araçları panelini gizle"
        '
        'OzelliklerPenceresiniGsterToolStripMenuItem
        '
        Me.OzelliklerPenceresiniGsterToolStripMenuItem.Image = CType(resources.GetObject("OzelliklerPenceresiniGsterToolStripMenuItem.Image"), System.Drawing.Image)
        Me.OzelliklerPenceresiniGsterToolStripMenuItem.Name = "OzelliklerPenceresiniGsterToolStripMenuItem"
        Me.OzelliklerPenceresiniGsterToolStripMenuItem.Size = New System.Drawing.Size(217, 22)
        Me.OzelliklerPenceresiniGsterToolStripMenuItem.Text = "Özellikler -Ctrl+1"
        Me.OzelliklerPenceresiniGsterToolStripMenuItem.ToolTipText = "Properities"
        '
        'BellekKullanımıToolStripMenuItem
        '
        Me.BellekKullanımıToolStripMenuItem.Image = CType(resources.GetObject("BellekKullanımıToolStripMenuItem.Image"), System.Drawing.Image)
        Me.BellekKullanımıToolStripMenuItem.Name = "BellekKullanımıToolStripMenuItem"
        Me.BellekKullanımıToolStripMenuItem.Size = New System.Drawing.Size(217, 22)
        Me.BellekKullanımıToolStripMenuItem.Text = "Bellek Kullanımı"
        Me.BellekKullanımıToolStripMenuItem.ToolTipText = "Ctrl+Shift+M"
        '
        'HakkındaToolStripMenuItem
        '
        Me.HakkındaToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.WelveZaHakkındaToolStripMenuItem, Me.GuncellemeleriKontrolEtToolStripMenuItem, Me.OnlineYardimToolStripMenuItem, Me.SorunSorunİletToolStripMenuItem, Me.KomutKullanımİpuçarıToolStripMenuItem})
        Me.HakkındaToolStripMenuItem.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.HakkındaToolStripMenuItem.ForeColor = System.Drawing.Color.Black
        Me.HakkındaToolStripMenuItem.Name = "HakkındaToolStripMenuItem"
        Me.HakkındaToolStripMenuItem.Size = New System.Drawing.Size(69, 24)
        Me.HakkındaToolStripMenuItem.Text = "Hakkında"
        '
        'WelveZaHakkındaToolStripMenuItem
        '
        Me.WelveZaHakkındaToolStripMenuItem.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.WelveZaHakkındaToolStripMenuItem.Image = CType(resources.GetObject("WelveZaHakkındaToolStripMenuItem.Image"), System.Drawing.Image)
        Me.WelveZaHakkındaToolStripMenuItem.Name = "WelveZaHakkındaToolStripMenuItem"
        Me.WelveZaHakkındaToolStripMenuItem.Size = New System.Drawing.Size(207, 22)
        Me.WelveZaHakkındaToolStripMenuItem.Text = "WelveZa hakkında"
        '
        'GuncellemeleriKontrolEtToolStripMenuItem
        '
        Me.GuncellemeleriKontrolEtToolStripMenuItem.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.GuncellemeleriKontrolEtToolStripMenuItem.Image = CType(resources.GetObject("GuncellemeleriKontrolEtToolStripMenuItem.Image"), System.Drawing.Image)
        Me.GuncellemeleriKontrolEtToolStripMenuItem.Name = "GuncellemeleriKontrolEtToolStripMenuItem"
        Me.GuncellemeleriKontrolEtToolStripMenuItem.Size = New System.Drawing.Size(207, 22)
        Me.GuncellemeleriKontrolEtToolStripMenuItem.Text = "Güncellemeleri kontrol et"
        '
        'OnlineYardimToolStripMenuItem
        '
        Me.OnlineYardimToolStripMenuItem.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.OnlineYardimToolStripMenuItem.Image = CType(resources.GetObject("OnlineYardimToolStripMenuItem.Image"), System.Drawing.Image)
        Me.OnlineYardimToolStripMenuItem.Name = "OnlineYardimToolStripMenuItem"
        Me.OnlineYardimToolStripMenuItem.Size = New System.Drawing.Size(207, 22)
        Me.OnlineYardimToolStripMenuItem.Text = "Online Yardım"
        '
        'SorunSorunİletToolStripMenuItem
        '
        Me.SorunSorunİletToolStripMenuItem.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.SorunSorunİletToolStripMenuItem.Image = CType(resources.GetObject("SorunSorunİletToolStripMenuItem.Image"), System.Drawing.Image)
        Me.SorunSorunİletToolStripMenuItem.Name = "SorunSorunİletToolStripMenuItem"
        Me.SorunSorunİletToolStripMenuItem.Size = New System.Drawing.Size(207, 22)
        Me.SorunSorunİletToolStripMenuItem.Text = "Sorun/Sorun ilet"
        '
        'KomutKullanımİpuçarıToolStripMenuItem
        '
        Me.KomutKullanımİpuçarıToolStripMenuItem.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.KomutKullanımİpuçarıToolStripMenuItem.Image = CType(resources.GetObject("KomutKullanımİpuçarıToolStripMenuItem.Image"), System.Drawing.Image)
        Me.KomutKullanımİpuçarıToolStripMenuItem.Name = "KomutKullanımİpuçarıToolStripMenuItem"
        Me.KomutKullanımİpuçarıToolStripMenuItem.Size = New System.Drawing.Size(207, 22)
        Me.KomutKullanımİpuçarıToolStripMenuItem.Text = "Komut Kullanım İpuçarı"
        '
        'AltPanel
        '
        Me.AltPanel.BackColor = System.Drawing.SystemColors.ActiveCaption
        Me.AltPanel.Controls.Add(Me.ChxBxNearest)
        Me.AltPanel.Controls.Add(Me.ChkBx_GridSnap)
        Me.AltPanel.Controls.Add(Me.Cmbx_DimStyles)
        Me.AltPanel.Controls.Add(Me.ChkBxLWTONOFF)
        Me.AltPanel.Controls.Add(Me.ChkBx_Perpendicular)
        Me.AltPanel.Controls.Add(Me.ChkBx_Kesisim)
        Me.AltPanel.Controls.Add(Me.ChxBx_CenterSnap)
        Me.AltPanel.Controls.Add(Me.Label1)
        Me.AltPanel.Controls.Add(Me.GridCheckBox1)
        Me.AltPanel.Controls.Add(Me.BirimsecComboBox)
        Me.AltPanel.Controls.Add(Me.ChxBx_MidpointSnap)
        Me.AltPanel.Controls.Add(Me.KomutSatiriTextBox)
        Me.AltPanel.Controls.Add(Me.ChxBx_EndpointSnap)
        Me.AltPanel.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.AltPanel.Location = New System.Drawing.Point(0, 734)
        Me.AltPanel.Margin = New System.Windows.Forms.Padding(2, 3, 2, 3)
        Me.AltPanel.Name = "AltPanel"
        Me.AltPanel.Size = New System.Drawing.Size(1434, 35)
        Me.AltPanel.TabIndex = 2
        '
        'ChxBxNearest
        '
        Me.ChxBxNearest.AutoSize = True
        Me.ChxBxNearest.Location = New System.Drawing.Point(589, MAX_VIEWPORT_HISTORY)
        Me.ChxBxNearest.Margin = New System.Windows.Forms.Padding(2, 3, 2, 3)
        Me.ChxBxNearest.Name = "ChxBxNearest"
        Me.ChxBxNearest.Size = New System.Drawing.Size(71, 20)
        Me.ChxBxNearest.TabIndex = MAX_UNDO_STEPS
        Me.ChxBxNearest.Text = "Nearest"
        Me.ToolTip1.SetToolTip(Me.ChxBxNearest, "En yakın noktayı aç/kapa")
        Me.ChxBxNearest.UseVisualStyleBackColor = True
        '
        'ChkBx_GridSnap
        '
        Me.ChkBx_GridSnap.AutoSize = True
        Me.ChkBx_GridSnap.Enabled = False
        Me.ChkBx_GridSnap.Location = New System.Drawing.Point(512, 9)
        Me.ChkBx_GridSnap.Margin = New System.Windows.Forms.Padding(2, 3, 2, 3)
        Me.ChkBx_GridSnap.Name = "ChkBx_GridSnap"
        Me.ChkBx_GridSnap.Size = New System.Drawing.Size(45, 20)
        Me.ChkBx_GridSnap.TabIndex = 24
        Me.ChkBx_GridSnap.Text = "GS"
        Me.ToolTip1.SetToolTip(Me.ChkBx_GridSnap, "GridSnap aç/kapa")
        Me.ChkBx_GridSnap.UseVisualStyleBackColor = True
        '
        'Cmbx_DimStyles
        '
        Me.Cmbx_DimStyles.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.Cmbx_DimStyles.FormattingEnabled = True
        Me.Cmbx_DimStyles.Location = New System.Drawing.Point(1129, 9)
        Me.Cmbx_DimStyles.Margin = New System.Windows.Forms.Padding(2, 3, 2, 3)
        Me.Cmbx_DimStyles.Name = "Cmbx_DimStyles"
        Me.Cmbx_DimStyles.Size = New System.Drawing.Size(118, 24)
        Me.Cmbx_DimStyles.TabIndex = 23
        '
        'ChkBxLWTONOFF
        '
        Me.ChkBxLWTONOFF.AutoSize = True
        Me.ChkBxLWTONOFF.Location = New System.Drawing.Point(1075, 9)
        Me.ChkBxLWTONOFF.Margin = New System.Windows.Forms.Padding(2, 3, 2, 3)
        Me.ChkBxLWTONOFF.Name = "ChkBxLWTONOFF"
        Me.ChkBxLWTONOFF.Size = New System.Drawing.Size(52, 20)
        Me.ChkBxLWTONOFF.TabIndex = 22
        Me.ChkBxLWTONOFF.Text = "LWT"
        Me.ToolTip1.SetToolTip(Me.ChkBxLWTONOFF, "Çizgi kalınlıklarını vurgulayım mı?")
        Me.ChkBxLWTONOFF.UseVisualStyleBackColor = True
        '
        'ChkBx_Perpendicular
        '
        Me.ChkBx_Perpendicular.AutoSize = True
        Me.ChkBx_Perpendicular.Checked = True
        Me.ChkBx_Perpendicular.CheckState = System.Windows.Forms.CheckState.Checked
        Me.ChkBx_Perpendicular.Location = New System.Drawing.Point(968, MAX_VIEWPORT_HISTORY)
        Me.ChkBx_Perpendicular.Margin = New System.Windows.Forms.Padding(2, 3, 2, 3)
        Me.ChkBx_Perpendicular.Name = "ChkBx_Perpendicular"
        Me.ChkBx_Perpendicular.Size = New System.Drawing.Size(105, 20)
        Me.ChkBx_Perpendicular.TabIndex = 20
        Me.ChkBx_Perpendicular.Text = "Perpendicular"
        Me.ChkBx_Perpendicular.UseVisualStyleBackColor = True
        '
        'ChkBx_Kesisim
        '
        Me.ChkBx_Kesisim.AutoSize = True
        Me.ChkBx_Kesisim.Checked = True
        Me.ChkBx_Kesisim.CheckState = System.Windows.Forms.CheckState.Checked
        Me.ChkBx_Kesisim.Location = New System.Drawing.Point(893, MAX_VIEWPORT_HISTORY)
        Me.ChkBx_Kesisim.Margin = New System.Windows.Forms.Padding(2, 3, 2, 3)
        Me.ChkBx_Kesisim.Name = "ChkBx_Kesisim"
        Me.ChkBx_Kesisim.Size = New System.Drawing.Size(73, 20)
        Me.ChkBx_Kesisim.TabIndex = 19
        Me.ChkBx_Kesisim.Text = "Kesişim"
        Me.ChkBx_Kesisim.UseVisualStyleBackColor = True
        '
        'ChxBx_CenterSnap
        '
        Me.ChxBx_CenterSnap.AutoSize = True
        Me.ChxBx_CenterSnap.Checked = True
        Me.ChxBx_CenterSnap.CheckState = System.Windows.Forms.CheckState.Checked
        Me.ChxBx_CenterSnap.Location = New System.Drawing.Point(826, MAX_VIEWPORT_HISTORY)
        Me.ChxBx_CenterSnap.Margin = New System.Windows.Forms.Padding(2, 3, 2, 3)
        Me.ChxBx_CenterSnap.Name = "ChxBx_CenterSnap"
        Me.ChxBx_CenterSnap.Size = New System.Drawing.Size(64, 20)
        Me.ChxBx_CenterSnap.TabIndex = 17
        Me.ChxBx_CenterSnap.Text = "Center"
        Me.ChxBx_CenterSnap.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("Segoe UI", 10.0!)
        Me.Label1.Location = New System.Drawing.Point(1, 8)
        Me.Label1.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(57, 19)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Komut :"
        '
        'GridCheckBox1
        '
        Me.GridCheckBox1.AutoSize = True
        Me.GridCheckBox1.Location = New System.Drawing.Point(458, 8)
        Me.GridCheckBox1.Margin = New System.Windows.Forms.Padding(2, 3, 2, 3)
        Me.GridCheckBox1.Name = "GridCheckBox1"
        Me.GridCheckBox1.Size = New System.Drawing.Size(50, 20)
        Me.GridCheckBox1.TabIndex = 9
        Me.GridCheckBox1.Text = "Grid"
        Me.GridCheckBox1.UseVisualStyleBackColor = True
        '
        'BirimsecComboBox
        '
        Me.BirimsecComboBox.FormattingEnabled = True
        Me.BirimsecComboBox.Location = New System.Drawing.Point(1255, 7)
        Me.BirimsecComboBox.Margin = New System.Windows.Forms.Padding(2, 3, 2, 3)
        Me.BirimsecComboBox.Name = "BirimsecComboBox"
        Me.BirimsecComboBox.Size = New System.Drawing.Size(69, 24)
        Me.BirimsecComboBox.TabIndex = 3
        Me.BirimsecComboBox.Text = " Meters"
        '
        'ChxBx_MidpointSnap
        '
        Me.ChxBx_MidpointSnap.AutoSize = True
        Me.ChxBx_MidpointSnap.Checked = True
        Me.ChxBx_MidpointSnap.CheckState = System.Windows.Forms.CheckState.Checked
        Me.ChxBx_MidpointSnap.Location = New System.Drawing.Point(750, MAX_VIEWPORT_HISTORY)
        Me.ChxBx_MidpointSnap.Margin = New System.Windows.Forms.Padding(2, 3, 2, 3)
        Me.ChxBx_MidpointSnap.Name = "ChxBx_MidpointSnap"
        Me.ChxBx_MidpointSnap.Size = New System.Drawing.Size(75, 20)
        Me.ChxBx_MidpointSnap.TabIndex = 16
        Me.ChxBx_MidpointSnap.Text = "Midpoint"
        Me.ToolTip1.SetToolTip(Me.ChxBx_MidpointSnap, "Midpoint aç/kapa")
        Me.ChxBx_MidpointSnap.UseVisualStyleBackColor = True
        '
        'KomutSatiriTextBox
        '
        Me.KomutSatiriTextBox.Location = New System.Drawing.Point(61, 5)
        Me.KomutSatiriTextBox.Margin = New System.Windows.Forms.Padding(2, 3, 2, 3)
        Me.KomutSatiriTextBox.Name = "KomutSatiriTextBox"
        Me.KomutSatiriTextBox.Size = New System.Drawing.Size(153, 22)
        Me.KomutSatiriTextBox.TabIndex = 0
        '
        'ChxBx_EndpointSnap
        '
        Me.ChxBx_EndpointSnap.AutoSize = True
        Me.ChxBx_EndpointSnap.Checked = True
        Me.ChxBx_EndpointSnap.CheckState = System.Windows.Forms.CheckState.Checked
        Me.ChxBx_EndpointSnap.Location = New System.Drawing.Point(670, MAX_VIEWPORT_HISTORY)
        Me.ChxBx_EndpointSnap.Margin = New System.Windows.Forms.Padding(2, 3, 2, 3)
        Me.ChxBx_EndpointSnap.Name = "ChxBx_EndpointSnap"
        Me.ChxBx_EndpointSnap.Size = New System.Drawing.Size(77, 20)
        Me.ChxBx_EndpointSnap.TabIndex = 15
        Me.ChxBx_EndpointSnap.Text = "Endpoint"
        Me.ToolTip1.SetToolTip(Me.ChxBx_EndpointSnap, "Endpointi aç/kapa")
        Me.ChxBx_EndpointSnap.UseVisualStyleBackColor = True
        '
        'BtnDikreferans
        '
        Me.BtnDikreferans.BackgroundImage = CType(resources.GetObject("BtnDikreferans.BackgroundImage"), System.Drawing.Image)
        Me.BtnDikreferans.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.BtnDikreferans.Location = New System.Drawing.Point(1221, 4)
        Me.BtnDikreferans.Margin = New System.Windows.Forms.Padding(2, 3, 2, 3)
        Me.BtnDikreferans.Name = "BtnDikreferans"
        Me.BtnDikreferans.Size = New System.Drawing.Size(27, 27)
        Me.BtnDikreferans.TabIndex = MAX_UNDO_STEPS
        Me.ToolTip1.SetToolTip(Me.BtnDikreferans, "Dik referans")
        Me.BtnDikreferans.UseVisualStyleBackColor = True
        '
        'Btn_ParallelRef
        '
        Me.Btn_ParallelRef.BackgroundImage = CType(resources.GetObject("Btn_ParallelRef.BackgroundImage"), System.Drawing.Image)
        Me.Btn_ParallelRef.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.Btn_ParallelRef.Location = New System.Drawing.Point(1192, 4)
        Me.Btn_ParallelRef.Margin = New System.Windows.Forms.Padding(2, 3, 2, 3)
        Me.Btn_ParallelRef.Name = "Btn_ParallelRef"
        Me.Btn_ParallelRef.Size = New System.Drawing.Size(27, 27)
        Me.Btn_ParallelRef.TabIndex = 21
        Me.Btn_ParallelRef.UseVisualStyleBackColor = True
        '
        'BtnMatchPrpperities
        '
        Me.BtnMatchPrpperities.BackgroundImage = CType(resources.GetObject("BtnMatchPrpperities.BackgroundImage"), System.Drawing.Image)
        Me.BtnMatchPrpperities.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.BtnMatchPrpperities.Location = New System.Drawing.Point(3, 523)
        Me.BtnMatchPrpperities.Margin = New System.Windows.Forms.Padding(2, 3, 2, 3)
        Me.BtnMatchPrpperities.Name = "BtnMatchPrpperities"
        Me.BtnMatchPrpperities.Size = New System.Drawing.Size(27, 34)
        Me.BtnMatchPrpperities.TabIndex = 17
        Me.ToolTip1.SetToolTip(Me.BtnMatchPrpperities, "Özellik ver / Match Properities")
        Me.BtnMatchPrpperities.UseVisualStyleBackColor = True
        '
        'UstPanel
        '
        Me.UstPanel.BackColor = System.Drawing.SystemColors.ActiveCaption
        Me.UstPanel.Controls.Add(Me.BtnZoomWindow)
        Me.UstPanel.Controls.Add(Me.BtnDikreferans)
        Me.UstPanel.Controls.Add(Me.Btn_ParallelRef)
        Me.UstPanel.Controls.Add(Me.BtnKatmanAyarlari)
        Me.UstPanel.Controls.Add(Me.Btn_ZoomPrevious)
        Me.UstPanel.Controls.Add(Me.BtnTumKatmanKilitAc)
        Me.UstPanel.Controls.Add(Me.Btn_TumKatmanKilitle)
        Me.UstPanel.Controls.Add(Me.BtnScNesneKatmanKapa)
        Me.UstPanel.Controls.Add(Me.BtnTumKatmanKapa)
        Me.UstPanel.Controls.Add(Me.BtnTumKatmanlariAc)
        Me.UstPanel.Controls.Add(Me.TextStyleComboBox)
        Me.UstPanel.Controls.Add(Me.Btn_ZoomExtends)
        Me.UstPanel.Controls.Add(Me.LayerCizgiKalinlikComboBox1)
        Me.UstPanel.Controls.Add(Me.LayerCizgiTipComboBox1)
        Me.UstPanel.Controls.Add(Me.LayerRenkComboBox1)
        Me.UstPanel.Controls.Add(Me.PanButton)
        Me.UstPanel.Controls.Add(Me.ZoomOutButton)
        Me.UstPanel.Controls.Add(Me.ZoomInButton)
        Me.UstPanel.Dock = System.Windows.Forms.DockStyle.Top
        Me.UstPanel.Location = New System.Drawing.Point(0, 30)
        Me.UstPanel.Margin = New System.Windows.Forms.Padding(2, 3, 2, 3)
        Me.UstPanel.Name = "UstPanel"
        Me.UstPanel.Size = New System.Drawing.Size(1434, 36)
        Me.UstPanel.TabIndex = 3
        '
        'BtnZoomWindow
        '
        Me.BtnZoomWindow.BackgroundImage = CType(resources.GetObject("BtnZoomWindow.BackgroundImage"), System.Drawing.Image)
        Me.BtnZoomWindow.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.BtnZoomWindow.Location = New System.Drawing.Point(1009, 4)
        Me.BtnZoomWindow.Margin = New System.Windows.Forms.Padding(2, 3, 2, 3)
        Me.BtnZoomWindow.Name = "BtnZoomWindow"
        Me.BtnZoomWindow.Size = New System.Drawing.Size(27, 27)
        Me.BtnZoomWindow.TabIndex = 26
        Me.ToolTip1.SetToolTip(Me.BtnZoomWindow, "Pencereyi zumla / Zoom Windows")
        Me.BtnZoomWindow.UseVisualStyleBackColor = True
        '
        'BtnKatmanAyarlari
        '
        Me.BtnKatmanAyarlari.BackgroundImage = CType(resources.GetObject("BtnKatmanAyarlari.BackgroundImage"), System.Drawing.Image)
        Me.BtnKatmanAyarlari.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.BtnKatmanAyarlari.Location = New System.Drawing.Point(303, 5)
        Me.BtnKatmanAyarlari.Margin = New System.Windows.Forms.Padding(2, 3, 2, 3)
        Me.BtnKatmanAyarlari.Name = "BtnKatmanAyarlari"
        Me.BtnKatmanAyarlari.Size = New System.Drawing.Size(23, 27)
        Me.BtnKatmanAyarlari.TabIndex = 22
        Me.ToolTip1.SetToolTip(Me.BtnKatmanAyarlari, "Katman ayarları")
        Me.BtnKatmanAyarlari.UseVisualStyleBackColor = True
        '
        'Btn_ZoomPrevious
        '
        Me.Btn_ZoomPrevious.BackgroundImage = CType(resources.GetObject("Btn_ZoomPrevious.BackgroundImage"), System.Drawing.Image)
        Me.Btn_ZoomPrevious.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.Btn_ZoomPrevious.Location = New System.Drawing.Point(1036, 4)
        Me.Btn_ZoomPrevious.Margin = New System.Windows.Forms.Padding(2, 3, 2, 3)
        Me.Btn_ZoomPrevious.Name = "Btn_ZoomPrevious"
        Me.Btn_ZoomPrevious.Size = New System.Drawing.Size(27, 27)
        Me.Btn_ZoomPrevious.TabIndex = 21
        Me.ToolTip1.SetToolTip(Me.Btn_ZoomPrevious, "Önceki zoom / Zoom previous")
        Me.Btn_ZoomPrevious.UseVisualStyleBackColor = True
        '
        'BtnTumKatmanKilitAc
        '
        Me.BtnTumKatmanKilitAc.BackgroundImage = CType(resources.GetObject("BtnTumKatmanKilitAc.BackgroundImage"), System.Drawing.Image)
        Me.BtnTumKatmanKilitAc.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.BtnTumKatmanKilitAc.Location = New System.Drawing.Point(925, 4)
        Me.BtnTumKatmanKilitAc.Margin = New System.Windows.Forms.Padding(2, 3, 2, 3)
        Me.BtnTumKatmanKilitAc.Name = "BtnTumKatmanKilitAc"
        Me.BtnTumKatmanKilitAc.Size = New System.Drawing.Size(27, 27)
        Me.BtnTumKatmanKilitAc.TabIndex = 20
        Me.ToolTip1.SetToolTip(Me.BtnTumKatmanKilitAc, "Tüm katmanların kilidini aç")
        Me.BtnTumKatmanKilitAc.UseVisualStyleBackColor = True
        '
        'Btn_TumKatmanKilitle
        '
        Me.Btn_TumKatmanKilitle.BackgroundImage = CType(resources.GetObject("Btn_TumKatmanKilitle.BackgroundImage"), System.Drawing.Image)
        Me.Btn_TumKatmanKilitle.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.Btn_TumKatmanKilitle.Location = New System.Drawing.Point(953, 4)
        Me.Btn_TumKatmanKilitle.Margin = New System.Windows.Forms.Padding(2, 3, 2, 3)
        Me.Btn_TumKatmanKilitle.Name = "Btn_TumKatmanKilitle"
        Me.Btn_TumKatmanKilitle.Size = New System.Drawing.Size(27, 27)
        Me.Btn_TumKatmanKilitle.TabIndex = 19
        Me.ToolTip1.SetToolTip(Me.Btn_TumKatmanKilitle, "Tüm katmanları kilitle")
        Me.Btn_TumKatmanKilitle.UseVisualStyleBackColor = True
        '
        'BtnScNesneKatmanKapa
        '
        Me.BtnScNesneKatmanKapa.BackgroundImage = CType(resources.GetObject("BtnScNesneKatmanKapa.BackgroundImage"), System.Drawing.Image)
        Me.BtnScNesneKatmanKapa.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.BtnScNesneKatmanKapa.Location = New System.Drawing.Point(837, 4)
        Me.BtnScNesneKatmanKapa.Margin = New System.Windows.Forms.Padding(2, 3, 2, 3)
        Me.BtnScNesneKatmanKapa.Name = "BtnScNesneKatmanKapa"
        Me.BtnScNesneKatmanKapa.Size = New System.Drawing.Size(27, 27)
        Me.BtnScNesneKatmanKapa.TabIndex = 18
        Me.ToolTip1.SetToolTip(Me.BtnScNesneKatmanKapa, "Seçili nesnenin katmanını kapa")
        Me.BtnScNesneKatmanKapa.UseVisualStyleBackColor = True
        '
        'BtnTumKatmanKapa
        '
        Me.BtnTumKatmanKapa.BackgroundImage = CType(resources.GetObject("BtnTumKatmanKapa.BackgroundImage"), System.Drawing.Image)
        Me.BtnTumKatmanKapa.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.BtnTumKatmanKapa.Location = New System.Drawing.Point(866, 4)
        Me.BtnTumKatmanKapa.Margin = New System.Windows.Forms.Padding(2, 3, 2, 3)
        Me.BtnTumKatmanKapa.Name = "BtnTumKatmanKapa"
        Me.BtnTumKatmanKapa.Size = New System.Drawing.Size(27, 27)
        Me.BtnTumKatmanKapa.TabIndex = 17
        Me.ToolTip1.SetToolTip(Me.BtnTumKatmanKapa, "Tüm katmanları kapa")
        Me.BtnTumKatmanKapa.UseVisualStyleBackColor = True
        '
        'BtnTumKatmanlariAc
        '
        Me.BtnTumKatmanlariAc.BackgroundImage = CType(resources.GetObject("BtnTumKatmanlariAc.BackgroundImage"), System.Drawing.Image)
        Me.BtnTumKatmanlariAc.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.BtnTumKatmanlariAc.Location = New System.Drawing.Point(895, 4)
        Me.BtnTumKatmanlariAc.Margin = New System.Windows.Forms.Padding(2, 3, 2, 3)
        Me.BtnTumKatmanlariAc.Name = "BtnTumKatmanlariAc"
        Me.BtnTumKatmanlariAc.Size = New System.Drawing.Size(27, 27)
        Me.BtnTumKatmanlariAc.TabIndex = 16
        Me.ToolTip1.SetToolTip(Me.BtnTumKatmanlariAc, "Tüm katmanları aç")
        Me.BtnTumKatmanlariAc.UseVisualStyleBackColor = True
        '
        'TextStyleComboBox
        '
        Me.TextStyleComboBox.Font = New System.Drawing.Font("Segoe UI", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point)
        Me.TextStyleComboBox.FormattingEnabled = True
        Me.TextStyleComboBox.Location = New System.Drawing.Point(1255, 2)
        Me.TextStyleComboBox.Margin = New System.Windows.Forms.Padding(2, 3, 2, 3)
        Me.TextStyleComboBox.Name = "TextStyleComboBox"
        Me.TextStyleComboBox.Size = New System.Drawing.Size(139, 29)
        Me.TextStyleComboBox.TabIndex = 15
        '
        'Btn_ZoomExtends
        '
        Me.Btn_ZoomExtends.BackgroundImage = CType(resources.GetObject("Btn_ZoomExtends.BackgroundImage"), System.Drawing.Image)
        Me.Btn_ZoomExtends.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.Btn_ZoomExtends.Location = New System.Drawing.Point(1064, 4)
        Me.Btn_ZoomExtends.Margin = New System.Windows.Forms.Padding(2, 3, 2, 3)
        Me.Btn_ZoomExtends.Name = "Btn_ZoomExtends"
        Me.Btn_ZoomExtends.Size = New System.Drawing.Size(27, 27)
        Me.Btn_ZoomExtends.TabIndex = 14
        Me.ToolTip1.SetToolTip(Me.Btn_ZoomExtends, "Zoom Extends")
        Me.Btn_ZoomExtends.UseVisualStyleBackColor = True
        '
        'LayerCizgiKalinlikComboBox1
        '
        Me.LayerCizgiKalinlikComboBox1.Font = New System.Drawing.Font("Arial", 9.0!)
        Me.LayerCizgiKalinlikComboBox1.FormattingEnabled = True
        Me.LayerCizgiKalinlikComboBox1.Location = New System.Drawing.Point(646, 6)
        Me.LayerCizgiKalinlikComboBox1.Margin = New System.Windows.Forms.Padding(2, 3, 2, 3)
        Me.LayerCizgiKalinlikComboBox1.Name = "LayerCizgiKalinlikComboBox1"
        Me.LayerCizgiKalinlikComboBox1.Size = New System.Drawing.Size(186, 23)
        Me.LayerCizgiKalinlikComboBox1.TabIndex = 13
        '
        'LayerCizgiTipComboBox1
        '
        Me.LayerCizgiTipComboBox1.FormattingEnabled = True
        Me.LayerCizgiTipComboBox1.Location = New System.Drawing.Point(502, 6)
        Me.LayerCizgiTipComboBox1.Margin = New System.Windows.Forms.Padding(2, 3, 2, 3)
        Me.LayerCizgiTipComboBox1.Name = "LayerCizgiTipComboBox1"
        Me.LayerCizgiTipComboBox1.Size = New System.Drawing.Size(142, 24)
        Me.LayerCizgiTipComboBox1.TabIndex = 12
        '
        'LayerRenkComboBox1
        '
        Me.LayerRenkComboBox1.FormattingEnabled = True
        Me.LayerRenkComboBox1.Location = New System.Drawing.Point(328, 6)
        Me.LayerRenkComboBox1.Margin = New System.Windows.Forms.Padding(2, 3, 2, 3)
        Me.LayerRenkComboBox1.Name = "LayerRenkComboBox1"
        Me.LayerRenkComboBox1.Size = New System.Drawing.Size(170, 24)
        Me.LayerRenkComboBox1.TabIndex = 11
        '
        'PanButton
        '
        Me.PanButton.BackgroundImage = CType(resources.GetObject("PanButton.BackgroundImage"), System.Drawing.Image)
        Me.PanButton.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.PanButton.Location = New System.Drawing.Point(1107, 4)
        Me.PanButton.Margin = New System.Windows.Forms.Padding(2, 3, 2, 3)
        Me.PanButton.Name = "PanButton"
        Me.PanButton.Size = New System.Drawing.Size(27, 27)
        Me.PanButton.TabIndex = 8
        Me.ToolTip1.SetToolTip(Me.PanButton, "Pan/Kaydır")
        Me.PanButton.UseVisualStyleBackColor = True
        '
        'ZoomOutButton
        '
        Me.ZoomOutButton.BackgroundImage = CType(resources.GetObject("ZoomOutButton.BackgroundImage"), System.Drawing.Image)
        Me.ZoomOutButton.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.ZoomOutButton.Location = New System.Drawing.Point(1161, 4)
        Me.ZoomOutButton.Margin = New System.Windows.Forms.Padding(2, 3, 2, 3)
        Me.ZoomOutButton.Name = "ZoomOutButton"
        Me.ZoomOutButton.Size = New System.Drawing.Size(27, 27)
        Me.ZoomOutButton.TabIndex = 7
        Me.ToolTip1.SetToolTip(Me.ZoomOutButton, "Zoom Out/Uzaklaş")
        Me.ZoomOutButton.UseVisualStyleBackColor = True
        '
        'ZoomInButton
        '
        Me.ZoomInButton.BackgroundImage = CType(resources.GetObject("ZoomInButton.BackgroundImage"), System.Drawing.Image)
        Me.ZoomInButton.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.ZoomInButton.Location = New System.Drawing.Point(1135, 4)
        Me.ZoomInButton.Margin = New System.Windows.Forms.Padding(2, 3, 2, 3)
        Me.ZoomInButton.Name = "ZoomInButton"
        Me.ZoomInButton.Size = New System.Drawing.Size(27, 27)
        Me.ZoomInButton.TabIndex = 6
        Me.ToolTip1.SetToolTip(Me.ZoomInButton, "Zoom In/Yaklaştır")
        Me.ZoomInButton.UseVisualStyleBackColor = True
        '
        'BtnOncekiSecim
        '
        Me.BtnOncekiSecim.BackgroundImage = CType(resources.GetObject("BtnOncekiSecim.BackgroundImage"), System.Drawing.Image)
        Me.BtnOncekiSecim.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.BtnOncekiSecim.Font = New System.Drawing.Font("Arial", 7.0!, System.Drawing.FontStyle.Bold)
        Me.BtnOncekiSecim.Location = New System.Drawing.Point(31, 36)
        Me.BtnOncekiSecim.Margin = New System.Windows.Forms.Padding(2, 3, 2, 3)
        Me.BtnOncekiSecim.Name = "BtnOncekiSecim"
        Me.BtnOncekiSecim.Size = New System.Drawing.Size(MAX_UNDO_STEPS, 30)
        Me.BtnOncekiSecim.TabIndex = 14
        Me.ToolTip1.SetToolTip(Me.BtnOncekiSecim, "Önceki seçim")
        Me.BtnOncekiSecim.UseVisualStyleBackColor = True
        '
        'BtnMakeBlock
        '
        Me.BtnMakeBlock.BackgroundImage = CType(resources.GetObject("BtnMakeBlock.BackgroundImage"), System.Drawing.Image)
        Me.BtnMakeBlock.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.BtnMakeBlock.Location = New System.Drawing.Point(4, 592)
        Me.BtnMakeBlock.Margin = New System.Windows.Forms.Padding(2, 3, 2, 3)
        Me.BtnMakeBlock.Name = "BtnMakeBlock"
        Me.BtnMakeBlock.Size = New System.Drawing.Size(27, 34)
        Me.BtnMakeBlock.TabIndex = 16
        Me.ToolTip1.SetToolTip(Me.BtnMakeBlock, "Make Block/Blok Yap")
        Me.BtnMakeBlock.UseVisualStyleBackColor = True
        '
        'Btn_Line
        '
        Me.Btn_Line.BackgroundImage = CType(resources.GetObject("Btn_Line.BackgroundImage"), System.Drawing.Image)
        Me.Btn_Line.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.Btn_Line.Location = New System.Drawing.Point(3, 36)
        Me.Btn_Line.Margin = New System.Windows.Forms.Padding(2, 3, 2, 3)
        Me.Btn_Line.Name = "Btn_Line"
        Me.Btn_Line.Size = New System.Drawing.Size(MAX_UNDO_STEPS, 30)
        Me.Btn_Line.TabIndex = 0
        Me.ToolTip1.SetToolTip(Me.Btn_Line, "Line")
        Me.Btn_Line.UseVisualStyleBackColor = True
        '
        'BtnRectang
        '
        Me.BtnRectang.BackgroundImage = CType(resources.GetObject("BtnRectang.BackgroundImage"), System.Drawing.Image)
        Me.BtnRectang.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.BtnRectang.Location = New System.Drawing.Point(3, 101)
        Me.BtnRectang.Margin = New System.Windows.Forms.Padding(2, 3, 2, 3)
        Me.BtnRectang.Name = "BtnRectang"
        Me.BtnRectang.Size = New System.Drawing.Size(MAX_UNDO_STEPS, 30)
        Me.BtnRectang.TabIndex = 1
        Me.ToolTip1.SetToolTip(Me.BtnRectang, "Rectang")
        Me.BtnRectang.UseVisualStyleBackColor = True
        '
        'Btn_Circle
        '
        Me.Btn_Circle.BackgroundImage = CType(resources.GetObject("Btn_Circle.BackgroundImage"), System.Drawing.Image)
        Me.Btn_Circle.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.Btn_Circle.Location = New System.Drawing.Point(3, 69)
        Me.Btn_Circle.Margin = New System.Windows.Forms.Padding(2, 3, 2, 3)
        Me.Btn_Circle.Name = "Btn_Circle"
        Me.Btn_Circle.Size = New System.Drawing.Size(MAX_UNDO_STEPS, 30)
        Me.Btn_Circle.TabIndex = 2
        Me.ToolTip1.SetToolTip(Me.Btn_Circle, "Circle")
        Me.Btn_Circle.UseVisualStyleBackColor = True
        '
        'Btn_MultiLine
        '
        Me.Btn_MultiLine.BackgroundImage = CType(resources.GetObject("Btn_MultiLine.BackgroundImage"), System.Drawing.Image)
        Me.Btn_MultiLine.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.Btn_MultiLine.Location = New System.Drawing.Point(3, 134)
        Me.Btn_MultiLine.Margin = New System.Windows.Forms.Padding(2, 3, 2, 3)
        Me.Btn_MultiLine.Name = "Btn_MultiLine"
        Me.Btn_MultiLine.Size = New System.Drawing.Size(MAX_UNDO_STEPS, 30)
        Me.Btn_MultiLine.TabIndex = 3
        Me.ToolTip1.SetToolTip(Me.Btn_MultiLine, "Multiline")
        Me.Btn_MultiLine.UseVisualStyleBackColor = True
        '
        'Btn_Text
        '
        Me.Btn_Text.BackgroundImage = CType(resources.GetObject("Btn_Text.BackgroundImage"), System.Drawing.Image)
        Me.Btn_Text.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.Btn_Text.Location = New System.Drawing.Point(3, 196)
        Me.Btn_Text.Margin = New System.Windows.Forms.Padding(2, 3, 2, 3)
        Me.Btn_Text.Name = "Btn_Text"
        Me.Btn_Text.Size = New System.Drawing.Size(MAX_UNDO_STEPS, 30)
        Me.Btn_Text.TabIndex = 4
        Me.ToolTip1.SetToolTip(Me.Btn_Text, "Text")
        Me.Btn_Text.UseVisualStyleBackColor = True
        '
        'TRIMBUTONU
        '
        Me.TRIMBUTONU.BackgroundImage = CType(resources.GetObject("TRIMBUTONU.BackgroundImage"), System.Drawing.Image)
        Me.TRIMBUTONU.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.TRIMBUTONU.Location = New System.Drawing.Point(3, 106)
        Me.TRIMBUTONU.Margin = New System.Windows.Forms.Padding(2, 3, 2, 3)
        Me.TRIMBUTONU.Name = "TRIMBUTONU"
        Me.TRIMBUTONU.Size = New System.Drawing.Size(27, 34)
        Me.TRIMBUTONU.TabIndex = 6
        Me.ToolTip1.SetToolTip(Me.TRIMBUTONU, "Trim")
        Me.TRIMBUTONU.UseVisualStyleBackColor = True
        '
        'BtnDimLinear
        '
        Me.BtnDimLinear.BackgroundImage = CType(resources.GetObject("BtnDimLinear.BackgroundImage"), System.Drawing.Image)
        Me.BtnDimLinear.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.BtnDimLinear.Location = New System.Drawing.Point(3, 352)
        Me.BtnDimLinear.Margin = New System.Windows.Forms.Padding(2, 3, 2, 3)
        Me.BtnDimLinear.Name = "BtnDimLinear"
        Me.BtnDimLinear.Size = New System.Drawing.Size(MAX_UNDO_STEPS, 30)
        Me.BtnDimLinear.TabIndex = 7
        Me.ToolTip1.SetToolTip(Me.BtnDimLinear, "Dim Linear")
        Me.BtnDimLinear.UseVisualStyleBackColor = True
        '
        'BtnDimAligned
        '
        Me.BtnDimAligned.BackgroundImage = CType(resources.GetObject("BtnDimAligned.BackgroundImage"), System.Drawing.Image)
        Me.BtnDimAligned.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.BtnDimAligned.Location = New System.Drawing.Point(3, 382)
        Me.BtnDimAligned.Margin = New System.Windows.Forms.Padding(2, 3, 2, 3)
        Me.BtnDimAligned.Name = "BtnDimAligned"
        Me.BtnDimAligned.Size = New System.Drawing.Size(MAX_UNDO_STEPS, 30)
        Me.BtnDimAligned.TabIndex = 8
        Me.ToolTip1.SetToolTip(Me.BtnDimAligned, "Dim Aligned")
        Me.BtnDimAligned.UseVisualStyleBackColor = True
        '
        'BtnOffset
        '
        Me.BtnOffset.BackgroundImage = CType(resources.GetObject("BtnOffset.BackgroundImage"), System.Drawing.Image)
        Me.BtnOffset.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.BtnOffset.Location = New System.Drawing.Point(2, 319)
        Me.BtnOffset.Margin = New System.Windows.Forms.Padding(2, 3, 2, 3)
        Me.BtnOffset.Name = "BtnOffset"
        Me.BtnOffset.Size = New System.Drawing.Size(27, 34)
        Me.BtnOffset.TabIndex = 9
        Me.ToolTip1.SetToolTip(Me.BtnOffset, "Offset")
        Me.BtnOffset.UseVisualStyleBackColor = True
        '
        'Btn_Polyline
        '
        Me.Btn_Polyline.BackgroundImage = CType(resources.GetObject("Btn_Polyline.BackgroundImage"), System.Drawing.Image)
        Me.Btn_Polyline.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.Btn_Polyline.Location = New System.Drawing.Point(3, 166)
        Me.Btn_Polyline.Margin = New System.Windows.Forms.Padding(2, 3, 2, 3)
        Me.Btn_Polyline.Name = "Btn_Polyline"
        Me.Btn_Polyline.Size = New System.Drawing.Size(MAX_UNDO_STEPS, 30)
        Me.Btn_Polyline.TabIndex = MAX_VIEWPORT_HISTORY
        Me.ToolTip1.SetToolTip(Me.Btn_Polyline, "Polyline")
        Me.Btn_Polyline.UseVisualStyleBackColor = True
        '
        'BtnEllips
        '
        Me.BtnEllips.BackgroundImage = CType(resources.GetObject("BtnEllips.BackgroundImage"), System.Drawing.Image)
        Me.BtnEllips.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.BtnEllips.Location = New System.Drawing.Point(3, 289)
        Me.BtnEllips.Margin = New System.Windows.Forms.Padding(2, 3, 2, 3)
        Me.BtnEllips.Name = "BtnEllips"
        Me.BtnEllips.Size = New System.Drawing.Size(MAX_UNDO_STEPS, 30)
        Me.BtnEllips.TabIndex = 13
        Me.ToolTip1.SetToolTip(Me.BtnEllips, "Ellipse / Elips")
        Me.BtnEllips.UseVisualStyleBackColor = True
        '
        'BtnSpline
        '
        Me.BtnSpline.BackgroundImage = CType(resources.GetObject("BtnSpline.BackgroundImage"), System.Drawing.Image)
        Me.BtnSpline.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.BtnSpline.Location = New System.Drawing.Point(3, 320)
        Me.BtnSpline.Margin = New System.Windows.Forms.Padding(2, 3, 2, 3)
        Me.BtnSpline.Name = "BtnSpline"
        Me.BtnSpline.Size = New System.Drawing.Size(MAX_UNDO_STEPS, 30)
        Me.BtnSpline.TabIndex = 12
        Me.ToolTip1.SetToolTip(Me.BtnSpline, "Spline / Sürekli yay")
        Me.BtnSpline.UseVisualStyleBackColor = True
        '
        'BtnArc
        '
        Me.BtnArc.BackgroundImage = CType(resources.GetObject("BtnArc.BackgroundImage"), System.Drawing.Image)
        Me.BtnArc.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.BtnArc.Location = New System.Drawing.Point(3, 258)
        Me.BtnArc.Margin = New System.Windows.Forms.Padding(2, 3, 2, 3)
        Me.BtnArc.Name = "BtnArc"
        Me.BtnArc.Size = New System.Drawing.Size(MAX_UNDO_STEPS, 30)
        Me.BtnArc.TabIndex = 11
        Me.ToolTip1.SetToolTip(Me.BtnArc, "Arc / Yay")
        Me.BtnArc.UseVisualStyleBackColor = True
        '
        'BtnExplode
        '
        Me.BtnExplode.BackgroundImage = CType(resources.GetObject("BtnExplode.BackgroundImage"), System.Drawing.Image)
        Me.BtnExplode.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.BtnExplode.Location = New System.Drawing.Point(3, 485)
        Me.BtnExplode.Margin = New System.Windows.Forms.Padding(2, 3, 2, 3)
        Me.BtnExplode.Name = "BtnExplode"
        Me.BtnExplode.Size = New System.Drawing.Size(27, 34)
        Me.BtnExplode.TabIndex = 14
        Me.ToolTip1.SetToolTip(Me.BtnExplode, "Explode")
        Me.BtnExplode.UseVisualStyleBackColor = True
        '
        'BtnScale
        '
        Me.BtnScale.BackgroundImage = CType(resources.GetObject("BtnScale.BackgroundImage"), System.Drawing.Image)
        Me.BtnScale.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.BtnScale.Location = New System.Drawing.Point(2, 247)
        Me.BtnScale.Margin = New System.Windows.Forms.Padding(2, 3, 2, 3)
        Me.BtnScale.Name = "BtnScale"
        Me.BtnScale.Size = New System.Drawing.Size(27, 34)
        Me.BtnScale.TabIndex = 13
        Me.ToolTip1.SetToolTip(Me.BtnScale, "Scale")
        Me.BtnScale.UseVisualStyleBackColor = True
        '
        'BtnStrech
        '
        Me.BtnStrech.BackgroundImage = CType(resources.GetObject("BtnStrech.BackgroundImage"), System.Drawing.Image)
        Me.BtnStrech.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.BtnStrech.Location = New System.Drawing.Point(2, 282)
        Me.BtnStrech.Margin = New System.Windows.Forms.Padding(2, 3, 2, 3)
        Me.BtnStrech.Name = "BtnStrech"
        Me.BtnStrech.Size = New System.Drawing.Size(27, 34)
        Me.BtnStrech.TabIndex = 12
        Me.ToolTip1.SetToolTip(Me.BtnStrech, "Strech/Esnet")
        Me.BtnStrech.UseVisualStyleBackColor = True
        '
        'BtnExtend
        '
        Me.BtnExtend.BackgroundImage = CType(resources.GetObject("BtnExtend.BackgroundImage"), System.Drawing.Image)
        Me.BtnExtend.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.BtnExtend.Location = New System.Drawing.Point(2, 212)
        Me.BtnExtend.Margin = New System.Windows.Forms.Padding(2, 3, 2, 3)
        Me.BtnExtend.Name = "BtnExtend"
        Me.BtnExtend.Size = New System.Drawing.Size(27, 34)
        Me.BtnExtend.TabIndex = 11
        Me.ToolTip1.SetToolTip(Me.BtnExtend, "Extend-Uzat")
        Me.BtnExtend.UseVisualStyleBackColor = True
        '
        'BtnChamfer
        '
        Me.BtnChamfer.BackgroundImage = CType(resources.GetObject("BtnChamfer.BackgroundImage"), System.Drawing.Image)
        Me.BtnChamfer.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.BtnChamfer.Location = New System.Drawing.Point(3, 141)
        Me.BtnChamfer.Margin = New System.Windows.Forms.Padding(2, 3, 2, 3)
        Me.BtnChamfer.Name = "BtnChamfer"
        Me.BtnChamfer.Size = New System.Drawing.Size(27, 34)
        Me.BtnChamfer.TabIndex = MAX_VIEWPORT_HISTORY
        Me.ToolTip1.SetToolTip(Me.BtnChamfer, "Chamfer")
        Me.BtnChamfer.UseVisualStyleBackColor = True
        '
        'BtnPaste
        '
        Me.BtnPaste.BackgroundImage = CType(resources.GetObject("BtnPaste.BackgroundImage"), System.Drawing.Image)
        Me.BtnPaste.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.BtnPaste.Location = New System.Drawing.Point(3, 636)
        Me.BtnPaste.Margin = New System.Windows.Forms.Padding(2, 3, 2, 3)
        Me.BtnPaste.Name = "BtnPaste"
        Me.BtnPaste.Size = New System.Drawing.Size(MAX_UNDO_STEPS, 30)
        Me.BtnPaste.TabIndex = 7
        Me.ToolTip1.SetToolTip(Me.BtnPaste, "Paste/Yapıştır")
        Me.BtnPaste.UseVisualStyleBackColor = True
        '
        'BtnFillet
        '
        Me.BtnFillet.BackgroundImage = CType(resources.GetObject("BtnFillet.BackgroundImage"), System.Drawing.Image)
        Me.BtnFillet.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.BtnFillet.Location = New System.Drawing.Point(3, 177)
        Me.BtnFillet.Margin = New System.Windows.Forms.Padding(2, 3, 2, 3)
        Me.BtnFillet.Name = "BtnFillet"
        Me.BtnFillet.Size = New System.Drawing.Size(27, 34)
        Me.BtnFillet.TabIndex = 4
        Me.ToolTip1.SetToolTip(Me.BtnFillet, "Fillet")
        Me.BtnFillet.UseVisualStyleBackColor = True
        '
        'BtnCopy
        '
        Me.BtnCopy.BackgroundImage = CType(resources.GetObject("BtnCopy.BackgroundImage"), System.Drawing.Image)
        Me.BtnCopy.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.BtnCopy.Location = New System.Drawing.Point(3, 572)
        Me.BtnCopy.Margin = New System.Windows.Forms.Padding(2, 3, 2, 3)
        Me.BtnCopy.Name = "BtnCopy"
        Me.BtnCopy.Size = New System.Drawing.Size(MAX_UNDO_STEPS, 30)
        Me.BtnCopy.TabIndex = 2
        Me.ToolTip1.SetToolTip(Me.BtnCopy, "Copy")
        Me.BtnCopy.UseVisualStyleBackColor = True
        '
        'BtnRotate
        '
        Me.BtnRotate.BackgroundImage = CType(resources.GetObject("BtnRotate.BackgroundImage"), System.Drawing.Image)
        Me.BtnRotate.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.BtnRotate.Location = New System.Drawing.Point(3, 38)
        Me.BtnRotate.Margin = New System.Windows.Forms.Padding(2, 3, 2, 3)
        Me.BtnRotate.Name = "BtnRotate"
        Me.BtnRotate.Size = New System.Drawing.Size(27, 34)
        Me.BtnRotate.TabIndex = 2
        Me.ToolTip1.SetToolTip(Me.BtnRotate, "Rotate")
        Me.BtnRotate.UseVisualStyleBackColor = True
        '
        'BtnCut
        '
        Me.BtnCut.BackgroundImage = CType(resources.GetObject("BtnCut.BackgroundImage"), System.Drawing.Image)
        Me.BtnCut.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.BtnCut.Location = New System.Drawing.Point(3, 604)
        Me.BtnCut.Margin = New System.Windows.Forms.Padding(2, 3, 2, 3)
        Me.BtnCut.Name = "BtnCut"
        Me.BtnCut.Size = New System.Drawing.Size(MAX_UNDO_STEPS, 30)
        Me.BtnCut.TabIndex = 1
        Me.ToolTip1.SetToolTip(Me.BtnCut, "Cut/Kes")
        Me.BtnCut.UseVisualStyleBackColor = True
        '
        'BtnMirror
        '
        Me.BtnMirror.BackgroundImage = CType(resources.GetObject("BtnMirror.BackgroundImage"), System.Drawing.Image)
        Me.BtnMirror.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.BtnMirror.Location = New System.Drawing.Point(3, 73)
        Me.BtnMirror.Margin = New System.Windows.Forms.Padding(2, 3, 2, 3)
        Me.BtnMirror.Name = "BtnMirror"
        Me.BtnMirror.Size = New System.Drawing.Size(27, 34)
        Me.BtnMirror.TabIndex = 1
        Me.ToolTip1.SetToolTip(Me.BtnMirror, "Mirror")
        Me.BtnMirror.UseVisualStyleBackColor = True
        '
        'BtnMove
        '
        Me.BtnMove.BackgroundImage = CType(resources.GetObject("BtnMove.BackgroundImage"), System.Drawing.Image)
        Me.BtnMove.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.BtnMove.Location = New System.Drawing.Point(3, 4)
        Me.BtnMove.Margin = New System.Windows.Forms.Padding(2, 3, 2, 3)
        Me.BtnMove.Name = "BtnMove"
        Me.BtnMove.Size = New System.Drawing.Size(27, 34)
        Me.BtnMove.TabIndex = 0
        Me.ToolTip1.SetToolTip(Me.BtnMove, "Move")
        Me.BtnMove.UseVisualStyleBackColor = True
        '
        'BtnErase
        '
        Me.BtnErase.BackgroundImage = CType(resources.GetObject("BtnErase.BackgroundImage"), System.Drawing.Image)
        Me.BtnErase.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.BtnErase.Location = New System.Drawing.Point(4, 557)
        Me.BtnErase.Margin = New System.Windows.Forms.Padding(2, 3, 2, 3)
        Me.BtnErase.Name = "BtnErase"
        Me.BtnErase.Size = New System.Drawing.Size(27, 34)
        Me.BtnErase.TabIndex = 15
        Me.ToolTip1.SetToolTip(Me.BtnErase, "Erase/Sil")
        Me.BtnErase.UseVisualStyleBackColor = True
        '
        'BtnCopyBasem
        '
        Me.BtnCopyBasem.BackgroundImage = CType(resources.GetObject("BtnCopyBasem.BackgroundImage"), System.Drawing.Image)
        Me.BtnCopyBasem.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.BtnCopyBasem.Location = New System.Drawing.Point(3, 354)
        Me.BtnCopyBasem.Margin = New System.Windows.Forms.Padding(2, 3, 2, 3)
        Me.BtnCopyBasem.Name = "BtnCopyBasem"
        Me.BtnCopyBasem.Size = New System.Drawing.Size(27, 34)
        Me.BtnCopyBasem.TabIndex = 18
        Me.ToolTip1.SetToolTip(Me.BtnCopyBasem, "Copybase/klasik kopyalama")
        Me.BtnCopyBasem.UseVisualStyleBackColor = True
        '
        'BtnIvertSelection
        '
        Me.BtnIvertSelection.BackgroundImage = CType(resources.GetObject("BtnIvertSelection.BackgroundImage"), System.Drawing.Image)
        Me.BtnIvertSelection.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.BtnIvertSelection.Font = New System.Drawing.Font("Arial", 7.0!, System.Drawing.FontStyle.Bold)
        Me.BtnIvertSelection.Location = New System.Drawing.Point(31, 68)
        Me.BtnIvertSelection.Margin = New System.Windows.Forms.Padding(2, 3, 2, 3)
        Me.BtnIvertSelection.Name = "BtnIvertSelection"
        Me.BtnIvertSelection.Size = New System.Drawing.Size(MAX_UNDO_STEPS, 30)
        Me.BtnIvertSelection.TabIndex = 15
        Me.ToolTip1.SetToolTip(Me.BtnIvertSelection, "Seçimi ters çevir/Invert Selection")
        Me.BtnIvertSelection.UseVisualStyleBackColor = True
        '
        'BtnMTEXT
        '
        Me.BtnMTEXT.BackgroundImage = CType(resources.GetObject("BtnMTEXT.BackgroundImage"), System.Drawing.Image)
        Me.BtnMTEXT.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.BtnMTEXT.Location = New System.Drawing.Point(3, 227)
        Me.BtnMTEXT.Margin = New System.Windows.Forms.Padding(2, 3, 2, 3)
        Me.BtnMTEXT.Name = "BtnMTEXT"
        Me.BtnMTEXT.Size = New System.Drawing.Size(MAX_UNDO_STEPS, 30)
        Me.BtnMTEXT.TabIndex = 16
        Me.ToolTip1.SetToolTip(Me.BtnMTEXT, "Mtext/Çok satırlı metin")
        Me.BtnMTEXT.UseVisualStyleBackColor = True
        '
        'BtnPoint
        '
        Me.BtnPoint.BackgroundImage = CType(resources.GetObject("BtnPoint.BackgroundImage"), System.Drawing.Image)
        Me.BtnPoint.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.BtnPoint.Location = New System.Drawing.Point(4, 3)
        Me.BtnPoint.Margin = New System.Windows.Forms.Padding(2, 3, 2, 3)
        Me.BtnPoint.Name = "BtnPoint"
        Me.BtnPoint.Size = New System.Drawing.Size(MAX_UNDO_STEPS, 30)
        Me.BtnPoint.TabIndex = 17
        Me.ToolTip1.SetToolTip(Me.BtnPoint, "Point/Nokta")
        Me.BtnPoint.UseVisualStyleBackColor = True
        '
        'BtnBulDegistir
        '
        Me.BtnBulDegistir.BackgroundImage = CType(resources.GetObject("BtnBulDegistir.BackgroundImage"), System.Drawing.Image)
        Me.BtnBulDegistir.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.BtnBulDegistir.Font = New System.Drawing.Font("Arial", 7.0!, System.Drawing.FontStyle.Bold)
        Me.BtnBulDegistir.Location = New System.Drawing.Point(31, 101)
        Me.BtnBulDegistir.Margin = New System.Windows.Forms.Padding(2, 3, 2, 3)
        Me.BtnBulDegistir.Name = "BtnBulDegistir"
        Me.BtnBulDegistir.Size = New System.Drawing.Size(MAX_UNDO_STEPS, 30)
        Me.BtnBulDegistir.TabIndex = 18
        Me.ToolTip1.SetToolTip(Me.BtnBulDegistir, "Metni bul & Değiştir")
        Me.BtnBulDegistir.UseVisualStyleBackColor = True
        '
        'Btn_AlanOlc
        '
        Me.Btn_AlanOlc.BackgroundImage = CType(resources.GetObject("Btn_AlanOlc.BackgroundImage"), System.Drawing.Image)
        Me.Btn_AlanOlc.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.Btn_AlanOlc.Font = New System.Drawing.Font("Arial", 7.0!, System.Drawing.FontStyle.Bold)
        Me.Btn_AlanOlc.Location = New System.Drawing.Point(31, 352)
        Me.Btn_AlanOlc.Margin = New System.Windows.Forms.Padding(2, 3, 2, 3)
        Me.Btn_AlanOlc.Name = "Btn_AlanOlc"
        Me.Btn_AlanOlc.Size = New System.Drawing.Size(MAX_UNDO_STEPS, 30)
        Me.Btn_AlanOlc.TabIndex = 19
        Me.ToolTip1.SetToolTip(Me.Btn_AlanOlc, "Alan Ölç")
        Me.Btn_AlanOlc.UseVisualStyleBackColor = True
        '
        'Btn_Faa
        '
        Me.Btn_Faa.BackgroundImage = CType(resources.GetObject("Btn_Faa.BackgroundImage"), System.Drawing.Image)
        Me.Btn_Faa.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.Btn_Faa.Font = New System.Drawing.Font("Arial", 7.0!, System.Drawing.FontStyle.Bold)
        Me.Btn_Faa.Location = New System.Drawing.Point(31, 382)
        Me.Btn_Faa.Margin = New System.Windows.Forms.Padding(2, 3, 2, 3)
        Me.Btn_Faa.Name = "Btn_Faa"
        Me.Btn_Faa.Size = New System.Drawing.Size(MAX_UNDO_STEPS, 30)
        Me.Btn_Faa.TabIndex = 20
        Me.ToolTip1.SetToolTip(Me.Btn_Faa, "Tek Tıklamalı Akıllı Alan Ölçer")
        Me.Btn_Faa.UseVisualStyleBackColor = True
        '
        'BtnPurge
        '
        Me.BtnPurge.BackgroundImage = CType(resources.GetObject("BtnPurge.BackgroundImage"), System.Drawing.Image)
        Me.BtnPurge.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.BtnPurge.Location = New System.Drawing.Point(4, 629)
        Me.BtnPurge.Margin = New System.Windows.Forms.Padding(2, 3, 2, 3)
        Me.BtnPurge.Name = "BtnPurge"
        Me.BtnPurge.Size = New System.Drawing.Size(27, 34)
        Me.BtnPurge.TabIndex = 19
        Me.ToolTip1.SetToolTip(Me.BtnPurge, "Purge/Temizle")
        Me.BtnPurge.UseVisualStyleBackColor = True
        '
        'Btn_DimContinue
        '
        Me.Btn_DimContinue.BackgroundImage = CType(resources.GetObject("Btn_DimContinue.BackgroundImage"), System.Drawing.Image)
        Me.Btn_DimContinue.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.Btn_DimContinue.Location = New System.Drawing.Point(3, 416)
        Me.Btn_DimContinue.Margin = New System.Windows.Forms.Padding(2, 3, 2, 3)
        Me.Btn_DimContinue.Name = "Btn_DimContinue"
        Me.Btn_DimContinue.Size = New System.Drawing.Size(MAX_UNDO_STEPS, 30)
        Me.Btn_DimContinue.TabIndex = 21
        Me.ToolTip1.SetToolTip(Me.Btn_DimContinue, "Sürekli ölçü/Dim contineus")
        Me.Btn_DimContinue.UseVisualStyleBackColor = True
        '
        'BtnQuickSelect
        '
        Me.BtnQuickSelect.BackgroundImage = CType(resources.GetObject("BtnQuickSelect.BackgroundImage"), System.Drawing.Image)
        Me.BtnQuickSelect.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.BtnQuickSelect.Font = New System.Drawing.Font("Arial", 7.0!, System.Drawing.FontStyle.Bold)
        Me.BtnQuickSelect.Location = New System.Drawing.Point(31, 3)
        Me.BtnQuickSelect.Margin = New System.Windows.Forms.Padding(2, 3, 2, 3)
        Me.BtnQuickSelect.Name = "BtnQuickSelect"
        Me.BtnQuickSelect.Size = New System.Drawing.Size(MAX_UNDO_STEPS, 30)
        Me.BtnQuickSelect.TabIndex = 22
        Me.ToolTip1.SetToolTip(Me.BtnQuickSelect, "Özellikle seçim (QS)")
        Me.BtnQuickSelect.UseVisualStyleBackColor = True
        '
        'Btn_IcBosluklariTarama
        '
        Me.Btn_IcBosluklariTarama.BackgroundImage = CType(resources.GetObject("Btn_IcBosluklariTarama.BackgroundImage"), System.Drawing.Image)
        Me.Btn_IcBosluklariTarama.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.Btn_IcBosluklariTarama.Location = New System.Drawing.Point(3, 490)
        Me.Btn_IcBosluklariTarama.Margin = New System.Windows.Forms.Padding(2, 3, 2, 3)
        Me.Btn_IcBosluklariTarama.Name = "Btn_IcBosluklariTarama"
        Me.Btn_IcBosluklariTarama.Size = New System.Drawing.Size(MAX_UNDO_STEPS, 30)
        Me.Btn_IcBosluklariTarama.TabIndex = MAX_UNDO_STEPS
        Me.ToolTip1.SetToolTip(Me.Btn_IcBosluklariTarama, "Tıklanan alanı boşlukları hariç tara")
        Me.Btn_IcBosluklariTarama.UseVisualStyleBackColor = True
        '
        'Btn_TiklananAlanHatch
        '
        Me.Btn_TiklananAlanHatch.BackgroundImage = CType(resources.GetObject("Btn_TiklananAlanHatch.BackgroundImage"), System.Drawing.Image)
        Me.Btn_TiklananAlanHatch.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.Btn_TiklananAlanHatch.Font = New System.Drawing.Font("Arial", 7.0!, System.Drawing.FontStyle.Bold)
        Me.Btn_TiklananAlanHatch.Location = New System.Drawing.Point(31, 456)
        Me.Btn_TiklananAlanHatch.Margin = New System.Windows.Forms.Padding(2, 3, 2, 3)
        Me.Btn_TiklananAlanHatch.Name = "Btn_TiklananAlanHatch"
        Me.Btn_TiklananAlanHatch.Size = New System.Drawing.Size(MAX_UNDO_STEPS, 30)
        Me.Btn_TiklananAlanHatch.TabIndex = 24
        Me.ToolTip1.SetToolTip(Me.Btn_TiklananAlanHatch, "Tıklanan alanı tara")
        Me.Btn_TiklananAlanHatch.UseVisualStyleBackColor = True
        '
        'BtnSinirlaHatch
        '
        Me.BtnSinirlaHatch.BackgroundImage = CType(resources.GetObject("BtnSinirlaHatch.BackgroundImage"), System.Drawing.Image)
        Me.BtnSinirlaHatch.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.BtnSinirlaHatch.Location = New System.Drawing.Point(3, 456)
        Me.BtnSinirlaHatch.Margin = New System.Windows.Forms.Padding(2, 3, 2, 3)
        Me.BtnSinirlaHatch.Name = "BtnSinirlaHatch"
        Me.BtnSinirlaHatch.Size = New System.Drawing.Size(MAX_UNDO_STEPS, 30)
        Me.BtnSinirlaHatch.TabIndex = 23
        Me.ToolTip1.SetToolTip(Me.BtnSinirlaHatch, "Sınırları tıklanan kapalı alanı tara")
        Me.BtnSinirlaHatch.UseVisualStyleBackColor = True
        '
        'BtnPoligon
        '
        Me.BtnPoligon.BackgroundImage = CType(resources.GetObject("BtnPoligon.BackgroundImage"), System.Drawing.Image)
        Me.BtnPoligon.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.BtnPoligon.Font = New System.Drawing.Font("Arial", 7.0!, System.Drawing.FontStyle.Bold)
        Me.BtnPoligon.Location = New System.Drawing.Point(31, 134)
        Me.BtnPoligon.Margin = New System.Windows.Forms.Padding(2, 3, 2, 3)
        Me.BtnPoligon.Name = "BtnPoligon"
        Me.BtnPoligon.Size = New System.Drawing.Size(MAX_UNDO_STEPS, 30)
        Me.BtnPoligon.TabIndex = 26
        Me.ToolTip1.SetToolTip(Me.BtnPoligon, "Poligon/çokgen (Pol)")
        Me.BtnPoligon.UseVisualStyleBackColor = True
        '
        'Btn_DimAngular
        '
        Me.Btn_DimAngular.BackgroundImage = CType(resources.GetObject("Btn_DimAngular.BackgroundImage"), System.Drawing.Image)
        Me.Btn_DimAngular.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.Btn_DimAngular.Location = New System.Drawing.Point(31, 416)
        Me.Btn_DimAngular.Margin = New System.Windows.Forms.Padding(2, 3, 2, 3)
        Me.Btn_DimAngular.Name = "Btn_DimAngular"
        Me.Btn_DimAngular.Size = New System.Drawing.Size(MAX_UNDO_STEPS, 30)
        Me.Btn_DimAngular.TabIndex = 27
        Me.ToolTip1.SetToolTip(Me.Btn_DimAngular, "Açı ölçer/Dim angular")
        Me.Btn_DimAngular.UseVisualStyleBackColor = True
        '
        'BtnDivide
        '
        Me.BtnDivide.BackgroundImage = CType(resources.GetObject("BtnDivide.BackgroundImage"), System.Drawing.Image)
        Me.BtnDivide.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.BtnDivide.Location = New System.Drawing.Point(3, 390)
        Me.BtnDivide.Margin = New System.Windows.Forms.Padding(2, 3, 2, 3)
        Me.BtnDivide.Name = "BtnDivide"
        Me.BtnDivide.Size = New System.Drawing.Size(27, 34)
        Me.BtnDivide.TabIndex = 20
        Me.ToolTip1.SetToolTip(Me.BtnDivide, "Eşit parçalara böl/Divide")
        Me.BtnDivide.UseVisualStyleBackColor = True
        '
        'Btn_BreakMiktarli
        '
        Me.Btn_BreakMiktarli.BackgroundImage = CType(resources.GetObject("Btn_BreakMiktarli.BackgroundImage"), System.Drawing.Image)
        Me.Btn_BreakMiktarli.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.Btn_BreakMiktarli.Location = New System.Drawing.Point(3, 424)
        Me.Btn_BreakMiktarli.Margin = New System.Windows.Forms.Padding(2, 3, 2, 3)
        Me.Btn_BreakMiktarli.Name = "Btn_BreakMiktarli"
        Me.Btn_BreakMiktarli.Size = New System.Drawing.Size(27, 32)
        Me.Btn_BreakMiktarli.TabIndex = 21
        Me.ToolTip1.SetToolTip(Me.Btn_BreakMiktarli, "Break/Bir miktar atarak kır")
        Me.Btn_BreakMiktarli.UseVisualStyleBackColor = True
        '
        'BtnBreakAtPoint
        '
        Me.BtnBreakAtPoint.BackgroundImage = CType(resources.GetObject("BtnBreakAtPoint.BackgroundImage"), System.Drawing.Image)
        Me.BtnBreakAtPoint.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.BtnBreakAtPoint.Location = New System.Drawing.Point(3, 456)
        Me.BtnBreakAtPoint.Margin = New System.Windows.Forms.Padding(2, 3, 2, 3)
        Me.BtnBreakAtPoint.Name = "BtnBreakAtPoint"
        Me.BtnBreakAtPoint.Size = New System.Drawing.Size(27, 32)
        Me.BtnBreakAtPoint.TabIndex = 22
        Me.ToolTip1.SetToolTip(Me.BtnBreakAtPoint, "BreakAtPoint/Tek Noktadan Kır")
        Me.BtnBreakAtPoint.UseVisualStyleBackColor = True
        '
        'PanelCanvas
        '
        Me.PanelCanvas.BackColor = System.Drawing.Color.Silver
        Me.PanelCanvas.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.PanelCanvas.Controls.Add(Me.DegistirPaneli)
        Me.PanelCanvas.Cursor = System.Windows.Forms.Cursors.Cross
        Me.PanelCanvas.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PanelCanvas.Location = New System.Drawing.Point(58, 66)
        Me.PanelCanvas.Margin = New System.Windows.Forms.Padding(2, 3, 2, 3)
        Me.PanelCanvas.Name = "PanelCanvas"
        Me.PanelCanvas.Size = New System.Drawing.Size(1376, 668)
        Me.PanelCanvas.TabIndex = 4
        '
        'DegistirPaneli
        '
        Me.DegistirPaneli.BackColor = System.Drawing.SystemColors.ActiveCaption
        Me.DegistirPaneli.Controls.Add(Me.BtnBreakAtPoint)
        Me.DegistirPaneli.Controls.Add(Me.Btn_BreakMiktarli)
        Me.DegistirPaneli.Controls.Add(Me.BtnDivide)
        Me.DegistirPaneli.Controls.Add(Me.BtnPurge)
        Me.DegistirPaneli.Controls.Add(Me.BtnCopyBasem)
        Me.DegistirPaneli.Controls.Add(Me.BtnExplode)
        Me.DegistirPaneli.Controls.Add(Me.BtnMakeBlock)
        Me.DegistirPaneli.Controls.Add(Me.BtnMatchPrpperities)
        Me.DegistirPaneli.Controls.Add(Me.BtnErase)
        Me.DegistirPaneli.Controls.Add(Me.TRIMBUTONU)
        Me.DegistirPaneli.Controls.Add(Me.BtnOffset)
        Me.DegistirPaneli.Controls.Add(Me.BtnScale)
        Me.DegistirPaneli.Controls.Add(Me.BtnStrech)
        Me.DegistirPaneli.Controls.Add(Me.BtnExtend)
        Me.DegistirPaneli.Controls.Add(Me.BtnChamfer)
        Me.DegistirPaneli.Controls.Add(Me.BtnFillet)
        Me.DegistirPaneli.Controls.Add(Me.BtnRotate)
        Me.DegistirPaneli.Controls.Add(Me.BtnMirror)
        Me.DegistirPaneli.Controls.Add(Me.BtnMove)
        Me.DegistirPaneli.Dock = System.Windows.Forms.DockStyle.Right
        Me.DegistirPaneli.Location = New System.Drawing.Point(1343, 0)
        Me.DegistirPaneli.Margin = New System.Windows.Forms.Padding(2, 3, 2, 3)
        Me.DegistirPaneli.Name = "DegistirPaneli"
        Me.DegistirPaneli.Size = New System.Drawing.Size(33, 668)
        Me.DegistirPaneli.TabIndex = 6
        '
        'EntityPaneli
        '
        Me.EntityPaneli.BackColor = System.Drawing.SystemColors.ActiveCaption
        Me.EntityPaneli.Controls.Add(Me.Btn_DimAngular)
        Me.EntityPaneli.Controls.Add(Me.BtnPoligon)
        Me.EntityPaneli.Controls.Add(Me.Btn_IcBosluklariTarama)
        Me.EntityPaneli.Controls.Add(Me.Btn_TiklananAlanHatch)
        Me.EntityPaneli.Controls.Add(Me.BtnSinirlaHatch)
        Me.EntityPaneli.Controls.Add(Me.BtnQuickSelect)
        Me.EntityPaneli.Controls.Add(Me.Btn_DimContinue)
        Me.EntityPaneli.Controls.Add(Me.Btn_Faa)
        Me.EntityPaneli.Controls.Add(Me.Btn_AlanOlc)
        Me.EntityPaneli.Controls.Add(Me.BtnBulDegistir)
        Me.EntityPaneli.Controls.Add(Me.BtnPoint)
        Me.EntityPaneli.Controls.Add(Me.BtnMTEXT)
        Me.EntityPaneli.Controls.Add(Me.BtnIvertSelection)
        Me.EntityPaneli.Controls.Add(Me.BtnOncekiSecim)
        Me.EntityPaneli.Controls.Add(Me.BtnPaste)
        Me.EntityPaneli.Controls.Add(Me.BtnCut)
        Me.EntityPaneli.Controls.Add(Me.BtnCopy)
        Me.EntityPaneli.Controls.Add(Me.BtnEllips)
        Me.EntityPaneli.Controls.Add(Me.BtnSpline)
        Me.EntityPaneli.Controls.Add(Me.BtnArc)
        Me.EntityPaneli.Controls.Add(Me.Btn_Polyline)
        Me.EntityPaneli.Controls.Add(Me.BtnDimAligned)
        Me.EntityPaneli.Controls.Add(Me.BtnDimLinear)
        Me.EntityPaneli.Controls.Add(Me.Btn_Text)
        Me.EntityPaneli.Controls.Add(Me.Btn_MultiLine)
        Me.EntityPaneli.Controls.Add(Me.Btn_Circle)
        Me.EntityPaneli.Controls.Add(Me.BtnRectang)
        Me.EntityPaneli.Controls.Add(Me.Btn_Line)
        Me.EntityPaneli.Dock = System.Windows.Forms.DockStyle.Left
        Me.EntityPaneli.Location = New System.Drawing.Point(0, 66)
        Me.EntityPaneli.Margin = New System.Windows.Forms.Padding(2, 3, 2, 3)
        Me.EntityPaneli.Name = "EntityPaneli"
        Me.EntityPaneli.Size = New System.Drawing.Size(58, 668)
        Me.EntityPaneli.TabIndex = 5
        '
        'Form1
        '
        Me.AllowDrop = True
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 16.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.ClientSize = New System.Drawing.Size(1434, 793)
        Me.Controls.Add(Me.PanelCanvas)
        Me.Controls.Add(Me.EntityPaneli)
        Me.Controls.Add(Me.UstPanel)
        Me.Controls.Add(Me.AltPanel)
        Me.Controls.Add(Me.DurumCubugu)
        Me.Controls.Add(Me.UstMenu)
        Me.DoubleBuffered = True
        Me.Font = New System.Drawing.Font("Arial", 9.75!)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.IsMdiContainer = True
        Me.KeyPreview = True
        Me.MainMenuStrip = Me.UstMenu
        Me.Margin = New System.Windows.Forms.Padding(2, 3, 2, 3)
        Me.Name = "Form1"
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "WelveZa"
        Me.WindowState = System.Windows.Forms.FormWindowState.Maximized
        Me.DurumCubugu.ResumeLayout(False)
        Me.DurumCubugu.PerformLayout()
        Me.UstMenu.ResumeLayout(False)
        Me.UstMenu.PerformLayout()
        Me.AltPanel.ResumeLayout(False)
        Me.AltPanel.PerformLayout()
        Me.UstPanel.ResumeLayout(False)
        Me.PanelCanvas.ResumeLayout(False)
        Me.DegistirPaneli.ResumeLayout(False)
        Me.EntityPaneli.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
End Class
