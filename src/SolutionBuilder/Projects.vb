' Builds the text of a Visual Studio solution file and its project files by filling @@ placeholder
' tokens in fragments read from StudioProjectTemplate.xml in the application's startup folder.
' SolutionBuilder walks its ProjectCollection and asks each Project for its file path and a
' reference fragment, then splices both into the solution fragment. Each Project builds its own
' document from nested fragments for build settings, Debug and Release configurations, references,
' imports and files. The reference, web reference and file collections each join their members'
' GetXML output in insertion order. Every fragment method reloads the template through a Template
' built from stored GeneratorOptions, so those options must be set before any GetXML call.
Imports System.Text

Imports ServersDLL.ServerCollectionClass
Imports GeneratorOptions
Imports AddinsDLL
Imports System.Windows.Forms

Public Class SolutionBuilder
  ''' <summary>
  ''' Projects are written into the solution in the order they were added to this collection.
  ''' </summary>
  Private mProjects As ProjectCollection
  ''' <summary>
  ''' Uppercased by the four-argument constructor, but the SolutionGuid setter stores the value
  ''' exactly as given.
  ''' </summary>
  Private mSolGuid As String
  Private mTemplate As Template
  ''' <summary>
  ''' Passed to every Template this class creates, and its Version string selects the solution
  ''' format number.
  ''' </summary>
  Private mGenObject As GeneratorOptions.GeneratorOptions

  ''' <summary>
  ''' Leaves every field Nothing. Only the four-argument constructor sets the generator options that
  ''' GetXML reads.
  ''' </summary>
  Public Sub New()
  End Sub

  Public Sub New(ByVal pSolutionGuid As String, ByVal pProjects As ProjectCollection, ByVal pLanguageTemplate As Template, ByVal GenObject As GeneratorOptions.GeneratorOptions)
    ' ToUpper throws if the GUID is Nothing, and it keeps the GUID written into each project entry
    ' upper-case.
    mSolGuid = pSolutionGuid.ToUpper
    mProjects = pProjects
    mTemplate = pLanguageTemplate
    mGenObject = GenObject
  End Sub

  Public Property Projects() As ProjectCollection
    Get
      Return mProjects
    End Get
    Set(ByVal Value As ProjectCollection)
      mProjects = Value
    End Set
  End Property

  Public Property SolutionGuid() As String
    Get
      Return mSolGuid
    End Get
    Set(ByVal Value As String)
      mSolGuid = Value
    End Set
  End Property

  ''' <summary>
  ''' Rebuilt on every read, which reloads the template file each time.
  ''' </summary>
  Public ReadOnly Property GetXML() As String
    Get
      Return MyGetXML()
    End Get
  End Property

  Private Function MyGetXML() As String
    Dim strOutput As String
    Dim strSolProj As String
    Dim objTemplate As New Template("XML", Application.StartupPath & "\StudioProjectTemplate.xml", mGenObject)
    Dim oProject As Project
    Dim strProjects As String
    Dim strProjectReferences As String
    strOutput = objTemplate.GetItem("Solution")
    ' Exact, case-sensitive match: ".Net 2003" gives 8, and any other value gives 7.
    If mGenObject.Version = ".Net 2003" Then
      strOutput = strOutput.Replace("@@FORMATVERSION", "8")
    Else
      strOutput = strOutput.Replace("@@FORMATVERSION", "7")
    End If
    ' Both accumulators start as Nothing, and string + treats Nothing as empty. With no projects
    ' they stay Nothing, and String.Replace with a Nothing replacement simply deletes the
    ' placeholder.
    For Each oProject In mProjects
      strSolProj = objTemplate.GetItem("SolutionProject")
      strSolProj = strSolProj.Replace("@@SOLUTIONGUID", mSolGuid)
      strSolProj = strSolProj.Replace("@@PROJECTNAME", oProject.ProjectName)
      ' ProjectFile is overridable, so a MobileProject contributes only its name and mobile suffix
      ' here, with no directory.
      strSolProj = strSolProj.Replace("@@PROJECTFILE", oProject.ProjectFile)
      strSolProj = strSolProj.Replace("@@PROJECTGUID", oProject.ProjectGuid)
      strProjects += strSolProj
      ' The solution's template is passed in, so each project kind picks its own reference
      ' fragment from the same XML file.
      strProjectReferences += oProject.ProjectReference(objTemplate)
    Next
    strOutput = strOutput.Replace("@@PROJECTS", strProjects)
    strOutput = strOutput.Replace("@@PROJECTREFERENCES", strProjectReferences)

    Return strOutput
  End Function

End Class

Public Class Project
  ''' <summary>
  ''' These fields are Friend rather than Private so MobileProject's constructor can assign them
  ''' directly. Any code in the assembly can also reach them.
  ''' </summary>
  Friend mProductVersion As String
  Friend mProjectGuid As String
  Friend mAssemblyName As String
  Friend mRootNamespace As String
  Friend mStartupObject As String
  Friend mReferences As ReferenceCollection
  Friend mFiles As FileCollection
  ''' <summary>
  ''' "web" is special-cased throughout, and "WinExe" selects Windows references. Any value also
  ''' names the "&lt;value&gt;Imports" template item that MyImports reads.
  ''' </summary>
  Friend mOutputType As String
  ''' <summary>
  ''' Joined directly to the project name, so it must end with a path separator. For example,
  ''' "C:\Sol\App\" and name "App" with suffix item "vbproj" give "C:\Sol\App\App.vbproj".
  ''' </summary>
  Friend mProjectPath As String
  Friend mProjectName As String
  Friend mRelativePath As String
  Friend mTemplate As Template
  Friend mGenObject As GeneratorOptions.GeneratorOptions

  Public Sub New()
  End Sub

  Public Sub New(ByVal pProductVersion As String, ByVal pProjectGuid As String, ByVal pAssemblyName As String, _
                  ByVal pRootNamespace As String, ByVal pStartupObject As String, _
                  ByVal pReferences As ReferenceCollection, ByVal pFiles As FileCollection, _
                  ByVal pOutputType As String, ByVal pProjectPath As String, _
                  ByVal pProjectName As String, ByVal pRelativePath As String, ByVal pTemplate As Template, ByVal GenOptions As GeneratorOptions.GeneratorOptions)
    mProductVersion = pProductVersion
    ' ToUpper throws on Nothing. The MobileProject constructor stores its GUID without uppercasing
    ' it.
    mProjectGuid = pProjectGuid.ToUpper
    mAssemblyName = pAssemblyName
    mRootNamespace = pRootNamespace
    mStartupObject = pStartupObject
    mReferences = pReferences
    mFiles = pFiles
    mOutputType = pOutputType
    mProjectPath = pProjectPath
    mProjectName = pProjectName
    mRelativePath = pRelativePath
    mTemplate = pTemplate
    mGenObject = GenOptions
  End Sub

  Public Property ProductVersion() As String
    Get
      Return mProductVersion
    End Get
    Set(ByVal Value As String)
      mProductVersion = Value
    End Set
  End Property

  Public Property ProjectGuid() As String
    Get
      Return mProjectGuid
    End Get
    Set(ByVal Value As String)
      mProjectGuid = Value
    End Set
  End Property

  Public Property AssemblyName() As String
    Get
      Return mAssemblyName
    End Get
    Set(ByVal Value As String)
      mAssemblyName = Value
    End Set
  End Property

  Public Property RootNamespace() As String
    Get
      Return mRootNamespace
    End Get
    Set(ByVal Value As String)
      mRootNamespace = Value
    End Set
  End Property

  Public Property StartupObject() As String
    Get
      Return mStartupObject
    End Get
    Set(ByVal Value As String)
      mStartupObject = Value
    End Set
  End Property

  Public Property References() As ReferenceCollection
    Get
      Return mReferences
    End Get
    Set(ByVal Value As ReferenceCollection)
      mReferences = Value
    End Set
  End Property

  Public Property Files() As FileCollection
    Get
      Return mFiles
    End Get
    Set(ByVal Value As FileCollection)
      mFiles = Value
    End Set
  End Property

  Public Property ProjectName() As String
    Get
      Return mProjectName
    End Get
    Set(ByVal Value As String)
      mProjectName = Value
    End Set
  End Property

  Public Property ProjectPath() As String
    Get
      Return mProjectPath
    End Get
    Set(ByVal Value As String)
      mProjectPath = Value
    End Set
  End Property

  ''' <summary>
  ''' The suffix comes from the language template, looked up by the enum member's name
  ''' ProjectSuffix.
  ''' </summary>
  Public Overridable ReadOnly Property ProjectFile() As String
    Get
      Return mProjectPath & mProjectName & "." & mTemplate.GetItem(CodeType.ProjectSuffix.ToString)
    End Get
  End Property

  ''' <summary>
  ''' Overridable so MobileProject can substitute its own document, because the private MyGetXML
  ''' helpers cannot be overridden.
  ''' </summary>
  Public Overridable ReadOnly Property GetXML() As String
    Get
      Return MyGetXML()
    End Get
  End Property

  Public Property RelativePath() As String
    Get
      Return mRelativePath
    End Get
    Set(ByVal Value As String)
      mRelativePath = Value
    End Set
  End Property

  ''' <summary>
  ''' Same pattern as ProjectFile but rooted at the relative path, so mRelativePath also needs a
  ''' trailing separator.
  ''' </summary>
  Public Overridable ReadOnly Property RelativeFile() As String
    Get
      Return mRelativePath & mProjectName & "." & mTemplate.GetItem(CodeType.ProjectSuffix.ToString)
    End Get
  End Property

  ''' <summary>
  ''' Uses the caller's template rather than mTemplate, so the fragment comes from the XML template
  ''' file and not the language template.
  ''' </summary>
  Public Overridable ReadOnly Property ProjectReference(ByVal oTemplate As Template) As String
    Get
      Return oTemplate.GetItem("ProjectReference").Replace("@@PROJECTGUID", mProjectGuid)
    End Get
  End Property

  Private Function MyGetXML() As String
    Dim strOutput As String
    Dim objTemplate As New Template("XML", Application.StartupPath & "\StudioProjectTemplate.xml", mGenObject)
    strOutput = objTemplate.GetItem("project")
    ' Case-sensitive: "Web" or "WEB" would produce "local".
    If mOutputType = "web" Then
      strOutput = strOutput.Replace("@@TYPE", "web")
    Else
      strOutput = strOutput.Replace("@@TYPE", "local")
    End If
    ' ".Net 2003" gives schema version 2, and any other value gives 1. This matches the
    ' solution-level choice of 8 or 7.
    If mGenObject.Version = ".Net 2003" Then
      strOutput = strOutput.Replace("@@SCHEMAVERSION", "2")
    Else
      strOutput = strOutput.Replace("@@SCHEMAVERSION", "1")
    End If
    ' Decided by the language template's Language property. MobileProject decides from the
    ' generator options instead.
    strOutput = strOutput.Replace("@@LANGUAGE", MyLanguage)
    strOutput = strOutput.Replace("@@PRODUCTVERSION", mProductVersion)
    strOutput = strOutput.Replace("@@PROJECTGUID", mProjectGuid)
    strOutput = strOutput.Replace("@@BUILDXML", MyBuildXML)
    strOutput = strOutput.Replace("@@FILESXML", MyFilesXML)
    Return strOutput
  End Function

  ''' <summary>
  ''' Fills assembly name, output type, namespace and startup object. It then inserts Debug and
  ''' Release configuration blocks, references and imports.
  ''' </summary>
  Private Function MyBuildXML() As String
    Dim strOutput As String
    Dim objTemplate As New Template("XML", Application.StartupPath & "\StudioProjectTemplate.xml", mGenObject)
    strOutput = objTemplate.GetItem("BuildXML")
    strOutput = strOutput.Replace("@@ASSEMBLYNAME", mAssemblyName)
    ' Web projects are built as a class library. Every other output type is written through
    ' unchanged, for example "WinExe" or "Exe".
    If mOutputType = "web" Then
      strOutput = strOutput.Replace("@@OUTPUTTYPE", "Library")
    Else
      strOutput = strOutput.Replace("@@OUTPUTTYPE", mOutputType)
    End If
    strOutput = strOutput.Replace("@@ROOTNAMESPACE", mRootNamespace)
    strOutput = strOutput.Replace("@@STARTUPOBJECT", mStartupObject)
    strOutput = strOutput.Replace("@@TRUECONFIGXML", MyConfigXML(True))
    strOutput = strOutput.Replace("@@FALSECONFIGXML", MyConfigXML(False))
    ' The raw output type is passed so MyReferences can choose the framework reference set.
    strOutput = strOutput.Replace("@@REFERENCES", MyReferences(mOutputType))
    strOutput = strOutput.Replace("@@IMPORTS", MyImports)
    Return strOutput
  End Function

  ''' <summary>
  ''' Boolean.ToString yields "True" or "False". True gives Debug with DEFINEDEBUG "True" and
  ''' OPTIMIZE "False". False gives Release with "False" and "True".
  ''' </summary>
  Private Function MyConfigXML(ByVal bDebug As Boolean) As String
    Dim strOutput As String
    Dim objTemplate As New Template("XML", Application.StartupPath & "\StudioProjectTemplate.xml", mGenObject)
    strOutput = objTemplate.GetItem("ConfigXML")
    If bDebug Then
      strOutput = strOutput.Replace("@@CONFIGTYPE", "Debug")
    Else
      strOutput = strOutput.Replace("@@CONFIGTYPE", "Release")
    End If
    strOutput = strOutput.Replace("@@DEFINEDEBUG", bDebug.ToString)
    strOutput = strOutput.Replace("@@OPTIMIZE", (Not bDebug).ToString)
    Return strOutput
  End Function

  ''' <summary>
  ''' "WinExe" adds the WinExeReferences item and "web" adds WebReferences, both matched
  ''' case-sensitively. Otherwise the placeholder is removed together with its following CRLF,
  ''' leaving no blank line. If no CRLF follows it, the token stays in the output.
  ''' </summary>
  Private Function MyReferences(ByVal strOutputType As String) As String
    Dim strOutput As String
    Dim objTemplate As New Template("XML", Application.StartupPath & "\StudioProjectTemplate.xml", mGenObject)
    strOutput = objTemplate.GetItem("References")
    If strOutputType = "WinExe" Then
      strOutput = strOutput.Replace("@@TYPEREFERENCES", objTemplate.GetItem("WinExeReferences"))
    ElseIf strOutputType = "web" Then
      strOutput = strOutput.Replace("@@TYPEREFERENCES", objTemplate.GetItem("WebReferences"))
    Else
      strOutput = strOutput.Replace("@@TYPEREFERENCES" & vbCrLf, "")
    End If
    ' Throws if References is Nothing. An empty collection yields Nothing, which removes the
    ' placeholder.
    strOutput = strOutput.Replace("@@USERREFERENCES", mReferences.GetXML)
    Return strOutput
  End Function

  ''' <summary>
  ''' Wraps the shared "Imports" item and an output-type item in an Imports element. "WinExe" reads
  ''' "WinExeImports" and "web" reads "webImports". The six-space indent is part of the literal
  ''' text.
  ''' </summary>
  Private Function MyImports() As String
    Dim strOutput As String
    Dim objTemplate As New Template("XML", Application.StartupPath & "\StudioProjectTemplate.xml", mGenObject)
    strOutput = "      <Imports>" & vbCrLf
    strOutput &= objTemplate.GetItem("Imports")
    strOutput &= objTemplate.GetItem(mOutputType & "Imports")
    strOutput &= "      </Imports>" & vbCrLf
    Return strOutput
  End Function

  ''' <summary>
  ''' Inserts the concatenated file entries into the "Files" wrapper fragment.
  ''' </summary>
  Private Function MyFilesXML() As String
    Dim strOutput As String
    Dim objTemplate As New Template("XML", Application.StartupPath & "\StudioProjectTemplate.xml", mGenObject)
    strOutput = objTemplate.GetItem("Files")
    strOutput = strOutput.Replace("@@FILELIST", mFiles.GetXML)

    Return strOutput
  End Function

  ''' <summary>
  ''' Only the exact string "C#" gives CSHARP, and anything else, including Nothing, gives
  ''' VisualBasic.
  ''' </summary>
  Private Function MyLanguage() As String
    If mTemplate.Language = "C#" Then
      Return "CSHARP"
    Else
      Return "VisualBasic"
    End If
  End Function

End Class

''' <summary>
''' A project variant written from its own "MobileProject" fragment. It adds a URL and web
''' references, and uses a fixed file location under a Mobile folder.
''' </summary>
Public Class MobileProject
  Inherits Project

  Private mURL As String = ""
  Private mWebReferences As WebReferenceCollection

  Public Sub New()
  End Sub

  ''' <summary>
  ''' Does not set StartupObject, References or OutputType. Those fields are read only by the base
  ''' class's private XML helpers, which the overridden GetXML never reaches. The GUID is not
  ''' uppercased here.
  ''' </summary>
  Public Sub New(ByVal pProductVersion As String, ByVal pProjectGuid As String, ByVal pAssemblyName As String, _
                  ByVal pRootNamespace As String, ByVal GenOptions As GeneratorOptions.GeneratorOptions, _
                  ByVal pURL As String, ByVal pWebReferences As WebReferenceCollection, ByVal pFiles As FileCollection, _
                  ByVal pProjectName As String, ByVal pRelativePath As String, ByVal pTemplate As Template)
    mProductVersion = pProductVersion
    mProjectGuid = pProjectGuid
    mAssemblyName = pAssemblyName
    mRootNamespace = pRootNamespace
    mWebReferences = pWebReferences
    mFiles = pFiles
    mProjectName = pProjectName
    ' Fixed regardless of input. The ProjectFile override below does not read it.
    mProjectPath = "\Program Files\"
    mRelativePath = pRelativePath
    mURL = pURL
    mTemplate = pTemplate
    mGenObject = GenOptions
  End Sub

  Public Property URL() As String
    Get
      Return mURL
    End Get
    Set(ByVal Value As String)
      mURL = Value
    End Set
  End Property

  ''' <summary>
  ''' Name plus the MobileProjectSuffix template item, with no directory, unlike the base class.
  ''' </summary>
  Public Overrides ReadOnly Property ProjectFile() As String
    Get
      Return mProjectName & "." & mTemplate.GetItem(CodeType.MobileProjectSuffix.ToString)
    End Get
  End Property

  Public Property WebReferences() As WebReferenceCollection
    Get
      Return mWebReferences
    End Get
    Set(ByVal Value As WebReferenceCollection)
      mWebReferences = Value
    End Set
  End Property

  Public Overrides ReadOnly Property GetXML() As String
    Get
      Return MyGetXML()
    End Get
  End Property

  ''' <summary>
  ''' Ignores mRelativePath. For example, name "Handheld" gives "Mobile\Handheld.&lt;suffix
  ''' item&gt;".
  ''' </summary>
  Public Overrides ReadOnly Property RelativeFile() As String
    Get
      Return "Mobile\" & mProjectName & "." & mTemplate.GetItem(CodeType.MobileProjectSuffix.ToString)
    End Get
  End Property

  ''' <summary>
  ''' Chooses the "MobileProjectReference" fragment so the solution lists this project in the mobile
  ''' form.
  ''' </summary>
  Public Overrides ReadOnly Property ProjectReference(ByVal oTemplate As Template) As String
    Get
      Return oTemplate.GetItem("MobileProjectReference").Replace("@@PROJECTGUID", mProjectGuid)
    End Get
  End Property

  Private Function MyGetXML() As String
    Dim strOutput As String
    Dim objTemplate As New Template("XML", Application.StartupPath & "\StudioProjectTemplate.xml", mGenObject)
    strOutput = objTemplate.GetItem("MobileProject")
    strOutput = strOutput.Replace("@@LANGUAGE", MyLanguage)
    strOutput = strOutput.Replace("@@PRODUCTVERSION", mProductVersion)
    strOutput = strOutput.Replace("@@PROJECTGUID", mProjectGuid)
    ' Throws if WebReferences is Nothing. An empty collection contributes an empty string.
    strOutput = strOutput.Replace("@@WEBREFERENCES", mWebReferences.GetXML)
    strOutput = strOutput.Replace("@@FILES", MyFilesXML)
    strOutput = strOutput.Replace("@@ASSEMBLYNAME", mAssemblyName)
    strOutput = strOutput.Replace("@@PROJECTNAME", mRootNamespace)
    strOutput = strOutput.Replace("@@ROOTNAMESPACE", mRootNamespace)
    strOutput = strOutput.Replace("@@URL", mURL)
    Return strOutput
  End Function

  ''' <summary>
  ''' Returns the bare file entries with no "Files" wrapper, unlike the base class.
  ''' </summary>
  Private Function MyFilesXML() As String
    Return mFiles.GetXML
  End Function

  ''' <summary>
  ''' Decided by the generator options' Language, so a MobileProject needs mGenObject set and
  ''' ignores mTemplate here.
  ''' </summary>
  Private Function MyLanguage() As String
    If mGenObject.Language = "C#" Then
      Return "CSHARP"
    Else
      Return "VisualBasic"
    End If
  End Function
End Class


''' <summary>
''' A typed list over CollectionBase. Order of Add is the order SolutionBuilder writes projects.
''' </summary>
Public Class ProjectCollection
  Inherits CollectionBase

  Public Sub New()
  End Sub

  Public Sub Add(ByVal pProject As Project)
    List.Add(pProject)
  End Sub

  ''' <summary>
  ''' CollectionBase throws ArgumentOutOfRangeException for an index outside 0 to Count-1.
  ''' </summary>
  Public Sub Remove(ByVal Index As Integer)
    List.RemoveAt(Index)
  End Sub

  Public Property Item(ByVal Index As Integer) As Project
    Get
      Return CType(List.Item(Index), Project)
    End Get
    Set(ByVal Value As Project)
      List.Item(Index) = Value
    End Set
  End Property
End Class

''' <summary>
''' One project-to-project reference entry, filled into the "Reference" fragment. None of its GUIDs
''' are normalised for case.
''' </summary>
Public Class Reference
  Private mProjectName As String
  Private mProjectGuid As String
  Private mPackageGuid As String
  Private mGenObject As GeneratorOptions.GeneratorOptions

  Public Sub New(ByVal pProjectName As String, ByVal pProjectGuid As String, ByVal pPackageGuid As String, GenObject As GeneratorOptions.GeneratorOptions)
    mPackageGuid = pPackageGuid
    mProjectGuid = pProjectGuid
    mProjectName = pProjectName
    mGenObject = GenObject
  End Sub

  Public Property ProjectName() As String
    Get
      Return mProjectName
    End Get
    Set(ByVal Value As String)
      mProjectName = Value
    End Set
  End Property

  Public Property ProjectGuid() As String
    Get
      Return mProjectGuid
    End Get
    Set(ByVal Value As String)
      mProjectGuid = Value
    End Set
  End Property

  Public Property PackageGuid() As String
    Get
      Return mPackageGuid
    End Get
    Set(ByVal Value As String)
      mPackageGuid = Value
    End Set
  End Property

  Public ReadOnly Property GetXML() As String
    Get
      Return MyGetXML()
    End Get
  End Property

  ''' <summary>
  ''' Reloads the template and fills name, project GUID and package GUID, in that order.
  ''' </summary>
  Private Function MyGetXML() As String
    Dim strOutput As String
    Dim objTemplate As New Template("XML", Application.StartupPath & "\StudioProjectTemplate.xml", mGenObject)
    strOutput = objTemplate.GetItem("Reference")
    strOutput = strOutput.Replace("@@PROJECTNAME", mProjectName)
    strOutput = strOutput.Replace("@@PROJECTGUID", mProjectGuid)
    strOutput = strOutput.Replace("@@PACKAGEGUID", mPackageGuid)
    Return strOutput
  End Function
End Class

Public Class ReferenceCollection
  Inherits CollectionBase

  Public Sub New()
  End Sub

  Public Sub Add(ByVal pReference As Reference)
    List.Add(pReference)
  End Sub

  Public Sub Remove(ByVal Index As Integer)
    List.RemoveAt(Index)
  End Sub

  Public Property Item(ByVal Index As Integer) As Reference
    Get
      Return CType(List.Item(Index), Reference)
    End Get
    Set(ByVal Value As Reference)
      List.Item(Index) = Value
    End Set
  End Property

  ''' <summary>
  ''' Joins each reference's XML in insertion order. Returns Nothing when the list is empty, because
  ''' the accumulator is never assigned.
  ''' </summary>
  Public Function GetXML() As String
    Dim oReference As Reference
    Dim strOutput As String
    For Each oReference In List
      strOutput += oReference.GetXML
    Next
    Return strOutput
  End Function
End Class

''' <summary>
''' One web reference, written by class name into the "Web Reference" fragment.
''' </summary>
Public Class WebReference
  Private mClassName As String = ""
  Private mOptions As GeneratorOptions.GeneratorOptions

  ''' <summary>
  ''' Leaves Options Nothing, so the Options property must be set before GetXML builds its Template.
  ''' </summary>
  Public Sub New()
  End Sub

  Public Sub New(ClassName As String, Options As GeneratorOptions.GeneratorOptions)
    mClassName = ClassName
    mOptions = Options
  End Sub

  Public Property ClassName() As String
    Get
      Return mClassName
    End Get
    Set(ByVal Value As String)
      mClassName = Value
    End Set
  End Property

  Public Property Options() As GeneratorOptions.GeneratorOptions
    Get
      Return mOptions
    End Get
    Set(value As GeneratorOptions.GeneratorOptions)
      mOptions = value
    End Set
  End Property

  Public Function GetXML() As String
    Dim strOutput As String = ""
    Dim oTemplate As New Template("XML", Application.StartupPath & "\StudioProjectTemplate.xml", mOptions)
    ' The item key contains a space, unlike the other keys in this file.
    strOutput = oTemplate.GetItem("Web Reference")
    strOutput = strOutput.Replace("@@CLASS", mClassName)
    Return strOutput
  End Function
End Class

Public Class WebReferenceCollection
  Inherits CollectionBase

  Public Sub New()
  End Sub

  Public Sub Add(ByVal Item As WebReference)
    List.Add(Item)
  End Sub

  Public Sub Remove(ByVal Index As Integer)
    List.RemoveAt(Index)
  End Sub

  ''' <summary>
  ''' Read-only, unlike Item on the other collections here, so entries can only be added or removed.
  ''' </summary>
  Public ReadOnly Property Item(ByVal Index As Integer) As WebReference
    Get
      Return CType(List.Item(Index), WebReference)
    End Get
  End Property

  ''' <summary>
  ''' Declared without a return type, so it returns Object. The StringBuilder makes an empty list
  ''' give "" rather than Nothing.
  ''' </summary>
  Public Function GetXML()
    Dim oWebRef As WebReference
    Dim strOutput As New StringBuilder
    For Each oWebRef In List
      strOutput.Append(oWebRef.GetXML())
    Next
    Return strOutput.ToString
  End Function
End Class

''' <summary>
''' Each concrete file kind supplies its own fragment, so FileCollection can hold a mix and emit
''' them uniformly.
''' </summary>
Public MustInherit Class File
  Public MustOverride ReadOnly Property GetXML() As String

End Class

''' <summary>
''' A code file entry whose SubType is written into the "VBFile" fragment alongside its path.
''' </summary>
Public Class VBFile
  Inherits File
  Private mPath As String
  Private mSubType As String
  Private mGenObject As GeneratorOptions.GeneratorOptions

  Public Sub New(ByVal pPath As String, ByVal pSubType As String, ByVal GenOptions As GeneratorOptions.GeneratorOptions)
    mPath = pPath
    mSubType = pSubType
    mGenObject = GenOptions
  End Sub

  Public Property Path() As String
    Get
      Return mPath
    End Get
    Set(ByVal Value As String)
      mPath = Value
    End Set
  End Property

  Public Property SubType() As String
    Get
      Return mSubType
    End Get
    Set(ByVal Value As String)
      mSubType = Value
    End Set
  End Property

  Public Overrides ReadOnly Property GetXML() As String
    Get
      Return MyGetXML()
    End Get
  End Property

  Private Function MyGetXML() As String
    Dim strOutput As String
    Dim objTemplate As New Template("XML", Application.StartupPath & "\StudioProjectTemplate.xml", mGenObject)
    strOutput = objTemplate.GetItem("VBFile")
    strOutput = strOutput.Replace("@@PATH", mPath)
    strOutput = strOutput.Replace("@@SUBTYPE", mSubType)
    Return strOutput
  End Function
End Class

Public Class ASPXResxFile
  Inherits File
  Private mPath As String
  Private mDependentUpon As String
  Private mGenObject As GeneratorOptions.GeneratorOptions

  Public Sub New(ByVal pPath As String, ByVal pDependentUpon As String, GenObject As GeneratorOptions.GeneratorOptions)
    mPath = pPath
    mDependentUpon = pDependentUpon
    mGenObject = GenObject
  End Sub

  Public Property Path() As String
    Get
      Return mPath
    End Get
    Set(ByVal Value As String)
      mPath = Value
    End Set
  End Property

  Public Property DependentUpon() As String
    Get
      Return mDependentUpon
    End Get
    Set(ByVal Value As String)
      mDependentUpon = Value
    End Set
  End Property

  Public Overrides ReadOnly Property GetXML() As String
    Get
      Return MyGetXML()
    End Get
  End Property

  Private Function MyGetXML() As String
    Dim strOutput As String
    Dim objTemplate As New Template("XML", Application.StartupPath & "\StudioProjectTemplate.xml", mGenObject)
    strOutput = objTemplate.GetItem("ASPXResxFile")
    strOutput = strOutput.Replace("@@PATH", mPath)
    strOutput = strOutput.Replace("@@DEPEND", mDependentUpon)
    Return strOutput
  End Function
End Class

''' <summary>
''' A page file entry identified only by its path.
''' </summary>
Public Class ASPXFile
  Inherits File
  Private mPath As String
  Private mGenObject As GeneratorOptions.GeneratorOptions

  Public Sub New(ByVal pPath As String, ByVal GenOptions As GeneratorOptions.GeneratorOptions)
    mPath = pPath
    mGenObject = GenOptions
  End Sub

  Public Property Path() As String
    Get
      Return mPath
    End Get
    Set(ByVal Value As String)
      mPath = Value
    End Set
  End Property

  Public Overrides ReadOnly Property GetXML() As String
    Get
      Return MyGetXML()
    End Get
  End Property

  Private Function MyGetXML() As String
    Dim strOutput As String
    Dim objTemplate As New Template("XML", Application.StartupPath & "\StudioProjectTemplate.xml", mGenObject)
    strOutput = objTemplate.GetItem("ASPXFile")
    strOutput = strOutput.Replace("@@PATH", mPath)
    Return strOutput
  End Function
End Class

Public Class ASPXVBFile
  Inherits File
  Private mPath As String
  Private mDependentUpon As String
  Private mGenObject As GeneratorOptions.GeneratorOptions

  Public Sub New(ByVal pPath As String, ByVal pDependentUpon As String, GenObject As GeneratorOptions.GeneratorOptions)
    mPath = pPath
    mDependentUpon = pDependentUpon
    mGenObject = GenObject
  End Sub

  Public Property Path() As String
    Get
      Return mPath
    End Get
    Set(ByVal Value As String)
      mPath = Value
    End Set
  End Property

  Public Property DependentUpon() As String
    Get
      Return mDependentUpon
    End Get
    Set(ByVal Value As String)
      mDependentUpon = Value
    End Set
  End Property

  Public Overrides ReadOnly Property GetXML() As String
    Get
      Return MyGetXML()
    End Get
  End Property

  Private Function MyGetXML() As String
    Dim strOutput As String
    Dim objTemplate As New Template("XML", Application.StartupPath & "\StudioProjectTemplate.xml", mGenObject)
    strOutput = objTemplate.GetItem("ASPXVBFile")
    strOutput = strOutput.Replace("@@PATH", mPath)
    strOutput = strOutput.Replace("@@DEPEND", mDependentUpon)
    Return strOutput
  End Function
End Class

''' <summary>
''' A configuration file entry identified only by its path.
''' </summary>
Public Class ConfigFile
  Inherits File
  Private mPath As String
  Private mGenObject As GeneratorOptions.GeneratorOptions

  Public Sub New(ByVal pPath As String, GenObject As GeneratorOptions.GeneratorOptions)
    mPath = pPath
    mGenObject = GenObject
  End Sub

  Public Property Path() As String
    Get
      Return mPath
    End Get
    Set(ByVal Value As String)
      mPath = Value
    End Set
  End Property

  Public Overrides ReadOnly Property GetXML() As String
    Get
      Return MyGetXML()
    End Get
  End Property

  Private Function MyGetXML() As String
    Dim strOutput As String
    Dim objTemplate As New Template("XML", Application.StartupPath & "\StudioProjectTemplate.xml", mGenObject)
    strOutput = objTemplate.GetItem("ConfigFile")
    strOutput = strOutput.Replace("@@PATH", mPath)
    Return strOutput
  End Function
End Class
Public Class FileCollection
  Inherits CollectionBase

  Public Sub New()
  End Sub

  Public Sub Add(ByVal pFile As File)
    List.Add(pFile)
  End Sub

  Public Sub Remove(ByVal Index As Integer)
    List.RemoveAt(Index)
  End Sub

  ''' <summary>
  ''' The index parameter has no type, so it is an Object and is converted when passed to List.Item.
  ''' </summary>
  Public Property Item(ByVal Index) As File
    Get
      Return CType(List.Item(Index), File)
    End Get
    Set(ByVal Value As File)
      List.Item(Index) = Value
    End Set
  End Property

  Public Function GetXML() As String
    Dim oFile As File
    Dim strOutput As String
    For Each oFile In List
      strOutput += oFile.GetXML
    Next
    Return strOutput
  End Function
End Class
