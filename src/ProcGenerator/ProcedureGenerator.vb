Option Explicit On 

Imports System.IO
Imports System.Text

Imports ServersDLL.DataLayer
Imports AddinsDLL

''' <summary>
''' Builds insert, select, update and delete SQL for every table, view and function on a server,
''' either as stored procedure scripts or as inline statements depending on UseProcedures. A
''' StoredProc is attached to the object for each statement generated. ReportProgress is raised
''' once per object and operation, so a database with 3 tables, 2 views and 1 function raises it
''' 4 × 6 = 24 times.
''' </summary>
Public Class ProcedureGenerator

       '############################################################
	' Private member variables and objects
       '############################################################
       Private mTableNamesHash As New Collections.Hashtable
       Private mDatabase As Database
       Private mSLQDatabaseToGenerate As Database = Nothing
       Private mOptions As GeneratorOptions.GeneratorOptions
       Private mTemplatePath As String = Application.StartupPath & "\StoredProcTemplate.xml"
       Private mHighLighter As ServersDLL.HighLighter
       Private mCurrentTemplate As Template
       Private mGenObject As GenerationObject
       '############################################################

       Private oKeyWords As New DataSet


       '############################################################
       ' Events and Event Handlers
       '############################################################
       ' ReportProgress - Event that signals that some progress has 
       ' been made.
       '############################################################
       Public Event ReportProgress()
       '############################################################

       '############################################################
       ' Constructors
       '############################################################
       ' New - Public Sub that populates options analyzes SDK and
       ' sets up output path for all objects to be created
       '############################################################
       Public Sub New(ByVal pHighLighter As ServersDLL.HighLighter, ByVal pOptions As GeneratorOptions.GeneratorOptions, ByVal oGenObject As AddinsDLL.GenerationObject)
           Me.mOptions = pOptions
           Me.mHighLighter = pHighLighter
           Me.mGenObject = oGenObject
           ' The keyword list is read once per instance, and CleanSQLName checks names against
           ' it.
           oKeyWords.ReadXml(Application.StartupPath & "\KeyWords.xml")

       End Sub
       '############################################################


       '############################################################
       ' Generate - Public sub that loops thru all TPSs passed in 
       ' and performs his generation on each object.
       '############################################################
       Public Sub Generate(ByRef oServer As Server, ByVal pProcedureType As ProcType)
           Dim sb As New System.Text.StringBuilder

           Dim oDB As Database

           ' Runs once over the whole server before any script is built, so every table, view and
           ' function has its GenerateName before generation starts.
           Me.CreateUniqueTableNames(oServer)

           For Each oDB In oServer.DatabaseCollection
               sb.Length = 0

               If mOptions.SQLGenerationOptions.UseProcedures Then
                   ' The template section is picked by database type, so it is rebuilt for every
                   ' database. Inline mode reads the section named with "-INLINE" from the same
                   ' file.
                   Me.mCurrentTemplate = New Template(oDB.Type, Application.StartupPath & "\StoredProcTemplate.xml", Me.mOptions)
               Else
                   Me.mCurrentTemplate = New Template(oDB.Type & "-INLINE", Application.StartupPath & "\StoredProcTemplate.xml", Me.mOptions)
               End If
               sb.Append(GenerateInsertSP(oDB) & vbCrLf)
               sb.Append(GenerateSelectSP(oDB) & vbCrLf)
               sb.Append(GenerateUpdateSP(oDB) & vbCrLf)
               sb.Append(GenerateDeleteSP(oDB) & vbCrLf)
               ' In inline mode nothing is stored on the database; the scripts exist only in each
               ' object's StoredProcs.
               If mOptions.SQLGenerationOptions.UseProcedures Then oDB.StoredProcedureScript = sb.ToString
           Next
       End Sub
       '############################################################

#Region "Clean Functions"
       ''' <summary>
       ''' Uses the same split and rejoin as CleanUpdateScript, but drops "AND" from the last real
       ''' line, which is the connector GetWhereSQL puts after every condition. What is left ends
       ''' with the two tabs that stood before AND plus two CR LF pairs, and
       ''' GetSelectWhereClauseSQL removes these.
       ''' </summary>
       Private Function CleanWhereScript(ByVal pDBScript As String) As String
           Dim strToArr As String
           Dim arrText As String() = pDBScript.Split(ControlChars.Cr)
           If arrText.Length > 1 Then
               arrText(arrText.Length - 2) = arrText(arrText.Length - 2).Replace("AND", "")

               pDBScript = ""
               For Each strToArr In arrText
                   pDBScript = pDBScript & strToArr.Replace(ControlChars.Lf, "") & vbCrLf
               Next
           End If
           Return pDBScript
       End Function

       ''' <summary>
       ''' Removes the trailing comma of a parameter or column list. The text is split on CR, so
       ''' the second to last piece is the last real line; the final piece is whatever follows the
       ''' closing CR LF. The comma that ends that line is dropped, so "decimal(10,2)," keeps its
       ''' inner one. Line feeds are removed from each piece and CR LF is added after every piece,
       ''' including the empty last one. The result therefore ends with two CR LF pairs, which
       ''' callers cut off. Text without a CR is returned unchanged.
       ''' </summary>
       Private Function CleanUpdateScript(ByVal pDBScript As String) As String
           Dim strToArr As String
           Dim arrText As String() = pDBScript.Split(ControlChars.Cr)
           If arrText.Length > 1 Then
               arrText(arrText.Length - 2) = arrText(arrText.Length - 2).TrimEnd(","c)

               pDBScript = ""
               For Each strToArr In arrText
                   pDBScript = pDBScript & strToArr.Replace(ControlChars.Lf, "") & vbCrLf
               Next
           End If
           Return pDBScript
       End Function
#End Region

#Region "Stored Procedure Creation SQL"
       '############################################################
       ' Build all the SQL for the object that is passed
       '############################################################
       Private Function GenerateInsertSP(ByRef DB As Database) As String
           Dim StoredProc As StoredProc
           Dim oInsertGenObject As AddinsDLL.GenerationObject
           Dim StoredFunction As StoredFunction
           Dim oTable As Table
           Dim oView As View

           Dim InsertSQL As String
           Dim StoredProcSQL As String

           For Each oTable In DB.Tables
               ' BaseObject is switched before every call, since the field, name and permission
               ' lookups below read the current object through it.
               oInsertGenObject = mGenObject
               oInsertGenObject.BaseObject = oTable

               If oInsertGenObject.InsertAllowed Then
                   ' In procedure mode the overload appends the script to StoredProcSQL. Because
                   ' StoredProcSQL is reset to "" after every object, the append acts as an
                   ' assignment. In inline mode it stays "", so the returned text holds only the
                   ' not-generated messages and the script lives only on the StoredProc.
                   StoredProc = Me.GenerateInsertSP(oInsertGenObject, StoredProcSQL)
                   StoredProc.Type = ProcType.eInsert
                   oTable.StoredProcs.Add(StoredProc)
               Else
                   StoredProcSQL = oInsertGenObject.GetProcNotGeneratedMessage(ContextNameEnum.Insert)
               End If

               InsertSQL = InsertSQL & StoredProcSQL
               StoredProcSQL = ""
               RaiseEvent ReportProgress()
           Next

           For Each oView In DB.Views
               oInsertGenObject = mGenObject
               oInsertGenObject.BaseObject = oView
               If oInsertGenObject.InsertAllowed Then
                   StoredProc = Me.GenerateInsertSP(oInsertGenObject, StoredProcSQL)
                   StoredProc.Type = ProcType.eInsert
                   oView.StoredProcs.Add(StoredProc)
               Else
                   StoredProcSQL = oInsertGenObject.GetProcNotGeneratedMessage(ContextNameEnum.Insert)
               End If

               InsertSQL = InsertSQL & StoredProcSQL
               StoredProcSQL = ""
               RaiseEvent ReportProgress()
           Next


           ' Functions never get insert code; only the not-generated message is added.
           For Each StoredFunction In DB.StoredFunctions
               oInsertGenObject = mGenObject
               oInsertGenObject.BaseObject = StoredFunction
               StoredProcSQL = oInsertGenObject.GetProcNotGeneratedMessage(ContextNameEnum.Insert)

               InsertSQL = InsertSQL & StoredProcSQL
               StoredProcSQL = ""
               RaiseEvent ReportProgress()
           Next


           Return InsertSQL

       End Function

       Private Function GenerateUpdateSP(ByRef DB As Database) As String
           Dim StoredProc As StoredProc
           Dim oUpdateGenObject As AddinsDLL.GenerationObject
           Dim StoredProcSQL As String
           Dim UpdateSQL As String
           Dim StoredFunction As StoredFunction
           Dim oTable As Table
           Dim View As View

           For Each oTable In DB.Tables
               oUpdateGenObject = mGenObject
               oUpdateGenObject.BaseObject = oTable

               If oUpdateGenObject.UpdateAllowed Then
                   ' In procedure mode this overload assigns to StoredProcSQL rather than
                   ' appending. Both give the same text, because StoredProcSQL is reset after
                   ' every object.
                   StoredProc = GenerateUpdateSP(oUpdateGenObject, StoredProcSQL)
                   StoredProc.Type = ProcType.eUpdate
                   oTable.StoredProcs.Add(StoredProc)
               Else
                   StoredProcSQL = oUpdateGenObject.GetProcNotGeneratedMessage(ContextNameEnum.Update)
               End If

               UpdateSQL = UpdateSQL & StoredProcSQL
               StoredProcSQL = ""
               RaiseEvent ReportProgress()
           Next

           For Each View In DB.Views
               oUpdateGenObject = mGenObject
               oUpdateGenObject.BaseObject = View

               If oUpdateGenObject.UpdateAllowed Then
                   StoredProc = GenerateUpdateSP(oUpdateGenObject, StoredProcSQL)
                   StoredProc.Type = ProcType.eUpdate
                   View.StoredProcs.Add(StoredProc)
               Else
                   StoredProcSQL = oUpdateGenObject.GetProcNotGeneratedMessage(ContextNameEnum.Update)
               End If

               UpdateSQL = UpdateSQL & StoredProcSQL
               StoredProcSQL = ""
               RaiseEvent ReportProgress()
           Next

           ' Functions never get update code; only the not-generated message is added.
           For Each StoredFunction In DB.StoredFunctions
               oUpdateGenObject = mGenObject
               oUpdateGenObject.BaseObject = StoredFunction

               StoredProcSQL = oUpdateGenObject.GetProcNotGeneratedMessage(ContextNameEnum.Update)

               UpdateSQL = UpdateSQL & StoredProcSQL
               StoredProcSQL = ""
               RaiseEvent ReportProgress()
           Next

           Return UpdateSQL
       End Function

       Private Function GenerateSelectSP(ByRef DB As Database) As String
           Dim StoredProc As StoredProc
           Dim oSelectGenObject As AddinsDLL.GenerationObject
           Dim StoredProcSQL As String
           Dim SelectSQL As String
           Dim StoredF As StoredFunction
           Dim Table As Table
           Dim View As View

           For Each Table In DB.Tables
               oSelectGenObject = mGenObject
               oSelectGenObject.BaseObject = Table

               If oSelectGenObject.SelectAllowed Then
                   StoredProc = GenerateSelectSP(oSelectGenObject, StoredProcSQL)
                   StoredProc.Type = ProcType.eSelect
                   Table.StoredProcs.Add(StoredProc)
               Else
                   StoredProcSQL = oSelectGenObject.GetProcNotGeneratedMessage(ContextNameEnum.Select)
               End If
               SelectSQL = SelectSQL & StoredProcSQL
               StoredProcSQL = ""
               RaiseEvent ReportProgress()
           Next

           For Each View In DB.Views
               oSelectGenObject = mGenObject
               oSelectGenObject.BaseObject = View
               If oSelectGenObject.SelectAllowed Then
                   StoredProc = GenerateSelectSP(oSelectGenObject, StoredProcSQL)
                   StoredProc.Type = ProcType.eSelect
                   View.StoredProcs.Add(StoredProc)
               Else
                   StoredProcSQL = oSelectGenObject.GetProcNotGeneratedMessage(ContextNameEnum.Select)
               End If
               SelectSQL = SelectSQL & StoredProcSQL
               StoredProcSQL = ""
               RaiseEvent ReportProgress()
           Next

           ' Functions can get a select, in which their input-only fields become the arguments of
           ' the function call.
           For Each StoredF In DB.StoredFunctions
               oSelectGenObject = mGenObject
               oSelectGenObject.BaseObject = StoredF
               If oSelectGenObject.SelectAllowed Then
                   StoredProc = GenerateSelectSP(oSelectGenObject, StoredProcSQL)
                   StoredProc.Type = ProcType.eSelect
                   StoredF.StoredProcs.Add(StoredProc)
               Else
                   StoredProcSQL = oSelectGenObject.GetProcNotGeneratedMessage(ContextNameEnum.Select)
               End If

               SelectSQL = SelectSQL & StoredProcSQL
               StoredProcSQL = ""
               RaiseEvent ReportProgress()
           Next

           Return SelectSQL
       End Function

       Private Function GenerateDeleteSP(ByRef DB As Database) As String
           Dim StoredProc As StoredProc
           Dim oDeleteGenObject As AddinsDLL.GenerationObject
           Dim StoredProcSQL As String
           Dim DeleteSQL As String
           Dim StoredFunction As StoredFunction
           Dim Table As Table
           Dim View As View

           For Each Table In DB.Tables
               oDeleteGenObject = mGenObject
               oDeleteGenObject.BaseObject = Table
               If oDeleteGenObject.DeleteAllowed Then
                   StoredProc = Me.GenerateDeleteSP(oDeleteGenObject, StoredProcSQL)
                   StoredProc.Type = ProcType.eDelete
                   Table.StoredProcs.Add(StoredProc)
               Else
                   StoredProcSQL = oDeleteGenObject.GetProcNotGeneratedMessage(ContextNameEnum.Delete)
               End If

               DeleteSQL = DeleteSQL & StoredProcSQL
               StoredProcSQL = ""
               RaiseEvent ReportProgress()
           Next

           For Each View In DB.Views
               oDeleteGenObject = mGenObject
               oDeleteGenObject.BaseObject = View
               If oDeleteGenObject.DeleteAllowed Then
                   StoredProc = Me.GenerateDeleteSP(oDeleteGenObject, StoredProcSQL)
                   StoredProc.Type = ProcType.eDelete
                   View.StoredProcs.Add(StoredProc)
               Else
                   StoredProcSQL = oDeleteGenObject.GetProcNotGeneratedMessage(ContextNameEnum.Delete)
               End If

               DeleteSQL = DeleteSQL & StoredProcSQL
               StoredProcSQL = ""
               RaiseEvent ReportProgress()
           Next

           ' Functions never get delete code; only the not-generated message is added.
           For Each StoredFunction In DB.StoredFunctions
               oDeleteGenObject = mGenObject
               oDeleteGenObject.BaseObject = StoredFunction

               StoredProcSQL = oDeleteGenObject.GetProcNotGeneratedMessage(ContextNameEnum.Delete)

               DeleteSQL = DeleteSQL & StoredProcSQL
               StoredProcSQL = ""
               RaiseEvent ReportProgress()
           Next

           Return DeleteSQL
       End Function
#End Region
#Region "Insert SP Creation SQL"
       ''' <summary>
       ''' insertFields and insertValues arrive unset from the caller, so at least one non-identity
       ''' field is required. With only identity fields both stay Nothing and reading Length
       ''' throws. Identity columns are left out because the server assigns their values.
       ''' </summary>
       Private Sub GetInsertSPParameters(ByVal oGenObject As AddinsDLL.GenerationObject, ByRef insertFields As String, ByRef insertValues As String)
           Dim qField As Field

           For Each qField In oGenObject.Fields
               If Not qField.IsIdentity Then
                   insertFields = insertFields & qField.SQLName & ", "
                   insertValues = insertValues & GetParameterSQLName(oGenObject, qField) & ", "
               End If

           Next

           ' Left removes the final ", ", so "a, b, " becomes "a, b".
           insertFields = Left(insertFields, (insertFields.Length - 2))
           insertValues = Left(insertValues, (insertValues.Length - 2))
       End Sub

       Private Function GetInsertInputParameters(ByVal oGenObject As GenerationObject) As ParametersCollection
           Dim qField As Field
           Dim cols As New ParametersCollection
           For Each qField In oGenObject.Fields

               If Not qField.IsIdentity Then
                   cols.Add(CreateParameterFromField(qField, oGenObject))
               End If

           Next
           Return cols
       End Function

       Private Function GenerateInsertSP(ByVal oGenObject As GenerationObject, ByRef SP As String) As StoredProc
           Dim procScript As String
           Dim oSP As StoredProc
           Dim insertFields As String
           Dim insertValues As String
           Dim ContextName As String


           ContextName = oGenObject.GetContextName(ContextNameEnum.Insert)
           oSP = New StoredProc(Me.mHighLighter, ContextName, "", New ParametersCollection)

           GetInsertSPParameters(oGenObject, insertFields, insertValues)

           If mOptions.SQLGenerationOptions.UseProcedures Then
               'Create SP method - will create a procedure and insert SQL that can be run from SQL Server.
               procScript = mCurrentTemplate.GetItem("Drop")
               procScript = procScript.Replace("@@PROCNAME", ContextName)
               procScript = procScript & mCurrentTemplate.GetItem("Insert")
               procScript = procScript.Replace("@@PROCEDURENAME", ContextName)
               procScript = procScript.Replace("@@PARAMETERS", InsertInputParameterSQL(oGenObject))
               procScript = procScript.Replace("@@TABLENAME", oGenObject.BaseObject.SQLName)
               procScript = procScript.Replace("@@FIELDS", insertFields)
               procScript = procScript.Replace("@@VALUEFIELDS", insertValues)

               ' The header is wrapped around the filled script, and @@DEFAULTCHECKS and
               ' @@RETURNVALUE are replaced after that.
               procScript = oGenObject.GetHeader("TSQLFunctionHeader", "@@FUNCTIONCOMMENT", oGenObject.GetContextName(ContextNameEnum.Insert), procScript, "This procedure inserts data in to " & oGenObject.BaseObject.Name, 1, "TSQL")


               procScript = procScript.Replace("@@DEFAULTCHECKS", CheckForDefaultSQL(oGenObject))
               procScript = ReturnIDOriginalSQL(oGenObject, procScript)

               SP = SP & procScript
           Else
               'Create Inline SQL - this method will create sql that you could run manually, or pass to sp_execute. 
               procScript = mCurrentTemplate.GetItem("Insert")
               procScript = procScript.Replace("@@TABLENAME", oGenObject.BaseObject.SQLName)
               procScript = procScript.Replace("@@WHERECLAUSE", "")
               ' The inline template takes the column list in @@PARAMETERS and the values in
               ' @@VALUES, unlike @@FIELDS and @@VALUEFIELDS in the procedure template.
               procScript = procScript.Replace("@@PARAMETERS", insertFields)
               procScript = procScript.Replace("@@VALUES", insertValues)

               ' Tabs and line breaks are removed to make a one-line statement. @@DEFAULTCHECKS
               ' and @@RETURNVALUE are filled in afterwards, so their text keeps its own line
               ' breaks.
               procScript = procScript.Replace(vbTab, "")
               procScript = procScript.Replace(vbCrLf, "")
               procScript = procScript.Replace("@@DEFAULTCHECKS", CheckForDefaultSQL(oGenObject))
               procScript = ReturnIDOriginalSQL(oGenObject, procScript)
           End If

           oSP.Parameters = Me.GetInsertInputParameters(oGenObject)

           oSP.Script = procScript
           Return oSP
       End Function
       Private Function ReturnIDOriginalSQL(ByVal oGenObject As AddinsDLL.GenerationObject, ByVal sp As String) As String
           Dim IDField As Field
           Dim bHasIDField As Boolean = False
           For Each IDField In oGenObject.Fields
               If IDField.IsIdentity Then
                   bHasIDField = True
                   Exit For
               End If
           Next
           If (bHasIDField) Then
               sp = sp.Replace("@@RETURNVALUE", "Scope_Identity()")
           Else
               sp = sp.Replace("@@RETURNVALUE", "@@ROWCOUNT")
           End If
           Return sp
       End Function
       ''' <summary>
       ''' Only fields for which FieldIsUpdateable is true are declared as insert procedure
       ''' parameters.
       ''' </summary>
       Private Function InsertInputParameterSQL(ByVal oGenObject As AddinsDLL.GenerationObject) As String
           Dim qField As Field
           Dim parms As String = ""

           'get all fields for the table/view.
           For Each qField In oGenObject.Fields
               'use the parameter function to get a list of all the parameters
               If oGenObject.FieldIsUpdateable(qField.Name) Then
                   parms = parms & InputParameterSQL(oGenObject, qField)
               End If
           Next

           parms = CleanUpdateScript(parms)
           ' CleanUpdateScript leaves two CR LF pairs at the end, and this strips them. For "\t@a
           ' int,\r\n\t@b int,\r\n" the cleaned text is "\t@a int,\r\n\t@b int\r\n\r\n", and the
           ' result is "\t@a int,\r\n\t@b int". At least one updateable field is needed. With
           ' none, the length passed to Left is -4 and Left throws.
           parms = Left(parms, parms.Length - Len(vbCrLf) * 2)
           Return parms

       End Function

       '############################################################
       ' Supporting Methods - these methods either create or read
       ' properties for a query expression.
       '############################################################
       Private Function InputParameterSQL(ByVal oGenObject As AddinsDLL.GenerationObject, ByVal qField As Field, Optional ByVal suffix As String = "") As String
           ' Declares one procedure parameter line for a field, ending in a comma and CR LF; the
           ' caller's CleanUpdateScript drops the last comma. A length is written only for sized
           ' types whose UserType equals Type, so an nvarchar of length 50 gives "nvarchar(50)",
           ' and decimal and numeric get their precision and scale, "decimal(10,2)", while a
           ' user-defined type is written by name alone. The suffix goes after the whole
           ' ValueField text.
           Dim sReturn As String = ""

           If FieldIsStringType(qField) AndAlso qField.UserType = qField.Type Then
               sReturn = sReturn & vbTab & GetParameterSQLName(oGenObject, qField) & suffix & " " & qField.UserType & "(" & qField.Length & ")"
           ElseIf (qField.Type = "decimal" OrElse qField.Type = "numeric") AndAlso qField.UserType = qField.Type Then
               sReturn = sReturn & vbTab & GetParameterSQLName(oGenObject, qField) & suffix & " " & qField.UserType & "(" & qField.Precision & "," & qField.Scale & ")"
           Else
               sReturn = sReturn & vbTab & GetParameterSQLName(oGenObject, qField) & suffix & " " & qField.UserType
           End If

           ' The parameter gets a null default when the column accepts nulls, or when it has a
           ' default and ApplyDefaultsToNullParameters is on. The procedure can then be called
           ' without it, and for non-nullable columns the DefaultCheck block substitutes the
           ' column default.
           If qField.IsNullable OrElse (qField.DefaultValue.Trim <> "" AndAlso mOptions.SQLGenerationOptions.ApplyDefaultsToNullParameters) Then
               sReturn = sReturn & " = null,"
           Else
               sReturn = sReturn & ","
           End If
           sReturn = sReturn & vbCrLf
           Return sReturn
       End Function

       ''' <summary>
       ''' Every SQL parameter reference comes from the ValueField template item, so the
       ''' declaration, SET and WHERE texts all use the same name. Any "Original" suffix is added
       ''' after it.
       ''' </summary>
       Private Function GetParameterSQLName(ByVal oGenObject As GenerationObject, ByVal qField As Field) As String
           Dim sReturn As String = ""

           sReturn = mCurrentTemplate.GetItem("ValueField")
           sReturn = sReturn.Replace("@@FIELDNAME", oGenObject.GetParameterName(qField, False))
           Return sReturn
       End Function

#End Region
#Region "UpdateSP Creation SQL"
       '############################################################
       ' Create Update StoredProc - this procedure creates the 
       '   SQL that would be used to update a table or view from a 
       '   stored procedure obviously. or from an inline command 
       '   such as sp_executesql
       '############################################################
       Private Function GenerateUpdateSP(ByVal oGenObject As GenerationObject, ByRef SP As String) As StoredProc
           Dim procScript As String = ""
           Dim ProcName As String
           Dim StoredP As StoredProc

           ProcName = oGenObject.GetContextName(ContextNameEnum.Update)

           StoredP = New StoredProc(Me.mHighLighter, ProcName, "", New ParametersCollection)

           If mOptions.SQLGenerationOptions.UseProcedures Then
               procScript = mCurrentTemplate.GetItem("Drop")
               procScript = procScript.Replace("@@PROCNAME", ProcName)
               procScript = procScript & mCurrentTemplate.GetItem("Update")
               procScript = procScript.Replace("@@PROCEDURENAME", ProcName)
               procScript = procScript.Replace("@@PARAMETERS", UpdateInputParameterSQL(oGenObject))
               procScript = procScript.Replace("@@TABLENAME", oGenObject.BaseObject.SQLName)
               procScript = procScript.Replace("@@UPDATEFIELDS", GetUpdateFieldSQL(oGenObject))
               procScript = procScript.Replace("@@WHERECLAUSE", GetUpdateWhereSQL(oGenObject))
               procScript = oGenObject.GetHeader("TSQLFunctionHeader", "@@FUNCTIONCOMMENT", oGenObject.GetContextName(ContextNameEnum.Update), procScript, "This procedure updates data in " & oGenObject.BaseObject.Name, 1, "TSQL")

               procScript = procScript.Replace("@@DEFAULTCHECKS", CheckForDefaultSQL(oGenObject))

               SP = procScript
           Else
               procScript = procScript & mCurrentTemplate.GetItem("Update")
               procScript = procScript.Replace("@@TABLENAME", oGenObject.BaseObject.SQLName)
               procScript = procScript.Replace("@@WHERECLAUSE", GetUpdateWhereSQL(oGenObject))
               procScript = procScript.Replace("@@SET", GetUpdateFieldSQL(oGenObject))

               ' As with insert, tabs and line breaks are removed before @@DEFAULTCHECKS is
               ' filled in.
               procScript = procScript.Replace(vbTab, "")
               procScript = procScript.Replace(vbCrLf, "")

               procScript = procScript.Replace("@@DEFAULTCHECKS", CheckForDefaultSQL(oGenObject))
           End If

           StoredP.Parameters = GetUpdateInputParameters(oGenObject)
           StoredP.Script = procScript
           Return StoredP
       End Function

       '############################################################
       ' Supporting Methods - these methods either create or read
       'properties for a query expression.
       '############################################################
       Private Function UpdateInputParameterSQL(ByVal oGenObject As AddinsDLL.GenerationObject) As String
           ' For a link table each field is declared twice, once as itself and once with the
           ' "Original" suffix; the latter feeds the where clause.
           Dim qField As Field
           Dim parms As String = ""

           'get all fields in the table or view.
           If oGenObject.BaseObjectType = "Table" AndAlso oGenObject.IsLinkTable(oGenObject.BaseObject) Then
               For Each qField In oGenObject.Fields
                   parms = parms & InputParameterSQL(oGenObject, qField)
                   parms = parms & InputParameterSQL(oGenObject, qField, "Original")
               Next
               parms = CleanUpdateScript(parms)
               parms = Left(parms, parms.Length - Len(vbCrLf) * 2)
               Return parms
           End If


           For Each qField In oGenObject.Fields
               parms = parms & InputParameterSQL(oGenObject, qField)
           Next

           parms = CleanUpdateScript(parms)
           parms = Left(parms, parms.Length - Len(vbCrLf) * 2)
           Return parms

       End Function

       '######################################################
       ' Field assignment
       '######################################################
       Private Function GetUpdateFieldSQL(ByVal oGenObject As GenerationObject) As String
           Dim qField As Field
           Dim fieldNames As String


           'get all fields in the table or view.
           If oGenObject.BaseObjectType = "Table" AndAlso oGenObject.IsLinkTable(oGenObject.BaseObject) Then
               For Each qField In oGenObject.Fields
                   If Not qField.IsIdentity Then
                       fieldNames = fieldNames & qField.SQLName & " = " & GetParameterSQLName(oGenObject, qField) & ", "
                   End If
               Next
               ' fieldNames stays Nothing when no field qualifies, and Replace then just removes
               ' the placeholder. Otherwise the final ", " is cut.
               If Not fieldNames Is Nothing AndAlso fieldNames.Trim <> "" Then
                   fieldNames = Left(fieldNames, fieldNames.Length - 2)
               End If
           Else
               'key fields are not assigned, they are only used in the where clause.
               For Each qField In oGenObject.Fields
                   ' Key columns only identify the row in the where clause, so they are not
                   ' assigned.
                   If Not qField.IsIdentity AndAlso Not qField.IsPrimaryKey Then
                       fieldNames = fieldNames & qField.SQLName & " = " & GetParameterSQLName(oGenObject, qField) & ", "
                   End If
               Next
               If Not fieldNames Is Nothing AndAlso fieldNames.Trim <> "" Then
                   fieldNames = Left(fieldNames, fieldNames.Length - 2)
               End If
           End If
           Return fieldNames

       End Function

       '######################################################
       ' Where Clause
       '######################################################
       Private Function GetUpdateWhereSQL(ByVal oGenObject As GenerationObject) As String
           Dim qField As Field
           Dim whereClause As String = ""
           Try
               'If the base object is a table and it is a link table, then return all comparisons on all parameters from the original
               If oGenObject.BaseObjectType = "Table" AndAlso oGenObject.IsLinkTable(oGenObject.BaseObject) Then
                   For Each qField In oGenObject.Fields
                       If qField.IsPrimaryKey Then
                           whereClause = whereClause & GetTabs(2) & "(" & vbCrLf
                           whereClause = whereClause & GetTabs(3) & qField.SQLName & " = " & GetParameterSQLName(oGenObject, qField) & "Original" & vbCrLf
                           whereClause = whereClause & GetTabs(2) & ")" & vbCrLf
                           whereClause = whereClause & GetTabs(2) & "AND" & vbCrLf
                       End If
                   Next

                   If whereClause.Trim > "" Then
                       ' Strips the trailing "\t\tAND\r\n", 7 characters, after the last key
                       ' condition. Without a primary key the clause stays empty and no brackets
                       ' are added.
                       whereClause = Left(whereClause, whereClause.Length - Len(GetTabs(2) & "AND" & vbCrLf))
                   End If
                   If whereClause.Trim > "" Then
                       whereClause = vbTab & "(" & vbCrLf & whereClause & vbTab & ")"
                   End If
                   Return whereClause
               Else

                   'loop thru all keys.
                   For Each qField In oGenObject.Fields
                       'if the field is a primary key use it in the where clause
                       If qField.IsPrimaryKey Then
                           whereClause = whereClause & GetTabs(2) & "(" & vbCrLf
                           whereClause = whereClause & GetTabs(3) & qField.SQLName & " = " & GetParameterSQLName(oGenObject, qField) & vbCrLf
                           whereClause = whereClause & GetTabs(2) & ")" & vbCrLf
                           whereClause = whereClause & GetTabs(2) & "AND" & vbCrLf
                       End If
                   Next
                   'Remove the trailing tabs with "AND".
                   If whereClause.Trim > "" Then
                       whereClause = Left(whereClause, whereClause.Length - Len(GetTabs(2) & "AND" & vbCrLf))
                   End If
                   If whereClause.Trim > "" Then
                       whereClause = vbTab & "(" & vbCrLf & whereClause & vbTab & ")"
                   End If
                   Return whereClause
               End If
           Catch ex As Exception
               MsgBox(ex.Message)
           End Try

       End Function


       '############################################################
       ' Set the Update parameters
       '############################################################
       Private Function GetUpdateInputParameters(ByVal oGenObject As GenerationObject) As ParametersCollection
           Dim qField As Field
           Dim cols As New ParametersCollection

           ' For a link table every non-identity field is added both as the new value and as the
           ' "Original" value. For other objects every field is added, keys included, since the
           ' keys feed the where clause.
           If oGenObject.BaseObjectType = "Table" AndAlso oGenObject.IsLinkTable(oGenObject.BaseObject) Then
               For Each qField In oGenObject.Fields
                   If Not qField.IsIdentity Then
                       cols.Add(CreateParameterFromField(qField, oGenObject))
                       cols.Add(CreateOrigParameterFromField(qField, oGenObject))
                   End If
               Next
           Else
               For Each qField In oGenObject.Fields
                   cols.Add(CreateParameterFromField(qField, oGenObject))
               Next
           End If
           Return cols
       End Function
#End Region
#Region "Delete SP Creation SQL"
       '############################################################
       ' Create Delete StoredProc - this procedure creates the 
       '   SQL that would be used to delete a record or records
       '   in a table or view obviously. or from an inline command 
       '   such as sp_executesql
       '############################################################
       Private Function GenerateDeleteSP(ByVal oGenObject As GenerationObject, ByRef SP As String) As StoredProc
           Dim procScript As String
           Dim qField As Field
           Dim oSP As StoredProc
           Dim deleteKeys As String
           Dim procName As String = ""
           procScript = ""

           ' The caller only calls this when DeleteAllowed is true. If it were false here,
           ' Nothing would be returned without a script.
           If oGenObject.DeleteAllowed Then

               For Each qField In oGenObject.Fields
                   If qField.IsPrimaryKey Then
                       ' deleteKeys starts as Nothing, so at least one primary key field is
                       ' required; with none, Trim on Nothing throws. Each line gets one tab more
                       ' than InputParameterSQL already adds.
                       deleteKeys = deleteKeys & vbTab & InputParameterSQL(oGenObject, qField, "")
                   End If
               Next
               If deleteKeys.Trim <> "" Then
                   deleteKeys = CleanUpdateScript(deleteKeys)
                   deleteKeys = Left(deleteKeys, deleteKeys.Length - Len(vbCrLf) * 2)
               End If

               procName = oGenObject.GetContextName(ContextNameEnum.Delete)
               oSP = New StoredProc(mHighLighter, procName, "", New ParametersCollection)

               If mOptions.SQLGenerationOptions.UseProcedures Then
                   'Running a Drop on the template.
                   procScript = mCurrentTemplate.GetItem("Drop")
                   'We are inserting a parameter on @@PROCNAME
                   procScript = procScript.Replace("@@PROCNAME", procName)

                   'This is the one we use to occupy the setup of the template.
                   procScript = procScript & mCurrentTemplate.GetItem("Delete")
                   'We use the parameter Procedure name to store the @@PROCEDURENAME item in the file.
                   procScript = procScript.Replace("@@PROCEDURENAME", procName)

                   'We use the parameter @@PARAMATERS for deleteKeys
                   procScript = procScript.Replace("@@PARAMETERS", deleteKeys)

                   'We use the parameter @@TABLENAME for oGenObject.BaseObject.SQLName
                   procScript = procScript.Replace("@@TABLENAME", oGenObject.BaseObject.SQLName)

                   'We use the parameter @@WHERECLAUSE to place schema in the file.
                   procScript = procScript.Replace("@@WHERECLAUSE", GetDeleteWhereSQL(oGenObject))
                   procScript = oGenObject.GetHeader("TSQLFunctionHeader", "@@FUNCTIONCOMMENT", oGenObject.GetContextName(ContextNameEnum.Delete), procScript, "This procedure deletes data from " & oGenObject.BaseObject.Name, 1, "TSQL")
                   SP = SP & procScript
               Else
                   'Create Inline SQL
                   procScript = procScript & mCurrentTemplate.GetItem("Delete")

                   ' The inline statement has no parameter declarations; its parameters exist
                   ' only on the StoredProc.
                   procScript = procScript.Replace("@@TABLENAME", oGenObject.BaseObject.SQLName)
                   procScript = procScript.Replace("@@WHERECLAUSE", GetDeleteWhereSQL(oGenObject))
                   procScript = procScript.Replace(vbTab, "")
                   procScript = procScript.Replace(vbCrLf, "")

               End If
               ' Parameter objects are created only for primary key fields, matching the declared
               ' deleteKeys.
               oSP.Script = procScript
               For Each qField In oGenObject.Fields
                   If qField.IsPrimaryKey Then
                       oSP.Parameters.Add(CreateParameterFromField(qField, oGenObject))
                   End If
               Next
           End If

           Return oSP
       End Function
       '############################################################
       ' Supporting Methods - these methods either create or read
       ' properties for a query expression.
       '############################################################
       Private Function GetDeleteWhereSQL(ByVal oGenObject As AddinsDLL.GenerationObject) As String
           Dim qField As Field
           Dim whereClause As String = ""
           Dim SQLCheck As String = ""

           'do sql queries.
           'Add in the checks for queries
           For Each qField In oGenObject.Fields
               If qField.IsPrimaryKey Then
                   whereClause = whereClause & GetWhereSQL(oGenObject, qField)
               End If
           Next
           'Remove the trailing tabs with "AND" and wrap the clause in brackets.
           If whereClause.Trim() > "" Then
               ' The removed length is that of the trailing "\t\tAND\r\n", 7 characters, leaving
               ' the last ")" and its line break. The CR LF added next therefore leaves a blank
               ' line before the closing bracket.
               whereClause = Left(whereClause, whereClause.Length - Len(GetTabs(2) & "AND" & vbCrLf))
               SQLCheck = vbTab & "(" & vbCrLf & whereClause & vbCrLf & vbTab & ")"
           End If
           Return SQLCheck

       End Function

       ''' <summary>
       ''' Builds a plain equality condition for a key column, followed by an AND line that the
       ''' caller removes after the last one.
       ''' </summary>
       Private Function GetWhereSQL(ByVal oGenObject As AddinsDLL.GenerationObject, ByVal qField As Field) As String

           Return GetTabs(2) & "(" & vbCrLf & GetTabs(3) & qField.SQLName & " = " & GetParameterSQLName(oGenObject, qField) & vbCrLf & GetTabs(2) & ")" & vbCrLf & GetTabs(2) & "AND" & vbCrLf
       End Function

#End Region
#Region "Select SP Creation SQL"

       Private Function GenerateSelectSP(ByVal oGenObject As GenerationObject, ByRef SP As String) As StoredProc
           Dim procScript As String = ""
           Dim qField As Field
           Dim oSP As StoredProc
           Dim procName As String

           procName = oGenObject.GetContextName(ContextNameEnum.Select)
           oSP = New StoredProc(mHighLighter, procName, "", New ParametersCollection)
           If mOptions.SQLGenerationOptions.UseProcedures Then
               'Running a Drop on the template.
               procScript = mCurrentTemplate.GetItem("Drop")
               'We are inserting a parameter on @@PROCNAME
               procScript = procScript.Replace("@@PROCNAME", procName)

               'This is the one we use to occupy the setup of the template.
               procScript = procScript & mCurrentTemplate.GetItem("Select")
               'We use the parameter Procedure name to store the @@PROCEDURENAME item in the file.
               procScript = procScript.Replace("@@PROCEDURENAME", procName)

               'We use the parameter @@SELECTPARAMETERS for the select fields, before @@PARAMETERS, which it contains
               procScript = procScript.Replace("@@SELECTPARAMETERS", SelectReturnParameterSQL(oGenObject))

               'We use the parameter @@PARAMATERS for the filter fields
               procScript = procScript.Replace("@@PARAMETERS", SelectInputParameterSQL(oGenObject))

               'We use the parameter @@TABLES for the table or function
               procScript = procScript.Replace("@@TABLES", GetSelectTablesSQL(oGenObject))

               'We use the parameter @@WHERECLAUSE to place schema in the file.
               procScript = procScript.Replace("@@WHERECLAUSE", GetSelectWhereClauseSQL(oGenObject))

               procScript = oGenObject.GetHeader("TSQLFunctionHeader", "@@FUNCTIONCOMMENT", oGenObject.GetContextName(ContextNameEnum.Select), procScript, "This procedure retrieves data from " & oGenObject.BaseObject.Name & " based upon the selection criteria supplied", 1, "TSQL")

               SP = SP & procScript
           Else
               'Create Inline SQL
               procScript = procScript & mCurrentTemplate.GetItem("Select")

               ' The inline select takes the FROM target in @@TABLENAME; the procedure template
               ' uses @@TABLES.
               procScript = procScript.Replace("@@TABLENAME", GetSelectTablesSQL(oGenObject))
               procScript = procScript.Replace("@@WHERECLAUSE", GetSelectWhereClauseSQL(oGenObject))
               procScript = procScript.Replace("@@SELECTPARAMETERS", SelectReturnParameterSQL(oGenObject))
               procScript = procScript.Replace(vbTab, "")
               procScript = procScript.Replace(vbCrLf, "")
           End If

           oSP.Script = procScript
           ' Uses the same three-way choice as SelectInputParameterSQL, and the two must stay in
           ' step so the parameter objects match the declared procedure parameters. A function
           ' takes its input-only fields; otherwise only keys are used when
           ' OnlyUseKeysAsSelectFilters is on; otherwise every field is used.
           For Each qField In oGenObject.Fields

               If oGenObject.BaseObjectType = "Function" AndAlso qField.IsInputOnly Then
                   oSP.Parameters.Add(CreateParameterFromField(qField, oGenObject))
               ElseIf mOptions.SQLGenerationOptions.OnlyUseKeysAsSelectFilters AndAlso (qField.IsKey Or qField.IsPrimaryKey) Then
                   oSP.Parameters.Add(CreateParameterFromField(qField, oGenObject))
               ElseIf (Not mOptions.SQLGenerationOptions.OnlyUseKeysAsSelectFilters) Then
                   oSP.Parameters.Add(CreateParameterFromField(qField, oGenObject))
               End If

           Next
           Return oSP
       End Function
       '############################################################
       ' Supporting Methods - these methods either create or read
       ' properties for a query expression.
       '############################################################
       Private Function SelectInputParameterSQL(ByVal oGenObject As AddinsDLL.GenerationObject) As String
           Dim sReturn As String = ""
           Dim oFld As Field

           'do sql queries.
           'Add in the checks for queries
           For Each oFld In oGenObject.Fields
               If oGenObject.BaseObjectType = "Function" AndAlso oFld.IsInputOnly Then
                   sReturn = sReturn & InputParameterSQL(oFld, oGenObject)
               ElseIf mOptions.SQLGenerationOptions.OnlyUseKeysAsSelectFilters AndAlso (oFld.IsKey Or oFld.IsPrimaryKey) Then
                   sReturn = sReturn & InputParameterSQL(oFld, oGenObject)
               ElseIf (Not mOptions.SQLGenerationOptions.OnlyUseKeysAsSelectFilters) Then
                   sReturn = sReturn & InputParameterSQL(oFld, oGenObject)
               End If
           Next


           sReturn = CleanUpdateScript(sReturn)
           ' Unlike the other lists this one may be empty, for example when there are no key
           ' fields and OnlyUseKeysAsSelectFilters is on, so the CR LF trim is guarded.
           If sReturn.Trim().Length > 0 Then
               sReturn = Left(sReturn, sReturn.Length - Len(vbCrLf) * 2)
           End If
           Return sReturn
       End Function

       ''' <summary>
       ''' This is the select filter overload, with the field first. Every filter parameter gets "=
       ''' null", so each filter is optional, matching the "OR ... is null" added in GetWhereSQL.
       ''' Swapping the argument order calls the other overload, which sets defaults from
       ''' nullability and takes a suffix.
       ''' </summary>
       Private Function InputParameterSQL(ByVal qField As Field, ByVal oGenObject As AddinsDLL.GenerationObject) As String
           Dim sReturn As String = ""

           If FieldIsStringType(qField) AndAlso qField.UserType = qField.Type Then
               sReturn = sReturn & vbTab & GetParameterSQLName(oGenObject, qField) & " " & qField.UserType & "(" & qField.Length & ")"
           ElseIf (qField.Type = "decimal" OrElse qField.Type = "numeric") AndAlso qField.UserType = qField.Type Then
               sReturn = sReturn & vbTab & GetParameterSQLName(oGenObject, qField) & " " & qField.UserType & "(" & qField.Precision & "," & qField.Scale & ")"
           Else
               sReturn = sReturn & vbTab & GetParameterSQLName(oGenObject, qField) & " " & qField.UserType
           End If
           sReturn = sReturn & " = null,"
           sReturn = sReturn & vbCrLf
           Return sReturn
       End Function
       '############################################################
       ' SelectReturnParameterSQL - creates the list of fields in the
       ' return data. 
       '############################################################
       Private Function SelectReturnParameterSQL(ByVal oGenObject As AddinsDLL.GenerationObject) As String
           Dim qField As Field
           Dim sReturn As String = ""

           sReturn = ""

           For Each qField In oGenObject.Fields
               If Not qField.IsInputOnly Then
                   sReturn = sReturn & GetTabs(2) & qField.SQLName & "," & vbCrLf
               End If
           Next

           sReturn = CleanUpdateScript(sReturn)
           ' Needs at least one field that is not input-only; otherwise Left receives -4 and
           ' throws.
           sReturn = Left(sReturn, sReturn.Length - Len(vbCrLf) * 2)

           Return sReturn
       End Function
       '############################################################
       ' SelectWhereClauseSQL - Creates the where clause for the 
       ' select query.
       '############################################################
       Private Function GetSelectWhereClauseSQL(ByVal oGenObject As AddinsDLL.GenerationObject) As String
           Dim qField As Field
           Dim sReturn As String = ""

           'do sql queries.
           'Add in the checks for queries

           For Each qField In oGenObject.Fields
               ' Input-only fields are function arguments rather than columns, so they never
               ' become filter conditions.
               If Not qField.IsInputOnly Then
                   If mOptions.SQLGenerationOptions.OnlyUseKeysAsSelectFilters AndAlso (qField.IsKey Or qField.IsPrimaryKey) Then
                       sReturn = sReturn & vbTab & vbTab & GetWhereSQL(qField, oGenObject)
                   ElseIf (Not mOptions.SQLGenerationOptions.OnlyUseKeysAsSelectFilters) Then
                       sReturn = sReturn & vbTab & vbTab & GetWhereSQL(qField, oGenObject)
                   End If
               End If
           Next
           sReturn = CleanWhereScript(sReturn)
           If sReturn.Trim() > "" Then
               ' After CleanWhereScript the text ends ")\r\n\t\t\r\n\r\n". Removing 6 characters
               ' drops the two tabs and two line breaks left where the final AND stood, keeping
               ' the last ")" and one line break. When no field qualifies the text is empty and
               ' no Where clause is emitted at all.
               sReturn = Left(sReturn, sReturn.Length - 6)
               sReturn = vbTab & "Where" & vbCrLf & vbTab & "(" & vbCrLf & sReturn & vbCrLf & vbTab & ")"
           End If
           'The grand return.
           Return sReturn
       End Function

       ''' <summary>
       ''' Builds one optional filter condition. When the parameter is null the condition is true,
       ''' so a caller may pass any subset of filters. Sized character types match as a substring
       ''' with '%' on both sides, while text, ntext and binary arrays use Like with the value as
       ''' given. Other types use equality. The field-first order selects this overload;
       ''' GetWhereSQL with the object first emits a plain equality.
       ''' </summary>
       Private Function GetWhereSQL(ByVal qField As Field, ByVal oGenObject As AddinsDLL.GenerationObject) As String
           Dim sReturn As String

           'Return empty for IMAGE data
           If qField.Type = "image" Then
               ' Image columns get no condition. The caller still adds its two tabs for them.
               Return ""
           End If
           'This is for text and simple strings.
           If FieldIsTextType(qField) OrElse oGenObject.IsBinaryArray(qField.Type) Then
               sReturn = "(" & vbCrLf & GetTabs(3) & qField.SQLName & " Like " & GetParameterSQLName(oGenObject, qField)
           ElseIf FieldIsStringType(qField) Then
               sReturn = "(" & vbCrLf & GetTabs(3) & qField.SQLName & " Like '%' + " & GetParameterSQLName(oGenObject, qField) & " + '%'"
           Else
               sReturn = "(" & vbCrLf & GetTabs(3) & qField.SQLName & " = " & GetParameterSQLName(oGenObject, qField)
           End If
           sReturn = sReturn & " OR " & GetParameterSQLName(oGenObject, qField) & " is null"

           sReturn = sReturn & vbCrLf & GetTabs(2) & ")" & vbCrLf & GetTabs(2) & "AND" & vbCrLf
           Return sReturn
       End Function

#End Region

       ''' <summary>
       ''' Builds the FROM target. Input-only fields become a comma-separated argument list, and a
       ''' function gets it in brackets after its SQL name, so a function with inputs a and b is
       ''' called with both parameter names. A function without inputs still gets "()". Other
       ''' objects get no brackets.
       ''' </summary>
       Private Function GetSelectTablesSQL(ByVal oGenObject As GenerationObject) As String
           Dim sReturn As String = ""
           Dim qField As Field
           For Each qField In oGenObject.Fields
               If qField.IsInputOnly Then
                   sReturn = sReturn & GetParameterSQLName(oGenObject, qField) & ", "
               End If
           Next

           If sReturn.EndsWith(", ") Then
               sReturn = sReturn.Substring(0, sReturn.Length - 2)
           End If
           If oGenObject.BaseObjectType = "Function" Then
               sReturn = "(" & sReturn & ")"
           End If

           Return oGenObject.BaseObject.SQLName & sReturn
       End Function

       ''' <summary>
       ''' The same parameter name is passed for both arguments. GetParameterName is called with
       ''' True here and with False for the SQL text in GetParameterSQLName.
       ''' </summary>
       Private Function CreateParameterFromField(ByVal qField As Field, ByVal oGenObject As GenerationObject) As Parameters
           Return New Parameters(oGenObject.GetParameterName(qField, True), qField.Type, qField.Length, oGenObject.FieldIsNullable(qField), oGenObject.GetParameterName(qField, True))
       End Function

       ''' <summary>
       ''' Same as CreateParameterFromField but with "Original" appended, matching the suffix used
       ''' in the link-table update SQL.
       ''' </summary>
       Private Function CreateOrigParameterFromField(ByVal qField As Field, ByVal oGenObject As GenerationObject) As Parameters
           Return New Parameters(oGenObject.GetParameterName(qField, True) & "Original", qField.Type, qField.Length, oGenObject.FieldIsNullable(qField), oGenObject.GetParameterName(qField, True) & "Original")
       End Function

       Private Function FieldIsSimpleString(ByVal oField As Field) As Boolean
           Select Case oField.Type
               'this is where we are selecting a variable that is also a string based on the type of the field. 
               Case "varchar", "nvarchar", "char", "nchar", "text", "ntext"
                   Return True
               Case Else
                   Return False
           End Select
       End Function

       '###############################################################
       ' Function that determines if the field is a text or image
       ' type.
       '###############################################################
       Private Function FieldIsTextType(ByVal oField As Field) As Boolean

           ' These types are matched with Like and no wildcards in select filters.
           Select Case oField.Type
               Case "text", "ntext", "image"
                   Return True
               Case Else
                   Return False
           End Select

       End Function

       '###############################################################
       ' Function that determines if the field is a string or binary
       ' type with a length.
       '###############################################################
       Private Function FieldIsStringType(ByVal oField As Field) As Boolean
           ' These types are the ones written with a length in parameter declarations.
           Select Case oField.Type
               Case "varchar", "nvarchar", "char", "nchar", "binary", "varbinary"
                   Return True
               Case Else
                   Return False
           End Select

       End Function

       ''' <summary>
       ''' Returns Nothing for zero or less, which concatenates as an empty string.
       ''' </summary>
       Private Function GetTabs(ByVal iValue As Integer) As String
           Dim i As Integer
           Dim TabString As String
           For i = 1 To iValue
               TabString = TabString & vbTab
           Next
           Return TabString
       End Function
       ''' <summary>
       ''' Builds one DefaultCheck block per non-nullable field that has a default, and only when
       ''' ApplyDefaultsToNullParameters is on. Replace runs over the whole accumulated text each
       ''' time, but it only touches the newest block, because earlier blocks have no placeholders
       ''' left. Text types get the default in single quotes, so abc becomes 'abc'; other types are
       ''' inserted as written, such as 0.
       ''' </summary>
       Private Function CheckForDefaultSQL(ByVal oGenObject As AddinsDLL.GenerationObject) As String
           Dim sqlCheckString As String = ""
           Dim qField As Field

           'add default checks that proc checks to see if certain parameters are non existent and sets them to the defaults
           'This basically forces defaults to be used.
           For Each qField In oGenObject.Fields
               If qField.DefaultValue <> "" AndAlso Not (qField.IsNullable) AndAlso mOptions.SQLGenerationOptions.ApplyDefaultsToNullParameters Then
                   sqlCheckString = sqlCheckString & mCurrentTemplate.GetItem("DefaultCheck")
                   sqlCheckString = sqlCheckString.Replace("@@FIELDNAME", qField.SQLName)
                   If oGenObject.FieldIsText(qField.Type) Then
                       sqlCheckString = sqlCheckString.Replace("@@DEFAULT", "'" & qField.DefaultValue & "'")
                   Else
                       sqlCheckString = sqlCheckString.Replace("@@DEFAULT", qField.DefaultValue)
                   End If
               End If
           Next
           Return sqlCheckString
       End Function


       ''' <summary>
       ''' Gives every table, view and function of the server a class name that is unique across
       ''' all its databases. In each database, tables are named before views and functions. On a
       ''' clash the object handled first keeps the plain name.
       ''' </summary>
       Private Sub CreateUniqueTableNames(ByRef oServer As Server)
           Dim bIsUnique As Boolean
           Dim oDatabase As Database
           Dim oTable As Table
           Dim oView As View
           Dim oSproc As StoredFunction
           Dim Suffix As String
           Dim BaseUniqueName As String
           Dim oGenObject As AddinsDLL.GenerationObject

           oGenObject = New AddinsDLL.GenerationObject(mOptions)

           ' Holds every name handed out so far. The Hashtable indexer returns Nothing for a
           ' missing key, which serves as the uniqueness test. Keys compare case-sensitively, so
           ' names that differ only in case are both kept.
           Dim htAllTableNames As New Collections.Hashtable
           ' Keyed by object ID. Add throws on a repeated key, so IDs must be distinct across the
           ' server.
           mTableNamesHash = New Collections.Hashtable
           For Each oDatabase In oServer.DatabaseCollection
               'Loops thru all the tables and creates a base name.
               For Each oTable In oDatabase.Tables
                   bIsUnique = False
                   Suffix = ""
                   oGenObject.BaseObject = oTable
                   ' The suffix is added before cleaning and counts up from empty. Val("") is 0,
                   ' so the attempts are Name, Name1, Name2 and so on. The check uses the cleaned
                   ' name, which is also the one stored.
                   While Not bIsUnique
                       'Based on the name of the table, new unique names are created for each ObjectContext during the generation process
                       'the contextual name serves as a base for all the extended information included on the stored procedure name which
                       'finally forms the unique name for the object. To do this unique, the name needs to be verified that is unique
                       'within all the other names generated previosly.
                       BaseUniqueName = CleanSQLName(oGenObject.GetContextName(ContextNameEnum.Class) & Suffix, "c")

                       'If the name has not been used previously, it is added to the list to check and 
                       'the GeneratedTable collection as the final name to be used and is marked as unique.
                       If htAllTableNames(BaseUniqueName) Is Nothing Then
                           'The name that has not been used previously is now used to mark as the name that belongs to the table name.
                           htAllTableNames.Add(BaseUniqueName, BaseUniqueName)
                           'This name will be used to be referenced on the generation process as the unique name for procedure names.
                           mTableNamesHash.Add(oTable.ID, BaseUniqueName)
                           'then we add it to the name of the Base Table.
                           oTable.GenerateName = BaseUniqueName
                           'Enter the condition of unique.
                           bIsUnique = True
                       Else
                           'Otherwise, we would increment the suffix by one and try again until it is unique.
                           Suffix = CStr(Val(Suffix) + 1)
                       End If
                   End While
               Next
               '################ TABLES##########################

               '################ VIEWS####################
               'now we loop thru all the views in the server and generate a unique name
               For Each oView In oDatabase.Views
                   'here we set the condition to false in the loop until it is true.
                   'we reset the suffix to "" which is empty so that a number could be inserted
                   'in case the name is not unique.
                   bIsUnique = False
                   Suffix = ""

                   'based on the name of the view, new unique names are created for each objectcontext during
                   'the generation process. a contextual name is used which serves as a base for all the extended
                   'information included in the stored procedure name which finally forms the unique name for the
                   'object. To do this unique, the name needs to be verified against all other names generated
                   'previously for uniqueness. 
                   oGenObject.BaseObject = oView
                   While Not bIsUnique

                       'here we take the generic base, generate a unique name, and clear the sqlname of any
                       'non alpha numeric items.
                       BaseUniqueName = CleanSQLName(oGenObject.GetContextName(ContextNameEnum.Class) & Suffix, "c")

                       'if the name has not previously been used then it is added to the list to check and
                       'the generated name collection as the final name to be used and is marked as
                       'unique.
                       If htAllTableNames(BaseUniqueName) Is Nothing Then

                           'the name that has not been used previously is now used to mark the name
                           'that will be referenced for the tables and views so that they can indicate
                           'a unique name. 
                           htAllTableNames.Add(BaseUniqueName, BaseUniqueName)
                           mTableNamesHash.Add(oView.ID, BaseUniqueName)

                           'sets the generated name for the views tables. 
                           'This is used on a lot of reports, code generation and screens etc.
                           oView.GenerateName = BaseUniqueName

                           'change condition.
                           bIsUnique = True
                       Else
                           'otherwise increment the suffix by 1 and try again until it is unique.
                           Suffix = CStr(Val(Suffix) + 1)
                       End If
                   End While
               Next
               '######################## VIEWS #############################

               '######################## STORED FUNCTIONS ####################
               'now we loop thru all the stored functions in the server and generate a unique name
               For Each oSproc In oDatabase.StoredFunctions
                   'here we set the condition to false in the loop until it is true.
                   'we reset the suffix to "" which is empty so that a number could be inserted
                   'in case the name is not unique.
                   bIsUnique = False
                   Suffix = ""
                   'based on the name of the function, new unique names are created for each objectcontext during
                   'the generation process. a contextual name is used which serves as a base for all the extended
                   'information included in the stored procedure name which finally forms the unique name for the
                   'object. To do this unique, the name needs to be verified against all other names generated
                   'previously for uniqueness. 
                   oGenObject.BaseObject = oSproc

                   While Not bIsUnique
                       'here we take the generic base, generate a unique name, and clear the sqlname of any
                       'non alpha numeric items.
                       BaseUniqueName = CleanSQLName(oGenObject.GetContextName(ContextNameEnum.Class) & Suffix, "c")

                       'if the name has not previously been used then it is added to the list to check and
                       'the generated name collection as the final name to be used and is marked as
                       'unique.
                       If htAllTableNames(BaseUniqueName) Is Nothing Then

                           'the name that has not been used previously is now used to mark the name
                           'that will be referenced for the tables and views so that they can indicate
                           'a unique name. 
                           htAllTableNames.Add(BaseUniqueName, BaseUniqueName)
                           mTableNamesHash.Add(oSproc.ID, BaseUniqueName)

                           'sets the generated name for the function. 
                           'This is used on a lot of reports, code generation and screens etc.
                           oSproc.GenerateName = BaseUniqueName

                           'change condition.
                           bIsUnique = True
                       Else
                           'otherwise increment the suffix by 1 and try again until it is unique.
                           Suffix = CStr(Val(Suffix) + 1)
                       End If
                   End While
               Next
               '####################### STORED FUNCTIONS ##################################
           Next
       End Sub

       ''' <summary>
       ''' Reduces a name to letters and digits. ASCII 48-57, 65-90 and 97-122 are kept and
       ''' anything else becomes "_", so "Order Details" gives "Order_Details". In the test,
       ''' AndAlso binds tighter than OrElse, so it reads as three ranges. The prefix is added when
       ''' the cleaned name is a reserved word or starts with a digit, so "1Sales" with "c" gives
       ''' "c1Sales". The trimmed name must not be empty, or Substring(0, 1) throws.
       ''' </summary>
       Private Function CleanSQLName(ByVal psName As String, ByVal psPrefix As String) As String
           Dim cCount As Integer
           Dim strBuilder As New System.Text.StringBuilder
           'trim the string value to remove any white space and any formatting character.
           psName = psName.Trim

           'iterates thru the string to create a clean sql name
           'the cleanup process removes all unwanted characters 
           For cCount = 0 To psName.Length - 1
               'the following line of code makes sure that numeric characters and normal characters are allowed.
               If (Asc(psName.Substring(cCount, 1)) > 47 AndAlso Asc(psName.Substring(cCount, 1)) < 58 OrElse _
                       Asc(psName.Substring(cCount, 1)) > 96 AndAlso Asc(psName.Substring(cCount, 1)) < 123 OrElse _
                       Asc(psName.Substring(cCount, 1)) > 64 AndAlso Asc(psName.Substring(cCount, 1)) < 91) Then
                   strBuilder.Append(psName.Substring(cCount, 1))
               Else
                   strBuilder.Append("_")
               End If
           Next

           ' The digit test reads the first character of the trimmed input. Cleaning leaves
           ' digits unchanged, so this is also the first character of the cleaned name.
           If IsReservedWord(strBuilder.ToString) OrElse (Asc(psName.Substring(0, 1)) > 47 AndAlso Asc(psName.Substring(0, 1)) < 58) Then
               Return psPrefix & strBuilder.ToString
           Else
               Return strBuilder.ToString
           End If

       End Function
       ''' <summary>
       ''' Matches case-insensitively against the "token" column of the first table in
       ''' KeyWords.xml. With no table or no rows, nothing counts as reserved.
       ''' </summary>
       Private Function IsReservedWord(ByVal poValue As String) As Boolean
           Dim oRow As DataRow
           If oKeyWords Is Nothing OrElse oKeyWords.Tables.Count = 0 OrElse oKeyWords.Tables(0).Rows.Count = 0 Then Return False
           For Each oRow In oKeyWords.Tables(0).Rows
               If UCase(oRow("token")) = UCase(poValue) Then
                   Return True
               End If
           Next
           Return False
       End Function

   End Class
