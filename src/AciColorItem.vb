''' <summary>
''' Pairs an ACI color number with its name, and shows the pair as text such as a list entry would.
''' </summary>
Public Class AciColorItem
    Public Property Index As Integer     ' ACI Color Number (0-255)
    Public Property Name As String    ' Color Name

    Public Sub New(index As Integer, name As String)
        Me.Index = index
        Me.Name = name
    End Sub

    Public Overrides Function ToString() As String
        ' For example, name "Red" with index 1 gives "Red (1)".
        Return $"{Name} ({Index})"
    End Function

End Class
