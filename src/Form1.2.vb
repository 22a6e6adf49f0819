' Holds small pieces of Form1 state: a licence-expiry check, unit and licence email properties, a
' generator of unique hexadecimal DXF handles, and accessors for version text, the active form,
' lineweight display, selection count and a clamped zoom speed. The handle generator shares
' _dxfHandleCounter and _dxfUsedHandles, so any handle already in that set is skipped.
Imports System.Collections.Concurrent
Imports System.ComponentModel
Imports System.Drawing.Drawing2D
Imports System.Net.Http
Imports System.Security.Cryptography
Imports System.Text.Json
Imports System.Windows.Forms.DataVisualization.Charting

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    Private Function IsSktExpired() As Boolean
        ' The comparison is strict, so at exactly SonKullanmaTarihi the licence still counts as
        ' valid.
        Return DateTime.Now > SonKullanmaTarihi
    End Function

    ' ────────────────────────────────────────────────────────────────
    ' BÖLÜM 1: ÖLÇÜ SİSTEMİ (METRİK, İNÇ, FEET)
    ' ────────────────────────────────────────────────────────────────

    Private _CurrentUnit As DrawingUnits

    ''' <summary>
    ''' Hidden stops the designer from writing this runtime value into generated form code.
    ''' </summary>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property CurrentUnit As DrawingUnits
        Get

            Return _CurrentUnit
        End Get
        Set(value As DrawingUnits)
            _CurrentUnit = value
        End Set
    End Property

    ' ── DXF Handle Sayacı ──────────────────────────────────────────
    Private Function GetNextHandle() As String
        ' The counter is raised before formatting, so a counter of 9 yields "A". The loop keeps
        ' going until it finds a string not in the used set, then records it so no handle is
        ' issued twice.
        Do
            _dxfHandleCounter += 1
            Dim h As String = _dxfHandleCounter.ToString("X")
            If Not _dxfUsedHandles.Contains(h) Then
                _dxfUsedHandles.Add(h)
                Return h
            End If
        Loop
    End Function

    Private _LisansEposta As String

    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property LisansEposta As String
        Get
            Return _LisansEposta
        End Get
        Set(value As String)
            _LisansEposta = value
        End Set
    End Property

    Private WithEvents LayerComboBox As LayerComboBoxControl

    Public Shared ReadOnly Property YAZILIMSURUMU() As String
        Get
            YAZILIMSURUMU = "Ver. " & Application.ProductVersion
        End Get
    End Property
    ''' Returns the currently active Form1 instance.
    Public Shared ReadOnly Property CurrentForm() As Form1
        Get
            Return Entity.CurrentForm
        End Get
    End Property

    Public ReadOnly Property LwtDisplayEnabled() As Boolean
        Get
            Return _lwtDisplayEnabled
        End Get
    End Property

    Public ReadOnly Property SelectedCount() As Integer
        Get
            ' Gives 0 instead of failing when no selection list exists.
            Return If(SelectedEntities IsNot Nothing, SelectedEntities.Count, 0)
        End Get
    End Property

    Public Property ZoomHizi() As Single
        Get
            Return _zoomHizi
        End Get
        Set(ByVal value As Single)
            ' Clamps to 1.05–2.5, so 3 becomes 2.5 and 1 becomes 1.05.
            _zoomHizi = Math.Max(1.05F, Math.Min(2.5F, value))
        End Set
    End Property

End Class
