' Writes drawing entities and block definitions to a StreamWriter as DXF text, one group code line
' followed by one value line. Each entity writer emits a record that starts with group 0 and the
' entity name. It then writes a handle from GetNextHandle and the common AcDbEntity data (layer 8,
' color 62, linetype 6, lineweight 370), followed by its subclass geometry. WriteEntityToDXFByType
' sends any entity to the matching writer, and WriteBlocksSection uses it to fill named block
' definitions. The Get helper functions turn the program's color, linetype, unit and lineweight
' values into DXF codes.
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms
Imports System.Drawing.Printing
Imports System.Globalization

Partial Public Class Form1
    Inherits Form
#Region "DXF Export"


    ''' <summary>
    ''' Writes the rectangle as one closed four-vertex LWPOLYLINE built from its world-space bounds,
    ''' drawing one handle from GetNextHandle.
    ''' </summary>
    Private Sub WriteRectangleEntityToDXF(ByVal writer As System.IO.StreamWriter, ByVal rect As RectangleEntity)
        Dim worldRect = rect.WorldRect
        ' Invariant culture makes the decimal separator always a period, which DXF readers expect
        ' whatever the machine's regional settings are.
        Dim culture = System.Globalization.CultureInfo.InvariantCulture

        ' Write as LWPOLYLINE for better R14 compatibility than legacy POLYLINE
        writer.WriteLine("0")
        writer.WriteLine("LWPOLYLINE")
        writer.WriteLine("5")
        writer.WriteLine(GetNextHandle())
        writer.WriteLine("100")
        writer.WriteLine("AcDbEntity")
        writer.WriteLine("8")
        writer.WriteLine(rect.Layer)

        ' Write color (Code 62)
        writer.WriteLine("62")
        writer.WriteLine(GetDXFColorCode(rect.Color))

        ' Write linetype (Code 6) - explicit for R14
        writer.WriteLine("6")
        writer.WriteLine(GetDXFLineTypeCode(rect.LineType))

        ' Write lineweight (Code 370) - CRITICAL for R14
        writer.WriteLine("370")
        writer.WriteLine(GetSafeLineWeightCode(rect.LineWeight))

        writer.WriteLine("100")
        writer.WriteLine("AcDbPolyline")  ' Correct subclass for LWPOLYLINE
        writer.WriteLine("90")
        ' The vertex count in group 90 must match the four 10/20 pairs written below.
        writer.WriteLine("4")  ' Number of vertices
        writer.WriteLine("70")
        ' Flag 1 marks the polyline closed, so readers add the last-to-first edge and the vertex
        ' list needs no repeated first corner.
        writer.WriteLine("1")  ' Closed polyline

        ' Write vertices
        Dim xCoords() As Single = {worldRect.Left, worldRect.Right, worldRect.Right, worldRect.Left}
        Dim yCoords() As Single = {worldRect.Top, worldRect.Top, worldRect.Bottom, worldRect.Bottom}

        For i As Integer = 0 To 3
            writer.WriteLine("10")
            writer.WriteLine(xCoords(i).ToString(culture))
            writer.WriteLine("20")
            writer.WriteLine(yCoords(i).ToString(culture))
        Next
    End Sub



    ''' <summary>
    ''' Writes each line of a multiline as its own open LWPOLYLINE, so a three-line multiline yields
    ''' up to three entities and three handles; inputs with fewer than two points write nothing.
    ''' </summary>
    Private Sub WriteMultilineEntityToDXF(ByVal writer As System.IO.StreamWriter, ByVal multiline As MultilineEntity)
        If multiline.Points Is Nothing OrElse multiline.Points.Count < 2 Then
            Return
        End If

        For i As Integer = 0 To multiline.NumberOfLines - 1
            ' GetLineOffset gives the signed distance of line i from the base path, and
            ' CalculateParallelOffset builds the shifted vertex list from it.
            Dim offset As Single = multiline.GetLineOffset(i)

            Dim offsetPoints As List(Of PointF)
            ' An offset within 0.0001 of zero reuses the base points directly instead of computing
            ' a parallel copy.
            If Math.Abs(offset) < 0.0001F Then
                offsetPoints = multiline.Points
            Else
                offsetPoints = multiline.CalculateParallelOffset(multiline.Points, offset)
            End If

            ' An offset that yields fewer than two points is skipped, so only that line is missing
            ' from the output while the other lines are still written.
            If offsetPoints Is Nothing OrElse offsetPoints.Count < 2 Then
                Continue For
            End If

            ' Write this line as a separate LWPOLYLINE entity using traditional format
            writer.WriteLine("0")
            writer.WriteLine("LWPOLYLINE")  ' Use LWPOLYLINE for R14 compatibility
            writer.WriteLine("5")
            writer.WriteLine(GetNextHandle())
            writer.WriteLine("100")
            writer.WriteLine("AcDbEntity")
            writer.WriteLine("8")
            writer.WriteLine(multiline.Layer)

            ' Color
            writer.WriteLine("62")
            writer.WriteLine(GetDXFColorCode(multiline.Color))

            ' Linetype
            writer.WriteLine("6")
            writer.WriteLine(GetDXFLineTypeCode(multiline.LineType))

            ' Lineweight
            writer.WriteLine("370")
            writer.WriteLine(GetSafeLineWeightCode(multiline.LineWeight))

            writer.WriteLine("100")
            writer.WriteLine("AcDbPolyline")  ' Correct subclass for LWPOLYLINE
            writer.WriteLine("90")
            ' The vertex count comes from the offset list, which may differ from the base point
            ' count, so it has to be read after the offset is computed.
            writer.WriteLine(offsetPoints.Count.ToString())
            writer.WriteLine("70")
            ' Flag 0 leaves the polyline open, and the coordinates are written with six fixed
            ' decimals.
            writer.WriteLine("0")

            For Each pt As PointF In offsetPoints
                writer.WriteLine("10")
                writer.WriteLine(pt.X.ToString("F6", System.Globalization.CultureInfo.InvariantCulture))
                writer.WriteLine("20")
                writer.WriteLine(pt.Y.ToString("F6", System.Globalization.CultureInfo.InvariantCulture))
            Next
        Next
    End Sub

    ''' <summary>
    ''' Writes an ARC record whose center and radius go under AcDbCircle and whose start and end
    ''' angles go under AcDbArc, as the ARC entity requires both subclass markers.
    ''' </summary>
    Private Sub WriteArcEntityToDXF(ByVal writer As System.IO.StreamWriter, ByVal arc As ArcEntity)
        ' Normalize angles
        Dim startAngle As Single = NormalizeAngle(arc.StartAngle)
        Dim endAngle As Single = NormalizeAngle(arc.EndAngle)

        writer.WriteLine("0")
        writer.WriteLine("ARC")
        writer.WriteLine("5")
        writer.WriteLine(GetNextHandle())
        writer.WriteLine("100")
        writer.WriteLine("AcDbEntity")
        writer.WriteLine("8")
        writer.WriteLine(arc.Layer)

        writer.WriteLine("62")
        writer.WriteLine(GetDXFColorCode(arc.Color))
        writer.WriteLine("6")
        writer.WriteLine(GetDXFLineTypeCode(arc.LineType))
        writer.WriteLine("370")
        writer.WriteLine(GetSafeLineWeightCode(arc.LineWeight))

        ' Circle part for legacy compatibility
        writer.WriteLine("100")
        writer.WriteLine("AcDbCircle")

        ' Center Point
        writer.WriteLine("10")
        writer.WriteLine(SafeFormat(arc.CenterPoint.X))
        writer.WriteLine("20")
        writer.WriteLine(SafeFormat(arc.CenterPoint.Y))
        ' The drawing is 2D, so every Z coordinate is written as a literal 0.0.
        writer.WriteLine("30")
        writer.WriteLine("0.0")

        ' Radius
        writer.WriteLine("40")
        writer.WriteLine(SafeFormat(arc.Radius))

        ' Arc part
        writer.WriteLine("100")
        writer.WriteLine("AcDbArc")
        writer.WriteLine("50")
        writer.WriteLine(SafeFormat(startAngle))
        writer.WriteLine("51")
        writer.WriteLine(SafeFormat(endAngle))
    End Sub

    ''' <summary>
    ''' VB's Mod on Single keeps the sign of the dividend, so -30 Mod 360 is -30, and the added 360
    ''' lifts it to 330; positive inputs such as 725 reduce to 5 without that step.
    ''' </summary>
    Friend Shared Function NormalizeAngle(angle As Single) As Single
        angle = angle Mod 360.0F
        If angle < 0 Then angle += 360.0F
        Return angle
    End Function


    ''' <summary>
    ''' Writes an ELLIPSE record using center, major axis vector, axis ratio and start/end
    ''' parameters in radians, which is the form the DXF ELLIPSE entity stores.
    ''' </summary>
    Private Sub WriteEllipseEntityToDXF(ByVal writer As System.IO.StreamWriter, ByVal ellipse As EllipseEntity)
        writer.WriteLine("0")
        writer.WriteLine("ELLIPSE")
        writer.WriteLine("5")
        writer.WriteLine(GetNextHandle())
        writer.WriteLine("100")
        writer.WriteLine("AcDbEntity")
        writer.WriteLine("8")
        writer.WriteLine(ellipse.Layer)
        ' Write color
        writer.WriteLine("62")
        writer.WriteLine(GetDXFColorCode(ellipse.Color))


        ' LineType
        writer.WriteLine("6")
        writer.WriteLine(GetDXFLineTypeCode(ellipse.LineType))

        ' LineWeight
        writer.WriteLine("370")
        writer.WriteLine(GetSafeLineWeightCode(ellipse.LineWeight))

        writer.WriteLine("100")
        writer.WriteLine("AcDbEllipse")

        ' Center Point
        writer.WriteLine("10")
        writer.WriteLine(SafeFormat(ellipse.CenterPoint.X))
        writer.WriteLine("20")
        writer.WriteLine(SafeFormat(ellipse.CenterPoint.Y))
        writer.WriteLine("30")
        writer.WriteLine("0.0")

        ' Major Axis - calculate relative vector from center to end point
        Dim majorX As Single = ellipse.MajorAxisEndPoint.X - ellipse.CenterPoint.X
        Dim majorY As Single = ellipse.MajorAxisEndPoint.Y - ellipse.CenterPoint.Y

        writer.WriteLine("11")
        writer.WriteLine(SafeFormat(majorX))
        writer.WriteLine("21")
        writer.WriteLine(SafeFormat(majorY))
        writer.WriteLine("31")
        writer.WriteLine("0.0")

        ' Ratio
        writer.WriteLine("40")
        ' Group 40 is the minor-to-major length ratio, so the minor axis length never has to be
        ' written separately.
        writer.WriteLine(SafeFormat(ellipse.MinorAxisRatio))

        'Normalize angles to 0 - 2π before writing
        Dim startRad As Double = ellipse.StartAngle * Math.PI / 180.0
        ' StartAngle and EndAngle are held in degrees, and DXF parameters 41/42 are radians, so
        ' each is converted and then wrapped into 0–2π with the same sign correction that
        ' NormalizeAngle uses.
        Dim endRad As Double = ellipse.EndAngle * Math.PI / 180.0

        startRad = startRad Mod (2 * Math.PI)
        If startRad < 0 Then startRad += (2 * Math.PI)

        endRad = endRad Mod (2 * Math.PI)
        If endRad < 0 Then endRad += (2 * Math.PI)
        ' When the sweep is a whole multiple of 360 degrees, wrapping would make start and end
        ' equal, and the ellipse would read as a point-length arc; for start 0 and end 360 the end
        ' is forced to 0 + 2π so a full ellipse is written.
        If (ellipse.EndAngle - ellipse.StartAngle) Mod 360.0F = 0 Then endRad = startRad + (2 * Math.PI)

        writer.WriteLine("41")
        writer.WriteLine(SafeFormat(CSng(startRad)))
        writer.WriteLine("42")
        writer.WriteLine(SafeFormat(CSng(endRad)))
    End Sub

    ''' <summary>
    ''' Writes a SPLINE record with a clamped knot vector, degree, counts and control points, and
    ''' returns without output when there are fewer than two control points.
    ''' </summary>
    Private Sub WriteSplineEntityToDXF(ByVal writer As System.IO.StreamWriter, ByVal spline As SplineEntity)
        If spline.ControlPoints Is Nothing OrElse spline.ControlPoints.Count < 2 Then
            Return
        End If

        Dim culture = System.Globalization.CultureInfo.InvariantCulture
        Dim controlPoints As List(Of PointF) = spline.ControlPoints
        Dim numControlPoints As Integer = controlPoints.Count

        ' Calculate proper number of knots: n + p + 1
        ' where n = number of control points, p = degree
        Dim degree As Integer = If(spline.Degree > 0, spline.Degree, 3)

        ' For degree 3 with 4 control points: 4 + 3 + 1 = 8 knots
        ' Standard formula: numKnots = numControlPoints + degree + 1
        If numControlPoints < degree + 1 Then
            degree = Math.Max(1, numControlPoints - 1)
        End If
        Dim numKnots As Integer = numControlPoints + degree + 1

        writer.WriteLine("0")
        writer.WriteLine("SPLINE")
        writer.WriteLine("5")
        writer.WriteLine(GetNextHandle())
        writer.WriteLine("100")
        writer.WriteLine("AcDbEntity")
        writer.WriteLine("8")
        writer.WriteLine(spline.Layer)

        ' Write color (Code 62)
        writer.WriteLine("62")
        writer.WriteLine(GetDXFColorCode(spline.Color))

        ' Write linetype (Code 6)
        writer.WriteLine("6")
        writer.WriteLine(GetDXFLineTypeCode(spline.LineType))

        writer.WriteLine("370")
        writer.WriteLine(GetSafeLineWeightCode(spline.LineWeight))

        writer.WriteLine("100")
        writer.WriteLine("AcDbSpline")

        ' Flags 70 - 9 = closed, 8 = open
        writer.WriteLine("70")
        ' Group 70 is a bit flag, where 8 means planar and 1 means closed, so 9 is a closed planar
        ' spline and 8 is an open planar spline.
        writer.WriteLine(If(spline.IsClosed, "9", "8"))
        writer.WriteLine("71")
        writer.WriteLine(degree)
        writer.WriteLine("72")
        writer.WriteLine(numKnots)
        writer.WriteLine("73")
        writer.WriteLine(numControlPoints)
        writer.WriteLine("74")
        ' Zero fit points, because the curve is defined only by the control points and knots
        ' written below.
        writer.WriteLine("0")

        ' Write knots (numKnots total)
        Dim knotDivisor As Double = numControlPoints - degree
        If knotDivisor <= 0 Then knotDivisor = 1

        ' Builds a clamped uniform knot vector: degree+1 zeros, then 1, 2, … for the interior,
        ' then degree+1 copies of the end value; six points at degree 3 give 0,0,0,0,1,2,3,3,3,3
        ' and four points give 0,0,0,0,1,1,1,1.
        For i As Integer = 0 To numKnots - 1
            Dim knotValue As Double
            If i <= degree Then
                knotValue = 0.0
            ElseIf i >= numControlPoints Then
                knotValue = knotDivisor
            Else
                knotValue = i - degree
            End If
            writer.WriteLine("40")
            writer.WriteLine(SafeFormat(CSng(knotValue)))
        Next

        ' Write control points
        For Each pt As PointF In controlPoints
            writer.WriteLine("10")
            writer.WriteLine(SafeFormat(pt.X))
            writer.WriteLine("20")
            writer.WriteLine(SafeFormat(pt.Y))
            writer.WriteLine("30")
            writer.WriteLine("0.0")
        Next
    End Sub


    ' Helper function
    Private Function GetDXFUnitCode(ByVal unit As DrawingUnits) As Integer
        Select Case unit
            Case DrawingUnits.Millimeters : Return 4
            Case DrawingUnits.Centimeters : Return 5
            Case DrawingUnits.Meters : Return 6
            Case DrawingUnits.Inches : Return 1
            Case DrawingUnits.Feet : Return 2
            Case Else : Return 0
        End Select
    End Function

    ''' <summary>
    ''' Writes the BLOCKS section: the empty *Model_Space and *Paper_Space blocks whose group 330
    ''' owner points at the block record handles passed in, then one definition for each distinct
    ''' block name referenced by a top-level BlockReference in Entities.
    ''' </summary>
    Private Sub WriteBlocksSection(ByVal writer As System.IO.StreamWriter, ByVal modelSpaceRecHandle As String, ByVal paperSpaceRecHandle As String)
        ' BLOCKS section start
        writer.WriteLine("0")
        writer.WriteLine("SECTION")
        writer.WriteLine("2")
        writer.WriteLine("BLOCKS")

        ' *Model_Space block
        writer.WriteLine("0")
        writer.WriteLine("BLOCK")
        writer.WriteLine("5")
        writer.WriteLine(GetNextHandle())
        writer.WriteLine("330")
        writer.WriteLine(modelSpaceRecHandle)
        writer.WriteLine("100")
        writer.WriteLine("AcDbEntity")
        writer.WriteLine("8")
        writer.WriteLine("0")
        writer.WriteLine("100")
        writer.WriteLine("AcDbBlockBegin")
        writer.WriteLine("2")
        writer.WriteLine("*Model_Space")
        writer.WriteLine("70")
        writer.WriteLine("0")
        writer.WriteLine("10")
        writer.WriteLine("0.0")
        writer.WriteLine("20")
        writer.WriteLine("0.0")
        writer.WriteLine("30")
        writer.WriteLine("0.0")
        writer.WriteLine("3")
        writer.WriteLine("*Model_Space")
        ' Group 1 is the external reference path, and it is written empty because these blocks are
        ' local.
        writer.WriteLine("1")
        writer.WriteLine("")
        writer.WriteLine("0")
        writer.WriteLine("ENDBLK")
        writer.WriteLine("5")
        writer.WriteLine(GetNextHandle())
        writer.WriteLine("330")
        writer.WriteLine(modelSpaceRecHandle)
        writer.WriteLine("100")
        writer.WriteLine("AcDbEntity")
        writer.WriteLine("8")
        writer.WriteLine("0")
        writer.WriteLine("100")
        writer.WriteLine("AcDbBlockEnd")

        ' *Paper_Space block
        writer.WriteLine("0")
        writer.WriteLine("BLOCK")
        writer.WriteLine("5")
        writer.WriteLine(GetNextHandle())
        writer.WriteLine("330")
        writer.WriteLine(paperSpaceRecHandle)
        writer.WriteLine("100")
        writer.WriteLine("AcDbEntity")
        writer.WriteLine("8")
        writer.WriteLine("0")
        writer.WriteLine("100")
        writer.WriteLine("AcDbBlockBegin")
        writer.WriteLine("2")
        writer.WriteLine("*Paper_Space")
        writer.WriteLine("70")
        writer.WriteLine("0")
        writer.WriteLine("10")
        writer.WriteLine("0.0")
        writer.WriteLine("20")
        writer.WriteLine("0.0")
        writer.WriteLine("30")
        writer.WriteLine("0.0")
        writer.WriteLine("3")
        writer.WriteLine("*Paper_Space")
        writer.WriteLine("1")
        writer.WriteLine("")
        writer.WriteLine("0")
        writer.WriteLine("ENDBLK")
        writer.WriteLine("5")
        writer.WriteLine(GetNextHandle())
        writer.WriteLine("330")
        writer.WriteLine(paperSpaceRecHandle)
        writer.WriteLine("100")
        writer.WriteLine("AcDbEntity")
        writer.WriteLine("8")
        writer.WriteLine("0")
        writer.WriteLine("100")
        writer.WriteLine("AcDbBlockEnd")

        ' Export named block definitions for all referenced block instances
        ' This ensures uniquely named sub-block copies (e.g. BLOCK_2) are
        ' defined in the BLOCKS section so their INSERT references resolve.
        Dim exportedBlocks As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each ent As Entity In Entities
            If TypeOf ent Is BlockReference Then
                exportedBlocks.Add(CType(ent, BlockReference).BlockName)
            End If
        Next

        For Each blkName As String In exportedBlocks
            Dim blk = BlockManager.GetBlock(blkName)
            ' Names that BlockManager cannot resolve are skipped, so no empty definition is
            ' written for them.
            If blk Is Nothing Then Continue For

            writer.WriteLine("0")
            writer.WriteLine("BLOCK")
            writer.WriteLine("5")
            writer.WriteLine(GetNextHandle())
            writer.WriteLine("330")
            writer.WriteLine(modelSpaceRecHandle)
            writer.WriteLine("100")
            writer.WriteLine("AcDbEntity")
            writer.WriteLine("8")
            writer.WriteLine("0")
            writer.WriteLine("100")
            writer.WriteLine("AcDbBlockBegin")
            writer.WriteLine("2")
            writer.WriteLine(blkName)
            writer.WriteLine("70")
            writer.WriteLine("0")
            writer.WriteLine("10")
            ' The block base point becomes group 10/20, which is the point that an INSERT's
            ' insertion point maps onto.
            writer.WriteLine(SafeFormat(blk.BasePoint.X))
            writer.WriteLine("20")
            writer.WriteLine(SafeFormat(blk.BasePoint.Y))
            writer.WriteLine("30")
            writer.WriteLine("0.0")
            writer.WriteLine("3")
            writer.WriteLine(blkName)
            writer.WriteLine("1")
            writer.WriteLine("")

            For Each ent As Entity In blk.Entities
                ' Each block member goes through the same dispatcher as top-level entities, so it
                ' receives its own handle and the same color, linetype and lineweight mapping.
                WriteEntityToDXFByType(writer, ent)
            Next

            writer.WriteLine("0")
            writer.WriteLine("ENDBLK")
            writer.WriteLine("5")
            writer.WriteLine(GetNextHandle())
            writer.WriteLine("330")
            writer.WriteLine(modelSpaceRecHandle)
            writer.WriteLine("100")
            writer.WriteLine("AcDbEntity")
            writer.WriteLine("8")
            writer.WriteLine("0")
            writer.WriteLine("100")
            writer.WriteLine("AcDbBlockEnd")
        Next

        ' BLOCKS section end
        writer.WriteLine("0")
        writer.WriteLine("ENDSEC")
    End Sub

    ' Add method to export block references
    Private Sub WriteBlockReferenceToDXF(ByVal writer As System.IO.StreamWriter, ByVal blockRef As BlockReference)
        ' A reference with no block name would produce an INSERT that no definition could match,
        ' so it is silently skipped.
        If blockRef Is Nothing OrElse String.IsNullOrEmpty(blockRef.BlockName) Then
            Return
        End If

        writer.WriteLine("0")
        writer.WriteLine("INSERT")
        writer.WriteLine("5")
        writer.WriteLine(GetNextHandle())
        writer.WriteLine("100")
        writer.WriteLine("AcDbEntity")
        writer.WriteLine("8")
        writer.WriteLine(blockRef.Layer)
        writer.WriteLine("62")
        writer.WriteLine(GetDXFColorCode(blockRef.Color))
        writer.WriteLine("6")
        writer.WriteLine(GetDXFLineTypeCode(blockRef.LineType))
        writer.WriteLine("370")
        writer.WriteLine(GetSafeLineWeightCode(blockRef.LineWeight))
        writer.WriteLine("100")
        writer.WriteLine("AcDbBlockReference")
        writer.WriteLine("2")
        writer.WriteLine(blockRef.BlockName) ' Block name
        writer.WriteLine("10")
        writer.WriteLine(SafeFormat(blockRef.InsertionPoint.X)) ' Insert X
        writer.WriteLine("20")
        writer.WriteLine(SafeFormat(blockRef.InsertionPoint.Y)) ' Insert Y
        writer.WriteLine("30")
        writer.WriteLine("0.0") ' Insert Z
        ' Ensure scale values are always written and valid (not NaN, not zero)
        Dim scaleX As Single = If(Single.IsNaN(blockRef.ScaleX) OrElse blockRef.ScaleX = 0.0F, 1.0F, blockRef.ScaleX)
        Dim scaleY As Single = If(Single.IsNaN(blockRef.ScaleY) OrElse blockRef.ScaleY = 0.0F, 1.0F, blockRef.ScaleY)
        writer.WriteLine("41")
        writer.WriteLine(SafeFormat(scaleX)) ' X Scale
        writer.WriteLine("42")
        writer.WriteLine(SafeFormat(scaleY)) ' Y Scale
        writer.WriteLine("43")
        writer.WriteLine("1.0") ' Z Scale
        writer.WriteLine("50")
        ' Rotation is written as stored, with no normalization, unlike the arc angles.
        writer.WriteLine(SafeFormat(blockRef.Rotation)) 'Rotation angle
    End Sub

    ' Add method to write any entity type (for block definitions)
    Private Sub WriteEntityToDXFByType(ByVal writer As System.IO.StreamWriter, ByVal ent As Entity)
        ' The first matching TypeOf wins, so a type that derives from a type checked earlier would
        ' go to the earlier writer; derived types need to be tested before their bases. Entities
        ' matching no branch write nothing.
        If TypeOf ent Is LineEntity Then
            WriteLineEntityToDXF(writer, CType(ent, LineEntity))
        ElseIf TypeOf ent Is TextEntity Then
            WriteTextEntityToDXF(writer, CType(ent, TextEntity))
        ElseIf TypeOf ent Is CircleEntity Then
            WriteCircleEntityToDXF(writer, CType(ent, CircleEntity))
        ElseIf TypeOf ent Is RectangleEntity Then
            WriteRectangleEntityToDXF(writer, CType(ent, RectangleEntity))
        ElseIf TypeOf ent Is PolylineEntity Then
            WritePolylineEntityToDXF(writer, CType(ent, PolylineEntity))
        ElseIf TypeOf ent Is PolygonEntity Then
            WritePolygonEntityToDXF(writer, CType(ent, PolygonEntity))
        ElseIf TypeOf ent Is MultilineEntity Then
            WriteMultilineEntityToDXF(writer, CType(ent, MultilineEntity))
        ElseIf TypeOf ent Is ArcEntity Then
            WriteArcEntityToDXF(writer, CType(ent, ArcEntity))
        ElseIf TypeOf ent Is EllipseEntity Then
            WriteEllipseEntityToDXF(writer, CType(ent, EllipseEntity))
        ElseIf TypeOf ent Is SplineEntity Then
            WriteSplineEntityToDXF(writer, CType(ent, SplineEntity))
        ElseIf TypeOf ent Is HatchEntity Then
            WriteHatchToDXF(writer, CType(ent, HatchEntity))
        ElseIf TypeOf ent Is PointEntity Then
            WritePointEntityToDXF(writer, CType(ent, PointEntity))
        ElseIf TypeOf ent Is BlockReference Then
            WriteBlockReferenceToDXF(writer, CType(ent, BlockReference))
        ElseIf TypeOf ent Is LinearDimensionEntity Then
            WriteLinearDimensionToDXF(writer, CType(ent, LinearDimensionEntity))
        ElseIf TypeOf ent Is AlignedDimensionEntity Then
            WriteAlignedDimensionToDXF(writer, CType(ent, AlignedDimensionEntity))
        ElseIf TypeOf ent Is AngularDimensionEntity Then
            WriteAngularDimensionToDXF(writer, CType(ent, AngularDimensionEntity))
        End If
    End Sub

    ' Helper function to map color names to indexes
    Private Function GetDXFColorCode(ByVal colorName As String) As Integer
        ' Handle "ByLayer" specially - code 256 means layer color
        If colorName = "ByLayer" Then Return 256

        Select Case colorName.ToLower()
            ' Color index 7 is shown as black or white depending on the background, so both names
            ' map to it.
            Case "black", "white" : Return 7
            Case "red" : Return 1
            Case "yellow" : Return 2
            Case "green" : Return 3
            Case "cyan" : Return 4
            Case "blue" : Return 5
            Case "magenta" : Return 6
            Case Else : Return 256
        End Select
    End Function

    ' Helper function to map linetype names to DXF linetype names
    Private Function GetDXFLineTypeCode(ByVal lineType As String) As String
        If String.IsNullOrEmpty(lineType) Then Return "BYLAYER"

        ' Input is trimmed and lowercased before matching, so " Dashed " gives DASHED, while a
        ' spelling such as "dash dot" with a space matches no case and falls back to BYLAYER.
        Select Case lineType.ToLowerInvariant().Trim()
            Case "bylayer" : Return "BYLAYER"
            Case "byblock" : Return "BYBLOCK"
            Case "continuous", "solid" : Return "CONTINUOUS"
            Case "dashed", "dash" : Return "DASHED"
            Case "dotted", "dot" : Return "DOT"
            Case "dashdot" : Return "DASHDOT"
            Case "dashdotdot" : Return "DASHDOTDOT"
            Case Else : Return "BYLAYER"  ' Default to BYLAYER for unknown types
        End Select
    End Function

    ''' <summary>
    ''' Converts millimeters to hundredths of a millimeter and rounds up to the next standard DXF
    ''' lineweight: 0.22 becomes 22 and maps to 25, 0.55 becomes 55 and maps to 60.
    ''' </summary>
    Private Function GetDXFLineWeightCode(ByVal lineWeight As Single) As Integer
        ' CAD line weights in 1/100 mm, mapped to a standard DXF code.
        Dim targetWeight As Integer = CInt(lineWeight * 100)

        ' Weights of 5 or less, including zero and negative input, return -3, the DXF code for the
        ' default lineweight.
        If targetWeight <= 5 Then Return -3
        If targetWeight <= 9 Then Return 9
        If targetWeight <= 13 Then Return 13
        If targetWeight <= 15 Then Return 15
        If targetWeight <= 18 Then Return 18
        If targetWeight <= 20 Then Return 20
        If targetWeight <= 25 Then Return 25
        If targetWeight <= 30 Then Return 30
        If targetWeight <= 35 Then Return 35
        If targetWeight <= 40 Then Return 40
        If targetWeight <= 50 Then Return 50
        If targetWeight <= 53 Then Return 53
        If targetWeight <= 60 Then Return 60
        If targetWeight <= 70 Then Return 70
        If targetWeight <= 80 Then Return 80
        If targetWeight <= 90 Then Return 90
        If targetWeight <= 100 Then Return 100
        If targetWeight <= 106 Then Return 106
        If targetWeight <= 120 Then Return 120
        If targetWeight <= 140 Then Return 140
        If targetWeight <= 158 Then Return 158
        If targetWeight <= 200 Then Return 200

        ' Anything heavier than 2.00 mm is capped at 200, the largest standard lineweight.
        Return 200 ' Maximum allowed
    End Function

#End Region

End Class
