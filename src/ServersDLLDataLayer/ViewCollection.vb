' Keeps View objects in a CollectionBase list. It provides typed add, remove and read-only index
' access, lookups by ID or name, and bulk loading from XML. LoadXML shares one HighLighter built
' from the token file across all views it creates, reading view elements in the form View.GetXML
' writes. Clone copies every view through View.Clone.
Imports System.Xml

Public Class ViewCollection
    Inherits CollectionBase

    'Methods
#Region " Methods "
    Public Sub Add(ByVal oItem As View)
        List.Add(oItem)
    End Sub

    ''' <summary>
    ''' Only the upper bound is checked; a negative index is left to List.RemoveAt, which throws
    ''' ArgumentOutOfRangeException.
    ''' </summary>
    Public Sub Remove(ByVal Index As Integer)
        If Index < List.Count Then
            List.RemoveAt(Index)
        Else
            Throw New Exception("Invalid Index")
        End If
    End Sub

    ''' <summary>
    ''' Case-insensitive comparison through ToUpper; it returns the first match in list order, or
    ''' Nothing.
    ''' </summary>
    Public Function FindByID(ByVal pID As String) As View
        Dim oView As View
        Dim i As IEnumerator
        i = List.GetEnumerator()
        While i.MoveNext()
            oView = CType(i.Current, View)
            If oView.ID.ToUpper = pID.ToUpper Then
                Return oView
            End If
        End While
        Return Nothing
    End Function

    ''' <summary>
    ''' Same case-insensitive, first-match search, applied to Name.
    ''' </summary>
    Public Function FindByName(ByVal pName As String) As View
        Dim oView As View
        Dim i As IEnumerator
        i = List.GetEnumerator()
        While i.MoveNext()
            oView = CType(i.Current, View)
            If oView.Name.ToUpper = pName.ToUpper Then
                Return oView
            End If
        End While
        Return Nothing
    End Function

    ''' <summary>
    ''' Appends to existing items without clearing them; oNode is the parent of the views element.
    ''' </summary>
    Public Sub LoadXML(ByVal oNode As XmlNode, ByVal TokenFile As String)
        Dim oView As View
        Dim oViewNode As XmlNode
        Dim oHighLighter As HighLighter
        oHighLighter = New HighLighter(TokenFile)
        Dim i As IEnumerator
        i = oNode.SelectNodes("views/view").GetEnumerator()
        While i.MoveNext()
            oViewNode = CType(i.Current, XmlNode)
            ' Elements missing name, script or sqlName are skipped silently.
            If Not oViewNode.SelectSingleNode("name") Is Nothing Then
                If Not oViewNode.SelectSingleNode("script") Is Nothing Then
                    If Not oViewNode.SelectSingleNode("sqlName") Is Nothing Then
                        oView = New View(oHighLighter, oViewNode.SelectSingleNode("name").InnerText, oViewNode.SelectSingleNode("script").InnerText)
                        ' The flag, owner and createDate elements are read without a presence
                        ' check, so each view node must carry them; CBool expects "True" or
                        ' "False".
                        oView.GenerateSelectProcedure = CBool(oViewNode.SelectSingleNode("generateSelectProcedure").InnerText)
                        oView.GenerateInsertProcedure = CBool(oViewNode.SelectSingleNode("generateInsertProcedure").InnerText)
                        oView.GenerateUpdateProcedure = CBool(oViewNode.SelectSingleNode("generateUpdateProcedure").InnerText)
                        oView.GenerateDeleteProcedure = CBool(oViewNode.SelectSingleNode("generateDeleteProcedure").InnerText)
                        oView.Owner = oViewNode.SelectSingleNode("owner").InnerText
                        oView.CreateDate = oViewNode.SelectSingleNode("createDate").InnerText
                        oView.SQLName = oViewNode.SelectSingleNode("sqlName").InnerText
                        ' The field collection is replaced with a new empty one before loading,
                        ' then filled from the view node under the view's name.
                        oView.Fields = New FieldCollection()
                        oView.Fields.LoadXML(oViewNode, oView.Name)
                        Add(oView)
                    End If
                End If
            End If
        End While
    End Sub

    ''' <summary>
    ''' Exact, case-sensitive match, unlike FindByName; every view with that name gets the
    ''' description.
    ''' </summary>
    Public Sub SetDescription(ByVal pName As String, ByVal pDescription As String)
        Dim oView As View
        Dim i As IEnumerator
        i = List.GetEnumerator()
        While i.MoveNext()
            oView = CType(i.Current, View)
            If oView.Name = pName Then
                oView.Description = pDescription
            End If
        End While
    End Sub
#End Region

    'Properties
#Region " Properties "
    ''' <summary>
    ''' Read-only, unlike StoredFunctionCollection.Item; an index equal to Count or above throws.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal Index As Integer) As View
        Get
            If Index >= List.Count Then
                Throw New Exception("Invalid Index")
            Else
                Return CType(List.Item(Index), View)
            End If
        End Get
    End Property

    ''' <summary>
    ''' Returns a new collection of per-item clones, each keeping its original ID.
    ''' </summary>
    Public Function Clone() As ViewCollection
        Dim oView As View
        Dim oViewCollection As ViewCollection

        oViewCollection = New ViewCollection()
        Dim i As IEnumerator
        i = List.GetEnumerator()
        While i.MoveNext()
            oView = CType(i.Current, View)
            oViewCollection.Add(oView.Clone())
        End While
        Return oViewCollection
    End Function
#End Region

End Class
