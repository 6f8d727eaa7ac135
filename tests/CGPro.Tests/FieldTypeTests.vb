Imports System.Reflection
Imports Microsoft.CodeAnalysis
Imports Microsoft.CodeAnalysis.VisualBasic
Imports ServersDLL.DataLayer
Imports Xunit

''' <summary>
''' Field types behind the key check: the work Addin.ProcessStrongTypes does once AddinsDLL.Support
''' has passed, run through the add-in's own members over the sample server.
''' </summary>
Public Class FieldTypeTests

    ''' <summary>
    ''' Binding flags for the add-in's non-public instance members, which these tests reach only by
    ''' reflection.
    ''' </summary>
    Private Const Flags As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Instance

    ''' <summary>
    ''' Picks the first non-public instance method with this name and as many parameters as
    ''' arguments were given, so overloads that differ in count are told apart, then invokes it on
    ''' the add-in.
    ''' </summary>
    Private Shared Function CallAddin(ByVal pAddin As FieldTypeGenerator.Addin, ByVal pName As String, ByVal ParamArray pArguments() As Object) As Object
        Dim oMethod As MethodInfo = Array.Find(GetType(FieldTypeGenerator.Addin).GetMethods(Flags), Function(m) m.Name = pName AndAlso m.GetParameters.Length = pArguments.Length)
        Return oMethod.Invoke(pAddin, pArguments)
    End Function

    ' ProcessStrongTypes after the Support check, for UseTypes on.
    Private Shared Sub ProcessStrongTypes(ByVal pAddin As FieldTypeGenerator.Addin, ByVal pServers As ServerCollection, ByVal pOptions As GeneratorOptions.GeneratorOptions)
        ' One generation object is passed to the template and data type setup and to every
        ' ProcessType call below; the template field is read only after these two calls.
        Dim oObject As New AddinsDLL.GenerationObject(pOptions)
        CallAddin(pAddin, "CreateTypeTemplate", oObject)
        CallAddin(pAddin, "CreateDataTypeInfo", oObject)
        ' mTemplate is private, so its value is read back through reflection.
        Dim oTemplate As AddinsDLL.Template = CType(GetType(FieldTypeGenerator.Addin).GetField("mTemplate", Flags).GetValue(pAddin), AddinsDLL.Template)
        For Each oDatabase As Database In pServers(0).DatabaseCollection
            ' Each database's script starts with the template's ExtraImports and ComInterop items,
            ' with @@VERSION replaced by the application version, then the namespace opening, with
            ' @@NAMESPACE replaced by the types namespace and a line break.
            Dim sScript As String = (oTemplate.GetItem("ExtraImports") & oTemplate.GetItem("ComInterop")).Replace("@@VERSION", pOptions.ApplicationVersion.ToString)
            sScript &= oObject.StartNameSpace.Replace("@@NAMESPACE", pOptions.Namespaces.TypesNameSpace & vbCrLf)
            For Each oType As TypeObject In oDatabase.Types
                sScript &= CStr(CallAddin(pAddin, "ProcessType", oType, oObject)) & vbCrLf
            Next
            ' Each type's code sits on its own line, followed by the namespace close; the result
            ' is stored as the database's TypeScript, which the compile step below parses.
            oDatabase.TypeScript = sScript & vbCrLf & oObject.EndNameSpace
        Next
    End Sub

    <Fact>
    Public Sub EachColumnShapeGetsOneTypeAndTheScriptCompiles()
        Dim oServers As ServerCollection = SampleData.Servers()
        Dim oOptions As New GeneratorOptions.GeneratorOptions
        oOptions.Language = "VB.NET"
        ' With types, converters and namespaces on and the types namespace set to ShopTypes, the
        ' compiled types are found below as ShopTypes.CreatedType and ShopTypes.TotalType.
        oOptions.CodeGenerationOptions.UseTypes = True
        oOptions.CodeGenerationOptions.CreateConverters = True
        oOptions.Namespaces.UseNamesSpaces = True
        oOptions.Namespaces.TypesNameSpace = "ShopTypes"
        Dim oAddin As New FieldTypeGenerator.Addin
        oAddin.Initialize(oServers, oOptions, "")

        ProcessStrongTypes(oAddin, oServers, oOptions)

        Dim oDatabase As Database = oServers(0).DatabaseCollection(0)
        ' Orders.CustomerID shares Customer.CustomerID's type through the relationship.
        Assert.Same(oDatabase.Types.FindType("CustomerID", "Customer"), oDatabase.Types.FindType("CustomerID", "Orders"))
        ' Names are joined in collection order and trimmed, so the assertion checks order as well
        ' as content: Orders.CustomerID adds no type of its own, and a later column that repeats a
        ' name gets a number, as Name then Name1.
        Dim sNames As String = ""
        For Each oType As TypeObject In oDatabase.Types
            sNames &= oType.Name & " "
        Next
        Assert.Equal("CustomerIDType NameType CreatedType ActiveType BalanceType OrderIDType OrderDateType TotalType CustomerID1Type Name1Type OrderID1Type Total1Type Return_ValueType CustomerID2Type", sNames.Trim)

        ' The VB.NET it writes compiles with the VB compiler, and a type converts as its column allows.
        Dim sFolder As String = IO.Path.GetDirectoryName(GetType(Object).Assembly.Location)
        ' Only the core library, System.dll and the Visual Basic runtime are referenced, so the
        ' type script must compile against those alone.
        Dim oCompilation As VisualBasicCompilation = VisualBasicCompilation.Create("FieldTypeTestTypes", {VisualBasicSyntaxTree.ParseText(oDatabase.TypeScript)},
            {MetadataReference.CreateFromFile(GetType(Object).Assembly.Location), MetadataReference.CreateFromFile(IO.Path.Combine(sFolder, "System.dll")), MetadataReference.CreateFromFile(GetType(Microsoft.VisualBasic.Constants).Assembly.Location)},
            New VisualBasicCompilationOptions(OutputKind.DynamicallyLinkedLibrary))
        Using oStream As New IO.MemoryStream
            Dim oResult As Emit.EmitResult = oCompilation.Emit(oStream)
            Assert.True(oResult.Success, String.Join(vbCrLf, oResult.Diagnostics))
            ' The emitted image is loaded into the test process so its types can be created and
            ' converted.
            Dim oAssembly As Assembly = Assembly.Load(oStream.ToArray)
            ' CreatedType is built from a date string and gives that date back through
            ' IConvertible; asking it for an Int32 throws with the message asserted, while
            ' TotalType built from 7 converts to 7.
            Dim oCreated As IConvertible = CType(Activator.CreateInstance(oAssembly.GetType("ShopTypes.CreatedType"), New Object() {"2024-01-15"}), IConvertible)
            Assert.Equal(New Date(2024, 1, 15), oCreated.ToDateTime(Nothing))
            Assert.Equal("A DateTime value cannot be converted to Int32", Assert.Throws(Of InvalidCastException)(Function() oCreated.ToInt32(Nothing)).Message)
            Assert.Equal(7, CType(Activator.CreateInstance(oAssembly.GetType("ShopTypes.TotalType"), New Object() {7}), IConvertible).ToInt32(Nothing))
        End Using
    End Sub

End Class
