' Describes one reflected constructor, method, field or property and invokes it by reflection for
' NetMember. Each constructor first asks the factory whether the member is permitted, then stores
' its deproxied MemberInfo and precomputes the result element type, array rank, nullability and,
' for properties, whether setting is possible. An optional intermediate member set through
' MemberInfo1 is read from the target before the main member runs, so one call can reach through a
' field, property or parameterless method. InvokeMember turns argument boxes into plain values,
' runs InvokeMember_, copies by-reference values back, and boxes either the result or any
' exception.
Imports System.Reflection
Imports System.Runtime.InteropServices

<Guid("B2DBC6B1-57CF-1110-8D99-2FA7D4D70EAB")>
Public Class NetMemberImpl
    Inherits MarshalByRefObject

    Private factoryimpl_ As NetFactoryImpl
    ''' <summary>
    ''' Type map passed to Deproxy, to the binder and to result type lookups.
    ''' </summary>
    Private typemap_() As Integer

    ''' <summary>
    ''' Intermediate member read from the target before memberinfo2_ runs; it is assigned only
    ''' through MemberInfo1.
    ''' </summary>
    Private memberinfo1_ As MemberInfo
    ''' <summary>
    ''' Member that is actually invoked, stored in deproxied form.
    ''' </summary>
    Private memberinfo2_ As MemberInfo
    Private extension_ As Boolean  ' C# extension method
    Private resulttype_ As Type
    ''' <summary>
    ''' Holds typemap_ only when deproxying the result element type changes it; otherwise it stays
    ''' Nothing.
    ''' </summary>
    Private resulttypemap_() As Integer
    Private settingallowed_ As Boolean
    ''' <summary>
    ''' Array rank of the result; stays 0 for results that are not arrays.
    ''' </summary>
    Private resultdim_ As Short
    Private nullableresult_ As Boolean

    ''' <summary>
    ''' Deproxied with the same type map as the main member, and preferred by Name whenever it is
    ''' set.
    ''' </summary>
    Friend WriteOnly Property MemberInfo1() As MemberInfo
        Set(ByVal value As MemberInfo)
            memberinfo1_ = NetTypeImpl.Deproxy(value, typemap_)
        End Set
    End Property

    Public Sub New(ByVal factoryimpl As NetFactoryImpl, ByVal type As Type, ByVal typemap() As Integer, ByVal memberinfo2 As MemberInfo, ByVal extension As Boolean)
        factoryimpl_ = factoryimpl
        memberinfo2_ = memberinfo2
        typemap_ = typemap
        extension_ = extension

        Dim rt As Type = Nothing

        ' The permission check runs before anything else, so a refused member never reaches the
        ' deproxy or result setup.
        If Not factoryimpl_.IsMemberAllowed(type, memberinfo2) Then
            If memberinfo2.MemberType = MemberTypes.Constructor Then
                Throw New Exception("New not allowed.")
            Else
                Throw New Exception("Call not allowed.")
            End If
        End If

        ' The result type is taken from the member as passed in, before deproxying. InitResultType
        ' then compares it with its deproxied form to decide whether a type map must be kept.
        Select Case memberinfo2_.MemberType
            Case MemberTypes.Constructor
                ' For a constructor, the result is the type it creates.
                rt = DirectCast(memberinfo2_, ConstructorInfo).DeclaringType
            Case MemberTypes.Method
                rt = DirectCast(memberinfo2_, MethodInfo).ReturnType
            Case MemberTypes.Field
                rt = DirectCast(memberinfo2_, FieldInfo).FieldType
            Case MemberTypes.Property
                rt = DirectCast(memberinfo2_, PropertyInfo).PropertyType
        End Select

        memberinfo2_ = NetTypeImpl.Deproxy(memberinfo2, typemap_)

        ' A Void method leaves resulttype_ as Nothing, so ResultNetType returns Nothing for it.
        If rt IsNot GetType(Void) Then InitResultType(rt)
    End Sub

    Public Sub New(ByVal factoryimpl As NetFactoryImpl, ByVal type As Type, ByVal typemap() As Integer, ByVal pi As PropertyInfo)
        factoryimpl_ = factoryimpl
        typemap_ = typemap

        If Not factoryimpl_.IsMemberAllowed(type, pi) Then
            Throw New Exception("Call not allowed.")
        End If

        memberinfo2_ = NetTypeImpl.Deproxy(pi, typemap_)
        InitResultType(pi.PropertyType)
    End Sub

    Public Sub New(ByVal factoryimpl As NetFactoryImpl, ByVal type As Type, ByVal typemap() As Integer, ByVal fi As FieldInfo)
        factoryimpl_ = factoryimpl
        typemap_ = typemap

        If Not factoryimpl_.IsMemberAllowed(type, fi) Then
            Throw New Exception("Call not allowed.")
        End If

        memberinfo2_ = NetTypeImpl.Deproxy(fi, typemap_)
        InitResultType(fi.FieldType)
    End Sub

    ''' <summary>
    ''' memberinfo2_ must already be assigned, because the property check below reads it. For
    ''' example, t = Integer(,) gives resulttype_ Integer and resultdim_ 2.
    ''' </summary>
    Private Sub InitResultType(ByVal t As Type)
        resulttype_ = t
        If t.IsArray Then
            resulttype_ = t.GetElementType
            resultdim_ = CShort(t.GetArrayRank)
        End If

        Dim rtproxy As Type = NetTypeImpl.Deproxy(resulttype_, typemap_)

        ' A differing deproxied type means the result involves proxy types, so the map is kept for
        ' later lookups.
        If rtproxy IsNot resulttype_ Then resulttypemap_ = typemap_

        nullableresult_ = Not (NetTypeImpl.GetNullableUnderlyingType(resulttype_) Is Nothing)

        If memberinfo2_.MemberType = MemberTypes.Property Then
            Dim pi As PropertyInfo = DirectCast(memberinfo2_, PropertyInfo)
            ' Only properties get this flag. Fields keep False, but ResultNetType raises the
            ' read-only error for properties only.
            settingallowed_ = Not (pi.GetSetMethod Is Nothing)
        End If
    End Sub

    Public ReadOnly Property Name() As String
        Get
            If (memberinfo1_ Is Nothing) Then
                Return memberinfo2_.Name
            Else
                Return memberinfo1_.Name
            End If
        End Get
    End Property

    ''' <summary>
    ''' Reports the result's array rank through Dim_. It either returns a NetTypeImpl for the
    ''' element type, or sets VT from the type map and returns Nothing.
    ''' </summary>
    Public Function ResultNetType(ByVal IsSet As Boolean, ByRef Dim_ As Short, ByRef VT As Integer) As NetTypeImpl
        ' A set request is refused only for properties without a setter; fields and methods pass
        ' this check.
        If (IsSet) Then
            If Not settingallowed_ Then
                If (memberinfo2_.MemberType = MemberTypes.Property) Then
                    Throw New Exception("Property is read only.")
                End If
            End If
        End If

        Dim_ = resultdim_

        If (Not (resulttypemap_ Is Nothing)) Then
            If (Not (resulttype_ Is Nothing)) Then
                ' For a result type derived from _TypeProxy, the part of its name from the
                ' eleventh character on (Mid is 1-based) is parsed as an index into
                ' resulttypemap_. The mapped value is returned through VT instead of creating a
                ' type.
                If (resulttype_.BaseType Is GetType(_TypeProxy)) Then
                    Dim nr As Integer = CInt(Mid(resulttype_.Name, 11))

                    VT = resulttypemap_(nr)
                    Return Nothing
                End If
            End If
        End If

        If (resulttype_ Is Nothing) Then
            Return Nothing
        Else
            Return factoryimpl_.FindOrCreateNetTypeImpl(resulttype_, resulttypemap_)
        End If
    End Function

    ''' <summary>
    ''' For extension members the target box is passed as the first value, because the static method
    ''' receives the instance as its first parameter.
    ''' </summary>
    Public Function InvokeMember(ByVal boximpl As NetBoxImpl, ByVal invokekind As Short, ByRef Args() As NetBoxImpl, ByRef ByRefs As Integer, ByRef NullableResult As Boolean, ByRef Ex As NetBoxImpl) As NetBoxImpl
        Dim Values() As Object

        If (extension_) Then
            Values = NetBoxImpl.Values(boximpl, Args)
        Else
            Values = NetBoxImpl.Values(Args)
        End If

        Dim o As Object = Nothing

        Try
            ' InvokeMember_ may resize or replace Values (param array packing, optional defaults),
            ' so it takes the array ByRef.
            o = InvokeMember_(boximpl, invokekind, Values, ByRefs, NullableResult)
            If Not (boximpl Is Nothing) Then boximpl.FixIndexedArray()

            ' Only positions flagged in ByRefs are written back into the caller's boxes.
            If (ByRefs <> 0) Then
                factoryimpl_.CopyBack(Args, Values, ByRefs, extension_)
            End If
        Catch e As Exception
            Ex = factoryimpl_.CreateBoxImpl(e)
        End Try

        Return factoryimpl_.CreateBoxImpl(o)
    End Function

    Public Function InvokeMember_(ByVal boximpl As NetBoxImpl, ByVal invokekind As Short, ByRef Values() As Object, ByRef ByRefs As Integer, ByRef NullableResult As Boolean) As Object
        Dim retval As Object = Nothing

        ' Outputs are reset first, so a failed call leaves ByRefs at 0 and NullableResult False.
        ByRefs = 0
        NullableResult = False

        Dim setvalue As Boolean = False

        ' The low four bits select the call kind, and only kind 2 counts as a set.
        Select Case (invokekind And 15)
            Case 2
                setvalue = True
        End Select

        Dim obj As Object = Nothing

        ' Unless the member is an extension or bit 32 of invokekind is on, a target object is
        ' required, and a missing one raises NullReferenceException.
        If (Not extension_ AndAlso (invokekind And 32) = 0) Then
            If Not (boximpl Is Nothing) Then
                obj = boximpl.GetValueRaw()
            End If

            If (obj Is Nothing) Then
                Throw New NullReferenceException()
            End If
        End If

        Try
            ' The intermediate member replaces obj with its value read from the target. The main
            ' member then operates on that value.
            If Not (memberinfo1_ Is Nothing) Then
                obj = NetTypeImpl.TryComCast(obj, memberinfo1_.DeclaringType)
                Dim val As System.ValueType = TryCast(obj, System.ValueType)

                Select Case memberinfo1_.MemberType
                    Case MemberTypes.Method
                        Dim mi1method As MethodInfo = DirectCast(memberinfo1_, MethodInfo)
                        If (val Is Nothing) Then
                            obj = mi1method.Invoke(obj, Nothing)
                        Else
                            obj = mi1method.Invoke(val, Nothing)
                        End If
                    Case MemberTypes.Property
                        Dim pi1getmethod As MethodInfo = DirectCast(memberinfo1_, PropertyInfo).GetGetMethod
                        If (val Is Nothing) Then
                            obj = pi1getmethod.Invoke(obj, Nothing)
                        Else
                            obj = pi1getmethod.Invoke(val, Nothing)
                        End If
                    Case MemberTypes.Field
                        Dim fi1 As FieldInfo = DirectCast(memberinfo1_, FieldInfo)
                        If (val Is Nothing) Then
                            obj = fi1.GetValue(obj)
                        Else
                            obj = fi1.GetValue(val)
                        End If
                End Select

                ' The intermediate value must pass the factory's result check before it is used as
                ' a target.
                If Not (factoryimpl_.IsResultAllowed(obj)) Then
                    Throw New Exception("Type not allowed.")
                End If
            End If

            ' A new binder is built for each call from the factory, the declaring type and the
            ' type map. It is used for argument conversion in the invokes and in param array
            ' packing.
            Dim typebinder As Binder = New _Binder(factoryimpl_, memberinfo2_.DeclaringType, typemap_)

            Select Case (memberinfo2_.MemberType)
                Case MemberTypes.Constructor, MemberTypes.Method, MemberTypes.Property
                    Dim ci As ConstructorInfo = Nothing
                    Dim mi As MethodInfo = Nothing
                    Dim pis() As ParameterInfo = Nothing

                    Select Case memberinfo2_.MemberType
                        Case MemberTypes.Constructor
                            ci = DirectCast(memberinfo2_, ConstructorInfo)
                            pis = ci.GetParameters
                        Case MemberTypes.Method
                            mi = DirectCast(memberinfo2_, MethodInfo)
                            pis = mi.GetParameters
                        Case MemberTypes.Property
                            Dim pi As PropertyInfo = DirectCast(memberinfo2_, PropertyInfo)
                            ' A property uses its setter for set calls and its getter otherwise. A
                            ' missing accessor raises the read-only or write-only error.
                            If (setvalue) Then
                                mi = pi.GetSetMethod
                            Else
                                mi = pi.GetGetMethod
                            End If

                            If (mi Is Nothing) Then
                                If (setvalue) Then
                                    Throw New Exception("Property is read only.")
                                Else
                                    Throw New Exception("Property is write only.")
                                End If
                            End If

                            pis = mi.GetParameters
                    End Select

                    ' True means Values is padded to the parameter count and trimmed back
                    ' afterwards; False means a param array was packed, which skips the trim and
                    ' the ByRefs mask.
                    Dim extraargs As Boolean = True

                    Dim vl As Integer
                    If (Values Is Nothing) Then
                        vl = 0
                    Else
                        vl = Values.Length
                    End If

                    ' Loose trailing values are packed into a new param array unless the caller
                    ' already passed one array per parameter of the parameter's exact type, or any
                    ' array when the parameter is Object(). Example: f(a, ParamArray b() As
                    ' Integer) with values (1, 2, 3) gives vl 3, an array {2, 3} of length 2, and
                    ' Values (1, {2, 3}).
                    If NetTypeImpl.IsParamArray(memberinfo2_) Then
                        If (vl <> pis.Length) _
                            OrElse (Values(UBound(Values)) Is Nothing) _
                            OrElse (Not (Values(UBound(Values)).GetType.IsArray)) _
                            OrElse (Not (pis(UBound(pis)).ParameterType Is GetType(Object())) AndAlso Not (Values(UBound(Values)).GetType Is pis(UBound(pis)).ParameterType)) Then
                            extraargs = False

                            Dim paramarraytype As Type = pis(UBound(pis)).ParameterType.GetElementType
                            Dim ar As System.Array = System.Array.CreateInstance(paramarraytype, vl - UBound(pis))

                            For n As Integer = 0 To UBound(ar)
                                Dim v1 As Object = Values(UBound(pis) + n)
                                ' Elements that are not already of the element type are converted
                                ' by the binder; Object elements and Nothing are stored as they
                                ' are.
                                If (Not (paramarraytype Is GetType(Object)) AndAlso Not (v1 Is Nothing) AndAlso Not (v1.GetType Is paramarraytype)) Then
                                    v1 = typebinder.ChangeType(v1, paramarraytype, Nothing)
                                End If
                                ar.SetValue(v1, n)
                            Next

                            ' With no values at all, the array is created here so the param array
                            ' slot exists.
                            If (Values Is Nothing) Then
                                ReDim Values(UBound(pis))
                            End If

                            ReDim Preserve Values(UBound(pis))
                            Values(UBound(pis)) = ar
                        End If
                    End If

                    ' Values is resized to the parameter count, and trailing optional parameters
                    ' receive their declared defaults.
                    If (extraargs) Then
                        If (vl <> pis.Length) Then
                            If (Values Is Nothing) Then
                                ReDim Values(UBound(pis))
                            End If

                            ReDim Preserve Values(UBound(pis))
                        End If

                        ' For a set, the last supplied value is the new value and belongs in the
                        ' setter's last parameter, so it is moved there and the gap is filled from
                        ' defaults. Example: setter Item(i, Optional j = 5, value) with values (1,
                        ' v) gives vl 2 and ends as (1, 5, v).
                        If (setvalue) Then
                            If (vl - 1 < UBound(pis)) Then
                                Values(UBound(pis)) = Values(vl - 1)
                                Values(vl - 1) = Nothing
                                For j As Integer = vl - 1 To UBound(pis) - 1
                                    If (pis(j).IsOptional) Then
                                        Values(j) = pis(j).DefaultValue
                                    End If
                                Next
                            Else
                                For j2 As Integer = vl To UBound(pis)
                                    If (pis(j2).IsOptional) Then
                                        Values(j2) = pis(j2).DefaultValue
                                    End If
                                Next
                            End If
                        Else
                            For j3 As Integer = vl To UBound(pis)
                                If (pis(j3).IsOptional) Then
                                    Values(j3) = pis(j3).DefaultValue
                                End If
                            Next
                        End If
                    End If

                    ' The target is cast to the member's declaring type before invoking.
                    obj = NetTypeImpl.TryComCast(obj, memberinfo2_.DeclaringType)
                    If Not (ci Is Nothing) Then
                        ' Constructors are invoked without a target object.
                        retval = ci.Invoke(BindingFlags.Default, typebinder, Values, Nothing)
                    Else
                        Dim val As System.ValueType = TryCast(obj, System.ValueType)

                        ' Invoking on the boxed value type changes the boxed copy. SetValue
                        ' stores that box back so changes to the structure are kept, unless it
                        ' is the copy an intermediate member gave, which the box does not hold.
                        If (val Is Nothing) Then
                            retval = mi.Invoke(obj, BindingFlags.Default, typebinder, Values, Nothing)
                        Else
                            retval = mi.Invoke(val, BindingFlags.Default, typebinder, Values, Nothing)
                            If memberinfo1_ Is Nothing Then boximpl.SetValue(obj)
                        End If

                        ' Only results declared as Object are checked against the factory here;
                        ' typed results are not.
                        If ((mi.ReturnType Is GetType(Object)) _
                            AndAlso Not (factoryimpl_.IsResultAllowed(retval))) Then

                            Throw New Exception("Type not allowed.")
                        End If
                    End If

                    ' Values is trimmed back to the caller's original count, so copy-back
                    ' positions match the caller's arguments. With no values it is erased to
                    ' Nothing.
                    If (extraargs) Then
                        If (vl <> pis.Length) Then
                            If (vl = 0) Then
                                Erase Values
                            Else
                                ReDim Preserve Values(vl - 1)
                            End If
                        End If
                    End If

                    ' Bit x of ByRefs is set when parameter x is ByRef, with an extension's
                    ' instance parameter skipped. More than 31 parameters caps the mask at 31 bits
                    ' and sets the sign bit. Example: Sub f(ByRef a, b, ByRef c) gives 1 Or 4 = 5.
                    If (extraargs) Then
                        Dim ll As Integer = pis.Length
                        If extension_ Then ll = ll - 1

                        If (ll > 31) Then
                            ll = 31
                            ByRefs = Integer.MinValue
                        End If

                        Dim off As Integer = 0
                        If (extension_) Then
                            off = 1
                        End If

                        For x As Integer = 0 To ll - 1
                            If (pis(off).ParameterType.IsByRef) Then
                                ByRefs = ByRefs Or (1 << x)
                            End If

                            off = off + 1
                        Next
                    End If
                Case MemberTypes.Field
                    Dim fi As FieldInfo = DirectCast(memberinfo2_, FieldInfo)

                    ' A field set assigns Values(0). As with methods, a value-type target is
                    ' stored back into the box unless it came from an intermediate member.
                    If (setvalue) Then
                        Dim val As System.ValueType = TryCast(obj, System.ValueType)

                        If (val Is Nothing) Then
                            fi.SetValue(obj, Values(0), BindingFlags.Default, typebinder, Nothing)
                        Else
                            fi.SetValue(val, Values(0), BindingFlags.Default, typebinder, Nothing)
                            If memberinfo1_ Is Nothing Then boximpl.SetValue(obj)
                        End If
                    Else
                        retval = fi.GetValue(obj)
                    End If
            End Select
        Catch tie As System.Reflection.TargetInvocationException
            If Not (tie.InnerException Is Nothing) Then
                Throw tie.InnerException
            End If

            Throw
        End Try

        ' Reached only on success, which is why the reset above stays in effect on failure.
        NullableResult = nullableresult_
        Return retval
    End Function

    Public ReadOnly Property IsMethod() As Boolean
        Get
            ' False for constructors, fields and properties.
            Return (memberinfo2_.MemberType = MemberTypes.Method)
        End Get
    End Property

    ''' <summary>
    ''' Returns Nothing when no parameter type exists at Index.
    ''' </summary>
    Public Function ParameterNetType(ByVal Index As Short) As NetTypeImpl
        Dim t As Type = GetParameterType(Index)
        If t Is Nothing Then Return Nothing

        Return factoryimpl_.FindOrCreateNetTypeImpl(t, resulttypemap_)
    End Function

    Private Function GetParameterType(ByVal Index As Short) As Type
        ' For extension members, index 0 means the first parameter after the instance.
        If (extension_) Then Index = CShort(Index + 1)

        Dim pis() As ParameterInfo = Nothing

        Select Case (memberinfo2_.MemberType)
            Case MemberTypes.Constructor
                pis = DirectCast(memberinfo2_, ConstructorInfo).GetParameters
            Case MemberTypes.Method
                pis = DirectCast(memberinfo2_, MethodInfo).GetParameters
            Case MemberTypes.Property
                Dim pi As PropertyInfo = DirectCast(memberinfo2_, PropertyInfo)
                Dim mi As MethodInfo = pi.GetSetMethod
                ' The setter is preferred because its parameters include the value parameter; a
                ' write-only or read-only property falls back to whichever accessor exists.
                If (mi Is Nothing) Then mi = pi.GetGetMethod()
                If Not (mi Is Nothing) Then pis = mi.GetParameters
            Case Else
                Return Nothing
        End Select

        If Not (pis Is Nothing) Then
            ' At least one parameter beyond an extension's instance parameter is needed.
            If (pis.Length > If(extension_, 1, 0)) Then
                If (Index < pis.Length) Then
                    Return pis(Index).ParameterType
                ElseIf NetTypeImpl.IsParamArray(memberinfo2_) Then
                    Return pis(pis.Length - 1).ParameterType
                End If
            End If
        End If

        Return Nothing
    End Function
End Class
