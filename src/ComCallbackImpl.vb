''' <summary>
''' The factory's side of the host callback: it speaks in *Impl objects and unwraps what the
''' host's COM faces return.
''' </summary>
<System.Runtime.InteropServices.Guid("D835F84A-CAE7-482b-895F-91A3CCF9E998")> _
Public Class ComCallbackImpl
    Inherits MarshalByRefObject

    Private factoryimpl_ As NetFactoryImpl
    Private callback_ As ComCallback

    Public Sub New(ByVal factoryimpl As NetFactoryImpl)
        factoryimpl_ = factoryimpl
    End Sub

    Public Sub AttachCallback(ByVal callback As ComCallback)
        callback_ = callback
    End Sub

    Public Function GetModuleProxy(ByVal punk As IntPtr, ByVal VT As Integer) As IntPtr
        Return callback_.GetModuleProxy(punk, VT)
    End Function

    Public Function FindNetTypeImpl(ByVal AppDomainName As String, ByVal LookupName As String) As NetTypeImpl
        Return NetType.Impl(callback_.FindNetType(AppDomainName, LookupName))
    End Function

    Public Function FindProxyNetTypeImpl(ByVal AppDomainName As String, ByVal LookupName As String) As NetTypeImpl
        Return NetType.Impl(callback_.FindProxyNetType(AppDomainName, LookupName))
    End Function

    Public Function GetVTName(ByVal VT As Integer) As String
        Return callback_.GetVTName(VT)
    End Function

    ''' <summary>
    ''' The NetBoxImpl behind the box the host made for the delegate.
    ''' </summary>
    Public Function CreateNetDelegate(ByVal ComDelegate As IntPtr, ByVal typeimpl As NetTypeImpl) As NetBoxImpl
        Return NetBox.Impl(callback_.CreateNetDelegate(ComDelegate, NetType.Wrap(typeimpl)))
    End Function

    Public Function IsMacroObject(ByVal punk As IntPtr) As Boolean
        Return callback_.IsMacroObject(punk)
    End Function
End Class
