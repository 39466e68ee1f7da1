' Checks NetUtil.GAC, which lists the runtime's assembly cache as CRLF-ended lines each starting
' with "#" and a full display name: an empty filter gives more than 50 of them, and a name filter
' keeps only that assembly's line.
Imports System.Text.RegularExpressions

Public Class GacTests
    <Fact>
    Public Sub GacListsTheRuntimesCacheByFilter()
        Dim util As New NetUtil()
        Dim forms As String = "#" & GetType(System.Windows.Forms.Form).Assembly.FullName & vbCrLf
        Dim all As String = util.GAC("")
        Assert.True(Regex.Matches(all, "^#[^,\r\n]+, Version=[\d.]+, Culture=[^,]+, PublicKeyToken=[0-9a-f]{16}\r\n", RegexOptions.Multiline).Count > 50)
        Assert.Contains(forms, all)
        ' A name, in any case and with any of its parts, keeps only that assembly's entries.
        Assert.Equal(forms, util.GAC("system.windows.forms"))
        Assert.Equal(forms, util.GAC("System.Windows.Forms, Version=4.0.0.0, Culture=neutral"))
        ' A version that isn't installed, or an unknown name, gives an empty string rather than an
        ' error.
        Assert.Equal("", util.GAC("System.Windows.Forms, Version=1.2.3.4"))
        Assert.Equal("", util.GAC("No.Such.Assembly"))
    End Sub
End Class
