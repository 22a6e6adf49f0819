Public Class DrawTests

    <Fact>
    Public Sub LineCommandDrawsALineBetweenTwoClicks()
        Dim f = NewForm()
        Try
            Type(f, "line")
            Dim p1 = Click(f, New PointF(0, 0))
            Dim p2 = Click(f, New PointF(10, 5))
            Type(f, "")
            Dim line = f.Entities.OfType(Of LineEntity)().Single()
            Assert.Equal(p1, line.StartPoint)
            Assert.Equal(p2, line.EndPoint)
        Finally
            Close(f)
        End Try
    End Sub

End Class
