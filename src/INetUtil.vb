Imports System.Reflection
Imports System.Runtime.InteropServices

''' <summary>
''' The host's entry point. Declaration order fixes the vtable layout for early-bound callers
''' and the DispIds fix late binding, so members keep their places and new ones go at the end.
''' </summary>
<ComImport, Guid("B20ABCFD-3858-1110-8F7F-0000861EF01D"), InterfaceType(ComInterfaceType.InterfaceIsDual)>
Public Interface INetUtil
	''' <summary>
	''' netutildata crosses as a SAFEARRAY of bytes.
	''' </summary>
	<DispId(1)> Sub SetAssembly(<[In], MarshalAs(UnmanagedType.BStr)> comutilname As String, <[In], MarshalAs(UnmanagedType.BStr)> comutilpath As String, <[In], MarshalAs(UnmanagedType.BStr)> netutilname As String, <[In], MarshalAs(UnmanagedType.SafeArray, SafeArraySubType:=VarEnum.VT_UI1)> netutildata As Byte())
	''' <summary>
	''' The AppDomain.AssemblyResolve handler; its arguments have no COM form, so only managed
	''' callers use it.
	''' </summary>
	<DispId(2)> Function ResolveAssembly(<[In]> sender As Object, <[In]> args As System.ResolveEventArgs) As Assembly
	<DispId(3)> ReadOnly Property Version As <MarshalAs(UnmanagedType.BStr)> String
	''' <summary>
	''' Program calls this before anything else and throws when it returns False, so no callback is
	''' attached and no factory is used with an engine that fails the check.
	''' </summary>
	<DispId(4)> Function CompatibilityCheck(<[In], MarshalAs(UnmanagedType.BStr)> FendaLinBasicVersion As String) As Boolean
	''' <summary>
	''' Program attaches its callback right after the check and passes Nothing at the end. Nothing
	''' crosses as a null interface pointer, so an implementation has to accept it as the way to let
	''' go.
	''' </summary>
	<DispId(5)> Sub AttachCallback(<[In], MarshalAs(UnmanagedType.Interface)> Callback As ICOMCallback)
	''' <summary>
	''' Program makes one box per text it appends and sets its value before passing it to
	''' InvokeMember.
	''' </summary>
	<DispId(6)> Function CreateBox() As <MarshalAs(UnmanagedType.Interface)> INetBox
	''' <summary>
	''' Takes no name, unlike CreateNetFactory. In Program every later step starts from the factory
	''' this returns: CreateNetContext, LoadAssembly and CreateBox.
	''' </summary>
	<DispId(7)> Function DefaultNetFactory() As <MarshalAs(UnmanagedType.Interface)> INetFactory
	<DispId(8)> Function CreateNetFactory(<[In], MarshalAs(UnmanagedType.BStr)> name As String) As <MarshalAs(UnmanagedType.Interface)> INetFactory
	<DispId(9)> Sub DisconnectNetFactory(<[In], MarshalAs(UnmanagedType.Interface)> NetFactory As INetFactory)
	<DispId(10)> Function GAC(<[In], MarshalAs(UnmanagedType.BStr)> Filter As String) As <MarshalAs(UnmanagedType.BStr)> String
	<DispId(11)> Function ReferenceMatch(<[In], MarshalAs(UnmanagedType.BStr)> AssemblyName1 As String, <[In], MarshalAs(UnmanagedType.BStr)> AssemblyName2 As String) As Boolean
	<DispId(12)> Function ReferenceBetter(<[In], MarshalAs(UnmanagedType.BStr)> AssemblyName1 As String, <[In], MarshalAs(UnmanagedType.BStr)> AssemblyName2 As String) As Boolean
	''' <summary>
	''' Eight in-only arguments, six BSTRs, then Debug as VARIANT_BOOL and CodeId as a 32-bit
	''' integer. The INetDllName it returns is what Compile, CompiledDllExists, CompiledDllRead and
	''' CompiledDllWrite all take.
	''' </summary>
	<DispId(13)> Function CreateNetDllName(<[In], MarshalAs(UnmanagedType.BStr)> ProjectPath As String, <[In], MarshalAs(UnmanagedType.BStr)> CompileId As String, <[In], MarshalAs(UnmanagedType.BStr)> LibName As String, <[In], MarshalAs(UnmanagedType.BStr)> References As String, <[In], MarshalAs(UnmanagedType.BStr)> WWVersion As String, <[In], MarshalAs(UnmanagedType.BStr)> EntryPoint As String, <[In]> Debug As Boolean, <[In]> CodeId As Integer) As <MarshalAs(UnmanagedType.Interface)> INetDllName
	''' <summary>
	''' Sources and FileNames cross as SAFEARRAYs of BSTRs.
	''' </summary>
	<DispId(14)> Function Compile(<[In], MarshalAs(UnmanagedType.Interface)> DllName As INetDllName, <[In], MarshalAs(UnmanagedType.SafeArray, SafeArraySubType:=VarEnum.VT_BSTR)> Sources() As String, <[In], MarshalAs(UnmanagedType.SafeArray, SafeArraySubType:=VarEnum.VT_BSTR)> FileNames() As String) As <MarshalAs(UnmanagedType.BStr)> String
	<DispId(15)> Function CompiledDllExists(<[In], MarshalAs(UnmanagedType.Interface)> DllName As INetDllName) As Boolean
	<DispId(16)> Function CompiledDllRead(<[In], MarshalAs(UnmanagedType.Interface)> DllName As INetDllName) As <MarshalAs(UnmanagedType.BStr)> String
	''' <summary>
	''' DllData is a BSTR, the same form CompiledDllRead returns, so the data travels as a string in
	''' both directions.
	''' </summary>
	<DispId(17)> Function CompiledDllWrite(<[In], MarshalAs(UnmanagedType.Interface)> DllName As INetDllName, <[In], MarshalAs(UnmanagedType.BStr)> DllData As String) As Boolean
	<DispId(18)> Function BoxFormat(<[In], MarshalAs(UnmanagedType.Interface)> Box As INetBox, <[In], MarshalAs(UnmanagedType.BStr)> Style As String) As <MarshalAs(UnmanagedType.BStr)> String
	<DispId(19)> Sub Cleanup()
	''' <summary>
	''' The last slot at DispId 20; a new member goes after it with DispId 21.
	''' </summary>
	<DispId(20)> ReadOnly Property NetVer As Integer
End Interface
