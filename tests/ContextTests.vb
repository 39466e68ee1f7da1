''' <summary>
''' Tests that a context resolves type names through its assemblies, its imports, a cache and an
''' attached parent context. ResolveNetType returns the type or Nothing and sets its ByRef count to
''' the number of matches, as these tests read it: 1 when found, 2 when ambiguous, 0 when nothing
''' matched. AddAssembly with Nothing and AddImport with an empty string clear the lists they fill.
''' A child made with AttachParent also searches its parent; NotifyParent decides whether the
''' parent's clearing reaches the child's cache, and ClearCaches drops that cache by hand.
''' </summary>
Public Class ContextTests
    <Fact>
    Public Sub ResolvesPlainGenericMemberAndAmbiguousNames()
        Dim h As New Host()
        Dim m As Integer
        h.Context.AddAssembly(0, 0, h.Factory.LoadAssembly("system.dll"))
        For Each imp As String In {"System", "System.Text", "System.Threading", "System.Timers", "System.Collections.Generic"}
            h.Context.AddImport(imp)
        Next
        ' With System.Text imported, the bare name resolves to one type, so m comes back as 1.
        Assert.Equal("System.Text.StringBuilder", h.Context.ResolveNetType("StringBuilder", m).Name)
        Assert.Equal(1, m)
        ' System.Threading and System.Timers each hold a Timer once system.dll is loaded, so the
        ' name is ambiguous: Nothing is returned and m is 2.
        Assert.Null(h.Context.ResolveNetType("Timer", m))
        Assert.Equal(2, m)
        ' The part before the colon is resolved as the type and the member name after it is left
        ' aside.
        Assert.Equal("System.Math", h.Context.ResolveNetType("Math:Max", m).Name)
        Assert.Equal(1, m)
        ' Generic names are accepted in the runtime's bracket form, in Visual Basic's Of form with
        ' nested generics, and with a trailing asterisk for the open definition.
        Assert.Equal(GetType(List(Of Integer)).FullName, h.Context.ResolveNetType("List`1[[System.Int32]]", m).Name)
        Assert.Equal(GetType(Dictionary(Of String, List(Of Integer))).FullName, h.Context.ResolveNetType("Dictionary(Of String, List(Of Int32))", m).Name)
        Assert.Equal(GetType(List(Of )).FullName, h.Context.ResolveNetType("List*", m).Name)
        Assert.Null(h.Context.ResolveNetType("NoSuchType", m))
        Assert.Equal(0, m)
        ' A leading ";" searches the name without the imports, even once the name is cached.
        Assert.NotNull(h.Context.ResolveNetType("Encoding", m))
        Assert.Null(h.Context.ResolveNetType(";Encoding", m))
        Assert.NotNull(h.Context.ResolveNetType(";System.Text.Encoding", m))
    End Sub

    <Fact>
    Public Sub AddsAndClearsAssembliesAndImports()
        Dim h As New Host()
        Dim m As Integer
        Dim ctx As INetContext = h.Factory.CreateNetContext()
        ' System goes in the system list only, and an assembly held already is not added again.
        ctx.AddAssembly(1, 0, h.Factory.LoadAssembly("mscorlib"))
        ctx.AddAssembly(0, 1, h.Factory.LoadAssembly("system.dll"))
        ctx.AddAssembly(0, 1, h.Factory.LoadAssembly("mscorlib"))
        Assert.Null(ctx.ResolveNetType("System.Uri", m))
        Assert.Single(Split(ctx.NetNames(7, "", ""), Environment.NewLine), Function(n) n <> "")
        ctx.AddAssembly(0, 0, h.Factory.LoadAssembly("system.dll"))
        ' Boxes of names that load nothing are kept in the lists and show in NetNames(9) with a
        ' leading "!".
        ctx.AddAssembly(0, 1, h.Box("Missing.Ref"))
        ctx.AddAssembly(0, 2, h.Box("Dynamic.Ref"))
        ctx.AddAssembly(0, 2, h.Factory.LoadAssembly("FendaLinHostStandIn"))
        Assert.NotNull(ctx.ResolveNetType("FendaLin.Host.HostCallback", m))
        ' Clearing the dynamic tail keeps the user list; clearing the system list keeps Sys=1 entries.
        ctx.AddAssembly(0, 2, Nothing)
        Assert.Null(ctx.ResolveNetType("FendaLin.Host.HostCallback", m))
        Assert.Contains("!Missing.Ref", ctx.NetNames(9, "", ""))
        Assert.DoesNotContain("!Dynamic.Ref", ctx.NetNames(9, "", ""))
        ctx.AddAssembly(0, 1, Nothing)
        Assert.DoesNotContain("!Missing.Ref", ctx.NetNames(9, "", ""))
        ctx.AddAssembly(0, 0, Nothing)
        Assert.Null(ctx.ResolveNetType("System.Uri", m))
        Assert.NotNull(ctx.ResolveNetType("System.String", m))
        ctx.AddAssembly(1, 0, Nothing)
        Assert.Null(ctx.ResolveNetType("System.String", m))

        h.Context.AddImport("System.Text")
        ' A "*" import leaves System.Text in place; only the empty string clears every import.
        h.Context.AddImport("*")
        Assert.NotNull(h.Context.ResolveNetType("StringBuilder", m))
        h.Context.AddImport("")
        Assert.Null(h.Context.ResolveNetType("StringBuilder", m))
    End Sub

    <Fact>
    Public Sub ChildResolvesThroughItsParentUntilTheParentsImportsOrAssembliesAreCleared()
        Dim h As New Host()
        Dim m As Integer
        Dim child As INetContext = h.Factory.CreateNetContext()
        Dim deaf As INetContext = h.Factory.CreateNetContext()
        h.Context.AddImport("System.Text")
        child.AttachParent(h.Context)
        child.NotifyParent(True)
        deaf.AttachParent(h.Context)
        deaf.NotifyParent(True)
        ' This second call turns listening off again, so this child will not hear the parent's
        ' clearing below.
        deaf.NotifyParent(False)
        Assert.NotNull(child.ResolveNetType("StringBuilder", m))
        Assert.NotNull(deaf.ResolveNetType("StringBuilder", m))
        h.Context.AddImport("")
        ' The listening child loses its cached answer when the parent's imports are cleared, and m
        ' falls to 0.
        Assert.Null(child.ResolveNetType("StringBuilder", m))
        Assert.Equal(0, m)
        ' A child that stopped listening answers from its cache until it clears it.
        Assert.NotNull(deaf.ResolveNetType("StringBuilder", m))
        deaf.ClearCaches()
        Assert.Null(deaf.ResolveNetType("StringBuilder", m))
        Assert.NotNull(child.ResolveNetType("System.String", m))
        h.Context.AddAssembly(0, 0, Nothing)
        ' Clearing the parent's list 0 also reaches the child, so even System.String no longer
        ' resolves.
        Assert.Null(child.ResolveNetType("System.String", m))
    End Sub

    <Fact>
    Public Sub ChildAndParentHoldingOneAssemblyCountItsTypeOnce()
        Dim h As New Host()
        Dim m As Integer
        Dim child As INetContext = h.Factory.CreateNetContext()
        child.AddAssembly(0, 0, h.Factory.LoadAssembly("mscorlib"))
        child.AttachParent(h.Context)
        Assert.Equal("System.Version", child.ResolveNetType("System.Version", m).Name)
        ' mscorlib is held by both child and parent, yet the type counts once, so m is 1 and not
        ' 2.
        Assert.Equal(1, m)
        Assert.Equal("System.Math", child.ResolveNetType("System.Math:Max", m).Name)
        Assert.Equal(1, m)
        ' Two types of one name, one from each, stay ambiguous.
        h.Context.AddAssembly(0, 0, h.Factory.LoadAssembly("system.dll"))
        h.Context.AddImport("System.Timers")
        child.AddImport("System.Threading")
        ' One Timer comes through the parent's System.Timers import and the other through the
        ' child's own System.Threading import.
        Assert.Null(child.ResolveNetType("Timer", m))
        Assert.Equal(2, m)
    End Sub

    <Fact>
    Public Sub ChildAttachedElsewhereNoLongerHearsItsOldParent()
        Dim h As New Host()
        Dim m As Integer
        Dim child As INetContext = h.Factory.CreateNetContext()
        Dim other As INetContext = h.Factory.CreateNetContext()
        other.AddAssembly(0, 0, h.Factory.LoadAssembly("mscorlib"))
        other.AddImport("System.Text")
        child.AttachParent(h.Context)
        child.NotifyParent(True)
        ' Attaching elsewhere stops the child hearing h.Context, and NotifyParent is not called
        ' for the new parent.
        child.AttachParent(other)
        Assert.NotNull(child.ResolveNetType("StringBuilder", m))
        other.AddImport("")
        ' Listening to neither parent, the child answers from its cache when the old one changes.
        h.Context.AddImport("*")
        Assert.NotNull(child.ResolveNetType("StringBuilder", m))
    End Sub

    <Fact>
    Public Sub DetachedChildForgetsItsParentsAnswers()
        Dim h As New Host()
        Dim m As Integer
        Dim child As INetContext = h.Factory.CreateNetContext()
        child.AttachParent(h.Context)
        Assert.NotNull(child.ResolveNetType("System.Threading.Thread", m))
        ' Attaching Nothing detaches the child and drops the answers it had from the parent.
        child.AttachParent(Nothing)
        Assert.Null(child.ResolveNetType("System.Threading.Thread", m))
        Assert.Equal(0, m)
    End Sub

    <Fact>
    Public Sub NestedTypesOfHiddenTypesAreNotAllowed()
        Dim h As New Host()
        ' A nested name under a type the context does not expose gives Nothing, while nested types
        ' of public types, even of a constructed generic, resolve.
        Assert.Null(h.Resolve("Mono.Math.BigInteger.Sign"))
        Assert.NotNull(h.Resolve("System.Environment.SpecialFolder"))
        Assert.NotNull(h.Resolve("System.Collections.Generic.Dictionary(Of System.String, System.Int32).KeyCollection"))
        Assert.DoesNotContain("Mono O", Split(h.Context.NetNames(1, "", ""), Environment.NewLine))
    End Sub

    <Fact>
    Public Sub GenericWithAnUnknownArgumentIsNotFound()
        Dim h As New Host()
        Dim m As Integer
        ' A generic whose type argument cannot be resolved is not found at all, and m is 0.
        Assert.Null(h.Context.ResolveNetType("System.Collections.Generic.List(Of NoSuchArgQx)", m))
        Assert.Equal(0, m)
    End Sub
End Class
