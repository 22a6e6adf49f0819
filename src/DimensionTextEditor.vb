''' <summary>
''' Lets the user pick a dimension's text on screen, drag it to a new place, and edit or reset its
''' text and position. The three dimension entity kinds are handled alike through type checks on
''' each call. HitTest finds the entity under the cursor. BeginDrag records the start state,
''' UpdateDrag moves the text position by the mouse delta, and then CommitDrag or CancelDrag ends
''' the drag. The fields hold the start state between these calls, so they must come in that order.
''' The text methods read or write the entity's override text and rebuild its bounds.
''' </summary>
Public Class DimensionTextEditor

    ''' <summary>
    ''' The entity being dragged. IsDragging is True while it is set; CommitDrag and CancelDrag set
    ''' it back to Nothing.
    ''' </summary>
    Public Property ActiveEntity As Entity = Nothing
    Public ReadOnly Property IsDragging As Boolean
        Get
            Return ActiveEntity IsNot Nothing
        End Get
    End Property

    ''' <summary>
    ''' World positions at drag start: _pos1 is the mouse point and _yaziPos1 is the text point.
    ''' UpdateDrag adds the mouse delta to the text point.
    ''' </summary>
    Private _pos1, _yaziPos1 As PointF
    ''' <summary>
    ''' Override value before the drag, which may be Nothing. CancelDrag writes it back.
    ''' </summary>
    Private _originalOverride As PointF? = Nothing

    'HIT TEST (ölçü metnini seçme)
    Public Function HitTest(worldPoint As PointF,
                             candidateEntities As IEnumerable(Of Entity),
                             zoomLevel As Single,
                             screenToWorld As Func(Of PointF, PointF),
                             worldToScreen As Func(Of PointF, PointF),
                             Optional tolerancePx As Single = 4.0F) As Entity

        ' A Nothing list gives no hit; Nothing items and entities that are not dimensions are
        ' skipped below.
        If candidateEntities Is Nothing Then Return Nothing

        ' The text bounds are in screen pixels, so the world point is turned into screen space
        ' before it is tested.
        Dim screenPt As PointF = worldToScreen(worldPoint)
        Dim best As Entity = Nothing
        Dim bestDist As Single = Single.MaxValue

        For Each ent In candidateEntities
            If ent Is Nothing Then Continue For
            If Not IsDimensionEntity(ent) Then Continue For

            Dim textBounds As RectangleF = RectangleF.Empty
            If TypeOf ent Is LinearDimensionEntity Then
                textBounds = DirectCast(ent, LinearDimensionEntity).GetEditableTextBounds(zoomLevel)
            ElseIf TypeOf ent Is AlignedDimensionEntity Then
                textBounds = DirectCast(ent, AlignedDimensionEntity).GetEditableTextBounds(zoomLevel)
            ElseIf TypeOf ent Is AngularDimensionEntity Then
                textBounds = DirectCast(ent, AngularDimensionEntity).GetEditableTextBounds(zoomLevel)
            End If

            ' A kind with no editable text bounds returns an empty rectangle and can't be picked.
            If textBounds.IsEmpty Then Continue For

            ' The bounds grow by tolerancePx on each side. For example, bounds at (100,50) of size
            ' 40×10 with a tolerance of 4 become (96,46) of size 48×18.
            Dim expanded As New RectangleF(
                textBounds.X - tolerancePx,
                textBounds.Y - tolerancePx,
                textBounds.Width + tolerancePx * 2,
                textBounds.Height + tolerancePx * 2)

            ' When several text boxes overlap the point, the one whose center is nearest wins. On
            ' a tie the first one in the list is kept, because the test is strict.
            If expanded.Contains(screenPt) Then
                Dim centerX As Single = textBounds.X + textBounds.Width / 2.0F
                Dim centerY As Single = textBounds.Y + textBounds.Height / 2.0F
                Dim dx As Single = screenPt.X - centerX
                Dim dy As Single = screenPt.Y - centerY
                Dim dist As Single = CSng(Math.Sqrt(dx * dx + dy * dy))

                If dist < bestDist Then
                    bestDist = dist
                    best = ent
                End If
            End If
        Next

        Return best
    End Function

    'SÜRÜKLEME (metin konumunu taşıma)
    Public Sub BeginDrag(dimEntity As Entity, worldPoint As PointF)
        ' These guards leave any current drag state as it is.
        If dimEntity Is Nothing Then Return
        If Not IsDimensionEntity(dimEntity) Then Return

        ActiveEntity = dimEntity
        _pos1 = worldPoint

        Dim currentOverride As PointF? = Nothing
        If TypeOf dimEntity Is LinearDimensionEntity Then
            currentOverride = DirectCast(dimEntity, LinearDimensionEntity).TextPositionOverride
        ElseIf TypeOf dimEntity Is AlignedDimensionEntity Then
            currentOverride = DirectCast(dimEntity, AlignedDimensionEntity).TextPositionOverride
        ElseIf TypeOf dimEntity Is AngularDimensionEntity Then
            currentOverride = DirectCast(dimEntity, AngularDimensionEntity).TextPositionOverride
        End If

        _originalOverride = currentOverride

        ' With an override already set, the drag starts from it. Otherwise it starts from the
        ' center of the text as drawn now, at the current viewport scale, turned back into world
        ' space.
        If currentOverride.HasValue Then
            _yaziPos1 = currentOverride.Value
        Else
            Dim z As Single = Entity.CurrentForm.viewport.Scale
            Dim txtBounds As RectangleF = RectangleF.Empty
            If TypeOf dimEntity Is LinearDimensionEntity Then
                txtBounds = DirectCast(dimEntity, LinearDimensionEntity).GetEditableTextBounds(z)
            ElseIf TypeOf dimEntity Is AlignedDimensionEntity Then
                txtBounds = DirectCast(dimEntity, AlignedDimensionEntity).GetEditableTextBounds(z)
            ElseIf TypeOf dimEntity Is AngularDimensionEntity Then
                txtBounds = DirectCast(dimEntity, AngularDimensionEntity).GetEditableTextBounds(z)
            End If

            If Not txtBounds.IsEmpty Then
                Dim centerScreen As New PointF(txtBounds.X + txtBounds.Width / 2.0F,
                                                txtBounds.Y + txtBounds.Height / 2.0F)
                _yaziPos1 = Entity.CurrentForm.ScreenToWorld(centerScreen)
            Else
                ' With no bounds, the mouse point is the start, so the text jumps to the cursor.
                _yaziPos1 = worldPoint
            End If
        End If
    End Sub

    Public Sub UpdateDrag(mousePos As PointF)
        If ActiveEntity Is Nothing Then Return

        ' The offset is absolute from the drag start, not from the last update, so errors don't
        ' build up. For example, start mouse (10,10), start text (20,5) and mouse (13,14) give
        ' text (23,9).
        Dim dx As Single = mousePos.X - _pos1.X
        Dim dy As Single = mousePos.Y - _pos1.Y
        Dim yeni As New PointF(_yaziPos1.X + dx, _yaziPos1.Y + dy)

        If TypeOf ActiveEntity Is LinearDimensionEntity Then
            DirectCast(ActiveEntity, LinearDimensionEntity).TextPositionOverride = yeni
        ElseIf TypeOf ActiveEntity Is AlignedDimensionEntity Then
            DirectCast(ActiveEntity, AlignedDimensionEntity).TextPositionOverride = yeni
        ElseIf TypeOf ActiveEntity Is AngularDimensionEntity Then
            DirectCast(ActiveEntity, AngularDimensionEntity).TextPositionOverride = yeni
        End If

        ' Dropping the cached bounds makes the next draw and hit test use the new position.
        ActiveEntity.InvalidateBoundsCache()
    End Sub

    ''' <returns>Pozisyon değiştiyse True.</returns>
    Public Function CommitDrag() As Boolean
        If ActiveEntity Is Nothing Then Return False

        ' The moved override stays on the entity. Only the drag state is cleared here.
        Dim finalPos As PointF = GetCurrentOverride()
        ' A change is reported when either axis differs from the start text point by 0.0001 or
        ' more. A drag that returns to its start counts as unchanged.
        Dim changed As Boolean = Not (Math.Abs(_yaziPos1.X - finalPos.X) < 0.0001F) OrElse
                                  Not (Math.Abs(_yaziPos1.Y - finalPos.Y) < 0.0001F)

        ActiveEntity = Nothing
        _pos1 = PointF.Empty
        _yaziPos1 = PointF.Empty
        Return changed
    End Function

    Public Sub CancelDrag()
        If ActiveEntity Is Nothing Then Return

        ' Cancel restores the override held before the drag, so the text returns to where it stood.
        If TypeOf ActiveEntity Is LinearDimensionEntity Then
            DirectCast(ActiveEntity, LinearDimensionEntity).TextPositionOverride = _originalOverride
        ElseIf TypeOf ActiveEntity Is AlignedDimensionEntity Then
            DirectCast(ActiveEntity, AlignedDimensionEntity).TextPositionOverride = _originalOverride
        ElseIf TypeOf ActiveEntity Is AngularDimensionEntity Then
            DirectCast(ActiveEntity, AngularDimensionEntity).TextPositionOverride = _originalOverride
        End If

        ' The bounds are rebuilt after the old override is restored, so the view matches it.
        ActiveEntity.InvalidateBoundsCache()
        ActiveEntity = Nothing
        _pos1 = PointF.Empty
        _yaziPos1 = PointF.Empty
    End Sub

    ''' <summary>
    ''' With no override, it falls back to the start text point, so CommitDrag reports no change.
    ''' </summary>
    Private Function GetCurrentOverride() As PointF
        If TypeOf ActiveEntity Is LinearDimensionEntity Then
            Dim op = DirectCast(ActiveEntity, LinearDimensionEntity).TextPositionOverride
            Return If(op.HasValue, op.Value, _yaziPos1)
        ElseIf TypeOf ActiveEntity Is AlignedDimensionEntity Then
            Dim op = DirectCast(ActiveEntity, AlignedDimensionEntity).TextPositionOverride
            Return If(op.HasValue, op.Value, _yaziPos1)
        ElseIf TypeOf ActiveEntity Is AngularDimensionEntity Then
            Dim op = DirectCast(ActiveEntity, AngularDimensionEntity).TextPositionOverride
            Return If(op.HasValue, op.Value, _yaziPos1)
        End If
        Return _yaziPos1
    End Function

    'METİN İŞLEMLERİ
    Public Function GetTextOverride(dimEntity As Entity) As String
        If dimEntity Is Nothing Then Return ""
        ' A Nothing override comes back as "", so callers never get Nothing.
        If TypeOf dimEntity Is LinearDimensionEntity Then Return If(DirectCast(dimEntity, LinearDimensionEntity).TextOverride, "")
        If TypeOf dimEntity Is AlignedDimensionEntity Then Return If(DirectCast(dimEntity, AlignedDimensionEntity).TextOverride, "")
        If TypeOf dimEntity Is AngularDimensionEntity Then Return If(DirectCast(dimEntity, AngularDimensionEntity).TextOverride, "")
        Return ""
    End Function

    Public Function GetAutoText(dimEntity As Entity) As String
        If dimEntity Is Nothing Then Return ""
        ' Formatting follows the active style, not any style on the entity. With no active style
        ' the result is "".
        Dim st = DimensionStyleManager.Instance.ActiveStyle
        If st Is Nothing Then Return ""

        If TypeOf dimEntity Is AngularDimensionEntity Then
            Dim aDim = DirectCast(dimEntity, AngularDimensionEntity)
            ' Angles are shown in degrees without the style scale. A Precision of 2 gives format
            ' "F2". The invariant culture always uses a dot for decimals.
            Return CDbl(aDim.GetMeasuredAngleDeg()).ToString("F" & st.Precision, Globalization.CultureInfo.InvariantCulture)
        Else
            Dim rawDist As Single = 0.0F
            If TypeOf dimEntity Is LinearDimensionEntity Then
                rawDist = DirectCast(dimEntity, LinearDimensionEntity).GetMeasuredDistance()
            ElseIf TypeOf dimEntity Is AlignedDimensionEntity Then
                Dim aln = DirectCast(dimEntity, AlignedDimensionEntity)
                ' Aligned length is the straight distance between its points. For example, (0,0)
                ' to (3,4) gives 5, and with Scale 2 and Precision 2 the result is "10.00".
                rawDist = CSng(Math.Sqrt(Math.Pow(aln.EndPoint.X - aln.StartPoint.X, 2) +
                                          Math.Pow(aln.EndPoint.Y - aln.StartPoint.Y, 2)))
            Else
                Return ""
            End If
            Return (rawDist * st.Scale).ToString("F" & st.Precision, Globalization.CultureInfo.InvariantCulture)
        End If
    End Function

    Public Function SetText(dimEntity As Entity, newText As String) As Boolean
        If dimEntity Is Nothing Then Return False
        If Not IsDimensionEntity(dimEntity) Then Return False

        ' Nothing or blank input is stored as "", not Nothing.
        Dim normalized As String = If(newText, "").Trim()
        If TypeOf dimEntity Is LinearDimensionEntity Then
            DirectCast(dimEntity, LinearDimensionEntity).TextOverride = normalized
        ElseIf TypeOf dimEntity Is AlignedDimensionEntity Then
            DirectCast(dimEntity, AlignedDimensionEntity).TextOverride = normalized
        ElseIf TypeOf dimEntity Is AngularDimensionEntity Then
            DirectCast(dimEntity, AngularDimensionEntity).TextOverride = normalized
        Else
            Return False
        End If

        ' New text may change the text size, so the cached bounds are dropped.
        dimEntity.InvalidateBoundsCache()
        Return True
    End Function

    Public Function NormalizeUserInput(rawInput As String) As String
        ' Whitespace-only input returns "", the same as empty.
        If String.IsNullOrWhiteSpace(rawInput) Then Return ""
        Return rawInput.Trim()
    End Function

    'REST BUTONU
    Public Function ResetTextPosition(dimEntity As Entity) As Boolean
        If dimEntity Is Nothing Then Return False

        If TypeOf dimEntity Is LinearDimensionEntity Then
            ' Clearing the override puts the text back in its default place, and
            ' ResetTextPositionAllowed then returns False.
            DirectCast(dimEntity, LinearDimensionEntity).TextPositionOverride = Nothing
        ElseIf TypeOf dimEntity Is AlignedDimensionEntity Then
            DirectCast(dimEntity, AlignedDimensionEntity).TextPositionOverride = Nothing
        ElseIf TypeOf dimEntity Is AngularDimensionEntity Then
            DirectCast(dimEntity, AngularDimensionEntity).TextPositionOverride = Nothing
        Else
            Return False
        End If

        dimEntity.InvalidateBoundsCache()
        Return True
    End Function

    Public Function ResetTextPositionAllowed(dimEntity As Entity) As Boolean
        If dimEntity Is Nothing Then Return False
        ' True only when an override is set, that is, when resetting would change something.
        If TypeOf dimEntity Is LinearDimensionEntity Then Return DirectCast(dimEntity, LinearDimensionEntity).TextPositionOverride.HasValue
        If TypeOf dimEntity Is AlignedDimensionEntity Then Return DirectCast(dimEntity, AlignedDimensionEntity).TextPositionOverride.HasValue
        If TypeOf dimEntity Is AngularDimensionEntity Then Return DirectCast(dimEntity, AngularDimensionEntity).TextPositionOverride.HasValue
        Return False
    End Function

    Private Function IsDimensionEntity(ent As Entity) As Boolean
        ' A Nothing argument gives False, because TypeOf is False for Nothing.
        Return TypeOf ent Is LinearDimensionEntity OrElse
           TypeOf ent Is AlignedDimensionEntity OrElse
           TypeOf ent Is AngularDimensionEntity
    End Function

End Class
