Imports System.Drawing.Drawing2D

''' <summary>
''' Represents an MTEXT (Multiline Text) entity in the CAD drawing
''' </summary>
Public Class MTextEntity
    Inherits TextEntity

    ''' <summary>
    ''' MTEXT line spacing factor (multiplier for line height)
    ''' </summary>
    Public Property LineSpacingFactor As Single = 1.0F

    ''' <summary>
    ''' MTEXT width (column width) in world units
    ''' </summary>
    Public Property MTextWidth As Single = 0.0F

    ''' <summary>
    ''' MTEXT attachment point (defines how the text is aligned relative to its insertion point)
    ''' 1=TopLeft, 2=TopCenter, 3=TopRight, 4=MiddleLeft, 5=MiddleCenter, 6=MiddleRight, 7=BottomLeft, 8=BottomCenter, 9=BottomRight
    ''' </summary>
    Public Property AttachmentPoint As Integer = 1

    ''' <summary>
    ''' Creates a new MTEXT entity with default properties
    ''' </summary>
    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Creates a new MTEXT entity with specified position and text
    ''' </summary>
    Public Sub New(worldPosition As PointF, text As String)
        MyBase.New(worldPosition, text)
    End Sub

    ''' <summary>
    ''' Split text into lines for multiline rendering
    ''' </summary>
    Private Function GetLines() As String()
        ' Empty text counts as one empty line, so measurement still reserves one line of height.
        If String.IsNullOrEmpty(TextString) Then Return {""}
        ' vbCrLf is listed first, so a CR LF pair counts as one break instead of leaving an empty
        ' line between CR and LF.
        Return TextString.Split({vbCrLf, vbLf, vbCr}, StringSplitOptions.None)
    End Function

    ''' <summary>
    ''' Override measurement to calculate multiline text dimensions
    ''' </summary>
    Public Overrides Function MeasureTextInPixels() As SizeF
        Try
            Dim scale As Single = GetCurrentZoomScale()
            Dim worldHeight As Single = GetEffectiveTextHeight()
            ' The pixel size is clamped to 1..2000 so a font can still be created at extreme zoom.
            ' Draw skips text outside 0.5..2000 px instead.
            Dim pixelHeight As Single = Math.Max(1.0F, Math.Min(2000.0F, worldHeight * scale))
            Dim font As Font = GetCachedFont(pixelHeight, FontFamily, FontStyle)
            Dim lines As String() = GetLines()

            If font Is Nothing Then
                ' Fallback if font is null
                Dim maxLen As Integer = 0
                For i As Integer = 0 To lines.Length - 1
                    If lines(i) IsNot Nothing AndAlso lines(i).Length > maxLen Then maxLen = lines(i).Length
                Next
                ' This is an estimate without a font. Example: a 10-character longest line, 3
                ' lines and 20 px give 120 × 72.
                Return New SizeF(maxLen * pixelHeight * 0.6F, lines.Length * pixelHeight * 1.2F)
            Else
                Dim measureG As Graphics = GetMeasureGraphics()
                If measureG Is Nothing Then Return New SizeF(10, 10)

                ' Handle word wrapping if MTextWidth is specified
                Dim wrapWidth As Single = If(MTextWidth > 0.01F AndAlso scale > 0.0001F, MTextWidth * scale, 0.0F)

                Using sf As New StringFormat()
                    sf.Alignment = StringAlignment.Near
                    sf.LineAlignment = StringAlignment.Near
                    ' Set format flags based on whether we need word wrapping or not
                    sf.FormatFlags = If(wrapWidth > 0.0F, StringFormatFlags.MeasureTrailingSpaces, StringFormatFlags.NoClip Or StringFormatFlags.MeasureTrailingSpaces)

                    ' Wrap widths of 4 px or less are treated as no wrap, the same threshold Draw
                    ' uses. Otherwise the two would disagree on the layout.
                    If wrapWidth > 4.0F Then
                        Dim wrapSize As SizeF = measureG.MeasureString(TextString, font, CInt(Math.Ceiling(wrapWidth)), sf)
                        ' Wrapped text is drawn by DrawString at the font's own line spacing, so the
                        ' height is kept as measured.
                        ' The width is never less than the column width, so alignment uses the
                        ' full column even for short text.
                        Return New SizeF(Math.Max(wrapSize.Width, wrapWidth), wrapSize.Height)
                    Else
                        ' If no width specified or too small, measure each line and take max width
                        Dim totalWidth As Single = 0
                        Dim lineHeight As Single = font.GetHeight(measureG) * Me.LineSpacingFactor
                        For i As Integer = 0 To lines.Length - 1
                            ' With a point origin there is no layout width, so each line is
                            ' measured unwrapped.
                            Dim lineSize As SizeF = measureG.MeasureString(lines(i), font, PointF.Empty, sf)
                            If lineSize.Width > totalWidth Then totalWidth = lineSize.Width
                        Next
                        ' Every line, including the last, gets the spacing factor. Example: 3
                        ' lines, font height 20 px and factor 1.5 give a height of 90 px.
                        Return New SizeF(totalWidth, lineHeight * lines.Length)
                    End If
                End Using
            End If
        Catch ex As Exception
            ' Any failure yields a 10 × 10 placeholder so callers still get a usable size.
            Return New SizeF(10, 10)
        End Try
    End Function

    ''' <summary>
    ''' Draws the multiline text entity
    ''' </summary>
    Public Overrides Sub Draw(g As Graphics, layerManager As LayerManager)
        If layerManager Is Nothing OrElse CurrentForm Is Nothing Then Return
        If String.IsNullOrEmpty(TextString) Then Return
        If Not layerManager.CanDrawEntity(Me) Then Return

        Dim form As Form1 = CurrentForm
        If form Is Nothing OrElse form.viewport Is Nothing Then Return
        Dim scale As Single = form.viewport.Scale
        If scale < 0.0001F Then Return

        Dim worldHeight As Single = GetEffectiveTextHeight()
        Dim pixelHeight As Single = worldHeight * scale
        ' Text too small to read or too large to render is skipped entirely.
        If pixelHeight < 0.5F OrElse pixelHeight > 2000.0F Then Return

        Dim effectiveColor As Color = GetEffectiveColor(layerManager)

        ' Create font for measurement
        Dim font As Font = GetCachedFont(pixelHeight, FontFamily, FontStyle)
        If font Is Nothing Then Return

        Try
            ' Calculate text measurement for alignment
            ' Note: MeasureTextInPixels() already handles word wrapping if MTextWidth is set
            Dim textSize As SizeF = MeasureTextInPixels()

            ' Calculate base position in screen coordinates
            Dim screenPos As PointF = form.viewport.WorldToScreen(Position)
            Dim drawX As Single = screenPos.X
            Dim drawY As Single = screenPos.Y
            ' These shifts move the insertion point to the top-left corner of the measured block.
            ' TopLeft needs no shift.
            Select Case Me.Alignment
                Case TextEntity.TextAlignment.TopLeft
                Case TextEntity.TextAlignment.TopCenter
                    drawX -= textSize.Width * 0.5F
                Case TextEntity.TextAlignment.TopRight
                    drawX -= textSize.Width
                Case TextEntity.TextAlignment.MiddleLeft
                    drawY -= textSize.Height * 0.5F
                Case TextEntity.TextAlignment.MiddleCenter
                    drawX -= textSize.Width * 0.5F
                    drawY -= textSize.Height * 0.5F
                Case TextEntity.TextAlignment.MiddleRight
                    drawX -= textSize.Width
                    drawY -= textSize.Height * 0.5F
                Case TextEntity.TextAlignment.BottomLeft
                    drawY -= textSize.Height
                Case TextEntity.TextAlignment.BottomCenter
                    drawX -= textSize.Width * 0.5F
                    drawY -= textSize.Height
                Case TextEntity.TextAlignment.BottomRight
                    drawX -= textSize.Width
                    drawY -= textSize.Height
            End Select

            ' Prepare for multiline text rendering
            Dim wrapWidth As Single = If(MTextWidth > 0.01F, MTextWidth * scale, 0.0F)
            Dim brush = GdiResourceCache.GetBrush(effectiveColor)

            ' Set up StringFormat for rendering
            Using sf As New StringFormat()
                sf.Alignment = StringAlignment.Near
                sf.LineAlignment = StringAlignment.Near
                ' Set format flags based on whether we need word wrapping or not
                sf.FormatFlags = If(wrapWidth > 4.0F, StringFormatFlags.NoClip, StringFormatFlags.NoClip Or StringFormatFlags.NoWrap)

                ' Handle rotation
                Dim state As GraphicsState = Nothing
                If Math.Abs(Rotation) > 0.01F Then
                    state = g.Save()
                    ' Rotation pivots on the insertion point, not on drawX/drawY, so the alignment
                    ' offset rotates together with the text.
                    g.TranslateTransform(screenPos.X, screenPos.Y)
                    g.RotateTransform(-Rotation) ' Negative because screen Y is flipped
                    g.TranslateTransform(-screenPos.X, -screenPos.Y)
                End If

                If wrapWidth > 4.0F Then
                    ' Draw with word wrapping
                    Dim clipRect As New RectangleF(drawX, drawY, wrapWidth, textSize.Height + font.GetHeight(g))
                    g.DrawString(TextString, font, brush, clipRect, sf)
                Else
                    ' Draw multiline text manually by splitting on newlines
                    Dim lines As String() = GetLines()
                    ' This step matches the line height used in MeasureTextInPixels, so the
                    ' selection box covers the drawn lines.
                    Dim lineHeight As Single = font.GetHeight(g) * LineSpacingFactor
                    Dim currentY As Single = 0.0F
                    For i As Integer = 0 To lines.Length - 1
                        g.DrawString(lines(i), font, brush, New PointF(drawX, drawY + currentY), sf)
                        currentY += lineHeight
                    Next
                End If

                ' The transform is restored before the selection box so it can apply its own
                ' rotation from a clean state.
                If state IsNot Nothing Then g.Restore(state)
            End Using

            ' Draw selection rectangle if selected
            If IsSelected Then
                ' The box is padded by 2 px on every side of the measured text.
                Dim drawRect As New RectangleF(drawX - 2, drawY - 2, textSize.Width + 4, textSize.Height + 4)

                ' Handle rotation for selection rectangle
                Dim state As GraphicsState = Nothing
                If Math.Abs(Rotation) > 0.01F Then
                    state = g.Save()
                    g.TranslateTransform(screenPos.X, screenPos.Y)
                    g.RotateTransform(-Rotation)
                    g.TranslateTransform(-screenPos.X, -screenPos.Y)
                End If

                Dim selPen = GdiResourceCache.GetPen(System.Drawing.Color.OrangeRed, 1.5F, _selectionDashPattern)
                g.DrawRectangle(selPen, drawRect.X, drawRect.Y, drawRect.Width, drawRect.Height)

                If state IsNot Nothing Then g.Restore(state)
            End If

        Catch ex As Exception
            ' Continue with other entities even if this one fails
        End Try
    End Sub

    ''' <summary>
    ''' One shared dash array is used for every selection outline.
    ''' </summary>
    Private Shared ReadOnly _selectionDashPattern As Single() = {4.0F, 3.0F}

    ''' <summary>
    ''' Clone this MTEXT entity
    ''' </summary>
    Public Overrides Function Clone() As Entity
        Return New MTextEntity(Me.Position, Me.TextString) With {
            .Layer = Me.Layer,
            .Color = Me.Color,
            .LineType = Me.LineType,
            .LineWeight = Me.LineWeight,
            .IsSelected = Me.IsSelected,
            .FontFamily = Me.FontFamily,
            .TextHeight = Me.TextHeight,
            .FontSize = Me.FontSize,
            .FontStyle = Me.FontStyle,
            .Alignment = Me.Alignment,
            .Rotation = Me.Rotation,
            .LineSpacingFactor = Me.LineSpacingFactor,
            .MTextWidth = Me.MTextWidth,
            .AttachmentPoint = Me.AttachmentPoint
        }
    End Function

    ''' <summary>
    ''' Explodes the MTEXT into its individual text entities for each line
    ''' Each line becomes a separate TextEntity
    ''' </summary>
    ''' <returns>List of TextEntity objects representing each line</returns>
    Public Function Explode() As List(Of Entity)
        Dim result As New List(Of Entity)()

        If String.IsNullOrEmpty(Me.TextString) Then Return result

        ' Literal "\P" sequences are also treated as line breaks here. GetLines, which Draw and
        ' MeasureTextInPixels use, does not convert them.
        Dim sourceText As String = Me.TextString.Replace("\P", vbLf)
        Dim lines As String() = sourceText.Split(New String() {vbCrLf, vbLf, vbCr}, StringSplitOptions.None)
        If lines.Length = 0 Then Return result

        ' A zero or negative spacing factor falls back to 1.2. A zero text height falls back to a
        ' step of 0.25 world units.
        Dim spacingFactor As Single = If(Me.LineSpacingFactor > 0.0001F, Me.LineSpacingFactor, 1.2F)
        Dim lineHeight As Single = Me.TextHeight * spacingFactor
        If lineHeight <= 0.0001F Then lineHeight = 0.25F
        ' Example: 3 lines, TextHeight 2.5 and factor 1.2 give lineHeight 3 and totalHeight 9.
        Dim totalHeight As Single = lines.Length * lineHeight

        ' Each line keeps the horizontal part of the alignment and is anchored at its bottom.
        ' Right alignments and any other value become BottomRight.
        Dim singleAlignment As TextEntity.TextAlignment
        Select Case Me.Alignment
            Case TextEntity.TextAlignment.TopLeft, TextEntity.TextAlignment.MiddleLeft, TextEntity.TextAlignment.BottomLeft
                singleAlignment = TextEntity.TextAlignment.BottomLeft
                Exit Select
            Case TextEntity.TextAlignment.TopCenter, TextEntity.TextAlignment.MiddleCenter, TextEntity.TextAlignment.BottomCenter
                singleAlignment = TextEntity.TextAlignment.BottomCenter
                Exit Select
            Case Else
                singleAlignment = TextEntity.TextAlignment.BottomRight
                Exit Select
        End Select

        ' World Y grows upward here, because later lines step down by subtracting lineHeight. Top
        ' alignments keep Position.Y as the top edge of the block. With totalHeight 9, the top edge
        ' is Position.Y + 4.5 for Middle and Position.Y + 9 for Bottom. The first line's bottom
        ' anchor sits one line below the top edge, then steps down 3 per line.
        Dim baseY As Single = Me.Position.Y
        Select Case Me.Alignment
            Case TextEntity.TextAlignment.MiddleLeft, TextEntity.TextAlignment.MiddleCenter, TextEntity.TextAlignment.MiddleRight
                baseY = Me.Position.Y + totalHeight * 0.5F
                Exit Select
            Case TextEntity.TextAlignment.BottomLeft, TextEntity.TextAlignment.BottomCenter, TextEntity.TextAlignment.BottomRight
                baseY = Me.Position.Y + totalHeight
                Exit Select
        End Select

        Dim yAnchor As Single = baseY - lineHeight
        result.Capacity = lines.Length
        For i As Integer = 0 To lines.Length - 1
            ' Only Y changes between lines. Rotation is copied to each line but is not applied to
            ' the stacking offset.
            Dim text As New TextEntity(New PointF(Me.Position.X, yAnchor), lines(i)) With {
                .Layer = Me.Layer,
                .Color = Me.Color,
                .LineType = Me.LineType,
                .LineWeight = Me.LineWeight,
                .FontFamily = Me.FontFamily,
                .FontSize = Me.FontSize,
                .FontStyle = Me.FontStyle,
                .TextHeight = Me.TextHeight,
                .Rotation = Me.Rotation,
                .Alignment = singleAlignment
            }
            result.Add(text)
            yAnchor -= lineHeight
        Next

        Return result
    End Function

End Class

''' <summary>
''' Multiline entity made of several parallel lines
''' </summary>
Public Class MultilineEntity
    Inherits Entity

    ''' <summary>
    ''' Points returns this same list, not a copy. Edits through either name affect drawing,
    ''' snapping, hit testing and bounds.
    ''' </summary>
    Public Property ScreenPoints As List(Of PointF) = New List(Of PointF)()
    Public Property OffsetDistance As Single = 0.2F
    Public Property NumberOfLines As Integer = 2
    Public Property Justification As String = "Center"

    ''' <summary>
    ''' Gets the center line points for the multiline entity (for snapping, highlights, etc.)
    ''' </summary>
    Public ReadOnly Property Points As List(Of PointF)
        Get
            ' Return the original center line points
            ' This is what should be used for snapping and other operations
            Return Me.ScreenPoints
        End Get
    End Property

    ''' <summary>
    ''' Creates a new multiline entity
    ''' </summary>
    Public Sub New()
        MyBase.New()
        Me.Justification = "Center"
    End Sub

    ''' <summary>
    ''' Creates a new multiline entity from existing screen points
    ''' </summary>
    Public Sub New(screenPoints As List(Of PointF), offsetDistance As Single, numberOfLines As Integer, Optional justification As String = "Center")
        Me.New()
        ' The caller's list is copied, so later changes to it do not reach the entity. Passing
        ' Nothing throws.
        Me.ScreenPoints = New List(Of PointF)(screenPoints)
        Me.OffsetDistance = offsetDistance
        Me.NumberOfLines = numberOfLines
        ' Nothing or an empty string becomes "Center".
        Me.Justification = If(String.IsNullOrEmpty(justification), "Center", justification)
    End Sub

    ''' <summary>
    ''' Calculate offset position for a specific line based on justification
    ''' </summary>
    Public Function GetLineOffset(lineIndex As Integer) As Single
        ' Normalize justification string
        Dim just As String = If(Me.Justification, "Center").ToLower()

        If just = "top" OrElse just = "üst" Then
            ' Top: offset goes upward (negative)
            Return -lineIndex * Me.OffsetDistance
        ElseIf just = "bottom" OrElse just = "alt" Then
            ' Bottom: offset goes downward (positive)
            Return lineIndex * Me.OffsetDistance
        Else
            ' Center (default): symmetric offset around centerline
            Return (lineIndex - (Me.NumberOfLines - 1) / 2.0F) * Me.OffsetDistance
        End If
    End Function

    ''' <summary>
    ''' Draws the multiline entity
    ''' </summary>
    Public Overrides Sub Draw(g As Graphics, layerManager As LayerManager)
        ' Check layer visibility if a layer manager is given
        If layerManager IsNot Nothing AndAlso Not layerManager.CanDrawEntity(Me) Then
            Return
        End If

        ' Check if we have the minimum required points
        If Me.Points Is Nothing OrElse Me.Points.Count < 2 Then
            Return
        End If

        If Entity.CurrentForm Is Nothing Then
            Return
        End If

        Dim effectiveColor As Color = Me.GetEffectiveColor(layerManager)
        Dim baseWidth As Single = Me.GetDrawPenWidth(layerManager)

        ' Get layer lineType for inheritance
        Dim entityLayer As Layer = Nothing
        If layerManager IsNot Nothing AndAlso Not String.IsNullOrEmpty(Me.Layer) Then
            entityLayer = layerManager.GetLayerByName(Me.Layer)
        End If
        ' Without a layer, the layer line type is taken as "Solid".
        Dim layerLineType As String = If(entityLayer IsNot Nothing, entityLayer.LineType, "Solid")

        Using mainPen As New Pen(effectiveColor, baseWidth)
            ' Apply dash pattern with proper scaling (inherits from layer if Continuous)
            Dim pattern As Single() = Me.GetScaledDashPattern(Me.LineType, layerLineType, baseWidth)
            If pattern IsNot Nothing Then
                mainPen.DashStyle = DashStyle.Custom
                mainPen.DashPattern = pattern
            Else
                mainPen.DashStyle = DashStyle.Solid
            End If

            ' Use miter joins for clean corners
            mainPen.LineJoin = LineJoin.Miter

            ' Draw each line with its offset
            For i As Integer = 0 To Me.NumberOfLines - 1
                Dim offset As Single = Me.GetLineOffset(i)

                ' Parallel offsetting
                Dim offsetPoints As List(Of PointF)

                ' With zero offset the centerline list itself is drawn. It is only read here.
                If Math.Abs(offset) < 0.0001F Then
                    ' No offset - use original points to avoid unnecessary calculations
                    offsetPoints = Points
                Else
                    ' Use traditional parallel offsetting
                    offsetPoints = Me.CalculateParallelOffset(Me.Points, offset)
                End If

                If offsetPoints IsNot Nothing AndAlso offsetPoints.Count >= 2 Then
                    ' Convert world coordinates to screen coordinates
                    Dim screenPts As PointF() = offsetPoints.Select(Function(p) Me.WorldToScreen(p)).ToArray()

                    ' Rely on Pen.LineJoin for smooth corners
                    If screenPts.Length > 2 Then
                        g.DrawLines(mainPen, screenPts)
                    Else
                        ' For simple 2-point lines, use DrawLine
                        g.DrawLine(mainPen, screenPts(0), screenPts(1))
                    End If
                End If
            Next
        End Using
    End Sub

    ''' <summary>
    ''' Calculates offset points for a polyline using traditional parallel offsetting
    ''' Creates true parallel offsets at constant perpendicular distance
    ''' Sharp corners fall back to a bevel to avoid spikes
    ''' </summary>
    ''' <param name="pts">The original centerline points (world coordinates)</param>
    ''' <param name="offset">The offset distance (positive = left side, negative = right side)</param>
    ''' <returns>List of offset points (world coordinates)</returns>
    Public Function CalculateParallelOffset(pts As List(Of PointF), offset As Single) As List(Of PointF)
        If pts Is Nothing OrElse pts.Count < 2 Then
            Return Nothing
        End If

        Dim offsetPoints As New List(Of PointF)()
        Dim pointCount As Integer = pts.Count

        ' Calculate perpendicular directions for all segments
        Dim perpDirections(pointCount - 2) As PointF

        For i As Integer = 0 To pointCount - 2
            Dim current As PointF = pts(i)
            Dim nxt As PointF = pts(i + 1)

            ' Calculate direction vector
            Dim dx As Single = nxt.X - current.X
            Dim dy As Single = nxt.Y - current.Y
            Dim length As Single = CSng(Math.Sqrt(dx * dx + dy * dy))

            If length < 0.0001F Then
                ' Degenerate segment - use previous perpendicular or zero
                If i > 0 Then
                    perpDirections(i) = perpDirections(i - 1)
                Else
                    perpDirections(i) = New PointF(0, 0)
                End If
            Else
                ' Perpendicular vector: CCW 90-degree rotation (left side)
                perpDirections(i) = New PointF(-dy / length, dx / length)
            End If
        Next

        ' Add first point offset
        Dim firstPerp As PointF = perpDirections(0)
        offsetPoints.Add(New PointF(pts(0).X + firstPerp.X * offset, pts(0).Y + firstPerp.Y * offset))

        ' Process intermediate points with corner handling
        For i As Integer = 1 To pts.Count - 2
            Dim perpPrev As PointF = perpDirections(i - 1)
            Dim perpNext As PointF = perpDirections(i)
            Dim point As PointF = pts(i)

            ' Calculate miter offset direction (bisector of perpendiculars)
            Dim miterX As Single = perpPrev.X + perpNext.X
            Dim miterY As Single = perpPrev.Y + perpNext.Y
            Dim miterLen As Single = CSng(Math.Sqrt(miterX * miterX + miterY * miterY))

            ' The perpendiculars are nearly opposite, so the path reverses on itself. Their sum is
            ' close to zero and cannot be normalised.
            If miterLen < 0.001F Then
                ' Nearly 180-degree turn - use simple bevel
                offsetPoints.Add(New PointF(point.X + perpPrev.X * offset,
                                           point.Y + perpPrev.Y * offset))
                offsetPoints.Add(New PointF(point.X + perpNext.X * offset,
                                           point.Y + perpNext.Y * offset))
                Continue For
            End If

            ' Normalized miter direction
            Dim miterDir As New PointF(miterX / miterLen, miterY / miterLen)

            ' Calculate miter length: the distance from point to where the
            ' offset lines intersect.
            ' dot(miterDir, perpPrev) = cos(half_angle) between them
            ' When cos(half_angle) approaches 0, the miter length grows without bound,
            ' so such corners fall back to a bevel.
            Dim cosHalfAngle As Single = miterDir.X * perpPrev.X + miterDir.Y * perpPrev.Y
            Dim maxMiterMultiplier As Single = 4.0F

            ' The sign of miterLength follows offset, so a negative offset lands on the opposite
            ' side of miterDir. At a 90-degree turn, cosHalfAngle is about 0.707 and miterLength
            ' is about 1.414 × offset.
            Dim miterLength As Single = offset / cosHalfAngle

            ' Miter limit: if miterLength exceeds reasonable bounds (corner too acute), use bevel instead
            If Math.Abs(cosHalfAngle) < 0.0001F OrElse Math.Abs(miterLength) > Math.Abs(offset) * maxMiterMultiplier Then
                ' Fall back to bevel for extreme corner angles
                offsetPoints.Add(New PointF(point.X + perpPrev.X * offset,
                                           point.Y + perpPrev.Y * offset))
                offsetPoints.Add(New PointF(point.X + perpNext.X * offset,
                                           point.Y + perpNext.Y * offset))
                Continue For
            End If

            ' Normal miter point
            offsetPoints.Add(New PointF(point.X + miterDir.X * miterLength,
                                       point.Y + miterDir.Y * miterLength))
        Next

        ' Add last point offset
        Dim lastPerp As PointF = perpDirections(pts.Count - 2)
        offsetPoints.Add(New PointF(pts(pts.Count - 1).X + lastPerp.X * offset,
                                   pts(pts.Count - 1).Y + lastPerp.Y * offset))

        Return offsetPoints
    End Function

    ''' <summary>
    ''' Clone this multiline entity
    ''' </summary>
    Public Overrides Function Clone() As Entity
        ' Deep copy the points: copy Points into a new List(Of PointF)
        Dim pointsCopy As New List(Of PointF)(Me.ScreenPoints.Count)

        For Each p As PointF In Me.ScreenPoints
            pointsCopy.Add(New PointF(p.X, p.Y))
        Next

        ' Create a new MultilineEntity with deep-copied points
        Dim cloned As New MultilineEntity(pointsCopy, Me.OffsetDistance, Me.NumberOfLines, Me.Justification)

        ' Copy basic entity properties
        cloned.Layer = Me.Layer
        cloned.Color = Me.Color
        cloned.LineType = Me.LineType
        cloned.LineWeight = Me.LineWeight
        cloned.LineWeightIsByLayer = Me.LineWeightIsByLayer
        cloned.LineTypeScale = Me.LineTypeScale
        cloned.IsSelected = Me.IsSelected
        cloned.IsVisible = Me.IsVisible

        Return cloned
    End Function

    ''' <summary>
    ''' Get snap points for this multiline entity
    ''' </summary>
    Public Overrides Function GetSnapPoints() As List(Of PointF)
        Dim snapPoints As New List(Of PointF)()

        If Points Is Nothing OrElse Points.Count = 0 Then
            Return snapPoints
        End If

        ' Snap points are taken from each of the visible offset lines
        For i As Integer = 0 To NumberOfLines - 1
            Dim offset As Single = GetLineOffset(i)
            Dim offsetPoints As List(Of PointF)

            If Math.Abs(offset) < 0.0001F Then
                offsetPoints = Points
            Else
                offsetPoints = CalculateParallelOffset(Points, offset)
            End If

            If offsetPoints Is Nothing OrElse offsetPoints.Count = 0 Then
                Continue For
            End If

            ' Add all offset points as snap points for this line
            For Each offPoint As PointF In offsetPoints
                snapPoints.Add(offPoint)
            Next

            ' Add the midpoint of each segment as a snap point
            For j As Integer = 0 To offsetPoints.Count - 2
                Dim midX As Single = (offsetPoints(j).X + offsetPoints(j + 1).X) / 2
                Dim midY As Single = (offsetPoints(j).Y + offsetPoints(j + 1).Y) / 2
                Dim midPoint As New PointF(midX, midY)
                snapPoints.Add(midPoint)
            Next
        Next

        Return snapPoints
    End Function

    ''' <summary>
    ''' Finds the nearest point on any of the offset lines
    ''' </summary>
    Public Overrides Function GetNearestPoint(point As PointF) As PointF
        ' For multiline entities, find the nearest point on any line segment
        If Points Is Nothing OrElse Points.Count < 2 Then
            ' With fewer than 2 points there is no segment, so the query point itself is returned.
            Return point
        End If

        Dim nearestPoint As PointF = Me.Points(0)
        Dim minDistance As Single = Single.MaxValue
        Dim hasNearest As Boolean = False

        ' Check each line segment for all offset lines
        For i As Integer = 0 To Me.NumberOfLines - 1
            Dim offset As Single = Me.GetLineOffset(i)
            Dim offsetPts As List(Of PointF)

            If Math.Abs(offset) < 0.0001F Then
                offsetPts = Me.Points
            Else
                offsetPts = Me.CalculateParallelOffset(Me.Points, offset)
            End If

            If offsetPts Is Nothing OrElse offsetPts.Count < 2 Then
                Continue For
            End If

            For j As Integer = 0 To offsetPts.Count - 2
                Dim p1 As PointF = offsetPts(j)
                Dim p2 As PointF = offsetPts(j + 1)

                ' Calculate nearest point on this segment
                Dim segmentNearest As PointF = Me.GetNearestPointOnSegment(point, p1, p2)
                Dim distance As Single = Me.CalculateDistance(point, segmentNearest)

                If distance < minDistance Then
                    minDistance = distance
                    nearestPoint = segmentNearest
                    hasNearest = True
                End If
            Next
        Next

        ' hasNearest stays False only when NumberOfLines is 0 or less. A tie keeps the first
        ' segment found, because the comparison is strict.
        Return If(hasNearest, nearestPoint, Me.Points(0))
    End Function

    Private Function GetNearestPointOnSegment(point As PointF, p1 As PointF, p2 As PointF) As PointF
        ' Calculate the nearest point on a line segment to the given point
        Dim dx As Single = p2.X - p1.X
        Dim dy As Single = p2.Y - p1.Y

        ' If the segment is actually a point
        Dim lenSq As Single = dx * dx + dy * dy
        ' The test is on squared length, so segments shorter than 0.01 collapse to p1.
        If lenSq < 0.0001F Then
            Return p1
        End If

        ' Calculate the parameter t that represents the position along the segment
        Dim t As Single = ((point.X - p1.X) * dx + (point.Y - p1.Y) * dy) / lenSq

        ' Clamp t to the segment bounds [0, 1]
        t = Math.Max(0.0F, Math.Min(1.0F, t))

        ' Return the point on the segment
        Return New PointF(p1.X + t * dx, p1.Y + t * dy)
    End Function

    ''' <summary>
    ''' Check if a point is on or near the multiline
    ''' </summary>
    Public Overrides Function IsPointOnEntity(point As PointF, tolerance As Single) As Boolean
        ' For multiline entities, check all offset lines
        For i As Integer = 0 To Me.NumberOfLines - 1
            Dim offset As Single = Me.GetLineOffset(i)
            Dim offsetPts As List(Of PointF)

            If Math.Abs(offset) < 0.0001F Then
                offsetPts = Me.Points
            Else
                offsetPts = Me.CalculateParallelOffset(Me.Points, offset)
            End If

            ' A missing or single-point centerline gives no segments, so the method returns False.
            If offsetPts Is Nothing OrElse offsetPts.Count < 2 Then
                Continue For
            End If

            For j As Integer = 0 To offsetPts.Count - 2
                If Me.IsPointNearLine(point, offsetPts(j), offsetPts(j + 1), tolerance) Then
                    Return True
                End If
            Next
        Next

        Return False
    End Function

    ''' <summary>
    ''' Get bounding box for this multiline entity
    ''' </summary>
    Protected Overrides Function ComputeBoundingBox() As RectangleF
        If Points Is Nothing OrElse Points.Count = 0 Then
            Return RectangleF.Empty
        End If

        ' Calculate bounding box from all points including all offset lines
        Dim minX As Single = Single.MaxValue
        Dim minY As Single = Single.MaxValue
        Dim maxX As Single = Single.MinValue
        Dim maxY As Single = Single.MinValue

        ' Include original points
        For Each pt As PointF In Me.Points
            minX = Math.Min(minX, pt.X)
            minY = Math.Min(minY, pt.Y)
            maxX = Math.Max(maxX, pt.X)
            maxY = Math.Max(maxY, pt.Y)
        Next

        ' Include all offset lines
        For i As Integer = 0 To Me.NumberOfLines - 1
            Dim offset As Single = Me.GetLineOffset(i)
            Dim offsetPts As List(Of PointF)

            If Math.Abs(offset) < 0.0001F Then
                offsetPts = Me.Points
            Else
                offsetPts = Me.CalculateParallelOffset(Me.Points, offset)
            End If

            ' A centerline with one point gives no offset list, so only the centerline points
            ' bound the box.
            If offsetPts Is Nothing Then
                Continue For
            End If

            For Each pt As PointF In offsetPts
                minX = Math.Min(minX, pt.X)
                minY = Math.Min(minY, pt.Y)
                maxX = Math.Max(maxX, pt.X)
                maxY = Math.Max(maxY, pt.Y)
            Next
        Next

        If minX = Single.MaxValue Then
            Return RectangleF.Empty
        End If

        Return New RectangleF(minX, minY, maxX - minX, maxY - minY)
    End Function

    ''' <summary>
    ''' Explodes the multiline into its individual parallel polyline entities
    ''' Each parallel line becomes a separate PolylineEntity
    ''' </summary>
    ''' <returns>List of PolylineEntity objects representing each parallel line</returns>
    Public Function Explode() As List(Of Entity)
        Dim result As New List(Of Entity)()

        If Points Is Nothing OrElse Points.Count < 2 Then Return result
        ' Capacity is set only for a positive count, because a negative capacity throws.
        If NumberOfLines > 0 Then result.Capacity = NumberOfLines

        For i As Integer = 0 To NumberOfLines - 1
            Dim offset As Single = GetLineOffset(i)
            Dim offsetPoints As List(Of PointF)

            If Math.Abs(offset) < 0.0001F Then
                ' The centerline is copied so the new polyline does not share this entity's point
                ' list. Draw and the query methods reuse the list directly.
                offsetPoints = New List(Of PointF)(Points)
            Else
                offsetPoints = CalculateParallelOffset(Points, offset)
            End If

            If offsetPoints Is Nothing OrElse offsetPoints.Count < 2 Then
                Continue For
            End If

            ' Create a polyline entity for this parallel line
            Dim polyline As New PolylineEntity(offsetPoints, False) With {
                .Layer = Me.Layer,
                .Color = Me.Color,
                .LineType = Me.LineType,
                .LineWeight = Me.LineWeight,
                .LineWeightIsByLayer = Me.LineWeightIsByLayer,
                .LineTypeScale = Me.LineTypeScale,
                .IsVisible = Me.IsVisible
            }

            result.Add(polyline)
        Next

        Return result
    End Function

End Class
