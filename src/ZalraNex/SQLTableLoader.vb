' Reads SQL Server schema metadata into the inherited table and field collections, and builds a
' CREATE TABLE script for each table. The constructor fills four lookup DataTables from the system
' catalog and loads reserved tokens from KeyWords.xml. The caches hold identity columns,
' user-defined-type columns, systypes rows and per-column type codes, and every later lookup scans
' these cached rows. LoadTables walks the inherited table rows and calls LoadFields for each
' table, which resolves each column's type, flags and names against the caches. getScript then
' renders the script from the finished fields. Names are built two ways: _getTableNaming makes
' identifier-style names, and _getSafeName brackets names for use in SQL.
Imports ServersDLL.DataLayer
Imports System.Data.OleDb
Imports AddinsDLL
Imports System
Imports System.Text
Imports System.Windows.Forms
Imports ConnectionString
Public Class SQLTableLoader
    Inherits TableLoader
    ''' <summary>
    ''' These lookup caches are filled only during construction and are only read afterwards. Each
    ''' helper scans a whole table once per column it resolves.
    ''' </summary>
    Private identity_check As New DataTable
    Private UDT_check As New DataTable
    Private column_types As New DataTable
    Private KeyWordsSet As New DataSet
    ''' <summary>
    ''' Holds the systypes rows (name, xusertype, xtype). getColumnDataType maps a column's type
    ''' code to a type name through it.
    ''' </summary>
    Private UDTs As DataTable
    ''' <summary>
    ''' Every cache must be filled before LoadTables or LoadFields runs. A failed catalog query
    ''' propagates out of the constructor, so no loader is built. KeyWords.xml is read from the
    ''' application's startup folder, and IsKeyWord reads its first table's token column.
    ''' </summary>
    Public Sub New(ByVal ConnectionString As ConnectionString.ConnectionString, ByVal Highlighter As ServersDLL.HighLighter)
        MyBase.New(ConnectionString, Highlighter)
        populateidentity_check()
        populateUDT_check()

        UDTs = New DataTable
        Call populateUDT()

        KeyWordsSet.ReadXml(Application.StartupPath & "\KeyWords.xml")
    End Sub
    ''' <summary>
    ''' Keeps only identity columns, whose syscolumns status has bit 128 set. isIdentity matches
    ''' column names against these rows only.
    ''' </summary>
    Private Const identity_check_command As String = "select o.name as table_name,c.name column_name,c.status as column_status from sysobjects o inner join syscolumns c on o.id=c.id where c.status & 128 = 128"
    ''' <summary>
    ''' Feeds UDTs. Its xusertype column is matched against the code that getSysTypes returns.
    ''' </summary>
    Private Const get_system_types As String = "select name,xusertype,xtype from systypes"
    ''' <summary>
    ''' Lists user-table columns whose user type differs from their storage type, which are columns
    ''' declared with a user-defined type. getUDTtype returns UDT_NAME for them.
    ''' </summary>
    Private Const get_UDT_check_command As String = "select so.name as TABLE_NAME,sc.name as COLUMN_NAME,st.name as UDT_NAME from sysobjects so inner join syscolumns sc on so.id=sc.id inner join systypes st on sc.xusertype=st.xusertype Where sc.xtype<>sc.xusertype and so.type='U'"
    ''' <summary>
    ''' Feeds column_types with both type codes for every user-table column, keyed by table name and
    ''' column name.
    ''' </summary>
    Private Const get_column_types_command As String = "select so.name as TableName,sc.name as ColumnName,sc.xtype as xtype,sc.xusertype as xusertype from sysobjects so inner join syscolumns sc on so.id=sc.id Where so.xtype='U'"
    ''' <summary>
    ''' Builds a fresh TableCollection and assigns it to mTablesCollection only after every table is
    ''' done. An exception partway through leaves the previous collection in place.
    ''' </summary>
    Public Overrides Sub LoadTables()
        Dim tc As New TableCollection
        Dim cnt As Integer = 0
        For Each r As DataRow In mTables.Rows
            If r("TABLE_TYPE") = "TABLE" Then
                Dim Description As String
                If Not IsDBNull(r("DESCRIPTION")) Then
                    Description = r("DESCRIPTION")
                Else
                    Description = ""
                End If
                ' LoadFields gets the raw catalog name, while the Table gets the identifier-style
                ' name from _getTableNaming with prefix T.
                Dim tbl As New Table(mhighlighter, _getTableNaming(r("TABLE_NAME"), "T"), LoadFields(r("TABLE_NAME")), Description)
                ' Owner and CreateDate are read by column position, so a change in mTables
                ' column order silently changes them.
                tbl.Owner = r(1)
                tbl.CreateDate = r(7)
                ' SQLName must be set before getScript runs, because the script writes it after
                ' CREATE TABLE.
                tbl.SQLName = _getSafeName(r("TABLE_NAME"))
                tbl.Script = Me.getScript(tbl)
                tc.Add(tbl)
                tbl = Nothing
                cnt = cnt + 1
                ' Percent of all rows in mTables, views included, so the value can stay below
                ' 100. Example: 200 rows, 50th table gives 50 / 2 = 25.
                ReportLoadProgress(CInt(cnt / (mTables.Rows.Count / 100)))
            End If
        Next
        mTablesCollection = tc
    End Sub
    ''' <summary>
    ''' Reuses one command and one adapter for both queries by swapping CommandText. Fill opens and
    ''' closes the connection itself when it starts closed. The Finally block closes the connection
    ''' only if it is still open, then disposes the connection and the command.
    ''' </summary>
    Private Sub populateUDT()
        Dim da As OleDbDataAdapter

        Dim cmd As OleDbCommand
        Try
            cmd = New OleDbCommand(get_system_types, New OleDbConnection(mConnectionString.ConnectionString))
            da = New OleDbDataAdapter(cmd)
            da.Fill(UDTs)

            cmd.CommandText = get_column_types_command
            da.Fill(column_types)
        Catch ex As Exception
            Throw ex
        Finally
            If Not cmd Is Nothing Then
                If cmd.Connection.State = ConnectionState.Open Then
                    cmd.Connection.Close()
                End If
                cmd.Connection.Dispose()
                cmd.Dispose()
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Collects the columns of one table from the inherited mColumns rows, matched
    ''' case-insensitively on TABLE_NAME, in mColumns row order. The locals live outside the loop,
    ''' and each one is reassigned for every kept column before the Field is built.
    ''' </summary>
    Public Overloads Overrides Function LoadFields(ByVal TableName As String) As FieldCollection
        Dim fc As New FieldCollection
        Dim r As DataRow
        Dim ColumnName As String = ""
        Dim _SQLName As String = ""
        Dim columnDataType As String = ""
        Dim CharLength As Long = 0
        Dim NumericPrecision As Long = 0
        Dim NumericScale As Long = 0
        Dim DefaultValue As String = ""
        Dim IsNullable As Boolean = False
        Dim IsPK As Boolean = False
        Dim IsFKField As Boolean = False
        Dim IsIdentityField As Boolean = False
        Dim Description As String = ""
        Dim UserTypeName As String
        For Each r In mColumns.Rows
            If UCase(r("TABLE_NAME")) = TableName.ToUpper Then
                ColumnName = r("COLUMN_NAME")
                ' The type name is resolved from the cached catalog codes by raw table and column
                ' name.
                columnDataType = getColumnDataType(r("TABLE_NAME"), ColumnName, r("DATA_TYPE"), CharLength)
                ' This branch is empty, so sql_variant and timestamp columns produce no Field at
                ' all.
                If columnDataType = "sql_variant" OrElse columnDataType = "timestamp" Then
                Else
                    If Not IsDBNull(r("CHARACTER_MAXIMUM_LENGTH")) Then CharLength = r("CHARACTER_MAXIMUM_LENGTH") Else CharLength = 0
                    If Not IsDBNull(r("NUMERIC_PRECISION")) Then NumericPrecision = r("NUMERIC_PRECISION") Else NumericPrecision = 0
                    If Not IsDBNull(r("NUMERIC_SCALE")) Then NumericScale = r("NUMERIC_SCALE") Else NumericScale = 0
                    If Not IsDBNull(r("COLUMN_DEFAULT")) Then DefaultValue = r("COLUMN_DEFAULT") Else DefaultValue = ""
                    IsNullable = r("IS_NULLABLE")
                    ' Me. is required because the local IsPK shadows the inherited method of the
                    ' same name.
                    IsPK = Me.IsPK(TableName, r("COLUMN_NAME"))
                    IsFKField = IsFK(TableName, r("COLUMN_NAME"))
                    IsIdentityField = isIdentity(TableName, r("COLUMN_NAME"))
                    If Not IsDBNull(r("DESCRIPTION")) Then Description = r("DESCRIPTION") Else Description = ""
                    ' A column declared with a user-defined type gets that type's name here, and
                    ' every other column gets columnDataType back.
                    UserTypeName = getUDTtype(r("TABLE_NAME"), ColumnName, columnDataType)

                    ' ColumnName is replaced only after the lookups above, because they need the
                    ' raw catalog name.
                    ColumnName = _getTableNaming(r("COLUMN_NAME"), "C")
                    _SQLName = _getSafeName(r("COLUMN_NAME"))
                    Dim f As New Field(ColumnName, columnDataType, CharLength, NumericPrecision, NumericScale, DefaultValue, IsNullable, IsPK, IsIdentityField, IsFKField, Description, UserTypeName, _SQLName)
                    f.Table = _getTableNaming(TableName, "T")
                    SetFieldLengthBoundaries(f)
                    fc.Add(f)
                End If
            End If
        Next
        Return fc
    End Function
    ''' <summary>
    ''' Stores bounds as strings. Integer and money types get a value range, and sized string and
    ''' binary types get 0 to the declared length. text and ntext get fixed maxima, and decimal,
    ''' numeric, float, real and uniqueidentifier get "0" for both. Both date types get empty
    ''' strings, and any other type name falls to 0 to 2147483647. Matching is on the exact systypes
    ''' name in f.Type.
    ''' </summary>
    Private Sub SetFieldLengthBoundaries(ByRef f As Field)
        Select Case f.Type
            Case "tinyint"
                f.MinLength = "0"
                f.MaxLength = "255"
            Case "smallint"
                f.MinLength = "-32768"
                f.MaxLength = "32767"
            Case "int"
                f.MinLength = "-2147483648"
                f.MaxLength = "2147483647"
            Case "bigint"
                f.MinLength = "-9223372036854775807"
                f.MaxLength = "9223372036854775807"
            Case "decimal"
                f.MinLength = "0"
                f.MaxLength = "0"
            Case "float"
                f.MinLength = "0"
                f.MaxLength = "0"
            Case "smallmoney"
                f.MinLength = "-214748.3648"
                f.MaxLength = "214748.3647"
            Case "money"
                f.MinLength = "-922337203685477.5808"
                f.MaxLength = "922337203685477.5807"
            Case "real"
                f.MinLength = "0"
                f.MaxLength = "0"
            Case "numeric"
                f.MinLength = "0"
                f.MaxLength = "0"
            Case "binary"
                f.MinLength = "0"
                f.MaxLength = f.Length
            Case "varbinary"
                f.MinLength = "0"
                f.MaxLength = f.Length
            Case "bit"
                f.MinLength = "0"
                f.MaxLength = "1"
            Case "char"
                f.MinLength = "0"
                f.MaxLength = f.Length
            Case "nchar"
                f.MinLength = "0"
                f.MaxLength = f.Length
            Case "ntext"
                f.MinLength = "0"
                f.MaxLength = "1073741823"
            Case "nvarchar"
                f.MinLength = "0"
                f.MaxLength = f.Length
            Case "varchar"
                f.MinLength = "0"
                f.MaxLength = f.Length
            Case "text"
                f.MinLength = "0"
                f.MaxLength = "2147483647"
            Case "datetime"
                f.MinLength = ""
                f.MaxLength = ""
            Case "smalldatetime"
                f.MinLength = ""
                f.MaxLength = ""
            Case "uniqueidentifier"
                f.MinLength = "0"
                f.MaxLength = "0"
            Case "image"
                f.MinLength = "0"
                f.MaxLength = f.Length
            Case Else
                f.MinLength = "0"
                f.MaxLength = "2147483647"
        End Select
    End Sub
    ''' <summary>
    ''' Returns the systypes name for the resolved type code. Returns "unknown" when the column
    ''' is not in column_types, and Nothing when the code has no systypes row.
    ''' </summary>
    Private Function getColumnDataType(ByVal TableName As String, ByVal ColumnName As String, ByVal DataType As String, ByVal Length As String) As String
        ' getSysTypes returns 0 for a column it cannot find, and that zero leads to "unknown".
        Dim xtype As Integer = getSysTypes(TableName, ColumnName)
        If xtype > 0 Then
            ' The first systypes row whose xusertype equals the code supplies the name.
            For Each row As DataRow In UDTs.Rows
                If row("xusertype") = xtype Then Return row("name")
            Next
        Else : Return "unknown"
        End If
    End Function
    ''' <summary>
    ''' Both branches return a value equal to xtype, so a column declared with a user-defined type
    ''' resolves to its base storage type code. The UDT name is found separately by getUDTtype. A
    ''' column that is not found returns the Integer default, 0.
    ''' </summary>
    Private Function getSysTypes(ByVal TableName As String, ByVal ColumnName As String) As Integer
        For Each row As DataRow In column_types.Rows
            If row("TableName") = TableName AndAlso row("ColumnName") = ColumnName Then
                If row("xusertype") = row("xtype") Then
                    Return CInt(row("xusertype"))
                Else
                    Return CInt(row("xtype"))
                End If
            End If
        Next
    End Function
    ''' <summary>
    ''' Example: a non-nullable nvarchar field named Name with length 50 and no default adds a tab,
    ''' "Name nvarchar (50) NOT NULL, " and a line break. The last field's trailing comma and line
    ''' break are cut before the closing parenthesis. A table with no fields yields only the header
    ''' line, "(", an empty line and ")".
    ''' </summary>
    Private Function getScript(ByVal tbl As Table) As String
        Dim data As String = "CREATE TABLE "
        data += tbl.SQLName & vbCrLf & "(" & vbCrLf
        Dim f As Field
        For Each f In tbl.Fields
            ' Length-bound types get "(length)", decimal and numeric get "(precision,scale)",
            ' and other types get no suffix.
            data += vbTab & f.SQLName & " " & f.Type
            Select Case f.Type
                Case "char", "varchar", "nchar", "nvarchar", "binary", "varbinary"
                    data += " (" & f.Length.ToString & ")"
                Case "decimal", "numeric"
                    data += " (" & f.Precision.ToString & "," & f.Scale.ToString & ")"
            End Select
            If f.IsNullable Then
                data += " NULL"
            Else
                data += " NOT NULL"
            End If
            ' This string comparison is true for any non-empty default, and the default is
            ' appended exactly as stored.
            If f.DefaultValue > "" Then
                data += " DEFAULT " & f.DefaultValue
            End If
            If f.IsPrimaryKey Then
                data += " PRIMARY KEY "
            End If
            data += ", " & vbCrLf
        Next
        If data.EndsWith(", " & vbCrLf) Then data = data.Substring(0, Len(data) - Len(", " & vbCrLf))
        data += vbCrLf & ")" & vbCrLf
        Return data
    End Function
    ''' <summary>
    ''' True only when the table and column pair appears in identity_check.
    ''' </summary>
    Private Function isIdentity(ByVal TableName As String, ByVal ColumnName As String) As Boolean
        Dim r As DataRow
        isIdentity = False
        For Each r In identity_check.Rows
            If r("table_name") = TableName AndAlso r("column_name") = ColumnName Then Return True
        Next
    End Function
    Private Function getUDTtype(ByVal TableName As String, ByVal ColumnName As String, ByVal DefaultType As String) As String
        ' Starting with the resolved type name as the result means a column absent from UDT_check
        ' keeps that name.
        getUDTtype = DefaultType
        Dim r As DataRow
        For Each r In UDT_check.Rows
            If r("table_name") = TableName AndAlso r("column_name") = ColumnName Then Return r("UDT_NAME")
        Next
    End Function
    ''' <summary>
    ''' Fills identity_check. Any failure is rethrown to the constructor after the Finally block
    ''' disposes the connection and command.
    ''' </summary>
    Private Sub populateidentity_check()
        Dim da As OleDbDataAdapter
        Dim cmd As OleDbCommand
        Try
            cmd = New OleDbCommand(identity_check_command, New OleDbConnection(mConnectionString.ConnectionString))
            da = New OleDbDataAdapter(cmd)
            da.Fill(identity_check)
        Catch ex As Exception
            Throw ex
        Finally
            If Not cmd Is Nothing Then
                If cmd.Connection.State = ConnectionState.Open Then
                    cmd.Connection.Close()
                End If
                cmd.Connection.Dispose()
                cmd.Dispose()
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Fills UDT_check with the same open, fill and dispose pattern as populateidentity_check.
    ''' </summary>
    Private Sub populateUDT_check()
        Dim da As OleDbDataAdapter
        Dim cmd As OleDbCommand
        Try
            cmd = New OleDbCommand(get_UDT_check_command, New OleDbConnection(mConnectionString.ConnectionString))
            da = New OleDbDataAdapter(cmd)
            da.Fill(UDT_check)
        Catch ex As Exception
            Throw ex
        Finally
            If Not cmd Is Nothing Then
                If cmd.Connection.State = ConnectionState.Open Then
                    cmd.Connection.Close()
                End If
                cmd.Connection.Dispose()
                cmd.Dispose()
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Matches case-insensitively against the token column of the first table loaded from
    ''' KeyWords.xml. A missing or empty keyword table makes every name a non-keyword.
    ''' </summary>
    Private Function IsKeyWord(ByVal sField As String) As Boolean
        If KeyWordsSet Is Nothing OrElse KeyWordsSet.Tables.Count = 0 OrElse KeyWordsSet.Tables(0).Rows.Count = 0 Then Return False
        Dim r As DataRow
        For Each r In KeyWordsSet.Tables(0).Rows
            If UCase(r("token")) = UCase(sField) Then Return True
        Next
        Return False
    End Function
    ''' <summary>
    ''' Trims the name, keeps ASCII digits (48-57), upper-case letters (65-90) and lower-case
    ''' letters (97-122), and turns every other character into an underscore, spaces and accented
    ''' letters included. The prefix is added when the cleaned name is a keyword or the trimmed name
    ''' starts with a digit. Examples: "Order Details" with T gives "Order_Details", and "1st" with
    ''' C gives "C1st". An empty or all-blank name throws at the first-character check.
    ''' </summary>
    Private Function _getTableNaming(ByVal sField As String, ByVal sPrefix As String) As String
        Dim s As New StringBuilder
        Dim i As Integer

        sField = sField.Trim
        For i = 0 To sField.Length - 1
            If (Asc(sField.Substring(i, 1)) > 47 AndAlso Asc(sField.Substring(i, 1)) < 58) _
            OrElse (Asc(sField.Substring(i, 1)) > 96 AndAlso Asc(sField.Substring(i, 1)) < 123) _
            OrElse (Asc(sField.Substring(i, 1)) > 64 AndAlso Asc(sField.Substring(i, 1)) < 91) Then
                s.Append(sField.Substring(i, 1))
            Else : s.Append("_")
            End If
        Next
        If IsKeyWord(s.ToString) _
        OrElse (Asc(sField.Substring(0, 1)) > 47 AndAlso Asc(sField.Substring(0, 1)) < 58) Then
            Return sPrefix & s.ToString
        Else
            Return s.ToString
        End If
    End Function
    ''' <summary>
    ''' Returns the name unchanged only when every character is an ASCII letter or digit and the
    ''' first character is a letter. Otherwise it wraps the name in square brackets. Unlike
    ''' _getTableNaming, it neither trims nor checks keywords. Examples: "Orders" stays as it is,
    ''' while "Order Details" and "1st" become "[Order Details]" and "[1st]".
    ''' </summary>
    Private Function _getSafeName(ByVal sField As String) As String
        Dim i As Integer
        For i = 0 To sField.Length - 1
            If (Asc(sField.Substring(i, 1)) > 47 AndAlso Asc(sField.Substring(i, 1)) < 58) _
            OrElse (Asc(sField.Substring(i, 1)) > 96 AndAlso Asc(sField.Substring(i, 1)) < 123) _
            OrElse (Asc(sField.Substring(i, 1)) > 64 AndAlso Asc(sField.Substring(i, 1)) < 91) Then
            Else : Return "[" & sField & "]"
            End If
        Next

        ' This check is reached only when every character passed. A leading digit still needs
        ' brackets, so the first character must be a letter.
        If (Asc(sField.Substring(0, 1)) > 96 AndAlso Asc(sField.Substring(0, 1)) < 123) _
            OrElse (Asc(sField.Substring(0, 1)) > 64 AndAlso Asc(sField.Substring(0, 1)) < 91) Then
        Else : Return "[" & sField & "]"
        End If
        Return sField
    End Function
End Class
