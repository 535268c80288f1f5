Public Class ProbeTests
    <Fact>
    Public Sub Probe()
        Assert.Equal(28, IXDEZA.mFunctionCalc1.GGMese(1))
        Dim x As New Chilkat.Xml
        x.Tag = "a"
        x.NewChild("b", "1")
        Assert.Equal("1", IXDEZA.mFunctionXml.XMLValueFromPath(x, "b"))
    End Sub
End Class
