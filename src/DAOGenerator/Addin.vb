' Generates data access class source for each table, view and stored function in a server
' collection, filling placeholder tags in templates loaded from DAOTemplate.xml. HandleMenu option
' 0 runs GenerateDataAccessLayer. That method loads the template once, counts objects for
' progress, then sets the shared GenerationObject's BaseObject to each object in turn and calls
' GetDAOCode. GetDAOCode builds the class shell and calls GetFunctions, which chains the insert,
' delete, update and select builders. Each builder picks its parameter and add-parameter helpers
' according to the procedure, typed and derive-parameter options. Initialize must run first,
' because every method reads the servers, options and key it stores; results come back only
' through the events and the DataAccesObject property set on each object.
Imports AddinsDLL
Imports GeneratorOptions
Imports ServersDLL.DataLayer
Imports System.Text
Imports System.Windows.Forms


''' <summary>
''' Add-in built on the AddIns base class; the host calls Initialize, then HandleMenu, and listens
''' for the events below. State held in the fields persists between calls on the same instance.
''' </summary>
Public Class Addin
    Inherits AddinsDLL.AddIns


    ''' <summary>
    ''' These events are declared Shadows, so they hide the base class events of the same names; a
    ''' host must attach handlers through a reference typed as Addin to receive what this class
    ''' raises.
    ''' </summary>
    Public Shadows Event ShowWindow(ByVal pForm As System.Windows.Forms.Form)
    Public Shadows Event Finished(ByVal oServer As Object)
    ''' <summary>
    ''' Carries a whole percentage from 0 to 100, computed by SetProgress.
    ''' </summary>
    Public Shadows Event ReportProgress(ByVal pCurrent As Integer)
    Public Shadows Event ReportError(ByVal ex As Exception)
    Public Shadows Event ReportMessage(ByVal pMessage As String)

    ''' <summary>
    ''' Server tree passed to Initialize. Both CountTotal and GenerateDataAccessLayer walk it, and
    ''' it is handed back through Finished with each processed object's DataAccesObject filled in.
    ''' </summary>
    Private c_Servers As ServersDLL.DataLayer.ServerCollection
    ''' <summary>
    ''' Generator settings whose CodeGenerationOptions, SQLGenerationOptions, Namespaces and Regions
    ''' values decide which template items every builder uses.
    ''' </summary>
    Private c_Options As GeneratorOptions.GeneratorOptions
    Private Anchor As String = vbTab
    ''' <summary>
    ''' Template loaded once per run by LoadTemplate; every builder reads its items with GetItem, so
    ''' it must be set before GetDAOCode is called.
    ''' </summary>
    Private _currentTemplate As AddinsDLL.Template
    ''' <summary>
    ''' Set to True after the first class is built, so ReplaceCOMint inserts the ComInterop item and
    ''' version only once. Nothing in this class resets it, so later runs on the same instance strip
    ''' the tag instead.
    ''' </summary>
    Private _hasComInterop As Boolean = False

    ''' <summary>
    ''' Progress counters: CountTotal sets the total and zeroes the current item, and SetProgress
    ''' advances the current item once per object.
    ''' </summary>
    Private _currentItem As Integer
    Private _totalItems As Integer
    ''' <summary>
    ''' Key received in Initialize, passed to Support to decide whether generation may proceed.
    ''' </summary>
    Private c_Key As String

    ''' <summary>
    ''' Base class hook with no behaviour in this add-in; GetUserOptions and UseWizardFlag are
    ''' likewise empty.
    ''' </summary>
    Public Overrides Sub GetNextWindow()
        'Overrides for inherit
    End Sub
    Public Overrides Sub GetUserOptions()

        'Overrides for inherit
    End Sub
    ''' <summary>
    ''' Dispatches menu choices; only option 0 does anything, and any other value is ignored without
    ''' raising an event.
    ''' </summary>
    Public Overrides Sub HandleMenu(ByVal pOption As Integer)
        Try
            Select Case pOption
                Case 0
                    GenerateDataAccessLayer()
            End Select
        Catch ex As Exception

            ' Errors escaping the generator are reported rather than rethrown, so the host sees
            ' them only through ReportError.
            RaiseEvent ReportError(ex)

        End Try
    End Sub
    ''' <summary>
    ''' Stores the host's objects for later calls. oServer and oOptions arrive as Object and are
    ''' converted on assignment, so passing another type fails here with a cast error.
    ''' </summary>
    Public Overrides Sub Initialize(ByVal oServer As Object, ByVal oOptions As Object, ByVal Key As String)
        c_Servers = oServer
        c_Options = oOptions
        c_Key = Key
    End Sub
    Public Overrides Sub UseWizardFlag()

    End Sub
    ''' <summary>
    ''' Drives a full run: checks the support key, loads the template, counts objects, generates
    ''' code per object and builds the remoting configuration per server. Finished is raised from
    ''' the Finally block, so the host receives it even after an error.
    ''' </summary>
    Private Sub GenerateDataAccessLayer()
        Dim daoCode As String = ""
        ' One GenerationObject serves every object; its BaseObject is reassigned before each
        ' object's permission checks and code generation.
        Dim objectGen As New GenerationObject(c_Options)
        ' Collects one DataObject template entry per generated object when remoting is on; the
        ' project and namespace tags in it are filled once each server's databases are done.
        Dim dataObjects As New System.Text.StringBuilder()
        Dim d As Database
        Dim sp As StoredFunction
        '*************************************************
        'raise an event to inform of data access generation
        '*************************************************
        RaiseEvent ReportMessage("Generating Data Access Objects")
        Try
            '***********************************************
            'Check that the support date hasn't expired
            '***********************************************
            Dim supports As Support = New Support(c_Key, "326")
            ' An expired key stops the run before the template is loaded; the thrown exception
            ' lands in the Catch below and is reported through ReportError.
            If supports.Expired = True Then
                Throw New System.Exception("You are not allowed to generate this layer as your product has expired")
            End If
            '***************************************************
            'We will be generating a lot of data access code so
            'just get hold of the template that we need and run
            'with keeping the template object.
            '***************************************************
            LoadTemplate(objectGen)
            '****************************************
            'Set up the current item for progress bar
            '****************************************
            CountTotal()
            '*******************************************************
            'As we need to get our settings for all the objects that
            'we are going to be generating code for we will have to
            'do a a loop through the collection of servers, databases
            'and their objects.
            '********************************************************
            Dim s As Server



            ' Within each database, tables, views and stored functions are handled in that order,
            ' each by the same steps.
            For Each s In c_Servers
                For Each d In s.DatabaseCollection
                    For Each tbl As Table In d.Tables
                        objectGen.BaseObject = tbl
                        ' Code is generated only if at least one of the four operations is
                        ' allowed. SetProgress still runs for skipped objects, so the count stays
                        ' in step with CountTotal, which counts every object.
                        If objectGen.SelectAllowed Or objectGen.InsertAllowed Or objectGen.UpdateAllowed Or objectGen.DeleteAllowed Then
                            daoCode = GetDAOCode(objectGen, d)
                            tbl.DataAccesObject = New DataAccessObject(daoCode)
                            If c_Options.CodeGenerationOptions.UseRemoting Then
                                ' The Replace right after Append affects only the new entry,
                                ' because earlier entries already had their @@OBJECTNAME tag
                                ' replaced.
                                dataObjects.Append(_currentTemplate.GetItem("DataObject"))
                                dataObjects.Replace("@@OBJECTNAME", objectGen.GetContextName(ContextNameEnum.DataAccessObjects))
                            End If
                        End If
                        SetProgress()
                    Next
                    For Each vw As ServersDLL.DataLayer.View In d.Views
                        objectGen.BaseObject = vw
                        If objectGen.SelectAllowed Or objectGen.InsertAllowed Or objectGen.UpdateAllowed Or objectGen.DeleteAllowed Then
                            daoCode = GetDAOCode(objectGen, d)
                            vw.DataAccesObject = New DataAccessObject(daoCode)
                            If c_Options.CodeGenerationOptions.UseRemoting Then
                                dataObjects.Append(_currentTemplate.GetItem("DataObject"))
                                dataObjects.Replace("@@OBJECTNAME", objectGen.GetContextName(ContextNameEnum.DataAccessObjects))
                            End If
                        End If
                        SetProgress()
                    Next
                    ' Stored functions go through the same permission filter and generation as
                    ' tables and views.
                    For Each sp In d.StoredFunctions
                        objectGen.BaseObject = sp
                        If objectGen.SelectAllowed Or objectGen.InsertAllowed Or objectGen.UpdateAllowed Or objectGen.DeleteAllowed Then
                            daoCode = GetDAOCode(objectGen, d)
                            sp.DataAccesObject = New DataAccessObject(daoCode)
                            If c_Options.CodeGenerationOptions.UseRemoting Then
                                dataObjects.Append(_currentTemplate.GetItem("DataObject"))
                                dataObjects.Replace("@@OBJECTNAME", objectGen.GetContextName(ContextNameEnum.DataAccessObjects))
                            End If
                        End If
                        SetProgress()
                    Next
                Next
                ' The project tag gets DataAccessObjects appended to the project name, e.g. a
                ' project named Sales yields SalesDataAccessObjects.
                dataObjects.Replace("@@PROJECTNAME", c_Options.ProjectName & "DataAccessObjects")
                ' Unlike GetNamespace, this check ignores UseNamesSpaces and only looks for a
                ' non-blank namespace. That namespace is written with a trailing dot as a prefix,
                ' so MyApp.Data yields "MyApp.Data.".
                If Not c_Options.Namespaces.DataAccessLayerNameSpace Is Nothing AndAlso c_Options.Namespaces.DataAccessLayerNameSpace.Trim <> "" Then
                    dataObjects.Replace("@@NAMESPACE", c_Options.Namespaces.DataAccessLayerNameSpace & ".")
                Else
                    dataObjects.Replace("@@NAMESPACE", "")
                End If
                If c_Options.CodeGenerationOptions.UseRemoting Then
                    ' The collected entries replace @@OBJECTS in the WebConfig item of the XML
                    ' section, and the result is stored on this server's DatabaseCollection.
                    s.DatabaseCollection.RemotingWebConfig = _currentTemplate.GetItem("WebConfig", "XML").Replace("@@OBJECTS", dataObjects.ToString)
                End If

            Next
        Catch ex As Exception

            ' Any failure, including the expiry check, ends the whole run; objects already
            ' processed keep the DataAccesObject they were given.
            RaiseEvent ReportError(ex)

        Finally
            ' Hands the same server collection back so the host can read the generated
            ' DataAccesObject values.
            RaiseEvent Finished(c_Servers)
        End Try
    End Sub

    ''' <summary>
    ''' Counts every table, view and stored function across all servers and databases, whatever
    ''' operations are allowed, and resets the current item so a new run starts from zero.
    ''' </summary>
    Private Sub CountTotal()
        Dim s As Server
        Dim d As Database
        Dim sp As StoredFunction

        _totalItems = 0
        _currentItem = 0
        For Each s In c_Servers
            For Each d In s.DatabaseCollection
                Dim tbl As Table
                For Each tbl In d.Tables
                    _totalItems += 1
                Next
                Dim vw As ServersDLL.DataLayer.View
                For Each vw In d.Views
                    _totalItems += 1
                Next
                For Each sp In d.StoredFunctions
                    _totalItems += 1
                Next
            Next
        Next
    End Sub

    ''' <summary>
    ''' Turns the current item into a whole percentage. Dividing by total/100 gives a Double that is
    ''' rounded when assigned to the Integer; for item 3 of 8, 3 / 0.08 = 37.5, which rounds to 38.
    ''' SetProgress is only called inside loops over objects, so _totalItems is at least 1 whenever
    ''' it runs.
    ''' </summary>
    Private Sub SetProgress()
        Dim iCurrentItem As Integer = 0
        _currentItem += 1
        iCurrentItem = (_currentItem / (_totalItems / 100))
        If iCurrentItem > 100 Then
            iCurrentItem = 100
        End If
        RaiseEvent ReportProgress(iCurrentItem)

    End Sub

    Private Function GetDAOCode(ByVal oGen As AddinsDLL.GenerationObject, ByVal oDB As ServersDLL.DataLayer.Database) As String


        Dim code As String = ""

        code = _currentTemplate.GetItem("Imports")
        If c_Options.CodeGenerationOptions.UseTypes Then
            code = code & oGen.GetImport(c_Options.ProjectName & "Types", c_Options.Namespaces.TypesNameSpace)
        End If
        code = code & _currentTemplate.GetItem("Class")
        ' With remoting on, the class gets the remoting import and inheritance items; otherwise
        ' both tags are removed.
        If c_Options.CodeGenerationOptions.UseRemoting Then
            code = code.Replace("@@IMPORTSREMOTING", _currentTemplate.GetItem("ImportRemoting"))
            code = code.Replace("@@INHERITS", _currentTemplate.GetItem("InheritRemoting"))
        Else
            code = code.Replace("@@IMPORTSREMOTING", "")
            code = code.Replace("@@INHERITS", "")
        End If
        ' Runs after the Class item is appended, so any @@COMINTEROP and @@VERSION tags in it can
        ' be filled; only the first class built gets the COM interop item.
        code = ReplaceCOMint(code)
        ' The class comment names the base object, e.g. for a table called Orders the text ends
        ' with "working with Orders".
        code = oGen.GetHeader("ClassHeader", "@@CLASSCOMMENT", oGen.GetContextName(ContextNameEnum.DataAccessObjects), code, "This object provides a central accessor for all services and data access methods required for working with " & oGen.BaseObject.Name, 1, "")
        code = oGen.GetHeader("FunctionHeader", "@@CONSTRUCTORCOMMENT", "New", code, "This method initialises the object.", 2, "")
        ' Region tags take the configured region names; the assert region is handled further down,
        ' and only when there are asserts.
        code = oGen.ReplaceRegionTag(code, "@@STARTREGION", "@@ENDREGION", c_Options.Regions.ConstructorRegionName)
        code = oGen.ReplaceRegionTag(code, "@@STARTMETHODREGION", "@@ENDMETHODREGION", c_Options.Regions.MethodRegionName)
        ' GetNamespace and GetEndnamespace return Nothing when namespaces are off or blank, and
        ' String.Replace with a Nothing replacement removes the tag entirely.
        code = code.Replace("@@NAMESPACE", GetNamespace(oGen))
        code = code.Replace("@@ENDNAMESPACE", GetEndnamespace(oGen))
        code = code.Replace("@@OBJECTNAME", oGen.GetContextName(ContextNameEnum.DataAccessObjects))
        ' GetFunctions returns the insert, delete, update and select methods joined in that order.
        code = code.Replace("@@FUNCTIONS", GetFunctions(oGen, oDB))
        ' VB treats a Nothing string as equal to an empty one in this comparison, so an assert
        ' string that was never assigned also takes the branch that removes the assert
        ' placeholders and region tags.
        Dim assert As String = CreateAsserts(oGen)
        If assert <> "" Then
            code = oGen.ReplaceRegionTag(code, "@@STARTASSERTREGION", "@@ENDASSERTREGION", c_Options.Regions.AssertsRegionName)
            code = code.Replace("@@ASSERTS", assert)
        Else
            code = code.Replace("@@ASSERTS", "")
            code = code.Replace("@@STARTASSERTREGION", "")
            code = code.Replace("@@ENDASSERTREGION", "")
        End If
        ' Marks the COM interop item as emitted, so later classes in the run drop the tag.
        _hasComInterop = True
        Return code
    End Function
    ''' <summary>
    ''' Returns the namespace opening only when namespaces are on and the data access namespace is
    ''' non-blank. In every other case it reaches End Function and returns Nothing, which removes
    ''' the tag in GetDAOCode.
    ''' </summary>
    Private Function GetNamespace(ByVal oGen As AddinsDLL.GenerationObject) As String
        '******************************************
        'Get the namespace start for the DAO file
        '******************************************
        If c_Options.Namespaces.UseNamesSpaces Then
            If Not c_Options.Namespaces.DataAccessLayerNameSpace Is Nothing Then
                If c_Options.Namespaces.DataAccessLayerNameSpace.Trim <> "" Then
                    ' The start template's @@NAMESPACE tag gets the namespace followed by a line
                    ' break.
                    Return oGen.StartNameSpace.Replace("@@NAMESPACE", c_Options.Namespaces.DataAccessLayerNameSpace & vbNewLine)
                End If
            End If
        End If
    End Function
    ''' <summary>
    ''' Uses exactly the same conditions as GetNamespace, so an opening and a closing are emitted
    ''' together or not at all.
    ''' </summary>
    Private Function GetEndnamespace(ByVal oGen As AddinsDLL.GenerationObject) As String
        '**************************************
        'Get the namespace end for the DAO file
        '**************************************
        If c_Options.Namespaces.UseNamesSpaces Then
            If Not c_Options.Namespaces.DataAccessLayerNameSpace Is Nothing Then
                If c_Options.Namespaces.DataAccessLayerNameSpace.Trim <> "" Then
                    Return oGen.EndNameSpace & vbNewLine
                End If
            End If
        End If
    End Function
    ''' <summary>
    ''' Joins the four operation builders. Each returns Nothing when the object has no procedure of
    ''' its kind, and the &amp; operator treats Nothing as empty, so objects with only some
    ''' procedures still produce a result.
    ''' </summary>
    Private Function GetFunctions(ByVal oGen As AddinsDLL.GenerationObject, ByVal oDB As Database) As String
        Dim AllFunctions As String
        '********************************************
        'For each stored proc generate a piece of code
        'that will be appended to the file and placed
        'in the class handling the table.
        '********************************************
        AllFunctions = GetInsert(oGen, oDB)
        AllFunctions = AllFunctions & GetDelete(oGen, oDB)
        AllFunctions = AllFunctions & GetUpdate(oGen, oDB)
        AllFunctions = AllFunctions & GetSelect(oGen, oDB)
        ' The @@DERIVEPARAMETERS tag is filled across all four methods at once, after they are
        ' joined.
        If c_Options.CodeGenerationOptions.UseDeriveParameters Then
            AllFunctions = AllFunctions.Replace("@@DERIVEPARAMETERS", _currentTemplate.GetItem("DeriveParameters"))
        Else
            AllFunctions = AllFunctions.Replace("@@DERIVEPARAMETERS", "")
        End If

        Return AllFunctions

    End Function

    '*********************************
    'Used For Generating a DB INSERT
    '*********************************
    Private Function GetInsert(ByVal oGen As AddinsDLL.GenerationObject, ByVal oDB As Database) As String
        ' Builds the insert method for the current object from each procedure of type BaseInsert.
        ' With UseProcedures the Insert item calls the procedure by name; otherwise the
        ' InlineInsert item places the procedure's script text in the same tag.
        Dim fld As Field
        Dim sp As StoredProc
        Dim InsertCode As String
        Dim AssertCode As String
        For Each sp In oGen.BaseObject.StoredProcs
            If sp.Type = PROCTYPE.BaseInsert Then
                If c_Options.SQLGenerationOptions.UseProcedures Then
                    InsertCode = _currentTemplate.GetItem("Insert")
                    'Set up the object prefix 
                    InsertCode = InsertCode.Replace("@@OBJECTPREFIX", c_Options.CodeGenerationOptions.ObjectPrefix)
                    InsertCode = oGen.GetHeader("FunctionHeader", "@@FUNCTIONCOMMENT", "Insert", InsertCode, "This method inserts data into " & oGen.BaseObject.Name, 2, "")
                    'Set up any variables at the top of our function
                    InsertCode = InsertCode.Replace("@@INSERTVARIABLES", GetInsertVariables(oGen, oDB, sp))
                    'get the name of the procedure
                    InsertCode = InsertCode.Replace("@@INSERTCOMMANDNAME", sp.Name)
                    ' With derived parameters, the command receives its values through
                    ' GetInsertParams and no parameter declaration is emitted; otherwise the
                    ' declaration item is inserted and GetAddParameters writes explicit parameter
                    ' creation.
                    If c_Options.CodeGenerationOptions.UseDeriveParameters = True Then
                        'We don't need to define parameters anymore
                        InsertCode = InsertCode.Replace("@@DECLAREPARAMETER", "")
                        InsertCode = InsertCode.Replace("@@PARAMETERS", GetInsertParams(oGen, oDB, sp))
                    Else
                        'We still need to define and add parameters
                        InsertCode = InsertCode.Replace("@@DECLAREPARAMETER", _currentTemplate.GetItem("Declare Parameter"))
                        InsertCode = InsertCode.Replace("@@PARAMETERS", GetAddParameters(oGen, sp, oDB))
                    End If

                Else
                    ' Inline mode fills @@INSERTCOMMANDNAME with the SQL script and uses
                    ' @@ADDPARAMETERS rather than @@PARAMETERS for the parameter code.
                    InsertCode = _currentTemplate.GetItem("InlineInsert")
                    'Set up the object prefix 
                    InsertCode = InsertCode.Replace("@@OBJECTPREFIX", c_Options.CodeGenerationOptions.ObjectPrefix)
                    InsertCode = oGen.GetHeader("FunctionHeader", "@@FUNCTIONCOMMENT", "Insert", InsertCode, "This method inserts data into " & oGen.BaseObject.Name, 2, "")
                    'Set up any variables at the top of our function
                    InsertCode = InsertCode.Replace("@@INSERTVARIABLES", GetInsertVariables(oGen, oDB, sp))
                    'put the sql in the function
                    InsertCode = InsertCode.Replace("@@INSERTCOMMANDNAME", sp.Script)
                    'Add parameters to the command
                    InsertCode = InsertCode.Replace("@@ADDPARAMETERS", GetAddParameters(oGen, sp, oDB))
                End If
                ' Asserts cover every non-identity field, since identity columns are not supplied
                ' on insert; with UseTypes on, only uniqueidentifier fields are asserted.
                For Each fld In oGen.Fields
                    If Not fld.IsIdentity Then
                        If Not c_Options.CodeGenerationOptions.UseTypes OrElse fld.Type = "uniqueidentifier" Then
                            AssertCode = AssertCode & _currentTemplate.GetItem("AssertField").Replace("@@FIELD", fld.Name)
                            ' Nullable date fields get .ToString() in their assert; this Replace
                            ' only affects the newest entry because earlier ones have no tag left.
                            If oGen.FieldIsDate(fld.Type) AndAlso fld.IsNullable Then
                                AssertCode = AssertCode.Replace("@@TOSTRING", ".ToString()")
                            Else
                                AssertCode = AssertCode.Replace("@@TOSTRING", "")
                            End If
                        End If
                    End If
                Next
                InsertCode = InsertCode.Replace("@@ASSERTS", AssertCode)
            End If
        Next

        Return InsertCode
    End Function
    ''' <summary>
    ''' Builds the parameter list of the generated insert method's signature, one Parameter item per
    ''' procedure parameter, each followed by a comma and a space.
    ''' </summary>
    Private Function GetInsertVariables(ByVal oGen As AddinsDLL.GenerationObject, ByVal oDB As Database, ByVal sp As StoredProc) As String
        Dim code As String
        Dim spParameter As Parameters
        Dim paramCollection As New ServersDLL.DataLayer.ParametersCollection
        Dim fld As Field
        Dim typeObj As TypeObject
        ' The signature order comes from SortParameters, while GetInsertParams fills values in the
        ' procedure's declared order.
        paramCollection = oGen.SortParameters(sp.Parameters)
        For Each spParameter In paramCollection


            ' Each parameter is matched to a column by its derived name. When none matches, a
            ' Field is built from the parameter's own type, length and nullability, so the logic
            ' below can treat it like a column.
            fld = oGen.Fields.FindByName(oGen.GetNameFromParameter(spParameter))
            If fld Is Nothing Then
                fld = New Field(oGen.GetNameFromParameter(spParameter), _
                                 spParameter.Type, _
                                 spParameter.Length, _
                                 0, 0, "", _
                                 spParameter.IsNullable, _
                                 False, _
                                 False, _
                                 False, _
                                 oGen.GetNameFromParameter(spParameter))
            End If
            ' Without UseTypes, and for uniqueidentifier fields even with it, the parameter gets a
            ' plain language type. Nullable fields become Optional, with @@NULL set to " = "
            ' followed by the field's DefaultNullValue.
            If Not c_Options.CodeGenerationOptions.UseTypes OrElse fld.Type = "uniqueidentifier" Then
                code = code & _currentTemplate.GetItem("Parameter")
                If oGen.FieldIsNullable(fld) Then
                    'll be set to nothing
                    code = code.Replace("@@OPTIONAL", "Optional")
                    code = code.Replace("@@NULL", " = " & fld.DefaultNullValue)
                ElseIf oGen.FieldIsNullable(fld) AndAlso oGen.FieldIsDate(fld.Type) Then
                    'll be set to nothing
                    code = code.Replace("@@OPTIONAL", "Optional")
                    code = code.Replace("@@NULL", oGen.GetNullValue(Nothing))
                Else
                    code = code.Replace("@@OPTIONAL", "")
                    code = code.Replace("@@NULL", "")
                End If
                code = code.Replace("@@NAME", RemoveAtSymbol(fld.Name))
                ' GUIDs and nullable datetime or smalldatetime parameters are typed with the
                ' varchar language type; the GoTo jumps past the general field-type replacement.
                If spParameter.Type = "uniqueidentifier" Then
                    code = code.Replace("@@TYPE", oGen.GetTypeString("varchar"))
                Else
                    If spParameter.Type = "smalldatetime" OrElse spParameter.Type = "datetime" Then
                        If spParameter.IsNullable Then
                            code = code.Replace("@@TYPE", oGen.GetTypeString("varchar"))
                            GoTo NextParam
                        End If
                    End If
                    code = code.Replace("@@TYPE", oGen.GetTypeString(fld.Type))
                End If
NextParam:
                code = code & ", "
            Else
                ' With UseTypes, a parameter is written only when a type object exists for this
                ' field and object; otherwise it is left out of the signature. Nullable fields
                ' become Optional, with the default from GetNullValue.
                typeObj = oDB.Types.FindType(fld.Name, oGen.ObjectName)
                'Type object check to make sure that it is not nothing
                If Not typeObj Is Nothing Then

                    code = code & _currentTemplate.GetItem("Parameter")
                    '****************************************************************
                    'So as to avoid clashes with data that already has an assigned
                    'value. anything nullable is set to nothing. Therefore it must be
                    'optional.
                    '****************************************************************
                    If oGen.FieldIsNullable(fld) Then
                        code = code.Replace("@@OPTIONAL", "Optional")
                        code = code.Replace("@@NULL", oGen.GetNullValue(Nothing))
                    Else
                        code = code.Replace("@@OPTIONAL", "")
                        code = code.Replace("@@NULL", "")
                    End If
                    code = code.Replace("@@NAME", RemoveAtSymbol(fld.Name))
                    If fld.Type <> "uniqueidentifier" Then
                        code = code.Replace("@@TYPE", typeObj.Name)
                    Else
                        code = code.Replace("@@TYPE", oGen.GetTypeString(fld.Type))
                    End If
                    code = code & ", "
                End If
            End If
        Next
        ' Strips the comma and space left by the last entry, e.g. "A, B, " becomes "A, B".
        Return Left(code, code.Length - 2)
    End Function
    Private Function RemoveAtSymbol(ByVal str As String) As String
        If str.StartsWith("@") Then
            Return str.Substring(1)
        End If
        Return str
    End Function
    ''' <summary>
    ''' Builds the code that assigns the command's parameter values when parameters are derived, in
    ''' the procedure's declared order. Each parameter picks a template by nullability and type, and
    ''' its tags are filled right after appending, so each Replace reaches only the new snippet.
    ''' Nothing is trimmed, and an empty parameter list yields Nothing.
    ''' </summary>
    Private Function GetInsertParams(ByVal oGen As AddinsDLL.GenerationObject, ByVal oDB As Database, ByVal sp As StoredProc) As String
        Dim code As String
        Dim spParameter As Parameters
        Dim name As String
        Dim fld As Field
        Dim typeObj As TypeObject
        For Each spParameter In sp.Parameters
            '****************************************
            'Get the name that would be going into the
            'field table from the parameter name
            '****************************************
            name = oGen.GetNameFromParameter(spParameter)

            ' This field lookup only feeds the null checks below; the name used in the tags is
            ' computed once above.
            fld = oGen.Fields.FindByName(oGen.GetNameFromParameter(spParameter))
            If fld Is Nothing Then
                fld = New Field(oGen.GetNameFromParameter(spParameter), _
                                 spParameter.Type, _
                                 spParameter.Length, _
                                 0, 0, "", _
                                 spParameter.IsNullable, _
                                 False, _
                                 False, _
                                 False, _
                                 oGen.GetNameFromParameter(spParameter))
            End If
            ' The untyped path also handles uniqueidentifier parameters when UseTypes is on.
            ' Nullable parameters choose the GUID, date or general nullable item, except those
            ' FieldIsBool accepts, which use the non-nullable item.
            If Not c_Options.CodeGenerationOptions.UseTypes OrElse spParameter.Type = "uniqueidentifier" Then
                If spParameter.IsNullable Then
                    If spParameter.Type = "uniqueidentifier" Then
                        code = code & _currentTemplate.GetItem("GuidNullableSQLParameter")
                    Else
                        If oGen.FieldIsDate(spParameter.Type) Then
                            code = code & _currentTemplate.GetItem("DateNullableSQLParameter")
                        Else
                            If oGen.FieldIsBool(spParameter.Type) Then
                                code = code & _currentTemplate.GetItem("NonNullableSQLParameter")
                            Else
                                code = code & _currentTemplate.GetItem("NullableSQLParameter")
                            End If
                        End If
                    End If
                    ' @@NULLCHECK compares against the not-null marker from
                    ' GetNotNullValueForParam, except for dates, which compare against the field's
                    ' DefaultNullValue.
                    If Not oGen.FieldIsDate(fld.Type) Then
                        code = code.Replace("@@NULLCHECK", oGen.GetNotNullValueForParam(fld, Nothing))
                    Else
                        'if it is a date then we will check to make sure that we are checking against that default inull value of the date
                        code = code.Replace("@@NULLCHECK", fld.DefaultNullValue)
                    End If
                ElseIf spParameter.Type = "uniqueidentifier" Then
                    code = code & _currentTemplate.GetItem("GuidNonNullableSQLParameter")
                Else
                    code = code & _currentTemplate.GetItem("NonNullableSQLParameter")
                End If
                code = code.Replace("@@SAFEPARAMNAME", name)
                code = code.Replace("@@PARAMNAME", spParameter.Name)
            Else
                ' Typed parameters look up the type object by derived name and object name.
                ' Nullable and non-nullable type objects use different items, and CodeParameters
                ' appends .Value unless the type is a GUID.
                typeObj = oDB.Types.FindType(name, oGen.ObjectName)

                If typeObj Is Nothing Then
                    'No type object, so the parameter is left out, as in GetInsertVariables
                ElseIf typeObj.IsNullable Then
                    code = code & _currentTemplate.GetItem("NullableTypeSQLParameter")
                    code = code.Replace("@@SAFEPARAMNAME", name)
                    code = code.Replace("@@PARAMNAME", spParameter.Name)
                    code = code.Replace("@@VALUE", CodeParameters(typeObj.Type))
                Else
                    code = code & _currentTemplate.GetItem("NonNullableTypeSQLParameter")
                    code = code.Replace("@@SAFEPARAMNAME", oGen.GetNameFromParameter(spParameter))
                    code = code.Replace("@@PARAMNAME", spParameter.Name)
                    code = code.Replace("@@VALUE", CodeParameters(typeObj.Type))
                End If
            End If
            ' Filled last in every branch, so each item's remaining @@PARAMETERNAME tag carries
            ' the procedure's parameter name.
            code = code.Replace("@@PARAMETERNAME", spParameter.Name)
        Next

        Return code
    End Function

    '******************************
    'Used For Generating a DB DELETE
    '******************************
    Private Function GetDelete(ByVal oGen As AddinsDLL.GenerationObject, ByVal oDB As Database) As String
        ' Builds the delete method from procedures of type BaseDelete, using either the Delete
        ' item with the procedure name or the InlineDelete item with its script. Only primary key
        ' fields are asserted.
        Dim spDelete As String
        Dim fld As Field
        Dim AssertCode As String
        Dim oStoredproc As StoredProc
        For Each oStoredproc In oGen.BaseObject.StoredProcs
            If oStoredproc.Type = PROCTYPE.BaseDelete Then
                If c_Options.SQLGenerationOptions.UseProcedures Then
                    spDelete = spDelete & _currentTemplate.GetItem("Delete")
                    spDelete = oGen.GetHeader("FunctionHeader", "@@FUNCTIONCOMMENT", "Delete", spDelete, "This method deletes data from " & oGen.BaseObject.Name, 2, "")
                    'Get Parameters for the method
                    spDelete = spDelete.Replace("@@PARAMETERS", GetDeleteParams(oGen, oDB, oStoredproc))
                    'get the name of the procedure
                    spDelete = spDelete.Replace("@@PROCNAME", oStoredproc.Name)
                    If c_Options.CodeGenerationOptions.UseDeriveParameters Then
                        'We don't need to define parameters anymore
                        spDelete = spDelete.Replace("@@DECLAREPARAMETER", _currentTemplate.GetItem(""))
                        ' With derived parameters, GetDeleteSPParams fills the command values;
                        ' otherwise GetAddParameters writes explicit parameter creation.
                        spDelete = spDelete.Replace("@@PROCPARAMETERS", GetDeleteSPParams(oGen, oDB, oStoredproc))
                    Else
                        'We still need to define and add parameters
                        spDelete = spDelete.Replace("@@DECLAREPARAMETER", _currentTemplate.GetItem("Declare Parameter"))
                        spDelete = spDelete.Replace("@@PROCPARAMETERS", GetAddParameters(oGen, oStoredproc, oDB))
                    End If
                Else
                    spDelete = spDelete & _currentTemplate.GetItem("InlineDelete")
                    spDelete = oGen.GetHeader("FunctionHeader", "@@FUNCTIONCOMMENT", "Delete", spDelete, "This method deletes data from " & oGen.BaseObject.Name, 2, "")
                    spDelete = spDelete.Replace("@@PARAMETERS", GetDeleteParams(oGen, oDB, oStoredproc))
                    spDelete = spDelete.Replace("@@PROCNAME", oStoredproc.Script)
                    spDelete = spDelete.Replace("@@ADDPARAMETERS", GetAddParameters(oGen, oStoredproc, oDB))
                End If
                For Each fld In oGen.Fields
                    If fld.IsPrimaryKey Then
                        If Not c_Options.CodeGenerationOptions.UseTypes OrElse fld.Type = "uniqueidentifier" Then
                            AssertCode = AssertCode & _currentTemplate.GetItem("AssertField").Replace("@@FIELD", fld.Name)
                            If oGen.FieldIsDate(fld.Type) AndAlso fld.IsNullable Then
                                AssertCode = AssertCode.Replace("@@TOSTRING", ".ToString()")
                            Else
                                AssertCode = AssertCode.Replace("@@TOSTRING", "")
                            End If
                        End If
                    End If
                Next
                spDelete = spDelete.Replace("@@ASSERTS", AssertCode)
            End If
        Next
        Return spDelete
    End Function
    Private Function GetDeleteParams(ByVal oGen As AddinsDLL.GenerationObject, ByVal oDB As Database, ByVal oSP As StoredProc) As String
        Dim spCode As String
        Dim spParameter As Parameters
        Dim fld As Field
        Dim typeObj As TypeObject
        For Each spParameter In oSP.Parameters
            '***************************************************
            'If it is not using typed resultsets then just create
            'a strongly typed datalayer
            '***************************************************
            If Not c_Options.CodeGenerationOptions.UseTypes OrElse spParameter.Type = "uniqueidentifier" Then
                spCode = spCode & _currentTemplate.GetItem("Parameter")
                spCode = spCode.Replace("@@OPTIONAL", "")
                spCode = spCode.Replace("@@NULL", "")

                fld = New Field(oGen.GetNameFromParameter(spParameter), _
                                 spParameter.Type, _
                                 spParameter.Length, _
                                 0, 0, "", _
                                 spParameter.IsNullable, _
                                 False, _
                                 False, _
                                 False, _
                                 oGen.GetNameFromParameter(spParameter))
                spCode = spCode.Replace("@@NAME", fld.Name)
                spCode = spCode.Replace("@@TYPE", oGen.GetTypeString(fld.Type))
                spCode = spCode & ", "
            Else
                '******************************************
                'if we are setting up typed datalayers then
                'Find the type object so that we can use that
                'name within the parameter
                '******************************************
                typeObj = oDB.Types.FindType(oGen.GetNameFromParameter(spParameter), oGen.ObjectName)
                If Not typeObj Is Nothing Then
                    spCode = spCode & _currentTemplate.GetItem("Parameter")
                    spCode = spCode.Replace("@@OPTIONAL", "")
                    spCode = spCode.Replace("@@NULL", "")
                    spCode = spCode.Replace("@@NAME", oGen.GetNameFromParameter(spParameter))
                    spCode = spCode.Replace("@@TYPE", typeObj.Name)
                    spCode = spCode & ", "
                End If
            End If
        Next
        'Get rid of the trailing comma and the blank space
        If Not spCode Is Nothing AndAlso spCode.Length >= 2 Then
            spCode = Left(spCode, spCode.Length - 2)
        End If
        Return spCode
    End Function
    ''' <summary>
    ''' Builds command value assignments for a delete with derived parameters, treating every
    ''' parameter as non-nullable. Typed ones use NonNullableTypeSQLParameter when a type object
    ''' exists and are skipped otherwise; the rest use the GUID or general non-nullable item.
    ''' </summary>
    Private Function GetDeleteSPParams(ByVal oGen As AddinsDLL.GenerationObject, ByVal oDB As Database, ByVal oSP As StoredProc) As String
        Dim spCode As String
        Dim spParameter As Parameters
        Dim typeObj As TypeObject

        For Each spParameter In oSP.Parameters
            If c_Options.CodeGenerationOptions.UseTypes AndAlso spParameter.Type <> "uniqueidentifier" Then
                '****************************************
                'Find the Type so that we can get the
                'name and base type for the user defined
                'type.
                '****************************************
                typeObj = oDB.Types.FindType(oGen.GetNameFromParameter(spParameter), oGen.ObjectName)
                If Not typeObj Is Nothing Then
                    spCode = spCode & _currentTemplate.GetItem("NonNullableTypeSQLParameter")
                    spCode = spCode.Replace("@@SAFEPARAMNAME", oGen.GetNameFromParameter(spParameter))
                    spCode = spCode.Replace("@@PARAMNAME", spParameter.Name)
                    spCode = spCode.Replace("@@VALUE", CodeParameters(typeObj.Type))
                End If
            Else
                If spParameter.Type = "uniqueidentifier" Then
                    spCode = spCode & _currentTemplate.GetItem("GuidNonNullableSQLParameter")
                Else
                    spCode = spCode & _currentTemplate.GetItem("NonNullableSQLParameter")
                End If
                spCode = spCode.Replace("@@SAFEPARAMNAME", oGen.GetNameFromParameter(spParameter))
                spCode = spCode.Replace("@@PARAMNAME", spParameter.Name)
            End If
            spCode = spCode.Replace("@@PARAMETERNAME", spParameter.Name)
        Next

        Return spCode
    End Function

    '******************************
    'Used For Generating a DB UPDATE
    '******************************
    Private Function GetUpdate(ByVal oGen As AddinsDLL.GenerationObject, ByVal oDB As Database) As String
        ' Builds the update method from BaseUpdate procedures in the same way as GetDelete, but
        ' asserts every field rather than only keys, and uses GetUpdateParams and
        ' GetUpdateSPParams for the signature and values.
        Dim spUpdate As String
        Dim fld As Field
        Dim AssertCode As String
        Dim oStoredProc As StoredProc


        For Each oStoredProc In oGen.BaseObject.StoredProcs
            If oStoredProc.Type = PROCTYPE.BaseUpdate Then
                If c_Options.SQLGenerationOptions.UseProcedures Then
                    spUpdate = spUpdate & _currentTemplate.GetItem("Update")
                    spUpdate = oGen.GetHeader("FunctionHeader", "@@FUNCTIONCOMMENT", "Update", spUpdate, "This method updates data in " & oGen.BaseObject.Name, 2, "")
                    'Get Parameters for the method
                    spUpdate = spUpdate.Replace("@@PARAMETERS", GetUpdateParams(oGen, oDB, oStoredProc))
                    'Get the name of the procedure
                    spUpdate = spUpdate.Replace("@@PROCNAME", oStoredProc.Name)
                    If c_Options.CodeGenerationOptions.UseDeriveParameters Then
                        'We don't need to define parameters anymore
                        spUpdate = spUpdate.Replace("@@DECLAREPARAMETER", "")
                        spUpdate = spUpdate.Replace("@@PROCPARAMETERS", GetUpdateSPParams(oGen, oDB, oStoredProc))
                    Else
                        'We still need to define and add parameters
                        spUpdate = spUpdate.Replace("@@DECLAREPARAMETER", _currentTemplate.GetItem("Declare Parameter"))
                        spUpdate = spUpdate.Replace("@@PROCPARAMETERS", GetAddParameters(oGen, oStoredProc, oDB))
                    End If
                Else
                    spUpdate = spUpdate & _currentTemplate.GetItem("InlineUpdate")
                    spUpdate = oGen.GetHeader("FunctionHeader", "@@FUNCTIONCOMMENT", "Update", spUpdate, "This method updates data in " & oGen.BaseObject.Name, 2, "")
                    spUpdate = spUpdate.Replace("@@PARAMETERS", GetUpdateParams(oGen, oDB, oStoredProc))
                    spUpdate = spUpdate.Replace("@@PROCNAME", oStoredProc.Script)
                    spUpdate = spUpdate.Replace("@@ADDPARAMETERS", GetAddParameters(oGen, oStoredProc, oDB))
                End If
                For Each fld In oGen.Fields
                    If Not c_Options.CodeGenerationOptions.UseTypes OrElse fld.Type = "uniqueidentifier" Then
                        AssertCode = AssertCode & _currentTemplate.GetItem("AssertField").Replace("@@FIELD", fld.Name)
                        If oGen.FieldIsDate(fld.Type) AndAlso fld.IsNullable Then
                            AssertCode = AssertCode.Replace("@@TOSTRING", ".ToString()")
                        Else
                            AssertCode = AssertCode.Replace("@@TOSTRING", "")
                        End If
                    End If
                Next
                spUpdate = spUpdate.Replace("@@ASSERTS", AssertCode)
            End If
        Next

        Return spUpdate
    End Function
    ''' <summary>
    ''' Builds the update method's signature from the sorted parameters. Unlike the delete
    ''' signature, nullable fields become Optional, with the default from GetNullValue under
    ''' UseTypes and from DefaultNullValue otherwise. Every parameter is written, even when no type
    ''' object exists.
    ''' </summary>
    Private Function GetUpdateParams(ByVal oGen As AddinsDLL.GenerationObject, ByVal oDB As Database, ByVal oSP As StoredProc) As String
        Dim spCode As String
        Dim spParameter As Parameters
        Dim fld As Field
        Dim paramCollection As New ServersDLL.DataLayer.ParametersCollection
        Dim typeObj As TypeObject
        '**************************************
        'This has to be correctly orderd for the
        'Procedure means that primary keys must
        'come before fields. This is because if
        'derive amrameters is used the order of
        'the parameters have to match up.
        '**************************************
        paramCollection = oGen.SortParameters(oSP.Parameters)
        For Each spParameter In paramCollection

            fld = oGen.Fields.FindByName(oGen.GetNameFromParameter(spParameter))
            If fld Is Nothing Then
                fld = New Field(oGen.GetNameFromParameter(spParameter), _
                      spParameter.Type, _
                      spParameter.Length, _
                      0, 0, "", _
                      spParameter.IsNullable, _
                      False, _
                      False, _
                      False, _
                      oGen.GetNameFromParameter(spParameter))

            End If
            spCode = spCode & _currentTemplate.GetItem("Parameter")

            If oGen.FieldIsNullable(fld) Then
                'll be set to nothing
                spCode = spCode.Replace("@@OPTIONAL", "Optional")
                If c_Options.CodeGenerationOptions.UseTypes Then
                    spCode = spCode.Replace("@@NULL", oGen.GetNullValue(Nothing))
                Else
                    spCode = spCode.Replace("@@NULL", " = " & fld.DefaultNullValue)

                End If
            ElseIf oGen.FieldIsNullable(fld) AndAlso oGen.FieldIsDate(fld.Type) Then
                'll be set to nothing
                spCode = spCode.Replace("@@OPTIONAL", "Optional")
                spCode = spCode.Replace("@@NULL", oGen.GetNullValue(Nothing))
            Else
                spCode = spCode.Replace("@@OPTIONAL", "")
                spCode = spCode.Replace("@@NULL", "")
            End If
            ' The type object is looked up only when UseTypes is on. @@TYPE falls back to the
            ' field's language type when none is found, and GUIDs always use the varchar language
            ' type.
            If c_Options.CodeGenerationOptions.UseTypes Then
                typeObj = oDB.Types.FindType(fld.Name, oGen.ObjectName)
            End If
            spCode = spCode.Replace("@@NAME", fld.Name)
            If c_Options.CodeGenerationOptions.UseTypes Then
                If spParameter.Type <> "uniqueidentifier" AndAlso Not typeObj Is Nothing Then
                    spCode = spCode.Replace("@@TYPE", typeObj.Name)
                ElseIf spParameter.Type <> "uniqueidentifier" Then
                    spCode = spCode.Replace("@@TYPE", oGen.GetTypeString(fld.Type))
                Else
                    spCode = spCode.Replace("@@TYPE", oGen.GetTypeString("varchar"))
                End If
            Else
                ' Without UseTypes the rules match GetInsertVariables: GUIDs and nullable datetime
                ' or smalldatetime parameters use the varchar type, and the GoTo skips the
                ' field-type replacement.
                If spParameter.Type = "uniqueidentifier" Then
                    spCode = spCode.Replace("@@TYPE", oGen.GetTypeString("varchar"))
                Else
                    If spParameter.Type = "smalldatetime" OrElse spParameter.Type = "datetime" Then
                        If spParameter.IsNullable Then
                            spCode = spCode.Replace("@@TYPE", oGen.GetTypeString("varchar"))
                            GoTo NextParam
                        End If
                    End If
                    spCode = spCode.Replace("@@TYPE", oGen.GetTypeString(fld.Type))
                End If
            End If
NextParam:
            spCode = spCode & ", "
        Next

        ' Removes the final ", " from the list.
        spCode = Left(spCode, Len(spCode) - 2)
        Return spCode
    End Function
    ''' <summary>
    ''' Builds command value assignments for an update with derived parameters, in the procedure's
    ''' declared order. It follows GetInsertParams with two differences: nullable non-date
    ''' parameters always use NullableSQLParameter, with no bit check, and a missing type object
    ''' falls back to NonNullableSQLParameter instead of dropping the parameter.
    ''' </summary>
    Private Function GetUpdateSPParams(ByVal oGen As AddinsDLL.GenerationObject, ByVal oDB As Database, ByVal oSP As StoredProc) As String
        Dim spCode As String
        Dim spParameter As Parameters
        Dim fld As Field
        Dim typeObj As TypeObject
        For Each spParameter In oSP.Parameters
            fld = oGen.Fields.FindByName(oGen.GetNameFromParameter(spParameter))
            If fld Is Nothing Then
                fld = New Field(oGen.GetNameFromParameter(spParameter), _
                 spParameter.Type, _
                 spParameter.Length, _
                 0, 0, "", _
                 spParameter.IsNullable, _
                 False, _
                 False, _
                 False, _
                 oGen.GetNameFromParameter(spParameter))
            End If
            If Not c_Options.CodeGenerationOptions.UseTypes OrElse spParameter.Type = "uniqueidentifier" Then
                If spParameter.IsNullable Then
                    If spParameter.Type = "uniqueidentifier" Then
                        spCode = spCode & _currentTemplate.GetItem("GuidNullableSQLParameter")
                    Else
                        If oGen.FieldIsDate(spParameter.Type) Then
                            spCode = spCode & _currentTemplate.GetItem("DateNullableSQLParameter")
                        Else
                            spCode = spCode & _currentTemplate.GetItem("NullableSQLParameter")
                        End If
                    End If
                    If Not oGen.FieldIsDate(fld.Type) Then
                        spCode = spCode.Replace("@@NULLCHECK", oGen.GetNotNullValueForParam(fld, Nothing))
                    Else
                        'if it is a date then we will check to make sure that we are checking against that default inull value of the date
                        spCode = spCode.Replace("@@NULLCHECK", fld.DefaultNullValue)
                    End If
                Else
                    If spParameter.Type = "uniqueidentifier" Then
                        spCode = spCode & _currentTemplate.GetItem("GuidNonNullableSQLParameter")
                    Else
                        spCode = spCode & _currentTemplate.GetItem("NonNullableSQLParameter")
                    End If
                End If
                spCode = spCode.Replace("@@SAFEPARAMNAME", oGen.GetNameFromParameter(spParameter))
                spCode = spCode.Replace("@@PARAMNAME", spParameter.Name)
            Else
                typeObj = oDB.Types.FindType(oGen.GetNameFromParameter(spParameter), oGen.ObjectName)
                If typeObj Is Nothing Then
                    spCode = spCode & _currentTemplate.GetItem("NonNullableSQLParameter")
                    spCode = spCode.Replace("@@SAFEPARAMNAME", oGen.GetNameFromParameter(spParameter))
                    spCode = spCode.Replace("@@PARAMNAME", spParameter.Name)
                ElseIf typeObj.IsNullable Then
                    spCode = spCode & _currentTemplate.GetItem("NullableTypeSQLParameter")
                    spCode = spCode.Replace("@@SAFEPARAMNAME", oGen.GetNameFromParameter(spParameter))
                    spCode = spCode.Replace("@@PARAMNAME", spParameter.Name)
                    spCode = spCode.Replace("@@VALUE", CodeParameters(typeObj.Type))
                Else
                    spCode = spCode & _currentTemplate.GetItem("NonNullableTypeSQLParameter")
                    spCode = spCode.Replace("@@SAFEPARAMNAME", oGen.GetNameFromParameter(spParameter))
                    spCode = spCode.Replace("@@PARAMNAME", spParameter.Name)
                    spCode = spCode.Replace("@@VALUE", CodeParameters(typeObj.Type))
                End If
            End If
            spCode = spCode.Replace("@@PARAMETERNAME", spParameter.Name)
        Next

        Return spCode
    End Function

    '*******************************
    'Used For Generating a DB SELECT
    '*******************************
    Private Function GetSelect(ByVal oGen As AddinsDLL.GenerationObject, ByVal oDB As Database) As String
        ' Builds the select method from BaseSelect procedures, with the procedure name or inline
        ' script in @@PROCNAME and optional filter parameters from GetOptionalParams in the
        ' signature.
        Dim spSelect As String
        Dim spParameters As String
        Dim oSP As StoredProc

        For Each oSP In oGen.BaseObject.StoredProcs
            If oSP.Type = PROCTYPE.BaseSelect Then
                If c_Options.SQLGenerationOptions.UseProcedures Then
                    spSelect = spSelect & _currentTemplate.GetItem("Select")
                    'Set up the object prefix 
                    spSelect = spSelect.Replace("@@OBJECTPREFIX", c_Options.CodeGenerationOptions.ObjectPrefix)
                    spSelect = oGen.GetHeader("FunctionHeader", "@@FUNCTIONCOMMENT", "Review", spSelect, _
                                                         "This method retrieves data from " & oGen.BaseObject.Name, 2, "")
                    spSelect = spSelect.Replace("@@PROCNAME", oSP.Name)
                    ' With derived parameters, GetOptionalSPParameters writes the values and
                    ' treats each one as nullable; otherwise GetAddParameters writes them.
                    If c_Options.CodeGenerationOptions.UseDeriveParameters Then
                        'We don't need to define parameters anymore
                        spSelect = spSelect.Replace("@@DECLAREPARAMETER", _currentTemplate.GetItem(""))
                        spSelect = spSelect.Replace("@@PROCPARAMETERS", GetOptionalSPParameters(oGen, oDB, oSP))
                    Else
                        'We still need to define and add parameters
                        spSelect = spSelect.Replace("@@DECLAREPARAMETER", _currentTemplate.GetItem("Declare Parameter"))
                        spSelect = spSelect.Replace("@@PROCPARAMETERS", GetAddParameters(oGen, oSP, oDB))
                    End If
                Else
                    '***************************************************
                    'If we are generating inline sql then use an inline
                    'select instead of the stored procedure above
                    '***************************************************
                    spSelect = spSelect & _currentTemplate.GetItem("InlineSelect")
                    'Set up the object prefix 
                    spSelect = spSelect.Replace("@@OBJECTPREFIX", c_Options.CodeGenerationOptions.ObjectPrefix)
                    spSelect = oGen.GetHeader("FunctionHeader", "@@FUNCTIONCOMMENT", "Review", spSelect, _
                                                         "This method retrieves data from " & oGen.BaseObject.Name, 2, "")
                    '******************************
                    'get the sql of the procedure
                    '******************************
                    spSelect = spSelect.Replace("@@PROCNAME", oSP.Script)
                    'Add parameters to the command
                    spSelect = spSelect.Replace("@@ADDPARAMETERS", GetAddParameters(oGen, oSP, oDB))
                End If
                ' A non-empty list is inserted with a leading ", "; a blank or Nothing list
                ' removes the tag without leaving a separator.
                spParameters = GetOptionalParams(oGen, oDB, oSP)
                If spParameters Is Nothing OrElse spParameters.Trim = "" Then
                    spSelect = spSelect.Replace("@@PARAMETERS", "")
                Else
                    spSelect = spSelect.Replace("@@PARAMETERS", ", " & spParameters)
                End If
            End If
        Next
        Return spSelect
    End Function
    ''' <summary>
    ''' Builds the select method's signature from the sorted parameters; every parameter is marked
    ''' Optional, so any of them can be left out of a call.
    ''' </summary>
    Private Function GetOptionalParams(ByVal oGen As AddinsDLL.GenerationObject, ByVal oDB As Database, ByVal oSP As StoredProc) As String
        Dim spCode As String
        Dim spParameter As Parameters
        Dim fld As Field
        Dim paramCollection As New ServersDLL.DataLayer.ParametersCollection
        '**********************************************
        're order parameters to make sure that the ones
        'that are not null come before all others
        '*********************************************
        paramCollection = oGen.SortParameters(oSP.Parameters)

        For Each spParameter In paramCollection
            'Get the field object that would be associated with this field 
            fld = oGen.Fields.FindByName(oGen.GetNameFromParameter(spParameter))
            If fld Is Nothing Then
                fld = New Field(oGen.GetNameFromParameter(spParameter), _
                       spParameter.Type, _
                       spParameter.Length, _
                       0, 0, "", _
                       spParameter.IsNullable, _
                       False, _
                       False, _
                       False, _
                       oGen.GetNameFromParameter(spParameter))
            End If
            spCode = spCode & _currentTemplate.GetItem("Parameter")
            spCode = spCode.Replace("@@NAME", oGen.GetNameFromParameter(spParameter))
            ' Without UseTypes the default is the field's DefaultNullValue. GUID, datetime and
            ' smalldatetime parameters are declared with the varchar language type, and the rest
            ' use the parameter's own SQL type.
            If Not c_Options.CodeGenerationOptions.UseTypes Then
                spCode = spCode.Replace("@@OPTIONAL", "Optional")
                spCode = spCode.Replace("@@NULL", " = " & fld.DefaultNullValue)
                If spParameter.Type = "uniqueidentifier" OrElse _
                    spParameter.Type = "datetime" OrElse _
                    spParameter.Type = "smalldatetime" Then
                    spCode = spCode.Replace("@@TYPE", oGen.GetTypeString("varchar"))
                Else
                    spCode = spCode.Replace("@@TYPE", oGen.GetTypeString(spParameter.Type))
                End If
            Else
                ' With UseTypes the default comes from GetNullValue and the type is the type
                ' object's name, falling back to the language type when none exists, or to the
                ' varchar type for GUIDs.
                spCode = spCode.Replace("@@OPTIONAL", "Optional")
                spCode = spCode.Replace("@@NULL", oGen.GetNullValue(Nothing))
                Dim typeObj As TypeObject = oDB.Types.FindType(oGen.GetNameFromParameter(spParameter), oGen.ObjectName)
                If spParameter.Type <> "uniqueidentifier" AndAlso Not typeObj Is Nothing Then
                    spCode = spCode.Replace("@@TYPE", typeObj.Name)
                ElseIf spParameter.Type <> "uniqueidentifier" Then
                    spCode = spCode.Replace("@@TYPE", oGen.GetTypeString(spParameter.Type))
                Else
                    spCode = spCode.Replace("@@TYPE", oGen.GetTypeString("varchar"))
                End If
            End If
            spCode = spCode & ", "
        Next
        ' Trims the trailing ", " only when something was written, so a procedure without
        ' parameters returns Nothing.
        If Not spCode Is Nothing AndAlso spCode.Length >= 2 Then
            spCode = Left(spCode, spCode.Length - 2)
        End If
        Return spCode

    End Function
    Private Function GetOptionalSPParameters(ByVal oGen As AddinsDLL.GenerationObject, ByVal oDB As Database, ByVal oSP As StoredProc) As String
        Dim spCode As String
        Dim spParameter As Parameters
        Dim fld As Field
        Try
            For Each spParameter In oSP.Parameters
                '************************************************
                'Get the field object thats assocaited with this
                ' parameter. As it should have the same name
                '************************************************
                fld = oGen.Fields.FindByName(oGen.GetNameFromParameter(spParameter))
                If fld Is Nothing Then
                    fld = New Field(oGen.GetNameFromParameter(spParameter), _
                           spParameter.Type, _
                           spParameter.Length, _
                           0, 0, "", _
                           spParameter.IsNullable, _
                           False, _
                           False, _
                           False, _
                           oGen.GetNameFromParameter(spParameter))
                End If
                ' Typed select parameters other than uniqueidentifier use the nullable typed
                ' template when their type object exists.
                If c_Options.CodeGenerationOptions.UseTypes AndAlso spParameter.Type <> "uniqueidentifier" AndAlso Not oDB.Types.FindType(oGen.GetNameFromParameter(spParameter), oGen.ObjectName) Is Nothing Then
                    ' CodeParameters receives the SQL parameter's type here, not the type object's
                    ' type as in the other builders.
                    spCode = spCode & _currentTemplate.GetItem("NullableTypeSQLParameter")
                    spCode = spCode.Replace("@@SAFEPARAMNAME", oGen.GetNameFromParameter(spParameter))
                    spCode = spCode.Replace("@@OBJECTPREFIX", c_Options.CodeGenerationOptions.ObjectPrefix)
                    spCode = spCode.Replace("@@PARAMNAME", spParameter.Name)
                    spCode = spCode.Replace("@@VALUE", CodeParameters(spParameter.Type))
                Else
                    ' Otherwise the GUID, date or general nullable item is used, and @@NULLCHECK
                    ' is filled as in GetInsertParams.
                    If spParameter.Type = "uniqueidentifier" Then
                        spCode = spCode & _currentTemplate.GetItem("GuidNullableSQLParameter")
                    Else
                        If oGen.FieldIsDate(spParameter.Type) Then
                            spCode = spCode & _currentTemplate.GetItem("DateNullableSQLParameter")
                        Else
                            spCode = spCode & _currentTemplate.GetItem("NullableSQLParameter")
                        End If
                    End If
                    If Not oGen.FieldIsDate(fld.Type) Then
                        spCode = spCode.Replace("@@NULLCHECK", oGen.GetNotNullValueForParam(fld, Nothing))
                    Else
                        'if it is a date then we will check to make sure that we are checking against that default inull value of the date
                        spCode = spCode.Replace("@@NULLCHECK", fld.DefaultNullValue)
                    End If

                    spCode = spCode.Replace("@@SAFEPARAMNAME", oGen.GetNameFromParameter(spParameter))
                    spCode = spCode.Replace("@@OBJECTPREFIX", c_Options.CodeGenerationOptions.ObjectPrefix)
                    spCode = spCode.Replace("@@PARAMNAME", spParameter.Name)
                End If
            Next
            Return spCode
        Catch ex As Exception

            ' Passes the exception on to GenerateDataAccessLayer, whose handler reports it and
            ' ends the run.
            Throw ex

        End Try

    End Function
    ''' <summary>
    ''' Builds explicit code that creates each procedure parameter and adds it to the command; it
    ''' serves inline SQL and non-derived procedures. A return value parameter item comes first only
    ''' for stored procedures without derived parameters.
    ''' </summary>
    Private Function GetAddParameters(ByVal oGen As AddinsDLL.GenerationObject, ByVal sp As StoredProc, ByVal oDB As Database) As String
        Dim spAddParam As Parameters
        Dim spCode As String

        If c_Options.SQLGenerationOptions.UseProcedures AndAlso Not c_Options.CodeGenerationOptions.UseDeriveParameters Then
            spCode = spCode & _currentTemplate.GetItem("ReturnParameter")
        End If

        ' Each iteration appends one item and then fills its tags by replacing over the whole
        ' string; earlier items have no tags left, so only the new one changes. Any tags in the
        ' ReturnParameter item are filled during the first iteration.
        For Each spAddParam In sp.Parameters


            Dim fld As Field
            ' Falls back to a Field built from the parameter when no column matches, so fld is
            ' never Nothing below.
            fld = oGen.Fields.FindByName(oGen.GetNameFromParameter(spAddParam))
            If fld Is Nothing Then
                fld = New Field(oGen.GetNameFromParameter(spAddParam), _
                        spAddParam.Type, _
                        spAddParam.Length, _
                        0, 0, "", _
                        spAddParam.IsNullable, _
                        False, _
                        False, _
                        False, _
                        oGen.GetNameFromParameter(spAddParam))
            End If
            ' bit parameters use the boolean items, with a separate item under UseTypes.
            If spAddParam.Type = "bit" Then
                If c_Options.CodeGenerationOptions.UseTypes Then
                    spCode = spCode & _currentTemplate.GetItem("AddBoolTypeParameter")
                Else
                    spCode = spCode & _currentTemplate.GetItem("AddBoolParameter")
                End If
            Else
                ' Date parameters that are nullable, or that belong to a select, take the date
                ' items and jump to NextParam, skipping the general items. Untyped, the date item
                ' gets DefaultNullValue, and nullable or select dates get @@CTYPE as
                ' Convert.ToDateTime around the AddValue item.
                If oGen.FieldIsDate(spAddParam.Type) Then
                    If spAddParam.IsNullable OrElse (sp.Type = PROCTYPE.BaseSelect) Then
                        If c_Options.CodeGenerationOptions.UseTypes Then
                            'If the field is date nullable it will still have to convert the value
                            spCode = spCode & _currentTemplate.GetItem("AddDateTypeParameter")
                            spCode = spCode.Replace("@@CONVERT", "p" & fld.Name)
                        Else
                            'we will have to generate date checks if we are not using user defined types
                            spCode = spCode & _currentTemplate.GetItem("AddDateParameter")
                            spCode = spCode.Replace("@@DEFAULTNULL", fld.DefaultNullValue)
                            spCode = spCode.Replace("@@CONVERT", "p" & fld.Name)
                            '***********************
                            'If the feild is a date nullable then thats fine so just try to
                            'convert it. if it throws an error that something is truly wrong
                            '***********************
                            If oGen.FieldIsNullable(fld) OrElse (sp.Type = PROCTYPE.BaseSelect) Then
                                spCode = spCode.Replace("@@CTYPE", "Convert.ToDateTime(" & _currentTemplate.GetItem("AddValue") & ")")
                            End If
                        End If
                        GoTo NextParam
                    End If
                End If
                ' Other types use the typed item when UseTypes is on and the field is not a GUID,
                ' and the plain item otherwise.
                If c_Options.CodeGenerationOptions.UseTypes AndAlso fld.Type <> "uniqueidentifier" Then
                    spCode = spCode & _currentTemplate.GetItem("AddTypeParameter")
                Else
                    spCode = spCode & _currentTemplate.GetItem("AddParameter")
                End If
            End If
NextParam:
            ' From here the tags of whichever item was appended are filled; the value expression
            ' is "p" plus the field name, e.g. field OrderId gives pOrderId.
            spCode = spCode.Replace("@@CONVERT", "p" & fld.Name)
            spCode = spCode.Replace("@@SQLTYPE", oGen.GetSQLDBType(spAddParam))
            ' @@CTYPE converts the AddValue item: GUIDs are wrapped in the language's New Guid
            ' expression, and other types go through GetConverter from String to the field type.
            ' Where a date item already had @@CTYPE filled above, these replacements find nothing.
            If spAddParam.Type = "uniqueidentifier" Then
                spCode = spCode.Replace("@@CTYPE", oGen.GetLanguageItem("New Guid").Replace("@@VALUE", _currentTemplate.GetItem("AddValue")))
            Else
                spCode = spCode.Replace("@@CTYPE", oGen.GetConverter(_currentTemplate.GetItem("AddValue"), "String", fld.Type))
            End If
            spCode = spCode.Replace("@@VALUE", "p" & fld.Name)
            ' .Value is appended for typed non-GUID parameters, matching what CodeParameters does
            ' in the other builders.
            If c_Options.CodeGenerationOptions.UseTypes AndAlso spAddParam.Type <> "uniqueidentifier" Then
                spCode = spCode.Replace("@@TYPEVALUE", ".Value")
            Else
                spCode = spCode.Replace("@@TYPEVALUE", "")
            End If
            ' @@ELSE receives the Else item only for non-nullable fields outside a select;
            ' otherwise it is removed.
            If Not oGen.FieldIsNullable(fld) AndAlso Not (sp.Type = PROCTYPE.BaseSelect) Then
                spCode = spCode.Replace("@@ELSE", _currentTemplate.GetItem("Else"))
            Else
                spCode = spCode.Replace("@@ELSE", "")
            End If
            ' @@CHECK picks the not-null test: typed non-GUID parameters use the generic marker,
            ' datetime and smalldatetime parameters outside that case use the StringDate marker,
            ' and the rest use the field's own marker.
            If c_Options.CodeGenerationOptions.UseTypes AndAlso spAddParam.Type <> "uniqueidentifier" Then
                spCode = spCode.Replace("@@CHECK", oGen.GetNotNullValueForParam(Nothing, Nothing))
            ElseIf spAddParam.Type = "datetime" OrElse spAddParam.Type = "smalldatetime" Then
                spCode = spCode.Replace("@@CHECK", oGen.GetNotNullValueForParam(Nothing, "StringDate"))
            Else
                spCode = spCode.Replace("@@CHECK", oGen.GetNotNullValueForParam(fld, Nothing))
            End If
            spCode = spCode.Replace("@@PARAMETERNAME", spAddParam.Name)
        Next

        Return spCode
    End Function

    ''' <summary>
    ''' Collects asserts for the class-level assert region. Without UseTypes every non-GUID field
    ''' gets one, and GUID asserts are added whenever the object has GUID columns, typed or not. An
    ''' empty result removes the assert region in GetDAOCode.
    ''' </summary>
    Private Function CreateAsserts(ByVal oGen As AddinsDLL.GenerationObject) As String
        Dim fld As Field
        Dim assert As String
        '***********************************************
        'No need to assert guids as they are not non null
        '***********************************************
        If Not c_Options.CodeGenerationOptions.UseTypes Then
            For Each fld In oGen.Fields
                If fld.Type <> "uniqueidentifier" Then
                    assert = assert & oGen.CreateAssert(fld, fld.Name)
                End If
            Next fld
        End If
        '********************
        'If this table has
        'columns with guid in
        'them then create a
        'default check
        '********************
        If oGen.TableHasGUIDs Then
            assert = assert & oGen.CreateGUIDAsserts
        End If

        Return assert

    End Function
    ''' <summary>
    ''' Returns ".Value" for typed parameters unless the type is Guid or uniqueidentifier; e.g.
    ''' "int" with UseTypes on gives ".Value", and any type with UseTypes off gives an empty string.
    ''' </summary>
    Private Function CodeParameters(ByVal SpType As String) As String
        If c_Options.CodeGenerationOptions.UseTypes AndAlso SpType <> "Guid" AndAlso SpType <> "uniqueidentifier" Then
            Return ".Value"
        End If
        Return ""
    End Function


    ''' <summary>
    ''' Loads DAOTemplate.xml from the application's startup folder into _currentTemplate;
    ''' GenerateDataAccessLayer calls it before any builder reads template items.
    ''' </summary>
    Private Function LoadTemplate(ByVal oGen As AddinsDLL.GenerationObject)
        _currentTemplate = oGen.GetTemplate(Application.StartupPath & "\DAOTemplate.xml")
    End Function
    ''' <summary>
    ''' Fills the COM interop tag once per instance. The first class gets the ComInterop item and
    ''' the application version; in later classes the tag followed by a CR LF pair is removed,
    ''' taking its line with it.
    ''' </summary>
    Private Function ReplaceCOMint(ByVal strCode As String) As String

        '****************
        ' See if the comint has already been added
        '****************
        If Not _hasComInterop Then
            strCode = strCode.Replace("@@COMINTEROP", _currentTemplate.GetItem("ComInterop"))
            strCode = strCode.Replace("@@VERSION", c_Options.ApplicationVersion.ToString)
        Else
            strCode = strCode.Replace("@@COMINTEROP" & vbCrLf, "")
        End If

        Return strCode

    End Function
End Class
