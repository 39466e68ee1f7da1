' SKELETON: to be written (issue 5)
Friend Class _ImplementsProxy
    Public Shared Function CreateProxy(factoryimpl As NetFactoryImpl, pmod As IntPtr, type As Type, vt As Integer) As Object
        Throw New NotImplementedException()
    End Function
End Class
