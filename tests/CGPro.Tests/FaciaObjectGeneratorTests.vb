Imports Microsoft.CodeAnalysis
Imports Microsoft.CodeAnalysis.VisualBasic
Imports ServersDLL.DataLayer
Imports Xunit

Public Class FaciaObjectGeneratorTests

    <Fact>
    Public Sub EachObjectGetsAFacadeThatTakesInTheTablesItRefersTo()
        Dim oOptions As GeneratorOptions.GeneratorOptions = GeneratorRun.Options()
        Dim oServers As ServerCollection = GeneratorRun.Prepared(oOptions)
        ' Customer's fields as the Access loaders leave them, naming no owner table: the types are
        ' still found by the object's name.
        For Each oField As Field In oServers(0).DatabaseCollection(0).Tables.FindByName("Customer").Fields
            oField.Table = ""
        Next
        GeneratorRun.Facades(oServers, oOptions)
        For Each oObject As BaseTable In GeneratorRun.Objects(oServers(0).DatabaseCollection(0))
            Assert.Contains("Public Class " & oObject.GenerateName & "Fo" & vbCrLf, oObject.FaciaObject.Script)
            Assert.Contains("Public Function Review(ByVal oDataObject As " & oObject.GenerateName & "Do)", oObject.FaciaObject.Script)
        Next
        Assert.Contains("oItem.Name = New NameType(oRow(""Name""))", oServers(0).DatabaseCollection(0).Tables.FindByName("Customer").FaciaObject.Script)
        ' Orders refers to Customer, so its facade also reaches Customer's data access.
        Dim sOrders As String = oServers(0).DatabaseCollection(0).Tables.FindByName("Orders").FaciaObject.Script
        Assert.Contains("Public Sub Insert(ByVal oDataObject As CustomerDo)", sOrders)
        Assert.Contains("Public Sub Insert(ByVal oDataObject As OrdersDo)", sOrders)
    End Sub

    ''' <summary>
    ''' The three layers (and the types) compile with the VB compiler, each as the project that the
    ''' solution builder makes of it (root namespace and project imports as it writes them): with
    ''' types and derived parameters (the defaults), and with plain types and parameters added one by one.
    ''' </summary>
    <Theory>
    <InlineData(True)>
    <InlineData(False)>
    Public Sub GeneratedLayersCompile(ByVal bTypesAndDerivedParameters As Boolean)
        Dim oOptions As GeneratorOptions.GeneratorOptions = GeneratorRun.Options()
        oOptions.CodeGenerationOptions.UseTypes = bTypesAndDerivedParameters
        oOptions.CodeGenerationOptions.UseDeriveParameters = bTypesAndDerivedParameters
        Dim oServers As ServerCollection = GeneratorRun.Prepared(oOptions)
        GeneratorRun.DataAccess(oServers, oOptions)
        GeneratorRun.DataObjects(oServers, oOptions)
        GeneratorRun.Facades(oServers, oOptions)
        Dim oDatabase As Database = oServers(0).DatabaseCollection(0)
        Dim oObjects As BaseTable() = GeneratorRun.Objects(oDatabase).ToArray()

        Dim oTypes As MetadataReference = Compile("ShopTypes", {If(oDatabase.TypeScript, "")})
        Dim oData As MetadataReference = Compile("ShopDataObjects", oObjects.Select(Function(o) o.DataObject.Script), oTypes)
        Dim oAccess As MetadataReference = Compile("ShopDataAccessObjects", oObjects.Where(Function(o) o.DataAccesObject IsNot Nothing).Select(Function(o) o.DataAccesObject.Script), oTypes)
        Compile("ShopFaciaObjects", oObjects.Where(Function(o) o.FaciaObject IsNot Nothing).Select(Function(o) o.FaciaObject.Script), oTypes, oData, oAccess)
    End Sub

    Private Shared Function Compile(ByVal sName As String, ByVal oSources As IEnumerable(Of String), ByVal ParamArray oReferences() As MetadataReference) As MetadataReference
        Dim oFramework As IEnumerable(Of MetadataReference) = {GetType(Object), GetType(Uri), GetType(System.Data.DataSet), GetType(System.Xml.XmlDocument), GetType(Microsoft.VisualBasic.Constants)}.Select(Function(t) CType(MetadataReference.CreateFromFile(t.Assembly.Location), MetadataReference))
        Dim oCompilation As VisualBasicCompilation = VisualBasicCompilation.Create(sName, oSources.Select(Function(s) VisualBasicSyntaxTree.ParseText(s)), oFramework.Concat(oReferences), New VisualBasicCompilationOptions(OutputKind.DynamicallyLinkedLibrary, rootNamespace:=sName, globalImports:=GlobalImport.Parse(FrontEndRun.ProjectImports)))
        Dim oImage As New IO.MemoryStream
        Dim oResult As Emit.EmitResult = oCompilation.Emit(oImage)
        Assert.True(oResult.Success, sName & ":" & vbCrLf & String.Join(vbCrLf, oResult.Diagnostics.Where(Function(d) d.Severity = DiagnosticSeverity.Error)))
        Return MetadataReference.CreateFromImage(oImage.ToArray())
    End Function

End Class
