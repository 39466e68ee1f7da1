''' <summary>
''' Checks INetContext.NetNames, which answers queries about namespaces, types, members, assemblies,
''' imports and doc summaries as lines of text. The low part of Flags picks the operation and higher
''' bits add options. Prefix names what is asked about (a namespace, a type, or Type|Member), and
''' Imports lists the namespaces to search, one per line. Lines splits the answer on
''' Environment.NewLine, so an answer that ends in a newline gives a trailing empty entry, which
''' several assertions expect.
''' </summary>
Public Class NetNamesTests
    Private Shared Function Lines(ByVal h As Host, ByVal Flags As Integer, ByVal Prefix As String, ByVal [Imports] As String) As String()
        Return Split(h.Context.NetNames(Flags, Prefix, [Imports]), Environment.NewLine)
    End Function

    <Fact>
    Public Sub ListsNamespacesAndTypesUnderAPrefix()
        Dim h As New Host()
        ' Operation 1 with an empty prefix lists the top-level namespaces.
        Assert.Contains("System O", Lines(h, 1, "", ""))
        Dim names As String() = Lines(h, 1, "System", "")
        ' Each entry is a name, a space and one letter, and generic types are written in VB form
        ' such as Action(Of T).
        For Each n As String In {"Text O", "String H", "Int32 G", "DayOfWeek F", "Guid J", "IDisposable K", "EventHandler L", "Action(Of T) L"}
            Assert.Contains(n, names)
        Next
        ' Operation 2 lists the types of the imported namespace together with the top-level
        ' namespaces.
        names = Lines(h, 2, "", "System.Text")
        Assert.Contains("StringBuilder H", names)
        Assert.Contains("Encoding H", names)
        Assert.Contains("System O", names)
        ' &H80 lists only types that can be made, under a non-empty import.
        names = Lines(h, &H80, "", "System.Text")
        Assert.Contains("StringBuilder H", names)
        Assert.DoesNotContain("Encoding H", names)
        Assert.DoesNotContain("System O", names)
    End Sub

    <Fact>
    Public Sub ListsMembersAndPrototypesOfAType()
        Dim h As New Host()
        ' Operation 3 lists a type's members as Type.Member followed by the letter.
        Dim names As String() = Lines(h, 3, "StringBuilder", "System.Text")
        Assert.Contains("StringBuilder.Append A", names)
        Assert.Contains("StringBuilder.Length B", names)
        ' With &H1000 the entries drop the "Type." prefix, and a generic type can be named in VB
        ' form.
        Assert.Contains("Append A", Lines(h, 3 Or &H1000, "StringBuilder", "System.Text"))
        Assert.Contains("Add A", Lines(h, 3 Or &H1000, "List(Of Int32)", "System.Collections.Generic"))
        ' Adding &H10000 keeps String's Empty and leaves out its Length.
        names = Lines(h, 3 Or &H1000 Or &H10000, "String", "System")
        Assert.Contains("Empty B", names)
        Assert.DoesNotContain("Length B", names)
        ' &H300000 writes each member as a full VB declaration instead of a name.
        names = Lines(h, 3 Or &H300000, "StringBuilder", "System.Text")
        Assert.Contains("Public Function Append(ByVal value As System.String) As StringBuilder", names)
        Assert.Contains("Public ReadOnly Property MaxCapacity As System.Int32", names)
        ' Operation 4 names one member of a type; Append has many overloads yet gives a single
        ' entry, then the trailing empty line.
        Assert.Equal({"StringBuilder.Append A", ""}, Lines(h, 4, "StringBuilder|Append", "System.Text"))
        Assert.Contains("Add A", Lines(h, 4 Or &H1000, "List(Of Int32)|Add", "System.Collections.Generic"))
        ' With &H100000, each line is a prototype that starts with the member name.
        names = Lines(h, 4 Or &H100000, "StringBuilder|Append", "System.Text")
        Assert.Contains("Append(ByVal value As System.String) As StringBuilder", names)
        Assert.All(names, Sub(n) Assert.True(n = "" OrElse n.StartsWith("Append(")))
        ' An empty member after the bar, with &H110000, lists the constructors under the type's
        ' own name.
        Assert.Contains("StringBuilder(ByVal capacity As System.Int32)", Lines(h, 4 Or &H110000, "StringBuilder|", "System.Text"))
        Assert.Contains("List(ByVal capacity As System.Int32)", Lines(h, 4 Or &H110000, "System.Collections.Generic.List(Of Int32)|", ""))
        ' A trailing asterisk matches by prefix, and only the generic List(Of T) fits here.
        Assert.Equal({"List(Of T)", ""}, Lines(h, 4, "List*", "System.Collections.Generic"))
        ' Loading System.Core brings in the LINQ extensions, which then appear among List's
        ' members under the System.Linq import.
        h.Context.AddAssembly(0, 0, h.Factory.LoadAssembly("System.Core"))
        Assert.Contains("Where R", Lines(h, 3 Or &H1000, "System.Collections.Generic.List(Of System.Int32)", "System.Linq"))
        ' Extension entries of operation 4 keep the other flag bits.
        Assert.Contains("Contains R", Lines(h, 4 Or &H1000, "System.Collections.Generic.List(Of Char)|Contains", "System.Linq"))
        Assert.Contains(Lines(h, 4 Or &H300000, "System.Collections.Generic.List(Of Char)|Contains", "System.Linq"), Function(n) n.StartsWith("Public Function Contains(ByVal value As "))
        ' Operation 13 answers key=value lines after an empty first line, and each prototype comes
        ' as a *member= line.
        names = Lines(h, 13 Or &H100000, "StringBuilder|Append", "System.Text")
        Assert.Equal({"", "symbol_kind=Method", "symbol_name=Append"}, names.Take(3))
        Assert.Contains("*member=Append(ByVal value As System.String) As StringBuilder", names)
        Assert.Equal("symbol_kind=Method", Lines(h, 13, "Version|ToString*", "System")(1))
        Assert.Equal({"", "symbol_kind=Type", "symbol_name=Action"}, Lines(h, 13, "Action*", "System").Take(3))
    End Sub

    <Fact>
    Public Sub AnswersTypeNamesListsImportsAndSymbols()
        Dim h As New Host()
        h.Context.AddAssembly(0, 0, h.Factory.LoadAssembly("system.dll"))
        h.Context.AddImport("System.Text")
        h.Context.AddImport("System.IO")
        ' Operation 5 answers the one type the prefix names, and &H2000 gives its
        ' assembly-qualified name instead.
        Assert.Equal("StringBuilder H", h.Context.NetNames(5, "StringBuilder", "System.Text"))
        Assert.Equal(GetType(Text.StringBuilder).AssemblyQualifiedName & " H", h.Context.NetNames(5 Or &H2000, "StringBuilder", "System.Text"))
        ' A prefix of :Max asks which imported type has a member Max, and an import may name a
        ' type as well as a namespace.
        Assert.Equal("Math H", h.Context.NetNames(5, ":Max", "System.Math" & vbCrLf & "System"))
        ' An import is not matched by a name that merely starts with its letters.
        Assert.Equal("System.Text.StringBuilder H", h.Context.NetNames(5, "System.Text.StringBuilder", "System.Text.StringBuild"))
        ' Operation 7 lists the context's assemblies in the order they were added, then the
        ' trailing empty line.
        Dim names As String() = Lines(h, 7, "", "")
        Assert.Equal(3, names.Length)
        Assert.StartsWith("mscorlib, Version=", names(0))
        Assert.StartsWith("System, Version=", names(1))
        ' Operation 9 writes a reference line only for System, not for mscorlib.
        Assert.Equal({"'#Reference $#" & names(1), ""}, Lines(h, 9, "", ""))
        ' Operation 10 writes the imports as Imports lines, in the order they were added.
        Assert.Equal("Imports System.Text" & vbCrLf & "Imports System.IO" & vbCrLf, h.Context.NetNames(10, "", ""))
        ' Operation 11 describes a symbol, and for an enum it lists each value with its type.
        names = Lines(h, 11, "DayOfWeek|", "System")
        Assert.Equal({"", "symbol_kind=Enum", "symbol_name=DayOfWeek", "type_name=System.DayOfWeek"}, names.Take(4))
        Assert.Contains("*members=Monday As Integer", names)
        Assert.Equal({"", "symbol_kind=Namespace", "symbol_name=IO", "type_name=System.IO", ""}, Lines(h, 11, "IO", "System"))
        Assert.Equal({"", "symbol_kind=Type", "symbol_name=StringBuilder", "type_name=System.Text.StringBuilder", ""}, Lines(h, 11, "StringBuilder", "System.Text"))
        ' A generic name with two arguments, one of them from the second import, is still answered
        ' as Dictionary(Of ...).
        names = Lines(h, 11, "Dictionary(Of String, Version)|", "System.Collections.Generic" & vbCrLf & "System")
        Assert.StartsWith("symbol_name=Dictionary(Of ", names(2))
    End Sub

    <Fact>
    Public Sub HelpAnswersTheSummaryFromTheDocFileBesideTheAssembly()
        Dim h As New Host()
        ' The doc files are written beside the two assemblies before any question is asked, and
        ' the Finally block deletes them even when an assertion fails.
        h.Context.AddAssembly(0, 1, h.Factory.LoadAssembly("FendaLinHostStandIn"))
        Dim xml As String = IO.Path.ChangeExtension(GetType(HostCallback).Assembly.Location, ".xml")
        IO.File.WriteAllText(xml, "<doc><members><member name=""T:FendaLin.Host.HostCallback""><summary>The   host's" & vbCrLf & "  callback.</summary></member>" &
                             "<member name=""M:FendaLin.Host.HostCallback.NameVT(System.Int32,System.String)""><summary>Names.</summary></member></members></doc>")
        Dim xml2 As String = IO.Path.ChangeExtension(GetType(NetUtil).Assembly.Location, ".xml")
        IO.File.WriteAllText(xml2, "<doc><members><member name=""M:FendaLin.Basic._Debug.Print(System.Object[])""><summary>Prints.</summary></member></members></doc>")
        Try
            ' The summary's whitespace is collapsed, so "The   host's", a line break and "
            ' callback." come back as "The host's callback.".
            Assert.Equal("The host's callback.", h.Context.NetNames(5 Or &H1000000, "HostCallback", "FendaLin.Host"))
            ' A member is asked for with the prototype that operation 4 wrote for it.
            Dim proto As String = Lines(h, 4 Or &H100000, "HostCallback|NameVT", "FendaLin.Host")(0)
            Assert.Equal("Names.", h.Context.NetNames(5 Or &H1000000, "HostCallback|" & proto, "FendaLin.Host"))
            ' With &H110000 and the full type name, no import is needed to reach _Debug.Print.
            proto = Lines(h, 4 Or &H110000, "FendaLin.Basic._Debug|Print", "")(0)
            Assert.Equal("Prints.", h.Context.NetNames(5 Or &H1000000, "FendaLin.Basic._Debug|" & proto, ""))
        Finally
            IO.File.Delete(xml)
            IO.File.Delete(xml2)
        End Try
    End Sub

    ''' <summary>
    ''' A cached Type:Member answer: an ambiguous one stays empty, and one found before an assembly
    ''' came in is looked up again.
    ''' </summary>
    <Fact>
    Public Sub MemberLookupAnswersFromItsCacheOnlyWhatStillHolds()
        Dim h As New Host()
        ' The second pass answers from the cache and must still be empty, because MaxValue is on
        ' both Int32 and Int64.
        For pass As Integer = 1 To 2
            Assert.Equal("", h.Context.NetNames(5, ":MaxValue", "System.Int32" & vbCrLf & "System.Int64"))
        Next
        ' A fresh context has no assemblies, so the first lookup finds nothing.
        Dim ctx As INetContext = h.Factory.CreateNetContext()
        Assert.Equal("", ctx.NetNames(5, ":Max", "System.Math"))
        ctx.AddAssembly(0, 0, h.Factory.LoadAssembly("mscorlib"))
        ' After mscorlib is added, the same query must find Math and must not answer from the
        ' earlier empty result.
        Assert.Equal("System.Math H", ctx.NetNames(5, ":Max", "System.Math"))
    End Sub

    <Fact>
    Public Sub ScriptTypeInAGenericNameAnswersWithItsOwnName()
        Dim h As New Host()
        ' The script type inside the generic argument is answered by its own name, Foo, not by the
        ' text it was written with.
        Assert.Equal("List(Of Foo) H", h.Context.NetNames(5, "List(Of $FendaLin(Foo=1234))", "System.Collections.Generic"))
    End Sub
End Class
