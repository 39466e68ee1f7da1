Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Runtime.InteropServices.ComTypes
Imports System.Text
Imports System.Dynamic

Imports Microsoft.VisualBasic.CompilerServices

''' <summary>
''' Inheriting MarshalByRefObject makes instances cross application domain boundaries by reference
''' rather than by copy, and the Guid attribute fixes the class's COM identity.
''' </summary>
<Guid("FB58E7B6-31E4-1110-AD70-AF05701734BE")> Public Class NetTypeImpl
    Inherits MarshalByRefObject

    ''' <summary>
    ''' Supplies boxes, other type wrappers and casts, plus the permission checks (IsTypeAllowed,
    ''' IsDynamicAllowed, IsMemberAllowed) that gate calls made through this type.
    ''' </summary>
    Private factoryimpl_ As NetFactoryImpl
    ''' <summary>
    ''' The type as given, which may still contain proxy generic arguments; names, events, nested
    ''' types and the vt kind are taken from it.
    ''' </summary>
    Private type_ As System.Type
    ''' <summary>
    ''' Element i is the script vt that proxy number i stands for. Nothing means there are no
    ''' proxies; that also enables the validation cache in Validate and makes IsSameTypeMap return
    ''' False.
    ''' </summary>
    Private typemap_() As Integer
    ''' <summary>
    ''' type_ with each proxy replaced by Object, or the very same instance when there was nothing
    ''' to replace; reflection calls, casts and array creation use this one.
    ''' </summary>
    Private deproxiedtype_ As System.Type

    ''' <summary>
    ''' The upper twelve bits come from the kind chosen in the first constructor, and SetTypeDesc
    ''' may replace the low twenty bits later.
    ''' </summary>
    Private vt_ As Integer
    Private vbalias_ As String

    Private lookupname_ As String

    ''' <summary>
    ''' Filled lazily by InitNullableInfo; a nullablevt_ of -1 marks that it has not run yet.
    ''' </summary>
    Private nullabletype_ As System.Type
    Private nullablevt_ As Integer = -1

    ''' <summary>
    ''' For an enum, the simple-type code of its underlying integral type; for example, an enum over
    ''' Byte gets &amp;H100003 from simpletypes_.
    ''' </summary>
    Private enumvt_ As Integer

    ''' <summary>
    ''' Per-instance memo for the instance IsConvertableFrom, keyed by the source type.
    ''' </summary>
    Private isconvertablefromdict_ As New Dictionary(Of System.Type, Boolean)


    ''' <summary>
    ''' Builds the wrapper for a type reached through the factory, possibly with proxies. The order
    ''' of the kind tests matters: enums are value types and delegates are classes, so each must be
    ''' caught before the broader branch below it.
    ''' </summary>
    Public Sub New(ByVal factoryimpl As NetFactoryImpl, ByVal type As System.Type, ByVal typemap() As Integer, ByVal lookupname As String)
        factoryimpl_ = factoryimpl
        type_ = type
        typemap_ = typemap
        deproxiedtype_ = Deproxy(type_, typemap_)
        If type_.IsEnum Then
            vt_ = &H8100000
            enumvt_ = &H100008
            ' The lookup sets enumvt_ from the underlying type's entry in simpletypes_, which
            ' lists every integral type an enum can be based on.
            simpletypes_.TryGetValue(type_.GetEnumUnderlyingType(), enumvt_) '2018
        ElseIf type_.IsValueType Then
            vt_ = &H8800000
        ElseIf IsDelegate(type_) Then
            vt_ = &HB000000
        Else
            vt_ = &H9000000
        End If
        lookupname_ = lookupname
    End Sub

    ''' <summary>
    ''' Builds the wrapper for a type with a caller-chosen vt and alias. There is no typemap, so no
    ''' deproxying is done and the lookup name is the assembly-qualified name.
    ''' </summary>
    Public Sub New(ByVal factoryimpl As NetFactoryImpl, ByVal type As System.Type, ByVal vt As Integer, ByVal vbalias As String)
        factoryimpl_ = factoryimpl
        type_ = type
        deproxiedtype_ = type_
        vt_ = vt
        vbalias_ = vbalias '8/18/2005
        lookupname_ = type.AssemblyQualifiedName
    End Sub

    ''' <summary>
    ''' Runs before any instance exists, so the enum branch of the first constructor can read the
    ''' table. Add throws on a duplicate key, so each type appears once.
    ''' </summary>
    Shared Sub New()
        simpletypes_.Add(GetType(Boolean), &H100000)
        simpletypes_.Add(GetType(Byte), &H100003)
        simpletypes_.Add(GetType(SByte), &H100002)
        simpletypes_.Add(GetType(Short), &H100004)
        simpletypes_.Add(GetType(UShort), &H100005)
        simpletypes_.Add(GetType(Int32), &H100008)
        simpletypes_.Add(GetType(UInt32), &H100009)
        simpletypes_.Add(GetType(Int64), &H100010)
        simpletypes_.Add(GetType(UInt64), &H100011)
        simpletypes_.Add(GetType(Single), &H100020)
        simpletypes_.Add(GetType(Double), &H100040)
        simpletypes_.Add(GetType(Decimal), &H100200)
        simpletypes_.Add(GetType(DateTime), &H100100)
        simpletypes_.Add(GetType(Char), &H4200001)
        simpletypes_.Add(GetType(String), &H200000)
        simpletypes_.Add(GetType(Object), &HBB00000)
    End Sub

    ''' <summary>
    ''' Turns the script's InvokeKind into reflection flags. Bit 32 selects a static member or, with
    ''' an empty name, a constructor; otherwise instance members are searched. MemberName is ByRef,
    ''' so a Nothing name comes back to the caller as an empty string.
    ''' </summary>
    Private Shared Function CalcBindingFlags(ByRef MemberName As String, ByVal InvokeKind As Short) As BindingFlags
        If MemberName Is Nothing Then MemberName = ""
        Dim bf As BindingFlags

        If (InvokeKind And 32) <> 0 Then
            If MemberName = "" Then
                bf = BindingFlags.CreateInstance
            Else
                bf = BindingFlags.IgnoreCase Or BindingFlags.Static Or BindingFlags.Public Or BindingFlags.FlattenHierarchy
            End If
        Else
            bf = BindingFlags.IgnoreCase Or BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.FlattenHierarchy
        End If

        ' Reflection refuses CreateInstance combined with the member access flags, so a
        ' constructor gets none of them.
        If (bf And BindingFlags.CreateInstance) = 0 Then
            ' The low four bits give the access: 0 is a method call, 1 is a get that may also
            ' reach a method or field, and 2 to 14 is an assignment, plain or compound; 15 adds
            ' nothing. For example, InvokeKind 33 with name Count gives IgnoreCase, Static,
            ' Public, FlattenHierarchy, InvokeMethod, GetProperty, GetField and
            ' OptionalParamBinding.
            Select Case InvokeKind And 15
                Case 0
                    bf = bf Or BindingFlags.InvokeMethod
                Case 1
                    bf = bf Or BindingFlags.InvokeMethod Or BindingFlags.GetProperty Or BindingFlags.GetField
                Case 2 To 14
                    bf = bf Or BindingFlags.SetProperty Or BindingFlags.SetField
            End Select
        End If

        ' OptionalParamBinding lets reflection fill omitted trailing optional parameters with
        ' their defaults.
        Return bf Or BindingFlags.OptionalParamBinding
    End Function

    ''' <summary>
    ''' Maps a member of a proxied type to the same member on the deproxied type by its position
    ''' among same-named members, assuming both types list those overloads in the same order. With
    ''' no typemap, or with no reference match, the member is returned unchanged.
    ''' </summary>
    Friend Shared Function Deproxy(ByVal memberinfo As MemberInfo, ByVal typemap() As Integer) As MemberInfo
        If typemap Is Nothing Then Return memberinfo
        Dim t1 As System.Type = memberinfo.DeclaringType
        Dim t3 As System.Type = Deproxy(t1, typemap)
        Dim mi1() As MemberInfo = t1.GetMember(memberinfo.Name)
        Dim mi3() As MemberInfo = t3.GetMember(memberinfo.Name)
        For i As Integer = 0 To UBound(mi1)
            If mi1(i) Is memberinfo Then
                memberinfo = mi3(i)
                Exit For
            End If
        Next
        Return memberinfo
    End Function

    ''' <summary>
    ''' Returns the input instance itself whenever nothing changes, so callers can compare results
    ''' with Is. Proxy classes, the direct subclasses of _TypeProxy, become Object. Arrays and
    ''' constructed generics are rebuilt only if an element or argument changed; for example,
    ''' List(Of proxy) becomes List(Of Object) and proxy(,) becomes Object(,).
    ''' </summary>
    Friend Shared Function Deproxy(ByVal type As System.Type, ByVal typemap() As Integer) As System.Type
        If typemap Is Nothing OrElse type Is GetType(Object) Then Return type
        If type.BaseType Is GetType(_TypeProxy) Then Return GetType(Object)
        If type.IsArray Then
            Dim t As System.Type = Deproxy(type.GetElementType(), typemap)
            If t Is type.GetElementType() Then Return type
            Dim rank As Integer = type.GetArrayRank()
            ' MakeArrayType() gives a zero-based vector while MakeArrayType(1) gives a rank-one
            ' multidimensional array, so rank 1 must use the former to keep the array's shape.
            Return If(rank = 1, t.MakeArrayType(), t.MakeArrayType(rank))
        End If
        If type.IsGenericType AndAlso Not type.IsGenericTypeDefinition Then
            Dim gtd As System.Type = type.GetGenericTypeDefinition()
            Dim gta() As System.Type = type.GetGenericArguments()
            Dim f As Boolean = False
            For i As Integer = 0 To UBound(gta)
                Dim t0 As System.Type = gta(i)
                Dim t As System.Type = Deproxy(t0, typemap)
                If t IsNot t0 Then
                    gta(i) = t
                    f = True
                End If
            Next
            If f Then Return gtd.MakeGenericType(gta)
        End If
        Return type
    End Function

    ''' <summary>
    ''' Returns T for Nullable(Of T) and Nothing for anything else, including when the
    ''' NullableConverter constructor throws.
    ''' </summary>
    Friend Shared Function GetNullableUnderlyingType(ByVal type As System.Type) As System.Type
        If IsNullableType(type) Then
            Try
                Dim c As New ComponentModel.NullableConverter(type)
                Return c.UnderlyingType
            Catch
            End Try
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the ITypeInfo pointer of the object's first type information, or IntPtr.Zero when
    ''' the value is not IDispatch or reports no type information.
    ''' </summary>
    Private Shared Function GetTypeInfo(ByVal value As Object) As IntPtr
        Dim disp As IDispatch = TryCast(value, IDispatch)
        If disp Is Nothing Then
            Return IntPtr.Zero
        End If
        Dim count As UInteger = 0
        disp.GetTypeInfoCount(count)
        If count < 1 Then
            Return IntPtr.Zero
        End If
        Dim typeinfo As IntPtr
        disp.GetTypeInfo(0, 0, typeinfo)
        Return typeinfo
    End Function


    ''' <summary>
    ''' Finds a user-defined conversion operator by exact types. It checks the target type first,
    ''' then the source type, for a public static op_Implicit or op_Explicit taking exactly fromType
    ''' and returning exactly toType. Base types and interfaces are not considered, and implicit and
    ''' explicit operators are treated alike. For example, (Decimal, Integer) finds
    ''' Decimal.op_Implicit(Integer).
    ''' </summary>
    Friend Shared Function GetConversionFromMethod(ByVal toType As System.Type, ByVal fromType As System.Type) As MethodInfo
        For Each m As MethodInfo In toType.GetMethods(BindingFlags.Static Or BindingFlags.Public Or BindingFlags.InvokeMethod)
            If m.IsSpecialName AndAlso m.ReturnType = toType Then
                If m.Name = "op_Implicit" OrElse m.Name = "op_Explicit" Then
                    Dim pis As ParameterInfo() = m.GetParameters()
                    If pis.Length = 1 AndAlso pis(0).ParameterType = fromType Then
                        Return m
                    End If
                End If
            End If
        Next
        For Each m As MethodInfo In fromType.GetMethods(BindingFlags.Static Or BindingFlags.Public Or BindingFlags.InvokeMethod)
            If m.IsSpecialName AndAlso m.ReturnType = toType Then
                If m.Name = "op_Implicit" OrElse m.Name = "op_Explicit" Then
                    Dim pis As ParameterInfo() = m.GetParameters()
                    If pis.Length = 1 AndAlso pis(0).ParameterType = fromType Then
                        Return m
                    End If
                End If
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Checks in order: type equivalence (as for embedded interop types), then ordinary
    ''' assignability, then, for two interfaces, a structural test in which every interface the
    ''' target inherits must be assignable from some interface the source inherits. A pair that is
    ''' not two interfaces and failed the first two tests is rejected.
    ''' </summary>
    Friend Shared Function IsAssignableFrom(ByVal target_type As System.Type, ByVal source_type As System.Type) As Boolean
        If source_type.IsEquivalentTo(target_type) Then
            Return True
        End If
        If target_type.IsAssignableFrom(source_type) Then
            Return True
        End If
        If Not target_type.IsInterface Or Not source_type.IsInterface Then
            Return False
        End If
        Dim sif As Type() = source_type.GetInterfaces()
        For Each tif As Type In target_type.GetInterfaces()
            Dim f As Boolean = False
            For Each sif0 As Type In sif
                If tif.IsAssignableFrom(sif0) Then f = True : Exit For
            Next
            If Not f Then Return False
        Next
        Return True
    End Function

    ''' <summary>
    ''' The attribute tests here and in IsCoClass look only at attributes declared directly on the
    ''' type.
    ''' </summary>
    Friend Shared Function IsComEventInterface(ByVal type As System.Type) As Boolean
        Dim a() As Object = type.GetCustomAttributes(GetType(ComEventInterfaceAttribute), False)
        Return a IsNot Nothing And a.Length > 0
    End Function

    Friend Shared Function IsCoClass(ByVal type As System.Type) As Boolean
        Dim a() As Object = type.GetCustomAttributes(GetType(CoClassAttribute), False)
        Return a IsNot Nothing AndAlso a.Length > 0
    End Function


    ''' <summary>
    ''' True when GetConversionFromMethod finds an operator; the instance overload memoizes this per
    ''' source type.
    ''' </summary>
    Friend Shared Function IsConvertableFrom(ByVal toType As System.Type, ByVal fromType As System.Type) As Boolean
        Return GetConversionFromMethod(toType, fromType) IsNot Nothing
    End Function

    ''' <summary>
    ''' Every delegate type derives from Delegate, MulticastDelegate included, so this is true for
    ''' any delegate type and for Delegate itself.
    ''' </summary>
    Friend Shared Function IsDelegate(ByVal type As System.Type) As Boolean
        Return GetType([Delegate]).IsAssignableFrom(type) OrElse GetType(MulticastDelegate).IsAssignableFrom(type)
    End Function

    ''' <summary>
    ''' True for Nullable(Of T) with any T, and also for the open Nullable(Of ) definition, since a
    ''' definition's GetGenericTypeDefinition is itself.
    ''' </summary>
    Friend Shared Function IsNullableType(ByVal type As System.Type) As Boolean
        Return type.IsGenericType AndAlso type.GetGenericTypeDefinition() IsNot Nothing AndAlso type.GetGenericTypeDefinition().Equals(GetType(Nullable(Of )))
    End Function

    ''' <summary>
    ''' A constructor or method counts as taking a ParamArray when its last parameter carries
    ''' ParamArrayAttribute; properties, fields and parameterless members give False.
    ''' </summary>
    Friend Shared Function IsParamArray(ByVal mi As MemberInfo) As Boolean
        Dim pis As ParameterInfo() = Nothing
        Select Case mi.MemberType
            Case MemberTypes.Constructor
                pis = DirectCast(mi, ConstructorInfo).GetParameters()
            Case MemberTypes.Method
                pis = DirectCast(mi, MethodInfo).GetParameters()
        End Select
        Return pis IsNot Nothing AndAlso pis.Length > 0 AndAlso IsParamArray(pis(UBound(pis)))
    End Function

    Friend Shared Function IsParamArray(ByVal pi As ParameterInfo) As Boolean
        Dim a() As Object = pi.GetCustomAttributes(GetType(ParamArrayAttribute), False)
        Return a IsNot Nothing And a.Length > 0
    End Function

    ''' <summary>
    ''' Compares element by element. A Nothing map on either side gives False, so two unmapped types
    ''' never match here.
    ''' </summary>
    Private Function IsSameTypeMap(ByVal typemap() As Integer) As Boolean
        If typemap Is Nothing OrElse typemap_ Is Nothing OrElse typemap.Length <> typemap_.Length Then
            Return False
        End If
        For i As Integer = 0 To UBound(typemap)
            If typemap(i) <> typemap_(i) Then
                Return False
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' Only runtime COM objects are rewrapped, as the given managed type, so that reflection can
    ''' bind against that interface. Other objects, and any rewrap that fails, come back unchanged.
    ''' </summary>
    Friend Shared Function TryComCast(ByVal obj As Object, ByVal type As System.Type) As Object
        If obj Is Nothing Then
            Return Nothing
        End If
        Try
            If Not obj.GetType().IsCOMObject Then Return obj
            obj = System.Runtime.InteropServices.Marshal.CreateWrapperOfType(obj, type)
        Catch
        End Try
        Return obj
    End Function

    ''' <summary>
    ''' Each proxy generic argument in the name is replaced by a marker carrying the script type
    ''' name and its vt, with an array's suffix kept. The character at position 10 of the proxy's
    ''' name is parsed as its index into typemap_. Only the first occurrence is replaced for each
    ''' argument, in argument order.
    ''' </summary>
    Private Function DeproxyName(ByVal name As String) As String
        If typemap_ IsNot Nothing Then
            For Each t As System.Type In type_.GetGenericArguments()
                If (If(t.IsArray, t.GetElementType(), t)).BaseType Is GetType(_TypeProxy) Then
                    ' Reading a single character limits proxy indexes to 0 through 9.
                    Dim i As Integer = CInt(t.Name.Substring(10, 1))
                    Dim vt As Integer = typemap_(i)
                    Dim s0 As String = factoryimpl_.GetCallbackImpl().GetVTName(vt)
                    Dim s1 As String = "$FendaLin(" + s0 + "=" + CStr(vt) + ")" + t.Name.Substring(11)
                    Dim s2 As String = t.AssemblyQualifiedName
                    ' A constructed type's full name lists each argument by its assembly-qualified
                    ' name, so that text is what gets replaced.
                    name = Replace(name, s2, s1, 1, 1)
                End If
            Next
        End If
        Return name
    End Function

    ''' <summary>
    ''' Computed on first use, with -1 meaning not yet computed. A reference type reports its
    ''' own vt, except Object, which reports 0. A non-nullable value type reports 0, and Nullable(Of
    ''' T) reports T's vt.
    ''' </summary>
    Private Sub InitNullableInfo()
        If nullablevt_ <> -1 Then Return
        If Not type_.IsValueType Then
            nullablevt_ = If(vt_ = &HBB00000, 0, vt_)
            Return
        End If
        nullabletype_ = GetNullableUnderlyingType(type_)
        If nullabletype_ Is Nothing Then
            nullablevt_ = 0
        Else
            ' The underlying type is looked up without a typemap, so its vt is the plain one for
            ' T.
            Dim ti As NetTypeImpl = factoryimpl_.FindOrCreateNetTypeImpl(nullabletype_, Nothing)
            nullablevt_ = ti.VT
        End If
    End Sub

    ''' <summary>
    ''' Chooses the reflection type for an argument whose script vt is vt, given the caller's
    ''' typemap. A matching vt gives type_, and a fixed delegate code gives _Delegate. When this
    ''' wrapper is Object, a vt listed in the typemap gives the proxy at that index; for example,
    ''' with typemap {A, B} and vt B the result is proxy 1. Anything else falls back to
    ''' deproxiedtype_, and a vt of 0 never reaches the typemap search.
    ''' </summary>
    Friend Function MapType(ByVal vt As Integer, ByVal typemap() As Integer) As System.Type
        If vt = vt_ Then
            Return type_
        End If
        If vt = &H5F00001 Then
            Return GetType(_Delegate) '2013
        End If
        If vt <> 0 AndAlso typemap IsNot Nothing AndAlso type_ Is GetType(Object) Then
            For i As Integer = 0 To UBound(typemap)
                If vt = typemap(i) Then
                    Return _TypeProxy.GetProxyType(i)
                End If
            Next
        End If
        Return deproxiedtype_
    End Function

    Private ReadOnly Property NullableType() As System.Type
        Get
            InitNullableInfo()
            Return nullabletype_
        End Get
    End Property

    Public ReadOnly Property Name() As String
        Get
            ' An open generic definition has no proxy arguments to replace, so its full name is
            ' used as is.
            If type_.IsGenericTypeDefinition Then
                Return type_.FullName
            End If
            Return DeproxyName(type_.FullName)
        End Get
    End Property

    Public ReadOnly Property VT() As Integer
        Get
            Return vt_
        End Get
    End Property

    ''' <summary>
    ''' Keeps the upper twelve bits of vt_ and takes the low twenty from TypeDesc; for example,
    ''' &amp;H9000000 with &amp;H12345 gives &amp;H9012345. The nullable cache is derived from vt_,
    ''' so it is reset to be recomputed.
    ''' </summary>
    Public Sub SetTypeDesc(ByVal TypeDesc As Integer)
        '12/2011 allow runtime to specify callback
        vt_ = (vt_ And &HFFF00000) Or (TypeDesc And &HFFFFF)
        nullablevt_ = -1
    End Sub

    ''' <summary>
    ''' Abstract types, interfaces included, count as creatable when NetContextImpl finds a coclass
    ''' implementation for them.
    ''' </summary>
    Public ReadOnly Property Createable() As Boolean
        Get
            '4/07 determines if a type is instantiable
            Return Not type_.IsAbstract OrElse NetContextImpl.GetCoClassImplementation(type_) IsNot Nothing
        End Get
    End Property

    Public ReadOnly Property VBAlias() As String
        Get
            Return vbalias_
        End Get
    End Property

    ''' <summary>
    ''' Runs a call described by InvokeKind on the boxed target, with the arguments passed as boxes.
    ''' Bit 256 on an object implementing IDynamicMetaObjectProvider switches to dynamic binding.
    ''' After the permission check, bit 1024 turns on CallByName in InvokeMember_, and bit 128 makes
    ''' it map the low four bits to a CallType rather than use them raw.
    ''' </summary>
    Public Function InvokeMember(ByVal boximpl As NetBoxImpl, ByVal contextimpl As NetContextImpl, ByVal MemberName As String, ByVal InvokeKind As Short, ByRef Args() As NetBoxImpl, ByVal Names() As String, ByRef Hint As Integer, ByRef Ex As NetBoxImpl) As NetBoxImpl
        If (InvokeKind And 256) <> 0 AndAlso TypeOf boximpl.GetValueRaw() Is IDynamicMetaObjectProvider Then
            If Not factoryimpl_.IsDynamicAllowed(type_, MemberName) Then
                Throw New Exception("Dynamic method call not allowed.")
            End If
            InvokeKind = InvokeKind Or 128S Or 1024S
        End If
        ' The arguments are unboxed into a plain array that InvokeMember_ and reflection may
        ' overwrite; CopyBack later returns those values to the boxes.
        Dim a() As Object = NetBoxImpl.Values(Args)
        ' target stays Nothing for static members and constructors.
        Dim target As Object = If(boximpl Is Nothing, Nothing, boximpl.GetValueRaw())
        Dim result As Object = Nothing
        Try
            result = InvokeMember_(target, contextimpl, MemberName, InvokeKind, a, Names, Hint)
            ' target came back as the structure the call may have changed: the box keeps it.
            If boximpl IsNot Nothing AndAlso TypeOf target Is ValueType Then boximpl.SetValue(target)
            If boximpl IsNot Nothing Then boximpl.FixIndexedArray()
            ' An exception is returned through Ex rather than thrown. In that case the result box
            ' wraps Nothing and ByRef arguments are not copied back, nor are they after a set.
            If (InvokeKind And 15) < 2 Then factoryimpl_.CopyBack(Args, a, -1, False)
        Catch err As Exception
            ' The result box below is still created, wrapping whatever result holds, which is
            ' Nothing when the call threw.
            Ex = factoryimpl_.CreateBoxImpl(err)
        End Try
        Return factoryimpl_.CreateBoxImpl(result)
    End Function

    ''' <summary>
    ''' Core of a call. It reads these bits of InvokeKind: the low four select method, get, set or a
    ''' compound operator; 32 a static member or constructor; 256 keeps extension methods out; 1024
    ''' late binding through CallByName; 128, together with 1024, maps the low bits to a CallType;
    ''' 2048 requires a constant. Errors are gathered in e and thrown only at the end, so a later
    ''' fallback can replace an error found earlier. target is ByRef so that a changed structure
    ''' comes back to InvokeMember.
    ''' </summary>
    Private Function InvokeMember_(ByRef target As Object, ByVal contextimpl As NetContextImpl, ByVal MemberName As String, ByVal InvokeKind As Short, ByRef values() As Object, ByVal Names() As String, ByRef Hint As Integer) As Object
        Dim dynamic As Boolean = (InvokeKind And 1024) <> 0
        Dim optional_explicit As Boolean = dynamic AndAlso (InvokeKind And 128) = 0
        ' A compound assignment such as a += b is turned into a get followed by a set. The index
        ' arguments are values(1) onward, and values(0) is the right-hand operand. The low four
        ' bits of InvokeKind are replaced by 1 for the get. After the operator is applied, they
        ' are replaced by 2 so the rest of this method performs the set with the index arguments
        ' followed by the combined value, the order a set takes.
        If Not optional_explicit AndAlso (InvokeKind And 15) > 2 Then 'Compound op
            ' For example, InvokeKind &H23 gives &H21, a static get of the same member.
            Dim ikop As Short = CShort(InvokeKind And &HFFF0 Or 1)
            Dim lvalues(-1) As Object
            If values.Length > 1 Then
                ReDim lvalues(UBound(values) - 1)
                For i As Integer = 0 To UBound(lvalues)
                    lvalues(i) = values(i + 1)
                Next
            End If
            '2021 sequence: get old value, apply new value, set new value.
            Dim lHint As Integer = 0
            Dim left As Object = InvokeMember_(target, contextimpl, MemberName, ikop, lvalues, Names, lHint)
            Util.SetOp_(InvokeKind And 15, left, values(0))
            ' After SetOp_ with the right-hand operand, left is appended as the value to assign.
            ' For example, values {5, 2} for x(2) += 5 become lvalues {2}, then {2, left}.
            ReDim Preserve lvalues(lvalues.Length)
            lvalues(UBound(lvalues)) = left
            values = lvalues
            InvokeKind = CShort(InvokeKind And &HFFF0 Or 2)
        End If
        Dim e As Exception = Nothing
        Dim result As Object = Nothing

        If dynamic Then
            Try
                ' Without remapping, the low bits are taken directly as a CallType value. With 128
                ' set, they are mapped from 0, 1 and 2 to Method, Get and Set, and any other value
                ' is an internal error.
                Dim ct As CallType = CType(InvokeKind And 15, CallType)
                If Not optional_explicit Then
                    Select Case InvokeKind And 15
                        Case 0
                            ct = CallType.Method
                        Case 1
                            ct = CallType.Get
                        Case 2
                            ct = CallType.Set
                        Case Else
                            Throw New Exception("Internal error, invalid InvokeKind")
                    End Select
                End If
                If values Is Nothing Then
                    result = CallByName(target, MemberName, ct)
                Else
                    result = CallByName(target, MemberName, ct, values)
                End If
            Catch ex As Exception
                e = ex
            End Try
        Else
            ' The reflection path starts from the deproxied type; with CreateInstance on an
            ' interface, the coclass that implements it is used instead.
            Dim type As Type = deproxiedtype_
            Dim bf As BindingFlags = CalcBindingFlags(MemberName, InvokeKind)
            If (bf And BindingFlags.CreateInstance) <> 0 Then '10/06 use CoClass instead of interface for .new()
                Dim t0 As System.Type = NetContextImpl.GetCoClassImplementation(type)
                If t0 IsNot Nothing Then type = t0
            End If
            ' An instance call with no target fails early with NullReferenceException. Bit 2048
            ' accepts only an enum or a type that has a public field of that exact name.
            If (InvokeKind And 32) = 0 AndAlso target Is Nothing Then
                Throw New NullReferenceException()
            ElseIf (InvokeKind And 2048) <> 0 AndAlso Not type.IsEnum AndAlso type.GetField(MemberName) Is Nothing Then
                Throw New Exception("Not a constant type.")
            End If
            Dim arr As Array = Nothing
            ' An empty name on an array target means indexing, which is done after the search
            ' without reflection.
            If MemberName = "" Then
                arr = TryCast(target, Array)
            End If

            '9/05 Parameter modifier is needed to overload InvokeMember:
            Dim pms() As ParameterModifier = Nothing
            If values IsNot Nothing AndAlso values.Length > 0 Then
                Dim pm1 As New ParameterModifier(values.Length)
                For i As Integer = 0 To values.Length - 1
                    pm1(i) = True
                Next
                pms = New ParameterModifier() {pm1}
            End If
            Dim latebound As Boolean = False
            Dim latebounderror As Exception = Nothing
            ' Hint protocol: 0 means no history, and Integer.MaxValue means an extension method
            ' worked last time, so the search is skipped. An odd value 2k-1 means a direct call on
            ' the k-th searched type worked. An even value 2k means the
            ' parameterless-member-then-index path on the k-th type worked. nextdim advances by 2
            ' per type to line up with these values.
            If Hint = Integer.MaxValue Then
                latebound = True
            ElseIf arr Is Nothing Then
                Dim nextdim As Integer = 0
                Dim isinterface As Boolean = type.IsInterface
                Dim queue As New Queue()
                queue.Enqueue(type)
                While queue.Count > 0
                    nextdim += 2

                    type = DirectCast(queue.Dequeue(), System.Type)
                    If target IsNot Nothing AndAlso Not factoryimpl_.IsDynamicAllowed(type, MemberName) Then
                        Throw New Exception("Dynamic method call not allowed.")
                    End If
                    Dim bi As New _Binder(factoryimpl_, type, typemap_)
                    arr = Nothing
                    latebound = False

                    ' With a hint, only the attempt it names is made. For example, Hint 3 skips
                    ' type 1 (nextdim 2) and calls directly on type 2 (nextdim 4); Hint 4 skips
                    ' the direct call on type 2 and goes to the indexed path there.
                    If Hint > 0 AndAlso Hint + 1 <> nextdim Then
                        latebound = True
                    Else
                        Try
                            ' A value type is invoked through a ValueType reference to the boxed
                            ' target, and target is then set from it, so a changed structure
                            ' reaches the caller's box.
                            If type.IsValueType AndAlso target IsNot Nothing Then
                                Dim vt As ValueType = DirectCast(target, ValueType)
                                result = type.InvokeMember(MemberName, bf, bi, vt, values, pms, Nothing, Names)
                                e = Nothing
                                latebounderror = Nothing
                                target = vt 'This value can change in some cases.
                            Else
                                ' A COM object is rewrapped as the type being tried, which may be
                                ' one of its base interfaces.
                                target = TryComCast(target, type)
                                result = type.InvokeMember(MemberName, bf, bi, target, values, pms, Nothing, Names)
                                e = Nothing
                                latebounderror = Nothing
                            End If
                        Catch ex1 As MissingMethodException
                            latebounderror = ex1
                            latebound = True
                        Catch ex2 As System.Runtime.InteropServices.COMException
                            If ex2.ErrorCode = &H80020006 Then
                                latebounderror = ex2
                                latebound = True
                            Else
                                e = ex2
                            End If
                        Catch ex3 As System.Reflection.TargetInvocationException
                            If ex3.InnerException IsNot Nothing Then
                                e = ex3.InnerException
                            ElseIf e Is Nothing AndAlso type.IsImport Then
                                latebounderror = ex3
                                latebound = True
                            Else
                                e = ex3
                            End If
                        Catch ex4 As System.Reflection.TargetException
                            If type.IsImport Then
                                latebounderror = ex4
                                latebound = True
                            Else
                                e = ex4
                            End If
                        Catch ex As Exception
                            e = ex
                        End Try
                        ' A direct success records the odd hint for this type.
                        If Not latebound Then Hint = nextdim - 1
                    End If



                    ' Fallback for a call with arguments: read the member with no arguments, then
                    ' index the result if it is an array; otherwise call the result's default
                    ' member with the original arguments and flags. For example, obj.Items(2),
                    ' where Items takes no parameters and returns a collection, becomes a read of
                    ' Items and then the collection's default member with 2. On a set, the last
                    ' value goes to that default member or array element.
                    If latebound AndAlso (Hint = 0 OrElse Hint = nextdim) AndAlso values IsNot Nothing AndAlso values.Length > 0 Then
                        latebound = False
                        Dim noargbf As BindingFlags = BindingFlags.IgnoreCase Or BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.FlattenHierarchy Or BindingFlags.OptionalParamBinding Or
                                                                  BindingFlags.GetProperty Or BindingFlags.GetField Or BindingFlags.InvokeMethod
                        Try
                            target = TryComCast(target, type)
                            Dim ro As Object = type.InvokeMember(MemberName, noargbf, bi, target, Nothing, Nothing, Nothing, Nothing)
                            Try
                                ' An array result leaves arr set, and the indexing itself happens
                                ' after the loop.
                                arr = TryCast(ro, Array)
                                If arr Is Nothing Then
                                    Dim t2 As Type = ro.GetType
                                    Dim bi2 As New _Binder(factoryimpl_, t2, typemap_)
                                    result = t2.InvokeMember("", bf, bi2, ro, values, pms, Nothing, Names)
                                    e = Nothing
                                    latebounderror = Nothing
                                End If
                            Catch ex3 As System.Reflection.TargetInvocationException
                                If ex3.InnerException IsNot Nothing Then
                                    e = ex3.InnerException
                                ElseIf e IsNot Nothing Then
                                    e = ex3
                                End If
                            Catch ex As Exception
                                'what I was doing here was getting around the fact that I inaccurately throw private and sometimes public class members as com interfaces with no suitable property to get.
                                e = latebounderror
                            End Try
                        Catch ex0 As MissingMethodException
                            e = ex0
                            latebounderror = ex0
                            latebound = True
                        Catch ex2 As System.Runtime.InteropServices.COMException
                            If ex2.ErrorCode = &H80020006 Then
                                e = ex2
                                latebounderror = ex2
                                latebound = True
                            Else
                                e = latebounderror
                            End If
                        Catch ex3 As System.Reflection.TargetInvocationException
                            If ex3.InnerException Is Nothing AndAlso type.IsImport Then
                                e = ex3
                                latebounderror = ex3
                                latebound = True
                            Else
                                e = ex3
                            End If
                        Catch ex4 As System.Reflection.TargetException
                            If type.IsImport Then
                                e = ex4
                                latebounderror = ex4
                                latebound = True
                            Else
                                e = ex4
                            End If
                        Catch ex As Exception
                            e = latebounderror
                        End Try
                        ' A success on the indexed path records the even hint.
                        If Not latebound Then Hint = nextdim
                    End If


                    ' The search stops on success, or once the hinted position has been tried, so
                    ' a stale hint ends in an error rather than a wider search.
                    If Not latebound OrElse (Hint > 0 AndAlso nextdim >= Hint) Then Exit While


                    ' Only interfaces and COM object types widen the search. They add their
                    ' public, visible base interfaces, leaving out COM event interfaces, which are
                    ' visited breadth-first in queue order.
                    If type.IsInterface OrElse type.IsCOMObject Then
                        For Each ifc As Type In type.GetInterfaces()
                            If ifc.IsPublic AndAlso ifc.IsVisible AndAlso Not IsComEventInterface(ifc) Then
                                queue.Enqueue(ifc)
                            End If
                        Next
                    End If
                    If isinterface AndAlso queue.Count = 0 Then
                        'if target is an interface and we exhaust our queue, then try object as a last resort.
                        isinterface = False
                        queue.Enqueue(GetType(Object))
                    End If
                End While
            End If
            ' Indexes an array found either by an empty name on an array target or by the indexed
            ' fallback. Arguments are converted with CInt, and on a set the last one is the value;
            ' for example, a set with values {1, 2, "x"} stores "x" at (1, 2). With no indices,
            ' the earlier search error is rethrown, or ArgumentException when there was none.
            If arr IsNot Nothing Then
                Dim setarray As Boolean = (InvokeKind And 15) = 2
                If values Is Nothing OrElse setarray AndAlso values.Length = 1 Then
                    e = latebounderror
                    If e Is Nothing Then Throw New ArgumentException
                Else
                    Dim lastarrayindex As Integer = UBound(values)
                    If setarray Then lastarrayindex -= 1
                    Dim indices(lastarrayindex) As Integer
                    For i As Integer = 0 To UBound(indices)
                        indices(i) = CInt(values(i))
                    Next
                    If setarray Then
                        arr.SetValue(values(UBound(values)), indices)
                    Else
                        result = arr.GetValue(indices)
                    End If
                End If
            ElseIf latebound AndAlso contextimpl IsNot Nothing Then
                If Hint = 0 OrElse Hint = Integer.MaxValue Then
                    If (InvokeKind And 32) = 0 AndAlso (InvokeKind And 256) = 0 Then
                        Dim types(-1) As Type
                        If values IsNot Nothing Then
                            ReDim types(values.Length - 1)
                            For i As Integer = 0 To UBound(values)
                                types(i) = If(values(i) Is Nothing, GetType(Object), values(i).GetType())
                            Next
                        End If
                        If type = GetType(System.Array) AndAlso target IsNot Nothing Then type = target.GetType()
                        Dim m As MethodInfo = contextimpl.GetExtensionMethod(type, MemberName, types, 0)
                        If m IsNot Nothing Then
                            Hint = Integer.MaxValue
                            latebound = False
                            ' The receiver goes first, then the supplied arguments, then the
                            ' defaults for parameters beyond them. For example, M(x, a, Optional b
                            ' = 7) called with {3} gives {target, 3, 7}.
                            Dim offset As Integer = If(values Is Nothing, 0, values.Length)
                            Dim values2(m.GetParameters().Length - 1) As Object
                            values2(0) = target
                            For i As Integer = 1 To UBound(values2)
                                values2(i) = If(i <= offset, values(i - 1), m.GetParameters()(i).DefaultValue)
                            Next
                            Dim extbf As BindingFlags = BindingFlags.IgnoreCase Or BindingFlags.Static Or BindingFlags.Public Or BindingFlags.InvokeMethod Or BindingFlags.GetProperty Or BindingFlags.GetField
                            Dim receivertype As Type = m.GetParameters()(0).ParameterType
                            Dim extbinder As New _Binder(factoryimpl_, receivertype, typemap_)
                            Try
                                result = m.Invoke(Nothing, extbf, extbinder, values2, Nothing)
                                e = Nothing
                            Catch ex As MissingMethodException
                                latebound = True
                            Catch ex As System.Exception
                                e = ex
                            End Try
                            ' The supplied arguments are copied back from values2, so ByRef
                            ' parameters of the extension method reach the caller.
                            For i As Integer = 1 To offset
                                values(i - 1) = values2(i)
                            Next
                        End If
                    End If
                End If
            End If
            ' When no member was found and no error was recorded, the call is reported as missing
            ' under type_'s name.
            If latebound AndAlso e Is Nothing Then Throw New MissingMethodException(type_.Name, MemberName)
        End If
        If e IsNot Nothing Then Throw e
        Return result
    End Function


    Public Function Keywords() As String
        Return ""
    End Function

    ''' <summary>
    ''' Joins each wrapper's vt with a trailing comma; for example, vts 8 and 3 give "8,3,". The
    ''' result forms the argument part of Validate's cache key.
    ''' </summary>
    Public Function EncodeTypeImpls(ByVal typeimpls() As NetTypeImpl) As String
        If typeimpls Is Nothing Then Return Nothing
        Dim sb As New StringBuilder
        For Each ti As NetTypeImpl In typeimpls
            sb.Append(ti.VT)
            sb.Append(","c)
        Next
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Tests a candidate member against the parameter rule in bits &amp;H7000 of InvokeKind. A
    ''' value of 0 accepts any member, &amp;H4000 needs no parameters, &amp;H5000 and &amp;H7000
    ''' need at least one, and &amp;H6000 needs the first to be required; other values reject. With
    ''' extension, the receiver parameter is not counted. A property is judged by its getter's
    ''' parameters, or else its setter's, and a field has none.
    ''' </summary>
    Friend Shared Function Invokable(ByVal mi As MemberInfo, ByVal InvokeKind As Short, ByVal extension As Boolean) As Boolean
        If mi Is Nothing Then
            Return False
        End If
        Dim valueoption As Short = CShort(InvokeKind And &H7000)
        If valueoption = 0 Then
            Return True
        End If

        Dim pis As ParameterInfo() = Nothing
        Select Case mi.MemberType
            Case MemberTypes.Constructor
                pis = DirectCast(mi, ConstructorInfo).GetParameters()
            Case MemberTypes.Method
                pis = DirectCast(mi, MethodInfo).GetParameters()
            Case MemberTypes.Property
                Dim pi As PropertyInfo = DirectCast(mi, PropertyInfo)
                Dim min As MethodInfo = pi.GetGetMethod()
                If min Is Nothing Then
                    min = pi.GetSetMethod()
                End If
                If min IsNot Nothing Then pis = min.GetParameters()
        End Select

        Select Case InvokeKind And &H7000
            Case &H4000 : Return Not HasParams(mi, pis, extension)
            Case &H5000 : Return HasParams(mi, pis, extension)
            Case &H6000 : Return RequiresParams(mi, pis, extension)
            Case &H7000 : Return HasParams(mi, pis, extension) '2015 anything goes - throw example
        End Select
        Return False
    End Function

    ''' <summary>
    ''' For example, an extension method with only its receiver has no parameters here (Length 1, n
    ''' 1).
    ''' </summary>
    Friend Shared Function HasParams(ByVal mi As MemberInfo, ByVal pis As ParameterInfo(), ByVal [extension] As Boolean) As Boolean
        Dim n As Integer = If([extension], 1, 0)
        Return pis IsNot Nothing AndAlso pis.Length > n
    End Function

    ''' <summary>
    ''' For example, extension M(s, Optional x) gives False since x is optional, and Sub
    ''' F(ParamArray a()) gives False since a ParamArray may be empty.
    ''' </summary>
    Friend Shared Function RequiresParams(ByVal mi As MemberInfo, ByVal pis As ParameterInfo(), ByVal [extension] As Boolean) As Boolean
        Dim n As Integer = If([extension], 1, 0)
        If pis Is Nothing OrElse pis.Length <= n Then Return False 'No parameter past an extension method's receiver
        If n = UBound(pis) AndAlso IsParamArray(mi) Then Return False
        Return Not pis(n).IsOptional
    End Function

    ''' <summary>
    ''' Maps each primitive-like type to its vt code. It is filled once by the shared constructor
    ''' and read for enum underlying types.
    ''' </summary>
    Shared simpletypes_ As New Dictionary(Of System.Type, Integer)()

    ''' <summary>
    ''' Chooses the member a call will use before the call runs. typeimpls and vts describe the
    ''' arguments in order, with vts parallel to typeimpls. LateBound reports that the choice must
    ''' wait for the call; Nothing with LateBound False means nothing was found. Named arguments are
    ''' refused, and a missing context or a dynamic-object type always defers to run time.
    ''' </summary>
    Public Function Validate(ByVal contextimpl As NetContextImpl, ByVal MemberName As String, ByVal InvokeKind As Short, ByVal typeimpls() As NetTypeImpl, ByVal vts() As Integer, ByVal Names() As String, ByRef LateBound As Boolean) As NetMemberImpl
        If Names IsNot Nothing AndAlso Names.Length > 0 Then
            Throw New Exception("Named parameters are not supported.")
        End If
        If contextimpl Is Nothing Then
            LateBound = True
            Return Nothing
        End If
        If GetType(System.Dynamic.IDynamicMetaObjectProvider).IsAssignableFrom(type_) Then
            LateBound = True
            Return Nothing
        End If

        Dim key As String = Nothing
        Dim v0 As Validation = Nothing
        'If we aren't mapping multiply inherited types and so forth, attempt to cache validations:
        If typemap_ Is Nothing Then
            ' The key covers the type, its vt, the member, the kind and the argument vts. A cached
            ' Nothing is returned as well, so failed lookups are not repeated.
            key = String.Format("{0}\n{1}\n{2}\n{3}\n{4}", type_.AssemblyQualifiedName, vt_, MemberName, InvokeKind.ToString(), EncodeTypeImpls(typeimpls))
            v0 = contextimpl.QuickValidation(key)
            If v0 IsNot Nothing Then
                LateBound = v0.latebound
                Return v0.memberimpl
            End If
        End If

        LateBound = False
        Dim mi As NetMemberImpl = Nothing

        Dim bf As BindingFlags = NetTypeImpl.CalcBindingFlags(MemberName, InvokeKind)

        ' When the kind demands parameters, the parameterless property and field shortcut below is
        ' skipped.
        Dim IsParametrizedProperty As Boolean = False
        Select Case InvokeKind And &H7000
            Case &H5000 : IsParametrizedProperty = True
            Case &H6000 : IsParametrizedProperty = True
            Case &H7000 : IsParametrizedProperty = True '2015 anything goes - throw example
            Case Else
        End Select

        ' Shortcut for a get or set with no arguments. It takes a non-indexed property whose
        ' accessor has the same static-ness as the request or, if no property has that name, a
        ' field. GetProperty can throw on ambiguous overloads, which leaves pi Nothing so the
        ' field is tried. An indexed property leaves pi set, so neither is taken and the full
        ' search runs. Without FlattenHierarchy, static properties of base types are not found
        ' here.
        If Not IsParametrizedProperty AndAlso (bf And (BindingFlags.SetProperty Or BindingFlags.GetProperty)) <> 0 AndAlso typeimpls Is Nothing Then
            Dim pi As System.Reflection.PropertyInfo = Nothing
            Try
                pi = type_.GetProperty(MemberName, bf And Not BindingFlags.FlattenHierarchy)
                If pi IsNot Nothing AndAlso pi.GetIndexParameters().Length = 0 Then
                    '2010/05 make sure property and member are both static, or both not static.
                    Dim accessor As MethodInfo = pi.GetGetMethod()
                    If accessor Is Nothing Then accessor = pi.GetSetMethod()
                    If accessor IsNot Nothing AndAlso accessor.IsStatic = ((bf And BindingFlags.Static) <> 0) Then mi = New NetMemberImpl(factoryimpl_, type_, typemap_, pi)
                End If
            Catch
            End Try
            If pi Is Nothing Then
                Dim fi As System.Reflection.FieldInfo = type_.GetField(MemberName, bf)
                If fi IsNot Nothing Then
                    mi = New NetMemberImpl(factoryimpl_, type_, typemap_, fi) 'For now, since we bind late in VB, we don't look for an 'item' property if parameters are passed.
                End If
            End If
        End If

        If mi Is Nothing Then
            Dim t As System.Type = type_
            Dim ts(-1) As System.Type
            ' Each argument type is mapped from its vt through MapType, and a Nothing wrapper
            ' leaves its type Nothing.
            If typeimpls IsNot Nothing Then
                ReDim ts(UBound(typeimpls))
                For i As Integer = 0 To UBound(typeimpls)
                    If typeimpls(i) IsNot Nothing Then
                        ts(i) = typeimpls(i).MapType(vts(i), typemap_)
                    End If
                Next
            End If
            If (bf And BindingFlags.CreateInstance) <> 0 Then '10/06 use CoClass instead of interface for .new()
                bf = bf Or BindingFlags.Public Or BindingFlags.Instance
                Dim t0 As System.Type = NetContextImpl.GetCoClassImplementation(t)
                If t0 IsNot Nothing Then
                    t = t0
                End If
            End If
            ' For a set, the last argument type belongs to the assigned value, not to an index, so
            ' it is removed before matching, when there is one.
            If (bf And (BindingFlags.SetField Or BindingFlags.SetProperty)) <> 0 AndAlso ts.Length > 0 Then
                'remove the last type
                ReDim Preserve ts(UBound(ts) - 1)
            End If
            mi = Validate(t, MemberName, bf, ts, Names, InvokeKind, LateBound)

            '8/18/2005 implementing extension methods
            If LateBound Then
                mi = Nothing
            ElseIf mi Is Nothing AndAlso contextimpl IsNot Nothing AndAlso
                                         (InvokeKind And 32) = 0 AndAlso
                                         (InvokeKind And 256) = 0 Then
                ' Extension methods are looked up on the deproxied type with the mapped argument
                ' types. The method returns here, before the cache write below, so extension
                ' results are looked up again on each call.
                Dim extensionmethod As MethodInfo = contextimpl.GetExtensionMethod(deproxiedtype_, MemberName, ts, InvokeKind)
                If extensionmethod IsNot Nothing Then
                    Return New NetMemberImpl(factoryimpl_, extensionmethod.DeclaringType, typemap_, extensionmethod, True)
                End If
            End If
        End If
        ' Only unmapped types are cached, under the key built above; an ArgumentException from the
        ' private Validate skips the cache write.
        If typemap_ Is Nothing Then
            v0 = New Validation
            v0.latebound = LateBound : v0.memberimpl = mi
            contextimpl.QuickValidationAdd(key, v0)
        End If
        Return mi
    End Function

    ''' <summary>
    ''' Searches t for a member matching bf, the name and the argument types ts; for an interface it
    ''' goes on to its base interfaces breadth-first, then Object. Object itself is late bound at
    ''' once. For each type, matching members go to FindBest; failing that, BestPossible may supply
    ''' a near match; failing that, constructors, default members, or a parameterless member whose
    ''' result type has a fitting default member are tried.
    ''' </summary>
    Private Function Validate(ByVal t As System.Type, ByVal MemberName As String, ByVal bf As BindingFlags, ByVal ts() As System.Type, ByVal Names() As String, ByVal InvokeKind As Short, ByRef LateBound As Boolean) As NetMemberImpl
        LateBound = (t Is GetType(Object))

        If LateBound Then Return Nothing

        Dim isinterface As Boolean = t.IsInterface
        Dim queue As New Queue()
        queue.Enqueue(t)
        Dim noerror As Boolean = False

        Dim hasparams As Boolean = False
        Select Case InvokeKind And &H7000
            ' &H1000 silences the mismatch error at the end, and &H5000 to &H7000 require
            ' candidates with parameters.
            Case &H1000 : noerror = True
            Case &H5000 : hasparams = True
            Case &H6000 : hasparams = True
            Case &H7000 : hasparams = True '2015 anything goes - throw example
            Case Else
        End Select

        Dim possible As Boolean = False
        '4/09 this is precomputed to save time and peak memory: look at this later.
        Dim sc As New NetFactoryImpl.SearchCriteria
        ' One SearchCriteria is reused across the queue; only its t and MemberName change per
        ' type.
        sc.factoryimpl = factoryimpl_ : sc.typemap = typemap_ : sc.bf = bf : sc.Types = ts : sc.Names = Names : sc.NeedParams = hasparams
        While queue.Count > 0
            t = DirectCast(queue.Dequeue(), System.Type)
            sc.t = t

            ' Constructors are searched as .ctor, and an empty name on an array type becomes
            ' GetValue; the changed MemberName carries over to later types in the queue.
            If (bf And BindingFlags.CreateInstance) <> 0 Then
                MemberName = ".ctor"
            ElseIf MemberName = "" AndAlso t.IsArray Then
                MemberName = "GetValue"
            End If
            sc.MemberName = MemberName
            Dim all() As MemberInfo = t.FindMembers(MemberTypes.All, bf, AddressOf DelegateToSearchCriteria, sc)

            ' AnyPossible records that some member had the right name but not the right arguments,
            ' which feeds the error at the end.
            If sc.AnyPossible Then possible = True

            'Search classes which implement the interface if search interface is unsuccessful:
            If (all Is Nothing) OrElse (all.Length = 0) Then
                Dim bestalternative As MemberInfo = sc.BestPossible()
                If bestalternative IsNot Nothing Then
                    Return New NetMemberImpl(factoryimpl_, t, typemap_, bestalternative, False)
                End If
            Else
                '2003
                Dim found As MemberInfo = sc.FindBest(all)
                Return New NetMemberImpl(factoryimpl_, t, typemap_, found, False)
            End If

            If (bf And BindingFlags.CreateInstance) <> 0 Then
                Dim ctors() As MemberInfo = t.GetConstructors()
                Dim found As MemberInfo = sc.FindBest(ctors)
                If found IsNot Nothing Then
                    Return New NetMemberImpl(factoryimpl_, t, typemap_, found, False)
                End If
            ElseIf MemberName = "" Then
                Dim defaults() As MemberInfo = t.GetDefaultMembers()
                Dim found As MemberInfo = sc.FindBest(defaults)
                If found IsNot Nothing Then
                    Return New NetMemberImpl(factoryimpl_, t, typemap_, found, False)
                End If
            Else
                ' Mirrors the run-time indexed fallback: a parameterless member is found, and its
                ' result type is searched for a default member taking the arguments. The returned
                ' member keeps the parameterless member in MemberInfo1, and an Object result type
                ' makes the whole call late bound.
                Dim resulttype As System.Type = Nothing
                Dim get1 As MemberInfo = factoryimpl_.NoParamMember(t, typemap_, bf, MemberName, resulttype)
                If get1 IsNot Nothing Then
                    Dim mm As NetMemberImpl = Validate(resulttype, "", bf, sc.Types, Names, InvokeKind, LateBound)
                    If LateBound Then Return Nothing
                    If mm IsNot Nothing Then
                        mm.MemberInfo1 = get1
                        Return mm
                    End If
                End If
            End If

            If t.IsInterface Then
                For Each ifc As System.Type In t.GetInterfaces()
                    If ifc.IsPublic AndAlso ifc.IsVisible AndAlso Not IsComEventInterface(ifc) Then
                        queue.Enqueue(ifc)
                    End If
                Next
            End If
            If isinterface AndAlso queue.Count = 0 Then
                'if target is an interface and we exhaust our queue, then try object as a last resort.
                isinterface = False
                queue.Enqueue(GetType(Object))
            End If
        End While
        ' Raised only when some candidate had the name but none fit and &H1000 was not set;
        ' otherwise Nothing means not found.
        If Not noerror AndAlso possible Then
            '4/09
            Throw New ArgumentException("Wrong number of parameters or a parameter type mismatch.")
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Adapter that lets FindMembers filter through SearchCriteria.Match.
    ''' </summary>
    Private Shared Function DelegateToSearchCriteria(ByVal objMemberInfo As MemberInfo, ByVal objSearch As Object) As Boolean
        Return DirectCast(objSearch, NetFactoryImpl.SearchCriteria).Match(objMemberInfo)
    End Function


    ''' <summary>
    ''' Decides whether this type can stand where typeimpl's type is expected. Equal vt codes match
    ''' at once. If either side carries proxies, the deproxied types are compared and the typemaps
    ''' must be equal element by element. Otherwise plain assignability decides, and an imported
    ''' coclass also accepts any type assignable to one of its non-event interfaces; for example, an
    ''' object typed by IFoo matches the coclass Foo that implements IFoo.
    ''' </summary>
    Public Function IsA(ByVal typeimpl As NetTypeImpl) As Boolean
        If typeimpl Is Nothing Then Return False
        If vt_ = typeimpl.VT Then Return True
        Dim t2 As System.Type = typeimpl.type_, T1 As System.Type = typeimpl.deproxiedtype_
        If type_ IsNot deproxiedtype_ OrElse t2 IsNot T1 Then
            Return T1.IsAssignableFrom(deproxiedtype_) AndAlso IsSameTypeMap(typeimpl.typemap_)
        End If
        '9/05 allow an implicitly specified type to match an explicitly specified interface.
        If t2.IsAssignableFrom(type_) Then Return True
        If Not (t2.IsImport AndAlso IsCoClass(t2)) Then Return False
        For Each ifc As System.Type In t2.GetInterfaces()
            If Not IsComEventInterface(ifc) AndAlso ifc.IsAssignableFrom(type_) Then Return True
        Next
        Return False
    End Function

    Public ReadOnly Property AssemblyQualifiedName() As String
        Get
            If type_.IsGenericTypeDefinition Then
                Return type_.AssemblyQualifiedName
            End If
            Return DeproxyName(type_.AssemblyQualifiedName)
        End Get
    End Property

    ''' <summary>
    ''' Boxes the deproxied Type object itself, once the factory allows type_.
    ''' </summary>
    Public Function BoxedType() As NetBoxImpl
        If Not factoryimpl_.IsTypeAllowed(type_) Then Throw New Exception("Type not allowed.")
        Return factoryimpl_.CreateBoxImpl(deproxiedtype_)
    End Function

    ''' <summary>
    ''' castop 0 converts, 1 casts with the factory's Cast in its throwing mode, and 2 with its
    ''' non-throwing mode; other values give Nothing. A Nothing value gives Nothing, and a value
    ''' already of the deproxied type returns the same box.
    ''' </summary>
    Public Function BoxCast(ByVal boximpl As NetBoxImpl, ByVal castop As Short) As NetBoxImpl
        Dim value As Object = NetBoxImpl.Value(boximpl)

        If value Is Nothing Then
            Return Nothing
        End If
        Dim type As System.Type = value.GetType()
        If type Is deproxiedtype_ Then Return boximpl
        Select Case castop
            Case 0
                '3/2008 cast from nullable to wrapped type, new_ting with value nothing yields nothing.
                Dim dtype As System.Type = NullableType
                If dtype Is Nothing Then
                    dtype = deproxiedtype_
                ElseIf value Is Nothing Then
                    Return Nothing
                End If
                If boximpl.IsDynamic() Then
                    Try
                        value = CTypeDynamic(value, dtype)
                        Return factoryimpl_.CreateBoxImpl(value)
                    Catch
                    End Try
                End If
                '4/08 anything with the [Flags] attribute is probably a constant enumeration, so cast anything to enumerations.
                If dtype.IsEnum Then
                    ' For example, Integer 2 cast to an enum gives that enum's value 2, whether or
                    ' not a member with that value is defined.
                    value = System.Enum.ToObject(dtype, value)
                    Return factoryimpl_.CreateBoxImpl(value)
                End If
                Dim conversionfrom As MethodInfo = GetConversionFromMethod(dtype, type)
                If conversionfrom IsNot Nothing Then
                    Return factoryimpl_.CreateBoxImpl(conversionfrom.Invoke(Nothing, New Object() {value}))
                End If
                If dtype.IsValueType Then
                    If dtype Is GetType(IntPtr) Then
                        value = New IntPtr(CType(value, Long))
                    ElseIf dtype Is GetType(UIntPtr) Then
                        value = New UIntPtr(CType(value, ULong))
                    Else
                        'Catch an overflow/underflow with ChangeType...
                        value = Convert.ChangeType(value, dtype)
                    End If
                    Return factoryimpl_.CreateBoxImpl(value)
                Else
                    Return factoryimpl_.CreateBoxImpl(factoryimpl_.Cast(value, dtype, typemap_, type, True))
                End If
            Case 1
                '11/04 static A cast, does not test if started with different type
                Return factoryimpl_.CreateBoxImpl(factoryimpl_.Cast(value, deproxiedtype_, typemap_, type, True))
            Case 2
                '11/04 trycast
                Return factoryimpl_.CreateBoxImpl(factoryimpl_.Cast(value, deproxiedtype_, typemap_, type, False))
            Case Else
                Return Nothing
        End Select
    End Function

    ''' <summary>
    ''' Replaces the boxed array with a new one of the deproxied element type and the given lengths,
    ''' copying old elements to the same index positions. The walk steps the first dimension fastest
    ''' within the old array's bounds and stops after the smaller of the two total lengths; for
    ''' example, a 5-element array resized to 3 keeps elements 0, 1 and 2. A Nothing box value gives
    ''' a fresh array.
    ''' </summary>
    Public Sub RedimArray(ByVal boximpl As NetBoxImpl, ByRef Lengths() As Integer)
        Dim v As Object = NetBoxImpl.Value(boximpl)
        '2010 use CreateArray in case 'Lengths' is longer than the rank.
        Dim arr As Array = System.Array.CreateInstance(deproxiedtype_, Lengths)

        '10/07 preserve old array items after redim, but interestingly zeroing them is allowed:
        If v IsNot Nothing Then
            Dim ar As Array = CType(v, Array)
            Dim n As Integer = arr.Length, m As Integer = ar.Length
            If m < n Then n = m
            Dim rank As Integer = ar.Rank
            Dim ndx(rank - 1) As Integer
            For i As Integer = 1 To n
                arr.SetValue(ar.GetValue(ndx), ndx)
                For j As Integer = 0 To rank - 1
                    If ndx(j) < ar.GetUpperBound(j) Then
                        ndx(j) += 1 : Exit For
                    End If
                    ndx(j) = 0
                Next
            Next
        End If
        boximpl.SetValue(arr)

    End Sub


    ''' <summary>
    ''' Keeps one wrapper per pair of delegate type and COM delegate pointer, in a dictionary held
    ''' in a box owned by the caller. The first call creates the dictionary and hands its box back
    ''' through the ByRef boximpl. Repeat calls with an equal key return the wrapper already built,
    ''' so EventBoxImpl's value is read only when a wrapper is created.
    ''' </summary>
    Public Function ManageNetDelegates(ByRef boximpl As NetBoxImpl, ByVal ComDelegate As IntPtr, ByVal EventBoxImpl As NetBoxImpl) As NetBoxImpl
        Dim cached As Dictionary(Of _DelegateTarget, _DelegateWrapper) = Nothing
        If boximpl Is Nothing Then
            cached = New Dictionary(Of _DelegateTarget, _DelegateWrapper)()
            boximpl = factoryimpl_.CreateBoxImpl(cached) 'ok - because this is stored in the object herein and a new one is created for each interface object.
        Else
            cached = DirectCast(NetBoxImpl.Value(boximpl), Dictionary(Of _DelegateTarget, _DelegateWrapper))
        End If

        Dim dt As New _DelegateTarget(type_, ComDelegate)
        Dim dw As _DelegateWrapper = Nothing
        If Not cached.TryGetValue(dt, dw) Then
            Dim target As Object = NetBoxImpl.Value(EventBoxImpl)
            dw = New _DelegateWrapper(factoryimpl_, dt, target)
            cached.Add(dt, dw)
        End If

        Return factoryimpl_.CreateBoxImpl(dw)
    End Function

    Public Function CreateArrayNetTypeImpl(ByVal Rank As Integer) As NetTypeImpl
        ' Rank 1 yields a zero-based vector rather than a rank-one multidimensional array. The
        ' array is made from type_, so proxies stay in the element type.
        Dim t As System.Type = If(Rank = 1, type_.MakeArrayType, type_.MakeArrayType(Rank))
        Return factoryimpl_.GetNetTypeImpl(t)
    End Function

    '11/06 we add the assembly info; it's more consistent, and needed for generics/2008
    Public ReadOnly Property LookupName() As String
        Get
            Return lookupname_
        End Get
    End Property

    Public ReadOnly Property NullableVT() As Integer
        Get
            InitNullableInfo()
            Return nullablevt_
        End Get
    End Property

    ''' <summary>
    ''' Looks for a public instance or static event, ignoring case, on the type and its bases. If
    ''' that fails, it checks each public, visible interface in GetInterfaces order and takes the
    ''' first hit. A missing event returns a box wrapping Nothing, and a found but forbidden one
    ''' throws.
    ''' </summary>
    Public Function GetEventInfo(ByVal EventName As String) As NetBoxImpl
        Dim bf As BindingFlags = BindingFlags.IgnoreCase Or BindingFlags.Instance Or BindingFlags.Static Or BindingFlags.Public Or BindingFlags.FlattenHierarchy
        Dim eventinfo As Reflection.EventInfo = type_.GetEvent(EventName, bf)
        If eventinfo Is Nothing Then
            For Each ifc As System.Type In type_.GetInterfaces()
                If ifc.IsPublic AndAlso ifc.IsVisible Then
                    eventinfo = ifc.GetEvent(EventName, bf)
                    If eventinfo IsNot Nothing Then
                        Exit For
                    End If
                End If
            Next
        End If
        If eventinfo IsNot Nothing AndAlso Not factoryimpl_.IsMemberAllowed(type_, eventinfo) Then
            Throw New Exception("Event not allowed")
        End If
        Return factoryimpl_.CreateBoxImpl(eventinfo)
    End Function

    Public Function IsInterface() As Boolean
        Return type_.IsInterface
    End Function

    Public Function GetInterface(ByVal Index As Integer) As NetTypeImpl
        ' Index addresses the array returned by GetInterfaces, and a value outside it gives
        ' Nothing. The interface wrapper is created without a typemap.
        If Index < 0 OrElse Index >= type_.GetInterfaces().Length Then Return Nothing
        Return factoryimpl_.FindOrCreateNetTypeImpl(type_.GetInterfaces()(Index), Nothing)
    End Function

    ''' <summary>
    ''' Finds a public nested type, ignoring case. A nested generic definition inside a constructed
    ''' generic is closed with the enclosing type's arguments; for example, Inner found from
    ''' Outer(Of Integer) becomes Outer(Of Integer).Inner. The wrapper shares this type's typemap.
    ''' </summary>
    Public Function GetNestedType(ByVal TypeName As String) As NetTypeImpl
        Dim bf As BindingFlags = BindingFlags.IgnoreCase Or BindingFlags.Public
        Dim t As System.Type = type_.GetNestedType(TypeName, bf)
        If t Is Nothing Then Return Nothing
        If t.IsGenericTypeDefinition AndAlso type_.IsGenericType AndAlso Not type_.IsGenericTypeDefinition Then
            Dim gta() As System.Type = type_.GetGenericArguments()
            t = t.MakeGenericType(gta)
        End If
        If Not factoryimpl_.IsTypeAllowed(t) Then Throw New Exception("Type not allowed.")
        Return factoryimpl_.FindOrCreateNetTypeImpl(t, typemap_)
    End Function

    Public ReadOnly Property EnumVT() As Integer
        '6/11 find type for the implied 'vt_' of the underlying type, use this as the typeimpl for the enum constant when displaying.
        Get
            Return enumvt_
        End Get
    End Property

    ''' <summary>
    ''' Checks a script function against the delegate's Invoke signature. vts(0) is the return vt (0
    ''' for none) and vts(1) onward are the parameters, so vts must be one longer than the parameter
    ''' list. The delegate's return type must accept the script's return type, and each script
    ''' parameter type must accept the delegate's argument type. For example, Invoke(s As String) As
    ''' Object with script types (Integer, Object) passes.
    ''' </summary>
    Public Function ValidateDelegate(ByVal typeimpls() As NetTypeImpl, ByVal vts() As Integer) As Boolean
        'if we are checking the output of the COM object with latebinding on for methods, as we are, then all that we really need to ensure is that the return types match.
        Dim mi As MethodInfo = type_.GetMethod("Invoke")
        If mi Is Nothing Then Return False
        If mi.ReturnType Is GetType(Void) Then
            If vts(0) <> 0 Then Return False
        Else
            Dim rt As System.Type = typeimpls(0).MapType(vts(0), typemap_)
            If Not IsAssignableFrom(mi.ReturnType, rt) Then Return False
        End If
        Dim pis() As ParameterInfo = mi.GetParameters()
        If (vts.Length - 1) <> pis.Length Then Return False
        For i As Integer = 1 To UBound(vts)
            Dim rt As System.Type = typeimpls(i).MapType(vts(i), typemap_)
            If Not IsAssignableFrom(rt, pis(i - 1).ParameterType) Then Return False
        Next
        Return True
    End Function

    Public ReadOnly Property VBName() As String
        Get
            factoryimpl_.SetRealnames(typemap_)
            Dim importdefs As New ImportDefs("", False)
            Return factoryimpl_.AdjustedTypeName(type_, typemap_, importdefs, True, True)
        End Get
    End Property

    Public Sub WrapAsNullable(ByVal boximpl As NetBoxImpl)
        Dim value As Object = NetBoxImpl.Value(boximpl)
        ' Calls the Nullable(Of T) constructor with the current value. The box then holds the
        ' wrapped value; Nothing stays Nothing.
        If value IsNot Nothing Then value = type_.InvokeMember("", Reflection.BindingFlags.CreateInstance, Nothing, Nothing, New Object() {value})
        boximpl.SetValue(value)
    End Sub

    Public ReadOnly Property NetKind() As Short
        '9/04 return 1 for a value type
        Get
            ' Returns 2 for Nullable(Of T), which is tested first because Nullable is itself a
            ' value type, then 1 for other value types and 0 for reference types.
            If NullableType IsNot Nothing Then Return 2
            Return If(type_.IsValueType, CShort(1), CShort(0))
        End Get
    End Property

    ''' <summary>
    ''' Memoizes the shared IsConvertableFrom per source type in isconvertablefromdict_, with this
    ''' wrapper's type_ as the target.
    ''' </summary>
    Public Function IsConvertableFrom(ByVal typeimpl As NetTypeImpl) As Boolean
        Dim convertablefrom As Boolean = False
        If Not isconvertablefromdict_.TryGetValue(typeimpl.type_, convertablefrom) Then
            convertablefrom = IsConvertableFrom(type_, typeimpl.type_)
            isconvertablefromdict_(typeimpl.type_) = convertablefrom
        End If
        Return convertablefrom
    End Function


End Class
