' ==========================================================
' ApplicationContext - Global application context
' Purpose: Centralized access to the current form instance
' Usage: Access ApplicationContext.CurrentForm from anywhere in the app
' ==========================================================
Public Class ApplicationContext
    ' Static property to store reference to current form
    Public Shared Property CurrentForm As Form1

    ' Global coordinate transformation helper - delegates to Form1
    Public Shared Function WorldToScreen(worldPoint As PointF) As PointF
        ' Without a registered form the point comes back unchanged, so callers get an identity
        ' transform instead of a null reference error.
        If CurrentForm IsNot Nothing Then
            Return CurrentForm.WorldToScreen(worldPoint)
        End If
        Return worldPoint
    End Function

    Public Shared Function ScreenToWorld(screenPoint As PointF) As PointF
        ' Same fallback: with no form, screen and world coordinates are treated as equal.
        If CurrentForm IsNot Nothing Then
            Return CurrentForm.ScreenToWorld(screenPoint)
        End If
        Return screenPoint
    End Function
End Class
