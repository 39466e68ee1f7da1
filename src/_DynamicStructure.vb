' Exposes a set of named values as a dynamic object whose member accesses and single-key indexes
' read and write one case-insensitive dictionary. Create pairs space-separated names with wrapped
' argument values by position. WrapObject turns any string-keyed dictionary into a nested
' instance, and that constructor wraps each value again, so nested dictionaries nest too. Unknown
' or empty names read as Nothing rather than failing, and every get and set reports success.
Imports System.Dynamic

''' <summary>
''' Maps object properties to a dictionary
''' </summary>
Friend Class _DynamicStructure : Inherits DynamicObject

	Private dict_ As Dictionary(Of String, Object)

	Public Shared Function Create _
					(factoryimpl As NetFactoryImpl, names As String, Args As Object()) As Object

		Dim values() As Object = _DynamicArray.WrapArray(Args)

		Return New _DynamicStructure(names, values)
	End Function

	Private Sub New(names As String, Values As Object())
		dict_ = New Dictionary(Of String, Object) _
						(StringComparer.OrdinalIgnoreCase)
		' Each name takes the value at the same position, so Values needs at least as many entries
		' as there are names. A repeated name keeps the later value.
		Dim a() As String = names.Split(New [Char]() {" "c})

		For i As Integer = 0 To UBound(a)
			dict_(a(i)) = Values(i)
		Next
	End Sub

	Private Sub New(dict As IDictionary(Of String, Object))
		dict_ = New Dictionary(Of String, Object) _
						(StringComparer.OrdinalIgnoreCase)
		For Each kvp As KeyValuePair(Of String, Object) In dict
			dict_(kvp.Key) = WrapObject(kvp.Value)
		Next
	End Sub

	Friend Shared Function WrapObject(value As Object) As Object
		Dim dict As IDictionary(Of String, Object) =
				TryCast(value, IDictionary(Of String, Object))

		If dict IsNot Nothing Then
			Return New _DynamicStructure(dict)
		End If

		Dim arr() As Object = TryCast(value, Object())

		If arr IsNot Nothing Then
			Return value
		End If

		Return value
	End Function ' WrapObject

	Public Overrides Function GetDynamicMemberNames() As IEnumerable(Of String)
		Return dict_.Keys
	End Function

	Private Function GetName(indexes As Object()) As String
		' Any index count other than exactly one gives Nothing, which GetValue reads as Nothing
		' and SetValue ignores.
		If indexes.Length = 1 Then Return CStr(indexes(0))
		Return Nothing
	End Function

	Private Function GetValue(name As String) As Object
		Dim value As Object = Nothing
		If Not String.IsNullOrEmpty(name) Then dict_.TryGetValue(name, value)
		Return value
	End Function

	Private Sub SetValue(name As String, value As Object)
		If Not String.IsNullOrEmpty(name) Then dict_(name) = value
	End Sub

	Public Overrides Function TryGetIndex _
					(binder As GetIndexBinder, indexes() As Object,
					 ByRef result As Object) As Boolean
		result = GetValue(GetName(indexes))
		Return True
	End Function

	Public Overrides Function TryGetMember _
					(binder As GetMemberBinder, ByRef result As Object) As Boolean
		result = GetValue(binder.Name)
		Return True
	End Function

	Public Overrides Function TrySetIndex _
					(binder As SetIndexBinder, indexes() As Object,
					 value As Object) As Boolean
		SetValue(GetName(indexes), value)
		Return True
	End Function

	Public Overrides Function TrySetMember _
					(binder As SetMemberBinder, value As Object) As Boolean
		SetValue(binder.Name, value)
		Return True
	End Function

	Public Overrides Function ToString() As String
		Dim s As New System.Text.StringBuilder()
		s.Append("{")

		For Each key As String In dict_.Keys
			' A length above 1 means a pair already follows the opening brace, so separators fall
			' only between pairs, as in {a=1, b=null}.
			If s.Length > 1 Then s.Append(", ")

			s.Append(key)
			s.Append("=")

			Dim value As Object = dict_(key)

			s.Append(If(value Is Nothing, "null", value.ToString()))
		Next

		s.Append("}")

		Return s.ToString()
	End Function

End Class ' _DynamicStructure
