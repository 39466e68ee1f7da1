' Declares COM IDispatch by its IID for calling GetTypeInfoCount and GetTypeInfo; the last two
' members hold their vtable slots in order.
Imports System.Runtime.InteropServices

<ComImport(), Guid("00020400-0000-0000-C000-000000000046"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)> _
Friend Interface IDispatch
    Sub GetTypeInfoCount(ByRef pctinfo As UInteger)
    Sub GetTypeInfo(ByVal itinfo As UInteger, ByVal lcid As UInteger, ByRef pptinfo As IntPtr)
    Sub stub_GetIDsOfNames()
    Sub stub_Invoke()
End Interface
