' Manages the main form's object tree and the working set that code generation saves.
' CreateTableNode, CreateViewNode, CreateProcNode, CreateFunctionNode and SetupTreeview build
' nodes from the data-layer objects held in moServerCollection. The check helpers spread check
' state down and up the tree, and AddToCollection copies the objects behind a node from
' moServerCollection into moWorkingServers, using node keys as IDs. SaveTree passes
' moWorkingServers to the solution builder. AddDB reads moConnection and msType, which the
' write-only ConnectionString and ConnectionType properties set, after the connection dialog
' closes. Most failures go to ErrorWebService instead of reaching the caller.
Option Strict On
Option Explicit On
Imports System.Windows.Forms
Imports Infragistics.Win.UltraWinGrid
Imports Infragistics.Win.UltraWinTree
Imports System.Xml
Imports ServersDLL.DataLayer
Imports Infragistics.Win.UltraWinDock
Imports CodeGeneratorConstants
Imports System.Web.Services.Protocols
Imports System.Web.Services
Partial Public Class frmMain
    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' Handles only levels 2, 3 and 4, and the parents it reads make these database, category and
    ''' single object nodes; any other level does nothing. At each level, servers and databases
    ''' missing from moWorkingServers are created first with matching keys, so the later FindByID
    ''' chains on the working set find them. Objects are added as Clone results taken from
    ''' moServerCollection, never as the originals.
    ''' </summary>
    Private Sub AddToCollection(ByVal oNode As UltraTreeNode)
        Try
            Select Case oNode.Level
                Case Is = 2
                    ' The database is found by its ID in any server, but the copy is read from the
                    ' server keyed by the node's parent.
                    For Each oServer As Server In moServerCollection
                        If Not oServer.DatabaseCollection.FindByID(oNode.Key) Is Nothing Then
                            ' If the working set already has the parent server, the database is
                            ' appended to it. Otherwise a new server is built holding just this
                            ' database.
                            If Not moWorkingServers.FindByID(oNode.Parent.Key) Is Nothing Then
                                moWorkingServers.FindByID(oNode.Parent.Key).DatabaseCollection.Add(moServerCollection.FindByID(oNode.Parent.Key).DatabaseCollection.FindByID(oNode.Key).Clone)
                            Else
                                oServer = New Server(oNode.Parent.Text, New DatabaseCollection)
                                oServer.ID = oNode.Parent.Key
                                oServer.DatabaseCollection.Add(moServerCollection.FindByID(oNode.Parent.Key).DatabaseCollection.FindByID(oNode.Key).Clone)
                                moWorkingServers.Add(oServer.Clone)
                            End If
                            Exit For
                        End If
                    Next
                Case Is = 3
                    ' Makes sure the server, and a database with empty collections, exist in the
                    ' working set before the loop below needs them.
                    If moWorkingServers.FindByID(oNode.Parent.Parent.Key) Is Nothing Then
                        Dim oLocalServer As New Server(oNode.Parent.Parent.Text, New DatabaseCollection)
                        oLocalServer.ID = oNode.Parent.Parent.Key
                        Dim oDB As New Database(oNode.Parent.Text, New TableCollection, New StoredProcCollection, New StoredFunctionCollection, New ViewCollection)
                        oDB.ID = oNode.Parent.Key
                        oLocalServer.DatabaseCollection.Add(oDB.Clone)
                        moWorkingServers.Add(oLocalServer.Clone)
                    End If
                    For Each oServer As Server In moWorkingServers
                        If oServer.ID = oNode.Parent.Parent.Key Then
                            If moWorkingServers.FindByID(oServer.ID) Is Nothing Then 'add server if does not currently exists
                                Dim oLocalServer As New Server(oNode.Parent.Parent.Text, New DatabaseCollection)
                                oLocalServer.ID = oNode.Parent.Parent.Key
                                Dim oDB As New Database(oNode.Parent.Text, New TableCollection, New StoredProcCollection, New StoredFunctionCollection, New ViewCollection)
                                oDB.ID = oNode.Parent.Key
                                oLocalServer.DatabaseCollection.Add(oDB.Clone)
                                moWorkingServers.Add(oLocalServer.Clone)
                            End If
                            ' Covers a working server that already exists but does not yet hold
                            ' this database.
                            If moWorkingServers.FindByID(oServer.ID).DatabaseCollection.FindByID(oNode.Parent.Key) Is Nothing Then
                                'add database if it does not exist
                                Dim oDB As New Database(oNode.Parent.Text, New TableCollection, New StoredProcCollection, New StoredFunctionCollection, New ViewCollection)
                                oDB.ID = oNode.Parent.Key
                                moWorkingServers.FindByID(oServer.ID).DatabaseCollection.Add(oDB.Clone)
                            End If
                            ' Replaces the whole category collection with a clone of the source
                            ' one, so checking a category takes every object in it. "Stored
                            ' Procedures" has no case here, so it copies nothing. These texts must
                            ' match the ones SetupTreeview uses.
                            Select Case oNode.Text
                                Case Is = "Tables"
                                    moWorkingServers.FindByID(oServer.ID).DatabaseCollection.FindByID(oNode.Parent.Key).Tables = moServerCollection.FindByID(oServer.ID).DatabaseCollection.FindByID(oNode.Parent.Key).Tables.Clone
                                Case Is = "Views"
                                    moWorkingServers.FindByID(oServer.ID).DatabaseCollection.FindByID(oNode.Parent.Key).Views = moServerCollection.FindByID(oServer.ID).DatabaseCollection.FindByID(oNode.Parent.Key).Views.Clone
                                Case Is = "User Defined Functions"
                                    moWorkingServers.FindByID(oServer.ID).DatabaseCollection.FindByID(oNode.Parent.Key).StoredFunctions = moServerCollection.FindByID(oServer.ID).DatabaseCollection.FindByID(oNode.Parent.Key).StoredFunctions.Clone
                            End Select
                            ' Relationships and the connection string are refreshed on every call,
                            ' whichever category was checked.
                            moWorkingServers.FindByID(oServer.ID).DatabaseCollection.FindByID(oNode.Parent.Key).Relationships = moServerCollection.FindByID(oServer.ID).DatabaseCollection.FindByID(oNode.Parent.Key).Relationships.Clone
                            moWorkingServers.FindByID(oServer.ID).DatabaseCollection.FindByID(oNode.Parent.Key).ConnectionString = moServerCollection.FindByID(oServer.ID).DatabaseCollection.FindByID(oNode.Parent.Key).ConnectionString
                            Exit For
                        End If
                    Next
                Case Is = 4
                    ' Same preparation as level 3, one level further up: the great-grandparent is
                    ' the server and the grandparent is the database.
                    If moWorkingServers.FindByID(oNode.Parent.Parent.Parent.Key) Is Nothing Then
                        Dim oLocalServer As New Server(oNode.Parent.Parent.Parent.Text, New DatabaseCollection)
                        oLocalServer.ID = oNode.Parent.Parent.Parent.Key
                        Dim oDB As New Database(oNode.Parent.Parent.Text, New TableCollection, New StoredProcCollection, New StoredFunctionCollection, New ViewCollection)
                        oDB.ID = oNode.Parent.Parent.Key
                        oLocalServer.DatabaseCollection.Add(oDB.Clone)
                        moWorkingServers.Add(oLocalServer.Clone)
                    End If
                    For Each oServer As Server In moWorkingServers
                        If oServer.ID = oNode.Parent.Parent.Parent.Key Then
                            If moWorkingServers.FindByID(oServer.ID) Is Nothing Then 'add server if does not currently exists
                                Dim oLocalServer As New Server(oNode.Parent.Parent.Text, New DatabaseCollection)
                                oLocalServer.ID = oNode.Parent.Parent.Key
                                Dim oDB As New Database(oNode.Parent.Text, New TableCollection, New StoredProcCollection, New StoredFunctionCollection, New ViewCollection)
                                oDB.ID = oNode.Parent.Key
                                oLocalServer.DatabaseCollection.Add(oDB.Clone)
                                moWorkingServers.Add(oLocalServer.Clone)
                            End If
                            ' A newly created database gets its collections from the Database
                            ' constructor. An existing one may hold Nothing in a collection, and
                            ' the Add calls below would then throw, so any missing collection is
                            ' created.
                            If moWorkingServers.FindByID(oServer.ID).DatabaseCollection.FindByID(oNode.Parent.Parent.Key) Is Nothing Then
                                'add database if it does not exist
                                Dim oDB As New Database(oNode.Parent.Parent.Text, New TableCollection, New StoredProcCollection, New StoredFunctionCollection, New ViewCollection)
                                oDB.ID = oNode.Parent.Parent.Key
                                moWorkingServers.FindByID(oServer.ID).DatabaseCollection.Add(oDB.Clone)
                            Else
                                If moWorkingServers.FindByID(oServer.ID).DatabaseCollection.FindByID(oNode.Parent.Parent.Key).Tables Is Nothing Then moWorkingServers.FindByID(oServer.ID).DatabaseCollection.FindByID(oNode.Parent.Parent.Key).Tables = New TableCollection
                                If moWorkingServers.FindByID(oServer.ID).DatabaseCollection.FindByID(oNode.Parent.Parent.Key).Views Is Nothing Then moWorkingServers.FindByID(oServer.ID).DatabaseCollection.FindByID(oNode.Parent.Parent.Key).Views = New ViewCollection
                                If moWorkingServers.FindByID(oServer.ID).DatabaseCollection.FindByID(oNode.Parent.Parent.Key).StoredFunctions Is Nothing Then moWorkingServers.FindByID(oServer.ID).DatabaseCollection.FindByID(oNode.Parent.Parent.Key).StoredFunctions = New StoredFunctionCollection
                            End If
                            ' Example: a table node keyed "T1" under Tables, under database "D1",
                            ' under server "S1", adds a clone of source
                            ' S1.D1.Tables.FindByID("T1") to working S1.D1.Tables.
                            Select Case oNode.Parent.Text
                                Case Is = "Tables"
                                    moWorkingServers.FindByID(oServer.ID).DatabaseCollection.FindByID(oNode.Parent.Parent.Key).Tables.Add(moServerCollection.FindByID(oServer.ID).DatabaseCollection.FindByID(oNode.Parent.Parent.Key).Tables.FindByID(oNode.Key).Clone)
                                Case Is = "Views"
                                    moWorkingServers.FindByID(oServer.ID).DatabaseCollection.FindByID(oNode.Parent.Parent.Key).Views.Add(moServerCollection.FindByID(oServer.ID).DatabaseCollection.FindByID(oNode.Parent.Parent.Key).Views.FindByID(oNode.Key).Clone)
                                Case Is = "User Defined Functions"
                                    moWorkingServers.FindByID(oServer.ID).DatabaseCollection.FindByID(oNode.Parent.Parent.Key).StoredFunctions.Add(moServerCollection.FindByID(oServer.ID).DatabaseCollection.FindByID(oNode.Parent.Parent.Key).StoredFunctions.FindByID(oNode.Key).Clone)
                            End Select
                            moWorkingServers.FindByID(oServer.ID).DatabaseCollection.FindByID(oNode.Parent.Parent.Key).Relationships = moServerCollection.FindByID(oServer.ID).DatabaseCollection.FindByID(oNode.Parent.Parent.Key).Relationships.Clone
                            moWorkingServers.FindByID(oServer.ID).DatabaseCollection.FindByID(oNode.Parent.Parent.Key).ConnectionString = moServerCollection.FindByID(oServer.ID).DatabaseCollection.FindByID(oNode.Parent.Parent.Key).ConnectionString
                            Exit For
                        End If
                    Next
            End Select
        Catch ex As Exception
            ' Changes already made to moWorkingServers before a failure stay in place.
            ErrorWebService(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Checks the node and, through recursion, its whole checkbox subtree. A child without checkbox
    ''' style, such as a field or parameter node, is left as it is and its descendants are not
    ''' visited.
    ''' </summary>
    Private Sub CheckSubNode(ByVal oNode As UltraTreeNode)
        oNode.CheckedState = CheckState.Checked
        For Each oChildNode As UltraTreeNode In oNode.Nodes
            If oChildNode.Override.NodeStyle = NodeStyle.CheckBox Then
                CheckSubNode(oChildNode)
            End If
        Next oChildNode
    End Sub
    ''' <summary>
    ''' Mirror of CheckSubNode: clears the node and every checkbox-style descendant reached through
    ''' checkbox-style children.
    ''' </summary>
    Private Sub UnCheckSubNode(ByVal oNode As UltraTreeNode)
        oNode.CheckedState = CheckState.Unchecked
        For Each oChildNode As UltraTreeNode In oNode.Nodes
            If oChildNode.Override.NodeStyle = NodeStyle.CheckBox Then
                UnCheckSubNode(oChildNode)
            End If
        Next oChildNode
    End Sub
    ''' <summary>
    ''' Walks up to the root and clears each ancestor, so no ancestor stays checked once one of its
    ''' descendants is cleared.
    ''' </summary>
    Private Sub UnCheckParentNode(ByVal oNode As UltraTreeNode)
        If Not oNode.Parent Is Nothing Then
            oNode.Parent.CheckedState = CheckState.Unchecked
            UnCheckParentNode(oNode.Parent)
        End If
    End Sub
    ''' <summary>
    ''' Removes every square bracket anywhere in the name, not only the outer pair, so
    ''' "[dbo].[Orders]" becomes "dbo.Orders".
    ''' </summary>
    Private Function StripBrackets(ByVal SQLName As String) As String
        Return SQLName.Replace("[", "").Replace("]", "")
    End Function
    ''' <summary>
    ''' Returns a checkbox node keyed by the table ID, with one plain child per field. On any
    ''' exception the error is reported and Nothing is returned, so callers must allow for that.
    ''' </summary>
    Public Function CreateTableNode(ByVal oTable As Table) As UltraTreeNode
        Dim oReturn As UltraTreeNode
        Try
            Dim oNode As New UltraTreeNode
            oNode.Text = StripBrackets(oTable.SQLName)
            oNode.Tag = oTable
            oNode.Override.NodeStyle = NodeStyle.CheckBox

            For Each oField As Field In oTable.Fields
                Dim oChildNode As New UltraTreeNode
                oChildNode.Text = StripBrackets(oField.SQLName)
                oChildNode.Tag = oField
                ' Field nodes get random GUID keys, which keeps them distinct from one another and
                ' from object IDs. Their Tag, not their key, leads back to the Field.
                oChildNode.Key = System.Guid.NewGuid.ToString
                oNode.Nodes.Add(oChildNode)
            Next oField
            ' The table ID becomes the key, and AddToCollection's level 4 case looks the table up
            ' in the source database by this key.
            oNode.Key = oTable.ID
            oReturn = oNode
        Catch ex As Exception
            ErrorWebService(ex)
        End Try
        Return oReturn
    End Function
    ''' <summary>
    ''' Builds a view node the same way as a table node, but its text comes from the view's Name
    ''' rather than SQLName. It also returns Nothing on failure.
    ''' </summary>
    Public Function CreateViewNode(ByVal oView As ServersDLL.DataLayer.View) As UltraTreeNode
        Dim oReturn As UltraTreeNode
        Try
            Dim oNode As New UltraTreeNode
            oNode.Key = oView.ID
            oNode.Text = StripBrackets(oView.Name)
            oNode.Tag = oView
            oNode.Override.NodeStyle = NodeStyle.CheckBox

            For Each oField As Field In oView.Fields
                Dim oChildNode As New UltraTreeNode
                oChildNode.Text = StripBrackets(oField.SQLName)
                oChildNode.Tag = oField
                oChildNode.Key = System.Guid.NewGuid.ToString
                oNode.Nodes.Add(oChildNode)
            Next oField
            oNode.Key = oView.ID
            oReturn = oNode
        Catch ex As Exception
            ErrorWebService(ex)
        End Try
        Return oReturn
    End Function
    ''' <summary>
    ''' Stored procedure nodes get no checkbox style and no bracket stripping, and their parameters
    ''' are direct children. This fits the non-checkbox "Stored Procedures" category that
    ''' AddToCollection ignores.
    ''' </summary>
    Public Function CreateProcNode(ByVal oProc As StoredProc) As UltraTreeNode
        Dim oReturn As UltraTreeNode
        Try
            Dim oNode As New UltraTreeNode
            oNode.Key = oProc.ID
            oNode.Text = oProc.Name
            oNode.Tag = oProc
            For Each oParams As Parameters In oProc.Parameters
                Dim oChildNode As New UltraTreeNode
                oChildNode.Text = oParams.Name
                oChildNode.Key = System.Guid.NewGuid.ToString
                oChildNode.Tag = oParams
                oNode.Nodes.Add(oChildNode)
                oChildNode = Nothing
            Next oParams
            oReturn = oNode
        Catch ex As Exception
            ErrorWebService(ex)
        End Try
        Return oReturn
    End Function
    ''' <summary>
    ''' Builds a checkbox node with two fixed group children: Parameters at index 0 and Return
    ''' Parameters at index 1. The loops below add to Nodes(0) and Nodes(1) by position, so the
    ''' groups must be added in this order.
    ''' </summary>
    Public Function CreateFunctionNode(ByVal oFunction As StoredFunction) As UltraTreeNode
        Dim oReturn As UltraTreeNode
        Try
            Dim oNode As New UltraTreeNode
            oNode.Key = oFunction.ID
            oNode.Text = StripBrackets(oFunction.SQLName)
            oNode.Tag = oFunction
            oNode.Override.NodeStyle = NodeStyle.CheckBox

            Dim oChildNode As New UltraTreeNode
            oChildNode.Key = System.Guid.NewGuid.ToString
            oChildNode.Text = "Parameters"
            oNode.Nodes.Add(oChildNode)

            For Each oParams As Parameters In oFunction.Parameters
                Dim oParamNode As New UltraTreeNode
                oParamNode.Text = StripBrackets(oParams.SQLName)
                oParamNode.Key = System.Guid.NewGuid.ToString
                oParamNode.Tag = oParams
                oNode.Nodes(0).Nodes.Add(oParamNode)
                oParamNode = Nothing
            Next oParams

            oChildNode = New UltraTreeNode
            oChildNode.Key = System.Guid.NewGuid.ToString
            oChildNode.Text = "Return Parameters"
            oNode.Nodes.Add(oChildNode)

            ' Return parameters go under the second group node, the one added just before this
            ' loop.
            For Each oParams As Parameters In oFunction.ReturnParameters
                Dim oParamNode As New UltraTreeNode
                oParamNode.Text = StripBrackets(oParams.SQLName)
                oParamNode.Key = System.Guid.NewGuid.ToString
                oParamNode.Tag = oParams
                oNode.Nodes(1).Nodes.Add(oParamNode)
                oParamNode = Nothing
            Next oParams
            oReturn = oNode
        Catch ex As Exception
            ErrorWebService(ex)
        End Try
        Return oReturn
    End Function


    ''' <summary>
    ''' Clears the given node and rebuilds its four category children. Tables, Views and User
    ''' Defined Functions are checkboxes; Stored Procedures is added through the key-and-text
    ''' overload with default style. The texts are what AddToCollection matches on, so renaming one
    ''' here breaks its Select Case.
    ''' </summary>
    Public Sub SetupTreeview(ByRef oNode As UltraTreeNode)
        Try
            oNode.Nodes.Clear()
            Dim oCategoryNode As New UltraTreeNode
            oCategoryNode.Text = "Tables"
            oCategoryNode.Key = System.Guid.NewGuid.ToString
            oCategoryNode.Override.NodeStyle = NodeStyle.CheckBox
            oNode.Nodes.Add(oCategoryNode)
            oCategoryNode = New UltraTreeNode
            oCategoryNode.Text = "Views"
            oCategoryNode.Key = System.Guid.NewGuid.ToString
            oCategoryNode.Override.NodeStyle = NodeStyle.CheckBox
            oNode.Nodes.Add(oCategoryNode)
            oNode.Nodes.Add(System.Guid.NewGuid.ToString, "Stored Procedures")
            oCategoryNode = New UltraTreeNode
            oCategoryNode.Text = "User Defined Functions"
            oCategoryNode.Key = System.Guid.NewGuid.ToString
            oCategoryNode.Override.NodeStyle = NodeStyle.CheckBox
            oNode.Nodes.Add(oCategoryNode)
        Catch ex As Exception
            ErrorWebService(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the file names or paths from FileCreater.SaveSolution. With no working set, the
    ''' function shows a message and falls through to return Nothing. It also returns Nothing after
    ''' a reported exception.
    ''' </summary>
    Private Function SaveTree() As String()
        Try
            If Not moWorkingServers Is Nothing Then
                Dim oSolution As New SolutionBuilder.FileCreater(moWorkingServers, moSavingOptions, msProjectDirectory)
                Return oSolution.SaveSolution(moSavingOptions)
            Else
                MsgBox("You currently have no work that requires a save", MsgBoxStyle.Information)
            End If
        Catch ex As Exception
            ErrorWebService(ex)
        End Try
    End Function

    ''' <summary>
    ''' Shows the connection dialog modally and afterwards relies on moConnection and msType, which
    ''' the ConnectionString and ConnectionType properties set. A database whose connection string
    ''' is already loaded is refreshed by its existing ID if the user agrees; otherwise the database
    ''' is loaded with the TSQL.xml file from the startup folder.
    ''' </summary>
    Private Sub AddDB()
        Dim sKey As String
        Try
            Dim oForm As New frmConnection
            oForm.Initialise(Me)
            oForm.ShowDialog()
            oForm.Dispose()
            If Not moConnection Is Nothing AndAlso Not msType Is Nothing AndAlso msType.Trim() <> "" Then
                Dim oSecurity As New Security.SecurityClass
                Dim oXml As New System.Xml.XmlDocument
                ' sKey is passed ByRef and receives the matching database ID, which
                ' RefreshDatabase then needs.
                If DatabaseAlreadyExist(sKey, moConnection) Then
                    Dim oResult As MsgBoxResult
                    oResult = MsgBox("The selected database already exists within the current project.  Would you like to refresh the database", MsgBoxStyle.YesNo Or MsgBoxStyle.Question)
                    If oResult = MsgBoxResult.Yes Then
                        RefreshDatabase(sKey)
                    End If
                Else
                    LoadDatabase(msType, moConnection, Application.StartupPath & "\TSQL.xml", "")
                End If
            End If
        Catch ex As Exception
            ' Every exception in this method, including one from LoadDatabase or RefreshDatabase,
            ' shows this same login-failure message.
            MsgBox("Could not access requested database, Login failure or database does not exist", MsgBoxStyle.Exclamation)
        Finally
            ' Runs whether the load succeeded or failed, so the menu is restored in both cases.
            HideOrShowMenu(True, False)
            Application.DoEvents()
        End Try
    End Sub
    ''' <summary>
    ''' Searches moServerCollection, not the working set, and compares connection strings with
    ''' Equals. The first match's ID is written to Key and True is returned. Key is left unchanged
    ''' when nothing matches or the collection is Nothing.
    ''' </summary>
    Private Function DatabaseAlreadyExist(ByRef Key As String, ByVal pConnectionString As ConnectionString.ConnectionString) As Boolean
        If Not moServerCollection Is Nothing Then
            For Each oServer As Server In moServerCollection
                For Each oDatabase As Database In oServer.DatabaseCollection
                    If oDatabase.ConnectionString.Equals(pConnectionString) Then
                        Key = oDatabase.ID
                        Return True
                    End If
                Next oDatabase
            Next oServer
        End If
        Return False
    End Function

    ''' <summary>
    ''' Write-only setter for the connection that AddDB reads after the dialog closes.
    ''' </summary>
    Public WriteOnly Property ConnectionString() As ConnectionString.ConnectionString
        Set(ByVal Value As ConnectionString.ConnectionString)
            moConnection = Value
        End Set
    End Property
    ''' <summary>
    ''' Write-only setter for the connection type string; AddDB goes no further when it is Nothing
    ''' or blank.
    ''' </summary>
    Public WriteOnly Property ConnectionType() As String
        Set(ByVal Value As String)
            msType = Value
        End Set
    End Property


#Region "Control Procedures"
    ''' <summary>
    ''' Shows the script window as an MDI child and fills it with the selected node's display
    ''' script. For any non-root node, GetDisplayScript provides the script, and sName and oObj are
    ''' read back from it for the window title and property grid. A root node shows empty HTML, with
    ''' the generation options in the grid. With nothing selected, an empty script is shown and
    ''' ScriptName is left unchanged.
    ''' </summary>
    Private Sub utTree_AfterSelect(ByVal sender As Object, ByVal e As Infragistics.Win.UltraWinTree.SelectEventArgs) Handles utTree.AfterSelect
        Try
            Dim sScript As String = ""
            Dim oWindow As ScriptWindow
            oWindow = GetWindow()
            oWindow.MdiParent = Me
            Dim sName As String
            Dim oObj As Object
            If utTree.SelectedNodes.Count > 0 Then
                If Not utTree.SelectedNodes(0).Parent Is Nothing Then
                    sScript = GetDisplayScript(utTree.SelectedNodes(0), sName, oObj)
                    oWindow.ScriptName = sName
                    PropertyGrid1.SelectedObject = oObj
                    PropertyGrid1.ExpandAllGridItems()
                Else
                    oWindow.ScriptName = ""
                    sScript = "<HTML></HTML>"
                    PropertyGrid1.SelectedObject = moGenerateOptions
                    PropertyGrid1.ExpandAllGridItems()
                End If
            End If
            oWindow.Show()
            ' The script is assigned after Show, on the window returned by GetWindow.
            oWindow.Script = sScript
        Catch ex As Exception
            ErrorWebService(ex)
        End Try
    End Sub

#End Region

End Class
