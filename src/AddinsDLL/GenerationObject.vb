' Wraps one database table, view or user-defined function for the code generator and answers the
' naming, typing and template questions that generation needs about it. A constructor or the
' BaseObject setter hands the object to SetTable, SetView or SetFunction. Those copy its database
' name, generation name and fields, and work out which insert, update, delete and select
' procedures are allowed. Later calls read that state together with the generator options. Output
' text comes from the language template loaded from Language.xml in the application folder, or
' from AssertTemplate.xml for asserts, with @@ tokens replaced in the returned fragments. The
' relationship helpers near the end look up foreign-key links in a Database object the caller
' passes in.
Imports System.Windows.Forms
Imports ServersDLL.DataLayer

Public Class GenerationObject
    ''' <summary>
    ''' Generator settings supplied to every constructor; language, prefixes, region, namespace and
    ''' comment-header choices are all read from here.
    ''' </summary>
    Private mGenerateOptions As GeneratorOptions.GeneratorOptions
    ''' <summary>
    ''' The table, view or function being generated; set by the object-taking constructors or the
    ''' BaseObject setter, and left Nothing by the options-only constructor until BaseObject is
    ''' assigned.
    ''' </summary>
    Private mBaseObject As BaseTable
    ''' <summary>
    ''' Working field list; starts empty and is replaced whenever a base object is set, by a clone
    ''' of the object's fields for tables and views or by fields built from parameters for
    ''' functions.
    ''' </summary>
    Private mFields As New FieldCollection
    Private mObjectName As String
    ''' <summary>
    ''' Prefix that GetObjectName strips from the database name; it holds the table, view or
    ''' function prefix from the SQL options, depending on which Set method ran last.
    ''' </summary>
    Private mBasePrefix As String
    ''' <summary>
    ''' The four permission flags start False and are recalculated only in SetTable, SetView and
    ''' SetFunction.
    ''' </summary>
    Private mInsertAllowed As Boolean = False
    Private mUpdateAllowed As Boolean = False
    Private mDeleteAllowed As Boolean = False
    Private mSelectAllowed As Boolean = False
    ''' <summary>
    ''' Name used to build class and procedure names through the private GetContextName; taken from
    ''' the object's GenerateName rather than its database name.
    ''' </summary>
    Private mGenerationName As String
    ''' <summary>
    ''' Language template loaded in every constructor; the GetItem lookups for type names, null
    ''' values, converters, regions and namespaces all go through it.
    ''' </summary>
    Private mTemplate As Template

    ''' <summary>
    ''' Fills the comment-header placeholder pReplaceTag in pScript when comment headers are
    ''' enabled, building the text with Comments and the configured user name. Otherwise it removes
    ''' the placeholder together with its trailing CRLF, so no empty line is left where the header
    ''' would have gone.
    ''' </summary>
    Public Function GetHeader(ByVal CommentType As String, ByVal pReplaceTag As String, ByVal pFunctionName As String, ByVal pScript As String, ByVal pDescription As String, Optional ByVal pIndentTabs As Integer = 2, Optional ByVal pLanguage As String = "") As String

        Dim oComments As New Comments(mGenerateOptions)
        If pLanguage = "" Then
            ' An empty language argument means the generator's own language is used for the
            ' header.
            pLanguage = mGenerateOptions.Language.ToString
        End If

        If mGenerateOptions.CodeGenerationOptions.UseCommentHeaders = True Then
            pScript = pScript.Replace(pReplaceTag, oComments.GetComment(CommentType, pFunctionName, mGenerateOptions.CodeGenerationOptions.GenerationUserName, pDescription, pIndentTabs, pLanguage))
        Else
            pScript = pScript.Replace(pReplaceTag & vbCrLf, "")
        End If

        Return pScript

    End Function
    ''' <summary>
    ''' Maps a context to a generated name built on the generation name. Example: with generation
    ''' name "Customer" and FormPrefix "frm", DataObjects gives "CustomerDo", WindowsDataViewObjects
    ''' gives "frmCustomerUi" and WindowsViewObjects gives "frmLocateCustomer". The four procedure
    ''' contexts go through GetProcName. DefaultName instead uses the database name with its prefix
    ''' removed. Any unlisted value throws ArgumentException.
    ''' </summary>
    Public Function GetContextName(ByVal pContext As ContextNameEnum) As String

        Select Case pContext
            Case ContextNameEnum.DataAccessObjects
                Return GetContextName() & "Da"
            Case ContextNameEnum.DataCollections
                Return GetContextName() & "Collection"
            Case ContextNameEnum.DataObjects
                Return GetContextName() & "Do"
            Case ContextNameEnum.FaciaObjects
                Return GetContextName() & "Fo"
            Case ContextNameEnum.InsertProcedure
                Return GetProcName(ProcType.Create)
            Case ContextNameEnum.SelectProcedure
                Return GetProcName(ProcType.Retrieve)
            Case ContextNameEnum.UpdateProcedure
                Return GetProcName(ProcType.Update)
            Case ContextNameEnum.DeleteProcedure
                Return GetProcName(ProcType.Delete)
            Case ContextNameEnum.WindowsDataViewObjects
                Return mGenerateOptions.InterfaceGenerationOptions.FormPrefix & GetContextName() & "Ui"
            Case ContextNameEnum.WindowsViewObjects
                Return mGenerateOptions.InterfaceGenerationOptions.FormPrefix & "Locate" & GetContextName()
            Case ContextNameEnum.DefaultName
                Return GetObjectName()
            Case Else
                Throw New ArgumentException("Context supplied is unknown")
        End Select

    End Function
    Public Function GetParameterName(ByVal ParameterField As Field, Optional ByVal IncludeAtSign As Boolean = False) As String

        If IncludeAtSign = True Then
            Return "@" & GetSQLTypePrefix(ParameterField.Type) & ParameterField.Name
        Else
            Return GetSQLTypePrefix(ParameterField.Type) & ParameterField.Name
        End If

    End Function
    ''' <summary>
    ''' Returns the configured variable prefix for a SQL type name, or an empty string when
    ''' parameter prefixes are turned off. Matching uses the exact lower-case SQL type names. A type
    ''' with no case returns Nothing, which concatenates as empty text.
    ''' </summary>
    Public Function GetSQLTypePrefix(ByVal BaseType As String) As String

        If mGenerateOptions.SQLGenerationOptions.UseVariablePrefixForParameters = True Then
            Select Case BaseType
                Case "bigint"
                    Return mGenerateOptions.SQLGenerationOptions.BigIntPrefix
                Case "binary"
                    Return mGenerateOptions.SQLGenerationOptions.BinaryPrefix
                Case "bit"
                    Return mGenerateOptions.SQLGenerationOptions.BitPrefix
                Case "char"
                    Return mGenerateOptions.SQLGenerationOptions.CharPrefix
                Case "datetime"
                    Return mGenerateOptions.SQLGenerationOptions.DateTimePrefix
                Case "decimal"
                    Return mGenerateOptions.SQLGenerationOptions.DecimalPrefix
                Case "float"
                    Return mGenerateOptions.SQLGenerationOptions.FloatPrefix
                Case "int"
                    Return mGenerateOptions.SQLGenerationOptions.IntPrefix
                Case "money"
                    Return mGenerateOptions.SQLGenerationOptions.MoneyPrefix
                Case "nchar"
                    Return mGenerateOptions.SQLGenerationOptions.NcharPrefix
                Case "ntext"
                    Return mGenerateOptions.SQLGenerationOptions.NTextPrefix
                Case "numeric"
                    Return mGenerateOptions.SQLGenerationOptions.NumericPrefix
                Case "nvarchar"
                    Return mGenerateOptions.SQLGenerationOptions.NVarcharPrefix
                Case "real"
                    Return mGenerateOptions.SQLGenerationOptions.RealPrefix
                Case "smalldatetime"
                    Return mGenerateOptions.SQLGenerationOptions.SmallDateTimePrefix
                Case "smallint"
                    Return mGenerateOptions.SQLGenerationOptions.SmallIntPrefix
                Case "smallmoney"
                    Return mGenerateOptions.SQLGenerationOptions.SmallMoneyPrefix
                Case "text"
                    Return mGenerateOptions.SQLGenerationOptions.TextPrefix
                Case "tinyint"
                    Return mGenerateOptions.SQLGenerationOptions.TinyIntPrefix
                Case "uniqueidentifier"
                    Return mGenerateOptions.SQLGenerationOptions.UniqueIdentifierPrefix
                Case "varbinary"
                    Return mGenerateOptions.SQLGenerationOptions.VarBinaryPrefix
                Case "varchar"
                    Return mGenerateOptions.SQLGenerationOptions.VarcharPrefix
            End Select
        Else
            Return ""
        End If

    End Function
    ''' <summary>
    ''' Checks the path before building a Template for the current language, so a missing or blank
    ''' path fails with ArgumentException before any Template is created.
    ''' </summary>
    Public Function GetTemplate(ByVal FilePath As String) As Template

        EnsureFileExists(FilePath)

        Return New Template(Me.GenerationLanguage, FilePath, mGenerateOptions)

    End Function
    ''' <summary>
    ''' Decides whether a named field may be written by an update. The name match ignores case,
    ''' identity columns are excluded, and every field of a function is excluded. A name matching no
    ''' field falls through and returns the Boolean default False. Calling this before a base object
    ''' is set throws.
    ''' </summary>
    Public Function FieldIsUpdateable(ByVal FieldName As String) As Boolean

        If mBaseObject Is Nothing Then
            ' Throw an error
            Throw New ArgumentException("Base object has not been set")
        End If

        ' Check the field exists
        For Each oField As Field In Me.Fields()
            If oField.Name.ToUpper = FieldName.ToUpper Then
                ' The function test is made per matching field, so a function answers False even
                ' for non-identity fields.
                If oField.IsIdentity = False AndAlso TypeOf mBaseObject Is StoredFunction = False Then
                    ' This field can be updated.
                    Return True
                Else
                    ' Identitys cannot be updated
                    Return False
                End If
            End If
        Next

    End Function
    ''' <summary>
    ''' For generation purposes, text types include uniqueidentifier, so GUIDs get the string
    ''' default in GetDefaultValue and can be chosen by FindDisplayField. Only SQL type names are
    ''' recognised, compared exactly.
    ''' </summary>
    Public Function FieldIsText(ByVal pFieldType As String) As Boolean

        ' Lets just do a quick lookup
        Select Case pFieldType
            Case "char", "varchar", "text", "nchar", "ntext", "nvarchar", "uniqueidentifier"
                Return True
            Case Else
                Return False
        End Select

    End Function
    ''' <summary>
    ''' Matches only the SQL spelling; TableHasGUIDs and CreateGUIDAsserts also accept lower-case
    ''' "guid".
    ''' </summary>
    Public Function FieldIsGUID(ByVal pFieldType As String) As Boolean

        Return (pFieldType = "uniqueidentifier")

    End Function
    ''' <summary>
    ''' Produces the initialiser text appended after a declaration. Example: a DefaultNullValue of
    ''' "-1" gives " = -1". A Nothing field, a blank value, or "null" or "nothing" in any case and
    ''' with surrounding spaces all give " = " followed by the language's Nothing item.
    ''' </summary>
    Public Function GetNullValue(ByVal pField As Field) As String

        If pField Is Nothing OrElse pField.DefaultNullValue.Trim = "" Then
            Return " = " & Me.GetLanguageItem("Nothing")
        End If

        ' The comparison trims and upper-cases, so " Null " and "NOTHING" are both treated as no
        ' value.
        If pField.DefaultNullValue.ToUpper.Trim = "NOTHING" OrElse pField.DefaultNullValue.ToUpper.Trim = "NULL" Then
            Return " = " & Me.GetLanguageItem("Nothing")
        End If

        Return " = " & pField.DefaultNullValue

    End Function
    Public Function GetNotNullValueForParam(ByVal pField As Field, ByVal pExtra As String) As String

        If pField Is Nothing Then
            If pExtra Is Nothing Then
                ' NotIsNothing
                Return mTemplate.GetItem("NotIsNothing")
            ElseIf pExtra = "EmptyString" Then
                ' EmptyStringNotNullValue
                Return mTemplate.GetItem("EmptyStringNotNullValue")
            ElseIf pExtra = "StringDate" Then
                Return mTemplate.GetItem("NotStringDateNullValue")
            End If
        End If

        Dim sNotEql As String = ""
        ' Numeric and money types share NotNumericNullValue; uniqueidentifier and Guid use the
        ' string item.
        Select Case pField.Type
            Case "varchar", "text", "ntext", "nvarchar", "String", "string", "char", "nchar"
                sNotEql = mTemplate.GetItem("NotStringNullValue")
            Case "int", "smallint", "tinyint", "Integer", "bigint", "Long", "long", "Int32", "Int64", "Int16", "int16", "int32", "int64", "Byte", "byte"
                sNotEql = mTemplate.GetItem("NotNumericNullValue")
            Case "datetime", "smalldatetime", "DateTime"
                sNotEql = mTemplate.GetItem("NotDateNullValue")
            Case "bit", "Boolean"
                sNotEql = mTemplate.GetItem("NotBoolNullValue")
            Case "money", "real", "float", "smallmoney", "decimal", "numeric", "Double", "Single"
                sNotEql = mTemplate.GetItem("NotNumericNullValue")
            Case "binary", "varbinary", "byte[]", "Byte()", "image"
                sNotEql = mTemplate.GetItem("NotBinaryNullValue")
            Case "uniqueidentifier", "Guid"
                sNotEql = mTemplate.GetItem("NotStringNullValue")
        End Select

        If pField.DefaultNullValue.ToUpper.Trim = "NOTHING" OrElse pField.DefaultNullValue.ToUpper.Trim = "NULL" Then
            ' The value is Null from the database, meaning it has no concept of a nullvalue, so leave this blank
            Return sNotEql.Replace("@@DEFAULT", "")
        Else
            ' Example: an int field with DefaultNullValue "0" gets NotNumericNullValue with
            ' @@DEFAULT replaced by "0".
            Return sNotEql.Replace("@@DEFAULT", pField.DefaultNullValue)
        End If

    End Function
    ''' <summary>
    ''' Companion to GetNotNullValueForParam that gives the template's null-value item for a type
    ''' name. The pseudo-type "IsNothing" selects NotIsNothing. Types with no case return Nothing.
    ''' </summary>
    Public Function GetNullValueForParam(ByVal pType As String) As String

        Select Case pType
            Case "varchar", "text", "ntext", "nvarchar", "String", "string", "char", "nchar"
                Return mTemplate.GetItem("StringNullValue")
            Case "int", "smallint", "tinyint", "Integer", "bigint", "Long", "long", "Int16", "Int32", "Int64", "int16", "int32", "int64", "Byte", "byte"
                Return mTemplate.GetItem("NumericNullValue")
            Case "datetime", "smalldatetime", "DateTime"
                Return mTemplate.GetItem("DateNullValue")
            Case "bit", "Boolean"
                Return mTemplate.GetItem("BoolNullValue")
            Case "money", "real", "float", "smallmoney", "decimal", "numeric", "Double", "Single"
                Return mTemplate.GetItem("NumericNullValue")
            Case "binary", "varbinary", "Byte()", "image", "byte[]"
                Return mTemplate.GetItem("BinaryNullValue")
            Case "uniqueidentifier", "Guid"
                Return mTemplate.GetItem("StringNullValue")
            Case "IsNothing"
                Return mTemplate.GetItem("NotIsNothing")
            Case Else
                ' This object does not have a default value, such as a StoredFunction
        End Select

    End Function
    ''' <summary>
    ''' Example: a table whose only columns are OrderID and ProductID, both in the primary key,
    ''' returns True; adding one non-key column makes it False. The check runs over this object's
    ''' Fields and keeps scanning after the first non-key field. An empty field list returns True.
    ''' </summary>
    Public Function IsLinkTable(ByVal pTable As Table) As Boolean

        Dim bRetVal As Boolean = True
        Dim oField As Field

        ' A link table is any table with all the fields in the primary key
        For Each oField In Me.Fields
            If oField.IsPrimaryKey = False Then
                bRetVal = False
            End If
        Next

        Return bRetVal

    End Function
    ''' <summary>
    ''' Builds SQL text explaining why a procedure was skipped: a "--" comment line, a Print
    ''' statement with the same message, then a blank line. Within each context the checks run in
    ''' order and the first one that holds supplies the reason. Example: for a table with update
    ''' generation enabled globally and on the table but no primary key, the update message ends
    ''' "because it does not have a primary key".
    ''' </summary>
    Public Function GetProcNotGeneratedMessage(ByVal Context As ContextNameEnum) As String

        Dim sVal As String

        Select Case Context
            Case ContextNameEnum.DeleteProcedure
                sVal = "A delete procedure was not generated for " & mObjectName & " because "
                ' Functions get the read-only reason regardless of option settings.
                If TypeOf mBaseObject Is StoredFunction = False Then
                    If mGenerateOptions.SQLGenerationOptions.GenerateDeleteProcedures = False Then
                        ' We chose not to generate delete procedures
                        sVal = sVal & "you chose not to generate delete procedures for this database"
                    ElseIf mBaseObject.GenerateDeleteProcedure = False Then
                        ' We chose not to generate a delete procedure for this object
                        sVal = sVal & "you chose not to generate delete procedures for it"
                    ElseIf HasPrimaryKey(mBaseObject) = False Then
                        ' We cannot generate a delete proc when there isnt any way to find the row
                        sVal = sVal & "it does not have a primary key"
                    End If
                Else
                    sVal = sVal & "user defined functions are read-only"
                End If
            Case ContextNameEnum.InsertProcedure
                sVal = "An insert procedure was not generated for " & mObjectName & " because "
                If TypeOf mBaseObject Is StoredFunction = False Then
                    If mGenerateOptions.SQLGenerationOptions.GenerateInsertProcedures = False Then
                        ' We chose not to generate insert procedures
                        sVal = sVal & "you chose not to generate insert procedures for this database"
                    ElseIf mBaseObject.GenerateInsertProcedure = False Then
                        ' We chose not to generate an insert procedure for this object
                        sVal = sVal & "you chose not to generate insert procedures for it"
                    End If
                Else
                    sVal = sVal & "user defined functions are read-only"
                End If
            ' Select has no function check because SetFunction can allow selects on functions.
            Case ContextNameEnum.SelectProcedure
                sVal = "A select procedure was not generated for " & mObjectName & " because "
                If mGenerateOptions.SQLGenerationOptions.GenerateSelectProcedures = False Then
                    ' We chose not to generate select procedures
                    sVal = sVal & "you chose not to generate select procedures for this database"
                ElseIf mBaseObject.GenerateSelectProcedure = False Then
                    ' We chose not to generate an select procedure for this object
                    sVal = sVal & "you chose not to generate select procedures for it"
                End If
            Case ContextNameEnum.UpdateProcedure
                sVal = "An update procedure was not generated for " & mObjectName & " because "
                If TypeOf mBaseObject Is StoredFunction = False Then
                    If mGenerateOptions.SQLGenerationOptions.GenerateUpdateProcedures = False Then
                        ' We chose not to generate update procedures
                        sVal = sVal & "you chose not to generate update procedures for this database"
                    ElseIf mBaseObject.GenerateUpdateProcedure = False Then
                        ' We chose not to generate a update procedure for this object
                        sVal = sVal & "you chose not to generate update procedures for it"
                    ElseIf HasPrimaryKey(mBaseObject) = False Then
                        ' We cannot generate an update proc when there isnt any way to find the row
                        sVal = sVal & "it does not have a primary key"
                    ElseIf Me.IsLinkTable(mBaseObject) = True Then
                        ' We cannot generate an update procedure for a link table.
                        sVal = sVal & "it is a link table"
                    End If
                Else
                    sVal = sVal & "user defined functions are read-only"
                End If
        End Select

        ' Example result: "--A select procedure was not generated for X because ..." followed by
        ' CRLF, "Print('A select procedure ...')" and two CRLFs.
        Return "--" & sVal & vbCrLf & "Print('" & sVal & "')" & vbCrLf & vbCrLf

    End Function
    ''' <summary>
    ''' Maps a type name in SQL or .NET spelling to the code-variable prefix from
    ''' CodeGenerationOptions. "int" is caught by the earlier Integer case, which gives the same
    ''' Int32 prefix as the later case. Guid maps to the object prefix, and unlisted types return
    ''' Nothing.
    ''' </summary>
    Public Function GetVariablePrefix(ByVal oType As TypeObject) As String

        Select Case oType.Type
            Case "String", "string"
                Return mGenerateOptions.CodeGenerationOptions.StringPrefix
            Case "Integer", "int"
                Return mGenerateOptions.CodeGenerationOptions.Int32Prefix
            Case "Int16", "smallint"
                Return mGenerateOptions.CodeGenerationOptions.Int16Prefix
            Case "Int32", "int"
                Return mGenerateOptions.CodeGenerationOptions.Int32Prefix
            Case "Int64", "bigint", "Long", "long"
                Return mGenerateOptions.CodeGenerationOptions.Int64Prefix
            Case "Boolean", "bool"
                Return mGenerateOptions.CodeGenerationOptions.BooleanPrefix
            Case "DateTime", "Date", "datetime"
                Return mGenerateOptions.CodeGenerationOptions.DatePrefix
            Case "Single", "float"
                Return mGenerateOptions.CodeGenerationOptions.SinglePrefix
            Case "Double", "double"
                Return mGenerateOptions.CodeGenerationOptions.DoublePrefix
            Case "Byte", "Byte()", "byte"
                Return mGenerateOptions.CodeGenerationOptions.BytePrefix
            Case "Guid"
                Return mGenerateOptions.CodeGenerationOptions.ObjectPrefix
        End Select

    End Function
    ''' <summary>
    ''' Chooses the prefix for a field's variable. With UseTypes set, every field except
    ''' uniqueidentifier or guid gets ObjectPrefix and the type table is skipped. Otherwise, and for
    ''' GUID fields, the SQL type picks the prefix. uniqueidentifier maps to the string prefix,
    ''' tinyint and the binary types share the byte prefix, and "guid" has no case below, so it
    ''' returns Nothing.
    ''' </summary>
    Public Function GetVariablePrefix(ByVal oField As Field, ByVal UseTypes As Boolean) As String

        If UseTypes = True Then
            If oField.Type <> "uniqueidentifier" AndAlso oField.Type <> "guid" Then
                Return mGenerateOptions.CodeGenerationOptions.ObjectPrefix
            End If
        End If

        Select Case oField.Type
            Case "char", "nchar"
                Return mGenerateOptions.CodeGenerationOptions.StringPrefix
            Case "varchar", "nvarchar", "text", "ntext"
                Return mGenerateOptions.CodeGenerationOptions.StringPrefix
            Case "tinyint"
                Return mGenerateOptions.CodeGenerationOptions.BytePrefix
            Case "smallint"
                Return mGenerateOptions.CodeGenerationOptions.Int16Prefix
            Case "int"
                Return mGenerateOptions.CodeGenerationOptions.Int32Prefix
            Case "bigint"
                Return mGenerateOptions.CodeGenerationOptions.Int64Prefix
            Case "decimal", "float", "money", "real", "numeric"
                Return mGenerateOptions.CodeGenerationOptions.DoublePrefix
            Case "smallmoney"
                Return mGenerateOptions.CodeGenerationOptions.SinglePrefix
            Case "bit"
                Return mGenerateOptions.CodeGenerationOptions.BooleanPrefix
            Case "datetime", "smalldatetime"
                Return mGenerateOptions.CodeGenerationOptions.DatePrefix
            Case "uniqueidentifier"
                Return mGenerateOptions.CodeGenerationOptions.StringPrefix
            Case "binary", "varbinary"
                Return mGenerateOptions.CodeGenerationOptions.BytePrefix
        End Select

    End Function
    ''' <summary>
    ''' Same SQL-to-.NET mapping as GetVBType, but resolved through the language template, so the
    ''' text is the target language's spelling of the type. Decimal-family and money types become
    ''' Double, smallmoney becomes Single, and uniqueidentifier becomes String. Unmatched types
    ''' return Nothing.
    ''' </summary>
    Public Function GetTypeString(ByVal pType As String) As String

        Select Case pType
            Case "varchar", "nvarchar", "text", "ntext", "char", "nchar"
                Return mTemplate.GetItem("String")
            Case "tinyint"
                Return mTemplate.GetItem("Byte")
            Case "smallint"
                Return mTemplate.GetItem("Int16")
            Case "int"
                Return mTemplate.GetItem("Int32")
            Case "bigint"
                Return mTemplate.GetItem("Int64")
            Case "decimal", "float", "money", "real", "numeric"
                Return mTemplate.GetItem("Double")
            Case "smallmoney"
                Return mTemplate.GetItem("Single")
            Case "bit"
                Return mTemplate.GetItem("Boolean")
            Case "datetime", "smalldatetime"
                Return mTemplate.GetItem("DateTime")
            Case "uniqueidentifier"
                Return mTemplate.GetItem("String")
            Case "binary", "varbinary", "image"
                Return mTemplate.GetItem("Byte()")
        End Select

    End Function
    ''' <summary>
    ''' Numeric types in SQL or .NET spelling. The result selects the numeric branch in
    ''' CreateAssert, GetMinLenCheck, GetMaxLenCheck and GetDefaultValue. bit and the date types are
    ''' not counted.
    ''' </summary>
    Public Function IsValue(ByVal sType As String) As Boolean

        Select Case sType
            Case "Integer", "Double", "Single", "Long", "int", "smallint", "tinyint", "Long", "money", "real", "float", "smallmoney", "decimal", "numeric", "bigint"
                Return True
        End Select

        Return False

    End Function
    Public Function GetNameFromParameter(ByVal pParameter As Parameters) As String

        ' Remove the @idv or @vvv prefix
        Dim sPrefix As String = "@" & Me.GetSQLTypePrefix(pParameter.Type)
        Return pParameter.Name.Substring(sPrefix.Length)

    End Function
    ''' <summary>
    ''' Reorders parameters so non-nullable ones come first and each group keeps its original order.
    ''' Example: A (not null), B (nullable), C (not null) comes back as A, C, B. A new collection is
    ''' returned, and pParameters keeps its order.
    ''' </summary>
    Public Function SortParameters(ByVal pParameters As ParametersCollection) As ParametersCollection

        Dim oParam As Parameters
        Dim oNonNullableCollection As New ParametersCollection
        Dim oNullableCollection As New ParametersCollection

        ' Add the items to the new collection sorting them by whether they will be able to accept a
        ' default value
        For Each oParam In pParameters
            If oParam.IsNullable = False Then
                oNonNullableCollection.Add(oParam.Clone)
            Else
                oNullableCollection.Add(oParam.Clone)
            End If
        Next

        ' Nullable entries are appended only after all non-nullable ones are in place.
        For Each oParam In oNullableCollection
            oNonNullableCollection.Add(oParam.Clone)
        Next

        ' Return the new collection
        Return oNonNullableCollection

    End Function
    ''' <summary>
    ''' True when any field is flagged input-only. SetFunction flags a function's parameters that
    ''' way, so a function with parameters answers True. With no such field the loop ends and the
    ''' Boolean default False is returned.
    ''' </summary>
    Public Function HasInputParameters() As Boolean

        For Each oField As Field In Me.Fields
            If oField.IsInputOnly = True Then
                Return True
            End If
        Next

    End Function
    Public Function ReplaceRegionTag(ByVal Script As String, ByVal StartTag As String, ByVal EndTag As String, ByVal Value As String) As String

        If StartTag Is Nothing OrElse StartTag.Trim = "" Then Return Script
        If EndTag Is Nothing OrElse EndTag.Trim = "" Then Return Script

        ' Value.Trim > "" is a string comparison that holds for any non-empty trimmed text.
        If mGenerateOptions.Regions.UseRegions = True AndAlso Value IsNot Nothing AndAlso Value.Trim > "" Then
            Script = Script.Replace(StartTag, mTemplate.GetItem("Start Region").Replace("@@REGIONNAME", Value))
            Script = Script.Replace(EndTag, mTemplate.GetItem("End Region"))
        Else
            Script = Script.Replace(StartTag & vbCrLf, "")
            Script = Script.Replace(EndTag & vbCrLf, "")
        End If

        Return Script

    End Function
    Public Function GetConverter(ByVal Value As String, ByVal FromType As String, ByVal ToType As String) As String
        Dim sRetVal As String

        ' Both comparisons ignore case, so "string" and "String" count as the same type.
        If FromType.ToUpper = ToType.ToUpper OrElse FromType.ToUpper = UCase(GetVBType(ToType)) Then
            Return Value
        End If

        Select Case ToType
            Case "varchar", "text", "ntext", "nvarchar", "String", "string", "char", "nchar"
                sRetVal = mTemplate.GetItem("ConvertToString")
            Case "int", "Int32", "int32"
                sRetVal = mTemplate.GetItem("ConvertToInt32")
            Case "smallint", "Int16", "int16"
                sRetVal = mTemplate.GetItem("ConvertToInt16")
            Case "bigint", "Int64", "int64"
                sRetVal = mTemplate.GetItem("ConvertToInt64")
            ' "Long" has its own ConvertToLong item, separate from the Int64 spellings above.
            Case "Long", "long"
                sRetVal = mTemplate.GetItem("ConvertToLong")
            Case "datetime", "smalldatetime", "DateTime"
                sRetVal = mTemplate.GetItem("ConvertToDate")
            Case "bit", "Boolean", "bool"
                sRetVal = mTemplate.GetItem("ConvertToBoolean")
            Case "money", "real", "float", "decimal", "numeric", "Double", "double"
                sRetVal = mTemplate.GetItem("ConvertToDouble")
            Case "Single", "smallmoney", "single"
                sRetVal = mTemplate.GetItem("ConvertToSingle")
            Case "binary", "varbinary", "Byte()", "byte[]", "image"
                sRetVal = mTemplate.GetItem("ConvertToByteArray")
            Case "tinyint", "Byte", "byte"
                sRetVal = mTemplate.GetItem("ConvertToByte")
            Case "uniqueidentifier", "Guid"
                sRetVal = mTemplate.GetItem("ConvertToString")
        End Select

        sRetVal = sRetVal.Replace("@@VALUE", Value)

        Return sRetVal
    End Function
    Public Function GetImport(ByVal ProjectName As String, ByVal NamespaceName As String) As String

        Dim sRetVal As String = ""
        Dim sImports As String = ""
        sRetVal = mTemplate.GetItem("ProjectImport")
        sRetVal = sRetVal.Replace("@@PROJECT", ProjectName)
        ' We can keep the imports generic as UseNameSpaces determines whether the template will support
        ' using Namespaces anyway
        If mGenerateOptions.Namespaces.UseNamesSpaces = False OrElse NamespaceName Is Nothing OrElse NamespaceName.Trim = "" Then
            'A namespace is required for the imports statement
            sRetVal = sRetVal.Replace(".", "")
            ' With namespaces off or no namespace given, the previous line strips every "." from
            ' the filled text and this removes the namespace token, so no separator is left before
            ' an empty namespace.
            sRetVal = sRetVal.Replace("@@NAMESPACE", "")
        Else
            sRetVal = sRetVal.Replace("@@NAMESPACE", NamespaceName)
        End If

        ' If the filled project import is blank, the Imports wrapper is skipped and sImports stays
        ' empty.
        If sRetVal.Trim <> "" Then
            sImports = mTemplate.GetItem("Imports")
            sImports = sImports.Replace("@@IMPORT", sRetVal) & vbCrLf
        End If

        Return sImports


    End Function
    ''' <summary>
    ''' Applies the same ordering as SortParameters to mFields: non-nullable fields first, then
    ''' nullable ones, each group in its original order. mFields itself is not reordered.
    ''' </summary>
    Public Function SortFields() As FieldCollection

        Dim oField As Field
        Dim oNonNullableCollection As New FieldCollection
        Dim oNullableCollection As New FieldCollection

        ' Add the items to the new collection sorting them by whether they will be able to accept a
        ' default value
        For Each oField In mFields
            If oField.IsNullable = False Then
                oNonNullableCollection.Add(oField.Clone)
            Else
                oNullableCollection.Add(oField.Clone)
            End If
        Next

        For Each oField In oNullableCollection
            oNonNullableCollection.Add(oField.Clone)
        Next

        ' Return the new collection
        Return oNonNullableCollection

    End Function
    Public Function GetNew(ByVal Type As String) As String

        Dim sRetVal As String = mTemplate.GetItem("New")

        sRetVal = sRetVal.Replace("@@TYPE", Type)

        Return sRetVal

    End Function
    ''' <summary>
    ''' Direct lookup into the language template; GetNullValue uses it for the Nothing item.
    ''' </summary>
    Public Function GetLanguageItem(ByVal Item As String) As String
        Return mTemplate.GetItem(Item)
    End Function
    ''' <summary>
    ''' Binary types in SQL or .NET spelling; anything else falls through to the Boolean default
    ''' False.
    ''' </summary>
    Public Function IsBinaryArray(ByVal sType As String) As Boolean
        Select Case sType
            Case "binary", "varbinary", "image", "Byte()", "byte[]"
                Return True
        End Select
    End Function
    Public Function GetVBType(ByVal pType As String) As String
        Select Case pType
            Case "varchar", "nvarchar", "text", "ntext", "char", "nchar"
                Return "String"
            Case "tinyint"
                Return "Byte"
            Case "smallint"
                Return "Int16"
            Case "int"
                Return "Int32"
            Case "bigint"
                Return "Int64"
            Case "decimal", "float", "money", "real", "numeric"
                Return "Double"
            Case "smallmoney"
                Return "Single"
            Case "bit"
                Return "Boolean"
            Case "datetime", "smalldatetime"
                Return "DateTime"
            Case "uniqueidentifier"
                Return "GUID"
            Case "binary", "varbinary", "image"
                Return "Byte()"
        End Select
    End Function
    ''' <summary>
    ''' Builds the source text of a System.Data.SqlDbType member for a parameter. Example:
    ''' "nvarchar" gives "System.Data.SqlDbType.NVarChar". "numeric" gives
    ''' "System.Data.SqlDbType.Decimal" because SqlDbType has no Numeric member.
    ''' </summary>
    Public Function GetSQLDBType(ByVal oParam As Parameters) As String
        Dim sRetVal As String = "System.Data.SqlDbType."

        Select Case oParam.Type
            Case "bigint"
                sRetVal += "BigInt"
            Case "binary"
                sRetVal += "Binary"
            Case "bit"
                sRetVal += "Bit"
            Case "char"
                sRetVal += "Char"
            Case "datetime"
                sRetVal += "DateTime"
            Case "decimal"
                sRetVal += "Decimal"
            Case "float"
                sRetVal += "Float"
            Case "image"
                sRetVal += "Image"
            Case "int"
                sRetVal += "Int"
            Case "money"
                sRetVal += "Money"
            Case "nchar"
                sRetVal += "NChar"
            Case "ntext"
                sRetVal += "NText"
            Case "numeric"
                sRetVal += "Decimal"
            Case "nvarchar"
                sRetVal += "NVarChar"
            Case "real"
                sRetVal += "Real"
            Case "smalldatetime"
                sRetVal += "SmallDateTime"
            Case "smallint"
                sRetVal += "SmallInt"
            Case "smallmoney"
                sRetVal += "SmallMoney"
            Case "text"
                sRetVal += "Text"
            Case "tinyint"
                sRetVal += "TinyInt"
            Case "uniqueidentifier"
                sRetVal += "UniqueIdentifier"
            Case "varbinary"
                sRetVal += "VarBinary"
            Case "varchar"
                sRetVal += "VarChar"
            Case Else
                ' Types not listed above call Debugger.Break.
                System.Diagnostics.Debugger.Break()
        End Select

        Return sRetVal

    End Function
    ''' <summary>
    ''' Picks the language's default-value item by type category, tested in this order: text
    ''' (uniqueidentifier included), numeric, binary, date, boolean. bit gives the template's False
    ''' item. Any other type gives a literal pair of double-quote characters.
    ''' </summary>
    Public Function GetDefaultValue(ByVal pType As String) As String

        If FieldIsText(pType) = True Then
            Return mTemplate.GetItem("StringDefault")
        ElseIf IsValue(pType) = True Then
            Return mTemplate.GetItem("NumericDefault")
        ElseIf IsBinaryArray(pType) = True Then
            Return mTemplate.GetItem("BinaryDefault")
        ElseIf FieldIsDate(pType) = True Then
            Return mTemplate.GetItem("DateDefault")
        ElseIf FieldIsBool(pType) = True Then
            Return mTemplate.GetItem("False")
        Else
            Return """"""
        End If

    End Function
    Public Function FieldIsDate(ByVal pType As String) As Boolean

        If pType = "datetime" OrElse pType = "smalldatetime" OrElse pType = "DateTime" Then
            Return True
        Else
            Return False
        End If

    End Function
    ''' <summary>
    ''' The SQL bit type and the .NET and C# boolean names all count.
    ''' </summary>
    Public Function FieldIsBool(ByVal pType As String) As Boolean

        If pType = "bit" OrElse pType = "Boolean" OrElse pType = "bool" Then
            Return True
        Else
            Return False
        End If

    End Function
    ''' <summary>
    ''' True when the column allows nulls or has any database default. Unlike FieldIsNullable, the
    ''' default counts even when ApplyDefaultsToNullParameters is off.
    ''' </summary>
    Public Function AmINullable(ByVal pField As Field) As Boolean
        If pField.IsNullable = True OrElse pField.DefaultValue <> "" Then
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Builds a validation method for one field from AssertTemplate.xml in the application folder,
    ''' loading it on each call. The field's category selects the numeric, date, binary, boolean or
    ''' string template, using the Null variant when FieldIsNullable holds. The min and max checks
    ''' and the function header are filled in after that. uniqueidentifier fields skip the whole
    ''' block and return Nothing; CreateGUIDAsserts produces those.
    ''' </summary>
    Public Function CreateAssert(ByVal oField As Field, ByVal Name As String) As String

        Dim oTemplate As Template = Me.GetTemplate(Application.StartupPath & "\AssertTemplate.xml")
        Dim sRetVal As String

        If oField.Type <> "uniqueidentifier" Then
            If IsValue(oField.Type) = True Then
                If Me.FieldIsNullable(oField) = True Then
                    sRetVal = oTemplate.GetItem("NumericNullAssert")
                Else
                    sRetVal = oTemplate.GetItem("NumericAssert")
                End If
                sRetVal = sRetVal.Replace("@@DEFAULTNULL", oField.DefaultNullValue)
                ' @@DEFAULTVALUE gets the null value with double quotes removed, so a quoted "-1"
                ' becomes the bare number -1 in the numeric template.
                sRetVal = sRetVal.Replace("@@DEFAULTVALUE", oField.DefaultNullValue.Replace("""", ""))
                sRetVal = sRetVal.Replace("@@TYPE", Me.GetVBType(oField.Type))
                sRetVal = sRetVal.Replace("@@RETURNTYPE", Me.GetTypeString(oField.Type))
            ElseIf FieldIsDate(oField.Type) = True Then
                If Me.FieldIsNullable(oField) = True Then
                    sRetVal = oTemplate.GetItem("DateNullAssert")
                Else
                    sRetVal = oTemplate.GetItem("DateAssert")
                End If
                sRetVal = sRetVal.Replace("@@DEFAULTNULL", oField.DefaultNullValue)
                sRetVal = sRetVal.Replace("@@DEFAULTVALUE", oField.DefaultNullValue)
                sRetVal = sRetVal.Replace("@@TYPE", Me.GetVBType(oField.Type))
            ElseIf IsBinaryArray(oField.Type) = True Then
                If Me.FieldIsNullable(oField) = True Then
                    sRetVal = oTemplate.GetItem("BinaryNullAssert")
                Else
                    sRetVal = oTemplate.GetItem("BinaryAssert")
                End If
                ' The declared maximum replaces the column length only when it is set, differs
                ' from the minimum, and is smaller. Example: Length 50, MaxLength "20" and
                ' MinLength "" give @@LENGTH 20; MaxLength "80" keeps 50.
                If oField.MinLength <> oField.MaxLength AndAlso oField.MaxLength <> "" AndAlso Val(oField.MaxLength) < Val(oField.Length) Then
                    sRetVal = sRetVal.Replace("@@LENGTH", oField.MaxLength)
                Else
                    sRetVal = sRetVal.Replace("@@LENGTH", oField.Length)
                End If
                sRetVal = sRetVal.Replace("@@DEFAULTVALUE", oField.DefaultNullValue)
            ElseIf Me.FieldIsBool(oField.Type) = True Then
                ' Boolean asserts have no Null variant and no length or default tokens.
                sRetVal = oTemplate.GetItem("BooleanAssert")
            Else
                If FieldIsNullable(oField) = True Then
                    sRetVal = oTemplate.GetItem("StringNullAssert")
                Else
                    sRetVal = oTemplate.GetItem("StringAssert")
                End If
                If oField.MinLength <> oField.MaxLength AndAlso oField.MaxLength <> "" AndAlso Val(oField.MaxLength) < Val(oField.Length) Then
                    sRetVal = sRetVal.Replace("@@LENGTH", oField.MaxLength)
                Else
                    sRetVal = sRetVal.Replace("@@LENGTH", oField.Length)
                End If
                sRetVal = sRetVal.Replace("@@NULL", oField.DefaultNullValue)
                sRetVal = sRetVal.Replace("@@DEFAULTVALUE", oField.DefaultNullValue)
            End If

            ' A minimum check is added only when MinLength is set and differs from MaxLength;
            ' otherwise the token is removed together with its CRLF.
            If oField.MinLength <> oField.MaxLength AndAlso oField.MinLength <> "" Then
                sRetVal = sRetVal.Replace("@@MINLENCHECK", GetMinLenCheck(oField, Name, oTemplate))
            Else
                sRetVal = sRetVal.Replace("@@MINLENCHECK" & vbCrLf, "")
            End If

            ' A maximum check needs MinLength and MaxLength to differ, and MaxLength to be set and
            ' not equal to the column length. Example: Length 50 with MaxLength "50" gives no
            ' check.
            If oField.MinLength <> oField.MaxLength Then
                If oField.MaxLength <> oField.Length.ToString AndAlso oField.MaxLength <> "" Then
                    sRetVal = sRetVal.Replace("@@MAXLENCHECK", GetMaxLenCheck(oField, Name, oTemplate))
                Else
                    sRetVal = sRetVal.Replace("@@MAXLENCHECK" & vbCrLf, "")
                End If
            Else
                sRetVal = sRetVal.Replace("@@MAXLENCHECK" & vbCrLf, "")
            End If

            ' Now set up the other items
            sRetVal = sRetVal.Replace("@@NAME", Name)
            ' In the numeric and date branches @@TYPE was already filled. This fills it for the
            ' binary, boolean and string templates. Both tokens are replaced before the header is
            ' inserted, so the header text is not scanned for them.
            sRetVal = sRetVal.Replace("@@TYPE", GetVBType(oField.Type))

            ' Get the header template
            sRetVal = GetHeader("FunctionHeader", "@@FUNCTIONCOMMENT", "Assert" & oField.Name, sRetVal, "This method checks that the value supplied is valid for the base type of this object.", 2, "")

            Return sRetVal
        End If

    End Function
    Private Function GetMinLenCheck(ByVal oField As Field, ByVal Name As String, ByVal oTemplate As Template) As String

        Dim sRetVal As String

        ' For string fields MinLength must be numeric text, because CDbl converts it here.
        If GetVBType(oField.Type) = "String" AndAlso CDbl(oField.MinLength) > 0 Then
            sRetVal = oTemplate.GetItem("MinLenCheck")
        ElseIf IsValue(oField.Type) = True Then
            sRetVal = oTemplate.GetItem("MinValueCheck")
        ElseIf GetVBType(oField.Type) = "DateTime" Then
            sRetVal = oTemplate.GetItem("MinDateCheck")
        End If

        ' Nothing compares equal to "" here, so when no category matched the replacements are
        ' skipped.
        If sRetVal <> "" Then
            sRetVal = sRetVal.Replace("@@NAME", Name)
            sRetVal = sRetVal.Replace("@@LEN", oField.MinLength.Replace("""", ""))
        End If

        Return sRetVal

    End Function
    Private Function GetMaxLenCheck(ByVal oField As Field, ByVal Name As String, ByVal oTemplate As Template) As String

        Dim sRetVal As String

        If IsValue(oField.Type) = True Then
            sRetVal = oTemplate.GetItem("MaxValueCheck")
        ElseIf GetVBType(oField.Type) = "DateTime" Then
            sRetVal = oTemplate.GetItem("MaxDateCheck")
        End If

        If sRetVal <> "" Then
            sRetVal = sRetVal.Replace("@@NAME", Name)
            sRetVal = sRetVal.Replace("@@LEN", oField.MaxLength.Replace("""", ""))
        End If

        Return sRetVal

    End Function
    ''' <summary>
    ''' Concatenates one GUID assert per uniqueidentifier or guid field, in field order. Each
    ''' field's tokens are replaced across the accumulated text, but earlier blocks already had
    ''' theirs filled, so only the newest block changes. Returns an empty string when the object has
    ''' no GUID fields.
    ''' </summary>
    Public Function CreateGUIDAsserts() As String
        Dim oField As Field
        Dim sRetVal As String = ""

        Dim oTemplate As Template = Me.GetTemplate(Application.StartupPath & "\AssertTemplate.xml")
        For Each oField In Me.Fields
            If oField.Type = "guid" Or oField.Type = "uniqueidentifier" Then
                sRetVal += oTemplate.GetItem("GUIDAssert")
                ' Nullable fields, and fields with a default when defaults are applied to null
                ' parameters, get NotNullCheck; the rest get NullCheck. This is the same rule as
                ' FieldIsNullable.
                If oField.IsNullable = True OrElse (oField.DefaultValue <> "" AndAlso mGenerateOptions.SQLGenerationOptions.ApplyDefaultsToNullParameters = True) Then
                    sRetVal = sRetVal.Replace("@@NULLCHECK", oTemplate.GetItem("NotNullCheck"))
                Else
                    sRetVal = sRetVal.Replace("@@NULLCHECK", oTemplate.GetItem("NullCheck"))
                End If

                sRetVal = sRetVal.Replace("@@EXTRANULLCHECK" & vbCrLf, "")

                sRetVal = sRetVal.Replace("@@NAME", oField.Name)

                ' The header indent here is 1 tab, where CreateAssert uses 2.
                sRetVal = Me.GetHeader("FunctionHeader", "@@FUNCTIONCOMMENT", "Assert" & oField.Name, sRetVal, "This method checks that the value supplied is valid for the base type of this object.", 1, "")

                sRetVal = sRetVal.Replace("@@NULLVALUE", oField.DefaultNullValue)
            End If
        Next

        If sRetVal <> "" Then
            ' ObjectPrefix is applied once, to all blocks, after the loop.
            sRetVal = sRetVal.Replace("@@OBJECTPREFIX", mGenerateOptions.CodeGenerationOptions.ObjectPrefix)
        End If

        Return sRetVal
    End Function
    ''' <summary>
    ''' Accepts both the SQL spelling and lower-case "guid".
    ''' </summary>
    Public Function TableHasGUIDs() As Boolean

        Dim oField As Field

        For Each oField In Me.Fields
            If oField.Type = "uniqueidentifier" OrElse oField.Type = "guid" Then
                Return True
            End If
        Next

        Return False

    End Function
    ''' <summary>
    ''' A NOT NULL column still counts as nullable when it has a default and
    ''' ApplyDefaultsToNullParameters is on. Example: a NOT NULL column with a default returns True
    ''' with that option on and False with it off.
    ''' </summary>
    Public Function FieldIsNullable(ByVal oField As Field) As Boolean

        If oField.IsNullable = False Then
            If oField.DefaultValue = "" OrElse Me.mGenerateOptions.SQLGenerationOptions.ApplyDefaultsToNullParameters = False Then
                Return False
            End If
        End If

        Return True

    End Function
    ''' <summary>
    ''' The namespace and import properties return raw template items without any token replacement.
    ''' </summary>
    Public ReadOnly Property EndNameSpace() As String
        Get
            Return mTemplate.GetItem("EndNamespace")
        End Get
    End Property
    Public ReadOnly Property StartNameSpace() As String
        Get
            Return mTemplate.GetItem("StartNamespace")
        End Get
    End Property
    Public ReadOnly Property ImportStatement() As String
        Get
            Return mTemplate.GetItem("Imports")
        End Get
    End Property
    Public ReadOnly Property GenerationName() As String
        Get
            Return mGenerationName
        End Get
    End Property
    Public ReadOnly Property ObjectName() As String
        Get
            Return mObjectName
        End Get
    End Property
    Public ReadOnly Property GenerationLanguage() As String
        Get
            Return mGenerateOptions.Language
        End Get
    End Property
    ''' <summary>
    ''' Results of the Set methods; each combines the global generation option with the object's own
    ''' setting.
    ''' </summary>
    Public ReadOnly Property InsertAllowed() As Boolean
        Get
            Return mInsertAllowed
        End Get
    End Property
    Public ReadOnly Property UpdateAllowed() As Boolean
        Get
            Return mUpdateAllowed
        End Get
    End Property
    Public ReadOnly Property DeleteAllowed() As Boolean
        Get
            Return mDeleteAllowed
        End Get
    End Property
    Public ReadOnly Property SelectAllowed() As Boolean
        Get
            Return mSelectAllowed
        End Get
    End Property
    Public ReadOnly Property Fields() As FieldCollection
        Get
            Return mFields
        End Get
    End Property
    ''' <summary>
    ''' Assigning a new object clears the field list, then recomputes names, prefix, fields and
    ''' permission flags through the matching Set method. Only Table, View and StoredFunction are
    ''' accepted. Any other BaseTable throws ArgumentException before any state changes, leaving the
    ''' previous object in place.
    ''' </summary>
    Public Property BaseObject() As BaseTable
        Get
            Return mBaseObject
        End Get
        Set(ByVal Value As BaseTable)

            If TypeOf Value Is Table Then
                mFields = Nothing
                mBaseObject = Nothing
                mBaseObject = Value
                SetTable(CType(Value, Table))
            ElseIf TypeOf Value Is ServersDLL.DataLayer.View Then
                mFields = Nothing
                mBaseObject = Nothing
                mBaseObject = Value
                SetView(CType(Value, ServersDLL.DataLayer.View))
            ElseIf TypeOf Value Is StoredFunction Then
                mFields = Nothing
                mBaseObject = Nothing
                mBaseObject = Value
                SetFunction(CType(Value, StoredFunction))
            Else
                ' Throw an error - asking to change to an unknown type
                Throw New ArgumentException("Base object supplied is of an unknown type")
            End If

        End Set
    End Property
    ''' <summary>
    ''' Text tag for the current object; FindLinkedTable compares it with "Table".
    ''' </summary>
    Public ReadOnly Property BaseObjectType() As String
        Get
            If mBaseObject Is Nothing Then
                Return "Null"
            ElseIf TypeOf mBaseObject Is Table Then
                Return "Table"
            ElseIf TypeOf mBaseObject Is ServersDLL.DataLayer.View Then
                Return "View"
            ElseIf TypeOf mBaseObject Is StoredFunction Then
                Return "Function"
            Else
                Return "Unknown"
            End If
        End Get
    End Property
    ''' <summary>
    ''' Concatenates the shared procedure prefix, the operation prefix and the generation name.
    ''' Example: ProcedurePrefix "usp_", InsertProcedurePrefix "Insert" and generation name
    ''' "Customer" give "usp_InsertCustomer".
    ''' </summary>
    Private Function GetProcName(ByVal pType As ProcType) As String

        Select Case pType
            Case ProcType.Delete
                Return mGenerateOptions.SQLGenerationOptions.ProcedurePrefix & mGenerateOptions.SQLGenerationOptions.DeleteProcedurePrefix & GetContextName()
            Case ProcType.Create
                Return mGenerateOptions.SQLGenerationOptions.ProcedurePrefix & mGenerateOptions.SQLGenerationOptions.InsertProcedurePrefix & GetContextName()
            Case ProcType.Retrieve
                Return mGenerateOptions.SQLGenerationOptions.ProcedurePrefix & mGenerateOptions.SQLGenerationOptions.SelectProcedurePrefix & GetContextName()
            Case ProcType.Update
                Return mGenerateOptions.SQLGenerationOptions.ProcedurePrefix & mGenerateOptions.SQLGenerationOptions.UpdateProcedurePrefix & GetContextName()
        End Select

    End Function
    ''' <summary>
    ''' Returns the database name with the table, view or function prefix stripped. Example:
    ''' "tblCustomer" with TablePrefix "tbl" gives "Customer". A name without the prefix is returned
    ''' whole, and a blank name gives an empty string.
    ''' </summary>
    Private Function GetObjectName() As String

        If mObjectName Is Nothing OrElse mObjectName.Trim = "" Then Return ""

        If mObjectName.StartsWith(mBasePrefix) Then
            Return mObjectName.Substring(mBasePrefix.Length)
        Else
            Return mObjectName
        End If

    End Function
    Private Function GetContextName() As String

        Return mGenerationName

    End Function
    ''' <summary>
    ''' Lenient form of GetNameFromParameter: the "@" and the type prefix are each removed only if
    ''' present. With prefixes off, GetSQLTypePrefix returns an empty string, every name starts with
    ''' that, and Substring(0) leaves the name unchanged.
    ''' </summary>
    Private Function ReturnParameterName(ByVal pParameter As Parameters) As String

        Dim sName As String = pParameter.Name

        If sName.StartsWith("@") Then sName = sName.Substring(1)

        If sName.StartsWith(Me.GetSQLTypePrefix(pParameter.Type)) Then
            sName = sName.Substring(Len(Me.GetSQLTypePrefix(pParameter.Type)))
        End If

        Return sName

    End Function
    ''' <summary>
    ''' Captures a table's names and fields and sets permissions. Insert and select need both the
    ''' global option and the table's own flag. Update and delete also need at least one primary-key
    ''' column. The Boolean And evaluates HasPrimaryKey even when an option is already False.
    ''' </summary>
    Private Sub SetTable(ByVal pBaseObject As Table)

        mObjectName = pBaseObject.Name
        mGenerationName = pBaseObject.GenerateName
        mBasePrefix = mGenerateOptions.SQLGenerationOptions.TablePrefix
        mFields = pBaseObject.Fields.Clone
        mInsertAllowed = mGenerateOptions.SQLGenerationOptions.GenerateInsertProcedures And pBaseObject.GenerateInsertProcedure
        mUpdateAllowed = mGenerateOptions.SQLGenerationOptions.GenerateUpdateProcedures And pBaseObject.GenerateUpdateProcedure And HasPrimaryKey(pBaseObject)
        mDeleteAllowed = mGenerateOptions.SQLGenerationOptions.GenerateDeleteProcedures And pBaseObject.GenerateDeleteProcedure And HasPrimaryKey(pBaseObject)
        mSelectAllowed = mGenerateOptions.SQLGenerationOptions.GenerateSelectProcedures And pBaseObject.GenerateSelectProcedure

    End Sub
    ''' <summary>
    ''' Views follow the table handling except that update and delete are always off; HasPrimaryKey
    ''' would report False for a view anyway.
    ''' </summary>
    Private Sub SetView(ByVal pBaseObject As ServersDLL.DataLayer.View)

        mObjectName = pBaseObject.Name
        mGenerationName = pBaseObject.GenerateName
        mBasePrefix = mGenerateOptions.SQLGenerationOptions.ViewPrefix
        mFields = pBaseObject.Fields.Clone
        mInsertAllowed = mGenerateOptions.SQLGenerationOptions.GenerateInsertProcedures And pBaseObject.GenerateInsertProcedure
        mUpdateAllowed = False
        mDeleteAllowed = False
        mSelectAllowed = mGenerateOptions.SQLGenerationOptions.GenerateSelectProcedures And pBaseObject.GenerateSelectProcedure

    End Sub
    ''' <summary>
    ''' Functions have no columns of their own, so the field list is built from parameters: return
    ''' parameters first as ordinary fields, then input parameters flagged IsInputOnly. Each name is
    ''' cleaned by ReturnParameterName, and each field's Table is set to the function name. Only
    ''' select can be allowed.
    ''' </summary>
    Private Sub SetFunction(ByVal pBaseObject As StoredFunction)

        mObjectName = pBaseObject.Name
        mGenerationName = pBaseObject.GenerateName
        mBasePrefix = mGenerateOptions.SQLGenerationOptions.FunctionPrefix

        ' We set the fields as those return from the function.
        Dim oRets As ParametersCollection = pBaseObject.ReturnParameters
        Dim oParams As ParametersCollection = pBaseObject.Parameters
        Dim oField As Field
        Dim oParam As Parameters

        mFields = New FieldCollection

        For Each oParam In oRets
            ' Each field is built from the parameter's name, type, length and SQL name.
            oField = New Field(ReturnParameterName(oParam), oParam.Type, oParam.Length, 0, 0, "", True, False, False, False, "", oParam.Type, oParam.SQLName)
            oField.Table = mObjectName
            mFields.Add(oField)
        Next

        For Each oParam In oParams
            ' Add these as fields anyway, but they are are input with no output
            oField = New Field(ReturnParameterName(oParam), oParam.Type, oParam.Length, 0, 0, "", True, False, False, False, "", oParam.Type, oParam.SQLName)
            oField.IsInputOnly = True
            oField.Table = mObjectName
            mFields.Add(oField)
        Next

        ' Set the select as being the proper select using the functions name
        mSelectAllowed = mGenerateOptions.SQLGenerationOptions.GenerateSelectProcedures And pBaseObject.GenerateSelectProcedure
        ' We cannot have an insert or an update on a function
        mUpdateAllowed = False
        mInsertAllowed = False
        mDeleteAllowed = False

    End Sub
    ''' <summary>
    ''' Views and functions always report no key. For tables, Fields() is called late-bound because
    ''' the argument is typed Object, and the first primary-key column ends the search.
    ''' </summary>
    Private Function HasPrimaryKey(ByVal pBaseObject As Object) As Boolean

        ' The object could be a table or a view - check to see whether they have any primary keys set.
        ' A view can therefore not have an update
        ' Only tables can have primary keys

        If TypeOf pBaseObject Is ServersDLL.DataLayer.View Then
            Return False
        ElseIf TypeOf pBaseObject Is StoredFunction Then
            Return False
        End If

        Dim oField As Field

        For Each oField In pBaseObject.Fields()
            If oField.IsPrimaryKey = True Then
                Return True
            End If
        Next

        Return False

    End Function
    ''' <summary>
    ''' Runs three checks, each throwing ArgumentException: a Nothing path, a path that is blank
    ''' after trimming, or no file at that path.
    ''' </summary>
    Private Sub EnsureFileExists(ByVal FilePath As String)

        If FilePath Is Nothing Then
            Throw New ArgumentException("File path was not supplied")
        End If
        If FilePath.Trim = "" Then
            Throw New ArgumentException("File path was not supplied")
        End If
        If IO.File.Exists(FilePath) = False Then
            Throw New ArgumentException("File path supplied is invalid")
        End If

    End Sub
    ''' <summary>
    ''' True when any field has IsKey set; with none the loop ends and the Boolean default False is
    ''' returned.
    ''' </summary>
    Public Function TableHasFK() As Boolean

        Dim oField As Field

        For Each oField In Me.Fields
            If oField.IsKey = True Then Return True
        Next

    End Function
    ''' <summary>
    ''' Reverse lookup: for each relationship whose right side is this object and the given field,
    ''' finds the left-side table in pDatabase.Tables and adds its matching field. Example: if
    ''' Orders.CustomerID refers to Customer.CustomerID, calling this on Customer with CustomerID
    ''' returns the Orders.CustomerID field. An empty collection means no relationship refers to the
    ''' field.
    ''' </summary>
    Public Function RelatedFields(ByVal oField As Field, ByVal pDatabase As Database) As FieldCollection

        Dim oRetVal As New FieldCollection
        Dim oRel As Relationship

        ' Return all fields that are related to the ID.
        For Each oRel In pDatabase.Relationships
            If oRel.RightTable = mObjectName AndAlso oRel.RightField = oField.Name Then
                Dim sTable As String = oRel.LeftTable
                Dim sField As String = oRel.LeftField

                Dim oTable As Table
                Dim oNewField As Field
                For Each oTable In pDatabase.Tables
                    If oTable.Name = sTable Then
                        For Each oNewField In oTable.Fields
                            If oNewField.Name = sField Then
                                oRetVal.Add(oNewField)
                            End If
                        Next
                    End If
                Next

            End If
        Next

        Return oRetVal

    End Function
    ''' <summary>
    ''' Forward lookup of the table that a foreign-key field points to, taken from the first
    ''' relationship where this table and field are the left side. With RemovePrefix set, the table
    ''' prefix is cut off when present. Example: "tblCustomer" with prefix "tbl" gives "Customer".
    ''' Returns Nothing for views and functions, and when no relationship matches.
    ''' </summary>
    Public Function FindLinkedTable(ByVal pField As Field, ByVal pDatabase As Database, ByVal RemovePrefix As Boolean) As String

        If Me.BaseObjectType <> "Table" Then Return Nothing

        Dim oRel As Relationship

        For Each oRel In pDatabase.Relationships
            If oRel.LeftTable = mObjectName AndAlso oRel.LeftField = pField.Name Then
                If oRel.RightTable.StartsWith(mGenerateOptions.SQLGenerationOptions.TablePrefix) Then
                    If RemovePrefix = True Then
                        Return Right(oRel.RightTable, oRel.RightTable.Length - mGenerateOptions.SQLGenerationOptions.TablePrefix.Length)
                    Else
                        Return oRel.RightTable
                    End If
                Else
                    Return oRel.RightTable
                End If
            End If
        Next

    End Function
    ''' <summary>
    ''' Returns the referenced field object for a foreign key. Unlike FindLinkedTable, the
    ''' relationship loop does not stop early, so with several matches the last one decides. Nothing
    ''' is returned when no relationship or table matches.
    ''' </summary>
    Public Function GetPKRelatedField(ByVal pField As Field, ByVal pDatabase As Database) As Field

        Dim oRet As Field
        Dim oRel As Relationship
        Dim sRightField As String
        Dim sRightTable As String

        For Each oRel In pDatabase.Relationships
            If oRel.LeftTable = mObjectName AndAlso oRel.LeftField = pField.Name Then
                sRightTable = oRel.RightTable
                sRightField = oRel.RightField
            End If
        Next

        For Each oTable As Table In pDatabase.Tables
            If oTable.Name = sRightTable Then
                For Each oRet In oTable.Fields
                    If oRet.Name = sRightField Then
                        Return oRet
                    End If
                Next
            End If
        Next

    End Function
    ''' <summary>
    ''' Same lookup as GetPKRelatedField, but it returns the linked table's display field chosen by
    ''' FindDisplayField instead of the referenced key.
    ''' </summary>
    Public Function GetLinkedField(ByVal pField As Field, ByVal pDatabase As Database) As Field

        Dim oRet As Field
        Dim oRel As Relationship
        Dim sRightField As String
        Dim sRightTable As String

        For Each oRel In pDatabase.Relationships
            If oRel.LeftTable = mObjectName AndAlso oRel.LeftField = pField.Name Then
                sRightTable = oRel.RightTable
                sRightField = FindDisplayField(pDatabase, sRightTable)
            End If
        Next

        For Each oTable As Table In pDatabase.Tables
            If oTable.Name = sRightTable Then
                For Each oRet In oTable.Fields
                    If oRet.Name = sRightField Then
                        Return oRet
                    End If
                Next
            End If
        Next

    End Function
    ''' <summary>
    ''' Returns the Table object referenced by the first relationship matching this object and
    ''' field, or Nothing when none matches.
    ''' </summary>
    Public Function GetLinkedTable(ByVal pField As Field, ByVal pDatabase As Database) As Table

        Dim oTable As Table
        Dim oRel As Relationship

        For Each oRel In pDatabase.Relationships
            If oRel.LeftTable = mObjectName AndAlso oRel.LeftField = pField.Name Then
                For Each oTable In pDatabase.Tables
                    If oTable.Name = oRel.RightTable Then
                        Return oTable
                    End If
                Next
            End If
        Next

    End Function
    ''' <summary>
    ''' Returns the referenced table name with any prefix kept and no check of the base object type;
    ''' gives Nothing when no relationship matches.
    ''' </summary>
    Public Function FindLinkedTableFullName(ByVal pField As Field, ByVal pDatabase As Database) As String

        Dim oRel As Relationship

        For Each oRel In pDatabase.Relationships
            If oRel.LeftTable = mObjectName AndAlso oRel.LeftField = pField.Name Then
                Return oRel.RightTable
            End If
        Next

    End Function
    ''' <summary>
    ''' Returns the name of the referenced column from the first matching relationship, or Nothing
    ''' when none matches.
    ''' </summary>
    Public Function FindKeyField(ByVal pField As Field, ByVal pDatabase As Database) As String

        Dim oRel As Relationship

        For Each oRel In pDatabase.Relationships
            If oRel.LeftTable = ObjectName AndAlso oRel.LeftField = pField.Name Then
                Return oRel.RightField
            End If
        Next

    End Function
    ''' <summary>
    ''' Chooses a human-readable column for a linked table: the first text-typed field, where
    ''' uniqueidentifier counts because FieldIsText includes it, or else the first field. An unknown
    ''' table name gives an empty string.
    ''' </summary>
    Public Function FindDisplayField(ByVal pDatabase As Database, ByVal LinkedTableName As String) As String

        Dim oTable As Table
        Dim sRetVal As String
        For Each oSearchTable As Table In pDatabase.Tables
            If oSearchTable.Name = LinkedTableName Then
                oTable = oSearchTable
                Exit For
            End If
        Next

        If oTable Is Nothing = False Then
            Dim oField As Field
            For Each oField In oTable.Fields
                If Me.FieldIsText(oField.Type) = True Then
                    sRetVal = oField.Name
                    Exit For
                End If
            Next
            ' If no text field was found, sRetVal is still Nothing here, and Nothing compares
            ' equal to "" in Visual Basic.
            If sRetVal = "" Then
                ' Better also now return the first column
                sRetVal = oTable.Fields(0).Name
            End If
        Else
            sRetVal = ""
        End If

        Return sRetVal

    End Function
    ''' <summary>
    ''' Returns the first primary-key column of the table, so only one column comes back for a
    ''' composite key; Nothing when the table has no key.
    ''' </summary>
    Public Function GetKeyField(ByVal pTable As Table) As Field

        Dim oField As Field

        For Each oField In pTable.Fields
            If oField.IsPrimaryKey = True Then
                Return oField
            End If
        Next

    End Function
    ''' <summary>
    ''' Options-only constructor: no base object is set, so names, prefix and flags stay at their
    ''' defaults and Fields is empty until BaseObject is assigned. FieldIsUpdateable throws in this
    ''' state.
    ''' </summary>
    Public Sub New(ByVal pGenerateOptions As GeneratorOptions.GeneratorOptions)

        ' assign the properties
        mGenerateOptions = pGenerateOptions
        ' Language.xml is read from the application's startup folder for the configured language.
        mTemplate = New Template(mGenerateOptions.Language, Application.StartupPath & "\Language.xml", mGenerateOptions)

    End Sub
    ''' <summary>
    ''' The typed constructors store the options and template before calling the matching Set
    ''' method, because the Set methods read the SQL options for prefixes and permissions.
    ''' </summary>
    Public Sub New(ByVal BaseObject As Table, ByVal pGenerateOptions As GeneratorOptions.GeneratorOptions)

        ' assign the properties
        mGenerateOptions = pGenerateOptions
        mBaseObject = BaseObject
        mTemplate = New Template(mGenerateOptions.Language, Application.StartupPath & "\Language.xml", mGenerateOptions)
        SetTable(BaseObject)

    End Sub
    Public Sub New(ByVal BaseObject As ServersDLL.DataLayer.View, ByVal pGenerateOptions As GeneratorOptions.GeneratorOptions)

        ' assign the properties
        mGenerateOptions = pGenerateOptions
        mBaseObject = BaseObject
        mTemplate = New Template(mGenerateOptions.Language, Application.StartupPath & "\Language.xml", mGenerateOptions)
        SetView(BaseObject)

    End Sub
    Public Sub New(ByVal BaseObject As StoredFunction, ByVal pGenerateOptions As GeneratorOptions.GeneratorOptions)

        ' assign the properties
        mGenerateOptions = pGenerateOptions
        mBaseObject = BaseObject
        mTemplate = New Template(mGenerateOptions.Language, Application.StartupPath & "\Language.xml", mGenerateOptions)
        SetFunction(BaseObject)

    End Sub
    ''' <summary>
    ''' Dispatches on the runtime type: Table and View go to their Set methods, and anything else is
    ''' passed to SetFunction. The BaseObject setter, by contrast, throws for unknown types.
    ''' </summary>
    Public Sub New(ByVal BaseObject As BaseTable, ByVal pGenerateOptions As GeneratorOptions.GeneratorOptions)

        ' assign the properties
        mGenerateOptions = pGenerateOptions
        mBaseObject = BaseObject
        mTemplate = New Template(mGenerateOptions.Language, Application.StartupPath & "\Language.xml", mGenerateOptions)

        If TypeOf BaseObject Is Table Then
            SetTable(BaseObject)
        ElseIf TypeOf BaseObject Is ServersDLL.DataLayer.View Then
            SetView(BaseObject)
        Else
            SetFunction(BaseObject)
        End If

    End Sub

End Class
