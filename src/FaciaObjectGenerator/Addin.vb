' Generates the source of one facade class for each table, view and stored function in the loaded
' servers that allows at least one of select, insert, update or delete, and stores it on that
' object's FaciaObject property. A host calls Initialize to supply the servers, options and key,
' then HandleMenu(0) to run GenerateObjects. GenerateObjects loads the XML template, checks the
' key has not expired, counts all objects for progress, and walks servers, databases and object
' lists. For each object, CreateClass fills template placeholders through the Get* helpers.
' MainDatabase, Template and IsComInterop are shared state between these calls, so the helpers are
' only valid inside a generation run.
Imports AddinsDLL
Imports GeneratorOptions

Public Class Addin : Inherits AddIns

    ''' <summary>
    ''' Shadows hides the base class events, so hosts must attach handlers to these events through
    ''' an Addin reference to receive what this class raises.
    ''' </summary>
    Public Shadows Event ShowWindow(ByVal pForm As System.Windows.Forms.Form)
    Public Shadows Event Finished(ByVal oServer As Object)
    Public Shadows Event ReportError(ByVal ex As Exception)
    Public Shadows Event ReportMessage(ByVal pMessage As String)
    Public Shadows Event ReportProgress(ByVal pCurrent As Int32)

    ''' <summary>
    ''' Supplied by Initialize. GenerateObjects iterates it and hands it back through the Finished
    ''' event.
    ''' </summary>
    Private Servers As ServersDLL.DataLayer.ServerCollection
    ''' <summary>
    ''' Set by GenerateObjects to the database being walked. CreateClass reads its relationships and
    ''' GetSelectFunction reads its types, so both depend on this being set first.
    ''' </summary>
    Private MainDatabase As ServersDLL.DataLayer.Database

    Private Options As GeneratorOptions.GeneratorOptions
    Private Template As Template
    ''' <summary>
    ''' Starts False so the first class generated gets the COM interop block and version.
    ''' CreateClass sets it True, so every later class in the run has that marker removed.
    ''' </summary>
    Private IsComInterop As Boolean = False
    Private Current As Integer
    Private Total As Integer
    Private Key As String

    Public Sub New()
        MyBase.New()

    End Sub
    ''' <summary>
    ''' The object parameters are assigned to typed fields by implicit conversion. A wrong type
    ''' fails here rather than during generation, and this must run before HandleMenu.
    ''' </summary>
    Public Overrides Sub Initialize(ByVal oServers As Object, ByVal oOptions As Object, ByVal Key As String)

        Me.Servers = oServers
        Me.Options = oOptions
        Me.Key = Key

    End Sub
    Public Overrides Sub GetNextWindow()


    End Sub
    Public Overrides Sub GetUserOptions()


    End Sub
    Public Overrides Sub UseWizardFlag()


    End Sub
    ''' <summary>
    ''' Only option 0 does anything; other values fall through silently. Any exception is reported
    ''' through ReportError rather than thrown to the host.
    ''' </summary>
    Public Overrides Sub HandleMenu(ByVal pOption As Integer)

        Try
            Select Case pOption

                Case 0
                    Me.GenerateObjects()

            End Select

        Catch ex As Exception
            RaiseEvent ReportError(ex)
        End Try

    End Sub
    ''' <summary>
    ''' One GenerationObject is reused for every object; only its BaseObject is swapped, so its
    ''' permission flags are read fresh for each item.
    ''' </summary>
    Private Sub GenerateObjects()

        Dim oServer As ServersDLL.DataLayer.Server
        Dim oDatabase As ServersDLL.DataLayer.Database
        Dim oTable As ServersDLL.DataLayer.Table
        Dim oView As ServersDLL.DataLayer.View
        Dim oStoredFunction As ServersDLL.DataLayer.StoredFunction
        Dim oGenerationObject As New AddinsDLL.GenerationObject(Me.Options)

        ' Runs outside the Try. If the template cannot be loaded, the exception reaches
        ' HandleMenu's handler and Finished is not raised.
        Me.GetTemplate(oGenerationObject)

        Try
            RaiseEvent ReportMessage("Generating Facia Objects")
            ' If the key is expired, generation stops before any object is touched, and Finished
            ' is still raised by the Finally block.
            Dim oSupport As New Support(Me.Key, "964")
            If oSupport.Expired Then
                Throw New Exception("You are not allowed to generate this layer as your product has expired")
            End If

            Me.GetTotals()

            For Each oServer In Servers
                For Each oDatabase In oServer.DatabaseCollection
                    Me.MainDatabase = oDatabase
                    For Each oTable In oDatabase.Tables
                        oGenerationObject.BaseObject = oTable
                        ' Objects with none of the four operations allowed get no facade and do
                        ' not advance progress.
                        If oGenerationObject.SelectAllowed OrElse oGenerationObject.InsertAllowed OrElse oGenerationObject.UpdateAllowed OrElse oGenerationObject.DeleteAllowed Then
                            oTable.FaciaObject = New ServersDLL.DataLayer.FaciaObject(Me.CreateClass(oGenerationObject))
                            Me.UpdateProgress()
                        End If
                    Next
                    'end tables
                    For Each oView In oDatabase.Views
                        oGenerationObject.BaseObject = oView
                        If oGenerationObject.SelectAllowed OrElse oGenerationObject.InsertAllowed OrElse oGenerationObject.UpdateAllowed OrElse oGenerationObject.DeleteAllowed Then
                            oView.FaciaObject = New ServersDLL.DataLayer.FaciaObject(Me.CreateClass(oGenerationObject))
                            Me.UpdateProgress()
                        End If
                    Next
                    'end views
                    For Each oStoredFunction In oDatabase.StoredFunctions
                        oGenerationObject.BaseObject = oStoredFunction
                        If oGenerationObject.SelectAllowed OrElse oGenerationObject.InsertAllowed OrElse oGenerationObject.UpdateAllowed OrElse oGenerationObject.DeleteAllowed Then
                            oStoredFunction.FaciaObject = New ServersDLL.DataLayer.FaciaObject(Me.CreateClass(oGenerationObject))
                            Me.UpdateProgress()
                        End If
                    Next
                    'end stored functions
                Next
                'end databases

            Next
            'end servers

        Catch ex As Exception
            ' Any failure stops the whole walk. Objects already processed keep the facade source
            ' they were given.
            RaiseEvent ReportError(ex)
        Finally
            ' Raised whether generation succeeded or failed, passing back the same collection with
            ' its FaciaObject properties filled in so far.
            RaiseEvent Finished(Servers)
        End Try

    End Sub
    ''' <summary>
    ''' Also resets Current. Total counts every table, view and stored function, whether or not it
    ''' will be generated.
    ''' </summary>
    Private Sub GetTotals()

        Me.Total = 0
        Me.Current = 0

        Dim oServer As ServersDLL.DataLayer.Server
        Dim oDatabase As ServersDLL.DataLayer.Database
        Dim oTable As ServersDLL.DataLayer.Table
        Dim oView As ServersDLL.DataLayer.View
        Dim oStoredFunction As ServersDLL.DataLayer.StoredFunction

        For Each oServer In Servers
            For Each oDatabase In oServer.DatabaseCollection
                For Each oTable In oDatabase.Tables
                    Total += 1
                Next
                For Each oView In oDatabase.Views
                    Total += 1
                Next
                For Each oStoredFunction In oDatabase.StoredFunctions
                    Total += 1
                Next
            Next
        Next

    End Sub
    ''' <summary>
    ''' Converts the running count into a whole percentage. With Total 8 and Current 3, 3 / 0.08 =
    ''' 37.5, which rounds to 38 on assignment to Integer. The result is capped at 100.
    ''' </summary>
    Private Sub UpdateProgress()

        Dim lCurrent As Integer

        Me.Current += 1
        lCurrent = Me.Current / (Me.Total / 100)
        If lCurrent > 100 Then
            lCurrent = 100
        End If
        RaiseEvent ReportProgress(lCurrent)

    End Sub
    ''' <summary>
    ''' Builds one class in a fixed order: imports and class skeleton, COM block, remoting imports,
    ''' region names, headers, namespace and object name. It then gathers member, property and
    ''' function text for this object and for each table it relates to, and finally fills the
    ''' remaining placeholders.
    ''' </summary>
    Private Function CreateClass(ByVal Inp_oGenerationObject As AddinsDLL.GenerationObject) As String

        Dim sTempSource As String
        Dim sMemberVariablesSource As String
        Dim sPropertiesSource As String
        Dim sFunctionsSource As String
        Dim oRelationship As ServersDLL.DataLayer.Relationship
        Dim oTable As ServersDLL.DataLayer.Table
        Dim oGenerationObject As AddinsDLL.GenerationObject

        Dim sRegisterRemotingClientsSource As String
        Dim sConstantsSource As String
        Dim sObjectName As String = Inp_oGenerationObject.GenerationName

        sTempSource = Template.GetItem("Imports")
        If Options.CodeGenerationOptions.UseTypes() Then
            sTempSource &= Inp_oGenerationObject.GetImport(Options.ProjectName & "Types", Options.Namespaces.TypesNameSpace)
        End If
        sTempSource &= Inp_oGenerationObject.GetImport(Options.ProjectName & "DataAccessObjects", Options.Namespaces.DataAccessLayerNameSpace)
        sTempSource &= Inp_oGenerationObject.GetImport(Options.ProjectName & "DataObjects", Options.Namespaces.DataLayerNameSpace)
        sTempSource &= Template.GetItem("Class")

        ' Must run before any other replacement, because only the first class in a run keeps the
        ' COM interop text.
        sTempSource = Me.GetComVersion(sTempSource)

        If Options.CodeGenerationOptions.UseRemoting() Then
            sTempSource = sTempSource.Replace("@@IMPORTSREMOTING", Template.GetItem("ImportRemoting"))
        Else
            sTempSource = sTempSource.Replace("@@IMPORTSREMOTING", "")
            ' Cleared here as well as at the end, so the remoting marker is gone before the
            ' relationship loop, whenever remoting is off.
            sTempSource = sTempSource.Replace("@@REGISTERREMOTINGCLIENTS", "")
        End If

        sTempSource = Inp_oGenerationObject.ReplaceRegionTag(sTempSource, "@@MEMBERVARIABLESSTARTREGION", "@@MEMBERVARIABLESENDREGION", Options.Regions.MemberVariableRegionName)
        sTempSource = Inp_oGenerationObject.ReplaceRegionTag(sTempSource, "@@CONSTRUCTORSTARTREGION", "@@CONSTRUCTORENDREGION", Options.Regions.ConstructorRegionName)
        sTempSource = Inp_oGenerationObject.ReplaceRegionTag(sTempSource, "@@PROPERTIESSTARTREGION", "@@PROPERTIESENDREGION", Options.Regions.PropertiesRegionName)
        sTempSource = Inp_oGenerationObject.ReplaceRegionTag(sTempSource, "@@METHODSSTARTREGION", "@@METHODSENDREGION", Options.Regions.MethodRegionName)

        sTempSource = Inp_oGenerationObject.GetHeader("ClassHeader", "@@CLASSCOMMENT", Inp_oGenerationObject.GetContextName(ContextNameEnum.FaciaObjects), sTempSource, "This object provides a central accessor for all services and data access methods required for working with this and related data", 1, "")
        sTempSource = Inp_oGenerationObject.GetHeader("FunctionHeader", "@@CONSTRUCTORCOMMENT", "New", sTempSource, "This method initialises the object.", 2, "")

        ' A namespace is emitted only when namespaces are enabled and a non-empty facade namespace
        ' is configured. StartNameSpace carries its own @@NAMESPACE marker, which is filled with
        ' the name plus a newline.
        If Options.Namespaces.UseNamesSpaces AndAlso Options.Namespaces.FaciaLayerNameSpace IsNot Nothing AndAlso Options.Namespaces.FaciaLayerNameSpace > "" Then
            sTempSource = sTempSource.Replace("@@NAMESPACE", Inp_oGenerationObject.StartNameSpace.Replace("@@NAMESPACE", Options.Namespaces.FaciaLayerNameSpace & vbNewLine))
            sTempSource = sTempSource.Replace("@@ENDNAMESPACE", Inp_oGenerationObject.EndNameSpace)
        Else
            ' The adjoining newline is removed with each marker, so disabling namespaces leaves no
            ' blank lines in the output.
            sTempSource = sTempSource.Replace("@@NAMESPACE" & vbNewLine, "")
            sTempSource = sTempSource.Replace(vbNewLine & "@@ENDNAMESPACE", "")
        End If

        sTempSource = sTempSource.Replace("@@OBJECTNAME", Inp_oGenerationObject.GetContextName(ContextNameEnum.FaciaObjects))

        sMemberVariablesSource = Me.GetMemberVariables(Inp_oGenerationObject)
        sPropertiesSource = Me.GetProperties(Inp_oGenerationObject)
        sFunctionsSource = Me.GetFunctions(Inp_oGenerationObject)

        If Options.CodeGenerationOptions.UseRemoting() Then
            ' Each appended block has its markers replaced immediately, so later Replace calls on
            ' the growing string only ever find the newest block's markers.
            sRegisterRemotingClientsSource &= Template.GetItem("RegisterRemotingClients")
            sRegisterRemotingClientsSource = sRegisterRemotingClientsSource.Replace("@@DAOOBJECTNAME", Inp_oGenerationObject.GetContextName(ContextNameEnum.DataAccessObjects))
            sRegisterRemotingClientsSource = sRegisterRemotingClientsSource.Replace("@@DAONAME", Inp_oGenerationObject.GetContextName(ContextNameEnum.DataAccessObjects))

            sConstantsSource &= Template.GetItem("DAORemotingURL")
            sConstantsSource = sConstantsSource.Replace("@@DAONAME", Inp_oGenerationObject.GetContextName(ContextNameEnum.DataAccessObjects))
        End If

        'do any tables where the left table relationship is the current table
        For Each oRelationship In Me.MainDatabase.Relationships
            ' A related table is included only when this object is the left side of the
            ' relationship and the relationship does not point back to the same table. Right-hand
            ' names missing from the table list are skipped.
            If oRelationship.LeftTable <> oRelationship.RightTable AndAlso oRelationship.LeftTable = Inp_oGenerationObject.ObjectName Then
                oTable = Me.MainDatabase.Tables.FindByName(oRelationship.RightTable)
                If oTable IsNot Nothing Then
                    ' A fresh GenerationObject is built for the related table, so its members,
                    ' properties and procedures are added to this class under the related table's
                    ' own names.
                    oGenerationObject = New AddinsDLL.GenerationObject(oTable, Options)

                    sMemberVariablesSource &= Me.GetMemberVariables(oGenerationObject)
                    sPropertiesSource &= Me.GetProperties(oGenerationObject)
                    sFunctionsSource &= Me.GetFunctions(oGenerationObject)

                    If Options.CodeGenerationOptions.UseRemoting() Then
                        sRegisterRemotingClientsSource &= Template.GetItem("RegisterRemotingClients")
                        sRegisterRemotingClientsSource = sRegisterRemotingClientsSource.Replace("@@DAOOBJECTNAME", oGenerationObject.GetContextName(ContextNameEnum.DataAccessObjects))
                        sRegisterRemotingClientsSource = sRegisterRemotingClientsSource.Replace("@@DAONAME", oGenerationObject.GetContextName(ContextNameEnum.DataAccessObjects))

                        sConstantsSource &= Template.GetItem("DAORemotingURL")
                        sConstantsSource = sConstantsSource.Replace("@@DAONAME", oGenerationObject.GetContextName(ContextNameEnum.DataAccessObjects))
                    End If

                End If
            End If
        Next

        If Options.CodeGenerationOptions.UseRemoting() Then
            sTempSource = sTempSource.Replace("@@REGISTERREMOTINGCLIENTS", sRegisterRemotingClientsSource)
            sTempSource = sTempSource.Replace("@@CONSTANTS", sConstantsSource)
        Else
            sTempSource = sTempSource.Replace("@@REGISTERREMOTINGCLIENTS", "")
            sTempSource = sTempSource.Replace("@@CONSTANTS", "")
        End If
        sTempSource = sTempSource.Replace("@@MEMBERVARIABLES", sMemberVariablesSource)
        sTempSource = sTempSource.Replace("@@PROPERTIES", sPropertiesSource)
        sTempSource = sTempSource.Replace("@@FUNCTIONS", sFunctionsSource)
        ' After the first class is built, GetComVersion strips the COM marker from every later
        ' class in this run.
        Me.IsComInterop = True

        Return sTempSource


    End Function
    Private Function GetMemberVariables(ByVal Inp_oGenerationObject As AddinsDLL.GenerationObject) As String

        Dim sInstance As New System.Text.StringBuilder

        sInstance.Append(Template.GetItem("Member Variables"))

        sInstance.Replace("@@OBJECTNAME", Inp_oGenerationObject.GenerationName)

        Return sInstance.ToString

    End Function
    Private Function GetProperties(ByVal Inp_oGenerationObject As AddinsDLL.GenerationObject) As String

        Dim sInstance As String
        Dim sObjectName As String = Inp_oGenerationObject.GenerationName

        sInstance = Template.GetItem("Properties")

        ' The generated comment names the backing member built from the prefixes. With member
        ' prefix "m_", object prefix "o" and object "Customer", it reads "m_oCustomerData".
        sInstance = Inp_oGenerationObject.GetHeader("FunctionHeader", "@@DATAFUNCTIONCOMMENT", sObjectName & "Data", sInstance, "This method provides safe access to " & Options.CodeGenerationOptions.MemberVariablePrefix & Options.CodeGenerationOptions.ObjectPrefix & sObjectName & "Data" & ".", 2, "")
        sInstance = Inp_oGenerationObject.GetHeader("FunctionHeader", "@@COLLECTIONFUNCTIONCOMMENT", sObjectName & "Collection", sInstance, "This method provides safe access to " & Options.CodeGenerationOptions.MemberVariablePrefix & Options.CodeGenerationOptions.ObjectPrefix & sObjectName & "Collection" & ".", 2, "")

        sInstance = sInstance.Replace("@@OBJECTNAME", Inp_oGenerationObject.GenerationName)

        Return sInstance

    End Function
    ''' <summary>
    ''' Emits one method per stored procedure of the base object, only for procedure types whose
    ''' operation is allowed. Insert, delete and update share GetInsertFunction and differ only by
    ''' the operation name.
    ''' </summary>
    Private Function GetFunctions(ByVal Inp_oGenerationObject As AddinsDLL.GenerationObject) As String

        Dim oStoredProc As ServersDLL.DataLayer.StoredProc
        Dim sInstance As New System.Text.StringBuilder

        For Each oStoredProc In Inp_oGenerationObject.BaseObject.StoredProcs
            Select Case oStoredProc.Type
                Case ServersDLL.DataLayer.PROCTYPE.INSERTPROC
                    If Inp_oGenerationObject.InsertAllowed Then
                        sInstance.Append(Me.GetInsertFunction(Inp_oGenerationObject, oStoredProc, "Insert"))
                    End If
                Case ServersDLL.DataLayer.PROCTYPE.DELETEPROC
                    If Inp_oGenerationObject.DeleteAllowed Then
                        sInstance.Append(Me.GetInsertFunction(Inp_oGenerationObject, oStoredProc, "Delete"))
                    End If
                Case ServersDLL.DataLayer.PROCTYPE.UPDATEPROC
                    If Inp_oGenerationObject.UpdateAllowed Then
                        sInstance.Append(Me.GetInsertFunction(Inp_oGenerationObject, oStoredProc, "Update"))
                    End If
                Case ServersDLL.DataLayer.PROCTYPE.SELECTPROC
                    If Inp_oGenerationObject.SelectAllowed Then
                        sInstance.Append(Me.GetSelectFunction(Inp_oGenerationObject, oStoredProc))
                    End If
            End Select
        Next

        Return sInstance.ToString

    End Function
    ''' <summary>
    ''' Works on the "Sub" template. The operation string selects the header text and the template
    ''' item used for the method name, for example "Update Name" for "Update".
    ''' </summary>
    Private Function GetInsertFunction(ByVal Inp_oGenerationObject As AddinsDLL.GenerationObject, ByVal Inp_oStoredProc As ServersDLL.DataLayer.StoredProc, ByVal Inp_sOperation As String) As String

        Dim sTempSource As String = Template.GetItem("Sub") & vbNewLine

        Select Case Inp_sOperation
            Case "Insert"
                sTempSource = Inp_oGenerationObject.GetHeader("FunctionHeader", "@@FUNCTIONCOMMENT", "Insert", sTempSource, "This method inserts data into " & Inp_oGenerationObject.BaseObject.Name, 2, "")
            Case "Update"
                sTempSource = Inp_oGenerationObject.GetHeader("FunctionHeader", "@@FUNCTIONCOMMENT", "Update", sTempSource, "This method updates data in " & Inp_oGenerationObject.BaseObject.Name, 2, "")
            Case "Delete"
                sTempSource = Inp_oGenerationObject.GetHeader("FunctionHeader", "@@FUNCTIONCOMMENT", "Delete", sTempSource, "This method deletes data from " & Inp_oGenerationObject.BaseObject.Name, 2, "")
        End Select

        ' Any operation other than Insert, Update or Delete still gets a name looked up here but
        ' no header replacement.
        sTempSource = sTempSource.Replace("@@NAME", Template.GetItem(Inp_sOperation & " Name"))
        sTempSource = sTempSource.Replace("@@DATAOBJECT", Inp_oGenerationObject.GetContextName(ContextNameEnum.DataObjects))
        sTempSource = sTempSource.Replace("@@DATAACCESSOBJECT", Inp_oGenerationObject.GetContextName(ContextNameEnum.DataAccessObjects))

        sTempSource = sTempSource.Replace("@@PARAMETERS", Me.GetInsertFunctionParameterList(Inp_oGenerationObject, Inp_oStoredProc))

        Return sTempSource

    End Function
    ''' <summary>
    ''' Builds a retrieval method from the "Review" template. For every field that is not
    ''' input-only, it adds an assignment from the row set, plus a second "Original" assignment for
    ''' link tables. It then adds the procedure's parameters.
    ''' </summary>
    Private Function GetSelectFunction(ByVal Inp_oGenerationObject As AddinsDLL.GenerationObject, ByVal Inp_oStoredProc As ServersDLL.DataLayer.StoredProc) As String

        Dim oField As ServersDLL.DataLayer.Field
        Dim sAssignmentsSource As String
        Dim sParameterList As String
        Dim oType As ServersDLL.DataLayer.TypeObject
        Dim sTempSource As String = Template.GetItem("Review") & vbNewLine

        sTempSource = Inp_oGenerationObject.GetHeader("FunctionHeader", "@@FUNCTIONCOMMENT", "Review", sTempSource, "This method retrieves data from " & Inp_oGenerationObject.BaseObject.Name, 2, "")

        For Each oField In Inp_oGenerationObject.Fields
            If Not oField.IsInputOnly Then
                ' With types enabled, non-GUID fields use the typed assignment and the type found
                ' by field and object name. GUID fields always use a plain converter over the
                ' row-set value turned into a string.
                If Options.CodeGenerationOptions.UseTypes AndAlso oField.Type <> "uniqueidentifier" Then
                    sAssignmentsSource &= Template.GetItem("TypeAssignment")
                    oType = Me.MainDatabase.Types.FindType(oField.Name, Inp_oGenerationObject.ObjectName)
                    sAssignmentsSource = sAssignmentsSource.Replace("@@TYPE", oType.Name)
                Else
                    sAssignmentsSource &= Template.GetItem("Assignment")
                    If oField.Type = "uniqueidentifier" Then
                        sAssignmentsSource = sAssignmentsSource.Replace("@@CONVERT", Inp_oGenerationObject.GetConverter(Template.GetItem("RowSet") & ".ToString()", "Object", oField.Type))
                    Else
                        sAssignmentsSource = sAssignmentsSource.Replace("@@CONVERT", Inp_oGenerationObject.GetConverter(Template.GetItem("RowSet"), "Object", oField.Type))
                    End If
                End If
                ' Each block's markers are filled before the next block is appended, so these
                ' replacements only affect the text just added for this field.
                sAssignmentsSource = sAssignmentsSource.Replace("@@FIELD", oField.Name)
                sAssignmentsSource = sAssignmentsSource.Replace("@@ORIGINAL", "")

                ' Link tables get a second assignment for the same field with @@ORIGINAL set to
                ' "Original" instead of empty.
                If Inp_oGenerationObject.BaseObjectType = "Table" AndAlso Inp_oGenerationObject.IsLinkTable(Inp_oGenerationObject.BaseObject) Then

                    If Options.CodeGenerationOptions.UseTypes AndAlso oField.Type <> "uniqueidentifier" Then
                        sAssignmentsSource &= Template.GetItem("TypeAssignment")
                        oType = Me.MainDatabase.Types.FindType(oField.Name, Inp_oGenerationObject.ObjectName)
                        sAssignmentsSource = sAssignmentsSource.Replace("@@TYPE", oType.Name)
                    Else
                        sAssignmentsSource &= Template.GetItem("Assignment")
                        If oField.Type = "uniqueidentifier" Then
                            sAssignmentsSource = sAssignmentsSource.Replace("@@CONVERT", Inp_oGenerationObject.GetConverter(Template.GetItem("RowSet") & ".ToString()", "Object", oField.Type))
                        Else
                            sAssignmentsSource = sAssignmentsSource.Replace("@@CONVERT", Inp_oGenerationObject.GetConverter(Template.GetItem("RowSet"), "Object", oField.Type))
                        End If
                    End If

                    sAssignmentsSource = sAssignmentsSource.Replace("@@FIELD", oField.Name)
                    sAssignmentsSource = sAssignmentsSource.Replace("@@ORIGINAL", "Original")
                End If
            End If
            ' Square brackets are removed from the SQL name, so "[Order Id]" becomes "Order Id".
            ' For input-only fields nothing was appended in this pass, so there is nothing to
            ' replace.
            sAssignmentsSource = sAssignmentsSource.Replace("@@DATAFIELD", oField.SQLName.Replace("[", "").Replace("]", ""))
        Next

        sParameterList = Me.GetInsertFunctionParameterList(Inp_oGenerationObject, Inp_oStoredProc)
        ' The leading comma is added only when there are parameters, so a procedure without any
        ' produces no stray separator.
        If sParameterList Is Nothing OrElse sParameterList.Trim = "" Then
            sTempSource = sTempSource.Replace("@@PARAMETERS", "")
        Else
            sTempSource = sTempSource.Replace("@@PARAMETERS", ", " & sParameterList)
        End If

        sTempSource = sTempSource.Replace("@@ASSIGNMENTS", sAssignmentsSource)
        sTempSource = sTempSource.Replace("@@OBJECTNAME", Inp_oGenerationObject.GenerationName)

        Return sTempSource

    End Function
    ''' <summary>
    ''' Returns the sorted parameters as a comma-separated list of data object member references,
    ''' each prefixed with the object prefix and "DataObject.".
    ''' </summary>
    Private Function GetInsertFunctionParameterList(ByVal Inp_oGenerationObject As AddinsDLL.GenerationObject, ByVal Inp_oStoredProc As ServersDLL.DataLayer.StoredProc) As String

        Dim oParameter As ServersDLL.DataLayer.Parameters
        Dim oSortedList As ServersDLL.DataLayer.ParametersCollection
        Dim sList As New System.Text.StringBuilder

        oSortedList = New ServersDLL.DataLayer.ParametersCollection
        oSortedList = Inp_oGenerationObject.SortParameters(Inp_oStoredProc.Parameters)

        For Each oParameter In oSortedList
            ' Plain references are used when types are on, for parameters other than datetime and
            ' smalldatetime, or for non-nullable parameters of non-select procedures. Otherwise
            ' ".ToString()" is appended, as it is for a nullable datetime with types off.
            If Options.CodeGenerationOptions.UseTypes OrElse ((oParameter.Type <> "datetime" AndAlso oParameter.Type <> "smalldatetime") OrElse (oParameter.IsNullable = False AndAlso Not Inp_oStoredProc.Type = ServersDLL.DataLayer.PROCTYPE.SELECTPROC)) Then
                sList.Append(Options.CodeGenerationOptions.ObjectPrefix & "DataObject." & Inp_oGenerationObject.GetNameFromParameter(oParameter) & ", ")
            Else
                sList.Append(Options.CodeGenerationOptions.ObjectPrefix & "DataObject." & Inp_oGenerationObject.GetNameFromParameter(oParameter) & ".ToString()" & ", ")
            End If
        Next

        ' Removes the trailing ", " left by the loop, so "oDataObject.Id, oDataObject.Name, "
        ' becomes "oDataObject.Id, oDataObject.Name". An empty list is left unchanged.
        If Not sList Is Nothing AndAlso sList.ToString.Trim.Length > 0 Then
            sList.Remove(sList.ToString.Length - 2, 2)
        End If

        Return sList.ToString

    End Function
    ''' <summary>
    ''' Appends one tab per level. For a level below 1 the loop never runs and the uninitialised
    ''' string, Nothing, is returned.
    ''' </summary>
    Private Function GetIndent(ByVal nIndentLevel As Integer) As String

        Dim nCount As Integer
        Dim sIndent As String

        For nCount = 1 To nIndentLevel
            sIndent &= vbTab
        Next

        Return sIndent

    End Function
    Private Sub GetTemplate(ByVal Inp_oGenerationObject As AddinsDLL.GenerationObject)

        ' The template file name is fixed and resolved against the host application's startup
        ' folder, not the working directory.
        Template = Inp_oGenerationObject.GetTemplate(System.Windows.Forms.Application.StartupPath & "\" & "FaciaObjectTemplate.xml")

    End Sub
    ''' <summary>
    ''' The first class gets the "ComInterop" template item and the application version. Later
    ''' classes have the marker removed together with its trailing newline.
    ''' </summary>
    Private Function GetComVersion(ByVal Inp_sSource As String) As String

        If IsComInterop = False Then
            Inp_sSource = Inp_sSource.Replace("@@COMINTEROP", Template.GetItem("ComInterop"))
            Inp_sSource = Inp_sSource.Replace("@@VERSION", Options.ApplicationVersion.ToString)
        Else
            Inp_sSource = Inp_sSource.Replace("@@COMINTEROP" & vbNewLine, "")
        End If

        Return Inp_sSource

    End Function

End Class
