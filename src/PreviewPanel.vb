''' <summary>
''' Panel that runs its own OnPaint at once on a Graphics it creates itself.
''' </summary>
Public Class PreviewPanel
    Inherits Panel

    Public Sub New()
    End Sub

    Public Sub ForceRepaint()
        ' Manually trigger a repaint
        Dim e As New PaintEventArgs(Me.CreateGraphics(), Me.ClientRectangle)
        Try
            Me.OnPaint(e)
        Finally
            ' Dispose the CreateGraphics object even if OnPaint throws.
            e.Graphics.Dispose()
        End Try
    End Sub
End Class
