' Keeps StoredFunction objects in a CollectionBase list. It provides typed add, remove and index
' access, lookups by ID or name, and bulk loading from XML. LoadXML builds one HighLighter from
' the token file and shares it across every function it creates, reading storedFunction elements
' in the form StoredFunction.GetXML writes. Clone copies the list item by item through
' StoredFunction.Clone.
Imports System.Xml

Public Class StoredFunctionCollection
    Inherits CollectionBase

    'Methods
#Region " Methods "
    Public Sub Add(ByVal oItem As StoredFunction)
        List.Add(oItem)
    End Sub

    ''' <summary>
    ''' Only the upper bound is checked here; a negative index is passed on to List.RemoveAt, which
    ''' throws ArgumentOutOfRangeException.
    ''' </summary>
    Public Sub Remove(ByVal Index As Integer)
        If Index < List.Count Then
            List.RemoveAt(Index)
        Else
            Throw New Exception("Invalid Index")
        End If
    End Sub

    ''' <summary>
    ''' Compares both sides upper-cased, so "ab-c" matches "AB-C". It returns the first match in
    ''' list order, or Nothing when there is none.
    ''' </summary>
    Public Function FindByID(ByVal pID As String) As StoredFunction
        Dim oStoredFunction As StoredFunction
        Dim i As IEnumerator
        i = List.GetEnumerator()
        While i.MoveNext()
            oStoredFunction = CType(i.Current, StoredFunction)
            If oStoredFunction.ID.ToUpper = pID.ToUpper Then
                Return oStoredFunction
            End If
        End While
        Return Nothing
    End Function

    ''' <summary>
    ''' Same case-insensitive, first-match search as FindByID, applied to Name.
    ''' </summary>
    Public Function FindByName(ByVal pName As String) As StoredFunction
        Dim oStoredFunction As StoredFunction
        Dim i As IEnumerator
        i = List.GetEnumerator()
        While i.MoveNext()
            oStoredFunction = CType(i.Current, StoredFunction)
            If oStoredFunction.Name.ToUpper = pName.ToUpper Then
                Return oStoredFunction
            End If
        End While
        Return Nothing
    End Function

    ''' <summary>
    ''' Appends to any items already present without clearing them; oNode is the parent of the
    ''' functions element.
    ''' </summary>
    Public Sub LoadXML(ByVal oNode As XmlNode, ByVal TokenFile As String)
        Dim oStoredFunction As StoredFunction
        Dim oFunctionNode As XmlNode
        Dim oHighLighter As HighLighter
        oHighLighter = New HighLighter(TokenFile)
        Dim i As IEnumerator
        i = oNode.SelectNodes("functions/storedFunction").GetEnumerator()
        While i.MoveNext()
            oFunctionNode = CType(i.Current, XmlNode)
            ' Elements missing name, script or sqlName are skipped silently.
            If Not oFunctionNode.SelectSingleNode("name") Is Nothing Then
                If Not oFunctionNode.SelectSingleNode("script") Is Nothing Then
                    If Not oFunctionNode.SelectSingleNode("sqlName") Is Nothing Then
                        ' FunctionID is set to 0 and a fresh GUID is assigned. The owner,
                        ' createDate and generateSelectProcedure elements are read without a
                        ' presence check, so each node must carry them.
                        oStoredFunction = New StoredFunction(oHighLighter, oFunctionNode.SelectSingleNode("name").InnerText, oFunctionNode.SelectSingleNode("script").InnerText, New ParametersCollection, 0, New ParametersCollection, oFunctionNode.SelectSingleNode("sqlName").InnerText)
                        oStoredFunction.Owner = oFunctionNode.SelectSingleNode("owner").InnerText
                        oStoredFunction.CreateDate = oFunctionNode.SelectSingleNode("createDate").InnerText
                        oStoredFunction.GenerateSelectProcedure = CBool(oFunctionNode.SelectSingleNode("generateSelectProcedure").InnerText)
                        ' Both collections read from the same function node; the flag False
                        ' selects input parameters and True selects return parameters, matching
                        ' GetXML.
                        oStoredFunction.Parameters.LoadXML(oFunctionNode, False, oStoredFunction.Name)
                        oStoredFunction.ReturnParameters.LoadXML(oFunctionNode, True, oStoredFunction.Name)
                        Add(oStoredFunction)
                    End If
                End If
            End If
        End While
    End Sub

    ''' <summary>
    ''' Unlike FindByName, this match is exact and case-sensitive, and it updates every item with
    ''' that name, not just the first.
    ''' </summary>
    Public Sub SetDescription(ByVal pName As String, ByVal pDescription As String)
        Dim oStoredFunction As StoredFunction
        Dim i As IEnumerator
        i = List.GetEnumerator()
        While i.MoveNext()
            oStoredFunction = CType(i.Current, StoredFunction)
            If oStoredFunction.Name = pName Then
                oStoredFunction.Description = pDescription
            End If
        End While
    End Sub
#End Region

    'Properties
#Region " Properties "
    ''' <summary>
    ''' The setter only replaces an existing slot; an index equal to Count is rejected instead of
    ''' appending.
    ''' </summary>
    Default Public Property Item(ByVal Index As Integer) As StoredFunction
        Get
            If Index >= List.Count Then
                Throw New Exception("Invalid Index")
            Else
                Return CType(List.Item(Index), StoredFunction)
            End If
        End Get
        Set(ByVal Value As StoredFunction)
            If Index >= List.Count Then
                Throw New Exception("Invalid Index")
            Else
                List.Item(Index) = Value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Returns a new collection of per-item clones, each keeping its original ID.
    ''' </summary>
    Public Function Clone() As StoredFunctionCollection
        Dim oStoredFunction As StoredFunction
        Dim oStoredFunctionCollection As StoredFunctionCollection

        oStoredFunctionCollection = New StoredFunctionCollection()
        Dim i As IEnumerator
        i = List.GetEnumerator()
        While i.MoveNext()
            oStoredFunction = CType(i.Current, StoredFunction)
            oStoredFunctionCollection.Add(oStoredFunction.Clone())
        End While
        Return oStoredFunctionCollection
    End Function
#End Region

End Class
