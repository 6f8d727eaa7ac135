''' <summary>
''' Pairs a LanguageFieldCollection with a script string. Clone copies the script and clones the
''' field list item by item, so the copy's list changes independently. Clone needs LanguageFields
''' set first, because the parameterless constructor leaves it Nothing.
''' </summary>
Public Class DataObject

  Dim m_fields As LanguageFieldCollection
  Dim m_script As String

  Public Sub New()
  End Sub

  Public Sub New(pLanguageFields As LanguageFieldCollection, pScript As String)
    Me.m_fields = pLanguageFields
    m_script = pScript
  End Sub

  Public Property LanguageFields() As LanguageFieldCollection
    Get
      Return m_fields
    End Get
    Set(ByVal Value As LanguageFieldCollection)
      m_fields = Value
    End Set
  End Property

  Public Property Script() As String
    Get
      Return m_script
    End Get
    Set(ByVal Value As String)
      m_script = Value
    End Set
  End Property

  Public Function Clone() As DataObject

    Dim Result As New DataObject(Me.m_fields.Clone, m_script)

    Return Result

  End Function

End Class
