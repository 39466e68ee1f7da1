Imports System.Reflection

''' <summary>
''' One referenced assembly of a context, with the reference text it was added under.
''' </summary>
Public Structure Reference
    Public assemb As Assembly
    Public reference As String
End Structure
