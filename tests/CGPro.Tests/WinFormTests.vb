Imports System.Reflection
Imports System.Windows.Forms
Imports Microsoft.CodeAnalysis
Imports Microsoft.CodeAnalysis.VisualBasic
Imports ServersDLL.DataLayer
Imports Xunit

''' <summary>
''' Runs the front-end generators (web pages, web services, Windows forms) the way their
''' add-ins do after the key check, over the sample with its procedures, types and data layers, and compiles
''' what they generate with the VB compiler as the projects the solution builder makes of it.
''' </summary>
Friend Module FrontEndRun

    ''' <summary>
    ''' With these flags, CallAddin and SetField find only non-public instance members of the
    ''' add-in; public or shared members are not found.
    ''' </summary>
    Private Const Flags As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Instance

    Friend Function CallAddin(ByVal pAddin As Object, ByVal pName As String, ByVal ParamArray pArguments() As Object) As Object
        ' Picks the first non-public instance method with this name and as many parameters as
        ' there are arguments. Parameter types are not compared, so overloads that differ only in
        ' type are not told apart.
        Dim oMethod As MethodInfo = Array.Find(pAddin.GetType().GetMethods(Flags), Function(m) m.Name = pName AndAlso m.GetParameters.Length = pArguments.Length)
        Try
            Return oMethod.Invoke(pAddin, pArguments)
        Catch ex As TargetInvocationException
            ' Rethrows the exception the add-in raised instead of the reflection wrapper, so the
            ' test reports the add-in's own failure.
            Throw ex.InnerException
        End Try
    End Function

    Friend Sub SetField(ByVal pAddin As Object, ByVal pName As String, ByVal pValue As Object)
        ' Writes a non-public instance field by name; the helpers use this to put the templates
        ' into the add-ins.
        pAddin.GetType().GetField(pName, Flags).SetValue(pAddin, pValue)
    End Sub

    ''' <summary>The sample with procedures, types, data access, data objects and facades.</summary>
    Friend Function Layers(ByVal oOptions As GeneratorOptions.GeneratorOptions, Optional ByVal oSample As ServerCollection = Nothing) As ServerCollection
        ' When oSample is Nothing, Prepared chooses the sample. Tests that change the sample first
        ' pass their own copy here.
        Dim oServers As ServerCollection = GeneratorRun.Prepared(oOptions, oSample)
        GeneratorRun.DataAccess(oServers, oOptions)
        GeneratorRun.DataObjects(oServers, oOptions)
        GeneratorRun.Facades(oServers, oOptions)
        Return oServers
    End Function

    ''' <summary>WinFormGenerator's Generate after its Support check.</summary>
    Friend Sub WindowsForms(ByVal oServers As ServerCollection, ByVal oOptions As GeneratorOptions.GeneratorOptions)
        Dim oAddin As New WinFormGenerator.Addin
        Dim oGen As New AddinsDLL.GenerationObject(oOptions)
        oAddin.Initialize(oServers, oOptions, "")
        CallAddin(oAddin, "CalculateObjectCount")
        CallAddin(oAddin, "CalculateLogoSize")
        ' Each pair names an add-in template field and the XML file in Application.StartupPath
        ' that fills it.
        For Each sTemplate As String() In {New String() {"g_UserInterfaceTemplate", "WindowsFormTemplate"}, New String() {"g_AboutTemplate", "AboutBoxTemplate"}, New String() {"g_ViewFormTemplate", "ViewFormTemplate"}, New String() {"g_MDITemplate", "MDIWindowsTemplate"}, New String() {"g_ResxTemplate", "ResxTemplate"}}
            SetField(oAddin, sTemplate(0), oGen.GetTemplate(Application.StartupPath & "\" & sTemplate(1) & ".xml"))
        Next
        For Each oServer As Server In oServers
            Dim bGenerated As Boolean
            For Each oDatabase As Database In oServer.DatabaseCollection
                oServer.GeneratedApplicationType = GeneratedAppType.WindowsApplication
                ' The result of CreateUserInterface, held in bGenerated, decides after the loop
                ' whether the About and main window scripts are made.
                bGenerated = CBool(CallAddin(oAddin, "CreateUserInterface", oDatabase, oServer))
            Next
            ' Without generated forms, AboutScript and MainFormScript are not assigned here, and
            ' WithoutSelectableObjectsNoFormsAndNoMainWindow expects both to be Nothing.
            If bGenerated Then
                oServer.AboutScript = CStr(CallAddin(oAddin, "CreateAbout", oServer))
                ' Receives the shared oGen. The first test checks that the main window script has
                ' a click handler for each object.
                oServer.MainFormScript = CStr(CallAddin(oAddin, "CreateMDIFile", oServer, oGen))
            End If
        Next
    End Sub

    ' The imports of every project of the solution builder (StudioProjectTemplate.xml), and those
    ' it adds for Windows and web projects.
    Friend ReadOnly ProjectImports As String() = {"Microsoft.VisualBasic", "System", "System.Collections", "System.Data", "System.Diagnostics"}
    Friend ReadOnly WindowsImports As String() = {"System.Drawing", "System.Windows.Forms"}
    ''' <summary>
    ''' Shared by the page tests and the service tests, so both projects get System.Web.UI and
    ''' System.Web.Services.
    ''' </summary>
    Friend ReadOnly WebImports As String() = {"System.Drawing", "System.Web", "System.Web.UI", "System.Web.Services"}

    ''' <summary>
    ''' Compiles the sources as the project sName into pDirectory and returns the assembly's path.
    ''' References are framework assembly names or paths of assemblies compiled before.
    ''' </summary>
    Friend Function Compile(ByVal pDirectory As String, ByVal sName As String, ByVal oSources As IEnumerable(Of String), ByVal oImports As IEnumerable(Of String), ByVal ParamArray oReferences() As String) As String
        ' Framework assemblies are taken from the directory of the assembly that holds Object, so
        ' a name like "System.Web" becomes System.Web.dll in that directory.
        Dim sFramework As String = IO.Path.GetDirectoryName(GetType(Object).Assembly.Location)
        ' Every project gets all nine framework references, whatever its imports. The paths of
        ' layers compiled earlier are appended unchanged.
        Dim oPaths As IEnumerable(Of String) = {"mscorlib", "System", "System.Data", "System.Xml", "Microsoft.VisualBasic", "System.Drawing", "System.Windows.Forms", "System.Web", "System.Web.Services"}.Select(Function(s) IO.Path.Combine(sFramework, s & ".dll")).Concat(oReferences)
        ' The project name is the root namespace, so a class frmCustomerUi becomes
        ' ShopUserInterface.frmCustomerUi. The project-wide imports come first, then the Windows
        ' or web ones.
        Dim oOptions As New VisualBasicCompilationOptions(OutputKind.DynamicallyLinkedLibrary, rootNamespace:=sName, globalImports:=GlobalImport.Parse(ProjectImports.Concat(oImports)))
        ' Each generated script is parsed as its own syntax tree, like a separate file in the
        ' project.
        Dim oCompilation As VisualBasicCompilation = VisualBasicCompilation.Create(sName, oSources.Select(Function(s) VisualBasicSyntaxTree.ParseText(s)), oPaths.Select(Function(p) CType(MetadataReference.CreateFromFile(p), MetadataReference)), oOptions)
        Dim sPath As String = IO.Path.Combine(pDirectory, sName & ".dll")
        Dim oResult As Emit.EmitResult = oCompilation.Emit(sPath)
        ' Only errors fail the assertion, and its message lists them under the project name;
        ' warnings are ignored.
        Assert.True(oResult.Success, sName & ":" & vbCrLf & String.Join(vbCrLf, oResult.Diagnostics.Where(Function(d) d.Severity = DiagnosticSeverity.Error)))
        Return sPath
    End Function

    ''' <summary>Types, data objects, data access and facades as their projects; returns their paths.</summary>
    Friend Function CompileLayers(ByVal pDirectory As String, ByVal oDatabase As Database) As String()
        ' ToArray enumerates the objects once for the three layers that read them.
        Dim oObjects As BaseTable() = GeneratorRun.Objects(oDatabase).ToArray()
        ' An empty source is compiled when TypeScript is Nothing, so a ShopTypes assembly and its
        ' path always exist for the later references.
        Dim sTypes As String = Compile(pDirectory, "ShopTypes", {If(oDatabase.TypeScript, "")}, {})
        ' Data objects are taken from every object, while data access and facades are limited to
        ' the objects that have them.
        Dim sData As String = Compile(pDirectory, "ShopDataObjects", oObjects.Select(Function(o) o.DataObject.Script), {}, sTypes)
        Dim sAccess As String = Compile(pDirectory, "ShopDataAccessObjects", oObjects.Where(Function(o) o.DataAccesObject IsNot Nothing).Select(Function(o) o.DataAccesObject.Script), {}, sTypes)
        ' Facades compile last because they reference types, data objects and data access.
        Dim sFacades As String = Compile(pDirectory, "ShopFaciaObjects", oObjects.Where(Function(o) o.FaciaObject IsNot Nothing).Select(Function(o) o.FaciaObject.Script), {}, sTypes, sData, sAccess)
        ' The callers pass all four paths together as references.
        Return {sTypes, sData, sAccess, sFacades}
    End Function

    Friend Function NewDirectory() As String
        ' A GUID in "N" format is 32 hexadecimal digits without hyphens, so each call gets a fresh
        ' directory and test runs never share output.
        Dim sDirectory As String = IO.Path.Combine(IO.Path.GetTempPath(), "cgpro-" & Guid.NewGuid.ToString("N"))
        IO.Directory.CreateDirectory(sDirectory)
        Return sDirectory
    End Function

End Module

Public Class WinFormTests

    <Fact>
    Public Sub EachObjectGetsADataFormAndALocateFormAndTheServerItsMainWindow()
        Dim oOptions As GeneratorOptions.GeneratorOptions = GeneratorRun.Options()
        Dim oServers As ServerCollection = FrontEndRun.Layers(oOptions)
        FrontEndRun.WindowsForms(oServers, oOptions)
        Dim oServer As Server = oServers(0)
        Assert.Equal(GeneratedAppType.WindowsApplication, oServer.GeneratedApplicationType)
        For Each oObject As BaseTable In GeneratorRun.Objects(oServer.DatabaseCollection(0))
            ' The data form class is frm<name>Ui, unlike the pages' frm<name>. The vbCrLf rules
            ' out longer names that start the same way.
            Assert.Contains("Public Class frm" & oObject.GenerateName & "Ui" & vbCrLf, oObject.UserInterfaceObject.Script)
            Assert.Contains("Public Class frmLocate" & oObject.GenerateName & vbCrLf, oObject.FindUserInterfaceObject.Script)
            ' The locate form's resources must have a Locked entry for its grid, grd<name>.
            Assert.Contains("<data name=""grd" & oObject.GenerateName & ".Locked""", oObject.FindUserInterfaceObject.Resx)
            ' The main window must handle the Click of View<name> for every object.
            Assert.Contains("Handles View" & oObject.GenerateName & ".Click", oServer.MainFormScript)
            Assert.DoesNotContain("@@", oObject.UserInterfaceObject.Script & oObject.FindUserInterfaceObject.Script)
        Next
        Assert.Contains("Public Class About", oServer.AboutScript)
        ' WindowsForms does not set SupportingScript, yet it must hold an ExcelData class.
        Assert.Contains("Public Class ExcelData", oServer.SupportingScript)
        Assert.DoesNotContain("@@", oServer.MainFormScript & oServer.AboutScript & oServer.SupportingScript)
    End Sub

    ''' <summary>Objects whose select is not generated get no forms, and then no main window is made.</summary>
    <Fact>
    Public Sub WithoutSelectableObjectsNoFormsAndNoMainWindow()
        Dim oOptions As GeneratorOptions.GeneratorOptions = GeneratorRun.Options()
        oOptions.SQLGenerationOptions.GenerateSelectProcedures = False
        ' The raw sample is used without Layers, so no data layer is generated before the forms.
        Dim oServers As ServerCollection = SampleData.Servers()
        FrontEndRun.WindowsForms(oServers, oOptions)
        For Each oObject As BaseTable In GeneratorRun.Objects(oServers(0).DatabaseCollection(0))
            Assert.Null(oObject.UserInterfaceObject)
        Next
        Assert.Null(oServers(0).MainFormScript)
        Assert.Null(oServers(0).AboutScript)
    End Sub

    ''' <summary>
    ''' The forms, main window, About window and supporting classes compile as the Windows project
    ''' against the data layers, with types and derived parameters (the defaults) and without;
    ''' with the defaults the Customer data form opens with a control per column.
    ''' </summary>
    <Theory>
    <InlineData(True)>
    <InlineData(False)>
    Public Sub GeneratedFormsCompileAndADataFormOpens(ByVal bTypes As Boolean)
        Dim oOptions As GeneratorOptions.GeneratorOptions = GeneratorRun.Options()
        ' Turned on or off together with UseTypes, which gives two runs.
        oOptions.CodeGenerationOptions.UseTypes = bTypes
        oOptions.CodeGenerationOptions.UseDeriveParameters = bTypes
        Dim oServers As ServerCollection = FrontEndRun.Layers(oOptions)
        FrontEndRun.WindowsForms(oServers, oOptions)
        Dim oServer As Server = oServers(0)
        Dim oDatabase As Database = oServer.DatabaseCollection(0)
        Dim sDirectory As String = FrontEndRun.NewDirectory()
        Try
            Dim sLayers As String() = FrontEndRun.CompileLayers(sDirectory, oDatabase)
            ' The three server-level scripts and both forms of each object go into one project.
            Dim oSources As New List(Of String) From {oServer.MainFormScript, oServer.AboutScript, oServer.SupportingScript}
            For Each oObject As BaseTable In GeneratorRun.Objects(oDatabase)
                oSources.Add(oObject.UserInterfaceObject.Script)
                oSources.Add(oObject.FindUserInterfaceObject.Script)
            Next
            ' The root namespace ShopUserInterface gives the form the full name that is loaded
            ' below.
            Dim sUI As String = FrontEndRun.Compile(sDirectory, "ShopUserInterface", oSources, FrontEndRun.WindowsImports, sLayers)
            ' An assembly of this name loads once per run, so the form opens with the default options.
            If Not bTypes Then Return

            ' Loads from the assembly just compiled. frmCustomerUi is the Customer data form,
            ' named by the frm<name>Ui pattern checked in the first test.
            Dim oForm As Form = CType(Activator.CreateInstance(Assembly.LoadFrom(sUI).GetType("ShopUserInterface.frmCustomerUi")), Form)
            Try
                oForm.Show()
                ' Processes the window messages queued by Show before visibility and controls are
                ' checked.
                Application.DoEvents()
                Assert.True(oForm.Visible)
                ' The expected controls for Customer's columns are text boxes, a date picker and a
                ' check box, plus the Save button. A missing control's name becomes the failure
                ' message.
                For Each sControl As String In {"txtCustomerID", "txtName", "dpCreated", "chkActive", "txtBalance", "btnSave"}
                    Assert.True(oForm.Controls.ContainsKey(sControl), sControl)
                Next
                ' The CustomerID text box must be read-only.
                Assert.True(CType(oForm.Controls("txtCustomerID"), TextBox).ReadOnly)
            Finally
                ' The form is disposed even when an assertion fails, before the outer Finally
                ' deletes the directory.
                oForm.Dispose()
            End Try
        Finally
            IO.Directory.Delete(sDirectory, True)
        End Try
    End Sub

End Class
