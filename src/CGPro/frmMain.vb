' Defines the application's main window and its entry point, which runs the form on a
' single-threaded apartment thread. The constructor builds the form, and Dispose tears down the
' designer's component container before the base form. The WithEvents fields hold the menus,
' docking windows, tree, property grid, toolbar and progress bar whose events the form handles.
' The remaining fields are shared state: generator options, recent-project and menu datasets,
' server collections, project paths, and pairs of reflected events with their handler delegates.
' Option Strict Off allows late binding and implicit narrowing conversions throughout.
Option Strict Off
Option Explicit On 

Imports System
Imports System.Threading
Imports System.Windows.Forms
Imports System.ComponentModel
Imports System.Reflection
Imports Microsoft.VisualBasic
Imports System.Data
Imports System.Data.SqlClient
Imports System.Security.Cryptography
Imports ServersDLL.DataLayer
Imports GeneratorOptions
Imports CGSecurity
Imports ActivationSecurity
Imports System.Runtime.Serialization.Formatters.Soap
Imports System.Web.Services.Protocols
Imports ZalraNex.DBLoader
Imports Infragistics.Win.UltraWinTree
Imports Infragistics.Win.UltraWinDock
Imports Infragistics.Win.UltraWinProgressBar
Imports SolutionBuilder
Imports Infragistics.Win


Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

#Region " Windows Form Designer generated code "

    ''' <summary>
    ''' Field initializers such as moSplash run right after MyBase.New and before
    ''' InitializeComponent, so the splash form already exists when the controls are created.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Releases the component container only on an explicit dispose, when disposing is True, and
    ''' never from a finalizer. The base form is disposed in both cases.
    ''' </summary>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The Nothing check covers a form whose designer code created no container, which would
        ' otherwise raise a NullReferenceException here.
        If disposing AndAlso Not (components Is Nothing) Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    Friend WithEvents mnuOptionsRestoreDefaults As MenuItem
    Friend WithEvents PropertyGrid1 As PropertyGrid
    Friend WithEvents mnuRefresh_Database As MenuItem
    Friend WithEvents DockableWindow2 As DockableWindow
    Friend WithEvents mnuRemove_Database As MenuItem
    Friend WithEvents mnuMain As System.Windows.Forms.MainMenu
    Friend WithEvents mnuFile As System.Windows.Forms.MenuItem
    Friend WithEvents mnuFileNewProject As System.Windows.Forms.MenuItem
    Friend WithEvents mnuFileOpenProject As System.Windows.Forms.MenuItem
    Friend WithEvents mnuFileCloseProject As System.Windows.Forms.MenuItem
    Friend WithEvents lblMessage As System.Windows.Forms.Label
    Friend WithEvents WindowDockingArea2 As WindowDockingArea
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    Friend WithEvents MenuItem5 As System.Windows.Forms.MenuItem
    Friend WithEvents _frmMainUnpinnedTabAreaTop As UnpinnedTabArea
    Friend WithEvents TextBox1 As TextBox
    Friend WithEvents mnuFileSaveProjectAndOpenInDotNet As System.Windows.Forms.MenuItem
    Friend WithEvents mnuHelpActivate As System.Windows.Forms.MenuItem
    Friend WithEvents _frmMainUnpinnedTabAreaBottom As UnpinnedTabArea
    Friend WithEvents imlMain As ImageList
    Friend WithEvents MenuItem8 As MenuItem
    Friend WithEvents mnuClearUserSettings As System.Windows.Forms.MenuItem
    Friend WithEvents mnuFileRecentProjects As System.Windows.Forms.MenuItem
    Friend WithEvents _frmMainUnpinnedTabAreaRight As UnpinnedTabArea
    Friend WithEvents MenuItem10 As System.Windows.Forms.MenuItem
    Friend WithEvents mnuFileExit As System.Windows.Forms.MenuItem
    Friend WithEvents mnuProject As System.Windows.Forms.MenuItem
    Friend WithEvents mnuProjectSetAsStartupProject As System.Windows.Forms.MenuItem
    Friend WithEvents _frmMainUnpinnedTabAreaLeft As UnpinnedTabArea
    Friend WithEvents tlbMain As System.Windows.Forms.ToolBar
    Friend WithEvents mnuProjectProjectProperties As System.Windows.Forms.MenuItem
    Friend WithEvents mnuRefresh_All2 As MenuItem
    Friend WithEvents mnuBuild As System.Windows.Forms.MenuItem
    Friend WithEvents mnuHelp As System.Windows.Forms.MenuItem
    Friend WithEvents mnuFileSaveProject As System.Windows.Forms.MenuItem
    Friend WithEvents mnuHelpContents As System.Windows.Forms.MenuItem
    Friend WithEvents mnuHelpIndex As System.Windows.Forms.MenuItem
    Friend WithEvents pgbProgress As UltraProgressBar
    Friend WithEvents mnuHelpSearch As MenuItem
    Friend WithEvents mnuHelpAbout As MenuItem
    Friend WithEvents DockableWindow1 As DockableWindow
    Friend WithEvents mnuProjectAddDatabase As MenuItem
    Friend WithEvents MenuItem2 As MenuItem
    Friend WithEvents Helper As HelpProvider
    Friend WithEvents WindowDockingArea1 As WindowDockingArea
    Friend WithEvents mnuContextAddDatabase As MenuItem
    Friend WithEvents ContextMenu2 As System.Windows.Forms.ContextMenu
    Friend WithEvents StatusBar1 As StatusBar
    Friend WithEvents mnuFileSaveCGPro As MenuItem
    Friend WithEvents utTree As UltraTree
    Friend WithEvents mnuOptions As System.Windows.Forms.MenuItem
    Friend WithEvents _frmMainAutoHideControl As AutoHideControl
    Friend WithEvents mnuClearUserOptions As MenuItem
    Friend WithEvents mnuOptionsSetCurrent As MenuItem
    ''' <summary>
    ''' Marked WithEvents so that methods declared with Handles on this field are attached
    ''' automatically whenever it is assigned.
    ''' </summary>
    Friend WithEvents UltraDockManager1 As UltraDockManager

    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' Windows Forms needs a single-threaded apartment for COM-based features such as the
    ''' clipboard, drag-and-drop and common dialogs. Application.Run returns only after this form
    ''' closes.
    ''' </summary>
    <STAThread()> Public Shared Sub Main()
        System.Windows.Forms.Application.Run(New frmMain)
    End Sub

#End Region
    Private moSplash As New frmSplash

    ''' <summary>
    ''' Starts False, so toolbar clicks are refused until some other code sets it to True.
    ''' </summary>
    Private mbToolbarClickAllowed As Boolean = False
    ''' <summary>
    ''' Two separate instances of GeneratorOptions, so a change made to one never appears in the
    ''' other.
    ''' </summary>
    Private moGenerateOptions As New GeneratorOptions.GeneratorOptions
    Private moSavingOptions As New GeneratorOptions.GeneratorOptions

    Private msCurrentKey As String
    Private moRecentProjectsDataset As New DataSet
    Private msType As String = ""
    Private moConnection As ConnectionString.ConnectionString
    Private mbSaveRequired As Boolean = False
    Private moMenuDataSet As New DataSet
    Private moServerCollection As ServerCollection
    Private moDatabase As Database
    Private moServer As Server

    ''' <summary>
    ''' Each Delegate field is paired by name with one of the EventInfo fields below, for example
    ''' SWHandler with ShowWindowInfo and RPHandler with ReportProgressInfo. Holding on to the same
    ''' delegate instance is what EventInfo.RemoveEventHandler needs in order to detach that handler
    ''' later.
    ''' </summary>
    Dim SWHandler As [Delegate]
    Dim RPHandler As [Delegate]
    Dim RMHandler As [Delegate]
    Dim FinHandler As [Delegate]
    Dim ErrorHandler As [Delegate]
    Dim ShowWindowInfo As System.Reflection.EventInfo
    Dim ReportMessageInfo As System.Reflection.EventInfo
    Dim ReportProgressInfo As System.Reflection.EventInfo
    Dim FinishedInfo As System.Reflection.EventInfo
    Dim ErrorInfo As System.Reflection.EventInfo
    Dim moWorkingServers As ServerCollection
    Dim moOldServers As ServerCollection
    Dim msProjectFile As String = ""
    ''' <summary>
    ''' Resolves to a "CG Pro Projects" folder under the current user's documents folder. The
    ''' trailing backslash lets a file name be appended directly to the path.
    ''' </summary>
    Dim msProjectDirectory As String = Environment.GetFolderPath(Environment.SpecialFolder.Personal) & "\CG Pro Projects\"
    ''' <summary>
    ''' Built from the executable's folder, so the Defaults directory moves with the installation.
    ''' </summary>
    Dim msDefaultDirectory As String = Application.StartupPath & "\Defaults\"
    ''' <summary>
    ''' Has no initializer, so it stays Nothing until it is assigned, unlike the two options objects
    ''' above.
    ''' </summary>
    Private moLoadedOptions As GeneratorOptions.GeneratorOptions
    Private msHelpLocation As String
    Private mbChecking As Boolean = False

End Class
