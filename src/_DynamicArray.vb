Imports System.Dynamic

''' <summary>
''' Maps indexes to an array of values
''' </summary>
Friend Class _DynamicArray : Inherits DynamicObject

	Private values_ As Object()

	Public Shared Function Create _
					(factoryimpl As NetFactoryImpl, Values As Object()) As Object

		Return New _DynamicArray(WrapArray(Values))
	End Function

	Private Sub New(Values As Object())
		values_ = Values
	End Sub

	''' <summary>
	''' Each element as _DynamicStructure.WrapObject leaves it; Nothing for Nothing.
	''' </summary>
	Public Shared Function WrapArray(Args As Object()) As Object()
		If Args Is Nothing Then Return Nothing

		Dim values(UBound(Args)) As Object

		For i As Integer = 0 To UBound(Args)
			values(i) = _DynamicStructure.WrapObject(Args(i))
		Next

		Return values
	End Function

	Public ReadOnly Property Length As Integer
		Get
			Return values_.Length
		End Get
	End Property

	Public Overrides Function TryGetIndex _
					(binder As GetIndexBinder, indexes() As Object,
					 ByRef result As Object) As Boolean
		result = values_(CInt(indexes(0)))
		Return True
	End Function

	Public Overrides Function TrySetIndex _
					(binder As SetIndexBinder, indexes() As Object,
					 value As Object) As Boolean
		values_(CInt(indexes(0))) = value
		Return True
	End Function

	Public Overrides Function ToString() As String
		Dim s As New System.Text.StringBuilder()
		s.Append("{")

		For i As Integer = 0 To UBound(values_)
			' Separators go before every entry but the first, giving e.g. {1, null}.
			If i > 0 Then s.Append(", ")

			Dim value As Object = values_(i)

			s.Append(If(value Is Nothing, "null", value.ToString()))
		Next

		s.Append("}")

		Return s.ToString()
	End Function

End Class ' _DynamicArray
