Imports System.Windows.Forms
Imports ServersDLL.DataLayer
Imports Xunit

Public Class WebServiceTests

    ''' <summary>WebServiceGenerator's Execute after its Support check.</summary>
    Friend Shared Sub WebServices(ByVal oServers As ServerCollection, ByVal oOptions As GeneratorOptions.GeneratorOptions)
        Dim oAddin As New WebServiceGenerator.Addin
        ' One GenerationObject reads the template, and through its BaseObject it also carries the
        ' current object into GetScript and GetCodeBehind.
        Dim oGen As New AddinsDLL.GenerationObject(oOptions)
        oAddin.Initialize(oServers, oOptions, "")
        FrontEndRun.CallAddin(oAddin, "CalculateTotals")
        ' The template is read from WebServiceTemplate.xml in Application.StartupPath, so the file
        ' must be there when the tests run.
        FrontEndRun.SetField(oAddin, "mTemplate", oGen.GetTemplate(Application.StartupPath & "\WebServiceTemplate.xml"))
        For Each oServer As Server In oServers
            ' Set before the database loop and from the whole database collection, so it does not
            ' depend on which objects get a service.
            oServer.SupportingScript = CStr(FrontEndRun.CallAddin(oAddin, "GetSupportingScripts", oServer.DatabaseCollection))
            For Each oDatabase As Database In oServer.DatabaseCollection
                oServer.GeneratedApplicationType = GeneratedAppType.WebServices
                For Each oObject As BaseTable In GeneratorRun.Objects(oDatabase)
                    ' Must be set before the GetScript and GetCodeBehind calls below, which take
                    ' oGen and so work on this object.
                    oGen.BaseObject = oObject
                    ' Objects without stored procedures keep their WebServices value unchanged,
                    ' which AnObjectWithoutProceduresGetsNoService relies on.
                    If oObject.StoredProcs.Count > 0 Then
                        ' The arguments are evaluated left to right: GetScript first, then
                        ' GetCodeBehind. GetWebService then combines the two into a
                        ' WebServiceObject.
                        oObject.WebServices = CType(FrontEndRun.CallAddin(oAddin, "GetWebService", FrontEndRun.CallAddin(oAddin, "GetScript", oDatabase, oGen), FrontEndRun.CallAddin(oAddin, "GetCodeBehind", oGen, oDatabase)), WebServiceObject)
                    End If
                    ' Called for every object, whether or not it gets a service.
                    FrontEndRun.CallAddin(oAddin, "IncrementProgress")
                Next
            Next
        Next
    End Sub

    <Fact>
    Public Sub EachObjectWithProceduresGetsAServiceWithAMethodPerProcedure()
        Dim oOptions As GeneratorOptions.GeneratorOptions = GeneratorRun.Options()
        Dim oServers As ServerCollection = FrontEndRun.Layers(oOptions)
        WebServices(oServers, oOptions)
        Dim oServer As Server = oServers(0)
        Assert.Equal(GeneratedAppType.WebServices, oServer.GeneratedApplicationType)
        For Each oObject As BaseTable In GeneratorRun.Objects(oServer.DatabaseCollection(0))
            ' The Class attribute names the ShopServices namespace, which GeneratedServicesCompile
            ' uses as the root namespace.
            Assert.Contains("Class=""ShopServices." & oObject.GenerateName & """", oObject.WebServices.Script)
            Assert.Contains("<root>", oObject.WebServices.Resx)
            ' Every object's service has a Select function named after that object.
            Assert.Contains("Public Function Select" & oObject.GenerateName & "(", oObject.WebServices.CodeBehind)
        Next
        Dim sCustomer As String = oServer.DatabaseCollection(0).Tables.FindByName("Customer").WebServices.CodeBehind
        For Each sMethod As String In {"Insert", "Update", "Delete"}
            Assert.Contains("Public Function " & sMethod & "Customer(", sCustomer)
        Next
        ' The first view's service must not have a DeleteCustomerOrders function.
        Assert.DoesNotContain("Public Function DeleteCustomerOrders(", oServer.DatabaseCollection(0).Views(0).WebServices.CodeBehind)
        Assert.Contains("<add key=""ConnectionString"" value=""Data Source=localhost;", oServer.SupportingScript)
    End Sub

    ''' <summary>An object without stored procedures gets no service.</summary>
    <Fact>
    Public Sub AnObjectWithoutProceduresGetsNoService()
        Dim oOptions As GeneratorOptions.GeneratorOptions = GeneratorRun.Options()
        Dim oServers As ServerCollection = FrontEndRun.Layers(oOptions)
        Dim oView As ServersDLL.DataLayer.View = oServers(0).DatabaseCollection(0).Views(0)
        ' Replacing the procedures with an empty collection after Layers makes the Count check in
        ' WebServices skip this view, while the tables keep their procedures.
        oView.StoredProcs = New StoredProcCollection
        WebServices(oServers, oOptions)
        Assert.Null(oView.WebServices)
        Assert.NotNull(oServers(0).DatabaseCollection(0).Tables(0).WebServices)
    End Sub

    ''' <summary>
    ''' The services' code-behind compiles as the web project against System.Web.Services and the data access
    ''' layer, also for supplier, whose defaulted NOT NULL column follows its nullable ones: each argument of
    ''' the Select call is the variable of the select procedure's parameter in that position.
    ''' </summary>
    <Theory>
    <InlineData(True)>
    <InlineData(False)>
    Public Sub GeneratedServicesCompile(ByVal bTypes As Boolean)
        Dim oOptions As GeneratorOptions.GeneratorOptions = GeneratorRun.Options()
        oOptions.CodeGenerationOptions.UseTypes = bTypes
        oOptions.CodeGenerationOptions.UseDeriveParameters = bTypes
        Dim oSample As ServerCollection = SampleData.Servers()
        ' The supplier table is added to the sample before the layers are generated, so every
        ' layer includes it.
        SampleData.AddSuppliers(oSample(0).DatabaseCollection(0))
        Dim oServers As ServerCollection = FrontEndRun.Layers(oOptions, oSample)
        WebServices(oServers, oOptions)
        Dim oDatabase As Database = oServers(0).DatabaseCollection(0)
        Dim oSupplier As Table = oDatabase.Tables.FindByName("supplier")
        ' The first supplier procedure whose name starts with spSelect; its parameter order is
        ' what the Review call is checked against.
        Dim oSelect As StoredProc = oSupplier.StoredProcs.Cast(Of StoredProc).First(Function(p) p.Name.StartsWith("spSelect"))
        ' Takes the arguments of the .Review call after its first one. The greedy group runs to
        ' the last ")" on that line and is then split on ", ". For example, ".Review(x, a, b)"
        ' gives {"a", "b"}.
        Dim sArguments As String() = Text.RegularExpressions.Regex.Match(oSupplier.WebServices.CodeBehind, "\.Review\(\w+, (.*)\)").Groups(1).Value.Split({", "}, StringSplitOptions.None)
        ' There must be exactly one argument per parameter, with none missing or added.
        Assert.Equal(oSelect.Parameters.Count, sArguments.Length)
        For i As Integer = 0 To sArguments.Length - 1
            ' A parameter "@Name" becomes "Name", and the argument in the same position must end
            ' with it, so any shift in order fails here.
            Assert.EndsWith(oSelect.Parameters(i).Name.TrimStart("@"c), sArguments(i))
            ' Each argument must also be declared as a local in the code-behind.
            Assert.Contains("Dim " & sArguments(i) & " As ", oSupplier.WebServices.CodeBehind)
        Next
        Dim sDirectory As String = FrontEndRun.NewDirectory()
        Try
            Dim sLayers As String() = FrontEndRun.CompileLayers(sDirectory, oDatabase)
            ' The services of all objects compile into one ShopServices assembly against the four
            ' data layer assemblies.
            FrontEndRun.Compile(sDirectory, "ShopServices", GeneratorRun.Objects(oDatabase).Select(Function(o) o.WebServices.CodeBehind), FrontEndRun.WebImports, sLayers)
        Finally
            IO.Directory.Delete(sDirectory, True)
        End Try
    End Sub

End Class
