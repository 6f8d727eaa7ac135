' Stand-in for System.Data.OleDb with the SQLOLEDB provider, which do not run here (Mono's OleDb
' throws NotImplementedException, and there is no SQL Server). Only the members that ZalraNex
' calls. It hands every call on to PostgreSQL through Npgsql; the SQL Server catalog that the
' loaders query (sysobjects, syscolumns, ..., sp_helptext and the schema rowsets) comes from
' sqlserver-catalog.sql beside this file, loaded into the database's "sys" schema.
Imports System.Data.Common
Imports System.Text
Imports System.Text.RegularExpressions
Imports Npgsql

Namespace Global.System.Data.OleDb

    Friend Class OleDbConnection
        Implements IDisposable

        Friend ReadOnly Npgsql As NpgsqlConnection

        Public Sub New(ByVal connectionString As String)
            Npgsql = New NpgsqlConnection(ToNpgsql(connectionString))
        End Sub

        ''' <summary>
        ''' Turns a SQLOLEDB connection string (Data Source=host,port; Initial Catalog; User ID;
        ''' Password; Integrated Security) into Npgsql's. The catalog schema "sys" follows
        ''' "public" on the search path, as SQL Server's system views stand beside a database's own.
        ''' </summary>
        Private Shared Function ToNpgsql(ByVal connectionString As String) As String
            Dim source As New DbConnectionStringBuilder
            Dim target As New NpgsqlConnectionStringBuilder
            source.ConnectionString = connectionString
            For Each key As String In source.Keys
                Dim value As String = CStr(source(key))
                Select Case key.ToLowerInvariant
                    Case "data source", "server"
                        Dim hostPort() As String = value.Split(","c)
                        target.Host = hostPort(0)
                        If hostPort.Length > 1 Then target.Port = CInt(hostPort(1))
                    Case "initial catalog", "database"
                        target.Database = value
                    Case "user id", "uid"
                        target.Username = value
                    Case "password", "pwd"
                        target.Password = value
                    Case "integrated security"
                        target.IntegratedSecurity = True
                End Select
            Next
            target.SearchPath = "public,sys"
            Return target.ConnectionString
        End Function

        Public ReadOnly Property State() As ConnectionState
            Get
                Return Npgsql.State
            End Get
        End Property

        Public Sub Open()
            Npgsql.Open()
        End Sub

        Public Sub Close()
            Npgsql.Close()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Npgsql.Dispose()
        End Sub

        ''' <summary>
        ''' A schema rowset is computed by the catalog's rowset function for it, as SQLOLEDB has
        ''' the server compute it; the restrictions go to that function in order, Nothing for any.
        ''' </summary>
        Public Function GetOleDbSchemaTable(ByVal schema As Guid, ByVal restrictions() As Object) As DataTable
            Dim values As New List(Of String)
            If restrictions IsNot Nothing Then
                For Each restriction As Object In restrictions
                    values.Add(If(restriction Is Nothing OrElse IsDBNull(restriction), Nothing, CStr(restriction)))
                Next
            End If
            Dim command As New OleDbCommand("select * from sys." & OleDbSchemaGuid.RowsetFunction(schema) & "(?)", Me)
            command.Parameters.Add("@restrictions", values.ToArray)
            Dim table As New DataTable
            Call New OleDbDataAdapter(command).Fill(table)
            Return table
        End Function

    End Class

    Friend Class OleDbCommand
        Implements IDisposable

        Public Property CommandText As String
        Public Property Connection As OleDbConnection
        Public ReadOnly Property Parameters As New OleDbParameterCollection

        Public Sub New(ByVal cmdText As String, ByVal connection As OleDbConnection)
            CommandText = cmdText
            Me.Connection = connection
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub

        ''' <summary>
        ''' The T-SQL that PostgreSQL words differently: "exec name args" becomes
        ''' "select * from name(args)", and each "?" outside a quoted string becomes the next
        ''' positional parameter.
        ''' </summary>
        Friend Function ToNpgsql() As NpgsqlCommand
            Dim sql As String = CommandText
            Dim exec As Match = Regex.Match(sql, "^\s*exec(ute)?\s+([\w.]+)\s*(.*)$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            If exec.Success Then sql = "select * from " & exec.Groups(2).Value & "(" & exec.Groups(3).Value & ")"
            Dim text As New StringBuilder
            Dim quoted As Boolean = False
            Dim index As Integer = 0
            For Each c As Char In sql
                If c = "'"c Then quoted = Not quoted
                If c = "?"c AndAlso Not quoted Then
                    index += 1
                    text.Append("@p" & index)
                Else
                    text.Append(c)
                End If
            Next
            Dim command As New NpgsqlCommand(text.ToString, Connection.Npgsql)
            For i As Integer = 0 To Parameters.Values.Count - 1
                command.Parameters.AddWithValue("p" & (i + 1), If(Parameters.Values(i), DBNull.Value))
            Next
            Return command
        End Function

    End Class

    ''' <summary>Parameters bind to the "?" markers by position, as OLE DB binds them; names are not used.</summary>
    Friend Class OleDbParameterCollection

        Friend ReadOnly Values As New List(Of Object)

        Public Sub Add(ByVal parameterName As String, ByVal value As Object)
            Values.Add(value)
        End Sub

        Public Sub AddWithValue(ByVal parameterName As String, ByVal value As Object)
            Values.Add(value)
        End Sub

    End Class

    Friend Class OleDbDataAdapter

        Private ReadOnly mSelectCommand As OleDbCommand

        Public Sub New(ByVal selectCommand As OleDbCommand)
            mSelectCommand = selectCommand
        End Sub

        Public Sub Dispose()
        End Sub

        ''' <summary>Runs the select command as its text stands now; a closed connection is opened and closed again.</summary>
        Public Function Fill(ByVal dataTable As DataTable) As Integer
            Using adapter As New NpgsqlDataAdapter(mSelectCommand.ToNpgsql)
                Return adapter.Fill(dataTable)
            End Using
        End Function

        Public Function Fill(ByVal dataSet As DataSet) As Integer
            Using adapter As New NpgsqlDataAdapter(mSelectCommand.ToNpgsql)
                Return adapter.Fill(dataSet)
            End Using
        End Function

    End Class

    Friend NotInheritable Class OleDbSchemaGuid

        Public Shared ReadOnly Tables As Guid = Guid.NewGuid
        Public Shared ReadOnly Columns As Guid = Guid.NewGuid
        Public Shared ReadOnly Primary_Keys As Guid = Guid.NewGuid
        Public Shared ReadOnly Foreign_Keys As Guid = Guid.NewGuid
        Public Shared ReadOnly Provider_Types As Guid = Guid.NewGuid
        Public Shared ReadOnly Procedure_Parameters As Guid = Guid.NewGuid

        Friend Shared Function RowsetFunction(ByVal schema As Guid) As String
            If schema = Tables Then Return "sp_tables_rowset"
            If schema = Columns Then Return "sp_columns_rowset"
            If schema = Primary_Keys Then Return "sp_primary_keys_rowset"
            If schema = Foreign_Keys Then Return "sp_foreign_keys_rowset"
            If schema = Provider_Types Then Return "sp_provider_types_rowset"
            If schema = Procedure_Parameters Then Return "sp_procedure_params_rowset"
            Throw New ArgumentException("Schema rowset not supported")
        End Function

    End Class

End Namespace
