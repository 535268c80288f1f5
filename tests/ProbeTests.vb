Public Class ProbeTests
    <Fact>
    Public Sub Probe()
        IXDEZA.common.separatoreDecimale = ","
        Assert.Equal(12.5, IXDEZA.mGlobalFunctions.LoadNum("12,5%"))
        Dim x As New Chilkat.Xml
        x.Tag = "a"
        x.NewChild("b", "1")
        Assert.Equal("1", IXDEZA.mFunctionXml.XMLValueFromPath(x, "b"))
    End Sub
End Class
