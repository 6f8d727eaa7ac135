' Abstract base for loaders of stored functions: the constructor stores the connection string and
' highlighter, LoadFunctions is the single override a subclass must supply, and Functions returns
' the collection in oFuncs. Visual Basic lets only the declaring class raise its events, so
' subclasses report progress, messages and errors through the protected ReportLoad helpers.
Imports System.Data.OleDb
Imports ServersDLL
Public MustInherit Class FunctionLoader

    Public Event ReportProgress(ByVal pCurrent As Int32)
    Public Event ReportMessage(ByVal pMessage As String)
    Public Event ReportError(ByVal ex As Exception)
    Public Event Finished(ByVal oServer As Object)

    ''' <summary>
    ''' Created empty here, so these are never Nothing before first use.
    ''' </summary>
    Friend oParams As DataTable = New DataTable
    Friend oProcDetails As DataTable = New DataTable
    Friend oDataTypes As DataTable = New DataTable
    Friend oFuncs As ServersDLL.DataLayer.StoredFunctionCollection = New ServersDLL.DataLayer.StoredFunctionCollection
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

    Public ReadOnly Property Functions() As ServersDLL.DataLayer.StoredFunctionCollection
        Get
            Return oFuncs
        End Get
    End Property

    Public MustOverride Sub LoadFunctions()

End Class
