Imports System.Drawing

''' <summary>
''' Represents a mirrored version of an entity 
''' </summary>
Public Class MirrorEntity
    Inherits Entity

    ''' <summary>
    ''' Gets or sets the original entity that is being mirrored
    ''' </summary>
    Public Property OriginalEntity As Entity

    ''' <summary>
    ''' Gets or sets the mirrored entity
    ''' </summary>
    Public Property MirroredEntity As Entity

    ''' <summary>
    ''' Gets or sets the mirror line start point
    ''' </summary>
    Public Property MirrorLineStart As PointF

    ''' <summary>
    ''' Gets or sets the mirror line end point
    ''' </summary>
    Public Property MirrorLineEnd As PointF

    ''' <summary>
    ''' Creates a new instance of the MirrorEntity
    ''' </summary>
    ''' <param name="originalEntity">The original entity</param>
    ''' <param name="mirroredEntity">The mirrored entity</param>
    ''' <param name="mirrorLineStart">The mirror line start point</param>
    ''' <param name="mirrorLineEnd">The mirror line end point</param>
    Public Sub New(originalEntity As Entity, mirroredEntity As Entity, mirrorLineStart As PointF, mirrorLineEnd As PointF)
        Me.OriginalEntity = originalEntity
        Me.MirroredEntity = mirroredEntity
        ' The mirror line is only stored; no method here rebuilds MirroredEntity from it, so
        ' changing these points does not move the drawn copy.
        Me.MirrorLineStart = mirrorLineStart
        Me.MirrorLineEnd = mirrorLineEnd

        ' Copy properties from original entity
        Me.Layer = originalEntity.Layer
        ' The style is read once at construction, so later changes on the original are not
        ' picked up.
        Me.Color = originalEntity.Color
        Me.LineType = originalEntity.LineType
        Me.LineWeight = originalEntity.LineWeight
    End Sub

    ''' <summary>
    ''' Draws the mirrored entity
    ''' </summary>
    ''' <param name="g">The graphics context</param>
    ''' <param name="layerManager">The layer manager</param>
    Public Overrides Sub Draw(g As Graphics, layerManager As LayerManager)
        ' Drawing is delegated. This entity's own Color, LineType and LineWeight are not
        ' passed on here.
        If MirroredEntity IsNot Nothing Then
            ' Draw the mirrored entity
            MirroredEntity.Draw(g, layerManager)
        End If
    End Sub

    ''' <summary>
    ''' Creates a copy of the mirror entity
    ''' </summary>
    ''' <returns>A copy of the mirror entity</returns>
    Public Overrides Function Clone() As Entity
        ' OriginalEntity must not be Nothing here, since it is cloned unconditionally. The
        ' copy takes its style from the cloned original, not from this instance.
        Return New MirrorEntity(
            DirectCast(OriginalEntity.Clone(), Entity),
            If(MirroredEntity IsNot Nothing, DirectCast(MirroredEntity.Clone(), Entity), Nothing),
            MirrorLineStart,
            MirrorLineEnd
        )
    End Function

    ''' <summary>
    ''' Gets the bounding box of the entity
    ''' </summary>
    ''' <returns>The bounding box</returns>
    Public Overrides Function GetBoundingBox() As RectangleF
        If MirroredEntity IsNot Nothing Then
            Return MirroredEntity.GetBoundingBox()
        End If

        ' With no mirrored copy, this returns a zero-size rectangle at the origin.
        Return RectangleF.Empty
    End Function

    ''' <summary>
    ''' Checks if a point is on the entity
    ''' </summary>
    ''' <param name="point">The point to check</param>
    ''' <param name="tolerance">The tolerance for selection</param>
    ''' <returns>True if point is on entity, False otherwise</returns>
    Public Overrides Function IsPointOnEntity(point As PointF, tolerance As Single) As Boolean
        If MirroredEntity IsNot Nothing Then
            Return MirroredEntity.IsPointOnEntity(point, tolerance)
        End If

        ' Without a mirrored copy, the entity can never be hit.
        Return False
    End Function

    ''' <summary>
    ''' Gets the snap points for this entity
    ''' </summary>
    ''' <returns>A list of snap points</returns>
    Public Overrides Function GetSnapPoints() As List(Of PointF)
        If MirroredEntity IsNot Nothing Then
            Return MirroredEntity.GetSnapPoints()
        End If

        ' Returns a new empty list rather than Nothing, so callers can iterate it without
        ' checking.
        Return New List(Of PointF)()
    End Function
End Class
