' Declares the dual COM interface of a factory that returns INetBox and INetContext objects, loads
' assemblies by name, by path or from an INetDllName, and builds types and boxes from COM-side
' data such as type libraries, HRESULTs and interface pointers.
Imports System.Runtime.InteropServices

<ComImport, Guid("B20ABCF8-3858-1110-8F7F-0000861EF01D"), InterfaceType(ComInterfaceType.InterfaceIsDual)>
Public Interface INetFactory
	''' <summary>
	''' DispId 0 makes AppDomainName the default member for late-bound callers.
	''' </summary>
	<DispId(0)> ReadOnly Property AppDomainName As <MarshalAs(UnmanagedType.BStr)> String

	<DispId(1)> Sub AttachCallback(<[In], MarshalAs(UnmanagedType.Interface)> Callback As ICOMCallback)
	<DispId(2)> Function CreateBox() As <MarshalAs(UnmanagedType.Interface)> INetBox
	<DispId(3)> Function CreateNetContext() As <MarshalAs(UnmanagedType.Interface)> INetContext
	<DispId(4)> Function GetAssemblyName(<[In], MarshalAs(UnmanagedType.BStr)> Path As String, <[In], MarshalAs(UnmanagedType.BStr)> AppDir As String) As <MarshalAs(UnmanagedType.BStr)> String

	<DispId(5)> Function LoadAssembly(<[In], MarshalAs(UnmanagedType.BStr)> AssemblyName As String) As <MarshalAs(UnmanagedType.Interface)> INetBox
	<DispId(6)> Function LoadAssemblyFile(<[In], MarshalAs(UnmanagedType.BStr)> Path As String) As <MarshalAs(UnmanagedType.Interface)> INetBox
	<DispId(7)> Function LoadAssemblyCompiledDll(<[In], MarshalAs(UnmanagedType.Interface)> DllName As INetDllName) As <MarshalAs(UnmanagedType.Interface)> INetBox
	<DispId(8)> Sub UnloadAssemblyCompiledDll(<[In], MarshalAs(UnmanagedType.Interface)> DllName As INetDllName)
	<DispId(9)> Function CreateAliasNetType(<[In], MarshalAs(UnmanagedType.BStr)> Name As String, <[In], MarshalAs(UnmanagedType.BStr)> vbAlias As String, <[In]> VT As Integer) As <MarshalAs(UnmanagedType.Interface)> INetType
	<DispId(10)> Function CreateCOMException(<[In]> Err As Integer, <[In], MarshalAs(UnmanagedType.BStr)> Source As String, <[In], MarshalAs(UnmanagedType.BStr)> Message As String, <[In], MarshalAs(UnmanagedType.BStr)> HelpFile As String, <[In]> context As Integer) As <MarshalAs(UnmanagedType.Interface)> INetBox
	''' <summary>
	''' The ITypeLib crosses as a COM interface pointer, so the callee works on the caller's type
	''' library object.
	''' </summary>
	<DispId(12)> Function COMInteropPath(<[In], MarshalAs(UnmanagedType.Interface)> typelib As System.Runtime.InteropServices.ComTypes.ITypeLib, <[In], MarshalAs(UnmanagedType.BStr)> name As String) As <MarshalAs(UnmanagedType.BStr)> String
	<DispId(13)> Function FirePendingEvent() As Boolean
	''' <summary>
	''' GetException and ModuleCast are the only factory methods taking raw IntPtr values; the
	''' marshaler passes them unchanged, so the caller stays responsible for what they point to.
	''' </summary>
	<DispId(14)> Function GetException(<[In]> hresult As Integer, <[In]> errinfo As IntPtr) As INetBox
	<DispId(15)> Function ModuleCast(<[In]> punk As IntPtr, <[In], MarshalAs(UnmanagedType.Interface)> Type As INetType) As <MarshalAs(UnmanagedType.Interface)> INetBox
	<DispId(16)> Function GetInitData() As Object

	''' <summary>
	''' Args is a SAFEARRAY of VT_DISPATCH, so each element is an INetBox passed through its
	''' IDispatch interface.
	''' </summary>
	<DispId(18)> Function CreateDynamic(<[In], MarshalAs(UnmanagedType.BStr)> names As String, <[In], MarshalAs(UnmanagedType.SafeArray, SafeArraySubType:=VarEnum.VT_DISPATCH)> Args() As INetBox) As <MarshalAs(UnmanagedType.Interface)> INetBox

	<DispId(19)> Function IsTokenAllowed(<[In], MarshalAs(UnmanagedType.BStr)> name As String) As Boolean
End Interface
