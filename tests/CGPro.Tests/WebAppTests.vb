Imports System.Windows.Forms
Imports ServersDLL.DataLayer
Imports Xunit

Public Class WebAppTests

    ''' <summary>WebAppGenerator's GenerateWebApp after its Support check.</summary>
    Friend Shared Sub WebPages(ByVal oServers As ServerCollection, ByVal oOptions As GeneratorOptions.GeneratorOptions)
        Dim oAddin As New WebAppGenerator.Addin
        oAddin.Initialize(oServers, oOptions, "")
        FrontEndRun.CallAddin(oAddin, "SetupProgress")
        For Each oServer As Server In oServers
            ' Reset for each server, so pages written for one server never cause another server's
            ' web.config or stylesheet.
            Dim bWrite As Boolean = False
            For Each oDatabase As Database In oServer.DatabaseCollection
                oServer.GeneratedApplicationType = GeneratedAppType.Web
                ' Or does not short-circuit in VB, and the call sits on its left anyway, so both
                ' write steps run for every database even once bWrite is True.
                bWrite = CBool(FrontEndRun.CallAddin(oAddin, "WriteAppFiles", oDatabase, oServer)) Or bWrite
                bWrite = CBool(FrontEndRun.CallAddin(oAddin, "WriteDataFiles", oDatabase, oServer)) Or bWrite
            Next
            If bWrite Then
                ' The web.config text from all the server's databases goes into SupportingScript
                ' and the stylesheet into MainFormScript, the fields the tests read.
                oServer.SupportingScript = CStr(FrontEndRun.CallAddin(oAddin, "CreateSupportFiles", oServer.DatabaseCollection))
                oServer.MainFormScript = CStr(FrontEndRun.CallAddin(oAddin, "CreateStyleSheet"))
            End If
        Next
    End Sub

    <Fact>
    Public Sub EachObjectGetsALocatePageAndADataPageAndTheServerItsConfiguration()
        Dim oOptions As GeneratorOptions.GeneratorOptions = GeneratorRun.Options()
        ' Layers generates procedures, types, data access, data objects and facades first, and the
        ' pages build on these.
        Dim oServers As ServerCollection = FrontEndRun.Layers(oOptions)
        WebPages(oServers, oOptions)
        Dim oServer As Server = oServers(0)
        Assert.Equal(GeneratedAppType.Web, oServer.GeneratedApplicationType)
        For Each oObject As BaseTable In GeneratorRun.Objects(oServer.DatabaseCollection(0))
            ' The Inherits attribute names the ShopUserInterface namespace.
            ' GeneratedCodeBehindCompiles compiles the code-behind under that root namespace, so
            ' the markup and the classes line up.
            Assert.Contains("Inherits=""ShopUserInterface.frmLocate" & oObject.GenerateName & """", oObject.FindUserInterfaceObject.Script)
            ' The vbCrLf after the class name makes the check fail for a longer name that only
            ' starts with this one.
            Assert.Contains("Public Class frmLocate" & oObject.GenerateName & vbCrLf, oObject.FindUICodeBehind)
            Assert.Contains("Inherits=""ShopUserInterface.frm" & oObject.GenerateName & """", oObject.UserInterfaceObject.Script)
            Assert.Contains("Public Class frm" & oObject.GenerateName & vbCrLf, oObject.UICodeBehind)
            ' No "@@" may remain in any of the object's four generated texts.
            Assert.DoesNotContain("@@", oObject.FindUserInterfaceObject.Script & oObject.FindUICodeBehind & oObject.UserInterfaceObject.Script & oObject.UICodeBehind)
        Next
        ' One connection string per database, without the OLE DB provider.
        Assert.Contains("<add key=""ConnectionString"" value=""Data Source=localhost;", oServer.SupportingScript)
        Assert.DoesNotContain("Provider", oServer.SupportingScript)
        ' The stylesheet's grid header rule must give a colour as six uppercase hexadecimal
        ' digits.
        Assert.Matches("\.GridHeader\s*\{\s*background-color: #[0-9A-F]{6};", oServer.MainFormScript)
    End Sub

    ''' <summary>Objects whose select is not generated get no pages, and then no web.config or stylesheet.</summary>
    <Fact>
    Public Sub WithoutSelectableObjectsNoPagesAndNoConfiguration()
        Dim oOptions As GeneratorOptions.GeneratorOptions = GeneratorRun.Options()
        oOptions.SQLGenerationOptions.GenerateSelectProcedures = False
        ' The raw sample is used without Layers, so none of the data layers are generated before
        ' the pages.
        Dim oServers As ServerCollection = SampleData.Servers()
        WebPages(oServers, oOptions)
        For Each oObject As BaseTable In GeneratorRun.Objects(oServers(0).DatabaseCollection(0))
            Assert.Null(oObject.UserInterfaceObject)
            Assert.Null(oObject.FindUserInterfaceObject)
        Next
        Assert.Null(oServers(0).SupportingScript)
        Assert.Null(oServers(0).MainFormScript)
    End Sub

    ''' <summary>
    ''' The pages' code-behind compiles as the web project against System.Web and the data layers,
    ''' also when the table that Orders.CustomerID refers to is not selected.
    ''' </summary>
    <Theory>
    <InlineData(True, False)>
    <InlineData(False, False)>
    <InlineData(False, True)>
    Public Sub GeneratedCodeBehindCompiles(ByVal bTypes As Boolean, ByVal bWithoutCustomer As Boolean)
        Dim oOptions As GeneratorOptions.GeneratorOptions = GeneratorRun.Options()
        ' UseTypes and UseDeriveParameters vary together. This gives three runs: both on; both
        ' off; and both off with the first table removed.
        oOptions.CodeGenerationOptions.UseTypes = bTypes
        oOptions.CodeGenerationOptions.UseDeriveParameters = bTypes
        Dim oSample As ServerCollection = SampleData.Servers()
        ' The table is removed before Layers, so every layer is also generated without it.
        If bWithoutCustomer Then oSample(0).DatabaseCollection(0).Tables.Remove(0)
        Dim oServers As ServerCollection = FrontEndRun.Layers(oOptions, oSample)
        WebPages(oServers, oOptions)
        Dim oDatabase As Database = oServers(0).DatabaseCollection(0)
        Dim sDirectory As String = FrontEndRun.NewDirectory()
        Try
            ' The data layer assemblies are compiled first, and their four paths become the
            ' references of the page project.
            Dim sLayers As String() = FrontEndRun.CompileLayers(sDirectory, oDatabase)
            Dim oSources As New List(Of String)
            For Each oObject As BaseTable In GeneratorRun.Objects(oDatabase)
                oSources.Add(oObject.FindUICodeBehind)
                oSources.Add(oObject.UICodeBehind)
            Next
            ' Both code-behinds of every object go into one ShopUserInterface assembly, and
            ' Compile asserts that it has no errors.
            FrontEndRun.Compile(sDirectory, "ShopUserInterface", oSources, FrontEndRun.WebImports, sLayers)
        Finally
            ' Runs even when an assertion fails, deleting the temporary directory and everything
            ' in it.
            IO.Directory.Delete(sDirectory, True)
        End Try
    End Sub

End Class
