''' <summary>
''' Describes a named data type: its base type string, length, precision and scale, text minimum and
''' maximum lengths, nullability, a script, and the fields that use it. Every value comes through
''' the single ten-argument constructor, in that order, and each is then readable and settable by
''' property. Clone passes every value back to the constructor and copies Fields through
''' FieldCollection.Clone, so the new type does not share the original's field list.
''' </summary>
Public Class TypeObject

  Private _name As String
  Private _length As Long
  Private _precision As Long
  Private _scale As Long
  Private _type As String
  Private _minLength As String
  Private _maxLength As String
  Private _isNullable As Boolean
  Private _script As String
  ''' <summary>
  ''' The empty collection created here is replaced by the constructor's pFields, so Fields is
  ''' Nothing if the caller passes Nothing.
  ''' </summary>
  Private _fields As New FieldCollection

  Public Sub New(ByVal pName As String, ByVal pLength As Long, ByVal pPrecision As Long, ByVal pScale As Long, ByVal pType As String,
                 ByVal pMinLength As String, ByVal pMaxLength As String, ByVal pIsNullable As Boolean, ByVal pScript As String, ByVal pFields As FieldCollection)
    _name = pName
    _length = pLength
    _precision = pPrecision
    _scale = pScale
    _type = pType
    _minLength = pMinLength
    _maxLength = pMaxLength
    _isNullable = pIsNullable
    _script = pScript
    _fields = pFields
  End Sub

  Public Property Name() As String
    Get
      Return _name
    End Get
    Set(ByVal Value As String)
      _name = Value
    End Set
  End Property

  Public Property Length() As Long
    Get
      Return _length
    End Get
    Set(ByVal Value As Long)
      _length = Value
    End Set
  End Property

  Public Property Precision() As Long
    Get
      Return _precision
    End Get
    Set(ByVal Value As Long)
      _precision = Value
    End Set
  End Property

  Public Property Scale() As Long
    Get
      Return _scale
    End Get
    Set(ByVal Value As Long)
      _scale = Value
    End Set
  End Property

  Public Property Type() As String
    Get
      Return _type
    End Get
    Set(ByVal Value As String)
      _type = Value
    End Set
  End Property

  Public Property MinLength() As String
    Get
      Return _minLength
    End Get
    Set(ByVal Value As String)
      _minLength = Value
    End Set
  End Property

  Public Property MaxLength() As String
    Get
      Return _maxLength
    End Get
    Set(ByVal Value As String)
      _maxLength = Value
    End Set
  End Property

  Public Property IsNullable() As Boolean
    Get
      Return _isNullable
    End Get
    Set(ByVal Value As Boolean)
      _isNullable = Value
    End Set
  End Property

  Public Property Script() As String
    Get
      Return _script
    End Get
    Set(ByVal Value As String)
      _script = Value
    End Set
  End Property

  Public Property Fields() As FieldCollection
    Get
      Return _fields
    End Get
    Set(ByVal Value As FieldCollection)
      _fields = Value
    End Set
  End Property

  Public Function Clone() As TypeObject
    ' Calls _fields.Clone, so Clone needs Fields to be non-Nothing; the numbers, flag and strings
    ' are passed over as they are.
    Dim Result As New TypeObject(_name, _length, _precision, _scale, _type, _minLength, _maxLength, _isNullable, _script, _fields.Clone)
    Return Result
  End Function

End Class
