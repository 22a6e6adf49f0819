''' <summary>
''' Extend komutu için kullanılan özel entity.
''' Uzatılmış nesneyi saklar.
''' </summary>
Public Class ExtendEntity
    Inherits Entity
    ''' <summary>
    ''' Clone calls Clone on OriginalEntity and BoundaryEntity without a check, so both must be set;
    ''' ExtendedEntity alone may be Nothing.
    ''' </summary>
    Public Property OriginalEntity As Entity
    Public Property ExtendedEntity As Entity
    Public Property BoundaryEntity As Entity
    Public Property ExtensionPoint As PointF

    Public Sub New(originalEntity As Entity, extendedEntity As Entity, boundaryEntity As Entity, extensionPoint As PointF)
        MyBase.New()
        Me.OriginalEntity = originalEntity
        Me.ExtendedEntity = extendedEntity
        Me.BoundaryEntity = boundaryEntity
        Me.ExtensionPoint = extensionPoint
        ' The style is copied from the original at construction, so originalEntity must not be
        ' Nothing.
        Me.Layer = originalEntity.Layer
        Me.Color = originalEntity.Color
        Me.LineType = originalEntity.LineType
        Me.LineWeight = originalEntity.LineWeight
    End Sub

    Public Overrides Sub Draw(g As Graphics, layerManager As LayerManager)
        ' Özel çizim gerekmez, uzatılmış entity çizilecek
        If ExtendedEntity IsNot Nothing Then ExtendedEntity.Draw(g, layerManager) Else OriginalEntity.Draw(g, layerManager)

    End Sub

    Public Overrides Function Clone() As Entity
        ' Each contained entity is deep-copied through its own Clone, and ExtensionPoint is copied
        ' by value.
        Dim copy As New ExtendEntity(OriginalEntity.Clone(), If(ExtendedEntity IsNot Nothing, ExtendedEntity.Clone(), Nothing), BoundaryEntity.Clone(), ExtensionPoint)
        ' The constructor takes its style from the cloned original, so this copy's own current
        ' style is reapplied afterwards to override it.
        copy.Layer = Me.Layer
        copy.Color = Me.Color
        copy.LineType = Me.LineType
        copy.LineWeight = Me.LineWeight
        Return copy
    End Function

    Public Overrides Function GetBoundingBox() As RectangleF
        If ExtendedEntity IsNot Nothing Then Return ExtendedEntity.GetBoundingBox()
        Return OriginalEntity.GetBoundingBox()
    End Function

    Public Overrides Function IsPointOnEntity(point As PointF, tolerance As Single) As Boolean
        If ExtendedEntity IsNot Nothing Then Return ExtendedEntity.IsPointOnEntity(point, tolerance)
        Return OriginalEntity.IsPointOnEntity(point, tolerance)
    End Function

    Public Overrides Function GetSnapPoints() As List(Of PointF)
        If ExtendedEntity IsNot Nothing Then Return ExtendedEntity.GetSnapPoints()

        Return OriginalEntity.GetSnapPoints()
    End Function
End Class
