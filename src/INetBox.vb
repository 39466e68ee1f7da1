' Declares the dual COM interface through which a caller gets, sets and works on a value held as a
' VARIANT. Values cross as VARIANTs, text as BSTRs and index lists as SAFEARRAYs of 32-bit
' integers, and every interface-typed result is another INetBox or an INetType, so calls chain
' from box to box. Since ComImport is set, the runtime supplies no implementation and each call
' goes to the COM object behind the reference.
Imports System.Runtime.InteropServices

''' <summary>
''' The GUID, the DispIds and, for a dual interface, the order of the declarations below form the
''' binary contract: late-bound callers find members by DispId and early-bound callers by vtable
''' slot, so renumbering, reordering or inserting members breaks existing callers.
''' </summary>
<ComImport, Guid("B20ABCF9-3858-1110-8F7F-0000861EF01D"), InterfaceType(ComInterfaceType.InterfaceIsDual)>
Public Interface INetBox

	''' <summary>
	''' UnmanagedType.Struct marshals the Object as a VARIANT, so any automation type can come back;
	''' GetValueRaw uses the same form.
	''' </summary>
	<DispId(1)> Function GetValue() As <MarshalAs(UnmanagedType.Struct)> [Object]
	<DispId(2)> Sub SetValue(<[In], MarshalAs(UnmanagedType.Struct)> Value As [Object])

	<DispId(3)> Function IsArray() As Boolean
	<DispId(4)> Function IsComObject() As Boolean
	<DispId(5)> Function IsError() As Boolean
	<DispId(6)> Function IsMissing() As Boolean
	<DispId(7)> Function IsNothing() As Boolean
	<DispId(8)> Function IsReference() As Boolean

	<DispId(9)> Function GetLBound(<[In]> I As Short) As Integer
	<DispId(10)> Function GetUBound(<[In]> I As Short) As Integer

	''' <summary>
	''' Each of the four Exec methods selects its operation by a Short Opnum rather than by name,
	''' and the second operand of the dyadic, Boolean and assignment forms is itself a box;
	''' ExecMonadicOp and ExecDyadicOp return a box, ExecBooleanOp a Boolean, and ExecAssignOp
	''' nothing.
	''' </summary>
	<DispId(11)> Function ExecMonadicOp(<[In]> Opnum As Short) As <MarshalAs(UnmanagedType.Interface)> INetBox
	<DispId(12)> Function ExecDyadicOp(<[In]> Opnum As Short, <[In], MarshalAs(UnmanagedType.Interface)> Box As INetBox) As <MarshalAs(UnmanagedType.Interface)> INetBox
	<DispId(13)> Function ExecBooleanOp(<[In]> Opnum As Short, <[In], MarshalAs(UnmanagedType.Interface)> Box As INetBox) As Boolean
	<DispId(14)> Sub ExecAssignOp(<[In]> Opnum As Short, <[In], MarshalAs(UnmanagedType.Interface)> Box As INetBox)

	<DispId(15)> Function ToString2() As <MarshalAs(UnmanagedType.BStr)> [String]
	<DispId(16)> Sub Dispose()

	<DispId(17)> Function GetTypeName(<[In]> Raw As Boolean) As <MarshalAs(UnmanagedType.BStr)> [String]
	''' <summary>
	''' The SAFEARRAY of VT_I4 carries one 32-bit index per element, the same form GetIndexed2 and
	''' SetIndexed take.
	''' </summary>
	<DispId(18)> Function GetIndexed(<[In], MarshalAs(UnmanagedType.SafeArray, SafeArraySubType:=VarEnum.VT_I4)> Indexes() As Integer) As <MarshalAs(UnmanagedType.Interface)> INetBox
	<DispId(19)> Sub SetIndexed(<[In], MarshalAs(UnmanagedType.SafeArray, SafeArraySubType:=VarEnum.VT_I4)> Indexes() As Integer, <[In], MarshalAs(UnmanagedType.Interface)> Box As INetBox)

	<DispId(20)> Function GetRank() As Integer
	<DispId(21)> Function GetEnumerator() As <MarshalAs(UnmanagedType.Interface)> INetBox
	<DispId(22)> Sub EnumeratorReset()
	<DispId(23)> Function EnumeratorMoveNext() As Boolean
	<DispId(24)> Function EnumeratorCurrent() As <MarshalAs(UnmanagedType.Interface)> INetBox
	<DispId(25)> Function Copy() As <MarshalAs(UnmanagedType.Interface)> INetBox

	<DispId(26)> Sub AddRemoveHandler(<[In], MarshalAs(UnmanagedType.Interface)> EventInfoBox As INetBox, <[In], MarshalAs(UnmanagedType.Interface)> NetDelegateBox As INetBox, <[In]> Add As Boolean)
	<DispId(27)> Function GetNetType() As <MarshalAs(UnmanagedType.Interface)> INetType
	<DispId(28)> Function GetEventInfo(<[In], MarshalAs(UnmanagedType.BStr)> EventName As [String]) As <MarshalAs(UnmanagedType.Interface)> INetBox
	<DispId(29)> Sub ReleaseNetDelegates()
	<DispId(30)> Function CallMain(<[In], MarshalAs(UnmanagedType.Interface)> DllName As INetDllName) As <MarshalAs(UnmanagedType.BStr)> [String]

	<DispId(31)> Sub ThrowException()

	''' <summary>
	''' Box is ByRef with In and Out, so the callee may replace the caller's box reference;
	''' ComDelegate is a raw IntPtr the marshaler passes unchanged, without reference counting or
	''' type checks.
	''' </summary>
	<DispId(32)> Function ManageNetDelegates(<[In], [Out], MarshalAs(UnmanagedType.Interface)> ByRef Box As INetBox, <[In]> ComDelegate As IntPtr, <[In], MarshalAs(UnmanagedType.Interface)> EventBox As INetBox) As <MarshalAs(UnmanagedType.Interface)> INetBox

	<DispId(33)> Function IsString() As Boolean

	<DispId(34)> Function AsNetType() As <MarshalAs(UnmanagedType.Interface)> INetType

	<DispId(35)> Function GetIndexed2(<[In], MarshalAs(UnmanagedType.SafeArray, SafeArraySubType:=VarEnum.VT_I4)> Indexes() As Integer) As <MarshalAs(UnmanagedType.Interface)> INetBox

	<DispId(36)> Function IsDynamic() As Boolean
	<DispId(37)> Function GetDynamic() As <MarshalAs(UnmanagedType.Interface)> INetBox
	<DispId(38)> Function GetDynamicField(<[In], MarshalAs(UnmanagedType.BStr)> FieldName As String) As <MarshalAs(UnmanagedType.Interface)> INetBox
	<DispId(39)> Function GetDynamicIndexed(Index As Integer) As <MarshalAs(UnmanagedType.Interface)> INetBox
	<DispId(40)> Function GetDynamicLength() As Integer
	<DispId(42)> Function GetDynamicNames() As <MarshalAs(UnmanagedType.BStr)> String
	<DispId(43)> Sub SetDynamicField(<[In], MarshalAs(UnmanagedType.BStr)> FieldName As String, <[In], MarshalAs(UnmanagedType.Interface)> Box As INetBox)

	<DispId(44)> Function Formatted() As <MarshalAs(UnmanagedType.BStr)> String
	<DispId(45)> Function GetElementNetType() As <MarshalAs(UnmanagedType.Interface)> INetType
	<DispId(46)> Function AsArray() As <MarshalAs(UnmanagedType.Interface)> INetBox
	<DispId(47)> Function GetValueRaw() As <MarshalAs(UnmanagedType.Struct)> Object

	<DispId(48)> Function GetExceptionDesc() As <MarshalAs(UnmanagedType.BStr)> String

	<DispId(49)> Function GetStringBuilderCapacity() As Integer
	<DispId(50)> Sub SetStringBuilderValue(<[In], MarshalAs(UnmanagedType.BStr)> Value As String)

End Interface
