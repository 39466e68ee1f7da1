Imports System.Runtime.InteropServices.ComTypes

Public Class TypeTests
    ''' <summary>
    ''' The host's Integer: the alias it makes and holds, so the library names and numbers Int32 by it.
    ''' </summary>
    Private Shared Function HoldInteger(ByVal h As Host) As INetType
        ' The alias gives Int32 the host's name Integer and the number 3, and holding it under the
        ' domain's name is what makes later answers use them.
        Dim i As INetType = h.Factory.CreateAliasNetType("System.Int32", "Integer", 3)
        h.Callback.Hold(h.Factory.AppDomainName, i)
        Return i
    End Function

    <Fact>
    Public Sub TypeAnswersItsNamesAndQueries()
        Dim h As New Host()
        HoldInteger(h)
        Dim li As INetType = h.Resolve("System.Collections.Generic.List`1[System.Int32]")
        Assert.Equal(GetType(List(Of Integer)).FullName, li.Name)
        ' VBName writes the generic argument with the held alias, Integer.
        Assert.Equal("System.Collections.Generic.List(Of Integer)", li.VBName)
        Assert.Equal(GetType(List(Of Integer)).AssemblyQualifiedName, li.AssemblyQualifiedName)
        ' For an ordinary type, LookupName is just the assembly-qualified name.
        Assert.Equal(li.AssemblyQualifiedName, li.LookupName)
        Assert.Same(GetType(List(Of Integer)), li.BoxedType().GetValue())
        Assert.Equal("", li.Keywords())
        Assert.True(li.Createable)
        Assert.False(h.Resolve("System.IO.Stream").Createable)
        Assert.False(li.IsInterface())
        ' Index 0 is one of List's interfaces, and an index past the last one answers Nothing.
        Assert.True(li.GetInterface(0).IsInterface())
        Assert.Null(li.GetInterface(99))
        ' The nested type is found from a lower-case name.
        Assert.Equal("System.Collections.Generic.List(Of Integer).Enumerator", li.GetNestedType("enumerator").VBName)
        Assert.Equal("System.Collections.Generic.List(Of T).Enumerator", h.Resolve("System.Collections.Generic.List`1").GetNestedType("Enumerator").VBName)
        Assert.Null(li.GetNestedType("NoSuchType"))
        Dim arr As INetType = h.Resolve("System.Int32").CreateArrayType(2)
        Assert.Equal("Integer(,)", arr.VBName)
        ' The array's VT keeps the alias's 3 in its low bits.
        Assert.Equal(&H20000003, arr.VT)
    End Sub

    <Fact>
    Public Sub VTsOfEnumsNullablesAndReferenceTypes()
        Dim h As New Host()
        HoldInteger(h)
        Dim dw As INetType = h.Resolve("System.DayOfWeek")
        Assert.Equal(&H8100000, dw.VT)
        ' DayOfWeek's underlying type is Int32 and PARAMFLAG's is Int16, and their EnumVTs differ.
        Assert.Equal(&H100008, dw.EnumVT)
        Assert.Equal(&H100004, h.Resolve("System.Runtime.InteropServices.ComTypes.PARAMFLAG").EnumVT)
        Assert.Equal(1S, dw.NetKind)
        Assert.Equal(0, dw.NullableVT)
        Dim ni As INetType = h.Resolve("System.Nullable`1[System.Int32]")
        Assert.Equal(2S, ni.NetKind)
        ' Nullable(Of Int32) answers the held Integer's 3 as its NullableVT, while DayOfWeek,
        ' which is not nullable, answers 0.
        Assert.Equal(3, ni.NullableVT)
        Dim sb As INetType = h.Resolve("System.Text.StringBuilder")
        sb.SetTypeDesc(&H12345)
        ' The type description goes into the low bits of VT: &H12345 gives &H9012345.
        Assert.Equal(&H9012345, sb.VT)
        Assert.Equal(&H9012345, sb.NullableVT)
        sb.SetTypeDesc(555)
        ' 555 is &H22B, so the new description gives &H900022B.
        Assert.Equal(&H900022B, sb.NullableVT)
        Assert.Equal(0S, sb.NetKind)
        Assert.Equal(0, h.Factory.CreateAliasNetType("System.Object", "Object", &HBB00000).NullableVT)
        ' An alias for a type that cannot be resolved comes back as Nothing.
        Assert.Null(h.Factory.CreateAliasNetType("No.Such.Type", "NoSuch", 99))
    End Sub

    <Fact>
    Public Sub IsAAndIsConvertableFrom()
        Dim h As New Host()
        Dim st As INetType = h.Resolve("System.String"), ic As INetType = h.Resolve("System.IComparable")
        Assert.True(st.IsA(ic))
        ' The host gives its types their own numbers; equal numbers always match.
        st.SetTypeDesc(1)
        ic.SetTypeDesc(2)
        ' String still counts as IComparable after both types are given host numbers, but not the
        ' other way round, and never against Nothing.
        Assert.True(st.IsA(ic))
        Assert.False(ic.IsA(st))
        Assert.False(st.IsA(Nothing))
        Dim i32 As INetType = HoldInteger(h)
        ' Decimal accepts a value of the held Integer, while String does not.
        Assert.True(h.Resolve("System.Decimal").IsConvertableFrom(i32))
        Assert.False(st.IsConvertableFrom(i32))
    End Sub

    <Fact>
    Public Sub BoxCastConvertsAndCasts()
        Dim h As New Host()
        ' The Integer 3 becomes the enum value 3, Wednesday.
        Assert.Equal(DayOfWeek.Wednesday, h.Resolve("System.DayOfWeek").BoxCast(h.Box(3), 0).GetValue())
        Dim i32 As INetType = h.Resolve("System.Int32")
        ' A Double is converted by rounding, so 3.7 becomes 4.
        Assert.Equal(4, i32.BoxCast(h.Box(3.7), 0).GetValue())
        ' The dynamic object's own conversion answers 42.
        Assert.Equal(42, i32.BoxCast(h.Box(New Converts42()), 0).GetValue())
        Assert.Equal(7D, h.Resolve("System.Decimal").BoxCast(h.Box(7), 0).GetValue())
        Dim ni As INetType = h.Resolve("System.Nullable`1[System.Int32]")
        Assert.Equal(5, ni.BoxCast(h.Box(5L), 0).GetValue())
        ' A Nothing box converted to Nullable(Of Int32) gives Nothing, not an empty Nullable.
        Assert.Null(ni.BoxCast(h.Box(Nothing), 0))
        Dim b As INetBox = h.Box(6)
        ni.WrapAsNullable(b)
        ' Wrapping a box that holds 6 leaves the value 6.
        Assert.Equal(6, b.GetValue())
        Dim none As INetBox = h.Factory.CreateBox()
        ni.WrapAsNullable(none)
        ' An empty box stays Nothing after it is wrapped.
        Assert.True(none.IsNothing())

        Assert.Equal("abc", h.Resolve("System.IComparable").BoxCast(h.Box("abc"), 1).GetValue())
        Dim sb As INetType = h.Resolve("System.Text.StringBuilder")
        ' With mode 1, a failed cast throws, while modes 2 and 3 return Nothing.
        Assert.Throws(Of InvalidCastException)(Sub() sb.BoxCast(h.Box("abc"), 1))
        Assert.Null(sb.BoxCast(h.Box("abc"), 2))
        Assert.Null(sb.BoxCast(h.Box("abc"), 3))
    End Sub

    ''' <summary>
    ''' A dynamic object that converts itself to 42.
    ''' </summary>
    Private Class Converts42
        Inherits System.Dynamic.DynamicObject

        ''' <summary>
        ''' The binder's target type is not checked, so any conversion asked of this object answers
        ''' 42.
        ''' </summary>
        Public Overrides Function TryConvert(ByVal binder As System.Dynamic.ConvertBinder, ByRef result As Object) As Boolean
            result = 42
            Return True
        End Function
    End Class
End Class
