Imports System.Reflection

''' <summary>
''' Script projects compiled to DLLs, loaded into the factory's domain and run. Every test takes a
''' fresh project path and CompileId, so no DLL cached by an earlier run answers for it.
''' </summary>
Public Class CompileTests
    Private ReadOnly h As New Host()
    Private ReadOnly path As String = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString("N"), "Proj.wwb")

    ' Main (a.vb) calls Work (b.vb), whose body is given; the host passes the project's imports
    ' as References, so one line is injected above each file.
    Private Function Sources(work As String) As String()
        Return {"Module A" & vbCrLf & "  Sub Main()" & vbCrLf & "    Work()" & vbCrLf & "  End Sub" & vbCrLf & "End Module" & vbCrLf,
                "Module B" & vbCrLf & "  Sub Work()" & vbCrLf & "    " & work & vbCrLf & "  End Sub" & vbCrLf & "End Module" & vbCrLf}
    End Function

    Private ReadOnly Files() As String = {"a.vb", "b.vb"}

    Private Function Name(entry As String, debug As Boolean, Optional references As String = "") As INetDllName
        Return h.Util.CreateNetDllName(path, Guid.NewGuid().ToString("N"), "CompileTest", "Imports System" & vbCrLf & references, "10.40.002", entry, debug, 7)
    End Function

    <Fact>
    Public Sub CompilesCachesLoadsAndRunsMain()
        Dim dn As INetDllName = Name("Main", False)
        Assert.False(h.Util.CompiledDllExists(dn))
        Assert.Null(h.Util.Compile(dn, Sources("AppDomain.CurrentDomain.SetData(""CompileTests"", """ & dn.CompileId & """)"), Files))
        Assert.True(h.Util.CompiledDllExists(dn))
        Assert.Null(h.Util.Compile(dn, {"not Visual Basic", "either"}, Files))

        Dim box As INetBox = h.Factory.LoadAssemblyCompiledDll(dn)
        Assert.Null(box.CallMain(dn))
        Assert.Equal(dn.CompileId, AppDomain.CurrentDomain.GetData("CompileTests"))
        Dim fullname As String = DirectCast(box.GetValueRaw(), Assembly).FullName
        Assert.Same(box.GetValueRaw(), h.Util.ResolveAssembly(Nothing, New ResolveEventArgs(fullname)))
        h.Factory.UnloadAssemblyCompiledDll(dn)
        Assert.Null(h.Util.ResolveAssembly(Nothing, New ResolveEventArgs(fullname)))
    End Sub

    <Fact>
    Public Sub CompileErrorNamesTheFileAndItsOwnLine()
        Dim dn As INetDllName = Name("Main", False)
        Dim msg As String = h.Util.Compile(dn, Sources("Foo()"), Files)
        Assert.StartsWith(":VB.NET:" & path & ">b.vb#3, Col=5, Num=BC30451, Msg='Foo' is not declared.", msg)
        Assert.False(h.Util.CompiledDllExists(dn))
        msg = h.Util.Compile(Name("Main", False), Sources(StrDup(8, vbLf) & "Dim x As Integer = Foo()"), Files)
        Assert.StartsWith(":VB.NET:" & path & ">b.vb#11, Col=20, Num=BC30451,", msg)
    End Sub

    ' vbc names no place for a library it cannot find.
    <Fact>
    Public Sub CompileErrorWithoutPlaceGivesItsNumberAndText()
        Dim dn As INetDllName = Name("Main", False, "/no/such/Lib.dll|x" & vbCrLf)
        Assert.Equal(":VB.NET:" & path & ">#0, Col=0, Num=BC2017, Msg=could not find library '/no/such/Lib.dll'", h.Util.Compile(dn, Sources(""), Files))
    End Sub

    <Fact>
    Public Sub DebugExceptionNamesItsLineUntilUnloaded()
        Dim dn As INetDllName = Name("Main", True)
        Assert.Null(h.Util.Compile(dn, Sources("Throw New InvalidOperationException(""boom"")"), Files))
        Dim box As INetBox = h.Factory.LoadAssemblyCompiledDll(dn)
        ' Mono gives frames their lines only under --debug and keeps the script's methods out of
        ' __zCallMain only with -O=-inline: the test command sets both in MONO_ENV_OPTIONS.
        Assert.Equal("(-2146233079) boom" & vbCrLf & "[" & path & ">b.vb#3] ???", box.CallMain(dn))
        ' __zTerminate forgets the code unit, so its frames are no longer translated.
        h.Factory.UnloadAssemblyCompiledDll(dn)
        Assert.Equal("(-2146233079) boom", box.CallMain(dn))
    End Sub

    <Fact>
    Public Sub ProjectWithoutEntryPointIsNotExecutable()
        Dim dn As INetDllName = Name(".", False)
        Assert.Null(h.Util.Compile(dn, Sources(""), Files))
        Assert.Equal("(-2146233088) Not an executable project", h.Factory.LoadAssemblyCompiledDll(dn).CallMain(dn))
    End Sub
End Class
