' Collects print options (printer, paper, orientation, scale, print area, line-weight source and
' colour mode) in a dialog and reports the outcome to a listener through FormFinishedWithResult.
' Every control change goes through UpdatePreview, which copies the radio choices into ColorMode
' and LineWeightSource and then repaints a thumbnail page. ComputePrintArea picks a world
' rectangle from the extents, the visible viewport or a user-drawn window, and
' ComputeAreaFromSource widens that rectangle to the paper's proportions at the chosen scale.
' DrawEntityForPreview draws each visible entity with the colour from GetPrintColor and the width
' from GetLineWeightMm, for both the thumbnail and the full PrintDocument preview. A window pick
' hides the form, hands a callback to PrintWindowSelector, and resumes in OnWindowAreaSelected.
Imports System.Drawing.Printing

''' <summary>
''' Values live in two places, the controls and the public properties. SelectedPaperSize,
''' SelectedLandscape, SelectedScale, SelectedScaleText, PrintArea, SelectedPrinterName and
''' PrintBackground are written only by ApplySettingsToProperties. A listener therefore sees them as
''' they were at the last button press, not as the controls show them now.
''' </summary>
Public Class PrintSettingsForm
    Inherits Form

    ' ─── Seçilen ayarlar (DrawingTabPage'e döndürülecek) ───
    Public Property SelectedPaperSize As System.Drawing.Printing.PaperSize
    Public Property SelectedLandscape As Boolean
    ''' <summary>
    ''' Denominator of the chosen 1:N scale, for example 50 for "1:50". It stays 1 for "Sayfaya
    ''' Sığdır", so fit-to-page can be told apart from 1:1 only through SelectedScaleText.
    ''' </summary>
    Public Property SelectedScale As Single
    Public Property SelectedScaleText As String
    ''' <summary>
    ''' Holds "window", "view" or "extents", matching the checked area radio button when
    ''' ApplySettingsToProperties last ran.
    ''' </summary>
    Public Property PrintArea As String
    ''' <summary>
    ''' Entities drawn in both previews and measured for the extents. While this is Nothing or
    ''' empty, ComputePrintArea returns an empty rectangle and the thumbnail shows a message instead
    ''' of a drawing.
    ''' </summary>
    Public Property PrintEntities As List(Of Entity)
    Public Property PrintLayerManager As LayerManager
    ''' <summary>
    ''' Supplies the visible world bounds for view mode. When it is Nothing, ComputePrintArea falls
    ''' through to the extents branch even though the view button is checked.
    ''' </summary>
    Public Property PrintViewport As Viewport
    ''' <summary>
    ''' Replaced by White in PopulateDefaults while it is still Color.Empty. It is drawn only while
    ''' the background check box is ticked, and it is turned into white (mono) or a grey level
    ''' (grayscale) first.
    ''' </summary>
    Public Property PrintBackgroundColor As Color
    Public Property SelectedPrinterName As String
    ''' <summary>
    ''' World rectangle from the last window pick; the label shows its size in metres. Empty means
    ''' no pick. While window mode is selected, that makes the thumbnail show a prompt, and the OK,
    ''' direct-print and full-preview paths stop with a warning.
    ''' </summary>
    Public Property SelectedWindowArea As RectangleF = RectangleF.Empty

    ' Dışarıdan verilen callback: seçim bittiğinde çizime geri dönülür
    Public Property PrintWindowSelector As PrintWindowSelectorHandler = Nothing
    ' Kalınlık kaynağı: "layer", "color", "mono"
    Public Property LineWeightSource As String = "layer"
    ' Renk modu: "color", "mono", "grayscale"
    Public Property ColorMode As String = "color"
    ' Renk-Kalem Tablosu (AutoCAD Plot Style mantığı)
    Public Property ColorPenTable As Dictionary(Of Color, Single)
    ''' <summary>
    ''' Copied from the background check box by ApplySettingsToProperties and forced to False
    ''' whenever ColorMode is "mono".
    ''' </summary>
    Public Property PrintBackground As Boolean = False
    Public Property CenterOnPage As Boolean = True

    ' ─── Kontroller (designer'da değil, kod ile oluşturulacak) ───
    Private cboPrinter As ComboBox
    Private btnPageSetup As Button
    Private cboPaperSize As ComboBox
    Private rdoPortrait As RadioButton
    Private rdoLandscape As RadioButton
    Private cboScale As ComboBox
    Private rdoExtents As RadioButton
    Private rdoView As RadioButton
    Private rdoWindow As RadioButton
    Private btnSelectArea As Button
    Private lblAreaInfo As Label
    Private chkCenterOnPage As CheckBox
    Private chkPrintBackground As CheckBox
    ''' <summary>
    ''' WithEvents lets the Handles clauses on the click methods below bind to these four buttons;
    ''' every other control is wired with AddHandler instead.
    ''' </summary>
    Private WithEvents btnPreview As Button
    Private WithEvents btnPrint As Button
    Private WithEvents btnDirectPrint As Button
    Private WithEvents btnCancel As Button
    Private previewPanel As Panel
    Private lblInfo As Label
    ' Kalınlık modu
    Private rdoWeightByLayer As RadioButton
    Private rdoWeightByColor As RadioButton
    Private rdoWeightMonochrome As RadioButton
    Private btnColorPenTable As Button
    Private lblPenTableInfo As Label
    ' Renk modu
    Private rdoColorMode As RadioButton
    Private rdoMonoMode As RadioButton
    Private rdoGrayscaleMode As RadioButton

    ' ─── Sayfa boyutları (1/100 inç) ───
    Private selectedPageSettings As New PageSettings()
    ''' <summary>
    ''' Sizes are in hundredths of an inch, portrait width first: A4 is 827 × 1169, about 210 × 297
    ''' mm. PopulateDefaults fills the paper combo in this same order, so GetSelectedPaper can index
    ''' this list with the combo's SelectedIndex.
    ''' </summary>
    Private ReadOnly paperSizes As New List(Of System.Drawing.Printing.PaperSize) From {
        New System.Drawing.Printing.PaperSize("A4", 827, 1169),
        New System.Drawing.Printing.PaperSize("A3", 1169, 1654),
        New System.Drawing.Printing.PaperSize("A2", 1654, 2339),
        New System.Drawing.Printing.PaperSize("A1", 2339, 3311),
        New System.Drawing.Printing.PaperSize("A0", 3311, 4681),
        New System.Drawing.Printing.PaperSize("Letter", 850, 1100),
        New System.Drawing.Printing.PaperSize("Legal", 850, 1400)
    }

    ''' <summary>
    ''' BuildUI has to run before PopulateDefaults, because PopulateDefaults fills and wires the
    ''' controls that BuildUI creates. Both run inside the constructor, so no property can be set by
    ''' a caller yet: ColorPenTable is always Nothing at this point and always gets the default
    ''' table.
    ''' </summary>
    Public Sub New()
        Me.Text = "Yazdırma Ayarları"
        Me.Size = New Size(600, 920)
        Me.StartPosition = FormStartPosition.CenterParent
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Font = New Font("Segoe UI", 9.0!)
        BuildUI()
        PopulateDefaults()
    End Sub

    ' ══════════════════════════════════════════════════════════
    '  ARAYÜZ OLUŞTURMA (kod ile — designer kullanmıyoruz)
    ' ══════════════════════════════════════════════════════════
    Private Sub BuildUI()
        ' currentY is the top of the next group box. Each step adds that group's height plus a
        ' small gap (90+6, 140+6, 130+8, 110+6, 80+6), so the preview group starts at 594 and the
        ' buttons at 830, which fits inside the 920-pixel form height.
        Dim currentY As Integer = 12

        ' ── Yazıcı Seçimi ──
        Dim grpPrinter As New GroupBox With {
            .Text = "Yazıcı",
            .Location = New Point(12, currentY),
            .Size = New Size(560, 90)
        }
        Me.Controls.Add(grpPrinter)

        grpPrinter.Controls.Add(New Label With {.Text = "Yazıcı:", .Location = New Point(10, 25), .AutoSize = True})
        ' DropDownList lets the user pick only from the listed items, so SelectedItem.ToString()
        ' used elsewhere is a name placed in the list by LoadPrinters.
        cboPrinter = New ComboBox With {
            .Location = New Point(10, 45), .Size = New Size(400, 25),
            .DropDownStyle = ComboBoxStyle.DropDownList
        }
        grpPrinter.Controls.Add(cboPrinter)

        btnPageSetup = New Button With {
            .Text = "Sayfa Ayarları...", .Location = New Point(420, 43), .Size = New Size(130, 28)
        }
        AddHandler btnPageSetup.Click, AddressOf btnPageSetup_Click
        grpPrinter.Controls.Add(btnPageSetup)

        currentY += 96

        ' ── Kağıt Boyutu ──
        Dim grpPaper As New GroupBox With {.Text = "Kağıt", .Location = New Point(12, currentY), .Size = New Size(270, 140)}
        Me.Controls.Add(grpPaper)

        grpPaper.Controls.Add(New Label With {.Text = "Boyut:", .Location = New Point(10, 25), .AutoSize = True})
        cboPaperSize = New ComboBox With {
            .Location = New Point(10, 45), .Size = New Size(150, 25),
            .DropDownStyle = ComboBoxStyle.DropDownList
        }
        grpPaper.Controls.Add(cboPaperSize)

        ' Radio buttons are mutually exclusive within their container, so each group box forms one
        ' independent choice. This pair only decides whether paper width and height are swapped in
        ' the preview and in the area calculation.
        rdoPortrait = New RadioButton With {.Text = "Dikey", .Location = New Point(10, 80), .Checked = True}
        rdoLandscape = New RadioButton With {.Text = "Yatay", .Location = New Point(130, 80)}
        grpPaper.Controls.Add(rdoPortrait)
        grpPaper.Controls.Add(rdoLandscape)

        ' ── Ölçek ──
        Dim grpScale As New GroupBox With {.Text = "Ölçek", .Location = New Point(292, currentY), .Size = New Size(280, 140)}
        Me.Controls.Add(grpScale)

        grpScale.Controls.Add(New Label With {.Text = "Ölçek:", .Location = New Point(10, 25), .AutoSize = True})
        cboScale = New ComboBox With {
            .Location = New Point(10, 45), .Size = New Size(260, 25),
            .DropDownStyle = ComboBoxStyle.DropDownList
        }
        ' Index 0 is fit-to-page. Every other entry is split at ':' and its second part is parsed
        ' as the denominator by ComputeAreaFromSource and ApplySettingsToProperties, so any new
        ' entry must keep the "1:N" form.
        cboScale.Items.AddRange(New Object() {"Sayfaya Sığdır", "1:1", "1:2", "1:5", "1:10", "1:20", "1:25", "1:50", "1:100", "1:200", "1:500", "1:1000"})
        ' The change handlers are attached later, in PopulateDefaults, so this initial selection
        ' and the other defaults set in BuildUI trigger no preview update.
        cboScale.SelectedIndex = 1
        grpScale.Controls.Add(cboScale)

        currentY += 146

        ' ── Yazdırma Alanı ──
        Dim grpArea As New GroupBox With {.Text = "Yazdırma Alanı", .Location = New Point(12, currentY), .Size = New Size(560, 130)}
        Me.Controls.Add(grpArea)

        rdoExtents = New RadioButton With {.Text = "Tüm Çizim (Extents)", .Location = New Point(15, 25), .Checked = True, .AutoSize = True}
        rdoView = New RadioButton With {.Text = "Ekrandaki Görünüm", .Location = New Point(15, 50), .AutoSize = True}
        rdoWindow = New RadioButton With {.Text = "Seçili Alan (Pencere)", .Location = New Point(15, 75), .AutoSize = True}
        grpArea.Controls.Add(rdoExtents)
        grpArea.Controls.Add(rdoView)
        grpArea.Controls.Add(rdoWindow)

        ' Starts disabled. The window radio handler enables it, and so does PreselectWindowMode,
        ' only while window mode is selected.
        btnSelectArea = New Button With {
            .Text = "Alan Seç...", .Location = New Point(200, 72), .Size = New Size(100, 26), .Enabled = False
        }
        grpArea.Controls.Add(btnSelectArea)

        lblAreaInfo = New Label With {
            .Text = "", .Location = New Point(310, 76), .Size = New Size(240, 20), .ForeColor = Color.DarkSlateGray
        }
        grpArea.Controls.Add(lblAreaInfo)

        chkCenterOnPage = New CheckBox With {
            .Text = "Sayfaya ortala", .Location = New Point(200, 25), .Checked = True, .AutoSize = True
        }
        chkPrintBackground = New CheckBox With {
            .Text = "Arkaplan rengini yazdır", .Location = New Point(200, 48), .Checked = False, .AutoSize = True
        }
        grpArea.Controls.Add(chkCenterOnPage)
        grpArea.Controls.Add(chkPrintBackground)

        currentY += 138

        ' ── Kalınlık Kaynağı ──
        Dim grpWeight As New GroupBox With {.Text = "Çizgi Kalınlığı Kaynağı", .Location = New Point(12, currentY), .Size = New Size(560, 110)}
        Me.Controls.Add(grpWeight)

        rdoWeightByLayer = New RadioButton With {.Text = "Katman kalınlığını kullan", .Location = New Point(15, 25), .Checked = True, .AutoSize = True}
        rdoWeightByColor = New RadioButton With {.Text = "Renk-kalem tablosunu kullan", .Location = New Point(15, 50), .AutoSize = True}
        ' The 0.25 mm in this label matches the fixed width that GetLineWeightMm returns when
        ' LineWeightSource is "mono".
        rdoWeightMonochrome = New RadioButton With {.Text = "Tüm çizgiler ince (0.25 mm)", .Location = New Point(15, 75), .AutoSize = True}
        grpWeight.Controls.Add(rdoWeightByLayer)
        grpWeight.Controls.Add(rdoWeightByColor)
        grpWeight.Controls.Add(rdoWeightMonochrome)

        ' Enabled only while the colour-pen weight source is checked, through the handler attached
        ' in PopulateDefaults.
        btnColorPenTable = New Button With {.Text = "Renk-Kalem Tablosu...", .Location = New Point(300, 46), .Size = New Size(160, 28), .Enabled = False}
        AddHandler btnColorPenTable.Click, AddressOf btnColorPenTable_Click
        grpWeight.Controls.Add(btnColorPenTable)

        ' PopulateDefaults replaces this placeholder text with the entry count as soon as the
        ' default table is built.
        lblPenTableInfo = New Label With {.Location = New Point(300, 78), .Size = New Size(250, 20), .ForeColor = Color.DarkSlateGray, .Text = "(varsayılan tablo)"}
        grpWeight.Controls.Add(lblPenTableInfo)

        currentY += 116

        ' ── Renk Modu ──
        Dim grpColor As New GroupBox With {.Text = "Renk Modu", .Location = New Point(12, currentY), .Size = New Size(560, 80)}
        Me.Controls.Add(grpColor)

        rdoColorMode = New RadioButton With {.Text = "Renkli", .Location = New Point(15, 25), .Checked = True, .AutoSize = True}
        rdoMonoMode = New RadioButton With {.Text = "Siyah-Beyaz", .Location = New Point(15, 50), .AutoSize = True}
        rdoGrayscaleMode = New RadioButton With {.Text = "Gri tonlama", .Location = New Point(150, 50), .AutoSize = True}
        grpColor.Controls.Add(rdoColorMode)
        grpColor.Controls.Add(rdoMonoMode)
        grpColor.Controls.Add(rdoGrayscaleMode)

        ' Açıklama etiketleri
        Dim lblInfoColor As New Label With {.Text = "Renkli: orijinal renkler | SB: tüm çizgiler siyah | Gri: parlaklığa göre", .Location = New Point(150, 25), .AutoSize = True, .ForeColor = Color.Gray}
        grpColor.Controls.Add(lblInfoColor)

        currentY += 86

        ' ── Önizleme ──
        Dim grpPreview As New GroupBox With {.Text = "Sayfa Önizleme", .Location = New Point(12, currentY), .Size = New Size(560, 200)}
        Me.Controls.Add(grpPreview)

        ' Everything inside this panel is drawn by PreviewPanel_Paint. Its 540 × 168 size, less a
        ' 10-pixel border on each side, sets how large the thumbnail page can be.
        previewPanel = New Panel With {
            .Location = New Point(10, 22), .Size = New Size(540, 168),
            .BackColor = Color.LightGray, .BorderStyle = BorderStyle.FixedSingle
        }
        AddHandler previewPanel.Paint, AddressOf PreviewPanel_Paint
        grpPreview.Controls.Add(previewPanel)

        ' ── Bilgi Label ──
        lblInfo = New Label With {
            .Location = New Point(12, currentY + 206), .Size = New Size(560, 20),
            .ForeColor = Color.DarkSlateGray, .Text = ""
        }
        Me.Controls.Add(lblInfo)

        ' ── Butonlar ──
        btnPreview = New Button With {
            .Text = "Önizleme", .Location = New Point(12, currentY + 236), .Size = New Size(100, 32)
        }
        btnDirectPrint = New Button With {
            .Text = "Yazıcıya Gönder", .Location = New Point(120, currentY + 236), .Size = New Size(130, 32)
        }
        btnCancel = New Button With {
            .Text = "İptal", .Location = New Point(350, currentY + 236), .Size = New Size(90, 32),
            .DialogResult = DialogResult.Cancel
        }
        btnPrint = New Button With {
            .Text = "Tamam", .Location = New Point(450, currentY + 236), .Size = New Size(120, 32)
        }
        Me.Controls.Add(btnPreview)
        Me.Controls.Add(btnDirectPrint)
        Me.Controls.Add(btnCancel)
        Me.Controls.Add(btnPrint)

        ' Enter runs btnPrint_Click, and Esc runs btnCancel_Click.
        Me.AcceptButton = btnPrint
        Me.CancelButton = btnCancel
    End Sub

    ' ══════════════════════════════════════════════════════════
    '  VARSAYILAN DEĞERLERİ DOLDUR
    ' ══════════════════════════════════════════════════════════
    Private Sub PopulateDefaults()
        ' Yazıcıları yükle
        LoadPrinters()

        ' Kağıt boyutları
        For Each ps In paperSizes
            ' Items are added in list order, which keeps combo indexes and paperSizes indexes in
            ' step.
            cboPaperSize.Items.Add(ps.PaperName)
        Next
        cboPaperSize.SelectedIndex = 0 ' A4

        ' Varsayılan renk-kalem tablosu
        BuildDefaultPenTable()
        ' Runs after BuildDefaultPenTable so the label shows the count of the table just built.
        UpdatePenTableInfo()

        ' Event handlers - tek bir yerde
        AddHandler cboPaperSize.SelectedIndexChanged, Sub() UpdatePreview()
        AddHandler cboScale.SelectedIndexChanged, Sub() UpdatePreview()
        ' CheckedChanged fires both on the button being cleared and on the one being set, so
        ' switching a radio pair calls UpdatePreview twice. Each call reads only the current
        ' control state, so both calls draw the same result.
        AddHandler rdoPortrait.CheckedChanged, Sub() UpdatePreview()
        AddHandler rdoLandscape.CheckedChanged, Sub() UpdatePreview()
        AddHandler rdoExtents.CheckedChanged, Sub() UpdatePreview()
        AddHandler rdoView.CheckedChanged, Sub() UpdatePreview()
        ' Besides redrawing, this handler ties the area-pick button's Enabled state to window
        ' mode.
        AddHandler rdoWindow.CheckedChanged, Sub()
                                                 btnSelectArea.Enabled = rdoWindow.Checked
                                                 UpdatePreview()
                                             End Sub
        AddHandler chkCenterOnPage.CheckedChanged, Sub() UpdatePreview()
        AddHandler chkPrintBackground.CheckedChanged, Sub() UpdatePreview()
        AddHandler btnSelectArea.Click, AddressOf btnSelectArea_Click
        ' Kalınlık ve renk modu değişikliklerinde önizlemeyi güncelle
        AddHandler rdoWeightByLayer.CheckedChanged, Sub() UpdatePreview()
        ' Likewise ties the pen-table button to the colour-pen weight source.
        AddHandler rdoWeightByColor.CheckedChanged, Sub()
                                                        btnColorPenTable.Enabled = rdoWeightByColor.Checked
                                                        UpdatePreview()
                                                    End Sub
        AddHandler rdoWeightMonochrome.CheckedChanged, Sub() UpdatePreview()
        AddHandler rdoColorMode.CheckedChanged, Sub() UpdatePreview()
        AddHandler rdoMonoMode.CheckedChanged, Sub() UpdatePreview()
        AddHandler rdoGrayscaleMode.CheckedChanged, Sub() UpdatePreview()

        ' Varsayılan arkaplan rengi
        If PrintBackgroundColor = Color.Empty Then PrintBackgroundColor = Color.White

        ' First paint. PrintEntities is still Nothing here, so the thumbnail shows "Çizim yok"
        ' until a later UpdatePreview, such as from PreselectWindowMode, PreselectPrintStyle or
        ' any control change.
        UpdatePreview()
    End Sub

    ''' <summary>
    ''' Fills the printer combo with the installed printers and selects the system default. A fresh
    ''' PrinterSettings points at the default printer, which is why its PrinterName is read. If
    ''' enumeration throws, a warning is shown and the combo stays empty, and the preview and
    ''' direct-print buttons then stop at their printer check.
    ''' </summary>
    Private Sub LoadPrinters()
        cboPrinter.Items.Clear()
        Try
            For Each printerName As String In PrinterSettings.InstalledPrinters
                cboPrinter.Items.Add(printerName)
            Next
            ' Windows'un varsayılan yazıcısını seç
            Dim defaultPrinter As String = ""
            Try
                Dim ps = New PrinterSettings()
                defaultPrinter = ps.PrinterName
            Catch
            End Try
            ' The default is selected only when it appears among the listed names. Otherwise the
            ' first printer is chosen, and with no printers nothing is selected.
            If Not String.IsNullOrEmpty(defaultPrinter) AndAlso cboPrinter.Items.Contains(defaultPrinter) Then
                cboPrinter.SelectedItem = defaultPrinter
            ElseIf cboPrinter.Items.Count > 0 Then
                cboPrinter.SelectedIndex = 0
            End If
        Catch ex As Exception
            MessageBox.Show("Yazıcı listesi alınamadı:" & vbCrLf & ex.Message, "Uyarı", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    ' ── Varsayılan renk-kalem tablosu ──
    Private Sub BuildDefaultPenTable()
        ' Fills the table only when none is set; the widths are millimetres, as GetLineWeightMm
        ' returns them in "color" mode. The keys are named colours, and GetLineWeightMm's ToArgb
        ' fallback also matches them against unnamed colours of the same value.
        If ColorPenTable Is Nothing Then
            ColorPenTable = New Dictionary(Of Color, Single)() From {
                {Color.Red, 0.13F},
                {Color.Yellow, 0.25F},
                {Color.Green, 0.35F},
                {Color.Cyan, 0.5F},
                {Color.Blue, 0.7F},
                {Color.Magenta, 1.0F},
                {Color.White, 0.25F},
                {Color.Black, 0.25F},
                {Color.Gray, 0.25F},
                {Color.Orange, 0.3F},
                {Color.Purple, 0.6F}
            }
        End If
    End Sub

    Private Sub UpdatePenTableInfo()
        If ColorPenTable IsNot Nothing AndAlso lblPenTableInfo IsNot Nothing Then
            ' Shows only the number of entries, for example "11 renk tanımlı" for the default
            ' table.
            lblPenTableInfo.Text = $"{ColorPenTable.Count} renk tanımlı"
        End If
    End Sub

    ''' <summary>
    ''' Hands the dialog a copy of the table, so edits that end in a cancel leave ColorPenTable
    ''' unchanged. On OK the dialog's table replaces it, and both the label and the preview are
    ''' refreshed.
    ''' </summary>
    Private Sub btnColorPenTable_Click(sender As Object, e As EventArgs)
        Using dlg As New ColorPenTableForm()
            ' Mevcut tabloyu yükle
            If ColorPenTable IsNot Nothing Then
                dlg.PenTable = New Dictionary(Of Color, Single)(ColorPenTable)
            End If
            If dlg.ShowDialog(Me) = DialogResult.OK Then
                ColorPenTable = dlg.PenTable
                UpdatePenTableInfo()
                UpdatePreview()
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Returns the pen width in millimetres for one entity. "mono" gives 0.25 for everything.
    ''' "color" looks up the entity's resolved colour in ColorPenTable. Any other value reads the
    ''' LineWeight of the entity's layer. Every lookup that fails, including a Nothing entity, ends
    ''' at 0.25.
    ''' </summary>
    Public Function GetLineWeightMm(ent As Entity) As Single
        If ent Is Nothing Then Return 0.25F
        Select Case LineWeightSource
            Case "mono"
                Return 0.25F
            Case "color"
                Dim entColor As Color = ResolveEntityColor(ent)
                ' Önce doğrudan eşleşme
                If ColorPenTable IsNot Nothing AndAlso ColorPenTable.ContainsKey(entColor) Then
                    Return ColorPenTable(entColor)
                End If
                ' ToArgb ile eşleşme (renk adını yok say)
                If ColorPenTable IsNot Nothing Then
                    For Each kvp In ColorPenTable
                        If kvp.Key.ToArgb() = entColor.ToArgb() Then
                            Return kvp.Value
                        End If
                    Next
                End If
                Return 0.25F
            Case Else
                ' Layer weights need both a layer manager and a layer name. A layer name the
                ' manager does not know also ends at the 0.25 default.
                If PrintLayerManager IsNot Nothing AndAlso Not String.IsNullOrEmpty(ent.Layer) Then
                    Dim entLayer = PrintLayerManager.GetLayerByName(ent.Layer)
                    If entLayer IsNot Nothing Then Return Convert.ToSingle(entLayer.LineWeight)
                End If
        End Select
        Return 0.25F
    End Function

    ''' <summary>
    ''' Maps the entity's resolved colour through ColorMode. "mono" prints black, "grayscale" prints
    ''' a grey of the same brightness, and any other value keeps the colour unchanged.
    ''' </summary>
    Public Function GetPrintColor(ent As Entity) As Color
        If ent Is Nothing Then Return Color.Black
        Dim entColor As Color = ResolveEntityColor(ent)
        Select Case ColorMode
            Case "mono"
                Return Color.Black
            Case "grayscale"
                ' Weighted luminance, with green counting most. Red (255,0,0) gives 76. Yellow
                ' (255,255,0) gives 76.2 + 149.7 = 225.9, which rounds to 226.
                Dim gray As Integer = CInt((entColor.R * 0.299) + (entColor.G * 0.587) + (entColor.B * 0.114))
                ' Any grey brighter than 200 is pulled down to 128, so yellow, white and other
                ' very light lines stay visible on white paper instead of nearly vanishing.
                If gray > 200 Then gray = 128
                Return Color.FromArgb(gray, gray, gray)
            Case Else
                Return entColor
        End Select
    End Function

    ''' <summary>
    ''' Turns the entity's colour value into a Color. Only a blank value falls back to the layer
    ''' colour, which may be stored as a Color or as text. Any other text that ParseColorString
    ''' rejects, and a blank entity with no usable layer colour, both give black.
    ''' </summary>
    Private Function ResolveEntityColor(ent As Entity) As Color
        If ent Is Nothing Then Return Color.Black
        Dim raw As Object = ent.Color
        Dim s As String = If(raw Is Nothing, "", Convert.ToString(raw)).Trim()
        If String.IsNullOrWhiteSpace(s) Then
            If PrintLayerManager IsNot Nothing AndAlso Not String.IsNullOrEmpty(ent.Layer) Then
                Dim entLayer = PrintLayerManager.GetLayerByName(ent.Layer)
                If entLayer IsNot Nothing Then
                    Dim layerColor As Object = entLayer.Color
                    ' A layer colour already stored as a Color is returned as is; otherwise its
                    ' text form goes through the same parser as the entity's.
                    If TypeOf layerColor Is Color Then Return CType(layerColor, Color)
                    Dim ls As String = If(layerColor Is Nothing, "", layerColor.ToString()).Trim()
                    If Not String.IsNullOrWhiteSpace(ls) Then
                        Dim parsedLayer = ParseColorString(ls)
                        If parsedLayer.HasValue Then Return parsedLayer.Value
                    End If
                End If
            End If
        End If
        Dim parsedColor = ParseColorString(s)
        If parsedColor.HasValue Then Return parsedColor.Value
        Return Color.Black
    End Function

    ''' <summary>
    ''' Accepts, in this order: a known colour name, "#RRGGBB", "#AARRGGBB", or a comma list of 3
    ''' (r,g,b) or 4 (a,r,g,b) integers. It returns Nothing for blank or unrecognised text, and for
    ''' numbers outside 0–255, whose FromArgb exception is caught.
    ''' </summary>
    Private Shared Function ParseColorString(s As String) As Color?
        If String.IsNullOrWhiteSpace(s) Then Return Nothing
        s = s.Trim()
        Dim byName As Color = Color.FromName(s)
        If byName.IsKnownColor Then Return byName
        If s.StartsWith("#") Then
            Dim hex As String = s.Substring(1)
            Try
                ' Six hex digits are read in pairs as red, green and blue, with full opacity.
                If hex.Length = 6 Then Return Color.FromArgb(Convert.ToInt32(hex.Substring(0, 2), 16), Convert.ToInt32(hex.Substring(2, 2), 16), Convert.ToInt32(hex.Substring(4, 2), 16))
                ' With eight digits, the first pair is alpha, because the four-argument FromArgb
                ' takes alpha first. A bad hex digit is caught here and the text falls through to
                ' the comma check below, which also fails for '#' text.
                If hex.Length = 8 Then Return Color.FromArgb(Convert.ToInt32(hex.Substring(0, 2), 16), Convert.ToInt32(hex.Substring(2, 2), 16), Convert.ToInt32(hex.Substring(4, 2), 16), Convert.ToInt32(hex.Substring(6, 2), 16))
            Catch
            End Try
        End If
        Try
            ' "0, 128, 255" splits into three trimmed parts and gives (0,128,255). A single part,
            ' such as an unknown name, matches neither count and falls through to Nothing.
            Dim parts() As String = s.Split(","c)
            Dim nums() As String = parts.Select(Function(x) x.Trim()).ToArray()
            If nums.Length = 3 Then
                Return Color.FromArgb(Convert.ToInt32(nums(0)), Convert.ToInt32(nums(1)), Convert.ToInt32(nums(2)))
            ElseIf nums.Length = 4 Then
                Return Color.FromArgb(Convert.ToInt32(nums(0)), Convert.ToInt32(nums(1)), Convert.ToInt32(nums(2)), Convert.ToInt32(nums(3)))
            End If
        Catch
        End Try
        Return Nothing
    End Function

    ' ══════════════════════════════════════════════════════════
    '  SAYFA AYARLARI DİYALOGU
    ' ══════════════════════════════════════════════════════════
    Private Sub btnPageSetup_Click(sender As Object, e As EventArgs)
        ' Empty when no printer is listed; the document below then keeps the system default
        ' printer.
        Dim cur = If(cboPrinter.SelectedItem IsNot Nothing, cboPrinter.SelectedItem.ToString(), "")

        Try
            ' PrintDocument oluştur ve ayarları geçici olarak uygula
            Dim doc As New System.Drawing.Printing.PrintDocument()
            If Not String.IsNullOrEmpty(cur) Then
                doc.PrinterSettings.PrinterName = cur
            End If

            ' Önce seçili kağıt boyutunu ve yönü PrintDocument'e uygula
            Dim selectedPaper = GetSelectedPaper()
            Dim yatay = rdoLandscape.Checked
            ' The document gets a new PaperSize built from the list entry, not the entry itself,
            ' so nothing the dialog changes can reach paperSizes. Paper and orientation are set
            ' first so the dialog opens showing the current choice.
            doc.DefaultPageSettings.PaperSize = New System.Drawing.Printing.PaperSize(selectedPaper.PaperName, selectedPaper.Width, selectedPaper.Height)
            doc.DefaultPageSettings.Landscape = yatay

            Using psd As New PageSetupDialog()
                psd.Document = doc
                psd.AllowMargins = True
                psd.AllowOrientation = True
                psd.AllowPaper = True
                psd.AllowPrinter = True
                psd.EnableMetric = True

                ' ShowDialog(Me) owner verir
                Dim result As DialogResult = psd.ShowDialog(CType(Me, IWin32Window))
                If result = DialogResult.OK Then
                    ' Sayfa ayarlarını uygula
                    selectedPageSettings = psd.PageSettings

                    ' Kağıt boyutunu combo'dan seç
                    Dim paperName = psd.PageSettings.PaperSize.PaperName
                    ' The dialog's paper name is matched exactly against the seven list names. Any
                    ' other name leaves the combo on its previous size, while orientation and
                    ' printer are still taken from the dialog.
                    Dim foundIdx = cboPaperSize.Items.IndexOf(paperName)
                    If foundIdx >= 0 Then
                        cboPaperSize.SelectedIndex = foundIdx
                    End If

                    ' Yön
                    If psd.PageSettings.Landscape Then
                        ' Setting these radio buttons and combos fires their change handlers, so
                        ' the preview may redraw several times before the final call below.
                        rdoLandscape.Checked = True
                    Else
                        rdoPortrait.Checked = True
                    End If

                    ' Yazıcı seçimi
                    If Not String.IsNullOrEmpty(psd.PrinterSettings.PrinterName) Then
                        ' A printer picked in the dialog is adopted only if it is already in the
                        ' combo.
                        Dim pidx = cboPrinter.Items.IndexOf(psd.PrinterSettings.PrinterName)
                        If pidx >= 0 Then
                            cboPrinter.SelectedIndex = pidx
                        End If
                    End If

                    UpdatePreview()
                End If
            End Using
        Catch ex As Exception
            MessageBox.Show("Sayfa ayarları açılamadı:" & vbCrLf & ex.Message, "Hata", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ' ══════════════════════════════════════════════════════════
    '  PENCERE SEÇİMİNİ TETİKLE
    ' ══════════════════════════════════════════════════════════
    Private Sub btnSelectArea_Click(sender As Object, e As EventArgs)
        ' Window picking depends on the caller-supplied selector; without one, the user gets a
        ' notice and the form stays open.
        If PrintWindowSelector Is Nothing Then
            MessageBox.Show("Alan seçimi bu formdan başlatılamıyor.", "Bilgi", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        ' The form hides while the user draws on the drawing. OnWindowAreaSelected, called through
        ' the callback, shows it again.
        Me.Hide()
        Dim callback As New PrintWindowSelectedHandler(AddressOf OnWindowAreaSelected)
        Try
            PrintWindowSelector.Invoke(callback)
        Catch ex As Exception
            MessageBox.Show("Alan seçimi başlatılamadı:" & vbCrLf & ex.Message, "Hata", MessageBoxButtons.OK, MessageBoxIcon.Error)
            ' If the selector throws before taking over, the form is shown again here, because no
            ' callback will arrive to do it.
            Me.Show()
        End Try
    End Sub

    ' Alan seçimi bittiğinde çağrılır.
    Public Sub OnWindowAreaSelected(rect As RectangleF)
        ' An empty rectangle clears any earlier pick but leaves the area radio buttons as they
        ' were. A real one is stored, shown in the label, and switches to window mode. The checks
        ' for disposal let the callback arrive safely after the form has been closed.
        If rect.IsEmpty Then
            ' Alan seçilmedi
            SelectedWindowArea = RectangleF.Empty
            If lblAreaInfo IsNot Nothing AndAlso Not lblAreaInfo.IsDisposed Then
                lblAreaInfo.Text = "(alan seçilmedi)"
            End If
        Else
            SelectedWindowArea = rect
            If lblAreaInfo IsNot Nothing AndAlso Not lblAreaInfo.IsDisposed Then
                ' Two decimals per side: a 12.5 by 8 pick shows "Seçili: 12.50 × 8.00 m".
                lblAreaInfo.Text = $"Seçili: {rect.Width:F2} × {rect.Height:F2} m"
            End If
            If rdoWindow IsNot Nothing Then
                ' Checking the button fires its handler, which enables the pick button and
                ' redraws; the redraw below repeats it once the form is visible.
                rdoWindow.Checked = True
            End If
        End If
        ' Formu yeniden göster
        If Not Me.IsDisposed AndAlso Not Me.Disposing Then
            Me.Show()
            ' Restores the form if it was minimised meanwhile and gives it focus so the user can
            ' continue where the pick started.
            Me.WindowState = FormWindowState.Normal
            Me.BringToFront()
            Me.Activate()
            UpdatePreview()
        End If
    End Sub

    ' ══════════════════════════════════════════════════════════
    '  ÖNİZLEME ÇİZİMİ
    ' ══════════════════════════════════════════════════════════
    Private Sub UpdatePreview()
        ' The sync has to come first, because PreviewPanel_Paint, GetPrintColor and
        ' GetLineWeightMm read ColorMode and LineWeightSource rather than the radio buttons.
        SyncPrintStyleFromControls()
        If previewPanel IsNot Nothing AndAlso Not previewPanel.IsDisposed Then
            previewPanel.Invalidate()
            ' Refresh paints right away instead of waiting for the message loop, so the thumbnail
            ' is up to date before the info line is rewritten.
            previewPanel.Refresh()
        End If
        UpdateInfoLabel()
    End Sub

    ''' <summary>
    ''' Within this class, the only writer of LineWeightSource and ColorMode after construction,
    ''' apart from their initial values. Each radio group has a fallback branch, so an unexpected
    ''' state maps to "layer" and "color".
    ''' </summary>
    Private Sub SyncPrintStyleFromControls()
        ' Kalınlık kaynağı
        If rdoWeightByColor.Checked Then
            LineWeightSource = "color"
        ElseIf rdoWeightMonochrome.Checked Then
            LineWeightSource = "mono"
        Else
            LineWeightSource = "layer"
        End If
        ' Renk modu
        If rdoMonoMode.Checked Then
            ColorMode = "mono"
        ElseIf rdoGrayscaleMode.Checked Then
            ColorMode = "grayscale"
        Else
            ColorMode = "color"
        End If
    End Sub

    ''' <summary>
    ''' Builds the status line straight from the controls. The paper size is converted from
    ''' hundredths of an inch, so A4's 827 × 25.4 / 100 = 210.06 appears as "210".
    ''' </summary>
    Private Sub UpdateInfoLabel()

        Dim ps = GetSelectedPaper()
        Dim wMm = ps.Width * 25.4F / 100.0F
        Dim hMm = ps.Height * 25.4F / 100.0F
        Dim scaleText = If(cboScale.SelectedItem IsNot Nothing, cboScale.SelectedItem.ToString(), "1:1")
        Dim printerName = If(cboPrinter.SelectedItem IsNot Nothing, cboPrinter.SelectedItem.ToString(), "(yazıcı yok)")

        Dim areaType As String
        If rdoWindow.Checked Then
            areaType = "Seçili Alan"
        ElseIf rdoView.Checked Then
            areaType = "Ekran Görünümü"
        Else
            areaType = "Tüm Çizim"
        End If

        Dim colorModeText As String
        If rdoMonoMode.Checked Then
            colorModeText = "S/B"
        ElseIf rdoGrayscaleMode.Checked Then
            colorModeText = "Gri"
        Else
            colorModeText = "Renkli"
        End If

        Dim weightText As String
        If rdoWeightByColor.Checked Then
            weightText = "Renk-Kalem"
        ElseIf rdoWeightMonochrome.Checked Then
            weightText = "İnce"
        Else
            weightText = "Katman"
        End If

        lblInfo.Text = $"Yazıcı: {printerName}   |   Kağıt: {ps.PaperName} ({wMm:F0}x{hMm:F0} mm)   |   " &
                       $"Mod: {areaType}   |   Ölçek: {scaleText}   |   Renk: {colorModeText}   |   Kalınlık: {weightText}"
    End Sub

    ''' <summary>
    ''' Math.Max turns SelectedIndex -1 (nothing selected) into 0, so A4 is used rather than an
    ''' index error.
    ''' </summary>
    Private Function GetSelectedPaper() As System.Drawing.Printing.PaperSize
        Dim idx = Math.Max(0, cboPaperSize.SelectedIndex)
        Return paperSizes(idx)
    End Function

    ''' <summary>
    ''' Draws a shadowed white page fitted into the panel, then the print area scaled into that
    ''' page, then a tag naming the area, colour and weight modes. With no area or no entities it
    ''' stops after the page and shows a centred message.
    ''' </summary>
    Private Sub PreviewPanel_Paint(sender As Object, e As PaintEventArgs)
        Dim g = e.Graphics
        g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        g.Clear(Color.LightGray)

        ' ── Sayfa boyutları (1/100 inç) ──
        Dim ps = GetSelectedPaper()
        Dim yatay = rdoLandscape.Checked
        ' These hold hundredths of an inch despite the names. Only their ratio matters here,
        ' because they just size the page box.
        Dim pageWidthMm As Single = ps.Width
        Dim pageHeightMm As Single = ps.Height
        If yatay Then
            Dim tmp As Single = pageWidthMm
            pageWidthMm = pageHeightMm
            pageHeightMm = tmp
        End If

        ' ── Sayfa kutusu ──
        Dim panelW = previewPanel.Width - 20
        Dim panelH = previewPanel.Height - 20
        ' For A4 portrait: 520 / 827 = 0.629 and 148 / 1169 = 0.127. The smaller one wins, so the
        ' page is about 104.7 × 148 pixels, centred at x ≈ 217.7, y = 10.
        Dim pageScale As Single = Math.Min(panelW / pageWidthMm, panelH / pageHeightMm)
        Dim pageW = pageWidthMm * pageScale
        Dim pageH = pageHeightMm * pageScale
        Dim pageX = (previewPanel.Width - pageW) / 2
        Dim pageY = (previewPanel.Height - pageH) / 2

        ' Sayfa gölgesi
        Using shadow As New SolidBrush(Color.FromArgb(60, 0, 0, 0))
            g.FillRectangle(shadow, pageX + 3, pageY + 3, pageW, pageH)
        End Using

        ' Beyaz sayfa
        Using br As New SolidBrush(Color.White)
            g.FillRectangle(br, pageX, pageY, pageW, pageH)
        End Using

        ' Sayfa kenarlığı
        Using pn As New Pen(Color.Gray, 1)
            g.DrawRectangle(pn, pageX, pageY, pageW, pageH)
        End Using

        ' ── Yazdırma alanını hesapla ──
        Dim area = ComputePrintArea(ps, yatay)

        ' ComputePrintArea also returns empty in window mode before a pick, which is why the
        ' message is chosen on the next line.
        If area.IsEmpty OrElse PrintEntities Is Nothing OrElse PrintEntities.Count = 0 Then
            ' Bilgi mesajı
            Dim msg As String = "Çizim yok"
            If rdoWindow.Checked AndAlso SelectedWindowArea.IsEmpty Then msg = "Önce 'Alan Seç...' ile bir pencere çizin"
            Using brText As New SolidBrush(Color.Gray)
                Dim sf As New StringFormat With {.Alignment = StringAlignment.Center, .LineAlignment = StringAlignment.Center}
                Using msgFont As New Font("Segoe UI", 12)
                    g.DrawString(msg, msgFont, brText, New RectangleF(pageX, pageY, pageW, pageH), sf)
                End Using
            End Using
            Return
        End If

        ' ── İçerik ölçeği ──
        Dim contentScale As Single = Math.Min(pageW / area.Width, pageH / area.Height)
        ' The area already has the page's aspect ratio from ComputeAreaFromSource, so both ratios
        ' behind contentScale are almost equal. These offsets then come out near zero and only
        ' centre any gap that rounding leaves.
        Dim contentX = pageX + (pageW - area.Width * contentScale) / 2
        Dim contentY = pageY + (pageH - area.Height * contentScale) / 2

        ' Koordinat dönüşüm fonksiyonu
        Dim mapPoint As Func(Of PointF, PointF) = Function(p)
                                                      ' World X grows to the right, just like the screen,
                                                      ' so X only needs shifting and scaling.
                                                      Dim tx As Single = contentX + (p.X - area.X) * contentScale
                                                      ' World Y grows upward, so it is measured down from
                                                      ' the area's top edge. With area.Y = 0 and height
                                                      ' 10, a point at Y = 10 lands on contentY and one at
                                                      ' Y = 0 lands at the bottom.
                                                      Dim ty As Single = contentY + ((area.Y + area.Height) - p.Y) * contentScale
                                                      Return New PointF(tx, ty)
                                                  End Function

        ' ── Arkaplan rengini çiz ──
        Dim bgColor As Color = If(chkPrintBackground.Checked, PrintBackgroundColor, Color.White)
        ' Renk moduna göre arkaplan rengini dönüştür
        Select Case ColorMode
            ' Mono always prints on white, whatever the background setting.
            Case "mono" : bgColor = Color.White
            Case "grayscale"
                ' Unlike GetPrintColor, this conversion has no cap at 200, so a light background
                ' stays light.
                Dim gray As Integer = CInt((bgColor.R * 0.299) + (bgColor.G * 0.587) + (bgColor.B * 0.114))
                bgColor = Color.FromArgb(gray, gray, gray)
        End Select
        ' White is skipped because the page box is already white.
        If bgColor <> Color.White Then
            Dim bgRect As New RectangleF(contentX, contentY, area.Width * contentScale, area.Height * contentScale)
            Using bgBrush As New SolidBrush(bgColor)
                g.FillRectangle(bgBrush, bgRect)
            End Using
        End If

        ' ── Entity'leri çiz ──
        ' Alanı clip'le; dışarı taşanlar kesilsin
        Dim oldClip = g.Clip
        ' Intersecting with the page box keeps entities that reach past the area from spilling
        ' onto the grey panel.
        g.SetClip(New RectangleF(pageX, pageY, pageW, pageH), Drawing2D.CombineMode.Intersect)

        ' contentScale is pixels per world unit (metres, as the area labels show), so dividing by
        ' 1000 gives pixels per millimetre for pen widths.
        Dim pixelPerMm = contentScale / 1000.0F

        For Each ent In PrintEntities
            If ent Is Nothing OrElse Not ent.IsVisible Then Continue For
            DrawEntityForPreview(g, ent, mapPoint, pixelPerMm)
        Next

        ' Clip geri al
        g.Clip = oldClip
        ' The Clip getter returns a Region copy, so the saved one is disposed once it has been put
        ' back.
        oldClip.Dispose()

        ' ── Bilgi etiketi ──
        Dim areaInfo As String
        If rdoWindow.Checked Then
            areaInfo = "SEÇİLİ ALAN"
        ElseIf rdoView.Checked Then
            areaInfo = "EKRAN GÖRÜNÜMÜ"
        Else
            areaInfo = "TÜM ÇİZİM"
        End If
        Select Case ColorMode
            Case "mono" : areaInfo &= " • S/B"
            Case "grayscale" : areaInfo &= " • GRİ"
            Case Else : areaInfo &= " • RENKLİ"
        End Select
        Select Case LineWeightSource
            Case "color" : areaInfo &= " • RENK-KALEM"
            Case "mono" : areaInfo &= " • İNCE"
            Case Else : areaInfo &= " • KATMAN"
        End Select
        ' Alpha 220 keeps the tag almost opaque over any lines drawn beneath it.
        Using lblBr As New SolidBrush(Color.FromArgb(220, Color.WhiteSmoke))
            Using lblFont As New Font("Segoe UI", 8, FontStyle.Bold)
            Dim sz = g.MeasureString(areaInfo, lblFont)
            Dim lblRect As New RectangleF(pageX + 4, pageY + 4, sz.Width + 8, sz.Height + 4)
            g.FillRectangle(lblBr, lblRect)
            Using lblPn As New Pen(Color.Gray, 0.5F)
                g.DrawRectangle(lblPn, lblRect.X, lblRect.Y, lblRect.Width, lblRect.Height)
            End Using
            g.DrawString(areaInfo, lblFont, Brushes.Black, lblRect.X + 4, lblRect.Y + 2)
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Shared by the thumbnail and the printed page; the map function and pxPerMm carry each one's
    ''' scale. Types are tested in a fixed order and the first match draws. A type not listed is
    ''' shown as the outline of its cached bounding box.
    ''' </summary>
    Private Sub DrawEntityForPreview(g As Graphics, ent As Entity, map As Func(Of PointF, PointF), pxPerMm As Single)
        Dim lw As Single = GetLineWeightMm(ent)
        Dim col As Color = GetPrintColor(ent)

        ' Pen width is the weight in millimetres times pixels per millimetre, floored at 0.5. In a
        ' small thumbnail, for example 0.25 × 0.001 comes out well under the floor, so most lines
        ' draw at 0.5.
        Dim penWidth As Single = Math.Max(0.5F, lw * pxPerMm)
        Using drawPen As New Pen(col, penWidth)
            If TypeOf ent Is LineEntity Then
                Dim l As LineEntity = CType(ent, LineEntity)
                g.DrawLine(drawPen, map(l.StartPoint), map(l.EndPoint))

            ElseIf TypeOf ent Is CircleEntity Then
                Dim c As CircleEntity = CType(ent, CircleEntity)
                Dim ctr = map(c.CenterPoint)
                ' The on-screen radius comes from mapping a point on the circle's right edge, so
                ' it follows the current scale. Circles that would be half a pixel or smaller are
                ' skipped.
                Dim edge = map(New PointF(c.CenterPoint.X + c.Radius, c.CenterPoint.Y))
                Dim r = Math.Abs(edge.X - ctr.X)
                If r > 0.5F Then g.DrawEllipse(drawPen, ctr.X - r, ctr.Y - r, r * 2, r * 2)

            ElseIf TypeOf ent Is RectangleEntity Then
                Dim r As RectangleEntity = CType(ent, RectangleEntity)
                Dim wr = r.WorldRect
                ' Both corners are mapped, and Min/Abs rebuild a rectangle with positive size,
                ' because the Y flip swaps which corner is on top.
                Dim tl = map(New PointF(wr.Left, wr.Top))
                Dim br = map(New PointF(wr.Right, wr.Bottom))
                g.DrawRectangle(drawPen, Math.Min(tl.X, br.X), Math.Min(tl.Y, br.Y), Math.Abs(br.X - tl.X), Math.Abs(br.Y - tl.Y))

            ElseIf TypeOf ent Is PolylineEntity Then
                Dim pl As PolylineEntity = CType(ent, PolylineEntity)
                ' DrawLines needs at least two points. Returning here leaves the method from
                ' inside the Using, which still disposes the pen.
                If pl.Points.Count < 2 Then Return
                Dim pts() As PointF = pl.Points.Select(map).ToArray()
                g.DrawLines(drawPen, pts)

            ElseIf TypeOf ent Is ArcEntity Then
                Dim arc As ArcEntity = CType(ent, ArcEntity)
                ' The arc's full circle box is mapped like a rectangle. DrawArc then takes angles
                ' clockwise in screen space, which is why the start is mirrored.
                Dim bb As New RectangleF(arc.CenterPoint.X - arc.Radius, arc.CenterPoint.Y - arc.Radius, arc.Radius * 2, arc.Radius * 2)
                Dim tl = map(New PointF(bb.Left, bb.Bottom))
                Dim br = map(New PointF(bb.Right, bb.Top))
                ' Mapping flips Y, so the counterclockwise sweep starts at 360 - EndAngle.
                g.DrawArc(drawPen, Math.Min(tl.X, br.X), Math.Min(tl.Y, br.Y), Math.Abs(br.X - tl.X), Math.Abs(br.Y - tl.Y), 360 - arc.EndAngle, arc.SweepAngle)

            ElseIf TypeOf ent Is EllipseEntity Then
                Dim ell As EllipseEntity = CType(ent, EllipseEntity)
                ' Draws an axis-aligned ellipse that fills the entity's bounding box.
                Dim bb = ell.GetBoundingBox()
                Dim tl = map(New PointF(bb.Left, bb.Bottom))
                Dim br = map(New PointF(bb.Right, bb.Top))
                g.DrawEllipse(drawPen, Math.Min(tl.X, br.X), Math.Min(tl.Y, br.Y), Math.Abs(br.X - tl.X), Math.Abs(br.Y - tl.Y))

            ElseIf TypeOf ent Is TextEntity Then
                Dim t As TextEntity = CType(ent, TextEntity)
                ' The mapped anchor becomes the text's top-left corner, and the 6-point font does
                ' not scale with the page or the drawing.
                Dim pos = map(t.Position)
                Using textBrush As New SolidBrush(col)
                    Using textFont As New Font("Arial", 6)
                        g.DrawString(t.TextString, textFont, textBrush, pos)
                    End Using
                End Using

            ElseIf TypeOf ent Is HatchEntity Then
                Dim h As HatchEntity = CType(ent, HatchEntity)
                ' Every loop goes in one path; its alternate fill leaves the islands empty.
                Using boundaryPath As New Drawing2D.GraphicsPath()
                    ' Loops with fewer than three points cannot form a polygon and are left out.
                    For Each boundaryLoop In h.GetActiveLoops().Where(Function(l) l.Count >= 3)
                        boundaryPath.AddPolygon(boundaryLoop.Select(map).ToArray())
                    Next
                    ' Alpha 80 out of 255 gives a light fill in the print colour; the boundary is
                    ' then stroked at full strength.
                    Using hbr As New SolidBrush(Color.FromArgb(80, col))
                        g.FillPath(hbr, boundaryPath)
                    End Using
                    g.DrawPath(drawPen, boundaryPath)
                End Using

            Else
                ' Entities with an empty cached box are not drawn at all.
                Dim bb = ent.GetCachedBoundingBox()
                If Not bb.IsEmpty Then
                    Dim tl = map(New PointF(bb.Left, bb.Top))
                    Dim br = map(New PointF(bb.Right, bb.Bottom))
                    g.DrawRectangle(drawPen, Math.Min(tl.X, br.X), Math.Min(tl.Y, br.Y), Math.Abs(br.X - tl.X), Math.Abs(br.Y - tl.Y))
                End If
            End If
        End Using
    End Sub

    ' ══════════════════════════════════════════════════════════
    '  YAZDIRMA ALANI HESAPLAMA
    ' ══════════════════════════════════════════════════════════
    Private Function ComputePrintArea(ps As System.Drawing.Printing.PaperSize, isLandscape As Boolean) As RectangleF
        ' Picks the world rectangle to print, then hands it to ComputeAreaFromSource for scale and
        ' paper fitting. Window mode needs a pick with positive size, and view mode needs a
        ' viewport. Otherwise, or when view mode has no viewport, the bounds of all visible
        ' entities are used.
        If PrintEntities Is Nothing OrElse PrintEntities.Count = 0 Then Return RectangleF.Empty

        If rdoWindow.Checked Then
            ' Pencere seçili ise SelectedWindowArea kullan
            If SelectedWindowArea.IsEmpty OrElse SelectedWindowArea.Width <= 0 OrElse SelectedWindowArea.Height <= 0 Then Return RectangleF.Empty
            ' A rectangle with zero or negative width or height counts as no pick.
            Return ComputeAreaFromSource(SelectedWindowArea, ps, isLandscape)
        ElseIf rdoView.Checked AndAlso PrintViewport IsNot Nothing Then
            ' Ekran görünümü: viewport'un dünya sınırlarını kullan
            Dim vb = PrintViewport.GetVisibleWorldBounds()
            ' A viewport reporting no visible size gives no area, rather than falling back to
            ' extents.
            If vb.IsEmpty OrElse vb.Width <= 0 OrElse vb.Height <= 0 Then Return RectangleF.Empty
            ' Görünür alanı genişlet (%2 tolerans)
            Dim tolerance As Single = Math.Max(vb.Width, vb.Height) * 0.02F
            ' Inflate grows each side, so the 2% is added twice per axis: a 100 × 50 view becomes
            ' 104 × 54.
            vb.Inflate(tolerance, tolerance)
            Return ComputeAreaFromSource(vb, ps, isLandscape)
        Else
            ' Extents: Tüm entity'lerin bounding box'ı
            Dim minX As Single = Single.MaxValue, minY As Single = Single.MaxValue
            ' Sentinel starting values, so the first accepted box sets all four bounds.
            Dim maxX As Single = Single.MinValue, maxY As Single = Single.MinValue
            Dim foundAny As Boolean = False
            For Each ent In PrintEntities
                If ent Is Nothing OrElse Not ent.IsVisible Then Continue For
                Dim bb = ent.GetCachedBoundingBox()
                ' Skips boxes with no width and no height that lie on either axis. A point-sized
                ' box elsewhere still counts toward the extents.
                If bb.Width <= 0 AndAlso bb.Height <= 0 AndAlso (bb.X = 0 OrElse bb.Y = 0) Then Continue For
                minX = Math.Min(minX, bb.Left)
                ' Top and Bottom serve as the smaller and larger Y of each box.
                minY = Math.Min(minY, bb.Top)
                maxX = Math.Max(maxX, bb.Right)
                maxY = Math.Max(maxY, bb.Bottom)
                foundAny = True
            Next
            ' No visible, measurable entity means nothing to print.
            If Not foundAny Then Return RectangleF.Empty
            ' %5 padding
            Dim pad = Math.Max(maxX - minX, maxY - minY) * 0.05F
            ' Adds 5% of the larger side on every edge: extents from (0,0) to (100,40) get pad 5
            ' and become (-5,-5) with size 110 × 50.
            Dim fullArea = New RectangleF(minX - pad, minY - pad, (maxX - minX) + pad * 2, (maxY - minY) + pad * 2)
            Return ComputeAreaFromSource(fullArea, ps, isLandscape)
        End If
    End Function

    ''' <summary>
    ''' Verilen kaynak alanı, seçili ölçek ve kağıt boyutuna göre yazdırma alanını hesaplar.
    ''' Kaynak alan metre cinsinden. Ölçek metre/mm oranını belirler.
    ''' </summary>
    Private Function ComputeAreaFromSource(sourceArea As RectangleF, ps As System.Drawing.Printing.PaperSize, isLandscape As Boolean) As RectangleF
        ' sc stays 1 unless a valid "1:N" denominator is parsed below; fit-to-page also keeps 1.
        Dim sc As Single = 1.0F
        Dim fitToPaper As Boolean = False

        Dim scaleText = If(cboScale.SelectedItem IsNot Nothing, cboScale.SelectedItem.ToString(), "1:1")
        If scaleText = "Sayfaya Sığdır" Then
            fitToPaper = True
        ElseIf scaleText.StartsWith("1:") Then
            Dim parts = scaleText.Split(":"c)
            Dim denom As Single
            ' A non-numeric or non-positive denominator keeps the scale at 1.
            If Single.TryParse(parts(1), denom) AndAlso denom > 0 Then
                sc = denom
            End If
        End If

        ' 1/100 inç → mm ve yatay için yer değiştir
        Dim pageWidthMm As Single = ps.Width * 25.4F / 100.0F
        Dim pageHeightMm As Single = ps.Height * 25.4F / 100.0F
        If isLandscape Then
            Dim tmp As Single = pageWidthMm
            pageWidthMm = pageHeightMm
            pageHeightMm = tmp
        End If

        ' Kaynak alan boyutunu belirle (m)
        Dim srcW As Single = Math.Max(sourceArea.Width, 0.001F)
        ' A floor of 1 mm keeps a flat source from dividing by zero in the ratios below.
        Dim srcH As Single = Math.Max(sourceArea.Height, 0.001F)
        Dim cx As Single = sourceArea.X + srcW / 2
        Dim cy As Single = sourceArea.Y + srcH / 2

        ' Sayfa boyutu (m)
        Dim pageWidthM, pageHeightM As Single
        ' The paper's real size is turned into the world size it covers. At 1:50, A4 portrait
        ' covers 210.06 × 50 / 1000 = 10.50 m by 14.85 m. Fit-to-page uses the bare paper size,
        ' 0.21 × 0.297 m.
        If fitToPaper Then
            pageWidthM = pageWidthMm / 1000.0F
            pageHeightM = pageHeightMm / 1000.0F
        Else
            pageWidthM = pageWidthMm * sc / 1000.0F
            pageHeightM = pageHeightMm * sc / 1000.0F
        End If

        ' Eğer kaynak alan sayfa boyutunu aşıyorsa, sığdır
        If srcW > pageWidthM OrElse srcH > pageHeightM Then
            ' The page window only grows, never shrinks. A 110 × 50 m source at 1:50 A4 gives
            ' ratios 10.47 and 3.37, so the window becomes 110 × 155.5 m and the effective scale
            ' drops to fit. For fit-to-page this same growth fits any source larger than the paper
            ' itself.
            Dim rw = srcW / pageWidthM
            Dim rh = srcH / pageHeightM
            Dim r = Math.Max(rw, rh)
            pageWidthM *= r
            pageHeightM *= r
        End If

        ' The result is centred on the source and always has the paper's aspect ratio, which
        ' PreviewPanel_Paint and RenderPreviewPage rely on to fill the page.
        Return New RectangleF(cx - pageWidthM / 2, cy - pageHeightM / 2, pageWidthM, pageHeightM)
    End Function

    ' ══════════════════════════════════════════════════════════
    '  BUTTON HANDLERS
    ' ══════════════════════════════════════════════════════════
    Private Sub btnPreview_Click(sender As Object, e As EventArgs) Handles btnPreview.Click
        ' ApplySettingsToProperties must run before ShowFullPreview, because rendering reads
        ' ColorMode and LineWeightSource and that method brings them up to date.
        UpdatePreview()
        ApplySettingsToProperties()
        ShowFullPreview()
    End Sub

    ''' <summary>
    ''' Checks for entities, a printer and a window pick, then builds a one-page PrintDocument whose
    ''' PrintPage draws the computed area through RenderPreviewPage. It shows that document modally
    ''' in the full-screen preview form, and the document is disposed when that form closes.
    ''' </summary>
    Private Sub ShowFullPreview()
        If PrintEntities Is Nothing OrElse PrintEntities.Count = 0 Then
            MessageBox.Show("Önizlenecek çizim yok.", "Bilgi", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        If cboPrinter.SelectedItem Is Nothing Then
            MessageBox.Show("Lütfen bir yazıcı seçin.", "Uyarı", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        If rdoWindow.Checked AndAlso SelectedWindowArea.IsEmpty Then
            MessageBox.Show("Lütfen 'Alan Seç...' butonuyla bir pencere çizin.", "Uyarı", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        Try
            Using doc As New System.Drawing.Printing.PrintDocument()
                Try
                    ' An invalid printer name is ignored, leaving the document on the system
                    ' default printer.
                    doc.PrinterSettings.PrinterName = cboPrinter.SelectedItem.ToString()
                Catch
                End Try

                Dim ps = GetSelectedPaper()
                Dim isLandscape = rdoLandscape.Checked
                ' Built once and captured by the QueryPageSettings handler, so every page request
                ' gets the same size.
                Dim paper As New System.Drawing.Printing.PaperSize(ps.PaperName, ps.Width, ps.Height)
                doc.DefaultPageSettings.PaperSize = paper
                doc.DefaultPageSettings.Landscape = isLandscape
                ' Margins are in hundredths of an inch. QueryPageSettings runs before each page
                ' and replaces these with 50 (half an inch), so PrintPage's MarginBounds follows
                ' those values.
                doc.DefaultPageSettings.Margins = New Printing.Margins(20, 20, 20, 20)

                ' The area is worked out once from the current controls and captured by the
                ' PrintPage lambda, so later control changes do not affect a preview that is
                ' already open.
                Dim area = ComputePrintArea(ps, isLandscape)
                If area.IsEmpty Then
                    MessageBox.Show("Yazdırılacak alan hesaplanamadı.", "Uyarı", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    Return
                End If

                AddHandler doc.QueryPageSettings, Sub(sender, e)
                                                      Try
                                                          e.PageSettings.PaperSize = paper
                                                          e.PageSettings.Landscape = isLandscape
                                                          e.PageSettings.Margins = New Printing.Margins(50, 50, 50, 50)
                                                      Catch
                                                      End Try
                                                  End Sub

                AddHandler doc.PrintPage, Sub(s, ev)
                                              RenderPreviewPage(ev.Graphics, ev.MarginBounds, area)
                                              ' Everything fits on one page, so printing always
                                              ' ends after the first.
                                              ev.HasMorePages = False
                                          End Sub

                Using preview As New PrintPreviewFullScreenForm(doc, $"Baskı Önizleme — {cboPrinter.SelectedItem.ToString()}")
                    preview.ShowDialog(Me)
                End Using
            End Using
        Catch ex As Exception
            ' The stack trace is included alongside the message.
            MessageBox.Show("Önizleme açılamadı:" & vbCrLf & ex.Message & vbCrLf & vbCrLf & ex.StackTrace, "Hata", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Önizleme sayfasını verilen Graphics nesnesine çizer.
    ''' </summary>
    Private Sub RenderPreviewPage(g As Graphics, marginBounds As Rectangle, areaRect As RectangleF)
        ' Uses the same mapping and drawing as the thumbnail, with MarginBounds in place of the
        ' panel's page box. Because the area already has the paper's aspect ratio, the drawing
        ' fills the margins along its limiting side.
        g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        g.TextRenderingHint = Drawing.Text.TextRenderingHint.AntiAliasGridFit

        ' Arkaplan
        Dim pageColor As Color = Color.White
        ' The background is printed only when ticked and not in mono mode, and it is turned grey
        ' in grayscale mode, as the thumbnail does.
        If chkPrintBackground.Checked AndAlso ColorMode <> "mono" Then
            pageColor = PrintBackgroundColor
            If ColorMode = "grayscale" Then
                Dim gray As Integer = CInt((pageColor.R * 0.299) + (pageColor.G * 0.587) + (pageColor.B * 0.114))
                pageColor = Color.FromArgb(gray, gray, gray)
            End If
        End If
        ' Clear fills the whole printable surface, margins included, not just the content
        ' rectangle.
        g.Clear(pageColor)

        ' For A4 portrait with 50-unit margins, MarginBounds is 727 × 1069. At 1:50 the area is
        ' 10.50 × 14.85 m, giving 69.2 and 72.0, so contentScale is about 69.2 units per metre.
        Dim contentScale As Single = Math.Min(marginBounds.Width / areaRect.Width, marginBounds.Height / areaRect.Height)
        Dim contentW = areaRect.Width * contentScale
        Dim contentH = areaRect.Height * contentScale
        Dim contentX = marginBounds.X + (marginBounds.Width - contentW) / 2
        Dim contentY = marginBounds.Y + (marginBounds.Height - contentH) / 2

        Dim mapPoint As Func(Of PointF, PointF) = Function(p)
                                                      Dim tx As Single = contentX + (p.X - areaRect.X) * contentScale
                                                      Dim ty As Single = contentY + ((areaRect.Y + areaRect.Height) - p.Y) * contentScale
                                                      Return New PointF(tx, ty)
                                                  End Function

        ' Entity'leri çiz
        Dim oldClip = g.Clip
        ' Unlike the thumbnail, clipping is to the content rectangle itself, so nothing is drawn
        ' in the leftover margin space.
        g.SetClip(New RectangleF(contentX, contentY, contentW, contentH), Drawing2D.CombineMode.Intersect)

        Dim pixelPerMm = contentScale / 1000.0F

        For Each ent In PrintEntities
            If ent Is Nothing OrElse Not ent.IsVisible Then Continue For
            DrawEntityForPreview(g, ent, mapPoint, pixelPerMm)
        Next

        g.Clip = oldClip
        oldClip.Dispose()

        ' Sayfa sınırı
        Using pn As New Pen(Color.LightGray, 0.5F)
            ' A light frame marks the edge of the printed area.
            g.DrawRectangle(pn, contentX, contentY, contentW, contentH)
        End Using
    End Sub

    ''' <summary>
    ''' Unlike the Tamam button, this path requires a selected printer, since the listener is asked
    ''' to print right away.
    ''' </summary>
    Private Sub btnDirectPrint_Click(sender As Object, e As EventArgs) Handles btnDirectPrint.Click
        If cboPrinter.SelectedItem Is Nothing Then
            MessageBox.Show("Lütfen bir yazıcı seçin.", "Uyarı", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        If rdoWindow.Checked AndAlso SelectedWindowArea.IsEmpty Then
            MessageBox.Show("Lütfen 'Alan Seç...' butonuyla bir pencere çizin.", "Uyarı", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        ApplySettingsToProperties()
        ' Tag marks which button ended the dialog, for listeners that read the form instead of the
        ' result's Action.
        Me.Tag = "DIRECT_PRINT"
        NotifyFinish(DialogResult.OK, True)
    End Sub

    ''' <summary>
    ''' Reached by the Tamam button and by Enter (AcceptButton). It needs no printer, only a window
    ''' pick when window mode is selected.
    ''' </summary>
    Private Sub btnPrint_Click(sender As Object, e As EventArgs) Handles btnPrint.Click
        If rdoWindow.Checked AndAlso SelectedWindowArea.IsEmpty Then
            MessageBox.Show("Lütfen 'Alan Seç...' butonuyla bir pencere çizin.", "Uyarı", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        ApplySettingsToProperties()
        Me.Tag = "PREVIEW"
        NotifyFinish(DialogResult.OK, False)
    End Sub

    ''' <summary>
    ''' Copies every control value into the public properties that the listener reads. Each button
    ''' path calls this before NotifyFinish, and btnPreview_Click calls it before ShowFullPreview.
    ''' </summary>
    Private Sub ApplySettingsToProperties()
        SelectedPaperSize = GetSelectedPaper()
        SelectedLandscape = rdoLandscape.Checked
        SelectedScaleText = If(cboScale.SelectedItem IsNot Nothing, cboScale.SelectedItem.ToString(), "1:1")

        If rdoWindow.Checked Then
            PrintArea = "window"
        ElseIf rdoView.Checked Then
            PrintArea = "view"
        Else
            PrintArea = "extents"
        End If

        ' Ölçek parse
        SelectedScale = 1.0F
        If SelectedScaleText.StartsWith("1:") Then
            Dim parts = SelectedScaleText.Split(":"c)
            Dim d As Single
            ' "1:200" splits into "1" and "200", so SelectedScale becomes 200. "Sayfaya Sığdır"
            ' fails the prefix test and stays 1.
            If Single.TryParse(parts(1), d) AndAlso d > 0 Then SelectedScale = d
        End If

        ' With no printer selected, the previous SelectedPrinterName is left as it was.
        If cboPrinter.SelectedItem IsNot Nothing Then
            SelectedPrinterName = cboPrinter.SelectedItem.ToString()
        End If

        ' Runs before the mono check below so that ColorMode matches the radio buttons.
        SyncPrintStyleFromControls()

        ' Arkaplan: mono modunda arkaplan yazdırılmaz
        PrintBackground = chkPrintBackground.Checked
        If ColorMode = "mono" Then
            PrintBackground = False
        End If
    End Sub

    ''' <summary>
    ''' Alan seçimi yapıldıktan sonra form açılırken penceresi seçilmiş olarak açılır
    ''' </summary>
    Public Sub PreselectWindowMode()
        ' Checking the radio button already enables the pick button through its handler. The
        ' explicit assignment covers a button that was already checked, where no CheckedChanged
        ' fires.
        If rdoWindow IsNot Nothing Then
            rdoWindow.Checked = True
            btnSelectArea.Enabled = True
        End If

        ' Shows an existing pick in the same format OnWindowAreaSelected uses.
        If Not SelectedWindowArea.IsEmpty AndAlso lblAreaInfo IsNot Nothing Then
            lblAreaInfo.Text = $"Seçili: {SelectedWindowArea.Width:F2} × {SelectedWindowArea.Height:F2} m"
        End If

        UpdatePreview()
    End Sub

    ''' <summary>
    ''' Ayarları kontrol panelinde seçili et
    ''' </summary>
    Public Sub PreselectPrintStyle(weightSource As String, colorMode As String)
        ' Neither argument may be Nothing, since ToLower is called on both. Unknown values select
        ' layer weights and colour mode. The radio buttons change here; the properties follow
        ' through UpdatePreview below.
        If rdoWeightByColor IsNot Nothing Then
            Select Case weightSource.ToLower()
                Case "color" : rdoWeightByColor.Checked = True
                Case "mono" : rdoWeightMonochrome.Checked = True
                Case Else : rdoWeightByLayer.Checked = True
            End Select
        End If

        If rdoMonoMode IsNot Nothing Then
            Select Case colorMode.ToLower()
                Case "mono" : rdoMonoMode.Checked = True
                Case "grayscale" : rdoGrayscaleMode.Checked = True
                Case Else : rdoColorMode.Checked = True
            End Select
        End If

        UpdatePreview()
    End Sub

    ' Durumun dışarıya bildirilmesi için event
    Public Event WindowSelectionRequested(onSelected As PrintWindowSelectedHandler)
    ''' <summary>
    ''' Raised by NotifyFinish, once per button press and once more on closing if no result was sent
    ''' yet.
    ''' </summary>
    Public Event FormFinishedWithResult(result As PrintSettingsFormResult)

    ''' <summary>
    ''' Lets FormClosed tell whether a result was already reported, so closing afterwards raises no
    ''' extra Cancel.
    ''' </summary>
    Private _finished As Boolean

    ''' <summary>
    ''' Only raises the event: OK with directPrint is Print, OK alone is Preview, anything else is
    ''' Cancel. It neither closes the form nor sets DialogResult, so closing is up to the listener.
    ''' </summary>
    Public Sub NotifyFinish(result As DialogResult, directPrint As Boolean)
        ' Set before the event is raised, so a listener that closes the form from its handler does
        ' not trigger a second, Cancel notification through FormClosed.
        _finished = True
        Dim action As PrintFormAction = If(result <> DialogResult.OK, PrintFormAction.Cancel,
                                           If(directPrint, PrintFormAction.Print, PrintFormAction.Preview))
        ' The form itself is passed as Settings, so the listener reads the properties that
        ' ApplySettingsToProperties has just filled; on Cancel they keep whatever values they had
        ' before.
        RaiseEvent FormFinishedWithResult(New PrintSettingsFormResult With {.Action = action, .Settings = Me})
    End Sub

    ' The form is modeless, so İptal (and Esc) does not close it by its DialogResult; the listener does.
    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        NotifyFinish(DialogResult.Cancel, False)
    End Sub

    ' Closing the window without a result counts as Cancel.
    Private Sub PrintSettingsForm_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        If Not _finished Then NotifyFinish(DialogResult.Cancel, False)
    End Sub

End Class

''' <summary>
''' Tamam maps to Preview and Yazıcıya Gönder to Print. İptal, Esc and closing the window without a
''' result all map to Cancel.
''' </summary>
Public Enum PrintFormAction
    Cancel
    Preview
    Print
End Enum

''' <summary>What the print settings dialog finished with, and the dialog holding the settings.</summary>
Public Class PrintSettingsFormResult
    Public Property Action As PrintFormAction
    ''' <summary>
    ''' The settings dialog itself. Its Selected* properties are current only for Preview and Print,
    ''' because Cancel skips ApplySettingsToProperties.
    ''' </summary>
    Public Property Settings As PrintSettingsForm
End Class
