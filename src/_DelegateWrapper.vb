' SKELETON: to be written (issue 5)
Friend Class _DelegateWrapper
    Public Sub New(factoryimpl As NetFactoryImpl, dt As _DelegateTarget, target As Object)
    End Sub
    Public Function GetDelegate() As [Delegate]
        Throw New NotImplementedException()
    End Function
    Public Function InvokeImpl(Args As Object()) As Object
        Throw New NotImplementedException()
    End Function
End Class
