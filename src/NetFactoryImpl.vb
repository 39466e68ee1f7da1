' Creates the wrappers that a COM callback object works with (value boxes, type, context and
' delegate wrappers), loads assemblies, resolves members by name and argument types, and decides
' which types, members and results scripts may reach. Member resolution goes through FindMember
' and FindMember_, and SearchCriteria ranks overload candidates by calling back into FindMember
' with each candidate's own signature. Every access check first calls Initialize, which reads
' host-supplied delegates out of initdata_ once and then drops the table; when a delegate is
' absent, the checks fall back to a scriptable attribute found by Guid, with per-type caches and
' recursion guards. Events raised on the thread that built the factory are queued under a shared
' lock and run one at a time by FirePendingEvent. AttachCallbackImpl and CreateAppDomain must run
' before members that read callbackimpl_ or appdomain_.
Imports System.Collections.Generic
Imports System.Linq
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Threading


''' <summary>
''' The fixed Guid gives the class a stable COM identity, and inheriting MarshalByRefObject means
''' callers in another AppDomain reach it through a proxy instead of a serialized copy.
''' </summary>
<Guid("D835F84A-CAE5-482b-895F-91A3CCF9E998")> _
Public Class NetFactoryImpl
    Inherits MarshalByRefObject

    ''' <summary>
    ''' Holds one deferred event: the delegate wrapper and the argument array it will receive when
    ''' FirePendingEvent later calls Invoke.
    ''' </summary>
    Private Class PendingEvent
        Private dw_ As _DelegateWrapper
        Private Args_() As Object

        Public Sub New(dw As _DelegateWrapper, Args As Object())
            dw_ = dw
            Args_ = Args
        End Sub

        Public Sub Invoke()
            dw_.InvokeImpl(Args_)
        End Sub
    End Class


    ''' <summary>
    ''' Carries one overload search: the target type, typemap, binding flags, member name, caller
    ''' argument types, named-argument names and whether only members with parameters are wanted.
    ''' The caller sets the public fields, then feeds candidates to Match or FindBest. Match_ reads
    ''' Types directly, so BestPossible and FindBest overwrite it temporarily and restore it
    ''' afterwards.
    ''' </summary>
    Public Class SearchCriteria
        Public factoryimpl As NetFactoryImpl
        Public t As Type
        Public typemap As Integer()
        Public bf As BindingFlags
        Public MemberName As String
        Public Types() As Type
        Public Names() As String
        Public NeedParams As Boolean

        ''' <summary>
        ''' The first candidate whose name matched but whose signature did not score; ambiguous
        ''' becomes True once a second such candidate is seen, and BestPossible then gives up.
        ''' </summary>
        Private possible As MemberInfo = Nothing
        Private ambiguous As Boolean

        Public Sub New()
        End Sub

        Public ReadOnly Property AnyPossible As Boolean
            Get
                Return possible IsNot Nothing
            End Get
        End Property

        ''' <summary>
        ''' Retries the single remembered fallback candidate with every argument type widened to
        ''' Object, so only arity and ByRef shape count. The candidate is kept only if it scores
        ''' both widened and again after the real types are restored; any other outcome returns
        ''' Nothing.
        ''' </summary>
        Public Function BestPossible() As MemberInfo
            Dim result As MemberInfo = Nothing

            If possible IsNot Nothing AndAlso Not ambiguous Then
                ' The copy lets Types be put back afterwards, because Match_ reads the shared
                ' field and would otherwise keep seeing the widened types.
                Dim savetypes As Type() = New Type(Types.Length - 1) {}
                Array.Copy(Types, savetypes, Types.Length)

                ' An Object argument makes Match_ adopt the parameter's declared type in that
                ' position, so for leading positions the lookup cannot fail on the argument's type
                ' alone.
                For i = 0 To Types.Length - 1
                    Types(i) = GetType(Object)
                Next

                ' The first test runs against the widened Types.
                If Match_(possible) > 0 Then
                    result = possible
                End If

                Types = savetypes

                ' This second test runs after Types has been restored, so the candidate must also
                ' bind with the caller's real argument types.
                If result IsNot Nothing AndAlso Match_(result) = 0 Then
                    result = Nothing

                    Return result
                End If
            End If

            Return result
        End Function

        ''' <summary>
        ''' Picks the highest-scoring member using the real argument types; ties keep the earlier
        ''' member because the test is strictly greater. For scores 5, 0, 7 the third member wins.
        ''' Only when nothing scores does a second pass widen every type to Object, and that pass
        ''' keeps the last positive scorer rather than the highest, because it compares against 0
        ''' instead of val.
        ''' </summary>
        Public Function FindBest(mis As MemberInfo()) As MemberInfo
            ' val starts at 0, so a member replaces result only with a positive score.
            Dim val As Integer

            Dim result As MemberInfo = Nothing
            For Each mi In mis
                Dim v = Match_(mi)
                If v > val Then
                    val = v
                    result = mi
                End If
            Next

            If result IsNot Nothing Then
                Return result
            End If

            ' Types is saved and widened the same way as in BestPossible, and restored before
            ' returning.
            Dim savetypes As Type() = New Type(Types.Length - 1) {}
            Array.Copy(Types, savetypes, Types.Length)

            For i = 0 To Types.Length - 1
                Types(i) = GetType(Object)
            Next

            For Each mi In mis
                Dim v = Match_(mi)
                If v > 0 Then
                    val = v
                    result = mi
                End If
            Next

            Types = savetypes

            Return result
        End Function

        ''' <summary>
        ''' Names are compared without regard to case, and a name mismatch returns False without
        ''' touching the fallback state. A name match that fails to score is remembered for
        ''' BestPossible, unless NeedParams is set.
        ''' </summary>
        Public Function Match(mi As MemberInfo) As Boolean
            If [String].Compare(mi.Name, MemberName, True) <> 0 Then Return False

            Dim Matched = Match_(mi)

            If Matched > 0 Then
                Return True
            End If

            If NeedParams Then
                Return False
            End If

            If possible Is Nothing Then
                possible = mi
            Else
                ambiguous = True
            End If

            Return False
        End Function

        ''' <summary>
        ''' Scores one member against the search: 0 means it cannot be used, and higher is better.
        ''' The method first builds RealTypes, the signature a lookup would use for this member. It
        ''' then demands that FindMember, given that signature, lands on this very member. Finally
        ''' it subtracts penalties from a large base for each argument that differs from its
        ''' parameter.
        ''' </summary>
        Public Function Match_(mi As MemberInfo) As Integer
            Dim infos As ParameterInfo() = Nothing
            Dim RealTypes As Type() = Nothing
            Dim ConvertedTypes As Type() = Nothing

            ' Events, nested types and other kinds leave infos as Nothing and score 0. Fields
            ' behave like members with no parameters.
            Select Case mi.MemberType
                Case MemberTypes.Constructor
                    Dim ci As ConstructorInfo = DirectCast(mi, ConstructorInfo)

                    infos = ci.GetParameters()

                Case MemberTypes.Method
                    Dim mtd As MethodInfo = DirectCast(mi, MethodInfo)
                    ' Special-name methods, such as property accessors and operators, are never
                    ' candidates here.
                    If mtd.IsSpecialName Then
                        Return 0
                    End If

                    infos = mtd.GetParameters()

                Case MemberTypes.Field
                    ' An empty parameter list lets a field match a call that passes no arguments.
                    infos = New ParameterInfo(-1) {}

                Case MemberTypes.Property
                    Dim pi As PropertyInfo = DirectCast(mi, PropertyInfo)
                    If pi.IsSpecialName Then
                        Return 0
                    End If

                    infos = pi.GetIndexParameters()
            End Select

            If infos Is Nothing Then Return 0

            ' Any named argument makes every member score 0.
            If Names IsNot Nothing AndAlso Names.Length > 0 Then Return 0

            ' In this mode the only test is whether the member takes parameters: it scores 1 if so
            ' and 0 otherwise. The lookup check and the ranking are skipped.
            If NeedParams Then
                If infos.Length > 0 Then
                    Return 1
                End If

                Return 0
            End If

            RealTypes = Nothing

            ' With no more arguments than parameters, every unsupplied trailing parameter must be
            ' Optional, or must be the last parameter and a ParamArray. For example, one argument
            ' against (a, Optional b, ParamArray c()) passes, while one argument against (a, b)
            ' returns 0.
            If Types.Length <= infos.Length Then
                For i = Types.Length To infos.Length - 1
                    If Not infos(i).IsOptional Then
                        If i <> infos.Length - 1 OrElse Not NetTypeImpl.IsParamArray(infos(i)) Then
                            Return 0
                        End If
                    End If
                Next

                ' UBound is Length - 1, so both arrays have one slot per parameter; a member with
                ' no parameters gets empty arrays.
                RealTypes = New Type(UBound(infos, 1)) {}
                ConvertedTypes = New Type(UBound(RealTypes, 1)) {}

                For i = 0 To Types.Length - 1
                    RealTypes(i) = Types(i)
                    ConvertedTypes(i) = RealTypes(i)

                    ' An Object argument takes the parameter's own type, so it never blocks the
                    ' lookup. The ByRef adjustment below is skipped because the declared type
                    ' already carries any ByRef form.
                    If RealTypes(i) Is GetType(Object) Then
                        RealTypes(i) = infos(i).ParameterType
                        Continue For
                    End If

                    ' A ByRef parameter is looked up with the ByRef form of the argument type so
                    ' the signatures agree. ConvertedTypes follows, so the scoring loop does not
                    ' count ByRef alone as a mismatch.
                    If infos(i).ParameterType.IsByRef AndAlso Not RealTypes(i).IsByRef Then
                        RealTypes(i) = RealTypes(i).MakeByRefType()
                        ConvertedTypes(i) = RealTypes(i)
                    End If
                Next

                ' Unsupplied optional or ParamArray positions take their declared types so the
                ' lookup sees the full signature.
                For i = Types.Length To RealTypes.Length - 1
                    RealTypes(i) = infos(i).ParameterType
                    ConvertedTypes(i) = RealTypes(i)
                Next

                ' When exactly one value is given for a ParamArray position and it is not itself
                ' an array, it must fit the element type, and the lookup then uses the array type.
                ' For (ParamArray n() As Integer) called with one Integer, RealTypes becomes
                ' {Integer()}.
                If infos.Length > 0 AndAlso NetTypeImpl.IsParamArray(infos(infos.Length - 1)) _
                AndAlso Types.Length = infos.Length AndAlso Not Types(Types.Length - 1).IsArray Then
                    Dim rtparm As Type = infos(infos.Length - 1).ParameterType
                    If Not NetTypeImpl.IsAssignableFrom(rtparm.GetElementType(), Types(Types.Length - 1)) Then
                        Return 0
                    End If

                    RealTypes(RealTypes.Length - 1) = rtparm
                    ConvertedTypes(RealTypes.Length - 1) = RealTypes(RealTypes.Length - 1)
                End If

            Else
                ' Passing more arguments than parameters works only when the last parameter is a
                ' ParamArray.
                If infos.Length = 0 OrElse Not NetTypeImpl.IsParamArray(infos(infos.Length - 1)) Then
                    Return 0
                End If

                Dim rta As Type = infos(infos.Length - 1).ParameterType
                Dim rtparm As Type = rta.GetElementType()

                ' Every surplus argument from the ParamArray position on must fit the element
                ' type. For (s As String, ParamArray n() As Integer) with {String, Integer,
                ' Integer}, positions 1 and 2 are each checked against Integer.
                For i = infos.Length - 1 To Types.Length - 1
                    If Not NetTypeImpl.IsAssignableFrom(rtparm, Types(i)) Then
                        Return 0
                    End If
                Next

                RealTypes = New Type(UBound(infos, 1)) {}
                ConvertedTypes = New Type(UBound(RealTypes, 1)) {}

                ' Leading fixed positions keep the caller's types, and the last slot becomes the
                ' ParamArray's array type.
                For i = 0 To infos.Length - 2
                    RealTypes(i) = Types(i)
                    ConvertedTypes(i) = RealTypes(i)
                Next

                RealTypes(RealTypes.Length - 1) = rta
                ConvertedTypes(RealTypes.Length - 1) = RealTypes(RealTypes.Length - 1)
            End If

            ' The lookup uses InvokeKind 0 and no extension. A candidate counts only if this
            ' resolution picks the identical member, which keeps ranking consistent with how the
            ' call will actually bind.
            Dim tmi As MemberInfo = factoryimpl.FindMember(t, typemap, bf, MemberName, RealTypes, 0, False)
            If tmi IsNot mi Then Return 0 'Disallow matches that aren't identical to the target member

            ' Penalties are subtracted from this base. For a non-ParamArray f(x As Object) called
            ' with a String, the Object parameter costs 10,000 and the single parameter costs 1,
            ' giving 1,999,989,999.
            Dim Matched = 2000000000

            'A paramarray is the least desirable match
            If NetTypeImpl.IsParamArray(mi) Then
                ' This penalty is far larger than the per-argument penalties, so a ParamArray form
                ' ranks below a non-ParamArray match that has few mismatches.
                Matched -= 1000000000
            End If

            If infos IsNot Nothing Then
                For i = 0 To infos.Length - 1
                    Dim ctype1 = ConvertedTypes(i)
                    Dim ctype2 = infos(i).ParameterType

                    ' Identical types cost nothing. An Object parameter costs 10,000, an
                    ' assignable type 100, a convertible type 1,000, and anything else 1,000,000.
                    ' When the argument itself was Object, part of that is refunded, more for
                    ' wider numeric targets: against Double the net cost is 999,200 and against
                    ' String 999,900, so the Double overload ranks higher.
                    If ctype1 IsNot ctype2 Then
                        If ctype2 Is GetType(Object) Then
                            'If the function wants an Object, an actual Object is the 2nd best match
                            Matched -= 10000
                        Else
                            'If types match by assignment, they are the best match
                            If NetTypeImpl.IsAssignableFrom(ctype2, ctype1) Then
                                Matched -= 100
                            ElseIf NetTypeImpl.IsConvertableFrom(ctype2, ctype1) Then
                                Matched -= 1000
                            Else
                                Matched -= 1000000

                                'If an Object matches by some conversion routine. This is most preferable
                                If ctype1 Is GetType(Object) Then
                                    If ctype2 Is GetType(String) Then
                                        Matched += 100
                                    ElseIf ctype2 Is GetType(SByte) OrElse ctype2 Is GetType(Byte) Then
                                        Matched += 200
                                    ElseIf ctype2 Is GetType(Short) OrElse ctype2 Is GetType(UShort) Then
                                        Matched += 300
                                    ElseIf ctype2 Is GetType(Integer) OrElse ctype2 Is GetType(UInteger) Then
                                        Matched += 400
                                    ElseIf ctype2 Is GetType(Int64) OrElse ctype2 Is GetType(UInt64) Then
                                        Matched += 500
                                    ElseIf ctype2 Is GetType(Decimal) Then
                                        Matched += 600
                                    ElseIf ctype2 Is GetType(Single) Then
                                        Matched += 700
                                    ElseIf ctype2 Is GetType(Double) Then
                                        Matched += 800
                                    End If
                                End If
                            End If
                        End If
                    End If
                Next

                'A function with fewer parameters is more desired
                Matched -= infos.Length
            End If

            ' The score is positive here because no combination of penalties reaches the base.
            Return Matched
        End Function
    End Class


    ''' <summary>
    ''' Construction does nothing else, so AttachCallbackImpl and CreateAppDomain must be called
    ''' before members that use the callback or the AppDomain wrapper.
    ''' </summary>
    Public Sub New()

    End Sub

    ''' <summary>
    ''' Read from appdomain_, so it needs CreateAppDomain first; it also forms part of every type
    ''' lookup key sent to the callback.
    ''' </summary>
    Public ReadOnly Property AppDomainName As String
        Get
            Return appdomain_.Name
        End Get
    End Property

    ''' <summary>
    ''' Replaces any earlier callback; all later type lookups, delegate creation and module casts go
    ''' through this object.
    ''' </summary>
    Public Sub AttachCallbackImpl(callbackimpl As ComCallbackImpl)
        callbackimpl_ = callbackimpl
    End Sub

    ''' <summary>
    ''' Returns a box holding no value, unlike the Friend overload, which returns Nothing for a
    ''' Nothing value.
    ''' </summary>
    Public Function CreateBoxImpl() As NetBoxImpl
        Return New NetBoxImpl(Me, Nothing)
    End Function

    Friend Function CreateBoxImpl(value As Object) As NetBoxImpl
        ' Callers of this overload receive Nothing, not an empty box, for a Nothing value;
        ' ModuleCast relies on this to report a failed cast.
        If value Is Nothing Then Return Nothing

        Return New NetBoxImpl(Me, value)
    End Function

    Friend Function CreateBoxImpl(ex As Exception, useInner As Boolean) As NetBoxImpl
        Return New NetBoxImpl(Me, ex, useInner)
    End Function

    ''' <summary>
    ''' Replaces any previously created wrapper, and the new one becomes the one AppDomainName and
    ''' the assembly members use.
    ''' </summary>
    Friend Function CreateAppDomain(appdom As System.AppDomain) As _AppDomain
        appdomain_ = New _AppDomain(Me, appdom)
        Return appdomain_
    End Function

    Friend Function GetCallbackImpl() As ComCallbackImpl
        Return callbackimpl_
    End Function

    Public Function CreateNetContextImpl() As NetContextImpl
        Return New NetContextImpl(Me)
    End Function

    ''' <summary>
    ''' Never throws: on failure it unwraps to the innermost exception and returns "Error=" followed
    ''' by its message, so callers must check for that prefix.
    ''' </summary>
    Public Function GetAssemblyName(Path As String, AppDir As String) As String
        Dim result As String

        Try
            result = NetUtil.AdjustedAssemblyName(Assembly.LoadFrom(Path), AppDir)
        Catch ex As Exception
            While ex.InnerException IsNot Nothing
                ex = ex.InnerException
            End While

            result = "Error=" + ex.Message
        End Try

        Return result
    End Function

    Public Function LoadAssembly(AssemblyName As String) As NetBoxImpl
        Try
            Dim asm As Assembly = Nothing
            ' This exact name is resolved to the assembly that holds Regex instead of being loaded
            ' by name.
            If AssemblyName = "system.dll" Then
                asm = GetType(System.Text.RegularExpressions.Regex).Assembly
            Else
                ' IntPtr.Size is 4 in a 32-bit process. The processor architecture in the name is
                ' rewritten to match the running process; Replace compares case-sensitively by
                ' default, so the 64-bit branch handles both spellings of x86.
                If IntPtr.Size = 4 Then
                    AssemblyName = Replace(AssemblyName, ", processorArchitecture=AMD64",
                                           ", processorArchitecture=x86")
                Else
                    AssemblyName = Replace(AssemblyName, ", processorArchitecture=X86",
                                           ", processorArchitecture=AMD64")

                    AssemblyName = Replace(AssemblyName, ", processorArchitecture=x86",
                                           ", processorArchitecture=AMD64")
                End If

                asm = Assembly.Load(AssemblyName)
            End If

            ' Any load failure is swallowed, and the method returns Nothing.
            Return New NetBoxImpl(Me, asm)
        Catch ex As Exception

        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Loads by file path; every exception is swallowed and Nothing is returned instead.
    ''' </summary>
    Public Function LoadAssemblyFile(Path As String) As NetBoxImpl
        Try
            Dim asm = Assembly.LoadFrom(Path)

            Return New NetBoxImpl(Me, asm)
        Catch ex As Exception

        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Passes the attached callback along, so AttachCallbackImpl must have run first.
    ''' </summary>
    Public Function LoadAssemblyCompiledDll(DllName As INetDllName) As NetBoxImpl
        Return appdomain_.LoadAssemblyCompiledDll(DllName, callbackimpl_)
    End Function

    Public Sub UnloadAssemblyCompiledDll(DllName As INetDllName)
        appdomain_.UnloadAssemblyCompiledDll(DllName)
    End Sub

    ''' <summary>
    ''' Searches the core library that defines Object, then the assembly that defines
    ''' IDynamicMetaObjectProvider, and returns Nothing if neither has the type. Aliases are
    ''' case-insensitive, and only the first registration of an alias is stored. A later call with
    ''' the same alias keeps the stored type but still returns a new NetTypeImpl carrying the alias.
    ''' </summary>
    Public Function CreateAliasNetType(name As String, vbalias As String, vt As Integer) As NetTypeImpl
        Dim t As Type = GetType(Object).Assembly.GetType(name)
        If t Is Nothing Then
            t = GetType(System.Dynamic.IDynamicMetaObjectProvider).Assembly.GetType(name)
            If t Is Nothing Then Return Nothing
        End If

        Dim vbtype As Type = Nothing
        If Not vbaliases_.TryGetValue(vbalias, vbtype) Then
            vbaliases_.Add(vbalias, t)
        End If

        Return New NetTypeImpl(Me, t, vt, vbalias)
    End Function

    Public Function CreateCOMException(err As Integer, source As String, message As String, helpfile As String, context As Integer) As NetBoxImpl
        Dim ce = New COMException(message, err)

        ce.Source = source
        ' The help link joins file and context with "#", so "help.chm" and 42 give "help.chm#42".
        ce.HelpLink = helpfile + "#" + CStr(context)

        Return New NetBoxImpl(Me, ce)
    End Function

    Public Function COMInteropPath(typelib As System.Runtime.InteropServices.ComTypes.ITypeLib, name As String) As String
        Return appdomain_.COMInteropPath(typelib, name)
    End Function

    ''' <summary>
    ''' The lock is Shared while each instance has its own queue, so every factory instance
    ''' serializes enqueue and dequeue on the same object.
    ''' </summary>
    Private Shared pendingeventslock_ As Object = New Object()
    Private pendingevents_ As New Queue(Of PendingEvent)()

    ''' <summary>
    ''' Runs at most one queued event per call and returns True when more were still waiting after
    ''' it was removed, so a caller can loop until False. The event runs outside the lock, so
    ''' handler code never holds it. Events added while the handler runs are not reflected in this
    ''' call's result.
    ''' </summary>
    Public Function FirePendingEvent() As Boolean
        Dim result As Boolean = False
        Dim pe As PendingEvent = Nothing

        SyncLock pendingeventslock_
            If pendingevents_.Count > 0 Then
                pe = pendingevents_.Dequeue()
                result = pendingevents_.Count > 0
            End If
        End SyncLock

        If pe IsNot Nothing Then
            pe.Invoke()
        End If

        Return result
    End Function

    Public Function GetException(hresult As Integer, errinfo As IntPtr) As NetBoxImpl
        ' An hresult of 0 yields Nothing, not a box.
        If hresult = 0 Then Return Nothing

        Return New NetBoxImpl(Me, Marshal.GetExceptionForHR(hresult, errinfo))
    End Function

    'Cast to a module type
    Public Function ModuleCast(punk As IntPtr, typeimpl As NetTypeImpl) As NetBoxImpl
        ' Returns Nothing when no proxy could be made, because the Friend CreateBoxImpl maps
        ' Nothing to Nothing.
        Return CreateBoxImpl(ModuleCast_(punk, typeimpl))
    End Function

    ''' <summary>
    ''' Asks the callback for a module proxy pointer for the type's VT and, if one comes back, wraps
    ''' it with the .NET type mapped from the type impl. Any exception leaves the result as Nothing.
    ''' </summary>
    Friend Function ModuleCast_(punk As IntPtr, typeimpl As NetTypeImpl) As Object
        Dim result As Object = Nothing

        If typeimpl IsNot Nothing Then
            Dim pmod As IntPtr = IntPtr.Zero

            Try
                pmod = GetCallbackImpl().GetModuleProxy(punk, typeimpl.VT)

                If pmod <> IntPtr.Zero Then
                    result = _ImplementsProxy.CreateProxy(Me, pmod,
                                                      typeimpl.MapType(0, Nothing), typeimpl.VT)
                End If
            Catch
            End Try

            ' The pointer is released whether CreateProxy succeeded, returned Nothing or threw.
            If pmod <> IntPtr.Zero Then
                Marshal.Release(pmod)
            End If
        End If

        Return result
    End Function

    ''' <summary>
    ''' Applies only when a COM object value is headed for a non-COM .NET type. A Nothing result
    ''' means nothing was done, and Cast then tries its other routes.
    ''' </summary>
    Friend Function ModuleCast(value As Object, type As Type, typemap As Integer(), unproxied As Boolean) As Object
        If Not type.IsCOMObject AndAlso value IsNot Nothing AndAlso value.[GetType]().IsCOMObject Then
            Dim nti As NetTypeImpl = FindNetTypeImpl(type, typemap)
            ' When no registered type impl exists and unproxied is set, the callback is asked for
            ' a proxy type impl under the same lookup key.
            If nti Is Nothing AndAlso unproxied Then
                nti = callbackimpl_.FindProxyNetTypeImpl(AppDomainName, LookupName(type, typemap))
            End If

            If nti IsNot Nothing Then
                ' ModuleCast_ receives this IUnknown pointer, and this method releases its own
                ' reference right afterwards.
                Dim ptr As IntPtr = Marshal.GetIUnknownForObject(value)
                value = ModuleCast_(ptr, nti)
                Marshal.Release(ptr)

                Return value
            End If
        End If

        Return Nothing
    End Function

    Public Function GetInitData() As Object
        Return initdata_
    End Function

    ''' <summary>
    ''' A Nothing names string builds a dynamic array of the unboxed values; otherwise a dynamic
    ''' structure is built. WrapObject passes the names joined by single spaces.
    ''' </summary>
    Public Function CreateDynamic(names As String, boximpls As NetBoxImpl()) As NetBoxImpl
        Dim Values As Object() = NetBoxImpl.Values(boximpls)

        Dim result As Object = Nothing

        If names Is Nothing Then
            result = _DynamicArray.Create(Me, Values)
        Else
            result = _DynamicStructure.Create(Me, names, Values)
        End If

        Return CreateBoxImpl(result)
    End Function

    Public Function IsTokenAllowed(name As String) As Boolean
        ' Passes no type, so without a host delegate the answer is always True.
        Return IsDynamicAllowed(Nothing, name)
    End Function

    ''' <summary>
    ''' Captured at construction; EnqueueEvent accepts events only from this thread.
    ''' </summary>
    Private threadid_ As Integer = Thread.CurrentThread.ManagedThreadId
    ''' <summary>
    ''' The host fills this table, reached through GetInitData, before the first access check.
    ''' Initialize consumes it once and sets it to Nothing.
    ''' </summary>
    Private initdata_ As New Hashtable()
    Private isbuiltintype_ As Func(Of Type, Boolean)
    Private allowbuiltin_ As Func(Of String, Boolean)
    Private allowmember_ As Func(Of Type, MemberInfo, Boolean)
    Private allowtype_ As Func(Of Type, Boolean)
    Private isdynamicallowed_ As Func(Of Type, String, Boolean)
    Private throwterminatedexception_ As Action(Of Exception)
    ''' <summary>
    ''' An attribute marks its target scriptable only when its TypeId returns this Guid. The base
    ''' Attribute.TypeId returns the attribute's Type, so the attribute must override TypeId.
    ''' </summary>
    Private Shared scriptableguid_ As New Guid("542F6A10-6097-445A-B09E-A248863C2873")
    ''' <summary>
    ''' Eight slots indexed by the digit that ends a proxy type's name; AdjustedTypeName reads them
    ''' back.
    ''' </summary>
    Private realnames_ As String() = New String(7) {}
    ''' <summary>
    ''' Caches AllowTypeHelper results per type until ClearCaches runs.
    ''' </summary>
    Private allowedtypes_ As New Dictionary(Of Type, Boolean)()
    ''' <summary>
    ''' Holds the types whose AllowType check is in progress on the stack, so a nested check of the
    ''' same type returns True instead of recursing.
    ''' </summary>
    Private allowtypebusy_ As New Dictionary(Of Type, Boolean)()
    ''' <summary>
    ''' Set while AllowMemberHelper runs, so any nested member check returns False.
    ''' </summary>
    Private allowmemberbusy_ As Boolean
    Private vbaliases_ As New Dictionary(Of String, Type)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' Shared across instances and filled without a lock.
    ''' </summary>
    Private Shared scriptableassembcache_ As New Dictionary(Of Assembly, Boolean)()

    ''' <summary>
    ''' Each assembly's scriptable flag is computed once and reused.
    ''' </summary>
    Public Shared Function IsScriptable(assemb As Assembly) As Boolean
        Dim result As Boolean = False

        If scriptableassembcache_.TryGetValue(assemb, result) Then
            Return result
        End If

        result = ScriptableAttributeExists(assemb)
        scriptableassembcache_.Add(assemb, result)

        Return result
    End Function

    ''' <summary>
    ''' Type-level checks are not cached here; AllowTypeHelper caches the overall decision instead.
    ''' </summary>
    Private Shared Function IsScriptable(type As Type) As Boolean
        Return ScriptableAttributeExists(type)
    End Function

    Public Shared Function ScriptableAttributeExists(cap As ICustomAttributeProvider) As Boolean
        ' Inherited attributes are not considered, so only attributes placed on the target itself
        ' count.
        Dim attrs As Object() = cap.GetCustomAttributes(False)

        If attrs IsNot Nothing AndAlso attrs.Length > 0 Then
            For Each attr In attrs
                Dim a As Attribute = TryCast(attr, Attribute)

                If a IsNot Nothing Then
                    Dim id = a.TypeId

                    If id IsNot Nothing Then
                        If TypeOf id Is Guid AndAlso DirectCast(id, Guid) = scriptableguid_ Then
                            Return True
                        End If
                    End If
                End If
            Next
        End If

        Return False
    End Function

    Friend ReadOnly Property AppDomain() As _AppDomain
        Get
            Return appdomain_
        End Get
    End Property

    ''' <summary>
    ''' Slot n receives the name for typemap(n): &amp;HBB00000 becomes "Object", and any other value
    ''' is named by the callback.
    ''' </summary>
    Public Sub SetRealnames(typemap As Integer())
        If typemap Is Nothing Then Return

        Dim n As Integer = 0
        For Each vt In typemap
            realnames_(n) = If((vt = &HBB00000), "Object", callbackimpl_.GetVTName(vt))
            n += 1
        Next
    End Sub

    ''' <summary>
    ''' Builds a Visual Basic-style type name. Proxy types return the real name recorded for the
    ''' digit that ends their name, so a name ending in 3 returns realnames_(3). Arrays append a
    ''' rank suffix, so a rank-2 Int32 array gives System.Int32(,) without aliasing. ByRef types are
    ''' named by their element type.
    ''' </summary>
    Friend Function AdjustedTypeName(t As Type, typemap As Integer(), importdefs As ImportDefs, usevbalias As Boolean, fixnested As Boolean) As String
        If GetType(_TypeProxy).IsAssignableFrom(t) Then
            Dim index As Integer = CInt(t.Name.Substring(t.Name.Length - 1))

            Return realnames_(index)
        End If

        If t.IsArray Then
            Return AdjustedTypeName(t.GetElementType(), typemap, importdefs, usevbalias, fixnested) +
                                     "(" + StrDup(t.GetArrayRank() - 1, ",") + ")"
        End If

        If t.IsByRef Then Return AdjustedTypeName(t.GetElementType(), typemap, importdefs, usevbalias, fixnested)

        ' FullName can be Nothing, for example for generic parameters, so the plain Name is used
        ' then.
        Dim name As String = If(t.FullName, t.Name)

        ' Reflection writes nested types as Outer+Inner; with fixnested this becomes Outer.Inner.
        If fixnested AndAlso t.IsNested Then
            name = Replace(name, "+", ".")
        End If

        If Not t.IsGenericType Then
            'Handle special cases of builtin types that don't translate
            If t Is GetType(Diagnostics.Debug) Then
                ' Only the alias lookup below uses _Debug. name was already taken from the
                ' original type, so without an alias the result is still the
                ' System.Diagnostics.Debug name.
                t = GetType(_Debug)
            End If

            If Not usevbalias Then
                Return name
            End If

            ' A registered type impl's alias wins; otherwise importdefs decides the alias from the
            ' full name.
            Dim q As NetTypeImpl = FindNetTypeImpl(t, typemap)
            If q Is Nothing Then
                Return importdefs.UseAlias(name)
            End If

            Dim vba As String = q.VBAlias
            If [String].IsNullOrEmpty(vba) Then
                Return importdefs.UseAlias(name)
            End If

            Return vba
        End If

        ' Generic names drop the backtick and arity and list their arguments in Visual Basic form.
        ' For example, List`1[[System.Int32, ...]] becomes System.Collections.Generic.List(Of
        ' System.Int32) when no alias is applied. Text after the arity, up to any "[", names a
        ' nested type and is kept, with "+" turned into ".".
        Dim backp As Integer = InStr(name, "`")

        If backp > 0 Then
            ' InStr and Mid are 1-based: i starts just past the backtick and skips the arity
            ' digits.
            Dim i As Integer = backp + 1

            While Mid(name, i, 1) >= "0" AndAlso Mid(name, i, 1) <= "9"
                i += 1
            End While

            Dim suffix As String = ""
            Dim p As Integer = InStr(i, name, "[")

            suffix = Replace(If(p > 0, Mid(name, i, p - i), Mid(name, i)), "+", ".")

            ' Keeps only the text before the backtick; the arguments and suffix are appended
            ' below.
            name = Left(name, backp - 1)

            Dim targs() As Type = t.GetGenericArguments()

            name &= "(Of "

            For i = 0 To UBound(targs, 1)
                If i > 0 Then
                    name &= ", "
                End If

                ' A type like Dictionary(Of ...)
                If t.IsGenericTypeDefinition OrElse targs(i).IsGenericTypeDefinition Then
                    ' Open definitions list their parameter names, so a Dictionary`2 definition
                    ' gives Dictionary(Of TKey, TValue).
                    name &= targs(i).Name
                Else
                    name &= AdjustedTypeName(targs(i), typemap, importdefs, usevbalias, fixnested)
                End If
            Next

            name &= ")" + suffix
        End If

        If Not usevbalias Then
            Return name
        End If

        Return importdefs.UseAlias(name)
    End Function

    ''' <summary>
    ''' t is the target type and t1 is the value's current type. The steps run in order: a
    ''' permission check on t1, then returning the value unchanged when assignable, then wrapping
    ''' delegates, then COM routes. Failure throws when ThrowError is set and returns Nothing
    ''' otherwise.
    ''' </summary>
    Friend Function Cast(value As Object, t As Type, typemap As Integer(), t1 As Type, ThrowError As Boolean) As Object
        If Not IsTypeAllowed(t1) Then
            Throw New Exception("Type not allowed.")
        End If

        If NetTypeImpl.IsAssignableFrom(t, t1) Then Return value

        If NetTypeImpl.IsDelegate(t) Then
            ' A delegate target is built from the value's IDispatch pointer through the callback,
            ' and the raw delegate is taken out of the returned wrapper. Our reference to the
            ' pointer is released right after.
            Dim ptr As IntPtr = Marshal.GetIDispatchForObject(value)

            Dim boximpl As NetBoxImpl = CreateNetDelegate(ptr, t)

            Marshal.Release(ptr)

            If boximpl IsNot Nothing Then
                Dim dw As _DelegateWrapper = TryCast(boximpl.GetValueRaw(), _DelegateWrapper)

                If dw IsNot Nothing Then
                    Return dw.GetDelegate()
                End If
            End If
        End If

        If t1.IsCOMObject Then

            ' A class target is replaced by the first interface GetInterfaces returns, so the
            ' module proxy and the interface probe work on an interface.
            If Not t.IsInterface Then
                Dim ifaces() As Type = t.GetInterfaces()

                If ifaces IsNot Nothing AndAlso ifaces.Length >= 1 Then
                    t = ifaces(0)
                End If
            End If

            Dim proxy As Object = ModuleCast(value, t, typemap, False)
            If proxy IsNot Nothing Then
                Return proxy
            End If

            Try
                ' The probe only confirms the COM object supports the interface; the pointer is
                ' released at once and the original value is returned.
                Dim handle As IntPtr = Marshal.GetComInterfaceForObject(value, t)
                Marshal.Release(handle)
            Catch
                If ThrowError Then
                    Throw
                End If

                value = Nothing
            End Try

            Return value
        End If

        If ThrowError Then
            Throw New InvalidCastException()
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Writes a ByRef result back: an existing box is updated in place, a missing box is created
    ''' for a non-Nothing value, and a missing box stays Nothing for a Nothing value.
    ''' </summary>
    Private Sub CopyBack(ByRef boximpl As NetBoxImpl, value As Object)
        If boximpl IsNot Nothing Then
            boximpl.SetValue(value)

            Return
        End If

        If value Is Nothing Then Return

        boximpl = CreateBoxImpl(value)
    End Sub

    ''' <summary>
    ''' Bit i of byrefs marks argument i as ByRef; from position 32 on, every argument is copied
    ''' back because the mask has no bits left. With extension set, values(0) holds the extension
    ''' target, so values are offset by one. For byrefs = 5, arguments 0 and 2 are copied. A failure
    ''' on one argument is ignored.
    ''' </summary>
    Friend Sub CopyBack(boximpls As NetBoxImpl(), values As Object(), byrefs As Integer, [extension] As Boolean)
        If values Is Nothing OrElse values.Length = 0 Then Return

        Dim cci As Integer = If([extension], 1, 0)
        For i As Integer = 0 To If(boximpls Is Nothing, -1, UBound(boximpls, 1))
            If i > 31 OrElse (byrefs And (1 << i)) <> 0 Then
                Try
                    ' The array element is passed ByRef, so a newly created box lands in the
                    ' caller's array.
                    CopyBack(boximpls(i), values(i + cci))
                Catch
                End Try
            End If
        Next
    End Sub

    Friend Function GetNetTypeImpl(t As Type) As NetTypeImpl
        ' Non-array types are found or created without a typemap.
        If Not t.IsArray Then
            Return FindOrCreateNetTypeImpl(t, Nothing)
        End If

        If t.GetArrayRank() > 7 Then
            Throw New Exception("Type has too many indicies.")
        End If

        ' Ranks up to 7 fit in the bits from 28 up: a rank-2 array gives the element VT Or
        ' &H20000000. A new NetTypeImpl is made on every call for arrays.
        Dim vt As Integer = GetNetTypeImpl(t.GetElementType()).VT Or (t.GetArrayRank() << 28)

        Return New NetTypeImpl(Me, t, vt, Nothing)
    End Function

    Friend Sub ThrowTerminatedException(ex As Exception)
        ' Initialize runs first so the host delegate is loaded; without one, nothing is thrown.
        Me.Initialize()
        If throwterminatedexception_ IsNot Nothing Then
            throwterminatedexception_.Invoke(ex)
        End If
    End Sub

    Friend Function CreateTypeImpl(t As Type, typemap As Integer()) As NetTypeImpl
        ' Arrays of rank 1 to 6 whose element has a registered impl with neither bit of &H9000000
        ' set reuse the element's VT with the rank in the high bits. Every other type is built
        ' from the typemap.
        If t.IsArray AndAlso t.GetArrayRank() > 0 AndAlso t.GetArrayRank() < 7 Then
            Dim nti As NetTypeImpl = FindNetTypeImpl(t.GetElementType(), typemap)

            ' Aliased to some kind of object the callback can handle natively
            If nti IsNot Nothing AndAlso (nti.VT And &H9000000) = 0 Then
                Return New NetTypeImpl(Me, t, nti.VT Or (t.GetArrayRank() << 28), LookupName(t, typemap))
            End If
        End If

        Return New NetTypeImpl(Me, t, typemap, LookupName(t, typemap))
    End Function

    Friend Function VBAlias(name As String) As Type
        Dim result As Type = Nothing

        ' Lookup ignores case, as the dictionary was built with OrdinalIgnoreCase, and an unknown
        ' alias gives Nothing.
        If Not vbaliases_.TryGetValue(name, result) Then
            Return Nothing
        End If

        Return result
    End Function

    Friend Function GetProxyType(realname As String, lookup As Boolean, ByRef proxyindex As Integer) As Type
        ' Without lookup, no proxy type is taken and proxyindex is left unchanged.
        If Not lookup Then Return Nothing

        Dim index = proxyindex
        ' proxyindex is passed by reference, and realname is stored under the index as it was
        ' before the call, unless Object came back.
        Dim t = _TypeProxy.GetNextProxyType(proxyindex)

        If t IsNot GetType(Object) Then
            realnames_(index) = realname
        End If

        Return t
    End Function

    ''' <summary>
    ''' Builds the key for type impl lookups: the assembly-qualified name, then ";" and each typemap
    ''' value, then ";" and the deproxied type's qualified name. Typemap {5} gives
    ''' "Name;5;DeproxiedName"; with no typemap the key is the bare name.
    ''' </summary>
    Public Shared Function LookupName(t As Type, typemap As Integer()) As String
        Dim name As String = t.AssemblyQualifiedName

        If typemap IsNot Nothing Then
            For Each i In typemap
                name = name + ";" + CStr(i)
            Next

            name = name + ";" + NetTypeImpl.Deproxy(t, typemap).AssemblyQualifiedName
        End If

        Return name
    End Function

    Friend Sub EnqueueEvent(threadid As Integer, dw As _DelegateWrapper, Args() As Object)

        ' Events from any thread but the creating one are dropped without notice.
        If threadid <> threadid_ Then
            Return
        End If

        Dim pe As PendingEvent = New PendingEvent(dw, Args)

        SyncLock pendingeventslock_
            pendingevents_.Enqueue(pe)
        End SyncLock
    End Sub

    Friend Function FindOrCreateNetTypeImpl(t As Type, typemap As Integer()) As NetTypeImpl
        ' The callback's registry is consulted first, and a new type impl is built only on a miss.
        Dim work As NetTypeImpl = FindNetTypeImpl(t, typemap)

        If work IsNot Nothing Then
            Return work
        End If

        Return CreateTypeImpl(t, typemap)
    End Function

    Friend Function FindNetTypeImpl(t As Type, typemap As Integer()) As NetTypeImpl
        ' The callback keys type impls by AppDomain name plus LookupName.
        Return callbackimpl_.FindNetTypeImpl(AppDomainName, LookupName(t, typemap))
    End Function

    ''' <summary>
    ''' The delegate type's impl is found or created first, and the callback then builds the
    ''' delegate around the COM pointer.
    ''' </summary>
    Friend Function CreateNetDelegate(ComDelegate As IntPtr, t As Type) As NetBoxImpl
        Dim nti As NetTypeImpl = FindOrCreateNetTypeImpl(t, Nothing)

        Return callbackimpl_.CreateNetDelegate(ComDelegate, nti)
    End Function

    Friend Function NoParamMember(t As Type, typemap As Integer(), bf As BindingFlags,
                                  MemberName As String, ByRef ResultType As Type) As MemberInfo
        ResultType = Nothing

        ' Set flags are cleared and invoke and get flags added, so the lookup finds something
        ' readable with no arguments.
        bf = bf And Not (BindingFlags.SetField Or BindingFlags.SetProperty)
        bf = bf Or BindingFlags.InvokeMethod Or BindingFlags.GetProperty Or BindingFlags.GetField

        ' FindMember_ does not treat &H4000 as a property get, so fields and properties are
        ' searched too.
        Dim mi As MemberInfo = Me.FindMember_(t, typemap, bf, MemberName, New Type() {}, &H4000, False)

        If mi Is Nothing Then Return Nothing

        ' For member kinds other than these three, ResultType stays Nothing while the member is
        ' still returned.
        Select Case mi.MemberType
            Case MemberTypes.Field
                ResultType = DirectCast(mi, FieldInfo).FieldType
            Case MemberTypes.Method
                ResultType = DirectCast(mi, MethodInfo).ReturnType
            Case MemberTypes.Property
                ResultType = DirectCast(mi, PropertyInfo).PropertyType
        End Select

        Return mi
    End Function

    ''' <summary>
    ''' Same lookup as NoParamMember, but only the result type is returned, or Nothing.
    ''' </summary>
    Friend Function NoParamMemberResultType(t As Type, typemap As Integer(), bf As BindingFlags, MemberName As String) As Type
        bf = bf And Not (BindingFlags.SetField Or BindingFlags.SetProperty)
        bf = bf Or BindingFlags.InvokeMethod Or BindingFlags.GetProperty Or BindingFlags.GetField

        Dim mi As MemberInfo = Me.FindMember_(t, typemap, bf, MemberName, New Type() {}, &H4000, False)
        If mi Is Nothing Then Return Nothing

        Select Case mi.MemberType
            Case MemberTypes.Field
                Return DirectCast(mi, FieldInfo).FieldType
            Case MemberTypes.Method
                Return DirectCast(mi, MethodInfo).ReturnType
            Case MemberTypes.Property
                Return DirectCast(mi, PropertyInfo).PropertyType
        End Select

        Return Nothing
    End Function

    Friend Function FindMember(t As Type, typemap As Integer(), bf As BindingFlags,
                               MemberName As String, ts As Type(), InvokeKind As Short, [extension] As Boolean) As MemberInfo
        Dim mi As MemberInfo = Me.FindMember_(t, typemap, bf, MemberName, ts, InvokeKind, [extension])

        'Do a "PropertyGet" if we didn't find the matching function or property and the caller
        'explicitly allows for dependent value types
        If mi IsNot Nothing OrElse [extension] Then Return mi

        t = NoParamMemberResultType(t, typemap, bf, MemberName)
        If t Is Nothing Then Return Nothing

        Return Me.FindMember_(t, typemap, bf, "", ts, InvokeKind, [extension])
    End Function

    Friend Function FindMember_(t As Type, typemap As Integer(), bf As BindingFlags,
                               MemberName As String, ts As Type(), InvokeKind As Short, [extension] As Boolean) As MemberInfo
        ' Constructors are matched on exact argument types, and one that Invokable rejects gives
        ' Nothing.
        If (bf And BindingFlags.CreateInstance) <> 0 Then
            Dim ci As ConstructorInfo = t.GetConstructor(ts)
            If Not NetTypeImpl.Invokable(ci, InvokeKind, False) Then
                Return Nothing
            End If

            Return ci
        End If

        If MemberName = "" Then
            ' An empty name resolves through the type's default members, each through FindMember
            ' so the fallback applies; the first hit wins.
            For Each mi In t.GetDefaultMembers()
                Dim x As MemberInfo = Me.FindMember(t, typemap, bf, mi.Name, ts, InvokeKind, [extension])

                If x IsNot Nothing Then
                    Return x
                End If
            Next

            Return Nothing
        End If

        Dim method As MethodInfo = Nothing
        Dim binder As _Binder = New _Binder(Me, t, typemap)
        Dim propertyget As Boolean = False

        ' Kinds &H5000, &H6000 and &H7000 restrict the search to methods matched by name; 0,
        ' &H4000 and the remaining values search methods, fields and properties.
        Select Case InvokeKind And &H7000
            Case &H5000
                propertyget = True
            Case &H6000
                propertyget = True
            Case &H7000
                propertyget = True
            Case 0
            Case &H4000
        End Select

        If (bf And BindingFlags.InvokeMethod) <> 0 Then
            If propertyget Then
                ' The first method with a matching name, compared without regard to case, that
                ' Invokable accepts wins, with no check of argument types.
                For Each method In t.GetMethods(bf)
                    If [String].Compare(method.Name, MemberName, True) = 0 Then
                        If NetTypeImpl.Invokable(method, InvokeKind, [extension]) Then
                            Return method
                        End If
                    End If
                Next

                Return Nothing
            Else
                Try
                    ' The custom binder chooses among overloads. On ambiguity the search is
                    ' repeated on members declared by t itself, so its own members win over
                    ' inherited ones. Any other failure leaves method as Nothing.
                    method = t.GetMethod(MemberName, bf, binder, ts, Nothing)
                Catch ex2 As AmbiguousMatchException
                    Dim bf2 As BindingFlags = bf And Not BindingFlags.FlattenHierarchy

                    bf2 = bf2 Or BindingFlags.DeclaredOnly

                    Try
                        method = t.GetMethod(MemberName, bf2, binder, ts, Nothing)
                    Catch ex3 As Exception
                    End Try
                Catch
                End Try
            End If
        End If

        Dim field As FieldInfo = Nothing
        If Not propertyget AndAlso (bf And (BindingFlags.GetField Or BindingFlags.SetField)) <> 0 Then
            Try
                field = t.GetField(MemberName, bf)
            Catch ex2 As AmbiguousMatchException
                Dim bf2 As BindingFlags = bf And Not BindingFlags.FlattenHierarchy

                bf2 = bf2 Or BindingFlags.DeclaredOnly

                Try
                    field = t.GetField(MemberName, bf2)
                Catch ex3 As Exception
                End Try
            Catch ex As Exception
            End Try
        End If

        Dim pi As PropertyInfo = Nothing
        If Not propertyget AndAlso ((bf And (BindingFlags.GetProperty Or BindingFlags.SetProperty)) <> 0) Then
            Try
                pi = t.GetProperty(MemberName, bf, binder, Nothing, ts, Nothing)
            Catch ex2 As AmbiguousMatchException
                Dim bf2 As BindingFlags = bf And Not BindingFlags.FlattenHierarchy

                bf2 = bf2 Or BindingFlags.DeclaredOnly

                Try
                    pi = t.GetProperty(MemberName, bf2, binder, Nothing, ts, Nothing)
                Catch ex3 As AmbiguousMatchException
                    ' When still ambiguous with no arguments, the first parameterless property
                    ' declared on t with a matching name, compared without regard to case, is
                    ' taken.
                    If pi Is Nothing AndAlso ts.Length = 0 Then
                        Dim props() As PropertyInfo = t.GetProperties(bf)

                        If props.Length > 0 Then
                            For Each prop In props
                                If prop.DeclaringType Is t Then
                                    If prop.GetIndexParameters().Length = 0 Then
                                        If [String].Compare(MemberName, prop.Name, True) = 0 Then
                                            pi = prop
                                            Exit For
                                        End If
                                    End If
                                End If
                            Next
                        End If
                    End If
                Catch ex4 As Exception
                End Try
            Catch ex As Exception
            End Try
        End If

        ' A member is returned only when it is the sole kind found and not special-name. If both a
        ' method and a property were found, for example, the result is Nothing.
        If Not (method Is Nothing OrElse method.IsSpecialName OrElse field IsNot Nothing OrElse pi IsNot Nothing) Then
            Return method
        End If

        If method Is Nothing AndAlso field IsNot Nothing AndAlso Not field.IsSpecialName AndAlso pi Is Nothing Then
            Return field
        End If

        If method Is Nothing AndAlso field Is Nothing AndAlso pi IsNot Nothing AndAlso Not pi.IsSpecialName Then
            Return pi
        End If

        Return Nothing
    End Function

    Friend Function WrapArray(Args As Object()) As Object()
        Dim results As Object() = Nothing

        ' A Nothing or empty array returns Nothing, not an empty array.
        If Args IsNot Nothing AndAlso Args.Length > 0 Then
            results = New Object(Args.Length - 1) {}
            For i As Integer = 0 To UBound(Args)
                results(i) = WrapObject(Args(i))
            Next
        End If

        Return results
    End Function

    ''' <summary>
    ''' Object arrays, reference types and primitives pass through unchanged. Any other value type
    ''' is flattened into a dynamic structure of its public instance fields, then its readable
    ''' parameterless properties, keeping only members that IsMemberAllowed accepts. For fields X
    ''' and Y the names are "X Y" and the values {X, Y}. A structure with no such member gives
    ''' Nothing.
    ''' </summary>
    Friend Function WrapObject(value As Object) As Object
        If value Is Nothing Then Return Nothing
        If TypeOf value Is Object() Then Return value

        Dim t = value.[GetType]()

        If Not t.IsValueType OrElse t.IsValueType AndAlso t.IsPrimitive Then Return value

        Dim sb As New Text.StringBuilder()
        Dim vals As New List(Of Object)

        For Each f In t.GetFields()
            If Not f.IsStatic AndAlso f.IsPublic AndAlso Not f.IsSpecialName AndAlso
                    IsMemberAllowed(t, f) Then
                If sb.Length > 0 Then
                    sb.Append(" ")
                End If

                sb.Append(f.Name)
                vals.Add(f.GetValue(value))
            End If
        Next

        For Each p In t.GetProperties()
            Dim m = p.GetGetMethod()

            If m IsNot Nothing AndAlso Not m.IsStatic AndAlso m.IsPublic AndAlso Not p.IsSpecialName AndAlso
                    p.GetIndexParameters().Length = 0 AndAlso IsMemberAllowed(t, p) Then
                If sb.Length > 0 Then
                    sb.Append(" ")
                End If

                sb.Append(p.Name)
                vals.Add(p.GetValue(value, Nothing))
            End If
        Next

        If sb.Length > 0 Then
            Return _DynamicStructure.Create(Me, sb.ToString(), vals.ToArray())
        End If

        Return Nothing
    End Function

    Private appdomain_ As _AppDomain
    Private callbackimpl_ As ComCallbackImpl


    ''' <summary>
    ''' Runs its body once: a missing key reads as Nothing, so that check falls back to its default.
    ''' SetCallbacks hands the host this factory's own checks. Any exception is swallowed, delegates
    ''' already read stay set, and initdata_ is still cleared, so no later call retries.
    ''' </summary>
    Private Sub Initialize()
        If initdata_ Is Nothing Then Return

        Try
            allowbuiltin_ = DirectCast(initdata_("AllowBuiltin"), Func(Of String, Boolean))
            allowmember_ = DirectCast(initdata_("AllowMember"), Func(Of Type, MemberInfo, Boolean))
            allowtype_ = DirectCast(initdata_("AllowType"), Func(Of Type, Boolean))
            isdynamicallowed_ = DirectCast(initdata_("IsDynamicAllowed"), Func(Of Type, String, Boolean))
            throwterminatedexception_ = DirectCast(initdata_("ThrowTerminatedException"), Action(Of Exception))

            Dim setcallbacks As Action(Of Hashtable) = DirectCast(initdata_("SetCallbacks"), Action(Of Hashtable))

            If setcallbacks IsNot Nothing Then
                Dim ht As New Hashtable()

                ht.Add("IsBuiltinAllowed", New Func(Of String, Boolean)(AddressOf Me.IsBuiltinAllowed))
                ht.Add("IsMemberAllowed", New Func(Of Type, MemberInfo, Boolean)(AddressOf Me.IsMemberAllowed))
                ht.Add("IsResultAllowed", New Func(Of Type, Boolean)(AddressOf Me.IsResultAllowed))
                ht.Add("IsTypeAllowed", New Func(Of Type, Boolean)(AddressOf Me.IsTypeAllowed))

                setcallbacks.Invoke(ht)
            End If
        Catch
        End Try

        initdata_ = Nothing
    End Sub

    Friend Function IsDynamicAllowed(type As Type, name As String) As Boolean
        Initialize()
        Return Me.IsDynamicAllowed__(type, name)
    End Function

    Friend Function IsBuiltinAllowed(name As String) As Boolean
        Initialize()
        Return AllowBuiltin(name)
    End Function

    ''' <summary>
    ''' The host delegate decides when present. Otherwise no type, or a type from a non-scriptable
    ''' assembly, is allowed. A type from a scriptable assembly must be allowed, must have at least
    ''' one member with this name, and all such members must be allowed.
    ''' </summary>
    Private Function IsDynamicAllowed__(type As Type, name As String) As Boolean
        If isdynamicallowed_ IsNot Nothing Then
            Return isdynamicallowed_.Invoke(type, name)
        End If

        If type Is Nothing Then Return True

        If Not IsScriptable(type.Assembly) Then
            Return True
        End If

        If Not Me.IsTypeAllowed(type) Then
            Return False
        End If

        ' GetMember with only a name searches public members and matches case-sensitively.
        Dim infos() As MemberInfo = type.GetMember(name)
        If infos Is Nothing OrElse infos.Length = 0 Then
            Return False
        End If

        For Each info As MemberInfo In infos
            If Not IsMemberAllowed(type, info) Then Return False
        Next

        Return True
    End Function

    Friend Sub ClearCaches()
        ' Clears only this instance's caches; the shared assembly cache is kept.
        allowedtypes_.Clear()
        allowtypebusy_.Clear()
    End Sub

    Friend Function IsTypeAllowed(type As Type) As Boolean
        ' ByRef types are judged by their element type, and proxy types always pass. Only public
        ' top-level or public nested types of visible outer types that are not special-name reach
        ' the host check.
        If type.IsByRef Then
            type = type.GetElementType()
        End If

        If GetType(_TypeProxy).IsAssignableFrom(type) Then
            Return True
        End If

        ' Before the host check, the type must pass these visibility tests.
        If type.IsSpecialName Then Return False
        If type.IsNested Then
            If Not type.IsNestedPublic OrElse Not type.IsVisible Then Return False
        Else
            If Not type.IsPublic Then Return False
        End If

        Initialize()
        Return Me.AllowType(type)
    End Function

    ''' <summary>
    ''' A COM object the callback reports as a macro object is always allowed; the IUnknown obtained
    ''' for the query is released straight after. Everything else is judged by its runtime type.
    ''' </summary>
    Friend Function IsResultAllowed(obj As Object) As Boolean
        If obj Is Nothing Then Return True

        Dim type = obj.GetType()

        If type.IsCOMObject Then
            Dim i As IntPtr = Marshal.GetIUnknownForObject(obj)
            Dim b = callbackimpl_.IsMacroObject(i)

            Marshal.Release(i)

            If b Then
                Return True
            End If
        End If

        Return IsResultAllowed(type)
    End Function


    ''' <summary>
    ''' Unlike IsTypeAllowed, no visibility tests are applied; proxy types pass and everything else
    ''' goes to AllowType.
    ''' </summary>
    Friend Function IsResultAllowed(type As Type) As Boolean
        If GetType(_TypeProxy).IsAssignableFrom(type) Then Return True

        Initialize()
        Return Me.AllowType(type)
    End Function

    Private Function AllowBuiltin(name As String) As Boolean
        ' Without a host delegate every builtin is allowed.
        If allowbuiltin_ IsNot Nothing Then
            Return allowbuiltin_.Invoke(name)
        End If

        Return True
    End Function

    ''' <summary>
    ''' The host delegate decides when present. Otherwise arrays are judged by their element type,
    ''' and types from non-scriptable assemblies are allowed outright. A type already being checked
    ''' further up the stack counts as allowed, which ends cycles through generic arguments.
    ''' </summary>
    Private Function AllowType(type As Type) As Boolean
        If allowtype_ IsNot Nothing Then
            Return allowtype_.Invoke(type)
        End If

        If type.IsArray Then type = type.GetElementType()
        If Not IsScriptable(type.Assembly) Then Return True

        If allowtypebusy_.ContainsKey(type) Then
            Return True
        End If

        allowtypebusy_.Add(type, True)
        Dim result As Boolean = AllowTypeHelper(type)
        allowtypebusy_.Remove(type)
        Return result
    End Function

    ''' <summary>
    ''' Each decision is cached, including decisions that relied on the in-progress True from
    ''' AllowType.
    ''' </summary>
    Private Function AllowTypeHelper(type As Type) As Boolean
        Dim Allowed As Boolean = False
        If allowedtypes_.TryGetValue(type, Allowed) Then
            Return Allowed
        End If

        Allowed = AllowTypeHelper2(type)

        allowedtypes_.Add(type, Allowed)
        Return Allowed
    End Function

    Private Function AllowTypeHelper2(type As Type) As Boolean
        ' Open generic parameters are never allowed.
        If type.IsGenericParameter Then Return False

        ' A constructed generic type whose definition is allowed also needs every type argument
        ' allowed. The final answer is whether the type carries the scriptable attribute.
        If type.IsGenericType AndAlso Not type.IsGenericTypeDefinition AndAlso Me.IsTypeAllowed(type.GetGenericTypeDefinition()) Then
            For Each t As Type In type.GetGenericArguments()
                If Not IsTypeAllowed(t) Then Return False
            Next
        End If

        Return IsScriptable(type)
    End Function

    ''' <summary>
    ''' Applies visibility filters first: constructors and methods must be public, fields public,
    ''' and properties need at least one public accessor. Special-name members are rejected, and
    ''' nested types must be nested public. The host delegate or the scriptable rules then decide.
    ''' </summary>
    Friend Function IsMemberAllowed(type As Type, memberInfo As MemberInfo) As Boolean
        Select Case memberInfo.MemberType
            Case MemberTypes.Constructor
                Dim ci As ConstructorInfo = DirectCast(memberInfo, ConstructorInfo)
                If Not ci.IsPublic Then Return False
            Case MemberTypes.Method
                Dim mi As MethodInfo = DirectCast(memberInfo, MethodInfo)
                If Not mi.IsPublic OrElse mi.IsSpecialName Then Return False
            Case MemberTypes.Field
                Dim fi As FieldInfo = DirectCast(memberInfo, FieldInfo)
                If Not fi.IsPublic OrElse fi.IsSpecialName Then Return False
            Case MemberTypes.Property
                Dim pi As PropertyInfo = DirectCast(memberInfo, PropertyInfo)
                If pi.IsSpecialName Then Return False

                If (pi.GetGetMethod() Is Nothing OrElse Not pi.GetGetMethod().IsPublic) AndAlso
                        (pi.GetSetMethod() Is Nothing OrElse Not pi.GetSetMethod().IsPublic) Then
                    Return False
                End If

            Case MemberTypes.[Event]
                Dim ei As EventInfo = DirectCast(memberInfo, EventInfo)
                If ei.IsSpecialName Then Return False
            Case MemberTypes.NestedType
                Dim nt As Type = DirectCast(memberInfo, Type)
                If Not nt.IsNestedPublic Then Return False
        End Select

        Initialize()
        Return Me.AllowMember(type, memberInfo)
    End Function

    ''' <summary>
    ''' The host delegate decides when present. Members of types in non-scriptable assemblies are
    ''' allowed. A member check started while another is running returns False, the opposite of
    ''' AllowType's in-progress rule.
    ''' </summary>
    Private Function AllowMember(type As Type, memberInfo As MemberInfo) As Boolean
        If allowmember_ IsNot Nothing Then
            Return allowmember_.Invoke(type, memberInfo)
        End If

        If Not IsScriptable(type.Assembly) Then Return True

        If allowmemberbusy_ Then
            Return False
        End If

        allowmemberbusy_ = True
        Dim result As Boolean = AllowMemberHelper(type, memberInfo)
        allowmemberbusy_ = False
        Return result
    End Function

    ''' <summary>
    ''' The type and the types in the member's signature must all be allowed. Enum members and
    ''' members declared on a scriptable type pass. A member declared on the type being checked but
    ''' not scriptable fails. An inherited member is judged again against its declaring type, so a
    ''' base-class method reached through a derived type is checked on the base.
    ''' </summary>
    Private Function AllowMemberHelper(type As Type, memberInfo As MemberInfo) As Boolean
        If Not IsTypeAllowed(type) Then Return False

        Select Case memberInfo.MemberType
            Case MemberTypes.Constructor
                Dim ci As ConstructorInfo = DirectCast(memberInfo, ConstructorInfo)
                If Not AllowMemberHelper2(ci.GetParameters()) Then Return False
                Exit Select
            Case MemberTypes.Method
                Dim mi As MethodInfo = DirectCast(memberInfo, MethodInfo)
                If Not IsTypeAllowed(mi.ReturnType) Then Return False
                If Not AllowMemberHelper2(mi.GetParameters()) Then Return False
                Exit Select
            Case MemberTypes.Field
                Dim fi As FieldInfo = DirectCast(memberInfo, FieldInfo)
                If Not IsTypeAllowed(fi.FieldType) Then Return False
                Exit Select
            Case MemberTypes.Property
                Dim pi As PropertyInfo = DirectCast(memberInfo, PropertyInfo)
                If Not IsTypeAllowed(pi.PropertyType) Then Return False
                Exit Select
        End Select

        If memberInfo.DeclaringType.IsEnum Then Return True
        If IsScriptable(memberInfo.DeclaringType) Then Return True
        If type Is memberInfo.DeclaringType Then Return False

        Dim parent = memberInfo.DeclaringType

        Return AllowMemberHelper(parent, memberInfo)
    End Function

    ''' <summary>
    ''' Every parameter type must be allowed, and a ByRef Object parameter is rejected outright.
    ''' </summary>
    Private Function AllowMemberHelper2(pis As ParameterInfo()) As Boolean
        If pis IsNot Nothing Then
            For Each pi As ParameterInfo In pis
                Dim pit = pi.ParameterType

                If Not IsTypeAllowed(pit) Then Return False
                If pit.IsByRef AndAlso pit.GetElementType() Is GetType(Object) Then Return False
            Next
        End If

        Return True
    End Function

End Class
