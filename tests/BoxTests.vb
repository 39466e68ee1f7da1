''' <summary>
''' The value box behind INetBox (issue 4): box values (job 9), arrays and enumeration (job 10),
''' operators (job 11) and the Dynamic members, each through the COM faces as the host uses them.
''' </summary>
Public Class BoxTests

    ' Job 9: what a box says of its value.
    <Fact>
    Public Sub BoxAnswersItsTestsTypeAndText()
        Dim h As New Host()
        Dim n As INetBox = h.Box(7), s As INetBox = h.Box("abc"), none As INetBox = h.Factory.CreateBox()
        Assert.True(s.IsString() AndAlso s.IsReference() AndAlso Not s.IsArray() AndAlso Not s.IsNothing())
        Assert.False(n.IsReference() OrElse n.IsError() OrElse n.IsComObject() OrElse n.IsMissing())
        Assert.True(none.IsNothing() AndAlso h.Box(Reflection.Missing.Value).IsMissing())
        Assert.Equal("System.Int32", n.GetTypeName(True))
        Assert.Equal("System.Int32", n.GetNetType().Name)
        Dim sbtype As INetType = h.Resolve("System.Text.StringBuilder")
        Assert.Equal(sbtype.Name, sbtype.BoxedType().AsNetType().Name)
        Assert.Equal("12.50", h.Util.BoxFormat(h.Box(12.5), "0.00"))

        Dim sb As INetBox = h.Invoke(sbtype, Nothing, "", 32, h.Box("Hello"))
        Assert.Equal("Hello", sb.ToString2())
        sb.SetStringBuilderValue("Bye")
        Assert.Equal("Bye", sb.ToString2())
        Assert.True(sb.GetStringBuilderCapacity() >= 3)
    End Sub

    <Fact>
    Public Sub ExceptionBoxThrowsWithItsMessage()
        Dim h As New Host()
        Dim hint As Integer, ex As INetBox = Nothing
        h.Resolve("System.Int32").InvokeMember(Nothing, h.Context, "Parse", 32, {h.Box("x")}, Nothing, hint, ex)
        Assert.True(ex.IsError())
        Dim thrown As FormatException = Assert.Throws(Of FormatException)(Sub() ex.ThrowException())
        Assert.Equal("(" & thrown.HResult & ") " & thrown.Message, ex.GetExceptionDesc())
    End Sub

    ' A copy of a structure is its own; Dispose lets a disposable value go.
    <Fact>
    Public Sub CopyIsItsOwnAndDisposeLetsGo()
        Dim h As New Host()
        Dim de As INetType = h.Resolve("System.Collections.DictionaryEntry")
        Dim entry As INetBox = h.Invoke(de, Nothing, "", 32, h.Box("k"), h.Box("v"))
        Dim copy As INetBox = entry.Copy()
        h.Invoke(de, copy, "Key", 2, h.Box("changed"))
        Assert.Equal("k", h.Invoke(de, entry, "Key", 1).GetValue())
        Assert.Equal("changed", h.Invoke(de, copy, "Key", 1).GetValue())

        Dim mstype As INetType = h.Resolve("System.IO.MemoryStream")
        Dim ms As INetBox = h.Invoke(mstype, Nothing, "", 32)
        ms.Dispose()
        Assert.False(h.Invoke(mstype, ms, "CanRead", 1).GetValue())
    End Sub

    ' The callers' argument arrays: an empty one, and a Nothing box passing Nothing.
    <Fact>
    Public Sub EmptyArgumentsAndNothingBoxesReachTheCall()
        Dim h As New Host()
        Dim str As INetType = h.Resolve("System.String")
        Assert.Equal("abc", h.Invoke(str, h.Box("abc"), "ToString", 0).GetValue())
        Assert.True(h.Invoke(str, Nothing, "IsNullOrEmpty", 32, New INetBox() {Nothing}).GetValue())
    End Sub

    ' Job 10: an Integer(2,3) array made by RedimArray.
    <Fact>
    Public Sub ArrayReportsBoundsAndRoundTripsElements()
        Dim h As New Host()
        Dim int32 As INetType = h.Resolve("System.Int32")
        Dim a As INetBox = h.Factory.CreateBox()
        int32.RedimArray(a, {3, 4})
        Assert.True(a.IsArray())
        Assert.Equal(2, a.GetRank())
        Assert.Equal(3, a.GetUBound(2))
        Assert.Equal(2, a.GetUBound(1))
        Assert.Equal(0, a.GetLBound(2))
        Assert.Equal("System.Int32", a.GetElementNetType().Name)
        a.SetIndexed({1, 3}, h.Box(42))
        Assert.Equal(42, a.GetIndexed({1, 3}).GetValue())

        ' ReDim Preserve keeps the old items.
        Dim b As INetBox = h.Factory.CreateBox()
        int32.RedimArray(b, {2})
        b.SetIndexed({1}, h.Box(5))
        int32.RedimArray(b, {4})
        Assert.Equal(3, b.GetUBound(1))
        Assert.Equal(5, b.GetIndexed2({1}).GetValue())
    End Sub

    ' GetIndexed's box stands for the element: a structure changed through it stays changed.
    ' GetIndexed2's box is the element's value alone.
    <Fact>
    Public Sub StructureElementChangedThroughGetIndexedStaysChanged()
        Dim h As New Host()
        Dim de As INetType = h.Resolve("System.Collections.DictionaryEntry")
        Dim a As INetBox = h.Factory.CreateBox()
        de.RedimArray(a, {2})
        h.Invoke(de, a.GetIndexed({1}), "Key", 2, h.Box("k"))
        Assert.Equal("k", h.Invoke(de, a.GetIndexed2({1}), "Key", 1).GetValue())
        h.Invoke(de, a.GetIndexed2({0}), "Key", 2, h.Box("lost"))
        Assert.Null(h.Invoke(de, a.GetIndexed({0}), "Key", 1))

        ' The same through an early-bound member.
        Dim lb As Boolean, byrefs As Integer, nullable As Boolean, ex As INetBox = Nothing
        Dim key As INetMember = de.Validate(h.Context, "Key", 2, Nothing, Nothing, Nothing, lb)
        key.InvokeMember(a.GetIndexed({0}), 2, {h.Box("early")}, byrefs, nullable, ex)
        Assert.Equal("early", h.Invoke(de, a.GetIndexed2({0}), "Key", 1).GetValue())
    End Sub

    <Fact>
    Public Sub EnumeratingAListYieldsItsItems()
        Dim h As New Host()
        Dim listtype As INetType = h.Resolve("System.Collections.Generic.List`1[System.String]")
        Dim list As INetBox = h.Invoke(listtype, Nothing, "", 32)
        h.Invoke(listtype, list, "Add", 0, h.Box("a"))
        h.Invoke(listtype, list, "Add", 0, h.Box("b"))
        Dim en As INetBox = list.GetEnumerator(), items As New List(Of Object)
        While en.EnumeratorMoveNext()
            items.Add(en.EnumeratorCurrent().GetValue())
        End While
        Assert.Equal(New Object() {"a", "b"}, items)
        Dim arr As INetBox = list.AsArray()
        Assert.Equal(1, arr.GetUBound(1))
        Assert.Equal("b", arr.GetIndexed2({1}).GetValue())
    End Sub

    ' Job 11: operators numbered by their order in src/Ops.vb.
    <Fact>
    Public Sub OperatorsApplyByTheirNumber()
        Dim h As New Host()
        Dim seven As INetBox = h.Box(7), two As INetBox = h.Box(2)
        Assert.Equal(9, seven.ExecDyadicOp(5, two).GetValue())
        Assert.Equal(3, seven.ExecDyadicOp(3, two).GetValue())
        Assert.True(seven.ExecBooleanOp(11, two))
        Assert.True(h.Box("abc").ExecBooleanOp(23, h.Box("a*")))
        Assert.Equal(7, h.Box(-7).ExecMonadicOp(0).GetValue())
        Assert.Equal("Integer", h.Box("System.Int32").ExecMonadicOp(25).GetValue())
        seven.ExecAssignOp(3, two)
        Assert.Equal(9, seven.GetValue())
        seven.ExecAssignOp(14, two)
        Assert.True(seven.IsNothing())
    End Sub

    ' A null nullable (a box of Nothing, or no argument box) reaches Not and TypeName as its
    ' marker; the other operators lift as Visual Basic's do: up to Xor they give Nothing, and &,
    ' Is, IsNot, Like and &= read it as Nothing. The host's Nothing argument stays Nothing.
    <Fact>
    Public Sub NullNullableReachesOperatorsAsItsMarker()
        Dim h As New Host()
        Dim none As INetBox = h.Factory.CreateBox()
        Assert.Null(none.ExecMonadicOp(12))
        Assert.Equal("Nothing", none.ExecMonadicOp(23).GetValue())
        Assert.Null(none.ExecMonadicOp(11))
        Assert.Null(h.Box(2).ExecDyadicOp(1, Nothing))
        Assert.False(none.ExecBooleanOp(11, h.Box(2)))
        Assert.Equal("x", none.ExecDyadicOp(20, h.Box("x")).GetValue())
        Assert.True(h.Box(New Integer() {}).ExecBooleanOp(21, h.Factory.CreateBox()))
        Assert.True(h.Box(New Integer() {}).ExecBooleanOp(21, Nothing))
        none.ExecAssignOp(3, h.Box(2))
        Assert.True(none.IsNothing())
        none.ExecAssignOp(11, h.Box("x"))
        Assert.Equal("x", none.GetValue())
    End Sub

    ' The Dynamic members on a dynamic structure and on the dynamic view of a .NET structure.
    <Fact>
    Public Sub DynamicMembersReadAndWriteByName()
        Dim h As New Host()
        Dim d As INetBox = h.Factory.CreateDynamic("Id name", {h.Box(1), h.Box("x")})
        Assert.True(d.IsDynamic())
        Assert.Equal("x", d.GetDynamicField("NAME").GetValue())
        d.SetDynamicField("Id", h.Box(2))
        Assert.Equal("{Id=2, name=x}", d.Formatted())
        Assert.Equal("Id name", d.GetDynamicNames())

        Dim de As INetType = h.Resolve("System.Collections.DictionaryEntry")
        Dim view As INetBox = h.Invoke(de, Nothing, "", 32, h.Box("k"), h.Box("v")).GetDynamic()
        Assert.True(view.IsDynamic())
        Assert.Equal("v", view.GetDynamicField("Value").GetValue())
        Assert.Equal("{A=5}", h.Box(New WithWriteOnly With {.A = 5}).GetDynamic().Formatted())
    End Sub

    ''' <summary>
    ''' A structure with a write-only property, which its dynamic view leaves out.
    ''' </summary>
    Private Structure WithWriteOnly
        Public A As Integer

        Public WriteOnly Property B As Integer
            Set(ByVal value As Integer)
            End Set
        End Property
    End Structure
End Class
