' Builds a compiled library's file name from its build inputs. The constructor stores every input
' once and hashes some of them into a fixed digest. DllName then joins the library name, that
' digest, the compile id and flag letters. LibName, CompileId and CodeId do not enter the hash, so
' changing only those keeps the same digest.
#If AUTHOR_NET Or AUTHOR_DOT_NET Then
<System.Runtime.InteropServices.Guid("964A8603-7799-46c2-A03E-61DC8249DA8F")> _
Public Class NetDllName
		Implements INetDllName

	Private Function getMd5Hash(ByVal input As String) As String
		' Create a new instance of the MD5CryptoServiceProvider object.
		Using md5Hash As System.Security.Cryptography.MD5 = System.Security.Cryptography.MD5.Create()
			' Convert the input string to a byte array and compute the hash.
			Dim data As Byte() = md5Hash.ComputeHash(System.Text.Encoding.Default.GetBytes(input))

			' Create a new Stringbuilder to collect the bytes
			' and create a string.
			Dim sBuilder As New System.Text.StringBuilder()

			' Loop through each byte of the hashed data 
			' and format each one as a hexadecimal string.
			Dim i As Integer
			' Each byte becomes two lowercase hex digits, so the result is always 32 characters.
			For i = 0 To data.Length - 1
				sBuilder.Append(data(i).ToString("x2"))
			Next i

			' Return the hexadecimal string.
			Return sBuilder.ToString()
		End Using
	End Function

	Private projectpath_ As String
	Private compileid_ As String
	Private libname_ As String
	Private wwversion_ As String
	Private entrypoint_ As String
	Private debug_ As Boolean
	Private codeid_ As Integer
	Private references_ As String
	Private hash_ As String
	Friend Sub New(ByVal ProjectPath As String, ByVal CompileId As String, _
							ByVal LibName As String, ByVal References As String, _
							ByVal WWVersion As String, ByVal EntryPoint As String, _
							ByVal debug As Boolean, ByVal codeid As Integer)
		projectpath_ = ProjectPath
		compileid_ = CompileId
		libname_ = LibName
		references_ = References
		wwversion_ = WWVersion
		entrypoint_ = EntryPoint
		debug_ = debug
		codeid_ = codeid

		' The CrLf keeps the path apart from the references. Debug enters as "True" or "False".
		hash_ = getMd5Hash(projectpath_ & ControlChars.CrLf & references_ & wwversion_ & entrypoint_ & CType(debug_, String) & "40")
	End Sub

	Public ReadOnly Property DllName() As String Implements INetDllName.DllName
		Get
			Dim suffix As String = Nothing
			' Only an entry point of exactly "." drops the "X" letter.
			If entrypoint_ <> "." Then
				suffix = "X"
			End If
			If debug_ Then
				suffix = suffix & "D"
			End If
			' Without flags, suffix stays Nothing, which the concatenation below treats as empty
			' text.
			If suffix IsNot Nothing Then
				suffix = "-" & suffix
			End If
			' For example, LibName "Lib", CompileId "7", entry point "Main" and debug on give
			' "Lib-<hash>-7-XD"; entry point "." with debug off gives "Lib-<hash>-7".
			DllName = libname_ + "-" + hash_ + "-" + CompileId + suffix
		End Get
	End Property

	Public ReadOnly Property ProjectPath() As String Implements INetDllName.ProjectPath
		Get
			Return projectpath_
		End Get
	End Property

	Public ReadOnly Property CompileId() As String Implements INetDllName.CompileId
		Get
			Return compileid_
		End Get
	End Property

	Public ReadOnly Property LibName() As String Implements INetDllName.LibName
		Get
			Return libname_
		End Get
	End Property

	Public ReadOnly Property References() As String Implements INetDllName.References
		Get
			Return references_
		End Get
	End Property

	Public ReadOnly Property WWVersion() As String Implements INetDllName.WWVersion
		Get
			Return wwversion_
		End Get
	End Property

	Public ReadOnly Property EntryPoint() As String Implements INetDllName.EntryPoint
		Get
			Return entrypoint_
		End Get
	End Property

	Public ReadOnly Property Debug() As Boolean Implements INetDllName.Debug
		Get
			Return debug_
		End Get
	End Property

	Public ReadOnly Property CodeId() As Integer Implements INetDllName.CodeId
		Get
			Return codeid_
		End Get
	End Property

End Class
#End If
