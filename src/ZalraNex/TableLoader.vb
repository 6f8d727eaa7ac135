' Shared base for table loaders: the constructor opens one OLE DB connection, snapshots the
' tables, columns, primary-key, foreign-key and provider-type schema tables, closes it, and takes
' the database name from them. Derived classes implement LoadTables and LoadFields over these
' snapshots, using IsPK, IsFK and GetBestTextMatchFromDataType as in-memory lookups.
Imports System.Data.OleDb
Imports ConnectionString.ConnectionString
Imports ServersDLL.DataLayer

Public MustInherit Class TableLoader

    Event ReportProgress(ByVal pCurrent As Integer)
    Event Finished(ByVal oServer As Object)
    Event ReportMessage(ByVal pMessage As String)
    Event ReportError(ByVal ex As Exception)

    Protected Sub ReportLoadError(ByVal ex As Exception)
        RaiseEvent ReportError(ex)
    End Sub

    Protected Sub ReportLoadMessage(ByVal pMessage As String)
        RaiseEvent ReportMessage(pMessage)
    End Sub

    Protected Sub ReportLoadProgress(ByVal pCurrent As Integer)
        RaiseEvent ReportProgress(pCurrent)
    End Sub

    Friend mTables As DataTable
    Friend mColumns As DataTable
    Friend mPKs As DataTable
    Friend mFKs As DataTable
    Friend mProviderTypes As DataTable
    Friend mDatabaseName As String
    Friend mConnectionString As ConnectionString.ConnectionString
    Friend mTablesCollection As TableCollection = New TableCollection
    Friend mhighlighter As ServersDLL.HighLighter

    Public Sub New(ByVal ConnectionString As ConnectionString.ConnectionString, ByVal Highlighter As ServersDLL.HighLighter)

        mConnectionString = ConnectionString

        ' Open sits outside the Try, so a failed open throws from New before Close; once open,
        ' Close runs even if a schema call fails.
        Dim oleDbc As New OleDbConnection(mConnectionString.ConnectionString)
        oleDbc.Open()
        Try

        ' The fourth restriction filters TABLE_TYPE, so only rows of type TABLE are returned.
        mTables = oleDbc.GetOleDbSchemaTable(OleDbSchemaGuid.Tables, New Object() {Nothing, Nothing, Nothing, "TABLE"})
        mColumns = oleDbc.GetOleDbSchemaTable(OleDbSchemaGuid.Columns, Nothing)
        mPKs = oleDbc.GetOleDbSchemaTable(OleDbSchemaGuid.Primary_Keys, Nothing)
        mFKs = oleDbc.GetOleDbSchemaTable(OleDbSchemaGuid.Foreign_Keys, Nothing)
        mProviderTypes = oleDbc.GetOleDbSchemaTable(OleDbSchemaGuid.Provider_Types, Nothing)

        Finally
            oleDbc.Close()
        End Try

        ' Must follow the schema load, since it reads the catalog from the first row of mTables.
        mDatabaseName = GetDatabaseName()
        mhighlighter = Highlighter

    End Sub

    Public MustOverride Sub LoadTables()
    Public MustOverride Function LoadFields(ByVal TableName As String) As FieldCollection

    Public ReadOnly Property Tables() As TableCollection
        Get
            Return mTablesCollection
        End Get
    End Property

    Public ReadOnly Property DatabaseName() As String
        Get
            Return mDatabaseName
        End Get
    End Property

    ''' <summary>
    ''' Returns TYPE_NAME of the first row whose DATA_TYPE equals lDataType and whose BEST_MATCH is
    ''' true; with no such row, or no provider types, the function ends without Return and yields
    ''' Nothing.
    ''' </summary>
    Friend Function GetBestTextMatchFromDataType(ByVal lDataType As Long) As String
        If Not mProviderTypes Is Nothing Then
            For Each dr As DataRow In mProviderTypes.Rows
                With dr
                    If .Item("DATA_TYPE") = lDataType And .Item("BEST_MATCH") Then
                        Return .Item("TYPE_NAME") 'the underlying provider's data type
                    End If
                End With
            Next
        End If

    End Function

    ''' <summary>
    ''' Matches the referencing side, so a column is flagged only in the table holding the foreign
    ''' key, not in the table it points to.
    ''' </summary>
    Friend Function IsFK(ByVal pTableName As String, ByVal pColumnName As String) As Boolean

        Dim Result As Boolean = False

        If Not Me.mFKs Is Nothing Then
            For Each dr As DataRow In mFKs.Rows
                With dr
                    If .Item("FK_TABLE_NAME") = pTableName AndAlso .Item("FK_COLUMN_NAME") = pColumnName Then
                        Result = True
                        Exit For
                    End If
                End With
            Next
        End If

        Return Result

    End Function

    ''' <summary>
    ''' Each column of a composite key has its own row, so every part of the key is flagged.
    ''' </summary>
    Friend Function IsPK(ByVal pTableName As String, ByVal pColumnName As String) As Boolean

        Dim Result As Boolean = False

        If Not Me.mPKs Is Nothing Then
            For Each dr As DataRow In Me.mPKs.Rows
                With dr
                    If (.Item("TABLE_NAME") = pTableName) AndAlso (.Item("COLUMN_NAME") = pColumnName) Then
                        Result = True
                        Exit For
                    End If
                End With
            Next
        End If

        Return Result

    End Function

    ''' <summary>
    ''' The first table's catalog stands for the whole database; no rows gives "", a null catalog
    ''' gives "Unknown".
    ''' </summary>
    Private Function GetDatabaseName() As String

        If Not mTables Is Nothing Then
            If Not mTables.Rows Is Nothing AndAlso mTables.Rows.Count > 0 Then
                If Not IsDBNull(mTables.Rows(0).Item("TABLE_CATALOG")) Then
                    Return mTables.Rows(0).Item("TABLE_CATALOG")
                Else
                    Return "Unknown"
                End If
            Else
                Return ""
            End If
        Else
            Return ""
        End If

    End Function

End Class
