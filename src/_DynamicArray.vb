' SKELETON: to be written (issue 6)
Friend Class _DynamicArray : Inherits System.Dynamic.DynamicObject
    Public Shared Function Create(factoryimpl As NetFactoryImpl, Values As Object()) As Object
        Throw New NotImplementedException()
    End Function
    Public Shared Function WrapArray(Args As Object()) As Object()
        Return Args
    End Function
End Class
