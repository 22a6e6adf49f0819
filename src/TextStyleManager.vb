''' <summary>
''' Holds one lazily created shared collection of text styles and tracks the active one. The
''' constructor loads five default styles, with the first one read-only and active. Lookups ignore
''' case, and AddStyle and UpdateStyle reject names that clash under that rule. RemoveStyle and
''' UpdateStyle refuse read-only styles, and removing the active style moves ActiveStyle back to the
''' first style.
''' </summary>
Public Class TextStyleManager
    Private Shared _instance As TextStyleManager
    Public Shared ReadOnly Property Instance As TextStyleManager
        Get
            ' The first access creates the instance and loads the defaults. Every later access
            ' returns that same object.
            If _instance Is Nothing Then
                _instance = New TextStyleManager()
            End If
            Return _instance
        End Get
    End Property

    Public Property Styles As New List(Of TextStyle)

    Public Property ActiveStyle As TextStyle

    Private Sub New()
        LoadDefaults()
    End Sub

    Private Sub LoadDefaults()
        Styles.Clear()

        ' Standart stil (silinemez)
        Styles.Add(New TextStyle("Standart", "Arial", 12, Drawing.FontStyle.Regular, 0.25) With {.IsReadOnly = True})

        ' Örnek stiller
        Styles.Add(New TextStyle("Başlık", "Arial", 18, Drawing.FontStyle.Bold, 0.5))
        Styles.Add(New TextStyle("Alt Başlık", "Arial", 14, Drawing.FontStyle.Bold, 0.3))
        Styles.Add(New TextStyle("Not", "Arial", 9, Drawing.FontStyle.Italic, 0.15))
        Styles.Add(New TextStyle("Ölçü", "Arial", 10, Drawing.FontStyle.Regular, 0.2))

        ' Styles(0) is the read-only "Standart" style. RemoveStyle refuses to delete it and uses
        ' index 0 as its fallback.
        ActiveStyle = Styles(0)
    End Sub

    Public Function GetStyleByName(name As String) As TextStyle
        ' This returns the first match ignoring case, or Nothing. A Nothing name matches no style.
        Return Styles.FirstOrDefault(Function(s) s.Name.Equals(name, StringComparison.OrdinalIgnoreCase))
    End Function

    Public Function AddStyle(style As TextStyle) As Boolean
        ' Null or blank names and case-insensitive duplicates are rejected, so "not" fails while
        ' "Not" exists. The object is stored as given, not copied.
        If style Is Nothing OrElse String.IsNullOrWhiteSpace(style.Name) Then Return False
        If GetStyleByName(style.Name) IsNot Nothing Then Return False
        Styles.Add(style)
        Return True
    End Function

    Public Function RemoveStyle(name As String) As Boolean
        Dim s = GetStyleByName(name)
        If s Is Nothing OrElse s.IsReadOnly Then Return False
        ' ActiveStyle is reset before removal so it never refers to a style that is no longer in
        ' the list.
        If ActiveStyle Is s Then ActiveStyle = Styles(0)
        Styles.Remove(s)
        Return True
    End Function

    Public Function UpdateStyle(originalName As String, updated As TextStyle) As Boolean
        Dim s = GetStyleByName(originalName)
        If s Is Nothing OrElse s.IsReadOnly Then Return False
        ' The clash check runs only when the name changes beyond letter case, so renaming "Not" to
        ' "NOT" is allowed. IsReadOnly is not copied, so an update cannot make a style read-only.
        If Not s.Name.Equals(updated.Name, StringComparison.OrdinalIgnoreCase) Then
            If GetStyleByName(updated.Name) IsNot Nothing Then Return False
        End If

        s.Name = updated.Name
        s.FontFamily = updated.FontFamily
        s.FontSize = updated.FontSize
        s.FontStyle = updated.FontStyle
        s.TextHeight = updated.TextHeight
        s.Alignment = updated.Alignment
        Return True
    End Function

End Class
