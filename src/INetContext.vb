' Declares a dual COM interface whose context objects take another INetContext as parent and
' handle assemblies, import prefixes and name lookups through BSTR arguments.
Imports System.Runtime.InteropServices

<ComImport, Guid("B20ABCFC-3858-1110-8F7F-0000861EF01D"), InterfaceType(ComInterfaceType.InterfaceIsDual)>
Public Interface INetContext
	<DispId(1)> Sub AttachParent(<[In], MarshalAs(UnmanagedType.Interface)> ParentContext As INetContext)

	<DispId(2)> Sub NotifyParent(<[In]> Add As Boolean)
	<DispId(3)> Function AddAssembly(<[In]> system As Short, <[In]> user As Short, <[In], MarshalAs(UnmanagedType.Interface)> AssemblyBox As INetBox) As Boolean
	<DispId(4)> Function AddImport(<[In], MarshalAs(UnmanagedType.BStr)> Prefix As String) As Boolean
	<DispId(5)> Function NetNames(<[In]> Flags As Integer, <[In], MarshalAs(UnmanagedType.BStr)> Prefix As String, <[In], MarshalAs(UnmanagedType.BStr)> [Imports] As String) As <MarshalAs(UnmanagedType.BStr)> String
	''' <summary>
	''' Matches is ByRef with In and Out, so its incoming value reaches the callee and the callee's
	''' value is copied back alongside the returned type.
	''' </summary>
	<DispId(6)> Function ResolveNetType(<[In], MarshalAs(UnmanagedType.BStr)> Name As String, <[In], Out> ByRef Matches As Integer) As <MarshalAs(UnmanagedType.Interface)> INetType
	<DispId(7)> Sub ClearCaches()
End Interface
