Imports Xunit
Imports WelveZa

Public Class QuickSelectTests

    Private Shared Function Cizgi(katman As String, renk As String) As LineEntity
        Return New LineEntity(New PointF(0, 0), New PointF(10, 0)) With {.Layer = katman, .Color = renk}
    End Function

    <Fact>
    Public Sub FilterEntitiesMatchesLayerAndColourResolvedByLayer()
        Dim lm As New LayerManager()
        lm.AddLayer(New Layer("Duvar", Color.Red, 0.25F, "Continuous"))
        ' Blue built from ARGB, as a layer colour loaded from a file is, not the named Color.Blue.
        lm.AddLayer(New Layer("Kapi", Color.FromArgb(0, 0, 255), 0.25F, "Continuous"))

        Dim duvarByLayer = Cizgi("Duvar", "ByLayer")   ' kırmızı, katmandan
        Dim duvarMavi = Cizgi("Duvar", "Blue")
        Dim kapiKirmizi = Cizgi("Kapi", "Red")
        Dim kapiByLayer = Cizgi("Kapi", "ByLayer")     ' mavi, katmandan
        Dim entities As New List(Of Entity) From {duvarByLayer, duvarMavi, kapiKirmizi, kapiByLayer}

        Assert.Equal(New List(Of Entity) From {duvarByLayer, duvarMavi},
                     QuickSelectForm.FilterEntities(entities, lm, QuickSelectForm.OzellikKatman, "Duvar"))
        Assert.Equal(New List(Of Entity) From {duvarByLayer, kapiKirmizi},
                     QuickSelectForm.FilterEntities(entities, lm, QuickSelectForm.OzellikRenk, "Red"))
        Assert.Equal(New List(Of Entity) From {duvarMavi, kapiByLayer},
                     QuickSelectForm.FilterEntities(entities, lm, QuickSelectForm.OzellikRenk, "Blue"))
    End Sub

End Class
