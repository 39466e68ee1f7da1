Public Class StartTests
    <Fact>
    Public Sub DefaultFactoryIsTheDomainsAndDisconnectsOnce()
        Dim h As New Host()
        Assert.Equal(AppDomain.CurrentDomain.FriendlyName, h.Factory.AppDomainName)
        Assert.Same(h.Factory, h.Util.CreateNetFactory("other"))
        Assert.False(h.Util.CompatibilityCheck("10.39.999"))
        h.Util.DisconnectNetFactory(h.Factory)
        Assert.Throws(Of KeyNotFoundException)(Sub() h.Util.DisconnectNetFactory(h.Factory))
        h.Util.AttachCallback(Nothing)
        Assert.Null(h.Util.DefaultNetFactory())
    End Sub
End Class
