''' <summary>
''' Checks that quick select on colour Blue takes an entity whose own colour is Blue and a ByLayer
''' entity on a layer whose colour is blue. It must skip a Red entity on that blue layer and a
''' ByLayer entity on the red layer. The dialog is answered by setting its two combo boxes and
''' pressing Tamam, and the result is read from the form's private selection manager.
''' </summary>
Public Class QuickSelectTests

    <Fact>
    Public Sub QuickSelectPicksTheEntitiesWhoseColourMatchesByLayerToo()
        Dim f = NewForm()
        Try
            Dim lm = DirectCast(GetField(f, "LayerManagerRef"), LayerManager)
            lm.AddLayer(New Layer("Duvar", Color.Red, 0.25F, "Continuous"))
            ' Blue built from ARGB, as a layer colour loaded from a file is, not the named Color.Blue.
            lm.AddLayer(New Layer("Kapi", Color.FromArgb(0, 0, 255), 0.25F, "Continuous"))
            ' Adds a 10-unit line with the given layer and colour name and returns it, so the
            ' wanted entities can be compared later.
            Dim cizgi = Function(katman As String, renk As String) Add(f, New LineEntity(New PointF(0, 0), New PointF(10, 0)) With {.Layer = katman, .Color = renk})
            cizgi("Duvar", "ByLayer")
            Dim duvarMavi = cizgi("Duvar", "Blue")
            cizgi("Kapi", "Red")
            Dim kapiByLayer = cizgi("Kapi", "ByLayer")

            ' qs: Renk = Blue, Tamam
            Answering(Sub(d)
                          ' Keyed by Name so the two combos are found whatever their order on the
                          ' dialog.
                          Dim combos = AllControls(d).OfType(Of ComboBox)().ToDictionary(Function(c) c.Name)
                          combos("CmbOzellik").SelectedItem = QuickSelectForm.OzellikRenk
                          combos("CmbDeger").SelectedItem = "Blue"
                          Press(d, "Tamam")
                      End Sub, Sub() Type(f, "qs"))

            ' Expected in the order drawn: the Blue line on Duvar, then the ByLayer line on Kapi.
            Assert.Equal(New Entity() {duvarMavi, kapiByLayer}, DirectCast(GetField(f, "_selectionManager"), SelectionManager).Selected.ToArray())
        Finally
            Close(f)
        End Try
    End Sub

End Class
