Imports System
Imports System.Data
Imports System.Xml
Imports System.Windows.Forms
Imports ServersDLL

Public Class SQLViewLoader
    Inherits ViewLoader
    ''' <summary>
    ''' Catalog query listing each table and column whose syscolumns status has the 128 bit set.
    ''' _OptimisticColumn searches its result, and FieldCollection stores that answer as the field's
    ''' identity flag.
    ''' </summary>
    Private Const CmdStr As String = "select o.name as table_name,c.name column_name,c.status as column_status from sysobjects o " & _
                                                           "inner join syscolumns c on o.id=c.id where c.status & 128 = 128"
    ''' <summary>
    ''' Catalog query listing every view column with its xtype and xusertype codes. _ColumnDataType
    ''' scans it for a column's type code.
    ''' </summary>
    Private Const ColCmdStr As String = "select so.name as TableName,sc.name as ColumnName,sc.xtype as xtype," & _
                              "sc.xusertype as xusertype from sysobjects so inner join syscolumns sc on so.id=sc.id Where so.xtype='V'"
    Private SqlStrHelpText As String = "exec sp_helptext '@@viewname@@'"
    Private Const SysTypesCmdStr As String = "select name,xusertype,xtype from systypes"
    ''' <summary>
    ''' Only columns whose xtype differs from xusertype produce a row, so columns of built-in types
    ''' have no user type name here.
    ''' </summary>
    Private Const UDTSqlStr As String = "select so.name as TABLE_NAME,sc.name as COLUMN_NAME,st.name as UDT_NAME from sysobjects so inner join syscolumns sc on so.id=sc.id inner join systypes st on sc.xusertype=st.xusertype Where sc.xtype<>sc.xusertype and so.type='V'"
    Private mTabSchema As New DataTable
    Private RowColumnsOptSchema As New DataTable
    ''' <summary>
    ''' Filled from KeyWords.xml. IsReservedSQLKeyWord reads only the "token" column of its first
    ''' table.
    ''' </summary>
    Private ds As DataSet = New DataSet
    Private mTypesSchema As New DataTable
    ''' <summary>
    ''' Declared without New; the constructor creates it just before LoadTypeSchema fills it.
    ''' </summary>
    Private mTypeSchema As DataTable
    Private UDTSchema As New DataTable


    ''' <summary>
    ''' Each Load helper opens its own connection from oConnectionString. The schema reads here
    ''' share the local connection, which is closed before the keyword file is read.
    ''' </summary>
    Public Sub New(ByVal ConnectionString As ConnectionString.ConnectionString, ByVal HighLighter As ServersDLL.HighLighter)
        MyBase.New(ConnectionString, HighLighter)

        Dim connect As New OleDb.OleDbConnection(ConnectionString.ConnectionString)
        connect.Open()
        mTabSchema = connect.GetOleDbSchemaTable(OleDb.OleDbSchemaGuid.Tables, Nothing)
        oColumns = connect.GetOleDbSchemaTable(OleDb.OleDbSchemaGuid.Columns, Nothing)
        LoadRowColumnOptSchema()
        LoadUDTSchema()
        mTypeSchema = New DataTable
        LoadTypeSchema()
        connect.Close()
        ' The path is the application folder plus a fixed file name; if the file cannot be read,
        ' the constructor throws.
        ds.ReadXml(Application.StartupPath + "\KeyWords.xml")
    End Sub

    ''' <summary>
    ''' idx counts every schema row, views or not, so progress reaches 100 at the last row. For
    ''' example, with 50 rows the 10th row reports 10 / (50 / 100) = 20.
    ''' </summary>
    Public Overrides Sub LoadViews()
        Dim idx As Integer
        For Each row As DataRow In mTabSchema.Rows
            If row("TABLE_TYPE") = "VIEW" Then
                Dim Description As String
                If Not IsDBNull(row("DESCRIPTION")) Then
                    Description = row("DESCRIPTION")
                Else
                    Description = ""
                End If
                Dim view As DataLayer.View = New DataLayer.View(oHighlighter, _
                            GetValidName(CStr(row("TABLE_NAME")), "T"), _
                                        GetViewDDL(CStr(row("TABLE_SCHEMA")) & "." & CStr(row("TABLE_NAME"))), Description, _
                                            FieldCollection(CStr(row("TABLE_NAME"))))
                ' Owner and CreateDate are read by column position 1 and 7 rather than by name, so
                ' they depend on the column order of the provider's schema table.
                view.Owner = CStr(row(1))
                view.CreateDate = row(7)
                view.SQLName = GetSQLName(row("TABLE_NAME"))
                oViewColl.Add(view)
                view = Nothing
            End If
            idx += 1
            ReportLoadProgress(idx / (mTabSchema.Rows.Count / 100))
        Next
    End Sub

    ''' <summary>
    ''' Returns True at the first row whose table and column names both match the arguments, and
    ''' False if no row matches.
    ''' </summary>
    Private Function _OptimisticColumn(ByVal TableName As String, ByVal ColumnName As String) As Boolean
        Dim row As DataRow
        For Each row In RowColumnsOptSchema.Rows
            If row("table_name") = TableName AndAlso row("column_name") = ColumnName Then
                Return True
            End If
        Next
        Return False
    End Function


    ''' <summary>
    ''' The Finally block closes the connection if Fill left it open, then disposes the connection
    ''' and the command. CmdObj is Nothing only if building the command failed.
    ''' </summary>
    Private Sub LoadRowColumnOptSchema()
        Dim adapt As OleDb.OleDbDataAdapter
        Dim CmdObj As OleDb.OleDbCommand
        Try
            CmdObj = New OleDb.OleDbCommand(CmdStr, New OleDb.OleDbConnection(oConnectionString.ConnectionString))
            adapt = New OleDb.OleDbDataAdapter(CmdObj)
            adapt.Fill(RowColumnsOptSchema)
        Catch ex As Exception
            Throw ex
        Finally
            If Not (CmdObj Is Nothing) Then
                If CmdObj.Connection.State = ConnectionState.Open Then
                    CmdObj.Connection.Close()
                End If
                CmdObj.Connection.Dispose()
                CmdObj.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Returns UDT_NAME from the first matching row, or DefaultName when none matches. A built-in
    ''' column has no row, so FieldCollection gets back its resolved type name.
    ''' </summary>
    Private Function ViewColumnUDTName(ByVal TableName As String, ByVal ColumnName As String, ByVal DefaultName As String) As String
        Dim row As DataRow
        Dim Result As String = DefaultName
        For Each row In UDTSchema.Rows
            If row("table_name") = TableName AndAlso row("column_name") = ColumnName Then
                Result = CStr(row("UDT_NAME"))
                Exit For
            End If
        Next
        Return Result
    End Function
    Private Sub LoadUDTSchema()
        Dim adapt As OleDb.OleDbDataAdapter
        Dim CmdObj As OleDb.OleDbCommand
        Try
            CmdObj = New OleDb.OleDbCommand(UDTSqlStr, New OleDb.OleDbConnection(oConnectionString.ConnectionString))
            adapt = New OleDb.OleDbDataAdapter(CmdObj)
            adapt.Fill(UDTSchema)
        Catch ex As Exception
            Throw ex
        Finally
            If Not (CmdObj Is Nothing) Then
                If CmdObj.Connection.State = ConnectionState.Open Then
                    CmdObj.Connection.Close()
                End If
                CmdObj.Connection.Dispose()
                CmdObj.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Either branch returns the xtype value. When no row matches, the function ends without a
    ''' Return, so it yields 0, which ConvertAllXType treats as "unknown".
    ''' </summary>
    Private Function _ColumnDataType(ByVal TableName As String, ByVal ColumnName As String) As Integer
        Dim row As DataRow
        For Each row In mTypesSchema.Rows
            If row("TableName") = TableName AndAlso row("ColumnName") = ColumnName Then
                If row("xusertype") = row("xtype") Then
                    Return row("xusertype")
                Else
                    Return row("xtype")
                End If
            End If
        Next
    End Function


    ''' <summary>
    ''' Looks up the code from _ColumnDataType among the systypes rows by xusertype and returns that
    ''' row's name. A code of 0 gives "unknown". A positive code with no matching systypes row gives
    ''' Nothing.
    ''' </summary>
    Private Function ConvertAllXType(ByVal TableName As String, ByVal ColumnName As String, ByVal DataType As String, ByVal ColumnSize As String) As String
        Dim row As DataRow
        Dim XType As Integer = _ColumnDataType(TableName, ColumnName)
        If XType > 0 Then
            For Each row In mTypeSchema.Rows
                If row("xusertype") = XType Then
                    Return CStr(row("name"))
                End If
            Next
        Else
            Return "unknown"
        End If
        Return Nothing
    End Function

    Private Sub LoadTypeSchema()
        Dim adapt As OleDb.OleDbDataAdapter
        Dim CmdObj As OleDb.OleDbCommand
        Try
            CmdObj = New OleDb.OleDbCommand(SysTypesCmdStr, New OleDb.OleDbConnection(oConnectionString.ConnectionString))
            adapt = New OleDb.OleDbDataAdapter(CmdObj)
            adapt.Fill(mTypeSchema)
            ' The adapter keeps the same command object, so changing CommandText makes the second
            ' Fill run the view-column query into mTypesSchema.
            CmdObj.CommandText = ColCmdStr
            adapt.Fill(mTypesSchema)
        Catch ex As Exception
            Throw ex
        Finally
            If Not (CmdObj Is Nothing) Then
                If CmdObj.Connection.State = ConnectionState.Open Then
                    CmdObj.Connection.Close()
                End If
                CmdObj.Connection.Dispose()
                CmdObj.Dispose()
            End If
        End Try
    End Sub
    Private Function FieldCollection(ByVal TableName As String) As DataLayer.FieldCollection
        Dim ColumnSize As Long
        Dim dColumnPrecision As Long
        Dim dColumnScale As Long
        Dim FieldColl As New DataLayer.FieldCollection
        For Each row As DataRow In oColumns.Rows
            ' Both names are upper-cased, so the match ignores case.
            If UCase(row("TABLE_NAME")) = TableName.ToUpper Then
                Dim stDataType As String
                Dim stcolumnName As String
                Dim UserTypeName As String
                Dim Description As String
                Dim stSQLName As String
                stcolumnName = CStr(row("COLUMN_NAME"))
                stDataType = ConvertAllXType(CStr(row("TABLE_NAME")), stcolumnName, CStr(row("DATA_TYPE")), CStr(ColumnSize))
                ' Columns whose resolved type is sql_variant or timestamp get no Field.
                If stDataType <> "sql_variant" AndAlso stDataType <> "timestamp" Then
                    Dim blnNullAble As Boolean
                    Dim blnIsPrimaryKey As Boolean
                    Dim blnIsIdentity As Boolean
                    Dim blnIsForeignKey As Boolean
                    If Not IsDBNull(row("CHARACTER_MAXIMUM_LENGTH")) Then
                        ColumnSize = CLng(row("CHARACTER_MAXIMUM_LENGTH"))
                    Else
                        ' Assigning Nothing to a Long stores 0, so a missing length, precision or
                        ' scale reaches the Field as 0.
                        ColumnSize = Nothing
                    End If
                    If Not IsDBNull(row("NUMERIC_PRECISION")) Then
                        dColumnPrecision = CLng(row("NUMERIC_PRECISION"))
                    Else
                        dColumnPrecision = Nothing
                    End If
                    If Not IsDBNull(row("NUMERIC_SCALE")) Then
                        dColumnScale = CLng(row("NUMERIC_SCALE"))
                    Else
                        dColumnScale = Nothing
                    End If
                    If Not IsDBNull(row("DESCRIPTION")) Then
                        Description = CStr(row("DESCRIPTION"))
                    Else
                        Description = ""
                    End If
                    blnNullAble = CBool(row("IS_NULLABLE"))


                    blnIsPrimaryKey = IsPrimaryKey(TableName, CStr(row("COLUMN_NAME")))
                    blnIsForeignKey = IsForeignKey(TableName, CStr(row("COLUMN_NAME")))
                    blnIsIdentity = _OptimisticColumn(TableName, CStr(row("COLUMN_NAME")))
                    stDataType = ConvertAllXType(CStr(row("TABLE_NAME")), _
                                                    stcolumnName, stDataType, CStr(ColumnSize))

                    ' When no user type row exists, this falls back to the resolved built-in type
                    ' name.
                    UserTypeName = ViewColumnUDTName(CStr(row("TABLE_NAME")), _
                                                stcolumnName, stDataType)
                    ' The SQL name must be taken from the raw column name before the next line
                    ' replaces stcolumnName with its sanitized form.
                    stSQLName = GetSQLName(stcolumnName)
                    stcolumnName = GetValidName(stcolumnName, "C")
                    Dim Field As New DataLayer.Field( _
                           stcolumnName, _
                           stDataType, _
                           ColumnSize, _
                           dColumnPrecision, _
                           dColumnScale, _
                           "", _
                           blnNullAble, _
                           blnIsPrimaryKey, _
                           blnIsIdentity, _
                           blnIsForeignKey, _
                           Description, _
                           UserTypeName, _
                           stSQLName)

                    ' The table name passes through the same "T" prefix rule used for the view's
                    ' own name in LoadViews.
                    Field.Table = GetValidName(TableName, "T")
                    FieldColl.Add(Field)
                End If
            End If
        Next
        Return FieldColl
    End Function
    ''' <summary>
    ''' sp_helptext returns the definition split over rows of a Text column, and the rows are joined
    ''' in order. If no rows come back, DDL is never assigned and the function returns Nothing.
    ''' </summary>
    Private Function GetViewDDL(ByVal ObjName As String) As String
        Dim CmdObj As OleDb.OleDbCommand
        Dim DDL As String
        Dim Adapt As OleDb.OleDbDataAdapter
        Dim Obj As New DataTable
        Try
            CmdObj = New OleDb.OleDbCommand(SqlStrHelpText.Replace("@@viewname@@", Replace(ObjName, "'", "''")), _
                                   New OleDb.OleDbConnection(oConnectionString.ConnectionString))
            Adapt = New OleDb.OleDbDataAdapter(CmdObj)
            Adapt.Fill(Obj)
            For Each row As DataRow In Obj.Rows
                DDL += row("Text")
            Next
            Return DDL
        Catch ex As Exception
            Throw ex
        Finally
            If Not (CmdObj Is Nothing) Then
                If CmdObj.Connection.State = ConnectionState.Open Then
                    CmdObj.Connection.Close()
                End If
                CmdObj.Connection.Dispose()
                CmdObj.Dispose()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Returns False when no keyword table or rows were loaded. The comparison upper-cases both
    ''' sides, so "select" matches "SELECT".
    ''' </summary>
    Private Function IsReservedSQLKeyWord(ByVal KeyWord As String) As Boolean
        If ds Is Nothing OrElse ds.Tables.Count = 0 OrElse ds.Tables(0).Rows.Count = 0 Then
            Return False
        End If
        For Each row As DataRow In ds.Tables(0).Rows
            If UCase(row("token")) = UCase(KeyWord) Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Trims the value, then replaces every character that is not an ASCII digit or letter with an
    ''' underscore. It prefixes the result when the result is a keyword or the trimmed value starts
    ''' with a digit. For example, "1st Qtr" becomes "1st_Qtr" and then "T1st_Qtr". An empty or
    ''' all-blank value makes Substring(0, 1) throw.
    ''' </summary>
    Private Function GetValidName(ByVal Value As String, ByVal Prefix As String) As String
        Dim idx As Integer
        Dim sb As New System.Text.StringBuilder
        Value = Value.Trim
        For idx = 0 To Value.Length - 1
            If (Asc(Value.Substring(idx, 1)) > 47 AndAlso Asc(Value.Substring(idx, 1)) < 58) OrElse _
            (Asc(Value.Substring(idx, 1)) > 96 AndAlso Asc(Value.Substring(idx, 1)) < 123) OrElse _
            (Asc(Value.Substring(idx, 1)) > 64 AndAlso Asc(Value.Substring(idx, 1)) < 91) Then
                sb.Append(Value.Substring(idx, 1))
            Else
                sb.Append("_")
            End If
        Next
        If IsReservedSQLKeyWord(sb.ToString) OrElse (Asc(Value.Substring(0, 1)) > 47 AndAlso _
                                                    Asc(Value.Substring(0, 1)) < 58) Then
            Return Prefix + sb.ToString
        End If
        Return sb.ToString

    End Function


    ''' <summary>
    ''' idx is still 0 here, so this first test checks that the name starts with an ASCII letter.
    ''' </summary>
    Private Function GetSQLName(ByVal Name As String) As String
        Dim idx As Integer
        If Not ((Asc(Name.Substring(idx, 1)) > 96 AndAlso Asc(Name.Substring(idx, 1)) < 123) OrElse Asc(Name.Substring(idx, 1)) > 64 AndAlso _
                                                Asc(Name.Substring(idx, 1)) < 91) Then
            Return "[" + Name + "]"
        End If
        ' Any character that is not an ASCII letter or digit brackets the whole name. For example,
        ' "Order Date" and "_id" become "[Order Date]" and "[_id]", while "OrderDate" is returned
        ' unchanged. Keywords are not checked here.
        For idx = 0 To Name.Length - 1
            If (Asc(Name.Substring(idx, 1)) > 47 AndAlso Asc(Name.Substring(idx, 1)) < 58) OrElse _
            (Asc(Name.Substring(idx, 1)) > 96 AndAlso Asc(Name.Substring(idx, 1)) < 123) OrElse _
            (Asc(Name.Substring(idx, 1)) > 64 AndAlso Asc(Name.Substring(idx, 1)) < 91) Then
            Else
                Return "[" + Name + "]"
            End If
        Next
        Return Name
    End Function

End Class
