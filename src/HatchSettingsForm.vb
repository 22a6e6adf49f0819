' Shows a dialog for choosing a hatch fill: a pattern, scale, angle and color, previewed live
' inside a sample triangle. The caller sets the four public properties, and Load copies them into
' the controls. Every control change invalidates picPreview, whose Paint handler reads the
' controls and draws with DrawPreviewHatchLines or DrawPreviewDots. Only the OK button copies
' control values back into the properties.
Imports System.Drawing.Drawing2D

Public Class HatchSettingsForm
    ''' <summary>
    ''' These properties are the dialog's input and output; closing without OK leaves them as the
    ''' caller set them.
    ''' </summary>
    Public Property SelectedPattern As String = "LINE45"
    Public Property PatternScale As Single = 1.0F
    Public Property PatternAngle As Single = 45.0F
    Public Property PatternColor As Color = Color.Black

    ''' <summary>
    ''' PatternList and PatternDisplayNames are parallel by index: combo item i shows
    ''' PatternDisplayNames(i) and means PatternList(i), so both arrays must keep the same length
    ''' and order.
    ''' </summary>
    Private ReadOnly PatternList As String() = {
        "LINE45", "LINES_CROSS", "SOLID", "DOTS", "LINES_HORIZONTAL", "LINES_VERTICAL"
    }

    Private ReadOnly PatternDisplayNames As String() = {
        "LINE45 — Çapraz Çizgiler", 
        "LINES_CROSS — Artı (+) Şeklinde", 
        "SOLID — Dolu", 
        "DOTS — Noktalı", 
        "LINES_HORIZONTAL — Yatay", 
        "LINES_VERTICAL — Dikey"
    }

    Private Sub HatchSettingsForm_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        cmbPattern.Items.Clear()

        For i As Integer = 0 To PatternList.Length - 1
            cmbPattern.Items.Add(PatternDisplayNames(i))
        Next

        ' An unknown SelectedPattern falls back to index 0, the first entry.
        Dim idx As Integer = Array.IndexOf(PatternList, SelectedPattern)
        If idx < 0 Then idx = 0

        cmbPattern.SelectedIndex = idx

        ' NumericUpDown throws if a value lies outside its Minimum and Maximum, so incoming scale
        ' and angle must fit those ranges.
        numScale.Value = CDec(PatternScale)
        numAngle.Value = CDec(PatternAngle)
        btnColor.BackColor = PatternColor

        ' Handlers are attached only after the initial values are set, so filling the controls
        ' triggers no repaints; a single Invalidate follows.
        AddHandler cmbPattern.SelectedIndexChanged, AddressOf UpdatePreview
        AddHandler numScale.ValueChanged, AddressOf UpdatePreview
        AddHandler numAngle.ValueChanged, AddressOf UpdatePreview

        picPreview.Invalidate()
    End Sub

    Private Sub picPreview_Paint(sender As Object, e As PaintEventArgs) Handles picPreview.Paint
        Dim g = e.Graphics
        g.SmoothingMode = SmoothingMode.AntiAlias
        g.Clear(Color.White) 

        Dim w As Integer = picPreview.Width
        Dim h As Integer = picPreview.Height
        ' Below 20 pixels the 10-pixel margin leaves no drawing area.
        If w < 20 OrElse h < 20 Then Return

        Dim margin As Integer = 10
        Dim areaRect = New Rectangle(margin, margin, w - 2 * margin, h - 2 * margin)

        ' For a 200×150 box the area is (10,10,180,130), giving vertices (100,30), (30,120) and
        ' (170,120).
        Dim triangle() As PointF = {
            New PointF(areaRect.Left + areaRect.Width * 0.5F, areaRect.Top + 20),
            New PointF(areaRect.Left + 20, areaRect.Bottom - 20),
            New PointF(areaRect.Right - 20, areaRect.Bottom - 20)
        }
        Dim pattern As String = "LINE45"
        If cmbPattern.SelectedIndex >= 0 AndAlso cmbPattern.SelectedIndex < PatternList.Length Then
            pattern = PatternList(cmbPattern.SelectedIndex)
        End If

        Dim scaleVal As Single = CSng(numScale.Value)
        Dim angleVal As Single = CSng(numAngle.Value)
        Dim col As Color = btnColor.BackColor

        Using gp As New GraphicsPath()
            gp.AddPolygon(triangle)

            ' Clipping to the triangle trims hatch lines that run past its edges; the old clip is
            ' restored before the outline is drawn.
            Dim oldClip = g.Clip
            g.SetClip(gp, CombineMode.Intersect)

            ' SOLID uses a half-transparent fill (alpha 128) and ignores scale and angle; DOTS
            ' also ignores angle.
            If pattern = "SOLID" Then
                Using sb As New SolidBrush(Color.FromArgb(128, col)) 
                    g.FillPolygon(sb, triangle)
                End Using
            Else
                Select Case pattern
                    Case "LINE45"
                        Call DrawPreviewHatchLines(g, triangle, col, angleVal, scaleVal)
                    Case "LINES_CROSS"
                        Call DrawPreviewHatchLines(g, triangle, col, angleVal, scaleVal)
                        Call DrawPreviewHatchLines(g, triangle, col, angleVal + 90, scaleVal)
                    Case "DOTS"
                        Call DrawPreviewDots(g, triangle, col, scaleVal)
                    Case "LINES_HORIZONTAL"
                        Call DrawPreviewHatchLines(g, triangle, col, 0, scaleVal)
                    Case "LINES_VERTICAL"
                        Call DrawPreviewHatchLines(g, triangle, col, 90, scaleVal)
                End Select
            End If

            g.Clip = oldClip
            oldClip.Dispose()
        End Using

        Using p As New Pen(Color.Gray, 1)
            g.DrawPolygon(p, triangle)
        End Using
    End Sub

    Private Sub DrawPreviewHatchLines(g As Graphics, pts() As PointF, col As Color, angleDeg As Single, scaleVal As Single)
        If pts Is Nothing OrElse pts.Length < 3 Then Return

        Dim minX As Single = pts.Min(Function(t) t.X)
        Dim maxX As Single = pts.Max(Function(t) t.X)
        Dim minY As Single = pts.Min(Function(t) t.Y)
        Dim maxY As Single = pts.Max(Function(t) t.Y)

        Dim w = maxX - minX
        Dim h = maxY - minY
        ' The half-length covers the bounding box at any angle: the example triangle spans 140×90,
        ' so diag = √27700 + 20 ≈ 186.4.
        Dim diag = CSng(Math.Sqrt(w * w + h * h)) + 20

        Dim cx As Single = (minX + maxX) / 2
        Dim cy As Single = (minY + maxY) / 2

        ' Spacing never drops below 3 pixels: scale 0.4 gives 3, scale 2 gives 10.
        Dim [step] = Math.Max(3.0F, 5 * scaleVal)
        Dim angleRad = angleDeg * Math.PI / 180

        Using p As New Pen(col, 1)
            ' Each line is centred on (cx, cy) moved by offset along the perpendicular and reaches
            ' diag both ways along the angle; with step 5 and diag 186.4 this draws about 75
            ' lines.
            Dim offset As Single = -diag
            Dim loopCount As Integer = 0
            While offset <= diag
                Dim x1 As Single = cx + offset * CSng(Math.Cos(angleRad + Math.PI / 2)) - diag * CSng(Math.Cos(angleRad))
                Dim y1 As Single = cy + offset * CSng(Math.Sin(angleRad + Math.PI / 2)) - diag * CSng(Math.Sin(angleRad))

                Dim x2 As Single = cx + offset * CSng(Math.Cos(angleRad + Math.PI / 2)) + diag * CSng(Math.Cos(angleRad))
                Dim y2 As Single = cy + offset * CSng(Math.Sin(angleRad + Math.PI / 2)) + diag * CSng(Math.Sin(angleRad))

                g.DrawLine(p, x1, y1, x2, y2)

                offset += [step]

                loopCount += 1
                ' This limits the loop to 1001 lines whatever the diagonal or step.
                If loopCount > 1000 Then Exit While
            End While
        End Using
    End Sub

    Private Sub DrawPreviewDots(g As Graphics, pts() As PointF, col As Color, scaleVal As Single)
        If pts Is Nothing OrElse pts.Length < 3 Then Return

        Dim minX As Single = pts.Min(Function(t) t.X)
        Dim maxX As Single = pts.Max(Function(t) t.X)
        Dim minY As Single = pts.Min(Function(t) t.Y)
        Dim maxY As Single = pts.Max(Function(t) t.Y)

        ' Dots lie on a square grid that starts at the bounding box's top-left corner; scale 1
        ' gives an 8-pixel gap and the minimum is 4.
        Dim gap = Math.Max(4.0F, 8 * scaleVal)

        Using b As New SolidBrush(col)
            For x As Single = minX To maxX Step gap
                For y As Single = minY To maxY Step gap
                    g.FillEllipse(b, x - 1, y - 1, 2, 2)
                Next
            Next
        End Using
    End Sub

    Private Sub UpdatePreview(sender As Object, e As EventArgs)
        picPreview.Invalidate()
    End Sub

    Private Sub btnColor_Click(sender As Object, e As EventArgs) Handles btnColor.Click
        Using cd As New ColorDialog()
            cd.Color = btnColor.BackColor
            cd.FullOpen = True
            If cd.ShowDialog(Me) = DialogResult.OK Then
                btnColor.BackColor = cd.Color
                picPreview.Invalidate()
            End If
        End Using
    End Sub

    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        ' With no valid selection, SelectedPattern keeps its earlier value.
        If cmbPattern.SelectedIndex >= 0 AndAlso cmbPattern.SelectedIndex < PatternList.Length Then
            SelectedPattern = PatternList(cmbPattern.SelectedIndex)
        End If
        PatternScale = CSng(numScale.Value)
        PatternAngle = CSng(numAngle.Value)
        PatternColor = btnColor.BackColor

        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub

End Class
