Public Class PurgeTests

    <Fact>
    Public Sub PurgeAllRemovesOnlyTheUnusedDefinitions()
        Dim ts = TextStyleManager.Instance, ds = DimensionStyleManager.Instance
        Dim oldTs = ts.Styles.ToList(), oldActiveTs = ts.ActiveStyle
        Dim oldDs = ds.Styles.ToList(), oldActiveDs = ds.ActiveStyle
        Dim oldBlocks = BlockManager.Blocks.ToList()
        Try
            ts.Styles.Clear()
            ts.Styles.Add(New TextStyle("Standart", "Arial", 12, FontStyle.Regular, 0.25F) With {.IsReadOnly = True})
            ts.Styles.Add(New TextStyle("ActiveTS", "Arial", 12, FontStyle.Regular, 0.25F))
            ts.Styles.Add(New TextStyle("UsedTS", "Arial", 12, FontStyle.Regular, 0.25F))
            ts.Styles.Add(New TextStyle("UnusedTS", "Arial", 12, FontStyle.Regular, 0.25F))
            ts.ActiveStyle = ts.Styles(1)
            ds.Styles.Clear()
            For Each n In {"ActiveDS", "UsedDS", "UnusedDS"}
                ds.Styles.Add(New DimensionStyle With {.Name = n})
            Next
            ds.ActiveStyle = ds.Styles(0)
            BlockManager.Blocks.Clear()
            Dim usedBlock As New Block("UsedBlk", PointF.Empty)
            usedBlock.Entities.Add(New LineEntity(New PointF(0, 0), New PointF(1, 0)) With {.Layer = "InBlock"})
            BlockManager.Blocks("UsedBlk") = usedBlock
            BlockManager.Blocks("UnusedBlk") = New Block("UnusedBlk", PointF.Empty)

            Dim lm As New LayerManager()
            For Each n In {"Active", "Used", "InBlock", "Unused"}
                lm.AddLayer(New Layer(n, Color.Black, 0.25F, "Continuous"))
            Next
            lm.AktifKatman = lm.GetLayerByName("Active")
            Dim dimEnt As New LinearDimensionEntity(New PointF(0, 0), New PointF(1, 0))
            dimEnt.DimensionStyleName = "UsedDS"
            Dim entities As New List(Of Entity) From {
                New LineEntity(New PointF(0, 0), New PointF(1, 1)) With {.Layer = "Used"},
                New TextEntity(New PointF(0, 0), "a") With {.FontFamily = "UsedTS", .Layer = "0"},
                dimEnt,
                New BlockReference() With {.BlockName = "UsedBlk", .Layer = "0"}}
            dimEnt.Layer = "0"

            Dim r = PurgeManager.PurgeAll(entities, lm, True, True, True, True)

            Assert.Equal({"0", "Active", "Used", "InBlock"}, lm.TumKatmanlar.Select(Function(l) l.Name))
            Assert.Equal({"Standart", "ActiveTS", "UsedTS"}, ts.Styles.Select(Function(s) s.Name))
            Assert.Equal({"ActiveDS", "UsedDS"}, ds.Styles.Select(Function(s) s.Name))
            Assert.Equal({"UsedBlk"}, BlockManager.Blocks.Keys)
            Assert.Equal({1, 1, 1, 1, 4}, {r.LayersPurged, r.TextStylesPurged, r.DimStylesPurged, r.BlocksPurged, r.TotalCount})
        Finally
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
            ds.Styles.Add(New DimensionStyle With {.Name = "UnusedDS"})
            Dim lm As New LayerManager()
            lm.AddLayer(New Layer("Unused", Color.Black, 0.25F, "Continuous"))
            Dim r = PurgeManager.PurgeAll(New List(Of Entity), lm, True, False, False, False)
            Assert.Equal({"0"}, lm.TumKatmanlar.Select(Function(l) l.Name))
            Assert.Contains(ds.Styles, Function(s) s.Name = "UnusedDS")
            Assert.Equal(1, r.TotalCount)
        Finally
            ds.Styles.Clear() : ds.Styles.AddRange(oldDs) : ds.ActiveStyle = oldActiveDs
        End Try
    End Sub

End Class
