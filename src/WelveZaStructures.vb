' Gives property editing a fixed dropdown of the current form's layer names, falling back to "0"
' when none can be read, and defines a plain record of per-layer display settings.
Imports System.ComponentModel
Imports System.ComponentModel.Design
Imports System.Drawing

#Region "01.Layers"
''' <summary>
''' Autocomplete içerir
''' </summary>
Public Class LayerNameConverter
    Inherits StringConverter

    Public Overrides Function GetStandardValuesSupported(context As ITypeDescriptorContext) As Boolean
        Return True ' Seçim listesi göster
    End Function
    Public Overrides Function GetStandardValuesExclusive(context As ITypeDescriptorContext) As Boolean
        Return True ' Sadece listedeki değerler girilebilir
    End Function
    ''' <summary>
    ''' Collects names from the current form's layer manager. Any exception while reading is
    ''' swallowed, so the names gathered before it are kept.
    ''' </summary>
    Public Overrides Function GetStandardValues(context As ITypeDescriptorContext) As StandardValuesCollection
        Dim katmanlar As New List(Of String)
        Try
            Dim form1 As Form1 = Entity.CurrentForm
            Dim layerManager As LayerManager = form1?.LayerManagerRef
            If form1 IsNot Nothing AndAlso layerManager IsNot Nothing Then
                For Each k As Layer In form1.LayerManagerRef.TumKatmanlar
                    ' Null entries are skipped, so only real layer names reach the list.
                    If k IsNot Nothing Then
                        katmanlar.Add(k.Name)
                    End If
                Next
            End If
        Catch
        End Try
        ' With no open form or no layers, the list holds just "0", so the exclusive dropdown is
        ' never empty.
        If katmanlar.Count = 0 Then
            katmanlar.Add("0")
        End If
        Return New StandardValuesCollection(katmanlar)
    End Function
End Class

Public Class LayerProperties
    Property Name As String
    Property Color As Color
    Property LineType As String
    Property LineWeight As Single
    ''' <summary>
    ''' A new layer starts visible, unfrozen and unlocked.
    ''' </summary>
    Property Visible As Boolean = True
    Property Frozen As Boolean = False
    Property Locked As Boolean = False
End Class
#End Region
