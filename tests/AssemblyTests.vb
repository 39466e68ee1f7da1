Imports System.IO
Imports System.Reflection
Imports System.Reflection.Emit
Imports System.Runtime.InteropServices

Public Class AssemblyTests
    <Fact>
    Public Sub FactoryLoadsAssembliesByNameAndPath()
        Dim h As New Host()
        ' LoadAssembly takes a short name or a file name ending in ".dll" and boxes the Assembly
        ' itself. A name that resolves to nothing gives Nothing, not an exception.
        Assert.Same(GetType(Object).Assembly, h.Factory.LoadAssembly("mscorlib").GetValue())
        Assert.Same(GetType(Uri).Assembly, h.Factory.LoadAssembly("system.dll").GetValue())
        Assert.Null(h.Factory.LoadAssembly("No.Such.Assembly"))

        Dim standin As Assembly = GetType(HostCallback).Assembly
        Assert.Same(standin, h.Factory.LoadAssemblyFile(standin.Location).GetValue())
        ' appdir ends with the separator because the expected text puts "<APPDIR>\" where that
        ' whole prefix was, followed by the file name alone.
        Dim appdir As String = Path.GetDirectoryName(standin.Location) & Path.DirectorySeparatorChar
        Assert.Equal(standin.FullName & ", processorArchitecture=MSIL, Path=<APPDIR>\" & Path.GetFileName(standin.Location),
                     h.Factory.GetAssemblyName(standin.Location, appdir))
        ' A file that can't be read gives text beginning "Error=" instead of throwing.
        Assert.StartsWith("Error=", h.Factory.GetAssemblyName(Path.Combine(appdir, "Missing.dll"), appdir))
    End Sub

    <Fact>
    Public Sub ReferencesCompareByNameAndVersion()
        Dim util As New NetUtil()
        Assert.True(util.ReferenceMatch("System", "System, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b77a5c561934e089"))
        Assert.False(util.ReferenceMatch("System", "mscorlib"))
        Assert.True(util.ReferenceBetter("System, Version=4.0.0.0", "System, Version=2.0.0.0"))
        Assert.False(util.ReferenceBetter("System, Version=2.0.0.0", "System, Version=4.0.0.0"))
        ' A name with no version is older than any versioned one.
        Assert.True(util.ReferenceBetter("Foo, Version=1.0.0.0", "Foo"))
        Assert.False(util.ReferenceBetter("Foo", "Foo, Version=1.0.0.0"))
        ' Equal references are not better than each other, so ReferenceBetter is a strict
        ' ordering.
        Assert.False(util.ReferenceBetter("Foo", "Foo"))
    End Sub

    <Fact>
    Public Sub FactoryMakesComExceptions()
        Dim h As New Host()
        ' The help file and help context are joined as "app.hlp#5" in HelpLink, and the given code
        ' is kept as ErrorCode.
        Dim ce As COMException = h.Factory.CreateCOMException(&H80040201, "Script", "Bad thing", "app.hlp", 5).GetValue()
        Assert.Equal(New String() {"Bad thing", "Script", "app.hlp#5"}, New String() {ce.Message, ce.Source, ce.HelpLink})
        Assert.Equal(&H80040201, ce.ErrorCode)
        ' A zero code gives Nothing, so no exception object is made when there is nothing to
        ' report.
        Assert.Null(h.Factory.GetException(0, IntPtr.Zero))
        Dim fail As COMException = Assert.IsType(Of COMException)(h.Factory.GetException(&H80004005, IntPtr.Zero).GetValue())
        Assert.Equal(&H80004005, fail.ErrorCode)
    End Sub

    <Fact>
    Public Sub PolicyTakesTheHostsDelegatesBeforeTheFirstCheck()
        Dim open As New Host()
        Assert.True(open.Factory.IsTokenAllowed("Kill"))
        Assert.NotNull(open.Resolve("System.Text.StringBuilder"))
        ' Once a check has run, GetInitData gives Nothing. The host's delegates must therefore be
        ' put into the table before the first IsTokenAllowed or Resolve.
        Assert.Null(open.Factory.GetInitData())

        Dim h As New Host()
        Dim table As Hashtable = h.Factory.GetInitData()
        ' AllowType refuses a type by returning False, and IsDynamicAllowed gets the type and the
        ' member name. Here only StringBuilder and the name "Kill" are refused.
        table("AllowType") = New Func(Of Type, Boolean)(Function(t) t IsNot GetType(Text.StringBuilder))
        table("IsDynamicAllowed") = New Func(Of Type, String, Boolean)(Function(t, name) name <> "Kill")
        Assert.False(h.Factory.IsTokenAllowed("Kill"))
        Assert.True(h.Factory.IsTokenAllowed("Print"))
        Assert.Null(h.Resolve("System.Text.StringBuilder"))

        ' Queue.Dequeue is declared As Object, so its result's type is checked.
        Dim queue As INetType = h.Resolve("System.Collections.Queue")
        Dim latebound As Boolean
        Dim member As INetMember = queue.Validate(h.Context, "Dequeue", 0, New INetType() {}, New Integer() {}, Nothing, latebound)
        Dim args() As INetBox = {}, byrefs As Integer, nullable As Boolean, ex As INetBox = Nothing
        ' The refusal is not thrown to the caller. It comes back through ex as a boxed Exception
        ' with the message "Type not allowed.".
        member.InvokeMember(h.Box(New Queue({New Text.StringBuilder()})), 0, args, byrefs, nullable, ex)
        Assert.Equal("Type not allowed.", DirectCast(ex.GetValue(), Exception).Message)
    End Sub

    <Fact>
    Public Sub ScriptableAssemblyShowsOnlyItsMarkedTypes()
        ' The same attribute marks the assembly and only one of its two types. That marking
        ' decides which of the types Resolve can find.
        Dim mark As New CustomAttributeBuilder(GetType(ScriptableAttribute).GetConstructor(Type.EmptyTypes), New Object() {})
        Dim ab As AssemblyBuilder = AppDomain.CurrentDomain.DefineDynamicAssembly(New AssemblyName("ScriptableSample"), AssemblyBuilderAccess.Run)
        ab.SetCustomAttribute(mark)
        Dim mb As ModuleBuilder = ab.DefineDynamicModule("ScriptableSample")
        Dim marked As TypeBuilder = mb.DefineType("Sample.Marked", TypeAttributes.Public)
        marked.SetCustomAttribute(mark)
        marked.CreateType()
        mb.DefineType("Sample.Unmarked", TypeAttributes.Public).CreateType()

        Dim h As New Host()
        ' The AssemblyBuilder is boxed and added directly, with no file on disk.
        h.Context.AddAssembly(0, 1, h.Box(ab))
        Assert.NotNull(h.Resolve("Sample.Marked"))
        Assert.Null(h.Resolve("Sample.Unmarked"))
    End Sub
End Class
