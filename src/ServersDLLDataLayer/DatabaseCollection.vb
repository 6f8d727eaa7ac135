' Holds Database objects in a typed list built on CollectionBase. LoadXML fills it from
' "databases/database" nodes, and GetXML writes it back as a tab-indented "<databases>" block made
' of each item's own XML. Lookups scan the list in order and return the first match, or Nothing
' when none match. ID and name lookups ignore case, while Replace and SetDescription compare names
' exactly. Clone builds a new collection of cloned items and carries RemotingWebConfig across.
Imports ServersDLL.ConnectionString
Public Class DatabaseCollection
    Inherits System.Collections.CollectionBase
    ''' <summary>
    ''' Clone copies this value into the new collection; apart from that, only the RemotingWebConfig
    ''' property reads or writes it.
    ''' </summary>
    Private mRemotingWebConfig As String = ""

    Public Sub Add(ByVal oItem As Database)
        List.Add(oItem)
    End Sub

    ''' <summary>
    ''' An index equal to or above Count raises "Invalid Index"; a negative index is passed on to
    ''' List.RemoveAt, which throws its own out-of-range exception.
    ''' </summary>
    Public Sub Remove(ByVal Index As Int32)
        If Index < List.Count Then
            List.RemoveAt(Index)
        Else
            Throw New Exception("Invalid Index")
        End If
    End Sub

    ''' <summary>
    ''' Puts oItem at the position of the first item whose Name matches exactly, so order is kept:
    ''' with A, B, C and a new B, the list becomes A, new B, C. If no item matches, an exception is
    ''' thrown.
    ''' </summary>
    Public Sub Replace(ByVal oItem As Database)
        Dim i As Integer
        Dim oDatabase As Database

        For i = 0 To List.Count - 1
            oDatabase = CType(List.Item(i), Database)

            If oDatabase.Name = oItem.Name Then
                List.RemoveAt(i)
                List.Insert(i, oItem)
                Exit Sub
            End If
        Next

        Throw New Exception("Unable to Replace Item")
    End Sub

    Public Function FindByID(ByVal pID As String) As Database
        Dim oDatabase As Database

        For Each oDatabase In List
            ' Compares upper-cased IDs, so a search for "ab" finds an item whose ID is "AB".
            If oDatabase.ID.ToUpper = pID.ToUpper Then
                Return oDatabase
            End If
        Next

        Return Nothing

    End Function

    Public Function FindByConnectionString(ByVal pConnectionString As ConnectionString.ConnectionString) As Database
        Dim oDatabase As Database

        For Each oDatabase In List
            ' Whether two connection strings match is decided by the ConnectionString type's own
            ' Equals, and the first true result wins.
            If oDatabase.ConnectionString.Equals(pConnectionString) Then
                Return oDatabase
            End If
        Next

        Return Nothing

    End Function

    Public Function FindByName(ByVal pName As String) As Database
        Dim oDatabase As Database

        For Each oDatabase In List
            ' Upper-casing both sides makes this lookup ignore case, unlike Replace and
            ' SetDescription.
            If oDatabase.Name.ToUpper = pName.ToUpper Then
                Return oDatabase
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Every item whose Name matches exactly gets the description, not only the first one; if
    ''' nothing matches, nothing changes.
    ''' </summary>
    Public Sub SetDescription(ByVal pName As String, ByVal pDescription As String)
        Dim oDatabase As Database

        For Each oDatabase In List
            If oDatabase.Name = pName Then
                oDatabase.Description = pDescription
            End If
        Next
    End Sub

    Public Function GetXML() As String
        Dim oDatabase As Database
        Dim t As String = vbTab & "<databases>" & vbCrLf

        For Each oDatabase In List
            t &= oDatabase.GetXML
        Next
        t &= vbTab & "</databases>" & vbCrLf
        Return t
    End Function

    Public Sub LoadXML(ByVal oNode As Xml.XmlNode, ByVal TokenFile As String)
        Dim oTempDatabase As Database
        Dim o As Xml.XmlNode

        Try
            For Each o In oNode.SelectNodes("databases/database")

                ' A database node is used only if it has name, type and connectionString children;
                ' any other node is skipped without an error.
                If Not o.SelectSingleNode("name") Is Nothing Then
                    If Not o.SelectSingleNode("type") Is Nothing Then
                        If Not o.SelectSingleNode("connectionString") Is Nothing Then
                            oTempDatabase = New Database(o.SelectSingleNode("name").InnerText)
                            oTempDatabase.Type = o.SelectSingleNode("type").InnerText

                            oTempDatabase.ConnectionString = New ConnectionString.SQLConnectionString(o.SelectSingleNode("connectionString"))

                            ' Each nested collection is created fresh and reads from the same
                            ' database node; all of them except relationships are also given
                            ' TokenFile.
                            oTempDatabase.Tables = New TableCollection
                            oTempDatabase.Tables.LoadXML(o, TokenFile)

                            oTempDatabase.StoredFunctions = New StoredFunctionCollection
                            oTempDatabase.StoredFunctions.LoadXML(o, TokenFile)


                            oTempDatabase.StoredProcedures = New StoredProcCollection
                            oTempDatabase.StoredProcedures.LoadXML(o, TokenFile)

                            oTempDatabase.Views = New ViewCollection
                            oTempDatabase.Views.LoadXML(o, TokenFile)

                            oTempDatabase.Relationships = New RelationshipCollection
                            oTempDatabase.Relationships.LoadXML(o)

                            Add(oTempDatabase)
                        End If

                    End If
                End If
            Next
        Catch ex As Exception
            ' Any failure while reading, including one raised by a nested LoadXML, is replaced by
            ' this generic message, and databases added before the failure stay in the list.
            Throw New Exception("Could not load the requested XML")
        End Try
    End Sub

    Public Function Clone() As DatabaseCollection
        Dim oTempDatabases As New DatabaseCollection
        Dim oDatabase As Database
        oTempDatabases.RemotingWebConfig = mRemotingWebConfig
        For Each oDatabase In List
            oTempDatabases.Add(oDatabase.Clone)
        Next

        Return oTempDatabases
    End Function
    Default ReadOnly Property Item(ByVal Index As Int32) As Database
        Get
            ' Uses the same upper bound check as Remove; a negative index is left to List.Item,
            ' which throws.
            If Index >= List.Count Then
                Throw New Exception("Invalid Index")
            Else
                Return CType(List.Item(Index), Database)
            End If
        End Get
    End Property
    Public Property RemotingWebConfig() As String
        Get
            Return mRemotingWebConfig
        End Get
        Set(ByVal Value As String)
            mRemotingWebConfig = Value
        End Set
    End Property
End Class
