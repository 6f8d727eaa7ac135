Imports System.Reflection
Imports AddinsDLL
Imports ServersDLL.DataLayer
Imports Xunit

''' <summary>
''' Runs the generators on SampleData.Servers() the way their add-ins do after the key check:
''' stored procedures, field types, then data access, data objects and
''' facades. Each add-in's own private steps are called; the key check itself is never passed.
''' </summary>
Friend Module GeneratorRun

    ''' <summary>
    ''' The options file is found under the startup path with a backslash path; the project name
    ''' "Shop" is what later gives names such as "ShopDataAccessObjects".
    ''' </summary>
    Friend Function Options() As GeneratorOptions.GeneratorOptions
        Dim oOptions As New GeneratorOptions.GeneratorOptions(System.Windows.Forms.Application.StartupPath & "\Defaults\Options.xml")
        oOptions.ProjectName = "Shop"
        Return oOptions
    End Function

    ''' <summary>
    ''' Takes the first non-public instance method with this name and argument count whose every
    ''' parameter type, ByRef ones unwrapped to their element type, accepts the argument; a Nothing
    ''' argument never matches, as IsInstanceOfType(Nothing) is False, and First throws when no
    ''' overload fits.
    ''' </summary>
    Friend Function CallPrivate(ByVal oTarget As Object, ByVal sName As String, ByVal ParamArray args() As Object) As Object
        ' The overload whose parameters (ByRef ones too) take these arguments.
        Dim oMethod As MethodInfo = oTarget.GetType().GetMethods(BindingFlags.NonPublic Or BindingFlags.Instance).First(
            Function(m) m.Name = sName AndAlso m.GetParameters().Length = args.Length AndAlso
                m.GetParameters().Select(Function(p, i) If(p.ParameterType.IsByRef, p.ParameterType.GetElementType(), p.ParameterType).IsInstanceOfType(args(i))).All(Function(b) b))
        ' A ByRef parameter's new value is written back into args by Invoke, so the caller can
        ' read it there.
        Try
            Return oMethod.Invoke(oTarget, args)
        Catch ex As TargetInvocationException
            ' Rethrows the method's own exception so that a test sees it and not the reflection
            ' wrapper.
            Throw ex.InnerException
        End Try
    End Function

    Friend Function PrivateField(ByVal oTarget As Object, ByVal sName As String) As Object
        ' Finds only fields declared on the object's runtime type; a private field of a base class
        ' is not found, and a missing name gives Nothing and then a NullReferenceException.
        Return oTarget.GetType().GetField(sName, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(oTarget)
    End Function

    ''' <summary>
    ''' Tables, then views, then stored functions: the DAO test pairs this order with the order of
    ''' the web.config entries, so changing it breaks that pairing.
    ''' </summary>
    Friend Iterator Function Objects(ByVal oDatabase As Database) As IEnumerable(Of BaseTable)
        For Each oTable As Table In oDatabase.Tables
            Yield oTable
        Next
        For Each oView As ServersDLL.DataLayer.View In oDatabase.Views
            Yield oView
        Next
        For Each oFunction As StoredFunction In oDatabase.StoredFunctions
            Yield oFunction
        Next
    End Function

    ''' <summary>The sample with its stored procedures and, UseTypes on, its types.</summary>
    Friend Function Prepared(ByVal oOptions As GeneratorOptions.GeneratorOptions, Optional ByVal oServers As ServerCollection = Nothing) As ServerCollection
        ' Without a collection a fresh sample is built, so each call is independent of earlier
        ' tests.
        If oServers Is Nothing Then oServers = SampleData.Servers()
        Dim oProcs As New ProcGenerator.ProcedureGenerator(New ServersDLL.HighLighter(SampleData.TokenFile), oOptions, New GenerationObject(oOptions))
        For Each oServer As Server In oServers
            For Each oDatabase As Database In oServer.DatabaseCollection
                For Each oObject As BaseTable In Objects(oDatabase)
                    ' Each object gets a new empty StoredProcCollection before the server's
                    ' procedures are generated.
                    oObject.StoredProcs = New StoredProcCollection
                Next
            Next
            ' PROCTYPE.SQLALL asks for every kind of procedure, for the whole server at once.
            oProcs.Generate(oServer, PROCTYPE.SQLALL)
        Next
        If oOptions.CodeGenerationOptions.UseTypes Then
            Dim oTypes As New FieldTypeGenerator.Addin
            Dim oObject As New GenerationObject(oOptions)
            ' Initialize, then the type template, then the type info, in that order, and mTemplate
            ' is read only after these steps have run on the same add-in.
            oTypes.Initialize(oServers, oOptions, "")
            CallPrivate(oTypes, "CreateTypeTemplate", oObject)
            CallPrivate(oTypes, "CreateDataTypeInfo", oObject)
            Dim oTemplate As Template = CType(PrivateField(oTypes, "mTemplate"), Template)
            For Each oServer As Server In oServers
                For Each oDatabase As Database In oServer.DatabaseCollection
                    ' One script per database: the imports and interop items with @@VERSION
                    ' filled, the namespace start with the types namespace, one processed type a
                    ' line, then the namespace end.
                    Dim sbScript As New System.Text.StringBuilder(oTemplate.GetItem("ExtraImports") & oTemplate.GetItem("ComInterop"))
                    ' Replacing here touches only the template items, as the namespace and types
                    ' are appended afterwards.
                    sbScript.Replace("@@VERSION", oOptions.ApplicationVersion.ToString)
                    sbScript.Append(oObject.StartNameSpace.Replace("@@NAMESPACE", oOptions.Namespaces.TypesNameSpace & vbCrLf))
                    For Each oType As TypeObject In oDatabase.Types
                        sbScript.Append(CStr(CallPrivate(oTypes, "ProcessType", oType, oObject)) & vbCrLf)
                    Next
                    sbScript.Append(vbCrLf & oObject.EndNameSpace)
                    oDatabase.TypeScript = sbScript.ToString
                Next
            Next
        End If
        Return oServers
    End Function

    ''' <summary>GenerateDataAccessLayer after its Support check.</summary>
    Friend Sub DataAccess(ByVal oServers As ServerCollection, ByVal oOptions As GeneratorOptions.GeneratorOptions)
        Dim oAddin As New DAOGenerator.Addin
        Dim oGen As New GenerationObject(oOptions)
        Dim sbEntries As New System.Text.StringBuilder
        oAddin.Initialize(oServers, oOptions, "")
        ' The template must be loaded and the total counted before _currentTemplate is read and
        ' GetDAOCode runs.
        CallPrivate(oAddin, "LoadTemplate", oGen)
        CallPrivate(oAddin, "CountTotal")
        Dim oTemplate As Template = CType(PrivateField(oAddin, "_currentTemplate"), Template)
        For Each oServer As Server In oServers
            For Each oDatabase As Database In oServer.DatabaseCollection
                For Each oObject As BaseTable In Objects(oDatabase)
                    oGen.BaseObject = oObject
                    ' An object that allows none of select, insert, update or delete gets no data
                    ' access class and no web.config entry.
                    If oGen.SelectAllowed Or oGen.InsertAllowed Or oGen.UpdateAllowed Or oGen.DeleteAllowed Then
                        oObject.DataAccesObject = New DataAccessObject(CStr(CallPrivate(oAddin, "GetDAOCode", oGen, oDatabase)))
                        If oOptions.CodeGenerationOptions.UseRemoting Then
                            ' Replace runs over the whole builder, but earlier entries have
                            ' already lost their @@OBJECTNAME, so only the entry just appended
                            ' takes this object's name.
                            sbEntries.Append(oTemplate.GetItem("DataObject")).Replace("@@OBJECTNAME", oGen.GetContextName(ContextNameEnum.DataAccessObjects))
                        End If
                    End If
                Next
            Next
            ' sbEntries is shared by all servers; for project "Shop" @@PROJECTNAME becomes
            ' "ShopDataAccessObjects" and @@NAMESPACE gets the namespace with a trailing dot.
            sbEntries.Replace("@@PROJECTNAME", oOptions.ProjectName & "DataAccessObjects").Replace("@@NAMESPACE", oOptions.Namespaces.DataAccessLayerNameSpace & ".")
            If oOptions.CodeGenerationOptions.UseRemoting Then
                ' Set once a server, even when no object added an entry.
                oServer.DatabaseCollection.RemotingWebConfig = oTemplate.GetItem("WebConfig", "XML").Replace("@@OBJECTS", sbEntries.ToString)
            End If
        Next
    End Sub

    ''' <summary>ExecuteGeneration after its Support check.</summary>
    Friend Sub DataObjects(ByVal oServers As ServerCollection, ByVal oOptions As GeneratorOptions.GeneratorOptions)
        Dim oAddin As New DataObjectGenerator.Addin
        Dim oGen As New GenerationObject(oOptions)
        oAddin.Initialize(oServers, oOptions, "")
        CallPrivate(oAddin, "LoadTemplates", oGen)
        CallPrivate(oAddin, "CountItems")
        For Each oServer As Server In oServers
            For Each oDatabase As Database In oServer.DatabaseCollection
                For Each oObject As BaseTable In Objects(oDatabase)
                    ' Unlike data access and facades, every object gets a data object script, with
                    ' no check of allowed operations.
                    If oObject.DataObject Is Nothing Then oObject.DataObject = New ServersDLL.DataLayer.DataObject
                    oGen.BaseObject = oObject
                    oObject.DataObject.Script = CStr(CallPrivate(oAddin, "CreateBaseObject", oGen, oDatabase))
                Next
            Next
        Next
    End Sub

    ''' <summary>GenerateObjects after its Support check.</summary>
    Friend Sub Facades(ByVal oServers As ServerCollection, ByVal oOptions As GeneratorOptions.GeneratorOptions)
        Dim oAddin As New FaciaObjectGenerator.Addin
        Dim oGen As New GenerationObject(oOptions)
        oAddin.Initialize(oServers, oOptions, "")
        CallPrivate(oAddin, "GetTemplate", oGen)
        CallPrivate(oAddin, "GetTotals")
        For Each oServer As Server In oServers
            For Each oDatabase As Database In oServer.DatabaseCollection
                ' CreateClass works against the add-in's MainDatabase field, so it is set to each
                ' database before that database's objects are processed.
                oAddin.GetType().GetField("MainDatabase", BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(oAddin, oDatabase)
                For Each oObject As BaseTable In Objects(oDatabase)
                    oGen.BaseObject = oObject
                    If oGen.SelectAllowed OrElse oGen.InsertAllowed OrElse oGen.UpdateAllowed OrElse oGen.DeleteAllowed Then
                        oObject.FaciaObject = New FaciaObject(CStr(CallPrivate(oAddin, "CreateClass", oGen)))
                    End If
                Next
            Next
        Next
    End Sub

End Module

Public Class DAOGeneratorTests

    ''' <summary>
    ''' With remoting on, each class is also served by remoting, listed in the web.config of the DAO project.
    ''' </summary>
    <Fact>
    Public Sub EachObjectGetsADataAccessClassCallingItsProcedures()
        Dim oOptions As GeneratorOptions.GeneratorOptions = GeneratorRun.Options()
        ' Remoting on makes DataAccess build the web.config that this test reads.
        oOptions.CodeGenerationOptions.UseRemoting = True
        Dim oServers As ServerCollection = GeneratorRun.Prepared(oOptions)
        GeneratorRun.DataAccess(oServers, oOptions)
        Dim oConfig As New System.Xml.XmlDocument
        oConfig.LoadXml(oServers(0).DatabaseCollection.RemotingWebConfig)
        Dim oServices As System.Xml.XmlNodeList = oConfig.SelectNodes("/configuration/system.runtime.remoting/application/service/wellknown")
        Dim iObject As Integer = 0
        ' Only the first database is checked; iObject counts objects so each is paired with the
        ' wellknown entry at the same place, which holds only while every object allows some
        ' operation.
        For Each oObject As BaseTable In GeneratorRun.Objects(oServers(0).DatabaseCollection(0))
            Dim sScript As String = oObject.DataAccesObject.Script
            ' The class must be named after GenerateName with "Da" and inherit MarshalByRefObject,
            ' which remoting needs to serve it.
            Assert.Contains("Public Class " & oObject.GenerateName & "Da" & vbCrLf & vbTab & vbTab & "Inherits MarshalByRefObject", sScript)
            ' Any "@@" left means a template placeholder was not replaced.
            Assert.DoesNotContain("@@", sScript)
            For Each oProc As StoredProc In oObject.StoredProcs
                ' Each of the object's procedures must be named in quotes in its class.
                Assert.Contains("""" & oProc.Name & """", sScript)
            Next
            ' For Customer this reads "ShopDataAccessObjects.DataAccessLayer.CustomerDa,
            ' ShopDataAccessObjects".
            Assert.Equal("ShopDataAccessObjects.DataAccessLayer." & oObject.GenerateName & "Da, ShopDataAccessObjects", oServices(iObject).Attributes("type").Value)
            iObject += 1
        Next
        ' No extra entries: the web.config lists exactly one service for each object.
        Assert.Equal(iObject, oServices.Count)
    End Sub

End Class
