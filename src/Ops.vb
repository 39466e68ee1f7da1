''' <summary>
''' Wraps Visual Basic operators and runtime functions as Object-typed functions, so late binding
''' picks the operation from the run-time operand types. The NullableNothing_ instance marks a
''' missing nullable value: Not_ passes it through unchanged and TypeName_ names it as Nothing.
''' SetOp_ turns a numeric kind into a compound assignment on a ByRef variable, and Is_ and IsNot_
''' treat empty arrays as Nothing.
''' </summary>
Friend Module Util
    ''' <summary>
    ''' Only this one instance is ever used, and the checks compare by identity with Is, so a
    ''' separately created NullableNothing would not be recognized.
    ''' </summary>
    Private NullableNothing_ As New NullableNothing

    ''' <summary>
    ''' Late binding picks the overload from the argument at run time; Abs_(-3) calls the Integer
    ''' overload and returns 3.
    ''' </summary>
    Public Function Abs_(ByVal obj)
        Return System.Math.Abs(obj)
    End Function

    Public Function Asc_(ByVal obj)
        Return Microsoft.VisualBasic.Asc(obj)
    End Function

    Public Function AscW_(ByVal obj)
        Return Microsoft.VisualBasic.AscW(obj)
    End Function

    Public Function Atan_(ByVal obj)
        Return System.Math.Atan(obj)
    End Function

    Public Function Chr_(ByVal obj)
        Return Microsoft.VisualBasic.Chr(obj)
    End Function

    Public Function ChrW_(ByVal obj)
        Return Microsoft.VisualBasic.ChrW(obj)
    End Function

    Public Function Cos_(ByVal obj)
        Return System.Math.Cos(obj)
    End Function

    Public Function Exp_(ByVal obj)
        Return System.Math.Exp(obj)
    End Function

    Public Function LCase_(ByVal obj)
        Return Microsoft.VisualBasic.LCase(obj)
    End Function

    Public Function Log_(ByVal obj)
        Return System.Math.Log(obj)
    End Function

    Public Function LTrim_(ByVal obj)
        Return Microsoft.VisualBasic.LTrim(obj)
    End Function

    Public Function Neg_(ByVal obj)
        Return -obj
    End Function

    ''' <summary>
    ''' The marker comes back unchanged and never reaches late-bound Not, which has no operator
    ''' defined for this class.
    ''' </summary>
    Public Function Not_(ByVal obj)
        If obj Is NullableNothing_ Then Return NullableNothing_
        Return Not obj
    End Function

    Public Function Pos_(ByVal obj)
        Return +obj
    End Function

    Public Function RTrim_(ByVal obj)
        Return Microsoft.VisualBasic.RTrim(obj)
    End Function

    ''' <summary>
    ''' Uses late-bound comparisons with zero: -2.5 gives -1, Nothing compares as 0 and gives 0, and
    ''' NaN fails both tests and gives 0.
    ''' </summary>
    Public Function Sgn_(ByVal obj) As Integer
        If obj < 0 Then Return -1
        If obj > 0 Then Return 1
        Return 0
    End Function

    Public Function Sin_(ByVal obj)
        Return System.Math.Sin(obj)
    End Function

    Public Function Space_(ByVal obj)
        Return Microsoft.VisualBasic.Space(obj)
    End Function

    Public Function Sqrt_(ByVal obj)
        Return System.Math.Sqrt(obj)
    End Function

    Public Function StrReverse_(ByVal obj)
        Return Microsoft.VisualBasic.StrReverse(obj)
    End Function

    Public Function SystemTypeName_(ByVal obj)
        Return Microsoft.VisualBasic.SystemTypeName(obj)
    End Function

    Public Function Tan_(ByVal obj)
        Return System.Math.Tan(obj)
    End Function

    Public Function Trim_(ByVal obj)
        Return Microsoft.VisualBasic.Trim(obj)
    End Function

    Public Function TypeName_(ByVal obj)
        ' The marker is reported as TypeName(Nothing), i.e. "Nothing", rather than its class name.
        If obj Is NullableNothing Then
            Return Microsoft.VisualBasic.TypeName(Nothing)
        End If
        Return Microsoft.VisualBasic.TypeName(obj)
    End Function

    Public Function UCase_(ByVal obj)
        Return Microsoft.VisualBasic.UCase(obj)
    End Function

    Public Function VBTypeName_(ByVal obj)
        Return Microsoft.VisualBasic.VBTypeName(obj)
    End Function


    ''' <summary>
    ''' Binary wrappers follow late-bound rules: Div_(7, 2) = 3.5, IDv_(7, 2) = 3, Mod_(7, 2) = 1,
    ''' Add_("1", 2) = 3 as a Double, while Cat_("1", 2) = "12".
    ''' </summary>
    Public Function Pow_(ByVal obj1, ByVal obj2)
        Return obj1 ^ obj2
    End Function

    Public Function Mul_(ByVal obj1, ByVal obj2)
        Return obj1 * obj2
    End Function

    Public Function Div_(ByVal obj1, ByVal obj2)
        Return obj1 / obj2
    End Function

    Public Function IDv_(ByVal obj1, ByVal obj2)
        Return obj1 \ obj2
    End Function

    Public Function Mod_(ByVal obj1, ByVal obj2)
        Return obj1 Mod obj2
    End Function

    Public Function Add_(ByVal obj1, ByVal obj2)
        Return obj1 + obj2
    End Function

    Public Function Sub_(ByVal obj1, ByVal obj2)
        Return obj1 - obj2
    End Function

    Public Function Shl_(ByVal obj1, ByVal obj2)
        ' The shift count is masked by the operand width, so an Integer 1 shifted by 33 gives 2.
        Return obj1 << obj2
    End Function

    Public Function Shr_(ByVal obj1, ByVal obj2)
        Return obj1 >> obj2
    End Function

    Public Function LT_(ByVal obj1, ByVal obj2) As Boolean
        Return obj1 < obj2
    End Function

    Public Function LE_(ByVal obj1, ByVal obj2) As Boolean
        Return obj1 <= obj2
    End Function

    Public Function GT_(ByVal obj1, ByVal obj2) As Boolean
        Return obj1 > obj2
    End Function

    Public Function GE_(ByVal obj1, ByVal obj2) As Boolean
        Return obj1 >= obj2
    End Function

    Public Function EQ_(ByVal obj1, ByVal obj2) As Boolean
        Return obj1 = obj2
    End Function

    Public Function NE_(ByVal obj1, ByVal obj2) As Boolean
        Return obj1 <> obj2
    End Function

    Public Function And_(ByVal obj1, ByVal obj2)
        ' Bitwise on integers and logical on Booleans: And_(6, 3) = 2.
        Return obj1 And obj2
    End Function

    Public Function AndAlso_(ByVal obj1, ByVal obj2) As Boolean
        ' Both arguments are already evaluated by the caller; only the conversion short-circuits,
        ' so AndAlso_(False, "abc") returns False without converting "abc". OrElse_ likewise skips
        ' obj2 when obj1 is True.
        Return CBool(obj1) AndAlso CBool(obj2)
    End Function

    Public Function Or_(ByVal obj1, ByVal obj2)
        Return obj1 Or obj2
    End Function

    Public Function OrElse_(ByVal obj1, ByVal obj2) As Boolean
        Return CBool(obj1) OrElse CBool(obj2)
    End Function

    Public Function Xor_(ByVal obj1, ByVal obj2)
        Return obj1 Xor obj2
    End Function

    Public Function Cat_(ByVal obj1, ByVal obj2)
        Return obj1 & obj2
    End Function

    Public Function Is_(ByVal obj1, ByVal obj2) As Boolean
        ' An empty array counts as Nothing, so Is_ on an empty array and Nothing is True, as it is
        ' for two distinct empty arrays.
        If TypeOf obj1 Is Array AndAlso obj1.Length = 0 Then obj1 = Nothing
        If TypeOf obj2 Is Array AndAlso obj2.Length = 0 Then obj2 = Nothing
        Return obj1 Is obj2
    End Function

    Public Function IsNot_(ByVal obj1, ByVal obj2) As Boolean
        If TypeOf obj1 Is Array AndAlso obj1.Length = 0 Then obj1 = Nothing
        If TypeOf obj2 Is Array AndAlso obj2.Length = 0 Then obj2 = Nothing
        Return obj1 IsNot obj2
    End Function

    Public Function Like_(ByVal obj1, ByVal obj2) As Boolean
        Return obj1 Like obj2
    End Function

    ''' <summary>
    ''' Kinds 3 to 11 apply the matching compound operator to the caller's variable, 12 and 13 throw
    ''' NotImplementedException, 14 sets it to Nothing, and any other kind, 0 to 2 included, leaves
    ''' it unchanged. Example: kind 3 with obj1 = 2 and obj2 = 5 leaves obj1 = 7.
    ''' </summary>
    Public Sub SetOp_(ByVal kind As Integer, ByRef obj1 As Object, ByVal obj2 As Object)
        Select Case kind
            Case 3 : obj1 += obj2
            Case 4 : obj1 -= obj2
            Case 5 : obj1 *= obj2
            Case 6 : obj1 /= obj2
            Case 7 : obj1 \= obj2
            Case 8 : obj1 ^= obj2
            Case 9 : obj1 <<= obj2
            Case 10 : obj1 >>= obj2
            Case 11 : obj1 &= obj2
            Case 12 : Throw New NotImplementedException()
            Case 13 : Throw New NotImplementedException()
            Case 14 : obj1 = Nothing
        End Select
    End Sub

    Friend ReadOnly Property NullableNothing() As NullableNothing
        Get
            Return NullableNothing_
        End Get
    End Property
End Module

''' <summary>
''' Has no members; only the identity of the shared instance carries meaning.
''' </summary>
Friend Class NullableNothing
End Class
