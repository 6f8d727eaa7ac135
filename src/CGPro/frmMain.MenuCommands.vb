' Menu and toolbar handling for the main form: project open, new, close and save commands, the
' list of recently opened projects, user option defaults, per-database resets of field ranges and
' generation flags, and product activation. The recent list lives in moRecentProjectsDataset and
' is saved as RecentProjects.xml under the local application data folder. AddToRecentProjects
' writes entries to that file, and LoadRecentProjectList rebuilds the submenu from it.
' HandleRecentProjectMenu then maps a clicked item back to its row by position. Most handlers send
' failures to ErrorWebService, which shows the message and may report it remotely.
Imports ServersDLL.DataLayer
Imports ZalraNex
Imports DBDocumentor.DBDocumentor2
Imports AddinsDLL
Imports ConnectionString
Imports System.IO

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' Records the current project at the top of the recent list, capped at 10 entries, and saves
    ''' the list. An entry already present is left where it is, but the file is still rewritten.
    ''' With no project file set, nothing happens.
    ''' </summary>
    Private Sub AddToRecentProjects()

        Dim bAlreadyInList As Boolean = False

        If msProjectFile = "" Then
            Exit Sub
        End If

        Dim index As Integer = 0

        Try
            ' Rebuilds an empty two-column schema when the list was never loaded or the loaded XML
            ' lacks the expected columns. This keeps the column lookups below from failing.
            If moRecentProjectsDataset Is Nothing OrElse moRecentProjectsDataset.Tables.Count = 0 OrElse moRecentProjectsDataset.Tables(0).Columns.Count < 2 Then
                moRecentProjectsDataset = New DataSet("recentprojectlist")
                moRecentProjectsDataset.Tables.Add("recentproject")
                moRecentProjectsDataset.Tables(0).Columns.Add("projectdirectory")
                moRecentProjectsDataset.Tables(0).Columns.Add("projectfile")
            End If

            Dim row As DataRow


            For Each row In moRecentProjectsDataset.Tables(0).Rows
                ' A duplicate needs both directory and file to match. The same file name under
                ' another directory counts as a new entry.
                If row.Item("projectdirectory") = msProjectDirectory AndAlso row.Item("projectfile") = msProjectFile Then
                    bAlreadyInList = True
                    Exit For
                End If

                index = index + 1
            Next

            If Not bAlreadyInList Then
                row = moRecentProjectsDataset.Tables(0).NewRow()
                row.Item("projectdirectory") = msProjectDirectory
                row.Item("projectfile") = msProjectFile

                ' Inserting at position 0 keeps newest-first order. Trimming from the end then
                ' drops the oldest rows, so an 11th project removes the last of the previous ten.
                moRecentProjectsDataset.Tables(0).Rows.InsertAt(row, 0)

                Do While moRecentProjectsDataset.Tables(0).Rows.Count > 10
                    moRecentProjectsDataset.Tables(0).Rows.RemoveAt(moRecentProjectsDataset.Tables(0).Rows.Count - 1)
                Loop
            End If

            moRecentProjectsDataset.WriteXml(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\RecentProjects.xml")
        Catch e As Exception
            ErrorWebService(e)
        End Try

    End Sub


    ''' <summary>
    ''' Mirror of DisableMenu. It turns on the project-dependent menus and lets toolbar clicks
    ''' through, and both paths call DisableButtons with opposite first arguments.
    ''' </summary>
    Private Sub EnableMenu()
        Try
            mnuFileSaveProject.Enabled = True
            mnuFileSaveProjectAndOpenInDotNet.Enabled = True
            mnuFileCloseProject.Enabled = True
            mnuFileSaveCGPro.Enabled = True
            mnuProject.Enabled = True
            mnuBuild.Enabled = True
            mnuOptions.Enabled = True
            mbToolbarClickAllowed = True

            DisableButtons(-1, True)
        Catch ex As Exception
            ErrorWebService(ex)
        End Try

    End Sub


    Private Sub DisableMenu()
        Try
            mnuFileSaveProject.Enabled = False
            mnuFileSaveProjectAndOpenInDotNet.Enabled = False
            mnuFileCloseProject.Enabled = False
            mnuFileSaveCGPro.Enabled = False
            mnuProject.Enabled = False
            mnuBuild.Enabled = False
            mnuOptions.Enabled = False
            DisableButtons(1, True)
            mbToolbarClickAllowed = False
        Catch ex As Exception
            ErrorWebService(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Reads RecentProjects.xml and rebuilds the recent-projects submenu. It lists only entries
    ''' whose directory and file still exist. If any entry is missing, the pruned list replaces the
    ''' in-memory set and is written back.
    ''' </summary>
    Private Sub LoadRecentProjectList()

        Try

            Dim index As Integer = 1
            Dim removeOldProjects As Boolean = False
            Dim indexTrue As Integer = -1

            Dim oExistingProjects As New DataSet

            ' A missing file leaves the submenu and moRecentProjectsDataset as they were.
            If Not File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\RecentProjects.xml") Then
                Exit Sub
            End If

            moRecentProjectsDataset = Nothing
            moRecentProjectsDataset = New DataSet()
            moRecentProjectsDataset.ReadXml(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\RecentProjects.xml")

            If moRecentProjectsDataset Is Nothing OrElse moRecentProjectsDataset.Tables.Count = 0 Then
                Exit Sub
            End If


            If moRecentProjectsDataset.Tables(0).Columns.Count < 2 Then
                Exit Sub
            End If

            ' The clone copies only the schema; oExistingProjects receives just the rows whose project still
            ' exists.
            oExistingProjects.Tables.Add(moRecentProjectsDataset.Tables(0).Clone)

            Dim oMenuItem As MenuItem

            Dim row As DataRow
            mnuFileRecentProjects.MenuItems.Clear()

            For Each row In moRecentProjectsDataset.Tables(0).Rows
                indexTrue = indexTrue + 1
                ' The file path is the stored directory and file name joined directly. The
                ' directory must therefore already end with a path separator, or the existence
                ' check fails and the entry is pruned.
                If System.IO.Directory.Exists(row.Item("projectdirectory")) AndAlso System.IO.File.Exists(row.Item("projectdirectory") + row.Item("projectfile")) Then
                    ' Menu captions are numbered from 1 in list order, for example "1.
                    ' MyProj.cgp", "2. Other.cgp". A skipped missing entry does not use up a
                    ' number.
                    oMenuItem = New MenuItem(index.ToString & ". " & row.Item("projectfile"), AddressOf HandleRecentProjectMenu)
                    Me.mnuFileRecentProjects.MenuItems.Add(oMenuItem)
                    index = index + 1

                    Dim oExistingRow As DataRow = oExistingProjects.Tables(0).NewRow()
                    oExistingRow.Item("projectfile") = row.Item("projectfile")
                    oExistingRow.Item("projectdirectory") = row.Item("projectdirectory")
                    oExistingProjects.Tables(0).Rows.Add(oExistingRow)
                Else
                    removeOldProjects = True
                End If
            Next

            ' When nothing was pruned, every row got a menu item, so menu positions and row
            ' positions already agree. When something was pruned, swapping in the filtered set
            ' restores that agreement. HandleRecentProjectMenu relies on this.
            If removeOldProjects Then
                moRecentProjectsDataset = oExistingProjects
                moRecentProjectsDataset.WriteXml(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\RecentProjects.xml")
            End If
        Catch e As Exception
            ErrorWebService(e)
        End Try
    End Sub

    ''' <summary>
    ''' Loads the recent project at the clicked item's zero-based position in the submenu. That
    ''' position matches the row order kept by LoadRecentProjectList.
    ''' </summary>
    Private Sub HandleRecentProjectMenu(ByVal sender As Object, ByVal e As System.EventArgs)

        Try
            Dim index As Integer = CType(sender, MenuItem).Index

            ' If a project is open, the new one loads only when CloseProject returns True. With no
            ' project open, it loads straight away. The same pattern guards New and Open below.
            If msProjectFile <> "" AndAlso CloseProject() Then
                LoadRecentProject(index)
            ElseIf msProjectFile = "" Then
                LoadRecentProject(index)
            End If
        Catch ex As Exception
            ErrorWebService(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Central error sink. It sends the full exception text to the remote error service only when
    ''' the SendErrorsToRFG option is on. The empty Catch swallows any failure of that call,
    ''' including options not yet loaded. Finally makes the message box appear in every case.
    ''' </summary>
    Private Sub ErrorWebService(ByVal Exc As Exception)
        Try
            Dim productErrorService As New ProductErrors.ProductErrors

            If moGenerateOptions.SendErrorsToRFG = True Then
                productErrorService.InsertProductErrors("CG Pro", "1.0.0.0", Exc.ToString)
            End If
        Catch
        Finally
            MsgBox(Exc.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Runs ShowNag before the close check, so the splash can appear even if the user then declines
    ''' to close the current project.
    ''' </summary>
    Private Sub mnuFileNewProject_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuFileNewProject.Click
        ShowNag()

        If msProjectFile <> "" AndAlso CloseProject() Then
            NewProject()
        ElseIf msProjectFile = "" Then
            NewProject()
        End If


    End Sub

    Private Sub mnuFileOpenProject_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuFileOpenProject.Click

        If msProjectFile <> "" AndAlso CloseProject() Then
            OpenProject()
        ElseIf msProjectFile = "" Then
            OpenProject()
        End If

    End Sub

    Private Sub mnuFileCloseProject_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuFileCloseProject.Click
        CloseProject()
    End Sub

    ''' <summary>
    ''' Enables or disables the top menus together with the interface. With AllowOpenProject set,
    ''' the loop starts at index 1, so toolbar button 0 keeps its current state while the rest
    ''' follow Show. Otherwise the whole toolbar is switched as one control.
    ''' </summary>
    Private Sub HideOrShowMenu(ByVal Show As Boolean, Optional ByVal AllowOpenProject As Boolean = False)
        mnuFile.Enabled = Show
        mnuBuild.Enabled = Show
        mnuHelp.Enabled = Show
        mnuProject.Enabled = Show
        mnuOptions.Enabled = Show

        If Show Then
            DisableButtons(-1, False)
            EnableInterface(Nothing)
        Else
            DisableButtons(1, False)
            DisableInterface(Nothing)
        End If

        If AllowOpenProject Then

            Dim iButton As Integer

            For iButton = 1 To tlbMain.Buttons.Count - 1

                tlbMain.Buttons(iButton).Enabled = Show

            Next

        Else

            tlbMain.Enabled = Show

        End If
    End Sub

    Private Sub mnuHelpContents_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuHelpContents.Click

        Help.ShowHelp(Me, msHelpLocation, "")
    End Sub

    Private Sub mnuHelpSearch_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Help.ShowHelp(Me, msHelpLocation)
    End Sub

    Private Sub mnuFileSaveCGPro_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuFileSaveCGPro.Click
        SaveProject()
    End Sub

    Private Sub mnuOptionsSetCurrent_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuOptionsSetCurrent.Click
        Try
            ' Saves the current options as the default set in Options.xml under the user
            ' application data path. mnuOptionsRestoreDefaults_Click reads back from the same
            ' file.
            moGenerateOptions.SaveXML(System.Windows.Forms.Application.UserAppDataPath & "\Options.xml")
            MsgBox("Your current options have been set as the default option set", MsgBoxStyle.Information)
        Catch ex As Exception
            ErrorWebService(ex)
        End Try


    End Sub

    Private Sub mnuOptionsRestoreDefaults_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuOptionsRestoreDefaults.Click
        Try
            ' The project name is kept across the reload, so restoring defaults changes only the
            ' generation options and not the project's identity. The property grid is refreshed so
            ' it shows the reloaded values.
            Dim sProjectName As String = moGenerateOptions.ProjectName
            moGenerateOptions.LoadFromXML(System.Windows.Forms.Application.UserAppDataPath & "\Options.xml")
            moGenerateOptions.ProjectName = sProjectName
            PropertyGrid1.Refresh()
        Catch ex As Exception
            ErrorWebService(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Takes the comma-separated KEY value from the last row visited across all menu tables and
    ''' uses its final element to build the support check. An expired check shows the splash with
    ''' zero days. Otherwise the splash shows the remaining days unless ActivationDate equals the
    ''' fixed marker string.
    ''' </summary>
    Private Sub ShowNag()
        Dim dr As DataRow
        Dim splash As New frmSplash
        Dim dt As DataTable

        Dim keys() As String
        For Each dt In moMenuDataSet.Tables
            For Each dr In dt.Rows
                keys = Split(dr.Item("KEY"), ",")
            Next
        Next

        Try

            Dim Security As New AddinsDLL.Support(keys(keys.Length - 1), "")

            If Security.Expired Then
                splash.DaysRemaining = "0"
                splash.ShowDialog()
            Else
                If Security.ActivationDate <> "01/01/1966" Then
                    splash.DaysRemaining = Security.DaysRemaining
                    splash.ShowDialog()
                End If
            End If

        Catch e As System.ArgumentException
            splash.DaysRemaining = "0"
            splash.ShowDialog()
        End Try
    End Sub


    ''' <summary>
    ''' Opens the properties dialog modally for the current project's directory and file.
    ''' </summary>
    Private Sub mnuProjectProjectProperties_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuProjectProjectProperties.Click
        Dim ofrm As New frmProperties(msProjectDirectory, msProjectFile)
        ofrm.ShowDialog()
    End Sub

    ''' <summary>
    ''' Resets a field's MinLength and MaxLength strings from its database type name. Integer, money
    ''' and bit types get fixed numeric bounds. Binary, character and image types are bounded by the
    ''' field's declared Length, for example varchar with Length "50" gives 0 to "50". Decimal,
    ''' float, real, numeric and uniqueidentifier get "0" for both bounds. The datetime types get
    ''' empty strings. Any unlisted type gets 0 to 2147483647. Matching is an exact, case-sensitive
    ''' string compare.
    ''' </summary>
    Private Sub SetFieldMinMaxValues(ByRef Column As ServersDLL.DataLayer.Field)
        Select Case Column.Type
            Case "tinyint"
                Column.MinLength = "0"
                Column.MaxLength = "255"
            Case "smallint"
                Column.MinLength = "-32768"
                Column.MaxLength = "32767"
            Case "int"
                Column.MinLength = "-2147483648"
                Column.MaxLength = "2147483647"
            Case "bigint"
                Column.MinLength = "-9223372036854775807"
                Column.MaxLength = "9223372036854775807"
            Case "decimal"
                Column.MinLength = "0"
                Column.MaxLength = "0"
            Case "float"
                Column.MinLength = "0"
                Column.MaxLength = "0"
            Case "smallmoney"
                Column.MinLength = "-214748.3648"
                Column.MaxLength = "214748.3647"
            Case "money"
                Column.MinLength = "-922337203685477.5808"
                Column.MaxLength = "922337203685477.5807"
            Case "real"
                Column.MinLength = "0"
                Column.MaxLength = "0"
            Case "numeric"
                Column.MinLength = "0"
                Column.MaxLength = "0"
            Case "binary"
                Column.MinLength = "0"
                Column.MaxLength = Column.Length
            Case "varbinary"
                Column.MinLength = "0"
                Column.MaxLength = Column.Length
            Case "bit"
                Column.MinLength = "0"
                Column.MaxLength = "1"
            Case "char"
                Column.MinLength = "0"
                Column.MaxLength = Column.Length
            Case "nchar"
                Column.MinLength = "0"
                Column.MaxLength = Column.Length
            Case "ntext"
                Column.MinLength = "0"
                Column.MaxLength = "1073741823"
            Case "nvarchar"
                Column.MinLength = "0"
                Column.MaxLength = Column.Length
            Case "varchar"
                Column.MinLength = "0"
                Column.MaxLength = Column.Length
            Case "text"
                Column.MinLength = "0"
                Column.MaxLength = "2147483647"
            Case "datetime"
                Column.MinLength = ""
                Column.MaxLength = ""
            Case "smalldatetime"
                Column.MinLength = ""
                Column.MaxLength = ""
            Case "uniqueidentifier"
                Column.MinLength = "0"
                Column.MaxLength = "0"
            Case "image"
                Column.MinLength = "0"
                Column.MaxLength = Column.Length
            Case Else
                Column.MinLength = "0"
                Column.MaxLength = "2147483647"
        End Select

    End Sub

    Private Sub mnuClearUserOptions_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuClearUserOptions.Click
        ClearSettings()
    End Sub

    Private Sub mnuClearUserSettings_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuClearUserSettings.Click
        ' Acts on the key of the first selected tree node. ClearSettings resets only a database
        ' whose ID equals that key, so selecting any other kind of node changes nothing except the
        ' grid refresh.
        If utTree.SelectedNodes.Count > 0 Then
            ClearSettings(utTree.SelectedNodes(0).Key)
        End If
    End Sub

    ''' <summary>
    ''' Restores defaults for every database when Key is empty, otherwise only for the matching
    ''' database. Each table and view field gets its range recomputed and its default null value
    ''' reset, and all four procedure-generation flags are turned back on.
    ''' </summary>
    Private Sub ClearSettings(Optional ByVal Key As String = "")

        For Each oServer As ServersDLL.DataLayer.Server In moServerCollection
            For Each oDatabase As ServersDLL.DataLayer.Database In oServer.DatabaseCollection
                If oDatabase.ID = Key OrElse Key = "" Then
                    For Each oTable As ServersDLL.DataLayer.Table In oDatabase.Tables()
                        For Each column As ServersDLL.DataLayer.Field In oTable.Fields()
                            SetFieldMinMaxValues(column)
                            column.DefaultNullValue = column.GetDefaultNullValue
                        Next
                        oTable.GenerateDeleteProcedure = True
                        oTable.GenerateInsertProcedure = True
                        oTable.GenerateSelectProcedure = True
                        oTable.GenerateUpdateProcedure = True
                    Next
                    For Each oView As ServersDLL.DataLayer.View In oDatabase.Views()
                        For Each column As ServersDLL.DataLayer.Field In oView.Fields
                            SetFieldMinMaxValues(column)
                            column.DefaultNullValue = column.GetDefaultNullValue
                        Next
                        oView.GenerateDeleteProcedure = True
                        oView.GenerateInsertProcedure = True
                        oView.GenerateSelectProcedure = True
                        oView.GenerateUpdateProcedure = True
                    Next
                End If
            Next
        Next
        PropertyGrid1.Refresh()
    End Sub

    ''' <summary>
    ''' Saves the tree, then opens each saved file in the .NET IDE. A Nothing result from SaveTree
    ''' ends quietly. An empty result, or a blank first entry, produces the "no work" message
    ''' instead. Errors here go to a plain message box, not to ErrorWebService.
    ''' </summary>
    Private Sub SaveAndOpenInDotNet()
        Dim files() As String
        Dim sFile As String
        Dim save As New SolutionBuilder.FileCreater(moWorkingServers, moGenerateOptions, msProjectDirectory)

        Try
            files = SaveTree()

            If files Is Nothing Then
                Exit Sub
            End If

            If files.Length <> 0 AndAlso files(0).Trim() <> "" Then

                For Each sFile In files
                    ' Blank entries further down the array are skipped, and paths are trimmed
                    ' before opening.
                    If files IsNot Nothing AndAlso sFile.Trim <> "" Then
                        save.OpenProjectInDotNetIDE(sFile.Trim())
                    End If
                Next

            Else
                MsgBox("You currently have no work that requires a save", MsgBoxStyle.Information)
            End If
        Catch Exc As Exception
            MsgBox(Exc.Message)
        End Try
    End Sub

    Private Sub ActivateProduct()
        Dim ofrm As frmActivation

        Try

            ' Creates and deletes a scratch file in the common application data folder to test
            ' write access before showing the activation dialog. Any exception in this method,
            ' including later ones, is reported as a privileges problem and locks the menus.
            Dim FileStream As System.IO.FileStream = System.IO.File.Create(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\default.tmp")
            FileStream.Close()

            System.IO.File.Delete(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\default.tmp")
            ofrm = New frmActivation

            ofrm.ShowDialog()

            ' Activation counts as successful only if Menu.xml now exists. In that case the
            ' current project is closed, the menu is reloaded and Timer1 restarts. Otherwise the
            ' project commands stay locked.
            If System.IO.File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\CGPro\Menu.xml") Then
                CloseProject()
                LoadMenuFromXML()
                Timer1.Start()
            Else
                DisableMenuForNoMenu()

                MsgBox("Unable to locate menu file, please try again")
            End If
        Catch exc As Exception
            MsgBox("Insufficient priveleges to activate product, please contact a system administrator")
            DisableMenuForNoMenu()
        End Try
    End Sub

    ''' <summary>
    ''' Disables every project, build and options command, the recent list and all toolbar buttons.
    ''' The mnuFile and mnuHelp headers and the Help items are untouched, so activation and help
    ''' stay reachable.
    ''' </summary>
    Private Sub DisableMenuForNoMenu()
        Dim but As ToolBarButton

        mnuBuild.Enabled = False
        mnuProject.Enabled = False
        mnuFileCloseProject.Enabled = False
        mnuFileNewProject.Enabled = False
        mnuFileOpenProject.Enabled = False
        mnuFileRecentProjects.Enabled = False
        mnuFileSaveCGPro.Enabled = False
        mnuFileSaveProject.Enabled = False
        mnuFileSaveProjectAndOpenInDotNet.Enabled = False
        mnuOptions.Enabled = False

        For Each but In tlbMain.Buttons
            but.Enabled = False
        Next
    End Sub

    Private Sub mnuHelpActivate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuHelpActivate.Click
        ActivateProduct()
    End Sub

    Private Sub mnuHelpAbout_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuHelpAbout.Click
        Dim frm As New frmAbout
        frm.ShowDialog()
    End Sub

    ''' <summary>
    ''' Callback signatures for reporting errors, messages, progress, completion and showing a
    ''' window. None is invoked in this file.
    ''' </summary>
    Public Delegate Sub ReportError(ByVal ex As Exception)
    Public Delegate Sub ReportMessage(ByVal pMessage As String)
    Public Delegate Sub ReportProgress(ByVal pCurrent As Integer)
    Public Delegate Sub Finished()
    Public Delegate Sub ShowWindow(ByVal pForm As Form)

End Class
