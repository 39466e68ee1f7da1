''' <summary>
''' Identifies one delegate wrapper by its delegate type plus the COM delegate pointer. Two
''' targets are equal only when both parts match.
''' </summary>
Friend Structure _DelegateTarget

  Public Sub New(dt As Type, ComDelegate As IntPtr)
    m_DelegateType = dt
    m_ComDelegate = ComDelegate
  End Sub

  Public ReadOnly Property ComDelegate As IntPtr
    Get
      Return m_ComDelegate
    End Get
  End Property

  Public ReadOnly Property DelegateType As Type
    Get
      Return m_DelegateType
    End Get
  End Property

  ''' <summary>
  ''' Hashes both fields that Equals compares, so equal targets always hash alike.
  ''' </summary>
  Public Overrides Function GetHashCode() As Integer
    Return m_DelegateType.GetHashCode Xor m_ComDelegate.GetHashCode
  End Function

  Public Overrides Function Equals(obj As Object) As Boolean
    Return TypeOf obj Is _DelegateTarget AndAlso Equals(DirectCast(obj, _DelegateTarget))
  End Function

  Public Overloads Function Equals(d As _DelegateTarget) As Boolean
    Return m_DelegateType.Equals(d.DelegateType) AndAlso m_ComDelegate.Equals(d.ComDelegate)
  End Function

  Public Overrides Function ToString() As String
    Return m_DelegateType.ToString & " (0x" & Hex(m_ComDelegate.ToInt64) & ")"
  End Function

  Private m_DelegateType As Type
  Private m_ComDelegate As IntPtr

End Structure
