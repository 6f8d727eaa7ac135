Option Strict On
Imports ServersDLL.DataLayer
Imports System.Xml
Public Class Documentor

    Private moServers As ServerCollection


    ''' <summary>
    ''' SaveDescriptions works on this collection, while LoadDescriptions uses the collection passed
    ''' to it.
    ''' </summary>
    Public Sub New(ByVal Servers As ServerCollection)
        moServers = Servers
    End Sub

    Public Sub LoadDescriptions(ByVal Servers As ServerCollection, ByVal DocumentationPath As String)
        Dim oDatabase As Database
        For Each oSvr As Server In Servers
            For Each oDatabase In oSvr.DatabaseCollection
                ' The file name must match the one built when saving, or the descriptions are not
                ' found.
                LoadDatabaseDescriptions(DocumentationPath & "\" & oSvr.Name & "_" & oDatabase.Name & "_Comments.xml", oDatabase, oSvr)
            Next
        Next
    End Sub

    Public Sub SaveDescriptions(ByVal DocumentationPath As String)
        For Each Server As Server In moServers
            AddDatabaseDescriptions(Server, DocumentationPath)
        Next
    End Sub

    Public Sub PublishDocuments()

    End Sub

    Private Sub WriteFile(ByVal FileName As String, ByVal Content As String)
        ' FileMode.Create replaces any existing file, so each save overwrites the previous
        ' comments file for that server and database rather than merging with it.
        Dim oStream As New System.IO.FileStream(FileName, IO.FileMode.Create)
        oStream.Write(System.Text.Encoding.UTF8.GetBytes(Content), 0, System.Text.Encoding.UTF8.GetByteCount(Content))
        oStream.Close()
    End Sub

    ''' <summary>
    ''' Restores descriptions from one comments file onto the given database. A missing or
    ''' unloadable file leaves every description as it was.
    ''' </summary>
    Private Sub LoadDatabaseDescriptions(ByVal FilePath As String, ByRef Database As Database, ByVal Server As ServersDLL.DataLayer.Server)

        Dim oXMLDoc As New XmlDocument
        ' With no resolver, Load does not fetch external DTDs or entities that the file may refer
        ' to.
        oXMLDoc.XmlResolver = Nothing

        ' No file means nothing was saved yet for this server and database, which is not an error.
        If Not System.IO.File.Exists(FilePath) Then Exit Sub

        Try
            'load the xml stream from the file
            oXMLDoc.Load(FilePath)

        Catch ex As Exception
            ' A malformed or unreadable file is skipped silently, so one bad file does not stop
            ' the other databases from loading.
            Exit Sub
        End Try

        ' get the descriptions nodelist from the xml
        Dim oDescriptionNodes As XmlNodeList = oXMLDoc.SelectNodes("descriptions/description")

        'if we didn't load the descriptions then get the hell outta here
        If oDescriptionNodes Is Nothing Then Exit Sub

        Dim oXMLNode As XmlNode

        'load each description in the xml into the relevant
        'data object
        For Each oXMLNode In oDescriptionNodes
            'add this description to the db object
            If Not oXMLNode.SelectSingleNode("objectName") Is Nothing Then

                ' An entry is applied only when all five child elements exist. One incomplete
                ' entry is skipped and the rest still load. The parent elements are required here
                ' even though matching uses only the object name.
                If Not oXMLNode.SelectSingleNode("objectType") Is Nothing Then
                    If Not oXMLNode.SelectSingleNode("parentObjectName") Is Nothing Then
                        If Not oXMLNode.SelectSingleNode("parentObjectType") Is Nothing Then
                            If Not oXMLNode.SelectSingleNode("userDescription") Is Nothing Then
                                'add the user decription to the object
                                AddLoadedDescription(oXMLNode, Database)
                            End If
                        End If
                    End If
                End If
            End If
        Next

    End Sub

    Private Sub AddLoadedDescription(ByVal oXMLNode As XmlNode, ByRef Database As Database)

        ' These type strings must match the text written by UserDescription.GetObjectTypeName,
        ' including "Stored_Function" and "Stored_Procedures". Field, Parameter and Server entries
        ' fall through every test and change nothing.
        Dim sObjType As String = oXMLNode.SelectSingleNode("objectType").InnerText.Trim

        ' objectName is not checked for the Database entry. If a file holds several Database
        ' entries, the last one read wins.
        If sObjType = "Database" Then
            Database.Description = oXMLNode.SelectSingleNode("userDescription").InnerText.Trim
            Exit Sub
        End If

        If sObjType = "Table" Then
            ' The object is found by its name alone; parentObjectName plays no part in the lookup.
            Database.Tables.SetDescription(oXMLNode.SelectSingleNode("objectName").InnerText.Trim, oXMLNode.SelectSingleNode("userDescription").InnerText.Trim)
            Exit Sub
        End If

        If sObjType = "View" Then
            Database.Views.SetDescription(oXMLNode.SelectSingleNode("objectName").InnerText.Trim, oXMLNode.SelectSingleNode("userDescription").InnerText.Trim)
            Exit Sub
        End If

        If sObjType = "Stored_Function" Then
            Database.StoredFunctions.SetDescription(oXMLNode.SelectSingleNode("objectName").InnerText.Trim, oXMLNode.SelectSingleNode("userDescription").InnerText.Trim)
            Exit Sub
        End If

        If sObjType = "Stored_Procedures" Then
            Database.StoredProcedures.SetDescription(oXMLNode.SelectSingleNode("objectName").InnerText.Trim, oXMLNode.SelectSingleNode("userDescription").InnerText.Trim)
            Exit Sub
        End If

    End Sub

    ''' <summary>
    ''' Writes one file per database, named path\Server_Database_Comments.xml. For example,
    ''' "C:\Docs", server "SRV1" and database "Sales" give "C:\Docs\SRV1_Sales_Comments.xml".
    ''' LoadDescriptions builds the same name, so both must change together.
    ''' </summary>
    Private Sub AddDatabaseDescriptions(ByVal Server As Server, ByVal DocumentationPath As String)

        ' exit if we have no databases
        If Server.DatabaseCollection Is Nothing Then Exit Sub

        'iterate through each database
        For Each Database As Database In Server.DatabaseCollection


            'create a descriptions collection to hold the descriptions for this database
            Dim Descriptions As New UserDescriptionCollection

            'add the description for the database itself to the descriptions collection
            Descriptions.Add(New UserDescription(Database.Description, _
                                                 Database.Name, _
                                                 DocumentationObjectType.Database, _
                                                 Server.Name, _
                                                 DocumentationObjectType.Server))

            'add table and field descriptions

            AddTableDescriptions(Database, Descriptions)

            'add view and field descriptions

            AddViewDescriptions(Database, Descriptions)

            'add stored procedure and parameter descriptions

            AddStoredProcedureDescriptions(Database, Descriptions)

            'add stored function and parameter descriptions
            AddStoredFunctionDescriptions(Database, Descriptions)

            'write the descriptions to disk
            WriteFile(DocumentationPath & "\" & Server.Name & "_" & Database.Name & "_Comments.xml", Descriptions.GetXML)

        Next

    End Sub

    ''' <summary>
    ''' Entries are added in call order: the database, then each table followed by its fields, then
    ''' views, procedures and functions. Each child entry comes right after its parent in the file.
    ''' </summary>
    Private Sub AddTableDescriptions(ByVal Database As Database, ByRef Descriptions As UserDescriptionCollection)

        If Database Is Nothing Then Exit Sub
        'exit if we have no tables 
        If Database.Tables Is Nothing Then Exit Sub


        For Each Table As ServersDLL.DataLayer.Table In Database.Tables

            'add the description for the table itself to the descriptions collection
            Descriptions.Add(New UserDescription(Table.Description, _
                                                 Table.Name, _
                                                 DocumentationObjectType.Table, _
                                                 Database.Name, _
                                                 DocumentationObjectType.Database))
            'add field descriptions for the fields in this table
            AddFieldDescriptions(Table.Fields, Descriptions, Table.Name, DocumentationObjectType.Table)
        Next

    End Sub

    ''' <summary>
    ''' A field records only its owning table or view name and type, not the database. The database
    ''' is implied by the file it is written to.
    ''' </summary>
    Private Sub AddFieldDescriptions(ByVal Fields As FieldCollection, ByRef Descriptions As UserDescriptionCollection, _
                                     ByVal ParentName As String, ByVal ParentType As DocumentationObjectType)

        If Fields Is Nothing Then Exit Sub

        For Each field As Field In Fields
            Descriptions.Add(New UserDescription(field.Description, _
                                                 field.Name, _
                                                 DocumentationObjectType.Field, _
                                                 ParentName, _
                                                 ParentType))
        Next
    End Sub

    Private Sub AddViewDescriptions(ByVal Database As Database, ByRef Descriptions As UserDescriptionCollection)

        If Database Is Nothing Then Exit Sub
        'exit if we have no views 
        If Database.Views Is Nothing Then Exit Sub

        For Each View As ServersDLL.DataLayer.View In Database.Views

            'add the description for the view itself to the descriptions collection
            Descriptions.Add(New UserDescription(View.Description, _
                                                 View.Name, _
                                                 DocumentationObjectType.View, _
                                                 Database.Name, _
                                                 DocumentationObjectType.Database))
            'add field descriptions for the fields in this view
            AddFieldDescriptions(View.Fields, Descriptions, View.Name, DocumentationObjectType.View)
        Next

    End Sub

    Private Sub AddStoredFunctionDescriptions(ByVal Database As Database, ByRef Descriptions As UserDescriptionCollection)

        If Database Is Nothing Then Exit Sub
        'exit if we have no stored functions
        If Database.StoredFunctions Is Nothing Then Exit Sub

        For Each StoredFunction As ServersDLL.DataLayer.StoredFunction In Database.StoredFunctions

            'add the description for the stored function itself to the descriptions collection
            Descriptions.Add(New UserDescription(StoredFunction.Description, _
                                                 StoredFunction.Name, _
                                                 DocumentationObjectType.StoredFunction, _
                                                 Database.Name, _
                                                 DocumentationObjectType.Database))
            'add parameter descriptions for the parameters in this function
            AddParameterDescriptions(StoredFunction.Parameters, Descriptions, StoredFunction.Name, DocumentationObjectType.StoredFunction)
        Next


    End Sub

    Private Sub AddStoredProcedureDescriptions(ByVal Database As Database, ByRef Descriptions As UserDescriptionCollection)

        If Database Is Nothing Then Exit Sub
        'exit if we have no stored procedures 
        If Database.StoredProcedures Is Nothing Then Exit Sub

        For Each StoredProcedure As ServersDLL.DataLayer.StoredProc In Database.StoredProcedures

            'add the description for the stored procedure itself to the descriptions collection
            Descriptions.Add(New UserDescription(StoredProcedure.Description, _
                                                 StoredProcedure.Name, _
                                                 DocumentationObjectType.StoredProcedure, _
                                                 Database.Name, _
                                                 DocumentationObjectType.Database))
            'add parameter descriptions for the parameters in this stored procedure
            AddParameterDescriptions(StoredProcedure.Parameters, Descriptions, StoredProcedure.Name, DocumentationObjectType.StoredProcedure)
        Next

    End Sub

    ''' <summary>
    ''' Parameters are recorded the same way as fields, with the owning procedure or function as
    ''' parent.
    ''' </summary>
    Private Sub AddParameterDescriptions(ByVal Parameters As ParametersCollection, ByRef Descriptions As UserDescriptionCollection, _
                                         ByVal ParentName As String, ByVal ParentType As DocumentationObjectType)

        If Parameters Is Nothing Then Exit Sub

        For Each Parameter As ServersDLL.DataLayer.Parameters In Parameters
            Descriptions.Add(New UserDescription(Parameter.Description, _
                                                 Parameter.Name, _
                                                 DocumentationObjectType.Parameter, _
                                                 ParentName, _
                                                 ParentType))
        Next
    End Sub

End Class
