' Shows a floating panel with X, Y, length and angle values for a drawing command, and accepts
' typed values in those boxes. The host calls UpdateCoordinates or the Set methods as the cursor
' moves. Pressing Enter in a box locks that field, so later updates leave its text alone and its
' background turns LightCoral. Length and angle come from the cursor's world position and a
' reference point converted through the parent form's ScreenToWorld, so SetParentForm must be
' called before those two fields update. SetCommandType chooses which boxes are editable and
' clears all locks, and a separate pin button holds the window's screen position against
' SetPosition.
Imports System.ComponentModel
Imports System.Drawing
Imports System.Windows.Forms

Public Class DynamicInputForm
    Inherits Form

    ' Komut durumu takibi için yeni değişkenler
    Public IsXLocked As Boolean = False
    Public IsYLocked As Boolean = False
    Public IsLengthLocked As Boolean = False
    Public IsAngleLocked As Boolean = False

    ' Mevcut komut tipini saklamak için
    Public currentCommandType As String = ""

    ' === KONUM SABİTLEME ALANLARI ===
    Private _positionLocked As Boolean = False
    Private _lockedLocation As Point = Point.Empty
    Private _dragging As Boolean = False
    Private _dragOffset As Point
    ' ================================

    ' === DIŞARIDAN ERİŞİM İÇİN GÜVENLİ PROPERTY ===
    Private parentForm As Form1

    Public Sub SetParentForm(form As Form1)
        parentForm = form
    End Sub

    ''' <summary>
    ''' PointF is a structure, so comparing it with Nothing tests it against (0,0). A reference
    ''' point exactly at the screen origin is therefore treated as no reference.
    ''' </summary>
    Public Sub UpdateCoordinates(worldX As Single, worldY As Single, Optional referenceScreenPoint As PointF = Nothing)
        ' Normal koordinat güncelleme
        If Not IsXLocked AndAlso TxtKoorX IsNot Nothing Then TxtKoorX.Text = worldX.ToString("F2")
        If Not IsYLocked AndAlso TxtKoorY IsNot Nothing Then TxtKoorY.Text = worldY.ToString("F2")

        ' Uzunluk ve açıyı hesapla (eğer referans nokta varsa)
        If referenceScreenPoint <> Nothing AndAlso parentForm IsNot Nothing Then
            UpdateLengthAndAngle(worldX, worldY, referenceScreenPoint)
        End If
    End Sub

    ''' <summary>
    ''' The text uses two decimals in the current culture: 5 becomes "5.00", or "5,00" where the
    ''' comma is the decimal separator.
    ''' </summary>
    Public Sub SetLength(length As Single)
        If txtL Is Nothing Then Return

        ' Eğer uzunluk kilitlendiyse, güncelleme yapma
        If IsLengthLocked Then Return

        ' Noktalı gösterim için (nokta kullanıyorsanız)
        txtL.Text = length.ToString("F2")
    End Sub

    ' Açı TextBox'ını güncelleyen metot
    Public Sub SetAngle(angle As Single)
        ' Unlike the other fields, the angle shows one decimal, so 53.1301 becomes "53.1".
        If txtAci Is Nothing Then Return

        ' Eğer açı kilitliyse, güncelleme yapma
        If IsAngleLocked Then Return

        ' Noktalı gösterim için
        txtAci.Text = angle.ToString("F1")
    End Sub

    Public Sub SetX(x As Single)
        If TxtKoorX Is Nothing Then Return

        ' Eğer x koordinatı kilitliyse, güncelleme yapma
        If IsXLocked Then Return

        TxtKoorX.Text = x.ToString("F2")
    End Sub

    Public Sub SetY(y As Single)
        If TxtKoorY Is Nothing Then Return

        ' Eğer y koordinatı kilitliyse, güncelleme yapma
        If IsYLocked Then Return

        TxtKoorY.Text = y.ToString("F2")
    End Sub

    ''' <summary>
    ''' These getters return the raw text, which may be anything the user typed and is not checked
    ''' as a number. The fallback strings are used only when the box does not exist.
    ''' </summary>
    Public ReadOnly Property XValue As String
        Get
            If TxtKoorX Is Nothing Then Return "0.00"
            Return TxtKoorX.Text
        End Get
    End Property

    Public ReadOnly Property YValue As String
        Get
            If TxtKoorY Is Nothing Then Return "0.00"
            Return TxtKoorY.Text
        End Get
    End Property

    Public ReadOnly Property LengthValue As String
        Get
            If txtL Is Nothing Then Return "0.00"
            Return txtL.Text
        End Get
    End Property

    Public ReadOnly Property AngleValue As String
        Get
            If txtAci Is Nothing Then Return "0.0"
            Return txtAci.Text
        End Get
    End Property

    Public Sub SetPosition(nearPoint As Point)
        ' A pinned window is not moved toward the cursor. It is pulled back only when its pinned
        ' top-left corner lies outside every screen's working area, and the corrected point
        ' becomes the new pinned location.
        If _positionLocked Then
            If Not IsVisibleOnScreen(_lockedLocation) Then
                _lockedLocation = ClampToScreen(_lockedLocation)
                Me.Location = _lockedLocation
            End If
            Return
        End If

        ' Normal (kilitsiz) yerleştirme
        Me.Location = New Point(nearPoint.X + 50, nearPoint.Y + 50)

        ' The form is first placed 50 pixels right of and below nearPoint, then pushed inside the
        ' working area of its screen. Example: nearPoint (1900,100), width 200, right edge 1920
        ' gives X 1950; 1950+200 passes 1920, so X becomes 1720. The left and top checks run last,
        ' so a form larger than the area ends up aligned to its left or top edge.
        Dim scr As Screen = Screen.FromControl(Me)
        Dim wa As Rectangle = scr.WorkingArea
        If Me.Location.X + Me.Width > wa.Right Then Me.Location = New Point(wa.Right - Me.Width, Me.Location.Y)
        If Me.Location.Y + Me.Height > wa.Bottom Then Me.Location = New Point(Me.Location.X, wa.Bottom - Me.Height)
        If Me.Location.X < wa.Left Then Me.Location = New Point(wa.Left, Me.Location.Y)
        If Me.Location.Y < wa.Top Then Me.Location = New Point(Me.Location.X, wa.Top)
    End Sub

    ' === PUBLIC KİLİDİ SIFIRLA (Ctrl+Z vb. için) ===
    Public ReadOnly Property IsPositionLocked As Boolean
        Get
            Return _positionLocked
        End Get
    End Property

    Public ReadOnly Property LockedLocation As Point
        Get
            Return _lockedLocation
        End Get
    End Property

    ''' <summary>
    ''' Screen.FromPoint returns the screen that contains loc, or the nearest screen when loc is off
    ''' all of them. Applying Min and then Max keeps the whole form inside; if the form is wider or
    ''' taller than the area, Max wins and the form is aligned left or top.
    ''' </summary>
    Private Function ClampToScreen(loc As Point) As Point
        Dim scr As Screen = Screen.FromPoint(loc)
        Dim wa As Rectangle = scr.WorkingArea
        Dim x As Integer = Math.Max(wa.Left, Math.Min(loc.X, wa.Right - Me.Width))
        Dim y As Integer = Math.Max(wa.Top, Math.Min(loc.Y, wa.Bottom - Me.Height))
        Return New Point(x, y)
    End Function

    ''' <summary>
    ''' Only the top-left corner is tested, so a form whose corner is on screen but whose body is
    ''' off screen still counts as visible.
    ''' </summary>
    Private Function IsVisibleOnScreen(pt As Point) As Boolean
        For Each s In Screen.AllScreens
            If s.WorkingArea.Contains(pt) Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' Has the same effect as unpinning with the button, but can be called from outside.
    ''' </summary>
    Public Sub ResetPositionLock()
        _positionLocked = False
        _lockedLocation = Point.Empty

        ' Buton görselini de sıfırla
        If BtnDynamicSabitleme IsNot Nothing Then
            BtnDynamicSabitleme.Text = "📌 Konumu Sabitle"
            BtnDynamicSabitleme.BackColor = Color.FromArgb(240, 240, 240)
            BtnDynamicSabitleme.ForeColor = Color.Black
        End If
    End Sub

    ''' <summary>
    ''' Pinning records the current Location, and later SetPosition calls keep the form there until
    ''' it is unpinned.
    ''' </summary>
    Private Sub BtnDynamicSabitleme_Click(sender As Object, e As EventArgs) Handles BtnDynamicSabitleme.Click
        If _positionLocked Then
            _positionLocked = False
            _lockedLocation = Point.Empty
            BtnDynamicSabitleme.Text = "📌 Konumu Sabitle"
            BtnDynamicSabitleme.BackColor = Color.FromArgb(240, 240, 240)
            BtnDynamicSabitleme.ForeColor = Color.Black
        Else
            _positionLocked = True
            _lockedLocation = Me.Location
            BtnDynamicSabitleme.Text = "🔒"
            BtnDynamicSabitleme.BackColor = Color.FromArgb(255, 200, 100)
            BtnDynamicSabitleme.ForeColor = Color.DarkRed
        End If
    End Sub

    Public Sub ClearAllLocks()
        IsXLocked = False
        IsYLocked = False
        IsLengthLocked = False
        IsAngleLocked = False
        ' The backgrounds follow the flags only when UpdateFieldColors runs, so they are repainted
        ' here.
        UpdateFieldColors()
    End Sub

    ''' <summary>
    ''' Length is the straight-line distance in world units, and the results go through SetLength
    ''' and SetAngle so locked fields are not overwritten. Example: current (13,14) and reference
    ''' (10,10) give dx 3, dy 4, length 5 and angle 53.13. Math.Sqrt returns a Double, which is
    ''' narrowed to Single.
    ''' </summary>
    Private Sub UpdateLengthAndAngle(currentWorldX As Single, currentWorldY As Single, referenceScreenPoint As PointF)
        ' Referans noktayı dünya koordinatlarına çevir
        Dim referenceWorld As PointF = parentForm.ScreenToWorld(referenceScreenPoint)

        ' Dikdörtgen üçgen: dx ve dy
        Dim dx As Single = currentWorldX - referenceWorld.X
        Dim dy As Single = currentWorldY - referenceWorld.Y

        ' Pisagor teoremi ile uzunluk
        Dim length As Single = Math.Sqrt(dx * dx + dy * dy)

        ' Açı hesaplama (0-360 derece)
        Dim angle As Single = CalculateAngle(dx, dy)

        ' Uzunluk ve açıyı güncelle
        SetLength(length)
        SetAngle(angle)
    End Sub

    ''' <summary>
    ''' Returns the angle from the positive X axis toward positive Y, in the range 0 to 360, and
    ''' returns 0 for zero displacement. Example: dx 0, dy -5 gives Atan2 of -90 degrees, which is
    ''' shifted to 270.
    ''' </summary>
    Private Function CalculateAngle(dx As Single, dy As Single) As Single
        If dx = 0 AndAlso dy = 0 Then Return 0.0F

        ' Atan2 ile açı hesapla (-π to π)
        Dim radians As Double = Math.Atan2(dy, dx)

        ' Radyan'den dereceye çevir
        Dim degrees As Double = radians * (180.0 / Math.PI)

        ' 0-360 aralığına getir
        If degrees < 0 Then
            degrees += 360.0
        End If

        Return CSng(degrees)
    End Function

    Private Sub ApplyCommandSpecificSettings(commandType As String)
        ' Önce her şey yerli yerinde mi kontrol et
        If TxtKoorX Is Nothing OrElse TxtKoorY Is Nothing OrElse txtL Is Nothing OrElse txtAci Is Nothing Then Exit Sub

        ' Komut tipi kontrolüyle
        Select Case commandType
            Case "circle"
                ' Sadece L aktif
                TxtKoorX.Enabled = False
                TxtKoorY.Enabled = False
                txtL.Enabled = True
                txtAci.Enabled = False

            Case "rectangle"
                ' ============== DİKDÖRTGEN =================
                ' Sadece L aktif
                TxtKoorX.Enabled = False
                TxtKoorY.Enabled = False
                txtL.Enabled = True
                txtAci.Enabled = False

            Case "text", "point"
                ' Sadece X ve Y aktif
                TxtKoorX.Enabled = True
                TxtKoorY.Enabled = True
                txtL.Enabled = False
                txtAci.Enabled = False

            Case Else
                ' Varsayılan: Her şey aktif
                TxtKoorX.Enabled = True
                TxtKoorY.Enabled = True
                txtL.Enabled = True
                txtAci.Enabled = True
        End Select

    End Sub

    ''' <summary>
    ''' Reads only the lock flags, never the text. It runs after every text change and every lock
    ''' change.
    ''' </summary>
    Private Sub UpdateFieldColors()
        If TxtKoorX Is Nothing OrElse TxtKoorY Is Nothing OrElse txtL Is Nothing OrElse txtAci Is Nothing Then Return

        Try
            ' Her TextBox'ı güvenli şekilde güncelle
            TxtKoorX.BackColor = If(IsXLocked, Color.LightCoral, Color.White)
            TxtKoorY.BackColor = If(IsYLocked, Color.LightCoral, Color.White)
            txtL.BackColor = If(IsLengthLocked, Color.LightCoral, Color.White)
            txtAci.BackColor = If(IsAngleLocked, Color.LightCoral, Color.White)
        Catch ex As NullReferenceException
            ' Hata durumunda sessizce devam et
        End Try
    End Sub

    Private Sub TextBox_KeyDown(sender As Object, e As KeyEventArgs) Handles TxtKoorX.KeyDown, TxtKoorY.KeyDown, txtL.KeyDown, txtAci.KeyDown
        ' Enter toggles the lock of the box that raised the key and marks the key handled. Escape
        ' drops every lock and hides the panel instead of closing it.
        If e.KeyCode = Keys.Enter Then
            ToggleLockForTextBox(TryCast(sender, TextBox))
            e.Handled = True
        ElseIf e.KeyCode = Keys.Escape Then
            ClearAllLocks()
            Me.Hide()
        End If
    End Sub

    Private Sub TextBox_TextChanged(sender As Object, e As EventArgs) Handles TxtKoorX.TextChanged, TxtKoorY.TextChanged, txtL.TextChanged, txtAci.TextChanged
        UpdateFieldColors()
    End Sub

    ''' <summary>
    ''' A sender that is none of the four boxes, or Nothing from a failed cast, changes no flag but
    ''' still refreshes the colors.
    ''' </summary>
    Private Sub ToggleLockForTextBox(textBox As TextBox)
        If textBox Is TxtKoorX Then
            IsXLocked = Not IsXLocked
        ElseIf textBox Is TxtKoorY Then
            IsYLocked = Not IsYLocked
        ElseIf textBox Is txtL Then
            IsLengthLocked = Not IsLengthLocked
        ElseIf textBox Is txtAci Then
            IsAngleLocked = Not IsAngleLocked
        End If

        UpdateFieldColors()
    End Sub

    Private Sub DynamicInputForm_FormClosing(sender As Object, e As FormClosingEventArgs) Handles MyBase.FormClosing
        ' Only a close by the user is turned into a hide, which keeps the instance reusable. Other
        ' close reasons, such as the application exiting, go ahead normally.
        If e.CloseReason = CloseReason.UserClosing Then
            e.Cancel = True  ' Kullanıcının kapatmasını engelle
            Me.Hide()
            ClearAllLocks()
        End If
    End Sub

    ' Form komut tipini ayarlamak için metot
    Public Sub SetCommandType(commandType As String)
        ' ToLower throws NullReferenceException when commandType is Nothing. Settings are applied,
        ' locks are cleared, and settings are applied again if the handle exists; before the
        ' handle exists, the Load handler applies them.
        currentCommandType = commandType.ToLower()
        ' Tüm form görselliğini ayarla
        ApplyCommandSpecificSettings(commandType.ToLower())
        ClearAllLocks()

        If Me.IsHandleCreated Then
            ApplyCommandSpecificSettings(currentCommandType)
        End If
    End Sub

    ' Form ilk açıldığında komut ayarlarını uygula
    Private Sub DynamicInputForm_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        If Not String.IsNullOrEmpty(currentCommandType) Then
            ApplyCommandSpecificSettings(currentCommandType)
        End If
    End Sub

    ''' <summary>
    ''' The panel appears without taking focus from the window that was active.
    ''' </summary>
    Protected Overrides ReadOnly Property ShowWithoutActivation() As Boolean
        Get
            Return True  ' Formu öne getir ama aktif etme
        End Get
    End Property

    ' Formun CreateParams'ını değiştirerek tamamen aktif olmayan bir pencere yap
    Protected Overrides ReadOnly Property CreateParams As CreateParams
        Get
            Dim cp As CreateParams = MyBase.CreateParams
            ' CreateParams is read when the window handle is created, so this style holds from the
            ' window's creation on.
            cp.ExStyle = cp.ExStyle Or &H80  ' WS_EX_TOOLWINDOW (görev çubuğunda gösterme)
            Return cp
        End Get
    End Property

End Class
