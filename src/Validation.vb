''' <summary>
''' Holds a member implementation together with a late-bound flag.
''' </summary>
Public Class Validation
    Public memberimpl As NetMemberImpl
    Public latebound As Boolean
End Class
