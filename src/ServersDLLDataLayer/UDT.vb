''' <summary>
''' Holds a name and a FieldCollection fixed at construction, plus a description given then or set
''' later. The three-argument constructor delegates to the two-argument one. Fields returns the very
''' collection the caller passed in, so changes made through either reference are shared.
''' </summary>
Public Class UDT

  Dim m_name As String
  Dim m_fields As FieldCollection
  Dim m_description As String

  Public Sub New(pName As String,
                 pFields As FieldCollection)
    m_name = pName
    m_fields = pFields
  End Sub

  Public Sub New(pName As String,
                 pFields As FieldCollection,
                 pDescription As String)
    Me.New(pname, pFields)
    m_description = pDescription
  End Sub

  Public Property Description() As String
    Get
      Return m_description
    End Get
    Set(ByVal Value As String)
      m_description = Value
    End Set
  End Property

  Public ReadOnly Property Name() As String
    Get
      Return m_name
    End Get
  End Property

  Public ReadOnly Property Fields() As FieldCollection
    Get
      Return m_fields
    End Get
  End Property

End Class
