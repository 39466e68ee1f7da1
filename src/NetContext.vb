' A COM-visible wrapper that forwards each context operation to a NetContextImpl, turning
' INetContext and INetBox arguments into their impls and impl results into INetType. The private
' constructor leaves Wrap as the way to create instances. A child context can attach a parent and
' then subscribe with NotifyParent(True). After that, the parent's Changed event, raised by
' AddAssembly and AddImport, makes the child clear its impl's cache.
#If TARGET_DB <> "LOGIC" Then

#If Not EXTENDER Then
<System.Runtime.InteropServices.Guid("876B6B47-D19E-1110-90D8-EBE5403FFF72")> _
Public Class NetContext
    Implements INetContext
    Private contextimpl_ As NetContextImpl
    Private parentcontext_ As NetContext
    Public Event Changed()
    ''' <summary>
    ''' Runs when a subscribed parent raises Changed.
    ''' </summary>
    Friend Sub ParentChanged()
        contextimpl_.ClearCache()
    End Sub

    Private Sub New(ByVal contextimpl As NetContextImpl)
        ' Just set our impl member to the proper value
        contextimpl_ = contextimpl
    End Sub
    Private Function Impl() As NetContextImpl
        Return contextimpl_
    End Function
    Friend Shared Function Impl(ByVal Context As INetContext) As NetContextImpl
        If Context Is Nothing Then Return Nothing
        ' The cast throws InvalidCastException for any INetContext that is not a NetContext.
        Return CType(Context, NetContext).Impl()
    End Function
    Friend Shared Function Wrap(ByVal contextimpl As NetContextImpl) As INetContext
        ' Factory function
        If contextimpl Is Nothing Then Return Nothing
        ' A Nothing impl gives back Nothing rather than an empty wrapper.
        Return New NetContext(contextimpl)
    End Function

    Public Sub AttachParent(ByVal ParentContext As INetContext) Implements INetContext.AttachParent
        ' Clearing first means a Nothing argument detaches any previous parent, and a subscription
        ' to its notifications.
        If parentcontext_ IsNot Nothing Then RemoveHandler parentcontext_.Changed, AddressOf ParentChanged
        parentcontext_ = Nothing
        If ParentContext IsNot Nothing Then
            parentcontext_ = CType(ParentContext, NetContext)
        End If
        ' Impl(Nothing) gives Nothing, so a detach reaches the impl too. This sub never
        ' subscribes, so call NotifyParent(True) afterwards to get change notifications.
        contextimpl_.AttachParent(Impl(ParentContext))
    End Sub
    ' If Add is true, signs up for change notifications,
    ' If Add is false, unsubscribes from notifications.
    Public Sub NotifyParent(ByVal Add As Boolean) Implements INetContext.NotifyParent
        If parentcontext_ IsNot Nothing Then
            If Add Then
                ' Each True call adds one more handler, so two calls clear the cache twice per
                ' change. Pair each add with a remove.
                AddHandler parentcontext_.Changed, AddressOf ParentChanged
            Else
                RemoveHandler parentcontext_.Changed, AddressOf ParentChanged
            End If
        End If
    End Sub
    Public Function AddAssembly(ByVal Sys As Short, ByVal User As Short, ByVal AssemblyBox As INetBox) As Boolean Implements INetContext.AddAssembly
        AddAssembly = contextimpl_.AddAssembly(Sys, User, NetBox.Impl(AssemblyBox))
        ' Raised whatever AddAssembly returns, so subscribed children clear their caches even on
        ' False.
        RaiseEvent Changed()
    End Function
    Public Function AddImport(ByVal Prefix As String) As Boolean Implements INetContext.AddImport
        AddImport = contextimpl_.AddImport(Prefix)
        RaiseEvent Changed()
    End Function
    Public Function NetNames(ByVal Flags As Integer, ByVal Prefix As String, ByVal [Imports] As String) As String Implements INetContext.NetNames
        Return contextimpl_.NetNames(Flags, Prefix, [Imports])
    End Function
    Public Function ResolveNetType(ByVal Name As String, ByRef Matches As Integer) As INetType Implements INetContext.ResolveNetType
        Return NetType.Wrap(contextimpl_.ResolveNetTypeImpl(Name, Matches))
    End Function
    Public Sub ClearCaches() Implements INetContext.ClearCaches
        ' Unlike the adds, this raises no Changed, so children are not told.
        contextimpl_.ClearCaches()
    End Sub
End Class
#End If
#End If
