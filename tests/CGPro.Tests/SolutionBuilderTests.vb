Imports System.IO
Imports System.Reflection
Imports System.Text.RegularExpressions
Imports System.Windows.Forms
Imports System.Xml
Imports Microsoft.CodeAnalysis
Imports Microsoft.CodeAnalysis.VisualBasic
Imports ServersDLL.DataLayer
Imports Xunit

' File > Save generated solution (frmMain.SaveTree) over the generators' output, Save and open in
' IDE, and the rules of FileCreater.SaveSolution under them (there with code attached to the
' objects as the generators attach it), with the IIS stand-in and the opener stand-in.
Public Class SolutionBuilderTests
    Implements IDisposable

    ''' <summary>
    ''' Formatting the GUID as "N" gives 32 hex digits with no hyphens. xUnit creates a new instance
    ''' for each test, so every test writes into its own folder.
    ''' </summary>
    Private ReadOnly msFolder As String = Path.Combine(Path.GetTempPath(), "SolutionBuilderTests" & Guid.NewGuid.ToString("N"))
    ' The user's data folder, where the IIS stand-in keeps its store: missing until the first save.
    Private ReadOnly msDataHome As String = Environment.GetEnvironmentVariable("XDG_DATA_HOME")
    ''' <summary>
    ''' Sits under the test folder. The constructor points XDG_DATA_HOME at its directory, so the
    ''' IIS store is written there and removed with the folder.
    ''' </summary>
    Private ReadOnly msMetabase As String = Path.Combine(msFolder, "data", "IISMetabase.xml")
    ''' <summary>
    ''' Ticks every 200 ms once a test starts it. WithEvents connects it to moDialogTimer_Tick,
    ''' which answers the dialogs that a save opens.
    ''' </summary>
    Private WithEvents moDialogTimer As New Timer With {.Interval = 200}
    ''' <summary>
    ''' The text of each message box the timer handles, in the order they appeared.
    ''' </summary>
    Private ReadOnly moMessages As New List(Of String)

    Public Sub New()
        Directory.CreateDirectory(msFolder)
        Environment.SetEnvironmentVariable("XDG_DATA_HOME", Path.GetDirectoryName(msMetabase))
    End Sub

    ''' <summary>
    ''' Removes the whole test folder, including the IIS store. It then puts back the earlier
    ''' XDG_DATA_HOME, and an earlier Nothing removes the variable again.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        moDialogTimer.Dispose()
        Directory.Delete(msFolder, True)
        Environment.SetEnvironmentVariable("XDG_DATA_HOME", msDataHome)
    End Sub

    Private Shared Function NewOptions(ByVal bUseTypes As Boolean, ByVal bUseRemoting As Boolean) As GeneratorOptions.GeneratorOptions
        ' Loads the default options file and names the project Shop. That name is why the tests
        ' expect Shop.sln, ShopTypes and the other Shop-prefixed projects.
        Dim oOptions As New GeneratorOptions.GeneratorOptions(Application.StartupPath & "\Defaults\Options.xml")
        oOptions.ProjectName = "Shop"
        oOptions.CodeGenerationOptions.UseTypes = bUseTypes
        oOptions.CodeGenerationOptions.UseRemoting = bUseRemoting
        Return oOptions
    End Function

    ' The sample with the application type set, and data access code, and facade code if asked,
    ' on both tables and the view.
    Private Shared Function Generated(ByVal eType As GeneratedAppType, ByVal ParamArray sLayers() As String) As ServerCollection
        ' Each table and the view get GenerateName equal to Name, so saved files are named
        ' Customer.vb and the like. With no layers asked for, no object holds code, which is the
        ' case where the save is expected to write nothing.
        Dim oServers As ServerCollection = SampleData.Servers()
        oServers(0).GeneratedApplicationType = eType
        Dim oDatabase As Database = oServers(0).DatabaseCollection(0)
        For Each oObject As BaseTable In New BaseTable() {oDatabase.Tables(0), oDatabase.Tables(1), oDatabase.Views(0)}
            oObject.GenerateName = oObject.Name
            ' With an empty ParamArray, IndexOf returns -1, so no layer is attached.
            If Array.IndexOf(sLayers, "DAO") >= 0 Then oObject.DataAccesObject = New DataAccessObject("Public Class " & oObject.Name & "DAO" & vbCrLf)
            ' The @@DAOURL marker is what the remoting test expects to be replaced with the data
            ' access URL when saving.
            If Array.IndexOf(sLayers, "FO") >= 0 Then oObject.FaciaObject = New FaciaObject("Public Class " & oObject.Name & "Facia ' @@DAOURL" & vbCrLf)
        Next
        Return oServers
    End Function

    Private Function Save(ByVal oServers As ServerCollection, ByVal oOptions As GeneratorOptions.GeneratorOptions) As String()
        ' Returns what SaveSolution returns. The tests expect the solution path first, or Nothing
        ' when there is nothing to save.
        Return New SolutionBuilder.FileCreater(oServers, oOptions, msFolder).SaveSolution(oOptions)
    End Function

    ' The main window as it stands after a generation run over oServers.
    Private Function MainWindow(ByVal oServers As ServerCollection, ByVal oOptions As GeneratorOptions.GeneratorOptions) As CGPro.frmMain
        Dim oMain As New CGPro.frmMain
        ' These names must match frmMain's private fields exactly, or GetField returns Nothing and
        ' SetValue throws. The same options object is used as both the saving and the generate
        ' options.
        Dim sFields() As String = {"moWorkingServers", "moSavingOptions", "moGenerateOptions", "msProjectDirectory"}
        Dim oValues() As Object = {oServers, oOptions, oOptions, msFolder}
        For i As Integer = 0 To 3
            GetType(CGPro.frmMain).GetField(sFields(i), BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(oMain, oValues(i))
        Next
        Return oMain
    End Function

    Private Function SavedFile(ByVal sRelativePath As String) As String
        ' Paths are written here with backslashes but read from the Unix file system, so they are
        ' turned into forward slashes first.
        Return File.ReadAllText(Path.Combine(msFolder, sRelativePath.Replace("\", "/")))
    End Function

    ' Project name -> (project file, project GUID) as the solution lists them.
    Private Function SolutionProjects() As Dictionary(Of String, String())
        Dim oProjects As New Dictionary(Of String, String())
        ' Captures the project name, project file and project GUID, and skips the leading project
        ' type GUID. A repeated project name would make Add throw.
        For Each oMatch As Match In Regex.Matches(SavedFile("Shop.sln"), "Project\(""\{[0-9A-F-]+\}""\) = ""(\w+)"", ""([^""]+)"", ""\{([0-9A-F-]+)\}""")
            oProjects.Add(oMatch.Groups(1).Value, New String() {oMatch.Groups(2).Value, oMatch.Groups(3).Value})
        Next
        Return oProjects
    End Function

    ' The files a project file lists (//File/@RelPath) or the GUIDs of the projects it references
    ' (//Reference/@Project, in upper case as the solution has them).
    Private Function ProjectItems(ByVal sProjectFile As String, ByVal sXPath As String) As String()
        Dim oDocument As New XmlDocument
        oDocument.LoadXml(SavedFile(sProjectFile))
        Dim oItems As New List(Of String)
        For Each oNode As XmlNode In oDocument.SelectNodes(sXPath)
            ' Only reference GUIDs are stripped of braces and upper-cased, so they compare equal
            ' to the GUIDs read from the solution. RelPath values are kept as written.
            oItems.Add(If(sXPath.EndsWith("@Project"), oNode.Value.Trim("{"c, "}"c).ToUpper, oNode.Value))
        Next
        Return oItems.ToArray
    End Function

    ' Presses Create on each IIS dialog that the save opens (it lists the stand-in's web site), and Yes
    ' on each message box that asks, closing the others, keeping their text; the newest window first.
    Private Sub moDialogTimer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles moDialogTimer.Tick
        ' Handles at most one window per tick, newest first, so a message box that a dialog opened
        ' is answered before the dialog itself.
        For Each oForm As Form In Application.OpenForms.Cast(Of Form).Reverse()
            If TypeOf oForm Is SolutionBuilder.IISSettings AndAlso oForm.Visible Then
                ' Create, or Cancel when Create failed; posted, so that the timer goes on ticking under
                ' a message box that Create opens.
                oForm.Tag = If(oForm.Tag Is Nothing, "btnCreate", "btnCancel")
                oForm.BeginInvoke(New MethodInvoker(AddressOf CType(oForm.Controls.Find(CStr(oForm.Tag), True)(0), Button).PerformClick))
                Exit For
            ElseIf oForm.GetType.Name = "MessageBoxForm" Then
                ' Matches the message box window by its type name and reads its private text field
                ' through reflection, so the test can check what was said.
                moMessages.Add(CStr(oForm.GetType.GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(oForm)))
                ' The ampersand of the access-key mnemonic is ignored. Questions are answered Yes,
                ' and boxes without a Yes button are simply closed.
                Dim oYes As Button = oForm.Controls.OfType(Of Button).FirstOrDefault(Function(b) b.Text.Replace("&", "") = "Yes")
                If oYes Is Nothing Then oForm.Close() Else oYes.PerformClick()
                Exit For
            End If
        Next
    End Sub

    <Fact>
    Public Sub SaveGeneratedSolutionWritesTheGeneratedWindowsApplication()
        Dim oOptions As GeneratorOptions.GeneratorOptions = NewOptions(True, False)
        ' The full generation run: layers first, then the Windows Forms output on the same
        ' servers.
        Dim oServers As ServerCollection = FrontEndRun.Layers(oOptions)
        FrontEndRun.WindowsForms(oServers, oOptions)
        Dim oDatabase As Database = oServers(0).DatabaseCollection(0)
        ' The database's server: a port on this machine that notes the application's connection.
        Dim oServer As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        oServer.Start()
        ' "host,port" is SQL Server's data source form for an explicit port, so the port is
        ' carried into the saved connection string.
        Dim sServer As String = "127.0.0.1," & CType(oServer.LocalEndpoint, Net.IPEndPoint).Port
        oDatabase.ConnectionString = New ConnectionString.SQLConnectionString(sServer, "Shop", ConnectionString.ConnectionType.Supplied, "shopuser", "shoppass")

        Dim sSolutions() As String
        Using oMain As CGPro.frmMain = MainWindow(oServers, oOptions)
            sSolutions = CType(GeneratorRun.CallPrivate(oMain, "SaveTree"), String())
        End Using

        Assert.Equal(Path.Combine(msFolder, "Shop.sln"), sSolutions(0).Replace("\", "/"))
        Dim sAccessFiles As New List(Of String)
        ' Every object must have a data object. The data access, facade and user interface files
        ' are checked only where that code exists, and files with data access are noted for the
        ' project file check below.
        For Each oObject As BaseTable In GeneratorRun.Objects(oDatabase)
            Dim sFile As String = oObject.GenerateName & ".vb"
            Assert.Equal(oObject.DataObject.Script, SavedFile("DO\" & sFile))
            If oObject.DataAccesObject IsNot Nothing Then
                Assert.Equal(oObject.DataAccesObject.Script, SavedFile("DAO\" & sFile))
                sAccessFiles.Add(sFile)
            End If
            If oObject.FaciaObject IsNot Nothing Then Assert.Equal(oObject.FaciaObject.Script, SavedFile("FO\" & sFile))
            If oObject.UserInterfaceObject IsNot Nothing Then
                Assert.Equal(oObject.UserInterfaceObject.Script, SavedFile("UI\frm" & sFile))
                Assert.Contains("frm" & sFile, ProjectItems("UI\ShopUserInterface.vbproj", "//File/@RelPath"))
            End If
        Next
        Assert.Equal(oDatabase.TypeScript, SavedFile("Types\ShopTypes.vb"))
        Assert.Equal(oDatabase.StoredProcedureScript, SavedFile("Scripts\ShopScript.sql"))
        Assert.Equal(oServers(0).MainFormScript, SavedFile("UI\mdiShop.vb"))
        ' The connection string written to Settings.xml must carry the listener's port.
        Assert.Contains("<string>Data Source=" & sServer & ";Initial Catalog=Shop;User ID=shopuser;Password=shoppass;</string>", SavedFile("UI\bin\Settings.xml"))
        Assert.Equal(File.ReadAllText(Application.StartupPath & "/ExcelTemplate.xml"), SavedFile("UI\bin\ExcelTemplate.xml"))

        Dim oProjects As Dictionary(Of String, String()) = SolutionProjects()
        ' Besides which projects are listed, this also checks the order the solution lists them
        ' in.
        Assert.Equal(New String() {"ShopUserInterface", "ShopTypes", "ShopDataObjects", "ShopDataAccessObjects", "ShopFaciaObjects"}, oProjects.Keys.ToArray)
        Assert.Equal("UI\ShopUserInterface.vbproj", oProjects("ShopUserInterface")(0))
        Assert.Equal(sAccessFiles.ToArray, ProjectItems("DAO\ShopDataAccessObjects.vbproj", "//File/@RelPath"))
        ' The user interface project references types, facade and data objects, in that order. The
        ' facade in turn references types, data access and data objects.
        Assert.Equal(New String() {oProjects("ShopTypes")(1), oProjects("ShopFaciaObjects")(1), oProjects("ShopDataObjects")(1)}, ProjectItems("UI\ShopUserInterface.vbproj", "//Reference/@Project"))
        Assert.Equal(New String() {oProjects("ShopTypes")(1), oProjects("ShopDataAccessObjects")(1), oProjects("ShopDataObjects")(1)}, ProjectItems("FO\ShopFaciaObjects.vbproj", "//Reference/@Project"))

        ' Compiled into UI\bin beside its Settings.xml and started there, the application opens the
        ' Orders form, whose Load fills the Customer combo through the facade and data access from the
        ' database's server as saved.
        Dim sBin As String = Path.Combine(msFolder, "UI", "bin")
        Dim oSources As New List(Of String) From {oServers(0).MainFormScript, oServers(0).AboutScript, oServers(0).SupportingScript}
        oSources.AddRange(GeneratorRun.Objects(oDatabase).SelectMany(Function(o) {o.UserInterfaceObject.Script, o.FindUserInterfaceObject.Script}))
        Dim sUI As String = FrontEndRun.Compile(sBin, "ShopUserInterface", oSources, FrontEndRun.WindowsImports, FrontEndRun.CompileLayers(sBin, oDatabase))
        ' Opens the Orders form. Any failure's innermost message is printed, so it shows up as the
        ' assertion message below.
        Dim sOpener As String = "Module OpenOrders" & vbCrLf & "Sub Main()" & vbCrLf & "Try" & vbCrLf & "Call New ShopUserInterface.frmOrdersUi().Show()" & vbCrLf &
            "Catch ex As System.Exception" & vbCrLf & "System.Console.WriteLine(ex.GetBaseException.Message)" & vbCrLf & "End Try" & vbCrLf & "End Sub" & vbCrLf & "End Module"
        ' Compiles against the core library, Windows Forms, Microsoft.VisualBasic, the assembly
        ' that holds Component, and the user interface assembly just built.
        Dim oReferences As IEnumerable(Of MetadataReference) = {GetType(Object), GetType(Form), GetType(Microsoft.VisualBasic.Constants), GetType(System.ComponentModel.Component)}.Select(Function(t) MetadataReference.CreateFromFile(t.Assembly.Location)).Concat({MetadataReference.CreateFromFile(sUI)})
        Assert.True(VisualBasicCompilation.Create("OpenOrders", {VisualBasicSyntaxTree.ParseText(sOpener)}, oReferences, New VisualBasicCompilationOptions(OutputKind.ConsoleApplication)).Emit(Path.Combine(sBin, "OpenOrders.exe")).Success)
        ' Runs under mono with UI\bin as the working folder, so the application finds the
        ' Settings.xml saved there.
        Dim oStart As New ProcessStartInfo("mono", "OpenOrders.exe") With {.WorkingDirectory = sBin, .UseShellExecute = False, .RedirectStandardOutput = True}
        Using oProcess As Process = Process.Start(oStart)
            Dim bConnected As Boolean
            ' Polls up to 300 times at 100 ms, about 30 seconds. It stops early on a connection
            ' attempt or when the process exits.
            For i As Integer = 1 To 300
                bConnected = oServer.Pending
                If bConnected OrElse oProcess.HasExited Then Exit For
                Threading.Thread.Sleep(100)
            Next
            oServer.Stop()
            ' ReadToEnd is evaluated before Assert.True whether or not it passes, so it waits
            ' until the process closes its output.
            Assert.True(bConnected, oProcess.StandardOutput.ReadToEnd)
            oProcess.WaitForExit()
        End Using
    End Sub

    <Fact>
    Public Sub OnlyTheLayersThatHoldCodeAreWrittenAndTypesOnlyWhenUsed()
        Dim oServers As ServerCollection = Generated(GeneratedAppType.WinForms, "DAO")
        ' A type script is present, but UseTypes is off below, so the test expects no Types folder
        ' or project.
        oServers(0).DatabaseCollection(0).TypeScript = "Public Enum ShopTypes" & vbCrLf

        Save(oServers, NewOptions(False, False))

        ' Only the DAO folder may exist: no solution folder is expected for the layers that hold
        ' no code.
        Assert.Equal(New String() {"DAO"}, Directory.GetDirectories(msFolder).Select(Function(s) Path.GetFileName(s)).ToArray)
        Assert.Equal(New String() {"ShopDataAccessObjects"}, SolutionProjects.Keys.ToArray)
        ' With no other project saved, the data access project references nothing.
        Assert.Empty(ProjectItems("DAO\ShopDataAccessObjects.vbproj", "//Reference/@Project"))
    End Sub

    <Fact>
    Public Sub SaveGeneratedSolutionBeforeAnyGenerationSaysThereIsNoWork()
        ' The timer closes the message box that SaveTree shows, so the call does not block.
        moDialogTimer.Start()
        Using oMain As CGPro.frmMain = MainWindow(Nothing, NewOptions(True, False))
            Assert.Null(GeneratorRun.CallPrivate(oMain, "SaveTree"))
        End Using
        Assert.Equal(New String() {"You currently have no work that requires a save"}, moMessages.ToArray)
    End Sub

    <Fact>
    Public Sub SavingWithNothingGeneratedWritesNoSolution()
        Assert.Null(Save(Generated(GeneratedAppType.WinForms), NewOptions(True, False)))
        ' The save must not even create the solution file.
        Assert.Empty(Directory.GetFileSystemEntries(msFolder))
    End Sub

    <Theory>
    <InlineData(GeneratedAppType.Web)>
    <InlineData(GeneratedAppType.WebServices)>
    Public Sub SaveGeneratedSolutionPutsTheWebOutputInAnIISVirtualDirectory(ByVal eType As GeneratedAppType)
        Dim oOptions As GeneratorOptions.GeneratorOptions = NewOptions(True, False)
        Dim oServers As ServerCollection = FrontEndRun.Layers(oOptions)
        ' Generates either web pages or web services on top of the layers.
        If eType = GeneratedAppType.Web Then WebAppTests.WebPages(oServers, oOptions) Else WebServiceTests.WebServices(oServers, oOptions)
        moDialogTimer.Start()

        ' Saved twice: the second save overwrites the virtual directory.
        For i As Integer = 1 To 2
            Using oMain As CGPro.frmMain = MainWindow(oServers, oOptions)
                GeneratorRun.CallPrivate(oMain, "SaveTree")
            End Using
        Next

        ' Exactly one message: the overwrite question, raised only by the second save.
        Assert.Equal(New String() {"A virtual directory with the same name already exists, do you wish to overwrite it?"}, moMessages.ToArray)
        Dim sProject As String = If(eType = GeneratedAppType.Web, "ShopUserInterface", "ShopServices")
        Dim oProjects As Dictionary(Of String, String()) = SolutionProjects()
        ' Web projects are listed by URL under the virtual directory, not by a file path.
        Assert.Equal("http://LocalHost/Shop/" & sProject & ".vbproj", oProjects(sProject)(0))
        Dim oMetabase As New XmlDocument
        oMetabase.Load(msMetabase)
        Assert.Equal(msFolder & "\UI", oMetabase.SelectSingleNode("//Entry[@Path='W3SVC/1/Root/Shop']/Property[@Name='Path']").InnerText)
        ' After two saves the store holds a single entry, because the second save overwrote the
        ' first.
        Assert.Equal(1, oMetabase.SelectNodes("//Entry[@Path='W3SVC/1/Root/Shop']").Count)
        Assert.Equal(oServers(0).SupportingScript, SavedFile("UI\Web.Config"))
        Dim sFiles() As String = ProjectItems("UI\" & sProject & ".vbproj", "//File/@RelPath")
        For Each oObject As BaseTable In GeneratorRun.Objects(oServers(0).DatabaseCollection(0))
            Dim sName As String = oObject.GenerateName
            If eType = GeneratedAppType.Web Then
                Assert.Equal(oObject.FindUserInterfaceObject.Script, SavedFile("UI\frmLocate" & sName & ".aspx"))
                Assert.Equal(oObject.UICodeBehind, SavedFile("UI\frm" & sName & ".aspx.vb"))
                Assert.Contains("frm" & sName & ".aspx.vb", sFiles)
            Else
                Assert.Equal(oObject.WebServices.CodeBehind, SavedFile("UI\" & sName & ".asmx.vb"))
                ' The saved .asmx must have no @@ marker left.
                Assert.DoesNotContain("@@", SavedFile("UI\" & sName & ".asmx"))
                Assert.Contains(sName & ".asmx", sFiles)
            End If
        Next
        If eType = GeneratedAppType.Web Then
            Assert.Equal(oServers(0).MainFormScript, SavedFile("UI\Styles.css"))
            Assert.Equal(New String() {oProjects("ShopTypes")(1), oProjects("ShopFaciaObjects")(1), oProjects("ShopDataObjects")(1)}, ProjectItems("UI\ShopUserInterface.vbproj", "//Reference/@Project"))
        Else
            Assert.Equal(New String() {oProjects("ShopTypes")(1), oProjects("ShopDataAccessObjects")(1)}, ProjectItems("UI\ShopServices.vbproj", "//Reference/@Project"))
        End If
    End Sub

    <Fact>
    Public Sub RemotingSaveWritesTheDataAccessWebConfigAndGivesTheFacadeItsUrl()
        Dim oServers As ServerCollection = Generated(GeneratedAppType.WinForms, "DAO", "FO")
        ' The remoting configuration lives on the database collection, not on a single database.
        oServers(0).DatabaseCollection.RemotingWebConfig = "<configuration/>"
        moDialogTimer.Start()

        Save(oServers, NewOptions(False, True))

        Assert.Equal("<configuration/>", SavedFile("DAO\Web.Config"))
        Assert.Contains("Web.Config", ProjectItems("DAO\ShopDataAccessObjects.vbproj", "//File/@RelPath"))
        ' The marker is replaced by a URL made from the project name followed by DAO.
        Assert.Equal("Public Class CustomerFacia ' http://LocalHost/ShopDAO/" & vbCrLf, SavedFile("FO\Customer.vb"))
    End Sub

    <Fact>
    Public Sub SaveAndOpenInIDEHandsTheSavedSolutionToTheOpener()
        Dim sLog As String = msFolder & ".opened"
        Dim sPath As String = Environment.GetEnvironmentVariable("PATH")
        ' The opener folder is put first on PATH, joined with ':' as on Unix, so it is found
        ' before any other program of the same name.
        Environment.SetEnvironmentVariable("PATH", Path.GetFullPath(Application.StartupPath & "/../stubs/Opener") & ":" & sPath)
        Environment.SetEnvironmentVariable("OPENER_LOG", sLog)
        Try
            Using oMain As CGPro.frmMain = MainWindow(Generated(GeneratedAppType.WinForms, "DAO"), NewOptions(False, False))
                GeneratorRun.CallPrivate(oMain, "SaveAndOpenInDotNet")
            End Using
            ' The opener may run after the call returns, so the test waits up to 50 × 100 ms for
            ' its log.
            For i As Integer = 1 To 50
                If File.Exists(sLog) Then Exit For
                Threading.Thread.Sleep(100)
            Next
            Assert.Equal(Path.Combine(msFolder, "Shop.sln"), File.ReadAllText(sLog).Trim)
        Finally
            ' PATH is restored and OPENER_LOG removed even when an assertion fails, so later tests
            ' start from the same environment.
            Environment.SetEnvironmentVariable("PATH", sPath)
            Environment.SetEnvironmentVariable("OPENER_LOG", Nothing)
            If File.Exists(sLog) Then File.Delete(sLog)
        End Try
    End Sub

    <Fact>
    Public Sub IISSettingsListsNoSiteOfAnUnknownServerAndCreatesTheNameTyped()
        Using oSettings As New SolutionBuilder.IISSettings("Shop", msFolder & "\UI")
            oSettings.Show()
            Dim oServer As Control = oSettings.Controls.Find("txtServer", True)(0)
            oServer.Text = "nosuchserver"
            ' Called directly, because no real focus change happens in the test.
            GeneratorRun.CallPrivate(oSettings, "txtServer_LostFocus", oServer, EventArgs.Empty)
            ' A server that cannot be reached is expected to list no sites.
            Assert.Empty(CType(oSettings.Controls.Find("cboSite", True)(0), ComboBox).Items)
            oServer.Text = "LocalHost"
            GeneratorRun.CallPrivate(oSettings, "txtServer_LostFocus", oServer, EventArgs.Empty)
            ' Enter presses Create with the focus still in the name box.
            oSettings.Controls.Find("txtVirtualDirectory", True)(0).Text = "ShopWeb"
            CType(oSettings.Controls.Find("btnCreate", True)(0), Button).PerformClick()
            ' The location is built from the server typed and the virtual directory name, with a
            ' trailing slash.
            Assert.Equal("http://LocalHost/ShopWeb/", oSettings.DirectoryLocation)
        End Using
    End Sub
End Class
