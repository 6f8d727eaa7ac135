' Manages the lifetime of a code-generator project on the main form: creating, opening, reopening
' from the recent list, saving and closing a project, and removing or refreshing one database in
' it. A project is an XML server file plus an Options.xml beside it; both paths are built from
' msProjectDirectory, which must end with a separator. Every open path goes through LoadProject,
' which builds moServerCollection and moGenerateOptions and keeps a clone in moLoadedOptions as
' the baseline. CloseProject and SaveProject compare against that baseline and mbSaveRequired to
' decide what to write. Failures are passed to ErrorWebService instead of being rethrown.
Imports Infragistics.Win.UltraWinTree
Imports ServersDLL.DataLayer
Imports System.Web.Services.Protocols
Imports GeneratorOptions
Imports CGSecurity
Imports ConnectionString
Imports Infragistics.Win.UltraWinGrid
Imports Infragistics.Win
Imports System.IO
Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

#Region " View Commands "

    ''' <summary>
    ''' Returns the script to show for a tree node and, through the ByRef arguments, the caption and
    ''' the object for the property grid. Name is reset to a single space before anything else. A
    ''' root or unrecognised tag keeps the "&lt;HTML&gt;&lt;/HTML&gt;" placeholder and selects the
    ''' generator options. When Node is Nothing, or an exception is reported, the function ends
    ''' without a Return, so the caller gets Nothing.
    ''' </summary>
    Private Function GetDisplayScript(ByVal Node As UltraTreeNode, ByRef Name As String, ByRef PropertyObject As Object) As String
        Dim sMyScript As String = "<HTML></HTML>"
        Try
            Name = " "
            If Not Node Is Nothing Then
                If TypeOf Node.Tag Is Table Then
                    Dim oTable As Table
                    oTable = Node.Tag
                    PropertyObject = Node.Tag
                    Name = oTable.Name
                    sMyScript = oTable.DisplayScript
                    oTable = Nothing
                ElseIf TypeOf Node.Tag Is ServersDLL.DataLayer.StoredProc Then

                    Dim oSP As StoredProc = Node.Tag
                    sMyScript = oSP.DisplayScript
                    Name = oSP.Name
                    PropertyObject = Node.Tag
                    oSP = Nothing

                ElseIf TypeOf Node.Tag Is ServersDLL.DataLayer.StoredFunction Then

                    Dim oFunction As StoredFunction = Node.Tag
                    sMyScript = oFunction.DisplayScript
                    Name = oFunction.Name
                    PropertyObject = Node.Tag
                    oFunction = Nothing

                ElseIf TypeOf Node.Tag Is View Then

                    Dim oView As View = Node.Tag
                    sMyScript = oView.DisplayScript
                    Name = oView.Name
                    PropertyObject = Node.Tag
                    oView = Nothing
                ElseIf TypeOf Node.Tag Is Field Then
                    'this is for a field
                    If Not Node.Parent Is Nothing Then
                        ' A field shows its parent's script and name. PropertyObject is set again
                        ' below so the grid shows the field and not the parent object the
                        ' recursive call put there.
                        sMyScript = GetDisplayScript(Node.Parent, Name, PropertyObject)
                    End If
                    PropertyObject = Node.Tag
                ElseIf TypeOf Node.Tag Is Parameters Then
                    'this is for a parameter
                    If Not Node.Parent Is Nothing Then
                        If Not Node.Parent Is Nothing Then
                            ' A parameter directly under a stored procedure takes that procedure's
                            ' script. In any other position the grandparent is used, so the node
                            ' between them is skipped.
                            If TypeOf Node.Parent.Tag Is StoredProc Then
                                sMyScript = GetDisplayScript(Node.Parent, Name, PropertyObject)
                            Else
                                sMyScript = GetDisplayScript(Node.Parent.Parent, Name, PropertyObject)
                            End If
                        End If
                    End If
                    PropertyObject = Node.Tag
                Else
                    'this is for the root node.
                    PropertyObject = moGenerateOptions
                End If
                Return sMyScript
            End If
        Catch ex As Exception
            ErrorWebService(ex)
        End Try


    End Function

    ''' <summary>
    ''' Recursively sets the wait cursor on every nested control. Only the outermost call, made
    ''' without an argument, also sets the form's own cursor. The parameter is reused as the loop
    ''' variable, so each child is passed down in turn.
    ''' </summary>
    Private Function DisableInterface(Optional ByVal pControl As System.Windows.Forms.Control = Nothing)

        Try
            If pControl Is Nothing Then
                pControl = Me
                Me.Cursor = Cursors.WaitCursor
            End If
            For Each pControl In pControl.Controls
                pControl.Cursor = Cursors.WaitCursor
                If pControl.Controls.Count > 0 Then
                    DisableInterface(pControl)
                End If
            Next
        Catch ex As Exception
            ErrorWebService(ex)
        End Try
    End Function

    ''' <summary>
    ''' Mirror of DisableInterface that puts the default cursor back on the form and on every nested
    ''' control.
    ''' </summary>
    Private Function EnableInterface(Optional ByVal pControl As System.Windows.Forms.Control = Nothing)

        Try
            If pControl Is Nothing Then
                pControl = Me
                Me.Cursor = Cursors.Default
            End If
            For Each pControl In pControl.Controls
                pControl.Cursor = Cursors.Default
                If pControl.Controls.Count > 0 Then
                    EnableInterface(pControl)
                End If
            Next
        Catch ex As Exception
            ErrorWebService(ex)
        End Try
    End Function
#End Region

#Region " File Commands "
    Private Sub mnuRefresh_Database_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuRefresh_Database.Click
        If utTree.SelectedNodes.Count > 0 Then
            ' The selected node's key is the database ID that RefreshDatabase matches against.
            RefreshDatabase(utTree.SelectedNodes(0).Key)
        End If
    End Sub
    ''' <summary>
    ''' Reloads one database from its source while keeping the user's generation settings. The
    ''' current servers are cloned into moOldServers first, then the database is removed and loaded
    ''' again. ReInstateUserOptions then copies the saved settings onto the reloaded objects.
    ''' </summary>
    Private Sub RefreshDatabase(ByVal Key As String)
        Try
            utTree.Refresh()
            HideOrShowMenu(False, False)
            ' The clone must be taken before the removal below, because ReInstateUserOptions reads
            ' the old settings only from moOldServers.
            moOldServers = moServerCollection.Clone
            moWorkingServers = Nothing
            Dim oServer As Server
            Dim oDatabase As Database
            For Each oServer In moServerCollection
                ' Remove takes a position, so the index of the current database is counted
                ' alongside the For Each.
                Dim lCount As Integer = 0
                For Each oDatabase In oServer.DatabaseCollection
                    If oDatabase.ID = Key Then
                        ' After the collection is changed, the sub exits at once, so the
                        ' enumeration is never advanced again. Finally still restores the menu.
                        oServer.DatabaseCollection.Remove(lCount)
                        utTree.SelectedNodes(0).Remove()
                        ' The reload reads the same type and connection string from the removed
                        ' object, using the TSQL.xml that sits next to the executable.
                        LoadDatabase(oDatabase.Type, oDatabase.ConnectionString, Application.StartupPath & "\TSQL.xml", "")
                        mbSaveRequired = True
                        ReInstateUserOptions(oDatabase.ID)
                        Exit Sub
                    End If
                    lCount += 1
                Next
            Next
        Catch ex As Exception
            ErrorWebService(ex)
        Finally
            HideOrShowMenu(True, False)
        End Try
    End Sub

    ''' <summary>
    ''' Copies generation flags and field options from the snapshot in moOldServers onto the live
    ''' objects. Only databases in the snapshot whose ID equals Key, and whose server name still
    ''' exists, are used. The live database is found by connection string, and tables and views are
    ''' matched by name. Objects that are no longer present are skipped. The snapshot is cleared at
    ''' the end whether or not anything matched.
    ''' </summary>
    Private Sub ReInstateUserOptions(ByVal Key As String)
        If Not moOldServers Is Nothing Then
            Dim oOldServer As Server
            Dim oOldDatabase As Database
            Dim oOldTable As Table
            Dim oOldView As View

            Dim oDatabase As Database
            Dim oTable As Table
            Dim oView As View
            Dim oField As Field

            For Each oOldServer In moOldServers
                If Not moServerCollection.FindByName(oOldServer.Name) Is Nothing Then
                    For Each oOldDatabase In oOldServer.DatabaseCollection
                        If oOldDatabase.ID = Key Then
                            oDatabase = FindDatabase(oOldDatabase.ConnectionString)
                            If Not oDatabase Is Nothing Then
                                For Each oOldTable In oOldDatabase.Tables
                                    oTable = oDatabase.Tables.FindByName(oOldTable.Name)
                                    If Not oTable Is Nothing Then
                                        CloneTableOptions(oTable, oOldTable)
                                        For Each oField In oOldTable.Fields
                                            CloneFieldOptions(oTable, oField)
                                        Next
                                    End If
                                Next
                                For Each oOldView In oOldDatabase.Views
                                    oView = oDatabase.Views.FindByName(oOldView.Name)
                                    If Not oView Is Nothing Then
                                        CloneViewOptions(oView, oOldView)
                                        For Each oField In oOldView.Fields
                                            CloneFieldOptions(oView, oField)
                                        Next
                                    End If
                                Next
                            End If
                        End If
                    Next
                End If
            Next
        End If
        moOldServers = Nothing
    End Sub

    ''' <summary>
    ''' Returns the first database on any loaded server whose connection string matches. It returns
    ''' Nothing when there is none.
    ''' </summary>
    Private Function FindDatabase(ByVal ConnectionString As ConnectionString.ConnectionString) As Database
        For Each oServer As Server In moServerCollection
            Dim oDatabase As Database = oServer.DatabaseCollection.FindByConnectionString(ConnectionString)
            If Not oDatabase Is Nothing Then
                Return oDatabase
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Copies only the four procedure-generation flags. Fields are handled separately by
    ''' CloneFieldOptions.
    ''' </summary>
    Private Sub CloneViewOptions(ByRef pFoundView As View, ByRef pOldView As View)
        pFoundView.GenerateDeleteProcedure = pOldView.GenerateDeleteProcedure
        pFoundView.GenerateInsertProcedure = pOldView.GenerateInsertProcedure
        pFoundView.GenerateSelectProcedure = pOldView.GenerateSelectProcedure
        pFoundView.GenerateUpdateProcedure = pOldView.GenerateUpdateProcedure
    End Sub
    Private Sub CloneTableOptions(ByRef pFoundTable As Table, ByRef pOldTable As Table)
        pFoundTable.GenerateDeleteProcedure = pOldTable.GenerateDeleteProcedure
        pFoundTable.GenerateInsertProcedure = pOldTable.GenerateInsertProcedure
        pFoundTable.GenerateSelectProcedure = pOldTable.GenerateSelectProcedure
        pFoundTable.GenerateUpdateProcedure = pOldTable.GenerateUpdateProcedure
    End Sub
    ''' <summary>
    ''' Restores the null default and length limits of a field with the same name. This happens only
    ''' when its type has not changed, so limits set for one data type are not applied to another.
    ''' An example is a column that changed from varchar to int between loads.
    ''' </summary>
    Private Sub CloneFieldOptions(ByRef pFoundView As View, ByRef pOldField As Field)

        If Not pFoundView Is Nothing AndAlso Not pOldField Is Nothing Then

            Dim oField As Field = pFoundView.Fields.FindByName(pOldField.Name)
            If Not oField Is Nothing AndAlso oField.Type = pOldField.Type Then
                oField.DefaultNullValue = pOldField.DefaultNullValue
                oField.MinLength = pOldField.MinLength
                oField.MaxLength = pOldField.MaxLength
            End If

        End If
    End Sub
    Private Sub CloneFieldOptions(ByRef pFoundTable As Table, ByRef pOldField As Field)
        If Not pFoundTable Is Nothing AndAlso Not pOldField Is Nothing Then
            Dim oField As Field = pFoundTable.Fields.FindByName(pOldField.Name)
            If Not oField Is Nothing AndAlso oField.Type = pOldField.Type Then
                oField.DefaultNullValue = pOldField.DefaultNullValue
                oField.MinLength = pOldField.MinLength
                oField.MaxLength = pOldField.MaxLength
            End If
        End If
    End Sub

    ''' <summary>
    ''' Removes the selected database from both the server collection and the tree, and marks the
    ''' project as needing a save. It uses the same index-tracked removal and immediate exit as
    ''' RefreshDatabase.
    ''' </summary>
    Private Sub mnuRemove_Database_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuRemove_Database.Click
        Try

            HideOrShowMenu(False, False)
            ' Lets the menu change be processed before the loop runs.
            Application.DoEvents()
            moWorkingServers = Nothing
            Dim oServer As Server
            Dim oDatabase As Database
            For Each oServer In moServerCollection
                Dim lCount As Integer = 0
                For Each oDatabase In oServer.DatabaseCollection
                    If oDatabase.ID = utTree.SelectedNodes(0).Key Then
                        oServer.DatabaseCollection.Remove(lCount)
                        utTree.SelectedNodes(0).Remove()
                        mbSaveRequired = True
                        Exit Sub
                    End If
                    lCount += 1
                Next
            Next
        Catch ex As Exception
            ErrorWebService(ex)
        Finally
            HideOrShowMenu(True, False)
        End Try
    End Sub

    Private Sub mnuProjectAddDatabase_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuProjectAddDatabase.Click, mnuContextAddDatabase.Click
        AddDB()
    End Sub

    Private Sub mnuFileExit_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuFileExit.Click
        ' With a project open, the application exits only if CloseProject returns True. It returns
        ' False when the user cancels the save prompt.
        If msProjectFile <> "" Then
            If CloseProject() Then
                Application.Exit()
            End If
        Else
            Application.Exit()
        End If
    End Sub

    Private Sub mnuFileSaveProjectAndOpenInDotNet_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuFileSaveProjectAndOpenInDotNet.Click
        SaveAndOpenInDotNet()
    End Sub

    Private Sub mnuFileSaveProject_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuFileSaveProject.Click
        SaveTree()
    End Sub
#End Region

    ''' <summary>
    ''' Creates the project folder if it does not exist and makes sure it has an Options.xml. It
    ''' returns False when no default options file is available. It also returns False by default
    ''' after a reported exception.
    ''' </summary>
    Private Function CreateProjectDirectory() As Boolean
        Try
            Directory.CreateDirectory(msProjectDirectory)
            If Not CheckOptionsFile() Then
                Return False
            Else

                Return True
            End If
        Catch ex As Exception
            ErrorWebService(ex)
        End Try
    End Function

    ''' <summary>
    ''' The per-user Options.xml is the template for new projects. It is copied into the project
    ''' folder only when the folder has none, so an existing project's options are never
    ''' overwritten.
    ''' </summary>
    Private Function CheckOptionsFile() As Boolean
        Try
            If Not File.Exists(Application.UserAppDataPath & "\Options.xml") Then
                ErrorWebService(New System.IO.FileNotFoundException("Default Options file cannot be found", Application.UserAppDataPath & "\Options.xml"))
                Return False
            Else
                ' No separator is added here, unlike the user path above, so msProjectDirectory
                ' must already end with one.
                If Not File.Exists(msProjectDirectory & "Options.xml") Then
                    File.Copy(Application.UserAppDataPath & "\Options.xml", msProjectDirectory & "Options.xml")
                End If
                Return True
            End If
        Catch ex As Exception
            ErrorWebService(ex)
        End Try
    End Function

    ''' <summary>
    ''' Loads the project named by msProjectDirectory and msProjectFile. It builds the server
    ''' collection and generator options, fills the tree, selects the root and enables the menu. A
    ''' missing folder or file is reported in a message box and returns False.
    ''' </summary>
    Private Function LoadProject() As Boolean
        Try
            If Not Directory.Exists(msProjectDirectory) Then
                MsgBox("Project directory " & msProjectDirectory & " could not be found", MsgBoxStyle.Information)
                Return False
            ElseIf Not File.Exists(msProjectDirectory & msProjectFile) Then
                MsgBox("Project file " & msProjectDirectory & msProjectFile & " could not be found", MsgBoxStyle.Information)
                Return False
            Else
                ' Options.xml holds the generator options in the same folder, so it is refused as
                ' a project file.
                If msProjectFile = "Options.xml" Then
                    Return False
                End If
                Me.ShowMessage("Loading Databases")
                moServerCollection = New ServerCollection(LoadServerType.XML, msProjectDirectory & msProjectFile, Application.StartupPath & "\TSQL.xml")
                If CheckOptionsFile() Then
                    moGenerateOptions = New GeneratorOptions.GeneratorOptions(msProjectDirectory & "Options.xml")
                Else
                    Return False
                End If
                ' The project name is the file name up to ".xml", found ignoring case. For
                ' example, "Sales.XML" gives "Sales".
                moGenerateOptions.ProjectName = msProjectFile.Substring(0, msProjectFile.IndexOf(".xml", StringComparison.OrdinalIgnoreCase))
                ' This clone is the unchanged baseline. CloseProject and SaveProject compare
                ' against it to detect edits to the options.
                moLoadedOptions = moGenerateOptions.Clone
                LoadDetails()
                Me.PropertyGrid1.SelectedObject = moGenerateOptions
                Me.PropertyGrid1.ExpandAllGridItems()
                utTree.Nodes(0).Selected = True
                EnableMenu()
                Me.ShowMessage("Finished Loading")
                Return True
            End If

        Catch ex As Exception
            ErrorWebService(ex)
        End Try
    End Function

    ''' <summary>
    ''' Asks for a new project file name, sets the project path fields, and makes sure Options.xml
    ''' exists. It then creates an empty project file and opens it through LoadProject. Closing the
    ''' dialog without a name returns False and leaves the current paths unchanged.
    ''' </summary>
    Private Function NewProject() As Boolean
        Try
            Dim sPath As String = ""
            Dim sFile As String = ""
            Dim osd As New SaveFileDialog
            If Directory.Exists(msProjectDirectory) Then
                osd.InitialDirectory = msProjectDirectory
            Else
                osd.InitialDirectory = System.Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments)
            End If
            osd.Filter = "XML Files (*.xml) | *.xml" 'changed to xml
            osd.AddExtension = True
            osd.ShowDialog()
            ' The dialog result is not checked. An empty FileName is what marks a cancel.
            If osd.FileName.Trim = "" Then
                Return False
            End If
            moWorkingServers = Nothing
            ' Split at the last path separator and keep it on the directory, e.g. "C:\Work\Sales.xml"
            ' gives "C:\Work\" and "Sales.xml".
            sPath = osd.FileName.Substring(0, osd.FileName.LastIndexOf(Path.DirectorySeparatorChar) + 1)
            ' The file name is whatever follows the directory part, separator included in the
            ' directory.
            sFile = osd.FileName.Substring(sPath.Length)
            If sPath.Trim <> "" Then
                If sFile.Trim <> "" Then
                    msProjectDirectory = sPath.Trim
                    msProjectFile = sFile.Trim
                Else
                    Return False
                End If
            Else
                Return False
            End If

            If Not File.Exists(msProjectDirectory & "Options.xml") Then
                ' This copy runs only when the file is missing. It does not check first that the
                ' per-user template exists, as CheckOptionsFile does.
                File.Copy(Application.UserAppDataPath & "\Options.xml", msProjectDirectory & "Options.xml", True)
            End If
            ' Create truncates any existing file of that name. Close releases the handle before
            ' LoadProject reads the file.
            File.Create(sPath & sFile).Close()
            If LoadProject() Then
                EnableMenu()
                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            ErrorWebService(ex)
        End Try
    End Function

    ''' <summary>
    ''' Same path handling as NewProject, but it opens an existing file without creating or
    ''' truncating anything.
    ''' </summary>
    Private Function OpenProject() As Boolean
        Try
            Dim sPath As String = ""
            Dim sFile As String = ""

            Dim osd As New OpenFileDialog
            If Directory.Exists(msProjectDirectory) Then
                osd.InitialDirectory = msProjectDirectory
            Else
                osd.InitialDirectory = System.Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments)
            End If
            osd.Filter = "XML Files (*.xml) | *.xml" 'changed to xml
            osd.AddExtension = True
            osd.ShowDialog()
            If osd.FileName.Trim = "" Then
                Return False
            End If

            sPath = osd.FileName.Substring(0, osd.FileName.LastIndexOf(Path.DirectorySeparatorChar) + 1)
            sFile = osd.FileName.Substring(sPath.Length)
            If sPath.Trim <> "" Then
                If sFile.Trim <> "" Then
                    msProjectDirectory = sPath.Trim
                    msProjectFile = sFile.Trim
                Else
                    Return False
                End If
            Else
                Return False
            End If


            moWorkingServers = Nothing
            If LoadProject() Then
                EnableMenu()
            Else
                Return False
            End If
            Return True
        Catch ex As Exception
            ErrorWebService(ex)
        End Try
    End Function

    ''' <summary>
    ''' Opens the recent-project entry at Index and moves it to the top of the list. For example,
    ''' rows [A, B, C] with Index 2 become [C, A, B]. The list is saved to RecentProjects.xml under
    ''' local application data and the menu is rebuilt before the project loads.
    ''' </summary>
    Private Function LoadRecentProject(ByVal Index As Integer) As Boolean
        Try
            HideOrShowMenu(False, False)

            If Not moRecentProjectsDataset Is Nothing AndAlso moRecentProjectsDataset.Tables.Count <> 0 AndAlso moRecentProjectsDataset.Tables(0).Rows.Count >= Index Then
                ' The values are read into the project fields before the row is removed. The new
                ' row below is filled from those fields, not from the removed row.
                msProjectDirectory = moRecentProjectsDataset.Tables(0).Rows(Index).Item("projectdirectory")
                msProjectFile = moRecentProjectsDataset.Tables(0).Rows(Index).Item("projectfile")
                moWorkingServers = Nothing

                Dim oDataRow As DataRow = moRecentProjectsDataset.Tables(0).NewRow
                oDataRow("projectdirectory") = msProjectDirectory
                oDataRow("projectfile") = msProjectFile
                moRecentProjectsDataset.Tables(0).Rows.RemoveAt(Index)
                moRecentProjectsDataset.Tables(0).Rows.InsertAt(oDataRow, 0)
                moRecentProjectsDataset.WriteXml(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\RecentProjects.xml")
                LoadRecentProjectList()
                Return LoadProject()
            Else
                Return False
            End If
        Catch ex As Exception
            ErrorWebService(ex)
        Finally
            HideOrShowMenu(True, False)
        End Try
    End Function

    ''' <summary>
    ''' Closes the current project and returns False only when the user cancels the save prompt. A
    ''' prompt appears when mbSaveRequired is set or the options differ from the baseline taken at
    ''' load. Yes saves both files, No discards the changes, and Cancel keeps everything open.
    ''' </summary>
    Private Function CloseProject() As Boolean
        Try
            Dim bCloseAllowed As Boolean = True
            Me.ShowMessage("Closing Project")
            If msProjectFile <> "" Then
                If mbSaveRequired OrElse (Not moLoadedOptions Is Nothing _
                    AndAlso Not moGenerateOptions Is Nothing _
                    AndAlso Not moLoadedOptions.Equals(moGenerateOptions)) Then
                    Dim oResult As MsgBoxResult = MsgBox("Would you like to save the changes to your project?", MsgBoxStyle.YesNoCancel Or MsgBoxStyle.Question)
                    If oResult = MsgBoxResult.Yes Then
                        moServerCollection.SaveLoadedServers(msProjectDirectory & msProjectFile)
                        moGenerateOptions.SaveXML(msProjectDirectory & "Options.xml")
                        bCloseAllowed = True
                    ElseIf oResult = MsgBoxResult.No Then
                        bCloseAllowed = True
                    Else
                        bCloseAllowed = False
                    End If
                End If
            End If
            If bCloseAllowed Then
                ' Only the root's children are cleared, so the root node stays for the next
                ' project.
                If Not utTree Is Nothing AndAlso utTree.Nodes.Count <> 0 Then
                    utTree.Nodes(0).Nodes.Clear()
                End If
                Me.PropertyGrid1.SelectedObject = Nothing
                moServerCollection = Nothing
                moGenerateOptions = Nothing
                moWorkingServers = Nothing
                moLoadedOptions = Nothing
                ' This runs while msProjectFile still holds the closing project's name. The name
                ' is cleared on the next line.
                Me.AddToRecentProjects()
                msProjectFile = ""
                DisableMenu()
                mbSaveRequired = False
                LoadRecentProjectList()
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            ErrorWebService(ex)
        End Try

    End Function

    ''' <summary>
    ''' Writes only what changed. The server file is saved when mbSaveRequired is set, and
    ''' Options.xml when the options differ from the baseline. The baseline is then cloned again so
    ''' the same edits are not detected twice.
    ''' </summary>
    Private Sub SaveProject()
        Try
            If msProjectFile <> "" Then
                If mbSaveRequired Then
                    moServerCollection.SaveLoadedServers(msProjectDirectory & msProjectFile)
                    mbSaveRequired = False
                End If

                If Not moLoadedOptions Is Nothing AndAlso Not moGenerateOptions Is Nothing Then
                    If Not moLoadedOptions.Equals(moGenerateOptions) Then
                        moGenerateOptions.SaveXML(msProjectDirectory & "Options.xml")
                        moLoadedOptions = moGenerateOptions.Clone
                    End If
                End If
            End If

        Catch ex As Exception
            ErrorWebService(ex)
        End Try
    End Sub

    Private Sub mnuHelpIndex_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuHelpIndex.Click
        ' Opens the help index from msHelpLocation with this form as the owner.
        Help.ShowHelpIndex(Me, msHelpLocation)
    End Sub
End Class
