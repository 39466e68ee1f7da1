' SKELETON: to be written (issue 7)
Public Class _AppDomain
    Public Sub New(factoryimpl As NetFactoryImpl, appdom As System.AppDomain)
    End Sub
    Public ReadOnly Property Name As String
        Get
            Return System.AppDomain.CurrentDomain.FriendlyName
        End Get
    End Property
    Public ReadOnly Property AppDomain As System.AppDomain
        Get
            Return System.AppDomain.CurrentDomain
        End Get
    End Property
    Public Function LoadAssemblyCompiledDll(DllName As INetDllName, callbackimpl As ComCallbackImpl) As NetBoxImpl
        Throw New NotImplementedException()
    End Function
    Public Function FindDynamicAssembly(name As String) As System.Reflection.Assembly
        Return Nothing
    End Function
    Public Sub UnloadAssemblyCompiledDll(DllName As INetDllName)
    End Sub
    Public Function COMInteropPath(typelib As System.Runtime.InteropServices.ComTypes.ITypeLib, name As String) As String
        Throw New NotImplementedException()
    End Function
End Class
