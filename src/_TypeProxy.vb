''' <summary>
''' The base of the classes that stand for script types inside .NET types: _TypeProxyN stands
''' for the script type at index N of a typemap, and a typemap has at most eight entries.
''' </summary>
Public Class _TypeProxy
    Private Shared proxytypes_ As Type() = {GetType(_TypeProxy0), GetType(_TypeProxy1), GetType(_TypeProxy2), GetType(_TypeProxy3), GetType(_TypeProxy4), GetType(_TypeProxy5), GetType(_TypeProxy6), GetType(_TypeProxy7)}

    Public Shared Function GetProxyType(ByVal index As Integer) As Type
        Return proxytypes_(index)
    End Function

    ''' <summary>
    ''' The class for index, which then advances; Object once all eight are used.
    ''' </summary>
    Public Shared Function GetNextProxyType(ByRef index As Integer) As Type
        If index >= proxytypes_.Length Then Return GetType(Object)
        index += 1
        Return proxytypes_(index - 1)
    End Function
End Class

Public Class _TypeProxy0
    Inherits _TypeProxy
End Class

Public Class _TypeProxy1
    Inherits _TypeProxy
End Class

Public Class _TypeProxy2
    Inherits _TypeProxy
End Class

Public Class _TypeProxy3
    Inherits _TypeProxy
End Class

Public Class _TypeProxy4
    Inherits _TypeProxy
End Class

Public Class _TypeProxy5
    Inherits _TypeProxy
End Class

Public Class _TypeProxy6
    Inherits _TypeProxy
End Class

Public Class _TypeProxy7
    Inherits _TypeProxy
End Class
