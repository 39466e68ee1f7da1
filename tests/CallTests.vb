''' <summary>
''' A .NET class for the script to call: fields (one a structure with a default property),
''' properties, an optional parameter, a ByRef, a ParamArray and a delegate parameter.
''' </summary>
Public Class CallSample
    Public Field As Integer = 7
    Public Bits As Specialized.BitVector32
    Public Property Count As Integer = 1

    Public ReadOnly Property Fixed As Integer
        Get
            Return 5
        End Get
    End Property

    Public Function Add(ByVal a As Integer, Optional ByVal b As Integer = 10) As Integer
        Return a + b
    End Function

    Public Sub Twice(ByRef a As Integer)
        a *= 2
    End Sub

    Public Function Opt(ByVal a As String) As String
        Return "s:" & a
    End Function

    Public Function Opt(ByVal a As Integer, Optional ByVal b As Integer = 5) As String
        Return "o:" & a & "," & b
    End Function

    Public Function Sum(ByVal ParamArray xs() As Integer) As Integer
        Dim s As Integer
        For Each x As Integer In xs
            s += x
        Next
        Return s
    End Function

    Public Function Pick(ByVal ParamArray xs() As Object) As String
        Return "params"
    End Function

    Public Function Pick(ByVal a As Integer, ByVal p As Predicate(Of Integer)) As String
        Return "predicate:" & p(a)
    End Function
End Class

''' <summary>
''' A user extension module with a ByRef parameter: n gets the number of seps in s.
''' </summary>
Public Module Ext
    <System.Runtime.CompilerServices.Extension>
    Public Function CountSeps(ByVal s As String, ByVal sep As String, ByRef n As Integer) As String
        n = s.Length - s.Replace(sep, "").Length
        Return s.Replace(sep, "")
    End Function
End Module

Public Class CallTests
    Friend Shared Function WithSample(ByVal h As Host) As INetType
        h.Context.AddAssembly(0, 1, h.Factory.LoadAssembly(GetType(CallSample).Assembly.FullName))
        Return h.Resolve("FendaLin.Basic.Tests.CallSample")
    End Function

    Friend Shared Sub WithLinq(ByVal h As Host)
        h.Context.AddAssembly(0, 0, h.Factory.LoadAssembly(GetType(Enumerable).Assembly.FullName))
        h.Context.AddImport("System.Linq")
    End Sub

    <Fact>
    Public Sub LateBoundCallsReachEveryKindOfMember()
        Dim h As New Host()
        Dim sbt = h.Resolve("System.Text.StringBuilder")
        Dim sb = h.Invoke(sbt, Nothing, "", 32, h.Box("ab"))
        h.Invoke(sbt, sb, "Append", 0, h.Box("cd"))
        h.Invoke(sbt, sb, "Length", 2, h.Box(3))
        Assert.Equal("abc", sb.GetValue().ToString())
        Assert.Equal(3, h.Invoke(sbt, sb, "Length", 1).GetValue())
        Assert.Equal("b"c, h.Invoke(sbt, sb, "Chars", 1, h.Box(1)).GetValue())
        Assert.Equal("c"c, h.Invoke(sbt, sb, "", 1, h.Box(2)).GetValue())

        Dim mt = h.Resolve("System.Math")
        Assert.Equal(3, h.Invoke(mt, Nothing, "Max", 32, h.Box(2), h.Box(3)).GetValue())
        Assert.Equal(3.5, h.Invoke(mt, Nothing, "Max", 32, h.Box(2), h.Box(3.5)).GetValue())
        Assert.Equal("", h.Invoke(h.Resolve("System.String"), Nothing, "Empty", 33).GetValue())

        Dim at = h.Resolve("System.Int32").CreateArrayType(1)
        Dim arr = h.Box(New Integer() {1, 2, 3})
        h.Invoke(at, arr, "", 2, h.Box(1), h.Box(9))
        Assert.Equal(9, h.Invoke(at, arr, "", 1, h.Box(1)).GetValue())

        Dim st = WithSample(h)
        Dim s = h.Invoke(st, Nothing, "", 32)
        h.Invoke(st, s, "Count", 3, h.Box(4))
        Assert.Equal(5, h.Invoke(st, s, "Count", 1).GetValue())
        Assert.Equal(7, h.Invoke(st, s, "Field", 1).GetValue())

        ' A missing member comes back in Ex; a second call with the Hint of the first goes straight
        ' to the level that bound.
        Dim hint As Integer, ex As INetBox = Nothing
        Assert.Null(sbt.InvokeMember(sb, h.Context, "NoSuch", 0, {}, Nothing, hint, ex))
        Assert.IsType(Of MissingMethodException)(ex.GetValue())
        ex = Nothing
        sbt.InvokeMember(sb, h.Context, "Append", 0, {h.Box("x")}, Nothing, hint, ex)
        Assert.Equal(1, hint)
        sbt.InvokeMember(sb, h.Context, "Append", 0, {h.Box("y")}, Nothing, hint, ex)
        Assert.Null(ex)
        Assert.Equal("abcxy", sb.GetValue().ToString())
    End Sub

    ''' <summary>
    ''' A candidate that needs a conversion binds with its trailing optional parameter left out;
    ''' an argument that fits no candidate comes back as MissingMethodException in Ex.
    ''' </summary>
    <Fact>
    Public Sub LateBoundConversionLeavesOutOptionalParameters()
        Dim h As New Host()
        Dim st = WithSample(h)
        Dim s = h.Invoke(st, Nothing, "", 32)
        Assert.Equal("o:3,5", h.Invoke(st, s, "Opt", 0, h.Box(3.0)).GetValue())
        Dim hint As Integer, ex As INetBox = Nothing
        Assert.Null(st.InvokeMember(s, h.Context, "Opt", 0, {h.Box(New Version(1, 2))}, Nothing, hint, ex))
        Assert.IsType(Of MissingMethodException)(ex.GetValue())
        Assert.Equal("bc", h.Invoke(h.Resolve("System.String"), h.Box("abcdef"), "Substring", 0, h.Box(1.0), h.Box(2.0)).GetValue())
        ' A Nothing argument fits a reference parameter once the other one is converted.
        Assert.Equal("abc", h.Invoke(h.Resolve("System.Text.StringBuilder"), h.Box(New Text.StringBuilder("abc")), "Insert", 0, h.Box(1.0), h.Box(Nothing)).GetValue().ToString())
    End Sub

    ''' <summary>
    ''' An extension method needs the import read back from the context's ImportDefs; a dynamic
    ''' object goes through CallByName.
    ''' </summary>
    <Fact>
    Public Sub ExtensionMethodsAndDynamicObjects()
        Dim h As New Host()
        WithLinq(h)
        Dim at = h.Resolve("System.Int32").CreateArrayType(1)
        Dim hint As Integer, ex As INetBox = Nothing
        Dim args() As INetBox = {}
        Assert.Equal(3, at.InvokeMember(h.Box(New Integer() {1, 2, 3}), h.Context, "Count", 0, args, Nothing, hint, ex).GetValue())
        Assert.Equal(Integer.MaxValue, hint)
        Assert.Equal(1, at.InvokeMember(h.Box(New Integer() {4}), h.Context, "Count", 0, args, Nothing, hint, ex).GetValue())
        Assert.Null(ex)

        Dim et = h.Resolve("System.Dynamic.ExpandoObject")
        Dim e = h.Invoke(et, Nothing, "", 32)
        h.Invoke(et, e, "X", 2 Or 256, h.Box(5))
        Assert.Equal(5, h.Invoke(et, e, "X", 1 Or 256).GetValue())
    End Sub

    ''' <summary>
    ''' Each result lands in the box it belongs to: a ByRef result in a Nothing box, a compound
    ''' assignment in the indexed element and not in its operand, a field set in a structure's box.
    ''' </summary>
    <Fact>
    Public Sub ResultsLandInTheRightBoxes()
        Dim h As New Host()
        Dim hint As Integer, ex As INetBox = Nothing
        Dim args() As INetBox = {h.Box("42"), Nothing}
        Assert.Equal(True, h.Resolve("System.Int32").InvokeMember(Nothing, h.Context, "TryParse", 32, args, Nothing, hint, ex).GetValue())
        Assert.Equal(42, args(1).GetValue())

        Dim list = h.Box(New List(Of Integer) From {4, 5})
        Dim operand = h.Box(10)
        h.Invoke(h.Resolve("System.Collections.Generic.List`1[System.Int32]"), list, "Item", 3, operand, h.Box(1))
        Assert.Equal({4, 15}, DirectCast(list.GetValue(), List(Of Integer)))
        Assert.Equal(10, operand.GetValue())

        Dim ft = h.Resolve("System.Runtime.InteropServices.ComTypes.FILETIME")
        Dim f = h.Box(New System.Runtime.InteropServices.ComTypes.FILETIME())
        h.Invoke(ft, f, "dwLowDateTime", 2, h.Box(6))
        Assert.Equal(6, h.Invoke(ft, f, "dwLowDateTime", 1).GetValue())
    End Sub
End Class
