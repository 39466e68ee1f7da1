' Keeps a set of namespace imports and alias imports, and shortens fully qualified names with
' them. Text arrives one entry per CrLf line through the constructor or Add, and each entry is
' filed as an alias if it has "=" and no "[", or as a plain import otherwise. UseAlias first tries
' to strip the longest matching import prefix, then falls back to a reverse alias table. That
' table is built lazily and cached in revaliases_, so every change to aliases_ must reset it to
' Nothing.
#If AUTHOR_NET Or AUTHOR_DOT_NET Then

Public Class ImportDefs
	Private imps_ As List(Of String)
	Private aliases_ As List(Of String)
	''' <summary>
	''' Maps an alias target to its alias name, compared case-insensitively; Nothing means it must
	''' be rebuilt on the next UseAlias.
	''' </summary>
	Private revaliases_ As Generic.Dictionary(Of String, String)
	Public Sub New(Optional ByVal [Imports] As String = "", Optional ByVal AddDefault As Boolean = False)
		imps_ = New List(Of String)
		aliases_ = New List(Of String)
		AddMultiple([Imports])
		If AddDefault Then
			Me.AddDefault()
		End If
	End Sub

	Private Sub AddMultiple(ByVal [Imports] As String)
		If Not String.IsNullOrEmpty([Imports]) Then
			' An empty line splits to an empty entry, which Add ignores.
			Dim imports_ As String() = Split([Imports], vbCrLf)
			If imports_.Length > 0 Then
				For Each imp As String In imports_
					Add(imp)
				Next
			End If
		End If
	End Sub

	Public ReadOnly Property Aliases() As List(Of String)
		Get
			Return aliases_
		End Get
	End Property

	Public ReadOnly Property Imps() As List(Of String)
		Get
			Return imps_
		End Get
	End Property

	Public Sub Add(ByVal import As String)
		If Not String.IsNullOrEmpty(import) Then
			If IsAnAlias(import) Then
				' Aliases are kept even when duplicated; only the first one per target reaches the
				' reverse table.
				aliases_.Add(import)
				revaliases_ = Nothing
			Else
				' Plain imports are deduplicated case-insensitively, so "system" is not added
				' after "System".
				If Not Imps.Exists(Function(value As String) As Boolean
															Return (String.Compare(value, import, True) = 0)
														End Function) Then
					imps_.Add(import)
				End If
			End If
		End If
	End Sub

	Public Sub Add(ByVal importdefs As ImportDefs)
		AddMultiple(importdefs.AsString())
		revaliases_ = Nothing
	End Sub

	Public Sub AddDefault()
		' The empty entry bypasses the duplicate check, and UseAlias and AsString both skip it.
		imps_.Add("")
	End Sub

	Public Sub Clear()
		imps_.Clear()
		aliases_.Clear()
		revaliases_ = Nothing
	End Sub

	Public Function UseAlias(ByVal name As String) As String
		If String.IsNullOrEmpty(name) Then
			UseAlias = name
			Exit Function
		End If

		Dim shortest As String = name
		For Each import As String In imps_
			If Not String.IsNullOrEmpty(import) Then
				' The import and a "." must start the name, so "System.Text" matches
				' "System.Text.Encoding" (giving "Encoding") but not "System.TextX.Encoding". The
				' shortest suffix across all imports wins.
				If String.Compare(Left(name, import.Length + 1), import & ".", True) = 0 Then
					Dim suffix As String = Mid(name, import.Length + 2)
					If Not String.IsNullOrEmpty(suffix) Then
						If suffix.Length < shortest.Length Then
							shortest = suffix
						End If
					End If
				End If
			End If
		Next
		' For example, with imports "System" and "System.Text", "System.Text.Encoding" yields
		' "Encoding" and returns before aliases are consulted.
		If shortest.Length < name.Length Then
			UseAlias = shortest
			Exit Function
		End If

		If revaliases_ Is Nothing Then
			revaliases_ = New Generic.Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
			For Each import As String In aliases_
				Dim items As String() = Split(import, "=")
				' IsAnAlias guaranteed an "=", so items has at least two parts; the text after the
				' first "=" is the key.
				If UBound(items) >= 1 And Not revaliases_.ContainsKey(items(1)) Then
					revaliases_.Add(items(1), items(0))
				End If
			Next
		End If

		Dim prefix As String = name
		Dim lenprefix As Integer = Len(name) + 1
		' Tries the whole name first, then ever shorter dotted prefixes. For example, with alias
		' "Foo=A.B", "A.B.C" fails, then lenprefix becomes 4 and "A.B" matches, giving "Foo" &
		' ".C". The loop ends once InStrRev finds no more dots.
		Do
			prefix = Left(prefix, lenprefix - 1)
			Dim aliasprefix As String = Nothing
			If revaliases_.TryGetValue(prefix, aliasprefix) Then
				name = aliasprefix & Mid(name, lenprefix)
				Exit Do
			End If
			lenprefix = InStrRev(prefix, ".", lenprefix - 1)
		Loop While lenprefix <> 0
		Return name
	End Function

	Public Overrides Function ToString() As String
		Return AsString("Imports ")
	End Function

	Private Function AsString(Optional ByVal prefix As String = Nothing) As String
		Dim sb As New System.Text.StringBuilder()
		' Imports are written before aliases, one per CrLf-terminated line, with the optional
		' prefix in front of each.
		For Each [imports] As List(Of String) In {imps_, aliases_}
			For Each imp As String In [imports]
				If Not String.IsNullOrEmpty(imp) Then
					sb.Append(prefix & imp & vbCrLf)
				End If
			Next
		Next
		Return sb.ToString()
	End Function

	Private Shared Function IsAnAlias(ByVal import As String) As Boolean
		Return InStr(import, "=") <> 0 AndAlso InStr(import, "[") = 0
	End Function

End Class
#End If
