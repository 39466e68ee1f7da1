' Builds a fresh Host per test, turns lambdas into script procedures through its callback and
' passes them where .NET expects delegates: as FindAll predicates and Sort comparisons through
' late-bound InvokeMember, through a member picked by Validate, and as CollectionChanged handlers
' hooked via ManageNetDelegates. Results are read back by unboxing with GetValueRaw. Failures come
' back in an ex box or reach the ThrowTerminatedException entry of the factory's init data. Events
' raised on another thread are held until FirePendingEvent, and a script object is cast to
' IComparer with ModuleCast.
Imports System.Collections.ObjectModel
Imports System.Collections.Specialized
Imports System.Runtime.InteropServices
Imports System.Threading

''' <summary>
''' Script procedures as delegates and event handlers, and script objects as .NET interfaces,
''' joined as the host joins them with the stand-in's script procedures and objects.
''' </summary>
Public Class DelegateTests

    ''' <summary>
    ''' A script procedure as the host boxes it: the object behind its IDispatch pointer.
    ''' </summary>
    Private Shared Function ProcedureBox(h As Host, body As Func(Of Object(), Object)) As INetBox
        ' MakeScriptProcedure yields a raw COM pointer, and GetObjectForIUnknown gets the object
        ' behind it before Box wraps it, so the library is handed that object rather than the
        ' lambda.
        Return h.Box(Marshal.GetObjectForIUnknown(h.Callback.MakeScriptProcedure(body)))
    End Function

    ''' <summary>
    ''' Each call makes a new procedure that reads only its first argument, so 4 gives -1 and 3
    ''' gives 0.
    ''' </summary>
    Private Shared Function Evens(h As Host) As INetBox
        ' Gives -1 for True, as a BASIC script does.
        Return ProcedureBox(h, Function(a) If(CInt(a(0)) Mod 2 = 0, -1, 0))
    End Function

    <Fact>
    Public Sub LateBoundCallPassesScriptProcedureAsPredicate()
        Dim h As New Host()
        Dim list As New List(Of Integer) From {1, 2, 3, 4}
        ' With {1, 2, 3, 4} the result is {2, 4} only if the -1 answers for 2 and 4 count as True
        ' and the 0 answers as False.
        Dim result As INetBox = h.Invoke(h.Resolve("System.Collections.Generic.List`1[System.Int32]"), h.Box(list), "FindAll", 0, Evens(h))
        Assert.Equal(New Integer() {2, 4}, DirectCast(result.GetValueRaw(), List(Of Integer)).ToArray())
    End Sub

    ''' <summary>
    ''' The procedure fits Sort(Comparison(Of T)), not the first candidate, Sort(IComparer(Of T));
    ''' three strings fit no overload.
    ''' </summary>
    <Fact>
    Public Sub LateBoundCallTriesEveryOverload()
        Dim h As New Host()
        Dim lt As INetType = h.Resolve("System.Collections.Generic.List`1[System.Int32]")
        Dim list As INetBox = h.Box(New List(Of Integer) From {4, 9, 1, 7})
        ' The comparison answers second minus first, so for (4, 9) it gives 5, 4 sorts after 9,
        ' and the list ends descending.
        h.Invoke(lt, list, "Sort", 0, ProcedureBox(h, Function(a) CInt(a(1)) - CInt(a(0))))
        Assert.Equal(New Integer() {9, 7, 4, 1}, DirectCast(list.GetValueRaw(), List(Of Integer)).ToArray())
        Dim hint As Integer, ex As INetBox = Nothing
        ' InvokeMember is called directly rather than through Host.Invoke so the failure stays in
        ' ex instead of being thrown.
        lt.InvokeMember(list, h.Context, "Sort", 0, {h.Box("a"), h.Box("b"), h.Box("c")}, Nothing, hint, ex)
        Assert.IsType(Of MissingMethodException)(ex.GetValue())
    End Sub

    <Fact>
    Public Sub ScriptProcedureExceptionGoesToThrowTerminatedException()
        Dim h As New Host()
        Dim caught As Exception = Nothing
        ' The init data is used as a Hashtable; the Action stored under ThrowTerminatedException
        ' keeps the procedure's exception for the test to read.
        DirectCast(h.Factory.GetInitData(), Hashtable)("ThrowTerminatedException") = New Action(Of Exception)(Sub(e) caught = e)
        Dim failing As INetBox = ProcedureBox(h, Function(a)
                                                     Throw New InvalidOperationException("script error")
                                                 End Function)
        ' The predicate throws for the single element, yet FindAll still returns an empty list and
        ' Host.Invoke finds nothing in ex to throw.
        Dim result As INetBox = h.Invoke(h.Resolve("System.Collections.Generic.List`1[System.Int32]"), h.Box(New List(Of Integer) From {1}), "FindAll", 0, failing)
        Assert.Empty(DirectCast(result.GetValueRaw(), List(Of Integer)))
        Assert.Equal("script error", caught.Message)
    End Sub

    <Fact>
    Public Sub EarlyBoundCallPassesScriptProcedureAsPredicate()
        Dim h As New Host()
        Dim lt As INetType = h.Resolve("System.Collections.Generic.List`1[System.Int32]")
        Dim latebound As Boolean
        ' Validate takes the argument types plus a parallel array of codes and reports through
        ' latebound whether binding was deferred; False means a concrete FindAll member came back.
        Dim member As INetMember = lt.Validate(h.Context, "FindAll", 0, {h.Resolve("System.Object")}, {&H5F00001}, Nothing, latebound)
        Assert.False(latebound)
        Dim args() As INetBox = {Evens(h)}
        Dim byrefs As Integer, nullable As Boolean, ex As INetBox = Nothing
        ' Unlike the type-level call, the member's InvokeMember takes no name or context; ex is
        ' rethrown so a failure shows its own exception.
        Dim result As INetBox = member.InvokeMember(h.Box(New List(Of Integer) From {1, 2, 3, 4}), 0, args, byrefs, nullable, ex)
        If ex IsNot Nothing Then Throw DirectCast(ex.GetValueRaw(), Exception)
        Assert.Equal(New Integer() {2, 4}, DirectCast(result.GetValueRaw(), List(Of Integer)).ToArray())
        ' Pick(a, Predicate) is found past the ParamArray overload with fewer parameters.
        Dim it As INetType = h.Resolve("System.Int32")
        ' The sample type comes from CallTests.WithSample, and the second code is the one used for
        ' FindAll, so the match has to be the overload whose parameter 1 is a Predicate.
        member = CallTests.WithSample(h).Validate(h.Context, "Pick", 0, {it, h.Resolve("System.Object")}, {it.VT, &H5F00001}, Nothing, latebound)
        Assert.StartsWith("System.Predicate`1", member.ParamterNetType(1).Name)
    End Sub

    ''' <summary>
    ''' Adds (or removes) a recording procedure as handler of an ObservableCollection's
    ''' CollectionChanged event, as the host does. The same pointer gives the same hookup.
    ''' </summary>
    Private Shared Sub HookCollectionChanged(coll As INetBox, ptr As IntPtr, add As Boolean)
        ' The event name is given in lower case, and the delegate that ManageNetDelegates returns
        ' for ptr and ev is added when add is True and removed otherwise.
        Dim ev As INetBox = coll.GetEventInfo("collectionchanged")
        ' cache is Nothing on each call, so nothing is carried between calls on this side.
        Dim cache As INetBox = Nothing
        coll.AddRemoveHandler(ev, coll.ManageNetDelegates(cache, ptr, ev), add)
    End Sub

    Private Shared Function Recorder(h As Host, heard As List(Of Object())) As IntPtr
        ' The argument array is stored as it arrives, so heard(n)(0) is the sender and heard(n)(1)
        ' the event arguments.
        Return h.Callback.MakeScriptProcedure(Function(a)
                                                  heard.Add(a)
                                                  Return Nothing
                                              End Function)
    End Function

    <Fact>
    Public Sub HandlerRunsWithEventArgumentsUntilRemovedOrReleased()
        Dim h As New Host()
        Dim c As New ObservableCollection(Of String)
        Dim coll As INetBox = h.Box(c)
        Dim heard As New List(Of Object())
        Dim ptr As IntPtr = Recorder(h, heard)
        HookCollectionChanged(coll, ptr, True)
        ' A second add with the same pointer must not double the handler: one Add is heard once.
        HookCollectionChanged(coll, ptr, True)
        c.Add("a")
        Assert.Equal(1, heard.Count)
        Assert.Same(c, heard(0)(0))
        Assert.Equal("a", DirectCast(heard(0)(1), NotifyCollectionChangedEventArgs).NewItems(0))
        ' After the removal, adding "b" leaves the count at 1.
        HookCollectionChanged(coll, ptr, False)
        c.Add("b")
        Assert.Equal(1, heard.Count)
        HookCollectionChanged(coll, ptr, True)
        ' After a fresh add, ReleaseNetDelegates drops the handler too, so "c" goes unheard.
        coll.ReleaseNetDelegates()
        c.Add("c")
        Assert.Equal(1, heard.Count)
    End Sub

    <Fact>
    Public Sub EventFromAnotherThreadWaitsForFirePendingEvent()
        Dim h As New Host()
        Dim c As New ObservableCollection(Of String)
        Dim heard As New List(Of Object())
        HookCollectionChanged(h.Box(c), Recorder(h, heard), True)
        ' Both Adds run on another thread that is joined before the check, so nothing is heard
        ' until the test thread calls FirePendingEvent.
        Dim raiser As New Thread(Sub()
                                     c.Add("a")
                                     c.Add("b")
                                 End Sub)
        raiser.Start()
        raiser.Join()
        Assert.Empty(heard)
        ' The first call reports True and the second False; after them both events are in heard
        ' with "b" last, and a further call still finds nothing.
        Assert.True(h.Factory.FirePendingEvent())
        Assert.False(h.Factory.FirePendingEvent())
        Assert.Equal(2, heard.Count)
        Assert.Equal("b", DirectCast(heard(1)(1), NotifyCollectionChangedEventArgs).NewItems(0))
        Assert.False(h.Factory.FirePendingEvent())
    End Sub

    <Fact>
    Public Sub ModuleCastScriptObjectSortsAsIComparer()
        Dim h As New Host()
        Dim comparer As INetType = h.Resolve("System.Collections.IComparer")
        ' MakeScriptObject is given the comparer type's code, and ModuleCast returns a box whose
        ' raw value is used directly as the comparer.
        Dim punk As IntPtr = h.Callback.MakeScriptObject(New DescendingScriptObject(), comparer.VT)
        Dim cast As INetBox = h.Factory.ModuleCast(punk, comparer)
        Dim arr() As Integer = {2, 3, 1}
        ' DirectCast succeeds only if the cast box's raw value really implements IComparer, and
        ' Array.Sort then calls into the script object.
        Array.Sort(arr, DirectCast(cast.GetValueRaw(), System.Collections.IComparer))
        Assert.Equal(New Integer() {3, 2, 1}, arr)
    End Sub

    <Fact>
    Public Sub ValidateDelegateMatchesReturnAndParameterTypes()
        Dim h As New Host()
        Dim pred As INetType = h.Resolve("System.Predicate`1[System.Int32]")
        Dim b As INetType = h.Resolve("System.Boolean"), i As INetType = h.Resolve("System.Int32")
        Dim s As INetType = h.Resolve("System.String"), o As INetType = h.Resolve("System.Object")
        ' The arrays list the return type first, then the parameters: Predicate(Of Int32) accepts
        ' Boolean with Int32 or Object, but not a String return, a String parameter or a missing
        ' parameter.
        Assert.True(pred.ValidateDelegate({b, i}, {b.VT, i.VT}))
        Assert.True(pred.ValidateDelegate({b, o}, {b.VT, o.VT}))
        Assert.False(pred.ValidateDelegate({s, i}, {s.VT, i.VT}))
        Assert.False(pred.ValidateDelegate({b, s}, {b.VT, s.VT}))
        Assert.False(pred.ValidateDelegate({b}, {b.VT}))
        Dim handler As INetType = h.Resolve("System.EventHandler")
        Dim e As INetType = h.Resolve("System.EventArgs")
        ' EventHandler returns nothing, so a 0 code in the return slot matches while Object's code
        ' there does not.
        Assert.True(handler.ValidateDelegate({o, o, e}, {0, o.VT, e.VT}))
        Assert.False(handler.ValidateDelegate({o, o, e}, {o.VT, o.VT, e.VT}))
    End Sub

End Class

''' <summary>
''' A script object standing for a module that implements IComparer: it orders largest first and
''' answers in a Long, as a script may.
''' </summary>
Public Class DescendingScriptObject
    ''' <summary>
    ''' Compare answers y minus x as a Long, so for x = 2 and y = 3 it gives 1 and ranks 2 after 3.
    ''' </summary>
    Public Function Compare(x As Object, y As Object) As Object
        Return CLng(y) - CLng(x)
    End Function
End Class
