' A stand-in for the native BASIC engine (the host program), which can't be had here. It does the
' host's part of ICOMCallback and no more: it holds the types it is given, names the script types
' in its table, makes delegates through INetType.ManageNetDelegates, and represents script
' procedures and script objects as small managed objects whose pointers are real.
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports FendaLin.Basic

Public Class HostCallback
    Implements ICOMCallback

    Private types_ As New Dictionary(Of String, INetType)
    Private proxytypes_ As New Dictionary(Of String, INetType)
    Private vtnames_ As New Dictionary(Of Integer, String)
    Private delegatecache_ As INetBox
    Private scriptobjects_ As New Dictionary(Of Object, Integer)

    ''' <summary>
    ''' The host keeps a type it resolved, under its domain and lookup name.
    ''' </summary>
    Public Sub Hold(ByVal AppDomainName As String, ByVal Type As INetType)
        types_(AppDomainName & "|" & Type.LookupName) = Type
    End Sub

    ''' <summary>
    ''' The host keeps a script type's proxy under a lookup name of its choosing.
    ''' </summary>
    Public Sub HoldProxy(ByVal AppDomainName As String, ByVal LookupName As String, ByVal Type As INetType)
        proxytypes_(AppDomainName & "|" & LookupName) = Type
    End Sub

    ''' <summary>
    ''' Enters a script type in the host's table of type names.
    ''' </summary>
    Public Sub NameVT(ByVal VT As Integer, ByVal Name As String)
        vtnames_(VT) = Name
    End Sub

    ''' <summary>
    ''' A script procedure: its pointer is an IDispatch whose default member runs the procedure.
    ''' </summary>
    Public Function MakeScriptProcedure(ByVal body As Func(Of Object(), Object)) As IntPtr
        Return Held(Marshal.GetIDispatchForObject(New ScriptProcedure(body)))
    End Function

    ''' <summary>
    ''' A script object standing for a module of type VT: its members are those of obj.
    ''' </summary>
    Public Function MakeScriptObject(ByVal obj As Object, ByVal VT As Integer) As IntPtr
        scriptobjects_(obj) = VT
        Return Held(Marshal.GetIUnknownForObject(obj))
    End Function

    ''' <summary>
    ''' The host holds what it made for as long as it runs: it keeps a reference of its own beside
    ''' the caller's, so the last reference is never given back by a .NET finalizer (which aborts
    ''' Mono when it shuts down).
    ''' </summary>
    Private Function Held(ByVal ptr As IntPtr) As IntPtr
        Marshal.AddRef(ptr)
        Return ptr
    End Function

    Public Function FindNetType(ByVal AppDomainName As String, ByVal LookupName As String) As INetType Implements ICOMCallback.FindNetType
        Dim result As INetType = Nothing
        types_.TryGetValue(AppDomainName & "|" & LookupName, result)
        Return result
    End Function

    Public Function FindProxyNetType(ByVal AppDomainName As String, ByVal LookupName As String) As INetType Implements ICOMCallback.FindProxyNetType
        Dim result As INetType = Nothing
        proxytypes_.TryGetValue(AppDomainName & "|" & LookupName, result)
        Return result
    End Function

    Public Function GetVTName(ByVal VT As Integer) As String Implements ICOMCallback.GetVTName
        Dim result As String = Nothing
        vtnames_.TryGetValue(VT, result)
        Return result
    End Function

    Public Function CreateNetDelegate(ByVal ComDelegate As IntPtr, ByVal NetType As INetType) As INetBox Implements ICOMCallback.CreateNetDelegate
        Return NetType.ManageNetDelegates(delegatecache_, ComDelegate, Nothing)
    End Function

    ''' <summary>
    ''' The script object itself, with a reference for the caller, when it stands for a module of
    ''' that type; zero otherwise.
    ''' </summary>
    Public Function GetModuleProxy(ByVal punk As IntPtr, ByVal VT As Integer) As IntPtr Implements ICOMCallback.GetModuleProxy
        Dim obj As Object = Marshal.GetObjectForIUnknown(punk)
        Dim objvt As Integer
        If scriptobjects_.TryGetValue(obj, objvt) AndAlso objvt = VT Then Return Marshal.GetIDispatchForObject(obj)
        Return IntPtr.Zero
    End Function

    Public Function IsMacroObject(ByVal punk As IntPtr) As Boolean Implements ICOMCallback.IsMacroObject
        Return scriptobjects_.ContainsKey(Marshal.GetObjectForIUnknown(punk))
    End Function
End Class

''' <summary>
''' A script procedure as the host hands it out: the default member runs its body.
''' </summary>
<DefaultMember("Run")>
Public Class ScriptProcedure
    Private body_ As Func(Of Object(), Object)

    Public Sub New(ByVal body As Func(Of Object(), Object))
        body_ = body
    End Sub

    Public Function Run(ParamArray args() As Object) As Object
        Return body_(args)
    End Function
End Class
