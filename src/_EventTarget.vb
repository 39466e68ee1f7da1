' Pairs an event's reflection metadata with a native COM delegate pointer to form a value key.
' Equality requires both parts to match and the hash combines both, so the key can identify one
' subscription in a hashed collection.
Imports System.Reflection

Friend Structure _EventTarget

  Public Sub New(ei As EventInfo, ComDelegate As IntPtr)
    m_EventInfo = ei
    m_ComDelegate = ComDelegate
  End Sub

  Public ReadOnly Property ComDelegate As IntPtr
    Get
      Return m_ComDelegate
    End Get
  End Property

  Public ReadOnly Property EventInfo As EventInfo
    Get
      Return m_EventInfo
    End Get
  End Property

  Public Overrides Function GetHashCode() As Integer
    Return m_EventInfo.GetHashCode Xor m_ComDelegate.GetHashCode
  End Function

  Public Overrides Function Equals(obj As Object) As Boolean
    Return TypeOf obj Is _EventTarget AndAlso Equals(DirectCast(obj, _EventTarget))
  End Function

  Public Overloads Function Equals(d As _EventTarget) As Boolean
    Return m_EventInfo.Equals(d.EventInfo) AndAlso m_ComDelegate.Equals(d.ComDelegate)
  End Function

  Public Overrides Function ToString() As String
    ' Shows the pointer in hexadecimal after the event description.
    Return m_EventInfo.ToString & " (0x" & Hex(m_ComDelegate.ToInt64) & ")"
  End Function

  Private m_EventInfo As EventInfo
  Private m_ComDelegate As IntPtr

End Structure
