' Generates web form pages and their code-behind for every server and database the host supplies,
' and stores the generated text on the schema objects and servers. After Initialize stores the
' server collection, options and key, HandleMenu(0) runs GenerateWebApp. For each database it runs
' a locate-page pass (WriteAppFiles) and a data-entry-page pass (WriteDataFiles) over the tables,
' views and stored functions, then builds web.config text and a stylesheet for the server. Each
' page comes from fragments of WebFormTemplate.xml in the startup folder with @@ placeholders
' replaced, so Replace order matters wherever one placeholder name begins another. FieldToControl
' is shared by every builder, so markup, declarations and value-reading code agree on each
' control's type and prefixed name.
Imports AddinsDLL
Imports System.Text
Imports System.IO
Imports ServersDLL.DataLayer

''' <summary>
''' Host add-in that turns the schema model into web page text. Only Initialize fills its private
''' state (Servers, Options, _key), so every generation method assumes Initialize has already run.
''' SetupProgress resets the two progress counters at the start of each run.
''' </summary>
Public Class Addin
    Inherits AddinsDLL.AddIns

    ''' <summary>
    ''' Raised once at the start of each GenerateWebApp run, with a fixed status message.
    ''' </summary>
    Public Event ReportMessage(ByVal pMessage As String)
    ''' <summary>
    ''' Raised with any exception from HandleMenu or from a generation run. A run stops at the first
    ''' exception, so servers after the failing one are left untouched.
    ''' </summary>
    Public Event ReportError(ByVal ex As Exception)
    ''' <summary>
    ''' Raised from GenerateWebApp's Finally block, so the host gets the server collection back
    ''' after every run, whether it succeeded or failed.
    ''' </summary>
    Public Event Finished(ByVal oServer As Object)
    Public Event ShowWindow(ByVal pForm As System.Windows.Forms.Form)
    ''' <summary>
    ''' Carries a percentage computed in UpdateProgress and clamped to 100.
    ''' </summary>
    Public Event ReportProgress(ByVal pCurrent As Integer)

    ''' <summary>
    ''' Set by Initialize from the host's object. GenerateWebApp and SetupProgress iterate it, so it
    ''' must be a ServerCollection or the DirectCast in Initialize throws InvalidCastException.
    ''' </summary>
    Private Servers As ServersDLL.DataLayer.ServerCollection
    ''' <summary>
    ''' Generation settings shared by all builders: control, form and button prefixes, project name,
    ''' namespaces, region names, table prefix, colours, logo file and the UseTypes switch, which
    ''' changes several emitted statements.
    ''' </summary>
    Private Options As GeneratorOptions.GeneratorOptions
    Private DS As New DataSet
    'Progress Variables
    Private mintCurrent As Integer
    ''' <summary>
    ''' Total units of work for a run: two per table, view and stored function, one for each of the
    ''' two per-database passes. mintCurrent counts the units already done.
    ''' </summary>
    Private mintTotal As Integer

    ''' <summary>
    ''' Key handed to AddinsDLL.Support before any generation starts; it is stored unchanged by
    ''' Initialize.
    ''' </summary>
    Private _key As String

#Region "Not Used As Yet"
    ''' <summary>
    ''' Empty override; calls from the host have no effect.
    ''' </summary>
    Public Overrides Sub GetNextWindow()
    End Sub
    Public Overrides Sub GetUserOptions()
    End Sub
#End Region

#Region "Generate LogicLayer"
    ''' <summary>
    ''' Dispatches host menu choices. Only option 0 does anything (it runs GenerateWebApp); any
    ''' other value is ignored silently. Exceptions go to the host through ReportError rather than
    ''' being thrown.
    ''' </summary>
    Public Overrides Sub HandleMenu(ByVal pOption As Integer)
        Try
            Select Case pOption

                Case 0
                    GenerateWebApp()

            End Select
        Catch Ex As Exception
            RaiseEvent ReportError(Ex)
        End Try
    End Sub

    ''' <summary>
    ''' Must be called before HandleMenu, because this is the only place Servers, Options and _key
    ''' are set. A wrong object type for either cast throws here rather than later.
    ''' </summary>
    Public Overrides Sub Initialize(ByVal oServer As Object, ByVal oOptions As Object, ByVal Key As String)
        Servers = DirectCast(oServer, ServersDLL.DataLayer.ServerCollection)
        Options = DirectCast(oOptions, GeneratorOptions.GeneratorOptions)
        _key = Key
    End Sub

    Public Overrides Sub UseWizardFlag()
    End Sub
#End Region

    ''' <summary>
    ''' Runs one full generation. The Support check comes before SetupProgress, so an expired
    ''' product throws before any object is changed. The throw is caught below and reported, and
    ''' Finished still fires. Per server, every database goes through both passes, and the write
    ''' flag is combined across all of them.
    ''' </summary>
    Private Sub GenerateWebApp()
        Dim mblnWriteFile As Boolean = False

        RaiseEvent ReportMessage("Generating Web Application")
        Dim objDB As Database
        Dim objServer As Server
        Dim support As AddinsDLL.Support
        Try
            support = New AddinsDLL.Support(_key, "681")
            ' Throwing here skips all generation; the exception message is what the host receives
            ' through ReportError.
            If support.Expired Then
                Throw New Exception("You are not allowed to generate this layer as your product has expired")
            End If
            SetupProgress()

            For Each objServer In Servers
                ' Reset for each server, so support files are built only for servers whose own
                ' databases produced pages.
                mblnWriteFile = False
                For Each objDB In objServer.DatabaseCollection
                    ' Set on the server once per database; the value is the same each time, so
                    ' repeating the assignment does not change the outcome.
                    objServer.GeneratedApplicationType = ServersDLL.DataLayer.GeneratedAppType.Web
                    ' The call sits on the left of Or; VB's Or evaluates both sides anyway, so
                    ' neither pass is ever skipped. A True from any database keeps the flag True.
                    ' Both passes also advance progress for every object, selectable or not.
                    mblnWriteFile = WriteAppFiles(objDB, objServer) Or mblnWriteFile
                    mblnWriteFile = WriteDataFiles(objDB, objServer) Or mblnWriteFile
                Next
                ' web.config and the stylesheet are built once per server, after all its
                ' databases. This happens only when at least one of its databases had at least one
                ' selectable object.
                If mblnWriteFile Then
                    ' The web.config text lists a connection string for every database of the
                    ' server, including databases that produced no page.
                    objServer.SupportingScript = CreateSupportFiles(objServer.DatabaseCollection)
                    ' The stylesheet depends only on Options, so every server gets the same text
                    ' in MainFormScript.
                    objServer.MainFormScript = CreateStyleSheet()

                End If
            Next

        Catch Ex As Exception
            RaiseEvent ReportError(Ex)
        Finally
            RaiseEvent Finished(Servers)
        End Try
    End Sub

    ''' <summary>
    ''' Counts the work before any page is built, so UpdateProgress can report a percentage.
    ''' Example: one database with 5 tables, 3 views and 2 stored functions gives mintTotal = 20,
    ''' because WriteAppFiles and WriteDataFiles each call UpdateProgress once per object. Objects
    ''' that are not selectable still count, matching the unconditional UpdateProgress calls.
    ''' </summary>
    Private Sub SetupProgress()
        Dim objT As ServersDLL.DataLayer.Table
        Dim objV As ServersDLL.DataLayer.View
        Dim objS As ServersDLL.DataLayer.StoredFunction
        Dim objDB As Database
        Dim objServer As Server

        mintCurrent = 0
        mintTotal = 0
        For Each objServer In Servers
            For Each objDB In objServer.DatabaseCollection
                For Each objT In objDB.Tables
                    mintTotal += 2
                Next
                For Each objV In objDB.Views
                    mintTotal += 2
                Next
                For Each objS In objDB.StoredFunctions
                    mintTotal += 2

                Next
            Next
        Next

    End Sub

    ''' <summary>
    ''' Advances one unit and reports the percentage. Example: with mintTotal = 20, the seventh call
    ''' gives 7 / (20 / 100) = 7 / 0.2 = 35. CInt rounds to the nearest integer, sending halves to
    ''' the even value. It is only called inside loops over objects that SetupProgress counted, so
    ''' mintTotal is at least 2 whenever it runs.
    ''' </summary>
    Private Sub UpdateProgress()
        Dim intProgress As Integer

        mintCurrent += 1
        intProgress = CInt(mintCurrent / (mintTotal / 100))
        ' The clamp keeps the reported percentage in range even if more calls arrive than were
        ' counted.
        If intProgress > 100 Then intProgress = 100
        RaiseEvent ReportProgress(intProgress)


    End Sub

    ''' <summary>
    ''' First pass for one database. For each table, view and stored function whose GenerationObject
    ''' allows select, it builds the locate page markup and its code-behind and stores them in the
    ''' Find* properties. Returns True when at least one object got a page. One GenerationObject is
    ''' reused by swapping BaseObject, so its answers always refer to the current object.
    ''' </summary>
    Private Function WriteAppFiles(ByRef objDB As Database, ByVal objServer As Server) As Boolean

        Dim objG As AddinsDLL.GenerationObject
        Dim objT As Table
        Dim objU As UIObject
        Dim objS As ServersDLL.DataLayer.StoredFunction
        Dim objV As ServersDLL.DataLayer.View
        Dim mblnWriteFile As Boolean
        Dim arrPageLinks As ArrayList

        objG = New AddinsDLL.GenerationObject(Options)
        mblnWriteFile = False
        ' The link list spans every database on the server, so each locate page links to every
        ' selectable object there, not only to those in this database. The list is rebuilt on each
        ' call.
        arrPageLinks = BuildPageLinks(objServer)

        'EXECUTE TABLES
        For Each objT In objDB.Tables
            objG.BaseObject = objT
            If objG.SelectAllowed Then

                objU = New ServersDLL.DataLayer.UIObject
                ' Markup and code-behind take the same link list, so the HTML links and their
                ' code-behind declarations stay in step.
                objU.Script = BuildLocateForm(objDB, objG, arrPageLinks)
                objT.FindUICodeBehind = BuildLocateCodeBehind(objG, objDB, arrPageLinks)
                objT.FindUserInterfaceObject = objU
                mblnWriteFile = True
            End If
            ' Called for every object, including non-selectable ones, to match the two units per
            ' object counted in SetupProgress.
            UpdateProgress()
        Next

        'EXECUTE VIEWS
        For Each objV In objDB.Views
            objG.BaseObject = objV
            If objG.SelectAllowed Then
                objU = New ServersDLL.DataLayer.UIObject
                objU.Script = BuildLocateForm(objDB, objG, arrPageLinks)
                objV.FindUICodeBehind = BuildLocateCodeBehind(objG, objDB, arrPageLinks)
                objV.FindUserInterfaceObject = objU
                mblnWriteFile = True
            End If
            UpdateProgress()
        Next

        'EXECUTE STORED FUNCTIONS
        For Each objS In objDB.StoredFunctions
            objG.BaseObject = objS
            If objG.SelectAllowed Then
                objU = New ServersDLL.DataLayer.UIObject
                objU.Script = BuildLocateForm(objDB, objG, arrPageLinks)
                objS.FindUICodeBehind = BuildLocateCodeBehind(objG, objDB, arrPageLinks)

                objS.FindUserInterfaceObject = objU
                mblnWriteFile = True
            End If
            UpdateProgress()
        Next

        Return mblnWriteFile

    End Function

    ''' <summary>
    ''' Builds the locate page HTML from the HTMLViewPage fragment. It holds a search-parameter
    ''' table for input-only fields, grid columns for the other fields, optional delete and add-new
    ''' controls, links to every locate page and an optional logo cell. A fresh Template is loaded
    ''' from WebFormTemplate.xml on every call.
    ''' </summary>
    Private Function BuildLocateForm(ByVal objDB As Database, ByVal objG As AddinsDLL.GenerationObject, ByVal arrPageLinks As ArrayList) As String

        Dim objT As AddinsDLL.Template
        Dim strF As String

        objT = New AddinsDLL.Template("HTML", Application.StartupPath & "\WebFormTemplate.xml", Options)

        strF = objT.GetItem("HTMLViewPage")
        ' @@LANGUAGESUFFIX must be replaced before @@LANGUAGE, which is its prefix. The reverse
        ' order would turn @@LANGUAGESUFFIX into the language item followed by "SUFFIX".
        strF = strF.Replace("@@METALANGUAGE", objG.GetLanguageItem("MetaLanguage"))
        strF = strF.Replace("@@LANGUAGESUFFIX", objG.GetLanguageItem("CodeSuffix"))
        strF = strF.Replace("@@LANGUAGE", objG.GetLanguageItem("ASMXLanguage"))
        ' Example: FormPrefix "frm" and generation name "Customer" give "frmLocateCustomer". This
        ' is the same target BuildPageLinks derives from "Locate Customer" once the space is
        ' removed.
        strF = strF.Replace("@@FORMNAME", Options.InterfaceGenerationOptions.FormPrefix & "Locate" & objG.GenerationName)
        strF = strF.Replace("@@APPLICATIONNAME", Options.ProjectName & "UserInterface")
        strF = strF.Replace("@@PAGETITLE", "Locate " & objG.GenerationName)
        strF = strF.Replace("@@FORMID", "Locate" & objG.GenerationName)

        ' The logo cell is included only when the configured logo file exists on the generating
        ' machine; its path is written into the page exactly as given in the options.
        If File.Exists(Options.InterfaceGenerationOptions.LogoFilename) Then
            strF = strF.Replace("@@LOGOCELL", objT.GetItem("LogoCell").Replace("@@LOGOPATH", Options.InterfaceGenerationOptions.LogoFilename))
        Else
            ' Removes the placeholder together with its CRLF so no empty line is left; this relies
            ' on that template line ending in CRLF.
            strF = strF.Replace("@@LOGOCELL" & vbCrLf, "")
        End If

        If objG.DeleteAllowed Then
            strF = strF.Replace("@@DELETECONTROL", objT.GetItem("DeleteHTML"))
        Else
            strF = strF.Replace("@@DELETECONTROL", "")
        End If
        If objG.InsertAllowed Then
            strF = strF.Replace("@@ADDNEWBUTTON", objT.GetItem("AddNew Button"))
        Else
            strF = strF.Replace("@@ADDNEWBUTTON", "")

        End If
        strF = strF.Replace("@@PAGELINKS", BuildPageLinks(arrPageLinks, objT))

        strF = strF.Replace("@@DATAGRIDNAME", Options.InterfaceGenerationOptions.GridPrefix & objG.GenerationName & "Grid")
        strF = strF.Replace("@@DATACOLUMNS", BuildColumns(objG, objT))
        strF = strF.Replace("@@BUTTONPREFIX", Options.InterfaceGenerationOptions.ButtonPrefix)
        ' Boolean.ToString writes "True" or "False" into the markup.
        strF = strF.Replace("@@ADDNEWVISIBLE", objG.InsertAllowed.ToString)
        ' Input-only fields become search parameters here, while BuildColumns takes the remaining
        ' fields as grid columns. Every non-binary field therefore lands in exactly one of the
        ' two.
        strF = strF.Replace("@@FUNCTIONTABLE", BuildFunctionTable(objDB, objG, objT))

        Return strF

    End Function
    ''' <summary>
    ''' Builds the parameter input rows for input-only, non-binary fields. Each row is a control
    ''' chosen by FieldToControl and named with the option prefix plus the field name. Returns ""
    ''' when no field qualifies, so the page gets no parameter table at all.
    ''' </summary>
    Private Function BuildFunctionTable(ByVal objDB As Database, ByVal objG As AddinsDLL.GenerationObject, ByVal objT As AddinsDLL.Template) As String
        Dim objF As ServersDLL.DataLayer.Field
        Dim strItem As String
        Dim strF As String = ""
        Dim strPrefix As String
        Dim sbItems As New StringBuilder
        Dim strControlType As String
        Dim intLines As Integer
        Dim intWidth As Integer
        Dim intMaxWidth As Integer

        For Each objF In objG.Fields
            If Not objG.IsBinaryArray(objF.Type) AndAlso objF.IsInputOnly Then
                strControlType = FieldToControl(objF, objDB)
                ' FieldToControl only returns TextBox, CheckBox, ComboBox or Calendar, so one
                ' branch always runs and both strItem and strPrefix are always set.
                If strControlType = "TextBox" Then
                    strItem = objT.GetItem("WebTextBox")

                    strPrefix = Options.InterfaceGenerationOptions.TextBoxPrefix
                    strItem = strItem.Replace("@@MAXLENGTH", GetMaxLength(objF, objT))
                    ' Fields shorter than 500 get a measured single-line width. Longer ones get a
                    ' fixed 600-pixel, six-line multi-line box; for example nvarchar(4000) gives
                    ' width 600 and height (6 - 1) * 20 = 100.
                    If objF.Length < 500 Then
                        intWidth = FillControlWidth(objF, intLines, objT)

                        strItem = strItem.Replace("@@MULTILINE", "")

                        ' Set after FillControlWidth returns, so for these fields the height below
                        ' is (1 - 1) * 20 = 0 whatever line count was measured.
                        intLines = 1
                    Else
                        intWidth = 600
                        intLines = 6
                        strItem = strItem.Replace("@@MULTILINE", objT.GetItem("MultiLine"))
                    End If
                    If intWidth > intMaxWidth Then intMaxWidth = intWidth
                    strItem = strItem.Replace("@@TEXTWIDTH", intWidth.ToString)
                    strItem = strItem.Replace("@@TEXTHEIGHT", CStr((intLines - 1) * 20))
                ElseIf strControlType = "CheckBox" Then
                    strItem = objT.GetItem("WebCheckBox")
                    strPrefix = Options.InterfaceGenerationOptions.CheckBoxPrefix
                ElseIf strControlType = "ComboBox" Then
                    strItem = objT.GetItem("WebComboBox")
                    strPrefix = Options.InterfaceGenerationOptions.ComboBoxPrefix
                ElseIf strControlType = "Calendar" Then
                    strItem = objT.GetItem("WebCalendar")
                    strPrefix = Options.InterfaceGenerationOptions.DatePickerPrefix
                End If
                ' The caption is the raw field name. The control name carries the option prefix so
                ' that code-behind names from FieldToControlName find the same control.
                strItem = strItem.Replace("@@NAME", strPrefix & objF.Name)
                strItem = strItem.Replace("@@CAPTION", objF.Name)
                sbItems.Append(strItem)

            End If

        Next
        ' An empty builder means no input-only fields; strF then stays "" and @@FUNCTIONTABLE
        ' disappears from the page.
        If Not sbItems.ToString.Length = 0 Then
            strF = objT.GetItem("Parameter Table")
            strF = strF.Replace("@@ROWS", sbItems.ToString)
        End If

        Return strF

    End Function
    Private Function BuildColumns(ByVal objG As AddinsDLL.GenerationObject, ByVal objT As AddinsDLL.Template) As String
        Dim objF As ServersDLL.DataLayer.Field
        Dim strItem As String
        Dim strColumns As String

        For Each objF In objG.Fields
            If Not objG.IsBinaryArray(objF.Type) AndAlso Not objF.IsInputOnly Then
                strItem = objT.GetItem("DataColumn")
                strItem = strItem.Replace("@@CELLDATAFIELD", objF.SQLName.Replace("[", "").Replace("]", ""))
                strItem = strItem.Replace("@@CELLTITLE", objF.Name)

                strColumns = strColumns & strItem
            End If

        Next

        Return strColumns
    End Function


    ''' <summary>
    ''' Turns the "linkId|text" entries from the other overload into PageLink HTML. With FormPrefix
    ''' "frm", "lnkOrder|Locate Order" gives link name lnkOrder, target frmLocateOrder (spaces
    ''' removed) and text "Locate Order&lt;BR&gt;". Entries that do not split into exactly two parts
    ''' are skipped, and an empty list yields Nothing, which removes the placeholder.
    ''' </summary>
    Private Function BuildPageLinks(ByVal arrPageLinks As ArrayList, ByVal objT As AddinsDLL.Template) As String
        Dim strTable As String
        Dim strArray() As String
        Dim strF As String

        For Each strTable In arrPageLinks
            strArray = strTable.Split("|"c)
            If strArray.Length = 2 Then
                strTable = objT.GetItem("PageLink")
                strTable = strTable.Replace("@@LINKNAME", strArray(0))
                strTable = strTable.Replace("@@FORMNAME", Options.InterfaceGenerationOptions.FormPrefix & strArray(1).Replace(" ", ""))
                strTable = strTable.Replace("@@LINKTEXT", strArray(1) & "<BR>")
                strF &= strTable
            End If
        Next

        Return strF

    End Function
    ''' <summary>
    ''' Collects one "lnk&lt;name&gt;|Locate &lt;name&gt;" entry per selectable table, view and
    ''' stored function across all databases of the server. Entries follow database order, with
    ''' tables, then views, then functions within each database. Both the HTML links and the
    ''' code-behind link declarations are built from this list, so readers of it depend on this
    ''' exact format.
    ''' </summary>
    Private Function BuildPageLinks(ByVal objServer As ServersDLL.DataLayer.Server) As ArrayList
        Dim objT As ServersDLL.DataLayer.Table
        Dim objS As ServersDLL.DataLayer.StoredFunction
        Dim objG As AddinsDLL.GenerationObject
        Dim objV As ServersDLL.DataLayer.View
        Dim objDB As ServersDLL.DataLayer.Database

        Dim arrPageLinks As New ArrayList

        objG = New AddinsDLL.GenerationObject(Options)
        For Each objDB In objServer.DatabaseCollection
            For Each objT In objDB.Tables
                objG.BaseObject = objT
                If objG.SelectAllowed Then
                    arrPageLinks.Add("lnk" & objG.GenerationName & "|Locate " & objG.GenerationName)
                End If
            Next

            For Each objV In objDB.Views
                objG.BaseObject = objV
                If objG.SelectAllowed Then
                    arrPageLinks.Add("lnk" & objG.GenerationName & "|Locate " & objG.GenerationName)
                End If
            Next

            For Each objS In objDB.StoredFunctions
                objG.BaseObject = objS
                If objG.SelectAllowed Then
                    arrPageLinks.Add("lnk" & objG.GenerationName & "|Locate " & objG.GenerationName)
                End If
            Next
        Next

        Return arrPageLinks

    End Function
    ''' <summary>
    ''' Second pass for one database. It mirrors WriteAppFiles but builds the data-entry page and
    ''' its code-behind into UserInterfaceObject and UICodeBehind. Its UpdateProgress calls supply
    ''' the second of the two units per object.
    ''' </summary>
    Private Function WriteDataFiles(ByRef objDB As Database, ByVal objServer As Server) As Boolean

        Dim objT As Table
        Dim objU As UIObject
        Dim objS As ServersDLL.DataLayer.StoredFunction
        Dim objV As ServersDLL.DataLayer.View
        Dim mblnWriteFile As Boolean

        Dim objG As AddinsDLL.GenerationObject
        Dim arrPageLinks As ArrayList

        objG = New AddinsDLL.GenerationObject(Options)
        mblnWriteFile = False
        ' Rebuilt here, although WriteAppFiles built the same list for the same server; each call
        ' scans every database on the server.
        arrPageLinks = BuildPageLinks(objServer)

        'EXECUTE TABLES
        For Each objT In objDB.Tables
            objG.BaseObject = objT
            If objG.SelectAllowed Then

                objU = New ServersDLL.DataLayer.UIObject
                objU.Script = BuildDataForm(objG, objDB, arrPageLinks)
                objT.UICodeBehind = BuildDataCodeBehind(objG, objDB, arrPageLinks)
                objT.UserInterfaceObject = objU
                mblnWriteFile = True
            End If
            UpdateProgress()
        Next

        'EXECUTE VIEWS
        For Each objV In objDB.Views
            objG.BaseObject = objV
            If objG.SelectAllowed Then
                objU = New ServersDLL.DataLayer.UIObject
                objU.Script = BuildDataForm(objG, objDB, arrPageLinks)
                objV.UICodeBehind = BuildDataCodeBehind(objG, objDB, arrPageLinks)
                objV.UserInterfaceObject = objU
                mblnWriteFile = True
            End If
            UpdateProgress()
        Next

        'EXECUTE STORED FUNCTIONS
        For Each objS In objDB.StoredFunctions
            objG.BaseObject = objS
            If objG.SelectAllowed Then
                objU = New ServersDLL.DataLayer.UIObject
                objU.Script = BuildDataForm(objG, objDB, arrPageLinks)
                objS.UICodeBehind = BuildDataCodeBehind(objG, objDB, arrPageLinks)
                objS.UserInterfaceObject = objU
                mblnWriteFile = True
            End If
            UpdateProgress()
        Next

        Return mblnWriteFile

    End Function
    ''' <summary>
    ''' Builds the data-entry page HTML: a save button only when insert or update is allowed, the
    ''' logo cell, related-table links, page links and one control per editable field. Related links
    ''' appear only for tables without a foreign key whose primary key fields are referenced by
    ''' other fields.
    ''' </summary>
    Private Function BuildDataForm(ByVal objG As AddinsDLL.GenerationObject, ByVal objDB As ServersDLL.DataLayer.Database, ByVal arrPageLinks As ArrayList) As String
        Dim objF As ServersDLL.DataLayer.Field
        Dim objT As New AddinsDLL.Template("HTML", Application.StartupPath & "\WebFormTemplate.xml", Options)
        Dim strRelatedLinks As String = ""
        Dim strF As String
        Dim objRelatedField As ServersDLL.DataLayer.Field

        strF = objT.GetItem("HTMLDataPage")

        If objG.InsertAllowed OrElse objG.UpdateAllowed Then
            strF = strF.Replace("@@SAVEBUTTON", objT.GetItem("SaveButton"))
        Else
            strF = strF.Replace("@@SAVEBUTTON", "")
        End If

        strF = strF.Replace("@@METALANGUAGE", objG.GetLanguageItem("MetaLanguage"))
        strF = strF.Replace("@@LANGUAGESUFFIX", objG.GetLanguageItem("CodeSuffix"))
        strF = strF.Replace("@@LANGUAGE", objG.GetLanguageItem("ASMXLanguage"))
        strF = strF.Replace("@@FORMNAME", Options.InterfaceGenerationOptions.FormPrefix & objG.GenerationName)
        strF = strF.Replace("@@APPLICATIONNAME", Options.ProjectName & "UserInterface")
        strF = strF.Replace("@@PAGETITLE", objG.GenerationName)
        If File.Exists(Options.InterfaceGenerationOptions.LogoFilename) Then
            strF = strF.Replace("@@LOGOCELL", objT.GetItem("LogoCell").Replace("@@LOGOPATH", Options.InterfaceGenerationOptions.LogoFilename))
        Else
            strF = strF.Replace("@@LOGOCELL" & vbCrLf, "")
        End If

        'Build Related Links
        If Not objG.TableHasFK() Then
            If objG.BaseObjectType = "Table" Then
                For Each objF In objG.Fields
                    If objF.IsPrimaryKey Then
                        For Each objRelatedField In objG.RelatedFields(objF, objDB)
                            ' Appends a RelatedLink fragment and replaces @@TABLENAME across the
                            ' whole accumulated string. Earlier links have no placeholder left, so
                            ' only the new one changes. This assumes FindByName finds the related
                            ' field's table.
                            strRelatedLinks &= objT.GetItem("RelatedLink")
                            strRelatedLinks = strRelatedLinks.Replace("@@TABLENAME", objDB.Tables.FindByName(objRelatedField.Table).GenerateName)
                        Next
                    End If
                Next
                ' The Trim check means a run of whitespace counts as no links.
                If Not strRelatedLinks.Trim = "" Then
                    strF = strF.Replace("@@SHOWRELATEDTABLE", objT.GetItem("ShowRelatedTable").Replace("@@RELATEDLINKS", strRelatedLinks))
                Else
                    strF = strF.Replace("@@SHOWRELATEDTABLE", "")
                End If
            Else
                strF = strF.Replace("@@SHOWRELATEDTABLE", "")
            End If
        Else
            strF = strF.Replace("@@SHOWRELATEDTABLE", "")
        End If
        'Page Links
        strF = strF.Replace("@@PAGELINKS", BuildPageLinks(arrPageLinks, objT))


        ' Editable fields become controls here; input-only fields appear only in the locate page's
        ' parameter table.
        strF = strF.Replace("@@DATACONTROLS", BuildDataControls(objG, objT, objDB))

        Return strF
    End Function

    Private Function BuildDataControls(ByVal objG As AddinsDLL.GenerationObject, ByVal objT As AddinsDLL.Template, ByVal objDB As Database) As String
        Dim objF As ServersDLL.DataLayer.Field
        Dim strItem As String
        Dim strPrefix As String
        Dim strTableItems As String
        Dim strControlType As String
        Dim intLines As Integer
        Dim intWidth As Integer
        Dim intMaxWidth As Integer

        For Each objF In objG.Fields
            If Not objG.IsBinaryArray(objF.Type) AndAlso Not objF.IsInputOnly Then
                strItem = ""
                strPrefix = ""
                strControlType = FieldToControl(objF, objDB)
                If strControlType = "TextBox" Then
                    strItem = objT.GetItem("WebTextBox")

                    strPrefix = Options.InterfaceGenerationOptions.TextBoxPrefix
                    strItem = strItem.Replace("@@MAXLENGTH", GetMaxLength(objF, objT))

                    ' Same sizing rule as the parameter table: under 500 gets a measured width and
                    ' height 0, otherwise 600 pixels wide and 100 high with the MultiLine
                    ' fragment.
                    If objF.Length < 500 Then
                        intWidth = FillControlWidth(objF, intLines, objT)

                        strItem = strItem.Replace("@@MULTILINE", "")

                        intLines = 1
                    Else
                        intWidth = 600
                        intLines = 6
                        strItem = strItem.Replace("@@MULTILINE", objT.GetItem("MultiLine"))
                    End If
                    If intWidth > intMaxWidth Then intMaxWidth = intWidth
                    strItem = strItem.Replace("@@TEXTWIDTH", intWidth.ToString)
                    strItem = strItem.Replace("@@TEXTHEIGHT", CStr((intLines - 1) * 20))
                ElseIf strControlType = "CheckBox" Then
                    strItem = objT.GetItem("WebCheckBox")

                    strPrefix = Options.InterfaceGenerationOptions.CheckBoxPrefix
                ElseIf strControlType = "ComboBox" Then
                    strItem = objT.GetItem("WebComboBox")

                    strPrefix = Options.InterfaceGenerationOptions.ComboBoxPrefix

                    strItem = strItem.Replace("@@FIELD", objF.Name)
                ElseIf strControlType = "Calendar" Then
                    strItem = objT.GetItem("WebCalendar")

                    strPrefix = Options.InterfaceGenerationOptions.DatePickerPrefix
                End If

                strItem = strItem.Replace("@@NAME", strPrefix & objF.Name)
                strItem = strItem.Replace("@@CAPTION", objF.Name)

                strTableItems &= strItem
            End If
        Next

        Return strTableItems

    End Function


    ''' <summary>
    ''' Returns the option prefix for the field's control type; FieldToControlName applies the same
    ''' mapping and then appends the field name.
    ''' </summary>
    Private Function FunctionDataTableFieldType(ByVal objF As ServersDLL.DataLayer.Field, ByVal objDB As Database) As String

        Select Case FieldToControl(objF, objDB)
            Case "TextBox"
                Return Options.InterfaceGenerationOptions.TextBoxPrefix
            Case "CheckBox"
                Return Options.InterfaceGenerationOptions.CheckBoxPrefix
            Case "ComboBox"
                Return Options.InterfaceGenerationOptions.ComboBoxPrefix
            Case "Calendar"
                Return Options.InterfaceGenerationOptions.DatePickerPrefix
        End Select
    End Function

    ''' <summary>
    ''' Returns a MaxLength attribute fragment for a text box, or "" when no limit applies. Strings
    ''' and binaries use the column length, so varchar(50) gives 50. Numeric types use the longer of
    ''' the MinLength and MaxLength texts: "-32768" and "32767" give 6, leaving room for the minus
    ''' sign. guid and uniqueidentifier give 30; other types such as datetime or bit give 0, so no
    ''' fragment.
    ''' </summary>
    Private Function GetMaxLength(ByVal objF As ServersDLL.DataLayer.Field, ByVal objT As AddinsDLL.Template) As String
        Dim intMaxLength As Integer
        Dim strType As String
        Dim strFragment As String

        strType = objF.Type

        'decide the length of the control
        Select Case strType
            Case "char", "varchar", "text", "nchar", "ntext", "nvarchar", "binary", "varbinary"
                intMaxLength = CInt(objF.Length)
            Case "int", "smallint", "tinyint", "bigint", "money", "real", "float", "smallmoney", "decimal", "numeric"
                ' Val turns each bound into a number; when both are 0 the field has no known range
                ' and no limit is written.
                If Val(objF.MinLength) = 0 AndAlso Val(objF.MaxLength) = 0 Then
                    intMaxLength = 0
                Else
                    If objF.MaxLength.Length >= objF.MinLength.Length Then
                        intMaxLength = objF.MaxLength.Length
                    Else
                        intMaxLength = objF.MinLength.Length

                    End If
                End If
            Case "guid", "uniqueidentifier"
                intMaxLength = 30
            Case Else
                intMaxLength = 0
        End Select

        If intMaxLength > 0 Then
            strFragment = objT.GetItem("MaxLength")
            strFragment = strFragment.Replace("@@LENGTH", intMaxLength.ToString)
        Else
            strFragment = ""

        End If

        Return strFragment

    End Function
    ''' <summary>
    ''' Same length rules as GetMaxLength, but returns the number itself, which FillControlWidth
    ''' uses to size its sample text.
    ''' </summary>
    Private Function GetMaxLengthValue(ByVal objF As ServersDLL.DataLayer.Field, ByVal objT As AddinsDLL.Template) As Integer
        Dim intMaxLength As Integer
        Dim strType As String

        strType = objF.Type

        'decide the length of the control
        Select Case strType
            Case "char", "varchar", "text", "nchar", "ntext", "nvarchar", "binary", "varbinary"
                intMaxLength = CInt(objF.Length)
            Case "int", "smallint", "tinyint", "bigint", "money", "real", "float", "smallmoney", "decimal", "numeric"
                If Val(objF.MinLength) = 0 AndAlso Val(objF.MaxLength) = 0 Then
                    intMaxLength = 0
                Else
                    If objF.MaxLength.Length >= objF.MinLength.Length Then
                        intMaxLength = objF.MaxLength.Length
                    Else
                        intMaxLength = objF.MinLength.Length

                    End If
                End If
            Case "guid", "uniqueidentifier"
                intMaxLength = 30
            Case Else
                intMaxLength = 0
        End Select

        Return intMaxLength

    End Function

    ''' <summary>
    ''' Returns a text box width in pixels, at most 600. It grows a hidden Label by 10 pixels at a
    ''' time until a run of "A"s as long as the field's maximum length fits on one line. intLines
    ''' receives the number of lines the text takes at that width, from 1 to 6. Measuring uses the
    ''' Label's default font at screen resolution, so results can differ between machines.
    ''' </summary>
    Private Function FillControlWidth(ByVal objf As ServersDLL.DataLayer.Field, ByRef intLines As Integer, ByVal objT As AddinsDLL.Template) As Integer
        Dim intChars As Integer
        Dim intLinesFilled As Integer
        Dim g As Graphics
        Dim lbl As New Label

        ' Starting at 2 forces at least one measurement pass through the loop.
        intLinesFilled = 2
        Dim sz As New SizeF
        intLines = 1

        g = lbl.CreateGraphics
        sz.Width = lbl.Width
        sz.Height = lbl.Height
        Dim strText As String = FillTextString(GetMaxLengthValue(objf, objT))

        ' Samples longer than 256 characters skip measuring and take the 600-pixel maximum
        ' directly; a 256-character sample is still measured.
        If strText.Length > 256 Then
            lbl.Width = 600
            FillControlWidth = 600
        Else
            ' Each pass measures the sample in a box the size of the label. While the text wraps
            ' onto more than one line the label widens by 10 pixels. The loop ends once the text
            ' fits on one line, or once the width passes 600, which is then capped at 600.
            Do While intLinesFilled > 1
                sz.Width = lbl.Width
                sz.Height = lbl.Height
                ' intChars receives the number of characters that fitted, and intLinesFilled the number of lines
                ' filled in the sz box at the current label width.
                g.MeasureString(strText, lbl.Font, sz, StringFormat.GenericDefault, intChars, intLinesFilled)
                If intLinesFilled > 1 Then lbl.Width += 10

                If lbl.Width > 600 Then
                    lbl.Width = 600
                    FillControlWidth = 600
                    Exit Do
                Else
                    FillControlWidth = lbl.Width
                End If
            Loop
        End If

        sz.Width = lbl.Width
        ' Measures again at the final width in a box 20 pixels high. intLines gets the lines
        ' filled and intChars the characters that fitted.
        sz.Height = 20
        g.MeasureString(strText, lbl.Font, sz, StringFormat.GenericDefault, intChars, intLines)
        If intLines > 6 Then
            intLines = 6
        ElseIf intChars < objf.Length Then
            intLines = 6
        End If

        sz = Nothing
        g.Dispose()
        g = Nothing

        lbl.Dispose()
        lbl = Nothing
    End Function

    ''' <summary>
    ''' Builds a sample of pintLength capital A's for measuring, e.g. 3 gives "AAA"; zero or a
    ''' negative length gives "".
    ''' </summary>
    Private Function FillTextString(ByVal pintLength As Integer) As String
        Dim i As Integer
        Dim strString As String = ""

        If pintLength > 0 Then
            For i = 1 To pintLength
                strString &= "A"
            Next
            FillTextString = strString
        Else
            Return ""
        End If

    End Function

    ''' <summary>
    ''' Maps a field to exactly one of four control names. A key field with a resolvable
    ''' relationship becomes a ComboBox whatever its type, so an int foreign key is a drop-down.
    ''' Otherwise datetime and smalldatetime give Calendar, bit gives CheckBox, and every other
    ''' type, listed or not, gives TextBox. All control naming, value reading and null defaults
    ''' depend on this mapping.
    ''' </summary>
    Private Function FieldToControl(ByVal pobjF As ServersDLL.DataLayer.Field, ByVal objDB As ServersDLL.DataLayer.Database) As String

        If pobjF.IsKey AndAlso RelationshipExists(pobjF, objDB) Then
            Return "ComboBox"
        End If

        Select Case pobjF.Type
            Case "char", "varchar", "text", "nchar", "ntext", "nvarchar", "int", "smallint", "tinyint", "bigint", _
                "money", "real", "float", "smallmoney", "decimal", "numeric", "guid", "uniqueidentifier", _
                "binary", "varbinary"
                Return "TextBox"
            Case "datetime", "smalldatetime"
                Return "Calendar"
            Case "bit"
                Return "CheckBox"
            Case Else
                Return "TextBox"
        End Select
    End Function

    ''' <summary>
    ''' Builds the locate page code-behind from LocatePageCodeBehind. It adds optional delete and
    ''' add-new handlers, function headers, imports and region names, and the names of the form,
    ''' grid and facia object. It also adds page-link declarations, parameter save statements, key
    ''' setup from the query string and declarations for the input-only controls.
    ''' </summary>
    Private Function BuildLocateCodeBehind(ByVal objG As AddinsDLL.GenerationObject, ByVal objDB As Database, ByVal arrPageLinks As ArrayList) As String

        Dim objT As AddinsDLL.Template
        Dim strF As String

        objT = objG.GetTemplate(Application.StartupPath & "\WebFormTemplate.xml")
        strF = objT.GetItem("LocatePageCodeBehind")
        strF = strF.Replace("@@PROJECTNAME", Options.ProjectName & "UserInterface")

        If objG.DeleteAllowed Then
            ' GetHeader receives the current text and its result becomes the new text, so each
            ' header call works on the text produced by the step before it.
            strF = objG.GetHeader("FunctionHeader", "@@DELETEHEADER", Options.InterfaceGenerationOptions.ButtonPrefix & "DataGrid_DeleteCommand", strF, _
                                  "This method deletes an item", 1, "")
            strF = strF.Replace("@@DELETEBUTTON", objT.GetItem("DeleteCodeBehind"))
            strF = strF.Replace("@@DELETEEVENT" & vbCrLf, objT.GetItem("DeleteEvent"))
        Else
            ' With delete off, the delete header and event placeholders are removed together with
            ' their trailing CRLF, so no empty lines remain.
            strF = strF.Replace("@@DELETEHEADER" & vbCrLf, "")
            strF = strF.Replace("@@DELETEBUTTON", "")
            strF = strF.Replace("@@DELETEEVENT" & vbCrLf, "")
        End If

        If objG.InsertAllowed Then
            strF = strF.Replace("@@ADDNEWBUTTONDEFINITION", objT.GetItem("AddNew Definition"))
            ' The two add-new handler placeholders are distinct; both are filled, or both removed,
            ' together with the button definition.
            strF = strF.Replace("@@ADDNEWC#HANDLER", objT.GetItem("AddNew C#Handler"))
            strF = strF.Replace("@@ADDNEWHANDLER", objT.GetItem("AddNew Handler"))
        Else
            strF = strF.Replace("@@ADDNEWBUTTONDEFINITION", "")
            strF = strF.Replace("@@ADDNEWC#HANDLER", "")
            strF = strF.Replace("@@ADDNEWHANDLER", "")
        End If
        'Page_Load handler
        strF = objG.GetHeader("FunctionHeader", "@@PAGELOADHEADER", "Page_Load", strF, _
                                      "This method loads the page", 1, "")
        'PageChanged handler
        strF = objG.GetHeader("FunctionHeader", "@@PAGEINDEXCHANGEDHEADER", "DataGrid_PageIndexChanged", strF, _
                              "This method changes the page of the datagrid", 2, "")
        'BindData handler
        strF = objG.GetHeader("FunctionHeader", "@@BINDDATAHEADER", "BindData", strF, _
                              "This method loads all dropdownlists and sets the controls in the form", 2, "")
        'ItemCommand handler
        strF = objG.GetHeader("FunctionHeader", "@@ITEMCOMMANDHEADER", "DataGrid_ItemCommand", strF, _
                              "This method opens the data entry form and sets the session variable to the selected item", 2, "")

        'AddNew Handler
        strF = objG.GetHeader("FunctionHeader", "@@ADDNEWHEADER", Options.InterfaceGenerationOptions.ButtonPrefix & "AddNew_Click", strF, _
                              "This method opens the data entry form", 2, "")

        'Refresh Handler
        strF = objG.GetHeader("FunctionHeader", "@@REFRESHHEADER", Options.InterfaceGenerationOptions.ButtonPrefix & "Refresh_Click", strF, _
                              "This method refreshes the data grid", 2, "")

        ' Imports are resolved before the region tags and name placeholders; @@TYPEIMPORT is
        ' filled only when UseTypes is on.
        strF = ReplaceImports(objG, strF, objDB)

        strF = objG.ReplaceRegionTag(strF, "@@MEMBERVARIABLESTARTREGION", "@@MEMBERVARIABLEENDREGION", Options.Regions.MemberVariableRegionName)
        strF = objG.ReplaceRegionTag(strF, "@@EVENTSSTARTREGION", "@@EVENTSENDREGION", Options.Regions.EventHandlerRegionName)
        strF = objG.ReplaceRegionTag(strF, "@@METHODSSTARTREGION", "@@METHODSENDREGION", Options.Regions.MethodRegionName)
        strF = strF.Replace("@@FORMNAME", Options.InterfaceGenerationOptions.FormPrefix & "Locate" & objG.GenerationName)

        strF = strF.Replace("@@DATAGRIDNAME", Options.InterfaceGenerationOptions.GridPrefix & objG.GenerationName & "Grid")
        ' The facia member name joins two option prefixes: MemberVariablePrefix "m" and
        ' ObjectPrefix "obj" give "mobjFaciaObject". The data-entry code-behind builds the same
        ' name.
        strF = strF.Replace("@@FACIANAME", Options.CodeGenerationOptions.MemberVariablePrefix & Options.CodeGenerationOptions.ObjectPrefix & "FaciaObject")

        ' @@CHILDFORMNAME is the data-entry form's name, the same value BuildDataForm uses for
        ' @@FORMNAME on that object's page.
        strF = strF.Replace("@@CHILDFORMNAME", Options.InterfaceGenerationOptions.FormPrefix & objG.GenerationName)
        strF = strF.Replace("@@FACIAOBJECT", objG.GetContextName(ContextNameEnum.FaciaObjects))
        strF = strF.Replace("@@OBJECT", objG.GenerationName)
        strF = strF.Replace("@@LINKS", BuildVBPageLinks(arrPageLinks, objT))
        strF = strF.Replace("@@DATABASENAME", objDB.Name)


        ' @@SETUPDO receives the parameter save statements first. BuildStoredProcSetup then edits
        ' strF by reference to fill @@SETUPDATAOBJECT and @@SETUPMETHOD.
        strF = strF.Replace("@@SETUPDO", BuildStoredProcSaveStatement(objG, objDB, objT))
        BuildStoredProcSetup(objG, objDB, objT, strF)


        strF = strF.Replace("@@CONTROLS", BuildCodeBehindControls(objG, objDB, objT))
        ' ToLower turns the Boolean text into "true" or "false" instead of "True" or "False".
        strF = strF.Replace("@@SESSIONENABLECONTROLS", objG.UpdateAllowed.ToString.ToLower)
        Return strF
    End Function
    ''' <summary>
    ''' Builds the DisableControls method for data pages whose object cannot be updated. It holds
    ''' one DisableControl line per editable, non-binary field, named by FieldToControlName, plus
    ''' the DisableSave fragment when insert is still allowed. BuildDataCodeBehind calls it only
    ''' when update is not allowed.
    ''' </summary>
    Private Function BuildDisableControls(ByVal objG As AddinsDLL.GenerationObject, ByVal objT As AddinsDLL.Template, ByVal objDB As Database) As String
        Dim objF As ServersDLL.DataLayer.Field
        Dim strDisable As String
        Dim strSave As String

        strSave = objT.GetItem("DisableControlsMethod")

        'only disable controls that are updateable
        For Each objF In objG.Fields
            If Not objG.IsBinaryArray(objF.Type) AndAlso Not objF.IsInputOnly Then
                strDisable &= objT.GetItem("DisableControl")
                strDisable = strDisable.Replace("@@CONTROL", FieldToControlName(objF, objDB))
            End If
        Next
        strSave = strSave.Replace("@@CONTROLS", strDisable)
        If Not objG.InsertAllowed Then
            strSave = strSave.Replace("@@SAVE", "")
        Else
            strSave = strSave.Replace("@@SAVE", objT.GetItem("DisableSave"))
        End If
        Return strSave
    End Function
    ''' <summary>
    ''' Chooses the save body by permission: VBSave when insert and update are both allowed,
    ''' VBUpdate or VBInsert when only one is, "" when neither. Primary key placeholders are filled
    ''' from the first primary key field in Fields order. Later key fields find no placeholders
    ''' left, so a composite key contributes only its first field.
    ''' </summary>
    Private Function BuildDoAction(ByVal objG As AddinsDLL.GenerationObject, ByVal objDB As ServersDLL.DataLayer.Database) As String

        Dim objF As ServersDLL.DataLayer.Field
        Dim strF As String
        Dim objT As AddinsDLL.Template

        objT = objG.GetTemplate(Application.StartupPath & "\WebFormTemplate.xml")

        If objG.UpdateAllowed AndAlso objG.InsertAllowed Then
            strF = objT.GetItem("VBSave")
        ElseIf objG.UpdateAllowed Then
            strF = objT.GetItem("VBUpdate")
        ElseIf objG.InsertAllowed Then
            strF = objT.GetItem("VBInsert")
        Else
            strF = ""
        End If

        ' The Trim check skips all replacement for the empty result; BuildDataCodeBehind calls
        ' this only when insert or update is allowed.
        If strF.Trim <> "" Then
            For Each objF In objG.Fields
                If objF.IsPrimaryKey Then
                    strF = strF.Replace("@@CONTROL", FieldToControlName(objF, objDB))
                    strF = strF.Replace("@@VALUE", ControlToValue(objF, objDB))
                    strF = strF.Replace("@@NULL", GetDefaultControlNull(objF, objDB, objG))
                End If

            Next

            strF = strF.Replace("@@OBJECT", objG.GenerationName)
            strF = strF.Replace("@@DATA", Options.CodeGenerationOptions.ObjectPrefix & "TempDataObject")
            strF = strF.Replace("@@FACIANAME", Options.CodeGenerationOptions.MemberVariablePrefix & Options.CodeGenerationOptions.ObjectPrefix & "FaciaObject")
        End If

        Return strF

    End Function
    Private Function BuildCheckControls(ByVal objG As AddinsDLL.GenerationObject, ByVal objT As AddinsDLL.Template, ByVal objDB As Database) As String
        Dim objF As ServersDLL.DataLayer.Field
        Dim objO As ServersDLL.DataLayer.TypeObject
        Dim strF As String
        Dim strTemplate As String
        Dim strControlType As String

        strF = ""

        For Each objF In objG.Fields
            If Not objG.IsBinaryArray(objF.Type) AndAlso Not objF.IsInputOnly Then
                'copy, set and replace the template code
                If Options.CodeGenerationOptions.UseTypes AndAlso objF.Type <> "uniqueidentifier" Then
                    If objF.IsIdentity Then
                        strTemplate = objT.GetItem("IdentityVBTypeControlCheck")

                        strTemplate = strTemplate.Replace("@@CONTROLNAME", FieldToControlName(objF, objDB))
                        strTemplate = strTemplate.Replace("@@VALUE", ControlToValue(objF, objDB))
                        strTemplate = strTemplate.Replace("@@NULL", GetDefaultControlNull(objF, objDB, objG))
                    ElseIf objF.IsNullable Then
                        strTemplate = objT.GetItem("NullVBTypeControlCheck")
                        If objF.Type = "smalldatetime" OrElse objF.Type = "datetime" Then
                            strTemplate = strTemplate.Replace("@@NULLCHECK", objG.GetNotNullValueForParam(Nothing, "StringDate"))
                        ElseIf Not objG.FieldIsText(objF.Type) Then
                            ' @@NULLCHECK must be replaced before @@NULL, its prefix; the reverse
                            ' order would leave "CHECK" after the null value.
                            strTemplate = strTemplate.Replace("@@NULLCHECK", objT.GetItem("ConvertNullCheck"))
                            strTemplate = strTemplate.Replace("@@NULL", objG.GetLanguageItem("DefaultNumericNullValue"))
                        Else
                            strTemplate = strTemplate.Replace("@@NULLCHECK", objG.GetNotNullValueForParam(objF, Nothing))
                        End If

                    Else
                        strTemplate = objT.GetItem("VBTypeControlCheck")
                    End If

                    ' Assumes a TypeObject exists for this field name and table; its Name is
                    ' written into the check.
                    objO = objDB.Types.FindType(objF.Name, objF.Table)
                    strTemplate = strTemplate.Replace("@@TYPE", objO.Name)
                ElseIf objF.IsIdentity Then
                    strTemplate = objT.GetItem("IdentityVBControlCheck")
                    strTemplate = strTemplate.Replace("@@CONVERT", objG.GetConverter(objT.GetItem("ControlValue"), "String", objF.Type))
                    strTemplate = strTemplate.Replace("@@CONTROLNAME", FieldToControlName(objF, objDB))

                    strTemplate = strTemplate.Replace("@@VALUE", ControlToValue(objF, objDB))
                    strTemplate = strTemplate.Replace("@@NULL", GetDefaultControlNull(objF, objDB, objG))
                ElseIf objF.IsNullable Then
                    strTemplate = objT.GetItem("NullVBControlCheck")

                    strTemplate = strTemplate.Replace("@@CONVERT", objG.GetConverter(objT.GetItem("ControlValue"), "String", objF.Type))


                    If objF.Type = "smalldatetime" OrElse objF.Type = "datetime" Then
                        strTemplate = strTemplate.Replace("@@NULLCHECK", objG.GetNotNullValueForParam(Nothing, "StringDate"))
                    ElseIf objG.IsValue(objF.Type) Then
                        strTemplate = strTemplate.Replace("@@NULLCHECK", objT.GetItem("ConvertNullCheck"))
                        strTemplate = strTemplate.Replace("@@NULL", objG.GetLanguageItem("DefaultNumericNullValue"))
                    Else
                        strTemplate = strTemplate.Replace("@@NULLCHECK", objG.GetNotNullValueForParam(objF, Nothing))
                    End If
                Else
                    strTemplate = objT.GetItem("VBControlCheck")
                    strTemplate = strTemplate.Replace("@@CONVERT", objG.GetConverter(objT.GetItem("ControlValue"), "String", objF.Type))
                End If

                'Replace the data object name
                strTemplate = strTemplate.Replace("@@DATA", Options.CodeGenerationOptions.ObjectPrefix & "TempDataObject")

                strTemplate = strTemplate.Replace("@@FIELD", objF.Name)
                strControlType = FieldToControl(objF, objDB)

                ' Chooses the control property that supplies the value: Text, Checked,
                ' SelectedDate or SelectedItem.Value. Placeholders already filled in the identity
                ' branches are gone, so these replacements only affect the ones that remain.
                If strControlType = "TextBox" Then
                    strTemplate = strTemplate.Replace("@@VALUE", "Text")
                    strTemplate = strTemplate.Replace("@@CONTROLNAME", Options.InterfaceGenerationOptions.TextBoxPrefix & objF.Name)
                ElseIf strControlType = "CheckBox" Then
                    strTemplate = strTemplate.Replace("@@VALUE", "Checked")
                    strTemplate = strTemplate.Replace("@@CONTROLNAME", Options.InterfaceGenerationOptions.CheckBoxPrefix & objF.Name)
                ElseIf strControlType = "Calendar" Then
                    strTemplate = strTemplate.Replace("@@VALUE", "SelectedDate")
                    strTemplate = strTemplate.Replace("@@CONTROLNAME", Options.InterfaceGenerationOptions.DatePickerPrefix & objF.Name)
                ElseIf strControlType = "ComboBox" Then
                    strTemplate = strTemplate.Replace("@@VALUE", "SelectedItem.Value")
                    strTemplate = strTemplate.Replace("@@CONTROLNAME", Options.InterfaceGenerationOptions.ComboBoxPrefix & objF.Name)
                End If

                strF = strF & strTemplate
            End If
        Next
        Return strF

    End Function

    ''' <summary>
    ''' Builds the data-entry page code-behind: page-load and bind headers, and an optional save
    ''' handler from control checks and the save action. It adds imports, regions, object names and
    ''' bind statements, plus related-table links and add-new buttons for related tables. Objects
    ''' that cannot be updated also get code that disables their controls.
    ''' </summary>
    Private Function BuildDataCodeBehind(ByVal objG As AddinsDLL.GenerationObject, ByVal objDB As Database, ByVal arrPageLinks As ArrayList) As String
        Dim objF As ServersDLL.DataLayer.Field
        Dim objT As AddinsDLL.Template
        Dim strF As String
        Dim strL As String
        Dim strRelatedLinks As String = ""
        Dim strRelatedLinkItems As String = ""
        Dim objI As ServersDLL.DataLayer.Field

        objT = objG.GetTemplate(Application.StartupPath & "\WebFormTemplate.xml")
        strF = objT.GetItem("DataPageCodeBehind")
        strF = strF.Replace("@@PROJECTNAME", Options.ProjectName & "UserInterface")

        'Page_Load handler
        strF = objG.GetHeader("FunctionHeader", "@@PAGELOADHEADER", "Page_Load", strF, _
                              "This method loads the page", 1, "")
        'BindData handler
        strF = objG.GetHeader("FunctionHeader", "@@BINDDATAHEADER", "BindData", strF, _
                              "This method loads all dropdownlists and sets the controls in the form", 1, "")
        'Save Handler
        If objG.InsertAllowed OrElse objG.UpdateAllowed Then
            ' The save handler is assembled separately in strL and only inserted at @@SAVE further
            ' down, after the region tags.
            strF = strF.Replace("@@SAVEEVENTHANDLER", objT.GetItem("SaveEventHandler"))
            strL = objT.GetItem("CreateSave")

            strL = objG.GetHeader("FunctionHeader", "@@SAVEHEADER", Options.InterfaceGenerationOptions.ButtonPrefix & "Save_Click", strL, _
                                  "This method saves the data from the form to the database", 1, "")

            strL = strL.Replace("@@CONTROLCHECKS", BuildCheckControls(objG, objT, objDB))
            strL = strL.Replace("@@DOACTION", BuildDoAction(objG, objDB))
            strL = strL.Replace("@@CHILDFORM", Options.InterfaceGenerationOptions.FormPrefix & "Locate" & objG.GenerationName)
        Else
            strF = strF.Replace("@@SAVEEVENTHANDLER", "")
            strL = ""
        End If

        strF = ReplaceImports(objG, strF, objDB)

        strF = objG.ReplaceRegionTag(strF, "@@MEMBERVARIABLESTARTREGION", "@@MEMBERVARIABLEENDREGION", Options.Regions.MemberVariableRegionName)
        strF = objG.ReplaceRegionTag(strF, "@@EVENTSSTARTREGION", "@@EVENTSENDREGION", Options.Regions.EventHandlerRegionName)
        strF = objG.ReplaceRegionTag(strF, "@@METHODSSTARTREGION", "@@METHODSENDREGION", Options.Regions.MethodRegionName)

        ' @@SAVEEVENTHANDLER was replaced earlier; @@SAVE is its prefix, so doing this step first
        ' would have broken it.
        strF = strF.Replace("@@SAVE", strL)
        strF = strF.Replace("@@CONTROLS", BuildCodeBehindFillForm(objG, arrPageLinks, objDB))
        strF = strF.Replace("@@FORMNAME", Options.InterfaceGenerationOptions.FormPrefix & objG.GenerationName)
        strF = strF.Replace("@@FACIANAME", Options.CodeGenerationOptions.MemberVariablePrefix & Options.CodeGenerationOptions.ObjectPrefix & "FaciaObject")
        strF = strF.Replace("@@FACIAOBJECT", objG.GetContextName(ContextNameEnum.FaciaObjects))
        strF = strF.Replace("@@DATANAME", Options.CodeGenerationOptions.MemberVariablePrefix & Options.CodeGenerationOptions.ObjectPrefix & "DataObject")
        strF = strF.Replace("@@DATAOBJECT", objG.GetContextName(ContextNameEnum.DataObjects))
        strF = strF.Replace("@@BINDDATA", BuildBindData(objG, objDB, objT))
        strF = strF.Replace("@@OBJECT", objG.GenerationName)
        strF = strF.Replace("@@DBNAME", objDB.Name)
        ' @@DATA is replaced after the other data names because it is a prefix of @@DATANAME and
        ' @@DATAOBJECT, which must be filled first.
        strF = strF.Replace("@@DATA", Options.CodeGenerationOptions.ObjectPrefix & "TempDataObject")

        'Test if we need to show the links
        If Not objG.TableHasFK Then
            If objG.BaseObjectType = "Table" Then
                For Each objF In objG.Fields
                    If objF.IsPrimaryKey Then
                        For Each objI In objG.RelatedFields(objF, objDB)
                            strRelatedLinks &= objT.GetItem("SetRelatedLink")
                            strRelatedLinks = strRelatedLinks.Replace("@@TABLENAME", objDB.Tables.FindByName(objI.Table).GenerateName)
                            strRelatedLinks = strRelatedLinks.Replace("@@FIELD", objI.Name)
                            strRelatedLinks = strRelatedLinks.Replace("@@DEFAULTNULL", GetDefaultControlNull(objF, objDB, objG))
                            strRelatedLinks = strRelatedLinks.Replace("@@CONTROL", FieldToControlName(objF, objDB))
                            strRelatedLinks = strRelatedLinks.Replace("@@VALUE", ControlToValue(objF, objDB))
                            strRelatedLinkItems &= objT.GetItem("CodeRelatedLink").Replace("@@TABLE", objDB.Tables.FindByName(objI.Table).GenerateName)
                        Next
                    End If
                Next

                'Test for a blank set of links
                If Not strRelatedLinks.Trim = "" Then
                    strF = strF.Replace("@@SETLINKS", objT.GetItem("CallToSetupLinks"))
                    strF = strF.Replace("@@SETUPLINKS", objT.GetItem("SetLinks").Replace("@@LINKS", strRelatedLinks))
                    strF = strF.Replace("@@RELATEDLINKITEMS", strRelatedLinkItems)
                Else
                    strF = strF.Replace("@@SETLINKS", "")
                    strF = strF.Replace("@@SETUPLINKS", "")
                    strF = strF.Replace("@@RELATEDLINKITEMS", "")
                End If
            Else
                strF = strF.Replace("@@SETLINKS", "")
                strF = strF.Replace("@@SETUPLINKS", "")
                strF = strF.Replace("@@RELATEDLINKITEMS", "")
            End If
        Else
            strF = strF.Replace("@@SETLINKS", "")
            strF = strF.Replace("@@SETUPLINKS", "")
            strF = strF.Replace("@@RELATEDLINKITEMS", "")
        End If
        ' Fills the add-new and setup-page placeholders in strF by reference.
        BuildDataPageSetup(objG, objDB, objT, strF)

        ' SessionDisableControls is inserted only after the @@OBJECT pass above, so an
        ' @@OBJECTNAME it carries is still intact for the next replacement.
        If Not objG.UpdateAllowed Then
            strF = strF.Replace("@@DISABLECONTROLS", BuildDisableControls(objG, objT, objDB))
            strF = strF.Replace("@@SESSIONDISABLECONTROLS", objT.GetItem("SessionDisableControls"))
            strF = strF.Replace("@@OBJECTNAME", objG.GenerationName)
        Else
            strF = strF.Replace("@@DISABLECONTROLS", "")
            strF = strF.Replace("@@SESSIONDISABLECONTROLS", "")
        End If

        Return strF
    End Function


#Region "CodeBehind"
    ''' <summary>
    ''' Declares the data page's code-behind controls: one VBControl per editable, non-binary field,
    ''' typed TextBox, CheckBox, DropDownList or Calendar. The Save button and one declaration per
    ''' page link follow. Names use the same prefixes as BuildDataControls, so the declarations
    ''' match the markup.
    ''' </summary>
    Private Function BuildCodeBehindFillForm(ByVal objG As AddinsDLL.GenerationObject, ByVal arrPageLinks As ArrayList, ByVal objDatabase As Database) As String
        Dim objField As ServersDLL.DataLayer.Field
        Dim objT As AddinsDLL.Template
        Dim strF As String
        Dim strControlType As String
        Dim strPrefix As String

        objT = objG.GetTemplate(Application.StartupPath & "\WebFormTemplate.xml")

        For Each objField In objG.Fields
            If Not objG.IsBinaryArray(objField.Type) AndAlso Not objField.IsInputOnly Then
                strF &= objT.GetItem("VBControl")

                strControlType = FieldToControl(objField, objDatabase)
                If strControlType = "TextBox" Then
                    strPrefix = Options.InterfaceGenerationOptions.TextBoxPrefix
                    strF = strF.Replace("@@TYPE", "TextBox")
                ElseIf strControlType = "CheckBox" Then
                    strPrefix = Options.InterfaceGenerationOptions.CheckBoxPrefix
                    strF = strF.Replace("@@TYPE", "CheckBox")
                ElseIf strControlType = "ComboBox" Then
                    strPrefix = Options.InterfaceGenerationOptions.ComboBoxPrefix
                    strF = strF.Replace("@@TYPE", "DropDownList")
                ElseIf strControlType = "Calendar" Then
                    strPrefix = Options.InterfaceGenerationOptions.DatePickerPrefix
                    strF = strF.Replace("@@TYPE", "Calendar")
                End If

                strF = strF.Replace("@@ITEM", strPrefix & objField.Name)
            End If
        Next

        'Add the Save button
        strF &= objT.GetItem("VBControl")
        strF = strF.Replace("@@TYPE", "Button")
        strF = strF.Replace("@@ITEM", Options.InterfaceGenerationOptions.ButtonPrefix & "Save")

        'Add the page links
        strF &= BuildVBPageLinks(arrPageLinks, objT)

        Return strF
    End Function
    ''' <summary>
    ''' Fills the three import placeholders; the types import appears only when UseTypes is on and
    ''' is removed otherwise.
    ''' </summary>
    Private Function ReplaceImports(ByVal objG As AddinsDLL.GenerationObject, ByVal strTemplate As String, ByVal objDB As Database) As String

        If Options.CodeGenerationOptions.UseTypes Then
            strTemplate = strTemplate.Replace("@@TYPEIMPORT", objG.GetImport(Options.ProjectName & "Types", Options.Namespaces.TypesNameSpace))
        Else
            strTemplate = strTemplate.Replace("@@TYPEIMPORT", "")
        End If
        strTemplate = strTemplate.Replace("@@FACIAIMPORT", objG.GetImport(Options.ProjectName & "FaciaObjects", Options.Namespaces.FaciaLayerNameSpace))
        strTemplate = strTemplate.Replace("@@DATAIMPORT", objG.GetImport(Options.ProjectName & "DataObjects", Options.Namespaces.DataLayerNameSpace))

        Return strTemplate
    End Function
    ''' <summary>
    ''' Declares the locate page's input-only parameter controls; ComboBox is rewritten to
    ''' DropDownList as the declared type.
    ''' </summary>
    Private Function BuildCodeBehindControls(ByVal objG As AddinsDLL.GenerationObject, ByVal objDB As Database, ByVal objT As AddinsDLL.Template) As String
        Dim objF As ServersDLL.DataLayer.Field
        Dim strF As String = ""

        For Each objF In objG.Fields
            If objF.IsInputOnly AndAlso Not objG.IsBinaryArray(objF.Type) Then
                strF &= objT.GetItem("VBControl")
                strF = strF.Replace("@@ITEM", FieldToControlName(objF, objDB))
                strF = strF.Replace("@@TYPE", FieldToControl(objF, objDB).Replace("ComboBox", "DropDownList"))
            End If
        Next

        Return strF
    End Function
    ''' <summary>
    ''' Builds statements that copy each input-only parameter control into the data object for the
    ''' locate page's query. Typed fields (UseTypes, not uniqueidentifier) use TypeDataObjectSet
    ''' with the field's TypeObject. Other fields use DataObjectSet, and text box input for value
    ''' types is converted with GetConverter. Null values are two quote characters for text and
    ''' other controls, DefaultNullValue for check boxes, and Convert.ToDateTime of it for
    ''' calendars.
    ''' </summary>
    Private Function BuildStoredProcSaveStatement(ByVal objG As AddinsDLL.GenerationObject, ByVal objDatabase As Database, ByVal objT As AddinsDLL.Template) As String
        Dim objF As ServersDLL.DataLayer.Field
        Dim objO As ServersDLL.DataLayer.TypeObject
        Dim strF As String
        Dim strType As String
        Dim strControlType As String

        strF = ""
        For Each objF In objG.Fields
            If objF.IsInputOnly AndAlso Not objG.IsBinaryArray(objF.Type) Then
                If Options.CodeGenerationOptions.UseTypes AndAlso objF.Type <> "uniqueidentifier" Then
                    strF &= objT.GetItem("TypeDataObjectSet")

                    objO = objDatabase.Types.FindType(objF.Name, objF.Table)

                    strF = strF.Replace("@@TYPE", objO.Name)
                    strControlType = FieldToControl(objF, objDatabase)
                    If strControlType = "TextBox" Then
                        strF = strF.Replace("@@PROPERTYACCESSOR", objT.GetItem("Control.Text"))
                        strF = strF.Replace("@@CONVERT", objT.GetItem("Control.Text"))
                        strF = strF.Replace("@@NULL", """""")
                    ElseIf strControlType = "CheckBox" Then
                        strF = strF.Replace("@@PROPERTYACCESSOR", objT.GetItem("Control.Checked"))
                        strF = strF.Replace("@@CONVERT", objT.GetItem("Control.Checked"))
                        strF = strF.Replace("@@NULL", objF.DefaultNullValue)
                    ElseIf strControlType = "Calendar" Then
                        strF = strF.Replace("@@PROPERTYACCESSOR", objT.GetItem("Control.Date"))
                        strF = strF.Replace("@@CONVERT", objT.GetItem("Control.Date"))
                        strF = strF.Replace("@@NULL", "Convert.ToDateTime(" & objF.DefaultNullValue & ")")
                    Else
                        strF = strF.Replace("@@PROPERTYACCESSOR", objT.GetItem("Control.Value"))
                        strF = strF.Replace("@@CONVERT", objT.GetItem("Control.Value"))
                        strF = strF.Replace("@@NULL", """""")
                    End If
                Else
                    strF &= objT.GetItem("DataObjectSet")
                    strType = FieldToControl(objF, objDatabase)
                    If strType = "TextBox" Then
                        strF = strF.Replace("@@PROPERTYACCESSOR", objT.GetItem("Control.Text"))


                        If Not objG.IsValue(objF.Type) Then
                            strF = strF.Replace("@@CONVERT", objT.GetItem("Control.Text"))
                        Else
                            strF = strF.Replace("@@CONVERT", objG.GetConverter(objT.GetItem("Control.Text"), "String", objF.Type))
                        End If
                        strF = strF.Replace("@@NULL", """""")

                    ElseIf strType = "CheckBox" Then
                        strF = strF.Replace("@@PROPERTYACCESSOR", objT.GetItem("Control.Checked"))
                        strF = strF.Replace("@@CONVERT", objT.GetItem("Control.Checked"))
                        strF = strF.Replace("@@NULL", objF.DefaultNullValue)
                    ElseIf strType = "Calendar" Then
                        strF = strF.Replace("@@PROPERTYACCESSOR", objT.GetItem("Control.Date"))
                        strF = strF.Replace("@@CONVERT", objT.GetItem("Control.Date"))
                        strF = strF.Replace("@@NULL", "Convert.ToDateTime(" & objF.DefaultNullValue & ")")
                    Else
                        strF = strF.Replace("@@PROPERTYACCESSOR", objT.GetItem("Control.Value"))
                        strF = strF.Replace("@@CONVERT", objT.GetItem("Control.Value"))
                        strF = strF.Replace("@@NULL", """""")
                    End If
                End If
                strF = strF.Replace("@@CONTROL", FieldToControlName(objF, objDatabase))
                strF = strF.Replace("@@FIELD", objF.Name)
            End If
        Next

        Return strF
    End Function
    ''' <summary>
    ''' Code-behind counterpart of the HTML page links: one VBPageLink declaration per well-formed
    ''' entry, using the link id before the "|". Returns Nothing for an empty list.
    ''' </summary>
    Private Function BuildVBPageLinks(ByVal arrPageLinks As ArrayList, ByVal objT As AddinsDLL.Template) As String
        Dim strTable As String
        Dim strArray() As String
        Dim strF As String

        For Each strTable In arrPageLinks
            strArray = strTable.Split("|"c)
            If strArray.Length = 2 Then
                strTable = objT.GetItem("VBPageLink")
                strTable = strTable.Replace("@@ITEM", strArray(0))
                strF &= strTable
            End If
        Next

        Return strF

    End Function

    ''' <summary>
    ''' For each key field, builds a line reading the key from the query string, typed through
    ''' Types.FindType when UseTypes applies and through GetVBType otherwise. When no key field
    ''' exists, the setup call and setup method placeholders are removed instead.
    ''' </summary>
    Private Sub BuildStoredProcSetup(ByVal objG As AddinsDLL.GenerationObject, ByVal objDB As Database, ByVal objT As AddinsDLL.Template, ByRef strTemplate As String)
        Dim objF As ServersDLL.DataLayer.Field
        Dim strSPSetup As String
        Dim strSetupDO As String

        strSPSetup = ""
        strSetupDO = ""

        For Each objF In objG.Fields
            If objF.IsKey Then
                If Options.CodeGenerationOptions.UseTypes AndAlso objF.Type <> "uniqueidentifier" Then
                    strSetupDO &= objT.GetItem("TypeQueryStringItem")
                    strSetupDO = strSetupDO.Replace("@@TYPE", objDB.Types.FindType(objF.Name, objF.Table).Name)
                Else
                    strSetupDO &= objT.GetItem("QueryStringItem")
                    strSetupDO = strSetupDO.Replace("@@TYPE", objG.GetVBType(objF.Type))
                End If
                strSetupDO = strSetupDO.Replace("@@FIELD", objF.Name)
            End If
        Next

        If strSetupDO.Trim <> "" Then
            strSPSetup = objT.GetItem("SetupDataObject").Replace("@@TABLENAME", objG.GenerationName)
            strSPSetup = strSPSetup.Replace("@@SETUPITEMS", strSetupDO)

            strTemplate = strTemplate.Replace("@@SETUPDATAOBJECT", objT.GetItem("CallToSetupDataObject"))

            strTemplate = strTemplate.Replace("@@SETUPMETHOD", strSPSetup)
        Else
            strTemplate = strTemplate.Replace("@@SETUPDATAOBJECT", "")
            strTemplate = strTemplate.Replace("@@SETUPMETHOD", "")
        End If
    End Sub
    ''' <summary>
    ''' For each key field with a related table, adds an add-new button, click code naming that table, and an
    ''' event handler. For every field that is neither GUID nor binary, adds a setup line. The setup
    ''' method is emitted only when at least one key field produced add-new code.
    ''' </summary>
    Private Sub BuildDataPageSetup(ByVal objG As AddinsDLL.GenerationObject, ByVal objDB As Database, _
                                   ByVal objT As AddinsDLL.Template, ByRef strTemplate As String)
        Dim objF As ServersDLL.DataLayer.Field
        Dim strAddNewButtonCode As New StringBuilder
        Dim strAddNewDeclerations As New StringBuilder
        Dim strAddNewEvents As StringBuilder
        Dim strSPSetup As String = ""
        Dim strSetupDO As New StringBuilder
        strAddNewEvents = New StringBuilder

        For Each objF In objG.Fields
            ' BuildRelatedTable runs twice for a qualifying field; both calls scan the same
            ' relationships and return the same table.
            If objF.IsKey AndAlso BuildRelatedTable(objG, objF, objDB) IsNot Nothing Then
                strAddNewDeclerations.Append(objT.GetItem("VBControl"))
                strAddNewDeclerations.Replace("@@TYPE", "Button")
                strAddNewDeclerations.Replace("@@ITEM", Options.InterfaceGenerationOptions.ButtonPrefix & "New" & objF.Name)
                strAddNewButtonCode.Append(objT.GetItem("AddNewButtonCode"))
                ' StringBuilder.Replace runs over the whole builder after each append. Earlier
                ' entries have no placeholders left, so each call only fills the newest entry.
                strAddNewButtonCode.Replace("@@FIELD", objF.Name)
                strAddNewButtonCode.Replace("@@TABLE", BuildRelatedTable(objG, objF, objDB).GenerateName)
                strAddNewEvents.Append(objT.GetItem("ButtonEventHandler"))
                strAddNewEvents.Replace("@@FIELD", objF.Name)
            End If

            ' Setup lines cover every field that is neither GUID nor binary, including keys and
            ' input-only fields. They only reach the page when some key field produced add-new
            ' code.
            If Not objG.FieldIsGUID(objF.Type) AndAlso Not objG.IsBinaryArray(objF.Type) Then
                If Options.CodeGenerationOptions.UseTypes AndAlso objF.Type <> "uniqueidentifier" Then
                    strSetupDO.Append(objT.GetItem("TypeSetupDataPageItem"))
                    strSetupDO.Replace("@@TYPE", objDB.Types.FindType(objF.Name, objF.Table).Name)
                Else
                    strSetupDO.Append(objT.GetItem("SetupDataPageItem"))
                    strSetupDO.Replace("@@TYPE", objG.GetVBType(objF.Type))
                End If

                strSetupDO.Replace("@@CONTROL", FieldToControlName(objF, objDB))
                strSetupDO.Replace("@@VALUE", ControlToValue(objF, objDB))
                strSetupDO.Replace("@@DEFAULTNULL", GetDefaultControlNull(objF, objDB, objG))
                strSetupDO.Replace("@@FIELD", objF.Name)
            End If
        Next

        ' Emptiness is judged on the button code alone; when it is empty, the setup lines built
        ' for other fields are discarded.
        If Not strAddNewButtonCode.ToString.Trim = "" Then
            strTemplate = strTemplate.Replace("@@ADDNEWBUTTONCODE", strAddNewButtonCode.ToString)
            strTemplate = strTemplate.Replace("@@ADDNEWBUTTONDECLERATION", strAddNewDeclerations.ToString)
            strSPSetup = objT.GetItem("SetupDataPageDataObject").Replace("@@SETDATAOBJECT", strSetupDO.ToString)
            strSPSetup = strSPSetup.Replace("@@TABLE", objG.GenerationName)

            strTemplate = strTemplate.Replace("@@SETUPDATAPAGEOBJECT", strSPSetup)
            strTemplate = strTemplate.Replace("@@ADDRELATEDEVENTHANDLERS", strAddNewEvents.ToString)
        Else
            strTemplate = strTemplate.Replace("@@ADDNEWBUTTONCODE", "")
            strTemplate = strTemplate.Replace("@@SETUPDATAPAGEOBJECT", "")
            strTemplate = strTemplate.Replace("@@ADDNEWBUTTONDECLERATION", "")
            strTemplate = strTemplate.Replace("@@ADDRELATEDEVENTHANDLERS", "")
        End If
    End Sub

#End Region

#Region "Create Support Files"
    ''' <summary>
    ''' Builds web.config text with one connectionstring entry per database, named by the database
    ''' name, with Provider parts removed. Replace runs over the accumulated string, so each pass
    ''' fills only the newly appended entry.
    ''' </summary>
    Private Function CreateSupportFiles(ByVal objDatabases As ServersDLL.DataLayer.DatabaseCollection) As String
        Dim objDatabase As ServersDLL.DataLayer.Database
        Dim objH As New AddinsDLL.Template("xml", Application.StartupPath & "\WebSupportTemplate.xml", Options)
        Dim strF As String
        Dim strConnection As String

        strF = objH.GetItem("web.config")

        For Each objDatabase In objDatabases
            strConnection &= objH.GetItem("connectionstring")
            strConnection = strConnection.Replace("@@NAME", objDatabase.Name)
            strConnection = strConnection.Replace("@@CONNECTIONSTRING", RemoveProviders(objDatabase.ConnectionString.ConnectionString))

        Next
        strF = strF.Replace("@@CONNECTIONSTRINGS", strConnection)

        Return strF
    End Function
    ''' <summary>
    ''' Fills the css fragment's four colour placeholders with the six-digit hex strings from
    ''' ColorToString.
    ''' </summary>
    Private Function CreateStyleSheet() As String
        Dim objH As New AddinsDLL.Template("xml", Application.StartupPath & "\WebSupportTemplate.xml", Options)
        Dim strF As String
        strF = objH.GetItem("css")
        strF = strF.Replace("@@GRIDALTERNATINGITEMCOLOUR",
                            ColorToString(Options.InterfaceGenerationOptions.AlternatingGridItemColour))
        strF = strF.Replace("@@GRIDHEADERCOLOUR", ColorToString(Options.InterfaceGenerationOptions.GridCaptionColour))
        strF = strF.Replace("@@BUTTONCOLOUR", ColorToString(Options.InterfaceGenerationOptions.ButtonColour))
        strF = strF.Replace("@@BACKGROUNDCOLOUR", ColorToString(Options.InterfaceGenerationOptions.BackgroundColour))

        Return strF
    End Function
#End Region

#Region "Field Converter Methods"
    ''' <summary>
    ''' Builds the control name used in code-behind: the mapped control's prefix plus the field
    ''' name, so TextBoxPrefix "txt" and field "Name" give "txtName". The markup builders use the
    ''' same prefixes, so both sides agree.
    ''' </summary>
    Private Function FieldToControlName(ByVal pobjF As ServersDLL.DataLayer.Field, ByVal pobjDB As Database) As String
        Dim strPrefix As String

        Select Case FieldToControl(pobjF, pobjDB)
            Case "TextBox"
                strPrefix = Options.InterfaceGenerationOptions.TextBoxPrefix
            Case "CheckBox"
                strPrefix = Options.InterfaceGenerationOptions.CheckBoxPrefix
            Case "ComboBox"
                strPrefix = Options.InterfaceGenerationOptions.ComboBoxPrefix
            Case "Calendar"
                strPrefix = Options.InterfaceGenerationOptions.DatePickerPrefix
        End Select

        Return strPrefix & pobjF.Name

    End Function
    ''' <summary>
    ''' Returns the right-hand table of the first relationship leaving this field of the current
    ''' table, with the SQL table prefix stripped. For example, prefix "tbl" turns "tblCustomer"
    ''' into "Customer". Returns Nothing for views and stored functions, or when no relationship
    ''' matches.
    ''' </summary>
    Private Function GetRelatedTableName(ByVal pobjG As AddinsDLL.GenerationObject, ByVal pobjF As ServersDLL.DataLayer.Field, _
                                         ByVal pobjDB As ServersDLL.DataLayer.Database) As String
        Dim objRelationShip As ServersDLL.DataLayer.Relationship

        If pobjG.BaseObjectType <> "Table" Then Return Nothing

        For Each objRelationShip In pobjDB.Relationships
            If objRelationShip.LeftTable = pobjG.ObjectName AndAlso objRelationShip.LeftField = pobjF.Name Then
                If objRelationShip.RightTable.StartsWith(Options.SQLGenerationOptions.TablePrefix) Then
                    Return Right(objRelationShip.RightTable, objRelationShip.RightTable.Length - Options.SQLGenerationOptions.TablePrefix.Length)
                End If
                Return objRelationShip.RightTable
            End If
        Next

    End Function
    ''' <summary>
    ''' Finds the display field of the table this field references. The table comes from a matching
    ''' relationship, where the last match wins because the loop does not stop. The field name comes
    ''' from GetRelatedFieldName. Returns Nothing when either lookup fails.
    ''' </summary>
    Private Function FindRelatedDisplayField(ByVal pobjG As AddinsDLL.GenerationObject, ByVal pobjF As ServersDLL.DataLayer.Field, _
                                             ByVal pobjDB As ServersDLL.DataLayer.Database) As ServersDLL.DataLayer.Field
        Dim strDisplayName As String
        Dim strTableName As String
        Dim objF As ServersDLL.DataLayer.Field

        For Each objRelationShip As ServersDLL.DataLayer.Relationship In pobjDB.Relationships
            If objRelationShip.LeftTable = pobjG.ObjectName AndAlso objRelationShip.LeftField = pobjF.Name Then
                strTableName = objRelationShip.RightTable
                strDisplayName = GetRelatedFieldName(pobjDB, strTableName, pobjG)
            End If
        Next

        For Each objTable As ServersDLL.DataLayer.Table In pobjDB.Tables
            If objTable.Name = strTableName Then
                For Each objF In objTable.Fields
                    If objF.Name = strDisplayName Then
                        Return objF
                    End If
                Next
            End If
        Next

    End Function
    ''' <summary>
    ''' Returns the right-side field of the first relationship from this field whose right table and
    ''' field both exist; BuildBindData writes its name as the foreign key name.
    ''' </summary>
    Private Function BuildRelatedForeignKey(ByVal pobjG As AddinsDLL.GenerationObject, ByVal pobjDB As ServersDLL.DataLayer.Database, _
                                            ByVal pobjF As ServersDLL.DataLayer.Field) As ServersDLL.DataLayer.Field
        Dim objF As ServersDLL.DataLayer.Field

        For Each objRelationShip As ServersDLL.DataLayer.Relationship In pobjDB.Relationships
            If objRelationShip.LeftTable = pobjG.ObjectName AndAlso objRelationShip.LeftField = pobjF.Name Then
                For Each objTable As ServersDLL.DataLayer.Table In pobjDB.Tables
                    If objTable.Name = objRelationShip.RightTable Then
                        For Each objF In objTable.Fields
                            If objF.Name = objRelationShip.RightField Then
                                Return objF
                            End If
                        Next
                    End If
                Next
            End If
        Next

    End Function
    ''' <summary>
    ''' Returns the table named by the first relationship from this field that points at an existing
    ''' table, matching on the generation object's ObjectName; otherwise Nothing. BuildBindData
    ''' reads .Name on the result whenever RelationshipExists returned True, so it depends on this
    ''' lookup succeeding then.
    ''' </summary>
    Private Function BuildRelatedTable(ByVal pobjG As AddinsDLL.GenerationObject, ByVal pobjF As ServersDLL.DataLayer.Field, _
                                       ByVal pobjDB As ServersDLL.DataLayer.Database) As ServersDLL.DataLayer.Table
        Dim objRelationShip As ServersDLL.DataLayer.Relationship

        For Each objRelationShip In pobjDB.Relationships
            If objRelationShip.LeftTable = pobjG.ObjectName AndAlso objRelationShip.LeftField = pobjF.Name Then
                For Each objTable As ServersDLL.DataLayer.Table In pobjDB.Tables
                    If objTable.Name = objRelationShip.RightTable Then
                        Return objTable
                    End If
                Next
            End If
        Next
    End Function

    ''' <summary>
    ''' Returns the field's own name when a relationship leaves it, since the match requires
    ''' LeftField to equal pobjF.Name; otherwise Nothing.
    ''' </summary>
    Private Function BuildRelationForeignKey(ByVal pobjG As AddinsDLL.GenerationObject, ByVal pobjF As ServersDLL.DataLayer.Field, _
                                           ByVal pobjDB As ServersDLL.DataLayer.Database) As String
        Dim objRelationShip As ServersDLL.DataLayer.Relationship

        For Each objRelationShip In pobjDB.Relationships
            If objRelationShip.LeftTable = pobjG.ObjectName AndAlso objRelationShip.LeftField = pobjF.Name Then
                Return objRelationShip.LeftField
            End If
        Next

    End Function

    ''' <summary>
    ''' Picks the field shown for a related table: the first text field, or the first field when
    ''' none is text. Returns "" when the table is not found. strFieldName starts as Nothing, which
    ''' VB's = treats as equal to "", so the fallback applies when no text field was found.
    ''' </summary>
    Private Function GetRelatedFieldName(ByVal objDB As ServersDLL.DataLayer.Database, _
                                         ByVal pstrTable As String, ByVal pobjG As AddinsDLL.GenerationObject) As String
        Dim strFieldName As String
        Dim objTable As ServersDLL.DataLayer.Table
        Dim objF As ServersDLL.DataLayer.Field

        For Each objT As ServersDLL.DataLayer.Table In objDB.Tables
            If objT.Name = pstrTable Then
                objTable = objT
                Exit For
            End If
        Next

        If objTable IsNot Nothing Then
            For Each objF In objTable.Fields
                If pobjG.FieldIsText(objF.Type) Then
                    strFieldName = objF.Name
                    Exit For
                End If
            Next

            If strFieldName = "" Then strFieldName = objTable.Fields(0).Name
        Else
            strFieldName = ""
        End If

        Return strFieldName
    End Function
    ''' <summary>
    ''' Returns the first primary key field of the table in Fields order, or Nothing when it has
    ''' none.
    ''' </summary>
    Private Function FindTablePrimaryKey(ByVal pobjT As ServersDLL.DataLayer.Table) As ServersDLL.DataLayer.Field

        For Each objF As ServersDLL.DataLayer.Field In pobjT.Fields
            If objF.IsPrimaryKey Then
                Return objF
            End If
        Next
    End Function
#End Region

    ''' <summary>
    ''' Drops connection-string parts that start with "Provider" (case-sensitive) and rejoins the
    ''' rest with ";" after each part. Example: "Provider=X;Data Source=Y;" splits into three parts,
    ''' the last one empty, and becomes "Data Source=Y;;".
    ''' </summary>
    Private Function RemoveProviders(ByVal pstrConnection As String) As String
        Dim strConnection As String
        Dim strA() As String
        Dim strC As String
        strA = pstrConnection.Split(";"c)

        For Each strC In strA
            If Not strC.StartsWith("Provider") Then
                strConnection &= strC & ";"
            End If
        Next

        Return strConnection

    End Function

    ''' <summary>
    ''' Formats a colour as six hex digits with no leading #, padding each channel to two digits: R
    ''' 255, G 8, B 0 gives "FF0800".
    ''' </summary>
    Private Function ColorToString(ByVal col As Color) As String

        Dim strR, strG, strB As String

        strR = Hex(col.R)
        strG = Hex(col.G)
        strB = Hex(col.B)

        If strR.Length = 1 Then
            strR = "0" & strR
        End If

        If strG.Length = 1 Then
            strG = "0" & strG
        End If


        If strB.Length = 1 Then
            strB = "0" & strB
        End If

        Return strR & strG & strB

    End Function

    ''' <summary>
    ''' True only when a relationship leaves this field of its own table and both the right table
    ''' and the right field exist in this database. This decides whether FieldToControl makes a
    ''' ComboBox.
    ''' </summary>
    Private Function RelationshipExists(ByVal objF As ServersDLL.DataLayer.Field, ByVal pobjDB As Database) As Boolean

        For Each objR As ServersDLL.DataLayer.Relationship In pobjDB.Relationships
            If objR.LeftField = objF.Name AndAlso objR.LeftTable = objF.Table Then
                If pobjDB.Tables.FindByName(objR.RightTable) IsNot Nothing AndAlso _
                   pobjDB.Tables.FindByName(objR.RightTable).Fields.FindByName(objR.RightField) IsNot Nothing Then
                    Return True
                End If
            End If
        Next

        Return False

    End Function

    ''' <summary>
    ''' Builds the BindData statements that load each editable field into its control. Key fields
    ''' with a relationship get a BindData Statement that fills the drop-down from the related
    ''' table, using its prefix-stripped name, display field and foreign key. Other fields get a
    ''' control assignment reading Text or Checked, or the date assignment for calendars. Identity
    ''' fields are preceded by IdentityControlSet.
    ''' </summary>
    Private Function BuildBindData(ByVal objG As AddinsDLL.GenerationObject, ByVal objDB As ServersDLL.DataLayer.Database, _
                                   ByVal objT As AddinsDLL.Template) As String
        Dim objF As ServersDLL.DataLayer.Field
        Dim strSetupDO As String = objT.GetItem("BindData Statement")
        Dim strSetupControl As String = objT.GetItem("Control Assignment")
        Dim strSetupDateControl As String = objT.GetItem("Date Control Assignment")
        Dim strDO As String
        Dim strRelatedTable As String
        Dim strTableName As String
        Dim strType As String

        For Each objF In objG.Fields
            If Not objG.IsBinaryArray(objF.Type) AndAlso Not objF.IsInputOnly Then

                If objF.IsIdentity Then
                    strDO &= objT.GetItem("IdentityControlSet")
                End If

                If objF.IsKey AndAlso RelationshipExists(objF, objDB) Then
                    strRelatedTable = BuildRelatedTable(objG, objF, objDB).Name

                    ' Example: TablePrefix "tbl" and related table "tblCountry" give object name
                    ' "Country"; a name without the prefix is used as it is.
                    If strRelatedTable.StartsWith(Options.SQLGenerationOptions.TablePrefix) Then
                        strTableName = strRelatedTable.Substring(Options.SQLGenerationOptions.TablePrefix.Length)
                    Else
                        strTableName = strRelatedTable
                    End If
                    strDO &= strSetupDO
                    strDO = strDO.Replace("@@FACIANAME", Options.CodeGenerationOptions.MemberVariablePrefix & Options.CodeGenerationOptions.ObjectPrefix & "FaciaObject")

                    strDO = strDO.Replace("@@OBJECTNAME", strTableName)
                    strDO = strDO.Replace("@@DISPLAYNAME", GetRelatedFieldName(objDB, strRelatedTable, objG))

                    strDO = strDO.Replace("@@FOREIGNKEYNAME", BuildRelatedForeignKey(objG, objDB, objF).Name)
                Else
                    strType = FieldToControl(objF, objDB)

                    If strType = "TextBox" Then
                        strDO &= strSetupControl
                        strDO = strDO.Replace("@@CONTROLVALUE", "Text")
                        strDO = strDO.Replace("@@TOSTRING", ".ToString()")
                    ElseIf strType = "CheckBox" Then
                        strDO &= strSetupControl
                        strDO = strDO.Replace("@@CONTROLVALUE", "Checked")
                        strDO = strDO.Replace("@@TOSTRING", "")
                    ElseIf strType = "Calendar" Then
                        strDO &= strSetupDateControl
                    End If
                End If

                ' Shared placeholders are filled across the accumulated text; earlier fields'
                ' fragments have none left, so only the current field's fragment changes.
                strDO = strDO.Replace("@@KEYNAME", objF.Name)
                strDO = strDO.Replace("@@CONTROLNAME", FieldToControlName(objF, objDB))

                strDO = strDO.Replace("@@DATANAME", Options.CodeGenerationOptions.MemberVariablePrefix & Options.CodeGenerationOptions.ObjectPrefix & "DataObject")

                ' Typed fields (UseTypes, not uniqueidentifier) call GetNotNullValueForParam with
                ' neither field nor type. Otherwise dates pass "StringDate" and other fields pass
                ' the field itself.
                If Options.CodeGenerationOptions.UseTypes AndAlso objF.Type <> "uniqueidentifier" Then
                    strDO = strDO.Replace("@@NULLCHECK", objG.GetNotNullValueForParam(Nothing, Nothing))
                Else
                    If objF.Type = "smalldatetime" OrElse objF.Type = "datetime" Then
                        strDO = strDO.Replace("@@NULLCHECK", objG.GetNotNullValueForParam(Nothing, "StringDate"))
                    Else
                        strDO = strDO.Replace("@@NULLCHECK", objG.GetNotNullValueForParam(objF, Nothing))
                    End If
                End If

                ' Net effect: ".Value" is written only when UseTypes is on and the field is a date
                ' or boolean; every other case writes nothing.
                If Options.CodeGenerationOptions.UseTypes AndAlso objF.Type <> "uniqueidentifier" AndAlso Not objG.FieldIsDate(objF.Type) AndAlso Not objG.FieldIsBool(objF.Type) Then
                    strDO = strDO.Replace("@@VALUE", "")
                Else
                    If Options.CodeGenerationOptions.UseTypes Then
                        If objG.FieldIsDate(objF.Type) _
                        OrElse objG.FieldIsBool(objF.Type) Then

                            strDO = strDO.Replace("@@VALUE", ".Value")
                        Else
                            strDO = strDO.Replace("@@VALUE", "")
                        End If
                    Else
                        strDO = strDO.Replace("@@VALUE", "")
                    End If

                End If

            End If
        Next

        Return strDO

    End Function
    ''' <summary>
    ''' Gives the literal code for an empty control value: two quote characters for text boxes and
    ''' drop-downs, and the language's False item for check boxes. Calendars get Convert.ToDateTime
    ''' of the field's DefaultNullValue. One branch always matches, given FieldToControl's four
    ''' results.
    ''' </summary>
    Private Function GetDefaultControlNull(ByVal objF As ServersDLL.DataLayer.Field, ByVal pobjDB As Database, ByVal objG As AddinsDLL.GenerationObject) As String
        Dim strType As String

        strType = FieldToControl(objF, pobjDB)
        If strType = "TextBox" Then
            Return """"""
        ElseIf strType = "CheckBox" Then
            Return objG.GetLanguageItem("False")
        ElseIf strType = "ComboBox" Then
            Return """"""
        ElseIf strType = "Calendar" Then
            Return "Convert.ToDateTime(" & objF.DefaultNullValue & ")"
        End If
    End Function
    ''' <summary>
    ''' Each field reads the property of its control type; a key field with a relationship is a
    ''' drop-down and reads .SelectedValue.
    ''' </summary>
    Private Function ControlToValue(ByVal pobjF As ServersDLL.DataLayer.Field, ByVal pobjDB As Database) As String

        Select Case FieldToControl(pobjF, pobjDB)
            Case "ComboBox"
                Return ".SelectedValue"
            Case "TextBox"
                Return ".Text"
            Case "CheckBox"
                Return ".Checked"
            Case "Calendar"
                Return ".SelectedDate"
        End Select
    End Function

    Public Sub New()
        MyBase.New()
    End Sub
End Class
