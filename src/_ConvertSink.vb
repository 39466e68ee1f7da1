' Supplies a do-nothing notification sink for type library conversion: reported events are
' discarded and referenced type libraries are never resolved to an assembly.
Imports System.Reflection
Imports System.Runtime.InteropServices

Friend Class _ConvertSink
  Implements ITypeLibImporterNotifySink

  Public Sub ReportEvent(ByVal eventKind As ImporterEventKind, ByVal eventCode As Integer, ByVal eventMsg As String) Implements ITypeLibImporterNotifySink.ReportEvent
  End Sub

  Public Function ResolveRef(ByVal typeLib As Object) As Assembly Implements ITypeLibImporterNotifySink.ResolveRef
    Return Nothing
  End Function

End Class
