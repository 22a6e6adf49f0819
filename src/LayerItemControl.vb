' Draws one layer row with an eye icon for visibility, a padlock icon for locking, and a color
' swatch, each bound to the fields of the wrapped Layer. Clicking an icon flips the matching Layer
' flag, repaints that icon and raises an event, while the swatch opens a color picker.
' UpdateDisplay pulls name, color and active-layer highlighting from the Layer and LayerManager,
' so owners call it whenever either changes from outside.
Imports System.Drawing.Drawing2D

''' <summary>
''' Tek bir katman satırını temsil eden UserControl
''' </summary>
Public Class LayerItemControl

    Public Event LayerSelected As EventHandler
    Public Event VisibilityChanged As EventHandler
    Public Event LockChanged As EventHandler

    Private _layer As Layer
    ''' <summary>
    ''' May be Nothing, in which case UpdateDisplay never highlights the row as active.
    ''' </summary>
    Private _layerManager As LayerManager
    ''' <summary>
    ''' Holds the bold or regular label font made by the last UpdateDisplay so the next call can
    ''' dispose it.
    ''' </summary>
    Private _nameFont As Font

    ''' <summary>
    ''' Katman
    ''' </summary>
    Public ReadOnly Property Layer As Layer
        Get
            Return _layer
        End Get
    End Property

    ''' <summary>
    ''' Kurucu
    ''' </summary>
    Public Sub New(layer As Layer, layerManager As LayerManager)
        _layer = layer
        _layerManager = layerManager

        ' Çift buffer özelliğini etkinleştir
        SetStyle(ControlStyles.OptimizedDoubleBuffer Or
                 ControlStyles.AllPaintingInWmPaint Or
                 ControlStyles.UserPaint, True)
        DoubleBuffered = True

        InitializeComponent()
        ' Runs after InitializeComponent because it writes to lblName, btnColor and both icon
        ' boxes.
        UpdateDisplay()
    End Sub

    Private Sub picEye_Paint(sender As Object, e As PaintEventArgs)
        Dim g = e.Graphics
        g.SmoothingMode = SmoothingMode.AntiAlias

        ' Fixed 14x14 icon area inset by 2 pixels, so the eye spans x 2 to 16 and y 2 to 16.
        Dim bounds As New RectangleF(2, 2, 14, 14)
        Dim visible = _layer.LayerVisible

        Dim strokeColor As Color = If(visible, Color.FromArgb(0, 150, 80), Color.FromArgb(180, 60, 60))

        ' Göz şekli (Outer)
        Using pen As New Pen(strokeColor, 1.4F)
            Dim path As New GraphicsPath()
            Dim center As New PointF(bounds.X, bounds.Y + bounds.Height / 2)
            Dim right As New PointF(bounds.Right, bounds.Y + bounds.Height / 2)

            ' The upper curve runs from (2,9) to (16,9) with both control points at y=2. The
            ' second curve returns along y=16, closing an almond outline.
            path.AddBezier(center,
                           New PointF(bounds.X + bounds.Width * 0.25F, bounds.Y),
                           New PointF(bounds.X + bounds.Width * 0.75F, bounds.Y),
                           right)
            path.AddBezier(right,
                           New PointF(bounds.X + bounds.Width * 0.75F, bounds.Bottom),
                           New PointF(bounds.X + bounds.Width * 0.25F, bounds.Bottom),
                           center)

            g.DrawPath(pen, path)
            path.Dispose()
        End Using

        ' Göz bebeği (Iris)
        Using brush As New SolidBrush(strokeColor)
            ' 14 * 0.42 = 5.88, centered at offset (14 - 5.88) / 2 = 4.06, so the iris sits at
            ' (6.06, 6.06).
            Dim irisSize As Single = bounds.Width * 0.42F
            g.FillEllipse(brush,
                          bounds.X + (bounds.Width - irisSize) / 2,
                          bounds.Y + (bounds.Height - irisSize) / 2,
                          irisSize, irisSize)
        End Using

        ' Kapalı ise eğik çizgi
        If Not visible Then
            Using slashPen As New Pen(strokeColor, 1.6F)
                ' Runs from (1,17) to (17,1), one pixel past the icon area at each end.
                g.DrawLine(slashPen,
                           bounds.X - 1, bounds.Bottom + 1,
                           bounds.Right + 1, bounds.Y - 1)
            End Using
        End If
    End Sub

    Private Sub picLock_Paint(sender As Object, e As PaintEventArgs)
        Dim g = e.Graphics
        g.SmoothingMode = SmoothingMode.AntiAlias

        Dim bounds As New RectangleF(2, 2, 14, 14)
        Dim locked = _layer.Locked

        Dim strokeColor As Color = If(locked, Color.FromArgb(80, 80, 80), Color.FromArgb(180, 180, 180))

        ' Kilit gövdesi
        Dim bodyHeight As Single = bounds.Height * 0.55F
        Dim bodyWidth As Single = bounds.Width * 0.85F
        Dim bodyX As Single = bounds.X + (bounds.Width - bodyWidth) / 2
        Dim bodyY As Single = bounds.Y + bounds.Height * 0.42F

        Using brush As New SolidBrush(strokeColor)
            g.FillRectangle(brush, bodyX, bodyY, bodyWidth, bodyHeight)
        End Using

        ' Kilit halkası
        Using pen As New Pen(strokeColor, 1.6F)
            Dim shackleRect As New RectangleF(bodyX + bodyWidth * 0.15F, bounds.Y + bounds.Height * 0.05F, bodyWidth * 0.7F, bounds.Height * 0.6F)
            ' A start of 180 degrees with a 180-degree sweep draws the top half of the ellipse,
            ' forming the shackle arch over the body.
            g.DrawArc(pen, shackleRect, 180, 180)
        End Using

        ' Kilitli ise kilit deliğini çiz
        If locked Then
            Using innerBrush As New SolidBrush(Color.White)
                Dim holeSize As Single = bodyWidth * 0.25F
                g.FillEllipse(innerBrush, bodyX + (bodyWidth - holeSize) / 2, bodyY + bodyHeight * 0.25F, holeSize, holeSize)
            End Using
        End If
    End Sub

    Private Sub picEye_Click(sender As Object, e As EventArgs)
        ' Only the eye icon is repainted, and the change reaches the rest of the program through
        ' the event.
        _layer.LayerVisible = Not _layer.LayerVisible
        picEye.Invalidate()
        RaiseEvent VisibilityChanged(Me, EventArgs.Empty)
    End Sub

    Private Sub picLock_Click(sender As Object, e As EventArgs)
        _layer.Locked = Not _layer.Locked
        picLock.Invalidate()
        RaiseEvent LockChanged(Me, EventArgs.Empty)
    End Sub

    Private Sub btnColor_Click(sender As Object, e As EventArgs) Handles btnColor.Click
        ' Renk seçici dialogu
        Using colorDialog As New ColorDialog()
            colorDialog.Color = _layer.Color
            If colorDialog.ShowDialog() = DialogResult.OK Then
                _layer.Color = colorDialog.Color
                btnColor.BackColor = _layer.Color
                ' Color changes are reported through VisibilityChanged, the same event the eye
                ' toggle raises, since no color event is declared.
                RaiseEvent VisibilityChanged(Me, EventArgs.Empty)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Görüntüyü güncelle
    ''' </summary>
    Public Sub UpdateDisplay()
        lblName.Text = _layer.Name
        btnColor.BackColor = _layer.Color

        ' Aktif katman vurgulanır
        If _layerManager IsNot Nothing AndAlso _layerManager.AktifKatman Is _layer Then
            Me.BackColor = Color.LightBlue
            ' A new Font is made on every call, whether or not the style changes.
            lblName.Font = New Font(lblName.Font, FontStyle.Bold)
        Else
            Me.BackColor = Color.White
            lblName.Font = New Font(lblName.Font, FontStyle.Regular)
        End If
        ' The previous font is disposed only after the label holds its replacement. On the first
        ' call _nameFont is Nothing, so the label's starting font is never disposed.
        If _nameFont IsNot Nothing AndAlso _nameFont IsNot lblName.Font Then _nameFont.Dispose()
        _nameFont = lblName.Font

        picEye.Invalidate()
        picLock.Invalidate()
    End Sub

End Class
