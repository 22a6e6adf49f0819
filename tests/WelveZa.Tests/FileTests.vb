Imports System.IO
Imports System.Text
Imports Microsoft.VisualBasic.ApplicationServices

''' <summary>
''' Tests the new, open, save, export, drop and exit file jobs, and the native and DXF formats that
''' these jobs rest on.
''' </summary>
Public Class FileTests

    ''' <summary>
    ''' Every letter here is outside ASCII, so an encoding mismatch on write or read changes the
    ''' string and fails an equality check.
    ''' </summary>
    Private Const Turkce As String = "Şişli Çarşı ğüöİı"

    ' ---------- helpers ----------

    Private Shared Function TempDir() As String
        ' A GUID in "N" format makes each folder unique. Every test that uses one deletes it
        ' recursively in its Finally block.
        Dim d = Path.Combine(Path.GetTempPath(), "welveza-file-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(d)
        Return d
    End Function

    ''' <summary>
    ''' Answers an open/save file dialog with a full path, and a message box with OK. The button is
    ''' pressed later, so a message raised while it is handled is answered too.
    ''' </summary>
    Private Shared Function FileDialogAnswer(filePath As String) As Action(Of Form)
        ' Mono's file dialog falls back to the Desktop folder when the folder it remembers is gone,
        ' and then refuses every file name while that folder does not exist.
        Directory.CreateDirectory(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory))
        Return Sub(d)
                   ' The file dialog's name box is its editable (DropDown) ComboBox. Having none
                   ' means the dialog is a message box.
                   Dim nameBox = AllControls(d).OfType(Of ComboBox)().FirstOrDefault(Function(c) c.DropDownStyle = ComboBoxStyle.DropDown)
                   If nameBox IsNot Nothing Then nameBox.Text = filePath
                   ' Save and open dialogs are told apart by whether any control text reads
                   ' "Save".
                   Dim button = If(nameBox Is Nothing, "OK", If(AllTexts(d).Contains("Save"), "Save", "Open"))
                   d.BeginInvoke(Sub() Press(d, button))
               End Sub
    End Function

    Private Shared Sub DrawLine(f As Form1, a As PointF, b As PointF)
        Type(f, "line")
        Click(f, a)
        Click(f, b)
        ' An empty command ends the line after its two points.
        Type(f, "")
    End Sub

    ''' <summary>Saves the drawing with Ctrl+S to filePath, then opens that file again with Ctrl+O.</summary>
    Private Shared Sub SaveAndReopen(f As Form1, filePath As String)
        ' Both dialogs get the same path, so Ctrl+O replaces the drawing with exactly what Ctrl+S
        ' wrote.
        Answering(FileDialogAnswer(filePath), Sub() PressKey(f, Keys.Control Or Keys.S))
        Answering(FileDialogAnswer(filePath), Sub() PressKey(f, Keys.Control Or Keys.O))
    End Sub

    ''' <summary>An ASCII DXF in the given encoding: code page 1254 as older Turkish CAD programs write it, or UTF-8.</summary>
    Private Shared Sub WriteAsciiDxf(filePath As String, enc As Encoding)
        ' Codes and values alternate. There is one layer table entry, "Kapı" with colour index 3,
        ' which the importer test expects back as Color.Green. Three entities follow: a line on
        ' that layer, a circle, and a text holding Turkce.
        Dim pairs = {"0", "SECTION", "2", "TABLES", "0", "TABLE", "2", "LAYER", "70", "1",
                     "0", "LAYER", "2", "Kapı", "62", "3", "0", "ENDTAB", "0", "ENDSEC",
                     "0", "SECTION", "2", "ENTITIES",
                     "0", "LINE", "8", "Kapı", "10", "0", "20", "0", "11", "10", "21", "0",
                     "0", "CIRCLE", "8", "0", "10", "5", "20", "5", "40", "2",
                     "0", "TEXT", "8", "0", "10", "1", "20", "-2", "40", "0.5", "1", Turkce,
                     "0", "ENDSEC", "0", "EOF"}
        ' Each code and each value goes on its own CRLF line, with a trailing CRLF. Only the
        ' chosen encoding changes the bytes of "Kapı" and Turkce.
        File.WriteAllText(filePath, String.Join(vbCrLf, pairs) & vbCrLf, enc)
    End Sub

    ''' <summary>A binary DXF as DXFBinaryImporter reads it: 22-byte sentinel, 2-byte codes, typed values.</summary>
    Private Shared Sub WriteBinaryDxf(filePath As String)
        ' String values use code page 1254, so "Kırmızı" and Turkce are single bytes per letter.
        Dim cp = Encoding.GetEncoding(1254)
        Using w As New BinaryWriter(File.Create(filePath))
            ' The sentinel is plain ASCII; ChrW(26) and ChrW(0) each become one byte.
            w.Write(Encoding.ASCII.GetBytes("AutoCAD Binary DXF" & vbCrLf & ChrW(26) & ChrW(0)))
            ' BinaryWriter writes each code as a 2-byte little-endian Short, and writes a string's
            ' 1254 bytes followed by a terminating zero byte.
            Dim s = Sub(code As Short, v As String)
                        w.Write(code) : w.Write(cp.GetBytes(v)) : w.Write(CByte(0))
                    End Sub
            ' Numeric values are 8-byte Doubles.
            Dim d = Sub(code As Short, v As Double)
                        w.Write(code) : w.Write(v)
                    End Sub
            ' Short values are written as 2 bytes.
            Dim n = Sub(code As Short, v As Short)
                        w.Write(code) : w.Write(v)
                    End Sub
            s(0, "SECTION") : s(2, "TABLES") : s(0, "TABLE") : s(2, "LAYER") : n(70, 1)
            s(0, "LAYER") : s(2, "Kırmızı") : n(62, 1) : s(0, "ENDTAB") : s(0, "ENDSEC")
            s(0, "SECTION") : s(2, "ENTITIES")
            s(0, "LINE") : s(330, "1F") : s(8, "Kırmızı") : n(370, 30) : d(10, 0) : d(20, 0) : d(11, 4) : d(21, 3)
            ' The vertex count 3 goes through the Integer overload (4 bytes), which the three
            ' helpers don't cover. Flag 1 marks the polyline closed, and the test expects 4 points
            ' back.
            s(0, "LWPOLYLINE") : s(8, "0") : w.Write(CShort(90)) : w.Write(3) : w.Write(CShort(70)) : w.Write(CShort(1))
            d(10, 9) : d(20, 0) : d(10, 11) : d(20, 0) : d(10, 10) : d(20, 2)
            s(0, "TEXT") : s(8, "0") : d(10, 0) : d(20, -1.5) : d(40, 0.5) : s(1, Turkce)
            s(0, "POLYLINE") : s(8, "0") : n(66, 1) : n(70, 1)
            ' The old-style polyline's three VERTEX records end with SEQEND. It too is expected
            ' back with 4 points.
            s(0, "VERTEX") : d(10, 20) : d(20, 0) : s(0, "VERTEX") : d(10, 22) : d(20, 0) : s(0, "VERTEX") : d(10, 21) : d(20, 2) : s(0, "SEQEND")
            ' The MTEXT text is split into "abc" and "def", which the test expects joined as
            ' "abcdef" at (50,60).
            s(0, "MTEXT") : s(8, "0") : d(10, 50) : d(20, 60) : d(40, 0.5) : d(11, 1) : d(21, 0) : s(3, "abc") : s(1, "def")
            s(0, "ENDSEC") : s(0, "EOF")
        End Using
    End Sub

    ' ---------- File jobs ----------

    <Fact>
    Public Sub NewDrawingAsksFirstAndThenEmptiesTheDrawing()
        Dim f = NewForm()
        Try
            DrawLine(f, New PointF(0, 0), New PointF(3, 1))
            CallPrivate(f, "SelectAllEntities")
            ' Answering "No" to the question keeps the drawing, so the line is still there.
            Answering(Sub(d) Press(d, "No"), Sub() PressKey(f, Keys.Control Or Keys.N))
            Assert.Single(f.Entities)
            Dim seen = Answering(Sub(d) Press(d, "Yes"), Sub() PressKey(f, Keys.Control Or Keys.N))
            ' Only the part of the recorded message before the first colon is compared.
            Assert.Equal("Yeni Çizim", seen.Single().Split(":"c)(0))
            Assert.Empty(f.Entities)
            ' Besides the entities, the selection count and the ACILANDOSYA field must be reset.
            Assert.Equal(0, DirectCast(GetField(f, "_selectionManager"), SelectionManager).Count)
            Assert.Equal("", GetField(f, "ACILANDOSYA"))
        Finally
            Close(f)
        End Try
    End Sub

    <Fact>
    Public Sub SaveWithCtrlSWritesTheChosenFileAndClearsTheUnsavedMark()
        Dim dir = TempDir()
        Dim f = NewForm()
        Try
            DrawLine(f, New PointF(0, 0), New PointF(3, 1))
            ' A trailing " *" in the title marks unsaved changes.
            Assert.EndsWith(" *", f.Text)
            Dim target = Path.Combine(dir, "a.jalmelio2d")
            Answering(FileDialogAnswer(target), Sub() PressKey(f, Keys.Control Or Keys.S))
            ' The saved file is read back through Jalmelio2dFileManager, not through the form.
            Assert.Equal("LineEntity", Jalmelio2dFileManager.Load(target).Entities.Single().Type)
            Assert.False(f.Text.EndsWith("*"))
            Assert.Contains(target, f.Text)
        Finally
            Close(f)
            Directory.Delete(dir, True)
        End Try
    End Sub

    <Fact>
    Public Sub SaveAsWritesSat2dWithCtrlShiftSAndDxfFromTheMenu()
        Dim dir = TempDir()
        Dim f = NewForm()
        Try
            DrawLine(f, New PointF(0, 0), New PointF(3, 1))
            Dim sat = Path.Combine(dir, "b.sat2d")
            Answering(FileDialogAnswer(sat), Sub() PressKey(f, Keys.Control Or Keys.Shift Or Keys.S))
            ' A .sat2d file must begin with the five ASCII bytes "SAT2D".
            Assert.Equal("SAT2D", Encoding.ASCII.GetString(File.ReadAllBytes(sat), 0, 5))
            Assert.Single(Jalmelio2dFileManager.LoadSat2d(sat).Entities)

            Dim dxf = Path.Combine(dir, "b.dxf")
            Dim menu = DirectCast(GetField(f, "FarkliKaydetToolStripMenuItem"), ToolStripMenuItem)
            Dim seen = Answering(FileDialogAnswer(dxf), Sub() menu.PerformClick())
            ' Several messages may appear, so the test only needs one of them to start with the
            ' success text.
            Assert.Contains(seen, Function(s) s.StartsWith("Kayıt Başarılı"))
            Assert.Contains("AcDbLine", File.ReadAllText(dxf))
            Assert.Contains(dxf, f.Text)
        Finally
            Close(f)
            Directory.Delete(dir, True)
        End Try
    End Sub

    <Fact>
    Public Sub OpenWithCtrlOLoadsADrawingWithItsLayers()
        Dim dir = TempDir()
        Dim file1 = Path.Combine(dir, "c.jalmelio2d")
        Dim lm As New LayerManager()
        lm.AddLayer(New Layer("Duvar", Color.Red, 0.4F, "Solid"))
        Dim ents As New List(Of Entity) From {New CircleEntity(New PointF(1, 1), 2) With {.Layer = "Duvar"}}
        ' The file is written before the form exists, with "Duvar" as a red layer that is also the
        ' active one.
        Jalmelio2dFileManager.Save(file1, ents, lm, "Duvar", "Meters")
        Dim f = NewForm()
        Try
            Answering(FileDialogAnswer(file1), Sub() PressKey(f, Keys.Control Or Keys.O))
            Dim c = f.Entities.OfType(Of CircleEntity)().Single()
            Assert.Equal(2.0F, c.Radius)
            Assert.Equal("Duvar", c.Layer)
            ' Colours are compared by ARGB, because Color equality also compares the named or
            ' unnamed state, so Color.Red would differ from an equal colour made from ARGB.
            Assert.Equal(Color.Red.ToArgb(), DirectCast(GetField(f, "LayerManagerRef"), LayerManager).GetLayerByName("Duvar").Color.ToArgb())
            Assert.Equal("Duvar", DirectCast(GetField(f, "LayerManagerRef"), LayerManager).AktifKatman.Name)
            Assert.Contains(file1, f.Text)
        Finally
            Close(f)
            Directory.Delete(dir, True)
        End Try
    End Sub

    <Fact>
    Public Sub DroppingADxfFileOpensIt()
        Dim dir = TempDir()
        Dim dxf = Path.Combine(dir, "d.dxf")
        WriteAsciiDxf(dxf, Encoding.GetEncoding(1254))
        Dim f = NewForm()
        Try
            ' A FileDrop of the .dxf path, with Effect starting at None.
            Dim accepted As New DragEventArgs(New DataObject(DataFormats.FileDrop, {dxf}), 0, 0, 0, DragDropEffects.All, DragDropEffects.None)
            CallPrivate(f, "Form1_DragEnter", f, accepted)
            Assert.Equal(DragDropEffects.Copy, accepted.Effect)
            ' Effect starts as Copy here, so reading None afterwards shows that the handler reset
            ' it for the .txt file.
            Dim refused As New DragEventArgs(New DataObject(DataFormats.FileDrop, {Path.Combine(dir, "x.txt")}), 0, 0, 0, DragDropEffects.All, DragDropEffects.Copy)
            CallPrivate(f, "Form1_DragEnter", f, refused)
            Assert.Equal(DragDropEffects.None, refused.Effect)

            ' A dropped file opens as Ctrl+O opens it: unsaved work is asked about, the drawing replaced
            DrawLine(f, New PointF(20, 20), New PointF(30, 20))
            ' "Yes" answers the unsaved-work question raised by the line just drawn.
            Dim seen = Answering(Sub(d) Press(d, "Yes"), Sub() CallPrivate(f, "Form1_DragDrop", f, accepted))
            Assert.Equal("Dosya Aç", seen.Single().Split(":"c)(0))
            ' 3 is the line, circle and text from the file; the drawn line is gone.
            Assert.Equal(3, f.Entities.Count)
            Assert.Equal(Turkce, f.Entities.OfType(Of TextEntity)().Single().TextString)
            Assert.Contains(dxf, f.Text)
        Finally
            Close(f)
            Directory.Delete(dir, True)
        End Try
    End Sub

    <Fact>
    Public Sub AFileNamedOnTheCommandLineOpensWhenTheFormIsShown()
        Dim dir = TempDir()
        Dim sat = Path.Combine(dir, "e.sat2d")
        Jalmelio2dFileManager.SaveSat2d(sat, New List(Of Entity) From {New PointEntity(3, 4)}, New LayerManager(), "0", "Meters")
        ' The application class is found by name and built with its non-public constructor,
        ' because Activator gets True for nonPublic.
        Dim appType = GetType(Form1).Assembly.GetType("WelveZa.My.MyApplication")
        Dim app = Activator.CreateInstance(appType, True)
        ' A missing .dxf, a .txt and an existing .sat2d: only the last is expected to open.
        Dim args As New ObjectModel.ReadOnlyCollection(Of String)({Path.Combine(dir, "yok.dxf"), Path.Combine(dir, "x.txt"), sat})
        CallPrivate(app, "MyApplication_Startup", app, New StartupEventArgs(args))
        Dim f = NewForm()
        Try
            Assert.Equal(New PointF(3, 4), f.Entities.OfType(Of PointEntity)().Single().Position)
            Assert.Contains(sat, f.Text)
            ' After the form has opened the file, no path is left pending.
            Assert.Null(CallPrivate(appType, "GetPendingFilePath"))
            ' A file that can't be read leaves a new drawing with its layers, under no file name.
            Dim bad = Path.Combine(dir, "bozuk.jalmelio2d")
            File.WriteAllText(bad, "bozuk")
            ' Exactly one message is shown, and it is closed without pressing a button.
            Assert.Single(Answering(Sub(d) d.Close(), Sub() f.OpenFileFromCommandLine(bad)))
            Assert.DoesNotContain(bad, f.Text)
            ' The failed open leaves the default active layer "0".
            Assert.Equal("0", DirectCast(GetField(f, "LayerManagerRef"), LayerManager).AktifKatman.Name)
        Finally
            Close(f)
            Directory.Delete(dir, True)
        End Try
    End Sub

    <Fact>
    Public Sub CtrlEExportsTheDrawingAsDxf()
        Dim dir = TempDir()
        Dim f = NewForm()
        Try
            DrawLine(f, New PointF(0, 0), New PointF(3, 1))
            Dim dxf = Path.Combine(dir, "f.dxf")
            Answering(FileDialogAnswer(dxf), Sub() PressKey(f, Keys.Control Or Keys.E))
            Dim text = File.ReadAllText(dxf)
            ' The test checks that the exported text contains this header string.
            Assert.Contains("AC1015", text)
            ' Importing the export again yields exactly one LineEntity.
            Assert.IsType(Of LineEntity)(DxfImporter.ImportFromDxf(dxf, New LayerManager()).Single())
        Finally
            Close(f)
            Directory.Delete(dir, True)
        End Try
    End Sub

    <Fact>
    Public Sub ExitAsksAboutUnsavedWorkAndCancelKeepsTheProgramOpen()
        Dim f = NewForm()
        Try
            DrawLine(f, New PointF(0, 0), New PointF(3, 1))
            ' "Cancel" answers the unsaved-changes question and keeps the form alive.
            Dim seen = Answering(Sub(d) Press(d, "Cancel"), Sub() Type(f, "exit"))
            Assert.StartsWith("Kaydedilmemiş Değişiklikler", seen.Single())
            Assert.False(f.IsDisposed)
            ' "No" exits without saving, which disposes the form.
            Answering(Sub(d) Press(d, "No"), Sub() Type(f, "exit"))
            Assert.True(f.IsDisposed)
        Finally
            Close(f)
        End Try
    End Sub

    <Fact>
    Public Sub AMadeBlockIsSavedAndOpensWithItsShapes()
        Dim dir = TempDir()
        Dim f = NewForm()
        Try
            DrawLine(f, New PointF(0, 0), New PointF(3, 1))
            DrawLine(f, New PointF(0, 2), New PointF(3, 2))
            CallPrivate(f, "SelectAllEntities")
            PressKey(f, Keys.Control Or Keys.B)
            SaveAndReopen(f, Path.Combine(dir, "blok.jalmelio2d"))
            ' After the round trip the block comes back as a BlockEntity, not as the
            ' BlockReference that Ctrl+B made.
            Dim b = f.Entities.OfType(Of BlockEntity)().Single()
            Assert.Equal(2, b.Entities.OfType(Of LineEntity)().Count())
            Assert.Single(f.Entities)
        Finally
            Close(f)
            Directory.Delete(dir, True)
        End Try
    End Sub

    <Fact>
    Public Sub AHatchIsSavedAndOpensWithItsIslandScaleAndAngle()
        Dim dir = TempDir()
        Dim f = NewForm()
        Try
            Add(f, New RectangleEntity(New RectangleF(0, 0, 10, 10)) With {.Layer = "0"})
            Add(f, New RectangleEntity(New RectangleF(4, 4, 2, 2)) With {.Layer = "0"})
            ' The hatch dialog opens when "inhatch2" is typed. Its numeric fields are set to scale
            ' 2 and angle 30 before "Tamam" is pressed.
            Answering(Sub(d)
                          Dim num = AllControls(d).OfType(Of NumericUpDown)()
                          num.Single(Function(c) c.Name = "numScale").Value = 2D
                          num.Single(Function(c) c.Name = "numAngle").Value = 30D
                          Press(d, "Tamam")
                      End Sub, Sub() Type(f, "inhatch2"))
            ' (1,1) lies inside the outer square and outside the island, so two boundary loops are
            ' expected: the outer square and the hole.
            Click(f, New PointF(1, 1))
            SaveAndReopen(f, Path.Combine(dir, "tarama.sat2d"))
            Dim h = f.Entities.OfType(Of HatchEntity)().Single()
            Assert.Equal(2, h.BoundaryLoops.Count)
            Assert.Equal({2.0F, 30.0F}, {h.PatternScale, h.PatternAngle})
        Finally
            Close(f)
            Directory.Delete(dir, True)
        End Try
    End Sub

    <Fact>
    Public Sub ALinearDimensionIsSavedAndOpensWithItsStyle()
        Dim dir = TempDir()
        Dim f = NewForm()
        ' The style manager is a shared Instance, so its active style is restored in Finally to
        ' keep other tests unaffected.
        Dim mgr = DimensionStyleManager.Instance
        Dim oldActive = mgr.ActiveStyle
        Try
            Dim combo = DirectCast(GetField(f, "Cmbx_DimStyles"), ComboBox)
            combo.SelectedItem = combo.Items.Cast(Of DimensionStyle)().Single(Function(s) s.Name = "Detay (1/25)")
            ' Setting SelectedItem from code does not raise SelectionChangeCommitted, so the
            ' handler is called directly.
            CallPrivate(f, "Cmbx_DimStyles_SelectionChangeCommitted", combo, EventArgs.Empty)
            Type(f, "dimlinear")
            Click(f, New PointF(0, 0))
            Click(f, New PointF(2, 0))
            Click(f, New PointF(1, 1))
            ' The active style is changed before saving, so the reloaded name can only come from
            ' the file.
            mgr.ActiveStyle = mgr.Styles.Single(Function(s) s.Name = "Plan (1/50)")
            SaveAndReopen(f, Path.Combine(dir, "olcu.jalmelio2d"))
            Assert.Equal("Detay (1/25)", f.Entities.OfType(Of LinearDimensionEntity)().Single().DimensionStyleName)
        Finally
            mgr.ActiveStyle = oldActive
            Close(f)
            Directory.Delete(dir, True)
        End Try
    End Sub

    ' ---------- rules the file jobs rest on ----------

    <Fact>
    Public Sub NativeFormatsRoundTripEveryDrawnKind()
        Dim dir = TempDir()
        Dim lm As New LayerManager()
        ' The layer is set with Locked, and the loaded layer records report it as IsLocked.
        lm.AddLayer(New Layer("Kapı", Color.Green, 0.5F, "Dash") With {.Locked = True})
        ' 13 entities, one of each kind. Later asserts index them by position in this list, 0 to
        ' 12.
        Dim ents As New List(Of Entity) From {
            New LineEntity(New PointF(0, 0), New PointF(1, 2)) With {.Layer = "Kapı", .Color = "Red"},
            New ArcEntity(New PointF(1, 1), 2, 10, 80),
            New CircleEntity(New PointF(2, 2), 1.5F),
            New EllipseEntity(New PointF(0, 0), New PointF(3, 0), 0.5F, 0, 360),
            New RectangleEntity(New RectangleF(0, 0, 2, 1)),
            New PolylineEntity(New List(Of PointF) From {New PointF(0, 0), New PointF(1, 0), New PointF(1, 1)}, True),
            New PolygonEntity(New PointF(5, 5), 2, 5, 15),
            New MultilineEntity(New List(Of PointF) From {New PointF(0, 0), New PointF(4, 0)}, 0.3F, 3),
            New SplineEntity(New List(Of PointF) From {New PointF(0, 0), New PointF(1, 2), New PointF(3, 1), New PointF(4, 3)}, 3),
            New PointEntity(7, 8),
            New TextEntity(New PointF(1, 1), Turkce) With {.TextHeight = 0.4F},
            New MTextEntity(New PointF(2, 2), "bir" & vbLf & "iki") With {.MTextWidth = 3, .LineSpacingFactor = 1.5F, .AttachmentPoint = 5},
            New AlignedDimensionEntity(New PointF(4, 3), New PointF(0, 0)) With {.ScreenEnd = New PointF(0, 0)}}
        Try
            Dim json = Path.Combine(dir, "g.jalmelio2d")
            Dim sat = Path.Combine(dir, "g.sat2d")
            Jalmelio2dFileManager.Save(json, ents, lm, "Kapı", "Meters")
            Jalmelio2dFileManager.SaveSat2d(sat, ents, lm, "Kapı", "Meters")
            ' Empty skipped counts show that both saves wrote every entity.
            Assert.Empty(Jalmelio2dFileManager.SkippedCounts)
            For Each loaded In {Jalmelio2dFileManager.Load(json), Jalmelio2dFileManager.LoadSat2d(sat)}
                Assert.Equal("Kapı", loaded.ActiveLayer)
                Assert.True(loaded.Layers.Single(Function(l) l.Name = "Kapı").IsLocked)
                ' Loaded entries are records that DeserializeEntity turns back into entities.
                Dim back = loaded.Entities.Select(Function(e) Jalmelio2dFileManager.DeserializeEntity(e)).ToList()
                ' Both formats must keep every type in the original order.
                Assert.Equal(ents.Select(Function(e) e.GetType()), back.Select(Function(e) e.GetType()))
                Assert.Equal("Red", back(0).Color)
                Assert.Equal(New PointF(1, 2), DirectCast(back(0), LineEntity).EndPoint)
                Assert.Equal(80.0F, DirectCast(back(1), ArcEntity).EndAngle)
                Assert.Equal(5, DirectCast(back(6), PolygonEntity).Sides)
                Assert.Equal(3, DirectCast(back(7), MultilineEntity).NumberOfLines)
                Assert.Equal(4, DirectCast(back(8), SplineEntity).ControlPoints.Count)
                Assert.Equal(Turkce, DirectCast(back(10), TextEntity).TextString)
                Dim mt = DirectCast(back(11), MTextEntity)
                Assert.Equal({3.0F, 1.5F}, {mt.MTextWidth, mt.LineSpacingFactor})
                Assert.Equal(5, mt.AttachmentPoint)
                Assert.Equal(New PointF(0, 0), DirectCast(back(12), AlignedDimensionEntity).ScreenEnd)
            Next
        Finally
            Directory.Delete(dir, True)
        End Try
    End Sub

    <Fact>
    Public Sub DxfExportIsCp1254AndImportsBackAsTheSameKinds()
        Dim dir = TempDir()
        Dim f = NewForm()
        Try
            f.Entities.AddRange({
                New LineEntity(New PointF(0, 0), New PointF(1, 2)) With {.Layer = "0", .LineWeight = 0.3F, .LineWeightIsByLayer = False},
                New CircleEntity(New PointF(2, 2), 1.5F) With {.Layer = "0"},
                New ArcEntity(New PointF(1, 1), 2, 10, 80) With {.Layer = "0"},
                New EllipseEntity(New PointF(0, 0), New PointF(3, 0), 0.5F, 0, 360) With {.Layer = "0"},
                New PolylineEntity(New List(Of PointF) From {New PointF(0, 0), New PointF(1, 0), New PointF(1, 1)}, False) With {.Layer = "0"},
                New SplineEntity(New List(Of PointF) From {New PointF(0, 0), New PointF(1, 2), New PointF(3, 1), New PointF(4, 3)}, 3) With {.Layer = "0"},
                New PointEntity(7, 8) With {.Layer = "0"},
                New TextEntity(New PointF(1, 1), Turkce) With {.Layer = "0", .TextHeight = 0.4F},
                New EllipseEntity(New PointF(0, 0), New PointF(3, 0), 0.5F, 180, 180) With {.Layer = "0"}})
            Dim dxf = Path.Combine(dir, "h.dxf")
            ' The export ends with a message, which is answered with OK.
            Answering(Sub(d) Press(d, "OK"), Sub() CallPrivate(f, "ExportToDXF", dxf))
            Dim bytes = File.ReadAllBytes(dxf)
            ' The text decodes correctly as code page 1254 but not as UTF-8, which shows the file
            ' is single-byte 1254.
            Assert.Contains(Turkce, Encoding.GetEncoding(1254).GetString(bytes))
            Assert.DoesNotContain(Turkce, Encoding.UTF8.GetString(bytes))

            Dim back = DxfImporter.ImportFromDxf(dxf, New LayerManager())
            ' All nine entities come back as the same types, in order.
            Assert.Equal({GetType(LineEntity), GetType(CircleEntity), GetType(ArcEntity), GetType(EllipseEntity),
                          GetType(PolylineEntity), GetType(SplineEntity), GetType(PointEntity), GetType(TextEntity), GetType(EllipseEntity)},
                         back.Select(Function(e) e.GetType()))
            ' The explicit line weight of 0.3 survives because it is not set ByLayer.
            Assert.Equal(0.3F, back(0).LineWeight, 3)
            Assert.Equal(1.5F, DirectCast(back(1), CircleEntity).Radius, 3)
            Assert.Equal(Turkce, DirectCast(back(7), TextEntity).TextString)
            For Each el In {DirectCast(back(3), EllipseEntity), DirectCast(back(8), EllipseEntity)} ' full ellipses keep a full sweep
                Assert.Equal(360.0F, el.EndAngle - el.StartAngle, 1)
            Next

            ' An aligned dimension drawn right to left exports its text upright
            f.Entities.Add(New AlignedDimensionEntity(New PointF(12, 12), New PointF(2, 2)) With {.Layer = "0"})
            Answering(Sub(d) Press(d, "OK"), Sub() CallPrivate(f, "ExportToDXF", dxf))
            Dim lines = File.ReadAllLines(dxf, Encoding.GetEncoding(1254)).Select(Function(l) l.Trim()).ToList()
            ' The last TEXT belongs to the dimension. Its "50" code line is searched for from
            ' there, and the value follows on the next line.
            Dim textAt = lines.FindLastIndex(Function(l) l = "TEXT")
            ' From (12,12) to (2,2) the direction is 225 degrees. Turned by 180 degrees, that
            ' gives the expected 45.
            Assert.Equal("45", lines(lines.FindIndex(textAt, Function(l) l = "50") + 1))
        Finally
            Close(f)
            Directory.Delete(dir, True)
        End Try
    End Sub

    <Fact>
    Public Sub DxfImporterReadsTurkishTextInUtf8AndCp1254AndTheBinaryFormat()
        Dim dir = TempDir()
        Try
            For Each enc In {Encoding.GetEncoding(1254), New UTF8Encoding(False)}
                ' WebName gives each encoding its own file name.
                Dim dxf = Path.Combine(dir, enc.WebName & ".dxf")
                WriteAsciiDxf(dxf, enc)
                Dim lm As New LayerManager()
                Dim ents = DxfImporter.ImportFromDxf(dxf, lm)
                Assert.Equal(Turkce, ents.OfType(Of TextEntity)().Single().TextString)
                Assert.Equal("Kapı", ents.OfType(Of LineEntity)().Single().Layer)
                Assert.Equal(Color.Green.ToArgb(), lm.GetLayerByName("Kapı").Color.ToArgb())
                ' Importing must not create placeholder layers named "Layer_…".
                Assert.DoesNotContain(lm.Katmanlar, Function(l) l.Name.StartsWith("Layer_"))
            Next

            Dim bin = Path.Combine(dir, "bin.dxf")
            WriteBinaryDxf(bin)
            Dim f = NewForm()
            Try
                ' The binary file opens through the form, so its layers land in LayerManagerRef.
                f.OpenFileFromCommandLine(bin)
                ' LINE, LWPOLYLINE, TEXT, POLYLINE and MTEXT come back as Line, Polyline, Text,
                ' Polyline and Text.
                Assert.Equal({GetType(LineEntity), GetType(PolylineEntity), GetType(TextEntity), GetType(PolylineEntity), GetType(TextEntity)},
                             f.Entities.Select(Function(e) e.GetType()))
                Assert.Equal(4, DirectCast(f.Entities(1), PolylineEntity).Points.Count) ' closed: first point repeated
                Assert.Equal(4, DirectCast(f.Entities(3), PolylineEntity).Points.Count)
                Assert.Equal(Turkce, DirectCast(f.Entities(2), TextEntity).TextString)
                ' The MTEXT record is read back as a plain TextEntity.
                Dim mt = DirectCast(f.Entities(4), TextEntity)
                Assert.Equal(New PointF(50, 60), mt.Position)
                Assert.Equal("abcdef", mt.TextString)
                Assert.DoesNotContain(DirectCast(GetField(f, "LayerManagerRef"), LayerManager).Katmanlar, Function(l) l.Name.StartsWith("Layer_"))
                ' Colour index 1 on "Kırmızı" is expected as Color.Red.
                Assert.Equal(Color.Red.ToArgb(), DirectCast(GetField(f, "LayerManagerRef"), LayerManager).GetLayerByName("Kırmızı").Color.ToArgb())
            Finally
                Close(f)
            End Try
        Finally
            Directory.Delete(dir, True)
        End Try
    End Sub

    <Fact>
    Public Sub FilesThatAreNotDrawingsAreRefusedWithAMessage()
        Dim dir = TempDir()
        Dim f = NewForm()
        Try
            Dim names = {"x.dxf", "x.jalmelio2d", "x.sat2d"}
            For Each n In names
                ' Plain text lines under drawing file extensions.
                File.WriteAllText(Path.Combine(dir, n), "bu bir çizim değil" & vbLf & "hiç değil" & vbLf)
            Next
            Dim binNoEntities = Path.Combine(dir, "y.dxf")
            ' The sentinel is followed by junk, with no sections at all.
            File.WriteAllBytes(binNoEntities, Encoding.ASCII.GetBytes("AutoCAD Binary DXF" & vbCrLf & ChrW(26) & ChrW(0) & "junk"))
            Dim seen As New List(Of String)
            For Each p In names.Select(Function(n) Path.Combine(dir, n)).Concat({binNoEntities})
                seen.AddRange(Answering(Sub(d) Press(d, "OK"), Sub() f.OpenFileFromCommandLine(p)))
            Next
            ' Each of the four files must raise exactly one message, recorded as "Hata: OK".
            Assert.Equal(Enumerable.Repeat("Hata: OK", 4), seen)
            ' None of the refused files adds an entity.
            Assert.Empty(f.Entities)
        Finally
            Close(f)
            Directory.Delete(dir, True)
        End Try
    End Sub

End Class
