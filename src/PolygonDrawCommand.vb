' Runs an interactive, staged command for drawing a regular polygon from typed text, mouse moves
' and clicks. Start moves the command through side count, center, radius and rotation, and the
' polygon is completed from the rotation stage. Each handler reads and updates the shared stage
' and geometry properties, and returns an ActionResult telling the caller whether the input was
' consumed, whether to redraw, which preview to show, and which entity was finished. Mouse moves
' change Radius and RotationAngle live, so a later empty Enter commits whatever was last hovered.
' Completing or cancelling resets to Idle, but Sides and IsInscribed persist into the next run.
Imports System.Drawing
Imports System.Globalization

Public Class PolygonDrawCommand
    ''' <summary>
    ''' Stages run in declaration order; Idle means no command is running, and every public handler
    ''' except Start returns Handled = False while Idle.
    ''' </summary>
    Public Enum Stage
        Idle = 0
        WaitingSides
        WaitingCenter
        WaitingRadius
        WaitingRotation
    End Enum

    ''' <summary>
    ''' The outcome of one input event: the host should redraw when RequiresRedraw is set, show
    ''' PreviewEntity as a temporary shape, and add CompletedEntity to the drawing only when
    ''' IsFinished is true.
    ''' </summary>
    Public Class ActionResult
        Public Property Handled As Boolean = False
        Public Property IsFinished As Boolean = False
        Public Property IsCancelled As Boolean = False
        Public Property RequiresRedraw As Boolean = False
        Public Property PreviewEntity As PolygonEntity = Nothing
        Public Property CompletedEntity As PolygonEntity = Nothing
        Public Property StatusMessage As String = ""
    End Class

    Public Property CurrentStage As Stage = Stage.Idle
    Public Property Sides As Integer = 6
    ''' <summary>
    ''' Tracks whether Center has been set, because PointF.Empty (0,0) is also a valid center and
    ''' cannot mark "unset".
    ''' </summary>
    Public Property HasCenter As Boolean = False
    Public Property Center As PointF = PointF.Empty
    ''' <summary>
    ''' Set by typed values, clicks and live mouse moves; 0 means no radius yet, and every check
    ''' treats values at or below 0.0001 as no radius.
    ''' </summary>
    Public Property Radius As Single = 0.0F
    ''' <summary>
    ''' Degrees in [0, 360) when taken from the mouse, but any finite typed number is kept as
    ''' entered.
    ''' </summary>
    Public Property RotationAngle As Single = 0.0F
    Public Property IsInscribed As Boolean = True ' True => Inscribed, False => Circumscribed

    Public ReadOnly Property IsActive As Boolean
        Get
            Return CurrentStage <> Stage.Idle
        End Get
    End Property

    ''' <summary>
    ''' Reset runs first so a restarted command never keeps an old center or radius; Sides is
    ''' overwritten here while IsInscribed carries over.
    ''' </summary>
    Public Function Start(Optional defaultSides As Integer = 6) As ActionResult
        Reset()
        ' Values below 3 fall back to 6, and large values are capped, so Start(0) gives 6 and
        ' Start(2000) gives 1024.
        Sides = ClampSides(If(defaultSides >= 3, defaultSides, 6))
        CurrentStage = Stage.WaitingSides

        Return New ActionResult With {
            .Handled = True,
            .RequiresRedraw = True,
            .PreviewEntity = Nothing,
            .StatusMessage = $"ÇOKGEN [1/4] — Kenar sayısını girin <{Sides}> ve Enter'a basın"
        }
    End Function

    Public Function Cancel() As ActionResult
        ' Cancelling while Idle is reported as unhandled so the caller can give Escape or
        ' right-click its own meaning.
        If Not IsActive Then Return New ActionResult With {.Handled = False}
        Reset()
        Return New ActionResult With {
            .Handled = True,
            .IsCancelled = True,
            .RequiresRedraw = True,
            .PreviewEntity = Nothing,
            .StatusMessage = "Çokgen komutu iptal edildi"
        }
    End Function

    ''' <summary>
    ''' Clears stage and geometry only; Sides and IsInscribed are left as they are so the last
    ''' choices act as defaults next time.
    ''' </summary>
    Public Sub Reset()
        CurrentStage = Stage.Idle
        HasCenter = False
        Center = PointF.Empty
        Radius = 0.0F
        RotationAngle = 0.0F
    End Sub

    ''' <summary>
    ''' Toggles between Inscribed and Circumscribed mode during radius entry.
    ''' </summary>
    Public Function HandleSpaceKey() As ActionResult
        ' The mode can be toggled in any active stage, even before a center exists; only the
        ' status text changes then.
        If Not IsActive Then Return New ActionResult With {.Handled = False}

        ' Toggle state
        Me.IsInscribed = Not Me.IsInscribed

        ' Mod bilgisi her zaman metinle əlavə edilir — yarıçap olmasa belə
        Dim modeStr As String = If(Me.IsInscribed,
            "İç Teğet (Inscribed)",
            "Dış Teğet (Circumscribed)")

        Dim previewEnt As PolygonEntity = Nothing
        ' A preview needs both a center and a usable radius, which exist only from the radius
        ' stage onward.
        If Me.HasCenter AndAlso Me.Radius > 0.0001F Then
            previewEnt = BuildPreview(Me.Center, Me.Radius, Me.RotationAngle, True)
        End If

        Return New ActionResult With {
            .Handled = True,
            .RequiresRedraw = True,
            .PreviewEntity = previewEnt,
            .StatusMessage = $"Mod: {modeStr} [Space: Değiştir] — {GetCurrentStagePrompt()}"
        }
    End Function

    ''' <summary>
    ''' Routes direct text inputs (typed from the command line at any stage).
    ''' </summary>
    Public Function HandleTextInput(rawText As String) As ActionResult
        If Not IsActive Then Return New ActionResult With {.Handled = False}

        ' A null input is treated as empty, and trimming makes whitespace-only input behave like a
        ' bare Enter.
        Dim text As String = If(rawText, "").Trim()
        Dim lower As String = text.ToLowerInvariant()

        ' Global Cancel/Escape
        If lower = "esc" OrElse lower = "cancel" OrElse lower = "iptal" Then
            Return Cancel()
        End If

        ' Modifier shortcuts
        If lower = "i" OrElse lower = "iç" OrElse lower = "ic" OrElse lower = "inscribed" Then
            Me.IsInscribed = True
            ' Re-build preview
            Dim prev As PolygonEntity = If(HasCenter AndAlso Radius > 0.0001F, BuildPreview(Center, Radius, RotationAngle, True), Nothing)
            Return New ActionResult With {
                .Handled = True,
                .RequiresRedraw = (prev IsNot Nothing),
                .PreviewEntity = prev,
                .StatusMessage = $"Mod: İç Teğet [Space: Değiştir] — {GetCurrentStagePrompt()}"
            }
        End If

        If lower = "c" OrElse lower = "dış" OrElse lower = "dis" OrElse lower = "circumscribed" Then
            Me.IsInscribed = False
            Dim prevCirc As PolygonEntity = If(HasCenter AndAlso Radius > 0.0001F, BuildPreview(Center, Radius, RotationAngle, True), Nothing)
            Return New ActionResult With {
                .Handled = True,
                .RequiresRedraw = (prevCirc IsNot Nothing),
                .PreviewEntity = prevCirc,
                .StatusMessage = $"Mod: Dış Teğet [Space: Değiştir] — {GetCurrentStagePrompt()}"
            }
        End If

        ' Parse inputs based on stage
        Dim valNum As Single = 0.0F
        ' Both parses run on every input; because TryParseSingle turns commas into dots, "10,5" is
        ' both the number 10.5 and the point (10, 5), and each stage decides which reading wins.
        Dim validNum As Boolean = TryParseSingle(text, valNum)
        Dim pt2d As PointF = PointF.Empty
        Dim validPt As Boolean = TryParseCoordinate2D(text, pt2d)

        Select Case Me.CurrentStage
            Case Stage.WaitingSides
                Dim targetSides As Integer = Me.Sides
                If String.IsNullOrEmpty(text) Then
                    ' An empty Enter keeps the current side count, clamped into range.
                    targetSides = ClampSides(If(Me.Sides >= 3, Me.Sides, 6))
                ElseIf validNum Then
                    ' The value is first limited to [-1, 1025] so that Math.Round and CInt cannot
                    ' overflow on huge input, and out-of-range values still fail the check below;
                    ' 2.6 becomes 3 and is accepted, while 5000 becomes 1025 and is rejected.
                    ' Math.Round rounds halves to even, so 4.5 gives 4.
                    targetSides = CInt(Math.Round(Math.Max(-1.0F, Math.Min(valNum, 1025.0F))))
                Else
                    Return New ActionResult With {
                        .Handled = True,
                        .StatusMessage = $"Geçersiz kenar sayısı — 3 ile 1024 arası tam sayı girin veya Enter'a basın <{Me.Sides}>"
                    }
                End If

                If targetSides < 3 OrElse targetSides > 1024 Then
                    Return New ActionResult With {
                        .Handled = True,
                        .StatusMessage = "Kenar sayısı 3 ile 1024 arasında olmalıdır"
                    }
                End If
                ' Changing the side count discards any geometry so the later stages start fresh.
                Me.Sides = targetSides
                Me.HasCenter = False
                Me.Center = PointF.Empty
                Me.Radius = 0.0F
                Me.RotationAngle = 0.0F
                Me.CurrentStage = Stage.WaitingCenter

                Return New ActionResult With {
                    .Handled = True,
                    .RequiresRedraw = True,
                    .PreviewEntity = Nothing,
                    .StatusMessage = $"ÇOKGEN [2/4] ({Me.Sides} kenar) — Merkez noktasını tıklayın veya X,Y girin"
                }

            Case Stage.WaitingCenter
                ' Only the two-part coordinate form is accepted here; a single number such as "10"
                ' is rejected.
                If Not validPt Then
                    Return New ActionResult With {
                        .Handled = True,
                        .StatusMessage = "Geçersiz koordinat — Merkez için X,Y girin (örn: 10,20) veya tıklayın"
                    }
                End If
                Me.Center = pt2d
                Me.HasCenter = True
                Me.Radius = 0.0F
                Me.RotationAngle = 0.0F
                Me.CurrentStage = Stage.WaitingRadius

                Dim modeStr As String = If(Me.IsInscribed, "İç Teğet [I]", "Dış Teğet [C]")
                Return New ActionResult With {
                    .Handled = True,
                    .RequiresRedraw = True,
                    .PreviewEntity = Nothing,
                    .StatusMessage = $"ÇOKGEN [3/4] ({Me.Sides} kenar, {modeStr}) — Yarıçap girin veya ikinci noktayı tıklayın"
                }

            Case Stage.WaitingRadius
                ' The number reading is tried before the point reading, so "10,5" sets a radius of
                ' 10.5 rather than aiming at (10, 5). A typed radius keeps the current
                ' RotationAngle, which may already come from a mouse move.
                If validNum AndAlso valNum > 0.0F Then
                    Me.Radius = valNum
                    Me.CurrentStage = Stage.WaitingRotation
                    Dim prev = BuildPreview(Me.Center, Me.Radius, Me.RotationAngle, True)
                    Return New ActionResult With {
                        .Handled = True,
                        .RequiresRedraw = True,
                        .PreviewEntity = prev,
                        .StatusMessage = $"ÇOKGEN [4/4] — Döndürme açısını girin <{Me.RotationAngle:0.#}°> veya fareyle tıklayın"
                    }
                End If

                If validPt Then
                    ' A typed point sets both the radius, as its distance from the center, and the
                    ' rotation, as its direction; for center (0,0) and point (3,4) the radius is
                    ' 5.
                    Dim designatedR As Single = Distance(Me.Center, pt2d)
                    If designatedR <= 0.0001F Then
                        Return New ActionResult With {.Handled = True, .StatusMessage = "Yarıçap çok küçük — merkezden farklı bir nokta girin veya tıklayın"}
                    End If
                    Me.Radius = designatedR
                    Me.RotationAngle = AngleDegrees(Me.Center, pt2d)
                    Me.CurrentStage = Stage.WaitingRotation

                    Dim prev = BuildPreview(Me.Center, Me.Radius, Me.RotationAngle, True)
                    Return New ActionResult With {
                        .Handled = True,
                        .RequiresRedraw = True,
                        .PreviewEntity = prev,
                        .StatusMessage = $"ÇOKGEN [4/4] — Döndürme açısını girin <{Me.RotationAngle:0.#}°> veya fareyle tıklayın"
                    }
                End If

                ' An empty Enter is accepted only if a radius already exists, which in practice
                ' comes from mouse movement over the canvas.
                If String.IsNullOrEmpty(text) AndAlso Me.Radius > 0.0001F Then
                    ' Enter used for default radius
                    Me.CurrentStage = Stage.WaitingRotation
                    Dim prev = BuildPreview(Me.Center, Me.Radius, Me.RotationAngle, True)
                    Return New ActionResult With {
                        .Handled = True,
                        .RequiresRedraw = True,
                        .PreviewEntity = prev,
                        .StatusMessage = $"ÇOKGEN [4/4] — Döndürme açısını girin <{Me.RotationAngle:0.#}°> veya fareyle tıklayın"
                    }
                End If

                Return New ActionResult With {
                    .Handled = True,
                    .StatusMessage = "Pozitif yarıçap değeri girin, X,Y koordinat yazın veya ekran tıklayın"
                }

            Case Stage.WaitingRotation
                Dim finalAng As Single = Me.RotationAngle
                ' A typed angle is used as it is, without wrapping it into [0, 360); an empty
                ' Enter keeps the current angle, which may have been set by hovering.
                If validNum Then
                    finalAng = valNum
                ElseIf String.IsNullOrEmpty(text) Then
                    finalAng = Me.RotationAngle
                Else
                    Return New ActionResult With {
                        .Handled = True,
                        .StatusMessage = "Geçerli bir döndürme açısı girin (örn: 0, 30, 45) veya fareyle tıklayın"
                    }
                End If

                ' The radius comes from the previous stage, so this stage always finishes the
                ' polygon with a valid input.
                Return CompletePolygon(Me.Radius, finalAng)

            Case Else
                ' WaitingSides, WaitingCenter, WaitingRadius and WaitingRotation all return above,
                ' so only an unexpected stage value reaches this branch.
                Return New ActionResult With {.Handled = False}
        End Select
    End Function

    Public Function OnMouseMove(worldPoint As PointF) As ActionResult
        If Not IsActive Then Return New ActionResult With {.Handled = False}

        Dim modeStr As String
        Select Case Me.CurrentStage
            Case Stage.WaitingRadius
                If Not Me.HasCenter Then Return New ActionResult With {.Handled = False}
                ' Hovering in the radius stage writes straight into Radius and RotationAngle, so
                ' the polygon follows the cursor and Enter can commit it.
                Dim liveRadius = Distance(Me.Center, worldPoint)
                ' With the cursor on the center the event is consumed but nothing changes, leaving
                ' the previous radius and preview in place.
                If liveRadius <= 0.0001F Then Return New ActionResult With {.Handled = True, .RequiresRedraw = False}

                Me.Radius = liveRadius
                Me.RotationAngle = AngleDegrees(Me.Center, worldPoint)
                modeStr = If(Me.IsInscribed, "İç Teğet [Space]", "Dış Teğet [Space]")

                Return New ActionResult With {
                    .Handled = True,
                    .RequiresRedraw = True,
                    .PreviewEntity = BuildPreview(Me.Center, Me.Radius, Me.RotationAngle, True),
                    .StatusMessage = $"ÇOKGEN [3/4] ({modeStr}) — Yarıçap: {Me.Radius:0.###}, Açı: {Me.RotationAngle:0.#}°"
                }

            Case Stage.WaitingRotation
                If Not Me.HasCenter OrElse Me.Radius <= 0.0001F Then Return New ActionResult With {.Handled = False}

                ' In the rotation stage hovering changes only the angle; the radius stays fixed.
                Me.RotationAngle = AngleDegrees(Me.Center, worldPoint)
                Return New ActionResult With {
                    .Handled = True,
                    .RequiresRedraw = True,
                    .PreviewEntity = BuildPreview(Me.Center, Me.Radius, Me.RotationAngle, True),
                    .StatusMessage = $"ÇOKGEN [4/4] — Döndürme Açısı: {Me.RotationAngle:0.#}° (Tıkla veya açı gir)"
                }

            Case Else
                Return New ActionResult With {.Handled = False}
        End Select
    End Function

    Public Function OnMouseDown(worldPoint As PointF, isRightClick As Boolean) As ActionResult
        If Not IsActive Then Return New ActionResult With {.Handled = False}

        ' Right-click cancels from any active stage, including the side-count stage, where left
        ' clicks are otherwise unhandled.
        If isRightClick Then
            Return Cancel()
        End If

        Select Case Me.CurrentStage
            Case Stage.WaitingCenter
                Me.Center = worldPoint
                Me.HasCenter = True
                Me.Radius = 0.0F
                Me.RotationAngle = 0.0F
                Me.CurrentStage = Stage.WaitingRadius

                Dim modeStr As String = If(Me.IsInscribed, "İç Teğet [I]", "Dış Teğet [C]")
                Return New ActionResult With {
                    .Handled = True,
                    .RequiresRedraw = True,
                    .PreviewEntity = Nothing,
                    .StatusMessage = $"ÇOKGEN [3/4] ({Me.Sides} kenar, {modeStr}) — Yarıçap girin veya ikinci noktayı tıklayın"
                }

            Case Stage.WaitingRadius
                ' A click picks radius and rotation at once, in the same way as a typed point.
                Dim clickRad As Single = Distance(Me.Center, worldPoint)
                If clickRad <= 0.0001F Then
                    Return New ActionResult With {.Handled = True, .StatusMessage = "Yarıçap çok küçük — merkezden farklı bir nokta seçin"}
                End If

                Me.Radius = clickRad
                Me.RotationAngle = AngleDegrees(Me.Center, worldPoint)
                Me.CurrentStage = Stage.WaitingRotation

                Return New ActionResult With {
                    .Handled = True,
                    .RequiresRedraw = True,
                    .PreviewEntity = BuildPreview(Me.Center, Me.Radius, Me.RotationAngle, True),
                    .StatusMessage = $"ÇOKGEN [4/4] — Döndürme açısını girin <{Me.RotationAngle:0.#}°> veya fareyle tıklayın"
                }

            Case Stage.WaitingRotation
                ' Clicking exactly on the center gives an angle of 0, because AngleDegrees returns
                ' 0 for a zero-length direction.
                Dim clickAngle As Single = AngleDegrees(Me.Center, worldPoint)
                Return CompletePolygon(Me.Radius, clickAngle)

            Case Else
                Return New ActionResult With {.Handled = False}
        End Select
    End Function

    Private Function CompletePolygon(finalRadius As Single, finalAngleDeg As Single) As ActionResult
        Me.Radius = finalRadius
        Me.RotationAngle = finalAngleDeg

        ' The final entity is built before Reset, because BuildPreview reads Sides and IsInscribed
        ' from this instance, and is marked as not a preview.
        Dim ent As PolygonEntity = BuildPreview(Me.Center, Me.Radius, Me.RotationAngle, False)
        ' The values are copied for the status text, because Reset clears Radius and
        ' RotationAngle.
        Dim rSides = Me.Sides
        Dim rRad = Me.Radius
        Dim rAng = Me.RotationAngle

        Reset()

        Return New ActionResult With {
            .Handled = True,
            .IsFinished = True,
            .RequiresRedraw = True,
            .PreviewEntity = Nothing,
            .CompletedEntity = ent,
            .StatusMessage = $"Çokgen ({rSides} kenar) oluşturuldu — Yarıçap: {rRad:0.###}, Açı: {rAng:0.#}°"
        }
    End Function

    Private Function BuildPreview(ptCenter As PointF, r As Single, angleDeg As Single, isPreview As Boolean) As PolygonEntity
        ' Side count and inscribed/circumscribed mode are taken from the current state at call
        ' time, so later mode toggles do not change entities that were already built.
        Return New PolygonEntity(ptCenter, r, Me.Sides, angleDeg) With {
            .IsInscribed = Me.IsInscribed,
            .IsPreview = isPreview
        }
    End Function

    ''' <summary>
    ''' Supplies the prompt for the current stage, added after the mode text when the mode changes;
    ''' Idle gives an empty string.
    ''' </summary>
    Private Function GetCurrentStagePrompt() As String
        Select Case Me.CurrentStage
            Case Stage.WaitingSides
                Return $"Kenar sayısını girin <{Me.Sides}>"
            Case Stage.WaitingCenter
                Return "Merkez noktasını tıklayın veya X,Y girin"
            Case Stage.WaitingRadius
                Return "Yarıçap girin veya ikinci noktayı tıklayın"
            Case Stage.WaitingRotation
                Return $"Döndürme açısını girin <{Me.RotationAngle:0.#}°> veya tıklayın"
            Case Else
                Return ""
        End Select
    End Function

    Private Shared Function ClampSides(val As Integer) As Integer
        If val < 3 Then Return 3
        If val > 1024 Then Return 1024
        Return val
    End Function

    ''' Parses an input string to a Single in a locale-tolerant way.
    Private Shared Function TryParseSingle(text As String, ByRef result As Single) As Boolean
        result = 0.0F
        If String.IsNullOrWhiteSpace(text) Then Return False
        ' Commas become dots so "1,5" and "1.5" both give 1.5; as a result, a value with a
        ' thousands separator such as "1,000.5" becomes "1.000.5" and fails.
        Dim normalized As String = text.Trim().Replace(","c, "."c)
        If Single.TryParse(normalized,
                           NumberStyles.Float,
                           CultureInfo.InvariantCulture,
                           result) Then
            ' The invariant culture accepts words such as "NaN" and "Infinity", so these results
            ' are rejected here to keep every geometry value finite.
            Return Not Single.IsNaN(result) AndAlso Not Single.IsInfinity(result)
        End If
        Return False
    End Function

    ''' Accepts "X,Y", "X Y", "X;Y" inputs for coordinates.
    Private Shared Function TryParseCoordinate2D(text As String, ByRef pt As PointF) As Boolean
        pt = PointF.Empty
        If String.IsNullOrWhiteSpace(text) Then Return False

        ' Semicolons and spaces are turned into commas, and empty entries are removed, so "10,
        ' 20", "10 20" and "10;20" all split into two parts. Decimal parts must use dots, since
        ' "1,5,2" splits into three parts and is rejected.
        Dim norm As String = text.Trim().Replace(";"c, ","c).Replace(" "c, ","c)
        Dim parts = norm.Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries)
        If parts.Length <> 2 Then Return False

        Dim px As Single = 0.0F
        Dim py As Single = 0.0F
        If Not TryParseSingle(parts(0), px) Then Return False
        If Not TryParseSingle(parts(1), py) Then Return False

        pt = New PointF(px, py)
        Return True
    End Function

    Private Shared Function Distance(p1 As PointF, p2 As PointF) As Single
        Dim dx = p2.X - p1.X
        Dim dy = p2.Y - p1.Y
        ' Euclidean distance, computed in double and narrowed to Single; for (0,0) and (3,4) the
        ' result is 5.
        Return CSng(Math.Sqrt(dx * dx + dy * dy))
    End Function

    ''' Compute angle from center to target pt, in degrees [0..360) using +Y DOWN (screen coordinates).
    Private Shared Function AngleDegrees(ptCenter As PointF, ptTarget As PointF) As Single
        Dim dx = ptTarget.X - ptCenter.X
        Dim dy = ptTarget.Y - ptCenter.Y

        ' A target on the center has no direction, so 0 is returned instead of whatever Atan2
        ' gives for (0,0).
        If Math.Abs(dx) < 0.000001F AndAlso Math.Abs(dy) < 0.000001F Then Return 0.0F

        ' With Y pointing down, center (0,0) to target (0,10) gives 90°, which is straight down on
        ' screen, and (-10,0) gives 180°.
        Dim angRad As Double = Math.Atan2(dy, dx) ' +Y down -> clockwise positive angles
        Dim angDeg As Double = angRad * (180.0 / Math.PI)
        ' Negative results are shifted up by a full turn; target (0,-10), straight up on screen,
        ' gives -90°, which becomes 270°.
        If angDeg < 0.0 Then angDeg += 360.0
        Return CSng(angDeg)
    End Function
End Class
