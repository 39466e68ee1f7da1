''' <summary>
''' The COM face of NetBoxImpl: every INetBox member forwards to the wrapped box.
''' </summary>
<System.Runtime.InteropServices.Guid("A1C2E0D4-5F0B-1110-9C3E-7B1D40F2A6C5")>
Public Class NetBox
    Implements INetBox

    ''' <summary>
    ''' Set once, by the private constructor, and never reassigned, so each NetBox stands for one
    ''' NetBoxImpl for its whole life.
    ''' </summary>
    Private boximpl_ As NetBoxImpl

    ''' <summary>
    ''' Private, so Wrap is the only way to build one, and Wrap's Nothing check means boximpl_ is
    ''' never Nothing.
    ''' </summary>
    Private Sub New(ByVal boximpl As NetBoxImpl)
        boximpl_ = boximpl
    End Sub

    ''' <summary>
    ''' DirectCast throws InvalidCastException if the INetBox is not a NetBox; Nothing maps to
    ''' Nothing.
    ''' </summary>
    Friend Shared Function Impl(ByVal Box As INetBox) As NetBoxImpl
        If Box Is Nothing Then
            Return Nothing
        Else
            ' After the cast, the private instance overload reads the other NetBox's field.
            Return DirectCast(Box, NetBox).Impl()
        End If
    End Function

    Private Function Impl() As NetBoxImpl
        Return boximpl_
    End Function

    ''' <summary>
    ''' Returns Nothing for Nothing, so a missing value reaches the script as null.
    ''' </summary>
    Friend Shared Function Wrap(ByVal boximpl As NetBoxImpl) As INetBox
        If boximpl Is Nothing Then
            Return Nothing
        Else
            Return New NetBox(boximpl)
        End If
    End Function

    ''' <summary>
    ''' Array to array, each element unwrapped; Nothing to Nothing.
    ''' </summary>
    Friend Shared Function Impls(ByVal Boxes() As INetBox) As NetBoxImpl()
        If Boxes Is Nothing Then Return Nothing

        ' Sized by UBound, so the result has as many slots as the input: for three boxes UBound is
        ' 2 and boximpls has indexes 0 to 2. An empty input has UBound -1, which gives an empty
        ' array and skips the loop.
        Dim boximpls(UBound(Boxes)) As NetBoxImpl
        For n As Integer = 0 To UBound(Boxes)
            ' Each element goes through Impl, so a Nothing element stays Nothing.
            boximpls(n) = Impl(Boxes(n))
        Next
        Return boximpls
    End Function

    ''' <summary>
    ''' Bit i of ByRefs, or -1 for all, puts the box now in iargs(i) back into Args(i).
    ''' </summary>
    Friend Shared Sub CopyBack(ByVal Args() As INetBox, ByVal iargs() As NetBoxImpl, ByVal ByRefs As Integer)
        ' If either array is Nothing, Args is left as it was.
        If Args Is Nothing OrElse iargs Is Nothing Then Return

        ' Only indexes that both arrays have are visited: with three Args and two iargs, i runs
        ' from 0 to 1.
        For i As Integer = 0 To Math.Min(UBound(Args), UBound(iargs))
            ' ByRefs = 5 (binary 101) copies back arguments 0 and 2; -1 has every bit set and
            ' copies all of them. An Integer has only 32 bits, so every argument past index 31 is
            ' copied back whatever ByRefs holds.
            If ByRefs = -1 OrElse i > 31 OrElse (ByRefs And (1 << i)) <> 0 Then
                ' Wrap builds a new NetBox each time, so Args(i) gets a new object even when
                ' iargs(i) is the impl it already wrapped; Nothing stays Nothing.
                Args(i) = Wrap(iargs(i))
            End If
        Next
    End Sub

    ''' <summary>
    ''' In the forwarders below, plain values pass straight through, while box arguments go through
    ''' Impl and returned boxes through Wrap, so the impl only ever sees NetBoxImpl and the caller
    ''' only ever sees the NetBox wrapper.
    ''' </summary>
    Public Function GetValue() As Object Implements INetBox.GetValue
        Return boximpl_.GetValue()
    End Function

    Public Sub SetValue(ByVal Value As Object) Implements INetBox.SetValue
        boximpl_.SetValue(Value)
    End Sub

    Public Function IsArray() As Boolean Implements INetBox.IsArray
        Return boximpl_.IsArray()
    End Function

    Public Function IsComObject() As Boolean Implements INetBox.IsComObject
        Return boximpl_.IsComObject()
    End Function

    Public Function IsError() As Boolean Implements INetBox.IsError
        Return boximpl_.IsError()
    End Function

    Public Function IsMissing() As Boolean Implements INetBox.IsMissing
        Return boximpl_.IsMissing()
    End Function

    Public Function IsNothing() As Boolean Implements INetBox.IsNothing
        Return boximpl_.IsNothing()
    End Function

    Public Function IsReference() As Boolean Implements INetBox.IsReference
        Return boximpl_.IsReference()
    End Function

    Public Function GetLBound(ByVal I As Short) As Integer Implements INetBox.GetLBound
        Return boximpl_.GetLBound(I)
    End Function

    Public Function GetUBound(ByVal I As Short) As Integer Implements INetBox.GetUBound
        Return boximpl_.GetUBound(I)
    End Function

    Public Function ExecMonadicOp(ByVal Opnum As Short) As INetBox Implements INetBox.ExecMonadicOp
        ' For a null value the impl returns Nothing for most operators, and Wrap passes that on as
        ' Nothing rather than an empty wrapper.
        Return Wrap(boximpl_.ExecMonadicOp(Opnum))
    End Function

    Public Function ExecDyadicOp(ByVal Opnum As Short, ByVal Box As INetBox) As INetBox Implements INetBox.ExecDyadicOp
        ' Impl maps a Nothing Box to Nothing, which the impl takes as a null operand instead of
        ' failing.
        Return Wrap(boximpl_.ExecDyadicOp(Opnum, Impl(Box)))
    End Function

    Public Function ExecBooleanOp(ByVal Opnum As Short, ByVal Box As INetBox) As Boolean Implements INetBox.ExecBooleanOp
        Return boximpl_.ExecBooleanOp(Opnum, Impl(Box))
    End Function

    Public Sub ExecAssignOp(ByVal Opnum As Short, ByVal Box As INetBox) Implements INetBox.ExecAssignOp
        boximpl_.ExecAssignOp(Opnum, Impl(Box))
    End Sub

    Public Function ToString2() As String Implements INetBox.ToString2
        Return boximpl_.ToString2()
    End Function

    Public Sub Dispose() Implements INetBox.Dispose
        ' Only the boxed value is disposed, and only when it is IDisposable; this wrapper and its
        ' impl are left in place.
        boximpl_.Dispose()
    End Sub

    Public Function GetTypeName(ByVal Raw As Boolean) As String Implements INetBox.GetTypeName
        Return boximpl_.GetTypeName(Raw)
    End Function

    Public Function GetIndexed(ByVal Indexes() As Integer) As INetBox Implements INetBox.GetIndexed
        ' The returned box stays tied to its array element, so a change made through it is written
        ' back; GetIndexed2 gives a box with no such tie.
        Return Wrap(boximpl_.GetIndexed(Indexes))
    End Function

    Public Sub SetIndexed(ByVal Indexes() As Integer, ByVal Box As INetBox) Implements INetBox.SetIndexed
        boximpl_.SetIndexed(Indexes, Impl(Box))
    End Sub

    Public Function GetRank() As Integer Implements INetBox.GetRank
        Return boximpl_.GetRank()
    End Function

    Public Function GetEnumerator() As INetBox Implements INetBox.GetEnumerator
        Return Wrap(boximpl_.GetEnumerator())
    End Function

    Public Sub EnumeratorReset() Implements INetBox.EnumeratorReset
        boximpl_.EnumeratorReset()
    End Sub

    Public Function EnumeratorMoveNext() As Boolean Implements INetBox.EnumeratorMoveNext
        Return boximpl_.EnumeratorMoveNext()
    End Function

    Public Function EnumeratorCurrent() As INetBox Implements INetBox.EnumeratorCurrent
        Return Wrap(boximpl_.EnumeratorCurrent())
    End Function

    Public Function Copy() As INetBox Implements INetBox.Copy
        Return Wrap(boximpl_.Copy())
    End Function

    Public Sub AddRemoveHandler(ByVal EventInfoBox As INetBox, ByVal NetDelegateBox As INetBox, ByVal Add As Boolean) Implements INetBox.AddRemoveHandler
        ' The impl casts the two boxes' values to EventInfo and _DelegateWrapper, so boxes holding
        ' anything else fail there.
        boximpl_.AddRemoveHandler(Impl(EventInfoBox), Impl(NetDelegateBox), Add)
    End Sub

    Public Function GetNetType() As INetType Implements INetBox.GetNetType
        Return NetType.Wrap(boximpl_.GetNetType())
    End Function

    Public Function GetEventInfo(ByVal EventName As String) As INetBox Implements INetBox.GetEventInfo
        Return Wrap(boximpl_.GetEventInfo(EventName))
    End Function

    Public Sub ReleaseNetDelegates() Implements INetBox.ReleaseNetDelegates
        boximpl_.ReleaseNetDelegates()
    End Sub

    Public Function CallMain(ByVal DllName As INetDllName) As String Implements INetBox.CallMain
        ' DllName goes to the impl as the interface itself; unlike box arguments, it is not
        ' unwrapped.
        Return boximpl_.CallMain(DllName)
    End Function

    Public Sub ThrowException() Implements INetBox.ThrowException
        ' The impl throws the boxed value as an Exception, so a box holding anything else raises
        ' InvalidCastException instead; Program's Invoke calls this on the Ex box that
        ' InvokeMember fills.
        boximpl_.ThrowException()
    End Sub

    Public Function ManageNetDelegates(ByRef Box As INetBox, ByVal ComDelegate As IntPtr, ByVal EventBox As INetBox) As INetBox Implements INetBox.ManageNetDelegates
        ' Box is ByRef: its impl is taken out first so that the impl's ManageNetDelegates can
        ' replace it by reference.
        Dim bi As NetBoxImpl = Impl(Box)
        Dim result As INetBox = Wrap(boximpl_.ManageNetDelegates(bi, ComDelegate, Impl(EventBox)))
        ' Box is rewrapped even when the impl left it unchanged, so the caller always gets a new
        ' NetBox back, or Nothing if the impl set it to Nothing.
        Box = Wrap(bi)
        Return result
    End Function

    Public Function IsString() As Boolean Implements INetBox.IsString
        Return boximpl_.IsString()
    End Function

    Public Function AsNetType() As INetType Implements INetBox.AsNetType
        ' The impl casts the value to Type, so this works only on a box holding a System.Type.
        Return NetType.Wrap(boximpl_.AsNetType())
    End Function

    Public Function GetIndexed2(ByVal Indexes() As Integer) As INetBox Implements INetBox.GetIndexed2
        ' Boxes the element's value alone, with no tie to the array, so changes to the result
        ' never reach the array.
        Return Wrap(boximpl_.GetIndexed2(Indexes))
    End Function

    Public Function IsDynamic() As Boolean Implements INetBox.IsDynamic
        Return boximpl_.IsDynamic()
    End Function

    Public Function GetDynamic() As INetBox Implements INetBox.GetDynamic
        Return Wrap(boximpl_.GetDynamic())
    End Function

    Public Function GetDynamicField(ByVal FieldName As String) As INetBox Implements INetBox.GetDynamicField
        Return Wrap(boximpl_.GetDynamicField(FieldName))
    End Function

    Public Function GetDynamicIndexed(ByVal Index As Integer) As INetBox Implements INetBox.GetDynamicIndexed
        Return Wrap(boximpl_.GetDynamicIndexed(Index))
    End Function

    Public Function GetDynamicLength() As Integer Implements INetBox.GetDynamicLength
        Return boximpl_.GetDynamicLength()
    End Function

    Public Function GetDynamicNames() As String Implements INetBox.GetDynamicNames
        Return boximpl_.GetDynamicNames()
    End Function

    Public Sub SetDynamicField(ByVal FieldName As String, ByVal Box As INetBox) Implements INetBox.SetDynamicField
        boximpl_.SetDynamicField(FieldName, Impl(Box))
    End Sub

    Public Function Formatted() As String Implements INetBox.Formatted
        Return boximpl_.Formatted()
    End Function

    Public Function GetElementNetType() As INetType Implements INetBox.GetElementNetType
        Return NetType.Wrap(boximpl_.GetElementNetType())
    End Function

    Public Function AsArray() As INetBox Implements INetBox.AsArray
        Return Wrap(boximpl_.AsArray())
    End Function

    Public Function GetValueRaw() As Object Implements INetBox.GetValueRaw
        Return boximpl_.GetValueRaw()
    End Function

    Public Function GetExceptionDesc() As String Implements INetBox.GetExceptionDesc
        Return boximpl_.GetExceptionDesc()
    End Function

    Public Function GetStringBuilderCapacity() As Integer Implements INetBox.GetStringBuilderCapacity
        ' The impl casts the value to StringBuilder, so any other value fails the cast.
        Return boximpl_.GetStringBuilderCapacity()
    End Function

    Public Sub SetStringBuilderValue(ByVal Value As String) Implements INetBox.SetStringBuilderValue
        ' The held StringBuilder is cleared and Value appended to it, so the same builder object,
        ' and any other reference to it, holds the new text.
        boximpl_.SetStringBuilderValue(Value)
    End Sub

End Class
