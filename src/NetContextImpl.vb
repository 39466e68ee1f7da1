' Resolves type, member and extension-method names against a chain of assembly reference lists and
' import prefixes, and builds the completion and description text that NetNames returns. Each
' NetContextImpl keeps two reference lists (system and user, the user list ending in a dynamic
' part), its own imports and an optional parent context. Most lookups walk list 0, then list 1,
' then the parent. Results are memoized in per-context dictionaries that AddAssembly, AddImport
' and AttachParent clear. NetNames decodes flag bits and prefix text, then calls BuildNetNames on
' this context and each ancestor to fill one shared dictionary. ResolveNetTypeImpl turns a name,
' possibly with generic arguments or proxy markers, into a NetTypeImpl through factoryimpl_.
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Xml

''' <summary>
''' Inheriting MarshalByRefObject means a caller in another application domain reaches this object
''' through a proxy rather than receiving a copy. The Guid attribute fixes the class identifier that
''' COM sees.
''' </summary>
<Guid("876B6B47-D19D-1110-90D8-EBE5403FFF72")> _
Public Class NetContextImpl
  Inherits System.MarshalByRefObject

  ''' <summary>
  ''' Supplies type and member filtering (IsTypeAllowed, IsMemberAllowed), name adjustment, proxy
  ''' types and overload resolution; it is assigned only in the constructor.
  ''' </summary>
  Private factoryimpl_ As NetFactoryImpl
  ''' <summary>
  ''' Set by AttachParent. Lookups of types, members, extension methods, assemblies and imports
  ''' recurse up this chain, and ClearCaches walks up it too.
  ''' </summary>
  Private parentcontextimpl_ As NetContextImpl
  ''' <summary>
  ''' Index 0 holds references added with User=0 (the system list) and index 1 those added with
  ''' User=1 or 2. An entry carries either a loaded assembly or, when only a string was supplied,
  ''' reference text with assemb Nothing; most loops skip the latter.
  ''' </summary>
  Private references_() As List(Of Reference) = {New List(Of Reference)(), New List(Of Reference)()}
  ''' <summary>
  ''' Number of entries added to list 0 with Sys=1. A clear of list 0 with Sys other than 1
  ''' truncates the list back to this length. E.g. A and B added with Sys=1, then C with Sys=0:
  ''' syscount_ is 2 and the clear leaves {A, B}.
  ''' </summary>
  Private syscount_ As Integer
  ''' <summary>
  ''' Index in list 1 where dynamic (User=2) entries begin; Integer.MaxValue means there are none.
  ''' ResolveAssembly and AnyPathBasedAssemblies stop before this index, and a User=2 clear removes
  ''' everything from it to the end.
  ''' </summary>
  Private firstdyn_ As Integer = Integer.MaxValue
  ''' <summary>
  ''' Imports owned by this context alone and changed by AddImport; BuildImportDefs merges them with
  ''' every ancestor's.
  ''' </summary>
  Private importdefs_ As New ImportDefs("", False)

  ''' <summary>
  ''' Keyed by the exact text passed to FindType, a leading ";" included. A value of Nothing marks
  ''' an ambiguous name; names that were not found are not stored.
  ''' </summary>
  Private findtypecache_ As New Dictionary(Of String, Type)
  ''' <summary>
  ''' Keyed by "Type:Member" text. Nothing marks no match and GetType(Void) marks an ambiguous one,
  ''' which is the reverse of findtypecache_, where Nothing means ambiguous.
  ''' </summary>
  Private findmembercache_ As New Dictionary(Of String, Type)
  ''' <summary>
  ''' Keyed by assembly full name, receiver type's assembly-qualified name and import prefix, joined
  ''' with "|". A Nothing value records that no module matched, so negative results are not
  ''' recomputed.
  ''' </summary>
  Private findextendcache_ As New Dictionary(Of String, Type())
  Private globalimports_ As String ' the _imports setting corresponding to the globals in globalfindmembercache_
  Private globalfindmembercache_ As New Dictionary(Of String, Type) ' does not include local _imports
  ''' <summary>
  ''' Filled only through QuickValidationAdd and emptied with the other caches.
  ''' </summary>
  Private validationcache_ As New Dictionary(Of String, Validation)
  ''' <summary>
  ''' Per-assembly type lists after IsTypeAllowed filtering, built by GetAllowedTypes.
  ''' </summary>
  Private allowedtypecache_ As New Dictionary(Of Reflection.Assembly, Type())

  ''' <summary>
  ''' Single-entry cache: the assembly whose documentation was last requested and its loaded XML,
  ''' which is Nothing when no file was found. A request for another assembly replaces both.
  ''' </summary>
  Private docassembcache_ As Reflection.Assembly
  Private docxdoccache_ As XmlDocument

  Sub New(ByVal factoryimpl As NetFactoryImpl)
    factoryimpl_ = factoryimpl
  End Sub

  ''' <summary>
  ''' globalfindmembercache_ is cleared here too; FindMember also resets it when the prefix list
  ''' changes.
  ''' </summary>
  Friend Sub ClearCache()
    ' Only this context is cleared here; ClearCaches also clears the factory and the ancestors.
    ' The documentation cache is not touched.
    findtypecache_.Clear()
    findmembercache_.Clear()
    globalfindmembercache_.Clear()
    findextendcache_.Clear()
    validationcache_.Clear()
    allowedtypecache_.Clear()
  End Sub

  ' Returns index of comma separator starting at 1-based i. 0 if not found.
  Private Shared Function FindComma(ByVal s As String, ByVal i As Integer) As Integer
    ' Positions are 1-based and the loop stops at Len(s)-1, so a comma in the last position is not
    ' found. E.g. "a(b,c),d" from 1 skips the comma inside the parentheses and returns 7. An
    ' unmatched ")" before any top-level comma gives 0.
    Dim nesting As Integer
    While i < Len(s)
      Select Case s(i - 1)
        Case ","c
          If nesting = 0 Then Return i
        Case "("c
          nesting = nesting + 1
        Case ")"c
          nesting = nesting - 1
          If nesting < 0 Then Return 0
      End Select
      i = i + 1
    End While
    Return 0
  End Function

  Friend Shared Function GetCoClass(ByVal type As Type) As Type
    ' Only imported COM types are examined. The result is the first implemented interface that
    ' carries a CoClassAttribute, not the class that attribute names.
    If type.IsImport Then
      For Each t As Type In type.GetInterfaces()
        If GetCoClassImplementation(t) IsNot Nothing Then Return t
      Next
    End If
    Return Nothing
  End Function

  Friend Shared Function GetCoClassImplementation(ByVal type As Type) As Type
    ' Attributes inherited from base types are not considered; without the attribute the result is
    ' Nothing.
    Dim a() As Object = type.GetCustomAttributes(GetType(CoClassAttribute), False)
    If a IsNot Nothing AndAlso a.Length > 0 Then Return DirectCast(a(0), CoClassAttribute).CoClass
    Return Nothing
  End Function

  Friend Function GetExtensionMethod(ByVal type As Type, ByVal name As String, ByVal pts() As Type, ByVal InvokeKind As Short) As Reflection.MethodInfo
    ' Searches with the imports of this context and every ancestor, without the default imports.
    Return GetExtensionMethod(type, AllImportDefs(False).Imps, name, pts, InvokeKind)
  End Function

  ''' <summary>
  ''' Finds the extension method that overload resolution would pick for a call name(pts) on a
  ''' receiver of type. Candidates come from each reference in list order, then each import prefix,
  ''' then the parent context. The first candidate that FindMember_ resolves to itself is returned.
  ''' </summary>
  Friend Function GetExtensionMethod(ByVal type As Type, ByVal importprefixs As List(Of String), ByVal name As String, ByVal pts() As Type, ByVal InvokeKind As Short) As Reflection.MethodInfo
    For pass As Integer = 0 To 1
      For Each ref As Reference In references_(pass)
        Dim assemb As Reflection.Assembly = ref.assemb
        If assemb Is Nothing Then Continue For
        For Each importprefix As String In importprefixs
          Dim Extms() As Reflection.MethodInfo = GetExtensionMethods(assemb, type, importprefix, name)
          If Extms IsNot Nothing Then
            For Each Extm As Reflection.MethodInfo In Extms
              ' The lookup signature puts the extension's receiver parameter type first, then the
              ' call's argument types. E.g. pts {Integer} for an extension Foo(s As String, n As
              ' Integer) gives newpts {String, Integer}.
              Dim newpts(UBound(pts) + 1) As Type
              Dim eps() As Reflection.ParameterInfo = Extm.GetParameters()
              newpts(0) = eps(0).ParameterType
              For i As Integer = 1 To UBound(newpts)
                newpts(i) = pts(i - 1)
                ' A ByRef parameter needs a ByRef type in the lookup signature, as for other methods.
                If i < eps.Length AndAlso eps(i).ParameterType.IsByRef AndAlso Not newpts(i).IsByRef Then newpts(i) = newpts(i).MakeByRefType()
              Next
              Dim flags As Reflection.BindingFlags = BindingFlags.IgnoreCase Or BindingFlags.[Static] Or BindingFlags.[Public] Or BindingFlags.InvokeMethod Or BindingFlags.OptionalParamBinding
              Dim declaringtype As Type = Extm.DeclaringType
              ' Overload resolution runs over the public static methods of the candidate's
              ' declaring type. A candidate is taken only when that resolution lands on it, so one
              ' that loses to another overload in the same module is skipped.
              Dim found As Reflection.MemberInfo = factoryimpl_.FindMember_(declaringtype, Nothing, flags, name, newpts, InvokeKind, True)
              ' A generic candidate was constructed for the receiver by GetExtensionMethod(mi,
              ' type), so it is compared through its generic definition.
              Dim compare As Reflection.MemberInfo = If(Extm.IsGenericMethod AndAlso Not Extm.IsGenericMethodDefinition, Extm.GetGenericMethodDefinition(), Extm)
              If found Is compare Then
                Return Extm
              End If
            Next
          End If
        Next
      Next
    Next
    ' Reached only when no reference in this context matched; the same import prefixes are passed
    ' on.
    If parentcontextimpl_ IsNot Nothing Then Return parentcontextimpl_.GetExtensionMethod(type, importprefixs, name, pts, InvokeKind)
    Return Nothing
  End Function

  ''' <summary>
  ''' Returns mi, or a constructed form of it, when mi is an extension method whose first parameter
  ''' accepts type; otherwise Nothing. A failure to read the parameters counts as no match.
  ''' </summary>
  Private Shared Function GetExtensionMethod(ByVal mi As Reflection.MethodInfo, ByVal type As Type) As Reflection.MethodInfo
    Dim Attrs() As Object = mi.GetCustomAttributes(GetType(System.Runtime.CompilerServices.ExtensionAttribute), False)
    If Attrs Is Nothing OrElse Attrs.Length = 0 Then Return Nothing
    Dim Parms() As System.Reflection.ParameterInfo = Nothing
    Try
      Parms = mi.GetParameters()
    Catch
    End Try
    If Parms Is Nothing OrElse Parms.Length = 0 Then Return Nothing
    Dim type0 As Type = Parms(0).ParameterType
    ' Only generic methods with exactly one type parameter and a generic receiver parameter are
    ' handled. The type argument is the receiver's element type for an array, or its single
    ' generic argument otherwise. E.g. Foo(Of T)(x As IEnumerable(Of T)) with receiver Integer()
    ' becomes Foo(Of Integer), while a Dictionary(Of K, V) receiver gives Nothing.
    If mi.IsGenericMethodDefinition AndAlso mi.GetGenericArguments().Length > 0 Then
      If mi.GetGenericArguments().Length > 1 OrElse Not type0.IsGenericType Then Return Nothing
      Dim elemtype As Type = Nothing
      If type.IsArray Then
        elemtype = type.GetElementType()
      ElseIf type.IsGenericType AndAlso type.GetGenericArguments().Length = 1 Then
        elemtype = type.GetGenericArguments()(0)
      Else
        Return Nothing
      End If
      Try
        ' MakeGenericMethod throws when the inferred argument violates a constraint, and that case
        ' is treated as no match.
        mi = mi.MakeGenericMethod(New Type() {elemtype})
      Catch
        Return Nothing
      End Try
      type0 = mi.GetParameters()(0).ParameterType
    End If
    If Not NetTypeImpl.IsAssignableFrom(type0, type) Then Return Nothing
    Return mi
  End Function

  ''' <summary>
  ''' Collects the public static methods named name that apply to type, from the modules in assemb
  ''' that importprefix selects. The name test ignores case, and an empty name accepts every method.
  ''' The result is Nothing rather than an empty array when nothing applies.
  ''' </summary>
  Private Function GetExtensionMethods(ByVal assemb As Reflection.Assembly, ByVal type As Type, ByVal importprefix As String, ByVal name As String) As Reflection.MethodInfo()
    Dim Exts() As Type = GetExtensionModules(assemb, type, importprefix)
    If Exts Is Nothing Then Return Nothing
    Dim Mis As New List(Of Reflection.MethodInfo)
    For Each Ext As Type In Exts
      For Each m As Reflection.MethodInfo In Ext.GetMethods(Reflection.BindingFlags.Static Or Reflection.BindingFlags.[Public])
        If String.IsNullOrEmpty(name) OrElse String.Compare(name, m.Name, True) = 0 Then
          Dim mi As Reflection.MethodInfo = GetExtensionMethod(m, type)
          If mi IsNot Nothing Then Mis.Add(mi)
        End If
      Next
    Next
    Return If(Mis.Count = 0, Nothing, Mis.ToArray())
  End Function

  Private Function GetExtensionModules(ByVal assemb As Reflection.Assembly, ByVal type As Type, ByVal imp As String) As Type()
    ' Since this function has to search every type in the assembly to determine if it has extension methods, with decent performance, we use a cache.
    Dim Attrs() As Object = assemb.GetCustomAttributes(GetType(System.Runtime.CompilerServices.ExtensionAttribute), False)
    If Attrs Is Nothing OrElse Attrs.Length = 0 Then Return Nothing
    Dim key As String = assemb.FullName & "|" & type.AssemblyQualifiedName & "|" & imp
    Dim Mods As Type() = Nothing
    ' TryGetValue also returns True for a stored Nothing, so a cached negative result returns at
    ' once.
    If findextendcache_.TryGetValue(key, Mods) Then Return Mods
    Dim mods_ As New List(Of Type)
    Dim M As Type = Nothing
    ' When imp exactly names a type in assemb, that type is the only candidate module. Otherwise
    ' every allowed type that IsImportedModule relates to imp is checked.
    If Not String.IsNullOrEmpty(imp) Then M = assemb.GetType(imp)
    If M IsNot Nothing Then
      If IsExtensionModule(M, type) Then mods_.Add(M)
    Else
      For Each M In GetAllowedTypes(assemb)
        If IsImportedModule(M, imp) AndAlso IsExtensionModule(M, type) Then mods_.Add(M)
      Next
    End If
    Mods = If(mods_.Count = 0, Nothing, mods_.ToArray())
    findextendcache_.Add(key, Mods)
    Return Mods
  End Function

  ''' <summary>
  ''' True when either name, with "." appended, is a prefix of the other, ignoring case; only the
  ''' shorter length is compared. E.g. FullName "A.B.Ext" with imp "A.B" compares "A.B." with "A.B."
  ''' and matches, while "A.BC.X" compares "A.BC" with "A.B." and does not. An empty imp becomes "."
  ''' and matches only a name starting with ".".
  ''' </summary>
  Private Shared Function IsImportedModule(ByVal t As Type, ByVal imp As String) As Boolean
    Dim impt As String = t.FullName + "."
    imp += "."
    Dim len_ As Integer = Len(impt)
    If Len(imp) < len_ Then len_ = Len(imp)
    Return StrComp(Left(impt, len_), Left(imp, len_), CompareMethod.Text) = 0
  End Function

  Private Shared Function IsExtensionModule(ByVal t As Type, ByVal type As Type) As Boolean
    ' An extension module must be a public, top-level class, and one applicable method is enough.
    If t.IsPublic AndAlso t.IsClass AndAlso Not t.IsNested Then
      For Each m As Reflection.MethodInfo In t.GetMethods(BindingFlags.Static Or BindingFlags.[Public])
        If GetExtensionMethod(m, type) IsNot Nothing Then Return True
      Next
    End If
    Return False
  End Function

  ''' <summary>
  ''' This context's imports are added before each ancestor's. AddDefault adds whatever ImportDefs
  ''' treats as its defaults.
  ''' </summary>
  Private Function AllImportDefs(ByVal AddDefault As Boolean) As ImportDefs
    Dim importdefs As New ImportDefs("", False)
    BuildImportDefs(importdefs)
    If AddDefault Then importdefs.AddDefault()
    Return importdefs
  End Function

  ''' <summary>
  ''' With useallimports False only the empty prefix is used, so names must be fully qualified.
  ''' </summary>
  Private Function AllImportPrefixs(ByVal useallimports As Boolean) As List(Of String)
    If useallimports Then Return AllImportDefs(True).Imps
    Return New List(Of String) From {""}
  End Function

  ' for tokenizing, don't modify imports parms
  Public Function QuickValidation(ByVal key As String) As Validation
    ' A miss returns Nothing; this method never adds a key.
    Dim validation As Validation = Nothing
    If validationcache_.TryGetValue(key, validation) Then Return validation
    Return Nothing
  End Function

  Public Sub QuickValidationAdd(ByVal key As String, ByVal validation As Validation)
    ' Dictionary.Add throws on a key that is already present, so this must follow a
    ' QuickValidation miss for the same key.
    validationcache_.Add(key, validation)
  End Sub

  ''' <summary>
  ''' AssemblyResolve handler that AddAssembly attaches while any path-based assembly is referenced.
  ''' Only non-GAC assemblies in list 0 and in the non-dynamic part of list 1 are offered, and only
  ''' on an exact, case-sensitive full-name match. Returning Nothing leaves the load unresolved by
  ''' this handler.
  ''' </summary>
  Public Function ResolveAssembly(ByVal sender As Object, ByVal args As ResolveEventArgs) As System.Reflection.Assembly
    For pass As Integer = 0 To 1 ' look in System/Dynamic
      Dim len_ As Integer = references_(pass).Count
      If pass = 1 AndAlso firstdyn_ < len_ Then len_ = firstdyn_
      For i As Integer = 0 To len_ - 1
        Dim assemb As Reflection.Assembly = references_(pass)(i).assemb
        ' we check if user-specified
        If assemb IsNot Nothing AndAlso Not assemb.GlobalAssemblyCache AndAlso assemb.FullName = args.Name Then
          Return assemb
        End If
      Next
    Next
    Return Nothing
  End Function

  Private Sub BuildImportDefs(ByVal importdefs As ImportDefs)
    ' This context's imports go in before the parent's, and the recursion continues to the root.
    importdefs.Add(importdefs_)
    If parentcontextimpl_ IsNot Nothing Then parentcontextimpl_.BuildImportDefs(importdefs)
  End Sub

  ''' <summary>
  ''' Adds every public member of t that matches flags. Bit &amp;H10000 selects static members,
  ''' otherwise instance members. Bit &amp;H40000 selects events instead of other members, and bit
  ''' &amp;H100000 adds prototypes instead of names.
  ''' </summary>
  Private Sub AddNetMembers(ByVal dict As Dictionary(Of String, String), ByVal importdefs As ImportDefs, ByVal flags As Integer, ByVal t As Type, ByVal extend As Boolean)
    Dim flags_ As Reflection.BindingFlags = BindingFlags.IgnoreCase Or BindingFlags.[Public] Or BindingFlags.FlattenHierarchy
    If (flags And &H10000) <> 0 Then
      flags_ = flags_ Or BindingFlags.[Static]
    Else
      flags_ = flags_ Or BindingFlags.Instance
    End If
    ' A COM object type contributes members only through its interfaces, which are handled below.
    If Not t.IsCOMObject Then
      For Each m As Reflection.MemberInfo In t.GetMembers(flags_)
        Dim allowed As Boolean = factoryimpl_.IsMemberAllowed(t, m)
        ' Nested types are listed only in the static listing.
        If (flags And &H10000) = 0 Then
          Select Case m.MemberType
            Case Reflection.MemberTypes.NestedType
              allowed = False
          End Select
        End If
        If allowed Then
          ' Members marked EditorBrowsable Never are hidden from the listing.
          For Each attr As System.ComponentModel.EditorBrowsableAttribute In m.GetCustomAttributes(GetType(System.ComponentModel.EditorBrowsableAttribute), True)
            If attr.State = ComponentModel.EditorBrowsableState.[Never] Then allowed = False : Exit For
          Next
          ' The comparison keeps only events when bit &H40000 is set and only non-events when it
          ' is clear.
          If allowed AndAlso (m.MemberType = MemberTypes.Event) = ((flags And &H40000) <> 0) Then
            If (flags And &H100000) <> 0 Then
              AddNetMemberPrototype(dict, importdefs, flags, "", m, False, t, extend)
            Else
              AddNetMemberName(dict, importdefs, flags, m, t, extend)
            End If
          End If
        End If
      Next
    End If
    ' GetMembers on an interface does not return the members of its base interfaces. COM objects
    ' and interfaces therefore recurse into each public, visible interface, skipping COM event
    ' interfaces unless events are requested. The recursion passes extend False.
    If t.IsCOMObject OrElse t.IsInterface Then
      For Each i As Type In t.GetInterfaces()
        If i.IsPublic AndAlso i.IsVisible Then
          If (flags And &H40000) <> 0 OrElse Not NetTypeImpl.IsComEventInterface(i) Then
            AddNetMembers(dict, importdefs, flags, i, False)
          End If
        End If
      Next
    End If
  End Sub

  ''' <summary>
  ''' Lists only the members named by prefix: the text after its first ".", or all of prefix when it
  ''' has no dot. E.g. "Button1.Click" looks up members named Click. Unlike the other overload it
  ''' applies no EditorBrowsable filter, keeps nested types, and passes needparams on to prototypes.
  ''' </summary>
  Private Sub AddNetMembers(ByVal dict As Dictionary(Of String, String), ByVal importdefs As ImportDefs, ByVal flags As Integer, ByVal prefix As String, ByVal needparams As Boolean, ByVal t As Type, ByVal extend As Boolean)
    Dim flags_ As Reflection.BindingFlags = BindingFlags.IgnoreCase Or BindingFlags.[Public] Or BindingFlags.FlattenHierarchy
    If (flags And &H10000) <> 0 Then
      flags_ = flags_ Or BindingFlags.[Static]
    Else
      flags_ = flags_ Or BindingFlags.Instance
    End If
    If Not t.IsCOMObject Then
      Dim name As String = prefix
      Dim i As Integer = InStr(name, ".")
      If i <> 0 Then name = Mid(name, i + 1)
      For Each m As Reflection.MemberInfo In t.GetMember(name, flags_)
        If (m.MemberType = MemberTypes.Event) = ((flags And &H40000) <> 0) Then
          If (flags And &H100000) <> 0 Then
            AddNetMemberPrototype(dict, importdefs, flags, prefix, m, needparams, t, False)
          Else
            AddNetMemberName(dict, importdefs, flags, m, t, extend)
          End If
        End If
      Next
    End If
    If t.IsCOMObject OrElse t.IsInterface Then
      For Each i As Type In t.GetInterfaces()
        If i.IsPublic AndAlso i.IsVisible Then
          If (flags And &H40000) <> 0 OrElse Not NetTypeImpl.IsComEventInterface(i) Then
            AddNetMembers(dict, importdefs, flags, prefix, needparams, i, extend)
          End If
        End If
      Next
    End If
  End Sub

  Private Sub AddNetMemberName(ByVal dict As Dictionary(Of String, String), ByVal importdefs As ImportDefs, ByVal flags As Integer, ByVal m As Reflection.MemberInfo, ByVal t As Type, ByVal extend As Boolean)
    ' An enum type contributes only its fields, which are its named values; its other members are
    ' skipped.
    If t Is Nothing OrElse Not t.IsEnum OrElse m.MemberType = MemberTypes.Field Then
      Dim name As String = GetMemberName(m, flags, t, extend)
      If name IsNot Nothing Then
        ' Unless bit &H1000 is set, the entry is prefixed with t's name as AdjustedTypeName
        ' renders it, followed by a "."; duplicates are dropped on the whole text.
        If (flags And &H1000) = 0 Then name = factoryimpl_.AdjustedTypeName(t, Nothing, importdefs, True, True) + "." + name
        If Not dict.ContainsKey(name) Then dict.Add(name, Nothing)
      End If
    End If
  End Sub

  Private Sub AddNetMemberPrototype(ByVal dict As Dictionary(Of String, String), ByVal importdefs As ImportDefs, ByVal flags As Integer, ByVal prefix As String, ByVal m As Reflection.MemberInfo, ByVal needparams As Boolean, ByVal t As Type, ByVal extend As Boolean)
    Dim prototype As String = GetPrototype(importdefs, flags, prefix, m, needparams, t, False, extend)
    If prototype IsNot Nothing Then
      ' When bits &H100000 and &H200000 are both set the prototype becomes a declaration line.
      ' Events become "Sub", methods "Sub" or "Function" by return type, and properties "ReadOnly
      ' Property", "WriteOnly Property" or "Property". Fields get no keyword, and any other kind,
      ' such as a constructor, is dropped.
      If (flags And &H300000) = &H300000 Then
        Select Case m.MemberType
          Case MemberTypes.Event
            prototype = "Sub " + prototype
          Case MemberTypes.Method
            If DirectCast(m, Reflection.MethodInfo).ReturnType Is GetType(Void) Then
              prototype = "Sub " + prototype
            Else
              prototype = "Function " + prototype
            End If
          Case MemberTypes.Field
          Case MemberTypes.Property
            Dim pi As Reflection.PropertyInfo = DirectCast(m, Reflection.PropertyInfo)
            If Not pi.CanWrite Then
              prototype = "ReadOnly Property " + prototype
            ElseIf Not pi.CanRead Then
              prototype = "WriteOnly Property " + prototype
            Else
              prototype = "Property " + prototype
            End If
          Case Else
            Return
        End Select
        ' The access word comes from bits &H3000000: &H1000000 gives Private, &H2000000 Friend,
        ' and both or neither give Public. E.g. flags &H2300000 on a method with a return value
        ' gives "Friend Function ...".
        Select Case flags And &H3000000
          Case &H1000000
            prototype = "Private " + prototype
          Case &H2000000
            prototype = "Friend " + prototype
          Case &H3000000
            prototype = "Public " + prototype
          Case Else
            prototype = "Public " + prototype
        End Select
      End If
    End If
    ' prototype is Nothing when GetPrototype rejected the member. Duplicates are decided by the
    ' dictionary's comparer, which is case-insensitive as NetNames creates it.
    If prototype IsNot Nothing AndAlso Not dict.ContainsKey(prototype) Then dict.Add(prototype, Nothing)
  End Sub

  Private Sub AddNetTypeName(ByVal dict As Dictionary(Of String, String), ByVal name As String)
    If name IsNot Nothing AndAlso Not dict.ContainsKey(name) Then dict.Add(name, Nothing)
  End Sub

  ' dict contains the set of prefix's keyed by upper case strings
  Private Function BuildNetNames(ByVal Flags As Integer, ByVal Prefix As String, ByVal imps As List(Of String), ByVal [Imports] As String, ByVal dict As Dictionary(Of String, String)) As String
    Dim flags_ As Integer = Flags And &HFF
    ' hasmembersep is a static query with an empty Prefix, answered with constructors. hasargs is
    ' a prototype query whose Prefix ends in "*"; the "*" is stripped and only members taking
    ' arguments are listed. membersonly is a prototype query for "*", or an instance query with an
    ' empty Prefix, answered with default members. E.g. Flags &H100004 with Prefix "Item*" gives
    ' hasargs and Prefix "Item".
    Dim hasmembersep As Boolean = (Flags And &H10000) <> 0 AndAlso String.IsNullOrEmpty(Prefix)
    Dim hasargs As Boolean = (Flags And &H100000) <> 0 AndAlso Not hasmembersep AndAlso Prefix.EndsWith("*")
    Dim membersonly As Boolean = (Flags And &H100000) <> 0 AndAlso (Prefix = "*" Or (Flags And &H10000) = 0 AndAlso String.IsNullOrEmpty(Prefix))
    If hasargs Then Prefix = Left(Prefix, Len(Prefix) - 1)
    Dim importdefs As New ImportDefs([Imports], True)
    For pass As Integer = 0 To 1
      Dim refcount As Integer = 0
      For Each ref As Reference In references_(pass)
        Dim assemb As System.Reflection.Assembly = ref.assemb
        ' An entry that holds only reference text appears in operation 9 as "!" plus that text.
        ' refcount is not advanced for such an entry.
        If assemb Is Nothing Then
          If flags_ = 9 Then
            Dim nm As String = "!" + ref.reference
            If Not dict.ContainsKey(nm) Then dict.Add(nm, Nothing)
          End If
          Continue For
        End If
        Select Case flags_
          ' Operations 4 and 13 list members of the type named by each entry of imps. When imps(0)
          ' ends in "*" they instead list public generic definitions whose name, without the
          ' backtick arity, equals an import plus the base text. E.g. "List*" with import
          ' "System.Collections.Generic" matches List`1. In that case Exit Select skips the
          ' extension-method step.
          Case 4, 13
            If imps(0).EndsWith("*") Then
              Dim baseprefix As String = Left(imps(0), Len(imps(0)) - 1)
              For Each t As Type In GetAllowedTypes(assemb)
                If t.IsGenericTypeDefinition AndAlso t.IsPublic Then
                  For Each imp As String In importdefs.Imps
                    If Not String.IsNullOrEmpty(imp) Then imp = imp + "."
                    imp = imp + baseprefix
                    Dim fn As String = t.FullName
                    Dim p As Integer = InStr(fn, "`")
                    If p > 0 Then fn = Left(fn, p - 1)
                    If String.Compare(fn, imp, True) = 0 Then
                      fn = factoryimpl_.AdjustedTypeName(t, Nothing, importdefs, True, False)
                      AddNetTypeName(dict, fn)
                    End If
                  Next
                End If
              Next
              Exit Select
            Else
              For Each imp As String In imps
                Dim t As Type = FindTypeOrSubType(assemb, imp)
                If t IsNot Nothing Then
                  ' membersonly lists default members (indexers) that take arguments, and
                  ' hasmembersep lists constructors. Otherwise the members named by Prefix are
                  ' listed, and Object's members are added for an interface, whose own reflected
                  ' members do not include them.
                  If membersonly Then
                    For Each cm As Reflection.MemberInfo In t.GetDefaultMembers()
                      AddNetMemberPrototype(dict, importdefs, Flags, "", cm, True, t, False)
                    Next
                  ElseIf hasmembersep Then
                    For Each c As Reflection.ConstructorInfo In t.GetConstructors()
                      AddNetMemberPrototype(dict, importdefs, Flags, "", c, False, t, False)
                    Next
                  Else
                    AddNetMembers(dict, importdefs, Flags, Prefix, hasargs, t, False)
                    If t.IsInterface Then
                      AddNetMembers(dict, importdefs, Flags, "", hasargs, GetType(Object), False)
                    End If
                  End If
                End If
              Next
            End If
            ' Extension methods are added only for instance, non-event, non-default-member
            ' queries. The receiver is the first type found for imps(0) in this context or its
            ' ancestors. Each import from [Imports] is converted to a reflection type name before
            ' it is used as the module filter.
            If (Flags And &H10000) = 0 AndAlso (Flags And &H40000) = 0 And Not membersonly Then
              Dim t As Type = FindType(imps(0))
              If t IsNot Nothing Then
                For Each imp As String In importdefs.Imps
                  Dim i As String = imp
                  AdjustToNetTypeName(i, New List(Of String))
                  Dim ems() As Reflection.MethodInfo = GetExtensionMethods(assemb, t, i, Prefix)
                  If ems IsNot Nothing Then
                    For Each em As Reflection.MethodInfo In ems
                      If (Flags And &H100000) <> 0 Then
                        ' The static bit &H10000 is added: extension methods are static, so
                        ' GetMemberName and GetPrototype would drop them under instance flags.
                        AddNetMemberPrototype(dict, importdefs, Flags Or &H10000, Prefix, em, False, em.DeclaringType, True)
                      Else
                        AddNetMemberName(dict, importdefs, Flags Or &H10000, em, em.DeclaringType, True)
                      End If
                    Next
                  End If
                Next
              End If
            End If
          ' Operation 3 lists every member of each type named in imps, or every allowed nested
          ' type with bit &H20000. It then adds every extension method reachable through a
          ' non-empty import, with no name filter.
          Case 3
            For Each imp As String In imps
              Dim t As Type = FindTypeOrSubType(assemb, imp)
              If t IsNot Nothing Then
                If (Flags And &H20000) <> 0 Then
                  For Each nt As Type In t.GetNestedTypes()
                    If factoryimpl_.IsTypeAllowed(nt) Then
                      Dim name As String = nt.Name + GetNetTypeKind(nt)
                      If Not dict.ContainsKey(name) Then
                        dict.Add(name, Nothing)
                      End If
                    End If
                  Next
                Else
                  AddNetMembers(dict, importdefs, Flags, t, False)
                  ' Object's members are added to an interface unless bit &H400000 is set.
                  If t.IsInterface And (Flags And &H400000) = 0 Then AddNetMembers(dict, importdefs, Flags, GetType(Object), False)
                End If
              End If
            Next
            If (Flags And &H10000) = 0 AndAlso (Flags And &H40000) = 0 And Not membersonly Then
              Dim t As Type = FindType(imps(0))
              If t IsNot Nothing Then
                For Each imp As String In importdefs.Imps
                  If Not String.IsNullOrEmpty(imp) Then
                    Dim imp2 As String = imp
                    AdjustToNetTypeName(imp2, New List(Of String))
                    Dim ems() As Reflection.MethodInfo = GetExtensionMethods(assemb, t, imp2, Nothing)
                    If ems IsNot Nothing Then
                      For Each em As Reflection.MethodInfo In ems
                        If (Flags And &H100000) <> 0 Then
                          AddNetMemberPrototype(dict, importdefs, Flags Or &H10000, "", em, False, em.DeclaringType, True)
                        Else
                          AddNetMemberName(dict, importdefs, Flags Or &H10000, em, em.DeclaringType, True)
                        End If
                      Next
                    End If
                  End If
                Next
              End If
            End If
          ' Operation 7 lists the adjusted names of assemblies in list 0 only.
          Case 7
            If pass <> 0 Then Exit Select
            Dim nm As String = NetUtil.AdjustedAssemblyName(assemb, Nothing)
            If dict.ContainsKey(nm) Then Exit Select
            dict.Add(nm, Nothing)
          Case 9
            ' Nothing in list 1 is skipped. In list 0 the first assembly entry is skipped, and
            ' with bit &H100 every entry is. E.g. list 0 {A, B}, list 1 {C}, &H100 clear: A is
            ' skipped, B is added as "'#Reference $#" plus its adjusted name, and C as
            ' "'#Reference #" plus its name. Bit &H200 gives "location|name" instead.
            If ((Flags And &H100) <> 0 OrElse pass <> 0 OrElse refcount <= 0) AndAlso (pass <> 1 OrElse refcount >= Integer.MaxValue) Then Exit Select
            Dim nm As String = Nothing
            If (Flags And &H200) = 0 Then
              Dim passsign As String = If(pass = 0, "$", "")
              nm = "'#Reference " & passsign & "#" & NetUtil.AdjustedAssemblyName(assemb, Prefix)
            Else
              nm = assemb.Location + "|" + NetUtil.AdjustedAssemblyName(assemb, Prefix)
            End If
            If dict.ContainsKey(nm) Then Exit Select
            dict.Add(nm, Nothing)
          ' Operation 11 returns a Namespace entry at the first type whose namespace equals an
          ' import plus imps(0). It returns a Type entry at the first type whose adjusted name
          ' equals that text or continues it with "(". The namespace test runs before the type
          ' test for each type. E.g. "Ns.List" matches "Ns.List(Of T)" and gives symbol_name
          ' "List".
          Case 11
            For Each imp As String In importdefs.Imps
              If Not String.IsNullOrEmpty(imp) Then imp += "."
              imp += imps(0)
              AdjustToNetTypeName(imp, New List(Of String))
              Dim implen As Integer = Len(imp)
              For Each t As Type In GetAllowedTypes(assemb)
                If StrComp(t.Namespace, imp, CompareMethod.Text) = 0 Then
                  Dim namespacenet As String = t.Namespace
                  Dim r As Integer = namespacenet.LastIndexOf("."c)
                  If r <> -1 Then namespacenet = namespacenet.Substring(r + 1)
                  Dim s As New StringBuilder
                  s.AppendLine()
                  s.AppendLine("symbol_kind=Namespace")
                  s.AppendLine("symbol_name=" & namespacenet)
                  s.AppendLine("type_name=" & t.Namespace)
                  Return s.ToString
                End If
                Dim typenet As String = factoryimpl_.AdjustedTypeName(t, Nothing, importdefs, False, False)
                Dim isprefixmatch As Boolean = False
                If typenet.StartsWith(imp, StringComparison.InvariantCultureIgnoreCase) Then
                  Dim typetlen As Integer = Len(typenet)
                  If implen = typetlen OrElse implen < typetlen AndAlso typenet(implen) = "("c Then isprefixmatch = True
                End If
                If isprefixmatch Then
                  Dim s As New StringBuilder
                  Dim name As String = Left(typenet, implen)
                  Dim r As Integer = name.LastIndexOf("."c)
                  If r <> -1 Then name = name.Substring(r + 1)
                  s.AppendLine()
                  s.AppendLine("symbol_kind=Type")
                  s.AppendLine("symbol_name=" & name)
                  s.AppendLine("type_name=" & typenet)
                  Return s.ToString
                End If
              Next
            Next
          ' Operation 6 adds nothing.
          Case 6
          Case Else
            ' The remaining operations (1, 2, &H80 and any other) walk every allowed type once and
            ' derive at most one entry per import from its adjusted name. autoconvt is passed to
            ' AdjustedTypeName only for operation &H80. Names starting with "<" and the _Debug
            ' type are skipped.
            Dim allowedtypes() As Type = GetAllowedTypes(assemb)
            Dim autoconvt As Boolean = flags_ = &H80
            For Each t As Type In allowedtypes
              Dim typenet As String = factoryimpl_.AdjustedTypeName(t, Nothing, importdefs, False, autoconvt) ' 2=T, 128=M
              If typenet = "FendaLin.Basic._Debug" Then Continue For
              If typenet(0) = "<"c Then Continue For
              Dim typenetlen As Integer = Len(typenet)
              Select Case flags_
                ' Operation 1 lists namespace segments. With bit &H4000 the entry is everything
                ' before the last "." of the name. With an empty Prefix it is the first segment
                ' plus " O". Otherwise it is the segment after "Prefix." plus " O" when more dots
                ' follow, or the final name plus its kind when the type is not nested. E.g. Prefix
                ' "Ns" gives "Sub O" for type "Ns.Sub.T", and "T" plus its kind for type "Ns.T".
                Case 1 ' &H0001 S 
                  Dim name As String = Nothing
                  If (Flags And &H4000) <> 0 Then
                    Dim r As Integer = InStrRev(typenet, ".")
                    If r > 0 Then name = Left(typenet, r - 1)
                  Else
                    Dim len_ As Integer = Len(Prefix)
                    If len_ = 0 Then
                      Dim r As Integer = InStr(typenet, ".")
                      If r > 0 Then name = Left(typenet, r - 1) + " O"
                    Else
                      If len_ < typenetlen AndAlso typenet(len_) = "."c AndAlso StrComp(Prefix, Left(typenet, len_), CompareMethod.Text) = 0 Then
                        Dim r As Integer = InStr(len_ + 2, typenet, ".")
                        If r > 0 Then
                          name = Mid(typenet, len_ + 2, r - len_ - 2) + " O"
                        ElseIf InStr(len_ + 2, typenet, "+") = 0 Then
                          name = Mid(typenet, len_ + 2) + GetNetTypeKind(t)
                        End If
                      End If
                    End If
                  End If
                  AddNetTypeName(dict, name)
                Case 2 ' &H0002 T
                  ' When bits &HC00 are both set, only interfaces are kept. Otherwise bit &H100
                  ' keeps only non-abstract types with public constructors. It also shows an
                  ' imported COM class under the interface that GetCoClass returns.
                  If (Flags And &HC00) = &HC00 Then
                    If Not t.IsInterface Then
                      Continue For
                    End If
                  Else
                    If (Flags And &H100) <> 0 Then
                      If t.IsAbstract OrElse t.GetConstructors().Length = 0 Then Continue For
                      Dim tcls As Type = GetCoClass(t)
                      If tcls IsNot Nothing Then typenet = factoryimpl_.AdjustedTypeName(tcls, Nothing, importdefs, False, autoconvt)
                    End If
                  End If
                  ' With bit &H4000 only top-level types directly in namespace Prefix are listed,
                  ' e.g. Prefix "Ns" keeps "Ns.T" but not "Ns.Sub.T".
                  If (Flags And &H4000) <> 0 Then
                    If Not t.IsNested AndAlso StrComp(Prefix + ".", Left(typenet, Len(Prefix) + 1), CompareMethod.Text) = 0 Then
                      Dim name As String = Mid(typenet, Len(Prefix) + 2) + GetNetTypeKind(t)
                      If Not name.Contains(".") Then AddNetTypeName(dict, name)
                    End If
                  Else
                    For Each imp As String In imps
                      Dim name As String = Nothing
                      Dim implen As Integer = Len(imp)
                      ' An import ending in "*" matches generic definitions, and the "*" position
                      ' must hold "(" in the adjusted name. E.g. for imp "Gen.List*" (9
                      ' characters) and "Gen.List(Of T)", position 9 is "(" and the first 8
                      ' characters match. The name after the last "." or "+" before that point,
                      ' "List(Of T)", is added with its kind.
                      If Right(imp, 1) = "*" Then
                        If t.IsGenericTypeDefinition AndAlso Mid(typenet, implen, 1) = "(" Then
                          implen = implen - 1
                          If StrComp(Left(typenet, implen), Left(imp, implen), CompareMethod.Text) = 0 Then
                            Dim r As Integer = InStrRev(typenet, ".", implen)
                            Dim r2 As Integer = InStrRev(typenet, "+", implen)
                            If r2 > r Then r = r2
                            If r > 0 Then
                              name = Mid(typenet, r + 1) + GetNetTypeKind(t)
                            ElseIf InStr(implen + 2, typenet, "+") = 0 Then
                              name = typenet + GetNetTypeKind(t)
                            End If
                          End If
                        End If
                      ElseIf implen = 0 Then
                        Dim r As Integer = InStr(typenet, ".")
                        If r > 0 Then
                          name = Left(typenet, r - 1) + " O"
                        Else
                          name = typenet + GetNetTypeKind(t)
                        End If
                      ElseIf implen < typenetlen AndAlso typenet(implen) = "."c AndAlso StrComp(Left(typenet, implen), imp, CompareMethod.Text) = 0 Then
                        Dim r As Integer = InStr(implen + 2, typenet, ".")
                        If r > 0 Then
                          name = Mid(typenet, implen + 2, r - implen - 2) + " O"
                        ElseIf InStr(implen + 2, typenet, "+") = 0 Then
                          name = Mid(typenet, implen + 2) + GetNetTypeKind(t)
                        End If
                      End If
                      AddNetTypeName(dict, name)
                    Next
                  End If
                Case &H80
                  ' Operation &H80 lists non-abstract types, or the next namespace segment, under
                  ' each non-empty import. Unlike operation 2, a name containing "+" is not
                  ' filtered out here.
                  If Not t.IsAbstract Then
                    For Each imp As String In imps
                      Dim implen As Integer = Len(imp)
                      If implen > 0 AndAlso implen < typenetlen AndAlso typenet(implen) = "."c AndAlso StrComp(Left(typenet, implen), imp, CompareMethod.Text) = 0 Then
                        Dim name As String = Nothing
                        Dim r As Integer = InStr(implen + 2, typenet, ".")
                        If r = 0 Then
                          name = Mid(typenet, implen + 2) + GetNetTypeKind(t)
                        Else
                          name = Mid(typenet, implen + 2, r - implen - 2) + " O"
                        End If
                        AddNetTypeName(dict, name)
                      End If
                    Next
                  End If
              End Select
            Next
        End Select
        ' Counts each assembly entry handled in this pass, so operation 9 can recognize the first
        ' one.
        refcount = refcount + 1
      Next
    Next
    Return Nothing
  End Function

  ' Used mainly for security dialog. But also by ide-helper to resolve arguments for $overload$.
  Friend Function FindMember(ByVal Name As String, ByRef Matches As Integer) As Type
    Dim t As Type = Nothing
    If findmembercache_.TryGetValue(Name, t) Then
      If t Is GetType(Void) Then
        Matches = 2
        t = Nothing
      ElseIf t IsNot Nothing Then
        Matches = Matches + 1
      End If
    Else
      Dim count As Integer
      ' count starts at zero, so it holds only this lookup's matches before they are added to the
      ' caller's Matches.
      t = FindMemberNoCache(Name, AllImportPrefixs(True), count)
      Select Case count
        Case 0
          findmembercache_.Add(Name, Nothing)
        Case 1
          findmembercache_.Add(Name, t)
        Case Else
          findmembercache_.Add(Name, GetType(Void))
      End Select
      Matches = Matches + count
    End If
    Return t
  End Function

  ' security
  Friend Function FindMember(ByVal Name As String, ByVal ImportPrefixs As List(Of String), ByRef Matches As Integer) As Type
    Dim sb As New StringBuilder
    For Each prefix As String In ImportPrefixs
      sb.Append(prefix)
      sb.Append("|")
    Next
    Dim newglobalimports As String = sb.ToString()
    If newglobalimports <> globalimports_ Then
      globalimports_ = newglobalimports
      globalfindmembercache_.Clear()
    End If
    Dim t As Type = Nothing
    If globalfindmembercache_.TryGetValue(Name, t) Then
      If t Is GetType(Void) Then
        Matches = 2
        t = Nothing
      ElseIf t IsNot Nothing Then
        Matches = Matches + 1
      End If
      Return t
    End If
    Dim count As Integer
    t = FindMemberNoCache(Name, ImportPrefixs, count)
    Select Case count
      Case 0
        globalfindmembercache_.Add(Name, Nothing)
      Case 1
        globalfindmembercache_.Add(Name, t)
      Case Else
        globalfindmembercache_.Add(Name, GetType(Void))
    End Select
    Matches = Matches + count
    Return t
  End Function

  ''' <summary>
  ''' Asks every referenced assembly in list order and stops once two distinct types match. The
  ''' parent is asked only while Matches is at most 1. The type found so far is passed down, so the
  ''' same type found again in an ancestor is not counted twice.
  ''' </summary>
  Friend Function FindMemberNoCache(ByVal Name As String, ByVal ImportPrefixs As List(Of String), ByRef Matches As Integer, Optional ByVal t As Type = Nothing) As Type
    For pass As Integer = 0 To 1 ' look in System/Dynamic
      For Each ref As Reference In references_(pass)
        Dim assemb As Reflection.Assembly = ref.assemb
        If assemb Is Nothing Then Continue For
        FindMember(assemb, Name, ImportPrefixs, t, Matches)
        If Matches > 1 Then Exit For
      Next
      If Matches > 1 Then Exit For
    Next
    If parentcontextimpl_ IsNot Nothing AndAlso Matches <= 1 Then
      Dim t2 As Type = parentcontextimpl_.FindMemberNoCache(Name, ImportPrefixs, Matches, t)
      If Matches = 1 AndAlso t2 IsNot Nothing Then t = t2
    End If
    Return t
  End Function

  ''' <summary>
  ''' Only public static members count, searched case-insensitively and including static members
  ''' inherited from base types.
  ''' </summary>
  Private Shared Function AnyMember(ByVal Type As Type, ByVal MemberName As String) As Boolean
    Dim flags As Reflection.BindingFlags = BindingFlags.IgnoreCase Or BindingFlags.[Static] Or BindingFlags.[Public] Or BindingFlags.FlattenHierarchy
    Dim members() As Reflection.MemberInfo = Type.GetMember(MemberName, flags)
    Return members IsNot Nothing AndAlso members.Length > 0
  End Function

  ''' <summary>
  ''' Name must contain ":", because otherwise Left is given length -1 and throws. The text before
  ''' ":" is the type name, which may be empty, and the text after it is the member name; an empty
  ''' member name matches nothing.
  ''' </summary>
  Private Sub FindMember(ByVal assemb As Reflection.Assembly, ByVal Name As String, ByVal ImportPrefixs As List(Of String), ByRef Type As Type, ByRef Matches As Integer)
    Dim i As Integer = InStr(Name, ":")
    Dim typeName As String = Left(Name, i - 1)
    Dim memberName As String = Mid(Name, i + 1)
    If String.IsNullOrEmpty(memberName) Then Exit Sub
    For Each importprefix As String In ImportPrefixs
      Dim t As Type = Nothing
      ' Fast path: when there is both a prefix and a type name, the joined name is resolved
      ' directly. The slower scan runs only when that finds no type at all, so a direct hit that
      ' lacks the member does not trigger it.
      If Not String.IsNullOrEmpty(importprefix) AndAlso Not String.IsNullOrEmpty(typeName) Then
        t = FindType(assemb, importprefix + "." + typeName)
        If t IsNot Nothing AndAlso t IsNot Type AndAlso AnyMember(t, memberName) Then
          Type = t
          Matches = Matches + 1
          If Matches = 2 Then Type = Nothing : Return
        End If
      End If
      If t Is Nothing Then
        Dim fullname As String = importprefix
        If Not String.IsNullOrEmpty(importprefix) AndAlso Not String.IsNullOrEmpty(typeName) Then fullname += "."
        If Not String.IsNullOrEmpty(typeName) Then fullname += typeName
        For Each t2 As Type In GetAllowedTypes(assemb)
          t = t2
          Dim noimports As New ImportDefs("", False)
          Dim name2 As String = factoryimpl_.AdjustedTypeName(t, Nothing, noimports, True, True)
          ' E.g. Name ":Max" with prefix "Ns.MathLib" compares "Ns.MathLib" with every allowed
          ' type's adjusted name and counts a type that has a static Max.
          If StrComp(fullname, name2, CompareMethod.Text) = 0 AndAlso t IsNot Type AndAlso AnyMember(t, memberName) Then
            Type = t
            Matches = Matches + 1
            If Matches = 2 Then Type = Nothing : Return
          End If
        Next
      End If
    Next
  End Sub

  Friend Function FindType(ByVal TypeName As String, ByRef Matches As Integer) As Type
    Dim t As Type = Nothing
    ' A leading ";" turns imports off: after the ";" is dropped, the name is looked up with only
    ' the empty prefix. The cache key keeps the ";", so the two forms are cached separately. A
    ' cache hit on Nothing, meaning ambiguous, sets Matches to 2.
    Dim useImports As Boolean = Not TypeName.StartsWith(";")
    If findtypecache_.TryGetValue(TypeName, t) Then
      If t Is Nothing Then
        Matches = 2
      Else
        Matches = Matches + 1
      End If
      Return t
    End If
    t = FindTypeNoCache(Mid(TypeName, If(useImports, 1, 2)), AllImportPrefixs(useImports), Matches)
    ' Names that resolve to nothing are not cached, so they are searched again on the next call.
    If Matches > 1 Then findtypecache_.Add(TypeName, Nothing)
    If Matches = 1 AndAlso t IsNot Nothing Then findtypecache_.Add(TypeName, t)
    Return t
  End Function

  ''' <summary>
  ''' Same walk as FindMemberNoCache: references in list order, a stop at two matches, then the
  ''' parent with the type found so far.
  ''' </summary>
  Private Function FindTypeNoCache(ByVal TypeName As String, ByVal ImportPrefixs As List(Of String), ByRef Matches As Integer, Optional ByVal t As Type = Nothing) As Type
    For pass As Integer = 0 To 1
      For Each ref As Reference In references_(pass)
        Dim assemb As Reflection.Assembly = ref.assemb
        If assemb Is Nothing Then Continue For
        FindType(assemb, TypeName, ImportPrefixs, t, Matches)
        If Matches > 1 Then Exit For
      Next
      If Matches > 1 Then Exit For
    Next
    If parentcontextimpl_ IsNot Nothing AndAlso Matches <= 1 Then
      Dim t2 As Type = parentcontextimpl_.FindTypeNoCache(TypeName, ImportPrefixs, Matches, t)
      If Matches = 1 AndAlso t2 IsNot Nothing Then t = t2
    End If
    Return t
  End Function

  ''' <summary>
  ''' Returns the first type found for TypeName, with no import prefixes and no ambiguity check,
  ''' searching list 0, then list 1, then the ancestors.
  ''' </summary>
  Private Function FindType(ByVal TypeName As String) As Type
    For pass As Integer = 0 To 1
      For Each ref As Reference In references_(pass)
        Dim assemb As Reflection.Assembly = ref.assemb
        If assemb IsNot Nothing Then
          Dim t As Type = FindType(assemb, TypeName)
          If t IsNot Nothing Then Return t
        End If
      Next
    Next
    If parentcontextimpl_ IsNot Nothing Then Return parentcontextimpl_.FindType(TypeName)
    Return Nothing
  End Function

  ''' <summary>
  ''' A trailing "*" stands for any generic arity: "Dictionary*" tries Dictionary`1 through
  ''' Dictionary`9 and returns the first one found.
  ''' </summary>
  Private Function FindType(ByVal assemb As Reflection.Assembly, ByVal TypeName As String) As Type
    If Not TypeName.EndsWith("*") Then
      Return FindTypeOrSubType(assemb, TypeName)
    End If
    For i As Integer = 1 To 9
      Dim t As Type = FindTypeOrSubType(assemb, Left(TypeName, Len(TypeName) - 1) + "`" + CStr(i))
      If t IsNot Nothing Then Return t
    Next
    Return Nothing
  End Function

  ''' <summary>
  ''' Returns the 1-based position of the first "." outside square brackets, so dots inside
  ''' bracketed generic arguments are skipped. The last character is not examined, and 0 means none
  ''' was found.
  ''' </summary>
  Private Shared Function FindDotForward(ByVal s As String) As Integer
    Dim nesting As Integer
    For i As Integer = 1 To s.Length - 1
      Select Case Mid(s, i, 1)
        Case "["
          nesting = nesting + 1
        Case "]"
          nesting = nesting - 1
        Case "."
          If nesting = 0 Then Return i
      End Select
    Next
    Return 0
  End Function

  ''' <summary>
  ''' Scans from the end for the last "." outside brackets; "]" opens a level here because the scan
  ''' runs backwards.
  ''' </summary>
  Private Shared Function FindDotReverse(ByVal s As String) As Integer
    Dim nesting As Integer
    For i As Integer = s.Length To 1 Step -1
      Select Case Mid(s, i, 1)
        Case "]"
          nesting = nesting + 1
        Case "["
          nesting = nesting - 1
        Case "."
          If nesting = 0 Then Return i
      End Select
    Next
    Return 0
  End Function

  ' e.g. given "u.c.q", look for u.c.q, u.c+q, u+c.q, u+c+q
  Private Function FindTypeOrSubType(ByVal assemb As Reflection.Assembly, ByVal TypeName As String) As Type
    ' An empty name gives Nothing.
    If String.IsNullOrEmpty(TypeName) Then Return Nothing

    Dim tt As Type = assemb.GetType(TypeName, False, True)
    ' When mscorlib is searched, the _Debug and _TypeProxy types are looked up in this assembly
    ' instead.
    If tt Is Nothing AndAlso assemb Is mscorlibassembly_ Then
      If TypeName = "FendaLin.Basic._Debug" OrElse TypeName.StartsWith("FendaLin.Basic._TypeProxy") Then
        tt = thisassembly_.GetType(TypeName)
      End If
    End If
    If tt IsNot Nothing Then
      ' The direct hit is returned only when it is allowed and comes from assemb itself or from
      ' this assembly.
      If factoryimpl_.IsTypeAllowed(tt) AndAlso (tt.Assembly Is assemb OrElse tt.Assembly Is thisassembly_) Then Return tt
      tt = Nothing
    End If

    ' look for the longest match
    Dim tnm1 As String = TypeName
    ' Trailing dotted segments are stripped until the remaining text names a type, e.g. "u.c.q"
    ' tries "u.c" and then "u". That first hit is not checked with IsTypeAllowed, but each nested
    ' type built from it below is.
    While tt Is Nothing
      Dim r As Integer = FindDotReverse(tnm1)
      If r = 0 Then Exit While
      tnm1 = Left(tnm1, r - 1)
      If Not String.IsNullOrEmpty(tnm1) Then tt = assemb.GetType(tnm1, False, True)
    End While

    If tt IsNot Nothing Then
      ' given a match for u.c, look for u.c.q --> u.c+q
      ' also handle u.c+q, if u.c on reverse find
      ' given pattern parent.inner.inner, don't blindly convert . to + as the match search will skip some
      Dim tnm2 As String = Mid(TypeName, Len(tnm1) + 2)
      Do
        Dim i As Integer = FindDotForward(tnm2)
        If i = 0 Then
          tnm1 = tnm1 + "+" + tnm2 : tnm2 = Nothing
        Else
          tnm1 = tnm1 + "+" + Left(tnm2, i - 1) : tnm2 = Mid(tnm2, i + 1)
        End If
        Dim tt2 As Type = assemb.GetType(tnm1, False, True)
        If tt2 IsNot Nothing AndAlso Not factoryimpl_.IsTypeAllowed(tt2) Then tt2 = Nothing
        ' When a nested step is missing or not allowed the loop ends and Nothing is returned;
        ' otherwise the type from the last step is the result.
        If tnm2 Is Nothing Then Return tt2
        tt = tt2
      Loop While tt IsNot Nothing
    End If
    Return tt
  End Function

  ''' <summary>
  ''' Tries TypeName alone for an empty prefix, or joined to each prefix. A type that differs from
  ''' the one already held counts as a new match, and the second match sets Type to Nothing and
  ''' stops the search.
  ''' </summary>
  Private Sub FindType(ByVal assemb As Reflection.Assembly, ByVal TypeName As String, ByVal ImportPrefixs As List(Of String), ByRef Type As Type, ByRef Matches As Integer)
    If String.IsNullOrEmpty(TypeName) Then Exit Sub
    For Each imp As String In ImportPrefixs
      Dim tn As String
      If String.IsNullOrEmpty(imp) Then
        tn = TypeName
      Else
        tn = imp + "." + TypeName
      End If
      Dim t As Type = FindType(assemb, tn)
      If t IsNot Nothing AndAlso t IsNot Type Then
        ' Is Type check above for cases where isprefixcharacter is not true in ValidateTypeName, so that we avoid reporting matches 2
        ' AddReference adjusts for Global prefix
        Type = t
        Matches = Matches + 1
        If Matches = 2 Then Type = Nothing : Return
      End If
    Next
  End Sub

  ''' <summary>
  ''' Builds "name suffix" entries: " A" for a method, " R" for an extension method, " B" for a
  ''' property or non-enum field, " E" for an enum field, " D" for an event, or a nested type's
  ''' kind. Constructors give Nothing. So do methods whose static-ness differs from bit &amp;H10000
  ''' and methods that IsMethodVisible hides.
  ''' </summary>
  Private Function GetMemberName(ByVal m As Reflection.MemberInfo, ByVal flags As Integer, ByVal t As Type, ByVal extend As Boolean) As String
    If Not factoryimpl_.IsMemberAllowed(t, m) Then Return Nothing
    Select Case m.MemberType
      Case MemberTypes.Constructor
        Return Nothing
      Case MemberTypes.Method
        Dim member As Reflection.MethodInfo = DirectCast(m, Reflection.MethodInfo)
        If member.IsStatic <> ((flags And &H10000) <> 0) Then Exit Select
        If Not IsMethodVisible(member, t) Then Exit Select
        If extend Then
          Return m.Name + " R"
        Else
          Return m.Name + " A"
        End If
      Case MemberTypes.Property
        Return m.Name + " B"
      Case MemberTypes.Field
        Return m.Name + If(t.IsEnum, " E", " B")
      Case MemberTypes.Event
        Return m.Name + " D"
      Case MemberTypes.NestedType
        Return m.Name + GetNetTypeKind(DirectCast(m, Type))
    End Select
    Return Nothing
  End Function

  ''' <summary>
  ''' Kind suffixes are " G" primitive, " F" enum, " J" structure, " K" interface, " L" delegate and
  ''' " H" class. The order of the tests matters: enums are value types, so the enum test comes
  ''' before the structure test.
  ''' </summary>
  Private Function GetNetTypeKind(ByVal t As Type) As String
    If t.IsPrimitive Then
      Return " G"
    ElseIf t.IsEnum Then
      Return " F"
    ElseIf t.IsValueType AndAlso Not t.IsGenericTypeDefinition Then
      ' note: generic definition structures are treated as classes
      Return " J"
    ElseIf t.IsInterface Then
      Return " K"
    ElseIf NetTypeImpl.IsDelegate(t) Then
      Return " L"
    Else
      Return " H" ' class
    End If
  End Function

  Private Function GetNetTypeName(ByVal t As Type) As String
    ' Renders t with the imports of this whole chain, then appends its kind suffix.
    Return factoryimpl_.AdjustedTypeName(t, Nothing, AllImportDefs(False), True, True) + GetNetTypeKind(t)
  End Function

  ''' <summary>
  ''' Probes folders in order: the assembly's own folder, the current directory, the Reference
  ''' Assemblies folders under ProgramFiles (the " (x86)" form first for each framework), and last
  ''' the framework folder under SystemRoot for the current culture's two-letter language. The first
  ''' folder that holds "&lt;assembly file name&gt;.xml" wins, and Nothing is returned when none
  ''' does.
  ''' </summary>
  Public Function GetDocFile(ByVal assemb As Reflection.Assembly) As String
    Dim Path As String = IO.Path.GetDirectoryName(assemb.Location)
    Dim name As String = IO.Path.GetFileNameWithoutExtension(assemb.Location) + ".xml"
    Dim progfiles As String = Environment.GetEnvironmentVariable("ProgramFiles")
    For pass As Integer = 0 To 8
      Select Case pass
        Case 1 : Path = CurDir()
        Case 2 : Path = progfiles + " (x86)\Reference Assemblies\Microsoft\Framework\v4.0"
        Case 3 : Path = progfiles + "\Reference Assemblies\Microsoft\Framework\v4.0"
        Case 4 : Path = progfiles + " (x86)\Reference Assemblies\Microsoft\Framework\v3.5"
        Case 5 : Path = progfiles + "\Reference Assemblies\Microsoft\Framework\v3.5"
        Case 6 : Path = progfiles + " (x86)\Reference Assemblies\Microsoft\Framework\v3.0"
        Case 7 : Path = progfiles + "\Reference Assemblies\Microsoft\Framework\v3.0"
        Case 8 : Path = Environment.GetEnvironmentVariable("SystemRoot") + "\Microsoft.NET\Framework\v2.0.50727\" + Globalization.CultureInfo.CurrentCulture.TwoLetterISOLanguageName
        Case 0
      End Select
      If IO.File.Exists(Path + "\" + name) Then Return Path + "\" + name
    Next
    Return Nothing
  End Function

  ''' <summary>
  ''' Builds the parameter part of a documentation member ID from parameter FullNames, e.g.
  ''' "(System.String,System.Int32)". With no parameters it returns Nothing, so a parameterless
  ''' method's ID has no parentheses.
  ''' </summary>
  Private Function GetDocParameters(ByVal pis() As Reflection.ParameterInfo) As String
    Dim parameters As String = Nothing
    If pis Is Nothing OrElse pis.Length = 0 Then Return Nothing
    For Each pi As Reflection.ParameterInfo In pis
      If parameters <> Nothing Then parameters += ","
      parameters += GetDocTypeName(pi.ParameterType)
    Next
    Return "(" + parameters + ")"
  End Function

  ''' <summary>
  ''' Builds the member ID with the prefixes used in XML documentation files ("M:", "E:", "F:",
  ''' "P:", and "#ctor" for constructors). The ID is formed from t's name rather than the member's
  ''' declaring type. Other member kinds give Nothing.
  ''' </summary>
  Private Function GetDocSummary(ByVal m As Reflection.MemberInfo, ByVal t As Type) As String
    Dim summary As String = Nothing
    Dim tname As String = GetDocTypeName(t)
    Dim assemb As Reflection.Assembly = t.Assembly
    Select Case m.MemberType
      Case MemberTypes.Constructor
        Dim cm As Reflection.ConstructorInfo = DirectCast(m, Reflection.ConstructorInfo)
        summary = GetDocSummary(assemb, "M:" + tname + ".#ctor" + GetDocParameters(cm.GetParameters()))
      Case MemberTypes.Event
        summary = GetDocSummary(assemb, "E:" + tname + "." + m.Name)
      Case MemberTypes.Method
        Dim mm As Reflection.MethodInfo = DirectCast(m, Reflection.MethodInfo)
        summary = GetDocSummary(assemb, "M:" + tname + "." + m.Name + GetDocParameters(mm.GetParameters()))
      Case MemberTypes.Field
        summary = GetDocSummary(assemb, "F:" + tname + "." + m.Name)
      Case MemberTypes.Property
        summary = GetDocSummary(assemb, "P:" + tname + "." + m.Name)
    End Select
    Return summary
  End Function

  ''' <summary>
  ''' Documentation is held for one assembly at a time, so switching assemblies reloads the file.
  ''' XmlResolver is cleared, so loading resolves no external resources. A failed load returns
  ''' Nothing without updating the cache, so the same assembly is tried again next time.
  ''' </summary>
  Private Function GetDocSummary(ByVal assemb As Reflection.Assembly, ByVal key As String) As String
    Dim xdoc As XmlDocument = docxdoccache_
    If docassembcache_ IsNot assemb Then
      Dim s As String = GetDocFile(assemb)
      If Not String.IsNullOrEmpty(s) Then
        xdoc = New XmlDocument
        xdoc.XmlResolver = Nothing
        Try
          xdoc.Load(s)
          docassembcache_ = assemb
          docxdoccache_ = xdoc
        Catch
          Return Nothing
        End Try
      Else
        ' No documentation file: the assembly is cached with no document, so another
        ' assembly's document is not searched and the files are not probed again.
        docassembcache_ = assemb
        docxdoccache_ = Nothing
        xdoc = Nothing
      End If
    End If
    If xdoc Is Nothing Then Return Nothing
    Dim n As XmlNode = xdoc.SelectSingleNode("doc/members/member[@name='" + key + "']/summary")
    If n Is Nothing Then Return Nothing
    Dim summary As String = n.InnerText
    ' Whitespace is normalized: tabs and line breaks become spaces, runs of spaces are collapsed
    ' by repeating until the length stops changing, and the ends are trimmed. E.g. "  Gets" + CRLF
    ' + "   the value. " becomes "Gets the value.".
    summary = Replace(summary, vbTab, " ")
    summary = Replace(summary, vbCr, " ")
    summary = Replace(summary, vbLf, " ")
    Dim oldlen As Integer
    Do
      oldlen = Len(summary)
      summary = Replace(summary, "  ", " ")
    Loop While Len(summary) <> oldlen
    summary = Trim(summary)
    Return summary
  End Function

  Private Function GetDocTypeName(ByVal t As Type) As String
    ' The result is FullName up to its first comma.
    Dim sa() As String = Split(t.FullName, ",", 2)
    Return sa(0)
  End Function

  ''' <summary>
  ''' Returns Nothing for disallowed members and for those rejected below. needparams keeps only
  ''' members that can take an argument list: methods with parameters or an array result, array
  ''' fields, and indexed or array properties. Constructors appear only in static queries without
  ''' needparams.
  ''' </summary>
  Private Function GetPrototype(ByVal importdefs As ImportDefs, ByVal flags As Integer, ByVal prefix As String, ByVal m As Reflection.MemberInfo, ByVal needparams As Boolean, ByVal t As Type, ByVal abbrev As Boolean, ByVal extend As Boolean) As String
    Dim prototype As String = Nothing
    If Not factoryimpl_.IsMemberAllowed(t, m) Then Return Nothing
    Select Case m.MemberType
      Case MemberTypes.Constructor
        If (flags And &H10000) = 0 OrElse needparams Then Return Nothing
        Dim member As Reflection.ConstructorInfo = DirectCast(m, Reflection.ConstructorInfo)
        prototype = GetPrototype(importdefs, member, abbrev)
      Case MemberTypes.Event
        Dim member As Reflection.EventInfo = DirectCast(m, Reflection.EventInfo)
        Dim method As Reflection.MethodInfo = member.EventHandlerType.GetMethod("Invoke")
        Dim name As String = m.Name
        ' When prefix holds a dotted path, the handler is named from it: "Button1.Click" gives
        ' "Button1_Click(...)". With bit &H4000, " Handles Button1.Click" is appended.
        Dim p As Integer = InStr(prefix, ".")
        If p <> 0 Then name = Replace(prefix, ".", "_")
        prototype = GetPrototype(importdefs, name, method, abbrev, extend)
        If p <> 0 AndAlso (flags And &H4000) <> 0 Then
          prototype += " Handles " + prefix
        End If
      Case MemberTypes.Method
        Dim member As Reflection.MethodInfo = DirectCast(m, Reflection.MethodInfo)
        If member.IsStatic <> ((flags And &H10000) <> 0) Then Return Nothing
        If needparams AndAlso member.GetParameters().Length <= 0 AndAlso (member.ReturnType Is Nothing OrElse Not member.ReturnType.IsArray) Then Return Nothing
        If Not IsMethodVisible(member, t) Then Return Nothing
        prototype = GetPrototype(importdefs, m.Name, member, abbrev, extend)
      Case MemberTypes.Field
        Dim member As Reflection.FieldInfo = DirectCast(m, Reflection.FieldInfo)
        If needparams AndAlso member.FieldType.IsArray = False Then Return Nothing
        prototype = GetPrototype(importdefs, m.Name, member, abbrev)
      Case MemberTypes.Property
        Dim member As Reflection.PropertyInfo = DirectCast(m, Reflection.PropertyInfo)
        If needparams AndAlso member.GetIndexParameters().Length <= 0 AndAlso member.PropertyType.IsArray = False Then Return Nothing
        prototype = GetPrototype(importdefs, m.Name, member, abbrev)
    End Select
    Return prototype
  End Function

  Private Function GetPrototype(ByVal importdefs As ImportDefs, ByVal c As Reflection.ConstructorInfo, ByVal abbrev As Boolean) As String
    Dim s As New StringBuilder
    ' Uses the type name without its backtick arity, e.g. List`1 gives "List".
    s.Append(Split(c.DeclaringType.Name, "`")(0))
    s.Append(GetPrototype(importdefs, c.GetParameters(), abbrev, False))
    Return s.ToString
  End Function

  Private Function GetPrototype(ByVal importdefs As ImportDefs, ByVal name As String, ByVal f As Reflection.FieldInfo, ByVal abbrev As Boolean) As String
    Dim s As New StringBuilder
    s.Append(name)
    If Not abbrev Then
      s.Append(" As ")
      s.Append(factoryimpl_.AdjustedTypeName(f.FieldType, Nothing, importdefs, True, True))
    End If
    Return s.ToString
  End Function

  Private Function GetPrototype(ByVal importdefs As ImportDefs, ByVal name As String, ByVal m As Reflection.MethodInfo, ByVal abbrev As Boolean, ByVal extend As Boolean) As String
    Dim s As New StringBuilder
    s.Append(name)
    s.Append(GetPrototype(importdefs, m.GetParameters(), abbrev, extend))
    If Not abbrev AndAlso m.ReturnType IsNot GetType(Void) Then
      s.Append(" As ")
      s.Append(factoryimpl_.AdjustedTypeName(m.ReturnType, Nothing, importdefs, True, True))
    End If
    Return s.ToString
  End Function

  Private Function GetPrototype(ByVal importdefs As ImportDefs, ByVal name As String, ByVal p As Reflection.PropertyInfo, ByVal abbrev As Boolean) As String
    Dim s As New StringBuilder
    s.Append(name)
    If p.GetIndexParameters() IsNot Nothing AndAlso p.GetIndexParameters().Length > 0 Then s.Append(GetPrototype(importdefs, p.GetIndexParameters(), abbrev, False))
    If Not abbrev Then
      s.Append(" As " + factoryimpl_.AdjustedTypeName(p.PropertyType, Nothing, importdefs, True, True))
    End If
    Return s.ToString
  End Function

  ''' <summary>
  ''' The full form is "(Optional ByRef x As T, ByVal y As U)". The abbreviated form lists only
  ''' types, "(T,U)", and is empty when there are no parameters. With extend the receiver is
  ''' dropped, e.g. Foo(s As String, n As Integer) gives "(ByVal n As Integer)", with types as
  ''' AdjustedTypeName renders them.
  ''' </summary>
  Private Function GetPrototype(ByVal importdefs As ImportDefs, ByVal ps() As Reflection.ParameterInfo, ByVal abbrev As Boolean, ByVal extend As Boolean) As String
    Dim s As New StringBuilder
    Dim sep As String = ""
    If Not abbrev OrElse ps.Length > 0 Then s.Append("(")
    For Each p As Reflection.ParameterInfo In ps
      If p.IsRetval Then Continue For
      ' extend is cleared after one skip, so only the first non-return parameter is dropped.
      If extend Then extend = False : Continue For
      s.Append(sep)
      If Not abbrev Then
        If p.IsOptional Then s.Append("Optional ")
        If p.ParameterType.IsByRef Then s.Append("ByRef ") Else s.Append("ByVal ")
        s.Append(p.Name)
        s.Append(" As ")
      End If
      s.Append(factoryimpl_.AdjustedTypeName(p.ParameterType, Nothing, importdefs, Not abbrev, True))
      If Not abbrev Then sep = ", " Else sep = ","
    Next
    If Not abbrev OrElse ps.Length > 0 Then s.Append(")")
    Return s.ToString()
  End Function

  ''' <summary>
  ''' Special-name methods, such as property and event accessors and operators, are hidden. On
  ''' _Debug the four Object methods are hidden as well.
  ''' </summary>
  Private Function IsMethodVisible(ByVal m As Reflection.MethodInfo, ByVal t As Type) As Boolean
    If t Is GetType(_Debug) Then
      Select Case m.Name
        Case "GetType", "Equals", "GetHashCode", "ToString"
          Return False
      End Select
    End If
    Return Not m.IsSpecialName
  End Function

  Public Sub AttachParent(ByVal ParentContextImpl As NetContextImpl)
    ' Only this context's caches are cleared; the factory and the new parent keep theirs.
    parentcontextimpl_ = ParentContextImpl
    ClearCache()

  End Sub

  Public Sub NotifyParent(ByVal Add As Boolean)
  End Sub

  ''' <summary>
  ''' True when list 0, or the non-dynamic part of list 1, holds an assembly not loaded from the
  ''' GAC. AddAssembly uses a change in this value to attach or detach the AssemblyResolve handler.
  ''' </summary>
  Private Function AnyPathBasedAssemblies() As Boolean
    For pass As Integer = 0 To 1 ' look in System/Dynamic
      Dim len_ As Integer = references_(pass).Count
      If pass = 1 AndAlso firstdyn_ < len_ Then len_ = firstdyn_
      For i As Integer = 0 To len_ - 1
        Dim assemb As Reflection.Assembly = references_(pass)(i).assemb
        ' we check if user-specified
        If assemb IsNot Nothing AndAlso Not assemb.GlobalAssemblyCache Then
          Return True
        End If
      Next
    Next
    Return False
  End Function

  ''' <summary>
  ''' The boxed value selects the action: an Assembly or String adds a reference, and anything else
  ''' clears. User picks the target: 0 is the system list, 1 the user list, 2 the dynamic part of
  ''' list 1. After an add, True means the target list was empty beforehand. A refused add returns
  ''' False, and clears report as the branches below describe.
  ''' </summary>
  Public Function AddAssembly(ByVal Sys As Short, ByVal User As Short, ByVal boximpl As NetBoxImpl) As Boolean
    Dim ref As Object = NetBoxImpl.Value(boximpl)
    Dim reference As Reference = Nothing
    reference.assemb = TryCast(ref, Reflection.Assembly)
    reference.reference = TryCast(ref, String)
    Dim wasanypathbasedassemblies As Boolean = AnyPathBasedAssemblies()
    Dim wasnonempty As Boolean
    If reference.reference IsNot Nothing Then
      ' A dynamic (User=2) path goes into list 1 as a dynamic entry, as an assembly does below.
      If User = 2 Then
        User = 1
        ' The first dynamic entry records where the dynamic part of list 1 begins.
        If firstdyn_ = Integer.MaxValue Then firstdyn_ = references_(1).Count
      End If
      wasnonempty = references_(User).Count = 0
      references_(User).Add(reference)
    ElseIf reference.assemb IsNot Nothing Then
      ' when checking for preload assembly, check in System only
      ' This prevents a project importing FendaLin.Basic._Debug since first line of debug.vb will get an error if preload is done only in dynamic
      If User = 1 AndAlso Left(reference.assemb.FullName, 8) = "System, " Then Return False
      If User = 2 Then
        User = 1
        If firstdyn_ = Integer.MaxValue Then firstdyn_ = references_(1).Count
      Else
        ' A non-dynamic assembly already referenced here or by an ancestor, by identity or by full
        ' name, is refused. Dynamic assemblies are not checked.
        If FindAssembly(reference.assemb) Then Return False
      End If
      wasnonempty = references_(User).Count = 0
      references_(User).Add(reference)
      ' Only Sys=1 assemblies in list 0 count toward the prefix that a system clear keeps.
      If User = 0 AndAlso Sys = 1 Then syscount_ += 1
    Else
      ' A system clear with Sys=1 resets syscount_ first, so the truncation below empties list 0.
      If User = 0 AndAlso Sys = 1 Then syscount_ = 0
      If User = 2 Then
        ' A User=2 clear removes only the dynamic tail of list 1 and returns False.
        If firstdyn_ <> Integer.MaxValue Then
          While references_(1).Count > firstdyn_
            references_(1).RemoveAt(references_(1).Count - 1)
          End While
          firstdyn_ = Integer.MaxValue
        End If
      ElseIf User = 1 Then
        wasnonempty = references_(User).Count > 0
        references_(User).Clear()
        firstdyn_ = Integer.MaxValue
      Else
        ' A User=0 clear keeps the first syscount_ entries. It returns True only when syscount_ is
        ' 0 and the list had entries.
        wasnonempty = syscount_ = 0 AndAlso references_(0).Count > 0
        While references_(0).Count > syscount_
          references_(0).RemoveAt(references_(0).Count - 1)
        End While
      End If
    End If
    ' Any add or clear that gets here clears the lookup caches of this context, its ancestors and
    ' the factory, since all of them depend on the reference lists.
    ClearCaches()

    Dim isanypathbasedassemblies As Boolean = AnyPathBasedAssemblies()
    ' The handler is attached only when the state changes from no path-based assembly to some, and
    ' detached on the reverse change, so this method does not attach it twice.
    If isanypathbasedassemblies <> wasanypathbasedassemblies Then
      If isanypathbasedassemblies Then
        AddHandler AppDomain.CurrentDomain.AssemblyResolve, AddressOf ResolveAssembly
      Else
        RemoveHandler AppDomain.CurrentDomain.AssemblyResolve, AddressOf ResolveAssembly
      End If
    End If

    Return wasnonempty
  End Function

  Public Function AddImport(ByVal Prefix As String) As Boolean
    ' Caches are cleared whatever Prefix is. An empty Prefix clears this context's imports, "*"
    ' adds nothing, and any other text is added. The result is True in every case.
    ClearCaches()
    If String.IsNullOrEmpty(Prefix) Then
      importdefs_.Clear()
    ElseIf Prefix <> "*" Then
      importdefs_.Add(Prefix)
    End If
    Return True
  End Function

  ' first is 1-based
  Private Shared Function FindSep(ByVal first As Integer, ByVal s As String) As Integer
    Dim quoting As Boolean
    Dim totnesting As Integer
    For i As Integer = first To Len(s)
      Select Case Mid(s, i, 1)
        Case """"
          quoting = Not quoting
        Case "("
          If quoting Then Continue For
          totnesting = totnesting + 1
        Case ")"
          If quoting Then Continue For
          If totnesting = 0 Then Return i
          totnesting = totnesting - 1
        Case ","
          If Not quoting AndAlso totnesting = 0 Then Return i
      End Select
    Next
    Return 0
  End Function

  ''' <summary>
  ''' Matches by reference or by identical full name, then asks the ancestors.
  ''' </summary>
  Private Function FindAssembly(ByVal assemb As Reflection.Assembly) As Boolean
    For pass As Integer = 0 To 1
      For Each ref As Reference In references_(pass)
        Dim assemb2 As Reflection.Assembly = ref.assemb
        If assemb2 IsNot Nothing Then
          If assemb2 Is assemb OrElse assemb2.FullName = assemb.FullName Then Return True
        End If
      Next
    Next
    If parentcontextimpl_ IsNot Nothing Then Return parentcontextimpl_.FindAssembly(assemb)
    Return False
  End Function

  ''' <summary>
  ''' Tries, in order: FindTypeNoCache with the import prefixes, whatever its match count;
  ''' factoryimpl_.VBAlias; the _Debug and _TypeProxy names through Type.GetType; and finally a
  ''' proxy type from the factory.
  ''' </summary>
  Private Function FindTypeNoCache_(ByRef Prefix As String, ByVal ImportPrefixs As List(Of String), ByVal lookup As Boolean, ByRef proxyindex As Integer) As Type
    Dim matches As Integer
    Dim t As Type = FindTypeNoCache(Prefix, ImportPrefixs, matches)
    If t IsNot Nothing Then Return t
    t = factoryimpl_.VBAlias(Prefix)
    If t IsNot Nothing Then Return t
    If Prefix = "FendaLin.Basic._Debug" OrElse Prefix.StartsWith("FendaLin.Basic._TypeProxy") Then Return Type.GetType(Prefix)

    Dim i As Integer = -1
    ' A trailing "[...]" is read as an array suffix unless the name ends in "]]", as bracketed
    ' generic arguments do. The text before the last "[" is resolved as a proxy type with lookup
    ' True. The rank is the count of characters after that "[", so "Foo[]" gives rank 1 and
    ' "Foo[,]" rank 2.
    If Not Prefix.EndsWith("]]") Then i = Prefix.LastIndexOf("["c) ' say we have array of vb arrays embedded in .net
    If i < 0 Then Return factoryimpl_.GetProxyType(Prefix, lookup, proxyindex)

    Dim basename As String = Prefix.Substring(0, i)
    t = factoryimpl_.GetProxyType(basename, True, proxyindex)
    Dim rank As Integer = Prefix.Length - i - 1
    Return If(rank = 1, t.MakeArrayType(), t.MakeArrayType(rank))
  End Function

  ''' <summary>
  ''' Types that failed to load (Nothing entries) and types rejected by IsTypeAllowed are left out.
  ''' The array stays cached per assembly until the next ClearCache.
  ''' </summary>
  Private Function GetAllowedTypes(ByVal assemb As Reflection.Assembly) As Type()
    Dim atypes As Type() = Nothing
    If Not allowedtypecache_.TryGetValue(assemb, atypes) Then
      Dim alist As New List(Of Type)
      For Each type As Type In SafeGetTypes(assemb)
        If type Is Nothing Then Continue For
        If Not factoryimpl_.IsTypeAllowed(type) Then Continue For
        alist.Add(type)
      Next
      atypes = alist.ToArray()
      allowedtypecache_.Add(assemb, atypes)
    End If
    Return atypes
  End Function

  ''' <summary>
  ''' After a partial load the types that did load are still returned, and ex.Types holds Nothing
  ''' for those that failed. Any other failure gives an empty array.
  ''' </summary>
  Private Shared Function SafeGetTypes(ByVal assemb As Reflection.Assembly) As Type()
    Try
      Return assemb.GetTypes()
    Catch ex As Reflection.ReflectionTypeLoadException
      Return ex.Types
    Catch
      Return New Type() {}
    End Try
  End Function

  Private Shared Function TrimTab(ByVal s As String) As String
    Return Trim(Replace(s, vbTab, " "))
  End Function

  ''' <summary>
  ''' Uses lookup False and a fresh proxy counter, so the caller never sees how many proxy types
  ''' were used.
  ''' </summary>
  Private Sub AdjustToNetTypeName(ByRef prefix As String, ByVal importprefixs As List(Of String))
    Dim proxyindex_ As Integer = 0
    AdjustToNetTypeName_(prefix, importprefixs, False, proxyindex_)
  End Sub

  ' process everything in prefix
  ' see comment below re proxyindex method calls for lookup
  Private Sub AdjustToNetTypeName_(ByRef prefix As String, ByVal importprefixs As List(Of String), ByVal lookup As Boolean, ByRef proxyindex As Integer)
    ' Handles three forms. A plain name is replaced by the resolved type's FullName when one is
    ' found. "$FendaLin(key=...)" markers are each replaced in place. A generic "Name(Of A, B)"
    ' has its arguments resolved one by one. "(Of " is tested first, so markers inside generic
    ' arguments are handled by the recursion.
    Dim i As Integer = InStr(prefix, "(Of ")
    If i = 0 Then
      i = InStr(prefix, "$FendaLin(")
      If i = 0 Then
        If Not String.IsNullOrEmpty(prefix) Then
          Dim t As Type = FindTypeNoCache_(prefix, importprefixs, lookup, proxyindex)
          If t IsNot Nothing Then prefix = t.FullName
        End If
        Exit Sub
      End If
      Do
        Dim r As Integer = InStr(i, prefix, ")")
        ' A missing ")" or "=" ends the loop and leaves the text as far as it has been replaced.
        If r = 0 Then Exit Sub
        Dim q As Integer = InStr(i, prefix, "=")
        If q = 0 OrElse q > r Then Exit Sub
        ' The key is the text between "$FendaLin(", which is 10 characters long, and the "=". The
        ' whole "$FendaLin(...)" run is replaced by the proxy type's assembly-qualified name, or by
        ' Object's when none is found.
        Dim k As String = Mid(prefix, i + 10, q - i - 10)
        Dim t As Type = factoryimpl_.GetProxyType(k, lookup, proxyindex)
        ' see comment below re proxyindex method calls for lookup
        prefix = Left(prefix, i - 1) + If(t, GetType(Object)).AssemblyQualifiedName + Mid(prefix, r + 1)
        i = InStr(prefix, "$FendaLin(")
      Loop Until i = 0
    Else
      Dim rank As Integer = 0
      Dim pos As Integer = i + 4
      Dim args As String = ""
      Do
        Dim j As Integer = FindSep(pos, prefix)
        ' Without a closing separator prefix stays unchanged, since it is reassigned only after
        ' all arguments have been read.
        If j = 0 Then Exit Sub
        Dim k As String = TrimTab(Mid(prefix, pos, j - pos))
        Dim done As Boolean = Mid(prefix, j, 1) = ")"
        ' Each argument is adjusted first with lookup=True, so nested "(Of ...)" and "$FendaLin("
        ' forms inside it are resolved before the type search. An argument that still resolves to
        ' nothing becomes Object.
        AdjustToNetTypeName_(k, importprefixs, True, proxyindex) ' change _Debug to FendaLin.Basic._Debug
        Dim t As Type = FindTypeNoCache_(k, importprefixs, True, proxyindex) ' we use Forms.Form but if you used overloads, find the original type name rather than adjusted which might be Basic.Form
        ' when we call FindTypeNoCache_ above, we could give a generic type definition... it would create a superfluous proxy type, but could match an overload. Then
        ' when we call AdjustedTypeName below, we could get intellisense on the generic type definition. So we say lookup=true so that AdjustedTypeName only returns index of
        ' existing proxy. This prevents the extra proxy types from being created, and the intellisense works since we will replace them by the generic base here later
        args += "[" + If(t, GetType(Object)).AssemblyQualifiedName + "]"
        rank = rank + 1
        pos = j + 1
        If done Then Exit Do
        args += ","
      Loop
      ' Builds the reflection form of the name: the argument count after a backtick, the resolved
      ' arguments each in brackets, and any trailing ".Name" turned into "+Name" for a nested
      ' type. For example, "List(Of Foo).Enumerator" becomes "List`1+Enumerator[[<Foo's
      ' assembly-qualified name>]]".
      ' That name is then resolved with the import prefixes and, on one match, replaced by the
      ' type's FullName.
      prefix = TrimTab(Left(prefix, i - 1)) + "`" + CStr(rank) + Replace(TrimTab(Mid(prefix, pos)), ".", "+") + "[" + args + "]"
      Dim matches As Integer = 0, gt As Type = FindTypeNoCache(prefix, importprefixs, matches)
      ' With no match, or with several, prefix keeps the backtick form built above.
      If matches = 1 AndAlso gt IsNot Nothing Then prefix = gt.FullName
    End If
  End Sub

  ' cf to ide-property/Nets
  Public Function NetNames(ByVal Flags As Integer, ByVal Prefix As String, ByVal [Imports] As String) As String
    Dim imports_ As New ImportDefs([Imports], True)
    Dim typeprefix As Boolean = False

    ' special flag cases from vb-complete.js
    Select Case (Flags And &HFF)
      Case 5 ' member
        ' Operation 5 with a ":" prefix returns the type that holds a static member, using the
        ' imports in [Imports] and the shared member cache. Bit &H2000 gives the
        ' assembly-qualified name, and bit &H4000 turns off both AdjustedTypeName options.
        If Left(Prefix, 1) = ":" Then
          If imports_.Imps.Count = 0 Then Return ""
          Dim matches As Integer = 0
          Dim t As Type = FindMember(Prefix, imports_.Imps, matches)
          If t Is Nothing Then Return ""
          Dim tname As String
          If (Flags And &H2000) <> 0 Then
            tname = t.AssemblyQualifiedName
          Else
            Dim autoconvt As Boolean = (Flags And &H4000) <> 0
            tname = factoryimpl_.AdjustedTypeName(t, Nothing, imports_, Not autoconvt, Not autoconvt)
          End If
          Return (tname + GetNetTypeKind(t))
        End If
      Case 10 ' imports
        ' Operation 10 returns the imports of this whole chain as ImportDefs renders them.
        Return AllImportDefs(False).ToString()
      Case &H81 ' Debug |T
        ' Operation &H81 answers only "Debug", compared case-insensitively.
        If StrComp(Prefix, "Debug", CompareMethod.Text) = 0 Then
          Return GetType(_Debug).FullName + " M"
        Else
          Return ""
        End If
      Case 11
        ' Operation 11 with "type|..." returns a description block with the kind, simple name,
        ' full name, assembly and members. Without "|" it falls through to operation 11 in
        ' BuildNetNames.
        Dim ax As Integer = InStr(Prefix, "|")
        If ax <> 0 Then
          Dim tny As String = Left(Prefix, ax - 1)
          AdjustToNetTypeName(tny, imports_.Imps)
          Dim matches As Integer = 0
          Dim t As Type = FindTypeNoCache(tny, imports_.Imps, matches)
          If t Is Nothing Then Return ""
          Dim noimports As New ImportDefs("", False)
          Dim autoconvt As Boolean = (Flags And &H4000) = 0
          tny = factoryimpl_.AdjustedTypeName(t, Nothing, noimports, autoconvt, True)
          Dim tns As String = tny
          ' The simple name is cut after the last "." before the first "(", so dots inside generic
          ' arguments stay. E.g. "Ns.List(Of Ns2.T)" gives "List(Of Ns2.T)".
          ax = Left(tns, InStr(tns + "(", "(")).LastIndexOf("."c)
          If ax <> -1 Then tns = tns.Substring(ax + 1)

          Dim sb As New StringBuilder
          sb.AppendLine()
          ' Kinds are Enum, Delegate, Module for a class without public constructors, Class for
          ' other classes, and Structure; anything else stays Interface.
          Dim tname As String = "Interface"
          If t.IsEnum Then
            tname = "Enum"
          ElseIf t.IsClass Then
            If NetTypeImpl.IsDelegate(t) Then
              tname = "Delegate"
            ElseIf t.GetConstructors().Length = 0 Then
              tname = "Module"
            Else
              tname = "Class"
            End If
          ElseIf t.IsValueType Then
            tname = "Structure"
          End If

          sb.AppendLine("symbol_kind=" & tname)
          sb.AppendLine("symbol_name=" & tns)
          sb.AppendLine("type_name=" & tny)
          sb.AppendLine("assembly_name=" + t.Assembly.FullName)
          If t.IsEnum Then
            Dim utype As String = "Integer"
            ' Type.GetTypeCode on an enum gives the code of its underlying integral type, which
            ' picks the keyword listed with every member.
            Select Case Type.GetTypeCode(t.UnderlyingSystemType)
              Case TypeCode.Byte : utype = "Byte"
              Case TypeCode.SByte : utype = "SByte"
              Case TypeCode.Int16 : utype = "Short"
              Case TypeCode.UInt16 : utype = "UShort"
              Case TypeCode.Int32 : utype = "Integer"
              Case TypeCode.UInt32 : utype = "UInteger"
              Case TypeCode.Int64 : utype = "Long"
              Case TypeCode.UInt64 : utype = "ULong"
            End Select
            For Each s1 As String In [Enum].GetNames(t)
              sb.AppendLine("*members=" & s1 & " As " & utype)
            Next
          Else
            ' Constructors are emitted first, then fields, properties and methods, then events,
            ' whatever order GetMembers returns. Members of a Module are never marked Shared.
            Dim cons As New StringBuilder()
            Dim minfos As New StringBuilder()
            Dim events As New StringBuilder()
            For Each minfo As Reflection.MemberInfo In t.GetMembers()
              Select Case minfo.MemberType
                Case MemberTypes.Constructor
                  Dim cm As Reflection.ConstructorInfo = DirectCast(minfo, Reflection.ConstructorInfo)
                  If Not cm.IsPublic Then Continue For
                  cons.AppendLine("*constructors=" + GetPrototype(imports_, cm, False))
                Case MemberTypes.Field
                  Dim f As Reflection.FieldInfo = DirectCast(minfo, System.Reflection.FieldInfo)
                  If Not f.IsPublic Then Continue For
                  Dim accessor As String = If(tname = "Module" Or Not f.IsStatic, "", "Shared ")
                  minfos.AppendLine("*members=" + accessor + GetPrototype(imports_, f.Name, f, False))
                Case MemberTypes.Property
                  Dim p As Reflection.PropertyInfo = DirectCast(minfo, Reflection.PropertyInfo), m As Reflection.MethodInfo
                  If p.IsSpecialName Then Continue For
                  Dim accessor As String = ""
                  If tname <> "Module" Then
                    m = p.GetGetMethod()
                    If m Is Nothing Then m = p.GetSetMethod()
                    If m IsNot Nothing AndAlso m.IsStatic Then accessor = "Shared "
                  End If
                  ' A property is kept when at least one of its accessors is public.
                  If (p.GetGetMethod() Is Nothing OrElse Not p.GetGetMethod().IsPublic) AndAlso (p.GetSetMethod() Is Nothing OrElse Not p.GetSetMethod().IsPublic) Then Continue For
                  minfos.AppendLine("*members=" + accessor + GetPrototype(imports_, p.Name, p, False))
                Case MemberTypes.Method
                  Dim m As Reflection.MethodInfo = DirectCast(minfo, Reflection.MethodInfo)
                  If Not m.IsPublic OrElse m.IsSpecialName Then Continue For
                  Dim accessor As String = If(tname = "Module" Or Not m.IsStatic, "", "Shared ")
                  minfos.AppendLine("*members=" + accessor + GetPrototype(imports_, m.Name, m, False, False))
                Case MemberTypes.Event
                  Dim e As Reflection.EventInfo = DirectCast(minfo, System.Reflection.EventInfo)
                  If e.IsSpecialName Then Continue For
                  Dim m As Reflection.MethodInfo = e.EventHandlerType.GetMethod("Invoke")
                  ' An event is Shared when its add accessor, public or not, is static.
                  Dim accessor As String = If(tname = "Module" Or Not e.GetAddMethod(True).IsStatic, "", "Shared ")
                  events.AppendLine("*events=" + accessor + GetPrototype(imports_, e.Name, m, False, False))
              End Select
            Next
            sb.Append(cons.ToString())
            sb.Append(minfos.ToString())
            sb.Append(events.ToString())
          End If
          Return sb.ToString()
        End If
      Case 13
        ' Operation 13 is operation 4 with a header block; see the output section below.
        typeprefix = True
      Case 12
      Case Else
    End Select

    ' now, treat word case defaults and other non-special flags
    ' initialization

    Dim proxyindex_ As Integer = 0
    Dim importdefs As ImportDefs = Nothing
    Dim imports2 As String = [Imports],
    usereplicate As Boolean = (Flags And &HFF) = &H5

    ' Chooses the import list. Operation 2 uses [Imports] as given and operation 1 uses none.
    ' Other operations with a non-empty Prefix, except 5 and 9, take the list from Prefix itself:
    ' the text before "|", or all of it, which leaves Prefix empty. That text is converted to
    ' reflection names.
    If (Flags And &HFF) = &H2 Then ' optimize when used as include for vb-names
      importdefs = New ImportDefs(imports2, True)
    ElseIf (Flags And &HFF) = 1 OrElse Flags = &H4002 Then ' [impunknowns and all] or [instancechange]
      imports2 = ""
      importdefs = New ImportDefs(imports2, True)
    ElseIf Not usereplicate AndAlso Not String.IsNullOrEmpty(Prefix) AndAlso (Flags And &HFF) <> &H9 Then
      Dim importsprefix As New ImportDefs([Imports], True)
      Dim imports1st As Integer = InStr(Prefix, "|", CompareMethod.Binary)
      If imports1st = 0 Then
        ' A trailing "*" is left unconverted so the generic-definition match still sees it.
        If Not Prefix.EndsWith("*") Then
          AdjustToNetTypeName_(Prefix, importsprefix.Imps, False, proxyindex_) ' for result templates
        End If
        imports2 = Prefix : Prefix = ""
      Else
        Dim imports0 As String = Left(Prefix, imports1st - 1)
        AdjustToNetTypeName_(imports0, importsprefix.Imps, True, proxyindex_) ' since we are using importsprefix, proxy requests could be for other names
        Prefix = Mid(Prefix, imports1st + 1)
        imports2 = imports0
      End If
      importdefs = New ImportDefs(imports2, True)
    Else
      importdefs = New ImportDefs(imports2, True)
      AdjustToNetTypeName_(Prefix, importdefs.Imps, False, proxyindex_)
    End If

    ' used for members with overloading
    Dim operation As Integer = Flags And &HFF
    Dim dict As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

    If usereplicate Then

      ' With bit &H1000000, Prefix is "type|member(prototype)" and a documentation summary is
      ' returned instead of a name; descr is the member name before "(". Without "|" the type's
      ' own summary, under its "T:" ID, is returned.
      Dim hasargs As Boolean = (Flags And &H1000000) <> 0
      Dim descr As String = Nothing
      Dim paramprefix As String = Nothing
      If hasargs Then
        Dim i As Integer = InStr(Prefix, "|", CompareMethod.Binary)
        If i <> 0 Then
          paramprefix = Mid(Prefix, i + 1)
          Prefix = Left(Prefix, i - 1)
          i = InStr(paramprefix, "(", CompareMethod.Binary)
          If i <> 0 Then descr = Left(paramprefix, i - 1) Else descr = paramprefix
        End If
      End If

      Dim t As Type = FindTypeNoCache_(Prefix, importdefs.Imps, False, proxyindex_)

      ' should not have been called to display help on nothing
      If t Is Nothing Then Return ""

      ' help case
      If hasargs Then
        If descr Is Nothing Then
          Return GetDocSummary(t.Assembly, "T:" + GetDocTypeName(t))
        End If
        Do
          ' Searches t and then each base type for a member whose prototype, built as operation 4
          ' builds it (the static bit for a Shared method, no receiver dropped), equals the text
          ' after "|".
          Dim ms As Reflection.MemberInfo() = t.GetMember(descr)
          For Each m As Reflection.MemberInfo In ms
            If GetPrototype(importdefs, If(TypeOf m Is Reflection.MethodInfo AndAlso DirectCast(m, Reflection.MethodInfo).IsStatic, &H10000, 0), "", m, False, t, False, False) = paramprefix Then
              Return GetDocSummary(m, t)
            End If
          Next
          t = t.BaseType
        Loop While t IsNot Nothing
        Return ""
      End If

      ' Otherwise the type's name and kind are returned, with the name form chosen by bits &H2000
      ' and &H4000 as in the ":" case above.
      Dim tname As String = Nothing
      If (Flags And &H2000) <> 0 Then
        tname = t.AssemblyQualifiedName
      Else
        Dim autoconvt As Boolean = (Flags And &H4000) <> 0
        tname = factoryimpl_.AdjustedTypeName(t, Nothing, importdefs, Not autoconvt, Not autoconvt)
      End If
      Return (tname + GetNetTypeKind(t))

      ' suggestlist for member
    ElseIf operation = 2 AndAlso (Flags And &H4000) = 0 AndAlso Not String.IsNullOrEmpty(Prefix) Then
      ' If multiple imports, add prefix to each import
      ' suggestlist on member uses prefix as the thing to lookup in imports
      For i As Integer = 0 To importdefs.Imps.Count - 1
        ' E.g. imports {"", "System"} with Prefix "IO" become {"IO", "System.IO"}. Prefix is then
        ' emptied, so operation 2 lists what lies under those names.
        If String.IsNullOrEmpty(importdefs.Imps(i)) Then
          importdefs.Imps(i) = Prefix
        Else
          importdefs.Imps(i) += "." + Prefix
        End If
      Next
      Prefix = ""
    End If

    ' Ancestors are queried only while no result text has come back. All of them add to the same
    ' dict, so an entry found in several contexts appears once.
    Dim nn As String = BuildNetNames(Flags, Prefix, importdefs.Imps, [Imports], dict)
    Dim nc As NetContextImpl = parentcontextimpl_
    While nn Is Nothing AndAlso nc IsNot Nothing
      nn = nc.BuildNetNames(Flags, Prefix, importdefs.Imps, [Imports], dict)
      nc = nc.parentcontextimpl_
    End While
    If nn IsNot Nothing Then Return nn

    Dim s As New StringBuilder
    If dict.Count > 0 Then
      ' With bit &H1000, the longest import plus "." that prefixes the first key enumerated is
      ' stripped from every key. E.g. first key "System.IO.File" with imports {"System",
      ' "System.IO"} gives skip 11, so it is listed as "File".
      If (Flags And &H1000) <> 0 Then
        Dim q As String = ""
        For Each q In dict.Keys
          Exit For
        Next
        Dim skip As Integer = 1
        For Each pr As String In imports_.Imps
          Dim pr2 As String = pr + "."
          Dim len2 As Integer = Len(pr2)
          If len2 > skip AndAlso StrComp(pr2, Left(q, len2), CompareMethod.Text) = 0 Then
            skip = len2 + 1
          End If
        Next
        For Each n As String In dict.Keys
          s.AppendLine(Mid(n, skip))
        Next
      Else
        If typeprefix Then
          s.AppendLine()
          ' Operation 13 output starts with a blank line and a symbol_kind: Type when imps(0) ends
          ' with "*", else Method. Next comes a symbol_name taken from the first key up to its
          ' first space or "(". Then each key follows on a "*member=" or "*event=" line.
          If importdefs.Imps(0).EndsWith("*") Then
            s.AppendLine("symbol_kind=Type")
          Else
            s.AppendLine("symbol_kind=Method")
          End If

          Dim methodname As String = Nothing
          For Each k As String In dict.Keys
            If methodname Is Nothing Then
              Dim j As Integer = k.IndexOfAny(New Char() {" "c, "("c})
              If j <> -1 Then
                methodname = Left(k, j)
                Exit For
              End If
              methodname = k
              Exit For
            End If
          Next
          s.AppendLine("symbol_name=" & methodname)
        End If

        For Each n As String In dict.Keys
          If typeprefix Then
            If (Flags And &H40000) <> 0 Then
              s.Append("*event=")
            Else
              s.Append("*member=")
            End If
          End If
          s.AppendLine(n)
        Next
      End If
    End If

    Return s.ToString()
  End Function

  ''' <summary>
  ''' Returns a NetTypeImpl only when exactly one type matches. Matches starts at 0 and reports the
  ''' count, with 2 for an ambiguous name. A name containing ":" is a member lookup.
  ''' </summary>
  Public Function ResolveNetTypeImpl(ByVal Name As String, ByRef Matches As Integer) As NetTypeImpl
    Matches = 0
    If String.IsNullOrEmpty(Name) Then Return Nothing
    Dim t As Type = Nothing
    Dim argparms() As Integer = Nothing
    If InStr(Name, ":") <> 0 Then
      t = FindMember(Name, Matches)
    ElseIf Not Name.Contains("$FendaLin(") Then
      Dim proxies As Integer = 0
      ' Generic arguments are converted with the imports of this whole chain plus the defaults.
      If InStr(Name, "(Of ") <> 0 Then AdjustToNetTypeName_(Name, AllImportPrefixs(True), False, proxies)
      ' An argument that was made a proxy type was not found.
      If proxies > 0 Then Return Nothing
      t = FindType(Name, Matches)
    Else
      Dim argrankl As New List(Of Integer)
      Dim proxyindex As Integer = 0
      Dim name_ As String = Name
      ' Each "$FendaLin(name=n)" is replaced, in order, by the next proxy type, with an optional
      ' array suffix. n must be an integer and is collected into argparms.
      Do
        Dim i As Integer = InStr(name_, "$FendaLin(")
        If i = 0 Then Exit Do
        ' The text after "=" must be an integer and is collected into argparms in order. Each
        ' marker is replaced by the next proxy type. When "[...]" follows, the proxy becomes an
        ' array whose rank is the count of characters between the brackets plus one. E.g.
        ' "$FendaLin(x=3)[,]" yields a two-dimensional array of the first proxy type, with
        ' argparms {3}.
        Dim j As Integer = InStr(i, name_, ")")
        If j = 0 OrElse j < i Then Return Nothing
        Dim parms As String = Mid(name_, i + 9, j - i - 9)
        Dim k As Integer = InStr(parms, "="), parm As Integer = 0
        If k = 0 OrElse Not Integer.TryParse(Mid(parms, k + 1), parm) Then Return Nothing
        Dim t2 As Type = _TypeProxy.GetNextProxyType(proxyindex)
        If Mid(name_, j + 1, 1) = "[" Then
          Dim r As Integer = InStr(j, name_, "]")
          If r = 0 Then Return Nothing
          Dim rank As Integer = r - j - 1
          t2 = If(rank = 1, t2.MakeArrayType(), t2.MakeArrayType(rank))
          j = r
        End If
        name_ = Left(name_, i - 1) + t2.AssemblyQualifiedName + Mid(name_, j + 1)
        argrankl.Add(parm)
      Loop
      argparms = argrankl.ToArray()
      t = FindType(name_, Matches)
    End If
    ' A single match that produced no type is reported as 0 matches.
    If Matches = 1 Then
      If t IsNot Nothing Then
        Return factoryimpl_.FindOrCreateNetTypeImpl(t, argparms)
      End If
      Matches = 0
    End If
    Return Nothing
  End Function

  ''' <summary>
  ''' Clears the factory, this context and each ancestor; contexts below this one are not reached
  ''' from here.
  ''' </summary>
  Public Sub ClearCaches()
    factoryimpl_.ClearCaches()
    Me.ClearCache()
    If (parentcontextimpl_ IsNot Nothing) Then parentcontextimpl_.ClearCaches()
  End Sub

  ''' <summary>
  ''' Shared fields set when the class is first used: the assembly that defines Integer and the one
  ''' that defines _Debug, both compared against in FindTypeOrSubType.
  ''' </summary>
  Private Shared mscorlibassembly_ As System.Reflection.Assembly = GetType(Integer).Assembly
  Private Shared thisassembly_ As System.Reflection.Assembly = GetType(_Debug).Assembly
End Class
