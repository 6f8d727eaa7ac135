Imports System.Windows.Forms
Imports ServersDLL.DataLayer
Imports ServersDLL
''' <summary>Provides funtionality for loading the functions of a database on SQL Server</summary>
''' <remarks></remarks>
Public Class SQLFunctionLoader
    Inherits FunctionLoader
#Region " Private Variables "
    ''' <summary>Stores the Data From the Type and the Columns</summary>
    ''' <remarks></remarks>
    Private objUDTDataTable As New DataTable

    ''' <summary>A DataSet to Store the KeyWord XML Information</summary>
    ''' <remarks></remarks>
    Private objKeyWordDataSet As New DataSet

    Private dtsRoutines As New DataTable

#End Region
#Region " Queries "

    ''' <remarks>Retrieves the text of all functions</remarks>
    Private Const strRoutinesDetail As String = "select so.name,sc.text from sysobjects so inner join syscomments sc on so.id=sc.id where so.xtype='FN' or so.xtype='IF' or so.xtype='TF'"

    ''' <remarks>Retrieves the names, creation dates and owners of all functions</remarks>
    Private Const strRoutines As String = "select so.name AS PROCEDURE_NAME,so.crdate,su.name as USER_NAME from sysobjects so inner join sysusers su on so.uid=su.uid where xtype='FN' or xtype='IF' or xtype='TF' order by so.name asc"

    ''' <remarks>Retrieves the parameters and return columns of all functions</remarks>
    Private Const strRoutineColumns As String = "select distinct c.colorder,a.name as fnName, a.id, c.name as ParamName, c.Length, c.isnullable, d.Name as Type,c.number from sysObjects a inner join syscomments b on a.id=b.id inner join syscolumns c on a.id=c.id inner join systypes d on c.xusertype=d.xusertype where (a.xtype='FN' or a.xtype='IF' or a.xtype='TF') order by a.name,c.colorder asc"

    ''' <remarks>Retrieves the type id of all columns with a given name</remarks>
    Private Const strColumnType As String = "select so.name as TableName,sc.name as ColumnName,sc.xtype as TypeID from sysobjects so inner join syscolumns sc on so.id=sc.id Where sc.name = ?"

    ''' <remarks>Retrieves the user defined types of the columns of all user tables</remarks>
    Private Const strUDT As String = "select so.name as TABLE_NAME,sc.name as COLUMN_NAME,st.name as UDT_NAME from sysobjects so inner join syscolumns sc on so.id=sc.id inner join systypes st on sc.xusertype=st.xusertype Where sc.xtype<>sc.xusertype and so.type='U'"

#End Region
#Region " Constructors "
    ''' <summary>
    ''' MyBase.New runs before any field here is used, so the base is set up before oConnectionString and the fills
    ''' below.
    ''' </summary>
    Public Sub New(ByVal ConnectionString As ConnectionString.ConnectionString, ByVal Highlighter As ServersDLL.HighLighter)

        MyBase.New(ConnectionString, Highlighter)
        Dim objConn As New OleDb.OleDbConnection(ConnectionString.ConnectionString)

        ' oConnectionString must be set before the Fill calls below, because each of them builds its own
        ' connection from oConnectionString.ConnectionString.
        oConnectionString = ConnectionString
        'Open the connection
        objConn.Open()
        Try
            ' All catalog data is cached here, once, so the load and lookup methods only scan these
            ' tables and issue no further queries, except StripSizeFromTypeStr.
            FillRoutinesDS()
            FillRoutineColumnsDS()
            FillRoutinesDetailDS()
            FillUDT()
        Finally
            objConn.Close()
            objConn.Dispose()
        End Try

        ' KeyWords.xml is read from the application folder; if it has no table or no rows, IsKeyWord
        ' treats every name as a non-keyword.
        objKeyWordDataSet.ReadXml(Application.StartupPath & "\KeyWords.xml")
    End Sub
#End Region
#Region " Functions "

    ''' <summary>Iterates throug all Functions on the connection, and ONLY those functions (Not Procedures) test to see if they can be created, and create them appliable</summary>
    ''' <remarks></remarks>
    Public Overrides Sub LoadFunctions()

        Dim intCounter As Integer
        Dim dr As DataRow
        Dim obj As StoredFunction
        Dim tblColumns As ParametersCollection
        For Each dr In dtsRoutines.Rows
            ' Columns with number 0 decide whether the function is kept; columns with number 1 are
            ' fetched separately for the StoredFunction.
            tblColumns = FillDatabaseColumns(dr.Item("PROCEDURE_NAME"), 0)
            If PassAlterTest(tblColumns) = True Then
                obj = New StoredFunction(oHighlighter, _
                    MakeNameLegal(dr.Item("PROCEDURE_NAME"), "F"), GetFunctionDetail(dr.Item("PROCEDURE_NAME")), _
                    FillDatabaseColumns(dr.Item("PROCEDURE_NAME"), 1), _
                    0, tblColumns, MakeKeyWordLegal(dr.Item("PROCEDURE_NAME")))

                obj.CreateDate = dr.Item("crdate")
                obj.Owner = dr.Item("USER_NAME")
                oFuncs.Add(obj)
            End If
            intCounter += 1
            ' Percent done, e.g. the 10th of 50 rows gives 10 / 0.5 = 20. With no rows the loop
            ' never runs, so the division by zero rows cannot happen.
            ReportLoadProgress(CInt(intCounter / (dtsRoutines.Rows.Count / 100)))
            obj = Nothing
        Next dr
    End Sub

    ''' <summary>This method tests if any return values for the functions can be returned properly.</summary>
    ''' <param name="collColumns">All the columns for the functions</param>
    ''' <returns>Boolean indicator as to wether a function can be created</returns>
    ''' <remarks></remarks>
    Private Function PassAlterTest(ByVal collColumns As ParametersCollection) As Boolean
        Dim ojbParameter As Parameters
        ' "Return_Value" is the name FillDatabaseColumns gives to a column with an empty name, so
        ' any unnamed number-0 column excludes the function.
        For Each ojbParameter In collColumns
            If ojbParameter.Name.Trim = "Return_Value" = True Then Return False
        Next
        Return True
    End Function

    ''' <summary>This function grabs the text of a function</summary>
    ''' <param name="strName">The name of the function to be returned</param>
    ''' <returns>Returns the details of the Stored Functions</returns>
    ''' <remarks></remarks>
    Private Function GetFunctionDetail(ByVal strName As String) As String
        Dim objRow As DataRow
        Dim strResponse As String = ""

        Dim Ret() As String
        Dim strNewName As String
        ' Only the text before the first ";" is matched, e.g. "fnTotal;1" looks up "fnTotal"; a
        ' name with no ";" is used whole.
        Ret = strName.Split(CType(";", Char))
        strNewName = Ret(0)
        ' A function's text can span several syscomments rows; they are joined in the order they
        ' sit in oProcDetails.
        For Each objRow In oProcDetails.Rows
            If objRow.Item("name") = strNewName Then
                strResponse = strResponse + objRow.Item("text")
            End If
        Next
        Return strResponse
    End Function

    ''' <summary>This function fills all the base functions for the DB (They just are names nothing below.)</summary>
    ''' <remarks></remarks>
    Private Sub FillRoutinesDS()
        'This query will grab all routines and sort them, we'll pick and choose later.
        Dim objAdapter As OleDb.OleDbDataAdapter
        Dim objCommand As OleDb.OleDbCommand
        Try

            objCommand = New OleDb.OleDbCommand("select so.name AS PROCEDURE_NAME,so.crdate,su.name as USER_NAME from sysobjects so inner join sysusers su on so.uid=su.uid where xtype='FN' or xtype='IF' or xtype='TF' order by so.name asc", New OleDb.OleDbConnection(oConnectionString.ConnectionString))
            objAdapter = New OleDb.OleDbDataAdapter(objCommand)
            ' LoadFunctions reads the PROCEDURE_NAME, crdate and USER_NAME aliases, so they must
            ' not change in this query.
            objAdapter.Fill(dtsRoutines)

        Catch ex As Exception
            Throw ex
        Finally
            If objCommand Is Nothing = False Then
                If objCommand.Connection.State = ConnectionState.Open Then
                    objCommand.Connection.Close()
                End If
                objCommand.Connection.Dispose()
                objCommand.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>This function fills the parameters and return columns of all functions</summary>
    ''' <remarks></remarks>
    Private Sub FillRoutineColumnsDS()
        Dim objAdapter As OleDb.OleDbDataAdapter
        Dim objCommand As OleDb.OleDbCommand
        Try

            objCommand = New OleDb.OleDbCommand(strRoutineColumns, New OleDb.OleDbConnection(oConnectionString.ConnectionString))
            objAdapter = New OleDb.OleDbDataAdapter(objCommand)
            ' FillDatabaseColumns reads fnName, number, length, type, paramname and isnullable;
            ' DataRow lookup ignores case, so "length" finds the Length column.
            objAdapter.Fill(oParams)

        Catch ex As Exception
            Throw ex
        Finally
            If objCommand Is Nothing = False Then
                If objCommand.Connection.State = ConnectionState.Open Then
                    objCommand.Connection.Close()
                End If
                objCommand.Connection.Dispose()
                objCommand.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>Procedure to return all details for current functions</summary>
    ''' <remarks></remarks>
    Private Sub FillRoutinesDetailDS()
        Dim objCommand As OleDb.OleDbCommand
        Dim Daptr As OleDb.OleDbDataAdapter

        Try
            objCommand = New OleDb.OleDbCommand("select so.name,sc.text from sysobjects so inner join syscomments sc " & _
            "on so.id=sc.id where so.xtype='FN' or so.xtype='IF' " & _
            "or so.xtype='TF' order by sc.colid", New OleDb.OleDbConnection(oConnectionString.ConnectionString))
            Daptr = New OleDb.OleDbDataAdapter(objCommand)
            ' GetFunctionDetail reads the name and text columns of this result.
            Daptr.Fill(oProcDetails)

        Catch ex As Exception
            Throw ex
        Finally
            If objCommand Is Nothing = False Then
                If objCommand.Connection.State = ConnectionState.Open Then
                    objCommand.Connection.Close()
                End If
                objCommand.Connection.Dispose()
                objCommand.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>Override that fills up all the columns for the values.</summary>
    ''' <param name="strProcName">Name of the function</param>
    ''' <param name="intFixed">The column number (syscolumns.number) to filter on</param>
    ''' <returns>returns the columns details for the function</returns>
    ''' <remarks></remarks>
    Private Overloads Function FillDatabaseColumns(ByVal strProcName As String, ByVal intFixed As Short) As ParametersCollection

        ' Only rows matching both the function name and the requested number become parameters;
        ' the result is empty when none match.
        Dim objReturned As Parameters, lngSize As Long

        'returnedColls is used to hold the Parameters information
        Dim tblReturned As New ParametersCollection

        Dim objRow As DataRow
        For Each objRow In oParams.Rows
            If objRow.Item("fnName") = strProcName AndAlso objRow.Item("number") = intFixed Then

                ' A DBNull length is passed on as size 0.
                If IsDBNull(objRow.Item("length")) = False Then
                    lngSize = objRow.Item("length")
                Else
                    lngSize = 0
                End If

                ' The adjusted strType is used only for the filter and the UDT lookup; the
                ' Parameters object still receives the raw type from the row.
                Dim strType As String = objRow.Item("type")
                strType = StripSizeFromTypeStr(objRow.Item("fnName"), objRow.Item("paramname"), strType, lngSize)

                'This IF filters out the Unwanted Parameters Like rowversion
                If strType <> "sql_variant" AndAlso strType <> "timestamp" Then

                    Dim udtType As String = FindType(objRow.Item("fnName"), objRow.Item("paramname"), strType)
                    Dim phName As String = objRow.Item("paramname")
                    ' Unnamed columns get the name Return_Value, which PassAlterTest looks for.
                    If phName = "" Then phName = "Return_Value"
                    objReturned = New Parameters(MakeNameLegal(phName, "P"), _
                    objRow.Item("type"), _
                    lngSize, _
                    objRow.Item("isnullable"), _
                    "", _
                    udtType, _
                    MakeKeyWordLegal(phName))
                    objReturned.Table = strProcName
                    tblReturned.Add(objReturned)
                End If
            End If
        Next objRow

        Return tblReturned
    End Function

    Private Overloads Function StripSizeFromTypeStr(ByVal TableNameStr As String, ByVal ColNameStr As String, ByVal ColTypeStr As String, ByVal ColSizeLong As String) As String
        Dim NewTypeStr As String = ColTypeStr
        Dim objAdapter As System.Data.OleDb.OleDbDataAdapter
        Dim objDS As New DataSet
        Dim objCommand As System.Data.OleDb.OleDbCommand
        Dim objRow As DataRow

        ' Only the four char types are looked up in the database; every other type name is
        ' returned unchanged.
        If (ColTypeStr <> "varchar" AndAlso ColTypeStr <> "nvarchar" AndAlso ColTypeStr <> "char" AndAlso ColTypeStr <> "nchar") Then
            Return ColTypeStr
        Else
            Try


                objCommand = New System.Data.OleDb.OleDbCommand(strColumnType, New System.Data.OleDb.OleDbConnection(oConnectionString.ConnectionString))
                ' OLE DB binds parameters by position to the "?" in strColumnType, so the
                ' "@ColumnName" name is not used for matching.
                objCommand.Parameters.AddWithValue("@ColumnName", If(ColNameStr, ""))
                objAdapter = New System.Data.OleDb.OleDbDataAdapter(objCommand)
                objAdapter.Fill(objDS)
                If objDS Is Nothing OrElse objDS.Tables.Count = 0 OrElse objDS.Tables(0).Rows.Count = 0 Then
                    Return ColTypeStr
                Else
                    'Find the correct type
                    For Each objRow In objDS.Tables(0).Rows
                        ' The query matches the column name in every object, so the table name is
                        ' checked here to pick the right row.
                        If objRow.Item("TableName") = TableNameStr AndAlso objRow.Item("ColumnName") = ColNameStr Then
                            Select Case objRow.Item("TypeID")
                                Case 99 : Return "ntext"
                                Case 35 : Return "text"
                                Case 231 : Return "nvarchar"
                                Case 167 : Return "varchar"
                                Case 239 : Return "nchar"
                                Case 175 : Return "char"
                                Case Else : Return ColTypeStr
                            End Select
                        End If
                    Next objRow
                End If


            Catch ex As Exception
                Throw ex
            Finally
                If objCommand Is Nothing = False Then
                    If objCommand.Connection.State = ConnectionState.Open Then
                        objCommand.Connection.Close()
                    End If
                    objCommand.Connection.Dispose()
                    objCommand.Dispose()
                End If
            End Try

        End If
    End Function

    ''' <summary>This function fills the UDT for the Database</summary>
    ''' <remarks></remarks>
    Private Sub FillUDT()
        'This function will extract the user defined type information for the 
        'columns.
        Dim objAdapter As System.Data.OleDb.OleDbDataAdapter
        Dim objCommand As System.Data.OleDb.OleDbCommand

        Try
            objCommand = New System.Data.OleDb.OleDbCommand(strUDT, New System.Data.OleDb.OleDbConnection(oConnectionString.ConnectionString))
            objAdapter = New System.Data.OleDb.OleDbDataAdapter(objCommand)
            ' FindType matches table_name and column_name against the TABLE_NAME and COLUMN_NAME
            ' aliases without regard to case.
            objAdapter.Fill(objUDTDataTable)
        Catch ex As Exception
            Throw ex
        Finally
            If objCommand Is Nothing = False Then
                If objCommand.Connection.State = ConnectionState.Open Then
                    objCommand.Connection.Close()
                End If
                objCommand.Connection.Dispose()
                objCommand.Dispose()
            End If
        End Try

    End Sub

    ''' <summary>This function tests if a column has a UDT or not.</summary>
    ''' <param name="Table">Name of the table to be tested</param>
    ''' <param name="Column">The Colum Name for the column to be tested.</param>
    ''' <param name="System_Type">The default system type for the column.</param>
    ''' <returns>String showing the name of the TYPE</returns>
    ''' <remarks></remarks>
    Private Function FindType(ByVal Table As String, ByVal Column As String, ByVal System_Type As String) As String
        Dim objRow As DataRow
        Dim myName As String = System_Type
        For Each objRow In objUDTDataTable.Rows
            ' The first matching row wins; with no match the system type passed in is returned.
            If objRow.Item("table_name") = Table AndAlso objRow.Item("column_name") = Column Then
                myName = objRow.Item("UDT_NAME")
                Exit For
            End If
        Next
        Return myName
    End Function

    ''' <summary>Tests if a given string is a keyword or not</summary>
    ''' <param name="KeyWord">The STring to be Tested</param>
    ''' <returns>Boolean Confirming if value is a KeyWord</returns>
    ''' <remarks></remarks>
    Private Function IsKeyWord(ByVal KeyWord As String) As Boolean
        If objKeyWordDataSet Is Nothing OrElse objKeyWordDataSet.Tables.Count = 0 OrElse objKeyWordDataSet.Tables(0).Rows.Count = 0 Then Return False
        Dim objRow As DataRow
        For Each objRow In objKeyWordDataSet.Tables(0).Rows
            ' Keywords compare without regard to case, so "select" matches a "SELECT" token.
            If UCase(objRow.Item("token")) = UCase(KeyWord) Then Return True
        Next
        Return False
    End Function

    ''' <summary>This function takes in a column name and cleans it up so it doesn't have any 
    ''' spacing, or any wierd characters that might be illegal, or not sutable for 
    ''' code of a class.</summary>
    ''' <param name="OldName"></param>
    ''' <returns>String with the error checked name</returns>
    ''' <remarks></remarks>
    Private Function MakeNameLegal(ByVal OldName As String, ByVal Prefix As String) As String
        Dim lcv As Integer
        Dim NewName As New System.Text.StringBuilder
        'Lets fix some trailing spaces
        OldName = OldName.Trim

        'Strip a leading @ this means its a prameter
        If OldName.StartsWith("@") = True Then
            ' Only one leading @ is removed, so "@@x" becomes "@x".
            OldName = OldName.Substring(1)
        End If

        'Loop through the length of the name and replace anything but letters, digits and @ with _
        For lcv = 0 To OldName.Length - 1
            ' An @ that is not leading is kept as is.
            If Asc(OldName.Substring(lcv, 1)) = 64 Then
                NewName.Append(OldName.Substring(lcv, 1))
            ElseIf Asc(OldName.Substring(lcv, 1)) > 47 AndAlso Asc(OldName.Substring(lcv, 1)) < 58 Then
                NewName.Append(OldName.Substring(lcv, 1))
            ElseIf Asc(OldName.Substring(lcv, 1)) > 96 AndAlso Asc(OldName.Substring(lcv, 1)) < 123 Then
                NewName.Append(OldName.Substring(lcv, 1))
            ElseIf Asc(OldName.Substring(lcv, 1)) > 64 AndAlso Asc(OldName.Substring(lcv, 1)) < 91 Then
                NewName.Append(OldName.Substring(lcv, 1))
            Else
                ' Spaces, underscores and non-ASCII characters all become "_", e.g. "Unit Price"
                ' gives "Unit_Price".
                NewName.Append("_")
            End If
        Next

        ' The prefix is added for a keyword or a leading digit, e.g. "@2nd Value" with prefix "P"
        ' gives "P2nd_Value". A name that is empty after trimming and removing the @ throws here
        ' on Substring.
        If IsKeyWord(NewName.ToString) OrElse (Asc(OldName.Substring(0, 1)) > 47 AndAlso Asc(OldName.Substring(0, 1)) < 58) Then
            Return Prefix & NewName.ToString
        Else
            Return NewName.ToString
        End If
    End Function

    Private Function MakeKeyWordLegal(ByVal strInfo As String) As String
        Dim lcv As Integer
        'Loop throug the string to verify legality (including starting with a number)
        For lcv = 0 To strInfo.Length - 1
            ' Only ASCII letters and digits pass; anything else, including "_", makes the whole
            ' name bracketed.
            If Asc(strInfo.Substring(lcv, 1)) > 47 AndAlso Asc(strInfo.Substring(lcv, 1)) < 58 Then
                'Fine
            ElseIf Asc(strInfo.Substring(lcv, 1)) > 96 AndAlso Asc(strInfo.Substring(lcv, 1)) < 123 Then
                'Fine
            ElseIf Asc(strInfo.Substring(lcv, 1)) > 64 AndAlso Asc(strInfo.Substring(lcv, 1)) < 91 Then
                'fine
            Else
                ' E.g. "Order Date" returns "[Order Date]".
                Return "[" & strInfo & "]"
            End If
        Next

        ' A first character that is not a letter also brackets the name, e.g. "2ndCol" gives
        ' "[2ndCol]". An empty string skips the loop and throws here on Substring.
        If Not (Asc(strInfo.Substring(0, 1)) > 96 AndAlso Asc(strInfo.Substring(0, 1)) < 123) AndAlso _
        Not (Asc(strInfo.Substring(0, 1)) > 64 AndAlso Asc(strInfo.Substring(0, 1)) < 91) Then
            Return "[" & strInfo & "]"
        End If

        'If they got through without a break, then return the field.
        Return strInfo
    End Function
#End Region
End Class
