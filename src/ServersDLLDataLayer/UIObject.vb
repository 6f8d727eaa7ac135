''' <summary>
''' Holds a script and a resx string, set together by the constructor or separately by property.
''' Clone returns a new instance with both strings.
''' </summary>
Public Class UIObject

  Dim m_script As String
  Dim m_resx As String

  Public Sub New()
  End Sub

  Public Sub New(pScript As String, pResx As String)
    m_script = pScript
    m_resx = pResx
  End Sub

  Public Property Script() As String
    Get
      Return m_script
    End Get
    Set(ByVal Value As String)
      m_script = Value
    End Set
  End Property

  Public Property Resx() As String
    Get
      Return m_resx
    End Get
    Set(ByVal Value As String)
      m_resx = Value
    End Set
  End Property

  Public Function Clone() As UIObject

    Dim Result As New UIObject(m_script, m_resx)

    Return Result

  End Function

End Class
