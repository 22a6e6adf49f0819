''' <summary>
''' Undirected graph whose nodes are points rounded to four decimals. Stored neighbours keep full
''' precision.
''' </summary>
Public Class Graph
    ' Graf yapısını oluşturmak için bir Adjacency List kullanıyoruz.
    ' Her düğüm bir PointF, komşuları ise bir liste olacak.
    Private adjacencyList As New Dictionary(Of String, List(Of PointF))

    Public Sub AddEdge(p1 As PointF, p2 As PointF)
        ' Edges shorter than 0.1 are dropped, which also keeps a point from linking to itself.
        If CalculateDistance(p1, p2) < 0.1 Then Return

        ' Her bir noktayı benzersiz bir anahtar (key) olarak kullanıyoruz.
        ' X ve Y değerlerini birleştirerek string bir anahtar oluşturabiliriz.
        Dim key1 As String = GetPointKey(p1)
        ' Points that round alike share a node. For example, (1.00001, 2) and (1.00004, 2) both
        ' become "1.0000,2.0000".
        Dim key2 As String = GetPointKey(p2)

        ' Eğer nokta listede yoksa, yeni bir liste oluştur.
        If Not adjacencyList.ContainsKey(key1) Then adjacencyList(key1) = New List(Of PointF)
        If Not adjacencyList.ContainsKey(key2) Then adjacencyList(key2) = New List(Of PointF)

        Dim comparer As New PointFEqualityComparer
        ' İki noktayı birbirinin komşusu olarak ekle.
        If Not adjacencyList(key1).Any(Function(p) comparer.Equals(p, p2)) Then
            adjacencyList(key1).Add(p2)
        End If
        If Not adjacencyList(key2).Any(Function(p) comparer.Equals(p, p1)) Then
            adjacencyList(key2).Add(p1)
        End If
    End Sub

    Public Function GetNeighbors(node As PointF) As List(Of PointF)
        Dim key As String = GetPointKey(node)
        If adjacencyList.ContainsKey(key) Then
            ' This is the stored list itself, so changing it changes the graph.
            Return adjacencyList(key)
        End If
        Return New List(Of PointF)
    End Function

    Public Function FindClosestNode(point As PointF) As PointF
        ' With no nodes, the query point itself is returned.
        If adjacencyList.Count = 0 Then Return point

        Dim closestNode As PointF = point
        Dim minDistance As Single = Single.MaxValue

        ' Tüm düğümleri tara ve en yakın olanı bul
        For Each key In adjacencyList.Keys
            ' The result is the rounded key value, not the coordinates originally added. Each call
            ' scans every node.
            Dim node As PointF = ParsePointKey(key)
            Dim dist As Single = CalculateDistance(point, node)

            ' Strict comparison means a tie keeps the node seen first.
            If dist < minDistance Then
                minDistance = dist
                closestNode = node
            End If
        Next

        Return closestNode
    End Function

    Public ReadOnly Property NodeCount As Integer
        Get
            Return adjacencyList.Count
        End Get
    End Property

    ' PointF'i bir string anahtara dönüştüren yardımcı fonksiyon
    Private Shared Function GetPointKey(point As PointF) As String
        ' Invariant culture keeps "." as the decimal mark, so splitting on "," always yields
        ' exactly X and Y.
        Return String.Format(Globalization.CultureInfo.InvariantCulture, "{0:F4},{1:F4}", point.X, point.Y) ' Kayan nokta hassasiyeti için 4 basamak
    End Function

    ' String anahtarı tekrar PointF'e dönüştüren yardımcı fonksiyon
    Private Shared Function ParsePointKey(key As String) As PointF
        Dim parts = key.Split(","c)
        Return New PointF(Single.Parse(parts(0), Globalization.CultureInfo.InvariantCulture), Single.Parse(parts(1), Globalization.CultureInfo.InvariantCulture))
    End Function

    Private Shared Function CalculateDistance(p1 As PointF, p2 As PointF) As Single
        Dim dx = p2.X - p1.X
        Dim dy = p2.Y - p1.Y
        Return CSng(Math.Sqrt(dx * dx + dy * dy))
    End Function
End Class
