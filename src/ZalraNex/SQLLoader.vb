Public Class SQLLoader
    Inherits DBLoader

    Private WithEvents oTableLoader As SQLTableLoader
    Private WithEvents oViewLoader As SQLViewLoader
    Private WithEvents oProcedureLoader As SQLProcedureLoader
    Private WithEvents oFunctionLoader As SQLFunctionLoader
    Private WithEvents oRelationshipLoader As SQLRelationshipLoader


    Public Sub New(ByVal ConnectionString As ConnectionString.ConnectionString, ByVal TokenFile As String)

        'Constructor to set the connection string and the location of the tokens file
        'All parameters are passed through to the base class - any file addins
        'will be initialiseed in the base class constructor

        MyBase.New(ConnectionString, TokenFile)

        ' These loaders are built after MyBase.New because mConnectionString and mhighlighter come
        ' from the base class constructor.
        oTableLoader = New SQLTableLoader(mConnectionString, mhighlighter)
        oViewLoader = New SQLViewLoader(mConnectionString, mhighlighter)
        oProcedureLoader = New SQLProcedureLoader(mConnectionString, mhighlighter)
        oFunctionLoader = New SQLFunctionLoader(mConnectionString, mhighlighter)
        ' Only the relationship loader gets no highlighter.
        oRelationshipLoader = New SQLRelationshipLoader(mConnectionString)

    End Sub
    Public Overrides Sub LoadDB()

        LoadDatabaseObjects()

    End Sub

    Private Sub LoadDatabaseObjects()

        'Load all the database-specific objects (Tables, Views etc) as required

        'First the main object - the Database. Other classes create
        'their own instances, but they refer to this one

        Try

            ReportLoadMessage("Initialising SQL Server Loader")
            ' The database name comes from the table loader, so that loader must already exist
            ' here.
            mDatabase = New ServersDLL.DataLayer.Database(oTableLoader.DatabaseName, mConnectionString)

            'Load tables
            ReportLoadMessage("Loading SQL Server Loader Tables")
            oTableLoader.LoadTables()
            ' Progress is reported as 0 after each stage, before the next loader reports its own
            ' percentages.
            ReportLoadProgress(0)

            'Load views
            ReportLoadMessage("Loading SQL Server Loader Views")
            oViewLoader.LoadViews()
            ReportLoadProgress(0)

            'Load stored procs
            ReportLoadMessage("Loading SQL Server Loader Stored Procedures")
            oProcedureLoader.LoadProcedures()
            ReportLoadProgress(0)

            'Load stored functions
            ReportLoadMessage("Loading SQL Server Loader User Defined Functions")
            oFunctionLoader.LoadFunctions()
            ReportLoadProgress(0)

            'Load relationships
            ReportLoadMessage("Loading SQL Server Loader Referential Links")
            oRelationshipLoader.LoadRelationships()
            ReportLoadProgress(0)

            'Now we've created everything, add each top-level thing to the database
            'and that'll take care of everything else

            mDatabase.Tables = oTableLoader.Tables
            mDatabase.Views = oViewLoader.Views
            mDatabase.StoredProcedures = oProcedureLoader.Procedures
            mDatabase.StoredFunctions = oFunctionLoader.Functions
            mDatabase.Relationships = oRelationshipLoader.Relationships

            ReportLoadProgress(0)

        Catch e As Exception

            ' A failure in any stage skips the later stages and every collection assignment, so
            ' mDatabase gets none of the loaded collections.
            ReportLoadError(e)

        Finally
            ' Runs after both success and failure.
            ReportLoadMessage("Database load complete")
        End Try

    End Sub

    ''' <summary>
    ''' One handler serves all five loaders and passes each percentage on unchanged.
    ''' </summary>
    Private Sub oTableLoader_ReportProgress(ByVal Percentage As Integer) Handles oTableLoader.ReportProgress, oViewLoader.ReportProgress, oProcedureLoader.ReportProgress, oFunctionLoader.ReportProgress, oRelationshipLoader.ReportProgress

        ReportLoadProgress(Percentage)

    End Sub

End Class
