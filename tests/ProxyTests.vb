''' <summary>
''' Checks how script types behave inside .NET generic names, the dynamic boxes the factory builds
''' from named or unnamed values, and _Debug.Print's trace output. A script type is written inside
''' the generic argument with its name and number. The proxied type keeps that text as its Name,
''' shows the script name in VBName, and is backed by a real List(Of Object) whose full name ends
''' its LookupName.
''' </summary>
Public Class ProxyTests
    Private Const ListOfFoo As String = "System.Collections.Generic.List`1[[$FendaLin(Foo=1234)]]"

    <Fact>
    Public Sub ScriptTypeInGenericListIsNamedMappedAndHoldsItems()
        Dim h As New Host()
        h.Callback.NameVT(1234, "Foo")
        Dim t As INetType = h.Resolve(ListOfFoo)
        Assert.Equal("System.Collections.Generic.List(Of Foo)", t.VBName)
        Assert.Equal(ListOfFoo, t.Name)
        ' The script type maps to Object for the real list, and its number is kept in the lookup
        ' name ahead of that list's name.
        Assert.EndsWith(";1234;" & GetType(List(Of Object)).AssemblyQualifiedName, t.LookupName)
        ' Kind 32 with an empty name constructs the list, and Add and Count then work on it like
        ' on any list.
        Dim list As INetBox = h.Invoke(t, Nothing, "", 32)
        h.Invoke(t, list, "Add", 0, h.Box("x"))
        Assert.Equal(1, h.Invoke(t, list, "Count", 1).GetValue())
        ' An array of the script type deproxies to an array of Object.
        Dim name As String = "System.Collections.Generic.List`1[[$FendaLin(Foo=1234)[]]]"
        Dim ta As INetType = h.Resolve(name)
        Assert.Equal("System.Collections.Generic.List(Of Foo())", ta.VBName)
        Assert.Equal(name, ta.Name)
        Assert.EndsWith(";1234;" & GetType(List(Of Object())).AssemblyQualifiedName, ta.LookupName)
    End Sub

    <Fact>
    Public Sub CreateDynamicWithNamesGivesAStructure()
        Dim h As New Host()
        ' The names string "Id name" is split on the space and paired with the boxes in order,
        ' which gives a structure with two fields.
        Dim d As INetBox = h.Factory.CreateDynamic("Id name", New INetBox() {h.Box(7), h.Box("x")})
        Dim t As INetType = h.Resolve("System.Object")
        Assert.True(d.IsDynamic())
        ' Asking for "NAME" finds the field declared as "name".
        Assert.Equal("x", h.Invoke(t, d, "NAME", 1 Or 256).GetValue())
        Assert.Equal("{Id=7, name=x}", h.Invoke(t, d, "ToString", 256).GetValue())
    End Sub

    <Fact>
    Public Sub CreateDynamicWithoutNamesGivesAnArray()
        Dim h As New Host()
        Dim inner As New Dictionary(Of String, Object) From {{"a", 1}}
        ' Without names the values form an array, and the Nothing entry prints as null inside the
        ' braces.
        Dim d As INetBox = h.Factory.CreateDynamic(Nothing, New INetBox() {h.Box(inner), Nothing, h.Box("x")})
        Dim t As INetType = h.Resolve("System.Object")
        Assert.Equal(3, h.Invoke(t, d, "Length", 1 Or 256).GetValue())
        Assert.Equal("{{a=1}, null, x}", h.Invoke(t, d, "ToString", 256).GetValue())
        Assert.Equal(3, d.GetDynamicLength())
        Assert.Equal("x", d.GetDynamicIndexed(2).GetValue())
    End Sub

    <Fact>
    Public Sub DebugPrintWritesOneTraceLine()
        Dim h As New Host()
        ' Flag &H81 with the prefix "Debug" and no imports answers the library's _Debug type.
        Assert.Equal("FendaLin.Basic._Debug M", h.Context.NetNames(&H81, "Debug", ""))
        Dim t As INetType = h.Resolve("FendaLin.Basic._Debug")
        Dim w As New IO.StringWriter()
        Dim l As New Diagnostics.TextWriterTraceListener(w)
        Diagnostics.Trace.Listeners.Add(l)
        ' The listener is removed in Finally so that it does not keep collecting trace output
        ' after the test.
        Try
            h.Invoke(t, Nothing, "Print", 32, h.Box("a"), Nothing, h.Box(1))
        Finally
            Diagnostics.Trace.Listeners.Remove(l)
        End Try
        ' Print joins its arguments with a space, and Nothing adds empty text, so "a", Nothing and
        ' 1 give "a", two spaces, "1".
        Assert.Equal("a  1" & Environment.NewLine, w.ToString())
    End Sub
End Class
