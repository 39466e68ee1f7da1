''' <summary>
''' Checks members that INetType.Validate resolves early-bound and that INetMember.InvokeMember then
''' calls: constructors, methods, properties, fields, ByRef write-back, extension methods, and the
''' errors for read-only and mismatched members. Member builds the VT list from the given NetTypes,
''' calls Validate and asserts the lookup was not late-bound. Run calls the member, asserts that no
''' error box came back, and returns the result box, with the ByRef bits passed out through byrefs.
''' </summary>
Public Class MemberTests
    Private Shared Function Member(ByVal h As Host, ByVal type As INetType, ByVal name As String, ByVal kind As Short, ParamArray argtypes() As INetType) As INetMember
        ' With no argument types UBound is -1, so vts is an empty array and the loop does not run.
        Dim vts(UBound(argtypes)) As Integer
        For i As Integer = 0 To UBound(argtypes)
            vts(i) = argtypes(i).VT
        Next
        Dim late As Boolean
        Dim m As INetMember = type.Validate(h.Context, name, kind, argtypes, vts, Nothing, late)
        Assert.False(late)
        Return m
    End Function

    Private Shared Function Run(ByVal m As INetMember, ByVal target As INetBox, ByVal kind As Short, ByRef byrefs As Integer, ParamArray args() As INetBox) As INetBox
        Dim nullable As Boolean, ex As INetBox = Nothing
        Dim r As INetBox = m.InvokeMember(target, kind, args, byrefs, nullable, ex)
        Assert.Null(ex)
        Return r
    End Function

    <Fact>
    Public Sub EarlyBoundMembersValidateAndInvoke()
        Dim h As New Host()
        Dim it = h.Resolve("System.Int32")
        Dim b As Integer, d As Short, vt As Integer
        ' An empty name with kind 32 and no target reaches the constructor that takes a String,
        ' and IsMethod is False for it.
        Dim ctor = Member(h, h.Resolve("System.Text.StringBuilder"), "", 32, h.Resolve("System.String"))
        Assert.False(ctor.IsMethod)
        ' The result box holds the new StringBuilder, whose text is the "ab" passed in.
        Assert.Equal("ab", Run(ctor, Nothing, 32, b, h.Box("ab")).GetValue().ToString())

        Dim st = CallTests.WithSample(h)
        Dim s = h.Box(New CallSample())
        Dim add = Member(h, st, "Add", 0, it)
        Assert.True(add.IsMethod)
        Assert.Equal("Add", add.Name)
        Assert.Equal("System.Int32", add.ResultNetType(False, d, vt).Name)
        Assert.Equal("System.Int32", add.ParamterNetType(1).Name)
        Assert.Equal(11, Run(add, s, 0, b, h.Box(1)).GetValue())
        Assert.Equal(6, Run(Member(h, st, "Sum", 0, it, it, it), s, 0, b, h.Box(1), h.Box(2), h.Box(3)).GetValue())
        Dim args() As INetBox = {h.Box(4)}
        Dim nullable As Boolean, ex As INetBox = Nothing
        ' InvokeMember is called directly so that the args array can be checked after the call.
        Member(h, st, "Twice", 0, it).InvokeMember(s, 0, args, b, nullable, ex)
        ' byrefs comes back as 1, with bit 0 set for the first argument, and that argument's box
        ' changes from 4 to 8.
        Assert.Equal(1, b)
        Assert.Equal(8, args(0).GetValue())

        ' Kind 2 sets Count to 6, and the next line reads it back with kind 1.
        Run(Member(h, st, "Count", 2), s, 2, b, h.Box(6))
        Assert.Equal(6, Run(Member(h, st, "Count", 1), s, 1, b).GetValue())
        Assert.Equal(7, Run(Member(h, st, "Field", 1), s, 1, b).GetValue())
        ' Bits(1) reads the structure field, then its default property: the box keeps the sample.
        Assert.Equal(False, Run(Member(h, st, "Bits", 1, it), s, 1, b, h.Box(1)).GetValue())
        ' After the read, the target box still holds a CallSample.
        Assert.IsType(Of CallSample)(s.GetValue())
        ' Asking for the result type with True on a property that has no setter throws, and this
        ' test checks the message.
        Dim e = Assert.ThrowsAny(Of Exception)(Sub() Member(h, st, "Fixed", 1).ResultNetType(True, d, vt))
        Assert.Equal("Property is read only.", e.Message)
        ' Add resolves with one Int32, so three Int32 arguments fail inside Validate itself,
        ' before any call.
        e = Assert.ThrowsAny(Of Exception)(Sub() Member(h, st, "Add", 0, it, it, it))
        Assert.Equal("Wrong number of parameters or a parameter type mismatch.", e.Message)
    End Sub

    ''' <summary>
    ''' A ByRef result reaches an argument passed as a Nothing box; an extension method found
    ''' through the context's import takes the box as its first argument.
    ''' </summary>
    <Fact>
    Public Sub ByRefIntoNothingBoxAndExtension()
        Dim h As New Host()
        Dim it = h.Resolve("System.Int32")
        Dim b As Integer, nullable As Boolean, ex As INetBox = Nothing
        ' The second argument goes in as Nothing, so TryParse's ByRef result has no box to write
        ' into.
        Dim args() As INetBox = {h.Box("42"), Nothing}
        Member(h, it, "TryParse", 32, h.Resolve("System.String"), it).InvokeMember(Nothing, 32, args, b, nullable, ex)
        ' byrefs is 2: bit 1 marks the second argument as written back, and args(1) now holds a
        ' box with 42.
        Assert.Equal(2, b)
        Assert.Equal(42, args(1).GetValue())

        CallTests.WithLinq(h)
        Dim late As Boolean
        ' With Nothing argument types, Count on Int32() still resolves through the LINQ import
        ' added just before.
        Dim count = it.CreateArrayType(1).Validate(h.Context, "Count", 0, Nothing, Nothing, Nothing, late)
        Assert.Equal(3, Run(count, h.Box(New Integer() {1, 2, 3}), 0, b).GetValue())
        ' &H6000 asks for an extension that requires a parameter past its receiver.
        Assert.Equal("Sum", it.CreateArrayType(1).Validate(h.Context, "Sum", &H6000, Nothing, Nothing, Nothing, late).Name)
    End Sub

    ''' <summary>
    ''' A user extension with a ByRef parameter is found late- and early-bound; its ByRef argument's
    ''' box gets the new value.
    ''' </summary>
    <Fact>
    Public Sub ExtensionWithByRefParameter()
        Dim h As New Host()
        CallTests.WithSample(h)
        ' Importing the tests' own namespace makes its extension CountSeps visible on String.
        h.Context.AddImport("FendaLin.Basic.Tests")
        Dim st = h.Resolve("System.String"), it = h.Resolve("System.Int32")
        Dim args() As INetBox = {h.Box(","), h.Box(0)}
        ' Late-bound, the call answers "abc" for "a,b,c" and writes 2, the number of commas, into
        ' the second argument's box.
        Assert.Equal("abc", h.Invoke(st, h.Box("a,b,c"), "CountSeps", 0, args).GetValue())
        Assert.Equal(2, args(1).GetValue())
        Dim b As Integer
        args = {h.Box(";"), h.Box(0)}
        ' Early-bound, the receiver "a;b" is the target and args holds only the two parameters
        ' after it.
        Assert.Equal("ab", Run(Member(h, st, "CountSeps", 0, st, it), h.Box("a;b"), 0, b, args).GetValue())
        ' byrefs is 2, bit 1 of args, and the box now holds 1 for the single semicolon.
        Assert.Equal(2, b)
        Assert.Equal(1, args(1).GetValue())
    End Sub

    <Fact>
    Public Sub ParameterNetTypePastTheLastParameter()
        Dim h As New Host()
        Dim st = CallTests.WithSample(h), it = h.Resolve("System.Int32")
        ' Add has one parameter, so index 2 answers Nothing.
        Assert.Null(Member(h, st, "Add", 0, it).ParamterNetType(2))
        ' For Sum, an index past its fixed parameters answers the Int32() array type.
        Assert.Equal(it.CreateArrayType(1).Name, Member(h, st, "Sum", 0, it).ParamterNetType(3).Name)
    End Sub

    <Fact>
    Public Sub SetOfMissingMemberWithoutNetTypes()
        Dim h As New Host()
        Dim late As Boolean = True
        ' late goes in as True and must come back False when a set (kind 2) finds no member and no
        ' argument types are given.
        Assert.Null(CallTests.WithSample(h).Validate(h.Context, "NoSuchMember", 2, Nothing, Nothing, Nothing, late))
        Assert.False(late)
    End Sub
End Class
