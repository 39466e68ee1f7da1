Imports System.IO
Imports System.Reflection
Imports System.Reflection.Emit
Imports System.Runtime.InteropServices

Public Class StartTests
    <Fact>
    Public Sub DefaultFactoryIsTheDomainsAndDisconnectsOnce()
        Dim h As New Host()
        ' The default factory is named after the current AppDomain.
        Assert.Equal(AppDomain.CurrentDomain.FriendlyName, h.Factory.AppDomainName)
        ' Asking for a factory under another name still returns the same default factory.
        Assert.Same(h.Factory, h.Util.CreateNetFactory("other"))
        ' Versions from 10.40.001 upward pass; 10.40.000 just below that fails, and so does the
        ' empty string.
        For Each v As String In {"10.40.001", "10.40.002", "10.52.017", "11.00.000"}
            Assert.True(h.Util.CompatibilityCheck(v), v)
        Next
        For Each v As String In {"10.40.000", "10.39.999", "9.99.999", ""}
            Assert.False(h.Util.CompatibilityCheck(v), v)
        Next
        h.Util.DisconnectNetFactory(h.Factory)
        ' A factory that has already been disconnected cannot be disconnected again, and the
        ' second call throws KeyNotFoundException.
        Assert.Throws(Of KeyNotFoundException)(Sub() h.Util.DisconnectNetFactory(h.Factory))
        ' Once the callback is detached, no default factory is given.
        h.Util.AttachCallback(Nothing)
        Assert.Null(h.Util.DefaultNetFactory())
    End Sub

    <Fact>
    Public Sub UtilReportsVersionsCleansUpAndBoxesThroughItsPointer()
        Dim h As New Host()
        Assert.Equal(GetType(NetUtil).Assembly.GetName().Version.ToString(), h.Util.Version)
        Assert.Equal(40, h.Util.NetVer)
        h.Util.Cleanup()
        ' NetUtil2.CreateBox is given the IUnknown pointer of a NetUtil, and Release drops the
        ' reference that GetIUnknownForObject added.
        Dim punk As IntPtr = Marshal.GetIUnknownForObject(h.Util)
        Assert.Equal(5, New NetUtil2().CreateBox(punk, 5).GetValue())
        Marshal.Release(punk)
    End Sub

    <Fact>
    Public Sub SetAssemblyRefusesANameWithoutAKey()
        ' A refused assembly is dropped again, so a later call still loads its file; an accepted
        ' one would make every later call do nothing.
        Dim util As New NetUtil()
        ' A fresh name on every run keeps this assembly from clashing with one already loaded or
        ' saved by an earlier run.
        Dim name As String = "Unkeyed" & Guid.NewGuid().ToString("N")
        ' The assembly is defined without a key and saved as a file in the temp folder.
        Dim ab As AssemblyBuilder = AppDomain.CurrentDomain.DefineDynamicAssembly(New AssemblyName(name), AssemblyBuilderAccess.Save, Path.GetTempPath())
        ab.DefineDynamicModule(name, name & ".dll")
        ab.Save(name & ".dll")
        Dim dll As String = Path.Combine(Path.GetTempPath(), name & ".dll")
        ' The library's own file is set first, and the unkeyed file comes after it.
        util.SetAssembly(Nothing, GetType(NetUtil).Assembly.Location, Nothing, Nothing)
        util.SetAssembly(Nothing, dll, Nothing, Nothing)
        ' A non-dynamic assembly loaded from that path shows that the later call still loaded the
        ' file.
        Assert.Contains(AppDomain.CurrentDomain.GetAssemblies(), Function(a) Not a.IsDynamic AndAlso a.Location = dll)
        File.Delete(dll)
    End Sub
End Class
