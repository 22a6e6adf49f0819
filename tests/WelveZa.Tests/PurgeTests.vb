''' <summary>
''' Tests purge against the shared TextStyleManager.Instance, DimensionStyleManager.Instance and
''' BlockManager.Blocks, so each test copies their contents first and puts them back in Finally,
''' where later tests would otherwise see trimmed lists. The first test seeds an active, a used and
''' an unused item of each kind (layers, text styles, dimension styles, blocks). It then runs the
''' purge command through its dialogs and checks that only the unused items go. The other two call
''' PurgeManager.PurgeAll directly with its kind flags: one checks that kinds left off survive, the
''' other that a block referenced only from another used block counts as used.
''' </summary>
Public Class PurgeTests

    <Fact>
    Public Sub PurgeRemovesOnlyTheUnusedDefinitions()
        Dim ts = TextStyleManager.Instance, ds = DimensionStyleManager.Instance
        ' ToList copies the list now, before Clear empties it below; the copy is what the Finally
        ' block adds back.
        Dim oldTs = ts.Styles.ToList(), oldActiveTs = ts.ActiveStyle
        Dim oldDs = ds.Styles.ToList(), oldActiveDs = ds.ActiveStyle
        ' The dictionary is snapshotted as key/value pairs so Finally can re-add each entry by
        ' key.
        Dim oldBlocks = BlockManager.Blocks.ToList()
        Dim f = NewForm()
        Try
            ts.Styles.Clear()
            ' Nothing uses Standart, but IsReadOnly must keep it; the expected style list after
            ' purge still starts with it.
            ts.Styles.Add(New TextStyle("Standart", "Arial", 12, FontStyle.Regular, 0.25F) With {.IsReadOnly = True})
            ts.Styles.Add(New TextStyle("ActiveTS", "Arial", 12, FontStyle.Regular, 0.25F))
            ts.Styles.Add(New TextStyle("UsedTS", "Arial", 12, FontStyle.Regular, 0.25F))
            ts.Styles.Add(New TextStyle("UnusedTS", "Arial", 12, FontStyle.Regular, 0.25F))
            ' Styles(1) makes ActiveTS the active style, which alone keeps it, since no entity
            ' uses it.
            ts.ActiveStyle = ts.Styles(1)
            ds.Styles.Clear()
            For Each n In {"ActiveDS", "UsedDS", "UnusedDS"}
                ds.Styles.Add(New DimensionStyle With {.Name = n})
            Next
            ' ActiveDS is likewise kept only by being active.
            ds.ActiveStyle = ds.Styles(0)
            BlockManager.Blocks.Clear()
            Dim usedBlock As New Block("UsedBlk", PointF.Empty)
            ' The line inside UsedBlk is on InBlock, so InBlock must count as used through a used
            ' block's contents, not only through the drawing's entities.
            usedBlock.Entities.Add(New LineEntity(New PointF(0, 0), New PointF(1, 0)) With {.Layer = "InBlock"})
            BlockManager.Blocks("UsedBlk") = usedBlock
            BlockManager.Blocks("UnusedBlk") = New Block("UnusedBlk", PointF.Empty)

            ' The form's layer manager is private and is read by reflection.
            Dim lm = DirectCast(GetField(f, "LayerManagerRef"), LayerManager)
            lm.TumKatmanlar.RemoveAll(Function(l) l.Name <> "0") ' the program's starting layers
            For Each n In {"Active", "Used", "InBlock", "Unused"}
                lm.AddLayer(New Layer(n, Color.Black, 0.25F, "Continuous"))
            Next
            ' Active has no entities; being the current layer is what must keep it.
            lm.AktifKatman = lm.GetLayerByName("Active")
            Dim dimEnt As New LinearDimensionEntity(New PointF(0, 0), New PointF(1, 0))
            dimEnt.DimensionStyleName = "UsedDS"
            ' Each entity marks one item as used: the line uses layer Used, the text uses UsedTS
            ' through FontFamily, the dimension uses UsedDS, and the reference uses UsedBlk.
            f.Entities.AddRange({
                New LineEntity(New PointF(0, 0), New PointF(1, 1)) With {.Layer = "Used"},
                New TextEntity(New PointF(0, 0), "a") With {.FontFamily = "UsedTS", .Layer = "0"},
                dimEnt,
                New BlockReference() With {.BlockName = "UsedBlk", .Layer = "0"}})
            ' The dimension sits on 0 like the text and the reference, so it keeps no other layer
            ' alive.
            dimEnt.Layer = "0"

            ' purge: the dialog lists what goes, Temizle (PURGE) and Yes remove it
            Dim preview As String() = Nothing
            ' The PurgeForm is read and then confirmed; every other dialog, such as the
            ' confirmation that follows, is answered Yes.
            Answering(Sub(d)
                          If TypeOf d Is PurgeForm Then
                              ' Single expects exactly one ListBox on the dialog; its items are
                              ' the preview lines checked below.
                              preview = AllControls(d).OfType(Of ListBox)().Single().Items.Cast(Of String)().ToArray()
                              ' pressed after this answer returns, so the confirmation it opens is answered too
                              d.BeginInvoke(Sub() Press(d, "Temizle (PURGE)"))
                          Else
                              Press(d, "Yes")
                          End If
                      End Sub, Sub() Type(f, "purge"))

            ' One line per unused item, grouped as layers, text styles, dimension styles, then
            ' blocks.
            Assert.Equal({"[KATMAN] 'Unused'", "[YAZI STİLİ] 'UnusedTS'", "[ÖLÇÜ STİLİ] 'UnusedDS'", "[BLOK] 'UnusedBlk'"}, preview)
            ' Only Unused is gone; InBlock survives through the line inside UsedBlk.
            Assert.Equal({"0", "Active", "InBlock", "Used"}, lm.TumKatmanlar.Select(Function(l) l.Name))
            Assert.Equal({"Standart", "ActiveTS", "UsedTS"}, ts.Styles.Select(Function(s) s.Name))
            Assert.Equal({"ActiveDS", "UsedDS"}, ds.Styles.Select(Function(s) s.Name))
            Assert.Equal({"UsedBlk"}, BlockManager.Blocks.Keys)
            ' One removal per kind, matching the four preview lines.
            Assert.Equal("PURGE tamamlandı: 1 katman, 1 yazı stili, 1 ölçü stili, 1 blok silindi", Status(f))
        Finally
            ' Runs even after a failed assertion, so the shared managers get back their earlier
            ' contents.
            Close(f)
            ts.Styles.Clear() : ts.Styles.AddRange(oldTs) : ts.ActiveStyle = oldActiveTs
            ds.Styles.Clear() : ds.Styles.AddRange(oldDs) : ds.ActiveStyle = oldActiveDs
            BlockManager.Blocks.Clear()
            For Each kv In oldBlocks
                BlockManager.Blocks(kv.Key) = kv.Value
            Next
        End Try
    End Sub

    <Fact>
    Public Sub PurgeAllLeavesTheKindsNotChosen()
        Dim ds = DimensionStyleManager.Instance
        Dim oldDs = ds.Styles.ToList(), oldActiveDs = ds.ActiveStyle
        Try
            ' Added on top of the existing styles with nothing using it, so only the
            ' dimension-style flag being off can keep it.
            ds.Styles.Add(New DimensionStyle With {.Name = "UnusedDS"})
            ' PurgeAll takes the manager as an argument, so a fresh one is enough; it starts with
            ' layer 0.
            Dim lm As New LayerManager()
            lm.AddLayer(New Layer("Unused", Color.Black, 0.25F, "Continuous"))
            ' With an empty entity list every layer but 0 is unused; only the first flag, which
            ' covers layers, is True.
            Dim r = PurgeManager.PurgeAll(New List(Of Entity), lm, True, False, False, False)
            Assert.Equal({"0"}, lm.TumKatmanlar.Select(Function(l) l.Name))
            Assert.Contains(ds.Styles, Function(s) s.Name = "UnusedDS")
            ' 1 is the Unused layer alone; the unused dimension style is not counted because its
            ' kind was off.
            Assert.Equal(1, r.TotalCount)
        Finally
            ds.Styles.Clear() : ds.Styles.AddRange(oldDs) : ds.ActiveStyle = oldActiveDs
        End Try
    End Sub

    <Fact>
    Public Sub PurgeAllKeepsABlockUsedOnlyInsideAnotherBlock()
        Dim oldBlocks = BlockManager.Blocks.ToList()
        Try
            BlockManager.Blocks.Clear()
            Dim outer As New Block("Outer", PointF.Empty)
            ' Outer holds a reference to Inner, and Inner holds only a line; the drawing refers to
            ' Outer only.
            outer.Entities.Add(New BlockReference With {.BlockName = "Inner"})
            BlockManager.Blocks("Outer") = outer
            Dim inner As New Block("Inner", PointF.Empty)
            inner.Entities.Add(New LineEntity(New PointF(0, 0), New PointF(1, 0)))
            BlockManager.Blocks("Inner") = inner
            ' Only the last flag, blocks, is set; no drawing entity names Inner, so purge must
            ' follow references inside used blocks to keep it.
            Dim r = PurgeManager.PurgeAll(New List(Of Entity) From {New BlockReference With {.BlockName = "Outer"}}, New LayerManager(), False, False, False, True)
            Assert.Equal({"Outer", "Inner"}, BlockManager.Blocks.Keys)
            Assert.Equal(0, r.BlocksPurged)
        Finally
            BlockManager.Blocks.Clear()
            For Each kv In oldBlocks
                BlockManager.Blocks(kv.Key) = kv.Value
            Next
        End Try
    End Sub

End Class
