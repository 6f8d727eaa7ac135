''' <summary>
''' Abstract base for loaders that build a whole database model: the constructor keeps the
''' connection string and builds a highlighter from the token file, and LoadDB is left to derived
''' classes. The collection properties read straight through mDatabase, so each throws if mDatabase
''' is still Nothing.
''' </summary>
Public MustInherit Class DBLoader

    Event ReportError(ByVal ex As Exception)
    Event ReportProgress(ByVal pCurrent As Integer)
    Event Finished(ByVal oServer As Object)
    Event ReportMessage(ByVal pMessage As String)

    ''' <summary>
    ''' Only the declaring class can raise its events, so derived loaders fire ReportError,
    ''' ReportMessage and ReportProgress through these protected helpers.
    ''' </summary>
    Protected Sub ReportLoadError(ByVal ex As Exception)
        RaiseEvent ReportError(ex)
    End Sub

    Protected Sub ReportLoadMessage(ByVal pMessage As String)
        RaiseEvent ReportMessage(pMessage)
    End Sub

    Protected Sub ReportLoadProgress(ByVal pCurrent As Integer)
        RaiseEvent ReportProgress(pCurrent)
    End Sub

    Friend mConnectionString As ConnectionString.ConnectionString
    Friend mDatabase As ServersDLL.DataLayer.Database
    Friend mhighlighter As ServersDLL.HighLighter

    Public Sub New(ByVal ConnectionString As ConnectionString.ConnectionString, ByVal TokenFile As String)
        mConnectionString = ConnectionString
        mhighlighter = New ServersDLL.HighLighter(TokenFile)
    End Sub

    ''' <summary>
    ''' Returns mDatabase as is, so unlike the four properties below it gives Nothing instead of
    ''' throwing when no model is set.
    ''' </summary>
    Public ReadOnly Property Database() As ServersDLL.DataLayer.Database
        Get
            Return Me.mDatabase
        End Get
    End Property
    Public ReadOnly Property Tables() As ServersDLL.DataLayer.TableCollection
        Get
            Return mDatabase.Tables
        End Get
    End Property
    Public ReadOnly Property Views() As ServersDLL.DataLayer.ViewCollection
        Get
            Return mDatabase.Views
        End Get
    End Property
    Public ReadOnly Property Procedures() As ServersDLL.DataLayer.StoredProcCollection
        Get
            Return mDatabase.StoredProcedures
        End Get
    End Property
    Public ReadOnly Property Functions() As ServersDLL.DataLayer.StoredFunctionCollection
        Get
            Return mDatabase.StoredFunctions
        End Get
    End Property

    Public MustOverride Sub LoadDB()

End Class
