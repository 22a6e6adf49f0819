' Stand-in for the chart of System.Windows.Forms.DataVisualization, which Mono leaves
' unimplemented: WelveZa builds against this library instead when it is not built on Windows, so the
' memory monitor (MemoryMonitorForm) opens here. It has only the members that form uses. It draws
' each chart area with its grid, axis labels and titles, and each series as a line scaled between
' its area's axis Minimum and Maximum (taken from the points where these are not set).
Imports System.ComponentModel
Imports System.Drawing
Imports System.Windows.Forms

Namespace Global.System.Windows.Forms.DataVisualization.Charting

    ''' <summary>
    ''' Solid is the only member here and so the default. The real ChartDashStyle also has NotSet,
    ''' Dash, DashDot, DashDotDot and Dot, with NotSet as the default.
    ''' </summary>
    Public Enum ChartDashStyle
        Solid
    End Enum

    Public Enum SeriesChartType
        Line
        FastLine
    End Enum

    Public Class Chart
        Inherits Control
        Implements ISupportInitialize

        Public Property BorderlineColor As Color
        Public Property BorderlineDashStyle As ChartDashStyle
        Public ReadOnly Property ChartAreas As New NamedCollection(Of ChartArea)(Me)
        Public ReadOnly Property Series As New SeriesCollection(Me)

        Public Sub New()
            DoubleBuffered = True
            ResizeRedraw = True
            BackColor = Color.White
        End Sub

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub

        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            MyBase.OnPaint(e)
            Dim g = e.Graphics
            If ChartAreas.Count > 0 Then
                Dim bandH = ClientSize.Height \ ChartAreas.Count
                For i = 0 To ChartAreas.Count - 1
                    DrawArea(g, ChartAreas.Items(i), New Rectangle(0, i * bandH, ClientSize.Width, bandH))
                Next
            End If
            ' The border is drawn whenever BorderlineColor is set, and BorderlineDashStyle is
            ' never read. The real Chart draws no border while that style is NotSet.
            If Not BorderlineColor.IsEmpty Then
                Using p As New Pen(BorderlineColor)
                    g.DrawRectangle(p, 0, 0, ClientSize.Width - 1, ClientSize.Height - 1)
                End Using
            End If
        End Sub

        Private Sub DrawArea(g As Graphics, area As ChartArea, band As Rectangle)
            ' A series without an area name goes to the first area.
            Dim own = Series.Items.Where(Function(s) s.ChartArea = area.Name OrElse
                                             (String.IsNullOrEmpty(s.ChartArea) AndAlso ChartAreas.IndexOf(area.Name) = 0)).ToList()
            Dim pts = own.SelectMany(Function(s) s.Points.Items).ToList()
            Dim x0 = 0.0, x1 = 0.0, y0 = 0.0, y1 = 0.0
            Range(area.AxisX, pts.Select(Function(p) p.X), x0, x1)
            Range(area.AxisY, pts.Select(Function(p) p.Y), y0, y1)
            Dim xStep = GridStep(x1 - x0), yStep = GridStep(y1 - y0)

            Dim xFont = If(area.AxisX.LabelStyle.Font, Font), yFont = If(area.AxisY.LabelStyle.Font, Font)
            Dim xTitleFont = If(area.AxisX.TitleFont, Font), yTitleFont = If(area.AxisY.TitleFont, Font)
            Dim yLabelW = Math.Max(g.MeasureString(Label(y0), yFont).Width, g.MeasureString(Label(y1), yFont).Width)
            Dim left = band.Left + 6 + If(String.IsNullOrEmpty(area.AxisY.Title), 0, yTitleFont.Height + 4) + CInt(yLabelW)
            Dim bottom = band.Bottom - 6 - If(String.IsNullOrEmpty(area.AxisX.Title), 0, xTitleFont.Height + 2) - xFont.Height
            Dim plot = Rectangle.FromLTRB(left, band.Top + 10, band.Right - 16, bottom)
            If plot.Width <= 0 OrElse plot.Height <= 0 Then Return

            Dim toX = Function(v As Double) CSng(plot.Left + (v - x0) / (x1 - x0) * plot.Width)
            Dim toY = Function(v As Double) CSng(plot.Bottom - (v - y0) / (y1 - y0) * plot.Height)

            If Not area.BackColor.IsEmpty Then
                Using b As New SolidBrush(area.BackColor)
                    g.FillRectangle(b, plot)
                End Using
            End If
            Using gridPen As New Pen(area.AxisX.MajorGrid.LineColor), gridPenY As New Pen(area.AxisY.MajorGrid.LineColor),
                  text As New SolidBrush(ForeColor)
                Dim v = Math.Ceiling(x0 / xStep) * xStep
                Do While v <= x1 + xStep * 0.000001
                    g.DrawLine(gridPen, toX(v), plot.Top, toX(v), plot.Bottom)
                    Dim sz = g.MeasureString(Label(v), xFont)
                    g.DrawString(Label(v), xFont, text, toX(v) - sz.Width / 2, plot.Bottom + 2)
                    v += xStep
                Loop
                v = Math.Ceiling(y0 / yStep) * yStep
                Do While v <= y1 + yStep * 0.000001
                    g.DrawLine(gridPenY, plot.Left, toY(v), plot.Right, toY(v))
                    Dim sz = g.MeasureString(Label(v), yFont)
                    g.DrawString(Label(v), yFont, text, plot.Left - 2 - sz.Width, toY(v) - sz.Height / 2)
                    v += yStep
                Loop
                g.DrawRectangle(Pens.Gray, plot)

                If Not String.IsNullOrEmpty(area.AxisX.Title) Then
                    Dim sz = g.MeasureString(area.AxisX.Title, xTitleFont)
                    g.DrawString(area.AxisX.Title, xTitleFont, text, plot.Left + (plot.Width - sz.Width) / 2, band.Bottom - 4 - sz.Height)
                End If
                If Not String.IsNullOrEmpty(area.AxisY.Title) Then
                    Dim sz = g.MeasureString(area.AxisY.Title, yTitleFont)
                    Dim state = g.Save()
                    g.TranslateTransform(band.Left + 4, plot.Top + (plot.Height + sz.Width) / 2)
                    g.RotateTransform(-90)
                    g.DrawString(area.AxisY.Title, yTitleFont, text, 0, 0)
                    g.Restore(state)
                End If
            End Using

            Dim clip = g.Clip
            g.SetClip(plot)
            For Each s In own
                ' ChartType is never read and every series is drawn as a polyline. The real chart
                ' draws each series by its type, Column by default.
                If s.Points.Items.Count < 2 Then Continue For
                Using p As New Pen(If(s.Color.IsEmpty, Color.Black, s.Color), s.BorderWidth)
                    g.DrawLines(p, s.Points.Items.Select(Function(pt) New PointF(toX(pt.X), toY(pt.Y))).ToArray())
                End Using
            Next
            g.Clip = clip
        End Sub

        ''' <summary>The axis' Minimum and Maximum, or where they are not set, those of the values.</summary>
        Private Shared Sub Range(axis As Axis, values As IEnumerable(Of Double), ByRef lo As Double, ByRef hi As Double)
            lo = If(values.Any(), values.Min(), 0)
            hi = If(values.Any(), values.Max(), 1)
            If axis.IsStartedFromZero Then lo = Math.Min(lo, 0)
            If Not Double.IsNaN(axis.Minimum) Then lo = axis.Minimum
            If Not Double.IsNaN(axis.Maximum) Then hi = axis.Maximum
            If hi <= lo Then hi = lo + 1
        End Sub

        ''' <summary>1, 2 or 5 times a power of ten, giving about five grid lines over the range.</summary>
        Private Shared Function GridStep(range As Double) As Double
            Dim raw = range / 5
            Dim mag = Math.Pow(10, Math.Floor(Math.Log10(raw)))
            For Each m In {1, 2, 5}
                If raw <= m * mag Then Return m * mag
            Next
            Return 10 * mag
        End Function

        Private Shared Function Label(v As Double) As String
            Return Math.Round(v, 6).ToString()
        End Function
    End Class

    Public MustInherit Class NamedElement
        Public Property Name As String = ""
    End Class

    Public Class ChartArea
        Inherits NamedElement
        Public Property BackColor As Color
        Public ReadOnly Property AxisX As New Axis
        Public ReadOnly Property AxisY As New Axis
    End Class

    Public Class Axis
        Public ReadOnly Property MajorGrid As New Grid
        Public ReadOnly Property LabelStyle As New LabelStyle
        Public Property Title As String = ""
        Public Property TitleFont As Font
        Public Property IsStartedFromZero As Boolean = True
        Public Property Minimum As Double = Double.NaN
        Public Property Maximum As Double = Double.NaN
    End Class

    Public Class Grid
        Public Property LineColor As Color = Color.Black
    End Class

    Public Class LabelStyle
        Public Property Font As Font
    End Class

    Public Class Series
        Inherits NamedElement
        Public Property ChartArea As String = ""
        Public Property ChartType As SeriesChartType
        Public Property Color As Color
        Public Property BorderWidth As Integer = 1
        Public ReadOnly Property Points As New DataPointCollection(Me)
        Friend Owner As Chart
    End Class

    Public Class DataPointCollection
        Private ReadOnly _series As Series
        Friend ReadOnly Items As New List(Of PointD)

        Friend Sub New(series As Series)
            _series = series
        End Sub

        ''' <summary>
        ''' Returns nothing, while the real DataPointCollection.AddXY returns the index of the added
        ''' point.
        ''' </summary>
        Public Sub AddXY(x As Double, y As Double)
            Items.Add(New PointD With {.X = x, .Y = y})
            _series.Owner?.Invalidate()
        End Sub

        Public Sub Clear()
            Items.Clear()
            _series.Owner?.Invalidate()
        End Sub
    End Class

    Friend Structure PointD
        Public X As Double
        Public Y As Double
    End Structure

    ''' <summary>Chart areas or series, found by name.</summary>
    Public Class NamedCollection(Of T As NamedElement)
        Protected ReadOnly Chart As Chart
        Friend ReadOnly Items As New List(Of T)

        Friend Sub New(chart As Chart)
            Me.Chart = chart
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return Items.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(name As String) As T
            Get
                Return Items(IndexOf(name))
            End Get
        End Property

        Public Function IndexOf(name As String) As Integer
            Return Items.FindIndex(Function(x) x.Name = name)
        End Function

        Public Sub Add(item As T)
            Items.Add(item)
            Chart.Invalidate()
        End Sub
    End Class

    Public Class SeriesCollection
        Inherits NamedCollection(Of Series)

        Friend Sub New(chart As Chart)
            MyBase.New(chart)
        End Sub

        Public Overloads Sub Add(item As Series)
            item.Owner = Chart
            MyBase.Add(item)
        End Sub

        Public Overloads Function Add(name As String) As Series
            Dim s As New Series With {.Name = name}
            Add(s)
            Return s
        End Function
    End Class

End Namespace
