''' <summary>
''' Holds one drawing layer's name, color, line type and weight, plus visibility, frozen and locked
''' flags, and derives from those flags whether the layer can be shown or edited.
''' </summary>
Public Class Layer
    Public Property Name As String
    Public Property Color As Drawing.Color
    Public Property LineType As String
    Public Property LineWeight As Single


    ''' <summary>
    ''' New layers start visible, unfrozen and unlocked; Reset returns the flags to these values.
    ''' </summary>
    Public Property LayerVisible As Boolean = True
    Public Property Frozen As Boolean = False
    Public Property Locked As Boolean = False


    Public Sub New(ByVal name As String, ByVal color As Drawing.Color, ByVal lineWeight As Single, ByVal lineType As String)
        Me.Name = name
        Me.Color = color
        Me.LineWeight = lineWeight
        Me.LineType = lineType
    End Sub


    Public Sub SetColor(newColor As Drawing.Color)
        Me.Color = newColor
    End Sub


    Public Sub SetLineType(newLineType As String)
        Me.LineType = newLineType
    End Sub

    Public Sub SetLineWeight(newLineWeight As Single)
        Me.LineWeight = newLineWeight
    End Sub


    ''' <summary>
    ''' Only the three state flags are reset; name, color, line type and weight stay as they are.
    ''' </summary>
    Public Sub Reset()
        Me.LayerVisible = True
        Me.Frozen = False
        Me.Locked = False
    End Sub


    ''' <summary>
    ''' Appends the active states in brackets after the name. For example, a hidden, locked layer
    ''' named "A" gives "A [Gizli, Kilitli]"; with no active state, the result is just the name.
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim statusInfo As New List(Of String)
        If Not LayerVisible Then
            statusInfo.Add("Gizli")
        End If
        If Frozen Then statusInfo.Add("Dondurulmuş")
        If Locked Then statusInfo.Add("Kilitli")

        Dim statusStr As String = If(statusInfo.Count > 0, " [" & String.Join(", ", statusInfo) & "]", "")

        Return String.Format("{0}{1}", Name, statusStr)
    End Function


    ''' <summary>
    ''' Locked layers still count as available; only hidden or frozen ones do not.
    ''' </summary>
    Public ReadOnly Property IsAvailable As Boolean
        Get
            Return LayerVisible AndAlso Not Frozen
        End Get
    End Property


    ''' <summary>
    ''' Editable additionally requires the layer to be unlocked.
    ''' </summary>
    Public ReadOnly Property IsEditable As Boolean
        Get
            Return LayerVisible AndAlso Not Frozen AndAlso Not Locked
        End Get
    End Property

End Class
