Public Class ChronoTests
    <Fact>
    Public Sub StopFreezesValue()
        Dim c As New clsChrono(True)
        Threading.Thread.Sleep(20)
        c.Stop()
        Dim v = c.Value
        Threading.Thread.Sleep(20)
        Assert.Equal(v, c.Value)
        Assert.True(v >= 150000)
    End Sub
End Class
