''' <summary>
''' Holds three form strings, for locate, data and filter, given together through the constructor or
''' one at a time through properties. Clone copies all three into a new instance; the locate value
''' is read through its property, which returns the same field.
''' </summary>
Public Class MobileObject

  Private _LocateForm As String
  Private _DataForm As String
  Private _FilterForm As String

  Public Sub New()
  End Sub

  Public Sub New(ByVal LocateForm As String, ByVal DataForm As String, ByVal FilterForm As String)
    _LocateForm = LocateForm
    _DataForm = DataForm
    _FilterForm = FilterForm
  End Sub

  Public Property LocateForm() As String
    Get
      Return _LocateForm
    End Get
    Set(ByVal Value As String)
      _LocateForm = Value
    End Set
  End Property

  Public Property DataForm() As String
    Get
      Return _DataForm
    End Get
    Set(ByVal Value As String)
      _DataForm = Value
    End Set
  End Property

  Public Property FilterForm() As String
    Get
      Return _FilterForm
    End Get
    Set(ByVal Value As String)
      _FilterForm = Value
    End Set
  End Property

  Public Function Clone() As MobileObject
    Dim Result As New MobileObject
    Result.DataForm = _DataForm
    Result.FilterForm = _FilterForm
    Result.LocateForm = LocateForm
    Return Result
  End Function

End Class
