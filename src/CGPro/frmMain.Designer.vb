Imports Infragistics.Win.UltraWinTree
Imports Infragistics.Win.UltraWinDock
Imports Infragistics.Win.UltraWinProgressBar

Partial Public Class frmMain

    ''' <summary>
    ''' The schema tree docks left and the property grid right; the rest of the window is the MDI
    ''' area where the script windows open. The Build menu is filled from the licence at start.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Me.mnuMain = New System.Windows.Forms.MainMenu(Me.components)
        Me.mnuFile = New MenuItem("&File")
        Me.mnuFileNewProject = New MenuItem("&New project")
        Me.mnuFileOpenProject = New MenuItem("&Open project")
        Me.mnuFileCloseProject = New MenuItem("&Close project")
        Me.mnuFileSaveCGPro = New MenuItem("&Save project")
        Me.mnuFileSaveProject = New MenuItem("Save &generated solution")
        Me.mnuFileSaveProjectAndOpenInDotNet = New MenuItem("Save and open in &IDE")
        Me.mnuFileRecentProjects = New MenuItem("&Recent projects")
        Me.mnuFileExit = New MenuItem("E&xit")
        Me.mnuProject = New MenuItem("&Project")
        Me.mnuProjectAddDatabase = New MenuItem("&Add database")
        Me.mnuProjectProjectProperties = New MenuItem("&Properties")
        Me.mnuBuild = New MenuItem("&Build")
        Me.mnuOptions = New MenuItem("&Options")
        Me.mnuOptionsSetCurrent = New MenuItem("&Set current as default")
        Me.mnuOptionsRestoreDefaults = New MenuItem("&Restore defaults")
        Me.mnuClearUserOptions = New MenuItem("&Clear user options")
        Me.mnuHelp = New MenuItem("&Help")
        Me.mnuHelpContents = New MenuItem("&Contents")
        Me.mnuHelpIndex = New MenuItem("&Index")
        Me.mnuHelpSearch = New MenuItem("&Search")
        Me.mnuHelpActivate = New MenuItem("&Activate")
        Me.mnuHelpAbout = New MenuItem("A&bout")
        Me.ContextMenu2 = New System.Windows.Forms.ContextMenu
        Me.mnuContextAddDatabase = New MenuItem("Add database")
        Me.mnuRefresh_All2 = New MenuItem("Refresh all")
        Me.MenuItem5 = New MenuItem("Select all")
        Me.MenuItem10 = New MenuItem("Deselect all")
        Me.ContextMenu3 = New System.Windows.Forms.ContextMenu
        Me.mnuRefresh_Database = New MenuItem("Refresh database")
        Me.mnuRemove_Database = New MenuItem("Remove database")
        Me.mnuClearUserSettings = New MenuItem("Clear user settings")
        Me.MenuItem2 = New MenuItem("Select all")
        Me.MenuItem8 = New MenuItem("Deselect all")
        Me.imlMain = New ImageList(Me.components)
        Me.tlbMain = New System.Windows.Forms.ToolBar
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.StatusBar1 = New StatusBar
        Me.lblMessage = New System.Windows.Forms.Label
        Me.pgbProgress = New UltraProgressBar
        Me.UltraDockManager1 = New UltraDockManager
        Me.WindowDockingArea1 = New WindowDockingArea
        Me.DockableWindow1 = New DockableWindow
        Me.utTree = New UltraTree
        Me.WindowDockingArea2 = New WindowDockingArea
        Me.DockableWindow2 = New DockableWindow
        Me.PropertyGrid1 = New PropertyGrid
        Me._frmMainUnpinnedTabAreaLeft = New UnpinnedTabArea
        Me._frmMainUnpinnedTabAreaRight = New UnpinnedTabArea
        Me._frmMainUnpinnedTabAreaTop = New UnpinnedTabArea
        Me._frmMainUnpinnedTabAreaBottom = New UnpinnedTabArea
        Me._frmMainAutoHideControl = New AutoHideControl
        Me.SuspendLayout()

        Me.mnuFile.MenuItems.AddRange(New MenuItem() {Me.mnuFileNewProject, Me.mnuFileOpenProject, Me.mnuFileCloseProject, New MenuItem("-"), Me.mnuFileSaveCGPro, Me.mnuFileSaveProject, Me.mnuFileSaveProjectAndOpenInDotNet, New MenuItem("-"), Me.mnuFileRecentProjects, New MenuItem("-"), Me.mnuFileExit})
        Me.mnuProject.MenuItems.AddRange(New MenuItem() {Me.mnuProjectAddDatabase, Me.mnuProjectProjectProperties})
        Me.mnuOptions.MenuItems.AddRange(New MenuItem() {Me.mnuOptionsSetCurrent, Me.mnuOptionsRestoreDefaults, Me.mnuClearUserOptions})
        Me.mnuHelp.MenuItems.AddRange(New MenuItem() {Me.mnuHelpContents, Me.mnuHelpIndex, Me.mnuHelpSearch, New MenuItem("-"), Me.mnuHelpActivate, Me.mnuHelpAbout})
        Me.mnuMain.MenuItems.AddRange(New MenuItem() {Me.mnuFile, Me.mnuProject, Me.mnuBuild, Me.mnuOptions, Me.mnuHelp})
        Me.ContextMenu2.MenuItems.AddRange(New MenuItem() {Me.mnuContextAddDatabase, Me.mnuRefresh_All2, New MenuItem("-"), Me.MenuItem5, Me.MenuItem10})
        Me.ContextMenu3.MenuItems.AddRange(New MenuItem() {Me.mnuRefresh_Database, Me.mnuRemove_Database, Me.mnuClearUserSettings, New MenuItem("-"), Me.MenuItem2, Me.MenuItem8})
        AddHandler Me.mnuHelpSearch.Click, AddressOf Me.mnuHelpSearch_Click
        AddHandler Me.MenuItem5.Click, AddressOf Me.mnuSelectAll_Click
        AddHandler Me.MenuItem2.Click, AddressOf Me.mnuSelectAll_Click
        AddHandler Me.MenuItem10.Click, AddressOf Me.mnuDeselectAll_Click
        AddHandler Me.MenuItem8.Click, AddressOf Me.mnuDeselectAll_Click

        Me.tlbMain.Appearance = ToolBarAppearance.Flat
        Me.tlbMain.ImageList = Me.imlMain
        Me.tlbMain.ShowToolTips = True
        Me.Timer1.Interval = 100

        Me.utTree.Dock = DockStyle.Fill
        Me.DockableWindow1.Controls.Add(Me.utTree)
        Me.DockableWindow1.Dock = DockStyle.Fill
        Me.WindowDockingArea1.Controls.Add(Me.DockableWindow1)
        Me.WindowDockingArea1.Dock = DockStyle.Left
        Me.WindowDockingArea1.Width = 260
        Me.PropertyGrid1.Dock = DockStyle.Fill
        Me.DockableWindow2.Controls.Add(Me.PropertyGrid1)
        Me.DockableWindow2.Dock = DockStyle.Fill
        Me.WindowDockingArea2.Controls.Add(Me.DockableWindow2)
        Me.WindowDockingArea2.Dock = DockStyle.Right
        Me.WindowDockingArea2.Width = 280
        Me._frmMainUnpinnedTabAreaLeft.Dock = DockStyle.Left
        Me._frmMainUnpinnedTabAreaLeft.Width = 0
        Me._frmMainUnpinnedTabAreaRight.Dock = DockStyle.Right
        Me._frmMainUnpinnedTabAreaRight.Width = 0
        Me._frmMainUnpinnedTabAreaTop.Dock = DockStyle.Top
        Me._frmMainUnpinnedTabAreaTop.Height = 0
        Me._frmMainUnpinnedTabAreaBottom.Dock = DockStyle.Bottom
        Me._frmMainUnpinnedTabAreaBottom.Height = 0
        Me._frmMainAutoHideControl.Visible = False

        ' The message and the progress bar lie over the status bar (frmMain_Load brings them to the
        ' front).
        Me.StatusBar1.Height = 22
        Me.lblMessage.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        Me.lblMessage.SetBounds(4, 576, 500, 18)
        Me.pgbProgress.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        Me.pgbProgress.SetBounds(780, 576, 200, 18)
        Me.pgbProgress.Visible = False

        Me.ClientSize = New System.Drawing.Size(984, 598)
        Me.Controls.AddRange(New Control() {Me.WindowDockingArea2, Me.WindowDockingArea1, Me._frmMainUnpinnedTabAreaLeft, Me._frmMainUnpinnedTabAreaRight, Me._frmMainUnpinnedTabAreaTop, Me._frmMainUnpinnedTabAreaBottom, Me._frmMainAutoHideControl, Me.tlbMain, Me.lblMessage, Me.pgbProgress, Me.StatusBar1})
        Me.IsMdiContainer = True
        Me.Menu = Me.mnuMain
        Me.Name = "frmMain"
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.Text = "CG Pro"
        Me.ResumeLayout(False)
        Me.PerformLayout()
    End Sub

End Class
