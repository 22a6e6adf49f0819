Partial Class Form1
    Inherits System.Windows.Forms.Form

    Friend WithEvents DurumCubugu As StatusStrip
    Friend WithEvents UstMenu As MenuStrip
    Friend WithEvents DosyaToolStripMenuItem1 As ToolStripMenuItem
    Friend WithEvents AltPanel As Panel
    Friend WithEvents KomutSatiriTextBox As TextBox
    Friend WithEvents ACToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents YeniToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents KaydetToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents FarkliKaydetToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents CIKToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents CizToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents LineToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents CircleToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents RectangleToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents PolylineToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents PointToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents MultilineToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents TextToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents DegistirToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents MoveToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents RotateToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents MirrorToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents OffsetToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ScaleToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents TrimToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ChamferToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents FilletToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents CopyToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents CutToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents PasteToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents UstPanel As Panel
    Friend WithEvents KomutAdiToolStripStatusLabel1 As ToolStripStatusLabel
    Friend WithEvents KoordinatBilgisiStatus As ToolStripStatusLabel
    Friend WithEvents StatusLabelX As ToolStripStatusLabel
    Friend WithEvents StatusLabelY As ToolStripStatusLabel
    Friend WithEvents StatusLabelKatman As ToolStripStatusLabel
    Friend WithEvents ZoomOutButton As Button
    Friend WithEvents ZoomInButton As Button
    Friend WithEvents PanButton As Button
    Friend WithEvents GoruntuToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ZoomInToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ZoomOutToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ZoomWindowToolStripMenuItem As ToolStripMenuItem
End Class
