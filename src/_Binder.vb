Imports System.Dynamic
Imports System.Reflection
Imports System.Runtime.InteropServices

''' <summary>
''' Overrides to return the default binder when obtained by FendaLin,
''' and overrides with custom code to ChangeType.
''' </summary>
Friend Class _Binder : Inherits Binder

	Private factoryimpl_ As NetFactoryImpl
	Private type_ As Type ' type of driver object about to be bound
	Private typemap_ As Integer() ' for QueryInterface/Cast

	Private Shared ReadOnly binder_ As Binder = Type.DefaultBinder

	Public Sub New(factoryimpl As NetFactoryImpl, type As Type, typemap As Integer())

		factoryimpl_ = factoryimpl
		type_ = type
		typemap_ = typemap
	End Sub ' New

	Public Overrides Function BindToField _
					 (bindingAttr As BindingFlags,
					  match As System.Reflection.FieldInfo(),
					  value As Object, culture As Globalization.CultureInfo) _
					  As System.Reflection.FieldInfo
		Try
			Return binder_.BindToField(bindingAttr, match, value, culture)

		Catch ex As MissingFieldException
			Throw
		End Try
	End Function ' BindToField

	Public Overrides Function BindToMethod _
					 (bindingAttr As BindingFlags,
					  match As System.Reflection.MethodBase(),
					  ByRef args As Object(),
					  modifiers As System.Reflection.ParameterModifier(),
					  culture As Globalization.CultureInfo,
					  names As String(), ByRef state As Object) _
					  As System.Reflection.MethodBase
	Try
		Return binder_.BindToMethod _
			  (bindingAttr, match, args, modifiers, culture, names, state)

		Catch ex As MissingMethodException
			' The default binder found no match, so each candidate in turn gets the arguments as
			' given, coerced to its parameters, and the first that binds wins. If none does, the
			' original MissingMethodException is rethrown.
			Dim given() As Object = DirectCast(args.Clone(), Object())
			For Each m As MethodBase In match
				given.CopyTo(args, 0)
				Try
					If CoerceArgs(m.GetParameters, args, culture) Then
						Return binder_.BindToMethod _
							  (bindingAttr, New MethodBase() {m}, args, modifiers, culture, names, state)
					End If
				Catch e As InvalidCastException
				Catch e As MissingMethodException
				End Try
			Next
			given.CopyTo(args, 0)
			Throw

		Catch ex As AmbiguousMatchException
			' Ambiguity can come from generic and non-generic overloads matching together.
			' Retry with only the non-generic ones; if none or all are generic, rethrow.
			Dim matchwithoutgenericparams As MethodBase() =
				 RemoveMethodsWithGenericParameters(match)

			If matchwithoutgenericparams IsNot Nothing Then
				Return BindToMethod _
					  (bindingAttr, matchwithoutgenericparams,
					   args, modifiers, culture, names, state)
			Else
				Throw
			End If

		Catch ex As Exception
			Throw
		End Try
	End Function ' BindToMethod

	Public Overrides Function ChangeType _
					 (value As Object, type As Type,
					  culture As Globalization.CultureInfo) As Object
	Try
		If value IsNot Nothing Then
			' Only a value-type argument unwraps a Nullable target, so 5 bound to Nullable(Of
			' Integer) is converted as Integer.
			If value.GetType().IsValueType Then
				Dim nutype As Type = NetTypeImpl.GetNullableUnderlyingType(type)

				If nutype IsNot Nothing Then
					type = nutype
				End If
			End If

			' A non-numeric value aimed at a numeric type falls through to the default binder
			' instead of Convert.ChangeType.
			If NetBoxImpl.IsNumeric(type) Then
				' We are coercing a number. Check to make sure the value is
				' actually numeric before attempting a default change-type.

				If NetBoxImpl.IsNumeric(value.GetType()) Then
					Return Convert.ChangeType(value, type)
				End If
			ElseIf System.Type.GetTypeCode(type) = TypeCode.[Char] _
						   AndAlso System.Type.GetTypeCode(value.GetType()) = TypeCode.String Then
				' Strings of length 1 convert to Char type as expected.

				If CStr(value).Length = 1 Then
					Return CChar(value)
				End If
			End If
		End If

		' The default binder will coerce between reference types that are
		' defined to convert to the dotnet runtime (see NetFactoryImpl,
		' DefineConstants method), or within the class hierarchy.

		Return binder_.ChangeType(value, type, culture)

	Catch ex As Exception
		' A script procedure bound to a delegate parameter becomes that delegate, as in
		' CoerceArg. Any other failure above gets a last try through ModuleCast with the type
		' map. A Nothing result rethrows the original exception.
		If NetTypeImpl.IsDelegate(type) Then Return CoerceArg(value, type, culture)
		Dim rslt As Object = factoryimpl_.ModuleCast _
						(value, type, typemap_, True)

		If rslt IsNot Nothing Then
			Return rslt
		Else
			Throw
		End If
	End Try
	End Function

	Public Overrides Sub ReorderArgumentArray(ByRef args As Object(), state As Object)
		binder_.ReorderArgumentArray(args, state)
	End Sub ' ReorderArgumentArray

	Public Overrides Function SelectMethod _
				(bindingAttr As BindingFlags, match As System.Reflection.MethodBase(),
				 types As Type(), modifiers As System.Reflection.ParameterModifier()) _
				As System.Reflection.MethodBase
	Dim rslt As MethodBase = Nothing

	Try
		rslt = binder_.SelectMethod(bindingAttr, match, types, modifiers)

	Catch ex As AmbiguousMatchException
		Dim matchwithoutgenericparams As MethodBase() =
			 RemoveMethodsWithGenericParameters(match)

		If matchwithoutgenericparams IsNot Nothing Then
			Return SelectMethod _
				  (bindingAttr, matchwithoutgenericparams, types, modifiers)
		Else
			Throw
		End If

	End Try

	' Script callbacks arrive typed as _Delegate. For each candidate with a parameter for every
	' type, substitute the candidate's own delegate parameter types in those positions and try
	' that candidate alone.
	If rslt Is Nothing Then
		For i As Integer = 0 To UBound(match)
			If match(i).GetParameters().Length < types.Length Then Continue For
			Dim ptypes(UBound(types)) As Type
			Dim hasDelegate As Boolean = False

			For j As Integer = 0 To UBound(types)
				Dim paramType As Type = match(i).GetParameters()(j).ParameterType

				If types(j) Is GetType(_Delegate) AndAlso NetTypeImpl.IsDelegate(paramType) Then
					hasDelegate = True
					ptypes(j) = paramType
				Else
					ptypes(j) = types(j)
				End If
			Next ' j

			If hasDelegate Then
				rslt = binder_.SelectMethod(bindingAttr, New MethodBase() {match(i)}, ptypes, modifiers)
				If rslt IsNot Nothing Then Return rslt
			End If
		Next ' i

		' As a last resort, types are coerced against the first candidate only.
		If CoerceTypes(match(0).GetParameters(), types) Then
			Return binder_.SelectMethod(bindingAttr, match, types, modifiers)
		Else
			Return Nothing ' no method with given signature found
		End If
	Else
		Return rslt
	End If

	End Function ' SelectMethod

	Public Overrides Function SelectProperty _
				(bindingAttr As BindingFlags, match As PropertyInfo(),
				 returnType As Type, indexes As Type(), modifiers As ParameterModifier()) _
				As System.Reflection.PropertyInfo
	Dim rslt As PropertyInfo = Nothing

		Try
			rslt = binder_.SelectProperty _
				  (bindingAttr, match, returnType, indexes, modifiers)

		Catch ex As AmbiguousMatchException
			Throw
		End Try

		If rslt Is Nothing Then
			' Index parameters get the same first-candidate coercion as method parameters.
			If CoerceTypes(match(0).GetIndexParameters, indexes) Then
				Return binder_.SelectProperty _
					  (bindingAttr, match, returnType, indexes, modifiers)
			Else
				Return Nothing ' no property with given signature found
			End If
		Else
			Return rslt
		End If
	End Function ' SelectProperty

	''' <summary>
	''' Type-coerce provided value for passing to a parameter-match method
	''' </summary>
	Private Function CoerceArgs(ByVal params() As ParameterInfo,
							   ByVal args() As Object,
							   ByVal culture As System.Globalization.CultureInfo) As Boolean
		Dim i As Integer

		' One type per given argument: CoerceTypes drops the trailing optional parameters left out.
		Dim types(args.Length - 1) As Type
		For i = 0 To args.Length - 1
			' A Nothing argument leaves its type entry as Nothing.
			If args(i) IsNot Nothing Then types(i) = args(i).GetType()
		Next

		If Not CoerceTypes(params, types) Then Return False

		' Convert the given argument values to their parameter types
		For i = 0 To args.Length - 1
			args(i) = CoerceArg(args(i), params(i).ParameterType, culture)
		Next

		Return True
	End Function ' CoerceArgs

	Private Function CoerceArg(ByVal value As Object,
							 ByVal targettype As Type,
							 ByVal culture As Globalization.CultureInfo) As Object
		Dim valuetype As Type = GetType(Object)

		If value IsNot Nothing Then
			valuetype = value.GetType()
		End If

		If targettype.IsEnum Then
			' Enum.ToObject takes an integral value, so a script number becomes the enum
			' member with that value.
			value = [Enum].ToObject(targettype, value)
		ElseIf targettype.IsValueType Then
			value = Convert.ChangeType(value, targettype, culture)
		ElseIf NetTypeImpl.IsDelegate(targettype) Then
			' GetIDispatchForObject adds a reference that Release gives back once the delegate
			' has been created. If no _DelegateWrapper results, the value passes through
			' unchanged.
			Dim idisp As IntPtr = Marshal.GetIDispatchForObject(value)
			Dim delobj As NetBoxImpl = factoryimpl_.CreateNetDelegate _
										  (idisp, targettype)
			Marshal.Release(idisp)
			If delobj IsNot Nothing Then
				Dim dw As _DelegateWrapper = TryCast(delobj.GetValueRaw(), _DelegateWrapper)
				If dw IsNot Nothing Then value = dw.GetDelegate()
			End If
		ElseIf targettype.IsInterface Then
			Dim casted As Object = factoryimpl_.ModuleCast _
											(value, targettype, typemap_, True)

			' allow incompatible type to pass through
			If casted IsNot Nothing Then
				value = casted
			End If
		End If

		Return value
	End Function ' CoerceArg

	''' <summary>
	''' Type-coerce Types for passing to a parameter-match method
	''' </summary>
	Private Function CoerceTypes _
						(ByVal params() As System.Reflection.ParameterInfo,
						 ByRef types() As Type) As Boolean
		Dim i As Integer
		Dim paramslen As Integer = params.Length

		' Trailing optional parameters are dropped only while there are more parameters than
		' types. Example: params (a, b Optional, c Optional) with one type gives paramslen 1.
		While paramslen > 0 AndAlso paramslen > types.Length AndAlso
			   params(paramslen - 1).IsOptional
			paramslen -= 1
		End While

		' A count mismatch or an incompatible type returns False.
		If paramslen <> types.Length Then Return False

		' check that the given types can be converted to the parameter types 

		For i = 0 To paramslen - 1
			If Not IsTypeCompatible(params(i).ParameterType, types(i)) Then
				Return False
			End If
		Next

		' coerce the given types 

		ReDim Preserve types(params.Length - 1)

		For i = 0 To types.Length - 1
			types(i) = params(i).ParameterType
		Next

		Return True
	End Function ' CoerceTypes

	'''<summary>
	'''VB.Net performs limited type conversion for parameters of reference types.
	'''</summary>
	Private Function IsTypeCompatible _
					(ByVal toType As Type,
					 ByVal fromType As Type) As Boolean
		If toType Is fromType Then Return True
		' Object and delegate parameters accept any argument; delegates are built later in
		' CoerceArg.
		If toType Is GetType(Object) OrElse NetTypeImpl.IsDelegate(toType) Then Return True
		' A Nothing argument (no type) fits any reference type.
		If fromType Is Nothing Then Return Not toType.IsValueType
		' A script object of the host arrives as a COM object; an interface parameter accepts it,
		' and CoerceArg casts it with ModuleCast.
		If toType.IsInterface AndAlso fromType.IsCOMObject Then Return True

		If fromType Is GetType(System.Array) Then
			' An Array argument is accepted when the target is related to IEnumerable in
			' either direction.
			Return IsTypeCompatible(GetType(System.Collections.IEnumerable), toType)
		End If

		If fromType.IsValueType <> toType.IsValueType Then Return False

		' One might be tempted to do shortcut here for
		' fromType.IsSubclassOf(toType) but this would
		' not work for interfaces!

		If Not fromType.IsValueType Then
			' Assignability is checked both ways, so a base-typed argument may bind to a
			' derived parameter.
			If Not NetTypeImpl.IsAssignableFrom(toType, fromType) _
				 AndAlso Not NetTypeImpl.IsAssignableFrom(fromType, toType) Then
				Return False
			End If
		Else
			' Value types are compatible only when both are numeric.
			Return NetBoxImpl.IsNumeric(fromType) AndAlso NetBoxImpl.IsNumeric(toType)
		End If

		Return True
	End Function ' IsTypeCompatible

	''' <summary>
	''' Removes methods with a generic parameter from the match array for the
	''' non-generic binder to handle.
	''' </summary>
	''' <returns>An array of remaining methods, else null if all the methods
	''' have generic parameters.</returns>
	''' <remarks>Does not disturb generic methods, which are handled via
	''' NetTypeImpl.Invoke since their generic parameters must be declared.
	''' </remarks>
	Private Function RemoveMethodsWithGenericParameters _
						(match As MethodBase()) As MethodBase()
		' Most arrays will be all nongeneric or all generic

		Dim nonCount As Integer = 0
		For Each mi In match
			If Not mi.ContainsGenericParameters Then nonCount += 1
		Next
		' Returning Nothing when nothing would be removed keeps the callers' recursive retry
		' from looping on the same array.
		If nonCount = 0 Or nonCount = match.Length Then Return Nothing

		' mixed nongeneric and generic

		Dim out(nonCount - 1) As MethodBase
		nonCount = 0
		For Each mi In match
			If Not mi.ContainsGenericParameters Then
				out(nonCount) = mi
				nonCount += 1
			End If
		Next
		Return out
	End Function ' RemoveMethodsWithGenericParameters

End Class ' _Binder
