Imports System.Linq.Expressions
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Threading

''' <summary>
''' A script procedure as a delegate of one type. The delegate's call runs the procedure at once on
''' the thread that made the wrapper; from any other thread it is queued on the factory and runs
''' when the host calls FirePendingEvent.
''' </summary>
Friend Class _DelegateWrapper

	Private factoryimpl_ As NetFactoryImpl
	Private dt_ As _DelegateTarget
	Private threadid_ As Integer = Thread.CurrentThread.ManagedThreadId
	Private delegate_ As [Delegate]

	''' <summary>
	''' target is the value of the event box the wrapper was asked for; the call needs nothing of
	''' it. The caller may release its own reference on the pointer once the wrapper is made.
	''' </summary>
	Public Sub New(factoryimpl As NetFactoryImpl, dt As _DelegateTarget, target As Object)
		factoryimpl_ = factoryimpl
		dt_ = dt
		Marshal.AddRef(dt.ComDelegate)
	End Sub

	''' <summary>
	''' Nothing is given back once the process shuts down: the pointer's owner may be gone by then.
	''' </summary>
	Protected Overrides Sub Finalize()
		If Not Environment.HasShutdownStarted Then Marshal.Release(dt_.ComDelegate)
		MyBase.Finalize()
	End Sub

	Friend ReadOnly Property ComDelegate As IntPtr
		Get
			Return dt_.ComDelegate
		End Get
	End Property

	''' <summary>
	''' Made once, so the same delegate can later be removed from an event it was added to.
	''' </summary>
	Public Function GetDelegate() As [Delegate]
		If delegate_ Is Nothing Then
			' The delegate's arguments go to Run in an Object array, and Run's answer is cast to
			' the delegate's return type.
			Dim mi As MethodInfo = dt_.DelegateType.GetMethod("Invoke")
			Dim params As New List(Of ParameterExpression)
			Dim args As New List(Of Expression)
			For Each pi As ParameterInfo In mi.GetParameters()
				Dim p As ParameterExpression = Expression.Parameter(pi.ParameterType, pi.Name)
				params.Add(p)
				args.Add(Expression.Convert(p, GetType(Object)))
			Next
			Dim run As Func(Of Object(), Type, Object) = AddressOf Me.Run
			Dim body As Expression = Expression.Call(Expression.Constant(Me), run.Method,
				Expression.NewArrayInit(GetType(Object), args), Expression.Constant(mi.ReturnType))
			If mi.ReturnType IsNot GetType(Void) Then body = Expression.Convert(body, mi.ReturnType)
			delegate_ = Expression.Lambda(dt_.DelegateType, body, params).Compile()
		End If
		Return delegate_
	End Function

	''' <summary>
	''' The delegate's call. A call queued for later gives the return type's default value.
	''' </summary>
	Private Function Run(Args As Object(), ReturnType As Type) As Object
		Dim result As Object = Nothing
		If Thread.CurrentThread.ManagedThreadId = threadid_ Then
			result = InvokeImpl(Args)
		Else
			factoryimpl_.EnqueueEvent(threadid_, Me, Args)
		End If
		If ReturnType Is GetType(Void) Then Return Nothing
		Return ReturnValue(result, ReturnType)
	End Function

	''' <summary>
	''' A script's result as the type .NET expects: Nothing gives that type's default value, and a
	''' value of another type goes through Convert.ChangeType (the script's -1 for True, say).
	''' </summary>
	Friend Shared Function ReturnValue(result As Object, ReturnType As Type) As Object
		If result Is Nothing Then
			Return If(ReturnType.IsValueType, Activator.CreateInstance(ReturnType), Nothing)
		End If
		If ReturnType.IsInstanceOfType(result) Then Return result
		Return Convert.ChangeType(result, ReturnType)
	End Function

	''' <summary>
	''' The call of the script procedure, made the COM way: the object behind the pointer and a
	''' late-bound call of its default member. An exception from the script side goes to the
	''' factory's ThrowTerminatedException, and the result is then Nothing.
	''' </summary>
	Public Function InvokeImpl(Args As Object()) As Object
		Try
			Dim procedure As Object = Marshal.GetObjectForIUnknown(dt_.ComDelegate)
			Return procedure.GetType().InvokeMember("", BindingFlags.InvokeMethod, Nothing, procedure, Args)
		Catch ex As Exception
			' The script side's own exception is handed on, not reflection's wrapper of it.
			If TypeOf ex Is TargetInvocationException AndAlso ex.InnerException IsNot Nothing Then
				ex = ex.InnerException
			End If
			factoryimpl_.ThrowTerminatedException(ex)
			Return Nothing
		End Try
	End Function

End Class
