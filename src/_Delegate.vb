''' <summary>
''' Stands for a script procedure while overloads are chosen: an argument of this type matches
''' any delegate parameter. Nothing is ever made of it.
''' </summary>
Public NotInheritable Class _Delegate
    Private Sub New()
    End Sub
End Class
