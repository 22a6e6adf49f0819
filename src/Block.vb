''' <summary>
''' Represents a BLOCK definition in a DWG file.
''' A block contains one or more entities that can be inserted multiple times using INSERT (BlockReference).
''' </summary>
Public Class Block
    ''' <summary>
    ''' Gets or sets the block name
    ''' </summary>
    Public Property Name As String

    ''' <summary>
    ''' Gets or sets the base point (insertion point in world coordinates)
    ''' </summary>
    Public Property BasePoint As PointF

    ''' <summary>
    ''' Gets or sets the entities that make up this block
    ''' </summary>
    Public Property Entities As List(Of Entity)

    ''' <summary>
    ''' Gets or sets the layer containing this block
    ''' </summary>
    Public Property Layer As String = "0"

    ''' <summary>Date when the block was first created/imported into the drawing.</summary>
    Public Property DateCreated As DateTime = DateTime.Now

    ''' <summary>
    ''' Creates a new block definition
    ''' </summary>
    Public Sub New(name As String, basePoint As PointF)
        ' The name is stored as given; nothing here checks for Nothing, empty or duplicate names.
        Me.Name = name
        ' An insertion maps its InsertionPoint onto this point, so entity offsets are
        ' InsertionPoint minus BasePoint.
        Me.BasePoint = basePoint
        ' Always starts as an empty list, so callers can add entities without a Nothing check.
        Me.Entities = New List(Of Entity)()
    End Sub
End Class
