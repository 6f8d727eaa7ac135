''' <summary>
''' Holds UDT items in insertion order. Remove rejects indexes outside 0 to Count-1, and the indexer
''' rejects indexes at or past Count, both with a plain "Invalid Index" Exception.
''' </summary>
Public Class UDTCollection
  Inherits CollectionBase

  Public Overloads Sub Add(ByVal oItem As UDT)
    Me.List.Add(oItem)
  End Sub

  Public Overloads Sub Remove(ByVal Index As Integer)
    If Index >= 0 AndAlso Index < Me.List.Count Then
      Me.List.RemoveAt(Index)
    Else
      Throw New Exception("Invalid Index")
    End If
  End Sub

  Default Public Readonly Property Item(ByVal Index As Integer) As UDT
    Get
      If Index >= Me.List.Count Then
        Throw New Exception("Invalid Index")
      End If
      Return Me.List(Index)
    End Get
  End Property

End Class
