''' <summary>
''' Stores LanguageField items in insertion order and finds them by name, or by name and type
''' together. Both lookups compare upper-cased strings and return the first hit or Nothing. Remove
''' and the indexer do no range check of their own, leaving out-of-range errors to the underlying
''' list.
''' </summary>
Public Class LanguageFieldCollection
  Inherits CollectionBase

  Public Overloads Sub Add(ByVal oLF As LanguageField)
    Me.List.Add(oLF)
  End Sub

  Public Overloads Sub Remove(ByVal Index As Integer)
    Me.List.RemoveAt(Index)
  End Sub

  Default Public Property Item(ByVal Index As Integer) As LanguageField
    Get
      Return CType(Me.List(Index), LanguageField)
    End Get
    Set(ByVal Value As LanguageField)
      Me.List(Index) = Value
    End Set
  End Property

  Public Function FindByName(ByVal pName As String) As LanguageField

    For Each F As LanguageField In Me.List
      If F.Name.ToUpper = pName.ToUpper Then Return F
    Next

    Return Nothing

  End Function

  ''' <summary>
  ''' Both parts must match, so a name stored under another type yields Nothing.
  ''' </summary>
  Public Function FindByNameAndType(ByVal pName As String, ByVal pType As String) As LanguageField

    For Each F As LanguageField In Me.List
      If F.Name.ToUpper = pName.ToUpper AndAlso
         F.Type.ToUpper = pType.ToUpper Then Return F
    Next

    Return Nothing

  End Function

  Public Function Clone() As LanguageFieldCollection

    Dim Result As New LanguageFieldCollection()

    For Each LF As LanguageField In Me.List

      Result.Add(LF.Clone)

    Next

    Return Result

  End Function

End Class
