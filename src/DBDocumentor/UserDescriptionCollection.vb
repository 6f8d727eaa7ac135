''' <summary>
''' A typed list of UserDescription items built on CollectionBase. Each database's descriptions are
''' gathered into one of these lists, and GetXML turns them into a complete XML document. Each
''' item's fragment is placed under a &lt;descriptions&gt; root in insertion order.
''' </summary>
Public Class UserDescriptionCollection
    Inherits System.Collections.CollectionBase

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal FileName As String)
        MyBase.New()
    End Sub

    Public Sub Add(ByVal oItem As UserDescription)
        List.Add(oItem)
    End Sub

    ''' <summary>
    ''' Only the upper bound is checked here. A negative index goes to List.RemoveAt, which throws
    ''' its own ArgumentOutOfRangeException.
    ''' </summary>
    Public Overloads Sub Remove(ByVal Index As Integer)
        If Index < List.Count Then
            List.RemoveAt(Index)
        Else
            Throw New Exception("Description could not be located at the supplied index")
        End If
    End Sub

    ''' <summary>
    ''' Items are matched on ObjectName and ObjectType only, not on parent, and the first match is
    ''' replaced in place. For example, if two fields named Id belong to different tables, the
    ''' earlier one is replaced.
    ''' </summary>
    Public Sub Replace(ByVal oItem As UserDescription)

        For i As Integer = 0 To List.Count - 1
            With CType(List(i), UserDescription)
                If .ObjectName = oItem.ObjectName AndAlso _
                    .ObjectType = oItem.ObjectType Then
                    List.RemoveAt(i)
                    List.Insert(i, oItem)
                    Exit Sub
                End If
            End With
        Next i

        Throw New Exception("Unable to locate an item with the given name and object type")

    End Sub

    Default Public ReadOnly Property Item(ByVal Index As Integer) As UserDescription
        Get
            If Index >= MyBase.List.Count Then Throw New Exception("Invalid Index")

            Return CType(MyBase.List.Item(Index), UserDescription)
        End Get
    End Property

    ''' <summary>
    ''' An empty collection still yields a declaration and an empty root element.
    ''' </summary>
    Public Function GetXML() As String

        Dim XML As String = ""

        XML = "<?xml version=""1.0"" standalone=""yes""?>" & vbCrLf

        XML &= "<descriptions>" & vbCrLf

        For iIndex As Integer = 0 To MyBase.List.Count - 1
            XML &= Item(iIndex).GetXML
        Next

        XML &= "</descriptions>"

        Return XML

    End Function

End Class

Public Enum DocumentationObjectType
    Server = 0
    Database = 1
    Table = 2
    Field = 3
    StoredProcedure = 4
    Parameter = 5
    View = 6
    StoredFunction = 7
End Enum
