Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Runtime.Remoting.Messaging
Imports System.Runtime.Remoting.Proxies

''' <summary>
''' A script object as a .NET interface: each call on the interface goes by member name, with its
''' arguments, to the script object behind the pointer through a late-bound call, and the result
''' comes back as the member's return type.
''' </summary>
Friend Class _ImplementsProxy : Inherits RealProxy

	Private pmod_ As IntPtr

	Public Shared Function CreateProxy(factoryimpl As NetFactoryImpl, pmod As IntPtr, type As Type, vt As Integer) As Object
		Return New _ImplementsProxy(pmod, type).GetTransparentProxy()
	End Function

	''' <summary>
	''' The caller releases pmod once the proxy is made, so the proxy keeps a reference of its own.
	''' </summary>
	Private Sub New(pmod As IntPtr, type As Type)
		MyBase.New(type)
		pmod_ = pmod
		Marshal.AddRef(pmod)
	End Sub

	''' <summary>
	''' Nothing is given back once the process shuts down: the pointer's owner may be gone by then.
	''' </summary>
	Protected Overrides Sub Finalize()
		If Not Environment.HasShutdownStarted Then Marshal.Release(pmod_)
		MyBase.Finalize()
	End Sub

	''' <summary>
	''' A property accessor reaches the script object as that property, by the property's name.
	''' An exception from the script side is thrown to the caller.
	''' </summary>
	Public Overrides Function Invoke(msg As IMessage) As IMessage
		Dim mcm As IMethodCallMessage = DirectCast(msg, IMethodCallMessage)
		Dim mi As MethodInfo = DirectCast(mcm.MethodBase, MethodInfo)
		Dim name As String = mcm.MethodName
		Dim bf As BindingFlags = BindingFlags.InvokeMethod
		If mi.IsSpecialName AndAlso name.StartsWith("get_") Then
			name = name.Substring(4)
			bf = BindingFlags.GetProperty
		ElseIf mi.IsSpecialName AndAlso name.StartsWith("set_") Then
			name = name.Substring(4)
			bf = BindingFlags.SetProperty
		End If
		Try
			Dim obj As Object = Marshal.GetObjectForIUnknown(pmod_)
			Dim args() As Object = mcm.Args
			Dim result As Object = obj.GetType().InvokeMember(name, bf, Nothing, obj, args)
			If mi.ReturnType Is GetType(Void) Then
				result = Nothing
			Else
				result = _DelegateWrapper.ReturnValue(result, mi.ReturnType)
			End If
			Return New ReturnMessage(result, args, args.Length, mcm.LogicalCallContext, mcm)
		Catch ex As Exception
			If TypeOf ex Is TargetInvocationException AndAlso ex.InnerException IsNot Nothing Then
				ex = ex.InnerException
			End If
			Return New ReturnMessage(ex, mcm)
		End Try
	End Function

End Class
