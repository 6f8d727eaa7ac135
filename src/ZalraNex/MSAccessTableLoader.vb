' Builds the table model for an OLE DB source from the schema snapshots the base loader takes at
' construction. The constructor also runs a catalog query over sysobjects and syscolumns and keeps
' its rows in mTableDescriptions. LoadTables walks each table row and calls LoadFields, which sets
' primary-key, foreign-key and computed flags per column by scanning the in-memory tables.
Imports System.Data.OleDb
Imports ConnectionString.ConnectionString

Public Class MSAccessTableLoader

    Inherits ZalraNex.TableLoader

    Private mTableDescriptions As DataTable
    ''' <summary>
    ''' Keeps only syscolumns rows whose status has the 128 bit set; IsComputed treats any table and
    ''' column pair found here as computed.
    ''' </summary>
    Private Const TableDescriptionSQL As String = "select o.name as table_name,c.name column_name,c.status as column_status " & _
                                "from sysobjects o inner join syscolumns c on o.id=c.id where c.status & 128 = 128"

    Public Sub New(ByVal ConnectionString As ConnectionString.ConnectionString, ByVal Highlighter As ServersDLL.HighLighter)

        ' The base constructor has already loaded the schema tables, so the description query runs
        ' second and any failure in it escapes from New.
        MyBase.New(ConnectionString, Highlighter)

        mTableDescriptions = New DataTable
        LoadTableDescriptions()

    End Sub

    Public Overrides Sub LoadTables()

        ' Load the tables collection
        Dim oTables As New ServersDLL.DataLayer.TableCollection
        Dim sTableDesc As String

        ' mTables was fetched with a TABLE restriction, so the check below repeats it; each
        ' matching row costs a full LoadFields scan of mColumns.
        For Each oRow As DataRow In mTables.Rows
            With oRow
                If .Item("TABLE_TYPE") = "TABLE" Then
                    If Not IsDBNull(oRow.Item("DESCRIPTION")) Then
                        sTableDesc = oRow.Item("DESCRIPTION")
                    Else
                        sTableDesc = ""
                    End If
                    oTables.Add(New ServersDLL.DataLayer.Table(mhighlighter, CStr(.Item("TABLE_NAME")), LoadFields(CStr(.Item("TABLE_NAME"))), sTableDesc))
                End If
            End With
        Next

        ' Replaces the collection rather than adding to it, so a repeated call rebuilds it from
        ' the same snapshots.
        Me.mTablesCollection = oTables

    End Sub

    Public Overrides Function LoadFields(ByVal TableName As String) As ServersDLL.DataLayer.FieldCollection
        ' Load the fields collection

        Dim oFields As New ServersDLL.DataLayer.FieldCollection
        Dim sDefaultVal As String
        Dim bNullable As Boolean
        Dim bIsPK As Boolean
        Dim bIsFK As Boolean
        Dim bIsComputed As Boolean
        Dim sFieldDesc As String
        Dim lCharLength As Long
        Dim lNumericPrecision As Long
        Dim lNumericScale As Long

        For Each oRow As DataRow In mColumns.Rows
            With oRow
                ' Names match case-insensitively here, but IsPK, IsFK and IsComputed compare
                ' against TableName as passed, not the row's spelling.
                If UCase(.Item("TABLE_NAME")) = TableName.ToUpper Then
                    Dim sName As String = CStr(.Item("COLUMN_NAME"))
                    ' Gives Nothing when no provider type is marked best match for this DATA_TYPE.
                    Dim sType As String = GetBestTextMatchFromDataType(CLng(.Item("DATA_TYPE")))
                    If Not IsDBNull(oRow.Item("CHARACTER_MAXIMUM_LENGTH")) Then
                        lCharLength = CLng(.Item("CHARACTER_MAXIMUM_LENGTH"))
                    Else
                        lCharLength = 0
                    End If
                    If Not IsDBNull(oRow.Item("NUMERIC_PRECISION")) Then
                        lNumericPrecision = CLng(.Item("NUMERIC_PRECISION"))
                    Else
                        lNumericPrecision = 0
                    End If
                    If Not IsDBNull(oRow.Item("NUMERIC_SCALE")) Then
                        lNumericScale = CLng(.Item("NUMERIC_SCALE"))
                    Else
                        lNumericScale = 0
                    End If
                    If Not IsDBNull(oRow.Item("COLUMN_DEFAULT")) Then
                        sDefaultVal = CStr(.Item("COLUMN_DEFAULT"))
                    Else
                        sDefaultVal = ""
                    End If

                    bNullable = CBool(.Item("IS_NULLABLE"))
                    bIsPK = IsPK(TableName, CStr(.Item("COLUMN_NAME")))
                    bIsFK = MyBase.IsFK(TableName, CStr(.Item("COLUMN_NAME")))
                    bIsComputed = IsComputed(TableName, CStr(.Item("COLUMN_NAME")))

                    'get descriptions
                    If Not IsDBNull(oRow.Item("DESCRIPTION")) Then
                        sFieldDesc = oRow.Item("DESCRIPTION")
                    Else
                        sFieldDesc = ""
                    End If

                    ' The Field constructor takes the computed flag before the foreign-key flag,
                    ' so keep that order when changing arguments; missing values arrive as 0 or
                    ' "".
                    oFields.Add(New ServersDLL.DataLayer.Field(sName, sType, lCharLength, lNumericPrecision, lNumericScale, sDefaultVal, bNullable, bIsPK, bIsComputed, bIsFK, sFieldDesc))

                End If
            End With
        Next

        Return oFields
    End Function

    Private Function IsComputed(ByVal pTableName As String, ByVal pColumnName As String) As Boolean

        ' True only when the exact table and column pair appears in mTableDescriptions; the first
        ' hit ends the scan.
        Dim Result As Boolean = False

        For Each dr As DataRow In mTableDescriptions.Rows
            With dr
                If (.Item("table_name") = pTableName) AndAlso (.Item("column_name") = pColumnName) Then
                    Result = True
                    Exit For
                End If
            End With
        Next

        Return Result
    End Function

    Private Sub LoadTableDescriptions()

        Dim OleDbDA As OleDbDataAdapter
        Dim OleDbCmd As OleDbCommand

        Try
            ' Fill opens the closed connection itself; the Finally block still closes and disposes
            ' connection, command and adapter, skipping any not yet assigned when an exception
            ' occurred.
            OleDbCmd = New OleDbCommand(TableDescriptionSQL, New OleDbConnection(mConnectionString.ConnectionString))
            OleDbDA = New OleDbDataAdapter(OleDbCmd)
            OleDbDA.Fill(mTableDescriptions)
        Finally
            If Not OleDbCmd Is Nothing Then
                If OleDbCmd.Connection.State = ConnectionState.Open Then
                    OleDbCmd.Connection.Close()
                End If
                OleDbCmd.Connection.Dispose()
                OleDbCmd.Dispose()
            End If
            If Not OleDbDA Is Nothing Then
                OleDbDA.Dispose()
            End If
        End Try

    End Sub

End Class
