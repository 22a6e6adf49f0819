' Groups child entities into one entity and passes each operation on to the children. Bounds are
' merged into one box, drawing skips null or hidden children, and snap points from all children
' are joined into one list. A hit test succeeds on the first child that matches, and cloning
' copies every child through the child's own Clone.
Imports System.Drawing

Public Class CompositeEntity
    Inherits Entity
    Public Property Entities As List(Of Entity)

    Public Sub New()
        Entities = New List(Of Entity)()
    End Sub
    Public Sub New(entities As List(Of Entity))
        Me.New()  ' Önce default constructor'ı çağır
        ' Only the list is copied, not its items. Later adding or removing items in the caller's
        ' list does not change the composite, but the child objects are still shared with the
        ' caller.
        Me.Entities = New List(Of Entity)(entities)  ' Sonra kopyala
    End Sub

    ''' <summary>
    ''' Tüm alt öğelerin sınırlayıcı kutusunu döndürür
    ''' </summary>
    Public Overrides Function GetBoundingBox() As RectangleF
        ' Without this early return, an empty composite would build an inside-out box from the
        ' MaxValue/MinValue starting values.
        If Entities.Count = 0 Then Return RectangleF.Empty

        Dim minX As Single = Single.MaxValue
        Dim minY As Single = Single.MaxValue
        Dim maxX As Single = Single.MinValue
        Dim maxY As Single = Single.MinValue

        For Each child In Entities
            Dim bounds = child.GetBoundingBox()
            minX = Math.Min(minX, bounds.Left)
            minY = Math.Min(minY, bounds.Top)
            maxX = Math.Max(maxX, bounds.Right)
            maxY = Math.Max(maxY, bounds.Bottom)
        Next

        ' For example, children at (0,0,10,5) and (20,-5,5,5) give minX 0, minY -5, maxX 25 and
        ' maxY 5, so the result is (0,-5,25,10).
        Return New RectangleF(minX, minY, maxX - minX, maxY - minY)
    End Function

    ''' <summary>
    ''' Tüm alt öğeleri çizer
    ''' </summary>
    Public Overrides Sub Draw(g As Graphics, layerManager As LayerManager)
        For Each child In Entities
            If child IsNot Nothing AndAlso child.IsVisible Then
                child.Draw(g, layerManager)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Tüm alt öğelerin snap noktalarını döndürür
    ''' </summary>
    Public Overrides Function GetSnapPoints() As List(Of PointF)
        Dim allPoints As New List(Of PointF)
        For Each child In Entities
            allPoints.AddRange(child.GetSnapPoints())
        Next
        Return allPoints
    End Function

    ''' <summary>
    ''' Derin kopya oluşturur
    ''' </summary>
    Public Overrides Function Clone() As Entity
        Dim clonedEntities As New List(Of Entity)
        For Each child In Entities
            clonedEntities.Add(child.Clone())
        Next
        ' The list of cloned children goes through the copying constructor. Entity-level
        ' properties are copied afterwards, because that constructor sets none of them.
        Dim cloned As New CompositeEntity(clonedEntities)
        ' Entity özelliklerini kopyala
        cloned.Layer = Me.Layer
        cloned.Color = Me.Color
        cloned.LineType = Me.LineType
        cloned.LineWeight = Me.LineWeight
        cloned.IsSelected = Me.IsSelected
        Return cloned
    End Function

    ''' <summary>
    ''' Verilen nokta, composite'un herhangi bir alt öğesi üzerindeyse True döndürür
    ''' </summary>
    Public Overrides Function IsPointOnEntity(point As PointF, tolerance As Single) As Boolean
        For Each child In Entities
            ' The loop stops at the first child that reports a hit, so children later in the list
            ' are not tested.
            If child.IsPointOnEntity(point, tolerance) Then
                Return True
            End If
        Next
        Return False
    End Function

End Class
