' Generates stored procedures for every server in the collection handed to Initialize when the
' host selects menu option 0. Initialize must run first, since it supplies the server collection,
' the options and the key that GenerateProcs relies on. Each run builds a generation object and
' checks the key. It then resets the StoredProcs collections of each table, view and stored
' function before passing the server to a ProcedureGenerator. Generator progress events become a
' percentage using the totals set by CountItems. Finished is raised with the server collection
' whether generation succeeds or fails.
Imports System.Windows.Forms

Public Class Addin
    Inherits AddinsDLL.AddIns

#Region "Events"
    Public Shadows Event ReportError(ByVal ex As Exception)
    Public Shadows Event ReportMessage(ByVal pMessage As String)
    Public Event Finished(ByVal oServer As Object)
    Public Event ShowWindow(ByVal pForm As Form)
    Public Event ReportProgress(ByVal pCurrent As Integer)
#End Region

#Region "Declarations"
    ''' <summary>
    ''' Declared WithEvents so Increment can handle the generator's ReportProgress; GenerateProcs
    ''' assigns a new generator on each run.
    ''' </summary>
    WithEvents oGenerator As ProcedureGenerator
    Dim oServers As ServersDLL.DataLayer.ServerCollection
    Dim oOptions As GeneratorOptions.GeneratorOptions
    Dim oBase As AddinsDLL.GenerationObject
    ''' <summary>
    ''' Progress counters shared by CountItems, which resets them, and Increment, which advances
    ''' mintCurrent toward mintMax.
    ''' </summary>
    Dim mintCurrent As Integer
    Dim mintMax As Integer
    Dim mKey As String
#End Region

#Region "Overrides"
    Public Overrides Sub GetNextWindow()
    End Sub
    Public Overrides Sub GetUserOptions()
    End Sub
    ''' <summary>
    ''' Only option 0 does anything; other values fall through the Select silently, and any
    ''' exception is passed on as ReportError.
    ''' </summary>
    Public Overrides Sub HandleMenu(ByVal pOption As Integer)
        Try
            Select Case pOption
                Case 0
                    GenerateProcs()
            End Select
        Catch ex As Exception
            RaiseEvent ReportError(ex)
        End Try
    End Sub
    ''' <summary>
    ''' The CType casts throw InvalidCastException if the host passes objects of other types.
    ''' </summary>
    Public Overrides Sub Initialize(ByVal oServer As Object, ByVal oOptions As Object, ByVal Key As String)
        oServers = CType(oServer, ServersDLL.DataLayer.ServerCollection)
        Me.oOptions = CType(oOptions, GeneratorOptions.GeneratorOptions)
        mKey = Key
    End Sub
    Public Overrides Sub UseWizardFlag()
    End Sub
#End Region

#Region "Private Methods"
    Private Sub GenerateProcs()
        Try

            '============================================================================================================
            'Create generation object
            '============================================================================================================
            oBase = New AddinsDLL.GenerationObject(oOptions)

            '============================================================================================================
            'Validate Key
            '============================================================================================================
            Dim oSupport As AddinsDLL.Support
            oSupport = New AddinsDLL.Support(mKey, "214")
            ' The check runs before any collection is touched, so an expired key leaves existing
            ' StoredProcs as they were; the exception is shown by the Catch and Finished still
            ' fires.
            If oSupport.Expired Then
                Throw New Exception("You are not allowed to generate this layer as your product has expired")
            End If

            '============================================================================================================
            'Create new Procedure generator
            '============================================================================================================
            oGenerator = New ProcedureGenerator(New ServersDLL.HighLighter(Application.StartupPath & "\TSQL.xml"), oOptions, oBase)
            RaiseEvent ReportMessage("Generating stored procedures")
            'Start generation
            CountItems()
            ' CountItems runs first so mintMax covers all servers before the first progress event
            ' arrives.
            For Each oServer As ServersDLL.DataLayer.Server In oServers
                For Each db As ServersDLL.DataLayer.Database In oServer.DatabaseCollection
                    For Each tbl As ServersDLL.DataLayer.Table In db.Tables
                        ' Clearing or creating the collection gives each object an empty list, so
                        ' repeated runs do not pile up procedures from earlier runs.
                        If tbl.StoredProcs Is Nothing = False Then
                            tbl.StoredProcs.Clear()
                        Else
                            tbl.StoredProcs = New ServersDLL.DataLayer.StoredProcCollection
                        End If
                    Next
                    For Each vu As ServersDLL.DataLayer.View In db.Views
                        If vu.StoredProcs Is Nothing = False Then
                            vu.StoredProcs.Clear()
                        Else
                            vu.StoredProcs = New ServersDLL.DataLayer.StoredProcCollection
                        End If
                    Next
                    For Each fnt As ServersDLL.DataLayer.StoredFunction In db.StoredFunctions
                        If fnt.StoredProcs Is Nothing = False Then
                            fnt.StoredProcs.Clear()
                        Else
                            fnt.StoredProcs = New ServersDLL.DataLayer.StoredProcCollection
                        End If
                    Next
                Next
                ' Called once per server, after that server's table, view and function collections
                ' have been reset.
                oGenerator.Generate(oServer, ProcType.SQLALL)
            Next


        Catch ex As Exception
            MsgBox(ex.Message)
        Finally
            RaiseEvent Finished(oServers)
        End Try
    End Sub
    ''' <summary>
    ''' Counts four progress steps per table, view and stored function; for example, 3 tables, 2
    ''' views and no functions give mintMax = 20.
    ''' </summary>
    Private Sub CountItems()
        mintCurrent = 0
        mintMax = 0
        For Each oServer As ServersDLL.DataLayer.Server In oServers
            For Each db As ServersDLL.DataLayer.Database In oServer.DatabaseCollection
                For Each tbl As ServersDLL.DataLayer.Table In db.Tables
                    mintMax += 4
                Next
                For Each vu As ServersDLL.DataLayer.View In db.Views
                    mintMax += 4
                Next
                For Each fnt As ServersDLL.DataLayer.StoredFunction In db.StoredFunctions
                    mintMax += 4
                Next
            Next
        Next
    End Sub
    ''' <summary>
    ''' With mintMax = 20, the fifth event gives CInt(5 / 0.2) = 25. Any events beyond the counted
    ''' total are held at 100. If nothing was counted, mintMax is 0, the division yields infinity,
    ''' and CInt throws OverflowException.
    ''' </summary>
    Private Sub Increment() Handles oGenerator.ReportProgress
        mintCurrent += 1
        Dim val As Integer
        val = CInt(mintCurrent / (mintMax / 100))
        If val > 100 Then val = 100
        RaiseEvent ReportProgress(val)
    End Sub
#End Region
End Class
