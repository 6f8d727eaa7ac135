' Keeps an ordered list of Field items, filled either by Add or by LoadXML. LoadXML reads
' fields/field nodes under a given XML node and tags each field with the parent table name. Name
' lookups ignore letter case and return the first match, and SetDescription builds on that lookup,
' doing nothing when no field matches. Remove and the indexer throw a plain Exception for indexes
' at or past the count. Clone rebuilds the list from each field's own Clone, so the copy never
' holds the same list object as the original.
Imports System.Xml

Public Class FieldCollection
  Inherits CollectionBase

  Public Overloads Sub Add(ByVal oItem As Field)
    Me.List.Add(oItem)
  End Sub

  Public Overloads Sub Remove(ByVal Index As Integer)
    ' An index at or past Count raises a generic "Invalid Index" Exception instead of the list's
    ' own out-of-range error.
    If Index < Me.List.Count Then
      Me.List.RemoveAt(Index)
    Else
      Throw New Exception("Invalid Index")
    End If
  End Sub

  ''' <summary>
  ''' Compares upper-cased names, so "CustID" finds a field named "custid". With duplicate names the
  ''' earliest added wins, and Nothing means no match.
  ''' </summary>
  Public Function FindByName(ByVal pName As String) As Field

    For Each F As Field In Me.List
      If F.Name.ToUpper = pName.ToUpper Then Return F
    Next

    Return Nothing

  End Function

  Public Sub SetDescription(ByVal pName As String, ByVal pDescription As String)

    Dim F As Field = FindByName(pName)

    If Not F Is Nothing Then
      F.Description = pDescription
    End If

  End Sub

  Default Public Readonly Property Item(ByVal Index As Integer) As Field
    Get
      If Index >= Me.List.Count Then
        Throw New Exception("Invalid Index")
      End If
      Return Me.List(Index)
    End Get
  End Property

  ''' <summary>
  ''' Appends rather than replaces, so loading the same node twice duplicates every field. A field
  ''' node lacking any of the sixteen checked child elements is skipped silently. A node with all of
  ''' them but non-numeric length, precision or scale, or a non-Boolean flag, makes CLng or CBool
  ''' throw partway through, and the fields already added stay in the list.
  ''' </summary>
  Public Sub LoadXML(ByVal oNode As XmlNode, ByVal Parent As String)

    For Each it As XmlNode In oNode.SelectNodes("fields/field")

      If Not (it.SelectSingleNode("name") Is Nothing) AndAlso
         Not (it.SelectSingleNode("type") Is Nothing) AndAlso
         Not (it.SelectSingleNode("default") Is Nothing) AndAlso
         Not (it.SelectSingleNode("length") Is Nothing) AndAlso
         Not (it.SelectSingleNode("precision") Is Nothing) AndAlso
         Not (it.SelectSingleNode("scale") Is Nothing) AndAlso
         Not (it.SelectSingleNode("isPrimaryKey") Is Nothing) AndAlso
         Not (it.SelectSingleNode("isIdentity") Is Nothing) AndAlso
         Not (it.SelectSingleNode("isKey") Is Nothing) AndAlso
         Not (it.SelectSingleNode("isNullable") Is Nothing) AndAlso
         Not (it.SelectSingleNode("userType") Is Nothing) AndAlso
         Not (it.SelectSingleNode("isInputOnly") Is Nothing) AndAlso
         Not (it.SelectSingleNode("minLen") Is Nothing) AndAlso
         Not (it.SelectSingleNode("maxLen") Is Nothing) AndAlso
         Not (it.SelectSingleNode("sqlName") Is Nothing) AndAlso
         Not (it.SelectSingleNode("defaultNullValue") Is Nothing) Then

        ' The argument order differs from the element order checked above: default comes after
        ' scale, and isNullable comes before isPrimaryKey.
        Dim [oF] As Field = New Field(it.SelectSingleNode("name").InnerText,
                                    it.SelectSingleNode("type").InnerText,
                                    CLng(it.SelectSingleNode("length").InnerText),
                                    CLng(it.SelectSingleNode("precision").InnerText),
                                    CLng(it.SelectSingleNode("scale").InnerText),
                                    it.SelectSingleNode("default").InnerText,
                                    CBool(it.SelectSingleNode("isNullable").InnerText),
                                    CBool(it.SelectSingleNode("isPrimaryKey").InnerText),
                                    CBool(it.SelectSingleNode("isIdentity").InnerText),
                                    CBool(it.SelectSingleNode("isKey").InnerText),
                                    "",
                                    it.SelectSingleNode("userType").InnerText,
                                    it.SelectSingleNode("sqlName").InnerText)
        [oF].IsInputOnly = CBool(it.SelectSingleNode("isInputOnly").InnerText)
        [oF].MinLength = it.SelectSingleNode("minLen").InnerText
        [oF].MaxLength = it.SelectSingleNode("maxLen").InnerText
        [oF].DefaultNullValue = it.SelectSingleNode("defaultNullValue").InnerText
        ' Every loaded field records Parent as its table, and TypeCollection.FindType and
        ' FindExistingType later compare against it.
        [oF].Table = Parent
        Add([oF])

      End If

    Next

  End Sub

  ''' <summary>
  ''' Only the collection is rebuilt here; how deep each item's copy goes depends on Field.Clone.
  ''' </summary>
  Public Function Clone() As FieldCollection
    Dim Result As New FieldCollection
    For Each F As Field In Me.List
      Result.Add(F.Clone)
    Next
    Return Result
  End Function

End Class
