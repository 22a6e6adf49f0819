''' <summary>
''' Splits an ellipse or elliptical arc into LineEntity chords for boundary and area detection,
''' with the same chords the trim command uses.
''' </summary>
Public Class EntityLineExtractor

    Public Shared Function ExtractLines(ent As Entity) As IEnumerable(Of LineEntity)
        If TypeOf ent Is EllipseEntity Then Return TrimCommand.EllipseToLines(DirectCast(ent, EllipseEntity))
        Return New List(Of LineEntity)()
    End Function

End Class
