' Abstract base for loaders of stored procedures, with the same shape as the function loader: it
' keeps the connection string and highlighter, requires LoadProcedures from subclasses, and
' exposes oProcs through Procedures. Events can be raised only by their declaring class, so the
' protected ReportLoad helpers are how subclasses signal progress, messages and errors.
Imports System.Data.OleDb
Imports ServersDLL

Public MustInherit Class ProcedureLoader

    Public Event ReportError(ByVal ex As Exception)
    Public Event Finished(ByVal oServer As Object)
    Public Event ReportMessage(ByVal pMessage As String)
    Public Event ReportProgress(ByVal pCurrent As Int32)

    Friend oParams As DataTable = New DataTable
    ''' <summary>
    ''' Unlike oParams and oDataTypes, this starts as Nothing until something assigns it.
    ''' </summary>
    Friend oProcDetails As DataTable
    Friend oDataTypes As DataTable = New DataTable
    Friend oProcs As ServersDLL.DataLayer.StoredProcCollection = New ServersDLL.DataLayer.StoredProcCollection
    Friend oConnectionString As ConnectionString.ConnectionString

    Friend oHighlighter As HighLighter

    Public Sub New(ByVal ConnectionString As ConnectionString.ConnectionString, ByVal Highlighter As HighLighter)
        oConnectionString = ConnectionString
        oHighlighter = Highlighter
    End Sub

    Protected Sub ReportLoadError(ByVal ex As Exception)
        RaiseEvent ReportError(ex)
    End Sub

    Protected Sub ReportLoadMessage(ByVal pMessage As String)
        RaiseEvent ReportMessage(pMessage)
    End Sub

    Protected Sub ReportLoadProgress(ByVal pCurrent As Integer)
        RaiseEvent ReportProgress(pCurrent)
    End Sub

    Public ReadOnly Property Procedures() As ServersDLL.DataLayer.StoredProcCollection
        Get
            Return oProcs
        End Get
    End Property

    Public MustOverride Sub LoadProcedures()

End Class
