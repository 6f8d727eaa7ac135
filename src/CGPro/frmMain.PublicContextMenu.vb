' Declares one context menu field on the main form's partial class, so any part of frmMain can
' handle its events.
Imports System.Runtime.Serialization.Formatters.Soap
Imports System.Windows.Forms.Form
Imports System.Runtime.Serialization.Formatters.Binary
Imports Infragistics.Win.UltraWinTree
Imports SHDocVw
Imports ServersDLL
Imports ServersDLL.ServersHelper
Imports CGWizards
Imports CGWizards.CGWizards
Imports ZalraNex
Imports ZalraNex.ZalraNex
Imports DBDocumentor
Imports DBDocumentor.DBDocumentor
Imports ConnectionString
Imports SolutionBuilder
Imports System.ComponentModel
Imports Infragistics.Win.UltraWinStatusBar
Imports System.Windows
Imports GeneratorOptions
Imports CGPro.ProjectNode
Imports Infragistics.Win.UltraWinGrid
Imports System.Data.SqlClient
Imports CodeSmith.Engine
Imports Microsoft.Win32
Imports CGSecurity
Imports ActivationSecurity
Imports System.Management

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

#Region " Windows Form Designer generated code "

    ''' <summary>
    ''' Declared WithEvents, so frmMain methods can handle this menu's events with Handles clauses;
    ''' it holds Nothing until a ContextMenu is assigned, and reassigning it moves those handlers to
    ''' the new menu.
    ''' </summary>
    Public WithEvents ContextMenu3 As System.Windows.Forms.ContextMenu
#End Region


End Class
