Partial Class LayerItemControl
    Inherits UserControl

    Private WithEvents lblName As Label
    Private WithEvents btnColor As Button
    Private WithEvents picEye As PictureBox
    Private WithEvents picLock As PictureBox

    ''' <summary>
    ''' Bileşenleri oluştur
    ''' </summary>
    Private Sub InitializeComponent()
        Me.Size = New Size(280, 25)
        Me.BackColor = Color.White
        Me.BorderStyle = BorderStyle.None
        Me.Cursor = Cursors.Hand
        Me.TabStop = False

        ' Göz ikonu (Görünürlük)
        picEye = New PictureBox With {
            .Location = New Point(5, 3),
            .Size = New Size(18, 18),
            .SizeMode = PictureBoxSizeMode.CenterImage,
            .Cursor = Cursors.Hand,
            .BackColor = Color.Transparent,
            .TabStop = False
        }
        AddHandler picEye.Paint, AddressOf picEye_Paint
        AddHandler picEye.Click, AddressOf picEye_Click

        ' Kilit ikonu
        picLock = New PictureBox With {
            .Location = New Point(28, 3),
            .Size = New Size(18, 18),
            .SizeMode = PictureBoxSizeMode.CenterImage,
            .Cursor = Cursors.Hand,
            .BackColor = Color.Transparent,
            .TabStop = False
        }
        AddHandler picLock.Paint, AddressOf picLock_Paint
        AddHandler picLock.Click, AddressOf picLock_Click

        ' Katman adı
        lblName = New Label With {
            .Location = New Point(52, 3),
            .Size = New Size(150, 19),
            .Text = _layer.Name,
            .TextAlign = ContentAlignment.MiddleLeft,
            .Cursor = Cursors.Hand,
            .TabStop = False
        }

        ' Renk butonu
        btnColor = New Button With {
            .Location = New Point(220, 3),
            .Size = New Size(40, 19),
            .BackColor = _layer.Color,
            .FlatStyle = FlatStyle.Flat,
            .Cursor = Cursors.Hand,
            .TabStop = False
        }
        btnColor.FlatAppearance.BorderColor = Color.Gray

        ' Kontrolleri ekle
        Me.Controls.AddRange({picEye, picLock, lblName, btnColor})

        ' Row click handlers
        AddHandler lblName.Click, Sub() RaiseEvent LayerSelected(Me, EventArgs.Empty)
        AddHandler Me.Click, Sub() RaiseEvent LayerSelected(Me, EventArgs.Empty)
        AddHandler lblName.DoubleClick, Sub() RaiseEvent LayerSelected(Me, EventArgs.Empty)
        AddHandler Me.DoubleClick, Sub() RaiseEvent LayerSelected(Me, EventArgs.Empty)
    End Sub

End Class
