''' <summary>
''' Generates source text for data-object classes and their collections from database metadata, and
''' stores each result as the script of a table's, view's or stored function's data object.
''' HandleMenu option 0 starts ExecuteGeneration, which checks the support key, loads one XML
''' template file and counts items for progress. It then walks every server, database and item,
''' pointing one shared GenerationObject at each in turn. CreateBaseObject fills the outer template
''' by calling the collection and class builders, and these fill named template items by replacing
''' "@@" placeholders. Progress, errors and completion are reported through this class's events, and
''' the loaded template and the COM-interop flag persist from one item to the next.
''' </summary>
Public Class Addin
    Inherits AddinsDLL.AddIns
    ''' <summary>
    ''' These are Shadows declarations, so they hide the base class events of the same names. A
    ''' listener must attach through a reference typed as Addin to receive what this class raises.
    ''' </summary>
    Public Shadows Event ShowWindow(ByVal pForm As System.Windows.Forms.Form)
    Public Shadows Event ReportMessage(ByVal pMessage As String)
    Public Shadows Event Finished(ByVal oServer As Object)
    Public Shadows Event ReportError(ByVal ex As Exception)
    Public Shadows Event ReportProgress(ByVal pCurrent As Integer)
    Private mdsDataObjects As New DataSet
    Private moServers As ServersDLL.DataLayer.ServerCollection
    Private moOptions As GeneratorOptions.GeneratorOptions
    Private mhStateObjects As New Hashtable
    ''' <summary>
    ''' Set by LoadTemplates at the start of each generation run. Every builder reads template items
    ''' from it, so none of them may be called before LoadTemplates.
    ''' </summary>
    Private moTemplate As AddinsDLL.Template
    ''' <summary>
    ''' Becomes True after the first object is built and is not reset anywhere in this class.
    ''' HandleCOMInterops therefore inserts the ComInterop block only into the first script this
    ''' instance generates.
    ''' </summary>
    Private mblnCOMAdded As Boolean = False
    ''' <summary>
    ''' Key passed to Initialize; it is read only when the support check is constructed in
    ''' ExecuteGeneration.
    ''' </summary>
    Private mstrKey As String
    ''' <summary>
    ''' miTotalItems is filled by CountItems and miCurrentItem is advanced by UpdateProgressBar.
    ''' Both are zeroed at the start of every run.
    ''' </summary>
    Private miTotalItems As Int32
    Private miCurrentItem As Int32

    ''' <summary>
    ''' Must run before HandleMenu, since generation reads moServers and moOptions. The CType calls
    ''' throw InvalidCastException if the objects passed are not a ServerCollection and a
    ''' GeneratorOptions.
    ''' </summary>
    Public Overrides Sub Initialize(ByVal oServers As Object, ByVal oOptions As Object, ByVal Key As String)
        moServers = CType(oServers, ServersDLL.DataLayer.ServerCollection)
        moOptions = CType(oOptions, GeneratorOptions.GeneratorOptions)
        mstrKey = Key
    End Sub

    Public Overrides Sub GetNextWindow()

    End Sub

    Public Overrides Sub GetUserOptions()

    End Sub

    Public Overrides Sub UseWizardFlag()

    End Sub

    ''' <summary>
    ''' Only option 0 does anything; any other value is silently ignored.
    ''' </summary>
    Public Overrides Sub HandleMenu(ByVal pOption As Integer)
        Select Case pOption
            Case 0 'generate
                ExecuteGeneration()
        End Select
    End Sub

    ''' <summary>
    ''' Runs one full generation pass. Any exception, including the expiry one below, ends the pass
    ''' at that point and is raised as ReportError without being rethrown. Items processed before
    ''' the failure keep their new scripts, and later items keep what they had.
    ''' </summary>
    Private Sub ExecuteGeneration()
        Dim iFileNumber As Integer = FreeFile()
        Dim oDatabase As ServersDLL.DataLayer.Database
        Dim oFunction As ServersDLL.DataLayer.StoredFunction
        Dim oServer As ServersDLL.DataLayer.Server
        Dim oTable As ServersDLL.DataLayer.Table
        Dim oView As ServersDLL.DataLayer.View
        ' One GenerationObject is shared by all items and only its BaseObject is swapped. Whatever
        ' state it keeps from the previous item is still present when the next one is built.
        Dim oGenerationObject As New AddinsDLL.GenerationObject(moOptions)
        Dim oSupport As AddinsDLL.Support

        Try
            oSupport = New AddinsDLL.Support(mstrKey, "718")
            ' The expiry check runs before templates are loaded. An expired key therefore produces
            ' ReportError followed by Finished, and no scripts change.
            If oSupport.Expired Then
                Throw New Exception("You are not allowed to generate this layer as your product has expired")
            End If
            'Load the templates
            LoadTemplates(oGenerationObject)

            'Report that we are writing the stored procedures
            RaiseEvent ReportMessage("Generating Data Objects")
            ' Both counters are reset here because CountItems only adds to miTotalItems. Without
            ' the reset, a second run would start from the previous total and report lower
            ' percentages.
            miCurrentItem = 0
            miTotalItems = 0
            ' Must run before the loops below, since UpdateProgressBar divides by the total.
            CountItems()
            'Cycle through the databases, the tables, views, and stored procedures
            For Each oServer In moServers
                ' Each database is handled as tables, then views, then stored functions.
                ' CountItems walks the same collections, so the count matches the number of
                ' UpdateProgressBar calls.
                For Each oDatabase In oServer.DatabaseCollection

                    For Each oTable In oDatabase.Tables
                        ' The data object is created on first use. An existing one is kept and
                        ' only its Script is overwritten, so any other state it holds, such as
                        ' LanguageFields, carries over.
                        If oTable.DataObject Is Nothing Then oTable.DataObject = New ServersDLL.DataLayer.DataObject
                        oGenerationObject.BaseObject = oTable
                        oTable.DataObject.Script = CreateBaseObject(oGenerationObject, oDatabase)
                        UpdateProgressBar()
                    Next

                    For Each oView In oDatabase.Views
                        If oView.DataObject Is Nothing Then oView.DataObject = New ServersDLL.DataLayer.DataObject
                        oGenerationObject.BaseObject = oView
                        oView.DataObject.Script = CreateBaseObject(oGenerationObject, oDatabase)
                        UpdateProgressBar()
                    Next

                    For Each oFunction In oDatabase.StoredFunctions
                        If oFunction.DataObject Is Nothing Then oFunction.DataObject = New ServersDLL.DataLayer.DataObject
                        oGenerationObject.BaseObject = oFunction
                        oFunction.DataObject.Script = CreateBaseObject(oGenerationObject, oDatabase)
                        UpdateProgressBar()
                    Next
                Next
            Next

        Catch ex As Exception
            RaiseEvent ReportError(ex)
        Finally
            ' Raised in Finally, so listeners receive it after both success and failure. It passes
            ' the same server collection whose data objects now hold the scripts.
            RaiseEvent Finished(moServers)
        End Try
    End Sub

    ''' <summary>
    ''' Counts every table, view and stored function across all servers and databases into
    ''' miTotalItems. For example, 2 databases each with 3 tables, 1 view and no functions give a
    ''' total of 8.
    ''' </summary>
    Private Sub CountItems()
        Dim oServer As ServersDLL.DataLayer.Server
        Dim oDatabase As ServersDLL.DataLayer.Database
        Dim oTable As ServersDLL.DataLayer.Table
        Dim oView As ServersDLL.DataLayer.View
        Dim oFunction As ServersDLL.DataLayer.StoredFunction

        For Each oServer In moServers
            For Each oDatabase In oServer.DatabaseCollection
                For Each oTable In oDatabase.Tables
                    miTotalItems += 1
                Next
                For Each oView In oDatabase.Views
                    miTotalItems += 1
                Next
                For Each oFunction In oDatabase.StoredFunctions
                    miTotalItems += 1
                Next
            Next
        Next
    End Sub

    Private Sub UpdateProgressBar()
        Dim iAmount As Integer

        miCurrentItem = miCurrentItem + 1
        ' The divisor keeps this a real division. With 8 items it is 0.08, so the first item gives
        ' 1 / 0.08 = 12.5, which the Integer assignment rounds to even and reports as 12.
        ' CountItems must run first, since miTotalItems is the divisor.
        iAmount = miCurrentItem / (miTotalItems / 100)
        ' Clamps the percentage at 100. When this method runs, at least one item was counted, so
        ' the divisor is not zero.
        If iAmount > 100 Then iAmount = 100
        'send the percentage value
        RaiseEvent ReportProgress(iAmount)
    End Sub

#Region " Variable / Type Conversion Code "
    ''' <summary>
    ''' Maps the field's database type name to a language type string through the GenerationObject.
    ''' It is used for members that do not get a custom type.
    ''' </summary>
    Private Function GetVariableType(ByVal pField As ServersDLL.DataLayer.Field, ByVal pGenerationObject As AddinsDLL.GenerationObject) As String
        Return pGenerationObject.GetTypeString(pField.Type)
    End Function
#End Region

#Region "Base Object Templates"
    ''' <summary>
    ''' Builds the collection class text from the "Collection" template. Class and member comment
    ''' headers are attached one by one; each GetHeader call receives the whole text so far, and its
    ''' result replaces the buffer. Level 1 is used for the class and level 2 for its members.
    ''' </summary>
    Private Function CreateCollection(ByVal oGenerationObject As AddinsDLL.GenerationObject, ByVal pDatabase As ServersDLL.DataLayer.Database) As String
        Dim sbTemp As New System.Text.StringBuilder

        sbTemp.Append(moTemplate.GetItem("Collection"))

        sbTemp = New System.Text.StringBuilder(oGenerationObject.GetHeader("ClassHeader", "@@FUNCTIONCOMMENT", oGenerationObject.GetContextName(AddinsDLL.ContextNameEnum.DataObjects) & "Collection", sbTemp.ToString, "This collection holds " & oGenerationObject.GenerationName & " objects and provides methods for finding individual objects", 1))

        sbTemp = New System.Text.StringBuilder(oGenerationObject.GetHeader("FunctionHeader", "@@ADDCOMMENT", "Add", sbTemp.ToString, "This method adds a " & oGenerationObject.GenerationName & " object to the internal object list", 2))
        sbTemp = New System.Text.StringBuilder(oGenerationObject.GetHeader("FunctionHeader", "@@REMOVECOMMENT", "Remove", sbTemp.ToString, "This method removes a " & oGenerationObject.GenerationName & " object from the internal object list", 2))
        sbTemp = New System.Text.StringBuilder(oGenerationObject.GetHeader("FunctionHeader", "@@INSERTCOMMENT", "Remove", sbTemp.ToString, "This method inserts a " & oGenerationObject.GenerationName & " object to the internal object list", 2))
        sbTemp = New System.Text.StringBuilder(oGenerationObject.GetHeader("FunctionHeader", "@@COPYTOCOMMENT", "Remove", sbTemp.ToString, "This method copies objects from the internal object list to the specified array", 2))
        sbTemp = New System.Text.StringBuilder(oGenerationObject.GetHeader("FunctionHeader", "@@CONTAINSCOMMENT", "Remove", sbTemp.ToString, "This method determines whether the internal object list contains the specified object", 2))
        sbTemp = New System.Text.StringBuilder(oGenerationObject.GetHeader("FunctionHeader", "@@INDEXOFCOMMENT", "Remove", sbTemp.ToString, "This method returns the index of the specified object", 2))
        sbTemp = New System.Text.StringBuilder(oGenerationObject.GetHeader("FunctionHeader", "@@ITEMCOMMENT", "Item", sbTemp.ToString, "This method retrieves a " & oGenerationObject.GenerationName & " object from the internal object list", 2))

        ' @@CLONE and @@NAME are filled before the find and XML routines are inserted, so those
        ' routines must resolve their own @@NAME tokens, which CreateCollectionFinds does. The
        ' trailing vbCrLf in the last two patterns removes the placeholder together with its line
        ' break.
        sbTemp.Replace("@@CLONE", CloneCollection(oGenerationObject))
        sbTemp.Replace("@@NAME", oGenerationObject.GetContextName(AddinsDLL.ContextNameEnum.DataObjects))
        sbTemp.Replace("@@FINDS" & vbCrLf, CreateCollectionFinds(oGenerationObject, pDatabase))
        sbTemp.Replace("@@XMLROUTINES" & vbCrLf, CreateCollectionXML(oGenerationObject))

        ' Region markers are swapped last, after every routine is inserted, so markers carried in
        ' by inserted text are converted as well.
        sbTemp = New System.Text.StringBuilder(oGenerationObject.ReplaceRegionTag(sbTemp.ToString, "@@STARTREGION", "@@ENDREGION", moOptions.Regions.MethodRegionName))

        sbTemp = New System.Text.StringBuilder(oGenerationObject.ReplaceRegionTag(sbTemp.ToString, "@@PSTARTREGION", "@@PENDREGION", moOptions.Regions.PropertiesRegionName))

        sbTemp = New System.Text.StringBuilder(oGenerationObject.ReplaceRegionTag(sbTemp.ToString, "@@OVERRIDESSTARTREGION", "@@OVERRIDESENDREGION", moOptions.Regions.OverridesRegionName))
        sbTemp = New System.Text.StringBuilder(oGenerationObject.ReplaceRegionTag(sbTemp.ToString, "@@FSTARTREGION", "@@FENDREGION", moOptions.Regions.AssertsRegionName))

        Return sbTemp.ToString
    End Function

    Private Function CreateCollectionXML(ByVal pGenerationObject As AddinsDLL.GenerationObject) As String
        Dim strXML As String
        strXML = CreateCollectionToXML(pGenerationObject) & vbCrLf
        strXML = strXML & CreateCollectionFromXML(pGenerationObject)
        Return strXML
    End Function

    Private Function CreateCollectionToXML(ByVal pGenerationObject As AddinsDLL.GenerationObject) As String
        Dim strXML As String
        strXML = moTemplate.GetItem("CollectionToXML")
        'have to add header to get comment
        strXML = pGenerationObject.GetHeader("FunctionHeader", "@@FUNCTIONCOMMENT", "ToXML", strXML, "This method converts the collection to an XML representation")
        ' @@OBJECTNAME receives the generation name, not the data-object class name.
        strXML = strXML.Replace("@@OBJECTNAME", pGenerationObject.GenerationName)
        Return strXML
    End Function
    Private Function CreateCollectionFromXML(ByVal pGenerationObject As AddinsDLL.GenerationObject) As String
        Dim strXML As String
        strXML = moTemplate.GetItem("CollectionFromXML")
        strXML = pGenerationObject.GetHeader("FunctionHeader", "@@FUNCTIONCOMMENT", "ToXML", strXML, "This method converts an XML representation to a collection")
        strXML = strXML.Replace("@@OBJECTNAME", pGenerationObject.GenerationName)
        Return strXML
    End Function

    ''' <summary>
    ''' Emits one find method per field by appending a fresh copy of the "Find" template to the same
    ''' buffer and filling it in place. Earlier copies no longer contain the placeholders, so each
    ''' pass's Replace calls reach only the copy just appended.
    ''' </summary>
    Private Function CreateCollectionFinds(ByVal pGenerationObject As AddinsDLL.GenerationObject, ByVal pDatabase As ServersDLL.DataLayer.Database) As String
        Dim sbTemp As New System.Text.StringBuilder
        Dim oField As ServersDLL.DataLayer.Field
        Dim oType As ServersDLL.DataLayer.TypeObject
        Dim strType As String

        For Each oField In pGenerationObject.Fields
            sbTemp.Append(moTemplate.GetItem("Find"))

            If moOptions.CodeGenerationOptions.UseTypes Then
                sbTemp = New System.Text.StringBuilder(pGenerationObject.GetHeader("FunctionHeader", "@@FUNCTIONCOMMENT", "FindBy" & oField.Name, sbTemp.ToString, "This method finds a " & pGenerationObject.GenerationName & " object by " & oField.Name))
                sbTemp.Replace("@@FINDNAME", oField.Name)
                ' With custom types on, GUID fields are searched by String. Every other field
                ' takes the custom type that the database's type list holds for this field name
                ' and object name.
                If oField.Type <> "uniqueidentifier" Then
                    oType = pDatabase.Types.FindType(oField.Name, pGenerationObject.ObjectName)
                    strType = oType.Name
                Else
                    strType = "String"
                End If

                sbTemp.Replace("@@SEARCHNAME", oField.Name)
                sbTemp.Replace("@@FINDTYPE", strType)
            Else
                sbTemp = New System.Text.StringBuilder(pGenerationObject.GetHeader("FunctionHeader", "@@FUNCTIONCOMMENT", "FindBy" & oField.Name, sbTemp.ToString, "This method finds a " & pGenerationObject.GenerationName & " object by " & oField.Name))
                sbTemp.Replace("@@FINDNAME", oField.Name)
                sbTemp.Replace("@@SEARCHNAME", oField.Name)

                sbTemp.Replace("@@FINDTYPE", pGenerationObject.GetTypeString(oField.Type))
            End If

            ' Both branches end here. @@NAME gets the generation name and @@TYPE gets the
            ' data-object class name.
            sbTemp.Replace("@@NAME", pGenerationObject.GenerationName)
            sbTemp.Replace("@@TYPE", pGenerationObject.GetContextName(AddinsDLL.ContextNameEnum.DataObjects))
        Next
        Return sbTemp.ToString
    End Function

    ''' <summary>
    ''' Builds one property per field. For a link table, each field also gets a second property that
    ''' uses the "Original" template items and a name ending in "Original", so field Id yields
    ''' properties Id and IdOriginal.
    ''' </summary>
    Private Function CreateDataObjectProperties(ByVal pGenerationObject As AddinsDLL.GenerationObject, ByVal pDatabase As ServersDLL.DataLayer.Database) As String
        Dim sbTemp As New System.Text.StringBuilder
        Dim oField As ServersDLL.DataLayer.Field

        For Each oField In pGenerationObject.Fields
            sbTemp.Append(CreateDataObjectProperty(pGenerationObject, oField, pDatabase, ""))
            'if this is a table then we need to check the orginal fields
            If pGenerationObject.BaseObjectType = "Table" Then
                If pGenerationObject.IsLinkTable(CType(pGenerationObject.BaseObject, ServersDLL.DataLayer.Table)) Then
                    sbTemp.Append(CreateDataObjectProperty(pGenerationObject, oField, pDatabase, "Original"))
                End If
            End If

        Next
        Return sbTemp.ToString
    End Function

    ''' <summary>
    ''' pSpecialSuffix is either empty or "Original". It is prefixed to the template key and
    ''' appended to the member and property names. For example, if the options prefix is m and
    ''' GetVariablePrefix returns str, field Name with suffix Original reads template
    ''' "OriginalProperty" (or "OriginalTypeProperty") and uses member mstrNameOriginal.
    ''' </summary>
    Private Function CreateDataObjectProperty(ByVal pGenerationObject As AddinsDLL.GenerationObject, ByVal pField As ServersDLL.DataLayer.Field, ByVal pDatabase As ServersDLL.DataLayer.Database, ByVal pSpecialSuffix As String) As String
        Dim sbTemp As New System.Text.StringBuilder
        Dim strMemberVariable As String
        Dim strType As String
        Dim strMemberPrefix As String
        Dim oType As ServersDLL.DataLayer.TypeObject


        strMemberPrefix = moOptions.CodeGenerationOptions.MemberVariablePrefix & pGenerationObject.GetVariablePrefix(pField, moOptions.CodeGenerationOptions.UseTypes)
        strMemberVariable = strMemberPrefix & pField.Name & pSpecialSuffix


        If moOptions.CodeGenerationOptions.UseTypes Then
            sbTemp.Append(moTemplate.GetItem(pSpecialSuffix & "TypeProperty"))
        Else
            sbTemp.Append(moTemplate.GetItem(pSpecialSuffix & "Property"))
        End If
        sbTemp.Replace("@@NAME", pField.Name)

        'get the type, it will either be a system type or a custom type
        If moOptions.CodeGenerationOptions.UseTypes AndAlso pField.Type <> "uniqueidentifier" Then
            oType = pDatabase.Types.FindType(pField.Name, pGenerationObject.ObjectName)
            sbTemp.Replace("@@TYPE", oType.Name)
        Else
            strType = pGenerationObject.GetTypeString(pField.Type)
            sbTemp.Replace("@@TYPE", strType)
        End If

        sbTemp = sbTemp.Replace("@@MEMBERNAME", strMemberVariable)

        ' The header name includes the suffix, so the Original property gets its own comment,
        ' indented at level 2.
        sbTemp = New System.Text.StringBuilder(pGenerationObject.GetHeader("FunctionHeader", "@@FUNCTIONCOMMENT", pField.Name & pSpecialSuffix, sbTemp.ToString, "This method provides safe access to " & strMemberVariable, 2))
        Return sbTemp.ToString
    End Function

    Private Function CreateCollectionFindAsserts(ByVal pGenerationObject As AddinsDLL.GenerationObject) As String
        Dim oField As ServersDLL.DataLayer.Field
        Dim sbTemp As New System.Text.StringBuilder

        'family the asserts
        For Each oField In pGenerationObject.Fields
            sbTemp.Append(pGenerationObject.CreateAssert(oField, oField.Name))
        Next

        If pGenerationObject.TableHasGUIDs Then
            sbTemp.Append(pGenerationObject.CreateGUIDAsserts)
        End If
        Return sbTemp.ToString
    End Function

    ''' <summary>
    ''' Builds the member comparisons for the generated Equals: one "MemberChecks" copy per field,
    ''' each ending in a line break. Each copy has the field name and the full member variable name
    ''' filled in.
    ''' </summary>
    Private Function CreateCollectionOverridesMemberChecks(ByVal pDatabase As ServersDLL.DataLayer.Database, ByVal pGenerationObject As AddinsDLL.GenerationObject) As String
        Dim oField As ServersDLL.DataLayer.Field
        Dim sbTemp As New System.Text.StringBuilder
        Dim oType As ServersDLL.DataLayer.TypeObject
        Dim strMemberVariable As String
        For Each oField In pGenerationObject.Fields
            sbTemp.Append(moTemplate.GetItem("MemberChecks") & vbCrLf)
            sbTemp.Replace("@@OBJECTVARIABLE", oField.Name)

            oType = pDatabase.Types.FindType(oField.Name, pGenerationObject.ObjectName)
            strMemberVariable = moOptions.CodeGenerationOptions.MemberVariablePrefix & pGenerationObject.GetVariablePrefix(oField, moOptions.CodeGenerationOptions.UseTypes) & oField.Name

            sbTemp.Replace("@@MEMBERVARIABLE", strMemberVariable)
        Next
        Return sbTemp.ToString
    End Function

#End Region

#Region " Data Object Templates "

    ''' <summary>
    ''' Ensures LanguageFields exists before CreateDataObjectMemberVariable adds to it. Each member
    ''' line ends with vbCrLf, and for link tables an "Original" member follows each plain one.
    ''' </summary>
    Private Function CreateDataObjectMemberVariables(ByVal pGenerationObject As AddinsDLL.GenerationObject, ByVal pDatabase As ServersDLL.DataLayer.Database) As String
        Dim oField As ServersDLL.DataLayer.Field
        Dim sbTemp As New System.Text.StringBuilder

        If pGenerationObject.BaseObject.DataObject.LanguageFields Is Nothing Then pGenerationObject.BaseObject.DataObject.LanguageFields = New ServersDLL.DataLayer.LanguageFieldCollection

        For Each oField In pGenerationObject.Fields
            sbTemp.Append(CreateDataObjectMemberVariable(oField, pGenerationObject, pDatabase, "") & vbCrLf)
            'if this is a table then we need to check the orginal fields
            If pGenerationObject.BaseObjectType = "Table" Then
                If pGenerationObject.IsLinkTable(CType(pGenerationObject.BaseObject, ServersDLL.DataLayer.Table)) Then
                    sbTemp.Append(CreateDataObjectMemberVariable(oField, pGenerationObject, pDatabase, "Original") & vbCrLf)
                End If
            End If
        Next
        Return sbTemp.ToString
    End Function

    ''' <summary>
    ''' Returns one declaration built from the "Member Variable" template. As a side effect, it
    ''' records the member's name and type in the base object's LanguageFields.
    ''' </summary>
    Private Function CreateDataObjectMemberVariable(ByVal pField As ServersDLL.DataLayer.Field, ByVal pGenerationObject As AddinsDLL.GenerationObject, ByVal pDatabase As ServersDLL.DataLayer.Database, ByVal pSpecialSuffix As String) As String
        Dim sbTemp As New System.Text.StringBuilder
        Dim oField As ServersDLL.DataLayer.LanguageField
        Dim oType As ServersDLL.DataLayer.TypeObject
        Dim strFieldName As String
        Dim strMemberVariable As String = moTemplate.GetItem("Member Variable")

        'create the object for the support object
        strFieldName = moOptions.CodeGenerationOptions.MemberVariablePrefix & pGenerationObject.GetVariablePrefix(pField, moOptions.CodeGenerationOptions.UseTypes) & pField.Name & pSpecialSuffix
        strMemberVariable = strMemberVariable.Replace("@@NAME", strFieldName)

        ' Custom types apply only when the field is neither "uniqueidentifier" nor "guid"; such
        ' members are initialised to the language's Nothing keyword.
        If moOptions.CodeGenerationOptions.UseTypes AndAlso pField.Type <> "uniqueidentifier" AndAlso pField.Type <> "guid" Then
            oType = pDatabase.Types.FindType(pField.Name, pGenerationObject.ObjectName)
            strMemberVariable = strMemberVariable.Replace("@@TYPE", oType.Name)
            strMemberVariable = strMemberVariable.Replace("@@DEFAULT", " = " & pGenerationObject.GetLanguageItem("Nothing"))
        Else    'for all other objects create the normal field
            strMemberVariable = strMemberVariable.Replace("@@TYPE", GetVariableType(pField, pGenerationObject))
            ' Date members are initialised to the minimum DateTime by converting a literal. Other
            ' language-typed members take whatever default text GetNullValue returns.
            If Not pGenerationObject.FieldIsDate(pField.Type) Then
                strMemberVariable = strMemberVariable.Replace("@@DEFAULT", pGenerationObject.GetNullValue(pField))
            Else
                strMemberVariable = strMemberVariable.Replace("@@DEFAULT", " = Convert.ToDateTime(""01/01/0001 00:00:00"")")
            End If
        End If

        'add the data object to the base object
        oField = New ServersDLL.DataLayer.LanguageField
        oField.Name = strFieldName
        ' With custom types on, the recorded type is the field name rather than the resolved type
        ' name; otherwise it is the language type string.
        If moOptions.CodeGenerationOptions.UseTypes Then
            oField.Type = pField.Name
        Else
            oField.Type = pGenerationObject.GetTypeString(pField.Type)
        End If

        pGenerationObject.BaseObject.DataObject.LanguageFields.Add(oField)
        Return strMemberVariable
    End Function

    Private Function CreateDataObjectOverrides(ByVal pDatabase As ServersDLL.DataLayer.Database, ByVal pGenerationObject As AddinsDLL.GenerationObject) As String
        Dim oField As ServersDLL.DataLayer.Field
        Dim sbTemp As New System.Text.StringBuilder
        Dim sbTemp2 As New System.Text.StringBuilder

        sbTemp.Append(moTemplate.GetItem("Overrides"))
        sbTemp = New System.Text.StringBuilder(pGenerationObject.GetHeader("FunctionHeader", "@@FUNCTIONCOMMENT", "Equals", sbTemp.ToString, "This compares a supplied object to it's host object and returns TRUE if they're an exact match"))
        sbTemp.Replace("@@TYPENAME", pGenerationObject.GetContextName(AddinsDLL.ContextNameEnum.DataObjects))
        sbTemp.Replace("@@MEMBERCHECKS", CreateCollectionOverridesMemberChecks(pDatabase, pGenerationObject))

        sbTemp = New System.Text.StringBuilder(pGenerationObject.GetHeader("FunctionHeader", "@@HASHCOMMENT", "Equals", sbTemp.ToString, "This returns a hashcode for the object"))

        'Build up the sub
        For Each oField In pGenerationObject.Fields
            ' Binary-array fields are left out of the hash list. With custom types on, the typed
            ' assignment template is used; otherwise booleans get their own template.
            If Not pGenerationObject.IsBinaryArray(oField.Type) Then
                If moOptions.CodeGenerationOptions.UseTypes Then
                    sbTemp2.Append(moTemplate.GetItem("TypeGetHashCodeAssignment"))
                Else
                    If Not pGenerationObject.FieldIsBool(oField.Type) Then
                        sbTemp2.Append(moTemplate.GetItem("GetHashCodeAssignment"))
                    Else
                        sbTemp2.Append(moTemplate.GetItem("GetBoolHashCodeAssignment"))
                    End If
                End If
                sbTemp2.Replace("@@MEMBERVARIABLE", moOptions.CodeGenerationOptions.MemberVariablePrefix & pGenerationObject.GetVariablePrefix(oField, moOptions.CodeGenerationOptions.UseTypes) & oField.Name)

                'date is a special case we want to use a shared "empty date value"
                If Not pGenerationObject.FieldIsDate(oField.Type) Then
                    ' For dates, the field's default null text is wrapped in Convert.ToDateTime so
                    ' the generated code compares against a DateTime value.
                    sbTemp2.Replace("@@NULL", oField.DefaultNullValue)
                Else
                    sbTemp2.Replace("@@NULL", "Convert.ToDateTime(" & oField.DefaultNullValue & ")")
                End If
            End If
        Next
        'Replace last comma
        If sbTemp2.ToString.Trim <> "" Then sbTemp2.Remove(sbTemp2.Length - 2, 2)
        ' The line above drops the last two characters, which are the separator left by the final
        ' assignment. For a list ending "a, b, " this gives "a, b". When every field is binary the
        ' list is empty and nothing is removed.
        sbTemp.Replace("@@CSVLIST", sbTemp2.ToString)
        Return sbTemp.ToString
    End Function

    Private Function CreateBaseObjectConstructors(ByVal pDatabase As ServersDLL.DataLayer.Database, ByVal pGenerationObject As AddinsDLL.GenerationObject) As String
        Dim sbTemp As New System.Text.StringBuilder

        sbTemp.Append(moTemplate.GetItem("BlankConstructor"))
        sbTemp.Append(CreateDataObjectConstructors(pGenerationObject, pDatabase, False))

        'add the header
        sbTemp = New System.Text.StringBuilder(pGenerationObject.GetHeader("FunctionHeader", "@@FUNCTIONCOMMENT", "New", sbTemp.ToString, "This method initialises the class"))

        If pGenerationObject.BaseObjectType = "Function" Then
            If pGenerationObject.HasInputParameters Then
                sbTemp.Append(CreateDataObjectConstructors(pGenerationObject, pDatabase, True))
            End If
        End If
        sbTemp.Replace("@@CLASSNAME", pGenerationObject.GetContextName(AddinsDLL.ContextNameEnum.DataObjects))
        Return sbTemp.ToString
    End Function
    ''' <summary>
    ''' Builds one parameterised constructor. With pInputOnly False every field takes part; with
    ''' True only fields flagged IsInputOnly do. The same filter is applied in all three loops, so
    ''' parameters, asserts and assignments stay in step.
    ''' </summary>
    Private Function CreateDataObjectConstructors(ByVal pGenerationObject As AddinsDLL.GenerationObject, ByVal pDatabase As ServersDLL.DataLayer.Database, ByVal pInputOnly As Boolean) As String
        Dim oField As ServersDLL.DataLayer.Field
        Dim oType As ServersDLL.DataLayer.TypeObject
        Dim sbParams As New System.Text.StringBuilder
        Dim sbAsserts As New System.Text.StringBuilder
        Dim strMemberVariable As String
        Dim sbSetMVs As New System.Text.StringBuilder
        Dim strTemp As String = ""

        strTemp = strTemp & moTemplate.GetItem("Constructors")
        ' Here @@CLASSNAME becomes the data-object class name. Any @@CLASSNAME brought in later by
        ' template pieces is filled with the generation name at the end.
        strTemp = strTemp.Replace("@@CLASSNAME", pGenerationObject.GetContextName(AddinsDLL.ContextNameEnum.DataObjects))

        strTemp = pGenerationObject.GetHeader("FunctionHeader", "@@FUNCTIONCOMMENT", "New", strTemp, "This method initialises the class")

        'Build the parameter list
        For Each oField In pGenerationObject.Fields
            ' Each parameter is followed by ", ", and the last two characters are removed after
            ' the loop. At least one field must qualify; with none, Remove receives a negative
            ' start and throws ArgumentOutOfRangeException.
            If Not pInputOnly OrElse (pInputOnly And oField.IsInputOnly) Then
                sbParams.Append(moTemplate.GetItem("Parameter"))
                sbParams.Replace("@@NAME", oField.Name)
                oType = pDatabase.Types.FindType(oField.Name, pGenerationObject.ObjectName)
                ' The Nothing check lets a field without a custom type fall back to the language
                ' type even when custom types are on.
                If moOptions.CodeGenerationOptions.UseTypes AndAlso Not oType Is Nothing AndAlso oField.Type <> "uniqueidentifier" Then
                    sbParams.Replace("@@TYPE", oType.Name)
                Else
                    sbParams.Replace("@@TYPE", pGenerationObject.GetTypeString(oField.Type))
                End If
                'add the comma
                sbParams.Append(", ")
            End If
        Next
        'remove the last 
        sbParams = sbParams.Remove(sbParams.Length - 2, 2)

        'add asserts
        For Each oField In pGenerationObject.Fields
            If Not pInputOnly OrElse (pInputOnly And oField.IsInputOnly) Then
                sbAsserts.Append(GetIndent(3) & moTemplate.GetItem("AssertValue"))
                sbAsserts.Replace("@@NAME", oField.Name)
                sbAsserts.Append(vbCrLf)
            End If
        Next

        'add the set statements
        For Each oField In pGenerationObject.Fields
            If Not pInputOnly OrElse (pInputOnly And oField.IsInputOnly) Then

                If moOptions.CodeGenerationOptions.UseTypes AndAlso oField.Type <> "uniqueidentifier" Then
                    ' With custom types, non-GUID members are named with the object prefix instead
                    ' of the per-field variable prefix.
                    strMemberVariable = moOptions.CodeGenerationOptions.MemberVariablePrefix & moOptions.CodeGenerationOptions.ObjectPrefix & oField.Name
                Else
                    strMemberVariable = moOptions.CodeGenerationOptions.MemberVariablePrefix & pGenerationObject.GetVariablePrefix(oField, moOptions.CodeGenerationOptions.UseTypes) & oField.Name
                End If

                sbSetMVs.Append(GetIndent(3) & moTemplate.GetItem("SetValue"))
                sbSetMVs.Replace("@@NAME", oField.Name)
                sbSetMVs.Replace("@@MEMBERVARIABLE", strMemberVariable)
                sbSetMVs.Append(vbCrLf)
                If pGenerationObject.BaseObjectType = "Table" Then
                    If pGenerationObject.IsLinkTable(CType(pGenerationObject.BaseObject, ServersDLL.DataLayer.Table)) Then
                        ' For link tables, each field is also assigned to a member named the field
                        ' name plus "Original".
                        strMemberVariable = oField.Name & "Original"
                        sbSetMVs.Append(GetIndent(3) & moTemplate.GetItem("SetValue"))
                        sbSetMVs.Replace("@@NAME", oField.Name)
                        sbSetMVs.Replace("@@MEMBERVARIABLE", strMemberVariable)
                        sbSetMVs.Append(vbCrLf)
                    End If
                End If
            End If
        Next

        strTemp = strTemp.Replace("@@PARAMETERS", sbParams.ToString)

        ' Asserts are emitted only when custom types are off.
        If moOptions.CodeGenerationOptions.UseTypes Then
            strTemp = strTemp.Replace("@@ASSERTS", "")
        Else
            strTemp = strTemp.Replace("@@ASSERTS", sbAsserts.ToString)
        End If

        strTemp = strTemp.Replace("@@SETMEMBERVARIABLES", sbSetMVs.ToString)
        strTemp = strTemp.Replace("@@CLASSNAME", pGenerationObject.GenerationName)

        Return strTemp
    End Function

    ''' <summary>
    ''' Fills the class template in order: region markers, then the class header, then each member
    ''' section. Member variables are built before properties and overrides, and that call is also
    ''' what fills the base object's LanguageFields.
    ''' </summary>
    Private Function CreateDataObjectClass(ByVal oDatabase As ServersDLL.DataLayer.Database, ByVal oGenerationObject As AddinsDLL.GenerationObject) As String
        Dim sbTemp As New System.Text.StringBuilder

        sbTemp.Append(moTemplate.GetItem("Class"))

        sbTemp = New System.Text.StringBuilder(oGenerationObject.ReplaceRegionTag(sbTemp.ToString, "@@MVSTARTREGION", "@@MVENDREGION", moOptions.Regions.MemberVariableRegionName))

        sbTemp = New System.Text.StringBuilder(oGenerationObject.ReplaceRegionTag(sbTemp.ToString, "@@CTORSTARTREGION", "@@CTORENDREGION", moOptions.Regions.ConstructorRegionName))

        sbTemp = New System.Text.StringBuilder(oGenerationObject.ReplaceRegionTag(sbTemp.ToString, "@@PSTARTREGION", "@@PENDREGION", moOptions.Regions.PropertiesRegionName))

        sbTemp = New System.Text.StringBuilder(oGenerationObject.ReplaceRegionTag(sbTemp.ToString, "@@METSTARTREGION", "@@METENDREGION", moOptions.Regions.MethodRegionName))

        sbTemp = New System.Text.StringBuilder(oGenerationObject.ReplaceRegionTag(sbTemp.ToString, "@@OVSTARTREGION", "@@OVENDREGION", moOptions.Regions.OverridesRegionName))
        sbTemp = New System.Text.StringBuilder(oGenerationObject.ReplaceRegionTag(sbTemp.ToString, "@@ASSTARTREGION", "@@ASENDREGION", moOptions.Regions.AssertsRegionName))

        'add header
        sbTemp = New System.Text.StringBuilder(oGenerationObject.GetHeader("ClassHeader", "@@FUNCTIONCOMMENT", oGenerationObject.GetContextName(AddinsDLL.ContextNameEnum.DataObjects), sbTemp.ToString, "This class holds a row from " & oGenerationObject.GenerationName, 1))

        sbTemp.Replace("@@CLASSNAME", oGenerationObject.GetContextName(AddinsDLL.ContextNameEnum.DataObjects))
        sbTemp.Replace("@@MEMBERVARIABLES" & vbCrLf, CreateDataObjectMemberVariables(oGenerationObject, oDatabase))
        sbTemp.Replace("@@CONSTRUCTORS" & vbCrLf, CreateBaseObjectConstructors(oDatabase, oGenerationObject))

        sbTemp.Replace("@@SERVICES" & vbCrLf, CreateBaseObjectXML(oDatabase, oGenerationObject))
        sbTemp.Replace("@@CLONE" & vbCrLf, CreateBaseObjectClone(oGenerationObject))

        sbTemp.Replace("@@PROPERTIES" & vbCrLf, CreateDataObjectProperties(oGenerationObject, oDatabase))
        ' @@OVERRIDES is replaced without a trailing line break, unlike the other sections.
        sbTemp.Replace("@@OVERRIDES", CreateDataObjectOverrides(oDatabase, oGenerationObject))
        ' With custom types, only GUID asserts are added, and only when the object has GUID
        ' columns. Otherwise the per-field asserts are used.
        If moOptions.CodeGenerationOptions.UseTypes Then
            If oGenerationObject.TableHasGUIDs Then
                sbTemp.Replace("@@ASSERTS" & vbCrLf, oGenerationObject.CreateGUIDAsserts)
            Else
                sbTemp.Replace("@@ASSERTS" & vbCrLf, "")
            End If
        Else
            sbTemp.Replace("@@ASSERTS" & vbCrLf, CreateCollectionFindAsserts(oGenerationObject))
        End If

        Return sbTemp.ToString
    End Function

    ''' <summary>
    ''' Builds the collection's Clone method. The object type is the data-object class name, and the
    ''' collection type is that name plus "Collection".
    ''' </summary>
    Private Function CloneCollection(ByVal pGenerationObject As AddinsDLL.GenerationObject) As String
        Dim sbTemp As New System.Text.StringBuilder

        sbTemp.Append(moTemplate.GetItem("Collection Clone"))

        sbTemp = New System.Text.StringBuilder(pGenerationObject.GetHeader("FunctionHeader", "@@FUNCTIONCOMMENT", "Clone", sbTemp.ToString, "This method creates an exact copy of this collection and all of the objects below it."))

        sbTemp.Replace("@@OBJECTTYPE", pGenerationObject.GetContextName(AddinsDLL.ContextNameEnum.DataObjects))
        sbTemp.Replace("@@COLLECTIONTYPE", pGenerationObject.GetContextName(AddinsDLL.ContextNameEnum.DataObjects) & "Collection")


        Return sbTemp.ToString
    End Function

    ''' <summary>
    ''' Builds the object's Clone method with one statement per field. For link tables, a field's
    ''' "Original" statement comes just before its plain one. GUID fields, and all fields when
    ''' custom types are off, use the plain clone statement.
    ''' </summary>
    Private Function CreateBaseObjectClone(ByVal pGenerationObject As AddinsDLL.GenerationObject) As String
        Dim sbTemp As New System.Text.StringBuilder
        Dim oField As ServersDLL.DataLayer.Field
        Dim sbTemp2 As New System.Text.StringBuilder

        sbTemp.Append(moTemplate.GetItem("Object Clone"))

        sbTemp = New System.Text.StringBuilder(pGenerationObject.GetHeader("FunctionHeader", "@@FUNCTIONCOMMENT", "Clone", sbTemp.ToString, "This method creates an exact copy of this object."))
        sbTemp.Replace("@@OBJECTPREFIX", moOptions.CodeGenerationOptions.ObjectPrefix)
        sbTemp.Replace("@@OBJECTTYPE", pGenerationObject.GetContextName(AddinsDLL.ContextNameEnum.DataObjects))

        For Each oField In pGenerationObject.Fields
            If pGenerationObject.BaseObjectType = "Table" Then
                If pGenerationObject.IsLinkTable(CType(pGenerationObject.BaseObject, ServersDLL.DataLayer.Table)) Then
                    If moOptions.CodeGenerationOptions.UseTypes AndAlso oField.Type <> "uniqueidentifier" Then
                        sbTemp2.Append(moTemplate.GetItem("Type Clone Statement"))
                    Else
                        sbTemp2.Append(moTemplate.GetItem("Clone Statement"))
                    End If

                    sbTemp2.Replace("@@VARIABLENAME", moOptions.CodeGenerationOptions.MemberVariablePrefix & pGenerationObject.GetVariablePrefix(oField, moOptions.CodeGenerationOptions.UseTypes) & oField.Name & "Original")
                    sbTemp2.Replace("@@PROPERTYNAME", oField.Name & "Original")
                End If
            End If

            If moOptions.CodeGenerationOptions.UseTypes AndAlso oField.Type <> "uniqueidentifier" Then
                sbTemp2.Append(moTemplate.GetItem("Type Clone Statement"))
            Else
                sbTemp2.Append(moTemplate.GetItem("Clone Statement"))
            End If

            sbTemp2.Replace("@@VARIABLENAME", moOptions.CodeGenerationOptions.MemberVariablePrefix & pGenerationObject.GetVariablePrefix(oField, moOptions.CodeGenerationOptions.UseTypes) & oField.Name)
            sbTemp2.Replace("@@PROPERTYNAME", oField.Name)
        Next

        sbTemp.Replace("@@CLONESTATEMENTS", sbTemp2.ToString)

        Return sbTemp.ToString
    End Function

    ''' <summary>
    ''' Places the object's ToXML routine, a line break and its FromXML routine inside the "XML
    ''' Routines" template.
    ''' </summary>
    Private Function CreateBaseObjectXML(ByVal pDatabase As ServersDLL.DataLayer.Database, ByVal pGenerationObject As AddinsDLL.GenerationObject) As String
        Dim sbTemp As New System.Text.StringBuilder
        Dim sbTemp2 As New System.Text.StringBuilder

        sbTemp.Append(moTemplate.GetItem("XML Routines"))

        'little bit of a cheat but alot easier way to do things
        sbTemp2.Append(CreateBaseObjectToXML(pGenerationObject) & vbCrLf)
        sbTemp2.Append(CreateBaseObjectFromXML(pDatabase, pGenerationObject))

        sbTemp.Replace("@@XMLROUTINES", sbTemp2.ToString)
        Return sbTemp.ToString
    End Function

    ''' <summary>
    ''' Skips binary-array fields. Every other field adds an element named after the field that
    ''' reads its prefixed member variable, with StringPrefix taken from the options.
    ''' </summary>
    Private Function CreateBaseObjectToXML(ByVal pGenerationObject As AddinsDLL.GenerationObject) As String
        Dim sbTemp As New System.Text.StringBuilder
        Dim oField As ServersDLL.DataLayer.Field
        Dim sbTemp2 As New System.Text.StringBuilder

        sbTemp.Append(moTemplate.GetItem("ToXML"))
        sbTemp = New System.Text.StringBuilder(pGenerationObject.GetHeader("FunctionHeader", "@@FUNCTIONCOMMENT", "ToXML", sbTemp.ToString, "This method converts this object to it's XML representation"))

        sbTemp.Replace("@@OBJECTNAME", pGenerationObject.GenerationName)

        For Each oField In pGenerationObject.Fields
            If Not pGenerationObject.IsBinaryArray(oField.Type) Then
                If moOptions.CodeGenerationOptions.UseTypes AndAlso oField.Type <> "uniqueidentifier" Then
                    sbTemp2.Append(moTemplate.GetItem("TypeXMLElement"))
                Else
                    sbTemp2.Append(moTemplate.GetItem("XMLElement"))
                End If
                sbTemp2.Replace("@@STRINGPREFIX", moOptions.CodeGenerationOptions.StringPrefix)
                sbTemp2.Replace("@@FIELDNAME", oField.Name)
                sbTemp2.Replace("@@VARIABLENAME", moOptions.CodeGenerationOptions.MemberVariablePrefix & pGenerationObject.GetVariablePrefix(oField, moOptions.CodeGenerationOptions.UseTypes) & oField.Name)
            End If
        Next

        sbTemp.Replace("@@XMLELEMENTS", sbTemp2.ToString)
        Return sbTemp.ToString
    End Function

    ''' <summary>
    ''' Builds FromXML in two passes over the same fields: first a validation line for each
    ''' non-binary element, then the assignments.
    ''' </summary>
    Private Function CreateBaseObjectFromXML(ByVal pDatabase As ServersDLL.DataLayer.Database, ByVal pGenerationObject As AddinsDLL.GenerationObject) As String
        Dim sbTemp As New System.Text.StringBuilder
        Dim oField As ServersDLL.DataLayer.Field
        Dim sbTemp2 As New System.Text.StringBuilder
        Dim oType As ServersDLL.DataLayer.TypeObject
        Dim strTemp As String

        sbTemp.Append(moTemplate.GetItem("FromXML"))
        sbTemp = New System.Text.StringBuilder(pGenerationObject.GetHeader("FunctionHeader", "@@FUNCTIONCOMMENT", "FromXML", sbTemp.ToString, "This method converts an XML representation to an object"))

        sbTemp.Replace("@@NODENAME", pGenerationObject.GenerationName)

        For Each oField In pGenerationObject.Fields
            If Not pGenerationObject.IsBinaryArray(oField.Type) Then
                sbTemp2.Append(moTemplate.GetItem("Validate XMLElement"))
                sbTemp2.Replace("@@ELEMENTNAME", oField.Name)
            End If
        Next
        sbTemp.Replace("@@VALIDATELINES", sbTemp2.ToString)

        ' A fresh buffer keeps the validation text already placed at @@VALIDATELINES out of
        ' @@ASSIGNMENTS.
        sbTemp2 = New System.Text.StringBuilder
        For Each oField In pGenerationObject.Fields
            If Not pGenerationObject.IsBinaryArray(oField.Type) Then
                If moOptions.CodeGenerationOptions.UseTypes AndAlso oField.Type <> "uniqueidentifier" Then
                    sbTemp2.Append(moTemplate.GetItem("Type Assign XMLElement"))
                Else
                    sbTemp2.Append(moTemplate.GetItem("Assign XMLElement"))
                End If
                'get the type if needed
                oType = pDatabase.Types.FindType(oField.Name, pGenerationObject.ObjectName)
                If moOptions.CodeGenerationOptions.UseTypes AndAlso oField.Type <> "uniqueidentifier" Then
                    sbTemp2.Replace("@@TYPE", oType.Name)
                End If

                ' Without custom types, or for GUID fields, the node read goes through
                ' GetConverter to convert from String to the field's type. With custom types, the
                ' raw "XMLNodeElement" text is used.
                If moOptions.CodeGenerationOptions.UseTypes AndAlso oField.Type <> "uniqueidentifier" Then
                    strTemp = moTemplate.GetItem("XMLNodeElement")
                Else
                    strTemp = pGenerationObject.GetConverter(moTemplate.GetItem("XMLNodeElement"), "String", oField.Type)
                End If

                ' @@VARIABLENAME takes the bare field name here, whereas ToXML uses the prefixed
                ' member name.
                sbTemp2.Replace("@@VARIABLENAME", oField.Name)
                sbTemp2.Replace("@@XMLNODE", strTemp.Replace("@@ELEMENTNAME", oField.Name))
            End If
        Next

        sbTemp.Replace("@@ASSIGNMENTS", sbTemp2.ToString)
        Return sbTemp.ToString
    End Function

    ''' <summary>
    ''' Loads the single template file from the application's startup folder. Every builder reads
    ''' from moTemplate, so this must succeed before any of them runs.
    ''' </summary>
    Private Sub LoadTemplates(ByVal pGenerationObject As AddinsDLL.GenerationObject)
        moTemplate = pGenerationObject.GetTemplate(Application.StartupPath & "\DataObjectTemplate.xml")
    End Sub

    Private Function CreateBaseObject(ByVal pGenerationObject As AddinsDLL.GenerationObject, ByVal pDatabase As ServersDLL.DataLayer.Database) As String
        Dim sbTemp As New System.Text.StringBuilder

        'add the contents to the template
        sbTemp.Append(moTemplate.GetItem("BaseObject"))

        ' Namespaces are written only when they are enabled and the data-layer name is neither
        ' empty nor whitespace. In VB, comparing a String with Nothing treats Nothing as an empty
        ' string.
        If moOptions.Namespaces.UseNamesSpaces AndAlso Not moOptions.Namespaces.DataLayerNameSpace = Nothing AndAlso moOptions.Namespaces.DataLayerNameSpace.Trim <> "" Then
            sbTemp.Replace("@@NAMESPACE", pGenerationObject.StartNameSpace.Replace("@@NAMESPACE", moOptions.Namespaces.DataLayerNameSpace))
            sbTemp.Replace("@@ENDNAMESPACE", pGenerationObject.EndNameSpace)
        Else
            ' Removing the placeholders together with their line breaks leaves no blank lines
            ' behind.
            sbTemp.Replace("@@NAMESPACE" & vbCrLf, "")
            sbTemp.Replace("@@ENDNAMESPACE" & vbCrLf, "")
        End If

        sbTemp.Replace("@@IMPORTS", CreateImports(pDatabase, pGenerationObject))

        sbTemp = New System.Text.StringBuilder(HandleCOMInterops(sbTemp.ToString))

        'now we have the main template add in the different parts
        sbTemp.Replace("@@COLLECTION", CreateCollection(pGenerationObject, pDatabase))
        sbTemp.Replace("@@CLASS", CreateDataObjectClass(pDatabase, pGenerationObject))

        ' Set after the first object, so later objects get no ComInterop block.
        mblnCOMAdded = True


        Return sbTemp.ToString
    End Function

    ''' <summary>
    ''' When custom types are off, strImports is still Nothing. VB concatenation treats it as empty,
    ''' so the result is the "ExtraImports" item alone.
    ''' </summary>
    Private Function CreateImports(ByVal pDatabase As ServersDLL.DataLayer.Database, ByVal pGenerationObject As AddinsDLL.GenerationObject) As String
        'create the imports...
        Dim strImports As String

        If moOptions.CodeGenerationOptions.UseTypes Then
            strImports = pGenerationObject.GetImport(moOptions.ProjectName & "Types", moOptions.Namespaces.TypesNameSpace)
        End If

        'add the extra imports
        strImports = strImports & moTemplate.GetItem("ExtraImports")
        Return strImports
    End Function

    ''' <summary>
    ''' Returns pLevel tab characters. GetIndent(3) gives three tabs, and zero or a negative level
    ''' gives an empty string.
    ''' </summary>
    Private Function GetIndent(ByVal pLevel As Integer) As String
        Dim sbIndent As New System.Text.StringBuilder
        Dim iIndent As Integer

        For iIndent = 1 To pLevel
            sbIndent.Append(vbTab)
        Next

        Return sbIndent.ToString
    End Function

    ''' <summary>
    ''' Joins the member and object prefixes with the type name minus its last four characters, so a
    ''' 12-character name keeps its first 8. A name shorter than four characters gives Left a
    ''' negative length, which throws.
    ''' </summary>
    Private Function CreateMV(ByVal ptoType As ServersDLL.DataLayer.TypeObject) As String

        Return moOptions.CodeGenerationOptions.MemberVariablePrefix & moOptions.CodeGenerationOptions.ObjectPrefix & Microsoft.VisualBasic.Left(ptoType.Name, ptoType.Name.Length - 4)
    End Function

    ''' <summary>
    ''' Called once per object from CreateBaseObject. The first call inserts the ComInterop item and
    ''' the application version; later calls drop the placeholder together with its line break.
    ''' </summary>
    Private Function HandleCOMInterops(ByVal pstrCode As String) As String
        Dim sbTemp As New System.Text.StringBuilder(pstrCode)

        If Not mblnCOMAdded Then
            sbTemp.Replace("@@COMINTEROP", moTemplate.GetItem("ComInterop"))
            sbTemp.Replace("@@VERSION", moOptions.ApplicationVersion.ToString)
        Else
            sbTemp.Replace("@@COMINTEROP" & vbCrLf, "")
        End If

        Return sbTemp.ToString
    End Function

#End Region

End Class
