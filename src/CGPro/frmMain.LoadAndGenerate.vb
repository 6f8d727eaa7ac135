Imports Infragistics.Win.UltraWinTree
Imports System.Reflection
Imports System.Runtime.Remoting
Imports System.Runtime.Remoting.Activation
Imports System.Runtime.Remoting.Messaging
Imports AddinsDLL
Imports ServersDLL.DataLayer
Imports System.IO
Imports System.Xml
Imports GeneratorOptions
Imports ZalraNex

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form


#Region " Windows Form Designer generated code "

#End Region

    Private WithEvents oAddin As AddinsDLL.AddIns
    Private WithEvents moLoader As ZalraNex.DBLoader

    ''' <summary>
    ''' Recurses through the nodes view if any of the sub-nodes are checked
    ''' </summary>
    ''' <param name="oNode">Parent node</param>
    ''' <returns>Boolean - True or False</returns>
    ''' <remarks></remarks>
    Private Function HasCheckedNodes(ByVal oNode As UltraTreeNode) As Boolean
        ' Returns True as soon as this node or any descendant is checked, and False when none is.
        If oNode.CheckedState = CheckState.Checked Then
            Return True
        Else
            Dim oChildNode As UltraTreeNode
            For Each oChildNode In oNode.Nodes
                If HasCheckedNodes(oChildNode) Then Return True
            Next


        End If
    End Function


    Private Sub frmMain_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        RemoveHandlers()
        ShowMessage("Closing, Please wait")
        ' When CloseProject returns False, the close is cancelled and the form stays open.
        If CloseProject() Then
            e.Cancel = False
            ShowMessage("Finished Closing")
        Else
            e.Cancel = True
            ShowMessage("Close Cancelled")
        End If
    End Sub

    Private Sub frmMain_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' The status bar goes to the back so the message label and the progress bar are drawn over
        ' it.
        StatusBar1.SendToBack()
        lblMessage.BringToFront()
        pgbProgress.BringToFront()

        Dim oStartup As New AddinsDLL.StartupOperations
        ' If startup fails, the message is shown and End stops the process at once, without
        ' raising the form's Closing event.
        Try
            oStartup.ProcessStartup()
        Catch ex As Exception
            MsgBox("Startup failed : " & ex.Message)
            End
        End Try


        ' Whether Menu.xml exists under common application data decides between the normal start
        ' and product activation.
        msHelpLocation = Application.StartupPath & "\Help\CGPro.chm"
        If File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\CGPro\Menu.xml") Then
            moSplash.DaysRemaining = "None"
            moSplash.Show()
            ' Lets the splash screen paint before the menu is loaded.
            System.Windows.Forms.Application.DoEvents()
            LoadMenuFromXML()
            ' The remaining startup work runs on the first timer tick, after the form has been
            ' shown.
            Timer1.Start()
        Else
            ActivateProduct()
        End If


    End Sub

    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        ' Stopped first so this handler runs only once.
        Timer1.Stop()
        DisableMenu()
        LoadRecentProjectList()
        If Not moSplash Is Nothing Then
            moSplash.Close()
        End If
    End Sub


    Private Sub tlbMain_ButtonClick(ByVal sender As Object, ByVal e As System.Windows.Forms.ToolBarButtonClickEventArgs) Handles tlbMain.ButtonClick

        ' While toolbar clicks are blocked, only "openproject" is honoured, and only when no
        ' project is open.
        If Not mbToolbarClickAllowed AndAlso e.Button.Tag = "openproject" AndAlso msProjectFile = "" Then
            OpenProject()
        Else
            If mbToolbarClickAllowed Then

                Dim oParentMenu As New MenuItem
                Dim cCommands As String()
                Select Case e.Button.Tag
                    Case "openproject"
                        ' An open project is closed first; if CloseProject returns False, nothing
                        ' is opened.
                        If msProjectFile <> "" Then
                            If CloseProject() Then OpenProject()
                        Else
                            OpenProject()
                        End If
                    Case "saveproject"
                        SaveProject()
                    Case "saveallprojects"
                        SaveAndOpenInDotNet()
                    Case Else
                        cCommands = e.Button.Tag.split(",")
                        ' HandleMenu receives a new MenuItem whose Text is the button's tooltip
                        ' text.
                        oParentMenu.Text = e.Button.ToolTipText
                        HandleMenu(oParentMenu, Nothing)

                End Select
            End If
        End If


    End Sub

    ''' <summary>
    ''' Reload all servers
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub mnuRefresh_All_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuRefresh_All2.Click
        Dim oServer As Server
        Dim oDatabase As Database
        Dim oHoldCollection As ServerCollection

        Try
            HideOrShowMenu(False, False)
            ' The old collection is kept so its databases can be reloaded after moServerCollection
            ' is replaced.
            oHoldCollection = moServerCollection
            moServerCollection = New ServerCollection(LoadServerType.File, Application.StartupPath & "\Servers.xml", Application.StartupPath & "\TSQL.xml")
            ' Clearing the working set makes the next Generate rebuild it from the tree's check
            ' marks.
            moWorkingServers = Nothing
            ' With the root emptied, LoadDatabase recreates the "Databases" container on its first
            ' call.
            utTree.Nodes(0).Nodes.Clear()
            For Each oServer In oHoldCollection
                For Each oDatabase In oServer.DatabaseCollection
                    LoadDatabase(oDatabase.Type, oDatabase.ConnectionString, Application.StartupPath & "\TSQL.xml", "")
                    moOldServers = oHoldCollection
                    ReInstateUserOptions(oDatabase.ID)
                Next
            Next

        Catch ex As Exception
            ErrorWebService(ex)
        Finally
            HideOrShowMenu(True, False)
        End Try


    End Sub

    ''' <summary>
    ''' Sets the GenerateFlag to false on all sub items
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub mnuDeselectAll_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Try
            HideOrShowMenu(False, False)
            ' Children are cleared before the node itself; the node's own change then also clears
            ' its ancestors through utTree_AfterCheck.
            UnCheckSubNode(utTree.SelectedNodes(0))
            utTree.SelectedNodes(0).CheckedState = CheckState.Unchecked
        Catch ex As Exception
            ErrorWebService(ex)
        Finally
            HideOrShowMenu(True, False)
        End Try
    End Sub

    ''' <summary>
    ''' Sets the GenerateFlag to True on all sub items
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub mnuSelectAll_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Try
            HideOrShowMenu(False, False)
            ' Only this node is set; utTree_AfterCheck reacts to the change and checks the
            ' children.
            utTree.SelectedNodes(0).CheckedState = CheckState.Checked
        Catch ex As Exception
            ErrorWebService(ex)
        Finally
            HideOrShowMenu(True, False)
        End Try
    End Sub

    ''' <summary>
    ''' Gets the first instance of the scriptwindow
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetWindow() As ScriptWindow
        Dim f As Form
        ' Returns the first open ScriptWindow child; when there is none, a new window is returned
        ' that has not been shown or given an MDI parent.
        For Each f In Me.MdiChildren
            If TypeOf (f) Is ScriptWindow Then
                Return CType(f, ScriptWindow)
            End If
        Next
        Return New ScriptWindow
    End Function

    ''' <summary>
    ''' Checkes all the sub items when checking a parent node
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub utTree_AfterCheck(ByVal sender As Object, ByVal e As Infragistics.Win.UltraWinTree.NodeEventArgs) Handles utTree.AfterCheck
        ' CascadeCheckState changes the check state of other nodes, which raises AfterCheck again;
        ' mbChecking stops those nested events from cascading a second time.
        If Not mbChecking Then
            CascadeCheckState(e.TreeNode)
        End If
    End Sub

    Private Sub CascadeCheckState(ByVal tNode As UltraTreeNode)
        mbChecking = True
        Me.Cursor = Cursors.WaitCursor
        ' A checked node passes only its direct children that show a checkbox to CheckSubNode; an
        ' unchecked node clears its whole subtree and its ancestors.
        If tNode.CheckedState = CheckState.Checked Then
            Dim oNode As UltraTreeNode
            For Each oNode In tNode.Nodes
                If oNode.Override.NodeStyle = Infragistics.Win.UltraWinTree.NodeStyle.CheckBox Then
                    CheckSubNode(oNode)
                End If
            Next
        Else
            UnCheckSubNode(tNode)
            UnCheckParentNode(tNode)
        End If
        Me.Cursor = Cursors.Default
        mbChecking = False
    End Sub

    ''' <summary>
    ''' Pops up the context menu
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub utTree_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles utTree.MouseDown
        If e.Button = MouseButtons.Right Then ' Right click
            ' A click on empty space leaves the selection and the current context menu unchanged.
            If utTree.GetNodeFromPoint(e.X, e.Y) Is Nothing Then Exit Sub
            ' Right-clicking selects the node under the pointer, so menu handlers that read
            ' SelectedNodes(0) act on that node.
            utTree.SelectedNodes.Clear()
            utTree.GetNodeFromPoint(e.X, e.Y).Selected = True

            SetTreeContextMenu(utTree.SelectedNodes(0).Level)
        End If
    End Sub

    ''' <summary>
    ''' Load up the entire server collection
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub LoadDetails()
        Dim oDatabase As Database
        Dim oServerNode As New UltraTreeNode
        Dim oDatabaseNode As New UltraTreeNode
        Dim oServer As Server
        Dim iCount As Integer


        Try

            ' The tree is rebuilt from scratch: a "Project" root, one node per server keyed by
            ' server ID, and under each a checkbox node per database keyed by database ID.
            utTree.Nodes.Clear()
            utTree.Nodes.Add("Project")

            For Each oServer In moServerCollection
                iCount += 1
                Dim X As Integer = 0
                oServerNode = New UltraTreeNode
                oServerNode.Text = oServer.Name
                oServerNode.Key = oServer.ID
                For Each oDatabase In oServer.DatabaseCollection
                    X += 1
                    oDatabaseNode = New UltraTreeNode
                    oDatabaseNode.Key = oDatabase.ID
                    oDatabaseNode.Text = oDatabase.Name
                    oDatabaseNode.Override.NodeStyle = Infragistics.Win.UltraWinTree.NodeStyle.CheckBox
                    oDatabaseNode.Tag = "DatabaseMenu"


                    ' The database node is filled before it is attached to its server node.
                    LoadDatabaseIntoTree(oDatabase, oDatabaseNode)
                    oServerNode.Nodes.Add(oDatabaseNode)

                Next

                oServerNode.Tag = "ServerMenu"
                utTree.Nodes(0).Nodes.Add(oServerNode)
            Next
            utTree.Nodes(0).Expanded = True
            ShowMessage("Complete")
        Catch ex As Exception
            ErrorWebService(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Displays a message on the screen
    ''' </summary>
    ''' <param name="Text">String.  Message Text</param>
    ''' <remarks></remarks>
    Private Sub ShowMessage(ByVal Text As String)

        Me.lblMessage.Text = Text  ' Show the user what database we are doing
        ' Lets the label repaint while long work runs on the UI thread.
        Application.DoEvents()

    End Sub

    ''' <summary>
    ''' Loads a database
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub LoadDatabase(ByVal pType As String, ByVal pConnectionString As Global.ConnectionString.ConnectionString, ByVal SQLTokens As String, ByVal CodeTokens As String)
        Try
            HideOrShowMenu(False, False)  'turn off the menu
            Application.DoEvents()  'Lets the screen show that we are loading projects
            Dim oDatabaseNode As UltraTreeNode

            Select Case pType

                Case "MSSQL"

                    moLoader = New SQLLoader(pConnectionString, SQLTokens)
                    ' Handlers are attached only for the duration of LoadDB and removed
                    ' afterwards, so they do not accumulate on loaders across repeated loads.
                    AddHandler moLoader.ReportProgress, AddressOf ReportProgressHandler
                    AddHandler moLoader.ReportMessage, AddressOf ReportMessageHandler
                    AddHandler moLoader.ReportError, AddressOf ReportErrorHandler


                    moLoader.LoadDB()
                    RemoveHandler moLoader.ReportProgress, AddressOf ReportProgressHandler
                    RemoveHandler moLoader.ReportMessage, AddressOf ReportMessageHandler
                    RemoveHandler moLoader.ReportError, AddressOf ReportErrorHandler

                    Me.pgbProgress.Visible = False

                Case "Access"
                    ' This loader reads the whole database in its constructor.
                    moLoader = New MSAccessLoader(pConnectionString, SQLTokens)

                Case Else
                    Throw New Exception("Invalid Database Type")

            End Select

            ' Exit Sub inside the Try still runs the Finally block, so the menu is switched back
            ' on even when no database was loaded.
            If moLoader.Database Is Nothing Then Exit Sub
            oDatabaseNode = New UltraTreeNode

            oDatabaseNode.Text = moLoader.Database.Name
            oDatabaseNode.Override.NodeStyle = Infragistics.Win.UltraWinTree.NodeStyle.CheckBox

            ' Add the Select Node
            If utTree.Nodes(0).Nodes.Count = 0 Then
                ' The "Databases" container is created on the first load only; every database
                ' loaded here goes under utTree.Nodes(0).Nodes(0) and moServerCollection.Item(0).
                If moServerCollection Is Nothing Then moServerCollection = New ServerCollection(LoadServerType.File, "", Application.StartupPath & "\TSQL.XML")
                moServerCollection.Add(New Server("Databases", New DatabaseCollection))
                utTree.Nodes(0).Nodes.Add(moServerCollection(0).ID, "Databases")
            End If
            ' Add the new database
            utTree.Nodes(0).Nodes(0).Nodes.Add(oDatabaseNode)
            oDatabaseNode.Selected = True
            moDatabase = moLoader.Database
            LoadDatabaseIntoTree(moDatabase, utTree.SelectedNodes(0))

            moServerCollection.Item(0).DatabaseCollection.Add(moDatabase)
            ' Marks the project as changed.
            mbSaveRequired = True

        Catch ex As Exception

            ErrorWebService(ex)
        Finally
            HideOrShowMenu(True, False)  'turn on the menu
        End Try
    End Sub

    ''' <summary>
    ''' Fully populates the database object in the tree
    ''' </summary>
    ''' <param name="oDatabase">Database passed by reference.  This is the object in the collection that will be filled up</param>
    ''' <remarks></remarks>
    Private Sub LoadDatabaseIntoTree(ByVal oDatabase As Database, ByRef pNode As UltraTreeNode)
        Try
            ' SetupTreeview must leave four child nodes in this order: tables (0), views (1),
            ' stored procedures (2), functions (3).
            SetupTreeview(pNode)


            Dim oTable As Table
            For Each oTable In oDatabase.Tables

                pNode.Nodes(0).Nodes.Add(CreateTableNode(oTable))

            Next

            Dim oView As View
            For Each oView In oDatabase.Views
                pNode.Nodes(1).Nodes.Add(CreateViewNode(oView))
            Next


            Dim oProc As StoredProc
            For Each oProc In oDatabase.StoredProcedures
                pNode.Nodes(2).Nodes.Add(CreateProcNode(oProc))
            Next
            Dim oFunction As StoredFunction
            For Each oFunction In oDatabase.StoredFunctions
                pNode.Nodes(3).Nodes.Add(CreateFunctionNode(oFunction))
            Next
            pNode.Key = oDatabase.ID


        Catch ex As Exception
            ' Errors are reported but not rethrown, so the caller carries on with a partly filled
            ' node.
            ErrorWebService(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Turns on the menu if the selection if from Database or Stored proc, if turn Run of Properties on   
    ''' </summary>
    ''' <param name="iLevel">iLevel identifies if perform a Subroutine, function or stored proc</param>
    ''' <remarks></remarks>
    Private Sub SetTreeContextMenu(ByVal iLevel As Integer)

        ' Levels 0 and 1 (the root and server nodes) get ContextMenu2 and level 2 gets
        ' ContextMenu3; deeper levels keep whichever menu was last set.
        Select Case iLevel
            Case 0, 1
                utTree.ContextMenu = ContextMenu2
            Case 2
                utTree.ContextMenu = ContextMenu3
        End Select
    End Sub

    ''' <summary>
    ''' Entry point 
    ''' </summary>
    ''' <param name="sDLL">Name of the addin</param>
    ''' <param name="iAction">Ps 1 = Table and 2 = View,3=ALL,4=storedproc</param>
    ''' <param name="CurrentKey">If the menu is reached by a treeview menu click, the currentkey value is passed</param>
    ''' <returns>Boolean</returns>
    ''' <remarks></remarks>
    Private Function Generate(ByVal sDLL As String, ByVal iAction As Integer, ByVal CurrentKey As String) As Boolean

        ' The working set is built from the tree only when none is cached; it is reused until
        ' something sets moWorkingServers back to Nothing.
        If moWorkingServers Is Nothing Then
            GenerateForSelectedServers()
        End If
        If Not moWorkingServers Is Nothing And moWorkingServers.Count <> 0 Then
            DoAction(sDLL, iAction, CurrentKey)
            Return True
        Else
            MsgBox("You have not selected any object to use when generating code.  Please select at least one database object before proceeding", MsgBoxStyle.Information)
            Return False
        End If
    End Function

    ''' <summary>
    ''' Finds the relevant function and initializes the DLL
    ''' </summary>
    ''' <param name="sDLL">Name of the addin</param>
    ''' <param name="iAction">Ps 1 = Table and 2 = View,3=ALL,4=storedproc</param>
    ''' <param name="CurrentKey">If the menu is reached by a treeview menu click, the currentkey value is passed</param>
    ''' <remarks></remarks>
    Private Sub DoAction(ByVal sDLL As String, ByVal iAction As Integer, ByVal CurrentKey As String)
        Try
            ' Handlers from a previously loaded add-in are removed first, so two add-ins never
            ' report into the form at once.
            RemoveHandlers()
            Dim oLoadedAssembly As Assembly
            oLoadedAssembly = Assembly.LoadFile(Application.StartupPath & "\Addins\" & sDLL)

            Dim oObjType As Type
            Dim oMethodInfo As MethodInfo
            Dim oMethodInfoArray() As System.Reflection.MethodInfo

            For Each oObjType In oLoadedAssembly.GetTypes()
                If oObjType.Name = "Addin" Then Exit For
            Next


            oMethodInfoArray = oObjType.GetMethods()
            For Each oMethodInfo In oMethodInfoArray
                If oMethodInfo.Name = "HandleMenu" Then
                    If Not oMethodInfo.IsStatic Then   '//makes sure your method is NOT static
                        ' An add-in instance is created only when HandleMenu is an instance
                        ' method, and only the first method named HandleMenu is used before
                        ' returning.
                        oAddin = CType(Activator.CreateInstance(oObjType), AddinsDLL.AddIns)
                    End If
                    ' Handlers are attached before Initialize and HandleMenu so that events the
                    ' add-in raises during those calls reach this form.
                    CreateHandlers(oObjType)
                    oAddin.Initialize(moWorkingServers, moSavingOptions, CurrentKey)
                    oAddin.HandleMenu(iAction)
                    Exit Sub
                End If

            Next
        Catch ex As Exception
            ErrorWebService(ex)
        End Try
    End Sub

    ''' <summary>
    ''' When running Generated code, it ensures that the objects have been selected otherwise pops up message, It creates a new collection minus the databases not being used
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub GenerateForSelectedServers()
        Dim oRepositoryNode As New UltraTreeNode
        ' A fresh, empty collection is filled by AddCheckedNodes from each server node under the root.
        moWorkingServers = New ServerCollection(LoadServerType.File, "", Application.StartupPath & "\TSQL.XML")
        For Each oRepositoryNode In utTree.Nodes(0).Nodes()
            AddCheckedNodes(oRepositoryNode)
        Next
    End Sub

End Class
