''' <summary>
''' What a script's Debug stands for, in place of System.Diagnostics.Debug.
''' </summary>
Public Class _Debug

	''' <summary>
	''' Writes the items, separated by spaces, as one line to Trace.
	''' </summary>
	Public Shared Sub Print(ParamArray Items() As Object)
		System.Diagnostics.Trace.WriteLine(String.Join(" ", Array.ConvertAll(Items, Function(item) Convert.ToString(item))))
	End Sub

End Class ' _Debug
