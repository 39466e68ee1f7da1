' Declares a read-only dual COM interface of nine properties: seven BSTR strings, one Boolean and
' one Integer.
Imports System.Runtime.InteropServices

<ComImport, Guid("B20ABCFE-3858-1110-8F7F-0000861EF01D"), InterfaceType(ComInterfaceType.InterfaceIsDual)>
Public Interface INetDllName
	''' <summary>
	''' DispId 0 makes DllName the default member, so late-bound callers that read the object
	''' without naming a property get this string.
	''' </summary>
	<DispId(0)> ReadOnly Property DllName As <MarshalAs(UnmanagedType.BStr)> String
	<DispId(1)> ReadOnly Property ProjectPath As <MarshalAs(UnmanagedType.BStr)> String
	<DispId(2)> ReadOnly Property CompileId As <MarshalAs(UnmanagedType.BStr)> String
	<DispId(3)> ReadOnly Property LibName As <MarshalAs(UnmanagedType.BStr)> String
	<DispId(4)> ReadOnly Property References As <MarshalAs(UnmanagedType.BStr)> String
	<DispId(5)> ReadOnly Property WWVersion As <MarshalAs(UnmanagedType.BStr)> String
	<DispId(6)> ReadOnly Property EntryPoint As <MarshalAs(UnmanagedType.BStr)> String
	<DispId(7)> ReadOnly Property Debug As Boolean
	<DispId(8)> ReadOnly Property CodeId As Integer
End Interface
