''' <summary>
''' Holds one layer's settings, with its color as a packed ARGB integer; each layer starts visible,
''' unlocked and unfrozen.
''' </summary>
Public Class Jalmelio2dLayer
    Public Property Name As String
    Public Property ColorArgb As Integer
    Public Property LineWeight As Single
    Public Property LineType As String
    Public Property IsVisible As Boolean = True
    Public Property IsLocked As Boolean = False
    Public Property IsFrozen As Boolean = False
End Class
