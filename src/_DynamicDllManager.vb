' Builds and caches assemblies on disk in a per-user directory, then runs code inside them through
' reflection. COMInteropPath converts a COM type library into an interop DLL named from the
' library's attributes. Compile turns VB source files plus a templated auxiliary source into a
' DLL, and returns a formatted error message or Nothing. Both methods, and DllExists, hold a
' machine-wide named mutex, so concurrent processes do not build the same file twice. The compiled
' auxiliary module exposes entry points that CallDll invokes by name, and TranslateException uses
' them to map exception stack frames back to project file names and lines.
Imports System.CodeDom.Compiler
Imports System.IO
Imports System.Reflection
Imports System.Reflection.Emit
Imports System.Runtime.InteropServices
Imports System.Runtime.InteropServices.ComTypes
Imports System.Threading

Friend Module _DynamicDllManager

  ''' <summary>
  ''' Named system-wide, so every process using this module contends on the same lock; it is created
  ''' unowned.
  ''' </summary>
  Private mutex_ As New Mutex(False, "FendaLin.Basic.DynamicDllManager.Lock")
  Private dlldir_ As String
  ''' <summary>
  ''' Starts at the Date default, so the first Compile in a process always runs a cleanup pass;
  ''' after that, at most one pass runs per seven days per process.
  ''' </summary>
  Private lastcleanup_ As Date

  'Note: COMInteropPath, Compile and DllExists
  '      serialize access across multiple instances using the global mutex

  Friend Function COMInteropPath(typelib As ITypeLib, name As String) As String

    'build name based on typelib
    Dim typeLibAttrPtr As IntPtr = IntPtr.Zero
    ' GetLibAttr allocates the attribute block, which is released with ReleaseTLibAttr only after
    ' the struct has been copied out.
    typelib.GetLibAttr(typeLibAttrPtr)
    Dim typelibattr As System.Runtime.InteropServices.ComTypes.TYPELIBATTR =
     DirectCast(Marshal.PtrToStructure(typeLibAttrPtr, GetType(System.Runtime.InteropServices.ComTypes.TYPELIBATTR)), System.Runtime.InteropServices.ComTypes.TYPELIBATTR)
    ' Example: name "X", lcid 0 and version 1.2 give X_<guid without
    ' dashes>_0_1_2_TypeLib_Interop40.dll, so different versions or locales of one library get
    ' separate files.
    Dim dll As String =
     name & "_" & Replace(typelibattr.guid.ToString, "-", "") & "_" &
     Hex(typelibattr.lcid) & "_" & Hex(typelibattr.wMajorVerNum) & "_" &
     Hex(typelibattr.wMinorVerNum) & "_TypeLib_Interop"
    dll = dll & "40"
    dll = dll & ".dll"
    typelib.ReleaseTLibAttr(typeLibAttrPtr)

    Dim path As String = GetDllDir() & dll

    ' The existence check and the conversion happen under the same lock, so two processes cannot
    ' both convert to the same path.
    Using New DllManagerLock(mutex_)
      ' DllExistsImpl also refreshes the access time, which keeps an interop DLL in use from being
      ' deleted by DllCleanup.
      If Not DllExistsImpl(path) Then
        Dim converter As New TypeLibConverter()
        Dim typelibAsm As AssemblyBuilder =
        converter.ConvertTypeLibToAssembly(
         typelib, path, 0, New _ConvertSink(),
         Nothing, Nothing, False)
        typelibAsm.Save(dll)
      End If
    End Using

    ' The path points at the cached DLL whether it was just built or was already present.
    Return path

  End Function

  Friend Function Compile(DllName As INetDllName, Sources() As String,
   FileNames() As String) As String

    Dim message As String = Nothing

    Using New DllManagerLock(mutex_)
      If Not DllExists(DllName) Then

        ' Cleanup runs only when a new DLL is about to be built, and only while the lock is held.
        DllCleanup()

        Dim provider As CodeDomProvider = CodeDomProvider.CreateProvider("VisualBasic")

        Dim cp As New CompilerParameters
        cp.Evidence = AppDomain.CurrentDomain.Evidence
        cp.GenerateExecutable = False
        cp.OutputAssembly = GetDllPath(DllName)
        cp.GenerateInMemory = False
        cp.TreatWarningsAsErrors = False
        ' A debug build keeps symbols, which later lets StackTrace in CallMain report file and
        ' line information.
        Dim options As String =
         If(DllName.Debug, "/optimize- /debug+", "/optimize+ /debug-")
        cp.CompilerOptions = options &
         " /optionexplicit+ /optionstrict-" &
         " /rootnamespace:" & DllName.LibName

        ' Adds a reference to the assembly that defines the Err object, the Visual Basic runtime
        ' library.
        cp.ReferencedAssemblies.Add(Err.GetType().Assembly.CodeBase)

        Dim symbols As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Dim auxsource As String = ReadFendaLinBasicAuxSource(DllName)
        ' The auxiliary source holds sections delimited by [Imports], [Extensions] and
        ' [FileNameLookup] marker lines; each section is used as a per-item pattern and is later
        ' replaced wholesale.
        Dim auximports As String = GetTemplate(auxsource, "Imports")
        Dim auxextensions As String = GetTemplate(auxsource, "Extensions")
        Dim auxfnlookup As String = GetTemplate(auxsource, "FileNameLookup")
        Dim extensions As String = ""
        Dim filenamelookup As String = ""
        Dim imports_ As String = ""

        ' Each References line has one of three forms: a bare line, copied as an import; "path|x",
        ' which adds an assembly reference; or "a|name|type", which declares a symbol.
        Dim rr() As String = Split(DllName.References, vbCrLf)
        For Each r As String In rr
          If Not String.IsNullOrEmpty(r) Then
            Dim t() As String = Split(r, "|")
            If UBound(t) = 0 Then
              imports_ &= r & vbCrLf
            ElseIf UBound(t) = 1 Then
              cp.ReferencedAssemblies.Add(t(0))
              ' Example: "C:\libs\Foo.dll|{}F" references Foo.dll and adds "Imports F = Foo",
              ' because the last four characters of the file name are stripped.
              If Left(t(1), 2) = "{}" Then
                Dim path() As String = Split(t(0), "\")
                Dim file_ As String = path(UBound(path))
                file_ = Left(file_, Len(file_) - 4)
                auximports &= "Imports " & Mid(t(1), 3) &
                 " = " & file_ & vbCrLf
              End If
            ElseIf UBound(t) = 2 Then
              Dim name As String = t(1)
              ' Duplicate symbol names are compared case-insensitively and ignored, so the first
              ' type given wins.
              If Not symbols.ContainsKey(name) Then
                ' Only the first space-separated word of the type is kept; an empty type becomes
                ' Object.
                Dim type() As String = Split(t(2), " ", 2)
                Dim etype As String = type(0)
                If String.IsNullOrEmpty(etype) Then etype = "Object"
                symbols.Add(name, etype)
                extensions &= ReplaceSymbols(auxextensions, name, etype)
              End If
            End If
          End If
        Next

        ' Adds a slot for the auxiliary source; ReDim Preserve allocates a new array, so the
        ' caller's array is not changed.
        ReDim Preserve Sources(UBound(Sources) + 1)

        Dim aux_code As String = auximports & imports_
        ' Counts the line breaks in the injected block; every user source gets this many lines
        ' prepended, so error line numbers are shifted back by the same amount.
        Dim inject_lines As Integer = UBound(Split(aux_code, vbCrLf))

        ' The loop also visits the still-empty auxiliary slot, which gets nothing inserted and is
        ' overwritten below; file names are mapped only for indexes that have one.
        For index As Integer = 0 To UBound(Sources)
          InsertText(Sources(index), aux_code)   'for correct error message line
          If index <= UBound(FileNames) Then
            filenamelookup &= ReplaceFileNameLookup(auxfnlookup, index, FileNames(index))
          End If
        Next

        ' [InjectCount] gives the compiled code the line offset, which TranslateException
        ' subtracts at run time.
        auxsource = Replace(auxsource, "[InjectCount]", CStr(inject_lines))
        auxsource = ReplaceTemplate(auxsource, "Imports", auximports)
        auxsource = ReplaceTemplate(auxsource, "Extensions", extensions)
        auxsource = ReplaceTemplate(auxsource, "FileNameLookup", filenamelookup)
        Sources(UBound(Sources)) = auxsource

        Dim cr As CompilerResults = provider.CompileAssemblyFromSource(cp, Sources)
        'Speed: Inject should be faster than CompileAssemblyFromFile

        Dim err_ As CompilerError = Nothing
        ' Only the first error that is not a warning is reported, so warnings alone count as
        ' success.
        If cr.Errors.Count > 0 Then
          For Each cr_ As CompilerError In cr.Errors
            If Not cr_.IsWarning Then
              err_ = cr_
              Exit For
            End If
          Next
        End If

        If Not err_ Is Nothing Then
          Dim file_ As String = Nothing
          Dim ln As Integer = 0
          ' The error's file name is parsed for a number between its last two dots, which is taken
          ' as the source index.
          Dim ind As Integer = TranslateFileNameToIndex(err_.FileName)
          If ind >= 0 AndAlso ind < UBound(Sources) Then
            file_ = FileNames(ind)
            If err_.Line > inject_lines Then
              ln = err_.Line - inject_lines
            End If
          End If
          message = ":VB.NET:" & DllName.ProjectPath & ">" &
           file_ & "#" & ln & ", Col=" & err_.Column &
           ", Num=" & err_.ErrorNumber & ", Msg=" & err_.ErrorText
        End If

      End If
    End Using

    Return message

  End Function

  Private Sub DllCleanup()

    'delete dlls not accessed for 1 week

    Dim lastchk As Date = DateAdd(DateInterval.Day, -7, Now)
    ' lastcleanup_ is module state, so this check limits cleanup to once per seven days within one
    ' process.
    If lastcleanup_ <= lastchk Then
      lastcleanup_ = Now
      Dim files() As String = Directory.GetFiles(GetDllDir, "*.dll")
      For Each file_ As String In files
        Try
          ' A file that cannot be read or deleted throws, and the exception is swallowed so that
          ' the file is skipped.
          If File.GetLastAccessTime(file_) < lastchk Then Kill(file_)
        Catch ex As Exception
        End Try
      Next
    End If

  End Sub

  Friend Function DllExists(DllName As INetDllName) As Boolean

    If DllName Is Nothing Then Return False
    Dim exists_ As Boolean = False

    Using New DllManagerLock(mutex_)
      exists_ = DllExistsImpl(GetDllPath(DllName))
    End Using

    Return exists_

  End Function

  ''' <summary>
  ''' Callers must hold the mutex; a True result also marks the file as recently used.
  ''' </summary>
  Private Function DllExistsImpl(path As String) As Boolean

    Dim dllexists As Boolean = False

    If File.Exists(path) Then
      Try
        'update file timestamp for dll cleanup
        dllexists = True
        ' If setting the time fails, dllexists is already True, so the file is still reported as
        ' present.
        File.SetLastAccessTime(path, Now)
      Catch ex As Exception
      End Try
    End If

    Return dllexists

  End Function

  Friend Function GetDllDir() As String

    ' Computed once per process; the result ends with a backslash, so file names are appended
    ' directly.
    If dlldir_ Is Nothing Then

      Dim dir As String = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)

      If String.IsNullOrEmpty(dir) Then
        'fall back to the data directory of the application domain
        dir = CType(AppDomain.CurrentDomain.GetData("DataDirectory"), String)
      End If

      dlldir_ = dir & "\FendaLin Basic\DynamicDll\"

      ' A creation failure is swallowed, so later writes into this directory are where the error
      ' surfaces.
      If Not Directory.Exists(dlldir_) Then
        Try
          Directory.CreateDirectory(dlldir_)
        Catch ex As Exception 'read-only directory? (after install)
        End Try
      End If

    End If

    Return dlldir_

  End Function

  Friend Function GetDllPath(DllName As INetDllName) As String
    Return GetDllDir() & DllName.DllName & ".dll"
  End Function

  Friend Function TranslateException(DllName As INetDllName, sf As StackFrame,
   excep As Exception) As String

    ' Frames are translated only when they come from a DLL compiled by this module for the given
    ' CodeId.
    If sf.GetMethod() Is Nothing Then Return Nothing 'a runtime wrapper frame has no method
    Dim assemb As Reflection.Assembly = sf.GetMethod().Module.Assembly
    ' The text before the first hyphen of the full name is used as the namespace to probe; any
    ' failure in the lookup or the call is caught below, and the frame is treated as foreign.
    Dim name() As String = Split(assemb.FullName, "-", 2)
    Try
      If Not CBool(CallDll(name(0), assemb, "__zIsMyCodeUnit", New Object() {DllName.CodeId})) Then
        Return Nothing 'not in FendaLinBasicSrc code
      End If
    Catch
      Return Nothing 'not in FendaLinBasic code
    End Try

    ' A value of -1 means the frame's file name has no numeric index, for example when no file
    ' information was captured.
    Dim namecheck As Integer = TranslateFileNameToIndex(sf.GetFileName)
    If namecheck <> -1 Then 'filename exists
      Dim projectfn As String = Nothing
      Dim projectfi As String = Nothing
      Dim line As Integer = sf.GetFileLineNumber
      Try 'net file may be different (extended file name lookup table)
        ' If any lookup throws, projectfi stays Nothing and the frame is not translated.
        line -= CInt(CallDll(DllName, assemb, "__zGetInjectCount", Nothing))
        ' Index -1 yields the text printed before ">", and the frame's index yields the text after
        ' it, mirroring the Compile error format.
        projectfn = CStr(CallDll(DllName, assemb, "__zGetFileName", New Object() {-1}))
        projectfi = CStr(CallDll(DllName, assemb, "__zGetFileName", New Object() {namecheck}))
      Catch
      End Try
      If Not String.IsNullOrEmpty(projectfi) Then
        Return "(" & Marshal.GetHRForException(excep) & ") " & excep.Message &
         vbCrLf & "[" & projectfn & ">" & projectfi & "#" & line & "] ???"
      End If
    End If

    Return Nothing

  End Function

  ''' <summary>
  ''' The method lookup matches only public static methods, ignoring case; a missing type or method
  ''' throws, and an exception in the target comes back wrapped by Invoke, so callers catch around
  ''' this.
  ''' </summary>
  Friend Function CallDll(LibName As String, assemb As Reflection.Assembly,
   name As String, args() As Object) As Object

    'call FendaLinBasicAux function
    Const flags As BindingFlags =
 BindingFlags.InvokeMethod Or BindingFlags.IgnoreCase Or
 BindingFlags.Public Or BindingFlags.Static
    ' Example: LibName "Foo" looks up "Foo.__zFendaLinBasicAux".
    Return assemb.GetType(LibName & ".__zFendaLinBasicAux").GetMethod(name, flags).Invoke(Nothing, args)

  End Function

  Friend Function CallDll(DllName As INetDllName, assemb As Reflection.Assembly,
   name As String, args() As Object) As Object
    Return CallDll(DllName.LibName, assemb, name, args)
  End Function

  Friend Function CallMain(DllName As INetDllName,
   assemb As Reflection.Assembly) As String

    Try
      CallDll(DllName, assemb, "__zCallMain", New Object() {DllName.CodeId})
    Catch ex As Exception
      ' Invoke reports the target's exception as an inner exception, so the unwrapped one carries
      ' the user code's stack.
      ex = ex.InnerException
      ' File and line information is collected only for debug builds.
      Dim stacktrace As New StackTrace(ex, DllName.Debug)
      ' The first translatable frame wins; otherwise only the HRESULT and the message are
      ' returned.
      For Each sf As StackFrame In stacktrace.GetFrames()
        Dim s2 As String = TranslateException(DllName, sf, ex)
        If Not s2 Is Nothing Then
          Return s2
        End If
      Next
      Return "(" & Marshal.GetHRForException(ex) & ") " & ex.Message
    End Try

    Return Nothing

  End Function

  Friend Sub InitializeDll(DllName As INetDllName, assemb As Reflection.Assembly,
   callbackimpl As ComCallbackImpl)
    CallDll(DllName, assemb, "__zInitialize", New Object() {DllName.CodeId, callbackimpl})
  End Sub

  Friend Sub TerminateDll(DllName As INetDllName, assemb As Reflection.Assembly)
    CallDll(DllName, assemb, "__zTerminate", New Object() {DllName.CodeId})
  End Sub

  ''
  '' helpers
  ''

  Private Function GetTemplate(s As String, tag As String) As String
    ' Example: "a[X]" & vbCrLf & "b[X]" & vbCrLf & "c" with tag X returns "b", the text between
    ' the first two markers.
    Return Split(s, "[" & tag & "]" & vbCrLf, 3)(1)
  End Function

  Private Function ReplaceTemplate(s As String, tag As String, value As String) As String
    ' Replacing the middle part and joining with no separator drops both marker lines and keeps
    ' the text before and after them.
    Dim t() As String = Split(s, "[" & tag & "]" & vbCrLf, 3)
    t(1) = value
    Return Join(t, "")
  End Function

  ''' <summary>
  ''' Inserts text in front of the first line that is not blank, a comment, Option or REM; for
  ''' example, in "Option Strict On" followed by "Imports X", the block lands before "Imports X".
  ''' </summary>
  Private Sub InsertText(ByRef s As String, ByRef text As String)
    'insert opening code for correct error message line

    Dim f() As String = Split(s, vbCrLf)
    Dim j As Integer = 0

    For Each line_ As String In f
      j += 1
      ' Uppercased and tab-normalized, so the first word compares case-insensitively.
      Dim l() As String = Split(Trim(Replace(UCase(line_), vbTab, " ")), " ", 2)
      If Len(l(0)) > 0 AndAlso Left(l(0), 1) <> "'" Then
        Select Case l(0)
          Case "OPTION", "REM"
          Case Else 'just insert below last option or rem
            f(j - 1) = text & f(j - 1)
            s = Join(f, vbCrLf)
            Return
        End Select
      End If
    Next

  End Sub

  Private Function ReadFendaLinBasicAuxSource(DllName As INetDllName) As String

    Dim entry As String = DllName.EntryPoint
    ' A leading dot is dropped; an empty entry point becomes code that throws, so running a
    ' non-executable project fails at run time.
    If Left(entry, 1) = "." Then entry = Mid(entry, 2)
    If entry = "" Then entry = "Throw New Exception(""Not an executable project"")"

    Dim s As Stream
    s = System.Reflection.Assembly.GetExecutingAssembly().
     GetManifestResourceStream("FendaLin.Basic.__zFendaLinBasicAux.txt")
    Using s
      Dim r As StreamReader = New StreamReader(s)
      Dim e As String = r.ReadToEnd
      ' Fills the placeholders in the embedded resource with project-specific values before the
      ' sections are extracted.
      e = Replace(e, "[Project]", DllName.LibName)
      e = Replace(e, "[CompileId]", DllName.CompileId)
      e = Replace(e, "[ProjectPath]", DllName.ProjectPath)
      e = Replace(e, "[MacroDir]", Path.GetDirectoryName(DllName.ProjectPath))
      e = Replace(e, "[EntryPoint]", entry)
      Return e
    End Using

  End Function

  Private Function ReplaceFileNameLookup(s As String, Index As Integer, FileName As String) As String
    Return Replace(Replace(s, "[Index]", CStr(Index)), "[FileName]", FileName)
  End Function

  Private Function ReplaceSymbols(s As String, Name As String, Type As String) As String

    Dim mod_ As String = Nothing
    ' A "!" prefix marks a WithEvents declaration; otherwise [WithEvents] is replaced by Nothing,
    ' which removes it.
    If Left(Type, 1) = "!" Then
      mod_ = "WithEvents"
      Type = Mid(Type, 2)
    End If

    Return Replace(Replace(Replace(s,
     "[Name]", Name),
     "[WithEvents]", mod_),
     "[Type]", Type)

  End Function

  ''' <summary>
  ''' Example: "abc.2.vb" has its last dot at 6 and the previous one at 4, so Mid returns "2"; fewer
  ''' than two dots or a non-numeric segment returns -1.
  ''' </summary>
  Private Function TranslateFileNameToIndex(FileName As String) As Integer

    Dim i As Integer = InStrRev(FileName, ".")
    If i > 0 Then
      Dim j As Integer = InStrRev(FileName, ".", i - 1)
      If j > 0 Then
        Try
          Return CInt(Mid(FileName, j + 1, i - j - 1))
        Catch
        End Try
      End If
    End If

    Return -1

  End Function

  ''
  '' DllManagerLock
  ''

  Public Class DllManagerLock
    Implements IDisposable

    Public Sub New(mutex As Mutex)
      ' Waits with no timeout; mutex_ stays Nothing if the wait returns False, so Dispose only
      ' releases a mutex this instance acquired.
      If mutex.WaitOne(-1, False) Then
        mutex_ = mutex
      End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
      If Not (mutex_ Is Nothing) Then
        mutex_.ReleaseMutex()
      End If
    End Sub

    ''' <summary>
    ''' Shadows the module-level mutex_ inside this class.
    ''' </summary>
    Private mutex_ As Mutex

  End Class

End Module
