Imports System.IO
Imports System.Reflection
Imports System.Threading
Imports System.Windows.Forms
Imports CGPro
Imports Infragistics.Win.UltraWinTree
Imports ServersDLL.DataLayer
Imports Xunit
Imports Timer = System.Windows.Forms.Timer

''' <summary>
''' Drives the real frmMain as its menus do, behind the licence check: the window is made but not
''' loaded (loading starts the activation), and its handlers and private methods are called. Each
''' test has its own folder for the project, the user's options (XDG_CONFIG_HOME) and the recent
''' projects list (XDG_DATA_HOME). A dialog the code opens is answered by OnNextDialog; one left
''' open is closed after 20 s and fails the test.
''' </summary>
Public MustInherit Class MainWindowTestBase
    Implements IDisposable

    ''' <summary>
    ''' Each instance gets its own GUID-named temp folder ending in a slash, so paths are built by
    ''' concatenation, e.g. msRoot &amp; "Shop.xml". xUnit makes a new instance for each test, so no
    ''' two tests share files.
    ''' </summary>
    Protected ReadOnly msRoot As String = Path.Combine(Path.GetTempPath(), "cgpro-main-" & Guid.NewGuid.ToString("N")) & "/"
    ''' <summary>
    ''' The program's default projects folder under the user's documents, recorded so that Dispose
    ''' can remove it when the test created it.
    ''' </summary>
    Private ReadOnly msProjects As String = Environment.GetFolderPath(Environment.SpecialFolder.Personal) & "/CG Pro Projects"
    ''' <summary>
    ''' Read when the instance is built, before any window exists, so it shows whether the folder
    ''' was there before the test.
    ''' </summary>
    Private ReadOnly mbHadProjects As Boolean = Directory.Exists(msProjects)
    ''' <summary>
    ''' The caller's XDG values are saved before the constructor replaces them and are put back in
    ''' Dispose, so later tests in the process see the original folders.
    ''' </summary>
    Private ReadOnly maOldXDG As String() = {Environment.GetEnvironmentVariable("XDG_CONFIG_HOME"), Environment.GetEnvironmentVariable("XDG_DATA_HOME")}
    ''' <summary>
    ''' Titles of the modal windows the watchdog had to close. Dispose asserts this is empty, so a
    ''' dialog that nothing answered fails the test.
    ''' </summary>
    Private ReadOnly maStrayDialogs As New List(Of String)
    ''' <summary>
    ''' A Windows Forms timer ticks on the UI thread whenever a message loop is pumping, including a
    ''' modal dialog's own loop, so it can still close a dialog that never returns.
    ''' </summary>
    Private ReadOnly moWatchdog As New Timer With {.Interval = 20000}
    Protected moMain As frmMain

    Public Sub New()
        ' Only the data folder is created here; the recent projects list, RecentProjects.xml, is
        ' later expected inside it.
        Directory.CreateDirectory(msRoot & "data")
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", msRoot & "config")
        Environment.SetEnvironmentVariable("XDG_DATA_HOME", msRoot & "data")
        ' Every 20 s each modal form still open is recorded and closed. ToList takes a snapshot
        ' first, because closing a form changes OpenForms while the loop runs.
        AddHandler moWatchdog.Tick, Sub()
                                        For Each oForm As Form In Application.OpenForms.Cast(Of Form).Where(Function(f) f.Modal).ToList
                                            maStrayDialogs.Add(oForm.Text)
                                            oForm.Close()
                                        Next
                                    End Sub
        moWatchdog.Start()
        ' Called after the XDG variables are set, so the startup work reads and writes this test's
        ' folders.
        NewMain()
    End Sub

    ''' <summary>
    ''' As the program's start: the user's default options, then the window, whose tree raises its
    ''' events once the window exists.
    ''' </summary>
    Protected Sub NewMain()
        ' The startup work runs before frmMain is built, so the new window finds the user's
        ' defaults.
        Call New AddinsDLL.StartupOperations().ProcessStartup()
        moMain = New frmMain
        ' Reading Handle creates the window's handle without showing or loading the form; the
        ' summary notes that the tree needs this before it raises its events.
        Dim oHandle As IntPtr = moMain.Handle
        ' Set after construction so that nothing the constructor assigns replaces it. Project and
        ' options files are then resolved inside msRoot.
        SetField("msProjectDirectory", msRoot)
    End Sub

    ''' <summary>
    ''' The timer and the window go first, so no tick or handler runs against folders that are about
    ''' to be deleted; the environment is then restored and the files removed.
    ''' </summary>
    Public Overridable Sub Dispose() Implements IDisposable.Dispose
        moWatchdog.Dispose()
        moMain.Dispose()
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", maOldXDG(0))
        Environment.SetEnvironmentVariable("XDG_DATA_HOME", maOldXDG(1))
        Directory.Delete(msRoot, True)
        ' Not recursive: only a projects folder that the test created and left empty is removed;
        ' Delete throws if the folder still has contents.
        If Not mbHadProjects AndAlso Directory.Exists(msProjects) Then Directory.Delete(msProjects)
        ' Asserted last, so a stray dialog fails the test only after all cleanup has run.
        Assert.Empty(maStrayDialogs)
    End Sub

    ''' <summary>
    ''' Looks for a property of any visibility first, then a non-public field, so both designer
    ''' controls and private fields can be read by name. A name that matches neither makes GetField
    ''' return Nothing, and the call on it throws.
    ''' </summary>
    Protected Function Member(ByVal sName As String) As Object
        Dim oProperty As PropertyInfo = GetType(frmMain).GetProperty(sName, BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance)
        If oProperty IsNot Nothing Then Return oProperty.GetValue(moMain)
        Return GetType(frmMain).GetField(sName, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(moMain)
    End Function

    Protected Sub SetField(ByVal sName As String, ByVal oValue As Object)
        ' Only non-public instance fields are written; an unknown name throws in the same way as
        ' in Member.
        GetType(frmMain).GetField(sName, BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(moMain, oValue)
    End Sub

    Protected Function Run(ByVal sMethod As String, ByVal ParamArray aArgs As Object()) As Object
        ' Invokes a non-public instance method by name. aArgs must match its parameters, and an
        ' exception thrown inside comes back wrapped in a TargetInvocationException.
        Return GetType(frmMain).GetMethod(sMethod, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(moMain, aArgs)
    End Function

    Protected Sub Click(ByVal sMenu As String)
        ' PerformClick runs the handler synchronously, so any dialog the handler opens must be
        ' armed beforehand with OnNextDialog.
        MenuItem(sMenu).PerformClick()
    End Sub

    Protected Function MenuItem(ByVal sMenu As String) As MenuItem
        Return CType(Member(sMenu), MenuItem)
    End Function

    Protected ReadOnly Property Tree() As UltraTree
        Get
            Return CType(Member("utTree"), UltraTree)
        End Get
    End Property

    Protected ReadOnly Property Options() As GeneratorOptions.GeneratorOptions
        Get
            ' The window's live options object; tests change it directly to give the project
            ' unsaved changes.
            Return CType(Member("moGenerateOptions"), GeneratorOptions.GeneratorOptions)
        End Get
    End Property

    ''' <summary>
    ''' The node reached from the project's root through the children with these texts.
    ''' </summary>
    Protected Function Node(ByVal ParamArray aPath As String()) As UltraTreeNode
        ' The walk starts at the first root node, the project node.
        Dim oNode As UltraTreeNode = Tree.Nodes(0)
        For Each sText As String In aPath
            ' At each step the first child whose text matches exactly is taken. For example,
            ' Node("localhost", "Shop", "Tables") walks root → localhost → Shop → Tables. If no
            ' child matches, First throws, so a wrong path fails at once.
            oNode = Texts(oNode).Select(Function(t, i) If(t = sText, oNode.Nodes(i), Nothing)).First(Function(n) n IsNot Nothing)
        Next
        Return oNode
    End Function

    ''' <summary>
    ''' Texts come in display order; a node without children gives an empty array.
    ''' </summary>
    Protected Shared Function Texts(ByVal oNode As UltraTreeNode) As String()
        Dim aTexts As New List(Of String)
        For i As Integer = 0 To oNode.Nodes.Count - 1
            aTexts.Add(oNode.Nodes(i).Text)
        Next
        Return aTexts.ToArray
    End Function

    ''' <summary>
    ''' Answers the next modal window: oFill acts on it, then the button that reads sButton is pressed.
    ''' </summary>
    Protected Shared Sub OnNextDialog(ByVal sButton As String, Optional ByVal oFill As Action(Of Form) = Nothing)
        ' The timer polls every 50 ms because the dialog appears later, inside the code under
        ' test, and it is that dialog's modal loop that keeps this timer ticking.
        Dim oTimer As New Timer With {.Interval = 50}
        AddHandler oTimer.Tick, Sub()
                                    ' Ticks that find no visible modal form do nothing, so the
                                    ' timer waits until one appears.
                                    Dim oForm As Form = Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(f) f.Modal AndAlso f.Visible)
                                    If oForm Is Nothing Then Return
                                    ' Disposed before acting, so the dialog is answered once, even
                                    ' if pressing the button opens another modal form.
                                    oTimer.Dispose()
                                    If oFill IsNot Nothing Then oFill(oForm)
                                    ' Ampersands are removed so that a button labelled with a
                                    ' mnemonic, such as "&Save", matches "Save". If no button
                                    ' matches, First throws inside the tick.
                                    Controls(Of Button)(oForm).First(Function(b) b.Text.Replace("&", "") = sButton).PerformClick()
                                End Sub
        oTimer.Start()
    End Sub

    Protected Shared Function Controls(Of T As Control)(ByVal oParent As Control) As IEnumerable(Of T)
        ' Flattens every descendant depth-first, each parent before its children, then filters by
        ' type. The recursion asks for Control, so containers of any type are searched whatever T
        ' is.
        Return oParent.Controls.Cast(Of Control).SelectMany(Function(c) {c}.Concat(Controls(Of Control)(c))).OfType(Of T)()
    End Function

    ''' <summary>
    ''' Types the path into a file dialog's file name box.
    ''' </summary>
    Protected Shared Sub FileName(ByVal oDialog As Form, ByVal sPath As String)
        ' The file dialog's name box is taken to be the first editable (DropDown-style) ComboBox.
        Controls(Of ComboBox)(oDialog).First(Function(c) c.DropDownStyle = ComboBoxStyle.DropDown).Text = sPath
    End Sub

    ''' <summary>
    ''' Writes the sample model as a project with its own options, and loads it as Open does after
    ''' its dialog.
    ''' </summary>
    Protected Sub LoadSample(Optional ByVal oServers As ServerCollection = Nothing)
        ' The sample model is used by default; tests pass a changed collection to set up several
        ' servers.
        If oServers Is Nothing Then oServers = SampleData.Servers()
        ' The model goes to Shop.xml and the options to Options.xml, both in the project folder.
        oServers.SaveLoadedServers(msRoot & "Shop.xml")
        Dim oOptions As New GeneratorOptions.GeneratorOptions
        ' C# differs from the default VB.NET checked in
        ' NewProject_MakesAnEmptyProjectWithTheDefaultOptions, so tests can tell options that were
        ' read from defaults.
        oOptions.Language = "C#"
        oOptions.SaveXML(msRoot & "Options.xml")
        ' Only the file name is set; the folder is msProjectDirectory, which NewMain set to
        ' msRoot.
        SetField("msProjectFile", "Shop.xml")
        ' A False result from LoadProject fails the test here, before any of the test's own steps
        ' run.
        Assert.True(CBool(Run("LoadProject")))
    End Sub

End Class

Public Class MainWindowTests
    Inherits MainWindowTestBase

    <Fact>
    Public Sub NewProject_MakesAnEmptyProjectWithTheDefaultOptions()
        ' The Save answer is armed before NewProject, whose file dialog then receives the full
        ' path.
        OnNextDialog("Save", Sub(f) FileName(f, msRoot & "Sales.xml"))
        Assert.True(CBool(Run("NewProject")))
        Assert.True(File.Exists(msRoot & "Sales.xml"))
        ' The new project's Options.xml holds the default language, unlike the C# that LoadSample
        ' writes.
        Assert.Equal("VB.NET", New GeneratorOptions.GeneratorOptions(msRoot & "Options.xml").Language)
        Assert.Equal("Project", Tree.Nodes(0).Text)
        Assert.Equal(0, Tree.Nodes(0).Nodes.Count)
        ' The project name is the file name without its extension: Sales.xml gives "Sales".
        Assert.Equal("Sales", Options.ProjectName)
        Assert.True(MenuItem("mnuProject").Enabled)
    End Sub

    <Fact>
    Public Sub OpenProject_ShowsItsDatabasesAndReadsItsOptions()
        LoadSample()
        ' The tree is emptied before Open. No dialog is armed, so a save question here would be
        ' closed by the watchdog and fail the test.
        Run("CloseProject")
        OnNextDialog("Open", Sub(f) FileName(f, msRoot & "Shop.xml"))
        Click("mnuFileOpenProject")
        ' The database node lists its four categories in this order.
        Assert.Equal({"Tables", "Views", "Stored Procedures", "User Defined Functions"}, Texts(Node("localhost", "Shop")))
        Assert.Equal({"Customer", "Orders"}, Texts(Node("localhost", "Shop", "Tables")))
        Assert.Equal({"CustomerOrders"}, Texts(Node("localhost", "Shop", "Views")))
        Assert.Equal({"GetCustomerOrders"}, Texts(Node("localhost", "Shop", "Stored Procedures")))
        Assert.Equal({"CustomerTotal"}, Texts(Node("localhost", "Shop", "User Defined Functions")))
        ' C# shows that the Options.xml beside Shop.xml was read, not the defaults.
        Assert.Equal("C#", Options.Language)
        Assert.Equal("Shop", Options.ProjectName)
    End Sub

    <Fact>
    Public Sub OpenProject_RefusesAProjectFileNamedOptions()
        LoadSample()
        Run("CloseProject")
        ' The chosen project file has the same name as the options file.
        OnNextDialog("Open", Sub(f) FileName(f, msRoot & "Options.xml"))
        ' The refused file leaves nothing loaded: the tree is empty and there is no server
        ' collection.
        Assert.False(CBool(Run("OpenProject")))
        Assert.Equal(0, Tree.Nodes(0).Nodes.Count)
        Assert.Null(Member("moServerCollection"))
    End Sub

    <Fact>
    Public Sub RecentProjects_ListsAClosedProjectAndReopensIt()
        LoadSample()
        ' Closing records the project in RecentProjects.xml under XDG_DATA_HOME, which points to
        ' msRoot & "data".
        Assert.True(CBool(Run("CloseProject")))
        Assert.True(File.Exists(msRoot & "data/RecentProjects.xml"))
        Dim oRecent As MenuItem = MenuItem("mnuFileRecentProjects").MenuItems(0)
        ' Entries are numbered from 1 and show only the file name.
        Assert.Equal("1. Shop.xml", oRecent.Text)
        oRecent.PerformClick()
        Assert.Equal("Shop.xml", Member("msProjectFile"))
        Assert.Equal({"Customer", "Orders"}, Texts(Node("localhost", "Shop", "Tables")))
    End Sub

    <Fact>
    Public Sub CloseProject_AsksToSaveAChangedProject()
        LoadSample()
        ' Changing an option gives the project unsaved changes, so closing asks whether to save.
        Options.Language = "VB.NET"
        ' "Yes" saves before closing, so Options.xml then holds VB.NET instead of C#.
        OnNextDialog("Yes")
        Click("mnuFileCloseProject")
        Assert.Equal("VB.NET", New GeneratorOptions.GeneratorOptions(msRoot & "Options.xml").Language)
        Assert.Equal(0, Tree.Nodes(0).Nodes.Count)
        Assert.Equal("", Member("msProjectFile"))
        Assert.False(MenuItem("mnuFileCloseProject").Enabled)
    End Sub

    <Fact>
    Public Sub CloseProject_CancelKeepsTheProjectOpen()
        LoadSample()
        Options.Language = "VB.NET"
        ' Cancel stops the close: CloseProject returns False and nothing is saved, so Options.xml
        ' keeps C#.
        OnNextDialog("Cancel")
        Assert.False(CBool(Run("CloseProject")))
        Assert.Equal("Shop.xml", Member("msProjectFile"))
        Assert.Equal("C#", New GeneratorOptions.GeneratorOptions(msRoot & "Options.xml").Language)
    End Sub

    <Fact>
    Public Sub RemoveDatabase_AndSaveProject_WriteTheProjectWithoutIt()
        LoadSample()
        ' The remove command acts on the selected node.
        Node("localhost", "Shop").Selected = True
        Click("mnuRemove_Database")
        ' Only the database is removed; the server node stays, with no children.
        Assert.Empty(Texts(Node("localhost")))
        Options.Language = "VB.NET"
        Click("mnuFileSaveCGPro")
        ' The saved file is read back with the sample's token file to show that the server was
        ' written without its database.
        Dim oSaved As New ServerCollection(LoadServerType.XML, msRoot & "Shop.xml", SampleData.TokenFile)
        Assert.Equal(0, oSaved(0).DatabaseCollection.Count)
        Assert.Equal("VB.NET", New GeneratorOptions.GeneratorOptions(msRoot & "Options.xml").Language)
    End Sub

    <Fact>
    Public Sub CheckedNodes_MakeTheWorkingSet()
        ' A second server holds the same database; its view goes to its own server.
        Dim oServers As ServerCollection = SampleData.Servers()
        ' The sample's first server is added a second time and renamed, giving two servers with
        ' identical databases.
        oServers.Add(SampleData.Servers()(0))
        oServers(1).Name = "backup"
        LoadSample(oServers)
        ' Checking a category also checks its children, as the assert on Orders shows.
        Node("localhost", "Shop", "Tables").CheckedState = CheckState.Checked
        Node("localhost", "Shop", "Views", "CustomerOrders").CheckedState = CheckState.Checked
        Node("backup", "Shop", "Views", "CustomerOrders").CheckedState = CheckState.Checked
        Assert.Equal(CheckState.Checked, Node("localhost", "Shop", "Tables", "Orders").CheckedState)
        ' Builds moWorkingServers from the checked nodes.
        Run("GenerateForSelectedServers")
        Dim oWorking As ServerCollection = CType(Member("moWorkingServers"), ServerCollection)
        Dim oDatabase As Database = oWorking(0).DatabaseCollection(0)
        Assert.Equal("Shop", oDatabase.Name)
        Assert.Equal({"Customer", "Orders"}, oDatabase.Tables.Cast(Of Table).Select(Function(t) t.Name))
        Assert.Equal({"CustomerOrders"}, oDatabase.Views.Cast(Of ServersDLL.DataLayer.View).Select(Function(v) v.Name))
        Assert.Equal(0, oDatabase.StoredFunctions.Count)
        ' Each server keeps only what was checked under it: both tables through their category,
        ' the one view, no functions and a single database.
        Assert.Equal(1, oWorking(0).DatabaseCollection.Count)
        ' The view checked under backup stays under its own server in the working set.
        Assert.Equal("backup", oWorking(1).Name)
        Assert.Equal({"CustomerOrders"}, oWorking(1).DatabaseCollection(0).Views.Cast(Of ServersDLL.DataLayer.View).Select(Function(v) v.Name))
    End Sub

    <Fact>
    Public Sub SelectAllAndDeselectAll_ActOnTheSelectedNode()
        LoadSample()
        Dim oDatabase As UltraTreeNode = Node("localhost", "Shop")
        ' Expanding the server makes the database node visible, so that its Bounds give a point
        ' the tree can hit.
        Node("localhost").Expanded = True
        ' A right click 4 pixels inside the node's bounds, passed to the tree's MouseDown handler,
        ' selects that node and provides the context menu used below.
        Run("utTree_MouseDown", Tree, New MouseEventArgs(MouseButtons.Right, 1, oDatabase.Bounds.X + 4, oDatabase.Bounds.Y + 4, 0))
        Assert.True(oDatabase.Selected)
        ' Select all checks everything below the selected node, down to each view and function.
        Tree.ContextMenu.MenuItems.Cast(Of MenuItem).Single(Function(m) m.Text = "Select all").PerformClick()
        Assert.Equal(CheckState.Checked, Node("localhost", "Shop", "Views", "CustomerOrders").CheckedState)
        Assert.Equal(CheckState.Checked, Node("localhost", "Shop", "User Defined Functions", "CustomerTotal").CheckedState)
        ' With one table selected, Deselect all unchecks that table; the asserts show its category
        ' and database reading Unchecked while the sibling Orders stays checked.
        Node("localhost", "Shop", "Tables", "Customer").Selected = True
        Tree.ContextMenu.MenuItems.Cast(Of MenuItem).Single(Function(m) m.Text = "Deselect all").PerformClick()
        Assert.Equal(CheckState.Unchecked, Node("localhost", "Shop", "Tables").CheckedState)
        Assert.Equal(CheckState.Unchecked, oDatabase.CheckedState)
        Assert.Equal(CheckState.Checked, Node("localhost", "Shop", "Tables", "Orders").CheckedState)
    End Sub

    <Fact>
    Public Sub SelectingANode_ShowsItsScriptAndProperties()
        LoadSample()
        Dim oTable As UltraTreeNode = Node("localhost", "Shop", "Tables", "Customer")
        oTable.Selected = True
        ' Selecting the node opens exactly one ScriptWindow among the MDI children.
        Dim oWindow As ScriptWindow = moMain.MdiChildren.OfType(Of ScriptWindow).Single
        Dim oScript As RichTextBox = Controls(Of RichTextBox)(oWindow).Single
        Assert.Equal("Customer", oWindow.ScriptName)
        Assert.StartsWith("CREATE TABLE Customer (", oScript.Text)
        ' The first six characters, "CREATE", are coloured blue by the highlighter.
        oScript.Select(0, 6)
        Assert.Equal(Drawing.Color.Blue.ToArgb, oScript.SelectionColor.ToArgb)
        Dim oGrid As PropertyGrid = CType(Member("PropertyGrid1"), PropertyGrid)
        ' The property grid shows the node's Tag, which is the table object itself.
        Assert.Same(oTable.Tag, oGrid.SelectedObject)
        ' Selecting the project root puts the options in the grid and clears the script.
        Tree.Nodes(0).Selected = True
        Assert.Same(Options, oGrid.SelectedObject)
        Assert.Equal("", oScript.Text)
    End Sub

    <Fact>
    Public Sub Options_SetCurrentAsDefaultAndRestoreDefaults()
        LoadSample()
        Options.Namespaces.DataLayerNameSpace = "ShopData"
        ' OK answers the dialog that Set Current opens.
        OnNextDialog("OK")
        Click("mnuOptionsSetCurrent")
        Options.Namespaces.DataLayerNameSpace = "Other"
        Options.ProjectName = "Sales"
        ' Restore defaults brings back the namespace saved as the default but leaves the project
        ' name, Sales, as it was set.
        Click("mnuOptionsRestoreDefaults")
        Assert.Equal("ShopData", Options.Namespaces.DataLayerNameSpace)
        Assert.Equal("Sales", Options.ProjectName)
    End Sub

    <Fact>
    Public Sub ClearUserSettings_ResetsOneDatabase_ClearUserOptions_All()
        Dim oServers As ServerCollection = SampleData.Servers()
        ' The first server is added again without a rename, so both servers are named localhost
        ' and Node("localhost") reaches only the first.
        oServers.Add(SampleData.Servers()(0))
        LoadSample(oServers)
        ' The first table of each server; the second is reached by index because the servers share
        ' a name.
        Dim aTables As Table() = {CType(Node("localhost").Nodes(0).Nodes(0).Nodes(0).Tag, Table), CType(Tree.Nodes(0).Nodes(1).Nodes(0).Nodes(0).Nodes(0).Tag, Table)}
        For Each oTable As Table In aTables
            oTable.GenerateDeleteProcedure = False
            ' MaxLength is a string; the sample's value for Name is "50", as the assert below
            ' shows.
            oTable.Fields.FindByName("Name").MaxLength = "5"
        Next
        ' With the first server's database selected, Clear User Settings acts on that database
        ' only.
        Node("localhost").Nodes(0).Selected = True
        Click("mnuClearUserSettings")
        ' Only the first table is reset to True and "50"; the second keeps False and "5".
        Assert.Equal({True, False}, aTables.Select(Function(t) t.GenerateDeleteProcedure))
        Assert.Equal({"50", "5"}, aTables.Select(Function(t) t.Fields.FindByName("Name").MaxLength))
        ' Clear User Options resets the tables of both databases.
        Click("mnuClearUserOptions")
        Assert.Equal({True, True}, aTables.Select(Function(t) t.GenerateDeleteProcedure))
    End Sub

    <Fact>
    Public Sub ProjectProperties_ShowTheProjectsFile()
        LoadSample()
        Dim aShown As String() = Nothing
        ' Reads the second column of each row of the properties list before OK closes the dialog.
        OnNextDialog("OK", Sub(f) aShown = Controls(Of ListView)(f).Single.Items.Cast(Of ListViewItem).Select(Function(i) i.SubItems(1).Text).ToArray)
        Click("mnuProjectProjectProperties")
        ' The first three rows hold the project name, its folder (msRoot) and its file.
        Assert.Equal({"Shop", msRoot, "Shop.xml"}, aShown.Take(3))
    End Sub

    <Fact>
    Public Sub AddDatabase_WithoutAServerNameKeepsTheDialogOpen()
        LoadSample()
        Dim bOpen As Boolean
        OnNextDialog("Cancel", Sub(f)
                                   Controls(Of TextBox)(f).Single(Function(t) t.Name = "txtDatabase").Text = "Shop"
                                   ' OK is pressed with a database name but an empty server name.
                                   Controls(Of Button)(f).Single(Function(b) b.Text = "OK").PerformClick()
                                   ' The dialog is still visible after OK; Cancel, pressed next by
                                   ' OnNextDialog, closes it.
                                   bOpen = f.Visible
                               End Sub)
        Click("mnuProjectAddDatabase")
        Assert.True(bOpen)
        ' Nothing is added to the server.
        Assert.Equal({"Shop"}, Texts(Node("localhost")))
    End Sub

    ''' <summary>
    ''' Exit closes the project first, then every window; on its own thread, so that the end of the
    ''' message loop it asks for stays there.
    ''' </summary>
    <Fact>
    Public Sub Exit_ClosesTheProjectAndTheWindows()
        Dim oError As Exception = Nothing
        ' The window is rebuilt on this thread, because a control belongs to the thread that
        ' created its handle.
        Dim oThread As New Thread(Sub()
                                      Try
                                          moMain.Dispose()
                                          NewMain()
                                          LoadSample()
                                          Dim oOther As New Form
                                          ' A second form shows that Exit closes every window, not
                                          ' just the main one.
                                          oOther.Show()
                                          Click("mnuFileExit")
                                          Assert.Equal("", Member("msProjectFile"))
                                          Assert.True(oOther.IsDisposed)
                                          moMain.Dispose()
                                      Catch ex As Exception
                                          oError = ex
                                      End Try
                                  End Sub)
        ' Windows Forms needs a single-threaded apartment, and it must be set before Start.
        oThread.SetApartmentState(ApartmentState.STA)
        oThread.Start()
        oThread.Join()
        ' A failed assert on the thread is rethrown here, so xUnit records the failure.
        If oError IsNot Nothing Then Throw oError
    End Sub

End Class

''' <summary>
''' The jobs that load a database through frmConnection and the loader, on the PostgreSQL server
''' that stands in for SQL Server (see ZalraNexDatabase).
''' </summary>
Public Class MainWindowDatabaseTests
    Inherits MainWindowTestBase

    ''' <summary>
    ''' Each test creates its own database from the schema; Dispose drops it.
    ''' </summary>
    Private ReadOnly msDatabase As String = ZalraNexDatabase.NewDatabase(ZalraNexDatabase.Schema)

    Private Sub AddDatabase()
        OnNextDialog("OK", Sub(f)
                               ' Text boxes are keyed by Name; ToDictionary throws if two share a
                               ' name.
                               Dim oBoxes As Dictionary(Of String, TextBox) = Controls(Of TextBox)(f).ToDictionary(Function(t) t.Name)
                               ' Choosing supplied credentials makes the dialog use the user name
                               ' and password boxes.
                               Controls(Of RadioButton)(f).Single(Function(r) r.Name = "radSupplied").Checked = True
                               oBoxes("txtServer").Text = "127.0.0.1,5432"
                               oBoxes("txtDatabase").Text = msDatabase
                               oBoxes("txtUserName").Text = "cgpro"
                               oBoxes("txtPassword").Text = "cgpro"
                           End Sub)
        Click("mnuProjectAddDatabase")
    End Sub

    <Fact>
    Public Sub AddDatabase_LoadsItIntoTheTree()
        LoadSample()
        AddDatabase()
        ' The new database is listed after Shop under the same server.
        Assert.Equal({"Shop", msDatabase}, Texts(Node("localhost")))
        Assert.Equal({"Tables", "Views", "Stored Procedures", "User Defined Functions"}, Texts(Node("localhost", msDatabase)))
        ' Object names come back from the server in lower case.
        Assert.Equal({"customer", "orders"}, Texts(Node("localhost", msDatabase, "Tables")))
        Assert.Equal({"customerorders"}, Texts(Node("localhost", msDatabase, "Views")))
        Assert.Equal(2, CType(Member("moServerCollection"), ServerCollection)(0).DatabaseCollection.Count)
    End Sub

    <Fact>
    Public Sub RefreshDatabaseAndRefreshAll_ReloadItKeepingTheUserOptions()
        ' Loading an empty project file gives a project with no servers; the paths below show the
        ' added database under a node named Databases.
        SetField("msProjectFile", "Empty.xml")
        File.Create(msRoot & "Empty.xml").Close()
        Assert.True(CBool(Run("LoadProject")))
        AddDatabase()
        Dim oTable As Table = CType(Node("Databases", msDatabase, "Tables", "customer").Tag, Table)
        ' Two user choices that must survive a reload.
        oTable.GenerateDeleteProcedure = False
        oTable.Fields.FindByName("name").MaxLength = "20"
        Node("Databases", msDatabase).Selected = True
        Click("mnuRefresh_Database")
        Dim oReloaded As Table = CType(Node("Databases", msDatabase, "Tables", "customer").Tag, Table)
        ' Refresh builds a new Table object, yet both user choices are copied onto it.
        Assert.NotSame(oTable, oReloaded)
        Assert.False(oReloaded.GenerateDeleteProcedure)
        Assert.Equal("20", oReloaded.Fields.FindByName("name").MaxLength)
        Click("mnuRefresh_All2")
        Dim oAgain As Table = CType(Node("Databases", msDatabase, "Tables", "customer").Tag, Table)
        Assert.NotSame(oReloaded, oAgain)
        Assert.False(oAgain.GenerateDeleteProcedure)
        Assert.Equal("20", oAgain.Fields.FindByName("name").MaxLength)
        ' Refresh all reloads the database in place, without adding a second copy.
        Assert.Equal(1, CType(Member("moServerCollection"), ServerCollection)(0).DatabaseCollection.Count)
    End Sub

    Public Overrides Sub Dispose()
        ' The database is dropped before the shared cleanup, whose stray-dialog assert comes last.
        ZalraNexDatabase.DropDatabase(msDatabase)
        MyBase.Dispose()
    End Sub

End Class
