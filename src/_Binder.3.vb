' Wraps the framework's default binder so that late-bound calls can still find a method when the
' argument types differ from the parameter types. Field binding, type conversion, argument
' reordering and property selection go straight to the default binder. Method binding and
' selection also start with the default binder. If no method matches and there is exactly one
' candidate, the arguments or types are checked with CoerceTypes and IsTypeCompatible and then
' converted, and the default binder is asked again. If the match is ambiguous, candidates with
' open generic parameters are dropped and binding is retried.
Imports System.Reflection
Imports System.Globalization

'---------------------------------------------------------------------------------------
' Module    : Binder
' Purpose   : Overide the default binder and allow coercion of procedure parameters
'---------------------------------------------------------------------------------------
Friend Class _Binder
    Inherits Binder

    Private type_ As Type
    ''' <summary>
    ''' Shared by every instance, so all work this class does not handle itself uses the same
    ''' default binder.
    ''' </summary>
    Private Shared binder_ As Binder = Type.DefaultBinder

    Public Sub New(ByVal type As Type)
        type_ = type
    End Sub
    '---------------------------------------------------------------------------------------
    ' Method    : BindToField
    '---------------------------------------------------------------------------------------
    Public Overrides Function BindToField( _
        ByVal bindingAttr As BindingFlags, _
        ByVal match() As System.Reflection.FieldInfo, _
        ByVal value As Object, _
        ByVal culture As System.Globalization.CultureInfo _
    ) As System.Reflection.FieldInfo

        ' Fields get no coercion: matching is left entirely to the default binder.
        Return binder_.BindToField(bindingAttr, match, value, culture)
    End Function

    '---------------------------------------------------------------------------------------
    ' Method    : BindToMethod
    '---------------------------------------------------------------------------------------
    Public Overrides Function BindToMethod( _
        ByVal bindingAttr As BindingFlags, _
        ByVal match() As System.Reflection.MethodBase, _
        ByRef args() As Object, _
        ByVal modifiers() As System.Reflection.ParameterModifier, _
        ByVal culture As System.Globalization.CultureInfo, _
        ByVal names() As String, _
        ByRef state As Object _
    ) As System.Reflection.MethodBase

        Try
            ' The default rules are tried first, so coercion only matters when they find no
            ' method.
            Return binder_.BindToMethod(bindingAttr, match, args, modifiers, culture, names, state)

        Catch mmex As MissingMethodException
            ' Coercion is tried only when exactly one candidate exists. With several candidates
            ' there would be no single parameter list to convert towards.
            If match.Length <> 1 Then
                Throw
            ElseIf CoerceArgs(match(0).GetParameters(), args, culture) = False Then
                Throw
            Else
                ' By now CoerceArgs has replaced the elements of args with converted values. That
                ' is why the same call can succeed on this second try, and the caller sees the
                ' converted values through ByRef.
                Return binder_.BindToMethod(bindingAttr, match, args, modifiers, culture, names, state)
            End If

        Catch amex As AmbiguousMatchException
            ' Try getting rid of methods with generic parameters 
            Dim newMatch As MethodBase() = RemoveMethodsWithGenericParameters(match)
            If Not newMatch Is Nothing Then
                ' This recursion ends. Every method in newMatch has no generic parameters, so a
                ' second ambiguity makes RemoveMethodsWithGenericParameters return Nothing and the
                ' exception is rethrown.
                Return BindToMethod(bindingAttr, newMatch, args, modifiers, culture, names, state)
            Else
                Throw
            End If

        End Try

    End Function
    '---------------------------------------------------------------------------------------
    ' Method    : ChangeType
    '---------------------------------------------------------------------------------------
    Public Overrides Function ChangeType( _
        ByVal value As Object, _
        ByVal type As System.Type, _
        ByVal culture As System.Globalization.CultureInfo _
    ) As Object

        ' Conversion, reordering and property selection all behave exactly as in the default
        ' binder.
        Return binder_.ChangeType(value, type, culture)
    End Function
    '---------------------------------------------------------------------------------------
    ' Method    : ReorderArgumentArray
    '---------------------------------------------------------------------------------------
    Public Overrides Sub ReorderArgumentArray( _
        ByRef args() As Object, _
        ByVal state As Object _
    )
        binder_.ReorderArgumentArray(args, state)

    End Sub
    '---------------------------------------------------------------------------------------
    ' Method    : SelectMethod
    '---------------------------------------------------------------------------------------
    Public Overrides Function SelectMethod( _
        ByVal bindingAttr As System.Reflection.BindingFlags, _
        ByVal match() As System.Reflection.MethodBase, _
        ByVal types() As System.Type, _
        ByVal modifiers() As System.Reflection.ParameterModifier _
    ) As System.Reflection.MethodBase

        Dim ret As MethodBase = Nothing

        Try
            ' The default binder returns Nothing when no candidate fits the types, and that case
            ' is handled after the Try block.
            ret = binder_.SelectMethod(bindingAttr, match, types, modifiers)

        Catch amex As AmbiguousMatchException
            ' Try getting rid of methods with generic parameters 
            Dim newMatch As MethodBase() = RemoveMethodsWithGenericParameters(match)
            If Not newMatch Is Nothing Then
                Return SelectMethod(bindingAttr, newMatch, types, modifiers)
            Else
                Throw
            End If
        End Try

        If ret Is Nothing Then
            If match.Length <> 1 Then
                Return Nothing
            ElseIf CoerceTypes(match(0).GetParameters(), types) = False Then
                Return Nothing
            Else
                ' CoerceTypes has overwritten the elements of the caller's types array with the
                ' single candidate's parameter types. The retry is therefore an exact match.
                Return binder_.SelectMethod(bindingAttr, match, types, modifiers)
            End If
        Else
            Return ret
        End If

    End Function
    '---------------------------------------------------------------------------------------
    ' Method    : SelectProperty
    '---------------------------------------------------------------------------------------
    Public Overrides Function SelectProperty( _
        ByVal bindingAttr As System.Reflection.BindingFlags, _
        ByVal match() As System.Reflection.PropertyInfo, _
        ByVal returnType As System.Type, _
        ByVal indexes() As System.Type, _
        ByVal modifiers() As System.Reflection.ParameterModifier _
    ) As System.Reflection.PropertyInfo

        Return binder_.SelectProperty(bindingAttr, match, returnType, indexes, modifiers)
    End Function
    '---------------------------------------------------------------------------------------
    ' Method    : CoerceArgs
    ' Purpose   : Return true if args can be coersed to argTypes(), else return false
    '---------------------------------------------------------------------------------------
    Private Function CoerceArgs( _
        ByVal params As System.Reflection.ParameterInfo(), _
        ByVal args() As Object, _
        ByVal culture As System.Globalization.CultureInfo _
    ) As Boolean

        ' A Nothing argument leaves its slot in argTypes as Nothing, and IsTypeCompatible accepts
        ' that only for non-value parameter types.
        Dim argTypes(args.Length - 1) As Type, i As Integer, param As ParameterInfo

        ' start by working out the types, one per given argument, so a count mismatch fails
        For i = 0 To args.Length - 1
            If args(i) Is Nothing = False Then
                argTypes(i) = args(i).GetType()
            End If
        Next

        If CoerceTypes(params, argTypes) = False Then Return False
        ' newArgs is the same array object as args, so the conversions below write directly into
        ' the caller's arguments.
        Dim newArgs As Object() = args

        ' Args now coerced, now change the values
        i = 0
        ' CoerceTypes has already confirmed that params and args have the same length, so args(i)
        ' stays in range.
        For Each param In params
            Dim argType As Type = GetType(Object)
            If args(i) Is Nothing = False Then
                argType = args(i).GetType()
            End If
            ' Only value-type parameters are converted. Reference arguments already passed the
            ' assignability check and are left as they are. For example, Integer 5 for a Double
            ' parameter becomes 5.0 through Convert.ChangeType with the given culture. A value out
            ' of range for the target type makes Convert.ChangeType throw, and that exception
            ' replaces the MissingMethodException.
            If param.ParameterType.IsValueType Then
                newArgs(i) = Convert.ChangeType(newArgs(i), param.ParameterType, culture)
            End If
            i += 1
        Next

        For i = 0 To args.Length - 1
            args(i) = newArgs(i)
        Next

        Return True

    End Function
    '---------------------------------------------------------------------------------------
    ' Method    : CoerceTypes
    ' Purpose   : Return true if we can coerce args from given types to required types
    '---------------------------------------------------------------------------------------
    Private Function CoerceTypes(ByVal params As System.Reflection.ParameterInfo(), ByVal types() As System.Type) As Boolean
        ' A count mismatch fails at once, which also keeps types(i) below within bounds.
        If params.Length <> types.Length Then Return False
        Dim param As ParameterInfo
        Dim i As Integer = 0
        For Each param In params
            ' A type mismatch returns False, as a count mismatch does, so the caller reports no
            ' match or the original binding failure.
            If IsTypeCompatible(param.ParameterType, types(i)) = False Then
                Return False
            End If
            i += 1
        Next

        ' This runs only after every pair has passed. The types array is then rewritten to the
        ' exact parameter types, so a later default-binder lookup sees a perfect match.
        For i = 0 To types.Length - 1
            types(i) = params(i).ParameterType
        Next

        Return True
    End Function
    '---------------------------------------------------------------------------------------
    ' Method    : IsTypeCompatible
    ' Purpose   : Return true if 2 args are compatible, else return false
    '---------------------------------------------------------------------------------------
    Private Function IsTypeCompatible(ByVal toType As System.Type, ByVal fromType As System.Type) As Boolean
        ' Some examples traced through the branches: Object accepts anything, including Nothing.
        ' String from Nothing gives True. Integer from Nothing gives False. A value type paired
        ' with a reference type gives False. Two reference types defer to
        ' NetTypeImpl.IsAssignableFrom. Two value types pass only when NetBoxImpl.IsNumeric holds
        ' for both.
        If toType Is GetType(Object) Then
            Return True
        ElseIf fromType Is Nothing Then
            ' Nothing can only be passed to object types
            Return Not toType.IsValueType
        ElseIf fromType.IsValueType <> toType.IsValueType Then
            ' Different fundamental types
            Return False
        ElseIf fromType.IsValueType = False Then
            ' Object types
            Return NetTypeImpl.IsAssignableFrom(toType, fromType)
        Else
            ' Values
            Return NetBoxImpl.IsNumeric(fromType) AndAlso NetBoxImpl.IsNumeric(toType)
        End If
    End Function
    '---------------------------------------------------------------------------------------
    ' Method    : RemoveMethodsWithGenericParameters
    ' Purpose   : Try to get rid of generic methods from the method list
    '---------------------------------------------------------------------------------------
    Private Function RemoveMethodsWithGenericParameters(ByVal match() As System.Reflection.MethodBase) As MethodBase()

        ' The first pass counts the methods without open generic parameters, which sizes the
        ' result array.
        Dim cnt As Integer = 0, method As MethodBase

        For Each method In match
            If method.ContainsGenericParameters = False Then
                cnt += 1
            End If
        Next

        ' Nothing is returned when filtering would leave no candidates or would remove none.
        ' Callers take this as the signal to rethrow. For example, three candidates with one
        ' generic give a two-element array.
        If cnt = 0 Or cnt = match.Length Then
            Return Nothing
        Else
            Dim ret(cnt - 1) As MethodBase
            cnt = 0
            ' The second pass copies the non-generic methods in their original order.
            For Each method In match
                If method.ContainsGenericParameters = False Then
                    ret(cnt) = method
                    cnt += 1
                End If
            Next
            Return ret
        End If

    End Function
End Class
