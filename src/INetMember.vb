' Declares a dual COM interface for a named member that reports INetType results and is invoked
' against a box.
Imports System.Runtime.InteropServices

Imports INB = FendaLin.Basic.INetBox

<ComImport, Guid("B20ABCFB-3858-1110-8F7F-0000861EF01D"), InterfaceType(ComInterfaceType.InterfaceIsDual)>
Public Interface INetMember

	<DispId(1)> ReadOnly Property Name As <MarshalAs(UnmanagedType.BStr)> String
	<DispId(2)> Function ResultNetType(<[In]> IsSet As Boolean, <[In], Out> ByRef Dim_ As Short, <[In], Out> ByRef VT As Integer) As <MarshalAs(UnmanagedType.Interface)> INetType
	''' <summary>
	''' Every parameter after InvokeKind is ByRef, so the callee can write back the argument array,
	''' ByRefs, NullableResult and an exception box in Ex.
	''' </summary>
	<DispId(3)> Function InvokeMember(<[In], MarshalAs(UnmanagedType.Interface)> Box As INB, <[In]> InvokeKind As Short, <[In], Out, MarshalAs(UnmanagedType.SafeArray, SafeArraySubType:=VarEnum.VT_DISPATCH)> ByRef Args() As INB, ByRef ByRefs As Integer, ByRef NullableResult As Boolean, <[In], Out, MarshalAs(UnmanagedType.Interface)> ByRef Ex As INB) As <MarshalAs(UnmanagedType.Interface)> INetBox

	<DispId(4)> ReadOnly Property IsMethod As Boolean
	<DispId(5)> Function ParamterNetType(<[In]> Index As Short) As <MarshalAs(UnmanagedType.Interface)> INetType
End Interface
