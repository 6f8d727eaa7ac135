''' <summary>
''' Pairs a name with a type string. Clone copies both into a fresh instance, and
''' LanguageFieldCollection matches on these two values ignoring letter case.
''' </summary>
Public Class LanguageField

  Dim m_name As String
  Dim m_type As String

  Public Property Name() As String
    Get
      Return m_name
    End Get
    Set(ByVal Value As String)
      m_name = Value
    End Set
  End Property

  Public Property Type() As String
    Get
      Return m_type
    End Get
    Set(ByVal Value As String)
      m_type = Value
    End Set
  End Property

  Public Function Clone() As LanguageField

    Dim Result As New LanguageField
    Result.Name = m_name
    Result.Type = m_type

    Return Result

  End Function

End Class
