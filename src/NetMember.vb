' Exposes a member to COM callers through INetMember by holding a NetMemberImpl and forwarding
' each call to it. Results are rewrapped with NetType.Wrap and NetBox.Wrap, so callers only ever
' see interface objects. InvokeMember unwraps the argument and exception boxes, delegates the
' call, and then copies by-reference values back into the caller's array.
Imports System.Runtime.InteropServices

<Guid("B2DBC6B1-57CE-1110-8D99-2FA7D4D70EAB")>
Public Class NetMember
    Implements INetMember

    Private memberimpl_ As NetMemberImpl

    Private Sub New(ByVal memberimpl As NetMemberImpl)
        memberimpl_ = memberimpl
    End Sub

    ''' <summary>
    ''' Maps Nothing to Nothing, so a missing member passes straight through to the caller without a
    ''' separate check.
    ''' </summary>
    Friend Shared Function Wrap(ByVal memberimpl As NetMemberImpl) As NetMember
        If memberimpl Is Nothing Then
            Return Nothing
        Else
            Return New NetMember(memberimpl)
        End If
    End Function

    Private Function Impl() As NetMemberImpl
        Return memberimpl_
    End Function

    Public ReadOnly Property Name() As String Implements INetMember.Name
        Get
            Return memberimpl_.Name
        End Get
    End Property

    Public Function ResultNetType(ByVal IsSet As Boolean, ByRef Dim_ As Short, ByRef VT As Integer) As INetType Implements INetMember.ResultNetType
        Return NetType.Wrap(memberimpl_.ResultNetType(IsSet, Dim_, VT))
    End Function

    Public Function InvokeMember(ByVal Box As INetBox, ByVal invokekind As Short, ByRef Args() As INetBox, ByRef ByRefs As Integer, ByRef NullableResult As Boolean, ByRef Ex As INetBox) As INetBox Implements INetMember.InvokeMember
        Dim iargs() As NetBoxImpl = NetBox.Impls(Args)
        Dim iex As NetBoxImpl = NetBox.Impl(Ex)

        Dim bi As NetBoxImpl = memberimpl_.InvokeMember(NetBox.Impl(Box), invokekind, iargs, ByRefs, NullableResult, iex)
        ' The implementation may set a new exception box, so it is rewrapped into the ByRef
        ' parameter.
        Ex = NetBox.Wrap(iex)

        ' Copy-back is skipped when the call raised an exception, when the set bit (value 2) of
        ' invokekind is on, or when the implementation reported no by-reference parameters in
        ' ByRefs.
        If ((Ex Is Nothing) AndAlso ((invokekind And 2) = 0) AndAlso ByRefs <> 0) Then NetBox.CopyBack(Args, iargs, ByRefs)

        Return NetBox.Wrap(bi)
    End Function

    Public ReadOnly Property IsMethod() As Boolean Implements INetMember.IsMethod
        Get
            Return memberimpl_.IsMethod
        End Get
    End Property

    Public Function ParamterNetType(ByVal Index As Short) As INetType Implements INetMember.ParamterNetType
        Return NetType.Wrap(memberimpl_.ParameterNetType(Index))
    End Function
End Class
