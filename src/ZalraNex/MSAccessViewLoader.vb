' Builds the view model for an OLE DB source. The constructor reads the unrestricted Tables and
' Columns schema tables into mViewDescriptions and oColumns. LoadViews then picks the VIEW rows
' and, for each, pulls its definition text with sp_helptext through GetSQLFromText and its columns
' through LoadFields, appending a View to oViewColl.
Imports System.Data.OleDb
Imports ConnectionString.ConnectionString

Public Class MSAccessViewLoader

    Inherits ZalraNex.ViewLoader

    Private mFieldsSQL As String = "exec sp_helptext '@@viewname@@'"
    Private mViewDescriptions As DataTable

    Public Sub New(ByVal ConnectionString As ConnectionString.ConnectionString, ByVal HighLighter As ServersDLL.HighLighter)

        MyBase.New(ConnectionString, HighLighter)

        mViewDescriptions = New DataTable

        Dim OleDbc As New OleDbConnection(ConnectionString.ConnectionString)
        OleDbc.Open()

        ' No restriction is passed, so both tables and views come back; LoadViews keeps only rows
        ' whose TABLE_TYPE is VIEW.
        mViewDescriptions = OleDbc.GetOleDbSchemaTable(OleDbSchemaGuid.Tables, Nothing)
        oColumns = OleDbc.GetOleDbSchemaTable(OleDbSchemaGuid.Columns, Nothing)

        OleDbc.Close()

    End Sub

    Public Overrides Sub LoadViews()
        ' Load the views collection

        'Views
        Dim sViewDesc As String

        For Each oViewRow As DataRow In mViewDescriptions.Rows
            With oViewRow
                If .Item("TABLE_TYPE") = "VIEW" Then
                    If Not IsDBNull(oViewRow.Item("DESCRIPTION")) Then
                        sViewDesc = oViewRow.Item("DESCRIPTION")
                    Else
                        sViewDesc = ""
                    End If

                    ' sp_helptext gets the qualified name, so view V in schema S is sent as S.V,
                    ' while LoadFields matches on the bare TABLE_NAME.
                    oViewColl.Add(New ServersDLL.DataLayer.View(oHighlighter, CStr(.Item("TABLE_NAME")), GetSQLFromText(CStr(.Item("TABLE_SCHEMA")) & "." & CStr(.Item("TABLE_NAME"))), sViewDesc, LoadFields(CStr(.Item("TABLE_NAME")))))
                End If
            End With

        Next

    End Sub

    ''' <summary>
    ''' Views carry no key or default data here: every Field gets an empty default and false for the
    ''' nullable, primary-key, computed and foreign-key flags.
    ''' </summary>
    Private Function LoadFields(ByVal TableName As String) As ServersDLL.DataLayer.FieldCollection
        'Load the fields collection

        Dim oFields As New ServersDLL.DataLayer.FieldCollection
        Dim sFieldDesc As String
        Dim lCharLength As Long
        Dim lNumericPrecision As Long
        Dim lNumericScale As Long

        For Each oRow As DataRow In oColumns.Rows
            With oRow
                If UCase(.Item("TABLE_NAME")) = TableName.ToUpper Then 'it's a field for the table

                    '.Item should be the view name, but we can't be sure of the type of data being returned from the provider, so use UCase instead
                    Dim sName As String = CStr(.Item("COLUMN_NAME"))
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

                    'get descriptions
                    If Not IsDBNull(oRow.Item("DESCRIPTION")) Then
                        sFieldDesc = oRow.Item("DESCRIPTION")
                    Else
                        sFieldDesc = ""
                    End If

                    oFields.Add(New ServersDLL.DataLayer.Field(sName, sType, lCharLength, lNumericPrecision, lNumericScale, "", False, False, False, False, sFieldDesc))

                End If

            End With
        Next

        Return oFields
    End Function

    Private Function GetSQLFromText(ByVal pViewName As String) As String

        Dim result As String
        Dim oleDA As OleDbDataAdapter
        Dim oleCmd As OleDbCommand
        Dim dt As New DataTable
        Dim dr As DataRow

        Try
            ' Doubling quotes keeps the name inside the quoted literal: a name a'b is sent as exec
            ' sp_helptext 'a''b'.
            oleCmd = New OleDbCommand(mFieldsSQL.Replace("@@viewname@@", pViewName.Replace("'", "''")), New OleDbConnection(oConnectionString.ConnectionString))
            oleDA = New OleDbDataAdapter(oleCmd)
            oleDA.Fill(dt)

            ' sp_helptext returns the definition split across rows of its Text column, and
            ' concatenating them in order restores it; with no rows, result stays Nothing and is
            ' returned as such.
            For Each dr In dt.Rows
                result += dr.Item("Text")
            Next

        Finally
            If Not oleCmd Is Nothing Then
                If oleCmd.Connection.State = ConnectionState.Open Then
                    oleCmd.Connection.Close()
                End If
                oleCmd.Connection.Dispose()
                oleCmd.Dispose()
            End If
            If Not oleDA Is Nothing Then oleDA.Dispose()
        End Try

        Return result

    End Function

End Class
