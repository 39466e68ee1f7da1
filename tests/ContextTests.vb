Public Class ContextTests
    <Fact>
    Public Sub ResolvesPlainGenericMemberAndAmbiguousNames()
        Dim h As New Host()
        Dim m As Integer
        h.Context.AddAssembly(0, 0, h.Factory.LoadAssembly("system.dll"))
        For Each imp As String In {"System", "System.Text", "System.Threading", "System.Timers", "System.Collections.Generic"}
            h.Context.AddImport(imp)
        Next
        Assert.Equal("System.Text.StringBuilder", h.Context.ResolveNetType("StringBuilder", m).Name)
        Assert.Equal(1, m)
        Assert.Null(h.Context.ResolveNetType("Timer", m))
        Assert.Equal(2, m)
        Assert.Equal("System.Math", h.Context.ResolveNetType("Math:Max", m).Name)
        Assert.Equal(1, m)
        Assert.Equal(GetType(List(Of Integer)).FullName, h.Context.ResolveNetType("List`1[[System.Int32]]", m).Name)
        Assert.Equal(GetType(List(Of )).FullName, h.Context.ResolveNetType("List*", m).Name)
        Assert.Null(h.Context.ResolveNetType("NoSuchType", m))
        Assert.Equal(0, m)
    End Sub

    <Fact>
    Public Sub AddsAndClearsAssembliesAndImports()
        Dim h As New Host()
        Dim m As Integer
        ' System in the user list and an assembly already held are refused.
        Assert.False(h.Context.AddAssembly(0, 1, h.Factory.LoadAssembly("system.dll")))
        Assert.False(h.Context.AddAssembly(0, 0, h.Factory.LoadAssembly("mscorlib")))
        Assert.Null(h.Context.ResolveNetType("System.Uri", m))
        Assert.True(h.Context.AddAssembly(0, 1, h.Factory.LoadAssembly("FendaLinHostStandIn")))
        h.Context.AddAssembly(0, 1, h.Box("Missing.Ref"))
        Assert.NotNull(h.Context.ResolveNetType("FendaLin.Host.HostCallback", m))
        Assert.Contains("!Missing.Ref", h.Context.NetNames(9, "", ""))
        h.Context.AddAssembly(0, 1, Nothing)
        Assert.Null(h.Context.ResolveNetType("FendaLin.Host.HostCallback", m))
        Assert.DoesNotContain("!Missing.Ref", h.Context.NetNames(9, "", ""))

        h.Context.AddImport("System.Text")
        h.Context.AddImport("*")
        Assert.NotNull(h.Context.ResolveNetType("StringBuilder", m))
        h.Context.AddImport("")
        Assert.Null(h.Context.ResolveNetType("StringBuilder", m))
        h.Context.AddAssembly(0, 0, Nothing)
        Assert.Null(h.Context.ResolveNetType("System.Text.StringBuilder", m))
    End Sub

    <Fact>
    Public Sub ChildResolvesThroughItsParentUntilTheParentsImportsAreCleared()
        Dim h As New Host()
        Dim m As Integer
        Dim child As INetContext = h.Factory.CreateNetContext()
        h.Context.AddImport("System.Text")
        child.AttachParent(h.Context)
        child.NotifyParent(True)
        Assert.False(child.AddAssembly(0, 0, h.Factory.LoadAssembly("mscorlib")))
        Assert.NotNull(child.ResolveNetType("StringBuilder", m))
        h.Context.AddImport("")
        Assert.Null(child.ResolveNetType("StringBuilder", m))
        Assert.Equal(0, m)
    End Sub
End Class
