Imports System.Runtime.InteropServices

''' <summary>
''' Holds the host's ICOMCallback and forwards to it. Detach lets it go, releasing it where it is
''' a COM object.
''' </summary>
Public Class ComCallback
    ''' <summary>
    ''' Nothing until a callback is passed in and again after Detach; every forwarding member below
    ''' dereferences it without a check, so calling one while it is Nothing raises
    ''' NullReferenceException.
    ''' </summary>
    Private callback_ As ICOMCallback

    Public Sub New(ByVal Callback As ICOMCallback)
        callback_ = Callback
    End Sub

    Public Sub Detach()
        ' ReleaseComObject drops the runtime callable wrapper's reference now rather than at a
        ' later garbage collection; a managed implementation is not a COM object, so it is only
        ' dropped.
        If callback_ IsNot Nothing AndAlso Marshal.IsComObject(callback_) Then Marshal.ReleaseComObject(callback_)
        callback_ = Nothing
    End Sub

    ''' <summary>
    ''' Whatever the host returns, Nothing included, is passed back as it is.
    ''' </summary>
    Public Function FindNetType(ByVal AppDomainName As String, ByVal LookupName As String) As INetType
        Return callback_.FindNetType(AppDomainName, LookupName)
    End Function

    Public Function FindProxyNetType(ByVal AppDomainName As String, ByVal LookupName As String) As INetType
        Return callback_.FindProxyNetType(AppDomainName, LookupName)
    End Function

    Public Function GetVTName(ByVal VT As Integer) As String
        Return callback_.GetVTName(VT)
    End Function

    Public Function CreateNetDelegate(ByVal ComDelegate As IntPtr, ByVal NetType As INetType) As INetBox
        Return callback_.CreateNetDelegate(ComDelegate, NetType)
    End Function

    Public Function GetModuleProxy(ByVal punk As IntPtr, ByVal VT As Integer) As IntPtr
        Return callback_.GetModuleProxy(punk, VT)
    End Function

    Public Function IsMacroObject(ByVal punk As IntPtr) As Boolean
        Return callback_.IsMacroObject(punk)
    End Function
End Class
