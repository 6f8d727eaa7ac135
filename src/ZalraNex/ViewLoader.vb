' Abstract base for view loaders that reads the provider's primary-key, foreign-key and type
' schema tables once in the constructor, then answers lookups from those cached tables. Subclasses
' implement LoadViews and can call IsPrimaryKey, IsForeignKey and GetBestTextMatchFromDataType
' without reopening the connection, while Views returns oViewColl.
Imports ServersDLL.DataLayer
Imports System
Imports System.Data.OleDb
Imports System.Data.OracleClient


Public MustInherit Class ViewLoader


#Region "Events"

    Public Event Finished(ByVal oServer As Object)

    Public Event ReportProgress(ByVal pCurrent As Int32)
    Public Event ReportError(ByVal ex As Exception)
    Public Event ReportMessage(ByVal pMessage As String)

    Protected Sub ReportLoadError(ByVal ex As Exception)
        RaiseEvent ReportError(ex)
    End Sub

    Protected Sub ReportLoadMessage(ByVal pMessage As String)
        RaiseEvent ReportMessage(pMessage)
    End Sub

    Protected Sub ReportLoadProgress(ByVal pCurrent As Integer)
        RaiseEvent ReportProgress(pCurrent)
    End Sub
#End Region

#Region "Declarations"

    ''' <summary>
    ''' Nothing until assigned; the constructor sets every table here except this one.
    ''' </summary>
    Friend oColumns As DataTable
    Friend oDataTypes As DataTable
    Friend oPrimaryKeys As DataTable
    Friend oForeignKeys As DataTable
    Friend oViewColl As New ServersDLL.DataLayer.ViewCollection

    Friend oConnectionString As ConnectionString.ConnectionString

    Friend oHighlighter As ServersDLL.HighLighter

#End Region

#Region "Methods"

    Public MustOverride Sub LoadViews()

    Public Sub New(ByVal ConnectionString As ConnectionString.ConnectionString, ByVal Highlighter As ServersDLL.HighLighter)
        Dim oOleDbConnection As OleDbConnection = New OleDbConnection(ConnectionString.ConnectionString)

        oConnectionString = ConnectionString

        ' Open sits outside Try, so a failed open skips Close and the exception leaves New before
        ' oHighlighter is set; a schema call that throws still closes the connection through
        ' Finally.
        oOleDbConnection.Open()
        Try
            ' Passing Nothing as restrictions returns every row the provider reports.
            oPrimaryKeys = oOleDbConnection.GetOleDbSchemaTable(OleDbSchemaGuid.Primary_Keys, Nothing)
            oForeignKeys = oOleDbConnection.GetOleDbSchemaTable(OleDbSchemaGuid.Foreign_Keys, Nothing)
            oDataTypes = oOleDbConnection.GetOleDbSchemaTable(OleDbSchemaGuid.Provider_Types, Nothing)
        Finally
            oOleDbConnection.Close()
        End Try

        oHighlighter = Highlighter
    End Sub

    Public ReadOnly Property Views() As ServersDLL.DataLayer.ViewCollection
        Get
            Return oViewColl
        End Get
    End Property

    Friend Function GetBestTextMatchFromDataType(ByVal pDataTypeToMatch As Long) As String
        Dim oRow As DataRow

        GetBestTextMatchFromDataType = Nothing

        If Not oDataTypes Is Nothing Then
            For Each oRow In oDataTypes.Rows
                ' Returns TYPE_NAME of the first row with this DATA_TYPE whose BEST_MATCH is true,
                ' else Nothing; for example, if two rows share a DATA_TYPE and only the second is
                ' flagged, the second's name is returned.
                If (oRow("DATA_TYPE") = pDataTypeToMatch) And oRow("BEST_MATCH") Then
                    Return oRow("TYPE_NAME")
                End If
            Next
        End If
    End Function

    Friend Function IsForeignKey(ByVal pTable As String, ByVal pColumn As String) As Boolean
        Dim oRow As DataRow

        IsForeignKey = False

        If Not oForeignKeys Is Nothing Then
            For Each oRow In oForeignKeys.Rows
                ' Matches on names alone, so a table and column with the same names in another
                ' schema also count as a foreign key.
                If oRow("FK_TABLE_NAME") = pTable AndAlso oRow("FK_COLUMN_NAME") = pColumn Then
                    Return True
                End If
            Next
        End If
    End Function

    Friend Function IsPrimaryKey(ByVal pTable As String, ByVal pColumn As String) As Boolean
        Dim oRow As DataRow

        IsPrimaryKey = False

        If Not oPrimaryKeys Is Nothing Then
            For Each oRow In oPrimaryKeys.Rows
                If oRow("TABLE_NAME") = pTable AndAlso oRow("COLUMN_NAME") = pColumn Then
                    Return True
                End If
            Next
        End If
    End Function

#End Region

End Class
