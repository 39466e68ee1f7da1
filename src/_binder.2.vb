Imports System.Reflection
Imports System.Runtime.InteropServices

Partial Friend Class _Binder : Inherits Binder

    ''' <summary>
    ''' A single shared default binder does all real binding; this class only retries around it.
    ''' </summary>
    Shared Sub New()
        binder_ = Type.DefaultBinder
    End Sub

    Public Sub New(factoryimpl As NetFactoryImpl, type As Type)
        factoryimpl_ = factoryimpl
        type_ = type
    End Sub

    Public Overrides Function BindToField(bindingAttr As System.Reflection.BindingFlags, _
        match() As System.Reflection.FieldInfo, value As Object, _
        culture As System.Globalization.CultureInfo) _
        As System.Reflection.FieldInfo
        Return binder_.BindToField(bindingAttr, match, value, culture)
    End Function

    Public Overrides Function BindToMethod(bindingAttr As System.Reflection.BindingFlags, _
        match() As System.Reflection.MethodBase, ByRef args() As Object, _
        modifiers() As System.Reflection.ParameterModifier, culture As System.Globalization.CultureInfo, _
        names() As String, ByRef state As Object) As System.Reflection.MethodBase

        Try
            Return binder_.BindToMethod(bindingAttr, match, args, _
                modifiers, culture, names, state)
        Catch e As MissingMethodException
            ' this is a "no matching method" exception, not "method not found" exception.
            ' That is, it's thrown when method *name* is found, but overload resolution fails
            ' to find a matching signature.

            ' coerce the args and try again
            Dim params() As System.Reflection.ParameterInfo = match(0).GetParameters()
            ' Parameters come from the first candidate only, so coercion targets that
            ' overload's signature. A count mismatch returns False and rethrows the original
            ' MissingMethodException; an incompatible argument type escapes as
            ' InvalidCastException from CoerceTypes.
            If Not CoerceArgs(params, args, culture) Then Throw

            Return binder_.BindToMethod(bindingAttr, match, args, _
                modifiers, culture, names, state)
        Catch e As AmbiguousMatchException
            ' binder_ doesn't handle generic methods.  so skip them if any
            Dim noGenericMethods() As System.Reflection.MethodBase = RemoveMethodsWithGenericParameters(match)
            If noGenericMethods IsNot Nothing Then
                ' Recursion ends: every method in the reduced list is non-generic, so if it is
                ' still ambiguous the helper returns Nothing and the exception is rethrown.
                Return BindToMethod(bindingAttr, noGenericMethods, args, _
                    modifiers, culture, names, state)
            End If

            ' rethrow, there are no non-generic methods
            Throw
        End Try
    End Function

    Public Overrides Function ChangeType(value As Object, _
        type As Type, culture As System.Globalization.CultureInfo) As Object
        Return binder_.ChangeType(value, type, culture)
    End Function

    Public Overrides Sub ReorderArgumentArray(ByRef args() As Object, state As Object)
        binder_.ReorderArgumentArray(args, state)
    End Sub

    Public Overrides Function SelectMethod(bindingAttr As System.Reflection.BindingFlags, _
        match() As System.Reflection.MethodBase, types() As Type, _
        modifiers() As System.Reflection.ParameterModifier) As System.Reflection.MethodBase

        Dim result As System.Reflection.MethodBase = Nothing

        Try
            result = binder_.SelectMethod(bindingAttr, match, types, modifiers)
        Catch e As AmbiguousMatchException
            ' binder_ doesn't handle generic methods.  so skip them if any
            Dim noGenericMethods() As System.Reflection.MethodBase = RemoveMethodsWithGenericParameters(match)
            If noGenericMethods IsNot Nothing Then
                Return SelectMethod(bindingAttr, noGenericMethods, types, modifiers)
            End If

            ' rethrow, there are no non-generic methods
            Throw
        End Try

        ' The default binder returns Nothing rather than throwing when no overload fits the
        ' types, so a null result triggers the coercion retry.
        If result Is Nothing Then
            ' possibly there is a matching method, but the args require
            ' coercion.  coerce the types and try again

            If Not CoerceTypes(match(0).GetParameters, types) Then Return Nothing

            ' CoerceTypes has replaced types with match(0)'s parameter types, so this retry
            ' selects against that exact signature.
            Return binder_.SelectMethod(bindingAttr, match, types, modifiers)
        End If

        Return result
    End Function

    Public Overrides Function SelectProperty(bindingAttr As System.Reflection.BindingFlags, _
        match() As System.Reflection.PropertyInfo, returnType As Type, indexes() As Type, _
        modifiers() As System.Reflection.ParameterModifier) As System.Reflection.PropertyInfo
        Return binder_.SelectProperty(bindingAttr, match, returnType, indexes, modifiers)
    End Function

    Private Function CoerceArgs(params() As System.Reflection.ParameterInfo, _
    args() As Object, culture As System.Globalization.CultureInfo) As Boolean

        ' build required types array, one per given argument: CoerceTypes drops the trailing
        ' optional parameters left out
        Dim types(args.Length - 1) As Type
        Dim argIndex As Integer
        For i As Integer = 0 To args.Length - 1
            ' A null argument leaves its slot as Nothing.
            If args(i) IsNot Nothing Then types(i) = args(i).GetType()
        Next

        ' coerce the types
        If Not CoerceTypes(params, types) Then Return False

        ' coerce the args
        Dim newargs() As Object = args
        ' newargs is the same array as args, so each conversion is written into args
        ' immediately.
        argIndex = 0
        For Each param As System.Reflection.ParameterInfo In params
            ' The default binder fills in the optional parameters left out.
            If argIndex > UBound(args) Then Exit For
            Dim ToT As Type = param.ParameterType

            ' Enum.ToObject turns an integral script value into the enum type.
            If ToT.IsEnum Then
                ' Enum needs to be handled Named COM constants
                newargs(argIndex) = System.Enum.ToObject(ToT, newargs(argIndex))
            ElseIf ToT.IsValueType Then
                ' box is already boxted to other types for a target parameter
                ' need to unbox them for value type parameters
                newargs(argIndex) = System.Convert.ChangeType(newargs(argIndex), ToT, culture)
            ElseIf GetType([Delegate]).IsAssignableFrom(ToT) OrElse _
                GetType(MulticastDelegate).IsAssignableFrom(ToT) Then

                ' need to pass the unwrapped delegate created with AddressOf due to the use
                ' of delegate cache
                Dim pDispatch As IntPtr = Marshal.GetIDispatchForObject(newargs(argIndex))
                Dim box As NetBoxImpl = factoryimpl_.CreateNetDelegate(pDispatch, ToT)
                ' Releases the reference taken by GetIDispatchForObject; the factory call
                ' above receives the pointer before this release.
                Marshal.Release(pDispatch)

                ' If no delegate wrapper is produced, the argument is passed through
                ' unchanged.
                If box IsNot Nothing Then
                    Dim delWrapper As _DelegateWrapper = TryCast(box.GetValueRaw(), _DelegateWrapper)
                    If delWrapper IsNot Nothing Then
                        newargs(argIndex) = delWrapper.GetDelegate()
                    End If
                End If
            End If

            argIndex += 1
        Next

        ' if we got here then we've converted successfully
        For i As Integer = 0 To args.Length - 1
            args(i) = newargs(i)
        Next

        Return True
    End Function

    Private Function CoerceTypes(params() As System.Reflection.ParameterInfo, _
        ByRef types() As Type) As Boolean

        ' required params <= passed args <= params
        Dim requiredParams As Integer = params.Length
        ' Trailing optional parameters are dropped until the count equals the passed types.
        ' For example, with (a, Optional b, Optional c), 1 passed type gives 1 and 2 give 2.
        ' It stops at the first non-optional parameter.
        Do While requiredParams > 0 AndAlso _
        requiredParams > types.Length AndAlso _
        params(requiredParams - 1).IsOptional
            requiredParams = requiredParams - 1
        Loop

        ' for newbies, this means they forgot to pass a value for a non-optional param
        ' and they only way they would have passed the wrong # of args is if saw
        ' DAO.AddNew(Foo) instead of DAO.AddNew.  or the args really are passed wrong.
        If requiredParams <> types.Length Then Return False

        ' check compatibility of object types.  we can't catch all param mismatches,
        ' just the object types we can.
        For i As Integer = 0 To requiredParams - 1
            ' here we've got some param mismatch that we can't handle
            If Not IsTypeCompatible(params(i).ParameterType(), types(i)) Then _
                Throw New InvalidCastException()
        Next

        ' extend our required types to match the # of optional params present
        ReDim Preserve types(params.Length - 1)

        ' extend truncated types with optional params
        For i As Integer = 0 To types.Length - 1
            ' Every slot, including those for passed arguments, ends up holding the declared
            ' parameter type. The caller's ByRef array is replaced.
            types(i) = params(i).ParameterType
        Next

        Return True
    End Function

    Private Function IsTypeCompatible(toType As Type, fromType As Type) As Boolean
        ' everything is assignable to object....right?
        If toType Is GetType(Object) Then Return True

        ' if toType is a Delegate, then any VB method will work.
        If GetType([Delegate]).IsAssignableFrom(toType) Then Return True

        ' a null argument (no type) fits any object type
        If fromType Is Nothing Then Return Not toType.IsValueType

        ' both must be object or value types
        If fromType.IsValueType <> toType.IsValueType Then Return False

        ' Both are reference types here, because the value-type flags matched above.
        If Not fromType.IsValueType Then
            ' both must be object types.  so make sure fromType can
            ' be assigned to toType 
            Return NetTypeImpl.IsAssignableFrom(toType, fromType)
        End If

        ' both are value types.  for now only numerics are supported
        Return NetBoxImpl.IsNumeric(fromType) AndAlso NetBoxImpl.IsNumeric(toType)
    End Function

    Private Function RemoveMethodsWithGenericParameters(match As System.Reflection.MethodBase()) As System.Reflection.MethodBase()
        Dim count As Integer = 0
        For Each method As System.Reflection.MethodBase In match
            ' Excludes open generic methods and methods declared on open generic types.
            If Not method.ContainsGenericParameters Then count += 1
        Next

        ' nothing removed?
        If count = 0 Or count = match.Length Then Return Nothing

        Dim result(count - 1) As System.Reflection.MethodBase
        count = 0
        For Each method As System.Reflection.MethodBase In match
            If Not method.ContainsGenericParameters Then
                result(count) = method
                count += 1
            End If
        Next

        Return result
    End Function

End Class
