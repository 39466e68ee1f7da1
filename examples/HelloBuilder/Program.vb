''' <summary>
''' Does the host's part at start, as the native engine does, then builds a string from the
''' command line through the library: a StringBuilder created, appended to and read late-bound.
''' </summary>
Module Program
    Const InvokeMethod As Short = 0
    Const InvokeGet As Short = 1
    Const InvokeNew As Short = 32

    Sub Main(ByVal args() As String)
        Dim util As New NetUtil()
        If Not util.CompatibilityCheck("10.40.002") Then Throw New Exception("Incompatible engine version.")
        util.AttachCallback(New HostCallback())
        Dim factory As INetFactory = util.DefaultNetFactory()

        Dim context As INetContext = factory.CreateNetContext()
        context.AddAssembly(0, 0, factory.LoadAssembly("mscorlib"))
        context.AddImport("System")
        Dim matches As Integer
        Dim sbtype As INetType = context.ResolveNetType("Text.StringBuilder", matches)

        Dim builder As INetBox = Invoke(sbtype, Nothing, context, "", InvokeNew)
        For Each arg As String In args
            For Each text As String In {arg, " "}
                Dim value As INetBox = factory.CreateBox()
                value.SetValue(text)
                Invoke(sbtype, builder, context, "Append", InvokeMethod, value)
            Next
        Next
        Dim length As INetBox = Invoke(sbtype, builder, context, "Length", InvokeGet)

        Console.WriteLine(builder.ToString2())
        Console.WriteLine(length.ToString2())
        util.AttachCallback(Nothing)
    End Sub

    ''' <summary>
    ''' A late-bound call as the engine makes it: a failure comes back in Ex.
    ''' </summary>
    Function Invoke(ByVal type As INetType, ByVal target As INetBox, ByVal context As INetContext, ByVal name As String, ByVal kind As Short, ParamArray args() As INetBox) As INetBox
        Dim hint As Integer, ex As INetBox = Nothing
        Dim result As INetBox = type.InvokeMember(target, context, name, kind, args, Nothing, hint, ex)
        If ex IsNot Nothing Then ex.ThrowException()
        Return result
    End Function
End Module
