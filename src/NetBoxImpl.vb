Imports System.Reflection
Imports System.Runtime.InteropServices

''' <summary>
''' The value box behind INetBox: every value crosses between the host and .NET in one.
''' </summary>
<Guid("A1C2E0D4-5F0C-1110-9C3E-7B1D40F2A6C5")>
Public Class NetBoxImpl
    Inherits MarshalByRefObject

    Private factoryimpl_ As NetFactoryImpl
    Private value_ As Object
    ' Set only on a box GetIndexed made: the array and the indexes of the element it stands for.
    Private indexedarray_ As Array
    Private indexes_() As Integer

    ' The one- and two-argument functions of Util in the order src/Ops.vb declares them: the
    ' operator numbers the host passes are indexes into these tables.
    Private Shared ReadOnly monadicops_() As Func(Of Object, Object) = {
        AddressOf Util.Abs_, AddressOf Util.Asc_, AddressOf Util.AscW_, AddressOf Util.Atan_,
        AddressOf Util.Chr_, AddressOf Util.ChrW_, AddressOf Util.Cos_, AddressOf Util.Exp_,
        AddressOf Util.LCase_, AddressOf Util.Log_, AddressOf Util.LTrim_, AddressOf Util.Neg_,
        AddressOf Util.Not_, AddressOf Util.Pos_, AddressOf Util.RTrim_, AddressOf Util.Sgn_,
        AddressOf Util.Sin_, AddressOf Util.Space_, AddressOf Util.Sqrt_, AddressOf Util.StrReverse_,
        AddressOf Util.SystemTypeName_, AddressOf Util.Tan_, AddressOf Util.Trim_, AddressOf Util.TypeName_,
        AddressOf Util.UCase_, AddressOf Util.VBTypeName_}
    Private Shared ReadOnly dyadicops_() As Func(Of Object, Object, Object) = {
        AddressOf Util.Pow_, AddressOf Util.Mul_, AddressOf Util.Div_, AddressOf Util.IDv_,
        AddressOf Util.Mod_, AddressOf Util.Add_, AddressOf Util.Sub_, AddressOf Util.Shl_,
        AddressOf Util.Shr_, AddressOf Util.LT_, AddressOf Util.LE_, AddressOf Util.GT_,
        AddressOf Util.GE_, AddressOf Util.EQ_, AddressOf Util.NE_, AddressOf Util.And_,
        AddressOf Util.AndAlso_, AddressOf Util.Or_, AddressOf Util.OrElse_, AddressOf Util.Xor_,
        AddressOf Util.Cat_, AddressOf Util.Is_, AddressOf Util.IsNot_, AddressOf Util.Like_}

    Public Sub New(ByVal factoryimpl As NetFactoryImpl, ByVal value As Object)
        factoryimpl_ = factoryimpl
        value_ = value
    End Sub

    ''' <summary>
    ''' With useInner an exception's inner exception, where it has one, is the one boxed.
    ''' </summary>
    Public Sub New(ByVal factoryimpl As NetFactoryImpl, ByVal ex As Exception, ByVal useInner As Boolean)
        factoryimpl_ = factoryimpl
        value_ = If(useInner AndAlso ex.InnerException IsNot Nothing, ex.InnerException, ex)
    End Sub

    Friend Shared Function Value(ByVal boximpl As NetBoxImpl) As Object
        If boximpl Is Nothing Then Return Nothing
        Return boximpl.value_
    End Function

    Friend Shared Function Values(ByVal boximpls() As NetBoxImpl) As Object()
        If boximpls Is Nothing Then Return Nothing
        Dim result(UBound(boximpls)) As Object
        For i As Integer = 0 To UBound(boximpls)
            result(i) = Value(boximpls(i))
        Next
        Return result
    End Function

    ''' <summary>
    ''' The box's value first, then the arguments: the form of an extension call.
    ''' </summary>
    Friend Shared Function Values(ByVal boximpl As NetBoxImpl, ByVal Args() As NetBoxImpl) As Object()
        Dim result As New List(Of Object)
        result.Add(Value(boximpl))
        If Args IsNot Nothing Then result.AddRange(Values(Args))
        Return result.ToArray()
    End Function

    Friend Shared Function IsNumeric(ByVal type As Type) As Boolean
        Select Case Type.GetTypeCode(type)
            Case TypeCode.Byte, TypeCode.SByte, TypeCode.Int16, TypeCode.UInt16, TypeCode.Int32, TypeCode.UInt32,
                 TypeCode.Int64, TypeCode.UInt64, TypeCode.Single, TypeCode.Double, TypeCode.Decimal
                Return True
        End Select
        Return False
    End Function

    Friend Function BoxImplFormat(ByVal Style As String) As String
        Return Format(value_, Style)
    End Function

    ''' <summary>
    ''' A box GetIndexed made writes its value back into its array element, so a structure
    ''' element changed through a member call stays changed. Any other box does nothing.
    ''' </summary>
    Friend Sub FixIndexedArray()
        If indexedarray_ IsNot Nothing Then indexedarray_.SetValue(value_, indexes_)
    End Sub

    ''' <summary>
    ''' The operand an operator sees: this box's own value of Nothing, or a missing argument box,
    ''' is a null nullable, given as NullableNothing (see Lifted); an argument box holding Nothing
    ''' (the host's Nothing) passes Nothing.
    ''' </summary>
    Private Shared Function OpValue(ByVal boximpl As NetBoxImpl, ByVal self As Boolean) As Object
        If boximpl Is Nothing OrElse self AndAlso boximpl.value_ Is Nothing Then Return Util.NullableNothing
        Return boximpl.value_
    End Function

    ''' <summary>
    ''' The null marker never leaves the operators: it comes back as Nothing.
    ''' </summary>
    Private Shared Function OpResult(ByVal result As Object) As Object
        If result Is Util.NullableNothing Then Return Nothing
        Return result
    End Function

    ''' <summary>
    ''' Lifted as Visual Basic's operators on nullables: with a null operand, True where the
    ''' operator lifts (its result is then Nothing); otherwise the marker becomes plain Nothing.
    ''' </summary>
    Private Shared Function Lifted(ByVal lifts As Boolean, ByRef obj1 As Object, ByRef obj2 As Object) As Boolean
        If obj1 IsNot Util.NullableNothing AndAlso obj2 IsNot Util.NullableNothing Then Return False
        If lifts Then Return True
        obj1 = OpResult(obj1) : obj2 = OpResult(obj2)
        Return False
    End Function

    Public Function GetValue() As Object
        Return value_
    End Function

    Public Sub SetValue(ByVal Value As Object)
        value_ = Value
    End Sub

    Public Function IsArray() As Boolean
        Return TypeOf value_ Is Array
    End Function

    Public Function IsComObject() As Boolean
        Return value_ IsNot Nothing AndAlso value_.GetType().IsCOMObject
    End Function

    Public Function IsError() As Boolean
        Return TypeOf value_ Is Exception
    End Function

    Public Function IsMissing() As Boolean
        Return TypeOf value_ Is Missing
    End Function

    Public Function IsNothing() As Boolean
        Return value_ Is Nothing
    End Function

    Public Function IsReference() As Boolean
        Return Not TypeOf value_ Is ValueType
    End Function

    Public Function GetLBound(ByVal I As Short) As Integer
        Return DirectCast(value_, Array).GetLowerBound(I - 1)
    End Function

    Public Function GetUBound(ByVal I As Short) As Integer
        Return DirectCast(value_, Array).GetUpperBound(I - 1)
    End Function

    ''' <summary>
    ''' A null value gives Nothing but from Not (12) and TypeName (23), which take the marker.
    ''' </summary>
    Public Function ExecMonadicOp(ByVal Opnum As Short) As NetBoxImpl
        If value_ Is Nothing AndAlso Opnum <> 12 AndAlso Opnum <> 23 Then Return Nothing
        Return factoryimpl_.CreateBoxImpl(OpResult(monadicops_(Opnum)(OpValue(Me, True))))
    End Function

    Public Function ExecDyadicOp(ByVal Opnum As Short, ByVal boximpl As NetBoxImpl) As NetBoxImpl
        Dim obj1 As Object = OpValue(Me, True), obj2 As Object = OpValue(boximpl, False)
        If Lifted(Opnum < 20, obj1, obj2) Then Return Nothing
        Return factoryimpl_.CreateBoxImpl(OpResult(dyadicops_(Opnum)(obj1, obj2)))
    End Function

    Public Function ExecBooleanOp(ByVal Opnum As Short, ByVal boximpl As NetBoxImpl) As Boolean
        Dim obj1 As Object = OpValue(Me, True), obj2 As Object = OpValue(boximpl, False)
        If Lifted(Opnum < 20, obj1, obj2) Then Return False
        Return CBool(dyadicops_(Opnum)(obj1, obj2))
    End Function

    Public Sub ExecAssignOp(ByVal Opnum As Short, ByVal boximpl As NetBoxImpl)
        Dim obj1 As Object = OpValue(Me, True), obj2 As Object = OpValue(boximpl, False)
        If Lifted(Opnum >= 3 AndAlso Opnum <= 10, obj1, obj2) Then obj1 = Nothing Else Util.SetOp_(Opnum, obj1, obj2)
        value_ = OpResult(obj1)
    End Sub

    ''' <summary>
    ''' Visual Basic's string conversion where the value has one, otherwise its ToString.
    ''' </summary>
    Public Function ToString2() As String
        If value_ Is Nothing OrElse TypeOf value_ Is IConvertible Then Return CStr(value_)
        Return value_.ToString()
    End Function

    Public Sub Dispose()
        ' Only a disposable value has anything to let go.
        If TypeOf value_ Is IDisposable Then DirectCast(value_, IDisposable).Dispose()
    End Sub

    Public Function GetTypeName(ByVal Raw As Boolean) As String
        ' Raw gives the .NET name; otherwise the name as the host shows the type.
        If value_ Is Nothing Then Return TypeName(Nothing)
        If Raw Then Return value_.GetType().FullName
        Return GetNetType().VBName
    End Function

    Public Function GetIndexed(ByVal Indexes() As Integer) As NetBoxImpl
        Dim arr As Array = DirectCast(value_, Array)
        Dim boximpl As New NetBoxImpl(factoryimpl_, arr.GetValue(Indexes))
        boximpl.indexedarray_ = arr
        boximpl.indexes_ = Indexes
        Return boximpl
    End Function

    Public Sub SetIndexed(ByVal Indexes() As Integer, ByVal boximpl As NetBoxImpl)
        DirectCast(value_, Array).SetValue(Value(boximpl), Indexes)
    End Sub

    Public Function GetRank() As Integer
        Return DirectCast(value_, Array).Rank
    End Function

    Public Function GetEnumerator() As NetBoxImpl
        Return factoryimpl_.CreateBoxImpl(DirectCast(value_, IEnumerable).GetEnumerator())
    End Function

    Public Sub EnumeratorReset()
        DirectCast(value_, IEnumerator).Reset()
    End Sub

    Public Function EnumeratorMoveNext() As Boolean
        Return DirectCast(value_, IEnumerator).MoveNext()
    End Function

    Public Function EnumeratorCurrent() As NetBoxImpl
        Return factoryimpl_.CreateBoxImpl(DirectCast(value_, IEnumerator).Current)
    End Function

    Public Function Copy() As NetBoxImpl
        ' A boxed structure is copied, so changing one box leaves the other as it was.
        Return New NetBoxImpl(factoryimpl_, System.Runtime.CompilerServices.RuntimeHelpers.GetObjectValue(value_))
    End Function

    ''' <summary>
    ''' The event hookups this box made, each with the delegate that was added.
    ''' </summary>
    Private hookups_ As New Dictionary(Of _EventTarget, [Delegate])()

    ''' <summary>
    ''' A hookup already made is not made twice, and one never made is not removed.
    ''' </summary>
    Public Sub AddRemoveHandler(ByVal eventinfoboximpl As NetBoxImpl, ByVal netdelegateboximpl As NetBoxImpl, ByVal Add As Boolean)
        Dim ei As EventInfo = DirectCast(Value(eventinfoboximpl), EventInfo)
        Dim dw As _DelegateWrapper = DirectCast(Value(netdelegateboximpl), _DelegateWrapper)
        Dim et As New _EventTarget(ei, dw.ComDelegate)
        If Add Then
            If Not hookups_.ContainsKey(et) Then
                ei.AddEventHandler(value_, dw.GetDelegate())
                hookups_.Add(et, dw.GetDelegate())
            End If
        ElseIf hookups_.ContainsKey(et) Then
            ei.RemoveEventHandler(value_, hookups_(et))
            hookups_.Remove(et)
        End If
    End Sub

    Public Function GetNetType() As NetTypeImpl
        If value_ Is Nothing Then Return Nothing
        Return factoryimpl_.GetNetTypeImpl(value_.GetType())
    End Function

    Public Function GetEventInfo(ByVal EventName As String) As NetBoxImpl
        Return GetNetType().GetEventInfo(EventName)
    End Function

    Public Sub ReleaseNetDelegates()
        For Each kvp As KeyValuePair(Of _EventTarget, [Delegate]) In hookups_
            kvp.Key.EventInfo.RemoveEventHandler(value_, kvp.Value)
        Next
        hookups_.Clear()
    End Sub

    Public Function CallMain(ByVal DllName As INetDllName) As String
        Return _DynamicDllManager.CallMain(DllName, DirectCast(value_, Assembly))
    End Function

    Public Sub ThrowException()
        Throw DirectCast(value_, Exception)
    End Sub

    ''' <summary>
    ''' The wrapper for the handler type of the boxed event, cached in boximpl as the handler
    ''' type's own ManageNetDelegates caches it.
    ''' </summary>
    Public Function ManageNetDelegates(ByRef boximpl As NetBoxImpl, ByVal ComDelegate As IntPtr, ByVal eventboximpl As NetBoxImpl) As NetBoxImpl
        Dim ei As EventInfo = DirectCast(Value(eventboximpl), EventInfo)
        Return factoryimpl_.GetNetTypeImpl(ei.EventHandlerType).ManageNetDelegates(boximpl, ComDelegate, eventboximpl)
    End Function

    Public Function IsString() As Boolean
        Return TypeOf value_ Is String
    End Function

    Public Function AsNetType() As NetTypeImpl
        Return factoryimpl_.GetNetTypeImpl(DirectCast(value_, Type))
    End Function

    Public Function GetIndexed2(ByVal Indexes() As Integer) As NetBoxImpl
        ' The element's value alone: a box of its own, not tied to the array, Nothing for Nothing.
        Return factoryimpl_.CreateBoxImpl(DirectCast(value_, Array).GetValue(Indexes))
    End Function

    Public Function IsDynamic() As Boolean
        Return TypeOf value_ Is System.Dynamic.IDynamicMetaObjectProvider
    End Function

    Public Function GetDynamic() As NetBoxImpl
        Return factoryimpl_.CreateBoxImpl(factoryimpl_.WrapObject(value_))
    End Function

    Public Function GetDynamicField(ByVal FieldName As String) As NetBoxImpl
        Return factoryimpl_.CreateBoxImpl(CallByName(value_, FieldName, CallType.Get))
    End Function

    Public Function GetDynamicIndexed(ByVal Index As Integer) As NetBoxImpl
        Return factoryimpl_.CreateBoxImpl(value_(Index))
    End Function

    Public Function GetDynamicLength() As Integer
        Return value_.Length
    End Function

    Public Function GetDynamicNames() As String
        Dim provider As System.Dynamic.IDynamicMetaObjectProvider = DirectCast(value_, System.Dynamic.IDynamicMetaObjectProvider)
        Return String.Join(" ", provider.GetMetaObject(System.Linq.Expressions.Expression.Constant(value_)).GetDynamicMemberNames())
    End Function

    Public Sub SetDynamicField(ByVal FieldName As String, ByVal boximpl As NetBoxImpl)
        CallByName(value_, FieldName, CallType.Let, Value(boximpl))
    End Sub

    Public Function Formatted() As String
        ' A dynamic structure or array shows itself in its own form, e.g. {Id=1, name=x}.
        If IsDynamic() Then Return value_.ToString()
        Return ToString2()
    End Function

    Public Function GetElementNetType() As NetTypeImpl
        Return factoryimpl_.GetNetTypeImpl(value_.GetType().GetElementType())
    End Function

    Public Function AsArray() As NetBoxImpl
        ' An array stays as it is; any other sequence gives an array of its items.
        If TypeOf value_ Is Array Then Return Me
        Dim items As New ArrayList()
        For Each item As Object In DirectCast(value_, IEnumerable)
            items.Add(item)
        Next
        Return New NetBoxImpl(factoryimpl_, items.ToArray())
    End Function

    Public Function GetValueRaw() As Object
        Return value_
    End Function

    Public Function GetExceptionDesc() As String
        ' Worded as _DynamicDllManager.CallMain words a failure.
        Dim ex As Exception = DirectCast(value_, Exception)
        Return "(" & Marshal.GetHRForException(ex) & ") " & ex.Message
    End Function

    Public Function GetStringBuilderCapacity() As Integer
        Return DirectCast(value_, System.Text.StringBuilder).Capacity
    End Function

    Public Sub SetStringBuilderValue(ByVal Value As String)
        DirectCast(value_, System.Text.StringBuilder).Clear().Append(Value)
    End Sub
End Class
