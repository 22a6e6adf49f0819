' Models a linear dimension between two measured world points and turns it into screen drawing,
' hit-test geometry, an inline-editor rectangle, or a list of plain line and text entities.
' GetDimensionLinePosition is the common base: it offsets the measured points by
' DimensionLineOffset plus a clearance from the resolved style. Draw, GetEditableTextBounds and
' Explode then repeat the same steps in order: pick a text side, resolve the style, format the
' label, cut a gap for centred text, place ticks and rotate the text. Style lookup goes through
' the shared DimensionStyleManager and TextStyleManager instances, so output changes whenever
' those collections or their active styles change.
Imports System.Drawing.Drawing2D
Imports System.Globalization

''' <summary>Linear dimension entity (aligned/horizontal/vertical).</summary>
Public Class LinearDimensionEntity
    Inherits Entity

    ''' <summary>
    ''' First measured point; for horizontal and vertical dimensions it also sets the dimension
    ''' line's Y or X reference.
    ''' </summary>
    Public Property StartPoint As PointF
    Public Property EndPoint As PointF
    ''' <summary>
    ''' Distance in world units from the measured points to the dimension line, before
    ''' GetDimensionLinePosition adds or subtracts the style's text clearance.
    ''' </summary>
    Public Property DimensionLineOffset As Single = 10.0F
    ''' <summary>
    ''' In the code shown this only feeds the ComputeBoundingBox margin and Clone; rendered text
    ''' height comes from the style's TextHeightM.
    ''' </summary>
    Public Property TextHeight As Single = 0.25F
    ''' <summary>
    ''' Empty means show the measured value; otherwise every "&lt;&gt;" in it is replaced by that
    ''' value, and without "&lt;&gt;" the text is shown as is.
    ''' </summary>
    Public Property TextOverride As String = ""
    ''' <summary>
    ''' Compared case-insensitively against "horizontal" and "vertical"; any other value is measured
    ''' and drawn as aligned.
    ''' </summary>
    Public Property DimensionOrientation As String = "aligned"
    ''' <summary>
    ''' Matched case-insensitively against the style manager's list; an unmatched name falls back to
    ''' the active style when resolved.
    ''' </summary>
    Public Property DimensionStyleName As String = "Plan (1/50)"
    ''' <summary>
    ''' World point used as the text centre when set, which skips the alignment-based placement in
    ''' Draw, Explode and GetEditableTextBounds.
    ''' </summary>
    Public Property TextPositionOverride As PointF? = Nothing

    ''' <summary>
    ''' Defaults to a 10-unit horizontal span from the origin, so a fresh instance draws even before
    ''' points are assigned.
    ''' </summary>
    Public Sub New()
        StartPoint = New PointF(0, 0)
        EndPoint = New PointF(10, 0)

        ' Set default active dimension style from manager
        If DimensionStyleManager.Instance?.ActiveStyle IsNot Nothing Then
            ' Only the constructor copies the active style name; later changes to the active style
            ' do not rename an existing dimension.
            DimensionStyleName = DimensionStyleManager.Instance.ActiveStyle.Name
        End If
    End Sub

    ''' <summary>
    ''' Runs the parameterless constructor first so the style name default is applied before the
    ''' points are replaced.
    ''' </summary>
    Public Sub New(startPt As PointF, endPt As PointF)
        Me.New()
        Me.StartPoint = startPt
        Me.EndPoint = endPt
    End Sub

    ''' <summary>
    ''' Resolves the effective DimensionStyle for this entity.
    ''' Returns the resolved style; outTextStyle receives the TextStyle.
    ''' </summary>
    Private Function ResolveDimensionStyle(ByRef outTextStyle As TextStyle) As DimensionStyle
        ' Lookup is linear and the first case-insensitive match wins, so duplicate style names
        ' resolve to the earliest in the list.
        Dim dimStyle As DimensionStyle = Nothing
        Dim dimStyles = DimensionStyleManager.Instance.Styles
        If dimStyles IsNot Nothing Then
            For i As Integer = 0 To dimStyles.Count - 1
                Dim candidate = dimStyles(i)
                If candidate IsNot Nothing AndAlso
               String.Equals(candidate.Name, DimensionStyleName, StringComparison.OrdinalIgnoreCase) Then
                    dimStyle = candidate
                    Exit For
                End If
            Next
        End If
        ' If no name matches, the active dimension style is used; callers read members of the
        ' result without a null test.
        If dimStyle Is Nothing Then dimStyle = DimensionStyleManager.Instance.ActiveStyle

        ' The text style is looked up by the dimension style's TextStyleName, then falls back to
        ' the active text style; it stays Nothing only when that is also missing.
        outTextStyle = Nothing
        Dim textStyles = TextStyleManager.Instance.Styles
        If dimStyle IsNot Nothing AndAlso textStyles IsNot Nothing Then
            For j As Integer = 0 To textStyles.Count - 1
                Dim ts = textStyles(j)
                If ts IsNot Nothing AndAlso
               String.Equals(ts.Name, dimStyle.TextStyleName, StringComparison.OrdinalIgnoreCase) Then
                    outTextStyle = ts
                    Exit For
                End If
            Next
        End If
        If outTextStyle Is Nothing Then outTextStyle = TextStyleManager.Instance.ActiveStyle
        Return dimStyle
    End Function

    ''' <summary>
    ''' Returns the final world-coordinate positions of the two dimension-line endpoints.
    ''' </summary>
    Public Function GetDimensionLinePosition() As (PointF, PointF)
        ' Every call resolves styles again, so moving or editing styles is reflected on the next
        ' redraw without any cached state.
        Dim textStyle As TextStyle = Nothing
        Dim dimStyle = ResolveDimensionStyle(textStyle)

        ' Re-compute clearance so text never overlaps the dimension line
        Dim textAreaHalfH As Single = dimStyle.TextHeightM + dimStyle.TextGapM
        ' A null alignment is treated as "Top".
        Dim vAlign As String = If(dimStyle.TextVerticalAlignment, "Top")
        Dim effOffset As Single = DimensionLineOffset
        If vAlign = "Top" Then
            effOffset += textAreaHalfH
        ElseIf vAlign = "Bottom" Then
            effOffset -= textAreaHalfH
        End If

        ' Lower-cased so orientation matching ignores case.
        Dim orient = DimensionOrientation.ToLowerInvariant()
        Dim p1, p2 As PointF

        Select Case orient
            Case "horizontal"
                ' Both endpoints share StartPoint's Y shifted by the offset, so EndPoint's Y never
                ' moves the line, only its X does.
                Dim yRef As Single = StartPoint.Y + effOffset
                p1 = New PointF(StartPoint.X, yRef)
                p2 = New PointF(EndPoint.X, yRef)
            Case "vertical"
                ' Mirrors the horizontal case: both endpoints take StartPoint's X plus the offset
                ' and keep their own Y values.
                Dim xRef As Single = StartPoint.X + effOffset
                p1 = New PointF(xRef, StartPoint.Y)
                p2 = New PointF(xRef, EndPoint.Y)
            Case Else
                Dim dx As Single = EndPoint.X - StartPoint.X
                Dim dy As Single = EndPoint.Y - StartPoint.Y
                Dim len As Single = CSng(Math.Sqrt(dx * dx + dy * dy))
                ' Coincident points return the unshifted points, which callers then treat as a
                ' zero-length line.
                If len < 0.0001F Then Return (StartPoint, EndPoint)
                ' Left-hand unit normal of Start→End. Example: Start (0,0), End (10,0) gives
                ' normal (0,1), so an effective offset of 10.35 puts the line from (0,10.35) to
                ' (10,10.35).
                Dim normalX As Single = -dy / len
                Dim normalY As Single = dx / len
                p1 = New PointF(StartPoint.X + normalX * effOffset, StartPoint.Y + normalY * effOffset)
                p2 = New PointF(EndPoint.X + normalX * effOffset, EndPoint.Y + normalY * effOffset)
        End Select
        Return (p1, p2)
    End Function

    ''' <summary>
    ''' Calculates the measured distance without style scale multiplication.
    ''' </summary>
    Public Function GetMeasuredDistance() As Single
        ' Uses the same orientation rules as GetDimensionLinePosition. Example: Start (0,0), End
        ' (3,4) measures 3 horizontal, 4 vertical and 5 aligned; style Scale is applied by the
        ' callers.
        Dim orient = DimensionOrientation.ToLowerInvariant()
        Select Case orient
            Case "horizontal"
                Return Math.Abs(EndPoint.X - StartPoint.X)
            Case "vertical"
                Return Math.Abs(EndPoint.Y - StartPoint.Y)
            Case Else
                Dim dx As Single = EndPoint.X - StartPoint.X
                Dim dy As Single = EndPoint.Y - StartPoint.Y
                Return CSng(Math.Sqrt(dx * dx + dy * dy))
        End Select
    End Function

    ''' <summary>
    ''' Returns the editable text bounds in CURRENT SCREEN coordinates.
    ''' Uses the same text placement as Draw to keep the inline editor
    ''' on the dimension text.
    ''' </summary>
    Public Shadows Function GetEditableTextBounds(zoomLevel As Single) As RectangleF
        ' Clamped so font sizes and offsets never become zero or negative.
        If zoomLevel < 0.0001F Then zoomLevel = 0.0001F

        ' Get offset dimension line points
        Dim dimLinePosition = GetDimensionLinePosition()
        Dim dimP1 = dimLinePosition.Item1
        Dim dimP2 = dimLinePosition.Item2

        ' Project to screen coordinates
        Dim dimSp1 = WorldToScreen(dimP1)
        ' Direction and normal are built in screen space because the text is laid out in pixels.
        Dim dimSp2 = WorldToScreen(dimP2)

        ' Compute screen line direction
        Dim sdx As Single = dimSp2.X - dimSp1.X
        Dim sdy As Single = dimSp2.Y - dimSp1.Y
        Dim slenPx As Single = CSng(Math.Sqrt(sdx * sdx + sdy * sdy))

        ' A zero-length screen line falls back to a horizontal direction, so later math never
        ' divides by zero.
        Dim ux As Single = 1.0F
        Dim uy As Single = 0.0F
        If slenPx > 0.0001F Then
            ux = sdx / slenPx
            uy = sdy / slenPx
        End If

        ' Text always on upper side of dimension line
        Dim nx As Single = -uy
        Dim ny As Single = ux

        ' Keep the normal pointing up on screen for mostly horizontal lines;
        ' for mostly vertical lines choose the side from the line direction.
        If Math.Abs(ny) > 0.3F Then
            ' Mostly horizontal dimension line.
            If ny > 0F Then
                nx = -nx
                ny = -ny
            End If
        Else
            ' Mostly vertical dimension line.
            Dim upperPointsDown As Boolean = (dimSp1.Y > dimSp2.Y)
            If upperPointsDown Then
                If nx > 0F Then
                    nx = -nx
                    ny = -ny
                End If
            Else
                If nx < 0F Then
                    nx = -nx
                    ny = -ny
                End If
            End If
        End If

        ' Get resolved dimension style
        Dim textStyle As TextStyle = Nothing
        Dim dimStyle = ResolveDimensionStyle(textStyle)

        ' Compute screen text height (matching Draw logic)
        Dim screenTextHeightEdit As Single = Math.Max(1.0F, dimStyle.TextHeightM * zoomLevel)
        Dim screenTextGap As Single = dimStyle.TextGapM * zoomLevel

        ' Get text value
        Dim measuredDistance As Single = GetMeasuredDistance()
        ' A non-positive or tiny style scale counts as 1. Example: distance 5, scale 1, Precision
        ' 2 gives "5.00" under invariant culture, so the decimal separator is always a period.
        Dim scale As Single = If(dimStyle.Scale <= 0.0001F, 1.0F, dimStyle.Scale)
        Dim valueInM As Single = measuredDistance * scale
        Dim precision As Integer = dimStyle.Precision
        Dim formatStr As String = "F" & precision.ToString()
        Dim textValue As String = valueInM.ToString(formatStr, CultureInfo.InvariantCulture)

        ' Use TextOverride if user has set a custom label, else use dimension value
        ' A <> placeholder in the override is replaced with the dimension value
        Dim dimText As String
        If String.IsNullOrEmpty(TextOverride) Then
            dimText = textValue
        ElseIf TextOverride.Contains("<>") Then
            ' Example: override "<> m" with value "5.00" gives "5.00 m".
            dimText = TextOverride.Replace("<>", textValue)
        Else
            dimText = TextOverride
        End If

        ' Create font and measure text size (must match render)
        Dim fontStyle As Drawing.FontStyle = If(textStyle IsNot Nothing, textStyle.FontStyle, Nothing)
        Dim font As Font = GdiResourceCache.GetFont(If(textStyle IsNot Nothing, textStyle.FontFamily, "Arial"), screenTextHeightEdit, fontStyle)
        Dim textSize As SizeF
        ' Measures first with the shared measure graphics, then with a throwaway 1×1 bitmap, and
        ' as a last resort estimates 0.6 × height per character by 1.2 × height. Example: "5.00"
        ' at 10 px estimates 24 × 12.
        Dim mg = TextEntity.GetMeasureGraphics()
        If mg IsNot Nothing AndAlso font IsNot Nothing Then
            textSize = mg.MeasureString(dimText, font)
        ElseIf font IsNot Nothing Then
            Using bmp As New Bitmap(1, 1), g As Graphics = Graphics.FromImage(bmp)
                textSize = g.MeasureString(dimText, font)
            End Using
        Else
            textSize = New SizeF(dimText.Length * screenTextHeightEdit * 0.6F, screenTextHeightEdit * 1.2F)
        End If

        ' Text position on dimension line (same as Draw)
        Dim textBaseX As Single = (dimSp1.X + dimSp2.X) * 0.5F
        Dim textBaseY As Single = (dimSp1.Y + dimSp2.Y) * 0.5F

        Dim textScreenPos As PointF
        If TextPositionOverride.HasValue Then
            ' An override position is converted to screen coordinates directly and no side or
            ' horizontal shift is applied.
            textScreenPos = WorldToScreen(TextPositionOverride.Value)
        Else
            ' Place text relative to the dimension line based on TextVerticalAlignment:
            ' "Top"    = above the line
            ' "Center" = centred on the line
            ' "Bottom" = below the line
            Dim sideWeight As Single = 1.0F
            If dimStyle.TextVerticalAlignment = "Bottom" Then sideWeight = -1.0F
            If dimStyle.TextVerticalAlignment = "Center" Then sideWeight = 0.0F
            Dim horizWeight As Single = 0.0F
            ' Left/Right shift by the same capped gapHalf as Draw.
            Dim gapHalf As Single = Math.Min((textSize.Width * Math.Abs(ux) + textSize.Height * Math.Abs(uy)) * 0.5F + screenTextGap, slenPx * 0.45F)
            If dimStyle.TextHorizontalAlignment = "Left" Then horizWeight = gapHalf
            If dimStyle.TextHorizontalAlignment = "Right" Then horizWeight = -gapHalf

            ' Perpendicular offset = half the text height plus the text gap.
            Dim effectiveHalfH As Single = textSize.Height * 0.5F + screenTextGap
            Dim sideOffset As Single = effectiveHalfH * sideWeight
            textScreenPos = New PointF(
                textBaseX + nx * sideOffset + ux * horizWeight,
                textBaseY + ny * sideOffset + uy * horizWeight
            )
        End If

        ' Center the text box at textScreenPos
        Return New RectangleF(textScreenPos.X - textSize.Width * 0.5F, textScreenPos.Y - textSize.Height * 0.5F, textSize.Width, textSize.Height)
    End Function

    Protected Overrides Function ComputeBoundingBox() As RectangleF
        Dim dimLinePosition = GetDimensionLinePosition()
        Dim dimP1 = dimLinePosition.Item1
        Dim dimP2 = dimLinePosition.Item2
        ' Encloses both measured points and both dimension-line endpoints; text outside them is
        ' only covered by the margin.
        Dim minX As Single = Math.Min(Math.Min(StartPoint.X, EndPoint.X), Math.Min(dimP1.X, dimP2.X))
        Dim minY As Single = Math.Min(Math.Min(StartPoint.Y, EndPoint.Y), Math.Min(dimP1.Y, dimP2.Y))
        Dim maxX As Single = Math.Max(Math.Max(StartPoint.X, EndPoint.X), Math.Max(dimP1.X, dimP2.X))
        Dim maxY As Single = Math.Max(Math.Max(StartPoint.Y, EndPoint.Y), Math.Max(dimP1.Y, dimP2.Y))
        ' Margin is 1.5 × the entity's TextHeight with a floor of 0.5. Example: TextHeight 0.25
        ' gives 0.375, so 0.5 is used.
        Dim margin As Single = Math.Max(TextHeight * 1.5F, 0.5F)
        Return New RectangleF(minX - margin, minY - margin, maxX - minX + 2.0F * margin, maxY - minY + 2.0F * margin)
    End Function

    Public Overrides Sub Draw(g As Graphics, layerManager As LayerManager)
        ' Nothing is drawn when hidden, when no layer manager is given, or when Entity.CurrentForm
        ' is not set.
        If Not (IsVisible AndAlso layerManager IsNot Nothing) OrElse Entity.CurrentForm Is Nothing Then Return

        Dim dimLinePosition = GetDimensionLinePosition()
        Dim dimP1 = dimLinePosition.Item1
        Dim dimP2 = dimLinePosition.Item2
        Dim wdx As Single = dimP2.X - dimP1.X
        Dim wdy As Single = dimP2.Y - dimP1.Y
        Dim worldLen As Single = CSng(Math.Sqrt(wdx * wdx + wdy * wdy))
        ' A zero-length dimension line draws nothing. Example: a horizontal dimension whose points
        ' share the same X has p1 = p2.
        If worldLen < 0.0001F Then Return

        ' Project to screen coordinates
        Dim sp1 = WorldToScreen(StartPoint)
        Dim sp2 = WorldToScreen(EndPoint)
        Dim dimSp1 = WorldToScreen(dimP1)
        Dim dimSp2 = WorldToScreen(dimP2)
        ' Absolute value and a floor keep every pixel size below positive and non-zero.
        Dim zoom As Single = Math.Max(0.0001F, Math.Abs(GetZoomLevel()))

        ' Compute screen line direction
        Dim sdx As Single = dimSp2.X - dimSp1.X
        Dim sdy As Single = dimSp2.Y - dimSp1.Y
        Dim slenPx As Single = CSng(Math.Sqrt(sdx * sdx + sdy * sdy))

        Dim ux As Single = 1.0F
        Dim uy As Single = 0.0F
        If slenPx > 0.0001F Then
            ux = sdx / slenPx
            uy = sdy / slenPx
        End If

        ' Text always on upper side of dimension line
        Dim nx As Single = -uy
        Dim ny As Single = ux

        If Math.Abs(ny) > 0.3F Then
            ' Mostly horizontal dimension line.
            If ny > 0F Then
                nx = -nx
                ny = -ny
            End If
        Else
            ' Mostly vertical dimension line.
            Dim upperPointsDown As Boolean = (dimSp1.Y > dimSp2.Y)
            If upperPointsDown Then
                If nx > 0F Then
                    nx = -nx
                    ny = -ny
                End If
            Else
                If nx < 0F Then
                    nx = -nx
                    ny = -ny
                End If
            End If
        End If

        ' Get resolved dimension style
        Dim textStyle As TextStyle = Nothing
        Dim dimStyle = ResolveDimensionStyle(textStyle)

        ' Text is held at 1 px and arrows at 2 px minimum; gaps and extension overshoot scale
        ' freely and may round to nothing at low zoom.
        Dim screenTextHeight As Single = Math.Max(1.0F, dimStyle.TextHeightM * zoom)
        Dim screenArrowSize As Single = Math.Max(2.0F, dimStyle.ArrowSizeM * zoom)
        Dim screenTextGap As Single = dimStyle.TextGapM * zoom
        Dim screenExtGap As Single = dimStyle.ExtLineGapM * zoom
        Dim screenExtExtend As Single = dimStyle.ExtLineExtendM * zoom
        Dim fontFamilyName As String = If(textStyle IsNot Nothing, textStyle.FontFamily, "Arial")
        Dim textFontStyle As Drawing.FontStyle = If(textStyle IsNot Nothing, textStyle.FontStyle, Drawing.FontStyle.Regular)

        ' Get text value
        Dim measuredDistance As Single = GetMeasuredDistance()
        Dim scale As Single = If(dimStyle.Scale <= 0.0001F, 1.0F, dimStyle.Scale)
        Dim valueInM As Single = measuredDistance * scale
        Dim precision As Integer = dimStyle.Precision
        Dim formatStr As String = "F" & precision.ToString()
        Dim textValue As String = valueInM.ToString(formatStr, CultureInfo.InvariantCulture)

        Dim dimText As String
        If String.IsNullOrEmpty(TextOverride) Then
            dimText = textValue
        ElseIf TextOverride.Contains("<>") Then
            dimText = TextOverride.Replace("<>", textValue)
        Else
            dimText = TextOverride
        End If

        Dim lineColor As Drawing.Color = GetEffectiveColor(layerManager)
        Dim penWidth As Single = 1.0F
        ' Line weight display is used when enabled or when no form exists; otherwise lines are a
        ' fixed 1 px. Selection adds 1 px and turns the entity red.
        If Form1.CurrentForm Is Nothing OrElse Form1.CurrentForm.LwtDisplayEnabled Then penWidth = Math.Max(0.75F, GetEffectiveLineWeight(layerManager) * 0.5F)
        If IsSelected Then
            lineColor = Drawing.Color.Red
            penWidth += 1.0F
        End If

        ' Extension lines
        Dim extPen As Pen = GdiResourceCache.GetPen(lineColor, Math.Max(0.75F, penWidth * 0.8F), Nothing)
        DrawExtensionLine(g, extPen, sp1, dimSp1, screenExtGap, screenExtExtend)
        DrawExtensionLine(g, extPen, sp2, dimSp2, screenExtGap, screenExtExtend)

        Dim font As Font = GdiResourceCache.GetFont(fontFamilyName, screenTextHeight, textFontStyle)
        ' Measures with the target Graphics; if no font is returned it uses the same 0.6/1.2
        ' character estimate as GetEditableTextBounds.
        Dim textSize As SizeF = If(font IsNot Nothing, g.MeasureString(dimText, font), New SizeF(dimText.Length * screenTextHeight * 0.6F, screenTextHeight * 1.2F))

        Dim textBaseX As Single = (dimSp1.X + dimSp2.X) * 0.5F
        Dim textBaseY As Single = (dimSp1.Y + dimSp2.Y) * 0.5F

        ' Width of the rotated text along the dimension line
        Dim angleRad As Single = CSng(Math.Atan2(uy, ux))
        Dim absCos As Single = Math.Abs(CSng(Math.Cos(angleRad)))
        Dim absSin As Single = Math.Abs(CSng(Math.Sin(angleRad)))
        Dim rotW As Single = textSize.Width * absCos + textSize.Height * absSin

        ' Only "Center" text breaks the dimension line; "Top" and "Bottom" text sits beside an
        ' unbroken line.
        Dim centerText As Boolean = dimStyle.TextVerticalAlignment = "Center"
        Dim gapHalf As Single = rotW * 0.5F + screenTextGap
        Dim maxGapHalf As Single = slenPx * 0.45F
        ' Example: on a 100 px line with wide text, gapHalf is capped at 45, leaving two 5 px end
        ' segments.
        If gapHalf > maxGapHalf Then gapHalf = maxGapHalf
        Dim gapStart As New PointF(textBaseX - ux * gapHalf, textBaseY - uy * gapHalf)
        Dim gapEnd As New PointF(textBaseX + ux * gapHalf, textBaseY + uy * gapHalf)

        ' Dimension line, broken around centred text
        Dim dimPen As Pen = GdiResourceCache.GetPen(lineColor, penWidth, Nothing)
        If centerText Then
            ' End segments of 0.5 px or less are skipped so no dot-sized strokes are drawn.
            If DistancePx(dimSp1, gapStart) > 0.5F Then g.DrawLine(dimPen, dimSp1, gapStart)
            If DistancePx(gapEnd, dimSp2) > 0.5F Then g.DrawLine(dimPen, gapEnd, dimSp2)
        Else
            g.DrawLine(dimPen, dimSp1, dimSp2)
        End If

        ' Ticks
        Dim minTickGap As Single = screenArrowSize * 0.6F
        ' A tick moves to the gap edge when the remaining end segment is shorter than 60% of the
        ' arrow size. Example: arrow 10 px gives a 6 px limit, so the 5 px segments above put both
        ' ticks at the gap edges.
        Dim tick1 As PointF = If(centerText AndAlso DistancePx(dimSp1, gapStart) < minTickGap, gapStart, dimSp1)
        Dim tick2 As PointF = If(centerText AndAlso DistancePx(gapEnd, dimSp2) < minTickGap, gapEnd, dimSp2)
        DrawIntegralTick(g, lineColor, penWidth, tick1, ux, uy, screenArrowSize)
        DrawIntegralTick(g, lineColor, penWidth, tick2, ux, uy, screenArrowSize)

        ' Text under 3 px tall is skipped, but the lines and ticks above are still drawn.
        If screenTextHeight < 3.0F OrElse font Is Nothing Then Return

        Dim textScreenPos As PointF
        If TextPositionOverride.HasValue Then
            textScreenPos = WorldToScreen(TextPositionOverride.Value)
        Else
            Dim sideWeight As Single = 1.0F
            If dimStyle.TextVerticalAlignment = "Bottom" Then sideWeight = -1.0F
            If dimStyle.TextVerticalAlignment = "Center" Then sideWeight = 0.0F
            Dim horizWeight As Single = 0.0F
            If dimStyle.TextHorizontalAlignment = "Left" Then horizWeight = gapHalf
            If dimStyle.TextHorizontalAlignment = "Right" Then horizWeight = -gapHalf
            Dim sideOffset As Single = (textSize.Height * 0.5F + screenTextGap) * sideWeight
            textScreenPos = New PointF(
                textBaseX + nx * sideOffset + ux * horizWeight,
                textBaseY + ny * sideOffset + uy * horizWeight
            )
        End If

        Dim textBrush As SolidBrush = GdiResourceCache.GetBrush(lineColor)
        ' Saving and restoring in Try/Finally returns the Graphics to its earlier transform even
        ' if DrawString throws, so later entities are not drawn rotated.
        Dim state As GraphicsState = g.Save()
        Try
            g.TranslateTransform(textScreenPos.X, textScreenPos.Y)
            Dim angleDeg As Single = CSng(Math.Atan2(uy, ux) * 180.0 / Math.PI)
            ' Keep text readable (never upside down)
            If angleDeg > 90.0F OrElse angleDeg < -90.0F Then angleDeg += If(angleDeg > 0F, -180.0F, 180.0F)
            g.RotateTransform(angleDeg)
            ' Drawing at minus half the size centres the text on the translated origin, matching
            ' the centred rectangle in GetEditableTextBounds.
            g.DrawString(dimText, font, textBrush, -textSize.Width * 0.5F, -textSize.Height * 0.5F)
        Finally
            g.Restore(state)
        End Try
    End Sub

    ''' <summary>
    ''' Starts gapSize away from the measured point and overshoots the dimension line by extraSize
    ''' along the same direction. Example: from (0,100) to (0,50) with both set to 5 draws (0,95) to
    ''' (0,45); under 0.1 px nothing is drawn.
    ''' </summary>
    Private Sub DrawExtensionLine(g As Graphics, pen As Pen, fromPt As PointF, toPt As PointF, gapSize As Single, extraSize As Single)
        Dim dx As Single = toPt.X - fromPt.X
        Dim dy As Single = toPt.Y - fromPt.Y
        Dim len As Single = CSng(Math.Sqrt(dx * dx + dy * dy))
        If len < 0.1F Then Return
        Dim dirX As Single = dx / len
        Dim dirY As Single = dy / len
        Dim lineStart As New PointF(fromPt.X + dirX * gapSize, fromPt.Y + dirY * gapSize)
        Dim lineEnd As New PointF(toPt.X + dirX * extraSize, toPt.Y + dirY * extraSize)
        g.DrawLine(pen, lineStart, lineEnd)
    End Sub

    ''' <summary>
    ''' Draws a short slash through the tip: half-length is 30% of tickLength, mostly across the
    ''' line with a 0.2 lean along it. Example: tickLength 10 gives ±(3 across, 0.6 along), about
    ''' 6.1 px in total.
    ''' </summary>
    Private Sub DrawIntegralTick(g As Graphics, col As Drawing.Color, basePenWidth As Single, tip As PointF, dirX As Single, dirY As Single, tickLength As Single)
        Dim halfLen As Single = tickLength * 0.6F * 0.5F
        Dim perpX As Single = -dirY
        Dim perpY As Single = dirX
        Dim slant As Single = 0.2F
        Dim tickStart As New PointF(tip.X - perpX * halfLen - dirX * halfLen * slant, tip.Y - perpY * halfLen - dirY * halfLen * slant)
        Dim tickEnd As New PointF(tip.X + perpX * halfLen + dirX * halfLen * slant, tip.Y + perpY * halfLen + dirY * halfLen * slant)
        Dim tickWidth As Single = Math.Max(0.8F, basePenWidth * 0.8F)
        Dim tickPen As Pen = GdiResourceCache.GetPen(col, tickWidth, Nothing)
        g.DrawLine(tickPen, tickStart, tickEnd)
    End Sub

    ''' <summary>
    ''' Plain Euclidean distance in pixels; DistWCS is the same formula for world units.
    ''' </summary>
    Private Shared Function DistancePx(p1 As PointF, p2 As PointF) As Single
        Dim dx As Single = p2.X - p1.X
        Dim dy As Single = p2.Y - p1.Y
        Return CSng(Math.Sqrt(dx * dx + dy * dy))
    End Function

    Public Overrides Function Clone() As Entity
        ' The constructor first sets the active style name, which the initializer then replaces
        ' with this entity's own name.
        Return New LinearDimensionEntity(StartPoint, EndPoint) With {
            .Layer = Me.Layer,
            .Color = Color,
            .LineType = LineType,
            .LineWeight = LineWeight,
            .LineWeightIsByLayer = LineWeightIsByLayer,
            .DimensionLineOffset = DimensionLineOffset,
            .TextOverride = TextOverride,
            .TextHeight = TextHeight,
            .DimensionOrientation = DimensionOrientation,
            .IsSelected = IsSelected,
            .DimensionStyleName = DimensionStyleName,
            .TextPositionOverride = TextPositionOverride
        }
    End Function

    Public Overrides Function GetSnapPoints() As List(Of PointF)
        Dim dimLinePosition = GetDimensionLinePosition()
        ' Order is measured start, measured end, then the two dimension-line endpoints.
        Return New List(Of PointF) From {StartPoint, EndPoint, dimLinePosition.Item1, dimLinePosition.Item2}
    End Function

    ''' <summary>
    ''' Hit-testing uses the unbroken dimension line and full extension segments in world units,
    ''' without gaps, overshoot, ticks or text.
    ''' </summary>
    Public Overrides Function IsPointOnEntity(point As PointF, tolerance As Single) As Boolean
        Dim dimLinePosition = GetDimensionLinePosition()
        If IsPointNearLine(point, dimLinePosition.Item1, dimLinePosition.Item2, tolerance) Then
            Return True
        ElseIf IsPointNearLine(point, StartPoint, dimLinePosition.Item1, tolerance) Then
            Return True
        ElseIf IsPointNearLine(point, EndPoint, dimLinePosition.Item2, tolerance) Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Overrides Function GetNearestPoint(point As PointF) As PointF
        Dim result As PointF
        Dim dimLinePosition = GetDimensionLinePosition()
        Dim dimP1 = dimLinePosition.Item1
        Dim dimP2 = dimLinePosition.Item2
        Dim dx As Single = dimP2.X - dimP1.X
        Dim dy As Single = dimP2.Y - dimP1.Y
        Dim lenSq As Single = dx * dx + dy * dy
        If lenSq < 0.0001F Then
            result = dimP1
        Else
            ' Projects onto the dimension line and clamps to its ends. Example: line
            ' (0,10)–(10,10) with point (4,3) gives t = 0.4 and (4,10); point (15,0) gives t =
            ' 1.5, clamped to (10,10).
            Dim t As Single = ((point.X - dimP1.X) * dx + (point.Y - dimP1.Y) * dy) / lenSq
            If t < 0F Then
                t = 0F
            Else
                If t > 1.0F Then t = 1.0F
            End If
            result = New PointF(dimP1.X + t * dx, dimP1.Y + t * dy)
        End If
        Return result
    End Function

    ''' <summary>
    ''' Breaks the dimension into world-coordinate lines and a text entity.
    ''' </summary>
    Public Function Explode() As List(Of Entity)
        Dim result As New List(Of Entity)()
        Dim dimLinePosition = GetDimensionLinePosition()
        Dim dimP1 = dimLinePosition.Item1
        Dim dimP2 = dimLinePosition.Item2
        Dim dx As Single = dimP2.X - dimP1.X
        Dim dy As Single = dimP2.Y - dimP1.Y
        Dim len As Single = CSng(Math.Sqrt(dx * dx + dy * dy))
        ' A degenerate dimension line explodes to an empty list rather than a stray text entity.
        If len < 0.0001F Then
            Return result
        Else
            Dim ux As Single = dx / len
            Dim uy As Single = dy / len
            Dim nx As Single = -uy
            Dim ny As Single = ux

            ' Same side choice as Draw but with the Y tests reversed, because it runs on world
            ' points instead of screen points.
            If Math.Abs(ny) > 0.3F Then
                ' Mostly horizontal dimension line.
                If ny < 0F Then
                    nx = -nx
                    ny = -ny
                End If
            Else
                ' Mostly vertical dimension line.
                Dim runsUp As Boolean = dimP1.Y < dimP2.Y
                If runsUp Then
                    If nx > 0F Then
                        nx = -nx
                        ny = -ny
                    End If
                Else
                    If nx < 0F Then
                        nx = -nx
                        ny = -ny
                    End If
                End If
            End If

            Dim textStyle As TextStyle = Nothing
            Dim dimStyle = ResolveDimensionStyle(textStyle)
            ' Text height and arrow size are held at 0.01 world units minimum so no zero-size text
            ' or ticks are created.
            Dim textHeightW As Single = Math.Max(0.01F, dimStyle.TextHeightM)
            Dim arrowSizeW As Single = Math.Max(0.01F, dimStyle.ArrowSizeM)
            Dim textGapW As Single = dimStyle.TextGapM
            Dim extGapW As Single = dimStyle.ExtLineGapM
            Dim extExtendW As Single = dimStyle.ExtLineExtendM

            ' Output order is two extension lines (each skipped if degenerate), one or two
            ' dimension-line segments, two ticks, then the text entity last.
            AddExtensionLineWCS(result, StartPoint, dimP1, extGapW, extExtendW)
            AddExtensionLineWCS(result, EndPoint, dimP2, extGapW, extExtendW)

            Dim measuredDistance As Single = GetMeasuredDistance()
            Dim scale As Single = If(dimStyle.Scale <= 0.0001F, 1.0F, dimStyle.Scale)
            Dim valueInM As Single = measuredDistance * scale
            Dim precision As Integer = dimStyle.Precision
            Dim textValue As String = valueInM.ToString("F" & precision.ToString(), CultureInfo.InvariantCulture)
            Dim dimText As String
            If String.IsNullOrEmpty(TextOverride) Then
                dimText = textValue
            ElseIf TextOverride.Contains("<>") Then
                dimText = TextOverride.Replace("<>", textValue)
            Else
                dimText = TextOverride
            End If

            ' Estimated text width in world units
            Dim textWidthW As Single = dimText.Length * textHeightW * 0.65F
            Dim midX As Single = (dimP1.X + dimP2.X) * 0.5F
            Dim midY As Single = (dimP1.Y + dimP2.Y) * 0.5F
            Dim centerText As Boolean = dimStyle.TextVerticalAlignment = "Center"
            Dim gapHalf As Single = Math.Min(textWidthW * 0.5F + textGapW, len * 0.45F)
            Dim gapStart As New PointF(midX - ux * gapHalf, midY - uy * gapHalf)
            Dim gapEnd As New PointF(midX + ux * gapHalf, midY + uy * gapHalf)

            If centerText Then
                If DistWCS(dimP1, gapStart) > 0.0001F Then result.Add(CreateDimLine(dimP1, gapStart))
                If DistWCS(gapEnd, dimP2) > 0.0001F Then result.Add(CreateDimLine(gapEnd, dimP2))
            Else
                result.Add(CreateDimLine(dimP1, dimP2))
            End If

            Dim minTickGap As Single = arrowSizeW * 0.6F
            Dim tick1 As PointF = If(centerText AndAlso DistWCS(dimP1, gapStart) < minTickGap, gapStart, dimP1)
            Dim tick2 As PointF = If(centerText AndAlso DistWCS(gapEnd, dimP2) < minTickGap, gapEnd, dimP2)
            AddIntegralTickWCS(result, tick1, ux, uy, arrowSizeW)
            AddIntegralTickWCS(result, tick2, ux, uy, arrowSizeW)

            Dim textPos As PointF
            If TextPositionOverride.HasValue Then
                ' The override is already a world point, so it is used as is.
                textPos = TextPositionOverride.Value
            Else
                Dim sideWeight As Single = 1.0F
                If dimStyle.TextVerticalAlignment = "Bottom" Then sideWeight = -1.0F
                If dimStyle.TextVerticalAlignment = "Center" Then sideWeight = 0.0F
                Dim horizWeight As Single = 0.0F
                If dimStyle.TextHorizontalAlignment = "Left" Then horizWeight = gapHalf
                If dimStyle.TextHorizontalAlignment = "Right" Then horizWeight = -gapHalf
                Dim sideOffset As Single = (textHeightW * 0.5F + textGapW) * sideWeight
                textPos = New PointF(midX + nx * sideOffset + ux * horizWeight, midY + ny * sideOffset + uy * horizWeight)
            End If

            Dim rotationDeg As Single = CSng(Math.Atan2(uy, ux) * 180.0 / Math.PI)
            If rotationDeg > 90.0F OrElse rotationDeg < -90.0F Then rotationDeg += If(rotationDeg > 0F, -180.0F, 180.0F)
            Dim fontFamilyName As String = If(textStyle IsNot Nothing, textStyle.FontFamily, "Arial")
            Dim textFontStyle As Drawing.FontStyle = If(textStyle IsNot Nothing, textStyle.FontStyle, Drawing.FontStyle.Regular)
            ' MiddleCenter alignment makes textPos the text centre, matching how Draw centres its
            ' text.
            Dim textEnt As New TextEntity(textPos, dimText) With {
                .TextHeight = textHeightW,
                .FontFamily = fontFamilyName,
                .FontStyle = textFontStyle,
                .Alignment = TextEntity.TextAlignment.MiddleCenter,
                .Rotation = rotationDeg,
                .Layer = Me.Layer,
                .Color = Color,
                .LineType = LineType,
                .LineWeight = LineWeight
            }
            result.Add(textEnt)
            Return result
        End If
    End Function

    ''' <summary>
    ''' Every exploded line, ticks included, takes this dimension's layer, colour, line type and
    ''' line weight settings.
    ''' </summary>
    Private Function CreateDimLine(p1 As PointF, p2 As PointF) As LineEntity
        Return New LineEntity(p1, p2) With {
            .Layer = Me.Layer,
            .Color = Color,
            .LineType = LineType,
            .LineWeight = LineWeight,
            .LineWeightIsByLayer = LineWeightIsByLayer
        }
    End Function

    Private Sub AddExtensionLineWCS(result As List(Of Entity), fromPt As PointF, toPt As PointF, gapSize As Single, extraSize As Single)
        Dim dx As Single = toPt.X - fromPt.X
        Dim dy As Single = toPt.Y - fromPt.Y
        Dim len As Single = CSng(Math.Sqrt(dx * dx + dy * dy))
        If len < 0.0001F Then Return
        Dim dirX As Single = dx / len
        Dim dirY As Single = dy / len
        Dim lineStart As New PointF(fromPt.X + dirX * gapSize, fromPt.Y + dirY * gapSize)
        Dim lineEnd As New PointF(toPt.X + dirX * extraSize, toPt.Y + dirY * extraSize)
        ' Skips a segment that shrinks to a point after applying the gap and overshoot.
        If DistWCS(lineStart, lineEnd) > 0.0001F Then result.Add(CreateDimLine(lineStart, lineEnd))
    End Sub

    ''' <summary>
    ''' World-unit version of DrawIntegralTick with the same 30% half-length and 0.2 lean, emitted
    ''' as a LineEntity without the thinner tick pen.
    ''' </summary>
    Private Sub AddIntegralTickWCS(result As List(Of Entity), tip As PointF, dirX As Single, dirY As Single, tickLength As Single)
        Dim halfLen As Single = tickLength * 0.6F * 0.5F
        Dim perpX As Single = -dirY
        Dim perpY As Single = dirX
        Dim slant As Single = 0.2F
        Dim tickStart As New PointF(tip.X - perpX * halfLen - dirX * halfLen * slant, tip.Y - perpY * halfLen - dirY * halfLen * slant)
        Dim tickEnd As New PointF(tip.X + perpX * halfLen + dirX * halfLen * slant, tip.Y + perpY * halfLen + dirY * halfLen * slant)
        result.Add(CreateDimLine(tickStart, tickEnd))
    End Sub

    Private Shared Function DistWCS(p1 As PointF, p2 As PointF) As Single
        Dim dx As Single = p2.X - p1.X
        Dim dy As Single = p2.Y - p1.Y
        Return CSng(Math.Sqrt(dx * dx + dy * dy))
    End Function

End Class
