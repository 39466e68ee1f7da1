Imports System.IO

Namespace _Fusion
    ''' <summary>
    ''' Lists the running runtime's global assembly cache, one display name per call. On Mono the
    ''' cache is the gac folder beside the framework folder (".../lib/mono/4.5/mscorlib.dll" gives
    ''' ".../lib/mono/gac"), laid out as gac/name/version_culture_token/. Where there is no such
    ''' folder the list is empty.
    ''' </summary>
    Friend Class AssemblyCacheEnum

        Private names_ As IEnumerator(Of String)

        ''' <summary>
        ''' Nothing lists all. Otherwise the filter's first part must equal an entry's name and each
        ''' further part one of the entry's parts, ignoring case. Example: "System.Windows.Forms,
        ''' Version=4.0.0.0" keeps only that version of that assembly.
        ''' </summary>
        Public Sub New(filter As String)
            names_ = Enumerate(filter).GetEnumerator()
        End Sub

        ''' <summary>
        ''' Example: "System.Windows.Forms, Version=4.0.0.0, Culture=neutral,
        ''' PublicKeyToken=b77a5c561934e089"; Nothing after the last entry.
        ''' </summary>
        Public Function GetNextAssembly() As String
            If names_.MoveNext() Then Return names_.Current
            Return Nothing
        End Function

        Private Shared Iterator Function Enumerate(filter As String) As IEnumerable(Of String)
            Dim gac As String = Path.Combine(Path.GetDirectoryName(Path.GetDirectoryName(GetType(Object).Assembly.Location)), "gac")
            If Not Directory.Exists(gac) Then Return

            For Each namedir As String In Directory.GetDirectories(gac)
                For Each versiondir As String In Directory.GetDirectories(namedir)
                    ' "4.0.0.0__b77a5c561934e089": version, culture (empty for neutral), token.
                    Dim parts() As String = Path.GetFileName(versiondir).Split("_"c)
                    Dim name As String = Path.GetFileName(namedir) & ", Version=" & parts(0) & _
                        ", Culture=" & If(parts(1) = "", "neutral", parts(1)) & ", PublicKeyToken=" & parts(2)
                    If filter Is Nothing OrElse Matches(name, filter) Then Yield name
                Next
            Next
        End Function

        Private Shared Function Matches(name As String, filter As String) As Boolean
            Dim have() As String = Array.ConvertAll(name.Split(","c), Function(s) s.Trim())
            Dim want() As String = Array.ConvertAll(filter.Split(","c), Function(s) s.Trim())
            If Not String.Equals(have(0), want(0), StringComparison.OrdinalIgnoreCase) Then Return False
            For i As Integer = 1 To UBound(want)
                Dim part As String = want(i)
                If Not Array.Exists(have, Function(s) String.Equals(s, part, StringComparison.OrdinalIgnoreCase)) Then Return False
            Next
            Return True
        End Function

    End Class
End Namespace
