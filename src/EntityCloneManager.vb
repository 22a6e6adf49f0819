''' <summary>
''' EntityCloneManager — Polymorphic clone service.
'''
''' Dispatches to the Entity.Clone() override of each entity type.
'''
''' Deep copies geometry + visual properties.
''' </summary>
Public Class EntityCloneManager

    ''' <summary>
    ''' Polymorphic deep-clone. Delegates to each entity's Clone() override.
    ''' </summary>
    Public Shared Function Clone(original As Entity) As Entity
        ' A null original returns Nothing instead of throwing, so callers must check the result
        ' before using it.
        If original Is Nothing Then Return Nothing
        ' The overridable Clone call runs the concrete subclass's override at run time, so this
        ' single entry point serves every Entity type without a type check.
        Return original.Clone()
    End Function

    ' --- INDIVIDUAL CLONE METHODS ---

    Private Shared Function CloneLine(original As LineEntity) As LineEntity
        ' StartPoint and EndPoint are PointF structures, so the clone gets its own copies and
        ' moving its ends leaves the original unchanged.
        Return New LineEntity(original.StartPoint, original.EndPoint) With {
            .Layer = original.Layer,
            .Color = original.Color,
            .LineType = original.LineType,
            .LineWeight = original.LineWeight,
            .IsSelected = original.IsSelected
        }
    End Function

    Private Shared Function CloneCircle(original As CircleEntity) As CircleEntity
        ' Center and radius are passed straight to the constructor.
        Return New CircleEntity(original.CenterPoint, original.Radius) With {
            .Layer = original.Layer,
            .Color = original.Color,
            .LineType = original.LineType,
            .LineWeight = original.LineWeight,
            .IsSelected = original.IsSelected
        }
    End Function

    Private Shared Function CloneRectangle(original As RectangleEntity) As RectangleEntity
        ' WorldRect is a RectangleF structure, so passing it gives the new rectangle its own
        ' independent bounds.
        Return New RectangleEntity(original.WorldRect) With {
            .Layer = original.Layer,
            .Color = original.Color,
            .LineType = original.LineType,
            .LineWeight = original.LineWeight,
            .IsSelected = original.IsSelected
        }
    End Function

    Private Shared Function ClonePoint(original As PointEntity) As PointEntity
        Return New PointEntity(original.Position) With {
            .Layer = original.Layer,
            .Color = original.Color,
            .LineType = original.LineType,
            .LineWeight = original.LineWeight,
            .IsSelected = original.IsSelected
        }
    End Function

    Private Shared Function ClonePolyline(original As PolylineEntity) As PolylineEntity
        ' Points is wrapped in a new List, so adding or removing vertices on the clone never
        ' changes the original's list. The False argument is passed to the constructor as it
        ' stands.
        Return New PolylineEntity(New List(Of PointF)(original.Points), False) With {
            .Layer = original.Layer,
            .Color = original.Color,
            .LineType = original.LineType,
            .LineWeight = original.LineWeight,
            .IsSelected = original.IsSelected
        }
    End Function

    Private Shared Function CloneMultiline(original As MultilineEntity) As MultilineEntity
        ' Offset distance and line count come from the original, but the last argument is always
        ' the literal "Center", not a value read from the original.
        Return New MultilineEntity(New List(Of PointF)(original.Points), original.OffsetDistance, original.NumberOfLines, "Center") With {
            .Layer = original.Layer,
            .Color = original.Color,
            .LineType = original.LineType,
            .LineWeight = original.LineWeight,
            .IsSelected = original.IsSelected
        }
    End Function

    Private Shared Function CloneText(original As TextEntity) As TextEntity
        ' Besides the shared style fields, the text's font family, height, style, alignment and
        ' rotation are copied, so the clone renders at the same size and angle.
        Return New TextEntity(original.Position, original.TextString) With {
            .Layer = original.Layer,
            .Color = original.Color,
            .LineType = original.LineType,
            .LineWeight = original.LineWeight,
            .IsSelected = original.IsSelected,
            .FontFamily = original.FontFamily,
            .TextHeight = original.TextHeight,
            .FontStyle = original.FontStyle,
            .Alignment = original.Alignment,
            .Rotation = original.Rotation
        }
    End Function

    Private Shared Function CloneLinearDimension(original As LinearDimensionEntity) As LinearDimensionEntity
        ' The dimension line offset, text override and text height are copied along with the two
        ' measured points.
        Return New LinearDimensionEntity(original.StartPoint, original.EndPoint) With {
            .Layer = original.Layer,
            .Color = original.Color,
            .LineType = original.LineType,
            .LineWeight = original.LineWeight,
            .IsSelected = original.IsSelected,
            .DimensionLineOffset = original.DimensionLineOffset,
            .TextOverride = original.TextOverride,
            .TextHeight = original.TextHeight
        }
    End Function

    Private Shared Function CloneAlignedDimension(original As AlignedDimensionEntity) As AlignedDimensionEntity
        ' Copies the same field set as the linear dimension helper.
        Return New AlignedDimensionEntity(original.StartPoint, original.EndPoint) With {
            .Layer = original.Layer,
            .Color = original.Color,
            .LineType = original.LineType,
            .LineWeight = original.LineWeight,
            .IsSelected = original.IsSelected,
            .DimensionLineOffset = original.DimensionLineOffset,
            .TextOverride = original.TextOverride,
            .TextHeight = original.TextHeight
        }
    End Function

    Private Shared Function CloneHatch(original As HatchEntity) As HatchEntity
        ' The boundary is copied into a new list, so editing the clone's outline leaves the
        ' original's outline unchanged. The pattern name, scale and angle are copied as well.
        Return New HatchEntity(New List(Of PointF)(original.BoundaryPoints)) With {
            .Layer = original.Layer,
            .Color = original.Color,
            .LineType = original.LineType,
            .LineWeight = original.LineWeight,
            .IsSelected = original.IsSelected,
            .HatchPattern = original.HatchPattern,
            .PatternScale = original.PatternScale,
            .PatternAngle = original.PatternAngle
        }
    End Function

End Class
