''' <summary>
''' Uniform grid over the entities' cached bounding boxes. Queries return each entity once, in
''' the order of the list given to Rebuild (draw order), so the caller's "last one wins" holds.
''' </summary>
Public Class SpatialGrid

    ''' <summary>
    ''' A box spanning more cells than this goes to _large instead. With the fallback size 5, a
    ''' 400×400 box spans 81×81 = 6561 cells and lands there.
    ''' </summary>
    Private Const MaxCellsPerEntity As Integer = 4096

    Private ReadOnly _cellSize As Single
    ''' <summary>
    ''' Each cell key from CellKey maps to the indexes of the entities whose box overlaps that cell.
    ''' The indexes are in ascending order because Rebuild adds them as i grows.
    ''' </summary>
    Private ReadOnly _cells As New Dictionary(Of Long, List(Of Integer))
    ' Entities too large for the cell table are checked on every query.
    Private ReadOnly _large As New List(Of Integer)
    Private _entities As New List(Of Entity)
    Private _boxes As New List(Of RectangleF)

    Public Sub New(cellSize As Single)
        ' Zero, negative or NaN sizes fall back to 5, since any comparison with NaN is false.
        _cellSize = If(cellSize > 0.0F, cellSize, 5.0F)
    End Sub

    Public Sub Rebuild(entities As List(Of Entity))
        _cells.Clear()
        _large.Clear()
        _entities = New List(Of Entity)(entities)
        _boxes = New List(Of RectangleF)(_entities.Count)
        For i = 0 To _entities.Count - 1
            Dim box As RectangleF = If(_entities(i) Is Nothing, RectangleF.Empty, _entities(i).GetCachedBoundingBox())
            _boxes.Add(box)
            ' Null entities and boxes with a NaN position or infinite size still take a slot in
            ' _boxes so indexes stay aligned. They are put in no cell and not in _large, so no
            ' query returns them.
            If _entities(i) Is Nothing OrElse Single.IsNaN(box.X) OrElse Single.IsNaN(box.Y) OrElse
               Single.IsInfinity(box.Width) OrElse Single.IsInfinity(box.Height) Then Continue For
            Dim x0 = CellIndex(box.Left), x1 = CellIndex(box.Right)
            Dim y0 = CellIndex(box.Top), y1 = CellIndex(box.Bottom)
            ' CLng keeps this product from overflowing Integer when the clamped indexes are far
            ' apart.
            If (CLng(x1) - x0 + 1) * (CLng(y1) - y0 + 1) > MaxCellsPerEntity Then
                _large.Add(i)
                Continue For
            End If
            For cx = x0 To x1
                For cy = y0 To y1
                    Dim list As List(Of Integer) = Nothing
                    Dim key = CellKey(cx, cy)
                    If Not _cells.TryGetValue(key, list) Then
                        list = New List(Of Integer)
                        _cells(key) = list
                    End If
                    list.Add(i)
                Next
            Next
        Next
    End Sub

    Public Function QueryNear(p As PointF, tol As Single) As List(Of Entity)
        Return QueryRect(New RectangleF(p.X - tol, p.Y - tol, 2 * tol, 2 * tol))
    End Function

    Public Function QueryRect(r As RectangleF) As List(Of Entity)
        Dim found As New HashSet(Of Integer)(_large)
        Dim x0 = CellIndex(r.Left), x1 = CellIndex(r.Right)
        Dim y0 = CellIndex(r.Top), y1 = CellIndex(r.Bottom)
        ' When the query spans more cells than there are filled cells, reading every stored list
        ' is cheaper than one lookup per cell.
        If (CLng(x1) - x0 + 1) * (CLng(y1) - y0 + 1) > _cells.Count Then
            ' A query wider than the table: walk the table instead of the cells.
            For Each list In _cells.Values
                found.UnionWith(list)
            Next
        Else
            For cx = x0 To x1
                For cy = y0 To y1
                    Dim list As List(Of Integer) = Nothing
                    If _cells.TryGetValue(CellKey(cx, cy), list) Then found.UnionWith(list)
                Next
            Next
        End If
        ' HashSet order is arbitrary. Touches drops the candidates whose box misses r, including
        ' any large ones, and sorting the indexes restores draw order.
        Dim indices = found.Where(Function(i) Touches(_boxes(i), r)).ToList()
        indices.Sort()
        Return indices.Select(Function(i) _entities(i)).ToList()
    End Function

    Private Shared Function Touches(box As RectangleF, r As RectangleF) As Boolean
        Return box.Left <= r.Right AndAlso box.Right >= r.Left AndAlso box.Top <= r.Bottom AndAlso box.Bottom >= r.Top
    End Function

    Private Function CellIndex(v As Single) As Integer
        ' Floor sends negatives down, so -0.1 with size 5 gives -1. Clamping to half the Integer
        ' range keeps CInt from overflowing.
        Return CInt(Math.Max(Integer.MinValue / 2, Math.Min(Integer.MaxValue / 2, Math.Floor(v / _cellSize))))
    End Function

    Private Shared Function CellKey(cx As Integer, cy As Integer) As Long
        ' cx fills the high 32 bits. Masking stops a negative cy from sign-extending over them, so
        ' (1, -1) gives &H1FFFFFFFF.
        Return (CLng(cx) << 32) Xor (CLng(cy) And &HFFFFFFFFL)
    End Function

End Class
