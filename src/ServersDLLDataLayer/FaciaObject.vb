''' <summary>
''' Holds one script string, set through the constructor or Script property, and Clone builds a new
''' instance with the same string.
''' </summary>
Public Class FaciaObject

  Dim m_script As String

  Public Sub New()
  End Sub

  Public Sub New(pScript As String)
    m_script = pScript
  End Sub

  Public Property Script() As String
    Get
      Return m_script
    End Get
    Set(ByVal Value As String)
      m_script = Value
    End Set
  End Property

  Public Function Clone() As FaciaObject

    Dim Result As New FaciaObject(m_script)

    Return Result

  End Function

End Class
