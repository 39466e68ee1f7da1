' SKELETON: to be written (issue 8)
Namespace _Fusion
    Friend Class AssemblyCacheEnum
        Public Sub New(filter As String)
        End Sub
        Public Function GetNextAssembly() As String
            Return Nothing
        End Function
    End Class
End Namespace
