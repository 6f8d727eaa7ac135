' Writes the generated source held in a ServerCollection to disk as a folder tree, then builds the
' matching project and solution files. SaveSolution walks each server, its databases and their
' tables, views and stored functions. For each object, CreateFiles writes that object's layer
' scripts into the DAO, DO, FO and UI folders and sets the c_b flags. CreateSolutionFile later
' reads those flags to decide which projects to emit, and the Add* routines rebuild the same file
' names as project assets, so names written by CreateFiles and names listed by the Add* routines
' must stay in step. Web and remoting locations come from IISSettings dialogs before any object
' file is written, and they are substituted into script placeholders; a Template loaded in the
' constructor supplies suffixes, fixed GUIDs and language text.
Imports AddinsDLL
Imports ServersDLL.DataLayer
Imports System.IO
Imports System.Text
Imports GeneratorOptions

Public Class FileCreater
    ''' <summary>
    ''' Assigned only in the constructor and may arrive as Nothing; SaveSolution throws an
    ''' ArgumentException before writing anything while it is still Nothing.
    ''' </summary>
    Private pc_oServers As ServerCollection
    ''' <summary>
    ''' Options given to the constructor; most names, suffix lookups and switches read this copy,
    ''' while some routines use the oOptions passed per call, so the two objects should describe the
    ''' same settings.
    ''' </summary>
    Private c_oOptions As GeneratorOptions.GeneratorOptions
    Private pc_sIISVirtualDirectory As String = ""
    ''' <summary>
    ''' Loaded once from Language.xml in the application folder. Every code and project suffix, the
    ''' solution and mobile GUIDs and the ASMXLanguage text are looked up in it by key.
    ''' </summary>
    Private c_oTemplate As Template
    ''' <summary>
    ''' Root output folder; SaveSolution checks that it exists and appends a trailing backslash
    ''' before building any path from it.
    ''' </summary>
    Private c_sProjectDirectory As String = ""
    Private c_sDAODirectory As String = ""
    ''' <summary>
    ''' c_bDAO, c_bDO, c_bFO and c_bUI record that CreateFiles has written at least one file into
    ''' that layer's folder. They let later calls skip the folder check, and CreateSolutionFile and
    ''' SaveSolution read them to decide which projects and UI support files exist. Nothing resets
    ''' them, so a second SaveSolution call on the same instance starts with the flags left by the
    ''' first.
    ''' </summary>
    Private c_bDAO As Boolean = False
    Private c_bDO As Boolean = False
    Private c_bFO As Boolean = False
    Private c_bUI As Boolean = False
    ''' <summary>
    ''' Set by either solution builder once it produces a solution; SaveSolution returns the path
    ''' list only when this is True.
    ''' </summary>
    Private c_bBuildSolution As Boolean = False


    '-----------------------------------------------------------------
    Public Sub New(ByVal pServers As ServerCollection, _
                        ByVal pOptions As GeneratorOptions.GeneratorOptions, _
                        ByVal pProjectDirectory As String)
        ' No validation here; a Nothing collection or a missing folder is only detected when
        ' SaveSolution runs.
        pc_oServers = pServers
        Me.c_oOptions = pOptions
        Me.c_sProjectDirectory = pProjectDirectory
        ' Load the template object for us to use...
        Me.c_oTemplate = New Template(c_oOptions.Language, Application.StartupPath & "\Language.xml", c_oOptions)
    End Sub
    '-----------------------------------------------------------------
    Public Function SaveSolution(ByVal oOptions As GeneratorOptions.GeneratorOptions) As String()
        ' Writes all output for every server and returns the solution paths built by
        ' CreateSolutionFile. The result is Nothing when a dialog returns an empty location. It is
        ' also Nothing when no solution was built, because the function then reaches its end
        ' without a Return. With several servers, sProjectsGenerated is overwritten on each pass,
        ' so only the list for the last server comes back.
        Dim oServer As ServersDLL.DataLayer.Server
        Dim sDirectory As String
        Dim oDatabase As Database
        Dim oTable As Table
        Dim oView As View
        Dim oStoredFunction As StoredFunction
        Dim sProjectList As String = ""
        Dim sProjectsGenerated() As String

        ' Both checks run before any dialog or file write, so a bad folder or a missing collection
        ' leaves the disk untouched.
        If Directory.Exists(Me.c_sProjectDirectory.Trim) = False Then
            Throw New ArgumentException("The supplied detaination folder could not be accessed.")
        End If
        If pc_oServers Is Nothing Then
            Throw New ArgumentException("There is no generated code to save")
        End If
        ' A single GenerationObject is reused for every table, view and stored function.
        ' BaseObject is swapped before each CreateFiles call, so those calls depend on running one
        ' after another.
        Dim oGenObject As New AddinsDLL.GenerationObject(oOptions)
        Dim oIISSettings As IISSettings
        Try
            For Each oServer In pc_oServers
                ' Get App Location....
                sDirectory = Me.c_sProjectDirectory
                ' Guarantees a trailing backslash so that appending DAO\, UI\ and similar names
                ' forms valid paths; for example, C:\Out becomes C:\Out\.
                If sDirectory.EndsWith("\") = False Then
                    sDirectory = sDirectory & "\"
                End If

                ' The remoting Web.Config is written before either dialog is shown, so an empty
                ' dialog answer below still leaves this file, and all files of earlier servers, on
                ' disk.
                If oServer.DatabaseCollection.RemotingWebConfig.Trim <> "" Then
                    ' Save the remoting Web Config...
                    CreateDirectoryAndSubDirectory(sDirectory, "DAO\")
                    CreateFile(sDirectory & "DAO\", "Web.Config", oServer.DatabaseCollection.RemotingWebConfig)
                End If
                ' Get the directory for vdir and stuff
                If oServer.GeneratedApplicationType = GeneratedAppType.ASPX_Files OrElse oServer.GeneratedApplicationType = GeneratedAppType.ASMX_Files Then
                    ' Get the virtual directory for ASPX files.
                    oIISSettings = New IISSettings(Me.c_oOptions.ProjectName, sDirectory & "UI")
                    ' The ASPX and ASMX cases differ only in the dialog title; both propose the UI
                    ' subfolder as the physical path and the project name as the directory name.
                    If oServer.GeneratedApplicationType = GeneratedAppType.ASPX_Files Then
                        oIISSettings.IISTitle = "Web Application"
                    Else
                        oIISSettings.IISTitle = "Web Service"
                    End If
                    ' The save waits here for the dialog. An empty DirectoryLocation ends
                    ' SaveSolution with Nothing before any object file of this server is written.
                    oIISSettings.ShowDialog()
                    Me.pc_sIISVirtualDirectory = oIISSettings.DirectoryLocation
                    If Me.pc_sIISVirtualDirectory.Trim = "" Then
                        Return Nothing
                    End If
                    oIISSettings = Nothing
                End If

                ' Remoting asks a second time, proposing the DAO subfolder and the project name
                ' plus DAO. The answer has to be known before CreateFiles, which substitutes it
                ' into facade and web service scripts.
                If Me.c_oOptions.CodeGenerationOptions.UseRemoting = True Then
                    ' Get the directory for vdir and stuff
                    oIISSettings = New IISSettings(Me.c_oOptions.ProjectName & "DAO", sDirectory & "DAO")
                    oIISSettings.IISTitle = "Remoting Data Access Objects"
                    oIISSettings.ShowDialog()
                    Me.c_sDAODirectory = oIISSettings.DirectoryLocation
                    If Me.c_sDAODirectory.Trim = "" Then
                        Return Nothing
                    End If
                    oIISSettings = Nothing
                End If

                ' Just save each table/view/stored procedure outside of our loop...
                For Each oDatabase In oServer.DatabaseCollection
                    ' Any existing .webinfo file of the UI project is deleted before files are
                    ' rewritten. For a project named Shop with a ProjectSuffix item of vbproj, the
                    ' file is UI\ShopUserInterface.vbproj.webinfo. The check repeats for each
                    ' database, but nothing in this class recreates the file.
                    If System.IO.File.Exists(sDirectory & "\UI\" & Me.c_oOptions.ProjectName & "UserInterface." & CodeSuffix(CodeType.ProjectSuffix) & ".webinfo") Then
                        System.IO.File.Delete(sDirectory & "\UI\" & Me.c_oOptions.ProjectName & "UserInterface." & CodeSuffix(CodeType.ProjectSuffix) & ".webinfo")
                    End If

                    ' Tables, views and stored functions all pass through the same steps. Each
                    ' becomes the BaseObject, CreateFiles writes its layer files and sets the
                    ' flags, and mobile forms follow when the server has a mobile app.
                    For Each oTable In oDatabase.Tables
                        oGenObject.BaseObject = oTable
                        ' Only save the script if the object was generated
                        Me.CreateFiles(oGenObject, sDirectory, oServer.GeneratedApplicationType, oOptions)
                        If oServer.MobileAppGenerated = True Then
                            CreateWirelessFiles(oGenObject, sDirectory)
                        End If
                    Next
                    For Each oView In oDatabase.Views
                        oGenObject.BaseObject = oView
                        ' Only save the script if the object was generated
                        Me.CreateFiles(oGenObject, sDirectory, oServer.GeneratedApplicationType, oOptions)
                        If oServer.MobileAppGenerated = True Then
                            CreateWirelessFiles(oGenObject, sDirectory)
                        End If
                    Next
                    For Each oStoredFunction In oDatabase.StoredFunctions
                        oGenObject.BaseObject = oStoredFunction
                        ' Only save the script if the object was generated
                        Me.CreateFiles(oGenObject, sDirectory, oServer.GeneratedApplicationType, oOptions)
                        If oServer.MobileAppGenerated = True Then
                            CreateWirelessFiles(oGenObject, sDirectory)
                        End If
                    Next

                    ' Save the types file for the current database - if it exists
                    If Me.c_oOptions.CodeGenerationOptions.UseTypes = True Then
                        ' A type script is written only when UseTypes is on and the script is
                        ' non-blank. Its name, the database name plus Types and the code suffix,
                        ' equals the asset that the Types project lists in CreateSolutionFile.
                        If oDatabase.TypeScript Is Nothing = False Then
                            If oDatabase.TypeScript.Trim <> "" Then
                                CreateDirectoryAndSubDirectory(sDirectory, "Types\")
                                CreateFile(sDirectory & "Types\", oDatabase.Name & "Types." & CodeSuffix(CodeType.CodeSuffix), oDatabase.TypeScript)
                            End If
                        End If
                    End If

                    ' Save the stored procedure file for the current database - if it exists
                    If oDatabase.StoredProcedureScript Is Nothing = False Then
                        ' Unlike the type script, an empty stored procedure script is still
                        ' written, because only Nothing is tested. The file goes to Scripts\ as
                        ' the database name plus Script.sql and is not listed in any project.
                        CreateDirectoryAndSubDirectory(sDirectory, "Scripts\")
                        CreateFile(sDirectory & "Scripts\", oDatabase.Name & "Script.sql", oDatabase.StoredProcedureScript)
                    End If

                Next

                ' Get a list of all created projects.....
                sProjectsGenerated = CreateSolutionFile(sDirectory, Me.c_oOptions.ProjectName, oServer, oOptions)

                ' Solution and project files are built only after every object of the server has
                ' been written, because CreateSolutionFile reads the c_b flags that CreateFiles
                ' set. The support files below are likewise written only when c_bUI shows that a
                ' UI folder exists.
                Select Case oServer.GeneratedApplicationType
                    Case GeneratedAppType.ASPX_Files
                        If Me.c_bUI = True Then
                            If oServer.MainFormScript Is Nothing = False Then
                                ' For ASPX servers, MainFormScript is saved as the stylesheet and
                                ' SupportingScript as Web.Config, matching the Styles.css and
                                ' Web.Config assets that AddASPXPages lists.
                                CreateFile(sDirectory & "UI\", "Styles.css", oServer.MainFormScript)
                            End If
                            If oServer.SupportingScript Is Nothing = False Then
                                CreateFile(sDirectory & "UI\", "Web.Config", oServer.SupportingScript)
                            End If
                        End If

                    Case GeneratedAppType.ASMX_Files
                        If Me.c_bUI = True Then
                            If oServer.SupportingScript Is Nothing = False Then
                                ' ASMX servers get only the Web.Config, matching the single
                                ' Web.Config asset that AddASMXPages appends.
                                CreateFile(sDirectory & "UI\", "Web.Config", oServer.SupportingScript)
                            End If
                        End If

                    ' WinForms output adds an MDI main form, an about form, a globals module and
                    ' Settings.xml, and copies the logo and the Excel template into UI\bin.
                    Case GeneratedAppType.WinForms

                        If Me.c_bUI = True Then
                            ' Create VBFiles
                            If oServer.MainFormScript Is Nothing = False Then
                                ' The file name mdi plus ProjectName has to match both the startup
                                ' object that CreateSolutionFile sets and the asset that
                                ' AddWindowsFiles appends, or the generated project points at a
                                ' missing form.
                                CreateFile(sDirectory & "UI\", "mdi" & Me.c_oOptions.ProjectName & "." & CodeSuffix(CodeType.CodeSuffix), oServer.MainFormScript)
                            End If

                            ' Create About Box File (if available)
                            If oServer.AboutScript Is Nothing = False Then
                                ' The about form is written only when AboutScript exists, the same
                                ' test AddWindowsFiles uses before listing it.
                                CreateFile(sDirectory & "UI\", c_oOptions.InterfaceGenerationOptions.FormPrefix & "About." & CodeSuffix(CodeType.CodeSuffix), oServer.AboutScript)
                            End If

                            ' Create Supporting Files
                            If oServer.SupportingScript Is Nothing = False Then
                                ' For WinForms, SupportingScript becomes the Globals module, while
                                ' web servers save the same script as Web.Config. The next step
                                ' writes Settings.xml into UI\bin without a check, relying on the
                                ' bin folder that CreateFiles makes together with UI\ for WinForms
                                ' forms.
                                CreateFile(sDirectory & "UI\", "Globals." & CodeSuffix(CodeType.CodeSuffix), oServer.SupportingScript)
                            End If

                            ' Create Settings File
                            CreateFile(sDirectory & "UI\bin\", "Settings.xml", CreateSettingsFile(oServer))

                            ' Copy Logo File for About box (if available)
                            If Me.c_oOptions.InterfaceGenerationOptions.LogoFilename <> "" Then
                                ' The logo is copied only when the source exists and no file of
                                ' that name is already in UI\bin, so an older logo there is kept.
                                ' GetLogoFileName returns the part from the last backslash on, for
                                ' example \logo.gif from C:\Art\logo.gif, so the target path holds
                                ' a doubled backslash, which Windows path handling accepts.
                                If System.IO.File.Exists(Me.c_oOptions.InterfaceGenerationOptions.LogoFilename) Then
                                    If Not System.IO.File.Exists(sDirectory & "UI\bin\" & GetLogoFileName()) Then
                                        System.IO.File.Copy(Me.c_oOptions.InterfaceGenerationOptions.LogoFilename, sDirectory & "UI\bin\" & GetLogoFileName())
                                    End If
                                End If
                            End If

                            ' Copy Excel Template file (if available)
                            If System.IO.File.Exists(Application.StartupPath & "\ExcelTemplate.xml") = True _
                                AndAlso System.IO.File.Exists(sDirectory & "UI\bin\ExcelTemplate.xml") = False _
                                Then
                                ' The Excel template from the application folder is copied only
                                ' when it exists there and no copy is yet in the output, so an
                                ' existing copy is never overwritten.
                                System.IO.File.Copy(Application.StartupPath & "\ExcelTemplate.xml", sDirectory & "UI\bin\ExcelTemplate.xml")
                            End If
                        End If

                End Select

                ' The mobile main form and module are written straight into Mobile\, a folder that
                ' CreateWirelessFiles makes only when some object carried MobileCode.
                If oServer.MobileAppGenerated = True Then
                    ' Create Visual Studio Mobile Files (if generated)
                    If oServer.MobileMainForm Is Nothing = False Then
                        ' Create Main Form File
                        CreateFile(sDirectory & "Mobile\", Me.c_oOptions.InterfaceGenerationOptions.FormPrefix & "Startup." & CodeSuffix(CodeType.CodeSuffix), oServer.MobileMainForm)
                    End If
                    If oServer.MobileModMain Is Nothing = False Then
                        ' Create Mod Main file
                        CreateFile(sDirectory & "Mobile\", "modMain." & CodeSuffix(CodeType.CodeSuffix), oServer.MobileModMain)
                    End If
                End If
            Next
            If Me.c_bBuildSolution = True Then
                Return sProjectsGenerated
            End If

        Catch ex As Exception
            ' Throw without an argument rethrows the same exception with its stack trace. Files
            ' already written for earlier servers or objects stay on disk.
            Throw
        End Try

    End Function
    '-----------------------------------------------------------------
    Private Function GetLogoFileName() As String
        ' Returns the file-name part including its leading backslash, or an empty string when no
        ' logo is set. A LogoFilename with no backslash makes LastIndexOf return -1, and Substring
        ' then throws ArgumentOutOfRangeException.
        Dim sLogoFileName As String = ""
        If Me.c_oOptions.InterfaceGenerationOptions.LogoFilename <> "" Then
            sLogoFileName = (Me.c_oOptions.InterfaceGenerationOptions.LogoFilename.Substring(Me.c_oOptions.InterfaceGenerationOptions.LogoFilename.LastIndexOf("\")))
        End If

        Return sLogoFileName

    End Function
    '-----------------------------------------------------------------
    Private Function CreateMobileSolutionFile(ByVal sProjectName As String, _
                                        ByVal oServer As ServersDLL.DataLayer.Server, _
                                        ByVal oOptions As GeneratorOptions.GeneratorOptions) As SolutionBuilder
        ' Builds a separate solution holding one mobile project for a server with a mobile app.
        ' The solution GUID is the template's MobileGUID item and the project GUID is new on each
        ' call. The project receives the web virtual directory, the web references from
        ' getMobileReferences and the asset list from AddMobileFiles. When no project is added,
        ' the function value is never assigned and the result is Nothing.
        Dim oProjectCollection As New ProjectCollection
        Dim sProjectGUID As String
        Dim sMobileProjectName As String
        Dim oMobileFiles As FileCollection
        Dim sMobileGUID As String = GetMobileGUID()
        Dim sVersion As String

        sProjectGUID = System.Guid.NewGuid.ToString


        sMobileProjectName = sProjectName & "MobileInterface"

        ' Only the exact option text .Net 2003 selects the first version string; any other value
        ' takes the second. CreateSolutionFile applies the same rule, so the two places must
        ' change together.
        If Me.c_oOptions.Version = ".Net 2003" Then
            sVersion = "7.10.3077"
        Else
            sVersion = "7.0.9466"
        End If

        If oServer.MobileAppGenerated = True Then
            oMobileFiles = New FileCollection
            AddMobileFiles(oServer, oMobileFiles, oOptions)
            ' AddMobileFiles always appends modMain and the startup form, so the count is at least
            ' two and the project is always added once the server has a mobile app.
            If oMobileFiles.Count <> 0 Then
                oProjectCollection.Add(New MobileProject(sVersion, sProjectGUID, sMobileProjectName, sMobileProjectName, c_oOptions, Me.pc_sIISVirtualDirectory, getMobileReferences(oServer, oOptions), oMobileFiles, sMobileProjectName, "Mobile\", c_oTemplate))
            End If
        End If


        If oProjectCollection.Count > 0 Then
            CreateMobileSolutionFile = New SolutionBuilder(sMobileGUID, oProjectCollection, c_oTemplate, Me.c_oOptions)
            ' The flag tells SaveSolution to return the path list instead of Nothing.
            Me.c_bBuildSolution = True
        End If


    End Function
    '-----------------------------------------------------------------
    Private Function CreateSolutionFile(ByVal bAddTypes As Boolean, _
                                        ByVal sProjectName As String, _
                                        ByVal oServer As ServersDLL.DataLayer.Server, _
                                        ByVal oOptions As GeneratorOptions.GeneratorOptions) As SolutionBuilder

        ' Create solution file in :- ProjectFolder\vbproj.sln
        ' Create VBProject Folder for each project
        ' Configure views files based on generated type
        Dim sOutputType As String
        ' Assembles the project set for one server, adding projects in the order UI, Types, DO,
        ' DAO, FO. A layer's project is added only when its c_b flag is set and its asset list is
        ' non-empty; the Types project instead depends on the databases' type scripts. The
        ' function value is assigned only at the end, so the result is Nothing when no project
        ' qualifies.
        Dim sVBFolder As String
        Dim sName As String
        Dim oProjectCollection As New ProjectCollection
        Dim sDAOGUID As String
        Dim sDataGUID As String
        Dim sFaciaGUID As String
        Dim sUIGUID As String
        Dim sTypesGUID As String
        Dim sSolutionGUID As String
        Dim bTypesGenerated As Boolean
        Dim sStartupObject As String
        Dim oReferenceCollection As ReferenceCollection
        Dim oAssetCollection As FileCollection
        Dim sVersion As String

        If Me.c_oOptions.Version = ".Net 2003" Then
            sVersion = "7.10.3077"
        Else
            sVersion = "7.0.9466"
        End If

        ' Build Solution File
        ' Types
        sTypesGUID = System.Guid.NewGuid.ToString
        ' Each layer GUID is generated before any project or reference is built, so every
        ' Reference made below points at the GUID its target project receives. The solution GUID
        ' is the fixed SolutionGUID template item rather than a new value.
        sSolutionGUID = GetSolutionGUID()

        ' Data Objects
        sDataGUID = System.Guid.NewGuid.ToString()

        ' Data Access Objects
        sDAOGUID = System.Guid.NewGuid.ToString()

        ' Faciaobjects
        sFaciaGUID = System.Guid.NewGuid.ToString()

        ' User Interface
        sUIGUID = System.Guid.NewGuid.ToString()

        ' Check to see if types has been generated...if so add to collection
        bTypesGenerated = False
        ' The UI project exists only when CreateFiles wrote UI files. WinForms and ASPX interfaces
        ' reference the facade and data object projects, while ASMX services reference the data
        ' access project instead.
        If Me.c_bUI = True Then
            ' Build Projects
            Select Case oServer.GeneratedApplicationType
                Case GeneratedAppType.WinForms
                    ' For example, ProjectName Shop gives the startup object
                    ' ShopUserInterface.mdiShop and the project name ShopUserInterface, matching
                    ' the mdiShop file that SaveSolution writes.
                    sStartupObject = sProjectName & "UserInterface." & "mdi" & sProjectName
                    sOutputType = "WinExe"
                    sVBFolder = "UI\"
                    sName = sProjectName & "UserInterface"
                    oAssetCollection = New FileCollection

                    oReferenceCollection = New ReferenceCollection
                    ' Only add types if we have to!
                    If bAddTypes = True Then
                        oReferenceCollection.Add(New Reference("Types", sTypesGUID, sSolutionGUID, c_oOptions))
                    End If
                    oReferenceCollection.Add(New Reference(sProjectName & "FaciaObjects", sFaciaGUID, sSolutionGUID, c_oOptions))
                    oReferenceCollection.Add(New Reference(sProjectName & "DataObjects", sDataGUID, sSolutionGUID, c_oOptions))
                    Call Me.AddWindowsFiles(oServer, oAssetCollection)
                    ' AddWindowsFiles always appends the MDI form, so the count is never zero in
                    ' this branch.
                    If oAssetCollection.Count <> 0 Then
                        oProjectCollection.Add(New Project(sVersion, sUIGUID, sName, sName, sStartupObject, oReferenceCollection, oAssetCollection, sOutputType, sVBFolder, sName, "UI\", c_oTemplate, c_oOptions))
                    End If

                Case GeneratedAppType.ASPX_Files
                    sOutputType = "web"
                    ' Web projects take the virtual directory from the dialog as their folder.
                    ' sStartupObject has not been assigned on this path, so Nothing is passed to
                    ' Project for ASPX and ASMX.
                    sVBFolder = Me.pc_sIISVirtualDirectory
                    sName = sProjectName & "UserInterface"
                    oAssetCollection = New FileCollection

                    oReferenceCollection = New ReferenceCollection
                    ' Only add types if we have to!
                    If bAddTypes = True Then
                        oReferenceCollection.Add(New Reference("Types", sTypesGUID, sSolutionGUID, c_oOptions))
                    End If
                    oReferenceCollection.Add(New Reference(sProjectName & "FaciaObjects", sFaciaGUID, sSolutionGUID, c_oOptions))
                    oReferenceCollection.Add(New Reference(sProjectName & "DataObjects", sDataGUID, sSolutionGUID, c_oOptions))
                    Call Me.AddASPXPages(oServer, oAssetCollection, oOptions)
                    ' AddASPXPages always appends Styles.css and Web.Config, so an ASPX UI project
                    ' is always added when c_bUI is set.
                    If oAssetCollection.Count <> 0 Then
                        oProjectCollection.Add(New Project(sVersion, sUIGUID, sName, sName, sStartupObject, oReferenceCollection, oAssetCollection, sOutputType, sVBFolder, sName, "UI\", c_oTemplate, c_oOptions))
                    End If

                Case GeneratedAppType.ASMX_Files
                    sOutputType = "web"
                    sVBFolder = Me.pc_sIISVirtualDirectory
                    ' The services project is named ProjectName plus Services, for example
                    ' ShopServices, not UserInterface as in the other two branches.
                    sName = sProjectName & "Services"
                    oAssetCollection = New FileCollection

                    oReferenceCollection = New ReferenceCollection
                    ' Only add types if we have to!
                    If bAddTypes = True Then
                        oReferenceCollection.Add(New Reference("Types", sTypesGUID, sSolutionGUID, c_oOptions))
                    End If

                    oReferenceCollection.Add(New Reference(sProjectName & "DataAccessObjects", sDAOGUID, sSolutionGUID, c_oOptions))
                    Call Me.AddASMXPages(oServer, oAssetCollection, oOptions)
                    If oAssetCollection.Count <> 0 Then
                        oProjectCollection.Add(New Project(sVersion, sUIGUID, sName, sName, sStartupObject, oReferenceCollection, oAssetCollection, sOutputType, sVBFolder, sName, "UI\", c_oTemplate, c_oOptions))
                    End If
                Case Else

            End Select
        End If

        ' The Types project is built from the databases' type scripts directly and is added only
        ' when at least one script is non-blank. The Types reference is given to the other
        ' projects whenever bAddTypes is True, whether or not this project is added.
        If bAddTypes = True Then
            sStartupObject = ""

            sOutputType = "Library"
            sVBFolder = "Types\"
            sName = sProjectName & "Types"
            oAssetCollection = New FileCollection

            oReferenceCollection = New ReferenceCollection

            Dim oDatabase As Database

            For Each oDatabase In oServer.DatabaseCollection
                If oDatabase.TypeScript Is Nothing = False Then
                    If oDatabase.TypeScript.Trim <> "" Then
                        ' This asset name has to equal the file SaveSolution writes for the type
                        ' script: the database name, Types, a dot and the code suffix.
                        oAssetCollection.Add(New VBFile(oDatabase.Name & "Types." & CodeSuffix(CodeType.CodeSuffix), "Code", c_oOptions))
                        bTypesGenerated = True
                    End If
                End If
            Next

            If bTypesGenerated = True Then
                oProjectCollection.Add(New Project(sVersion, sTypesGUID, sName, sName, sStartupObject, oReferenceCollection, oAssetCollection, sOutputType, sVBFolder, sName, sVBFolder, c_oTemplate, c_oOptions))
            End If

        End If

        ' The data object and data access projects reference only Types. The facade project
        ' references both, so the reference chain runs from the UI through FO to DAO and DO.
        If Me.c_bDO = True Then
            sStartupObject = ""
            sOutputType = "Library"
            sVBFolder = "DO\"
            sName = sProjectName & "DataObjects"
            oAssetCollection = New FileCollection

            oReferenceCollection = New ReferenceCollection

            ' Only add types if we have to!
            If bAddTypes = True Then
                oReferenceCollection.Add(New Reference("Types", sTypesGUID, sSolutionGUID, c_oOptions))
            End If


            ' AddDataObjects lists every object whose DataObject is set, under the same names
            ' CreateFiles used in DO\.
            Call Me.AddDataObjects(oServer, oAssetCollection)
            If oAssetCollection.Count <> 0 Then
                oProjectCollection.Add(New Project(sVersion, sDataGUID, sName, sName, sStartupObject, oReferenceCollection, oAssetCollection, sOutputType, sVBFolder, sName, sVBFolder, c_oTemplate, c_oOptions))
            End If
        End If

        If Me.c_bDAO = True Then
            sStartupObject = ""
            sOutputType = "Library"
            sVBFolder = "DAO\"
            sName = sProjectName & "DataAccessObjects"
            oAssetCollection = New FileCollection

            oReferenceCollection = New ReferenceCollection

            ' Only add types if we have to!
            If bAddTypes = True Then
                oReferenceCollection.Add(New Reference("Types", sTypesGUID, sSolutionGUID, c_oOptions))
            End If


            ' The DAO list can include the remoting Web.Config in addition to the code files.
            Call Me.AddDataAccessObjects(oServer, oAssetCollection)
            If oAssetCollection.Count <> 0 Then
                oProjectCollection.Add(New Project(sVersion, sDAOGUID, sName, sName, sStartupObject, oReferenceCollection, oAssetCollection, sOutputType, sVBFolder, sName, sVBFolder, c_oTemplate, c_oOptions))
            End If
        End If

        If Me.c_bFO = True Then
            sStartupObject = ""
            sOutputType = "Library"
            sVBFolder = "FO\"
            sName = sProjectName & "FaciaObjects"
            oAssetCollection = New FileCollection

            oReferenceCollection = New ReferenceCollection

            ' Only add types if we have to!
            If bAddTypes = True Then
                oReferenceCollection.Add(New Reference("Types", sTypesGUID, sSolutionGUID, c_oOptions))
            End If

            ' The facade references the data access and data object projects by the GUIDs
            ' generated at the top, which those projects receive only if they are added above.
            oReferenceCollection.Add(New Reference(sProjectName & "DataAccessObjects", sDAOGUID, sSolutionGUID, c_oOptions))
            oReferenceCollection.Add(New Reference(sProjectName & "DataObjects", sDataGUID, sSolutionGUID, c_oOptions))

            Call Me.AddFaciaObjects(oServer, oAssetCollection)
            If oAssetCollection.Count <> 0 Then
                oProjectCollection.Add(New Project(sVersion, sFaciaGUID, sName, sName, sStartupObject, oReferenceCollection, oAssetCollection, sOutputType, sVBFolder, sName, sVBFolder, c_oTemplate, c_oOptions))
            End If
        End If
        ' Create Solution File


        If oProjectCollection.Count > 0 Then
            ' Returns Nothing when every layer was skipped, because the function value is assigned
            ' only here.
            CreateSolutionFile = New SolutionBuilder(sSolutionGUID, oProjectCollection, c_oTemplate, Me.c_oOptions)
            Me.c_bBuildSolution = True
        End If
    End Function
    '-----------------------------------------------------------------
    Private Function CreateSolutionFile(ByVal sDirectory As String, _
                                        ByVal sName As String, _
                                        ByVal oServer As ServersDLL.DataLayer.Server, _
                                        ByVal oOptions As GeneratorOptions.GeneratorOptions) As String()
        ' Writes every project file and the .sln for the server, then the mobile solution, and
        ' returns their paths. Paths are collected as lines ending in vbCrLf and split on carriage
        ' return. Two solutions A and B give A.sln, then an entry starting with a line feed before
        ' B.sln, then an entry holding only a line feed; with no solution the result is a single
        ' empty string.
        Dim oSolution As System.IO.FileStream
        Dim oProject As Project
        Dim oSolutionBuilder As SolutionBuilder
        Dim sXMLString As String
        Dim sProjectList As String = ""

        ' The Boolean first argument selects the other overload. Passing UseTypes decides whether
        ' Types references and the Types project are considered at all.
        oSolutionBuilder = Me.CreateSolutionFile(Me.c_oOptions.CodeGenerationOptions.UseTypes, sName, oServer, oOptions)

        If oSolutionBuilder Is Nothing = False Then

            For Each oProject In oSolutionBuilder.Projects
                ' FileMode.Create overwrites an existing file but does not create folders, so each
                ' project's folder must already exist from CreateFiles. Project and solution text
                ' is encoded as ASCII, where characters outside that range become question marks,
                ' unlike the UTF-8 used by CreateFile.
                oSolution = New FileStream(sDirectory & oProject.RelativeFile, FileMode.Create)
                sXMLString = oProject.GetXML
                oSolution.Write(Encoding.ASCII.GetBytes(sXMLString), 0, Encoding.ASCII.GetByteCount(sXMLString))
                oSolution.Close()
            Next

            If oSolutionBuilder.Projects.Count <> 0 Then
                ' The main solution sits in the output root as the project name plus .sln, for
                ' example C:\Out\Shop.sln.
                oSolution = New FileStream(sDirectory & sName & ".sln", FileMode.Create)
                sXMLString = oSolutionBuilder.GetXML
                oSolution.Write(Encoding.ASCII.GetBytes(sXMLString), 0, Encoding.ASCII.GetByteCount(sXMLString))
                oSolution.Close()
                sProjectList = sProjectList & sDirectory & sName & ".sln" & vbCrLf
            End If
        End If

        ' The mobile solution is built and written separately from the main one, and its path is
        ' appended to the same list.
        If oServer.MobileAppGenerated = True Then
            ' Create Solution File...

            oSolutionBuilder = Me.CreateMobileSolutionFile(sName, oServer, oOptions)

            If oSolutionBuilder Is Nothing = False Then

                For Each oProject In oSolutionBuilder.Projects
                    oSolution = New FileStream(sDirectory & oProject.RelativeFile, FileMode.Create)
                    sXMLString = oProject.GetXML
                    oSolution.Write(Encoding.ASCII.GetBytes(sXMLString), 0, Encoding.ASCII.GetByteCount(sXMLString))
                    oSolution.Close()
                Next
                If oSolutionBuilder.Projects.Count <> 0 Then
                    ' oProject still holds the last project of the loop above. With its single
                    ' mobile project, the mobile solution lands in that project's RelativePath,
                    ' with the same file name as the main solution but in a different folder.
                    oSolution = New FileStream(sDirectory & oProject.RelativePath & sName & ".sln", FileMode.Create)
                    sXMLString = oSolutionBuilder.GetXML
                    oSolution.Write(Encoding.ASCII.GetBytes(sXMLString), 0, Encoding.ASCII.GetByteCount(sXMLString))
                    oSolution.Close()
                    sProjectList = sProjectList & sDirectory & oProject.RelativePath & sName & ".sln" & vbCrLf
                End If


            End If
        End If
        Return sProjectList.Split(Chr(13))
    End Function
    '-----------------------------------------------------------------
    Private Function CreateSettingsFile(ByVal oServer As ServersDLL.DataLayer.Server) As String
        ' Builds Settings.xml by string concatenation, with one connectionString element per
        ' database holding its lower-cased name and its connection string minus any Provider part.
        ' For example, database Sales gives <name>sales</name>. Values are inserted as they are,
        ' without XML escaping.
        Dim sXMLString As String = "<applicationSettings>" & vbCrLf
        Dim oDatabase As Database
        For Each oDatabase In oServer.DatabaseCollection
            sXMLString = sXMLString & "  <connectionString>" & vbCrLf
            sXMLString = sXMLString & "      <name>" & oDatabase.Name.ToLower & "</name>" & vbCrLf
            sXMLString = sXMLString & "      <string>" & StripProviderFromConnectionString(oDatabase.ConnectionString.ConnectionString) & "</string>" & vbCrLf
            sXMLString = sXMLString & "    </connectionString>" & vbCrLf
        Next

        sXMLString = sXMLString & "</applicationSettings>"
        Return sXMLString
    End Function
    '-----------------------------------------------------------------
    Private Sub CreateDirectoryAndSubDirectory(ByVal sDirectory As String, ByVal sSubDirectory As String)
        ' Creates the base folder and then the subfolder when missing. sSubDirectory is appended
        ' directly, so C:\Out\ plus DAO\ gives C:\Out\DAO\. Directory.CreateDirectory also builds
        ' any missing parent folders.
        If Directory.Exists(sDirectory) = False Then
            Directory.CreateDirectory(sDirectory)
        End If
        If Directory.Exists(sDirectory & sSubDirectory) = False Then
            Directory.CreateDirectory(sDirectory & sSubDirectory)
        End If
    End Sub
    '-----------------------------------------------------------------
    Public Sub CreateFile(ByVal sDirectory As String, ByVal sFileName As String, ByVal sScript As String)
        ' FileMode.Create replaces an existing file, and the target directory must already
        ' exist. sScript must not be Nothing, since Encoding.GetBytes throws on null. Text is
        ' written as UTF-8, so a region or author name such as "Méthodes" keeps its accent.
        Dim oFileTarget As System.IO.FileStream
        oFileTarget = New FileStream(sDirectory & sFileName, FileMode.Create)
        oFileTarget.Write(Encoding.UTF8.GetBytes(sScript), 0, Encoding.UTF8.GetByteCount(sScript))
        oFileTarget.Close()
    End Sub
    '-----------------------------------------------------------------
    Private Function getMobileReferences(ByVal oServer As ServersDLL.DataLayer.Server, _
                                        ByVal oOptions As GeneratorOptions.GeneratorOptions) As WebReferenceCollection
        ' Lists one web reference per table, view or stored function whose web service code-behind
        ' is non-blank, across all databases and named by GenerateName. The mobile project
        ' receives this list together with its files.
        Dim oMobileReferenceCollection As New WebReferenceCollection

        'ASMX Web Services Generated for Views, Tables and Stored Functions.....
        Dim oDatabase As Database
        Dim oTable As Table
        Dim oView As View
        Dim oStoredFunction As StoredFunction

        For Each oDatabase In oServer.DatabaseCollection
            For Each oTable In oDatabase.Tables
                ' Both a Nothing code-behind and a whitespace-only code-behind are skipped.
                ' WebServices itself is read without a Nothing check, so each object is expected
                ' to carry one.
                If oTable.WebServices.CodeBehind Is Nothing = False Then
                    If oTable.WebServices.CodeBehind.Trim <> "" Then
                        oMobileReferenceCollection.Add(New WebReference(oTable.GenerateName, oOptions))
                    End If
                End If
            Next
            For Each oView In oDatabase.Views
                If oView.WebServices.CodeBehind Is Nothing = False Then
                    If oView.WebServices.CodeBehind.Trim <> "" Then
                        oMobileReferenceCollection.Add(New WebReference(oView.GenerateName, oOptions))
                    End If
                End If
            Next
            For Each oStoredFunction In oDatabase.StoredFunctions
                If oStoredFunction.WebServices.CodeBehind Is Nothing = False Then
                    If oStoredFunction.WebServices.CodeBehind.Trim <> "" Then
                        oMobileReferenceCollection.Add(New WebReference(oStoredFunction.GenerateName, oOptions))
                    End If
                End If
            Next

        Next
        Return oMobileReferenceCollection
    End Function
    '-----------------------------------------------------------------

#Region "ASPX Asset Collection Functions"
    ''' <summary>
    ''' For each object with web services, lists three mobile forms: the data form, a Filter form
    ''' and a Locate form. For example, prefix frm and name Customer give frmCustomer,
    ''' frmFilterCustomer and frmLocateCustomer with the code suffix. modMain and the startup form
    ''' follow once at the end, matching the files SaveSolution writes into Mobile\.
    ''' </summary>
    Private Sub AddMobileFiles(ByVal oServer As ServersDLL.DataLayer.Server, ByRef oAssetCollection As FileCollection, ByVal oOptions As GeneratorOptions.GeneratorOptions)
        Dim oDatabase As Database
        Dim oTable As Table
        Dim oView As View
        Dim oStoredFunction As StoredFunction
        For Each oDatabase In oServer.DatabaseCollection
            For Each oTable In oDatabase.Tables
                ' Add User Interface Item
                If oTable.WebServices Is Nothing = False Then
                    oAssetCollection.Add(New VBFile(c_oOptions.InterfaceGenerationOptions.FormPrefix & oTable.GenerateName & "." & CodeSuffix(CodeType.CodeSuffix), "Form", oOptions))
                    oAssetCollection.Add(New VBFile(c_oOptions.InterfaceGenerationOptions.FormPrefix & "Filter" & oTable.GenerateName & "." & CodeSuffix(CodeType.CodeSuffix), "Form", oOptions))
                    oAssetCollection.Add(New VBFile(c_oOptions.InterfaceGenerationOptions.FormPrefix & "Locate" & oTable.GenerateName & "." & CodeSuffix(CodeType.CodeSuffix), "Form", oOptions))
                End If
            Next
            For Each oView In oDatabase.Views
                ' Add User Interface Item
                If oView.WebServices Is Nothing = False Then
                    oAssetCollection.Add(New VBFile(c_oOptions.InterfaceGenerationOptions.FormPrefix & oView.GenerateName & "." & CodeSuffix(CodeType.CodeSuffix), "Form", oOptions))
                    oAssetCollection.Add(New VBFile(c_oOptions.InterfaceGenerationOptions.FormPrefix & "Filter" & oView.GenerateName & "." & CodeSuffix(CodeType.CodeSuffix), "Form", oOptions))
                    oAssetCollection.Add(New VBFile(c_oOptions.InterfaceGenerationOptions.FormPrefix & "Locate" & oView.GenerateName & "." & CodeSuffix(CodeType.CodeSuffix), "Form", oOptions))
                End If
            Next
            For Each oStoredFunction In oDatabase.StoredFunctions
                ' Add User Interface Item
                If oStoredFunction.WebServices Is Nothing = False Then
                    oAssetCollection.Add(New VBFile(c_oOptions.InterfaceGenerationOptions.FormPrefix & oStoredFunction.GenerateName & "." & CodeSuffix(CodeType.CodeSuffix), "Form", oOptions))
                    oAssetCollection.Add(New VBFile(c_oOptions.InterfaceGenerationOptions.FormPrefix & "Filter" & oStoredFunction.GenerateName & "." & CodeSuffix(CodeType.CodeSuffix), "Form", oOptions))
                    oAssetCollection.Add(New VBFile(c_oOptions.InterfaceGenerationOptions.FormPrefix & "Locate" & oStoredFunction.GenerateName & "." & CodeSuffix(CodeType.CodeSuffix), "Form", oOptions))
                End If
            Next

        Next
        oAssetCollection.Add(New VBFile("modMain." & CodeSuffix(CodeType.CodeSuffix), "Code", c_oOptions))
        oAssetCollection.Add(New VBFile(c_oOptions.InterfaceGenerationOptions.FormPrefix & "Startup." & CodeSuffix(CodeType.CodeSuffix), "Code", c_oOptions))
    End Sub
    ''' <summary>
    ''' Each object with web services contributes an .asmx page and its code-behind, the second
    ''' linked to the first by name, for example Customer.asmx and Customer.asmx plus the code
    ''' suffix; one Web.Config closes the list. No form prefix is used, matching the names
    ''' CreateFiles writes for ASMX.
    ''' </summary>
    Private Sub AddASMXPages(ByVal oServer As ServersDLL.DataLayer.Server, ByRef oAssetCollection As FileCollection, ByVal oOptions As GeneratorOptions.GeneratorOptions)
        Dim oDatabase As Database
        Dim oTable As Table
        Dim oView As View
        Dim oStoredFunction As StoredFunction
        For Each oDatabase In oServer.DatabaseCollection
            For Each oTable In oDatabase.Tables
                ' Add User Interface Item
                If oTable.WebServices Is Nothing = False Then
                    oAssetCollection.Add(New ASPXFile(oTable.GenerateName & ".asmx", oOptions))
                    oAssetCollection.Add(New ASPXVBFile(oTable.GenerateName & ".asmx." & CodeSuffix(CodeType.CodeSuffix), oTable.GenerateName & ".asmx", oOptions))
                End If
            Next
            For Each oView In oDatabase.Views
                ' Add User Interface Item
                If oView.WebServices Is Nothing = False Then
                    oAssetCollection.Add(New ASPXFile(oView.GenerateName & ".asmx", oOptions))
                    oAssetCollection.Add(New ASPXVBFile(oView.GenerateName & ".asmx." & CodeSuffix(CodeType.CodeSuffix), oView.GenerateName & ".asmx", oOptions))
                End If
            Next
            For Each oStoredFunction In oDatabase.StoredFunctions
                ' Add User Interface Item
                If oStoredFunction.WebServices Is Nothing = False Then
                    oAssetCollection.Add(New ASPXFile(oStoredFunction.GenerateName & ".asmx", oOptions))
                    oAssetCollection.Add(New ASPXVBFile(oStoredFunction.GenerateName & ".asmx." & CodeSuffix(CodeType.CodeSuffix), oStoredFunction.GenerateName & ".asmx", oOptions))
                End If
            Next

        Next
        oAssetCollection.Add(New ASPXFile("Web.Config", c_oOptions))

    End Sub

    ''' <summary>
    ''' Edit pages come from UserInterfaceObject and Locate pages from FindUserInterfaceObject. Each
    ''' is listed as an .aspx file plus its code-behind, with the form prefix, as CreateFiles writes
    ''' them. Styles.css and Web.Config are appended whether or not any page was listed.
    ''' </summary>
    Private Sub AddASPXPages(ByVal oServer As ServersDLL.DataLayer.Server, ByRef oAssetCollection As FileCollection, ByVal oOptions As GeneratorOptions.GeneratorOptions)
        Dim oDatabase As Database
        Dim oTable As Table
        Dim oView As View
        Dim oStoredFunction As StoredFunction
        For Each oDatabase In oServer.DatabaseCollection
            For Each oTable In oDatabase.Tables
                ' Add User Interface Item
                If oTable.UserInterfaceObject Is Nothing = False Then
                    oAssetCollection.Add(New ASPXFile(oOptions.InterfaceGenerationOptions.FormPrefix & oTable.GenerateName & ".aspx", oOptions))
                    oAssetCollection.Add(New ASPXVBFile(oOptions.InterfaceGenerationOptions.FormPrefix & oTable.GenerateName & ".aspx." & CodeSuffix(CodeType.CodeSuffix), oOptions.InterfaceGenerationOptions.FormPrefix & oTable.GenerateName & ".aspx", oOptions))
                End If
                If oTable.FindUserInterfaceObject Is Nothing = False Then
                    oAssetCollection.Add(New ASPXFile(oOptions.InterfaceGenerationOptions.FormPrefix & "Locate" & oTable.GenerateName & ".aspx", oOptions))
                    oAssetCollection.Add(New ASPXVBFile(oOptions.InterfaceGenerationOptions.FormPrefix & "Locate" & oTable.GenerateName & ".aspx." & CodeSuffix(CodeType.CodeSuffix), oOptions.InterfaceGenerationOptions.FormPrefix & "Locate" & oTable.GenerateName & ".aspx", oOptions))
                End If
            Next
            For Each oView In oDatabase.Views
                ' Add User Interface Item
                If oView.UserInterfaceObject Is Nothing = False Then
                    oAssetCollection.Add(New ASPXFile(oOptions.InterfaceGenerationOptions.FormPrefix & oView.GenerateName & ".aspx", oOptions))
                    oAssetCollection.Add(New ASPXVBFile(oOptions.InterfaceGenerationOptions.FormPrefix & oView.GenerateName & ".aspx." & CodeSuffix(CodeType.CodeSuffix), oOptions.InterfaceGenerationOptions.FormPrefix & oView.GenerateName & ".aspx", oOptions))
                End If
                If oView.FindUserInterfaceObject Is Nothing = False Then
                    oAssetCollection.Add(New ASPXFile(oOptions.InterfaceGenerationOptions.FormPrefix & "Locate" & oView.GenerateName & ".aspx", oOptions))
                    oAssetCollection.Add(New ASPXVBFile(oOptions.InterfaceGenerationOptions.FormPrefix & "Locate" & oView.GenerateName & ".aspx." & CodeSuffix(CodeType.CodeSuffix), oOptions.InterfaceGenerationOptions.FormPrefix & "Locate" & oView.GenerateName & ".aspx", oOptions))
                End If
            Next
            For Each oStoredFunction In oDatabase.StoredFunctions
                ' Add User Interface Item
                If oStoredFunction.UserInterfaceObject Is Nothing = False Then
                    oAssetCollection.Add(New ASPXFile(oOptions.InterfaceGenerationOptions.FormPrefix & oStoredFunction.GenerateName & ".aspx", oOptions))
                    oAssetCollection.Add(New ASPXVBFile(oOptions.InterfaceGenerationOptions.FormPrefix & oStoredFunction.GenerateName & ".aspx." & CodeSuffix(CodeType.CodeSuffix), oOptions.InterfaceGenerationOptions.FormPrefix & oStoredFunction.GenerateName & ".aspx", oOptions))
                End If
                If oStoredFunction.FindUserInterfaceObject Is Nothing = False Then
                    oAssetCollection.Add(New ASPXFile(oOptions.InterfaceGenerationOptions.FormPrefix & "Locate" & oStoredFunction.GenerateName & ".aspx", oOptions))
                    oAssetCollection.Add(New ASPXVBFile(oOptions.InterfaceGenerationOptions.FormPrefix & "Locate" & oStoredFunction.GenerateName & ".aspx." & CodeSuffix(CodeType.CodeSuffix), oOptions.InterfaceGenerationOptions.FormPrefix & "Locate" & oStoredFunction.GenerateName & ".aspx", oOptions))
                End If
            Next

        Next
        oAssetCollection.Add(New ASPXFile("Styles.css", oOptions))
        oAssetCollection.Add(New ASPXFile("Web.Config", oOptions))

    End Sub


    ''' <summary>
    ''' About and Globals are listed only when their scripts exist, the same tests SaveSolution uses
    ''' before writing them. Form files follow the UI objects, and the MDI form is always appended
    ''' last. The .resx files that CreateFiles writes are not listed here.
    ''' </summary>
    Private Sub AddWindowsFiles(ByVal oServer As ServersDLL.DataLayer.Server, ByRef oAssetCollection As FileCollection)
        If oServer.AboutScript Is Nothing = False Then
            oAssetCollection.Add(New VBFile(c_oOptions.InterfaceGenerationOptions.FormPrefix & "About." & CodeSuffix(CodeType.CodeSuffix), "Code", c_oOptions))
        End If
        If oServer.SupportingScript Is Nothing = False Then
            oAssetCollection.Add(New VBFile("Globals." & CodeSuffix(CodeType.CodeSuffix), "Code", c_oOptions))
        End If
        Dim oDatabase As Database
        Dim oTable As Table
        Dim oView As View
        Dim oStoredFunction As StoredFunction
        For Each oDatabase In oServer.DatabaseCollection
            For Each oTable In oDatabase.Tables
                ' Add User Interface Item
                If oTable.UserInterfaceObject Is Nothing = False Then
                    oAssetCollection.Add(New VBFile(c_oOptions.InterfaceGenerationOptions.FormPrefix & oTable.GenerateName & "." & CodeSuffix(CodeType.CodeSuffix), "Code", c_oOptions))
                End If
                If oTable.FindUserInterfaceObject Is Nothing = False Then
                    oAssetCollection.Add(New VBFile(c_oOptions.InterfaceGenerationOptions.FormPrefix & "Locate" & oTable.GenerateName & "." & CodeSuffix(CodeType.CodeSuffix), "Code", c_oOptions))
                End If
            Next
            For Each oView In oDatabase.Views
                ' Add User Interface Item
                If oView.UserInterfaceObject Is Nothing = False Then
                    oAssetCollection.Add(New VBFile(c_oOptions.InterfaceGenerationOptions.FormPrefix & oView.GenerateName & "." & CodeSuffix(CodeType.CodeSuffix), "Code", c_oOptions))
                End If
                If oView.FindUserInterfaceObject Is Nothing = False Then
                    oAssetCollection.Add(New VBFile(c_oOptions.InterfaceGenerationOptions.FormPrefix & "Locate" & oView.GenerateName & "." & CodeSuffix(CodeType.CodeSuffix), "Code", c_oOptions))
                End If
            Next
            For Each oStoredFunction In oDatabase.StoredFunctions
                ' Add User Interface Item
                If oStoredFunction.UserInterfaceObject Is Nothing = False Then
                    oAssetCollection.Add(New VBFile(c_oOptions.InterfaceGenerationOptions.FormPrefix & oStoredFunction.GenerateName & "." & CodeSuffix(CodeType.CodeSuffix), "Code", c_oOptions))
                End If
                If oStoredFunction.FindUserInterfaceObject Is Nothing = False Then
                    oAssetCollection.Add(New VBFile(c_oOptions.InterfaceGenerationOptions.FormPrefix & "Locate" & oStoredFunction.GenerateName & "." & CodeSuffix(CodeType.CodeSuffix), "Code", c_oOptions))
                End If
            Next

        Next
        oAssetCollection.Add(New VBFile("mdi" & c_oOptions.ProjectName & "." & CodeSuffix(CodeType.CodeSuffix), "Code", c_oOptions))
    End Sub


#End Region

#Region "Data Object Asset Collection Functions"
    '-----------------------------------------------------------------
    Private Sub AddDataObjects(ByVal oServer As ServersDLL.DataLayer.Server, ByRef oAssetCollection As FileCollection)
        ' Lists the GenerateName plus code suffix of every object with a data object, the same
        ' name CreateFiles writes into DO\. The DAO and facade routines below follow the same
        ' pattern with their own objects and folders.
        Dim oDatabase As Database
        Dim oTable As Table
        Dim oView As View
        Dim oStoredFunction As StoredFunction
        For Each oDatabase In oServer.DatabaseCollection
            For Each oTable In oDatabase.Tables
                If oTable.DataObject Is Nothing = False Then
                    oAssetCollection.Add(New VBFile(oTable.GenerateName & "." & CodeSuffix(CodeType.CodeSuffix), "Code", c_oOptions))
                End If
            Next
            For Each oView In oDatabase.Views
                If oView.DataObject Is Nothing = False Then
                    oAssetCollection.Add(New VBFile(oView.GenerateName & "." & CodeSuffix(CodeType.CodeSuffix), "Code", c_oOptions))
                End If
            Next
            For Each oStoredFunction In oDatabase.StoredFunctions
                If oStoredFunction.DataObject Is Nothing = False Then
                    oAssetCollection.Add(New VBFile(oStoredFunction.GenerateName & "." & CodeSuffix(CodeType.CodeSuffix), "Code", c_oOptions))
                End If
            Next

        Next

    End Sub
#End Region

#Region "Data Access Object Asset Collection Functions"
    '-----------------------------------------------------------------
    Private Sub AddDataAccessObjects(ByVal oServer As ServersDLL.DataLayer.Server, ByRef oAssetCollection As FileCollection)
        Dim oDatabase As Database
        Dim oTable As Table
        Dim oView As View
        Dim oStoredFunction As StoredFunction
        For Each oDatabase In oServer.DatabaseCollection
            For Each oTable In oDatabase.Tables
                ' A data access file is listed only when DataAccesObject is set, the same
                ' condition under which CreateFiles writes it into DAO\.
                If oTable.DataAccesObject Is Nothing = False Then
                    oAssetCollection.Add(New VBFile(oTable.GenerateName & "." & CodeSuffix(CodeType.CodeSuffix), "Code", c_oOptions))
                End If
            Next
            For Each oView In oDatabase.Views
                If oView.DataAccesObject Is Nothing = False Then
                    oAssetCollection.Add(New VBFile(oView.GenerateName & "." & CodeSuffix(CodeType.CodeSuffix), "Code", c_oOptions))
                End If
            Next
            For Each oStoredFunction In oDatabase.StoredFunctions
                If oStoredFunction.DataAccesObject Is Nothing = False Then
                    oAssetCollection.Add(New VBFile(oStoredFunction.GenerateName & "." & CodeSuffix(CodeType.CodeSuffix), "Code", c_oOptions))
                End If
            Next
            ' The test sits inside the database loop, so the remoting Web.Config is listed once
            ' per database; two databases give two entries with the same name.
            If oServer.DatabaseCollection.RemotingWebConfig.Trim <> "" Then
                ' Add the remoting Web Config...
                oAssetCollection.Add(New ConfigFile("Web.Config", c_oOptions))
            End If
        Next

    End Sub
#End Region

#Region "Faciaobject Asset Collection Functions"
    '-----------------------------------------------------------------
    Private Sub AddFaciaObjects(ByVal oServer As ServersDLL.DataLayer.Server, ByRef oAssetCollection As FileCollection)
        Dim oDatabase As Database
        Dim oTable As Table
        Dim oView As View
        Dim oStoredFunction As StoredFunction
        For Each oDatabase In oServer.DatabaseCollection
            For Each oTable In oDatabase.Tables
                ' Facade files use the same names as the DO and DAO files; they are told apart
                ' only by their FO\ folder.
                If oTable.FaciaObject Is Nothing = False Then
                    oAssetCollection.Add(New VBFile(oTable.GenerateName & "." & CodeSuffix(CodeType.CodeSuffix), "Code", c_oOptions))
                End If
            Next
            For Each oView In oDatabase.Views
                If oView.FaciaObject Is Nothing = False Then
                    oAssetCollection.Add(New VBFile(oView.GenerateName & "." & CodeSuffix(CodeType.CodeSuffix), "Code", c_oOptions))
                End If
            Next
            For Each oStoredFunction In oDatabase.StoredFunctions
                If oStoredFunction.FaciaObject Is Nothing = False Then
                    oAssetCollection.Add(New VBFile(oStoredFunction.GenerateName & "." & CodeSuffix(CodeType.CodeSuffix), "Code", c_oOptions))
                End If
            Next

        Next

    End Sub

#End Region
    '-----------------------------------------------------------------
    Private Sub CreateFiles(ByVal oGenerationObject As AddinsDLL.GenerationObject, ByVal sDirectory As String, ByVal oType As GeneratedAppType, ByVal oOptions As GeneratorOptions.GeneratorOptions)
        ' Writes every script the current BaseObject carries. Each layer's folder is created the
        ' first time a file is written to it, after which the flag lets later calls skip the
        ' check. The caller must set BaseObject before each call.
        If oGenerationObject.BaseObject.DataAccesObject Is Nothing = False Then
            If c_bDAO = False Then
                CreateDirectoryAndSubDirectory(sDirectory, "DAO\")
            End If

            ' The file name is the GenerateName plus the code suffix, the name
            ' AddDataAccessObjects lists; the script is written even when it is empty.
            CreateFile(sDirectory & "DAO\", oGenerationObject.BaseObject.GenerateName & "." & CodeSuffix(CodeType.CodeSuffix), oGenerationObject.BaseObject.DataAccesObject.Script)
            c_bDAO = True
        End If

        If oGenerationObject.BaseObject.DataObject Is Nothing = False Then
            If c_bDO = False Then
                CreateDirectoryAndSubDirectory(sDirectory, "DO\")
            End If
            CreateFile(sDirectory & "DO\", oGenerationObject.BaseObject.GenerateName & "." & CodeSuffix(CodeType.CodeSuffix), oGenerationObject.BaseObject.DataObject.Script)
            c_bDO = True
        End If

        If oGenerationObject.BaseObject.FaciaObject Is Nothing = False Then
            If Me.c_bFO = False Then
                CreateDirectoryAndSubDirectory(sDirectory, "FO\")
            End If
            If Me.c_oOptions.CodeGenerationOptions.UseRemoting = True Then
                ' The substituted text is stored back on the FaciaObject. The object keeps the
                ' resolved URL after saving, and a later save finds no @@DAOURL left to replace.
                oGenerationObject.BaseObject.FaciaObject.Script = oGenerationObject.BaseObject.FaciaObject.Script.Replace("@@DAOURL", Me.c_sDAODirectory)
            End If
            CreateFile(sDirectory & "FO\", oGenerationObject.BaseObject.GenerateName & "." & CodeSuffix(CodeType.CodeSuffix), oGenerationObject.BaseObject.FaciaObject.Script)
            c_bFO = True
        End If

        ' The UI part depends on the server's application type, and each branch writes only the
        ' files whose script is present. Any other application type writes no UI files and leaves
        ' c_bUI unchanged.
        Select Case oType
            Case GeneratedAppType.ASPX_Files
                If oGenerationObject.BaseObject.UserInterfaceObject Is Nothing = False Then
                    If c_bUI = False Then
                        CreateDirectoryAndSubDirectory(sDirectory, "UI\")
                    End If
                    c_bUI = True
                    If oGenerationObject.BaseObject.UserInterfaceObject.Script Is Nothing = False Then
                        ' Names are the prefix, the object name and .aspx, with .aspx.resx and the
                        ' code-behind beside them; for example, frmCustomer.aspx and
                        ' frmCustomer.aspx.vb for a code suffix of vb.
                        CreateFile(sDirectory & "UI\", oOptions.InterfaceGenerationOptions.FormPrefix & oGenerationObject.BaseObject.GenerateName & ".aspx", oGenerationObject.BaseObject.UserInterfaceObject.Script)
                    End If
                    If oGenerationObject.BaseObject.UserInterfaceObject.Resx Is Nothing = False Then
                        CreateFile(sDirectory & "UI\", oOptions.InterfaceGenerationOptions.FormPrefix & oGenerationObject.BaseObject.GenerateName & ".aspx.resx", oGenerationObject.BaseObject.UserInterfaceObject.Resx)
                    End If
                    If oGenerationObject.BaseObject.UICodeBehind Is Nothing = False Then
                        CreateFile(sDirectory & "UI\", oOptions.InterfaceGenerationOptions.FormPrefix & oGenerationObject.BaseObject.GenerateName & ".aspx." & CodeSuffix(CodeType.CodeSuffix), oGenerationObject.BaseObject.UICodeBehind)
                    End If
                End If
                ' Locate pages follow the same pattern with Locate after the prefix, for example
                ' frmLocateCustomer.aspx, as AddASPXPages lists them.
                If oGenerationObject.BaseObject.FindUserInterfaceObject Is Nothing = False Then
                    If c_bUI = False Then
                        CreateDirectoryAndSubDirectory(sDirectory, "UI\")
                    End If
                    c_bUI = True
                    If oGenerationObject.BaseObject.FindUserInterfaceObject.Script Is Nothing = False Then
                        CreateFile(sDirectory & "UI\", oOptions.InterfaceGenerationOptions.FormPrefix & "Locate" & oGenerationObject.BaseObject.GenerateName & ".aspx", oGenerationObject.BaseObject.FindUserInterfaceObject.Script)
                    End If
                    If oGenerationObject.BaseObject.FindUserInterfaceObject.Resx Is Nothing = False Then
                        CreateFile(sDirectory & "UI\", oOptions.InterfaceGenerationOptions.FormPrefix & "Locate" & oGenerationObject.BaseObject.GenerateName & ".aspx.resx", oGenerationObject.BaseObject.FindUserInterfaceObject.Resx)
                    End If
                    If oGenerationObject.BaseObject.FindUICodeBehind Is Nothing = False Then
                        CreateFile(sDirectory & "UI\", oOptions.InterfaceGenerationOptions.FormPrefix & "Locate" & oGenerationObject.BaseObject.GenerateName & ".aspx." & CodeSuffix(CodeType.CodeSuffix), oGenerationObject.BaseObject.FindUICodeBehind)
                    End If
                End If
            Case GeneratedAppType.ASMX_Files
                ' The ASMX branch sets c_bUI as soon as WebServices exists, even if none of its
                ' three texts is present.
                If oGenerationObject.BaseObject.WebServices Is Nothing = False Then
                    If c_bUI = False Then
                        CreateDirectoryAndSubDirectory(sDirectory, "UI\")
                    End If
                    c_bUI = True
                    If oGenerationObject.BaseObject.WebServices.Script Is Nothing = False Then
                        ' @@LANGUAGE becomes the template's ASMXLanguage text and @@FILENAME
                        ' becomes the code-behind name, for example Customer.asmx.vb for a suffix
                        ' of vb. Like the facade substitution, the result is stored back on the
                        ' object.
                        oGenerationObject.BaseObject.WebServices.Script = oGenerationObject.BaseObject.WebServices.Script.Replace("@@LANGUAGE", Me.c_oTemplate.GetItem("ASMXLanguage"))
                        oGenerationObject.BaseObject.WebServices.Script = oGenerationObject.BaseObject.WebServices.Script.Replace("@@FILENAME", oGenerationObject.BaseObject.GenerateName & ".asmx." & CodeSuffix(CodeType.CodeSuffix))
                        CreateFile(sDirectory & "UI\", oGenerationObject.BaseObject.GenerateName & ".asmx", oGenerationObject.BaseObject.WebServices.Script)
                    End If
                    If oGenerationObject.BaseObject.WebServices.CodeBehind Is Nothing = False Then
                        If Me.c_oOptions.CodeGenerationOptions.UseRemoting = True Then
                            ' @@URL in the code-behind is replaced only when remoting is on;
                            ' otherwise the placeholder is written unchanged.
                            oGenerationObject.BaseObject.WebServices.CodeBehind = oGenerationObject.BaseObject.WebServices.CodeBehind.Replace("@@URL", Me.c_sDAODirectory)
                        End If
                        CreateFile(sDirectory & "UI\", oGenerationObject.BaseObject.GenerateName & ".asmx." & CodeSuffix(CodeType.CodeSuffix), oGenerationObject.BaseObject.WebServices.CodeBehind)
                    End If
                    If oGenerationObject.BaseObject.WebServices.Resx Is Nothing = False Then
                        CreateFile(sDirectory & "UI\", oGenerationObject.BaseObject.GenerateName & ".asmx.resx", oGenerationObject.BaseObject.WebServices.Resx)
                    End If
                End If
            Case GeneratedAppType.WinForms

                If oGenerationObject.BaseObject.UserInterfaceObject Is Nothing = False Then
                    ' Both checks read c_bUI before it is set, so on first use UI\ and UI\bin are
                    ' created together. The bin folder later receives Settings.xml and the copied
                    ' logo and Excel template.
                    If c_bUI = False Then
                        CreateDirectoryAndSubDirectory(sDirectory, "UI\")
                    End If
                    If c_bUI = False Then
                        CreateDirectoryAndSubDirectory(sDirectory, "UI\bin")
                    End If
                    c_bUI = True
                    If oGenerationObject.BaseObject.UserInterfaceObject.Script Is Nothing = False Then
                        ' WinForms forms are named with the prefix, the object name and the code
                        ' suffix, with a separate .resx; these are the names AddWindowsFiles
                        ' lists.
                        CreateFile(sDirectory & "UI\", oOptions.InterfaceGenerationOptions.FormPrefix & oGenerationObject.BaseObject.GenerateName & "." & CodeSuffix(CodeType.CodeSuffix), oGenerationObject.BaseObject.UserInterfaceObject.Script)
                    End If
                    If oGenerationObject.BaseObject.UserInterfaceObject.Resx Is Nothing = False Then
                        CreateFile(sDirectory & "UI\", oOptions.InterfaceGenerationOptions.FormPrefix & oGenerationObject.BaseObject.GenerateName & ".resx", oGenerationObject.BaseObject.UserInterfaceObject.Resx)
                    End If
                End If
                If oGenerationObject.BaseObject.FindUserInterfaceObject Is Nothing = False Then
                    If c_bUI = False Then
                        CreateDirectoryAndSubDirectory(sDirectory, "UI\")
                    End If
                    If c_bUI = False Then
                        CreateDirectoryAndSubDirectory(sDirectory, "UI\bin")
                    End If
                    c_bUI = True
                    If oGenerationObject.BaseObject.FindUserInterfaceObject.Script Is Nothing = False Then
                        CreateFile(sDirectory & "UI\", oOptions.InterfaceGenerationOptions.FormPrefix & "Locate" & oGenerationObject.BaseObject.GenerateName & "." & CodeSuffix(CodeType.CodeSuffix), oGenerationObject.BaseObject.FindUserInterfaceObject.Script)
                    End If
                    If oGenerationObject.BaseObject.FindUserInterfaceObject.Resx Is Nothing = False Then
                        CreateFile(sDirectory & "UI\", oOptions.InterfaceGenerationOptions.FormPrefix & "Locate" & oGenerationObject.BaseObject.GenerateName & ".resx", oGenerationObject.BaseObject.FindUserInterfaceObject.Resx)
                    End If
                End If

        End Select


    End Sub

    Private Sub CreateWirelessFiles(ByVal oGenerationObject As AddinsDLL.GenerationObject, ByVal sDirectory As String)
        ' For each object with MobileCode, writes the three mobile forms and a web reference
        ' folder named Mobile\Web References\ plus GenerationName plus WS. Every web reference
        ' text has @@URL replaced by the web virtual directory. That value is set only by the ASPX
        ' or ASMX dialog, so for other server types it is the initial empty string or whatever an
        ' earlier server left. WebServiceReference is read without a Nothing check, so an object
        ' with MobileCode must also carry one.
        If oGenerationObject.BaseObject.MobileCode Is Nothing = False Then
            CreateDirectoryAndSubDirectory(sDirectory, "Mobile\")
            CreateDirectoryAndSubDirectory(sDirectory, "Mobile\Web References\")
            ' Each call creates the three folder levels in order. Directory.CreateDirectory
            ' accepts existing folders, so repeated objects reuse Mobile\ and Web References\.
            CreateDirectoryAndSubDirectory(sDirectory, "Mobile\Web References\" & oGenerationObject.GenerationName & "WS\")
            CreateFile(sDirectory & "Mobile\", Me.c_oOptions.InterfaceGenerationOptions.FormPrefix & oGenerationObject.GenerationName & "." & CodeSuffix(CodeType.CodeSuffix), oGenerationObject.BaseObject.MobileCode.DataForm)
            CreateFile(sDirectory & "Mobile\", Me.c_oOptions.InterfaceGenerationOptions.FormPrefix & "Filter" & oGenerationObject.GenerationName & "." & CodeSuffix(CodeType.CodeSuffix), oGenerationObject.BaseObject.MobileCode.FilterForm)
            CreateFile(sDirectory & "Mobile\", Me.c_oOptions.InterfaceGenerationOptions.FormPrefix & "Locate" & oGenerationObject.GenerationName & "." & CodeSuffix(CodeType.CodeSuffix), oGenerationObject.BaseObject.MobileCode.LocateForm)
            CreateFile(sDirectory & "Mobile\Web References\" & oGenerationObject.GenerationName & "WS\", oGenerationObject.GenerationName & ".Disco", oGenerationObject.BaseObject.WebServiceReference.Disco.Replace("@@URL", Me.pc_sIISVirtualDirectory))
            CreateFile(sDirectory & "Mobile\Web References\" & oGenerationObject.GenerationName & "WS\", "Reference." & CodeSuffix(CodeType.CodeSuffix), oGenerationObject.BaseObject.WebServiceReference.ReferenceCode.Replace("@@URL", Me.pc_sIISVirtualDirectory))
            CreateFile(sDirectory & "Mobile\Web References\" & oGenerationObject.GenerationName & "WS\", "Reference.Map", oGenerationObject.BaseObject.WebServiceReference.ReferenceMap.Replace("@@URL", Me.pc_sIISVirtualDirectory))
            CreateFile(sDirectory & "Mobile\Web References\" & oGenerationObject.GenerationName & "WS\", oGenerationObject.GenerationName & ".wsdl", oGenerationObject.BaseObject.WebServiceReference.WSDL.Replace("@@URL", Me.pc_sIISVirtualDirectory))

        End If

    End Sub
    '-----------------------------------------------------------------
    Private Function StripProviderFromConnectionString(ByVal sConnectionString As String) As String
        ' Splits on semicolons and keeps every item that does not start with Provider, appending a
        ' semicolon to each. For example, Provider=X;Data Source=srv;Initial Catalog=db gives Data
        ' Source=srv;Initial Catalog=db; with a trailing semicolon. The test is case-sensitive and
        ' does not trim, so an item reading space Provider=X is kept. Input ending in a semicolon
        ' yields an empty last item and so ;; at the end, and if every item is removed the result
        ' is Nothing.
        Dim sLocalConnectionString() As String = sConnectionString.Split(";"c)
        Dim sElement As String
        Dim sItem As String
        For Each sItem In sLocalConnectionString
            If sItem.StartsWith("Provider") = False Then
                sElement = sElement & sItem & ";"
            End If
        Next

        Return sElement

    End Function
    '-----------------------------------------------------------------
    Public Sub OpenProjectInDotNetIDE(ByVal SolutionFile As String)
        ' Process.Start with a file path opens it through the shell's file association, so
        ' whichever program is registered for that extension starts. A missing path raises a plain
        ' Exception carrying the path.
        Dim p As Process
        If System.IO.File.Exists(SolutionFile) = True Then
            p = New Process
            Process.Start(SolutionFile)
        Else
            Throw New Exception("Could not locate file (" & SolutionFile & ")")
        End If
    End Sub

    '-----------------------------------------------------------------
    Private Function CodeSuffix(ByVal sItem As CodeType) As String
        ' Uses the enum member's name as the template key; for example, CodeType.ProjectSuffix
        ' looks up the item ProjectSuffix.
        Return Me.c_oTemplate.GetItem(sItem.ToString)
    End Function
    '-----------------------------------------------------------------
    Private Function GetSolutionGUID() As String
        ' The value is fixed per template, so every solution this class writes carries the same
        ' solution GUID, while project GUIDs are new on each call.
        Return Me.c_oTemplate.GetItem("SolutionGUID")
    End Function
    '-----------------------------------------------------------------
    Private Function GetMobileGUID() As String
        ' The mobile solution likewise takes a fixed GUID from the template, separate from the
        ' main solution's GUID.
        Return Me.c_oTemplate.GetItem("MobileGUID")
    End Function

End Class
