' Samples managed memory, GC collection counts, process memory and host-supplied editor counters
' on each timer tick. It keeps the newest samples in a rolling list and redraws a line chart and a
' fixed-row stats list from that list. The host assigns the optional counter providers, and a
' missing provider reads as 0. The stats rows are built once in the constructor, and UpdateStats
' addresses them by position, so the two row orders must stay in step. Buttons force a collection,
' export the list to CSV or clear it, and a user close only hides the form while the timer keeps
' sampling.
Imports System.Globalization
Imports System.IO
Imports System.Windows.Forms.DataVisualization.Charting

''' <summary>
''' Bellek İzleyici.
''' Canlı RAM grafiği + stat-tabloları. Dev dosyalarda memory leak ayıklamak için.
''' </summary>
Public Class MemoryMonitorForm
    Inherits Form

    ''' <summary>
    ''' Each provider is invoked on every tick, and the result is only read, never cached.
    ''' </summary>
    Public Property GetEntityCount As Func(Of Integer)
    Public Property GetUndoCount As Func(Of Integer)
    Public Property GetRedoCount As Func(Of Integer)
    Public Property GetHandleCount As Func(Of Integer)

    ''' <summary>
    ''' Caps the rolling list, so the chart never holds more points than this.
    ''' </summary>
    Private Const MAX_SAMPLES As Integer = 120  ' 500ms × 120 = 60 saniye
    Private _samples As New List(Of Sample)

    ''' <summary>
    ''' One snapshot, where each MB value is bytes divided by 1024 twice, so 52,428,800 bytes gives
    ''' 50.0.
    ''' </summary>
    Public Class Sample
        Public Property Timestamp As DateTime
        Public Property TotalMB As Double
        Public Property EntityCount As Integer
        Public Property UndoCount As Integer
        Public Property RedoCount As Integer
        Public Property HandleCount As Integer
        Public Property Gen0 As Integer
        Public Property Gen1 As Integer
        Public Property Gen2 As Integer
        Public Property WorkingSetMB As Double
        Public Property PrivateMB As Double
    End Class

    Public Sub New()
        InitializeComponent()
        SetupChart()
        SetupStatsRows()
        AddHandler Timer1.Tick, AddressOf OnTick
        AddHandler BtnGC.Click, AddressOf OnGC
        AddHandler BtnExport.Click, AddressOf OnExport
        AddHandler BtnReset.Click, AddressOf OnReset
    End Sub

    Protected Overrides Sub OnShown(e As EventArgs)
        MyBase.OnShown(e)
        ' Sampling begins on first display rather than at construction, and the Enabled check
        ' leaves a running timer untouched.
        If Timer1 IsNot Nothing AndAlso Not Timer1.Enabled Then Timer1.Start()
    End Sub

    Private Sub SetupChart()
        ' Indexing the area by name throws if the designer did not create one called
        ' "ChartAreaMain".
        Dim area = ChartRAM.ChartAreas("ChartAreaMain")
        area.AxisX.MajorGrid.LineColor = Color.FromArgb(230, 230, 230)
        area.AxisY.MajorGrid.LineColor = Color.FromArgb(230, 230, 230)
        area.AxisX.LabelStyle.Font = New Font("Segoe UI", 7.0!)
        area.AxisY.LabelStyle.Font = New Font("Segoe UI", 7.0!)
        area.AxisX.Title = "Örnek (× 500ms)"
        area.AxisY.Title = "RAM (MB)"
        area.AxisX.TitleFont = New Font("Segoe UI", 8.0!, FontStyle.Bold)
        area.AxisY.TitleFont = New Font("Segoe UI", 8.0!, FontStyle.Bold)
        area.AxisY.IsStartedFromZero = True
    End Sub

    Private Sub SetupStatsRows()
        LstStats.Items.Clear()
        AddStatRow("Toplam Entity")
        AddStatRow("Undo Stack")
        AddStatRow("Redo Stack")
        AddStatRow("DXF Handle")
        AddStatRow("─ GC Gen0")
        AddStatRow("─ GC Gen1")
        AddStatRow("─ GC Gen2")
        AddStatRow("Managed RAM (MB)")
        AddStatRow("Working Set (MB)")
        AddStatRow("Private Memory (MB)")
    End Sub

    Private Sub AddStatRow(name As String)
        ' Each row has a label, a value column showing a dash until the first tick, and a status
        ' column left empty until a status is assigned.
        Dim item As New ListViewItem(name)
        item.SubItems.Add("—")
        item.SubItems.Add("")
        LstStats.Items.Add(item)
    End Sub

    ''' <summary>Her 500ms çağrılır. Canlı sample yakalar, chart + tabloyu günceller.</summary>
    Private Sub OnTick(sender As Object, e As EventArgs)
        ' Errors are shown in the status label instead of escaping the tick handler, so the timer
        ' keeps firing.
        Try
            CollectSample()
        Catch ex As Exception
            LblStatus.Text = "Hata: " & ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' GetTotalMemory(False) does not force a collection, so TotalMB includes garbage that has not
    ''' yet been reclaimed.
    ''' </summary>
    Private Sub CollectSample()
        Dim s As New Sample
        s.Timestamp = DateTime.Now

        ' Canlı GC metrikleri
        s.TotalMB = GC.GetTotalMemory(False) / 1024 / 1024
        ' These are cumulative counts since process start, not counts per tick.
        s.Gen0 = GC.CollectionCount(0)
        s.Gen1 = GC.CollectionCount(1)
        s.Gen2 = GC.CollectionCount(2)

        ' CAD metriklerini provider'lardan çek
        Try
            ' All four providers share one Try, so if one throws, it and the providers after it
            ' stay 0 for this sample while earlier results are kept.
            s.EntityCount = If(GetEntityCount IsNot Nothing, GetEntityCount.Invoke(), 0)
            s.UndoCount = If(GetUndoCount IsNot Nothing, GetUndoCount.Invoke(), 0)
            s.RedoCount = If(GetRedoCount IsNot Nothing, GetRedoCount.Invoke(), 0)
            s.HandleCount = If(GetHandleCount IsNot Nothing, GetHandleCount.Invoke(), 0)
        Catch
            ' Provider hazır değil — varsayılan 0
        End Try

        ' Process memory
        Try
            ' If reading process memory fails, both values are silently left at 0.
            Dim proc = Process.GetCurrentProcess()
            s.WorkingSetMB = proc.WorkingSet64 / 1024 / 1024
            s.PrivateMB = proc.PrivateMemorySize64 / 1024 / 1024
        Catch
        End Try

        _samples.Add(s)
        ' When the 121st sample arrives, index 0 is dropped, so the list holds the newest 120 in
        ' time order.
        If _samples.Count > MAX_SAMPLES Then
            _samples.RemoveAt(0)
        End If

        UpdateChart()
        UpdateStats(s)
    End Sub

    Private Sub UpdateChart()
        If ChartRAM Is Nothing OrElse ChartRAM.ChartAreas.Count = 0 Then Return

        ' The series is created if it is missing and is rebuilt from scratch on each call.
        Dim ser As Series = Nothing
        If ChartRAM.Series.IndexOf("SeriesRAM") >= 0 Then
            ser = ChartRAM.Series("SeriesRAM")
        Else
            ser = ChartRAM.Series.Add("SeriesRAM")
            ser.ChartType = SeriesChartType.Line
        End If
        ser.Points.Clear()

        ' Y-axis scale — max RAM × 1.2
        Dim area = ChartRAM.ChartAreas("ChartAreaMain")
        ' The axis uses a 10 MB floor and then adds 20% headroom rounded up. For example, a peak
        ' of 83.4 gives 100.08 and then 101, and all-small values give 12.
        Dim maxMB As Double = 10
        For Each s In _samples
            If s.TotalMB > maxMB Then maxMB = s.TotalMB
        Next
        area.AxisY.Maximum = Math.Ceiling(maxMB * 1.2)
        area.AxisX.Minimum = 0
        ' At least 10 X slots are shown. X values are list positions, not times, so once the list
        ' is full the whole line shifts left on each tick.
        area.AxisX.Maximum = Math.Max(10, _samples.Count)

        For i As Integer = 0 To _samples.Count - 1
            ser.Points.AddXY(i, _samples(i).TotalMB)
        Next

        ' Son durum renk tonu — RAM yüksekse kırmızıya çalar
        If _samples.Count > 0 Then
            ' Only the latest managed value picks the colour. For example, 250 gives orange and
            ' 600 gives red.
            Dim lastMB = _samples(_samples.Count - 1).TotalMB
            If lastMB > 500 Then
                ser.Color = Color.Red
            ElseIf lastMB > 200 Then
                ser.Color = Color.Orange
            Else
                ser.Color = Color.FromArgb(0, 120, 215)
            End If
        End If
    End Sub

    Private Sub UpdateStats(s As Sample)
        ' These indexes follow the row order in SetupStatsRows. Only the undo row and the three
        ' memory rows receive a status.
        SetStat(0, s.EntityCount.ToString("N0"), Nothing)
        SetStat(1, s.UndoCount.ToString("N0"), StatusForUndo(s.UndoCount))
        SetStat(2, s.RedoCount.ToString("N0"), Nothing)
        SetStat(3, s.HandleCount.ToString("N0"), Nothing)
        SetStat(4, s.Gen0.ToString("N0"), Nothing)
        SetStat(5, s.Gen1.ToString("N0"), Nothing)
        SetStat(6, s.Gen2.ToString("N0"), Nothing)
        SetStat(7, s.TotalMB.ToString("F1"), StatusForRAM(s.TotalMB))
        SetStat(8, s.WorkingSetMB.ToString("F1"), StatusForRAM(s.WorkingSetMB))
        SetStat(9, s.PrivateMB.ToString("F1"), StatusForRAM(s.PrivateMB))

        LblStatus.Text = $"Son ölçüm: {s.Timestamp:HH:mm:ss} | " &
                         $"Toplam örnek: {_samples.Count}"
    End Sub

    ''' <summary>
    ''' The comparisons are strict, so exactly 500 MB gives ORTA and 500.1 gives YÜKSEK.
    ''' </summary>
    Private Function StatusForRAM(mb As Double) As String
        If mb > 1000 Then Return "🔴 KRİTİK"
        If mb > 500 Then Return "🟠 YÜKSEK"
        If mb > 200 Then Return "🟡 ORTA"
        Return "🟢 İYİ"
    End Function

    ''' <summary>
    ''' The comparisons are inclusive, so 24 gives YAKIN and 40 gives DOLU.
    ''' </summary>
    Private Function StatusForUndo(count As Integer) As String
        If count >= 40 Then Return "🔴 DOLU"
        If count >= 24 Then Return "🟠 YAKIN"
        Return "🟢 OK"
    End Function

    Private Sub SetStat(idx As Integer, value As String, status As String)
        ' Out-of-range indexes and rows with fewer than three columns are ignored, and a Nothing
        ' status keeps the previous status text.
        If idx >= LstStats.Items.Count Then Return
        With LstStats.Items(idx)
            If .SubItems.Count >= 3 Then
                .SubItems(1).Text = value
                If status IsNot Nothing Then .SubItems(2).Text = status
            End If
        End With
    End Sub

    Private Sub OnGC(sender As Object, e As EventArgs)
        LblStatus.Text = "GC çalışıyor..."
        ' Pumps messages so the label repaints before the blocking collection starts.
        Application.DoEvents()
        Dim preMB As Double = GC.GetTotalMemory(False) / 1024 / 1024
        ' The second Collect reclaims objects released by finalizers that ran during the wait.
        ' GetTotalMemory(True) may then collect again before it reads.
        GC.Collect()
        GC.WaitForPendingFinalizers()
        GC.Collect()
        Dim postMB As Double = GC.GetTotalMemory(True) / 1024 / 1024
        LblStatus.Text = $"GC tamamlandı: {preMB:F1} MB → {postMB:F1} MB " &
                         $"(kazanç: {(preMB - postMB):F1} MB)"
    End Sub

    Private Sub OnExport(sender As Object, e As EventArgs)
        If _samples.Count = 0 Then
            LblStatus.Text = "Export edilecek veri yok"
            Return
        End If

        Using dlg As New SaveFileDialog()
            dlg.Filter = "CSV (*.csv)|*.csv"
            dlg.FileName = $"welveZa_memory_{DateTime.Now:yyyyMMdd_HHmmss}.csv"
            ' If the dialog is cancelled, nothing is written.
            If dlg.ShowDialog(Me) <> DialogResult.OK Then Return

            ' Any existing file is overwritten.
            Using sw As New StreamWriter(dlg.FileName, False, System.Text.Encoding.UTF8)
                sw.WriteLine("Timestamp,Managed_MB,WorkingSet_MB,Private_MB,Entities,Undo,Redo,Handles,GC0,GC1,GC2")
                For Each s In _samples
                    ' Decimals use the invariant culture so their separator is a period and cannot
                    ' clash with the comma delimiter. Integers are written without group
                    ' separators.
                    sw.WriteLine($"{s.Timestamp:yyyy-MM-dd HH:mm:ss.fff}," &
                                 $"{s.TotalMB.ToString("F2", CultureInfo.InvariantCulture)},{s.WorkingSetMB.ToString("F2", CultureInfo.InvariantCulture)},{s.PrivateMB.ToString("F2", CultureInfo.InvariantCulture)}," &
                                 $"{s.EntityCount},{s.UndoCount},{s.RedoCount},{s.HandleCount}," &
                                 $"{s.Gen0},{s.Gen1},{s.Gen2}")
                Next
            End Using
            LblStatus.Text = $"Export tamamlandı: {_samples.Count} satır"
        End Using
    End Sub

    Private Sub OnReset(sender As Object, e As EventArgs)
        ' The stats rows keep their last values until the next tick, and the GC counts are not
        ' reset because they come from the runtime.
        _samples.Clear()
        If ChartRAM.Series.IndexOf("SeriesRAM") >= 0 Then ChartRAM.Series("SeriesRAM").Points.Clear()
        LblStatus.Text = "Veriler sıfırlandı"
    End Sub

    Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
        ' A user close is cancelled and the form is hidden, so it can be shown again with its
        ' buffer intact. Any other close reason stops and disposes the timer.
        If e.CloseReason = CloseReason.UserClosing Then
            e.Cancel = True
            Hide()
        Else
            If Timer1 IsNot Nothing Then
                Timer1.Stop()
                Timer1.Dispose()
            End If
        End If
        MyBase.OnFormClosing(e)
    End Sub
End Class
