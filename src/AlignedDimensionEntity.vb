' Draws and edits a dimension that measures the straight distance between two points. Its
' dimension line is shifted sideways by DimensionLineOffset along the perpendicular (-dy,
' dx)/length. Draw, GetEditableTextBounds and Explode each rebuild that geometry from StartPoint,
' EndPoint and the offset, then call ResolveDimensionStyle for sizes, precision, scale and
' alignment. Draw works in pixels after WorldToScreen and scales style lengths by the zoom level,
' while Explode stays in model units and returns LineEntity and TextEntity objects. Hit testing,
' nearest point, snapping and the bounding box use only the points, the offset and TextHeight,
' never the style. The text placement rules are repeated in all three builders, so a change in one
' must be copied to the others to keep the edit box over the drawn text.
Imports System.Globalization

Public Class AlignedDimensionEntity
    Inherits Entity

    ''' <summary>
    ''' Definition point backing StartPoint. Draw and GetEditableTextBounds pass it through
    ''' WorldToScreen, while Explode and the geometry overrides use it as it is.
    ''' </summary>
    Public Property ScreenStart As PointF
    Public Property ScreenEnd As PointF
    ''' <summary>
    ''' Signed distance from the measured points to the dimension line along the unit perpendicular
    ''' (-dy, dx)/length; a negative value puts the line on the opposite side.
    ''' </summary>
    Public Property DimensionLineOffset As Single = 0.15F
    ''' <summary>
    ''' Empty shows the formatted measured distance, and any "&lt;&gt;" inside is replaced by that
    ''' distance, so "&lt;&gt; mm" with 3.20 gives "3.20 mm". Other text replaces the number
    ''' outright.
    ''' </summary>
    Public Property TextOverride As String = ""
    ''' <summary>
    ''' Only sets the bounding-box padding here; drawn and exploded text height comes from the
    ''' resolved style's TextHeightM.
    ''' </summary>
    Public Property TextHeight As Single = 0.12F
    ''' <summary>
    ''' Matched case-insensitively against DimensionStyleManager style names; an unmatched name
    ''' falls back to the manager's active style.
    ''' </summary>
    Public Property DimensionStyleName As String = "Plan (1/50)"
    ''' <summary>
    ''' When set, the text centre goes exactly here in model coordinates, and the style's vertical
    ''' and horizontal alignment rules are skipped.
    ''' </summary>
    Public Property TextPositionOverride As PointF? = Nothing
    Public Property TextHeightRatio As Single = 0.4F
    Public Property ExtensionLineRatio As Single = 0.3F
    Public Property LineWeightRatio As Single = 0.012F
    Public Property ArrowSizeRatio As Single = 0.01F

    Public Property StartPoint As PointF
        Get
            Return ScreenStart
        End Get
        Set(value As PointF)
            ScreenStart = value
        End Set
    End Property

    Public Property EndPoint As PointF
        Get
            Return ScreenEnd
        End Get
        Set(value As PointF)
            ScreenEnd = value
        End Set
    End Property

    ''' <summary>
    ''' An omitted argument arrives as the default PointF, which compares equal to Nothing, so the
    ''' start becomes (0,0) and the end (10,10). An explicit end of (0,0) compares the same way and
    ''' also becomes (10,10).
    ''' </summary>
    Public Sub New(Optional screenStart As PointF = Nothing, Optional screenEnd As PointF = Nothing)
        Me.ScreenStart = If(screenStart = Nothing, New PointF(0, 0), screenStart)
        Me.ScreenEnd = If(screenEnd = Nothing, New PointF(10, 10), screenEnd)
    End Sub

    ''' <summary>
    ''' Returns the dimension style, and through outTextStyle the text style whose name it stores.
    ''' Each lookup falls back to its manager's ActiveStyle, and the text style search is skipped
    ''' when no dimension style was found. Callers read the returned style's members directly, so
    ''' they rely on a named or active dimension style being available.
    ''' </summary>
    Private Function ResolveDimensionStyle(ByRef outTextStyle As TextStyle) As DimensionStyle
        Dim dimStyle As DimensionStyle = Nothing
        Dim dimStyles = DimensionStyleManager.Instance.Styles
        If dimStyles IsNot Nothing Then
            For i As Integer = 0 To dimStyles.Count - 1
                Dim ds As DimensionStyle = dimStyles(i)
                ' The first case-insensitive name match wins; null entries in the list are passed
                ' over.
                If ds IsNot Nothing AndAlso String.Equals(ds.Name, DimensionStyleName, StringComparison.OrdinalIgnoreCase) Then
                    dimStyle = ds
                    Exit For
                End If
            Next
        End If
        If dimStyle Is Nothing Then dimStyle = DimensionStyleManager.Instance.ActiveStyle

        outTextStyle = Nothing
        Dim textStyles = TextStyleManager.Instance.Styles
        If dimStyle IsNot Nothing AndAlso textStyles IsNot Nothing Then
            For i As Integer = 0 To textStyles.Count - 1
                Dim ts As TextStyle = textStyles(i)
                If ts IsNot Nothing AndAlso String.Equals(ts.Name, dimStyle.TextStyleName, StringComparison.OrdinalIgnoreCase) Then
                    outTextStyle = ts
                    Exit For
                End If
            Next
        End If
        If outTextStyle Is Nothing Then outTextStyle = TextStyleManager.Instance.ActiveStyle

        Return dimStyle
    End Function

    ''' <summary>
    ''' Returns the screen rectangle the dimension text occupies by repeating Draw's text placement
    ''' without drawing, so an editor can overlay the text at the same spot. A zero-length dimension
    ''' returns an empty rectangle.
    ''' </summary>
    Public Shadows Function GetEditableTextBounds(zoomLevel As Single) As RectangleF
        ' Tiny or negative zoom is raised to 0.0001 so the pixel gap and font size derived below
        ' stay positive.
        If zoomLevel < 0.0001F Then zoomLevel = 0.0001F

        Dim dimDx As Single = EndPoint.X - StartPoint.X
        Dim dimDy As Single = EndPoint.Y - StartPoint.Y
        Dim dimLen As Single = CSng(Math.Sqrt(dimDx * dimDx + dimDy * dimDy))
        If dimLen < 0.0001F Then Return RectangleF.Empty

        ' Unit normal to the measured segment. For (0,0)->(4,0) it is (0,1), so with the default
        ' 0.15 offset the dimension line runs from (0,0.15) to (4,0.15).
        Dim perpX As Single = -dimDy / dimLen
        Dim perpY As Single = dimDx / dimLen
        Dim screenStartOffset = New PointF(StartPoint.X + perpX * DimensionLineOffset,
                                           StartPoint.Y + perpY * DimensionLineOffset)
        Dim screenEndOffset = New PointF(EndPoint.X + perpX * DimensionLineOffset,
                                         EndPoint.Y + perpY * DimensionLineOffset)
        ' Direction and normal are measured again after conversion, so the text placement follows
        ' whatever WorldToScreen does to the axes.
        Dim screenStartPt = WorldToScreen(screenStartOffset)
        Dim screenEndPt = WorldToScreen(screenEndOffset)

        Dim sDx As Single = screenEndPt.X - screenStartPt.X
        Dim sDy As Single = screenEndPt.Y - screenStartPt.Y
        Dim sLen As Single = CSng(Math.Sqrt(sDx * sDx + sDy * sDy))
        ' A collapsed screen segment falls back to the horizontal direction (1,0) instead of
        ' dividing by zero.
        Dim screenDirX As Single = If(sLen > 0.0001F, sDx / sLen, 1.0F)
        Dim screenDirY As Single = If(sLen > 0.0001F, sDy / sLen, 0.0F)
        Dim sPerpX As Single = -screenDirY
        Dim sPerpY As Single = screenDirX
        ' Fixes the sign of the normal's X from the line's screen direction. When the end lies
        ' right of the start, or within 0.1 px horizontally with a larger Y, perp X is made
        ' non-negative; otherwise it is made non-positive. For example, (0,0)->(60,80) has
        ' direction (0.6,0.8) and normal (-0.8,0.6), which flips to (0.8,-0.6). Draw applies the
        ' same rule, so both agree on which side "Top" and "Bottom" text goes.
        Dim isRightToLeft As Boolean = (screenEndPt.X > screenStartPt.X) OrElse
                                       (Math.Abs(screenEndPt.X - screenStartPt.X) < 0.1F AndAlso screenEndPt.Y > screenStartPt.Y)
        If isRightToLeft Then
            If sPerpX < 0 Then sPerpX = -sPerpX : sPerpY = -sPerpY
        Else
            If sPerpX > 0 Then sPerpX = -sPerpX : sPerpY = -sPerpY
        End If

        Dim activeTextStyle As TextStyle = Nothing
        Dim dimStyle = ResolveDimensionStyle(activeTextStyle)
        ' Text is at least 6 px high so it stays measurable when zoomed out; TextHeightM 0.12 at
        ' zoom 20 gives 2.4 px, which is raised to 6.
        Dim textHeightPx As Single = Math.Max(6.0F, dimStyle.TextHeightM * zoomLevel)
        Dim textFontFamily As String = If(activeTextStyle IsNot Nothing, activeTextStyle.FontFamily, "Arial")
        Dim textFontStyle As FontStyle = If(activeTextStyle IsNot Nothing, activeTextStyle.FontStyle, FontStyle.Regular)
        Dim gapPx As Single = dimStyle.TextGapM * zoomLevel
        ' A zero or negative style scale counts as 1, so the shown value never collapses to 0 or
        ' turns negative.
        Dim scale As Single = If(dimStyle.Scale <= 0.0001F, 1.0F, dimStyle.Scale)
        Dim precision As Integer = dimStyle.Precision
        Dim measuredDistance As Single = dimLen * scale
        ' Invariant culture fixes the decimal point. A length of 3.2 at scale 1 formats as "3.20"
        ' with precision 2 and as "3" with precision 0.
        Dim defaultDistanceText As String = measuredDistance.ToString("F" & precision.ToString(), CultureInfo.InvariantCulture)
        Dim displayText As String = If(String.IsNullOrEmpty(TextOverride), defaultDistanceText,
                                       If(TextOverride.Contains("<>"), TextOverride.Replace("<>", defaultDistanceText), TextOverride))

        Dim textFont = GdiResourceCache.GetFont(textFontFamily, textHeightPx, textFontStyle)
        Dim measureGraphics = TextEntity.GetMeasureGraphics()
        ' Without a measuring surface or font, each character is estimated at 0.6 of the height
        ' and the box at 1.2 of the height, so "3.20" at 10 px gives 24 by 12.
        Dim textSize As SizeF = If(measureGraphics IsNot Nothing AndAlso textFont IsNot Nothing,
            measureGraphics.MeasureString(displayText, textFont),
            New SizeF(displayText.Length * textHeightPx * 0.6F, textHeightPx * 1.2F))

        Dim midPointScreen As PointF
        If TextPositionOverride.HasValue Then
            ' An override position is converted from model space like the dimension points.
            midPointScreen = WorldToScreen(TextPositionOverride.Value)
        Else
            Dim baseCenterX As Single = (screenStartPt.X + screenEndPt.X) * 0.5F
            Dim baseCenterY As Single = (screenStartPt.Y + screenEndPt.Y) * 0.5F
            Dim verticalDirection As Single = 1.0F
            ' The default ("Top" or any unrecognised value) puts text on the normal's positive
            ' side, "Bottom" on the negative side and "Center" on the line itself.
            If dimStyle.TextVerticalAlignment = "Bottom" Then verticalDirection = -1.0F
            If dimStyle.TextVerticalAlignment = "Center" Then verticalDirection = 0.0F
            ' The text centre moves off the line by half the text height plus the gap, so the near
            ' edge clears the line by exactly the gap; 12 px text with a 2 px gap sits 8 px away.
            Dim verticalOffsetPx As Single = (textSize.Height * 0.5F + gapPx) * verticalDirection
            ' Half the text's extent along the line direction plus the gap. For 40×12 px text with
            ' a 2 px gap this is 22 on a horizontal line and 8 on a vertical one. "Left" and
            ' "Right" slide the text by this amount along the line.
            Dim textHalfProj As Single = (textSize.Width * Math.Abs(screenDirX) + textSize.Height * Math.Abs(screenDirY)) * 0.5F + gapPx
            Dim horizontalOffsetPx As Single = 0.0F
            If dimStyle.TextHorizontalAlignment = "Left" Then horizontalOffsetPx = textHalfProj
            If dimStyle.TextHorizontalAlignment = "Right" Then horizontalOffsetPx = -textHalfProj
            midPointScreen = New PointF(
                baseCenterX + sPerpX * verticalOffsetPx + screenDirX * horizontalOffsetPx,
                baseCenterY + sPerpY * verticalOffsetPx + screenDirY * horizontalOffsetPx)
        End If

        ' Axis-aligned around the text centre and sized from the unrotated text, so it does not
        ' turn with the drawn text on a sloped dimension.
        Return New RectangleF(
            midPointScreen.X - textSize.Width * 0.5F,
            midPointScreen.Y - textSize.Height * 0.5F,
            textSize.Width, textSize.Height)
    End Function

    ''' <summary>
    ''' Axis-aligned model-space box around both measured points and both dimension-line ends,
    ''' padded by the larger of |TextHeight| and 0.5. For (0,0)-&gt;(4,0) with offset 0.15 the box
    ''' spans x -0.5..4.5 and y -0.5..0.65. Extension overshoot and text are covered only by this
    ''' padding.
    ''' </summary>
    Protected Overrides Function ComputeBoundingBox() As RectangleF
        If ScreenStart = ScreenEnd Then
            Return RectangleF.Empty
        End If

        Dim dx As Single = EndPoint.X - StartPoint.X
        Dim dy As Single = EndPoint.Y - StartPoint.Y
        Dim len As Single = CSng(Math.Sqrt(dx * dx + dy * dy))
        If len < 0.0001F Then Return RectangleF.Empty

        Dim perpX As Single = -dy / len
        Dim perpY As Single = dx / len
        Dim dlStartX As Single = StartPoint.X + perpX * DimensionLineOffset
        Dim dlStartY As Single = StartPoint.Y + perpY * DimensionLineOffset
        Dim dlEndX As Single = EndPoint.X + perpX * DimensionLineOffset
        Dim dlEndY As Single = EndPoint.Y + perpY * DimensionLineOffset

        Dim minX As Single = Math.Min(Math.Min(StartPoint.X, EndPoint.X), Math.Min(dlStartX, dlEndX))
        Dim minY As Single = Math.Min(Math.Min(StartPoint.Y, EndPoint.Y), Math.Min(dlStartY, dlEndY))
        Dim maxX As Single = Math.Max(Math.Max(StartPoint.X, EndPoint.X), Math.Max(dlStartX, dlEndX))
        Dim maxY As Single = Math.Max(Math.Max(StartPoint.Y, EndPoint.Y), Math.Max(dlStartY, dlEndY))

        Dim pad As Single = Math.Max(Math.Abs(TextHeight), 0.5F)
        Return New RectangleF(minX - pad, minY - pad, (maxX - minX) + 2 * pad, (maxY - minY) + 2 * pad)
    End Function

    ''' <summary>
    ''' Draws both extension lines, the dimension line (split around centred text), two ticks and
    ''' rotated text, all in pixels. Hidden, degenerate or sub-0.1 px dimensions draw nothing. A
    ''' missing font stops drawing after the extension lines.
    ''' </summary>
    Public Overrides Sub Draw(g As Graphics, layerManager As LayerManager)
        If Not IsVisible OrElse layerManager Is Nothing Then Return
        If CurrentForm Is Nothing Then Return

        If ScreenStart = ScreenEnd Then
            Return
        End If

        Dim dimDx As Single = EndPoint.X - StartPoint.X
        Dim dimDy As Single = EndPoint.Y - StartPoint.Y
        Dim dimLen As Single = CSng(Math.Sqrt(dimDx * dimDx + dimDy * dimDy))
        If dimLen < 0.0001F Then
            Return
        End If

        ' The absolute value plus the floor gives a positive zoom, so every style length below
        ' scales with magnification.
        Dim zoom As Single = Math.Max(0.0001F, Math.Abs(GetZoomLevel()))

        Dim perpX As Single = -dimDy / dimLen
        Dim perpY As Single = dimDx / dimLen
        Dim screenStartOffset As PointF = New PointF(StartPoint.X + perpX * DimensionLineOffset, StartPoint.Y + perpY * DimensionLineOffset)
        Dim screenEndOffset As PointF = New PointF(EndPoint.X + perpX * DimensionLineOffset, EndPoint.Y + perpY * DimensionLineOffset)

        ' Measured points feed only the extension lines; the offset points drive the dimension
        ' line, its direction and the text placement.
        Dim screenStartPt As PointF = WorldToScreen(StartPoint)
        Dim screenEndPt As PointF = WorldToScreen(EndPoint)
        Dim screenStartOffsetPt As PointF = WorldToScreen(screenStartOffset)
        Dim screenEndOffsetPt As PointF = WorldToScreen(screenEndOffset)

        Dim dx As Single = screenEndOffsetPt.X - screenStartOffsetPt.X
        Dim dy As Single = screenEndOffsetPt.Y - screenStartOffsetPt.Y
        Dim len As Single = CSng(Math.Sqrt(dx * dx + dy * dy))
        ' Below 0.1 px on screen the dimension line is too short to draw.
        If len < 0.1F Then Return

        Dim dirX As Single = dx / len
        Dim dirY As Single = dy / len
        Dim perpXScreen As Single = -dirY
        Dim perpYScreen As Single = dirX

        Dim activeTextStyle As TextStyle = Nothing
        Dim dimStyle = ResolveDimensionStyle(activeTextStyle)

        Dim isDimRightToLeft As Boolean = (screenEndOffsetPt.X > screenStartOffsetPt.X) OrElse
                                          (Math.Abs(screenEndOffsetPt.X - screenStartOffsetPt.X) < 0.1F AndAlso screenEndOffsetPt.Y > screenStartOffsetPt.Y)
        If isDimRightToLeft Then
            If perpXScreen < 0 Then perpXScreen = -perpXScreen : perpYScreen = -perpYScreen
        Else
            If perpXScreen > 0 Then perpXScreen = -perpXScreen : perpYScreen = -perpYScreen
        End If

        Dim textHeightPx As Single = Math.Max(6.0F, dimStyle.TextHeightM * zoom)
        ' Ticks are at least 4 px long so they stay visible when zoomed out.
        Dim arrowLenPx As Single = Math.Max(4.0F, dimStyle.ArrowSizeM * zoom)
        Dim gapPx As Single = dimStyle.TextGapM * zoom
        Dim extlineGapPx As Single = dimStyle.ExtLineGapM * zoom
        Dim extlineExtPx As Single = dimStyle.ExtLineExtendM * zoom
        Dim textFontFamily As String = If(activeTextStyle IsNot Nothing, activeTextStyle.FontFamily, "Arial")
        Dim textFontStyle As FontStyle = If(activeTextStyle IsNot Nothing, activeTextStyle.FontStyle, FontStyle.Regular)

        ' Line weight widens the pen only when lineweight display is on or no form is open: half
        ' the weight, with a 0.75 px floor. Otherwise a 1 px pen is used.
        Dim effectiveColor As Color = GetEffectiveColor(layerManager)
        Dim effectivePenWidth As Single = 1.0F
        If Form1.CurrentForm Is Nothing OrElse Form1.CurrentForm.LwtDisplayEnabled Then
            effectivePenWidth = Math.Max(0.75F, GetEffectiveLineWeight(layerManager) * 0.5F)
        End If
        ' Selection turns the colour red and thickens the pen by 1 px. The ticks and text reuse
        ' this colour and width.
        If IsSelected Then
            effectiveColor = System.Drawing.Color.Red
            effectivePenWidth += 1.0F
        End If
        Dim pen = GdiResourceCache.GetPen(effectiveColor, effectivePenWidth, Nothing)

        ' Each extension line starts a style gap away from its measured point and runs past the
        ' dimension line by the extension length.
        DrawExtensionLine(g, pen, screenStartPt, screenStartOffsetPt, extlineGapPx, extlineExtPx)
        DrawExtensionLine(g, pen, screenEndPt, screenEndOffsetPt, extlineGapPx, extlineExtPx)

        Dim scale As Single = If(dimStyle.Scale <= 0.0001F, 1.0F, dimStyle.Scale)
        Dim measuredDistance As Single = dimLen * scale
        Dim precision As Integer = dimStyle.Precision
        Dim defaultDistanceText As String = measuredDistance.ToString("F" & precision.ToString(), CultureInfo.InvariantCulture)
        Dim displayText As String = If(String.IsNullOrEmpty(TextOverride), defaultDistanceText,
                                       If(TextOverride.Contains("<>"), TextOverride.Replace("<>", defaultDistanceText), TextOverride))
        Dim textFont = GdiResourceCache.GetFont(textFontFamily, textHeightPx, textFontStyle)
        If textFont Is Nothing Then Return
        Dim textSize As SizeF = g.MeasureString(displayText, textFont)

        Dim midPointX As Single = (screenStartOffsetPt.X + screenEndOffsetPt.X) * 0.5F
        Dim midPointY As Single = (screenStartOffsetPt.Y + screenEndOffsetPt.Y) * 0.5F

        ' Centred text breaks the dimension line; other alignments draw it unbroken underneath or
        ' above the text.
        Dim isTextCenter As Boolean = (dimStyle.TextVerticalAlignment = "Center")
        Dim angleRad As Single = CSng(Math.Atan2(dirY, dirX))
        Dim absCos As Single = Math.Abs(CSng(Math.Cos(angleRad)))
        Dim absSin As Single = Math.Abs(CSng(Math.Sin(angleRad)))
        ' The same extent along the line that GetEditableTextBounds computes from the direction
        ' components, reached here through the angle.
        Dim textProjLen As Single = textSize.Width * absCos + textSize.Height * absSin
        Dim textHalfProj As Single = textProjLen * 0.5F + gapPx

        ' Ends of the gap left for the text, placed symmetrically about the dimension line's
        ' midpoint.
        Dim dimLineStart As PointF = New PointF(midPointX - dirX * textHalfProj, midPointY - dirY * textHalfProj)
        Dim dimLineEnd As PointF = New PointF(midPointX + dirX * textHalfProj, midPointY + dirY * textHalfProj)

        If isTextCenter Then
            ' A piece of 0.5 px or less is not drawn.
            If DistancePx(screenStartOffsetPt, dimLineStart) > 0.5F Then
                g.DrawLine(pen, screenStartOffsetPt, dimLineStart)
            End If
            If DistancePx(dimLineEnd, screenEndOffsetPt) > 0.5F Then
                g.DrawLine(pen, dimLineEnd, screenEndOffsetPt)
            End If
        Else
            g.DrawLine(pen, screenStartOffsetPt, screenEndOffsetPt)
        End If

        ' When the remaining piece is shorter than 0.6 of the tick length, the tick sits at the
        ' gap edge instead of the line end. A 10 px tick therefore moves to the gap when less than
        ' 6 px of line remains.
        Dim tickAttachThresholdPx As Single = arrowLenPx * 0.6F
        Dim tickBaseStartPt As PointF = If(isTextCenter AndAlso DistancePx(screenStartOffsetPt, dimLineStart) < tickAttachThresholdPx, dimLineStart, screenStartOffsetPt)
        Dim tickBaseEndPt As PointF = If(isTextCenter AndAlso DistancePx(dimLineEnd, screenEndOffsetPt) < tickAttachThresholdPx, dimLineEnd, screenEndOffsetPt)

        DrawIntegralTick(g, effectiveColor, effectivePenWidth, tickBaseStartPt, dirX, dirY, arrowLenPx)
        DrawIntegralTick(g, effectiveColor, effectivePenWidth, tickBaseEndPt, dirX, dirY, arrowLenPx)

        Dim midPointScreen As PointF
        If TextPositionOverride.HasValue Then
            midPointScreen = WorldToScreen(TextPositionOverride.Value)
        Else
            Dim vertDir As Single = 1.0F
            If dimStyle.TextVerticalAlignment = "Bottom" Then vertDir = -1.0F
            If dimStyle.TextVerticalAlignment = "Center" Then vertDir = 0.0F

            Dim horizOffsetPx As Single = 0.0F
            If dimStyle.TextHorizontalAlignment = "Left" Then horizOffsetPx = textHalfProj
            If dimStyle.TextHorizontalAlignment = "Right" Then horizOffsetPx = -textHalfProj

            ' Same vertical offset rule as GetEditableTextBounds, built from the measured text
            ' height.
            Dim vertOffsetPx As Single = (textSize.Height * 0.5F + gapPx) * vertDir

            midPointScreen = New PointF(
                midPointX + perpXScreen * vertOffsetPx + dirX * horizOffsetPx,
                midPointY + perpYScreen * vertOffsetPx + dirY * horizOffsetPx)
        End If

        Dim textBrush As SolidBrush = GdiResourceCache.GetBrush(effectiveColor)
        ' Save and Restore in Finally give the caller back its transform even if DrawString
        ' throws.
        Dim state = g.Save()
        Try
            g.TranslateTransform(midPointScreen.X, midPointScreen.Y)
            Dim rotationAngle As Single = CSng(Math.Atan2(dirY, dirX) * 180.0 / Math.PI)
            ' Folds the angle into -90..90 so the text never reads upside down: 135° becomes -45°
            ' and -120° becomes 60°, while exactly ±90° is left as it is.
            If rotationAngle > 90 OrElse rotationAngle < -90 Then rotationAngle += If(rotationAngle > 0, -180, 180)
            g.RotateTransform(rotationAngle)
            ' The string is centred on the translated origin, which matches the rectangle
            ' GetEditableTextBounds returns before rotation.
            g.DrawString(displayText, textFont, textBrush, -textSize.Width * 0.5F, -textSize.Height * 0.5F)
        Finally
            g.Restore(state)
        End Try
    End Sub

    ''' <summary>
    ''' Draws from fromPoint toward toPoint, starting gapSize pixels in and ending extraSize pixels
    ''' past toPoint. A leg shorter than 0.1 px is skipped.
    ''' </summary>
    Private Sub DrawExtensionLine(g As Graphics, pen As Pen, fromPoint As PointF, toPoint As PointF, gapSize As Single, extraSize As Single)
        Dim dx As Single = toPoint.X - fromPoint.X
        Dim dy As Single = toPoint.Y - fromPoint.Y
        Dim len As Single = CSng(Math.Sqrt(dx * dx + dy * dy))
        If len < 0.1F Then Return
        Dim dirX As Single = dx / len
        Dim dirY As Single = dy / len
        Dim startWithGap As PointF = New PointF(fromPoint.X + dirX * gapSize, fromPoint.Y + dirY * gapSize)
        Dim endWithExtension As PointF = New PointF(toPoint.X + dirX * extraSize, toPoint.Y + dirY * extraSize)
        g.DrawLine(pen, startWithGap, endWithExtension)
    End Sub

    ''' <summary>
    ''' Draws the end marker as a short slanted stroke through tip. Its half-length across the line
    ''' is 0.3 of tickLength, and it leans forward along dir by 0.2 of that. A 10 px tick on a line
    ''' with dir (1,0) runs from tip-(0.6,3) to tip+(0.6,3).
    ''' </summary>
    Private Sub DrawIntegralTick(g As Graphics, col As Color, basePenWidth As Single, tip As PointF, dirX As Single, dirY As Single, tickLength As Single)
        Dim halfTickLen As Single = tickLength * 0.6F * 0.5F
        Dim perpXS As Single = -dirY
        Dim perpYS As Single = dirX

        Dim extensionRatio As Single = 0.2F
        Dim leftTail As PointF = New PointF(tip.X - perpXS * halfTickLen - dirX * halfTickLen * extensionRatio,
                                      tip.Y - perpYS * halfTickLen - dirY * halfTickLen * extensionRatio)
        Dim rightTail As PointF = New PointF(tip.X + perpXS * halfTickLen + dirX * halfTickLen * extensionRatio,
                                       tip.Y + perpYS * halfTickLen + dirY * halfTickLen * extensionRatio)

        ' The tick pen is 80% of the line pen width but never thinner than 0.8 px.
        Dim tickPenWidth As Single = Math.Max(0.8F, basePenWidth * 0.8F)
        Dim tickPen As Pen = GdiResourceCache.GetPen(col, tickPenWidth, Nothing)
        g.DrawLine(tickPen, leftTail, rightTail)
    End Sub

    ''' <summary>
    ''' Pixel distance used to decide which dimension-line pieces are drawn and where the ticks
    ''' attach.
    ''' </summary>
    Private Shared Function DistancePx(p1 As PointF, p2 As PointF) As Single
        Dim dx As Single = p2.X - p1.X
        Dim dy As Single = p2.Y - p1.Y
        Return CSng(Math.Sqrt(dx * dx + dy * dy))
    End Function

    ''' <summary>
    ''' Copies geometry, appearance, ratios, style name and both overrides into a new instance. The
    ''' point and text fields are value types or strings, so editing the copy leaves the original
    ''' unchanged.
    ''' </summary>
    Public Overrides Function Clone() As Entity
        Dim clonedDimension As New AlignedDimensionEntity(ScreenStart, ScreenEnd)
        clonedDimension.ScreenEnd = ScreenEnd
        clonedDimension.Layer = Layer
        clonedDimension.Color = Color
        clonedDimension.LineType = LineType
        clonedDimension.LineWeight = LineWeight
        clonedDimension.LineWeightIsByLayer = LineWeightIsByLayer
        clonedDimension.IsVisible = IsVisible
        clonedDimension.IsSelected = IsSelected
        clonedDimension.DimensionLineOffset = DimensionLineOffset
        clonedDimension.TextOverride = TextOverride
        clonedDimension.TextHeight = TextHeight
        clonedDimension.TextHeightRatio = TextHeightRatio
        clonedDimension.ExtensionLineRatio = ExtensionLineRatio
        clonedDimension.LineWeightRatio = LineWeightRatio
        clonedDimension.ArrowSizeRatio = ArrowSizeRatio
        clonedDimension.DimensionStyleName = DimensionStyleName
        clonedDimension.TextPositionOverride = TextPositionOverride
        Return clonedDimension
    End Function

    ''' <summary>
    ''' Snaps to both measured points and both dimension-line ends. A zero-length dimension offers
    ''' only the two measured points.
    ''' </summary>
    Public Overrides Function GetSnapPoints() As List(Of PointF)
        Dim dx As Single = EndPoint.X - StartPoint.X
        Dim dy As Single = EndPoint.Y - StartPoint.Y
        Dim len As Single = CSng(Math.Sqrt(dx * dx + dy * dy))
        If len < 0.0001F Then
            Return New List(Of PointF) From {StartPoint, EndPoint}
        End If
        Dim perpX As Single = -dy / len
        Dim perpY As Single = dx / len
        Dim pts As New List(Of PointF) From {
            StartPoint,
            EndPoint,
            New PointF(StartPoint.X + perpX * DimensionLineOffset, StartPoint.Y + perpY * DimensionLineOffset),
            New PointF(EndPoint.X + perpX * DimensionLineOffset, EndPoint.Y + perpY * DimensionLineOffset)
        }
        Return pts
    End Function

    ''' <summary>
    ''' Tests in model units against the two extension legs (measured point to offset point, with no
    ''' gap or overshoot) and the dimension line. Text is not tested, and a zero-length dimension
    ''' never hits.
    ''' </summary>
    Public Overrides Function IsPointOnEntity(point As PointF, tolerance As Single) As Boolean
        Dim dx As Single = EndPoint.X - StartPoint.X
        Dim dy As Single = EndPoint.Y - StartPoint.Y
        Dim len As Single = CSng(Math.Sqrt(dx * dx + dy * dy))
        If len < 0.0001F Then Return False
        Dim perpX As Single = -dy / len
        Dim perpY As Single = dx / len
        Dim dlStart As New PointF(StartPoint.X + perpX * DimensionLineOffset, StartPoint.Y + perpY * DimensionLineOffset)
        Dim dlEnd As New PointF(EndPoint.X + perpX * DimensionLineOffset, EndPoint.Y + perpY * DimensionLineOffset)
        If IsPointNearLine(point, StartPoint, dlStart, tolerance) Then Return True
        If IsPointNearLine(point, EndPoint, dlEnd, tolerance) Then Return True
        If IsPointNearLine(point, dlStart, dlEnd, tolerance) Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Projects the point onto the dimension line and clamps the result to its ends. With the line
    ''' (0,0.15)-(4,0.15) and point (5,2), t is 1.25, clamped to 1, giving (4,0.15).
    ''' </summary>
    Public Overrides Function GetNearestPoint(point As PointF) As PointF
        Dim dx As Single = EndPoint.X - StartPoint.X
        Dim dy As Single = EndPoint.Y - StartPoint.Y
        Dim len As Single = CSng(Math.Sqrt(dx * dx + dy * dy))
        If len < 0.0001F Then Return StartPoint
        Dim perpX As Single = -dy / len
        Dim perpY As Single = dx / len
        Dim o1 As New PointF(StartPoint.X + perpX * DimensionLineOffset, StartPoint.Y + perpY * DimensionLineOffset)
        Dim o2 As New PointF(EndPoint.X + perpX * DimensionLineOffset, EndPoint.Y + perpY * DimensionLineOffset)
        Dim ldx As Single = o2.X - o1.X
        Dim ldy As Single = o2.Y - o1.Y
        ' segLen is the squared length, which is exactly the divisor the projection below needs.
        Dim segLen As Single = ldx * ldx + ldy * ldy
        If segLen < 0.0001F Then Return o1
        Dim t As Single = ((point.X - o1.X) * ldx + (point.Y - o1.Y) * ldy) / segLen
        If t < 0 Then t = 0
        If t > 1 Then t = 1
        Return New PointF(o1.X + t * ldx, o1.Y + t * ldy)
    End Function

    ''' <summary>
    ''' Explodes this aligned dimension into lines and a text entity in world coordinates.
    ''' </summary>
    Public Function Explode() As List(Of Entity)
        ' Receives the extension lines, the dimension-line pieces, the ticks as short lines and
        ' one TextEntity, in that order. A degenerate dimension returns it empty.
        Dim result As New List(Of Entity)

        If ScreenStart = ScreenEnd Then Return result

        Dim dx As Single = EndPoint.X - StartPoint.X
        Dim dy As Single = EndPoint.Y - StartPoint.Y
        Dim len As Single = CSng(Math.Sqrt(dx * dx + dy * dy))
        If len < 0.0001F Then Return result

        Dim perpX As Single = -dy / len
        Dim perpY As Single = dx / len
        Dim dlStart As New PointF(StartPoint.X + perpX * DimensionLineOffset, StartPoint.Y + perpY * DimensionLineOffset)
        Dim dlEnd As New PointF(EndPoint.X + perpX * DimensionLineOffset, EndPoint.Y + perpY * DimensionLineOffset)

        Dim uX As Single = dx / len
        Dim uY As Single = dy / len
        Dim nX As Single = -uY
        Dim nY As Single = uX
        ' The normal (-uY, uX) is kept when the dimension line heads toward larger X, or is
        ' vertical and heads toward larger Y; otherwise it is reversed. This is decided from model
        ' coordinates, not screen ones.
        If Not (dlEnd.X > dlStart.X OrElse Math.Abs(dlEnd.X - dlStart.X) < 0.0001F AndAlso dlEnd.Y > dlStart.Y) Then
            nX = -nX : nY = -nY
        End If

        Dim activeTextStyle As TextStyle = Nothing
        Dim dimStyle = ResolveDimensionStyle(activeTextStyle)

        ' Sizes come straight from the style in model units, with text height and tick length
        ' floored at 0.01.
        Dim textH As Single = Math.Max(0.01F, dimStyle.TextHeightM)
        Dim arrL As Single = Math.Max(0.01F, dimStyle.ArrowSizeM)
        Dim gap As Single = dimStyle.TextGapM
        Dim exlGap As Single = dimStyle.ExtLineGapM
        Dim exlExt As Single = dimStyle.ExtLineExtendM

        AddExtensionLineWCS(result, StartPoint, dlStart, exlGap, exlExt)
        AddExtensionLineWCS(result, EndPoint, dlEnd, exlGap, exlExt)

        Dim scl As Single = If(dimStyle.Scale <= 0.0001F, 1.0F, dimStyle.Scale)
        Dim rawWCS As Single = len * scl
        Dim prec As Integer = dimStyle.Precision
        Dim defaultDistText As String = rawWCS.ToString("F" & prec.ToString(), CultureInfo.InvariantCulture)
        Dim text As String = If(String.IsNullOrEmpty(TextOverride), defaultDistText,
                                 If(TextOverride.Contains("<>"), TextOverride.Replace("<>", defaultDistText), TextOverride))

        ' No font is measured here, so width is estimated at 0.65 of the text height per
        ' character; "3.20" at height 0.12 gives about 0.31.
        Dim estimatedTextWidth As Single = text.Length * textH * 0.65F
        Dim midPtX As Single = (dlStart.X + dlEnd.X) * 0.5F
        Dim midPtY As Single = (dlStart.Y + dlEnd.Y) * 0.5F
        Dim isTextCenter As Boolean = (dimStyle.TextVerticalAlignment = "Center")
        ' The half-gap is capped at 45% of the measured length, so each dimension-line piece keeps
        ' at least 5% of it. A dimension 0.5 long caps the half-gap at 0.225.
        Dim halfText As Single = Math.Min(estimatedTextWidth * 0.5F + gap, len * 0.45F)

        Dim dimLineStart As New PointF(midPtX - uX * halfText, midPtY - uY * halfText)
        Dim dimLineEnd As New PointF(midPtX + uX * halfText, midPtY + uY * halfText)

        If isTextCenter Then
            ' Pieces of 0.0001 units or less are dropped.
            If DistWCS(dlStart, dimLineStart) > 0.0001F Then
                result.Add(CreateDimLine(dlStart, dimLineStart))
            End If
            If DistWCS(dimLineEnd, dlEnd) > 0.0001F Then
                result.Add(CreateDimLine(dimLineEnd, dlEnd))
            End If
        Else
            result.Add(CreateDimLine(dlStart, dlEnd))
        End If

        ' Same attachment rule as Draw, with 0.6 of the tick length as the threshold.
        Dim arrAttachTh As Single = arrL * 0.6F
        Dim tickBaseStart As PointF = If(isTextCenter AndAlso DistWCS(dlStart, dimLineStart) < arrAttachTh, dimLineStart, dlStart)
        Dim tickBaseEnd As PointF = If(isTextCenter AndAlso DistWCS(dimLineEnd, dlEnd) < arrAttachTh, dimLineEnd, dlEnd)

        AddIntegralTickWCS(result, tickBaseStart, uX, uY, arrL)
        AddIntegralTickWCS(result, tickBaseEnd, uX, uY, arrL)

        Dim textMid As PointF
        If TextPositionOverride.HasValue Then
            ' The override is already in model space, so it is used unchanged.
            textMid = TextPositionOverride.Value
        Else
            Dim vDir As Single = 1.0F
            If dimStyle.TextVerticalAlignment = "Bottom" Then vDir = -1.0F
            If dimStyle.TextVerticalAlignment = "Center" Then vDir = 0.0F

            Dim hOff As Single = 0.0F
            If dimStyle.TextHorizontalAlignment = "Left" Then hOff = halfText
            If dimStyle.TextHorizontalAlignment = "Right" Then hOff = -halfText

            ' The vertical offset uses the style's text height instead of a measured height, with
            ' the same half-height-plus-gap rule as Draw.
            Dim vOff As Single = (textH * 0.5F + gap) * vDir
            textMid = New PointF(
                midPtX + nX * vOff + uX * hOff,
                midPtY + nY * vOff + uY * hOff)
        End If

        ' Same ±90° folding as Draw, so exploded text reads the same way as the drawn text.
        Dim rotationAngle As Single = CSng(Math.Atan2(uY, uX) * 180.0 / Math.PI)
        If rotationAngle > 90 OrElse rotationAngle < -90 Then rotationAngle += If(rotationAngle > 0, -180, 180)
        Dim textFontFamily As String = If(activeTextStyle IsNot Nothing, activeTextStyle.FontFamily, "Arial")
        Dim textFontStyle As FontStyle = If(activeTextStyle IsNot Nothing, activeTextStyle.FontStyle, FontStyle.Regular)
        ' MiddleCenter alignment makes textMid the text's centre, matching how Draw centres the
        ' string on its anchor.
        Dim t As New TextEntity(textMid, text) With {
            .TextHeight = textH,
            .FontFamily = textFontFamily,
            .FontStyle = textFontStyle,
            .Alignment = TextEntity.TextAlignment.MiddleCenter,
            .Rotation = rotationAngle,
            .Layer = Me.Layer,
            .Color = Color,
            .LineType = LineType,
            .LineWeight = LineWeight
        }
        result.Add(t)

        Return result
    End Function

    ''' <summary>
    ''' Builds a LineEntity that carries this dimension's layer, colour, line type and weight
    ''' settings, so exploded pieces look like the dimension did.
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

    ''' <summary>
    ''' Model-space counterpart of DrawExtensionLine. It adds nothing for a zero-length leg, or when
    ''' the gapped and extended segment is 0.0001 units or shorter.
    ''' </summary>
    Private Sub AddExtensionLineWCS(result As List(Of Entity), fromPt As PointF, toPt As PointF, gapSize As Single, extraSize As Single)
        Dim dx As Single = toPt.X - fromPt.X
        Dim dy As Single = toPt.Y - fromPt.Y
        Dim len As Single = CSng(Math.Sqrt(dx * dx + dy * dy))
        If len < 0.0001F Then Return
        Dim uX As Single = dx / len
        Dim uY As Single = dy / len
        Dim s = New PointF(fromPt.X + uX * gapSize, fromPt.Y + uY * gapSize)
        Dim e = New PointF(toPt.X + uX * extraSize, toPt.Y + uY * extraSize)
        If DistWCS(s, e) > 0.0001F Then
            result.Add(CreateDimLine(s, e))
        End If
    End Sub

    ''' <summary>
    ''' Model-space counterpart of DrawIntegralTick, adding the same slanted stroke as a LineEntity.
    ''' Its width follows the copied line weight, not a reduced tick pen.
    ''' </summary>
    Private Sub AddIntegralTickWCS(result As List(Of Entity), tip As PointF, dirX As Single, dirY As Single, tickLength As Single)
        Dim halfTickLen As Single = tickLength * 0.6F * 0.5F
        Dim perpXS As Single = -dirY
        Dim perpYS As Single = dirX

        Dim extensionRatio As Single = 0.2F
        Dim leftTail As PointF = New PointF(tip.X - perpXS * halfTickLen - dirX * halfTickLen * extensionRatio,
                                      tip.Y - perpYS * halfTickLen - dirY * halfTickLen * extensionRatio)
        Dim rightTail As PointF = New PointF(tip.X + perpXS * halfTickLen + dirX * halfTickLen * extensionRatio,
                                       tip.Y + perpYS * halfTickLen + dirY * halfTickLen * extensionRatio)

        result.Add(CreateDimLine(leftTail, rightTail))
    End Sub

    ''' <summary>
    ''' Model-space distance used to drop tiny pieces and to choose the tick anchors.
    ''' </summary>
    Private Shared Function DistWCS(p1 As PointF, p2 As PointF) As Single
        Dim dx As Single = p2.X - p1.X
        Dim dy As Single = p2.Y - p1.Y
        Return CSng(Math.Sqrt(dx * dx + dy * dy))
    End Function
End Class
