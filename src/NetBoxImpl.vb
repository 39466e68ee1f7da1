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

    Friend Sub FixIndexedArray()
    End Sub

    Public Function GetValue() As Object
        Return value_
    End Function

    Public Sub SetValue(ByVal Value As Object)
        value_ = Value
    End Sub

    Public Function IsArray() As Boolean
        Throw New NotImplementedException()
    End Function

    Public Function IsComObject() As Boolean
        Throw New NotImplementedException()
    End Function

    Public Function IsError() As Boolean
        Throw New NotImplementedException()
    End Function

    Public Function IsMissing() As Boolean
        Throw New NotImplementedException()
    End Function

    Public Function IsNothing() As Boolean
        Throw New NotImplementedException()
    End Function

    Public Function IsReference() As Boolean
        Throw New NotImplementedException()
    End Function

    Public Function GetLBound(ByVal I As Short) As Integer
        Throw New NotImplementedException()
    End Function

    Public Function GetUBound(ByVal I As Short) As Integer
        Throw New NotImplementedException()
    End Function

    Public Function ExecMonadicOp(ByVal Opnum As Short) As NetBoxImpl
        Throw New NotImplementedException()
    End Function

    Public Function ExecDyadicOp(ByVal Opnum As Short, ByVal boximpl As NetBoxImpl) As NetBoxImpl
        Throw New NotImplementedException()
    End Function

    Public Function ExecBooleanOp(ByVal Opnum As Short, ByVal boximpl As NetBoxImpl) As Boolean
        Throw New NotImplementedException()
    End Function

    Public Sub ExecAssignOp(ByVal Opnum As Short, ByVal boximpl As NetBoxImpl)
        Throw New NotImplementedException()
    End Sub

    Public Function ToString2() As String
        Return CStr(value_)
    End Function

    Public Sub Dispose()
        Throw New NotImplementedException()
    End Sub

    Public Function GetTypeName(ByVal Raw As Boolean) As String
        Throw New NotImplementedException()
    End Function

    Public Function GetIndexed(ByVal Indexes() As Integer) As NetBoxImpl
        Throw New NotImplementedException()
    End Function

    Public Sub SetIndexed(ByVal Indexes() As Integer, ByVal boximpl As NetBoxImpl)
        Throw New NotImplementedException()
    End Sub

    Public Function GetRank() As Integer
        Throw New NotImplementedException()
    End Function

    Public Function GetEnumerator() As NetBoxImpl
        Throw New NotImplementedException()
    End Function

    Public Sub EnumeratorReset()
        Throw New NotImplementedException()
    End Sub

    Public Function EnumeratorMoveNext() As Boolean
        Throw New NotImplementedException()
    End Function

    Public Function EnumeratorCurrent() As NetBoxImpl
        Throw New NotImplementedException()
    End Function

    Public Function Copy() As NetBoxImpl
        Throw New NotImplementedException()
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
        Throw New NotImplementedException()
    End Function

    Public Function GetEventInfo(ByVal EventName As String) As NetBoxImpl
        Return factoryimpl_.GetNetTypeImpl(value_.GetType()).GetEventInfo(EventName)
    End Function

    Public Sub ReleaseNetDelegates()
        For Each kvp As KeyValuePair(Of _EventTarget, [Delegate]) In hookups_
            kvp.Key.EventInfo.RemoveEventHandler(value_, kvp.Value)
        Next
        hookups_.Clear()
    End Sub

    Public Function CallMain(ByVal DllName As INetDllName) As String
        Throw New NotImplementedException()
    End Function

    Public Sub ThrowException()
        Throw New NotImplementedException()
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
        Throw New NotImplementedException()
    End Function

    Public Function AsNetType() As NetTypeImpl
        Throw New NotImplementedException()
    End Function

    Public Function GetIndexed2(ByVal Indexes() As Integer) As NetBoxImpl
        Throw New NotImplementedException()
    End Function

    Public Function IsDynamic() As Boolean
        Return TypeOf value_ Is System.Dynamic.IDynamicMetaObjectProvider
    End Function

    Public Function GetDynamic() As NetBoxImpl
        Throw New NotImplementedException()
    End Function

    Public Function GetDynamicField(ByVal FieldName As String) As NetBoxImpl
        Throw New NotImplementedException()
    End Function

    Public Function GetDynamicIndexed(ByVal Index As Integer) As NetBoxImpl
        Throw New NotImplementedException()
    End Function

    Public Function GetDynamicLength() As Integer
        Throw New NotImplementedException()
    End Function

    Public Function GetDynamicNames() As String
        Throw New NotImplementedException()
    End Function

    Public Sub SetDynamicField(ByVal FieldName As String, ByVal boximpl As NetBoxImpl)
        Throw New NotImplementedException()
    End Sub

    Public Function Formatted() As String
        Throw New NotImplementedException()
    End Function

    Public Function GetElementNetType() As NetTypeImpl
        Throw New NotImplementedException()
    End Function

    Public Function AsArray() As NetBoxImpl
        Throw New NotImplementedException()
    End Function

    Public Function GetValueRaw() As Object
        Return value_
    End Function

    Public Function GetExceptionDesc() As String
        Throw New NotImplementedException()
    End Function

    Public Function GetStringBuilderCapacity() As Integer
        Throw New NotImplementedException()
    End Function

    Public Sub SetStringBuilderValue(ByVal Value As String)
        Throw New NotImplementedException()
    End Sub
End Class
