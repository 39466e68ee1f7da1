' Exposes a NetFactoryImpl through the COM-visible INetFactory interface. Nearly every member
' forwards straight to the implementation. Wrapper arguments are unwrapped with NetType.Impl or
' NetBox.Impls, and results are rewrapped with NetBox.Wrap, NetContext.Wrap or NetType.Wrap. Wrap
' is the only way to build an instance, and it refuses a Nothing implementation, so factoryimpl_
' is never Nothing. Only AttachCallback keeps its own state, in callback_.
#If AUTHOR_NET Or AUTHOR_DOT_NET Then
Imports System.Runtime.InteropServices
Imports System.Runtime.InteropServices.ComTypes

#Region "COM wrapper class NetFactory"
<System.Runtime.InteropServices.Guid("D835F84A-CAE6-482b-895F-91A3CCF9E998")> _
Public Class NetFactory
		Implements INetFactory
	Private factoryimpl_ As NetFactoryImpl
	''' <summary>
	''' Holds the wrapper of the COM callback that is currently attached, so it can be detached
	''' later.
	''' </summary>
	Private callback_ As ComCallback

	Private Sub New(ByVal factoryimpl As NetFactoryImpl)
		factoryimpl_ = factoryimpl
	End Sub

	Private Function Impl() As NetFactoryImpl
		Return factoryimpl_
	End Function

	Friend Shared Function Impl(ByVal Factory As INetFactory) As NetFactoryImpl
		If Factory Is Nothing Then
			Return Nothing
		Else
			' The cast succeeds only for objects created by Wrap; any other INetFactory
			' implementation raises InvalidCastException.
			Return CType(Factory, NetFactory).Impl()
		End If
	End Function

	Friend Shared Function Wrap(ByVal factoryimpl As NetFactoryImpl) As INetFactory
		If factoryimpl Is Nothing Then
			Return Nothing
		Else
			Return New NetFactory(factoryimpl)
		End If
	End Function

	Public ReadOnly Property AppDomainName() As String Implements INetFactory.AppDomainName
		Get
			Return factoryimpl_.AppDomainName
		End Get
	End Property

	''' <summary>
	''' A non-Nothing callback attaches a new ComCallbackImpl, detaching any previous one. Nothing
	''' detaches the current one, and does nothing if none is attached.
	''' </summary>
	Public Sub AttachCallback(ByVal Callback As ICOMCallback) Implements INetFactory.AttachCallback
		If Not (Callback Is Nothing) Then
			' The old callback is detached before its replacement is created, so at most one is
			' attached at a time.
			If Not (callback_ Is Nothing) Then callback_.Detach()
			Dim callbackimpl As New ComCallbackImpl(factoryimpl_)
			callback_ = New ComCallback(Callback)
			callbackimpl.AttachCallback(callback_)
			' The implementation is fully wired to the callback before the factory sees it.
			factoryimpl_.AttachCallbackImpl(callbackimpl)
		Else
			If Not (callback_ Is Nothing) Then
				' The factory drops the callback implementation before the callback itself is
				' detached.
				factoryimpl_.AttachCallbackImpl(Nothing)
				callback_.Detach()
				callback_ = Nothing
			End If
		End If
	End Sub

	Public Function CreateBox() As INetBox Implements INetFactory.CreateBox
		Return NetBox.Wrap(factoryimpl_.CreateBoxImpl())
	End Function

	Public Function CreateNetContext() As INetContext Implements INetFactory.CreateNetContext
		Return NetContext.Wrap(factoryimpl_.CreateNetContextImpl())
	End Function

	Public Function GetAssemblyName(ByVal Path As String, ByVal AppDir As String) As String Implements INetFactory.GetAssemblyName
		Return factoryimpl_.GetAssemblyName(Path, AppDir)
	End Function

	Public Function LoadAssembly(ByVal AssemblyName As String) As INetBox Implements INetFactory.LoadAssembly
		Return NetBox.Wrap(factoryimpl_.LoadAssembly(AssemblyName))
	End Function

	Public Function LoadAssemblyFile(ByVal Path As String) As INetBox Implements INetFactory.LoadAssemblyFile
		Return NetBox.Wrap(factoryimpl_.LoadAssemblyFile(Path))
	End Function

	Public Function LoadAssemblyCompiledDll(ByVal DllName As INetDllName) As INetBox Implements INetFactory.LoadAssemblyCompiledDll
		Return NetBox.Wrap(factoryimpl_.LoadAssemblyCompiledDll(DllName))
	End Function

	Public Sub UnloadAssemblyCompiledDll(ByVal DllName As INetDllName) Implements INetFactory.UnloadAssemblyCompiledDll
		factoryimpl_.UnloadAssemblyCompiledDll(DllName)
	End Sub

	Public Function CreateAliasNetType(ByVal name As String, ByVal vbalias As String, ByVal vt As Integer) As INetType Implements INetFactory.CreateAliasNetType
		Return NetType.Wrap(factoryimpl_.CreateAliasNetType(name, vbalias, vt))
	End Function

	Public Function CreateCOMException(ByVal err As Integer, ByVal source As String, ByVal message As String, ByVal helpfile As String, ByVal context As Integer) As INetBox Implements INetFactory.CreateCOMException
		Return NetBox.Wrap(factoryimpl_.CreateCOMException(err, source, message, helpfile, context))
	End Function

	Public Function COMInteropPath(ByVal typelib As System.Runtime.InteropServices.ComTypes.ITypeLib, ByVal name As String) As String Implements INetFactory.COMInteropPath
		Return factoryimpl_.COMInteropPath(typelib, name)
	End Function

	Public Function FirePendingEvent() As Boolean Implements INetFactory.FirePendingEvent
		Return factoryimpl_.FirePendingEvent()
	End Function

	Public Function GetException(ByVal hresult As Integer, ByVal errinfo As IntPtr) As INetBox Implements INetFactory.GetException
		Return NetBox.Wrap(factoryimpl_.GetException(hresult, errinfo))
	End Function

	Public Function ModuleCast(ByVal punk As IntPtr, ByVal Type As INetType) As INetBox Implements INetFactory.ModuleCast
		' The type wrapper is unwrapped before the call, since the implementation works only with
		' NetTypeImpl.
		Dim typeimpl As NetTypeImpl = NetType.Impl(Type)
		Return NetBox.Wrap(factoryimpl_.ModuleCast(punk, typeimpl))
	End Function

	Public Function GetInitData() As Object Implements INetFactory.GetInitData
		Return factoryimpl_.GetInitData()
	End Function

	Public Function CreateDynamic(ByVal names As String, ByVal Args As INetBox()) As INetBox Implements INetFactory.CreateDynamic
		' The argument wrappers are converted to their implementations as one array before the
		' call.
		Return NetBox.Wrap(factoryimpl_.CreateDynamic(names, NetBox.Impls(Args)))
	End Function

	Public Function IsTokenAllowed(ByVal name As String) As Boolean Implements INetFactory.IsTokenAllowed
		Return factoryimpl_.IsTokenAllowed(name)
	End Function

End Class
#End Region

#End If
