Imports System.Reflection

''' <summary>
''' A factory's domain and the compiled script DLLs loaded into it, kept by DLL name.
''' </summary>
Public Class _AppDomain

  ''' <summary>
  ''' Nothing stands for the current domain.
  ''' </summary>
  Public Sub New(factoryimpl As NetFactoryImpl, appdom As System.AppDomain)
    factoryimpl_ = factoryimpl
    appdomain_ = If(appdom, System.AppDomain.CurrentDomain)
  End Sub

  Public ReadOnly Property Name As String
    Get
      Return appdomain_.FriendlyName
    End Get
  End Property

  Public ReadOnly Property AppDomain As System.AppDomain
    Get
      Return appdomain_
    End Get
  End Property

  ''' <summary>
  ''' Loads the DLL that Compile wrote, initializes it with the host's callback and boxes it.
  ''' </summary>
  Public Function LoadAssemblyCompiledDll(DllName As INetDllName, callbackimpl As ComCallbackImpl) As NetBoxImpl
    Dim assemb As Assembly = Assembly.LoadFrom(_DynamicDllManager.GetDllPath(DllName))
    _DynamicDllManager.InitializeDll(DllName, assemb, callbackimpl)
    dlls_(DllName.DllName) = assemb
    Return factoryimpl_.CreateBoxImpl(assemb)
  End Function

  ''' <summary>
  ''' A loaded DLL whose full name is name, else Nothing.
  ''' </summary>
  Public Function FindDynamicAssembly(name As String) As Assembly
    For Each assemb As Assembly In dlls_.Values
      If assemb.FullName = name Then Return assemb
    Next
    Return Nothing
  End Function

  ''' <summary>
  ''' Throws KeyNotFoundException for a DLL that was never loaded.
  ''' </summary>
  Public Sub UnloadAssemblyCompiledDll(DllName As INetDllName)
    _DynamicDllManager.TerminateDll(DllName, dlls_(DllName.DllName))
    dlls_.Remove(DllName.DllName)
  End Sub

  Public Function COMInteropPath(typelib As System.Runtime.InteropServices.ComTypes.ITypeLib, name As String) As String
    Return _DynamicDllManager.COMInteropPath(typelib, name)
  End Function

  Private factoryimpl_ As NetFactoryImpl
  Private appdomain_ As System.AppDomain
  Private dlls_ As New Dictionary(Of String, Assembly)

End Class
