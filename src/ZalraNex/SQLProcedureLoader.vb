' Loads stored procedure definitions from a SQL Server database over OLE DB and turns each one
' into a StoredProc holding its name, creation date, owner, source text and parameters. The
' constructor fills four in-memory tables once, from the catalog views and the OLE DB parameter
' schema. LoadProcedures then builds every procedure from those cached tables. It only goes back
' to the server for per-parameter type lookups on character types.
Imports ConnectionString
Imports ServersDLL
Imports System.Data.OleDb

Public Class SQLProcedureLoader
    Inherits ProcedureLoader

    Private _UDTParamsDT As New DataTable
    Private _ProceduresDT As New DataTable
    Private _SrcText As New DataTable

    Private Const SrcTextCmdText As String = "select so.name,sc.text from sysobjects so inner join syscomments sc on so.id=sc.id where so.xtype='X' or so.xtype='P'"
    Private Const ProceduresCmdText As String = "select so.name AS PROCEDURE_NAME,so.crdate,su.name as USER_NAME from sysobjects so inner join sysusers su on so.uid=su.uid where xtype='X' or xtype='P' and category<>2 order by so.name asc"
    Private Const ColumnTypeCmdText As String = "select so.name as TableName,sc.name as ColumnName,sc.xtype as TypeID from sysobjects so inner join syscolumns sc on so.id=sc.id Where sc.name = ?"
    Private Const UDTParamsCmdText As String = "select so.name as TABLE_NAME,sc.name as COLUMN_NAME,st.name as UDT_NAME from sysobjects so inner join syscolumns sc on so.id=sc.id inner join systypes st on sc.xusertype=st.xusertype Where sc.xtype<>sc.xusertype and so.type='P'"


    ''' <summary>
    ''' Order matters here: oConnectionString is assigned before the loader methods run, because
    ''' each of them opens its own connection from it. The connection opened here is used only for
    ''' the OLE DB parameter schema query.
    ''' </summary>
    Public Sub New(ByVal ConnectionString As ConnectionString.ConnectionString, ByVal Highlighter As HighLighter)
        MyBase.New(ConnectionString, Highlighter)

        Dim MyConnection As OleDbConnection = New OleDbConnection(ConnectionString.ConnectionString)
        oConnectionString = ConnectionString
        MyConnection.Open()

        LoadProceduresMetadata()

        oParams = MyConnection.GetOleDbSchemaTable(OleDbSchemaGuid.Procedure_Parameters, Nothing)

        LoadSCDText()

        LoadUDTParams()

        MyConnection.Close()

    End Sub



    ''' <summary>
    ''' Builds one StoredProc per row of _ProceduresDT, so oProcs ends up in ascending name order.
    ''' The constructor must have filled the cached tables first.
    ''' </summary>
    Public Overrides Sub LoadProcedures()

        Dim Proc As ServersDLL.DataLayer.StoredProc
        Dim Ctr As Integer

        For Each Row As DataRow In _ProceduresDT.Rows
            Proc = New ServersDLL.DataLayer.StoredProc(oHighlighter, Row("PROCEDURE_NAME"), GetSSource(Row("PROCEDURE_NAME")), GenerateParameters(Row("PROCEDURE_NAME")), "")
            Proc.CreateDate = Row("crdate")
            Proc.Owner = Row("USER_NAME")
            oProcs.Add(Proc)
            Proc = Nothing
            Ctr += 1


            ' Reports a percentage. For example, with 50 rows the tenth row gives 10 / (50 / 100)
            ' = 20. When there are no rows the loop body never runs, so no division happens.
            Me.ReportLoadProgress(Ctr / (_ProceduresDT.Rows.Count / 100))


        Next


    End Sub
    ''' <summary>
    ''' Drops everything from the first ";" onward, so "name;1" and "name" both match the plain name
    ''' in _SrcText. Returns an empty string when no source rows match.
    ''' </summary>
    Private Function GetSSource(ByVal S As String) As String
        Dim SArr() As String
        Dim Result As String = ""
        SArr = S.Split(";")
        S = SArr(0)

        ' Long procedure text is stored across several syscomments rows. They are joined in the
        ' order the rows were filled, which is their colid order.
        For Each Row As DataRow In _SrcText.Rows
            If Row("name") = S Then
                Result = Result + Row("text")
            End If
        Next

        Return Result
    End Function


    ''' <summary>
    ''' Caches the name and text of every matching syscomments row. The rows are ordered by colid so
    ''' that GetSSource can rebuild long definitions by simple concatenation.
    ''' </summary>
    Private Sub LoadSCDText()

        Dim Cmd As OleDbCommand
        Dim DA As OleDbDataAdapter

        Try
            ' Fill opens the closed connection and closes it again. The Finally block still closes
            ' it if it is open and disposes it.
            Cmd = New OleDbCommand("select so.name,sc.text from sysobjects so inner join syscomments sc on so.id=sc.id where so.xtype='X' or so.xtype='P' order by sc.colid", New OleDbConnection(oConnectionString.ConnectionString))

            DA = New OleDbDataAdapter(Cmd)
            DA.Fill(_SrcText)

        Catch ex As Exception
            Throw ex
        Finally
            If Cmd Is Nothing = False Then
                If Cmd.Connection.State = ConnectionState.Open Then
                    Cmd.Connection.Close()
                End If
                Cmd.Connection.Dispose()
                Cmd.Dispose()
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Caches each procedure's name, creation date and owning user. LoadProcedures reads these rows
    ''' as PROCEDURE_NAME, crdate and USER_NAME.
    ''' </summary>
    Private Sub LoadProceduresMetadata()

        Dim Cmd As OleDbCommand
        Dim DA As OleDbDataAdapter

        Try
            Cmd = New OleDbCommand("select so.name AS PROCEDURE_NAME,so.crdate,su.name as USER_NAME from sysobjects so inner join sysusers su on so.uid=su.uid where xtype='X' or xtype='P' and category<>2 order by so.name asc", New OleDbConnection(oConnectionString.ConnectionString))

            DA = New OleDbDataAdapter(Cmd)
            DA.Fill(_ProceduresDT)

        Catch ex As Exception
            Throw ex
        Finally
            If Cmd Is Nothing = False Then
                If Cmd.Connection.State = ConnectionState.Open Then
                    Cmd.Connection.Close()
                End If
                Cmd.Connection.Dispose()
                Cmd.Dispose()
            End If
        End Try

    End Sub
    ''' <summary>
    ''' Scans the whole schema parameter table once per procedure and keeps the rows whose name,
    ''' with its ";" suffix removed, equals ProcedureName. The parameters are added in the order the
    ''' schema table returns them.
    ''' </summary>
    Private Function GenerateParameters(ByVal ProcedureName As String) As ServersDLL.DataLayer.ParametersCollection
        '**************************************************************************************************************************************
        'This very cool method grabs all of the parameters for an input stored procedure, and places them in a
        'parameters collection object to be used in the creation of the stored procedure at the destination server.
        '**************************************************************************************************************************************

        Dim Params As New ServersDLL.DataLayer.ParametersCollection
        Dim Param As ServersDLL.DataLayer.Parameters
        Dim ParamSize As Long
        Dim Ary() As String

        For Each Row As DataRow In oParams.Rows

            If Not IsDBNull(Row("PROCEDURE_NAME")) Then
                Ary = Split(Row("PROCEDURE_NAME"), ";")
            Else
                ' A null schema name becomes an empty string, so it can only match an empty
                ' ProcedureName.
                ReDim Ary(0)
                Ary(0) = ""
            End If

            If Ary(0) = ProcedureName Then

                ' A null length, as for non-character types, is stored as a size of 0.
                If Not IsDBNull(Row("CHARACTER_MAXIMUM_LENGTH")) Then
                    ParamSize = Row("CHARACTER_MAXIMUM_LENGTH")
                Else
                    ParamSize = 0
                End If
                Dim TN As String
                TN = Row("TYPE_NAME")
                ' The type is first corrected from syscolumns and then, in GetUDTName, replaced by
                ' a user-defined type name when one is recorded for the parameter.
                TN = GetValidDataTypeForServer(Ary(0), Row("PARAMETER_NAME"), TN, ParamSize)


                Dim sUDT As String
                sUDT = GetUDTName(Ary(0), Row("PARAMETER_NAME"), TN)

                Param = New ServersDLL.DataLayer.Parameters(Row("PARAMETER_NAME"), TN, ParamSize, Row("IS_NULLABLE"), "", sUDT, Row("PARAMETER_NAME"))
                Param.Table = ProcedureName
                Params.Add(Param)

            End If

        Next

        Return Params

    End Function


    ''' <summary>
    ''' Only varchar, nvarchar, char and nchar are checked against the server; every other type name
    ''' is returned unchanged with no query. TableName receives the procedure name, because
    ''' procedure parameters appear in syscolumns under the procedure's sysobjects row.
    ''' </summary>
    Private Function GetValidDataTypeForServer(ByVal TableName As String, ByVal FieldName As String, ByVal CurrentFieldType As String, ByVal ApproxFieldSize As String) As String
        '****************************************************************************************************************
        'This method analyzes the target type for a given field.
        'If the type or value contained in any of the below types is "MAX" in the complete schema name,
        'then the target datatype must be a non max type, else an error will occur while attempting to place the
        'column in the destination table.
        '****************************************************************************************************************

        If CurrentFieldType <> "varchar" Then
            If CurrentFieldType <> "nvarchar" Then
                If CurrentFieldType <> "char" Then
                    If CurrentFieldType <> "nchar" Then Return CurrentFieldType
                End If
            End If
        End If


        Dim NewC As OleDbCommand
        Dim NewDA As OleDbDataAdapter
        Dim NewDR As DataRow
        Dim NewDS As New DataSet


        Try

            NewC = New OleDbCommand(ColumnTypeCmdText, New OleDbConnection(oConnectionString.ConnectionString))
            ' A missing field name is bound as an empty string, so the query finds no rows and the
            ' current type is returned.
            If FieldName Is Nothing Then
                ' OLE DB binds by position to the "?" in ColumnTypeCmdText, so the parameter name
                ' itself is not matched.
                NewC.Parameters.Add("@COLUMNNAME", "")
            Else
                NewC.Parameters.Add("@COLUMNNAME", FieldName)
            End If
            NewDA = New OleDbDataAdapter(NewC)
            NewDA.Fill(NewDS)

            If NewDS Is Nothing Then Return CurrentFieldType
            If NewDS.Tables.Count = 0 Then Return CurrentFieldType
            If NewDS.Tables(0).Rows.Count = 0 Then Return CurrentFieldType

            ' The query filters only on the column name, so rows from other objects that share the
            ' column name are skipped here by comparing the owning object's name.
            For Each NewDR In NewDS.Tables(0).Rows
                If NewDR("TableName") = TableName Then
                    If NewDR("ColumnName") = FieldName Then
                        ' Maps the stored type id to the type name returned. An id not listed here
                        ' keeps the caller's type.
                        Select Case NewDR("TypeID")
                            Case 99
                                Return "ntext"
                            Case 35
                                Return "text"
                            Case Is = 231
                                Return "nvarchar"
                            Case Is = 167
                                Return "varchar"
                            Case Is = 239
                                Return "nchar"
                            Case Is = 175
                                Return "char"
                            Case Else
                                Return CurrentFieldType
                        End Select
                    End If
                End If
            Next

        Catch ex As Exception
            Throw ex
        Finally
            If NewC Is Nothing = False Then
                If NewC.Connection.State = ConnectionState.Open Then
                    NewC.Connection.Close()
                End If
                NewC.Connection.Dispose()
                NewC.Dispose()
            End If
        End Try


    End Function

    ''' <summary>
    ''' Caches procedure parameters whose xtype differs from their xusertype. These are parameters
    ''' declared with a user-defined type, listed together with that type's name.
    ''' </summary>
    Private Sub LoadUDTParams()
        Dim Cmd As OleDbCommand
        Dim DA As OleDbDataAdapter

        Try

            Cmd = New OleDbCommand(UDTParamsCmdText, New OleDbConnection(oConnectionString.ConnectionString))
            DA = New OleDbDataAdapter(Cmd)
            DA.Fill(_UDTParamsDT)

        Catch ex As Exception
            Throw ex
        Finally
            If Cmd Is Nothing = False Then
                If Cmd.Connection.State = ConnectionState.Open Then
                    Cmd.Connection.Close()
                End If
                Cmd.Connection.Dispose()
                Cmd.Dispose()
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Starts from the type passed in and returns the first cached UDT row whose ";"-stripped
    ''' object name and column name both match. When nothing matches, the type passed in comes back
    ''' unchanged.
    ''' </summary>
    Private Function GetUDTName(ByVal TABLE_NAME As String, ByVal COLUMN_NAME As String, ByVal CurrentUDTType As String) As String
        Dim R As DataRow
        Dim Ary() As String

        GetUDTName = CurrentUDTType

        For Each R In _UDTParamsDT.Rows

            If Not IsDBNull(R("TABLE_NAME")) Then
                Ary = Split(R("TABLE_NAME"), ";")
            Else
                ReDim Ary(0)
                Ary(0) = ""
            End If

            If Ary(0) = TABLE_NAME Then
                If R("column_name") = COLUMN_NAME Then
                    GetUDTName = R("UDT_NAME")
                    Exit Function
                End If
            End If

        Next

    End Function


End Class
