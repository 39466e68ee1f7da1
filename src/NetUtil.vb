' Serves as a COM-visible INetUtil entry point that builds a NetFactory with its own app domain,
' tracks domains by name and resolves assemblies across them. AttachCallback with a callback
' creates the factory, stores its domain in domaindict_ with a use count of one and hooks
' ResolveAssembly to AssemblyResolve. DisconnectNetFactory releases one use and unloads the domain
' at zero, and AttachCallback with Nothing removes the hook. Box creation, formatting and
' compilation are forwarded to NetFactory, NetBox and _DynamicDllManager, while SetAssembly
' records assembly details in shared fields. NetUtil2 builds a box from a raw interface pointer,
' and ScriptableAttribute reports a fixed TypeId.
Imports System.Reflection
Imports System.Windows.Forms

<System.Runtime.InteropServices.Guid("E559FF68-EC2B-1110-B696-4B5042CA2AEA")> _
Public Class NetUtil
    Implements INetUtil

    ''' <summary>
    ''' Set by AttachCallback and cleared when it gets Nothing; CreateBox returns Nothing while this
    ''' is unset, and DefaultNetFactory and CreateNetFactory hand it out as is.
    ''' </summary>
    Private factory_ As NetFactory
    ''' <summary>
    ''' Pairs an app domain with its factory and counts its users, starting at one for the creating
    ''' call; DisconnectNetFactory unloads the domain once ReleaseFactory reports the count reached
    ''' zero.
    ''' </summary>
    Private Class Domain
        Public Sub New(ByVal appdomain As _AppDomain, ByVal factory As INetFactory)
            appdomain_ = appdomain
            factory_ = factory
            refcount_ = 1
        End Sub

        Public ReadOnly Property AppDomain() As _AppDomain
            Get
                Return appdomain_
            End Get
        End Property

        Public ReadOnly Property Factory() As INetFactory
            Get
                Return factory_
            End Get
        End Property

        Public Function AccessFactory() As INetFactory
            refcount_ += 1
            Return factory_
        End Function

        ''' <summary>
        ''' Example: created (1), one AccessFactory (2), then two releases return False and then
        ''' True.
        ''' </summary>
        Public Function ReleaseFactory() As Boolean
            refcount_ -= 1
            Return refcount_ = 0
        End Function

        Private appdomain_ As _AppDomain
        Private factory_ As INetFactory
        Private refcount_ As Integer
    End Class
    ''' <summary>
    ''' Keyed by app domain name: filled by AttachCallback, searched by ResolveAssembly and emptied
    ''' entry by entry in DisconnectNetFactory.
    ''' </summary>
    Private domaindict_ As New Dictionary(Of String, Domain)

    ''' <summary>
    ''' Builds an identifying name from FullName, adding the processor architecture when FullName
    ''' lacks it and, for assemblies outside the GAC, the file path. Example: Location
    ''' "C:\app\lib\x.dll" with appdir "C:\app\" drops the first 7 characters and appends ",
    ''' Path=&lt;APPDIR&gt;\lib\x.dll".
    ''' </summary>
    Friend Shared Function AdjustedAssemblyName(ByVal assemb As Assembly, ByVal appdir As String) As String
        Dim name As String = assemb.FullName
        ' InStr returns 0 when the text is absent, so an architecture is never appended twice.
        If InStr(name, ", processorArchitecture=") = 0 Then
            Dim arch As ProcessorArchitecture = assemb.GetName().ProcessorArchitecture
            If arch <> ProcessorArchitecture.None Then
                name = name & ", processorArchitecture=" & arch.ToString
            End If
        End If

        If assemb.GlobalAssemblyCache = False Then
            Dim path As String = assemb.Location
            ' The prefix test is case-sensitive, and an empty or Nothing appdir keeps the full
            ' path.
            If Not String.IsNullOrEmpty(appdir) AndAlso path.StartsWith(appdir, StringComparison.InvariantCulture) Then
                path = "<APPDIR>\" & Mid(path, appdir.Length + 1)
            End If
            name = name & ", Path=" & path
        End If

        Return name
    End Function

    ''' <summary>
    ''' Shared by every instance, so a value set through one NetUtil is seen by all.
    ''' </summary>
    Private Shared remassemb_ As Assembly
    Private Shared comutilname_ As String
    Private Shared applicationpath_ As String
    Private Shared netutilname_ As String
    Private Shared netutildata_ As Byte()

    ''' <summary>
    ''' Does nothing once remassemb_ is set. Accepts the details only when the name ends in one of
    ''' two PublicKeyToken strings; otherwise remassemb_ is cleared so a later call can try again. A
    ''' matching name passed in directly leaves remassemb_ unset, so later calls still run.
    ''' </summary>
    Public Sub SetAssembly(ByVal comutilname As String, ByVal comutilpath As String, ByVal netutilname As String, ByVal netutildata As System.Byte()) Implements INetUtil.SetAssembly
        If IsNothing(remassemb_) Then
            ' With no name but an existing path, the file is loaded just to read its FullName;
            ' load errors are swallowed and leave the name Nothing. File.Exists returns False for
            ' Nothing.
            If comutilname Is Nothing And comutilpath IsNot Nothing And System.IO.File.Exists(comutilpath) Then
                Try
                    remassemb_ = System.Reflection.Assembly.LoadFile(comutilpath)
                    comutilname = remassemb_.FullName
                Catch
                End Try
            End If

            Dim key As String
            If comutilname IsNot Nothing Then
                ' "PublicKeyToken=" plus 16 hex digits is 31 characters; Right returns the whole
                ' string when it is shorter.
                key = Right(comutilname, 31)
            Else
                key = ""
            End If
            If key = "PublicKeyToken=d84be97616944fa7" Or key = "PublicKeyToken=476bf82a11b35817" Then
                comutilname_ = comutilname
                applicationpath_ = comutilpath
                netutilname_ = netutilname
                netutildata_ = netutildata
                ' Without netutil data, the stored path becomes this assembly's own location.
                If netutildata_ Is Nothing Then applicationpath_ = System.Reflection.Assembly.GetExecutingAssembly.Location
            Else
                remassemb_ = Nothing
            End If
        End If
    End Sub

    ''' <summary>
    ''' Answers requests for this assembly's own full name directly, then returns the first dynamic
    ''' assembly found in a registered domain, and finally asks the default factory's domain.
    ''' </summary>
    Public Function ResolveAssembly(ByVal sender As Object, ByVal args As System.ResolveEventArgs) As Assembly Implements INetUtil.ResolveAssembly
        If args.Name = System.Reflection.Assembly.GetExecutingAssembly.FullName Then Return System.Reflection.Assembly.GetExecutingAssembly

        For Each entry As KeyValuePair(Of String, Domain) In domaindict_
            Dim ret As System.Reflection.Assembly = entry.Value.AppDomain.FindDynamicAssembly(args.Name)
            If Not IsNothing(ret) Then Return ret
        Next

        Return NetFactory.Impl(factory_).AppDomain.FindDynamicAssembly(args.Name)
    End Function

    Public ReadOnly Property Version() As String Implements INetUtil.Version
        Get
            Return Assembly.GetExecutingAssembly.GetName.Version.ToString()
        End Get
    End Property

    ''' <summary>
    ''' Fails on unparsable text. Examples: "10.40.1" and "10.41" pass; "10.40" fails because its
    ''' unset build sorts below 1.
    ''' </summary>
    Public Function CompatibilityCheck(ByVal FendaLinBasicVersion As String) As Boolean Implements INetUtil.CompatibilityCheck
        Dim v As System.Version = Nothing
        Return System.Version.TryParse(FendaLinBasicVersion, v) AndAlso v >= New System.Version(10, 40, 1)
    End Function

    ''' <summary>
    ''' Requires a prior call with a callback before one with Nothing, since the Nothing branch
    ''' dereferences factory_. Each callback call makes a fresh factory and domain and replaces
    ''' factory_.
    ''' </summary>
    Public Sub AttachCallback(ByVal Callback As ICOMCallback) Implements INetUtil.AttachCallback
        If Not Callback Is Nothing Then
            ' Unhooked first, so a second callback leaves the resolver hooked once.
            RemoveHandler AppDomain.CurrentDomain.AssemblyResolve, AddressOf ResolveAssembly
            AddHandler AppDomain.CurrentDomain.AssemblyResolve, AddressOf ResolveAssembly
            Dim factoryimpl As New NetFactoryImpl()
            factory_ = DirectCast(NetFactory.Wrap(factoryimpl), NetFactory)
            ' The new domain's name is the key; a domain with an existing name replaces the
            ' earlier entry.
            domaindict_(factoryimpl.CreateAppDomain(Nothing).Name) = New Domain(factoryimpl.AppDomain, factory_)
            factory_.AttachCallback(Callback)
        Else
            factory_.AttachCallback(Nothing)
            factory_ = Nothing
            RemoveHandler AppDomain.CurrentDomain.AssemblyResolve, AddressOf ResolveAssembly
        End If
    End Sub

    Public Function CreateBox() As INetBox Implements INetUtil.CreateBox
        If factory_ Is Nothing Then Return Nothing
        Return NetBox.Wrap(NetFactory.Impl(factory_).CreateBoxImpl())
    End Function

    Public Function DefaultNetFactory() As INetFactory Implements INetUtil.DefaultNetFactory
        Return factory_
    End Function

    ''' <summary>
    ''' The name is ignored; every call returns the same factory as DefaultNetFactory.
    ''' </summary>
    Public Function CreateNetFactory(ByVal name As String) As INetFactory Implements INetUtil.CreateNetFactory
        Return factory_
    End Function

    ''' <summary>
    ''' An unknown domain name throws KeyNotFoundException from the dictionary. At zero uses the
    ''' entry is removed first, queued window messages are processed, and unload errors are ignored.
    ''' </summary>
    Public Sub DisconnectNetFactory(ByVal NetFactory As INetFactory) Implements INetUtil.DisconnectNetFactory
        Dim appdomainname As String = NetFactory.AppDomainName
        Dim dom As Domain = domaindict_(appdomainname)
        If dom.ReleaseFactory Then
            domaindict_.Remove(appdomainname)
            Application.DoEvents()
            Try
                AppDomain.Unload(dom.AppDomain.AppDomain)
            Catch
            End Try
        End If
    End Sub

    ''' <summary>
    ''' VB string equality treats Nothing and "" alike, so both mean no filter, and an empty name
    ''' from the enumerator also ends the loop. Example: assemblies A and B give "#A" CRLF "#B"
    ''' CRLF; none gives "".
    ''' </summary>
    Public Function GAC(ByVal Filter As String) As String Implements INetUtil.GAC
        If Filter = "" Then Filter = Nothing

        Dim cache As New _Fusion.AssemblyCacheEnum(Filter)
        Dim sb As New Text.StringBuilder()
        While True
            Dim name As String = cache.GetNextAssembly()
            If name = Nothing Then Exit While
            sb.Append("#")
            sb.Append(name)
            sb.Append(vbCrLf)
        End While
        Return sb.ToString()
    End Function

    Public Function ReferenceMatch(ByVal AssemblyName1 As String, ByVal AssemblyName2 As String) As Boolean Implements INetUtil.ReferenceMatch
        ' AssemblyName throws on malformed display names, so bad input surfaces as an exception,
        ' not False.
        Dim _assembname As New AssemblyName(AssemblyName1)
        Dim _assembname2 As New AssemblyName(AssemblyName2)
        Return AssemblyName.ReferenceMatchesDefinition(_assembname, _assembname2)
    End Function

    ''' <summary>
    ''' True only when the first version is strictly higher: "2.0" over "1.5" is True, equal
    ''' versions False, and a versioned first name beats an unversioned second one.
    ''' </summary>
    Public Function ReferenceBetter(ByVal AssemblyName1 As String, ByVal AssemblyName2 As String) As Boolean Implements INetUtil.ReferenceBetter
        Dim _assembname As New AssemblyName(AssemblyName1)
        Dim _assembname2 As New AssemblyName(AssemblyName2)
        ' A name without a version is older than any versioned one.
        Return _assembname.Version IsNot Nothing AndAlso _assembname.Version.CompareTo(_assembname2.Version) > 0
    End Function

    Public Function CreateNetDllName(ByVal ProjectPath As String, ByVal CompileId As String, ByVal LibName As String, ByVal References As String, ByVal WWVersion As String, ByVal EntryPoint As String, ByVal Debug As Boolean, ByVal CodeId As Integer) As INetDllName Implements INetUtil.CreateNetDllName
        Return New NetDllName(ProjectPath, CompileId, LibName, References, WWVersion, EntryPoint, Debug, CodeId)
    End Function

    Public Function Compile(ByVal DllName As INetDllName, ByVal Sources() As String, ByVal FileNames() As String) As String Implements INetUtil.Compile
        Return _DynamicDllManager.Compile(DllName, Sources, FileNames)
    End Function

    Public Function CompiledDllExists(ByVal DllName As INetDllName) As Boolean Implements INetUtil.CompiledDllExists
        Return _DynamicDllManager.DllExists(DllName)
    End Function

    ''' <summary>
    ''' Always Nothing and False respectively, so no compiled DLL data passes through these two
    ''' calls.
    ''' </summary>
    Public Function CompiledDllRead(ByVal DllName As INetDllName) As String Implements INetUtil.CompiledDllRead
        Return Nothing
    End Function

    Public Function CompiledDllWrite(ByVal DllName As INetDllName, ByVal DllData As String) As Boolean Implements INetUtil.CompiledDllWrite
        Return False
    End Function

    Public Function BoxFormat(ByVal Box As INetBox, ByVal Style As String) As String Implements INetUtil.BoxFormat
        ' A box without an implementation formats Nothing with the given style.
        Dim boximpl As NetBoxImpl = NetBox.Impl(Box)
        If boximpl Is Nothing Then Return Format(Nothing, Style)
        Return boximpl.BoxImplFormat(Style)
    End Function

    ''' <summary>
    ''' Two collect-and-finalize rounds let objects freed by finalizers in the first round be
    ''' collected in the second; exceptions are swallowed.
    ''' </summary>
    Private Shared Sub ThreadProc()
        Try
            GC.Collect()
            GC.WaitForPendingFinalizers()
            GC.Collect()
            GC.WaitForPendingFinalizers()
        Catch ex As System.Exception
        End Try
    End Sub

    ''' <summary>
    ''' Runs the collection on a worker thread while this thread keeps processing its window
    ''' messages. After five seconds the worker is aborted and a TimeoutException is thrown.
    ''' </summary>
    Public Sub Cleanup() Implements INetUtil.Cleanup
        Dim timeout As Date
        Dim thread As System.Threading.Thread = New System.Threading.Thread(AddressOf ThreadProc)

        thread.Start()
        timeout = DateAdd(DateInterval.Second, 5.0, Now)
        Do While thread.IsAlive AndAlso Now < timeout
            Application.DoEvents()
        Loop
        If thread.IsAlive Then
            thread.Abort()
            Throw New TimeoutException
        End If
    End Sub

    Public ReadOnly Property NetVer() As Integer Implements INetUtil.NetVer
        Get
            Return 40
        End Get
    End Property
End Class

Public Class NetUtil2
    ''' <summary>
    ''' The pointer must be a live INetUtil whose AttachCallback got a callback; otherwise CreateBox
    ''' yields Nothing and SetValue fails.
    ''' </summary>
    Public Function CreateBox(ByVal pnetutil As IntPtr, ByVal value As Object) As INetBox
        Dim box As INetBox = DirectCast(System.Runtime.InteropServices.Marshal.GetObjectForIUnknown(pnetutil), INetUtil).CreateBox()
        box.SetValue(value)
        Return box
    End Function
End Class

''' <summary>
''' Every instance reports an equal TypeId, so all ScriptableAttribute instances count as the same
''' attribute kind.
''' </summary>
Public Class ScriptableAttribute
    Inherits Attribute
    Public Overrides ReadOnly Property TypeId() As Object
        Get
            Return New Guid("542F6A10-6097-445A-B09E-A248863C2873")
        End Get
    End Property
End Class
