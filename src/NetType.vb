' Exposes a NetTypeImpl to COM callers through INetType, forwarding every property and method to
' the wrapped implementation. Interface arguments are unwrapped with NetBox.Impl, NetContext.Impl
' and the shared Impl before each call. Results are rewrapped with NetBox.Wrap, Wrap or
' NetMember.Wrap, so no implementation object reaches the caller. Calls with by-reference boxes,
' such as InvokeMember and ManageNetDelegates, rewrap the possibly replaced implementation after
' the call.
Imports System.Runtime.InteropServices

<Guid("FB58E7B6-31E5-1110-AD70-AF05701734BE")>
Public Class NetType
    Implements INetType

    Private typeimpl_ As NetTypeImpl

    Private Sub New(ByVal typeimpl As NetTypeImpl)
        typeimpl_ = typeimpl
    End Sub

    ''' <summary>
    ''' Any INetType passed in must be a NetType, because another implementation fails the
    ''' DirectCast with InvalidCastException. Nothing maps to Nothing.
    ''' </summary>
    Friend Shared Function Impl(ByVal Type As INetType) As NetTypeImpl
        If Type Is Nothing Then
            Return Nothing
        Else
            Return DirectCast(Type, NetType).Impl()
        End If
    End Function

    Private Function Impl() As NetTypeImpl
        Return typeimpl_
    End Function

    ''' <summary>
    ''' Nothing maps to Nothing, so an absent type reaches the caller as Nothing.
    ''' </summary>
    Friend Shared Function Wrap(ByVal typeimpl As NetTypeImpl) As INetType
        If typeimpl Is Nothing Then
            Return Nothing
        Else
            Return New NetType(typeimpl)
        End If
    End Function

    Public ReadOnly Property Name() As String Implements INetType.Name
        Get
            Return typeimpl_.Name
        End Get
    End Property

    Public ReadOnly Property VT() As Integer Implements INetType.VT
        Get
            Return typeimpl_.VT
        End Get
    End Property

    Public Sub SetTypeDesc(ByVal TypeDesc As Integer) Implements INetType.SetTypeDesc
        typeimpl_.SetTypeDesc(TypeDesc)
    End Sub

    Public ReadOnly Property Createable() As Boolean Implements INetType.Createable
        Get
            Return typeimpl_.Createable
        End Get
    End Property

    Public ReadOnly Property vbAlias() As String Implements INetType.vbAlias
        Get
            Return typeimpl_.VBAlias
        End Get
    End Property

    ''' <summary>
    ''' Hint is passed ByRef, so the implementation's updated value reaches the caller.
    ''' </summary>
    Public Function InvokeMember(ByVal Box As INetBox, ByVal Context As INetContext, ByVal MemberName As String, ByVal InvokeKind As Short, ByRef Args() As INetBox, ByVal Names() As String, ByRef Hint As Integer, ByRef Ex As INetBox) As INetBox Implements INetType.InvokeMember
        Dim iargs() As NetBoxImpl = NetBox.Impls(Args)
        Dim iex As NetBoxImpl = NetBox.Impl(Ex)

        Dim bi As NetBoxImpl = typeimpl_.InvokeMember(NetBox.Impl(Box), NetContext.Impl(Context), MemberName, InvokeKind, iargs, Names, Hint, iex)
        Ex = NetBox.Wrap(iex)

        ' Unlike NetMember, no by-reference mask is reported here, so -1 (all bits set) is passed
        ' as the mask. Copy-back is skipped after an exception or for the set kind (bit value 2).
        If ((Ex Is Nothing) AndAlso ((InvokeKind And 2) = 0)) Then NetBox.CopyBack(Args, iargs, -1)

        Return NetBox.Wrap(bi)
    End Function

    Public Function Keywords() As String Implements INetType.Keywords
        Return typeimpl_.Keywords()
    End Function

    ''' <summary>
    ''' The NetTypes array is converted element by element. A Nothing or empty array becomes
    ''' Nothing, while VTs and Names pass through unchanged.
    ''' </summary>
    Public Function Validate(ByVal Context As INetContext, ByVal MemberName As String, ByVal InvokeKind As Short, ByVal NetTypes() As INetType, ByVal VTs() As Integer, ByVal Names() As String, ByRef LateBound As Boolean) As INetMember Implements INetType.Validate
        Dim inetypes() As NetTypeImpl = Nothing

        If Not (NetTypes Is Nothing) Then
            If NetTypes.Length > 0 Then
                ReDim inetypes(UBound(NetTypes))

                For n As Integer = 0 To UBound(inetypes)
                    inetypes(n) = Impl(NetTypes(n))
                Next
            End If
        End If

        ' LateBound is filled by the implementation through the ByRef parameter, and the chosen
        ' member is wrapped, or Nothing is returned.
        Return NetMember.Wrap(typeimpl_.Validate(NetContext.Impl(Context), MemberName, InvokeKind, inetypes, VTs, Names, LateBound))
    End Function

    Public Function IsA(ByVal NetType As INetType) As Boolean Implements INetType.IsA
        Return typeimpl_.IsA(Impl(NetType))
    End Function

    Public ReadOnly Property AssemblyQualifiedName() As String Implements INetType.AssemblyQualifiedName
        Get
            Return typeimpl_.AssemblyQualifiedName
        End Get
    End Property

    Public Function BoxedType() As INetBox Implements INetType.BoxedType
        Return NetBox.Wrap(typeimpl_.BoxedType())
    End Function

    Public Function BoxCast(ByVal Box As INetBox, ByVal castop As Short) As INetBox Implements INetType.BoxCast
        Return NetBox.Wrap(typeimpl_.BoxCast(NetBox.Impl(Box), castop))
    End Function

    Public Sub RedimArray(ByVal Box As INetBox, ByVal Lengths() As Integer) Implements INetType.RedimArray
        typeimpl_.RedimArray(NetBox.Impl(Box), Lengths)
    End Sub

    ''' <summary>
    ''' The implementation may replace the box, so the ByRef Box is rewrapped from bi after the
    ''' call.
    ''' </summary>
    Public Function ManageNetDelegates(ByRef Box As INetBox, ByVal ComDelegate As IntPtr, ByVal EventBox As INetBox) As INetBox Implements INetType.ManageNetDelegates
        Dim bi As NetBoxImpl = NetBox.Impl(Box)
        Dim rbi As NetBoxImpl = typeimpl_.ManageNetDelegates(bi, ComDelegate, NetBox.Impl(EventBox))
        Box = NetBox.Wrap(bi)

        Return NetBox.Wrap(rbi)
    End Function

    Public Function CreateArrayType(ByVal Rank As Integer) As INetType Implements INetType.CreateArrayType
        Return Wrap(typeimpl_.CreateArrayNetTypeImpl(Rank))
    End Function

    Public ReadOnly Property LookupName() As String Implements INetType.LookupName
        Get
            Return typeimpl_.LookupName
        End Get
    End Property

    Public ReadOnly Property NullableVT() As Integer Implements INetType.NullableVT
        Get
            Return typeimpl_.NullableVT
        End Get
    End Property

    Public Function GetEventInfo(ByVal EventName As String) As INetBox Implements INetType.GetEventInfo
        Return NetBox.Wrap(typeimpl_.GetEventInfo(EventName))
    End Function

    Public Function IsInterface() As Boolean Implements INetType.IsInterface
        Return typeimpl_.IsInterface()
    End Function

    Public Function GetInterface(ByVal Index As Integer) As INetType Implements INetType.GetInterface
        Return Wrap(typeimpl_.GetInterface(Index))
    End Function

    Public Function GetNestedType(ByVal TypeName As String) As INetType Implements INetType.GetNestedType
        Return Wrap(typeimpl_.GetNestedType(TypeName))
    End Function

    Public ReadOnly Property EnumVT() As Integer Implements INetType.EnumVT
        Get
            Return typeimpl_.EnumVT
        End Get
    End Property

    ''' <summary>
    ''' Uses the same conversion as Validate, so a Nothing or empty NetTypes array reaches the
    ''' implementation as Nothing.
    ''' </summary>
    Public Function ValidateDelegate(ByVal NetTypes() As INetType, ByVal VTs() As Integer) As Boolean Implements INetType.ValidateDelegate
        Dim inetypes() As NetTypeImpl = Nothing

        If Not (NetTypes Is Nothing) Then
            If NetTypes.Length > 0 Then
                ReDim inetypes(UBound(NetTypes))

                For n As Integer = 0 To UBound(inetypes)
                    inetypes(n) = Impl(NetTypes(n))
                Next
            End If
        End If

        Return typeimpl_.ValidateDelegate(inetypes, VTs)
    End Function

    Public ReadOnly Property VBName() As String Implements INetType.VBName
        Get
            Return typeimpl_.VBName
        End Get
    End Property

    Public Sub WrapAsNullable(ByVal Box As INetBox) Implements INetType.WrapAsNullable
        typeimpl_.WrapAsNullable(NetBox.Impl(Box))
    End Sub

    Public ReadOnly Property NetKind() As Short Implements INetType.NetKind
        Get
            Return typeimpl_.NetKind
        End Get
    End Property

    Public Function IsConvertableFrom(ByVal NetType As INetType) As Boolean Implements INetType.IsConvertableFrom
        Return typeimpl_.IsConvertableFrom(Impl(NetType))
    End Function
End Class
