' Handles double-clicks on the drawing canvas and the two pan commands. A middle double-click
' clears any selection window and zooms to extents. A left double-click on a text entity opens it
' for editing and makes it the only selection.
Imports System.Drawing.Drawing2D
Imports System.Drawing.Text
Imports Newtonsoft.Json
Imports System.Configuration.Internal
Imports System.Runtime.CompilerServices

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ' Global flags for panning

    Private Sub PanelCanvas_MouseDoubleClick(sender As Object, e As MouseEventArgs) Handles PanelCanvas.MouseDoubleClick
        ' Double-clicks are ignored while a command runs or while drawing, editing or
        ' grip-dragging, so they cannot interrupt those states.
        If Not String.IsNullOrEmpty(CurrentCommand) Then Return
        If IsDrawing OrElse IsEditing OrElse isGripDragging Then Return

        If e.Button = MouseButtons.Middle Then
            IsWindowSelecting = False
            SelectionWindowStart = PointF.Empty
            SelectionWindowEnd = PointF.Empty
            ZoomExtents()
        ElseIf e.Button = MouseButtons.Left Then
            ' Drops a half-started selection window left by the double-click's first click.
            If IsWindowSelecting Then
                IsWindowSelecting = False
                SelectionWindowStart = PointF.Empty
                SelectionWindowEnd = PointF.Empty
            End If

            Dim worldPoint As PointF = ScreenToWorld(New PointF(CSng(e.X), CSng(e.Y)))
            Dim clickedEntity As Entity = SelectEntityAtPoint(worldPoint)
            If TypeOf clickedEntity Is TextEntity Then
                Dim textEntity As TextEntity = DirectCast(clickedEntity, TextEntity)
                EditTextEntity(textEntity)
                ' Selection is replaced rather than extended, after the edit call returns.
                SelectedEntities.Clear()
                SelectedEntities.Add(clickedEntity)
                OnSelectionChanged()
                PanelCanvas.Invalidate()
            End If
        End If
    End Sub

    Private Sub PanButton_Click(sender As Object, e As EventArgs) Handles PanButton.Click
        isPanning = True
        ' The `/` operator gives a Double, hence CSng; a canvas 801 pixels wide anchors at x =
        ' 400.5.
        panStartPoint = New PointF(CSng(PanelCanvas.Width / 2), CSng(PanelCanvas.Height / 2))
        PanelCanvas.Cursor = Cursors.Hand
    End Sub

    ''' <summary>
    ''' Same as the pan button.
    ''' </summary>
    Private Sub PanToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles PanToolStripMenuItem.Click
        isPanning = True
        panStartPoint = New PointF(CSng(PanelCanvas.Width / 2), CSng(PanelCanvas.Height / 2))
        PanelCanvas.Cursor = Cursors.Hand
    End Sub
End Class
