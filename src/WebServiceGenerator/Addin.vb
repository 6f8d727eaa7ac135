' Generates ASP.NET web service source for the tables, views and stored functions of the loaded
' servers, and stores the results back on those schema objects. Initialize hands in the server
' collection, the options and an access key. HandleMenu option 0 runs Execute, which checks the
' key, counts objects for progress and loads WebServiceTemplate.xml from the startup folder. It
' then walks servers, databases and objects, and fills an .asmx script, a code-behind class and a
' resx for each object that owns stored procedures, with one web method per select, insert, update
' or delete procedure. Every builder reads the shared mTemplate and fills its @@ placeholders, so
' they can only run after Execute has loaded it.
Imports System.Text
Imports ServersDLL.DataLayer
Imports GeneratorOptions.GeneratorOptions
Imports CodeGenerationOptions = GeneratorOptions.CodeGenerateOptions
Imports AddinsDLL

Public Class Addin
    Inherits AddinsDLL.AddIns

    ''' <summary>
    ''' Raised for any exception from a menu action or a generation run, so the host receives errors
    ''' as events rather than as thrown exceptions.
    ''' </summary>
    Public Event ReportError(ByVal ex As Exception)
    ''' <summary>
    ''' Raised from Execute's Finally block with the collection given to Initialize, which by then
    ''' carries the generated output on its objects.
    ''' </summary>
    Public Event Finished(ByVal oServer As Object)
    Public Event ShowWindow(ByVal pForm As System.Windows.Forms.Form)
    ''' <summary>
    ''' Carries a whole percentage capped at 100, computed by IncrementProgress, rather than an item
    ''' count.
    ''' </summary>
    Public Event ReportProgress(ByVal pCurrent As Integer)
    Public Event ReportMessage(ByVal pMessage As String)

    ''' <summary>
    ''' Set by Initialize and walked by Execute and CalculateTotals, so Initialize must run before
    ''' HandleMenu.
    ''' </summary>
    Private mServerCollection As ServerCollection
    Private mOptions As GeneratorOptions.GeneratorOptions
    Private strTab As String = vbTab
    ''' <summary>
    ''' Loaded in Execute before any builder runs. Every Get* method reads named items from it, so a
    ''' builder called before that load would find it still Nothing.
    ''' </summary>
    Private mTemplate As Template
    Private mReturnBoolean As Boolean = False
    ''' <summary>
    ''' Progress counters: mCurrent rises by one per object in IncrementProgress, and mTotal is the
    ''' object count from CalculateTotals.
    ''' </summary>
    Private mCurrent As Integer
    Private mTotal As Integer

    Public Overrides Sub GetNextWindow()

    End Sub

    Public Overrides Sub GetUserOptions()

    End Sub

    Public Overrides Sub HandleMenu(ByVal pOption As Integer)
        Try
            ' Only option 0 is handled; any other value does nothing.
            Select Case pOption
                Case 0
                    Execute()
            End Select
        Catch ex As Exception
            RaiseEvent ReportError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Passed to Support in Execute, which decides whether generation may proceed.
    ''' </summary>
    Private AccessKey As String
    Public Overrides Sub Initialize(ByVal oServer As Object, ByVal oOptions As Object, ByVal Key As String)
        ' CType throws if an argument has another type. The oServer cast runs first, so a bad
        ' oOptions leaves mServerCollection already set.
        mServerCollection = CType(oServer, ServerCollection)
        mOptions = CType(oOptions, GeneratorOptions.GeneratorOptions)
        AccessKey = Key
    End Sub

    Public Overrides Sub UseWizardFlag()

    End Sub

    Private Sub Execute()
        ' Created outside the Try, so a failure here goes to HandleMenu's handler and Finished is
        ' not raised.
        Dim go As New GenerationObject(mOptions)
        RaiseEvent ReportMessage("Generating Web Services")

        Try
            ' When Support reports the key as expired, the run stops with an exception that is
            ' caught and reported below, before anything is generated.
            Dim support As New Support(AccessKey, "439")
            If support.Expired Then
                Throw New Exception("You are not allowed to generate this layer as your product has expired")
            End If

            ' Counting comes before the loop, so IncrementProgress divides by the full total from
            ' the first object on.
            Call CalculateTotals()
            ' The template is read from the application's startup folder on every run. It must be
            ' loaded before GetSupportingScripts and the builders below.
            mTemplate = go.GetTemplate(Application.StartupPath & "\WebServiceTemplate.xml")
            Dim server As Server
            For Each server In mServerCollection
                ' One web.config per server, holding a connection string entry for each of its
                ' databases.
                server.SupportingScript = GetSupportingScripts(server.DatabaseCollection)

                Dim db As Database
                For Each db In server.DatabaseCollection
                    ' Set inside the database loop, so a server with no databases keeps whatever
                    ' application type it had.
                    server.GeneratedApplicationType = GeneratedAppType.WebServices

                    Dim table As Table
                    For Each table In db.Tables
                        ' go.BaseObject must point at the current object before the builders run:
                        ' GetWebMethods reads go.BaseObject.StoredProcs, and the others read names
                        ' and fields through go.
                        go.BaseObject = table
                        ' Objects without stored procedures get no WebServices value but still
                        ' count toward progress.
                        If table.StoredProcs.Count > 0 Then
                            table.WebServices = GetWebService(GetScript(db, go), GetCodeBehind(go, db))
                        End If
                        Call IncrementProgress()
                    Next

                    Dim view As View
                    ' Views and stored functions go through the same steps as tables.
                    For Each view In db.Views
                        go.BaseObject = view
                        If view.StoredProcs.Count > 0 Then
                            view.WebServices = GetWebService(GetScript(db, go), GetCodeBehind(go, db))
                        End If
                        Call IncrementProgress()
                    Next

                    Dim fxn As StoredFunction
                    For Each fxn In db.StoredFunctions
                        go.BaseObject = fxn
                        If fxn.StoredProcs.Count > 0 Then
                            fxn.WebServices = GetWebService(GetScript(db, go), GetCodeBehind(go, db))
                        End If
                        Call IncrementProgress()
                    Next

                Next

            Next

        Catch ex As Exception
            ' The first failure ends the whole run; objects already processed keep the WebServices
            ' values set on them.
            RaiseEvent ReportError(ex)
        Finally
            RaiseEvent Finished(mServerCollection)
        End Try

    End Sub

    ''' <summary>
    ''' Fills the asmx template item with the class and service names. The class name is ProjectName
    ''' plus Services, for example Shop gives ShopServices, the same text GetCodeBehind uses as the
    ''' namespace.
    ''' </summary>
    Private Function GetScript(ByVal db As Database, ByVal go As GenerationObject) As String
        Dim strScript As String = mTemplate.GetItem("asmx", "xml")
        strScript = strScript.Replace("@@CLASSNAME", mOptions.ProjectName & "Services")
        strScript = strScript.Replace("@@SERVICENAME", go.GenerationName)
        Return strScript

    End Function

    ''' <summary>
    ''' Bundles the three outputs for one object. The resx text is the template's Resx item
    ''' unchanged, the same for every object.
    ''' </summary>
    Private Function GetWebService(ByVal pScript As String, ByVal pCodeBehind As String) As WebServiceObject
        Dim wso As New WebServiceObject
        wso.Script = pScript
        wso.CodeBehind = pCodeBehind
        wso.Resx = mTemplate.GetItem("Resx", "xml")
        Return wso
    End Function

    ''' <summary>
    ''' Fills the Class template for the current object. The imports always name ProjectName plus
    ''' DataAccessObjects, and add ProjectName plus Types on a new line when UseTypes is on.
    ''' </summary>
    Private Function GetCodeBehind(ByVal go As GenerationObject, ByVal db As Database) As String
        Dim strBuilder As New System.Text.StringBuilder
        strBuilder.Append(mTemplate.GetItem("Class"))

        Dim strImports As String = go.GetImport(mOptions.ProjectName & "DataAccessObjects", mOptions.Namespaces.DataAccessLayerNameSpace)
        If mOptions.CodeGenerationOptions.UseTypes = True Then
            strImports += vbCrLf & go.GetImport(mOptions.ProjectName & "Types", mOptions.Namespaces.TypesNameSpace)
        End If

        ' These replacements run on the whole builder in order, so those after @@WEBMETHODS also
        ' reach placeholders inside the inserted methods, while @@IMPORTS through @@SERVICENAME
        ' only touch the class template.
        strBuilder.Replace("@@IMPORTS", strImports)
        strBuilder.Replace("@@PROJECTNAME", mOptions.ProjectName)
        strBuilder.Replace("@@NAMESPACE", mOptions.ProjectName & "Services")
        strBuilder.Replace("@@SERVICENAME", go.GenerationName)
        strBuilder.Replace("@@WEBMETHODS", GetWebMethods(go, db))
        ' With remoting off, @@DATAACCESSOBJECT is left alone here; each web method builder has
        ' already filled its own copy.
        If mOptions.CodeGenerationOptions.UseRemoting = True Then
            strBuilder.Replace("@@REMOTINGIMPORTS", mTemplate.GetItem("RemotingImports"))
            strBuilder.Replace("@@REGISTERREMOTING", mTemplate.GetItem("RegisterRemoting"))
            strBuilder.Replace("@@DATAACCESSOBJECT", go.GetContextName(ContextNameEnum.DataAccessLayerItemName))
        Else
            strBuilder.Replace("@@REMOTINGIMPORTS", "")
            strBuilder.Replace("@@REGISTERREMOTING", "")
        End If
        Return strBuilder.ToString
    End Function

    ''' <summary>
    ''' Joins one web method per stored procedure in the object's own order; procedure types other
    ''' than these four add nothing. The delete method is built from primary key fields, so no
    ''' procedure is passed to it.
    ''' </summary>
    Private Function GetWebMethods(ByVal go As GenerationObject, ByVal db As Database) As String
        Dim strBuilder As New System.Text.StringBuilder
        Dim sp As StoredProc
        For Each sp In go.BaseObject.StoredProcs
            Select Case sp.Type
                Case PROCTYPE.DeleteProc
                    strBuilder.Append(GetDeleteWebMethod(go, db))
                Case PROCTYPE.GetProc
                    strBuilder.Append(GetSelectWebMethod(go, db, sp))
                Case PROCTYPE.InsertProc
                    strBuilder.Append(GetInsertWebMethod(go, db, sp))
                Case PROCTYPE.UpdateProc
                    strBuilder.Append(GetUpdateWebMethod(go, db, sp))
            End Select
        Next
        Return strBuilder.ToString
    End Function

    ''' <summary>
    ''' Builds the variable name for a typed field from the Type Variable item, the field name and
    ''' ObjectPrefix, so every caller names that variable the same way.
    ''' </summary>
    Private Function GetTypeVariable(ByVal pField As Field) As String
        Dim strValue As String = mTemplate.GetItem("Type Variable")
        strValue = strValue.Replace("@@VARIABLENAME", pField.Name)
        strValue = strValue.Replace("@@OBJECTPREFIX", mOptions.CodeGenerationOptions.ObjectPrefix)
        Return strValue
    End Function

    ''' <summary>
    ''' Declares one typed variable per field when UseTypes is on, and returns an empty string
    ''' otherwise. uniqueidentifier fields are left out, as in the web method builders, which never
    ''' treat them as typed; the type name is looked up in db.Types by field name and table.
    ''' </summary>
    Private Function GetTypeDeclerations(ByVal go As GenerationObject, ByVal db As Database) As String
        If mOptions.CodeGenerationOptions.UseTypes = False Then Return ""
        Dim strValue As String
        Dim strTemp As String
        Dim fld As Field
        Dim strBuilder As New System.Text.StringBuilder
        For Each fld In go.Fields
            If fld.Type <> "uniqueidentifier" Then
                strTemp = mTemplate.GetItem("Type Decleration")
                strTemp = strTemp.Replace("@@VARIABLENAME", GetTypeVariable(fld))
                strTemp = strTemp.Replace("@@TYPE", db.Types.FindType(fld.Name, fld.Table).Name)
                strBuilder.Append(strTemp)
            End If
        Next
        Return strBuilder.ToString
    End Function

    ''' <summary>
    ''' Builds one Type Set block per non-uniqueidentifier field, filled with the field's calling
    ''' parameter, its typed variable name, its type name and go's not-null value for an EmptyString
    ''' check. It returns an empty string when UseTypes is off.
    ''' </summary>
    Private Function GetTypeVariables(ByVal go As GenerationObject, ByVal db As Database) As String
        If mOptions.CodeGenerationOptions.UseTypes = False Then Return ""
        Dim strValue As String
        Dim strTemp As String
        Dim fld As Field
        Dim strBuilder As New System.Text.StringBuilder
        For Each fld In go.Fields
            If fld.Type <> "uniqueidentifier" Then
                strTemp = mTemplate.GetItem("Type Set")

                strTemp = strTemp.Replace("@@OBJECTPREFIX", mOptions.CodeGenerationOptions.ObjectPrefix)
                ' @@FIELDNAME gets the Calling Parameter item with this field's name, the same
                ' text the web method builders use for an untyped argument.
                strTemp = strTemp.Replace("@@FIELDNAME", mTemplate.GetItem("Calling Parameter").Replace("@@PARAMETERNAME", fld.Name))

                strTemp = strTemp.Replace("@@VARIABLENAME", GetTypeVariable(fld))
                strTemp = strTemp.Replace("@@TYPE", db.Types.FindType(fld.Name, fld.Table).Name)

                strTemp = strTemp.Replace("@@NULLCHECK", go.GetNotNullValueForParam(Nothing, "EmptyString"))

                strBuilder.Append(strTemp)
            End If
        Next
        Return strBuilder.ToString

    End Function
    ''' <summary>
    ''' Cuts the trailing ", " that every list builder here appends after each item. "a, b, "
    ''' becomes "a, b". A builder that does not end in ", ", including an empty one, gives "".
    ''' </summary>
    Private Function RemoveTrailingComma(ByVal sbList As StringBuilder) As String
        If sbList.ToString.EndsWith(", ") Then
            Return sbList.ToString.Substring(0, sbList.Length - 2)
        End If
        Return ""
    End Function

    Private Function GetSelectWebMethod(ByVal go As GenerationObject, ByVal db As Database, ByVal pSP As StoredProc) As String
        ' When go.SelectAllowed is false, the object gets no select method and GetWebMethods
        ' appends an empty string.
        If go.SelectAllowed Then
            Dim strCallingVariables As New StringBuilder
            Dim strFunctionParameters As New StringBuilder
            Dim strTemp As String = mTemplate.GetItem("SelectWebMethod")
            strTemp = go.GetHeader("FunctionHeader", "@@FUNCTIONCOMMENT", "Select", strTemp, "This method selects data from " & go.BaseObject.Name, 1, "")
            strTemp = strTemp.Replace("@@DATABASENAME", db.Name)

            strTemp = strTemp.Replace("@@DATAACCESSOBJECT", go.GetContextName(ContextNameEnum.DataAccessLayerItemName))
            strTemp = strTemp.Replace("@@DATANAME", go.GenerationName)

            ' The body's local variables and filter checks come from GetVariables, and
            ' GetCallingVariables reuses those variable names for @@PARAMETERS below.
            strTemp = strTemp.Replace("@@TYPEVARIABLES", GetVariables(go, db))
            strTemp = strTemp.Replace("@@SETUPTYPEVARIABLES", "")
            Dim strCalling As String
            Dim strFunction As String
            Dim fld As Field
            Dim sparm As Parameters
            ' Parameters are visited in go.SortParameters order. Binary parameters add no declared
            ' parameter, so the web method exposes only the rest.
            For Each sparm In go.SortParameters(pSP.Parameters)
                If Not go.IsBinaryArray(sparm.Type) Then
                    ' Each non-binary parameter must map to a field. If FindByName gives Nothing,
                    ' fld.Name throws and the run ends through ReportError.
                    fld = go.Fields.FindByName(go.GetNameFromParameter(sparm))
                    strFunction = mTemplate.GetItem("Parameter").Replace("@@PARAMETERNAME", fld.Name)
                    ' Every select parameter is declared with the varchar type string, whatever
                    ' the field's type, and GetVariables supplies the conversions from that text.
                    strFunction = strFunction.Replace("@@TYPE", go.GetTypeString("varchar"))
                    If mOptions.CodeGenerationOptions.UseTypes AndAlso fld.Type <> "uniqueidentifier" Then
                        strCalling = GetTypeVariable(fld)
                    ElseIf go.GetVBType(fld.Type) = "DateTime" OrElse fld.Type = "uniqueidentifier" Then
                        strCalling = mTemplate.GetItem("Calling Parameter").Replace("@@PARAMETERNAME", fld.Name)
                    Else
                        strCalling = go.GetConverter(mTemplate.GetItem("Calling Parameter").Replace("@@PARAMETERNAME", fld.Name), "String", fld.Type)
                    End If
                    strCallingVariables.Append(strCalling & ", ")
                    strFunctionParameters.Append(strFunction & ", ")
                Else
                    strCallingVariables.Append(go.GetLanguageItem("Nothing") & ", ")
                End If
            Next
            ' The argument list for the data access call comes from GetCallingVariables, and the
            ' declared parameters come from the list built above.
            strTemp = strTemp.Replace("@@PARAMETERS", GetCallingVariables(go, pSP))
            strTemp = strTemp.Replace("@@FUNCTIONPARAMETERS", RemoveTrailingComma(strFunctionParameters))
            Return strTemp
        Else
            Return ""

        End If
    End Function
    ''' <summary>
    ''' Builds the update web method from the sorted procedure parameters as two parallel lists: the
    ''' declared web method parameters and the arguments passed on to the data access object.
    ''' </summary>
    Private Function GetUpdateWebMethod(ByVal go As GenerationObject, ByVal db As Database, ByVal pSP As StoredProc) As String
        Dim strCallingVariable As String
        Dim strFunctionParameter As String

        Dim strFunctionParameters As New StringBuilder
        Dim strCallingVariables As New StringBuilder
        Dim strTemp As String = mTemplate.GetItem("UpdateWebMethod")
        strTemp = go.GetHeader("FunctionHeader", "@@FUNCTIONCOMMENT", "Update", strTemp, "This method updates data in " & go.BaseObject.Name, 1, "")
        strTemp = strTemp.Replace("@@DATABASENAME", db.Name)
        strTemp = strTemp.Replace("@@OBJECTPREFIX", mOptions.CodeGenerationOptions.ObjectPrefix)
        strTemp = strTemp.Replace("@@DATAACCESSOBJECT", go.GetContextName(ContextNameEnum.DataAccessLayerItemName))
        strTemp = strTemp.Replace("@@DATANAME", go.GenerationName)
        Dim fld As Field
        Dim sparm As Parameters
        For Each sparm In go.SortParameters(pSP.Parameters)
            If Not go.IsBinaryArray(sparm.Type) Then
                fld = go.Fields.FindByName(go.GetNameFromParameter(sparm))
                If Not fld Is Nothing Then
                    strFunctionParameter = mTemplate.GetItem("Parameter").Replace("@@PARAMETERNAME", fld.Name)
                    ' Nullable fields are declared with the varchar type string and non-nullable
                    ' ones with their own type; the conversion chosen below depends on this.
                    If Not go.AmINullable(fld) Then
                        strFunctionParameter = strFunctionParameter.Replace("@@TYPE", go.GetTypeString(fld.Type))
                    Else
                        strFunctionParameter = strFunctionParameter.Replace("@@TYPE", go.GetTypeString("varchar"))
                    End If
                    ' Typed fields other than uniqueidentifier use Typed Calling Parameter with
                    ' their type name. Otherwise, because AndAlso binds tighter than OrElse, a
                    ' nullable DateTime or any uniqueidentifier goes through GetConverter with
                    ' fld.Type and then String. Other nullable fields convert from String to
                    ' fld.Type to match their string declaration, and the rest are passed as they
                    ' are.
                    If mOptions.CodeGenerationOptions.UseTypes AndAlso fld.Type <> "uniqueidentifier" Then
                        strCallingVariable = mTemplate.GetItem("Typed Calling Parameter").Replace("@@PARAMETERNAME", fld.Name)
                        strCallingVariable = strCallingVariable.Replace("@@TYPE", db.Types.FindType(fld.Name, fld.Table).Name)
                    ElseIf go.GetVBType(fld.Type) = "DateTime" AndAlso go.AmINullable(fld) OrElse fld.Type = "uniqueidentifier" Then
                        strCallingVariable = go.GetConverter(mTemplate.GetItem("Calling Parameter").Replace("@@PARAMETERNAME", fld.Name), fld.Type, "String")
                    ElseIf go.AmINullable(fld) Then
                        strCallingVariable = go.GetConverter(mTemplate.GetItem("Calling Parameter").Replace("@@PARAMETERNAME", fld.Name), "String", fld.Type)
                    Else
                        strCallingVariable = mTemplate.GetItem("Calling Parameter").Replace("@@PARAMETERNAME", fld.Name)
                    End If
                    strCallingVariables.Append(strCallingVariable & ", ")
                    strFunctionParameters.Append(strFunctionParameter & ", ")
                ElseIf go.BaseObjectType = "Table" AndAlso go.IsLinkTable(go.BaseObject) Then
                    fld = go.Fields.FindByName(Left(go.GetNameFromParameter(sparm), go.GetNameFromParameter(sparm).Length - Len("Original")))

                    strFunctionParameter = mTemplate.GetItem("Parameter").Replace("@@PARAMETERNAME", fld.Name & "Original")
                    If Not go.AmINullable(fld) Then
                        strFunctionParameter = strFunctionParameter.Replace("@@TYPE", go.GetTypeString(fld.Type))
                    Else
                        strFunctionParameter = strFunctionParameter.Replace("@@TYPE", go.GetTypeString("varchar"))
                    End If
                    If mOptions.CodeGenerationOptions.UseTypes AndAlso fld.Type <> "uniqueidentifier" Then
                        strCallingVariable = mTemplate.GetItem("Typed Calling Parameter").Replace("@@PARAMETERNAME", fld.Name & "Original")
                        strCallingVariable = strCallingVariable.Replace("@@TYPE", db.Types.FindType(fld.Name, fld.Table).Name)
                    ElseIf go.GetVBType(fld.Type) = "DateTime" AndAlso go.AmINullable(fld) OrElse fld.Type = "uniqueidentifier" Then
                        strCallingVariable = go.GetConverter(mTemplate.GetItem("Calling Parameter").Replace("@@PARAMETERNAME", fld.Name & "Original"), fld.Type, "String")
                    ElseIf go.AmINullable(fld) Then
                        strCallingVariable = go.GetConverter(mTemplate.GetItem("Calling Parameter").Replace("@@PARAMETERNAME", fld.Name & "Original"), "String", fld.Type)
                    Else
                        strCallingVariable = mTemplate.GetItem("Calling Parameter").Replace("@@PARAMETERNAME", fld.Name & "Original")
                    End If
                    strCallingVariables.Append(strCallingVariable & ", ")
                    strFunctionParameters.Append(strFunctionParameter & ", ")
                End If
            Else
                ' Binary parameters are passed as the language's Nothing, so the argument count
                ' still follows the procedure, but they are not declared on the web method.
                strCallingVariables.Append(go.GetLanguageItem("Nothing") & ", ")
            End If
        Next
        ' Both lists lose their final ", ", and an empty list becomes an empty string.
        strTemp = strTemp.Replace("@@PARAMETERS", RemoveTrailingComma(strCallingVariables))
        strTemp = strTemp.Replace("@@FUNCTIONPARAMETERS", RemoveTrailingComma(strFunctionParameters))
        Return strTemp
    End Function

    ''' <summary>
    ''' Follows the update rules, except that identity fields are left out and there is no link
    ''' table case; any exception is rethrown to Execute.
    ''' </summary>
    Private Function GetInsertWebMethod(ByVal go As GenerationObject, ByVal db As Database, ByVal pSP As StoredProc) As String
        Try
            Dim strCallingVariable As String
            Dim sbFunctionParameters As New StringBuilder
            Dim sbCallingVariables As New StringBuilder
            Dim strFunctionParameter As String

            Dim strTemp As String = mTemplate.GetItem("InsertWebMethod")
            strTemp = go.GetHeader("FunctionHeader", "@@FUNCTIONCOMMENT", "Insert", strTemp, "This method inserts data into " & go.BaseObject.Name, 1, "")
            strTemp = strTemp.Replace("@@DATABASENAME", db.Name)
            strTemp = strTemp.Replace("@@OBJECTPREFIX", mOptions.CodeGenerationOptions.ObjectPrefix)
            strTemp = strTemp.Replace("@@DATAACCESSOBJECT", go.GetContextName(ContextNameEnum.DataAccessLayerItemName))
            strTemp = strTemp.Replace("@@DATANAME", go.GenerationName)


            Dim fld As Field
            Dim sparm As Parameters
            For Each sparm In go.SortParameters(pSP.Parameters)

                If Not go.IsBinaryArray(sparm.Type) Then
                    fld = go.Fields.FindByName(go.GetNameFromParameter(sparm))
                    ' Identity fields are skipped entirely, so neither the web method nor the data
                    ' access call carries them. If fld is Nothing, reading IsIdentity throws.
                    If Not fld.IsIdentity Then
                        strFunctionParameter = mTemplate.GetItem("Parameter").Replace("@@PARAMETERNAME", fld.Name)
                        If Not go.AmINullable(fld) Then
                            strFunctionParameter = strFunctionParameter.Replace("@@TYPE", go.GetTypeString(fld.Type))
                        Else
                            strFunctionParameter = strFunctionParameter.Replace("@@TYPE", go.GetTypeString("varchar"))
                        End If
                        If mOptions.CodeGenerationOptions.UseTypes AndAlso fld.Type <> "uniqueidentifier" Then
                            strCallingVariable = mTemplate.GetItem("Typed Calling Parameter").Replace("@@PARAMETERNAME", fld.Name)
                            strCallingVariable = strCallingVariable.Replace("@@TYPE", db.Types.FindType(fld.Name, fld.Table).Name)
                        ElseIf go.GetVBType(fld.Type) = "DateTime" AndAlso go.AmINullable(fld) OrElse fld.Type = "uniqueidentifier" Then
                            strCallingVariable = go.GetConverter(mTemplate.GetItem("Calling Parameter").Replace("@@PARAMETERNAME", fld.Name), fld.Type, "String")
                        ElseIf go.AmINullable(fld) Then
                            strCallingVariable = go.GetConverter(mTemplate.GetItem("Calling Parameter").Replace("@@PARAMETERNAME", fld.Name), "String", fld.Type)
                        Else
                            strCallingVariable = mTemplate.GetItem("Calling Parameter").Replace("@@PARAMETERNAME", fld.Name)
                        End If
                        sbCallingVariables.Append(strCallingVariable & ", ")
                        sbFunctionParameters.Append(strFunctionParameter & ", ")
                    End If
                Else
                    sbCallingVariables.Append(go.GetLanguageItem("Nothing") & ", ")
                End If
            Next
            strTemp = strTemp.Replace("@@PARAMETERS", RemoveTrailingComma(sbCallingVariables))
            strTemp = strTemp.Replace("@@FUNCTIONPARAMETERS", RemoveTrailingComma(sbFunctionParameters))
            Return strTemp
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Takes its arguments from the primary key fields in go.Fields order rather than from a
    ''' procedure, with the same declaration and conversion rules as the update method. Returns an
    ''' empty string when go.DeleteAllowed is false.
    ''' </summary>
    Private Function GetDeleteWebMethod(ByVal go As GenerationObject, ByVal db As Database) As String
        If go.DeleteAllowed Then
            Dim strFunctionParameter As String
            Dim strCallingVariable As String
            Dim sbCallingVariables As New StringBuilder
            Dim sbFunctionParameters As New StringBuilder

            Dim strTemp As String = mTemplate.GetItem("DeleteWebMethod")
            strTemp = go.GetHeader("FunctionHeader", "@@FUNCTIONCOMMENT", "Delete", strTemp, "This method deletes data from " & go.BaseObject.Name, 1, "")
            strTemp = strTemp.Replace("@@DATABASENAME", db.Name)
            strTemp = strTemp.Replace("@@OBJECTPREFIX", mOptions.CodeGenerationOptions.ObjectPrefix)
            strTemp = strTemp.Replace("@@DATAACCESSOBJECT", go.GetContextName(ContextNameEnum.DataAccessLayerItemName))
            strTemp = strTemp.Replace("@@DATANAME", go.GenerationName)

            Dim fld As Field
            For Each fld In go.Fields
                If fld.IsPrimaryKey Then
                    strFunctionParameter = mTemplate.GetItem("Parameter").Replace("@@PARAMETERNAME", fld.Name)
                    If Not go.AmINullable(fld) Then
                        strFunctionParameter = strFunctionParameter.Replace("@@TYPE", go.GetTypeString(fld.Type))
                    Else
                        strFunctionParameter = strFunctionParameter.Replace("@@TYPE", go.GetTypeString("varchar"))
                    End If
                    If mOptions.CodeGenerationOptions.UseTypes AndAlso fld.Type <> "uniqueidentifier" Then
                        strCallingVariable = mTemplate.GetItem("Typed Calling Parameter").Replace("@@PARAMETERNAME", fld.Name)
                        strCallingVariable = strCallingVariable.Replace("@@TYPE", db.Types.FindType(fld.Name, fld.Table).Name)
                    ElseIf go.GetVBType(fld.Type) = "DateTime" AndAlso go.AmINullable(fld) OrElse fld.Type = "uniqueidentifier" Then
                        strCallingVariable = go.GetConverter(mTemplate.GetItem("Calling Parameter").Replace("@@PARAMETERNAME", fld.Name), fld.Type, "String")
                    ElseIf go.AmINullable(fld) Then
                        strCallingVariable = go.GetConverter(mTemplate.GetItem("Calling Parameter").Replace("@@PARAMETERNAME", fld.Name), "String", fld.Type)
                    Else
                        strCallingVariable = mTemplate.GetItem("Calling Parameter").Replace("@@PARAMETERNAME", fld.Name)
                    End If
                    sbCallingVariables.Append(strCallingVariable & ", ")
                    sbFunctionParameters.Append(strFunctionParameter & ", ")
                End If
            Next
            strTemp = strTemp.Replace("@@PARAMETERS", RemoveTrailingComma(sbCallingVariables))
            strTemp = strTemp.Replace("@@FUNCTIONPARAMETERS", RemoveTrailingComma(sbFunctionParameters))
            Return strTemp
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Fills the web.config item with one connection string entry per database in the collection.
    ''' </summary>
    Private Function GetSupportingScripts(ByVal pDBs As DatabaseCollection) As String
        Dim strScript As String = mTemplate.GetItem("web.config", "xml")
        Dim strTemp As String
        Dim db As Database
        For Each db In pDBs
            ' Each pass appends a new entry and then replaces across the whole accumulated text.
            ' Earlier entries have no placeholders left, so only the new entry changes. With no
            ' databases strTemp stays Nothing, and String.Replace then removes
            ' @@CONNECTIONSTRINGS.
            strTemp = strTemp & mTemplate.GetItem("connectionstring", "xml")
            strTemp = strTemp.Replace("@@NAME", db.Name)
            strTemp = strTemp.Replace("@@CONNECTIONSTRING", GetCS(db.ConnectionString.ConnectionString))
        Next
        strScript = strScript.Replace("@@CONNECTIONSTRINGS", strTemp)
        Return strScript
    End Function

    ''' <summary>
    ''' Drops each ";"-separated segment that starts with Provider and rejoins the rest with ";"
    ''' after each one. "Provider=P;Data Source=S;Initial Catalog=C" gives "Data Source=S;Initial
    ''' Catalog=C;". A trailing ";" in the input leaves an empty last segment and adds one more ";".
    ''' The match is case-sensitive, and a leading space stops it from matching.
    ''' </summary>
    Private Function GetCS(ByVal pCS As String) As String
        Dim aryTemp() As String = pCS.Split(";".ToCharArray)
        Dim strValue As String
        Dim strTemp As String
        For Each strTemp In aryTemp
            If Not strTemp.StartsWith("Provider") Then
                strValue = strValue & strTemp & ";"
            End If
        Next
        Return strValue
    End Function

    ''' <summary>
    ''' Returns the local variable declarations for every non-binary field, then a line break, then
    ''' the filter checks. A check block is added for every field, or only for primary keys when
    ''' OnlyUseKeysAsSelectFilters is on.
    ''' </summary>
    Private Function GetVariables(ByVal go As GenerationObject, ByVal db As Database) As String
        Dim strTemp As String = ""
        Dim strCheck As String = ""

        Dim fld As Field
        For Each fld In go.Fields
            If Not go.IsBinaryArray(fld.Type) Then
                If mOptions.SQLGenerationOptions.OnlyUseKeysAsSelectFilters = False OrElse (mOptions.SQLGenerationOptions.OnlyUseKeysAsSelectFilters = True AndAlso fld.IsPrimaryKey) Then
                    ' Every placeholder in a block must be filled in the same iteration. The
                    ' replaces run across all the accumulated text, so a leftover placeholder
                    ' would take the next field's values.
                    strCheck &= mTemplate.GetItem("VariableCheck")
                    strCheck = strCheck.Replace("@@NAME", fld.Name)
                End If

                ' The untyped path runs when UseTypes is off, and also for uniqueidentifier fields
                ' when it is on.
                If mOptions.CodeGenerationOptions.UseTypes = False OrElse fld.Type = "uniqueidentifier" Then
                    strTemp &= mTemplate.GetItem("Variable")

                    ' Non-date fields keep their own type and get a String-to-type conversion in
                    ' the check. Date fields are declared as strings with StringPrefix and use the
                    ' raw Value, which matches the names GetCallingVariables builds.
                    If go.FieldIsDate(fld.Type) = False Then
                        strTemp = strTemp.Replace("@@PREFIX", go.GetVariablePrefix(fld, mOptions.CodeGenerationOptions.UseTypes))
                        strTemp = strTemp.Replace("@@TYPE", go.GetTypeString(fld.Type))

                        strTemp = strTemp.Replace("@@DEFAULT", fld.DefaultNullValue)
                        If mOptions.SQLGenerationOptions.OnlyUseKeysAsSelectFilters = False OrElse (mOptions.SQLGenerationOptions.OnlyUseKeysAsSelectFilters = True AndAlso fld.IsPrimaryKey) Then
                            strCheck = strCheck.Replace("@@CONVERT", go.GetConverter(mTemplate.GetItem("Value"), "String", fld.Type))
                        End If
                    Else
                        strTemp = strTemp.Replace("@@PREFIX", mOptions.CodeGenerationOptions.StringPrefix)
                        strTemp = strTemp.Replace("@@TYPE", go.GetTypeString("varchar"))
                        strTemp = strTemp.Replace("@@DEFAULT", fld.DefaultNullValue)
                        If mOptions.SQLGenerationOptions.OnlyUseKeysAsSelectFilters = False OrElse (mOptions.SQLGenerationOptions.OnlyUseKeysAsSelectFilters = True AndAlso fld.IsPrimaryKey) Then
                            strCheck = strCheck.Replace("@@CONVERT", mTemplate.GetItem("Value"))
                        End If
                    End If
                    If go.FieldIsDate(fld.Type) = False Then
                        strCheck = strCheck.Replace("@@PREFIX", go.GetVariablePrefix(fld, mOptions.CodeGenerationOptions.UseTypes))
                    Else
                        strCheck = strCheck.Replace("@@PREFIX", mOptions.CodeGenerationOptions.StringPrefix)
                    End If
                Else

                    ' The typed path declares the variable with ObjectPrefix and the type found in
                    ' db.Types for this field, and the check uses the TypeValue item.
                    strTemp &= mTemplate.GetItem("TypeVariable")
                    strTemp = strTemp.Replace("@@PREFIX", mOptions.CodeGenerationOptions.ObjectPrefix)
                    Dim typ As TypeObject = db.Types.FindType(fld.Name, fld.Table)
                    strTemp = strTemp.Replace("@@TYPE", typ.Name)

                    If mOptions.SQLGenerationOptions.OnlyUseKeysAsSelectFilters = False OrElse (mOptions.SQLGenerationOptions.OnlyUseKeysAsSelectFilters = True AndAlso fld.IsPrimaryKey) Then
                        strCheck = strCheck.Replace("@@CONVERT", mTemplate.GetItem("TypeValue"))
                        strCheck = strCheck.Replace("@@PREFIX", mOptions.CodeGenerationOptions.ObjectPrefix)
                        strCheck = strCheck.Replace("@@TYPE", typ.Name)
                    End If
                End If

                ' replace name on both of them 
                strCheck = strCheck.Replace("@@NAME", fld.Name)
                strTemp = strTemp.Replace("@@NAME", fld.Name)
            End If
        Next

        ' Declarations come first and the checks follow, so the checks can refer to the variables
        ' declared above them.
        strTemp &= vbCrLf & strCheck
        Return strTemp
    End Function

    Private Function GetCallingVariables(ByVal go As GenerationObject, ByVal pSP As StoredProc) As String
        Dim strTemp As String
        Dim fld As Field

        ' The names built here must match the variables declared by GetVariables. Dates use
        ' StringPrefix there and here, and typed fields use ObjectPrefix. Binary fields pass
        ' Nothing so positions follow the procedure's parameters. With none the result stays Nothing.
        For Each sparm As Parameters In go.SortParameters(pSP.Parameters)
            ' Here binary is judged by the field's type rather than the parameter's, so a field
            ' must be found even for binary parameters, or fld.Type throws.
            fld = go.Fields.FindByName(go.GetNameFromParameter(sparm))
            If Not go.IsBinaryArray(fld.Type) Then
                If mOptions.CodeGenerationOptions.UseTypes = False OrElse fld.Type = "uniqueidentifier" Then
                    If go.FieldIsDate(fld.Type) = False Then
                        strTemp &= go.GetVariablePrefix(fld, mOptions.CodeGenerationOptions.UseTypes) & fld.Name
                    Else
                        strTemp &= mOptions.CodeGenerationOptions.StringPrefix & fld.Name
                    End If
                Else
                    strTemp = strTemp & mOptions.CodeGenerationOptions.ObjectPrefix & fld.Name
                End If
            Else
                strTemp = strTemp & go.GetLanguageItem("Nothing")
            End If
            strTemp = strTemp & ", "
        Next

        If strTemp <> "" Then
            ' Cuts the final ", ", so "x, y, " becomes "x, y".
            strTemp = Left(strTemp, strTemp.Length - 2)
        End If

        Return strTemp
    End Function

    ''' <summary>
    ''' Counts every table, view and stored function whether or not it has stored procs, because
    ''' Execute raises one progress step per object, including skipped ones. mTotal and mCurrent
    ''' are cleared here at the start of each run.
    ''' </summary>
    Private Sub CalculateTotals()
        Dim db As Database
        Dim server As Server
        mTotal = 0
        mCurrent = 0

        For Each server In mServerCollection
            For Each db In server.DatabaseCollection
                Dim table As Table
                For Each table In db.Tables
                    mTotal = mTotal + 1
                Next
                Dim view As View
                For Each view In db.Views
                    mTotal = mTotal + 1
                Next
                Dim fxn As StoredFunction
                For Each fxn In db.StoredFunctions
                    mTotal = mTotal + 1
                Next
            Next
        Next
    End Sub

    Private Sub IncrementProgress()
        mCurrent = mCurrent + 1
        ' mTotal / 100 is floating division, and the Double result is rounded when stored as an
        ' Integer. With 3 objects, the first call gives 1 / 0.03 = 33.3, stored as 33, and the
        ' second gives 66.7, stored as 67. mTotal is at least 1 here, because Execute calls this
        ' once per counted object.
        Dim pct As Integer = mCurrent / (mTotal / 100)
        ' The cap holds the value at 100 if calls ever outnumber the counted objects.
        If pct > 100 Then
            pct = 100
        End If
        RaiseEvent ReportProgress(pct)
    End Sub

End Class
