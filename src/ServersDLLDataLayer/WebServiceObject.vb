''' <summary>
''' Holds three strings for one web service: the script, its code-behind and its resx. They are set
''' together by the constructor or one at a time by property. Clone hands all three to the
''' constructor to build a separate instance with the same values.
''' </summary>
Public Class WebServiceObject

  Dim m_script As String
  Dim m_codeBehind As String
  Dim m_resx As String

  Public Sub New()
  End Sub

  Public Sub New(pScript As String, pCodeBehind As String, pResx As String)
    m_script = pScript
    m_codeBehind = pCodeBehind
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

  Public Property CodeBehind() As String
    Get
      Return m_codeBehind
    End Get
    Set(ByVal Value As String)
      m_codeBehind = Value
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

  Public Function Clone() As WebServiceObject

    Dim Result As New WebServiceObject(m_script, m_codeBehind, m_resx)

    Return Result

  End Function

End Class
