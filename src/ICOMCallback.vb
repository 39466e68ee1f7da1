Imports System.Runtime.InteropServices

''' <summary>
''' The host's callback, handed in through AttachCallback. Declaration order fixes the vtable
''' layout and the DispIds fix late binding, so the host's implementation must keep both.
''' </summary>
<ComImport, Guid("B20ABCFF-3858-1110-8F7F-0000861EF01D"), InterfaceType(ComInterfaceType.InterfaceIsDual)>
Public Interface ICOMCallback
	''' <summary>
	''' A type the host already holds under that lookup name, or Nothing.
	''' </summary>
	<DispId(1)> Function FindNetType(<[In], MarshalAs(UnmanagedType.BStr)> AppDomainName As String, <[In], MarshalAs(UnmanagedType.BStr)> LookupName As String) As <MarshalAs(UnmanagedType.Interface)> INetType
	<DispId(2)> Function FindProxyNetType(<[In], MarshalAs(UnmanagedType.BStr)> AppDomainName As String, <[In], MarshalAs(UnmanagedType.BStr)> LookupName As String) As <MarshalAs(UnmanagedType.Interface)> INetType
	<DispId(3)> Function GetVTName(<[In]> VT As Integer) As <MarshalAs(UnmanagedType.BStr)> String
	''' <summary>
	''' ComDelegate is a raw pointer to the script procedure, neither converted nor
	''' reference-counted by the interop layer.
	''' </summary>
	<DispId(4)> Function CreateNetDelegate(<[In]> ComDelegate As IntPtr, <[In], MarshalAs(UnmanagedType.Interface)> NetType As INetType) As <MarshalAs(UnmanagedType.Interface)> INetBox
	''' <summary>
	''' Returns a pointer with a reference for the caller, which releases it, or zero for none.
	''' </summary>
	<DispId(5)> Function GetModuleProxy(<[In]> punk As IntPtr, <[In]> VT As Integer) As IntPtr
	<DispId(6)> Function IsMacroObject(<[In]> punk As IntPtr) As Boolean
End Interface
