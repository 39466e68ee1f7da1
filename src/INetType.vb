Imports System.Runtime.InteropServices

Imports INB = FendaLin.Basic.INetBox

''' <summary>
''' Declaration order fixes the vtable layout for early-bound callers and the DispIds fix late
''' binding, so members keep their places and new ones go at the end.
''' </summary>
<ComImport, Guid("B20ABCFA-3858-1110-8F7F-0000861EF01D"), InterfaceType(ComInterfaceType.InterfaceIsDual)>
Public Interface INetType
	''' <summary>
	''' Every String here crosses as a BSTR, which under COM's rules the callee allocates and the
	''' caller frees.
	''' </summary>
	<DispId(1)> ReadOnly Property Name As <MarshalAs(UnmanagedType.BStr)> String
	<DispId(2)> ReadOnly Property VT As Integer
	<DispId(3)> Sub SetTypeDesc(<[In]> TypeDesc As Integer)
	''' <summary>
	''' Boolean members and results here carry no MarshalAs, so as members of a COM interface they
	''' cross as VARIANT_BOOL.
	''' </summary>
	<DispId(4)> ReadOnly Property Createable As Boolean
	<DispId(5)> ReadOnly Property vbAlias As <MarshalAs(UnmanagedType.BStr)> String
	''' <summary>
	''' Args is marshalled in and out, so the callee may replace elements; Hint and Ex are
	''' written back as well.
	''' </summary>
	<DispId(6)> Function InvokeMember(<[In], MarshalAs(UnmanagedType.Interface)> Box As INB, <[In], MarshalAs(UnmanagedType.Interface)> Context As INetContext, <[In], MarshalAs(UnmanagedType.BStr)> MemberName As String, <[In]> InvokeKind As Short, <[In], Out, MarshalAs(UnmanagedType.SafeArray, SafeArraySubType:=VarEnum.VT_DISPATCH)> ByRef Args() As INB, <[In], MarshalAs(UnmanagedType.SafeArray, SafeArraySubType:=VarEnum.VT_BSTR)> Names() As String, <[In], Out> ByRef Hint As Integer, <[In], Out, MarshalAs(UnmanagedType.Interface)> ByRef Ex As INB) As <MarshalAs(UnmanagedType.Interface)> INetBox
	<DispId(7)> Function Keywords() As <MarshalAs(UnmanagedType.BStr)> String
	''' <summary>
	''' Only LateBound is written back. The three arrays are in-only SAFEARRAYs: NetTypes of
	''' IDispatch pointers, VTs of 32-bit integers and Names of BSTRs, so nothing the callee does to
	''' them reaches the caller.
	''' </summary>
	<DispId(8)> Function Validate(<[In], MarshalAs(UnmanagedType.Interface)> Context As INetContext, <[In], MarshalAs(UnmanagedType.BStr)> MemberName As String, <[In]> InvokeKind As Short, <[In], MarshalAs(UnmanagedType.SafeArray, SafeArraySubType:=VarEnum.VT_DISPATCH)> NetTypes() As INetType, <[In], MarshalAs(UnmanagedType.SafeArray, SafeArraySubType:=VarEnum.VT_I4)> VTs() As Integer, <[In], MarshalAs(UnmanagedType.SafeArray, SafeArraySubType:=VarEnum.VT_BSTR)> Names() As String, <[In], Out> ByRef LateBound As Boolean) As <MarshalAs(UnmanagedType.Interface)> INetMember
	<DispId(9)> Function IsA(<[In], MarshalAs(UnmanagedType.Interface)> NetType As INetType) As Boolean
	<DispId(10)> ReadOnly Property AssemblyQualifiedName As <MarshalAs(UnmanagedType.BStr)> String
	<DispId(11)> Function BoxedType() As <MarshalAs(UnmanagedType.Interface)> INetBox
	''' <summary>
	''' INB is the Imports alias for the same INetBox interface the result is declared with, so Box
	''' and the returned box are one type.
	''' </summary>
	<DispId(12)> Function BoxCast(<[In], MarshalAs(UnmanagedType.Interface)> Box As INB, <[In]> castop As Short) As <MarshalAs(UnmanagedType.Interface)> INetBox
	''' <summary>
	''' Box is in-only and nothing is returned, so the caller's reference is never replaced; only
	''' the object it refers to can be affected.
	''' </summary>
	<DispId(13)> Sub RedimArray(<[In], MarshalAs(UnmanagedType.Interface)> Box As INB, <[In], MarshalAs(UnmanagedType.SafeArray, SafeArraySubType:=VarEnum.VT_I4)> Lengths() As Integer)
	''' <summary>
	''' Box is in/out, so the callee may replace the caller's box; ComDelegate is a raw pointer
	''' that the interop layer neither converts nor reference-counts.
	''' </summary>
	<DispId(14)> Function ManageNetDelegates(<[In], [Out], MarshalAs(UnmanagedType.Interface)> ByRef Box As INB, <[In]> ComDelegate As IntPtr, <[In], MarshalAs(UnmanagedType.Interface)> EventBox As INB) As <MarshalAs(UnmanagedType.Interface)> INetBox
	<DispId(15)> Function CreateArrayType(<[In]> Rank As Integer) As <MarshalAs(UnmanagedType.Interface)> INetType
	<DispId(16)> ReadOnly Property LookupName As <MarshalAs(UnmanagedType.BStr)> String
	<DispId(17)> ReadOnly Property NullableVT As Integer
	<DispId(18)> Function GetEventInfo(<[In], MarshalAs(UnmanagedType.BStr)> EventName As String) As <MarshalAs(UnmanagedType.Interface)> INetBox
	<DispId(19)> Function IsInterface() As Boolean
	<DispId(20)> Function GetInterface(<[In]> Index As Integer) As <MarshalAs(UnmanagedType.Interface)> INetType
	<DispId(21)> Function GetNestedType(<[In], MarshalAs(UnmanagedType.BStr)> TypeName As String) As <MarshalAs(UnmanagedType.Interface)> INetType
	<DispId(22)> ReadOnly Property EnumVT As Integer
	''' <summary>
	''' Unlike Validate, this takes no context, member name, names or out parameter; its two arrays
	''' cross as SAFEARRAYs of IDispatch pointers and 32-bit integers.
	''' </summary>
	<DispId(23)> Function ValidateDelegate(<[In], MarshalAs(UnmanagedType.SafeArray, SafeArraySubType:=VarEnum.VT_DISPATCH)> NetTypes() As INetType, <[In], MarshalAs(UnmanagedType.SafeArray, SafeArraySubType:=VarEnum.VT_I4)> VTs() As Integer) As Boolean
	<DispId(24)> ReadOnly Property VBName As <MarshalAs(UnmanagedType.BStr)> String
	<DispId(25)> Sub WrapAsNullable(<[In], MarshalAs(UnmanagedType.Interface)> Box As INB)
	<DispId(26)> ReadOnly Property NetKind As Short
	''' <summary>
	''' DispIds run from 1 to 27 without gaps, in declaration order; a new member goes after this
	''' one with DispId 28, so no existing DispId or vtable offset moves.
	''' </summary>
	<DispId(27)> Function IsConvertableFrom(<[In], MarshalAs(UnmanagedType.Interface)> NetType As INetType) As Boolean
End Interface
