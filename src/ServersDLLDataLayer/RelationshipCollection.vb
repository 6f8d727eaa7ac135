' Holds Relationship items and fills itself from relationships/relationship nodes under a given
' XML node, the reverse of Relationship.GetXML. LoadXML appends to the existing list and checks
' for no child elements first. A missing child therefore raises a null reference error, and an
' unknown join type name makes Enum.Parse throw. Clone copies each relationship, giving each copy
' a new ID.
Imports System.Xml

Public Class RelationshipCollection
  Inherits CollectionBase

  Public Overloads Sub Add(ByVal oRelationship As Relationship)
    Me.List.Add(oRelationship)
  End Sub

  Default Public Property Item(ByVal Index As Integer) As Relationship

    Get

      Return List(Index)

    End Get

    Set(ByVal Value As Relationship)

      List(Index) = Value

    End Set

  End Property

  Public Sub LoadXML(ByVal oNode As XmlNode)

    For Each it As XmlNode In oNode.SelectNodes("relationships/relationship")

      ' The third argument, True, makes the join type name match in any letter case.
      Dim R As Relationship = New Relationship(CType([Enum].Parse(GetType(JoinType), it.SelectSingleNode("jointype").InnerText, True),
                                                         JoinType),
                                                         it.SelectSingleNode("leftfield").InnerText,
                                                         it.SelectSingleNode("lefttable").InnerText,
                                                         it.SelectSingleNode("rightfield").InnerText,
                                                         it.SelectSingleNode("righttable").InnerText)
      Add(R)

    Next

  End Sub

  Public Function Clone() As RelationshipCollection

    Dim Result As New RelationshipCollection

    For Each R As Relationship In Me.List
      Result.Add(R.Clone)
    Next

    Return Result

  End Function

End Class
