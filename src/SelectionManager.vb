Option Strict On
Option Explicit On

Imports System.Collections.Generic
Imports System.Drawing

''' <summary>
''' Holds the selection state: the selected entities, the stack of previous selection sets, and the drag-window selection.
''' </summary>
Public Class SelectionManager
    ''' <summary>Actively selected entities. Empty list = nothing is in the Selection.</summary>
    Private ReadOnly _selected As New List(Of Entity)

    ''' <summary>Stack of previous selection sets to support the "Restore Previous Selection" feature.</summary>
    Private ReadOnly _previousSelections As New Stack(Of List(Of Entity))

    ''' <summary>Maximum number of previous selection sets to keep.</summary>
    Private Const MAX_PREVIOUS_SELECTIONS As Integer = 5

    ''' <summary>When true, stashes the current selection onto the history stack before any change.</summary>
    Public Property AutoSnapshot As Boolean = True

    ''' <summary>The world point where a drag-window selection began.</summary>
    Public Property WindowStart As PointF = PointF.Empty

    ''' <summary>The world point where the drag window last ended (follows the cursor while dragging).</summary>
    Public Property WindowEnd As PointF = PointF.Empty

    ''' <summary>True while the user is actively dragging a window/crossing selection box.</summary>
    Public Property IsWindowSelecting As Boolean = False

    ''' <summary>"Window" or "Crossing".</summary>
    Public Property WindowMode As String = "Crossing"

    ''' <summary>Raised whenever the selection state changes.</summary>
    Public Event SelectionChanged As EventHandler

    ''' <summary>Optional callback that determines whether an entity can be selected.</summary>
    Public Property EntityValidator As Func(Of Entity, Boolean)

    ''' <summary>Pushes the current selection onto the history stash if AutoSnapshot is enabled and there is a selection to stash.</summary>
    Private Sub PushSelectionSnapshot()
        If Not AutoSnapshot Then Exit Sub
        If _selected.Count = 0 Then Exit Sub
        PushPreviousSelection()
    End Sub

    ''' <summary>The actively selected entities.</summary>
    Public ReadOnly Property Selected As IReadOnlyList(Of Entity)
        Get
            ' This is the live list, so it reflects later changes. Enumerating it while the
            ' selection changes throws.
            Return _selected
        End Get
    End Property

    ''' <summary>The number of selected entities.</summary>
    Public ReadOnly Property Count As Integer
        Get
            Return _selected.Count
        End Get
    End Property

    ''' <summary>True when no entities are selected.</summary>
    Public ReadOnly Property IsEmpty As Boolean
        Get
            Return _selected.Count = 0
        End Get
    End Property

    ''' <summary> Push the current selection onto the history stack. Capped at MAX_PREVIOUS_SELECTIONS (5). </summary>

    Public Sub PushPreviousSelection()
        ' An empty selection is never stashed, so restoring never brings back an empty set.
        If _selected.Count = 0 Then Exit Sub
        ' Stores a copy, so later edits to _selected leave the stashed set unchanged.
        _previousSelections.Push(New List(Of Entity)(_selected))
        If _previousSelections.Count > MAX_PREVIOUS_SELECTIONS Then
            ' Stack.ToList lists the newest entry first, so index 0 is the most recent stash and
            ' the last index is the oldest.
            Dim tempList = _previousSelections.ToList
            _previousSelections.Clear()
            ' Pushing indices 4 down to 0 rebuilds the stack with the newest on top and drops the
            ' oldest. The count is at most 6 here because each call pushes once, so exactly one
            ' entry is lost.
            For i = MAX_PREVIOUS_SELECTIONS - 1 To 0 Step -1
                _previousSelections.Push(tempList(i))
            Next
        End If
    End Sub

    ''' <summary>True when there is at least one previous selection to restore.</summary>
    Public ReadOnly Property HasPreviousSelection As Boolean
        Get
            Return _previousSelections.Count > 0
        End Get
    End Property
    ''' <summary>Returns the number of entities in the most recent previous selection set.</summary>
    Public ReadOnly Property PreviousSelectionCount As Integer
        Get
            ' Peek throws on an empty stack, so the guard is required.
            If _previousSelections.Count = 0 Then Return 0
            Return _previousSelections.Peek.Count
        End Get
    End Property

    ''' <summary>
    ''' Pops the most recent previous selection and makes it the active selection.
    ''' AutoSnapshot is suppressed to prevent nesting.
    ''' </summary>
    Public Function RestorePreviousSelection() As Integer
        If _previousSelections.Count = 0 Then Return 0
        Dim oldAutoSnapshot As Boolean = AutoSnapshot
        ' Handlers of SelectionChanged run inside this Try. Any selection call they make will not
        ' push the set that is being restored back onto the stack.
        AutoSnapshot = False
        Try
            ' The current selection is not stashed before it is replaced, so a restore cannot
            ' itself be undone.
            Dim snapshot As List(Of Entity) = _previousSelections.Pop()
            _selected.Clear()

            ' Entities that fail the validator are dropped. The result can therefore be smaller
            ' than the stashed set, even 0, and the stack entry is still used up.
            If EntityValidator IsNot Nothing Then
                For Each ent In snapshot
                    If ent IsNot Nothing AndAlso EntityValidator(ent) Then
                        _selected.Add(ent)
                    End If
                Next
            Else
                For Each ent In snapshot
                    If ent IsNot Nothing Then
                        _selected.Add(ent)
                    End If
                Next
            End If

            RaiseEvent SelectionChanged(Me, EventArgs.Empty)
            Return _selected.Count
        Finally
            AutoSnapshot = oldAutoSnapshot
        End Try
    End Function

    ''' <summary>
    ''' Removes entities from the current selection that no longer pass the validator
    ''' or the layer manager's pick-ability test, leaving valid ones selected.
    ''' </summary>
    Public Function ValidateSelection(Optional layerManager As LayerManager = Nothing) As Integer
        If _selected.Count = 0 Then Return 0
        Dim removed As Integer = 0
        ' Walks backwards so RemoveAt does not shift the indices that are still to be visited.
        For i = _selected.Count - 1 To 0 Step -1
            Dim ent = _selected(i)
            Dim valid As Boolean = ent IsNot Nothing
            If valid AndAlso EntityValidator IsNot Nothing Then valid = EntityValidator(ent)
            If valid AndAlso layerManager IsNot Nothing Then valid = layerManager.CanSelectEntity(ent)
            If Not valid Then
                _selected.RemoveAt(i)
                removed += 1
            End If
        Next
        If removed > 0 Then RaiseEvent SelectionChanged(Me, EventArgs.Empty)
        Return removed
    End Function

    Public Sub ApplyClickSelection(ent As Entity, ctrl As Boolean, shift As Boolean)
        If ent Is Nothing Then Exit Sub
        ' The snapshot is taken before the branch. A Shift+click on an entity that is not selected
        ' still adds a history entry without changing the selection.
        PushSelectionSnapshot()
        If shift Then
            ' Shift+click removes the entity from the selection (if present).
            If _selected.Contains(ent) Then
                _selected.Remove(ent)
                RaiseEvent SelectionChanged(Me, EventArgs.Empty)
            End If
        ElseIf ctrl Then
            ' Ctrl+click toggles membership.
            If _selected.Contains(ent) Then
                _selected.Remove(ent)
            Else
                _selected.Add(ent)
            End If
            RaiseEvent SelectionChanged(Me, EventArgs.Empty)
        Else
            ' Plain click replaces the selection with the hit entity.
            _selected.Clear()
            _selected.Add(ent)
            RaiseEvent SelectionChanged(Me, EventArgs.Empty)
        End If
    End Sub

    Public Sub ApplyWindowSelection(entities As IEnumerable(Of Entity), ctrl As Boolean, shift As Boolean)
        If entities Is Nothing Then Exit Sub
        PushSelectionSnapshot()
        ' Non-null entities from the hit filter, extracted once so all branches share it.
        Dim inWindow As List(Of Entity) = (From e In entities Where e IsNot Nothing).ToList
        If shift Then
            ' Shift-drag removes the hit entities from the existing selection.
            For Each ent In inWindow
                _selected.Remove(ent)
            Next
        ElseIf ctrl Then
            ' Ctrl-drag adds the hit entities without clearing the existing selection.
            For Each ent In inWindow
                If Not _selected.Contains(ent) Then _selected.Add(ent)
            Next
        Else
            ' Plain drag replaces the selection entirely with the hit entities.
            _selected.Clear()
            ' Unlike the Ctrl branch, this does not remove duplicates, so an entity repeated in
            ' the input stays repeated in the selection.
            _selected.AddRange(inWindow)
        End If
        ' Raised even when the window hit nothing or changed nothing.
        RaiseEvent SelectionChanged(Me, EventArgs.Empty)
    End Sub

    Public Sub AddEntity(ent As Entity, Optional toggle As Boolean = False)
        If ent Is Nothing Then Exit Sub
        PushSelectionSnapshot()
        If toggle Then
            If _selected.Contains(ent) Then
                _selected.Remove(ent)
            Else
                _selected.Add(ent)
            End If
        Else
            _selected.Clear()
            _selected.Add(ent)
        End If
        RaiseEvent SelectionChanged(Me, EventArgs.Empty)
    End Sub

    Public Sub SetEntities(entities As IEnumerable(Of Entity), Optional append As Boolean = False)
        If entities Is Nothing Then Exit Sub
        PushSelectionSnapshot()
        If Not append Then _selected.Clear()
        For Each ent In entities
            If ent IsNot Nothing AndAlso Not _selected.Contains(ent) Then _selected.Add(ent)
        Next
        RaiseEvent SelectionChanged(Me, EventArgs.Empty)
    End Sub

    Public Sub Clear()
        ' The method also continues when only a drag is active, so it cancels an in-progress
        ' window with nothing selected.
        If _selected.Count = 0 AndAlso Not IsWindowSelecting Then
            Exit Sub
        End If
        PushSelectionSnapshot()
        _selected.Clear()
        ResetWindow()
        RaiseEvent SelectionChanged(Me, EventArgs.Empty)
    End Sub


    Public Sub Remove(ent As Entity)
        If ent Is Nothing Then Exit Sub
        ' No snapshot is taken here. List.Remove returns False when the entity is absent, and then
        ' no event is raised.
        If _selected.Remove(ent) Then RaiseEvent SelectionChanged(Me, EventArgs.Empty)
    End Sub


    Public Function Contains(ent As Entity) As Boolean
        If ent Is Nothing Then Return False
        Return _selected.Contains(ent)
    End Function

    ''' <summary>Inverts the selection: entities currently selected become deselected, and all other entities that pass the filters become selected.</summary>
    Public Sub InvertSelection(allEntities As IEnumerable(Of Entity), layerManager As LayerManager)
        If allEntities Is Nothing Then Exit Sub
        PushSelectionSnapshot()
        ' A HashSet keeps each membership test constant-time while looping over every entity.
        Dim currentSelection As New HashSet(Of Entity)(_selected)
        _selected.Clear()
        ' Previously selected entities that are missing from allEntities end up deselected, not
        ' kept.
        For Each ent In allEntities
            If ent Is Nothing Then Continue For
            If layerManager IsNot Nothing AndAlso Not layerManager.CanSelectEntity(ent) Then Continue For
            If Not currentSelection.Contains(ent) Then _selected.Add(ent)
        Next
        RaiseEvent SelectionChanged(Me, EventArgs.Empty)
    End Sub

    ''' <summary>Selects all entities from allEntities that match the given property/value criteria, filtered by the layer manager.</summary>
    Public Function QuickSelect(allEntities As IEnumerable(Of Entity), propertyName As String, value As String, Optional applyTo As String = "all", Optional layerManager As LayerManager = Nothing) As Integer
        If allEntities Is Nothing OrElse String.IsNullOrEmpty(propertyName) Then Return 0
        PushSelectionSnapshot()
        Dim candidates As IEnumerable(Of Entity)
        ' "current" with nothing selected falls back to searching all entities.
        If applyTo = "current" AndAlso _selected.Count > 0 Then
            candidates = _selected.ToList
        Else
            candidates = allEntities
        End If
        Dim results As New List(Of Entity)
        For Each ent In candidates
            If ent Is Nothing Then Continue For
            If layerManager IsNot Nothing AndAlso Not layerManager.CanSelectEntity(ent) Then Continue For
            If SelectionManager.EntityMatchesProperty(ent, propertyName, value) Then results.Add(ent)
        Next
        ' The selection is replaced even when nothing matched, which leaves it empty.
        _selected.Clear()
        _selected.AddRange(results)
        RaiseEvent SelectionChanged(Me, EventArgs.Empty)
        Return results.Count
    End Function

    ''' <summary>
    ''' Checks whether an entity matches a given property/type/layer criteria for QuickSelect.
    ''' </summary>
    Public Shared Function EntityMatchesProperty(ent As Entity, propertyName As String, value As String) As Boolean
        If ent Is Nothing Then Return False
        If String.IsNullOrEmpty(propertyName) Then Return False
        If String.IsNullOrEmpty(value) Then Return False
        ' Property names are matched case-insensitively. Unknown names match nothing.
        Select Case propertyName.ToLower
            Case "layer"
                Return String.Equals(ent.Layer, value, StringComparison.OrdinalIgnoreCase)
            Case "color"
                Return String.Equals(ent.Color, value, StringComparison.OrdinalIgnoreCase)
            Case "linetype"
                Return String.Equals(ent.LineType, value, StringComparison.OrdinalIgnoreCase)
            Case "lineweight"
                Dim numericValue As Single
                ' The invariant culture is tried first so "0.25" parses everywhere. The current
                ' culture is the fallback.
                If Single.TryParse(value, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, numericValue) OrElse Single.TryParse(value, numericValue) Then
                    ' The tolerance absorbs Single rounding. A value of 0.25 matches 0.2505 but
                    ' not 0.252.
                    Return Math.Abs(ent.LineWeight - numericValue) < 0.001F
                End If
                Return False
            Case "blockname"
                If TypeOf ent Is BlockReference Then
                    Return String.Equals(DirectCast(ent, BlockReference).BlockName, value, StringComparison.OrdinalIgnoreCase)
                End If
                Return False
            Case "justification"
                If TypeOf ent Is MultilineEntity Then
                    Return String.Equals(DirectCast(ent, MultilineEntity).Justification, value, StringComparison.OrdinalIgnoreCase)
                End If
                Return False
            Case "pattern", "hatchpattern"
                If TypeOf ent Is HatchEntity Then
                    Return String.Equals(DirectCast(ent, HatchEntity).HatchPattern, value, StringComparison.OrdinalIgnoreCase)
                End If
                Return False
            Case "type", "entitytype"
                Dim entType As String = ent.GetType.Name
                ' The "Entity" suffix lets "Hatch" match the HatchEntity type name.
                Return String.Equals(entType, value, StringComparison.OrdinalIgnoreCase) OrElse
                       String.Equals(entType, value & "Entity", StringComparison.OrdinalIgnoreCase)
            Case Else
                Return False
        End Select
    End Function

    Public Sub StartWindow(worldPoint As PointF, Optional initialMode As String = "Crossing")
        WindowStart = worldPoint
        WindowEnd = worldPoint
        IsWindowSelecting = True
        ' Any mode other than exactly "Window" (case-sensitive) becomes "Crossing".
        WindowMode = If(initialMode = "Window", "Window", "Crossing")
    End Sub
    Public Sub UpdateWindow(worldPoint As PointF)
        ' Ignored unless StartWindow has begun a drag.
        If Not IsWindowSelecting Then Exit Sub
        WindowEnd = worldPoint
    End Sub
    ''' <summary>Resets the selection window.</summary>
    Public Sub ResetWindow()
        WindowStart = PointF.Empty
        WindowEnd = PointF.Empty
        IsWindowSelecting = False
        WindowMode = "Crossing"
    End Sub
    ''' <summary>Returns the window selection rectangle in world coordinates.</summary>
    Public Function GetWindowRect() As RectangleF
        ' The rectangle is normalised so it is valid in any drag direction. A start of (10,5) and
        ' an end of (4,8) give X=4, Y=5, W=6, H=3.
        Dim windowX As Single = Math.Min(WindowStart.X, WindowEnd.X)
        Dim windowY As Single = Math.Min(WindowStart.Y, WindowEnd.Y)
        Dim windowW As Single = Math.Abs(WindowEnd.X - WindowStart.X)
        Dim windowH As Single = Math.Abs(WindowEnd.Y - WindowStart.Y)
        Dim selectionWindow As New RectangleF(windowX, windowY, windowW, windowH)
        Return selectionWindow
    End Function


    ''' <summary>Returns a copy of the current selection.</summary>
    Public Function Snapshot() As List(Of Entity)
        ' The returned list is independent of later selection changes.
        Return New List(Of Entity)(_selected)
    End Function

End Class
