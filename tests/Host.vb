<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Starts the library as the native engine does: a NetUtil that passes CompatibilityCheck, with
''' the host stand-in attached, its default factory and a context holding mscorlib.
''' </summary>
Public Class Host
    Public ReadOnly Util As New NetUtil()
    Public ReadOnly Callback As New HostCallback()
    Public ReadOnly Factory As INetFactory
    Public ReadOnly Context As INetContext

    Public Sub New()
        Assert.True(Util.CompatibilityCheck("10.40.002"))
        Util.AttachCallback(Callback)
        Factory = Util.DefaultNetFactory()
        Context = Factory.CreateNetContext()
        Context.AddAssembly(0, 0, Factory.LoadAssembly("mscorlib"))
    End Sub

    Public Function Box(ByVal value As Object) As INetBox
        Dim b As INetBox = Factory.CreateBox()
        b.SetValue(value)
        Return b
    End Function

    Public Function Resolve(ByVal name As String) As INetType
        Dim matches As Integer
        Return Context.ResolveNetType(name, matches)
    End Function

    ''' <summary>
    ''' A late-bound call as the engine makes it; a failure comes back in Ex and is thrown here.
    ''' </summary>
    Public Function Invoke(ByVal type As INetType, ByVal target As INetBox, ByVal name As String, ByVal kind As Short, ParamArray args() As INetBox) As INetBox
        Dim hint As Integer, ex As INetBox = Nothing
        Dim result As INetBox = type.InvokeMember(target, Context, name, kind, args, Nothing, hint, ex)
        If ex IsNot Nothing Then ex.ThrowException()
        Return result
    End Function
End Class
