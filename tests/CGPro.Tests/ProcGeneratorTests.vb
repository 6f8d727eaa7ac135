Imports ServersDLL.DataLayer
Imports Xunit

''' <summary>
''' Stored procedures behind the key check: ProcedureGenerator.Generate over the sample server, as
''' the add-in's GenerateProcs runs it once AddinsDLL.Support has passed.
''' </summary>
Public Class ProcGeneratorTests

    Private Shared Function NewOptions() As GeneratorOptions.GeneratorOptions
        Dim oOptions As New GeneratorOptions.GeneratorOptions
        ' VB.NET is the only option the tests set before generating.
        oOptions.Language = "VB.NET"
        Return oOptions
    End Function

    ' The part of Addin.GenerateProcs after the key check: fresh procedure collections, then Generate.
    Private Shared Function Generate(ByVal pServer As Server, ByVal pOptions As GeneratorOptions.GeneratorOptions) As Database
        ' Only the first database is prepared, but Generate is given the whole server.
        Dim oDatabase As Database = pServer.DatabaseCollection(0)
        ' Fresh collections, so each object starts without procedures and only what Generate adds
        ' is counted.
        For Each oTable As Table In oDatabase.Tables : oTable.StoredProcs = New StoredProcCollection : Next
        For Each oView As View In oDatabase.Views : oView.StoredProcs = New StoredProcCollection : Next
        For Each oFunction As StoredFunction In oDatabase.StoredFunctions : oFunction.StoredProcs = New StoredProcCollection : Next
        ' The highlighter reads the sample's token file; its colouring appears in DisplayScript,
        ' checked below.
        Dim oGenerator As New ProcGenerator.ProcedureGenerator(New ServersDLL.HighLighter(SampleData.TokenFile), pOptions, New AddinsDLL.GenerationObject(pOptions))
        oGenerator.Generate(pServer, ProcType.SQLALL)
        Return oDatabase
    End Function

    ''' <summary>
    ''' Builds "name:type:count" entries separated by spaces, e.g. "spDeleteCustomer:Delete:1"; Trim
    ''' removes the final space, and an empty collection gives "".
    ''' </summary>
    Private Shared Function Names(ByVal pProcs As StoredProcCollection) As String
        Dim sNames As String = ""
        For Each oProc As StoredProc In pProcs
            sNames &= oProc.Name & ":" & oProc.Type.ToString & ":" & oProc.Parameters.Count & " "
        Next
        Return sNames.Trim
    End Function

    <Fact>
    Public Sub EveryObjectGetsItsProceduresAndTheDatabaseItsScript()
        Dim oDatabase As Database = Generate(SampleData.Servers()(0), NewOptions())

        ' Names from the prefixes and GenerateName, parameters from the fields (identity left out of insert).
        Dim oCustomer As Table = oDatabase.Tables.FindByName("Customer")
        Assert.Equal("Customer", oCustomer.GenerateName)
        ' Select takes all five fields and insert four, because the identity key is left out of
        ' insert; update takes all five and delete only the key.
        Assert.Equal("spInsertCustomer:BaseInsert:4 spSelectCustomer:BaseSelect:5 spUpdateCustomer:Update:5 spDeleteCustomer:Delete:1", Names(oCustomer.StoredProcs))
        Assert.Equal("spInsertOrders:BaseInsert:3 spSelectOrders:BaseSelect:4 spUpdateOrders:Update:4 spDeleteOrders:Delete:1", Names(oDatabase.Tables.FindByName("Orders").StoredProcs))
        ' A view has no key, so no update or delete; a function gets a select over its result.
        Assert.Equal("spInsertCustomerOrders:BaseInsert:3 spSelectCustomerOrders:BaseSelect:5", Names(oDatabase.Views(0).StoredProcs))
        ' The function gets only a select, with two parameters.
        Assert.Equal("spSelectCustomerTotal:BaseSelect:2", Names(oDatabase.StoredFunctions(0).StoredProcs))
        ' The delete's single parameter is the key field prefixed with @.
        Assert.Equal("@CustomerID", oCustomer.StoredProcs(3).Parameters(0).Name)

        Dim sScript As String = oDatabase.StoredProcedureScript
        ' Each parameter sits on its own line, indented with a tab and ended with CRLF.
        Assert.Contains("CREATE PROCEDURE [dbo].[spInsertCustomer]" & vbCrLf & vbTab & "@Name varchar(50)," & vbCrLf, sScript)
        Assert.Contains("SELECT Scope_Identity()", sScript)
        Assert.Contains("FROM CustomerTotal(@CustomerID)", sScript)
        ' A field's default value becomes a null check inside the procedure.
        Assert.Contains("IF @Created IS NULL SET @Created = (getdate())", sScript)
        Assert.Contains("An update procedure was not generated for CustomerOrders because it does not have a primary key", sScript)
        Assert.Contains("A delete procedure was not generated for CustomerTotal because user defined functions are read-only", sScript)
        Assert.Contains("-- Procedure:   spUpdateOrders", sScript)
        ' Removes the one allowed system variable, so any other "@@", such as a doubled parameter
        ' prefix, fails the test.
        Assert.DoesNotContain("@@", sScript.Replace("@@ROWCOUNT", ""))
        ' DisplayScript is HTML, coloured with FONT tags.
        Assert.Contains("<FONT COLOR=", oCustomer.StoredProcs(0).DisplayScript)
    End Sub

    <Fact>
    Public Sub EachDatabaseOfAServerGetsOnlyItsOwnScript()
        Dim oServer As Server = SampleData.Servers()(0)
        ' The same database is added twice to one server.
        oServer.DatabaseCollection.Add(SampleData.Servers()(0).DatabaseCollection(0))
        ' Names are made unique across the server, so the second database's procedures end in 1.
        Assert.Contains("[spInsertCustomer]", Generate(oServer, NewOptions()).StoredProcedureScript)
        Assert.Contains("[spInsertCustomer1]", oServer.DatabaseCollection(1).StoredProcedureScript)
        ' The second database's script holds only its own, renamed, procedures.
        Assert.DoesNotContain("[spInsertCustomer]", oServer.DatabaseCollection(1).StoredProcedureScript)
    End Sub

    <Fact>
    Public Sub ATableWithoutPrimaryKeyGetsOnlyInsertAndSelect()
        Dim oServer As Server = SampleData.Servers()(0)
        Dim oOrders As Table = oServer.DatabaseCollection(0).Tables.FindByName("Orders")
        ' The fields are rebuilt from a clone with the four Boolean arguments False, so Orders has
        ' no key; insert then takes all four fields where it took three before.
        Dim oFields As FieldCollection = oOrders.Fields.Clone
        oOrders.Fields.Clear()
        For Each oField As Field In oFields
            oOrders.Fields.Add(New Field(oField.Name, oField.Type, oField.Length, 0, 0, "", False, False, False, False, "", oField.Type, oField.SQLName))
        Next

        Dim sScript As String = Generate(oServer, NewOptions()).StoredProcedureScript

        Assert.Equal("spInsertOrders:BaseInsert:4 spSelectOrders:BaseSelect:4", Names(oOrders.StoredProcs))
        Assert.Contains("An update procedure was not generated for Orders because it does not have a primary key", sScript)
        Assert.Contains("A delete procedure was not generated for Orders because it does not have a primary key", sScript)
    End Sub

    <Fact>
    Public Sub ADecimalParameterKeepsItsPrecisionAndScale()
        Dim oServer As Server = SampleData.Servers()(0)
        Dim oFields As FieldCollection = oServer.DatabaseCollection(0).Tables.FindByName("Orders").Fields
        ' Index 3 is Total, the last column in the insert's field list below; it is replaced by a
        ' decimal with precision 10 and scale 2.
        oFields.Remove(3)
        oFields.Add(New Field("Total", "decimal", 0, 10, 2, "", False, False, False, False, "", "decimal", "Total"))

        Dim sScript As String = Generate(oServer, NewOptions()).StoredProcedureScript

        Assert.Contains(vbTab & "@Total decimal(10,2)" & vbCrLf, sScript)
        ' The second form, with "= null", is the optional parameter that the select uses.
        Assert.Contains(vbTab & "@Total decimal(10,2) = null" & vbCrLf, sScript)
    End Sub

    <Fact>
    Public Sub InlineStatementsLiveOnlyOnTheProcedures()
        Dim oOptions As GeneratorOptions.GeneratorOptions = NewOptions()
        ' Without procedures, each statement is kept inline on its procedure object.
        oOptions.SQLGenerationOptions.UseProcedures = False

        Dim oDatabase As Database = Generate(SampleData.Servers()(0), oOptions)

        ' No database script is built at all.
        Assert.Null(oDatabase.StoredProcedureScript)
        Dim oOrders As StoredProcCollection = oDatabase.Tables.FindByName("Orders").StoredProcs
        Assert.Equal("INSERT INTO Orders (CustomerID, OrderDate, Total) VALUES (@CustomerID, @OrderDate, @Total); SELECT Scope_Identity()", oOrders(0).Script)
        Assert.Equal("UPDATE Orders SET CustomerID = @CustomerID, OrderDate = @OrderDate, Total = @Total WHERE ((OrderID = @OrderID))", oOrders(2).Script)
        Assert.Equal("DELETE FROM Orders WHERE ((OrderID = @OrderID))", oOrders(3).Script)
        ' Each filter in the select is written as "= @x OR @x is null", so a parameter left null
        ' does not filter.
        Assert.StartsWith("SELECT OrderID,CustomerID,OrderDate,Total FROM Orders Where((OrderID = @OrderID OR @OrderID is null)AND", oOrders(1).Script)
    End Sub

    <Fact>
    Public Sub ContextNamesTheGeneratorsUseMeanTheirObjects()
        Dim oOptions As GeneratorOptions.GeneratorOptions = NewOptions()
        ' The form prefix is added only to the user interface name.
        oOptions.InterfaceGenerationOptions.FormPrefix = "frm"
        Dim oTable As Table = SampleData.Servers()(0).DatabaseCollection(0).Tables(0)
        oTable.GenerateName = "Client"
        Dim oObject As New AddinsDLL.GenerationObject(oTable, oOptions)

        Assert.Equal("spInsertClient", oObject.GetContextName(AddinsDLL.ContextNameEnum.Insert))
        Assert.Equal("spSelectClient", oObject.GetContextName(AddinsDLL.ContextNameEnum.Select))
        ' The class name comes from the table's Name, Customer; the other names use GenerateName
        ' followed by a suffix.
        Assert.Equal("Customer", oObject.GetContextName(AddinsDLL.ContextNameEnum.Class))
        Assert.Equal("ClientDa", oObject.GetContextName(AddinsDLL.ContextNameEnum.DataAccessLayerItemName))
        Assert.Equal("ClientDo", oObject.GetContextName(AddinsDLL.ContextNameEnum.DataObjectName))
        Assert.Equal("ClientFo", oObject.GetContextName(AddinsDLL.ContextNameEnum.FaciaObjectName))
        Assert.Equal("ClientCollection", oObject.GetContextName(AddinsDLL.ContextNameEnum.FaciaCollectionName))
        Assert.Equal("frmClientUi", oObject.GetContextName(AddinsDLL.ContextNameEnum.UserInterfaceName))
    End Sub

End Class
