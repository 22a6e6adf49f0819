' Writes linear dimensions, aligned dimensions and solid hatches to a DXF text stream as
' group-code and value line pairs, and checks whether a screen point is finite and within range.
' Each dimension becomes three LINE entities (the dimension line and two extension lines) plus one
' TEXT entity, not a DIMENSION entity. A hatch becomes one HATCH entity with a single closed
' polyline boundary. Every entity takes a fresh handle from GetNextHandle, and its layer, colour,
' linetype and lineweight go through the shared DXF code helpers. No section headers are written
' here, so the writer must already be inside an entities section when these are called.
Imports System.Runtime.InteropServices
Imports System.Globalization
Imports System.Text.RegularExpressions
Imports System.Windows.Forms
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.IO
Imports System.Linq

Partial Public Class Form1
    Inherits Form


#Region "WriteLinearDimensionToDXF"
    ''' <summary>
    ''' Looks up the entity's dimension style by exact name and falls back to the active style.
    ''' Style values then drive the measurement scale, the text size and the decimal precision.
    ''' </summary>
    Private Sub WriteLinearDimensionToDXF(writer As StreamWriter, dimEnt As LinearDimensionEntity)
        ' Calculate dimension line positions
        Dim style = DimensionStyleManager.Instance.Styles.FirstOrDefault(Function(s) s.Name = dimEnt.DimensionStyleName)
        ' Style can still be Nothing if there is no active style; later lines then use defaults of
        ' scale 1, text height 0.0025 and precision 2.
        If style Is Nothing Then style = DimensionStyleManager.Instance.ActiveStyle

        ' Calculate dimension line position using GetDimensionLinePosition()
        Dim dimLinePositions = dimEnt.GetDimensionLinePosition()
        ' The linear entity supplies its own dimension line endpoints, while the aligned writer
        ' below works out its endpoints itself.
        Dim dimLineStart As PointF = dimLinePositions.Item1
        Dim dimLineEnd As PointF = dimLinePositions.Item2

        ' Calculate measurement value
        Dim deltaX As Single = dimEnt.EndPoint.X - dimEnt.StartPoint.X
        Dim deltaY As Single = dimEnt.EndPoint.Y - dimEnt.StartPoint.Y
        ' Straight-line distance between the two measured points, so (0,0) to (3,4) gives 5, and a
        ' style scale of 2 then shows 10.
        Dim actualDistance As Single = CSng(Math.Sqrt(deltaX * deltaX + deltaY * deltaY))
        Dim displayDistance As Single = If(style IsNot Nothing, style.Scale, 1.0F)
        Dim measurementValue As Single = actualDistance * displayDistance

        ' Write dimension line: from dimension line start to dimension line end
        writer.WriteLine("0")
        ' Each entity starts with group 0 and its type, then 5 handle, 8 layer, 62 colour, 6
        ' linetype and 370 lineweight, then the subclass marker. Groups 10/20/30 hold the first
        ' point and 11/21/31 the second, with Z always written as 0.
        writer.WriteLine("LINE")
        writer.WriteLine("5")
        writer.WriteLine(GetNextHandle())
        writer.WriteLine("100")
        writer.WriteLine("AcDbEntity")
        writer.WriteLine("8")
        writer.WriteLine(dimEnt.Layer)
        writer.WriteLine("62")
        writer.WriteLine(GetDXFColorCode(dimEnt.Color))
        writer.WriteLine("6")
        writer.WriteLine(GetDXFLineTypeCode(dimEnt.LineType))
        writer.WriteLine("370")
        writer.WriteLine(GetSafeLineWeightCode(dimEnt.LineWeight))
        writer.WriteLine("100")
        writer.WriteLine("AcDbLine")
        writer.WriteLine("10")
        writer.WriteLine(SafeFormat(dimLineStart.X))
        writer.WriteLine("20")
        writer.WriteLine(SafeFormat(dimLineStart.Y))
        writer.WriteLine("30")
        writer.WriteLine("0.0")
        writer.WriteLine("11")
        writer.WriteLine(SafeFormat(dimLineEnd.X))
        writer.WriteLine("21")
        writer.WriteLine(SafeFormat(dimLineEnd.Y))
        writer.WriteLine("31")
        writer.WriteLine("0.0")

        ' Write extension line 1: from first measurement point to dimension line start
        writer.WriteLine("0")
        ' Extension lines have the same layout as the dimension line; this one runs from the first
        ' measured point to the near end of the dimension line.
        writer.WriteLine("LINE")
        writer.WriteLine("5")
        writer.WriteLine(GetNextHandle())
        writer.WriteLine("100")
        writer.WriteLine("AcDbEntity")
        writer.WriteLine("8")
        writer.WriteLine(dimEnt.Layer)
        writer.WriteLine("62")
        writer.WriteLine(GetDXFColorCode(dimEnt.Color))
        writer.WriteLine("6")
        writer.WriteLine(GetDXFLineTypeCode(dimEnt.LineType))
        writer.WriteLine("370")
        writer.WriteLine(GetSafeLineWeightCode(dimEnt.LineWeight))
        writer.WriteLine("100")
        writer.WriteLine("AcDbLine")
        writer.WriteLine("10")
        writer.WriteLine(SafeFormat(dimEnt.StartPoint.X))
        writer.WriteLine("20")
        writer.WriteLine(SafeFormat(dimEnt.StartPoint.Y))
        writer.WriteLine("30")
        writer.WriteLine("0.0")
        writer.WriteLine("11")
        writer.WriteLine(SafeFormat(dimLineStart.X))
        writer.WriteLine("21")
        writer.WriteLine(SafeFormat(dimLineStart.Y))
        writer.WriteLine("31")
        writer.WriteLine("0.0")

        ' Write extension line 2: from second measurement point to dimension line end
        writer.WriteLine("0")
        ' The second extension line runs from the second measured point to the far end of the
        ' dimension line, so the three lines form a bracket.
        writer.WriteLine("LINE")
        writer.WriteLine("5")
        writer.WriteLine(GetNextHandle())
        writer.WriteLine("100")
        writer.WriteLine("AcDbEntity")
        writer.WriteLine("8")
        writer.WriteLine(dimEnt.Layer)
        writer.WriteLine("62")
        writer.WriteLine(GetDXFColorCode(dimEnt.Color))
        writer.WriteLine("6")
        writer.WriteLine(GetDXFLineTypeCode(dimEnt.LineType))
        writer.WriteLine("370")
        writer.WriteLine(GetSafeLineWeightCode(dimEnt.LineWeight))
        writer.WriteLine("100")
        writer.WriteLine("AcDbLine")
        writer.WriteLine("10")
        writer.WriteLine(SafeFormat(dimEnt.EndPoint.X))
        writer.WriteLine("20")
        writer.WriteLine(SafeFormat(dimEnt.EndPoint.Y))
        writer.WriteLine("30")
        writer.WriteLine("0.0")
        writer.WriteLine("11")
        writer.WriteLine(SafeFormat(dimLineEnd.X))
        writer.WriteLine("21")
        writer.WriteLine(SafeFormat(dimLineEnd.Y))
        writer.WriteLine("31")
        writer.WriteLine("0.0")

        ' Calculate text position (middle of dimension line, offset perpendicular)
        Dim textX As Single = (dimLineStart.X + dimLineEnd.X) / 2
        Dim textY As Single = (dimLineStart.Y + dimLineEnd.Y) / 2

        ' Offset text perpendicular to dimension line (for visibility)
        Dim textOffset As Single = (If(style IsNot Nothing, style.TextHeightM, 0.0025F)) * displayDistance
        ' Ensure minimum text height for visibility
        If textOffset < 0.0005F Then
            textOffset = 0.0005F
        End If
        ' If still too small, use a reasonable fixed size
        If textOffset < 0.001F Then
            ' The two checks together turn any value under 0.001 into 0.25, because a value raised
            ' to the 0.0005 floor still fails this second test. For example, height 0.0025 at
            ' scale 0.1 gives 0.00025, then 0.0005, then 0.25.
            textOffset = 0.25F
        End If
        Dim dimLineDirX As Single = dimLineEnd.X - dimLineStart.X
        Dim dimLineDirY As Single = dimLineEnd.Y - dimLineStart.Y
        Dim dimLineLen As Single = CSng(Math.Sqrt(dimLineDirX * dimLineDirX + dimLineDirY * dimLineDirY))
        Dim offsetDist As Single = textOffset * 1.2F
        ' A dimension line of near-zero length is skipped here to avoid dividing by zero, and the
        ' text then stays at the midpoint.
        If dimLineLen > 0.0001F Then
            Dim perpX As Single = -dimLineDirY / dimLineLen
            Dim perpY As Single = dimLineDirX / dimLineLen
            ' The perpendicular is the direction turned 90 degrees counter-clockwise. A line from
            ' (0,0) to (10,0) gives (0,1), so the text moves up by 1.2 times the text height.
            textX += perpX * offsetDist
            textY += perpY * offsetDist
        End If

        ' Get text content
        Dim precision As Integer = If(style IsNot Nothing, style.Precision, 2)
        ' Precision 3 gives format "F3", so 12.3456 becomes "12.346". The invariant culture keeps
        ' a period as the decimal separator whatever the user's locale.
        Dim fmt As String = "F" & precision.ToString()
        Dim formattedMeasurement As String = measurementValue.ToString(fmt, System.Globalization.CultureInfo.InvariantCulture)
        Dim textContent As String
        ' With no override the number is shown as is. An override containing "<>" has each "<>"
        ' replaced, so "L=<> mm" becomes "L=10.00 mm". Any other override is written literally.
        If String.IsNullOrEmpty(dimEnt.TextOverride) Then
            textContent = formattedMeasurement
        ElseIf dimEnt.TextOverride.Contains("<>") Then
            textContent = dimEnt.TextOverride.Replace("<>", formattedMeasurement)
        Else
            textContent = dimEnt.TextOverride
        End If

        ' Write text
        writer.WriteLine("0")
        ' Rotation (group 50) is fixed at 0, so this text stays horizontal even when the dimension
        ' line is slanted. Horizontal justification 72=1 (centre) and vertical 73=2 (middle) make
        ' the 11/21 alignment point govern placement, so it is set equal to the insertion point.
        ' The second AcDbText marker has to come before group 73.
        writer.WriteLine("TEXT")
        writer.WriteLine("5")
        writer.WriteLine(GetNextHandle())
        writer.WriteLine("100")
        writer.WriteLine("AcDbEntity")
        writer.WriteLine("8")
        writer.WriteLine(dimEnt.Layer)
        writer.WriteLine("62")
        writer.WriteLine(GetDXFColorCode(dimEnt.Color))
        writer.WriteLine("6")
        writer.WriteLine(GetDXFLineTypeCode(dimEnt.LineType))
        writer.WriteLine("370")
        writer.WriteLine(GetSafeLineWeightCode(dimEnt.LineWeight))
        writer.WriteLine("100")
        writer.WriteLine("AcDbText")
        writer.WriteLine("10")
        writer.WriteLine(SafeFormat(textX))
        writer.WriteLine("20")
        writer.WriteLine(SafeFormat(textY))
        writer.WriteLine("30")
        writer.WriteLine("0.0")
        writer.WriteLine("40")
        writer.WriteLine(SafeFormat(textOffset))
        writer.WriteLine("1")
        writer.WriteLine(textContent)
        writer.WriteLine("7")
        writer.WriteLine("STANDARD")
        writer.WriteLine("50")
        writer.WriteLine("0.0")
        writer.WriteLine("72")
        writer.WriteLine("1")
        writer.WriteLine("11")
        writer.WriteLine(SafeFormat(textX))
        writer.WriteLine("21")
        writer.WriteLine(SafeFormat(textY))
        writer.WriteLine("31")
        writer.WriteLine("0.0")
        writer.WriteLine("100")
        writer.WriteLine("AcDbText")
        writer.WriteLine("73")
        writer.WriteLine("2") ' Center alignment
    End Sub
#End Region

#Region "WriteAlignedDimensionToDXF"
    ''' <summary>
    ''' Builds the dimension from ScreenStart and ScreenEnd. Nothing is written for a Nothing entity
    ''' or for points closer than 0.0001, which would otherwise cause a division by zero when
    ''' normalising.
    ''' </summary>
    Private Sub WriteAlignedDimensionToDXF(writer As StreamWriter, dimEnt As AlignedDimensionEntity)
        ' Aligned dimension: uses ScreenStart, ScreenEnd, and DimensionLineOffset
        ' Calculate perpendicular offset for dimension line
        If dimEnt Is Nothing Then Return

        Dim p1 As PointF = dimEnt.ScreenStart
        Dim p2 As PointF = dimEnt.ScreenEnd
        Dim dx As Single = p2.X - p1.X
        Dim dy As Single = p2.Y - p1.Y
        Dim length As Single = CSng(Math.Sqrt(dx * dx + dy * dy))
        If length < 0.0001F Then Return

        ' Calculate perpendicular direction (to offset dimension line)
        Dim ux As Single = dx / length
        Dim uy As Single = dy / length
        ' Left normal of the unit direction. From (0,0) to (0,2), the direction is (0,1) and the
        ' normal is (-1,0), so a positive offset moves the dimension line toward negative X.
        Dim perpX As Single = -uy
        Dim perpY As Single = ux

        ' Get dimension line offset (use same value as preview drawing)
        Dim offset As Single = dimEnt.DimensionLineOffset
        ' Use fixed offset if value is invalid
        If Math.Abs(offset) < 0.001F Then
            ' Only offsets within 0.001 of zero are replaced. Any other offset keeps its sign, so
            ' a negative value puts the dimension line on the opposite side.
            offset = 0.15F ' Fixed offset value
        End If

        ' Calculate dimension line endpoints (offset from measurement points)
        Dim d1 As PointF = New PointF(p1.X + perpX * offset, p1.Y + perpY * offset)
        ' d1 and d2 form a segment parallel to p1 to p2 and the same length, shifted by the offset
        ' along the normal.
        Dim d2 As PointF = New PointF(p2.X + perpX * offset, p2.Y + perpY * offset)

        ' Write dimension line: from d1 to d2
        writer.WriteLine("0")
        ' Same LINE layout as the linear writer; the entity's own layer and styling are used, with
        ' no style lookup.
        writer.WriteLine("LINE")
        writer.WriteLine("5")
        writer.WriteLine(GetNextHandle())
        writer.WriteLine("100")
        writer.WriteLine("AcDbEntity")
        writer.WriteLine("8")
        writer.WriteLine(dimEnt.Layer)
        writer.WriteLine("62")
        writer.WriteLine(GetDXFColorCode(dimEnt.Color))
        writer.WriteLine("6")
        writer.WriteLine(GetDXFLineTypeCode(dimEnt.LineType))
        writer.WriteLine("370")
        writer.WriteLine(GetSafeLineWeightCode(dimEnt.LineWeight))
        writer.WriteLine("100")
        writer.WriteLine("AcDbLine")
        writer.WriteLine("10")
        writer.WriteLine(SafeFormat(d1.X))
        writer.WriteLine("20")
        writer.WriteLine(SafeFormat(d1.Y))
        writer.WriteLine("30")
        writer.WriteLine("0.0")
        writer.WriteLine("11")
        writer.WriteLine(SafeFormat(d2.X))
        writer.WriteLine("21")
        writer.WriteLine(SafeFormat(d2.Y))
        writer.WriteLine("31")
        writer.WriteLine("0.0")

        ' Write extension line 1: from p1 to d1
        writer.WriteLine("0")
        ' The first extension line joins the measured point p1 to the dimension line end d1.
        writer.WriteLine("LINE")
        writer.WriteLine("5")
        writer.WriteLine(GetNextHandle())
        writer.WriteLine("100")
        writer.WriteLine("AcDbEntity")
        writer.WriteLine("8")
        writer.WriteLine(dimEnt.Layer)
        writer.WriteLine("62")
        writer.WriteLine(GetDXFColorCode(dimEnt.Color))
        writer.WriteLine("6")
        writer.WriteLine(GetDXFLineTypeCode(dimEnt.LineType))
        writer.WriteLine("370")
        writer.WriteLine(GetSafeLineWeightCode(dimEnt.LineWeight))
        writer.WriteLine("100")
        writer.WriteLine("AcDbLine")
        writer.WriteLine("10")
        writer.WriteLine(SafeFormat(p1.X))
        writer.WriteLine("20")
        writer.WriteLine(SafeFormat(p1.Y))
        writer.WriteLine("30")
        writer.WriteLine("0.0")
        writer.WriteLine("11")
        writer.WriteLine(SafeFormat(d1.X))
        writer.WriteLine("21")
        writer.WriteLine(SafeFormat(d1.Y))
        writer.WriteLine("31")
        writer.WriteLine("0.0")

        ' Write extension line 2: from p2 to d2
        writer.WriteLine("0")
        ' The second extension line joins the measured point p2 to the dimension line end d2.
        writer.WriteLine("LINE")
        writer.WriteLine("5")
        writer.WriteLine(GetNextHandle())
        writer.WriteLine("100")
        writer.WriteLine("AcDbEntity")
        writer.WriteLine("8")
        writer.WriteLine(dimEnt.Layer)
        writer.WriteLine("62")
        writer.WriteLine(GetDXFColorCode(dimEnt.Color))
        writer.WriteLine("6")
        writer.WriteLine(GetDXFLineTypeCode(dimEnt.LineType))
        writer.WriteLine("370")
        writer.WriteLine(GetSafeLineWeightCode(dimEnt.LineWeight))
        writer.WriteLine("100")
        writer.WriteLine("AcDbLine")
        writer.WriteLine("10")
        writer.WriteLine(SafeFormat(p2.X))
        writer.WriteLine("20")
        writer.WriteLine(SafeFormat(p2.Y))
        writer.WriteLine("30")
        writer.WriteLine("0.0")
        writer.WriteLine("11")
        writer.WriteLine(SafeFormat(d2.X))
        writer.WriteLine("21")
        writer.WriteLine(SafeFormat(d2.Y))
        writer.WriteLine("31")
        writer.WriteLine("0.0")

        ' Calculate text position (midpoint + perpendicular offset) - use preview logic
        Dim textX As Single = (d1.X + d2.X) / 2
        Dim textY As Single = (d1.Y + d2.Y) / 2

        ' Offset text perpendicular to dimension line (for visibility) - use preview logic
        Dim textHeight As Single = dimEnt.TextHeight
        If textHeight <= 0.001F OrElse Single.IsNaN(textHeight) Then
            ' A NaN height compares False against 0.001, so the explicit IsNaN test is what
            ' catches it.
            textHeight = 0.25F ' Fallback size if invalid (matching preview)
        End If
        Dim textOffsetPerp As Single = textHeight * 0.6F ' Match preview offset
        ' The text is pushed along the positive normal by 0.6 times the text height, for example
        ' by 0.15 with the 0.25 fallback height.
        textX += perpX * textOffsetPerp
        textY += perpY * textOffsetPerp

        ' Get text content
        Dim fm As String = If(String.IsNullOrEmpty(dimEnt.TextOverride), length.ToString("F2", System.Globalization.CultureInfo.InvariantCulture), dimEnt.TextOverride)
        ' Calculate text angle
        Dim angle As Single = CSng(Math.Atan2(uy, ux) * 180.0 / Math.PI)
        ' Math.Atan2 returns -180 to 180 degrees, so angles above 90 or below -90 are turned, and
        ' they are turned by 180 to keep the text readable. For example, 135 becomes -45.
        If angle > 90 Then
            angle -= 180
        ElseIf angle < -90 Then
            angle += 180
        End If

        ' Write text
        writer.WriteLine("0")
        writer.WriteLine("TEXT")
        writer.WriteLine("5")
        writer.WriteLine(GetNextHandle())
        writer.WriteLine("100")
        writer.WriteLine("AcDbEntity")
        writer.WriteLine("8")
        writer.WriteLine(dimEnt.Layer)
        writer.WriteLine("62")
        writer.WriteLine(GetDXFColorCode(dimEnt.Color))
        writer.WriteLine("6")
        writer.WriteLine(GetDXFLineTypeCode(dimEnt.LineType))
        writer.WriteLine("370")
        writer.WriteLine(GetSafeLineWeightCode(dimEnt.LineWeight))
        writer.WriteLine("100")
        writer.WriteLine("AcDbText")
        writer.WriteLine("10")
        writer.WriteLine(SafeFormat(textX))
        writer.WriteLine("20")
        writer.WriteLine(SafeFormat(textY))
        writer.WriteLine("30")
        writer.WriteLine("0.0")
        writer.WriteLine("40")
        writer.WriteLine(SafeFormat(textHeight))
        writer.WriteLine("1")
        writer.WriteLine(fm)
        writer.WriteLine("7")
        writer.WriteLine("STANDARD")
        writer.WriteLine("50")
        ' Unlike the linear writer, the text rotation here follows the dimension line, using the
        ' angle after it has been turned to stay readable.
        writer.WriteLine(SafeFormat(angle))
        writer.WriteLine("72")
        writer.WriteLine("1")
        writer.WriteLine("11")
        writer.WriteLine(SafeFormat(textX))
        writer.WriteLine("21")
        writer.WriteLine(SafeFormat(textY))
        writer.WriteLine("31")
        writer.WriteLine("0.0")
        writer.WriteLine("100")
        writer.WriteLine("AcDbText")
        writer.WriteLine("73")
        writer.WriteLine("2")
    End Sub
#End Region

#Region "WriteHatchToDXF"
    ''' <summary>
    ''' Write HatchEntity to DXF file
    ''' </summary>
    Private Sub WriteHatchToDXF(writer As StreamWriter, hatch As HatchEntity)
        ' A boundary with fewer than three points cannot enclose an area, so nothing at all is
        ' written for it.
        If hatch.BoundaryPoints Is Nothing OrElse hatch.BoundaryPoints.Count < 3 Then Return

        ' Write HATCH entity
        writer.WriteLine("0")
        writer.WriteLine("HATCH")
        writer.WriteLine("5")
        writer.WriteLine(GetNextHandle())
        writer.WriteLine("100")
        writer.WriteLine("AcDbEntity")
        writer.WriteLine("8")
        writer.WriteLine(hatch.Layer)
        writer.WriteLine("62")
        writer.WriteLine(GetDXFColorCode(hatch.Color))
        writer.WriteLine("6")
        writer.WriteLine(GetDXFLineTypeCode(hatch.LineType))
        writer.WriteLine("370")
        writer.WriteLine(GetSafeLineWeightCode(hatch.LineWeight))
        writer.WriteLine("100")
        writer.WriteLine("AcDbHatch")
        writer.WriteLine("2") ' Pattern name: SOLID
        writer.WriteLine("SOLID")
        writer.WriteLine("70") ' Solid fill
        writer.WriteLine("1")
        writer.WriteLine("71") ' Associativity flag (0 = no associativity)
        writer.WriteLine("0")
        writer.WriteLine("91") ' Number of boundary paths
        writer.WriteLine("1")

        ' Write boundary path
        writer.WriteLine("92") ' Boundary path flag (2 = polyline)
        ' The boundary is one closed polyline path without bulges, so only straight edges between
        ' the listed points are described.
        writer.WriteLine("2")
        writer.WriteLine("72") ' Has bulge flag (0 = no bulges)
        writer.WriteLine("0")
        writer.WriteLine("73") ' Is closed flag (1 = closed)
        writer.WriteLine("1")
        writer.WriteLine("93") ' Number of vertices
        ' This count must equal the number of 10/20 pairs written next. Because 73=1 marks the
        ' path closed, the first point is not repeated at the end.
        writer.WriteLine(hatch.BoundaryPoints.Count.ToString())

        ' Write boundary points
        For Each pt In hatch.BoundaryPoints
            writer.WriteLine("10")
            writer.WriteLine(SafeFormat(pt.X))
            writer.WriteLine("20")
            writer.WriteLine(SafeFormat(pt.Y))
        Next

        ' Write hatch style and pattern type
        writer.WriteLine("75") ' Hatch style
        ' Style 1 and pattern type 1 are written as fixed values, together with the SOLID name and
        ' the solid-fill flag above.
        writer.WriteLine("1")
        writer.WriteLine("76") ' Pattern type (1 = predefined)
        writer.WriteLine("1")
        writer.WriteLine("98") ' Number of seed points
        writer.WriteLine("1")

        ' Write seed point (use first boundary point)
        Dim seedPt = hatch.BoundaryPoints(0)
        ' The single seed point is the first boundary vertex, which lies on the boundary itself.
        writer.WriteLine("10")
        writer.WriteLine(SafeFormat(seedPt.X))
        writer.WriteLine("20")
        writer.WriteLine(SafeFormat(seedPt.Y))
    End Sub
#End Region

#Region "IsSafeScreenPoint"
    ''' <summary>
    ''' Returns True only when both coordinates are finite and have an absolute value below 30000.
    ''' For example, (29999.5, -10) passes, while (30000, 0), NaN and infinity fail.
    ''' </summary>
    Private Function IsSafeScreenPoint(pt As PointF) As Boolean
        Return Not Single.IsNaN(pt.X) AndAlso Not Single.IsNaN(pt.Y) AndAlso
               Not Single.IsInfinity(pt.X) AndAlso Not Single.IsInfinity(pt.Y) AndAlso
               Math.Abs(pt.X) < 30000 AndAlso Math.Abs(pt.Y) < 30000
    End Function

#End Region

End Class
