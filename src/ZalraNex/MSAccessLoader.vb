Imports ServersDLL
Imports ServersDLL.DataLayer
''' <summary>Ties together all the smaller loaders to load an MS Access Database</summary>
''' <remarks></remarks>
Public Class MSAccessLoader
    Inherits DBLoader

#Region " Public Methods "
    ''' <summary>Constructor</summary>
    ''' <param name="ConnectionString">Passed on to son classes</param>
    ''' <remarks>No Remarks</remarks>
    Public Sub New(ByVal ConnectionString As ConnectionString.ConnectionString, ByVal TokenFile As String)

        MyBase.New(ConnectionString, TokenFile)
        ' The whole database is loaded during construction, so the base constructor must already
        ' have set mConnectionString and mhighlighter.
        LoadDB()
    End Sub
#End Region

#Region " Overrides "
    ''' <summary>Top level method to Loads a DB from a connection string</summary>
    ''' <remarks>No Remarks</remarks>
    Public Overrides Sub LoadDB()

        Dim TableLoader As New MSAccessTableLoader(mConnectionString, mhighlighter)
        Dim ViewLoader As New MSAccessViewLoader(mConnectionString, mhighlighter)

        If TableLoader.DatabaseName = "Unknown" Then

        End If

        ' DatabaseName is read before LoadTables runs.
        mDatabase = New Database(TableLoader.DatabaseName)

        TableLoader.LoadTables()
        ViewLoader.LoadViews()
        ' Tables and views are assigned only after their loaders have run.
        mDatabase.Tables = TableLoader.Tables
        mDatabase.Views = ViewLoader.Views
        ' This loader reads no procedures or functions; empty collections are assigned so that
        ' these properties are set.
        mDatabase.StoredProcedures = New ServersDLL.DataLayer.StoredProcCollection
        mDatabase.StoredFunctions = New ServersDLL.DataLayer.StoredFunctionCollection


    End Sub
#End Region
End Class
