' Interprets each line typed into the command text box, either as an answer to a command that is
' waiting for input or as a new drawing, editing, selection or view command. ProcessCommand checks
' in a fixed order: a pending zoom option, then the scale guard, then the delta-input interceptor,
' then the scale, rotate and divide stage handlers, and only then the alias table. Shared fields
' carry a multi-step command from one call to the next: CurrentCommand, scaleStage, scaleMode,
' rotateStage, divideStage, mirrorStage and _zoomSubCommandActive. Because each earlier check can
' return, the same text can mean different things depending on which state is active.
Imports System.Text.Json
Imports System.Text.Json.Serialization
Imports System.Globalization


Partial Public Class Form1
    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' Handles one submitted line. Whichever early check matches first consumes the text, so the
    ''' order of the blocks below decides what each input means.
    ''' </summary>
    Private Sub ProcessCommand(commandText As String)
        ' The trimmed, lower-cased copy is used only by the zoom-option block and the scale guard.
        ' The later handlers work from commandText.
        Dim cmd As String = commandText.ToLower().Trim()

        ' --- ZOOM SUB-COMMAND MODE ---
        ' _zoomSubCommandActive bayrağı açıksa sonraki input'u zoom subcommand
        ' olarak yorumla — böylece "past" → "ast" gibi yanlış eşleşmeler olmaz.
        If _zoomSubCommandActive Then
            ' The flag is cleared before dispatching, so a zoom option applies to exactly one
            ' input. For example, "o" here means zoom out, while the same text reaching the alias
            ' table would start offset.
            _zoomSubCommandActive = False   ' her durumda bayrağı kapat
            Select Case cmd
                Case "w", "window" : StartZoomWindowCommand()
                ' "a" and "all" count as extents here, so [A]ll and [E]xtents in the prompt give
                ' the same result.
                Case "e", "extents", "ext", "all", "a" : ZoomExtents()
                Case "p", "previous", "prev" : ZoomPreviousAction()
                Case "i", "in" : ZoomIn()
                Case "o", "out" : ZoomOut()
                Case Else
                    ' An unrecognised option only reports the problem. The Return below stops it
                    ' from being run as an ordinary command, so the user has to type "zoom" again.
                    KomutAdiToolStripStatusLabel1.Text = $"ZOOM - Bilinmeyen seçenek: '{commandText}' (iptal edildi)"
            End Select
            Return
        End If

        ' --- AKTİF ÖLÇEKLEME MODUNDA KOMUT ENGELLEME KONTROLÜ ---
        If CurrentCommand.ToLower() = "scale" Then
            ' Any text that IsScaleCommandInput rejects abandons the running scale command and
            ' clears CurrentCommand. That lets the same text go on and be handled as a new command
            ' instead of being swallowed by the scale stages.
            If Not IsScaleCommandInput(cmd) Then
                ResetScaleCommand()
                SetCurrentCommand("")
            End If
        End If

        ' --- DYNAMIC DELTA INPUT INTERCEPTOR ---
        If TryApplyDeltaInput(commandText) Then
            KomutSatiriTextBox.Text = "" ' Clear command line after successful delta input
            KomutSatiriTextBox.Focus()
            Return
        End If
        ' -------------------------------------

        ' --- AKTİF SCALE ADIMI KONTROLÜ ---
        If CurrentCommand.ToLower() = "scale" Then
            ' Stages 1 and 2 wait for mouse input. Typed text is discarded and only the prompt is
            ' refreshed.
            If scaleStage = 1 Then
                KomutAdiToolStripStatusLabel1.Text = "Ölçekle [1/6] - Fareyle nesne seçin, onay için Enter / sağ tık"
                KomutSatiriTextBox.Text = ""
                KomutSatiriTextBox.Focus()
                Return
            ElseIf scaleStage = 2 Then
                KomutAdiToolStripStatusLabel1.Text = "Ölçekle [2/6] - Fareyle taban noktası seçin"
                KomutSatiriTextBox.Text = ""
                KomutSatiriTextBox.Focus()
                Return
            ElseIf scaleStage = 3 Then
                ' Klavyeden sayı (örn 2) veya [R] referans seçeneği yazılabilir.
                Dim scaleInput As String = commandText.Trim().ToLower()
                ' Stage numbers are not sequential. Reference mode jumps to stage 4 and ratio mode
                ' jumps to stage 7, and both return so the keyword is not parsed as a number.
                If scaleInput = "r" OrElse scaleInput = "ref" OrElse scaleInput = "referans" Then
                    scaleMode = "reference"
                    scaleStage = 4
                    KomutAdiToolStripStatusLabel1.Text = "Ölçekle (R) [1/2] - 1. noktayı tıklayın (base ile aynı X veya Y doğrultusunda)"
                    KomutSatiriTextBox.Text = ""
                    KomutSatiriTextBox.Focus()
                    Return
                ElseIf scaleInput = "o" OrElse scaleInput = "oran" Then
                    ' [O] Oran modunu aktive et
                    scaleMode = "ratio"
                    scaleStage = 7
                    KomutAdiToolStripStatusLabel1.Text = "Ölçekle (O) - Oran girin: 'pay/payda' (örn: 3/5 → 5/3 kat büyür)"
                    KomutSatiriTextBox.Text = ""
                    KomutSatiriTextBox.Focus()
                    Return
                End If
                Dim scaleFactor As Single
                ' A comma is turned into a dot so that "1,5" parses as 1.5 under the invariant
                ' culture. Zero, negative and unparsable values fall to the error prompt and leave
                ' scaleStage at 3 so the user can retry.
                If Single.TryParse(scaleInput.Replace(",", "."), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, scaleFactor) AndAlso scaleFactor > 0 Then
                    ' The success path clears the box and returns without refocusing it. Any
                    ' further prompt or state change is left to ApplyScale.
                    ApplyScale(scaleFactor)
                    KomutSatiriTextBox.Text = ""
                    Return
                Else
                    KomutAdiToolStripStatusLabel1.Text = "Ölçekle - Sayı (örn: 2), 'R' (referans) veya 'O' (oran) girin"
                    KomutSatiriTextBox.Text = ""
                    KomutSatiriTextBox.Focus()
                    Return
                End If
            ElseIf scaleStage = 7 Then
                ' Oran modu: "pay/payda" formatında hesapla
                Dim ratioInput As String = commandText.Trim().Replace(",", ".")
                If ratioInput.Contains("/") Then
                    ' Only exactly one slash is accepted. "1/2/3" splits into three parts and is
                    ' rejected, and text without a slash skips straight to the error message.
                    Dim parts As String() = ratioInput.Split("/"c)
                    If parts.Length = 2 Then
                        Dim pay As Single, payda As Single
                        If Single.TryParse(parts(0).Trim(), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, pay) AndAlso
                           Single.TryParse(parts(1).Trim(), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, payda) AndAlso
                           pay > 0 AndAlso payda > 0 Then
                            ' The factor is the denominator over the numerator, so the first
                            ' number is the current size and the second is the target. For
                            ' example, "4/2" gives 2/4 = 0.5 and halves the selection.
                            Dim ratio As Single = payda / pay   ' 3/5 → 5/3 ≈ 1.667 kat büyür
                            KomutAdiToolStripStatusLabel1.Text = $"Ölçekle (O) - {pay}/{payda} → {ratio:F4} kat"
                            ApplyScale(ratio)
                            KomutSatiriTextBox.Text = ""
                            Return
                        End If
                    End If
                End If
                ' Every failed ratio path ends here with scaleStage still 7, so the next input is
                ' read as another ratio attempt.
                KomutAdiToolStripStatusLabel1.Text = "Ölçekle (O) - Geçersiz oran. Format: '3/5' (pay/payda, ikisi de pozitif)"
                KomutSatiriTextBox.Text = ""
                KomutSatiriTextBox.Focus()
                Return
            ElseIf scaleStage = 4 OrElse scaleStage = 5 OrElse scaleStage = 6 Then
                KomutAdiToolStripStatusLabel1.Text = "Ölçekle (R) - Lütfen noktaları fareyle tıklayın (ESC: İptal)"
                KomutSatiriTextBox.Text = ""
                KomutSatiriTextBox.Focus()
                Return
            End If
        End If

        ' --- AKTİF DÖNDÜRME (ROTATE) ADIMI KONTROLÜ ---
        If CurrentCommand.ToLower() = "rotate" Then
            Dim angleDeg As Single
            ' A typed angle rotates the entities only while IsEditing is true. Otherwise the
            ' number falls through to the stage prompts, or, at stage 0, on to the alias table,
            ' where "90" ends up as an unknown command.
            If Single.TryParse(commandText.Replace(",", "."), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, angleDeg) Then
                If IsEditing Then
                    RotateEntities(angleDeg)
                    IsEditing = False
                    rotateStage = 0
                    rotateRefPoint = Nothing
                    PreviewEntity = Nothing
                    ' The rotate fields and the preview are cleared before SaveState and
                    ' ResetCommand, so the saved state and the next command both start without
                    ' leftover rotate data.
                    SaveState()
                    ResetCommand()
                    KomutAdiToolStripStatusLabel1.Text = $"Döndürme tamamlandı - Açı: {angleDeg}°"

                    PanelCanvas.Invalidate()
                    KomutSatiriTextBox.Focus()
                    KomutSatiriTextBox.SelectAll()
                    Return
                End If
            End If

            ' Stages 1 and 2 need mouse clicks. Typed text that is not an accepted angle is
            ' discarded.
            If rotateStage = 1 Then
                KomutAdiToolStripStatusLabel1.Text = "Döndür [1/3] - Referans noktasını fareyle tıklayın"
                KomutSatiriTextBox.Text = ""
                KomutSatiriTextBox.Focus()
                Return
            ElseIf rotateStage = 2 Then
                KomutAdiToolStripStatusLabel1.Text = "Döndür [2/3] - Yeni açı konumunu fareyle tıklayın"
                KomutSatiriTextBox.Text = ""
                KomutSatiriTextBox.Focus()
                Return
            End If
        End If

        ' --- AKTİF EŞİT BÖL (DIVIDE) ADIMI KONTROLÜ ---
        If CurrentCommand.ToLower() = "divide" AndAlso divideStage = 2 Then
            Dim sayi As Integer
            ' At divide stage 2 only a whole number of at least 2 is accepted, for example "4" for
            ' four equal parts. Whether the input is valid or not, the Return below means no other
            ' command can be started until divide leaves stage 2.
            If Integer.TryParse(commandText.Trim(), sayi) AndAlso sayi >= 2 Then
                ApplyDivideCommand(sayi)
                KomutSatiriTextBox.Text = ""
                KomutSatiriTextBox.Focus()
            Else
                KomutAdiToolStripStatusLabel1.Text = "Eşit Böl (Divide) - En az 2 olan bir parça sayısı girin (örn: 4)"
                KomutSatiriTextBox.Text = ""
                KomutSatiriTextBox.Focus()
            End If
            Return
        End If

        ' Maps every alias to its command. A few aliases repeat the zoom options with other
        ' meanings: "o" is offset, "previous" restores the previous selection and "window" starts
        ' window selection.
        Select Case commandText.ToLower()
            Case "ps", "previous", "oncekisecim", "öncekisecim" : RestorePreviousSelectionAction()
            Case "invert", "terscevir", "tersçevir", "is" : InvertSelectionAction()
            Case "os", "qs", "quickselect", "ozelliklis", "özellikli" : ShowQuickSelectForm()
            Case "pencere", "window"
                SetCurrentCommand("windowselect")
            Case "ts", "temas", "crossing"
                SetCurrentCommand("crossingselect")
            Case "sec", "select"
                SetCurrentCommand("select")
            Case "find", "bul", "ara", "degistir", "değiştir", "replace"
                StartBulDegistirCommand()
            Case "regen", "re", "yenile"
                RegenCommand()
            Case "text", "metin", "txt"
                SetCurrentCommand("text")
            Case "mtext", "mt"
                SetCurrentCommand("mtext")
            Case "line", "cizgi", "l"
                SetCurrentCommand("line")
            Case "circle", "daire", "c"
                SetCurrentCommand("circle")
            Case "rectangle", "dikdortgen", "rect", "rec"
                SetCurrentCommand("rectangle")
            Case "polyline", "pline", "pl"
                SetCurrentCommand("polyline")
            Case "multiline", "mline", "ml"
                SetCurrentCommand("multiline")
            Case "copybase", "kopyala-base", "cb"
                StartCopyBaseCommand()
            Case "arc"
                SetCurrentCommand("arc")
            Case "ellips", "elips", "el"
                SetCurrentCommand("ellipse")
            Case "spline", "spl"
                SetCurrentCommand("spline")
            Case "point", "nokta", "po"
                SetCurrentCommand("point")
            Case "hatch", "tarama", "h"
                StartHatchCommand()
            Case "inhatch1", "içinitara1"
                StartInHatchCommand(True)
            Case "inhatch2", "içinitara2"
                StartInHatchCommand(False)
            Case "fillet", "yuvarlat", "f"
                StartFilletCommand()
            Case "chamfer", "pah", "cha"
                StartChamferCommand()
            Case "boundary", "sinir", "sınır", "bo", "bnd"
                StartBoundaryCommand(False)
            Case "boundaryinner", "icboundary", "içsınır"
                StartBoundaryCommand(True)
            Case "polygon", "pol", "plgn", "poligon", "çokgen"
                StartPolygonCommand(6)
            Case "move", "tası", "m"
                SetCurrentCommand("move")
            Case "break", "bol", "böl", "br"
                StartBreakCommand()
            Case "bap", "nb", "noktadankır", "noktadankir", "breakatpoint"
                SetCurrentCommand("breakatpoint")
            Case "divide", "bolesit", "böl-eşit", "div"
                StartDivideCommand()
            Case "rotate", "dondur", "ro"
                StartRotateCommand()
            Case "mirror", "aynala", "mi"
                ' Typing mirror again while mirror is active does not restart it. At stage 1 it
                ' confirms the selection, and at stages 2 or 3 it cancels the command.
                If CurrentCommand.ToLower() = "mirror" Then
                    If mirrorStage = 1 Then
                        If _selectionManager Is Nothing OrElse _selectionManager.Count = 0 Then
                            KomutAdiToolStripStatusLabel1.Text = "Aynala - En az bir nesne seçin"
                        Else
                            mirrorOriginalEntities.Clear()
                            For Each e In _selectionManager.Selected
                                ' The selected entities are cloned at the moment of confirmation,
                                ' so mirrorOriginalEntities holds a copy of their state at that
                                ' point rather than the live objects.
                                mirrorOriginalEntities.Add(e.Clone())
                            Next
                            mirrorStage = 2
                            KomutAdiToolStripStatusLabel1.Text = "Aynala - İki nokta tıklayın VEYA bir çizgiye tıklayın (eksen)"
                            PanelCanvas.Invalidate()
                        End If
                    ElseIf mirrorStage = 2 OrElse mirrorStage = 3 Then
                        ResetMirrorCommand()
                        ResetCommand()
                        KomutAdiToolStripStatusLabel1.Text = "Aynalama iptal edildi"
                    End If
                Else
                    StartMirrorCommand()
                End If
            Case "explode", "patlat", "x"
                If _selectionManager Is Nothing OrElse _selectionManager.Count = 0 Then
                    KomutAdiToolStripStatusLabel1.Text = "Explode - Önce nesne seçin"
                    ' Returning here skips the closing focus and SelectAll. The same applies to
                    ' the empty-selection branch of erase.
                    Return
                Else
                    ExplodeSelectedEntities()
                End If
            Case "ex", "extend", "uzat"
                StartExtendCommand()
            Case "copy", "kopyala", "cp"
                SetCurrentCommand("copy")
            Case "offset", "ofset", "of", "o"
                StartOffsetCommand()
            Case "erase", "sil", "del", "e"
                If _selectionManager Is Nothing OrElse _selectionManager.Count = 0 Then
                    KomutAdiToolStripStatusLabel1.Text = "Sil - Önce nesne seçin"
                    Return
                Else
                    ' ToList takes a fixed copy of the selection first, so the loop does not
                    ' enumerate the selection while entities are being removed from the drawing.
                    For Each e In _selectionManager.Selected.ToList()
                        Entities.Remove(e)
                    Next
                    _selectionManager.Clear()
                    ' SaveState runs after the removals and after the selection is cleared, so the
                    ' recorded state already lacks the erased entities.
                    SaveState()
                    PanelCanvas.Invalidate()
                    KomutAdiToolStripStatusLabel1.Text = "Nesneler silindi"
                End If
            Case "trim", "tr", "kirp", "kes"
                ' The menu handler is reused with Nothing for both sender and event arguments, so
                ' typed trim and the menu item take the same path.
                TrimToolStripMenuItem_Click(Nothing, Nothing)
            Case "scale", "olcekle", "sc"
                ' Repeating scale while it is running only re-prompts for the current stage. It
                ' never restarts the command or discards what has already been picked.
                If CurrentCommand.ToLower() <> "scale" Then
                    StartScaleCommand()
                Else
                    If scaleStage = 1 Then
                        KomutAdiToolStripStatusLabel1.Text = "Ölçekle [1/6] - Nesneleri seçin, onay için Enter / sağ tık"
                    Else
                        KomutAdiToolStripStatusLabel1.Text = $"Ölçekle - Aşama {scaleStage}: Devam edin (ESC: İptal)"
                    End If
                End If
            Case "stretch", "esnet", "s", "str"
                StartStretchCommand()
            Case "matchprop", "maprop", "ozellik", "mp", "pa"
                StartMatchPropCommand()
            Case "purge", "pt", "temizle-tanimsiz"
                StartPurgeCommand()
            Case "zoom", "z"
                ' Zoom subcommand mod: sonraki input [W/E/P/A/I/O...] olarak yorumlanacak
                _zoomSubCommandActive = True
                KomutAdiToolStripStatusLabel1.Text = "ZOOM - Seçenek: [W]indow / [E]xtents / [P]revious / [A]ll / [I]n / [O]ut"
                KomutSatiriTextBox.Focus()
                Return  ' Focus ve Return kalacak, en sonda tekrar focus yapılmasın
            Case "zoom in", "zi", "yakın"
                ZoomIn()
            Case "zoom out", "zo", "uzak"
                ZoomOut()
            Case "zoom extents", "ze", "tum", "zoom all", "za", "hepsi"
                ZoomExtents()
            Case "zw", "zoomwindow", "zoomwin"
                StartZoomWindowCommand()
            Case "zp", "zoomprev", "zoom previous", "zoomprevious"
                ZoomPreviousAction()
            Case "undo", "geri", "u"
                Undo()
            Case "redo", "ileri"
                Redo()
            Case "pan", "p"
                ' This command name is upper case, unlike the others. Code elsewhere in this
                ' method lower-cases CurrentCommand before comparing it.
                SetCurrentCommand("PAN")
                KomutAdiToolStripStatusLabel1.Text = "Pan - Orta tuşla sürükleyin"
            Case "help", "yardim", "?"
                ShowCommandHelp()
            Case "clear", "temizle", "cls"
                Entities.Clear()
                ' The selection is cleared together with the entities so it keeps no references to
                ' removed objects. The null check allows for a selection manager that has not been
                ' created.
                If _selectionManager IsNot Nothing Then _selectionManager.Clear()
                SaveState()
                PanelCanvas.Invalidate()
                KomutAdiToolStripStatusLabel1.Text = "Çizim temizlendi"
            Case "save", "kaydet"
                KaydetToolStripMenuItem_Click(Nothing, Nothing)
            Case "dimaligned", "dimali", "haligned"
                SetCurrentCommand("dimaligned")
            Case "dimlinear", "dim", "olcu"
                ' Linear dimensioning resets its own stage and picked points before activating, so
                ' a fresh measurement never reuses the ends from an earlier one.
                dimLinearStage = 0
                dimLinearStart = Nothing
                dimLinearEnd = Nothing
                SetCurrentCommand("dimlinear")
            Case "dimangular", "dimang", "acıölçer", "aciolcer", "açı ölç"
                SetCurrentCommand("dimangular")
                ' The angular dimension helper is started only after CurrentCommand is set, so it
                ' begins with the mode already switched.
                _angularDimCmd.Start()
            Case "dimcontinue", "dimcont", "dc"
                StartDimContinueCommand()
            Case "exit", "cikis", "quit"
                Me.Close()
            Case "area", "alan", "aa"
                StartAreaCommand()
            Case "fastarea", "faa", "halan", "hızlıalan"
                StartFastAreaCommand()

            Case Else
                ' The message shows the text exactly as typed, not the lower-cased form.
                KomutAdiToolStripStatusLabel1.Text = $"Bilinmeyen komut: {commandText}"
        End Select

        ' Odaklanmayı her zaman tekrar komut satırına al
        KomutSatiriTextBox.Focus()
        ' Only branches that do not return early reach this point. Selecting the leftover text
        ' lets the user type over it directly.
        KomutSatiriTextBox.SelectAll()
    End Sub

End Class
