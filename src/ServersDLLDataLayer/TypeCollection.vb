''' <summary>
''' Holds TypeObject items and finds them by type name, by a field of a given table, or by an
''' equivalent field from another table. Every search returns the first hit in insertion order, or
''' Nothing; Remove ignores indexes outside the list.
''' </summary>
Public Class TypeCollection
  Inherits CollectionBase

  Public Overloads Sub Add(ByVal pType As TypeObject)
    Me.List.Add(pType)
  End Sub

  Public Overloads Sub Remove(ByVal Index As Integer)
    If Index >= 0 AndAlso Index < Me.List.Count Then
      Me.List.RemoveAt(Index)
    End If
  End Sub

  Default Public Property Item(ByVal Index As Integer) As TypeObject
    Get
      Return CType(Me.List(Index), TypeObject)
    End Get
    Set(ByVal Value As TypeObject)
      Me.List(Index) = Value
    End Set
  End Property

  Public Function FindType(ByVal pField As String, ByVal pTable As String) As TypeObject

    For Each T As TypeObject In Me.List
      For Each F As Field In T.Fields
        Dim FName As String
        If Not pField.StartsWith("@") Then
          FName = pField
        Else
          FName = pField.Substring(1)
        End If
        If F.Name.ToUpper = FName.ToUpper AndAlso
           F.Table.ToUpper = pTable.ToUpper Then Return T
      Next
    Next

    Return Nothing

  End Function

  Public Function FindByName(ByVal pName As String) As TypeObject

    For Each T As TypeObject In Me.List
      If T.Name.ToUpper = pName.ToUpper Then Return T
    Next

    Return Nothing

  End Function

  ''' <summary>
  ''' Compares name, type, identity, primary key and length exactly, case included, and requires a
  ''' different Table. A column already grouped under a type from one table is therefore found when
  ''' the same column appears in another table.
  ''' </summary>
  Public Function FindExistingType(oField As Field) As TypeObject
    For Each T As TypeObject In Me.List
      For Each F As Field In T.Fields
        If F.Name = oField.Name AndAlso
           F.Type = oField.Type AndAlso
           F.IsIdentity = oField.IsIdentity AndAlso
           F.IsPrimaryKey = oField.IsPrimaryKey AndAlso
           F.Length = oField.Length AndAlso
           F.Table <> oField.Table Then
          Return T
        End If
      Next
    Next
    Return Nothing
  End Function

  Public Function Clone() As TypeCollection
    Dim Result As New TypeCollection
    For Each T As TypeObject In Me.List
      Result.Add(T.Clone)
    Next
    Return Result
  End Function

End Class
