''' <summary>
''' Describes a join between a field of a left table and a field of a right table, with a JoinType
''' saying how they join and a string ID. GetXML writes the relationship as an indented fragment
''' that RelationshipCollection.LoadXML reads back. Clone builds its copy through the full
''' constructor. The ID is neither written to the XML nor carried over by Clone, so reloaded and
''' cloned relationships each get a fresh GUID.
''' </summary>
Public Class Relationship

  Dim m_joinType As JoinType
  Dim m_leftField As String
  Dim m_leftTable As String
  Dim m_rightField As String
  Dim m_rightTable As String
  Dim m_id As String

  Public Sub New()

  End Sub

  Public Sub New(ByVal pJoinType As JoinType,
                     ByVal pLeftField As String,
                     ByVal pLeftTable As String,
                     ByVal pRightField As String,
                     ByVal pRightTable As String)

    m_joinType = pJoinType
    m_leftField = pLeftField
    m_leftTable = pLeftTable
    m_rightField = pRightField
    m_rightTable = pRightTable
    ' Only this constructor assigns an ID; the parameterless one leaves it Nothing until the ID
    ' property is set.
    m_id = System.Guid.NewGuid.ToString

  End Sub

  Public Property JoinType() As JoinType
    Get
      Return m_joinType
    End Get
    Set(ByVal Value As JoinType)
      m_joinType = Value
    End Set
  End Property

  Public Property LeftField() As String
    Get
      Return m_leftField
    End Get
    Set(ByVal Value As String)
      m_leftField = Value
    End Set
  End Property

  Public Property LeftTable() As String
    Get
      Return m_leftTable
    End Get
    Set(ByVal Value As String)
      m_leftTable = Value
    End Set
  End Property

  Public Property RightField() As String
    Get
      Return m_rightField
    End Get
    Set(ByVal Value As String)
      m_rightField = Value
    End Set
  End Property

  Public Property RightTable() As String
    Get
      Return m_rightTable
    End Get
    Set(ByVal Value As String)
      m_rightTable = Value
    End Set
  End Property

  Public Property ID() As String
    Get
      Return m_id
    End Get
    Set(ByVal Value As String)
      m_id = Value
    End Set
  End Property

  ''' <summary>
  ''' Element names are lower case to match the paths LoadXML selects. The four names pass through
  ''' SecurityElement.Escape, so characters such as &amp; or &lt; become entities and the fragment
  ''' stays well formed. The join type is written as its enum member name, which Enum.Parse turns
  ''' back into the value.
  ''' </summary>
  Public Function GetXML() As String

    Dim Result As String = vbTab & "<relationship>" & vbCrLf

    Result &= vbTab & vbTab & "<jointype>" & m_joinType.ToString & "</jointype>" & vbCrLf

    Result &= vbTab & vbTab & "<leftfield>" & System.Security.SecurityElement.Escape(m_leftField) & "</leftfield>" & vbCrLf
    Result &= vbTab & vbTab & "<lefttable>" & System.Security.SecurityElement.Escape(m_leftTable) & "</lefttable>" & vbCrLf
    Result &= vbTab & vbTab & "<rightfield>" & System.Security.SecurityElement.Escape(m_rightField) & "</rightfield>" & vbCrLf
    Result &= vbTab & vbTab & "<righttable>" & System.Security.SecurityElement.Escape(m_rightTable) & "</righttable>" & vbCrLf

    Result &= vbTab & "</relationship>" & vbCrLf

    Return Result

  End Function

  ''' <summary>
  ''' Passing the values to the full constructor means the copy's ID is a new GUID, not the
  ''' original's.
  ''' </summary>
  Public Function Clone() As Relationship

    Dim Result As New Relationship(m_joinType, m_leftField, m_leftTable, m_rightField, m_rightTable)

    Return Result

  End Function

End Class
