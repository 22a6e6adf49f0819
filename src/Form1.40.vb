' Declares the form's drawing-unit and edit-mode enumerations, plus a private structure that pairs
' a single-precision scale with a world center point.
Imports System.Drawing.Drawing2D

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    Enum DrawingUnits
        Millimeters
        Centimeters
        Meters
        Inches
        Feet
    End Enum

    Enum EditMode
        None
        DimTextMove
    End Enum

    Private Structure ViewportState
        Public Scale As Single
        Public WorldCenter As PointF
    End Structure

End Class
