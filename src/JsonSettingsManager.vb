' Stores user preferences as indented JSON in a per-user file and mirrors them into the text style
' manager, the dimension style manager and the main form. One lazily created instance holds
' Current. Load reads the file, repairs missing or out-of-range values, then pushes styles,
' colors, units, the active layer, drawing defaults and the zoom factor outward. Save works the
' other way: it first pulls the live state from those same objects into Current, so what the
' managers and form hold at save time wins. When the file is missing, Load builds defaults and
' writes them straight away.
Imports System.IO
Imports System.Text.Json

Public Class JsonSettingsManager


    Private Shared _instance As JsonSettingsManager
    ''' <summary>
    ''' Created on first access and reused afterwards; the constructor is private, so this property
    ''' is the only way to obtain the manager.
    ''' </summary>
    Public Shared ReadOnly Property Instance As JsonSettingsManager
        Get
            If _instance Is Nothing Then _instance = New JsonSettingsManager()
            Return _instance
        End Get
    End Property

    ''' <summary>
    ''' Resolved once in the constructor; every Load and Save reads and writes this same file.
    ''' </summary>
    Private ReadOnly _settingsPath As String
    Private _options As JsonSerializerOptions


    Public Property Current As UserSettings

    Private Sub New()
        _settingsPath = GetSettingsPath()
        Current = New UserSettings()

        ' Indented output keeps the file readable by hand; case-insensitive matching lets
        ' properties with different casing still bind on load.
        _options = New JsonSerializerOptions() With {
            .WriteIndented = True,
            .PropertyNameCaseInsensitive = True
        }

        ' Enums are written and read as their member names rather than as numbers.
        _options.Converters.Add(New Text.Json.Serialization.JsonStringEnumConverter())
    End Sub

    ''' <summary>
    ''' Builds the path under the roaming application data folder and creates the subfolder if
    ''' needed; if anything there throws, it falls back to a file beside the executable.
    ''' </summary>
    Private Shared Function GetSettingsPath() As String
        Try

            Dim appPath As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "WelveZa")
            If Not Directory.Exists(appPath) Then Directory.CreateDirectory(appPath)

            Return Path.Combine(appPath, "UserSettings.json")
        Catch ex As Exception

            Return Path.Combine(Application.StartupPath, "UserSettings.json")
        End Try
    End Function

    Public Sub Load()
        Try
            ' First run: defaults are built and written immediately, and nothing below is pushed
            ' to the managers or the form on this path.
            If Not File.Exists(_settingsPath) Then
                CreateDefaults()
                Save()
                Return
            End If

            Dim json As String = File.ReadAllText(_settingsPath)
            ' Deserialize returns Nothing when the file holds a JSON null, which the next check
            ' covers; malformed JSON throws and lands in the catch.
            Current = JsonSerializer.Deserialize(Of UserSettings)(json, _options)


            If Current Is Nothing Then Current = New UserSettings()


            ' A file that omits a list or sets it to null would leave it Nothing, and the Count
            ' checks and loops below need a list.
            If Current.TextStyles Is Nothing Then Current.TextStyles = New List(Of TextStyle)()
            If Current.DimensionStyles Is Nothing Then Current.DimensionStyles = New List(Of DimensionStyle)()


            ' Keeps the zoom factor within 1.05 to 2.5. Anything outside, e.g. 1.0 or 3.0, is
            ' reset to 1.25, while 2.5 itself is kept.
            If Current.ZoomHizi < 1.05F OrElse Current.ZoomHizi > 2.5F Then Current.ZoomHizi = 1.25F


            EskiFormatDimensionStilleriniMetreyeCevir(Current.DimensionStyles)


            ' After these two lines both lists hold at least one style, which the Styles(0)
            ' fallbacks below rely on.
            If Current.TextStyles.Count = 0 Then CreateDefaultTextStyles()
            If Current.DimensionStyles.Count = 0 Then CreateDefaultDimensionStyles()


            ' Clearing first replaces the manager's styles wholesale instead of appending to ones
            ' already there.
            TextStyleManager.Instance.Styles.Clear()
            For Each style In Current.TextStyles
                TextStyleManager.Instance.Styles.Add(style)
            Next

            ' Picks the style whose name matches the saved active name; if none matches, the first
            ' style becomes active.
            Dim activeText = TextStyleManager.Instance.Styles.FirstOrDefault(Function(s) s.Name = Current.ActiveTextStyleName)
            TextStyleManager.Instance.ActiveStyle = If(activeText, TextStyleManager.Instance.Styles(0))

            DimensionStyleManager.Instance.Styles.Clear()
            For Each style In Current.DimensionStyles
                DimensionStyleManager.Instance.Styles.Add(style)
            Next

            Dim activeDim = DimensionStyleManager.Instance.Styles.FirstOrDefault(Function(s) s.Name = Current.ActiveDimStyleName)
            DimensionStyleManager.Instance.ActiveStyle = If(activeDim, DimensionStyleManager.Instance.Styles(0))

            ' Form-related settings are applied only when a main form exists; otherwise they are
            ' left in Current untouched.
            Dim mainForm = Form1.CurrentForm
            If mainForm IsNot Nothing Then
                mainForm.PanelCanvas.BackColor = Color.FromArgb(Current.BackgroundColorArgb)

                Dim unit As Form1.DrawingUnits
                ' An unrecognised unit name leaves the form's current unit unchanged rather than
                ' failing the load.
                If [Enum].TryParse(Current.ActiveUnit, unit) Then
                    mainForm.currentUnits = unit
                End If


                ' The saved layer is restored only if a name was stored, layers are already loaded
                ' and one with that name exists; otherwise the form keeps its current active
                ' layer.
                If Not String.IsNullOrEmpty(Current.ActiveLayerName) AndAlso mainForm.LayerManagerRef.TumKatmanlar.Count > 0 Then
                    Dim savedLayer = mainForm.LayerManagerRef.GetLayerByName(Current.ActiveLayerName)
                    If savedLayer IsNot Nothing Then
                        mainForm.LayerManagerRef.AktifKatman = savedLayer
                    End If
                End If


                mainForm.currentDrawingColor = Current.CurrentDrawingColor
                mainForm.currentDrawingLineType = Current.CurrentDrawingLineType
                mainForm.currentDrawingLineWeight = Current.CurrentDrawingLineWeight


                mainForm.ZoomHizi = Current.ZoomHizi
            End If

        Catch ex As Exception
            ' Any failure above, including a read or parse error, shows a warning and replaces
            ' Current with defaults. The managers and form keep whatever state they had reached.
            MessageBox.Show($"Ayarlar okunamadı: {ex.Message}" & vbCrLf & "Varsayılan ayarlar yüklenecek.", "Uyarı", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            CreateDefaults()
        End Try
    End Sub

    ''' <summary>
    ''' Replaces invalid size values in each dimension style with the same defaults the built-in
    ''' styles use. Height, arrow size and scale must be positive, so zero is replaced too. The
    ''' three gaps only need to be non-negative, so a zero gap is kept. Example: TextHeightM 0
    ''' becomes 0.0025, TextGapM 0 stays 0, and TextGapM -1 becomes 0.000625.
    ''' </summary>
    Private Sub EskiFormatDimensionStilleriniMetreyeCevir(stiller As List(Of DimensionStyle))
        If stiller Is Nothing Then Return

        For Each stil As DimensionStyle In stiller


            If stil.TextHeightM <= 0 Then stil.TextHeightM = 0.0025F
            If stil.ArrowSizeM <= 0 Then stil.ArrowSizeM = 0.0025F
            If stil.TextGapM < 0 Then stil.TextGapM = 0.000625F
            If stil.ExtLineGapM < 0 Then stil.ExtLineGapM = 0.000625F
            If stil.ExtLineExtendM < 0 Then stil.ExtLineExtendM = 0.00125F
            If stil.Scale <= 0 Then stil.Scale = 1.0F
        Next
    End Sub

    ''' <summary>
    ''' Copies the styles and active names from both managers, then the form's state, into Current
    ''' before serializing. A failure shows an error message instead of throwing.
    ''' </summary>
    Public Sub Save()
        Try
            If TextStyleManager.Instance IsNot Nothing Then
                ' ToList takes a snapshot, so later changes to the manager's collection do not
                ' alter the list that gets serialized.
                Current.TextStyles = TextStyleManager.Instance.Styles.ToList()
                If TextStyleManager.Instance.ActiveStyle IsNot Nothing Then
                    Current.ActiveTextStyleName = TextStyleManager.Instance.ActiveStyle.Name
                End If
            End If

            If DimensionStyleManager.Instance IsNot Nothing Then
                Current.DimensionStyles = DimensionStyleManager.Instance.Styles.ToList()
                If DimensionStyleManager.Instance.ActiveStyle IsNot Nothing Then
                    Current.ActiveDimStyleName = DimensionStyleManager.Instance.ActiveStyle.Name
                End If
            End If


            Dim mainForm = Form1.CurrentForm
            If mainForm IsNot Nothing Then
                Current.BackgroundColorArgb = mainForm.PanelCanvas.BackColor.ToArgb()

                Current.ActiveUnit = mainForm.currentUnits.ToString()

                ' When no layer is active, "0" is stored as the layer name.
                Current.ActiveLayerName = If(mainForm.LayerManagerRef.AktifKatman IsNot Nothing,
                                             mainForm.LayerManagerRef.AktifKatman.Name,
                                             "0")


                Current.CurrentDrawingColor = mainForm.currentDrawingColor
                Current.CurrentDrawingLineType = mainForm.currentDrawingLineType
                Current.CurrentDrawingLineWeight = mainForm.currentDrawingLineWeight

                Current.ZoomHizi = mainForm.ZoomHizi
            End If


            Dim json As String = JsonSerializer.Serialize(Current, _options)
            File.WriteAllText(_settingsPath, json)

        Catch ex As Exception
            MessageBox.Show($"Ayarlar kaydedilemedi: {ex.Message}", "Hata", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Discards all current settings and rebuilds both style lists from the built-in defaults.
    ''' </summary>
    Private Sub CreateDefaults()
        Current = New UserSettings()
        CreateDefaultTextStyles()
        CreateDefaultDimensionStyles()
    End Sub

    Private Sub CreateDefaultTextStyles()
        ' Only "Standart" is marked read-only. It is also the default active text style and the
        ' text style every default dimension style refers to.
        Current.TextStyles.Add(New TextStyle("Standart", "Arial", 12, FontStyle.Regular, 0.25F) With {.IsReadOnly = True})
        Current.TextStyles.Add(New TextStyle("Başlık", "Arial", 18, FontStyle.Bold, 0.5F))
        Current.TextStyles.Add(New TextStyle("Not", "Arial", 9, FontStyle.Italic, 0.15F))
        Current.ActiveTextStyleName = "Standart"
    End Sub

    Private Sub CreateDefaultDimensionStyles()

        ' Scale values are relative to this 1/50 style and match each name's ratio divided by 50:
        ' 200/50 = 4.0, 20/50 = 0.4, 25/50 = 0.5. The sizes are identical across all four styles,
        ' so only Scale tells them apart.
        Current.DimensionStyles.Add(New DimensionStyle() With {
        .Name = "Plan (1/50)",
        .Scale = 1.0F,
           .TextHeightM = 0.0025F,
        .ArrowSizeM = 0.0025F,
        .TextGapM = 0.000625F,
        .ExtLineGapM = 0.000625F,
        .ExtLineExtendM = 0.00125F,
        .TextHorizontalAlignment = "Center",
        .TextVerticalAlignment = "Top",
        .TextStyleName = "Standart"
    })

        Current.DimensionStyles.Add(New DimensionStyle() With {
        .Name = "Vaziyet (1/200)",
        .Scale = 4.0F,
        .TextHeightM = 0.0025F,
        .ArrowSizeM = 0.0025F,
        .TextGapM = 0.000625F,
        .ExtLineGapM = 0.000625F,
        .ExtLineExtendM = 0.00125F,
        .TextHorizontalAlignment = "Center",
        .TextVerticalAlignment = "Top",
        .TextStyleName = "Standart"
    })

        Current.DimensionStyles.Add(New DimensionStyle() With {
        .Name = "Detay (1/20)",
        .Scale = 0.4F,
        .TextHeightM = 0.0025F,
        .ArrowSizeM = 0.0025F,
        .TextGapM = 0.000625F,
        .ExtLineGapM = 0.000625F,
        .ExtLineExtendM = 0.00125F,
        .TextHorizontalAlignment = "Center",
        .TextVerticalAlignment = "Top",
        .TextStyleName = "Standart"
    })

        Current.DimensionStyles.Add(New DimensionStyle() With {
        .Name = "Detay (1/25)",
        .Scale = 0.5F,
        .TextHeightM = 0.0025F,
        .ArrowSizeM = 0.0025F,
        .TextGapM = 0.000625F,
        .ExtLineGapM = 0.000625F,
        .ExtLineExtendM = 0.00125F,
        .TextHorizontalAlignment = "Center",
        .TextVerticalAlignment = "Top",
        .TextStyleName = "Standart"
    })

        ' Names one of the styles added above, so Load's name lookup finds it instead of falling
        ' back to the first.
        Current.ActiveDimStyleName = "Plan (1/50)"
    End Sub


End Class
