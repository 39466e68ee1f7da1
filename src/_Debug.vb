' SKELETON: to be written (issue 6)
Public Class _Debug
End Class
