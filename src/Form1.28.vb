' Resets the canvas for a new drawing and fills and draws the combo boxes for color, line type and
' line weight. Line type names map to Turkish display labels and to GDI+ dash styles, both matched
' case-insensitively with a fallback for unknown names. NewDrawing asks for confirmation only when
' entities exist, then clears entities, selection, undo/redo, layers, locks and the spatial grid.
' After that it stores a fresh DrawingState, reloads the default property lists and marks the
' drawing clean.
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Math
Imports System.Text.Json
Imports System.Text.Json.Serialization
Imports System.Globalization
Imports System.Windows.Forms.ComboBox
Imports System.Runtime.InteropServices
Imports System.Drawing.Text
Imports WelveZa.KaynakKontrol

Partial Public Class Form1
    Inherits System.Windows.Forms.Form



    ' Undo için klasik yığın yapısı

    Private Function GetTurkishLineTypeName(name As String) As String
        ' Unknown names are returned unchanged, so a name such as "Center" is shown as typed.
        Select Case name.ToLowerInvariant()
            Case "bylayer"
                Return "Katman Çizgisi"
            Case "byblock"
                Return "Blok Çizgisi"
            Case "solid", "continuous"
                Return "Düz"
            Case "dash", "dashed"
                Return "Kesikli"
            Case "dot", "dotted"
                Return "Noktalı"
            Case "dashdot"
                Return "Kesik-Nokta"
            Case "dashdotdot"
                Return "Kesik-Çift Nokta"
            Case Else
                Return name
        End Select
    End Function

    Private Function GetDashStyleFromName(name As String) As DashStyle
        Select Case name.ToLowerInvariant()
            ' ByLayer and ByBlock resolve to Solid here rather than to a layer's or block's style,
            ' and any unrecognized name also falls back to Solid.
            Case "bylayer", "byblock", "solid", "continuous"
                Return DashStyle.Solid
            Case "dash", "dashed"
                Return DashStyle.Dash
            Case "dot", "dotted"
                Return DashStyle.Dot
            Case "dashdot"
                Return DashStyle.DashDot
            Case "dashdotdot"
                Return DashStyle.DashDotDot
            Case Else
                Return DashStyle.Solid
        End Select
    End Function

    Private Sub LayerCizgiKalinlikComboBox1_DrawItem(sender As Object, e As DrawItemEventArgs) Handles LayerCizgiKalinlikComboBox1.DrawItem
        ' An index of -1 is raised when there is no item to paint, and returning early avoids
        ' reading Items(-1).
        If e.Index < 0 Then Return
        e.DrawBackground()

        Dim metin As String = LayerCizgiKalinlikComboBox1.Items(e.Index).ToString()
        Dim kalinlik As Single = 1.0F
        If Not metin.Equals("ByLayer", StringComparison.OrdinalIgnoreCase) Then
            ' Invariant culture lets "0.50" parse even where the system decimal separator is a
            ' comma. A failed parse leaves kalinlik at 0, which Max lifts to 1. The value is
            ' scaled by 3 for visibility, so "0.50" gives a 1.5 px pen and "0.10" gives 0.3,
            ' clamped to 1.
            Single.TryParse(metin, NumberStyles.Float, CultureInfo.InvariantCulture, kalinlik)
            kalinlik = Math.Max(1.0F, kalinlik * 3.0F)
        End If

        ' Text and the sample line share this color, so both invert together when the item is
        ' highlighted.
        Dim yaziRengi As Color = If((e.State And DrawItemState.Selected) = DrawItemState.Selected, SystemColors.HighlightText, SystemColors.ControlText)
        Dim ortaY As Integer = e.Bounds.Top + e.Bounds.Height \ 2
        ' The text is kept to 100 px starting 4 px in, and the sample line starts at Left+110, so
        ' the two never overlap.
        Dim yaziAlani As New Rectangle(e.Bounds.Left + 4, e.Bounds.Top, 100, e.Bounds.Height)

        Using firca As New SolidBrush(yaziRengi)
            Dim gosterilen As String
            If metin.Equals("ByLayer", StringComparison.OrdinalIgnoreCase) Then
                gosterilen = "Katman Kalınlığı"
            Else
                gosterilen = metin & " mm"
            End If
            e.Graphics.DrawString(gosterilen, e.Font, firca, yaziAlani, StringFormat.GenericDefault)
        End Using

        If Not metin.Equals("ByLayer", StringComparison.OrdinalIgnoreCase) Then
            Using kalem As New Pen(yaziRengi, kalinlik)
                e.Graphics.DrawLine(kalem, e.Bounds.Left + 110, ortaY, e.Bounds.Right - 8, ortaY)
            End Using
        Else
            ' ByLayer has no numeric weight, so a thin gray dotted line marks it instead of a
            ' sized sample.
            Using kalem As New Pen(Color.Gray, 1.0F)
                kalem.DashStyle = DashStyle.Dot
                e.Graphics.DrawLine(kalem, e.Bounds.Left + 110, ortaY, e.Bounds.Right - 8, ortaY)
            End Using
        End If

        e.DrawFocusRectangle()
    End Sub

    Private Sub LoadDefaultDrawingProperties()
        ' Renk listesi
        Dim renkListesi As String() = {
        "ByLayer", "ByBlock", "Red", "Yellow", "Green", "Cyan", "Blue",
        "Magenta", "White", "Black", "Gray", "Orange", "Purple"
    }

        ' Items are stored as untranslated keys such as "ByLayer", and translation happens only
        ' when drawing. Clear makes repeated calls refill rather than duplicate, and
        ' BeginUpdate/EndUpdate hold off repainting while the list is rebuilt.
        LayerRenkComboBox1.BeginUpdate()
        LayerRenkComboBox1.Items.Clear()
        For Each renk As String In renkListesi
            LayerRenkComboBox1.Items.Add(renk)
        Next
        LayerRenkComboBox1.EndUpdate()

        ' Çizgi tipi listesi
        Dim cizgiTipiListesi As String() = {
        "ByLayer", "ByBlock", "Solid", "Dash", "Dot", "DashDot", "DashDotDot"
    }

        LayerCizgiTipComboBox1.BeginUpdate()
        LayerCizgiTipComboBox1.Items.Clear()
        For Each tip As String In cizgiTipiListesi
            LayerCizgiTipComboBox1.Items.Add(tip)
        Next
        LayerCizgiTipComboBox1.EndUpdate()

        ' Kalınlık (mm) listesi
        Dim cizgiKalinlikListesi As String() = {
        "ByLayer", "0.10", "0.20", "0.30", "0.40", "0.50",
        "0.60", "0.70", "0.80", "0.90", "1.00"
    }

        LayerCizgiKalinlikComboBox1.BeginUpdate()
        LayerCizgiKalinlikComboBox1.Items.Clear()
        For Each kalinlik As String In cizgiKalinlikListesi
            LayerCizgiKalinlikComboBox1.Items.Add(kalinlik)
        Next
        LayerCizgiKalinlikComboBox1.EndUpdate()
    End Sub

    Private Sub NewDrawing()
        ' An empty drawing is reset without any prompt. Answering anything other than Yes leaves
        ' everything untouched.
        If Entities.Count > 0 Then
            Dim result = MessageBox.Show("Kaydedilmemiş değişiklikler var. Yeni çizim başlatılsın mı?", "Yeni Çizim", MessageBoxButtons.YesNo, MessageBoxIcon.Question)

            If result <> DialogResult.Yes Then Return
        End If

        ' Selection flags are cleared before the list is emptied, so entity objects still
        ' referenced elsewhere do not keep a selected flag.
        For Each entity In Entities
            If entity IsNot Nothing Then
                entity.IsSelected = False
            End If
        Next

        Entities.Clear()
        SelectedEntities.Clear()
        _selectionManager?.Clear()


        ' Undo/redo temizle
        UndoStack.Clear()
        RedoStack.Clear()


        ResetLayerManager()
        RefreshLayerComboBox()
        ResetCommand()

        ' Kilitleri temizle
        ClearAllLocks()

        ACILANDOSYA = ""
        Me.Text = AnaformText

        ' Grid'i temiz olarak yeniden oluştur
        MarkSpatialGridDirty()
        RebuildSpatialGrid()

        ' SaveState runs after both undo stacks were cleared and with the new DrawingState in
        ' place, so the stored state describes the empty drawing.
        CurrentState = New DrawingState()
        SaveState()

        PanelCanvas.Invalidate()
        UpdateStatus()

        ' The default lists are reloaded after the layer reset, so the property combos start from
        ' their initial entries again.
        LoadDefaultDrawingProperties()


        ' Status label'i güncelle (isteğe bağlı)
        KomutAdiToolStripStatusLabel1.Text = "Yeni çizim başlatıldı"

        ' Çizimi temiz olarak işaretle
        MarkClean()
    End Sub

End Class
