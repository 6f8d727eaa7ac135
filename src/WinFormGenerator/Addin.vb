' Generates the source of a Windows Forms front end for the database objects the host has
' selected. For each selected table, view and stored function it builds a data form for one record
' and a locate form that lists and filters records, each with resource text. When a server's last
' database produced forms, it also builds an about box and an MDI main form for that server. The
' host calls Initialize to hand over the servers, settings and key, then HandleMenu(0) runs
' Generate, which loads the XML templates, works out progress totals and the logo offset, and
' walks servers, databases and objects. Every form is made by filling @@ tags in template text,
' with small helpers choosing each field's control type, prefix, size and conversion; results are
' stored on the server and object models and reported through events.
#Region "GeneratorOptions"
Imports System
Imports System.Data
Imports System.Text
Imports ServersDLL.DataLayer
Imports AddinsDLL
Imports GeneratorOptions
#End Region

''' <summary>
''' Inherits the add-in base type. Every piece of run state lives in the g_ and m_ fields below and
''' is shared by all helpers during one Generate call: templates, progress counters, logo sizes and
''' the Menus collection. Two runs on the same instance would therefore share and overwrite that
''' state.
''' </summary>
Public Class Addin
    Inherits AddinsDLL.AddIns

#Region "Events"
    Public Event ShowWindow(ByVal pForm As System.Windows.Forms.Form)
    ''' <summary>
    ''' Raised once for every table, view or stored function walked by CreateUserInterface, whether
    ''' or not a form was produced for it. The value is a percentage from 0 to 100 computed by
    ''' UpdateProgress.
    ''' </summary>
    Public Event ReportProgress(ByVal pCurrent As Integer)
    ''' <summary>
    ''' Raised at the start of Generate with a status text before any checks or templates are
    ''' loaded.
    ''' </summary>
    Public Event ReportMessage(ByVal pMessage As String)
    ''' <summary>
    ''' Raised when HandleMenu or Generate catches an exception. The exception itself is passed to
    ''' the handler and is not rethrown, so the caller learns of failures only through this event.
    ''' </summary>
    Public Event ReportError(ByVal ex As System.Exception)
    ''' <summary>
    ''' Raised from the Finally block of Generate with the whole server collection, so it fires
    ''' after a successful run and after a reported error alike. After an error it carries whatever
    ''' scripts had been stored on the servers and objects before the failure.
    ''' </summary>
    Public Event Finished(ByVal oServer As Object)
#End Region

#Region "Private Member Variables"
    ''' <summary>
    ''' Server collection given to Initialize. Generate and CalculateObjectCount enumerate it, and
    ''' generated scripts are written back onto its servers and their tables, views and stored
    ''' functions.
    ''' </summary>
    Private g_Servers As ServerCollection
    ''' <summary>
    ''' Generator settings given to Initialize. Nearly every helper reads prefixes, region names,
    ''' project name, typed-object and GUID options and logo settings from it, and each new
    ''' GenerationObject is constructed with it.
    ''' </summary>
    Private g_Settings As GeneratorOptions.GeneratorOptions
    Private g_Ds As New DataSet
    Private g_Tab As String = Chr(9)
    Private g_Parameters As Hashtable = New Hashtable
    ''' <summary>
    ''' The five template fields are set only in Generate, before any form is built, and every
    ''' Create helper reads items from them with GetItem. The helpers therefore depend on Generate
    ''' having loaded the templates first.
    ''' </summary>
    Private g_UserInterfaceTemplate As Template
    Private g_AboutTemplate As Template
    Private g_ViewFormTemplate As Template
    Private g_MDITemplate As Template
    Private g_ResxTemplate As Template
    ''' <summary>
    ''' Number of objects processed so far; reset to zero together with the total in
    ''' CalculateObjectCount and advanced by one in each UpdateProgress call.
    ''' </summary>
    Private g_CurrentObjectCount As Integer
    ''' <summary>
    ''' Number of tables, views and stored functions over all servers and databases, counted before
    ''' generation so UpdateProgress can turn the running count into a percentage.
    ''' </summary>
    Private g_TotalObjectCount As Integer
    ''' <summary>
    ''' Key given to Initialize; Generate passes it to Support to decide whether generation may run.
    ''' </summary>
    Private g_Key As String
    ''' <summary>
    ''' Horizontal space reserved for the logo: the bitmap width plus 20, or 20 when there is no
    ''' usable logo file. It is the left edge of the label column and is added to every control's
    ''' left position, the link buttons, the form width and the save button position.
    ''' </summary>
    Private m_iLogoSize As Integer = 0
    ''' <summary>
    ''' Width of the logo bitmap alone, or 20 without a usable logo; written into the logo setup
    ''' code by CreateLogoSetup.
    ''' </summary>
    Private m_iLogoWidth As Integer = 0
    ''' <summary>
    ''' Supplies the text of each MDI menu item through SetUpMenuItem. It is created once with the
    ''' instance and is not cleared between servers or between runs.
    ''' </summary>
    Private Menus As New MenuTextCollection
#End Region

#Region "GetUserOptions"
    Public Overrides Sub GetUserOptions()

        '*********************************************************************
        '
        'Manual function - no code required
        '
        'This function is called before anything else in the DLL. Its purpose
        'is to allow access to any information that must be stored in the 
        'addins file.  This functionality is to be added in future releases.
        '
        '*********************************************************************

    End Sub
#End Region

#Region "GetNextWindow"
    Public Overrides Sub GetNextWindow()

        '*********************************************************************
        '
        'Manual function - no code required
        '
        'This function allows the application to return a windows form to the
        'interface.  It will be called until such time that it returns
        'nothing.
        '
        '*********************************************************************

    End Sub
#End Region

#Region "HandleMenu"
    Public Overrides Sub HandleMenu(ByVal pOption As Integer)

        '*********************************************************************
        '
        'This function allows the application to handle menu selection on the
        'MenuForm. pOption is the menu number in the menu array / order.
        'Refer to the menuform to see which position in the array is which 
        'option.
        '
        '*********************************************************************

        Try
            ' Only option 0 does anything; any other menu number is ignored without error.
            Select Case pOption
                Case 0

                    Generate()

            End Select
        Catch ex As Exception
            ' Generate catches its own errors inside its Try, so this catch sees failures from the
            ' lines that run before that Try, such as constructing the GenerationObject or a
            ' ReportMessage handler throwing.
            RaiseEvent ReportError(ex)
        End Try

    End Sub
#End Region

#Region "UseWizardFlag"
    Public Overrides Sub UseWizardFlag()

        '*********************************************************************
        '
        'Manual function - no code required
        '
        'This function allows the application to access the flag indicating
        'the reuse of the wizard.
        '
        '*********************************************************************

    End Sub
#End Region

#Region "Initialize"
    Public Overrides Sub Initialize(ByVal oServer As Object, ByVal oOptions As Object, ByVal Key As String)

        '*********************************************************************
        '
        'This function is called when the addin is initialised.  It provides
        'a generic object in which the servers collection is held, it also 
        'gives access to the current generator settings.
        '
        '*********************************************************************

        g_Servers = oServer
        ' The server collection and the options arrive as Object and are converted on assignment,
        ' so a wrong type fails here rather than during generation. Initialize must run before
        ' HandleMenu, because Generate reads the servers, settings and key stored here.
        g_Settings = oOptions
        g_Key = Key

    End Sub
#End Region

#Region "Generate"
    Private Sub Generate()

        '*********************************************************************
        '
        'This procedure controls the loop around the databases and outputs the
        'data to the files as required.
        '
        '*********************************************************************

        Dim bGenerated As Boolean
        Dim oDatabase As Database
        Dim oObjectGeneration As New GenerationObject(g_Settings)
        ' Holds the result of the most recent CreateUserInterface call; it decides below whether a
        ' server gets an about box and main form.
        bGenerated = False

        RaiseEvent ReportMessage("Generating Windows Application")

        Dim oServer As Server
        Dim oSupport As Support

        Try

            ' Support is built from the key and a fixed code. If it reports Expired, the exception
            ' thrown here is caught by the Catch of this Try, reported through ReportError, and
            ' Finished is still raised from Finally, so nothing at all is generated.
            oSupport = New Support(g_Key, "148")
            If oSupport.Expired Then
                Throw New Exception("You are not allowed to generate this layer as your product has expired")
            End If

            ' The total must be counted before any form is built, because UpdateProgress divides
            ' by it. The logo size must be known before layout, because every control's left
            ' position and the form widths include m_iLogoSize.
            CalculateObjectCount()
            CalculateLogoSize()

            ' All five templates are read from XML files in the application's startup folder. They
            ' are loaded once per run and shared by every server and database; a missing file
            ' fails here, inside the Try, and is reported as an error.
            g_UserInterfaceTemplate = oObjectGeneration.GetTemplate(Application.StartupPath & "\WindowsFormTemplate.xml")
            g_AboutTemplate = oObjectGeneration.GetTemplate(Application.StartupPath & "\AboutBoxTemplate.xml")
            g_ViewFormTemplate = oObjectGeneration.GetTemplate(Application.StartupPath & "\ViewFormTemplate.xml")
            g_MDITemplate = oObjectGeneration.GetTemplate(Application.StartupPath & "\MDIWindowsTemplate.xml")
            g_ResxTemplate = oObjectGeneration.GetTemplate(Application.StartupPath & "\ResxTemplate.xml")

            'Nodes represent the databases selected by the user, loop round each node
            For Each oServer In g_Servers
                'Loop round all the tables / views and sp's that have been selected for this project
                For Each oDatabase In oServer.DatabaseCollection
                    ' The application type is set on the server once for each of its databases;
                    ' the value written is the same each time.
                    oServer.GeneratedApplicationType = GeneratedAppType.WindowsApplication
                    ' bGenerated is overwritten by each database's result, so the about box and
                    ' main form below are created when the server's last database produced at
                    ' least one form. It is not reset between servers, so a server with no
                    ' databases keeps the value left by the previous server.
                    bGenerated = CreateUserInterface(oDatabase, oServer)
                Next
                If bGenerated = True Then
                    ' The about box and MDI main form belong to the server, not to a database, and
                    ' are built only after all its databases have been walked, so the main form's
                    ' menus can list every selected object of that server.
                    oServer.AboutScript = CreateAbout(oServer)
                End If
                If bGenerated = True Then
                    oServer.MainFormScript = CreateMDIFile(oServer, oObjectGeneration)
                End If
            Next

        Catch ex As Exception
            RaiseEvent ReportError(ex)
        Finally
            'Throw finished event
            RaiseEvent Finished(g_Servers)
        End Try

    End Sub
#End Region

#Region "CalculateObjectCount"
    Private Sub CalculateObjectCount()

        '*********************************************************************
        '
        'Purpose:   This method calculates the total number of objects being 
        '           generated and compares it to the number processed
        '
        '*********************************************************************

        Dim oDatabase As Database
        Dim oStoredFunction As StoredFunction
        Dim oServer As Server
        Dim oTable As Table
        Dim oView As View

        ' Counts every table, view and stored function across all servers and databases, selected
        ' or not. This matches CreateUserInterface, which calls UpdateProgress once for each of
        ' them whether or not a form is produced. Example: one database with 3 tables, 1 view and
        ' no stored functions gives a total of 4.
        g_TotalObjectCount = 0
        g_CurrentObjectCount = 0
        For Each oServer In g_Servers
            For Each oDatabase In oServer.DatabaseCollection
                For Each oTable In oDatabase.Tables
                    g_TotalObjectCount += 1
                Next
                For Each oView In oDatabase.Views
                    g_TotalObjectCount += 1
                Next
                For Each oStoredFunction In oDatabase.StoredFunctions
                    g_TotalObjectCount += 1
                Next
            Next
        Next

    End Sub
#End Region

#Region "UpdateProgress"
    Private Sub UpdateProgress()

        '*********************************************************************
        '
        'Purpose:   This function raises the report progress event with the 
        '           percentage complete
        '
        '*********************************************************************

        Dim iCurrent As Integer

        g_CurrentObjectCount += 1

        ' The percentage is the running count divided by one hundredth of the total, rounded by
        ' CType to the nearest integer with ties going to even. Example: with a total of 3, the
        ' first call gives 1 / 0.03 = 33.3, reported as 33, and the third gives 3 / 0.03 = 100. It
        ' is only called while walking objects already counted, so the total is at least 1 here.
        iCurrent = CType(g_CurrentObjectCount / (g_TotalObjectCount / 100), System.Int32)
        ' Keeps the reported value at most 100 if more calls arrive than objects were counted.
        If iCurrent > 100 Then iCurrent = 100
        RaiseEvent ReportProgress(iCurrent)

    End Sub
#End Region

#Region "CreateAddFunction"
    Private Function CreateAddFunction(ByVal pObjectGeneration As GenerationObject) As String

        '*********************************************************************
        '
        'Purpose:   This function constructs the text used to insert a 
        '           record in to the database based on the common information 
        '           and the records information.  It uses the facia object.
        '
        '*********************************************************************

        Dim sOutput As String

        ' When the object does not allow inserts the result is an empty string, which removes the
        ' @@INSERTDATA tag from the data form entirely.
        If pObjectGeneration.InsertAllowed = True Then

            'Setup the insert routine
            sOutput = g_UserInterfaceTemplate.GetItem("Insert Method")
            'Replace the tags
            sOutput = sOutput.Replace("@@FACIANAME", pObjectGeneration.GetContextName(ContextNameEnum.FaciaObjectName))
            sOutput = sOutput.Replace("@@CLASSNAME", pObjectGeneration.GetContextName(ContextNameEnum.DataObjectName))
            ' The method text goes through GetHeader with the @@FUNCTIONCOMMENT tag, the generated
            ' method name InsertData and a description. Every generated method in this class
            ' passes through GetHeader in the same way, with 1 as the sixth argument for methods
            ' and 0 for classes.
            sOutput = pObjectGeneration.GetHeader("FunctionHeader", "@@FUNCTIONCOMMENT", "InsertData", sOutput, "This method attempts to insert a new record in to the database via the form's facia object.", 1, "")

        Else

            sOutput = ""

        End If

        Return (sOutput)

    End Function
#End Region

#Region "CreateSaveFunction"
    Private Function CreateSaveFunction(ByVal pObjectGeneration As GenerationObject) As String

        '*********************************************************************
        '
        'Purpose:   This function constructs the text used to update a record
        '           in to the database based on the common information and the 
        '           records primary key.  It uses the facia object.
        '
        '*********************************************************************

        Dim sReturnString As String

        ' Mirrors CreateAddFunction for updates: UpdateAllowed chooses between the filled Update
        ' Method template and an empty string, and the empty string clears @@UPDATEDATA on the
        ' data form.
        If pObjectGeneration.UpdateAllowed = True Then
            sReturnString = g_UserInterfaceTemplate.GetItem("Update Method")
            sReturnString = sReturnString.Replace("@@FACIANAME", pObjectGeneration.GetContextName(ContextNameEnum.FaciaObjectName))
            sReturnString = sReturnString.Replace("@@CLASSNAME", pObjectGeneration.GetContextName(ContextNameEnum.DataObjectName))
            sReturnString = pObjectGeneration.GetHeader("FunctionHeader", "@@FUNCTIONCOMMENT", "UpdateData", sReturnString, "This method attempts to update a record in the database via the form's facia object.", 1, "")
        Else
            sReturnString = ""
        End If

        Return (sReturnString)

    End Function
#End Region

#Region "CreateSupportingScript"
    Private Function CreateSupportingScript() As String

        '*********************************************************************
        '
        'Purpose:   This function constructs a class containing functions to
        '           be used by the application
        '
        '*********************************************************************

        Dim oObjectGeneration As New GenerationObject(g_Settings)
        Dim sOutput As String

        ' The helper class text depends only on the settings and the template, not on any
        ' database. CreateUserInterface stores it on the server once per database, so every stored
        ' copy is the same text.
        sOutput = g_UserInterfaceTemplate.GetItem("SupportingScript")
        ' Each GetHeader call targets its own comment tag in the template, such as
        ' @@FUNCTIONCOMMENT or @@EXCELDATACOMMENT, naming the class or method it describes; the
        ' two classes pass 0 and the three methods 1 as the sixth argument.
        sOutput = oObjectGeneration.GetHeader("ClassHeader", "@@FUNCTIONCOMMENT", "ConnectionString", sOutput, "This class provides methods to retrieve connection string from the applications settings file.", 0, "")
        sOutput = oObjectGeneration.GetHeader("ClassHeader", "@@EXCELDATACOMMENT", "ExcelData", sOutput, "This class provides methods to retrieve xml snippets for exporting data to Microsoft Excel.", 0, "")
        sOutput = oObjectGeneration.GetHeader("FunctionHeader", "@@CONNECTIONSTRINGCOMMENT", "GetConnectionString", sOutput, "This method attempts to retrieve the connection string for the required database.  This connection string is held externally in a configuration script.", 1, "")
        sOutput = oObjectGeneration.GetHeader("FunctionHeader", "@@GETXEXCELDATASETCOMMENT", "GetExcelDataset", sOutput, "This method attempts to retrieve the Microsoft Excel export template and return it to the caller as a dataset.", 1, "")
        sOutput = oObjectGeneration.GetHeader("FunctionHeader", "@@GETEXCELITEMCOMMENT", "GetExcelItem", sOutput, "This method attempts to retrieve an item from the Microsoft Excel export template .", 1, "")

        Return (sOutput)

    End Function
#End Region

#Region "CreateBindDataFunction"
    Private Function CreateBindDataFunction(ByVal pGeneration As GenerationObject, ByVal pDatabase As Database) As String

        '*********************************************************************
        '
        'Purpose:   This function constructs the text used to assign the 
        '           values within the facia object to the controls.
        '
        '*********************************************************************

        Dim oField As Field
        Dim sControlType As String
        Dim oKeyField As Field
        Dim sFieldSet As StringBuilder
        Dim sOutput As String
        Dim sDatabindStatement As New StringBuilder

        sFieldSet = New StringBuilder
        ' sControlType first holds the BindData Statement template for the key-field loop; it is
        ' reused in the second loop for control type names.
        sOutput = g_UserInterfaceTemplate.GetItem("BindData Method")
        sControlType = g_UserInterfaceTemplate.GetItem("BindData Statement")

        ' First pass: each key field whose linked table is in the database gets a combo
        ' data-binding statement naming the linked table's data object and dataset, its display
        ' field and its key field. Replace runs over the whole builder, which is harmless because
        ' every earlier statement already had all its tags filled; a tag left unfilled would be
        ' rewritten with a later field's values.
        For Each oField In pGeneration.Fields
            If oField.IsKey = True AndAlso FieldIsOnDatabase(oField, pDatabase) = True Then
                sDatabindStatement.Append(sControlType.Replace("@@DATAOBJECTNAME", pGeneration.FindLinkedTable(oField, pDatabase, True) & "Do"))
                sDatabindStatement.Replace("@@CONTROLNAME", GetControlPrefix(oField, pDatabase) & oField.Name)
                sDatabindStatement.Replace("@@DATASETNAME", pGeneration.FindLinkedTable(oField, pDatabase, True) & "Data")
                sDatabindStatement.Replace("@@DISPLAYMEMBERNAME", pGeneration.FindDisplayField(pDatabase, pGeneration.FindLinkedTableFullName(oField, pDatabase)))
                oKeyField = pGeneration.GetKeyField(pGeneration.GetLinkedTable(oField, pDatabase))
                ' When the linked table has no key field, @@KEYFIELD becomes empty instead of
                ' staying in the generated text.
                If (oKeyField Is Nothing = False) Then
                    sDatabindStatement = sDatabindStatement.Replace("@@KEYFIELD", oKeyField.Name())
                Else
                    sDatabindStatement = sDatabindStatement.Replace("@@KEYFIELD", "")
                End If
                sDatabindStatement.Append(vbCrLf)
            End If
        Next

        sDatabindStatement.Append(vbCrLf)

        sOutput = sOutput.Replace("@@FACIANAME", pGeneration.GetContextName(ContextNameEnum.FaciaObjectName))
        sOutput = sOutput.Replace("@@CLASSNAME", pGeneration.GetContextName(ContextNameEnum.DataObjectName))
        sOutput = sOutput.Replace("@@OBJECTNAME", pGeneration.GetContextName(ContextNameEnum.DataObjectName))

        ' Second pass: fields that are shown in the interface (not binary arrays; GUIDs only when
        ' ShowGUIDsinInterface is set) and are not input-only get an assignment from the data
        ' object into their control.
        For Each oField In pGeneration.Fields
            If (pGeneration.IsBinaryArray(oField.Type) = False AndAlso pGeneration.FieldIsGUID(oField.Type) = False) OrElse (pGeneration.FieldIsGUID(oField.Type) AndAlso g_Settings.InterfaceGenerationOptions.ShowGUIDsinInterface = True) Then
                If oField.IsInputOnly = False Then
                    sControlType = GetControlType(oField, pDatabase)
                    ' The control type picks the property written: Text for text boxes, Value for
                    ' date pickers and Checked for check boxes. Combo boxes use their own
                    ' templates, and any other control type adds no assignment text for the field.
                    If sControlType = "System.Windows.Forms.TextBox" Then
                        sFieldSet.Append(g_UserInterfaceTemplate.GetItem("ControlAssignment"))
                        sFieldSet.Replace("@@CONTROLNAME", GetControlPrefix(oField, pDatabase) & oField.Name)
                        sFieldSet.Replace("@@CONTROLPROPERTY", "Text")
                    ElseIf sControlType = "System.Windows.Forms.DateTimePicker" Then
                        sFieldSet.Append(g_UserInterfaceTemplate.GetItem("ControlAssignment"))
                        sFieldSet.Replace("@@CONTROLNAME", GetControlPrefix(oField, pDatabase) & oField.Name)
                        sFieldSet.Replace("@@CONTROLPROPERTY", "Value")
                    ElseIf sControlType = "System.Windows.Forms.CheckBox" Then
                        sFieldSet.Append(g_UserInterfaceTemplate.GetItem("ControlAssignment"))
                        sFieldSet.Replace("@@CONTROLNAME", GetControlPrefix(oField, pDatabase) & oField.Name)
                        sFieldSet.Replace("@@CONTROLPROPERTY", "Checked")
                    ElseIf sControlType = "System.Windows.Forms.ComboBox" Then
                        'Set the control value
                        If g_Settings.CodeGenerationOptions.UseTypes = True AndAlso oField.Type <> "uniqueidentifier" Then
                            sFieldSet.Append(g_UserInterfaceTemplate.GetItem("TypeControlComboAssignment"))
                            sFieldSet.Replace("@@DATATYPE", pDatabase.Types.FindType(oField.Name, oField.Table).Name())
                        Else
                            sFieldSet.Append(g_UserInterfaceTemplate.GetItem("ControlComboAssignment"))
                            sFieldSet.Replace("@@CONVERT", pGeneration.GetConverter(g_UserInterfaceTemplate.GetItem("ComboBoxSet"), "Object", oField.Type))
                        End If
                        sFieldSet.Replace("@@CONTROLNAME", GetControlPrefix(oField, pDatabase) & oField.Name)
                        sFieldSet.Replace("@@COMBONAME", GetControlPrefix(oField, pDatabase) & oField.Name)
                        sFieldSet.Replace("@@DATAOBJECTNAME", g_Settings.CodeGenerationOptions.MemberVariablePrefix & g_Settings.CodeGenerationOptions.ObjectPrefix & pGeneration.GetContextName(ContextNameEnum.DataObjectName) & "Data")
                        sFieldSet.Replace("@@PROPERTYNAME", oField.Name)
                        sFieldSet.Replace("@@KEYNAME", pGeneration.FindKeyField(oField, pDatabase))
                        sFieldSet.Replace("@@CLASSNAME", pGeneration.GetContextName(ContextNameEnum.DataObjectName))
                    End If

                    ' Any @@CONVERT still in the fragment is filled here. Non-value types read the
                    ' data member directly, adding .Value for typed objects; value types are
                    ' turned into text with .ToString() for typed objects, or with GetConverter
                    ' from the field type to String otherwise.
                    If pGeneration.IsValue(oField.Type) = False Then
                        If g_Settings.CodeGenerationOptions.UseTypes = True AndAlso oField.Type <> "uniqueidentifier" Then
                            sFieldSet.Replace("@@CONVERT", g_UserInterfaceTemplate.GetItem("DataMemberField") & ".Value")
                        Else
                            sFieldSet.Replace("@@CONVERT", g_UserInterfaceTemplate.GetItem("DataMemberField"))
                        End If
                    Else
                        If g_Settings.CodeGenerationOptions.UseTypes = True Then
                            sFieldSet.Replace("@@CONVERT", g_UserInterfaceTemplate.GetItem("DataMemberField") & ".ToString()")
                        Else
                            sFieldSet.Replace("@@CONVERT", pGeneration.GetConverter(g_UserInterfaceTemplate.GetItem("DataMemberField"), oField.Type(), "String"))
                        End If
                    End If
                    sFieldSet.Replace("@@CLASSNAME", pGeneration.GetContextName(ContextNameEnum.DataObjectName))
                    sFieldSet.Replace("@@PROPERTYNAME", oField.Name)
                    ' With typed objects the null check comes from
                    ' GetNotNullValueForParam(Nothing, Nothing). Without them, datetime and
                    ' smalldatetime fields use the StringDate form and other fields pass the field
                    ' itself. The untyped cases match the tag together with its trailing space, so
                    ' that space is consumed too.
                    If g_Settings.CodeGenerationOptions.UseTypes = True Then
                        sFieldSet.Replace("@@NULLCHECK", pGeneration.GetNotNullValueForParam(Nothing, Nothing))
                    Else
                        If oField.Type = "datetime" OrElse oField.Type = "smalldatetime" Then
                            sFieldSet.Replace("@@NULLCHECK ", pGeneration.GetNotNullValueForParam(Nothing, "StringDate"))
                        Else
                            sFieldSet.Replace("@@NULLCHECK ", pGeneration.GetNotNullValueForParam(oField, Nothing))
                        End If
                    End If
                    ' The finished fragment is copied into the statement builder and the scratch
                    ' builder is emptied by setting its Length to 0, so the next field's Replace
                    ' calls only see that field's text.
                    sDatabindStatement.Append(sFieldSet)
                    sFieldSet.Length = 0
                End If
            End If
        Next

        ' The header is added before the statements are inserted, so GetHeader works on the method
        ' template while @@DATABINDSTATEMENTS is still a single tag.
        sOutput = pGeneration.GetHeader("FunctionHeader", "@@FUNCTIONCOMMENT", "BindData", sOutput, "This method sets up the controls and places the values from the form's data object in to each control.", 1, "")
        sOutput = sOutput.Replace("@@DATABINDSTATEMENTS", sDatabindStatement.ToString)
        Return (sOutput)

    End Function
#End Region

#Region "CreateSetupDOFunction"
    Private Function CreateSetupDOFunction(ByVal pGeneration As GenerationObject, ByVal pDatabase As Database) As String

        '*********************************************************************
        '
        'Purpose:   This function constructs the text used to fill the
        '           required data object with the entered information.
        '
        '*********************************************************************

        Dim oField As Field
        Dim sOutput As String
        Dim sReturnString As String

        ' Each field shown for editing, other than identity columns and binary arrays, gets a line
        ' that sets the data object's property from its control through CreateValueAssignment.
        ' GUID fields are added only with ShowGUIDsinInterface, and because of how the OrElse
        ' groups they are then added even when they are identity columns.
        For Each oField In pGeneration.Fields
            If (pGeneration.IsBinaryArray(oField.Type) = False AndAlso oField.IsIdentity = False AndAlso pGeneration.FieldIsGUID(oField.Type) = False) OrElse (pGeneration.FieldIsGUID(oField.Type) AndAlso g_Settings.InterfaceGenerationOptions.ShowGUIDsinInterface = True) Then
                sOutput = g_UserInterfaceTemplate.GetItem("Setup DO Property")
                sOutput = sOutput.Replace("@@CLASSNAME", pGeneration.GetContextName(ContextNameEnum.DataObjectName))
                sOutput = sOutput.Replace("@@PROPERTYNAME", oField.Name)
                sOutput = sOutput.Replace("@@CONTROL", CreateValueAssignment(pGeneration, oField, pDatabase))
                ' sReturnString starts as Nothing and VB concatenation treats that as empty. When
                ' no field qualifies the function returns Nothing, and the caller's Replace then
                ' simply removes @@SETUPDO.
                sReturnString = sReturnString & sOutput
            End If
        Next

        Return (sReturnString)

    End Function
#End Region

#Region "CreatePropertyChanged"
    Private Function CreatePropertyChanged(ByVal pGeneration As GenerationObject, ByVal pDatabase As Database, ByVal pInputOnly As Boolean) As String

        '*********************************************************************
        '
        'Purpose:   This constructs the event handlers to check that the
        '           value entered is valid when a control losses focus.  It
        '           also creates an event handler that sets the information
        '           in a field set.
        '
        '*********************************************************************

        Dim oField As Field
        Dim sOutput As String = ""
        Dim sText As String = ""

        For Each oField In pGeneration.Fields
            ' Only fields whose IsInputOnly equals pInputOnly get handlers; binary arrays,
            ' identity columns and uniqueidentifier fields are always skipped, so the
            ' uniqueidentifier tests inside the combo branch are always true here.
            If pGeneration.IsBinaryArray(oField.Type) = False AndAlso oField.IsInputOnly = pInputOnly AndAlso oField.IsIdentity = False AndAlso oField.Type <> "uniqueidentifier" Then
                ' Combo boxes get a changed handler that reads the selected value through the
                ' linked key, typed or converted from Object. Every other control gets the
                ' Property Changed Event template, with its assignment built by
                ' CreatePropertyAssignment.
                If GetControlType(oField, pDatabase) = "System.Windows.Forms.ComboBox" Then
                    'Set the control value
                    If g_Settings.CodeGenerationOptions.UseTypes = True AndAlso oField.Type <> "uniqueidentifier" Then
                        sOutput = g_UserInterfaceTemplate.GetItem("Type Combobox Changed Property")
                    Else
                        sOutput = g_UserInterfaceTemplate.GetItem("Combobox Changed Property")
                    End If
                    sOutput = sOutput.Replace("@@CLASSNAME", pGeneration.GetContextName(ContextNameEnum.DataObjectName))
                    sOutput = sOutput.Replace("@@PROPERTYNAME", oField.Name)
                    If g_Settings.CodeGenerationOptions.UseTypes = True AndAlso oField.Type <> "uniqueidentifier" Then
                        sOutput = sOutput.Replace("@@DATATYPE", pDatabase.Types.FindType(oField.Name, oField.Table).Name())
                    Else
                        sOutput = sOutput.Replace("@@CONVERT", pGeneration.GetConverter(g_UserInterfaceTemplate.GetItem("ComboBoxSet"), "Object", oField.Type))
                    End If
                    sOutput = sOutput.Replace("@@CONTROLNAME", GetControlPrefix(oField, pDatabase) & oField.Name)
                    sOutput = sOutput.Replace("@@KEYNAME", pGeneration.FindKeyField(oField, pDatabase))
                Else
                    sOutput = g_UserInterfaceTemplate.GetItem("Property Changed Event")
                    sOutput = sOutput.Replace("@@CONTROLNAME", GetControlPrefix(oField, pDatabase) & oField.Name)
                    sOutput = sOutput.Replace("@@PROPERTYASSIGNMENT", CreatePropertyAssignment(pGeneration, oField, pDatabase))
                End If

                sOutput = sOutput.Replace("@@FIELDNAME", oField.Name)

                sText += sOutput
                ' GetHeader is run over the whole accumulated text after each handler is appended,
                ' so the @@FUNCTIONCOMMENT brought in by this handler is filled with this field's
                ' control name plus _Validating before the next handler adds another such tag.
                sText = pGeneration.GetHeader("FunctionHeader", "@@FUNCTIONCOMMENT", GetControlPrefix(oField, pDatabase) & oField.Name & "_Validating", sText, "This method gets the entered value from the control and validates that it is correct for the database.", 1, "")
            End If
        Next


        Return (sText)
    End Function
#End Region

#Region "Support Functions"

#Region "CreatePropertyAssignment"
    Private Function CreatePropertyAssignment(ByVal pGeneration As GenerationObject, ByVal pField As Field, ByVal pDatabase As Database) As String

        '*********************************************************************
        '
        'Purpose:   This function creates the text used to set the value of a 
        '           member of an instance of the objectfrom the text box field.
        '
        '*********************************************************************

        Dim sOutput As String = ""

        ' Builds one assignment of a control's value to a data object property. The object name
        ' comes from CreateObjectName and the value expression from CreateValueAssignment, so
        ' those naming and conversion rules stay in one place each.
        sOutput = g_UserInterfaceTemplate.GetItem("Object Data Assignment")
        sOutput = sOutput.Replace("@@DATAOBJECTNAME", CreateObjectName(pGeneration))
        sOutput = sOutput.Replace("@@DATAPROPERTYNAME", pField.Name())
        sOutput = sOutput.Replace("@@DATAVALUE", CreateValueAssignment(pGeneration, pField, pDatabase))

        Return sOutput

    End Function
#End Region

#Region "CreateValueAssignment"
    Private Function CreateValueAssignment(ByVal pGeneration As GenerationObject, ByVal pField As Field, ByVal pDatabase As Database) As String

        '*********************************************************************
        '
        'Purpose:   This function creates the value that is used to set the 
        '           value of the property.  
        '
        '*********************************************************************

        If g_Settings.CodeGenerationOptions.UseTypes = True And pField.Type <> "uniqueidentifier" Then
            ' Four cases decide the expression. Typed objects (any field but uniqueidentifier)
            ' wrap the control value in the type's constructor; value types convert with the
            ' ALWAYSCONVERT source; datetime and smalldatetime convert from String so the
            ' project's date format applies; all others convert from Object. The If uses And, so
            ' both of its conditions are evaluated.
            Return (CreateTypeObjectName(pGeneration, pField, pDatabase, GetControlPrefix(pField, pDatabase) & pField.Name))
        Else
            If pGeneration.IsValue(pField.Type) = True Then
                Return (pGeneration.GetConverter(CreateTypeObjectName(pGeneration, pField, pDatabase, GetControlPrefix(pField, pDatabase) & pField.Name), "ALWAYSCONVERT", pField.Type()))
            Else
                If pField.Type = "smalldatetime" OrElse pField.Type = "datetime" Then
                    'This take the string date format as defined in the project's settings and formats the string accordingly.
                    Return (pGeneration.GetConverter(CreateTypeObjectName(pGeneration, pField, pDatabase, GetControlPrefix(pField, pDatabase) & pField.Name), "String", pField.Type()))
                Else
                    Return (pGeneration.GetConverter(CreateTypeObjectName(pGeneration, pField, pDatabase, GetControlPrefix(pField, pDatabase) & pField.Name), "Object", pField.Type()))
                End If
            End If
        End If

    End Function
#End Region

#Region "CreateObjectName"
    ''' <summary>
    ''' Example: member prefix m_, object prefix o and data object name Customer give
    ''' m_oCustomerData. CreateBindDataFunction builds the same name inline for combo boxes, so the
    ''' two must change together.
    ''' </summary>
    Private Function CreateObjectName(ByVal pGeneration As GenerationObject) As String

        '*********************************************************************
        '
        'Purpose:   This function  returns the full name of the data object.
        '
        '*********************************************************************

        Return (g_Settings.CodeGenerationOptions.MemberVariablePrefix & g_Settings.CodeGenerationOptions.ObjectPrefix & pGeneration.GetContextName(ContextNameEnum.DataObjectName) & "Data")

    End Function
#End Region

#Region "CreateTypeObjectName"
    Private Function CreateTypeObjectName(ByVal pGeneration As GenerationObject, ByVal pField As Field, ByVal pDatabase As Database, ByVal pControlName As String) As String

        '*********************************************************************
        '
        'Purpose:   This function creates a typed object and assigns the 
        '           value held within the user interface control to it.
        '
        '*********************************************************************

        Dim oGeneration As New GenerationObject(g_Settings)
        Dim oTypeObject As TypeObject
        Dim sValue As String

        ' The control read depends on its type: .Checked for check boxes, the ComboBoxSet template
        ' filled with pControlName and the field's key for combo boxes, and .Text for everything
        ' else, date pickers included. Only the combo branch uses pControlName; the other two
        ' rebuild the name from prefix and field name.
        If GetControlType(pField, pDatabase) = "System.Windows.Forms.CheckBox" Then
            sValue = GetControlPrefix(pField, pDatabase) & pField.Name & ".Checked"
        ElseIf GetControlType(pField, pDatabase) = "System.Windows.Forms.ComboBox" Then
            'Set the control value
            sValue = g_UserInterfaceTemplate.GetItem("ComboBoxSet")
            sValue = sValue.Replace("@@CONTROLNAME", pControlName)
            sValue = sValue.Replace("@@KEYNAME", pGeneration.FindKeyField(pField, pDatabase))
        Else
            sValue = GetControlPrefix(pField, pDatabase) & pField.Name & ".Text"
        End If

        ' Example with typed objects: a field Name shown in txtName whose type class is NameType
        ' gives the NewKeyword language item, a space, then NameType(txtName.Text). Without typed
        ' objects, or for a uniqueidentifier field, the bare control expression is returned.
        If g_Settings.CodeGenerationOptions.UseTypes = True And pField.Type <> "uniqueidentifier" Then

            oTypeObject = pDatabase.Types.FindType(pField.Name, pField.Table)
            Return (oGeneration.GetLanguageItem("NewKeyword") & " " & oTypeObject.Name & "(" & sValue & ")")

        Else

            Return (sValue)

        End If

    End Function
#End Region

#Region "CreateAbout"
    Private Function CreateAbout(ByRef pServer As ServersDLL.DataLayer.Server) As String

        '*********************************************************************
        '
        'Purpose:   This method creates the about box form of the generated
        '           application.
        '
        '*********************************************************************

        Dim oGeneration As New GenerationObject(g_Settings)
        Dim sOutput As String

        ' Fills the about box class with the project name, its namespace (project name plus
        ' UserInterface), the logo's file name without its folder, and the transparency colour
        ' written as source by GetColour.
        sOutput = g_AboutTemplate.GetItem("Class")
        sOutput = sOutput.Replace("@@NAMESPACE", g_Settings.ProjectName & "UserInterface")
        sOutput = sOutput.Replace("@@IMAGEFILENAME", ProcessPath(g_Settings.InterfaceGenerationOptions.LogoFilename))
        sOutput = sOutput.Replace("@@TRANSPARENCYCOLOUR", GetColour(g_Settings.InterfaceGenerationOptions.LogoTransparencyColour))
        sOutput = sOutput.Replace("@@APPLICATIONNAME", g_Settings.ProjectName)

        ' When comment headers are turned off, each comment tag is removed together with its line
        ' break, so the generated class has no empty lines where the headers would be.
        If g_Settings.CodeGenerationOptions.UseCommentHeaders = True Then
            sOutput = oGeneration.GetHeader("FunctionHeader", "@@CONSTRUCTORCOMMENT", "About_Load", sOutput, "This method initialises the form.", 1, "")
            sOutput = oGeneration.GetHeader("FunctionHeader", "@@CLOSEBUTTONCOMMENT", g_Settings.InterfaceGenerationOptions.ButtonPrefix & "CloseButton_Click", sOutput, "This method closes the form.", 1, "")
        Else
            sOutput = sOutput.Replace("@@CONSTRUCTORCOMMENT" & vbCrLf, "")
            sOutput = sOutput.Replace("@@CLOSEBUTTONCOMMENT" & vbCrLf, "")
        End If

        Return (sOutput)

    End Function
#End Region

#Region "ProcessPath"
    Private Function ProcessPath(ByVal pFilename As String) As String

        Dim oFile As System.IO.FileInfo

        ' Nothing or a blank name gives an empty string. Otherwise only the file name is kept, so
        ' images\logo.bmp becomes logo.bmp.
        If pFilename Is Nothing = True Then
            Return ("")
        ElseIf pFilename.Trim = "" Then
            Return ("")
        End If

        oFile = New System.IO.FileInfo(pFilename)
        Return (oFile.Name)

    End Function
#End Region

#Region "GetColour"
    ''' <summary>
    ''' A named colour becomes "System.Drawing.Color.Name", for example
    ''' "System.Drawing.Color.White", and a system colour "System.Drawing.SystemColors.Name", for
    ''' example "System.Drawing.SystemColors.Window". Any other colour becomes FromArgb(a,r,g,b), for example
    ''' FromArgb(255,200,220,240).
    ''' </summary>
    Private Function GetColour(ByVal pColour As System.Drawing.Color) As String

        ' System colours are tested first because a system colour also reports IsNamedColor;
        ' testing named colours first would write the Color form for a system colour instead of
        ' the SystemColors form.
        If pColour.IsSystemColor = True Then
            Return ("System.Drawing.SystemColors." & pColour.Name)
        ElseIf pColour.IsNamedColor = True Then
            Return ("System.Drawing.Color." & pColour.Name)
        Else
            Return ("System.Drawing.Color" & _
                        ".FromArgb(" & _
                        pColour.A & "," & _
                        pColour.R & "," & _
                        pColour.G & "," & _
                        pColour.B & ")")
        End If

    End Function
#End Region

#Region "CreateUserInterface"
    Private Function CreateUserInterface(ByRef pDatabase As Database, ByVal pServer As ServersDLL.DataLayer.Server) As Boolean

        '*********************************************************************
        '
        'Purpose:   This function creates the data forms and view forms for 
        '           each selected table, view and stored function.
        '
        '*********************************************************************

        Dim bGenerated As Boolean
        Dim oStoredFunction As StoredFunction
        Dim oGeneration As New GenerationObject(g_Settings)

        bGenerated = False
        ' The supporting script is rebuilt for every database and overwrites the server's copy;
        ' the text does not depend on the database.
        pServer.SupportingScript = CreateSupportingScript()

        Dim oTable As Table
        Dim oView As View

        ' Tables, views and stored functions share one GenerationObject whose BaseObject is
        ' switched for each object. Every form helper reads fields, names and permissions from it,
        ' so BaseObject must be set before they run.
        For Each oTable In pDatabase.Tables
            oGeneration.BaseObject = oTable
            If oGeneration.SelectAllowed = True Then
                ' The UIObject instances must exist before CreateDataForm, because CreateControls
                ' writes a resx onto BaseObject.UserInterfaceObject while the form is built.
                ' CreateViewForm calls CreateControls again, so the Resx left on
                ' UserInterfaceObject is the one listing the locate form's input-only controls.
                oTable.UserInterfaceObject = New UIObject
                oTable.UserInterfaceObject.Script = CreateDataForm(oGeneration, pDatabase)
                oTable.FindUserInterfaceObject = New UIObject
                oTable.FindUserInterfaceObject.Script = CreateViewForm(oGeneration, pDatabase)
                oTable.FindUserInterfaceObject.Resx = CreateViewResx(oGeneration)
                bGenerated = True
            End If
            ' Progress advances for every object, selected or not, which is how
            ' CalculateObjectCount counted them.
            UpdateProgress()
        Next
        For Each oView In pDatabase.Views
            oGeneration.BaseObject = oView
            If oGeneration.SelectAllowed = True Then
                oView.UserInterfaceObject = New UIObject
                oView.UserInterfaceObject.Script = CreateDataForm(oGeneration, pDatabase)
                oView.FindUserInterfaceObject = New UIObject
                oView.FindUserInterfaceObject.Script = CreateViewForm(oGeneration, pDatabase)
                oView.FindUserInterfaceObject.Resx = CreateViewResx(oGeneration)
                bGenerated = True
            End If
            UpdateProgress()
        Next
        For Each oStoredFunction In pDatabase.StoredFunctions
            oGeneration.BaseObject = oStoredFunction
            If oGeneration.SelectAllowed = True Then
                oStoredFunction.UserInterfaceObject = New UIObject
                oStoredFunction.UserInterfaceObject.Script = CreateDataForm(oGeneration, pDatabase)
                oStoredFunction.FindUserInterfaceObject = New UIObject
                oStoredFunction.FindUserInterfaceObject.Script = CreateViewForm(oGeneration, pDatabase)
                oStoredFunction.FindUserInterfaceObject.Resx = CreateViewResx(oGeneration)
                bGenerated = True
            End If
            UpdateProgress()
        Next

        ' True when at least one table, view or stored function of this database allowed selection
        ' and received its forms.
        Return (bGenerated)

    End Function
#End Region

#Region "CreateDataForm"
    Private Function CreateDataForm(ByVal pGeneration As GenerationObject, ByVal pDatabase As Database) As String

        '*********************************************************************
        '
        'Purpose:   This function creates the data form used to view, add and
        '           update a single record.
        '
        '*********************************************************************

        Dim iTextWidth As Integer
        Dim iLabelWidth As Integer = 0
        Dim iTop As Integer
        Dim sSaveHandler As String
        Dim sOutput As String = ""

        ' The label column width is measured from every field's name, including fields whose
        ' controls do not appear on this form.
        iLabelWidth = CalculateLabelWidth(pGeneration.Fields)

        ' The class text is built by filling tags in a fixed order; several later steps rely on
        ' values produced by earlier ones, as noted below.
        sOutput = g_UserInterfaceTemplate.GetItem("Class")
        sOutput = sOutput.Replace("@@FORMNAME", pGeneration.GetContextName(ContextNameEnum.UserInterfaceName))
        sOutput = sOutput.Replace("@@MENUPREFIX", g_Settings.InterfaceGenerationOptions.MenuPrefix)
        sOutput = sOutput.Replace("@@STRINGPREFIX", g_Settings.CodeGenerationOptions.StringPrefix)
        ' ReplaceRegionTag is given each section's start and end tags and the region name
        ' configured in the settings.
        sOutput = pGeneration.ReplaceRegionTag(sOutput, "@@MEMBERVARIABLESTARTREGION", "@@MEMBERVARIABLEENDREGION", g_Settings.Regions.MemberVariableRegionName)
        sOutput = pGeneration.ReplaceRegionTag(sOutput, "@@PROPERTIESSTARTREGION", "@@PROPERTIESENDREGION", g_Settings.Regions.PropertiesRegionName)
        sOutput = pGeneration.ReplaceRegionTag(sOutput, "@@EVENTHANDLERSTARTREGION", "@@EVENTHANDLERENDREGION", g_Settings.Regions.EventHandlerRegionName)
        sOutput = pGeneration.ReplaceRegionTag(sOutput, "@@METHODSSTARTREGION", "@@METHODSENDREGION", g_Settings.Regions.MethodRegionName)
        sOutput = sOutput.Replace("@@NAMESPACE", g_Settings.ProjectName & "UserInterface")
        sOutput = sOutput.Replace("@@SAVEHANDLER", g_UserInterfaceTemplate.GetItem("SaveHandler"))

        ' Logo code goes in only when the logo file exists at generation time; otherwise each tag
        ' is removed with its line break. CalculateLogoSize makes the same file check, so the
        ' layout offset and the presence of logo code agree.
        If System.IO.File.Exists(g_Settings.InterfaceGenerationOptions.LogoFilename) = True Then
            sOutput = sOutput.Replace("@@IMAGECREATION", g_UserInterfaceTemplate.GetItem("CreateImage").Replace("@@IMAGEPREFIX", g_Settings.InterfaceGenerationOptions.ImagePrefix))
            sOutput = sOutput.Replace("@@IMAGEDECLERATION", g_UserInterfaceTemplate.GetItem("ImageDecleration").Replace("@@IMAGEPREFIX", g_Settings.InterfaceGenerationOptions.ImagePrefix))
            sOutput = sOutput.Replace("@@IMAGESETUP", CreateLogoSetup(g_UserInterfaceTemplate.GetItem("ImageSetup")))
            sOutput = sOutput.Replace("@@LOGOHANDLER", CreateLogoHandler(g_UserInterfaceTemplate.GetItem("ImageHandler")))
            sOutput = sOutput.Replace("@@ADDIMAGE", g_UserInterfaceTemplate.GetItem("AddImage").Replace("@@IMAGEPREFIX", g_Settings.InterfaceGenerationOptions.ImagePrefix))
        Else
            sOutput = sOutput.Replace("@@IMAGECREATION" & vbCrLf, "")
            sOutput = sOutput.Replace("@@IMAGEDECLERATION" & vbCrLf, "")
            sOutput = sOutput.Replace("@@IMAGESETUP" & vbCrLf, "")
            sOutput = sOutput.Replace("@@LOGOHANDLER" & vbCrLf, "")
            sOutput = sOutput.Replace("@@ADDIMAGE" & vbCrLf, "")
        End If

        ' Link buttons and related-table menus receive the text by reference and replace their own
        ' tags in it before the other tags are filled.
        CreateLinkButtons(sOutput, pGeneration, pDatabase)
        CreateRelatedMenus(sOutput, pGeneration, pDatabase)

        sOutput = sOutput.Replace("@@IMPORTS", CreateImports())
        sOutput = sOutput.Replace("@@DATAOBJECTNAME", pGeneration.GetContextName(ContextNameEnum.DataObjectName))
        ' The column count must equal the number of columns and cells created next; all of them
        ' skip binary arrays in the same way. The data form's row count is the constant 2, while
        ' CreateViewForm puts collection text in that place.
        sOutput = sOutput.Replace("@@COLUMNCOUNT", CStr(CountExcelColumns(pGeneration)))
        sOutput = sOutput.Replace("@@ROWCOUNT", CStr(2))
        sOutput = sOutput.Replace("@@CREATEEXCELCOLUMNS", CreateExcelColumns(pGeneration))
        sOutput = sOutput.Replace("@@EXCELCELLS", CreateExcelCells(pGeneration, g_UserInterfaceTemplate))
        sOutput = sOutput.Replace("@@CAPTIONS", CreateExcelCaptions(pGeneration, g_UserInterfaceTemplate))
        sOutput = sOutput.Replace("@@MEMBERVARIABLES", "")
        ' pInputOnly False selects the editable fields for this form. CreateControls also builds
        ' and stores a resx as a side effect.
        sOutput = sOutput.Replace("@@CONTROLS", CreateControls(pGeneration, False, pDatabase))
        sOutput = sOutput.Replace("@@CONTROLCREATION", CreateControlCreation(pGeneration.Fields, False, pDatabase, pGeneration))
        sOutput = sOutput.Replace("@@ADDCONTROLS", CreateControlAddition(pGeneration.Fields, False, pDatabase, pGeneration))
        ' CreateControlSetup fills iTextWidth and iTop by reference, so it must run before the
        ' form width, save button position and form height below use them.
        sOutput = sOutput.Replace("@@CONTROL_SETUP", CreateControlSetup(pGeneration, iLabelWidth, iTextWidth, iTop, pDatabase, False, m_iLogoSize))
        ' Example: no logo (m_iLogoSize 20), labels 100 wide and a widest control of 200 give a
        ' form width of 20 + 100 + 200 + 40 = 360 and a save button left of 20 + 100 + 200 - 55 =
        ' 265; with iTop at 140 the form height is 165.
        sOutput = sOutput.Replace("@@FORMWIDTH", CStr(m_iLogoSize + iLabelWidth + iTextWidth + 40))
        sOutput = sOutput.Replace("@@SAVETOP", CStr(iTop))
        sOutput = sOutput.Replace("@@SAVELEFT", CStr(m_iLogoSize + iLabelWidth + iTextWidth - 55))
        sOutput = sOutput.Replace("@@FORMHEIGHT", CStr(iTop + 25))
        sOutput = sOutput.Replace("@@FORMCODE", CreatePropertyChanged(pGeneration, pDatabase, False))
        sOutput = sOutput.Replace("@@CLASSNAME", pGeneration.GetContextName(ContextNameEnum.DataObjectName))
        sOutput = sOutput.Replace("@@UITITLE", pGeneration.GenerationName)
        sOutput = sOutput.Replace("@@FACIANAME", pGeneration.GetContextName(ContextNameEnum.FaciaObjectName))
        ' Insert and update methods collapse to empty text when not allowed, and the delete tag is
        ' always emptied on the data form.
        sOutput = sOutput.Replace("@@INSERTDATA", CreateAddFunction(pGeneration))
        sOutput = sOutput.Replace("@@UPDATEDATA", CreateSaveFunction(pGeneration))
        sOutput = sOutput.Replace("@@DELETEDATA", "")
        sOutput = sOutput.Replace("@@BINDDATAAREA", CreateBindDataFunction(pGeneration, pDatabase))
        sOutput = sOutput.Replace("@@CONNECTIONSTRING", g_UserInterfaceTemplate.GetItem("DatabaseConnectionString"))
        sOutput = sOutput.Replace("@@DATABASENAME", pDatabase.Name)
        sOutput = sOutput.Replace("@@SAVEVISIBLE", pGeneration.GetLanguageItem("True"))

        ' The save handler is assembled on its own. The mode selector appears when insert or
        ' update is allowed, and each mode branch appears only when its operation is allowed;
        ' branches that are left out take their line break with them.
        sSaveHandler = g_UserInterfaceTemplate.GetItem("SaveEventHandler")
        If pGeneration.UpdateAllowed = True OrElse pGeneration.InsertAllowed = True Then
            sSaveHandler = sSaveHandler.Replace("@@SAVESELECT", g_UserInterfaceTemplate.GetItem("SaveModeSelect"))
        Else
            sSaveHandler = sSaveHandler.Replace("@@SAVESELECT", "")
        End If
        If pGeneration.InsertAllowed = True Then
            sSaveHandler = sSaveHandler.Replace("@@SELECTINSERT", g_UserInterfaceTemplate.GetItem("SaveModeInsert"))
        Else
            sSaveHandler = sSaveHandler.Replace("@@SELECTINSERT" & vbCrLf, "")
        End If
        If pGeneration.UpdateAllowed = True Then
            sSaveHandler = sSaveHandler.Replace("@@SELECTUPDATE", g_UserInterfaceTemplate.GetItem("SaveModeUpdate"))
        Else
            sSaveHandler = sSaveHandler.Replace("@@SELECTUPDATE" & vbCrLf, "")
        End If
        sSaveHandler = pGeneration.GetHeader("FunctionHeader", "@@FUNCTIONCOMMENT", g_Settings.InterfaceGenerationOptions.ButtonPrefix & "Save_Click", sSaveHandler, "This method attempts to save the information entered in to the form via the form's facia object.", 1, "")
        ' The tag is matched with its trailing line break, so the finished handler replaces the
        ' whole tag line.
        sOutput = sOutput.Replace("@@SAVEEVENTHANDLER" & vbCrLf, sSaveHandler)

        ' Code that copies control values into the data object is only needed when the form can
        ' insert or update.
        If pGeneration.InsertAllowed = True OrElse pGeneration.UpdateAllowed = True Then
            sOutput = sOutput.Replace("@@SETUPDO", CreateSetupDOFunction(pGeneration, pDatabase))
        Else
            sOutput = sOutput.Replace("@@SETUPDO", "")
        End If

        ' These headers fill the comment tags of fixed methods in the class template; names tied
        ' to menus or buttons carry the configured menu or button prefix.
        sOutput = pGeneration.GetHeader("FunctionHeader", "@@SAVECOMMENT", "SaveMode", sOutput, "This property informs the data form on the save method to use if saving is allowed.", 1, "")
        sOutput = pGeneration.GetHeader("FunctionHeader", "@@WINDOWDATACOMMENT", "WindowData", sOutput, "This property sets or gets the data object that is currently in use by the data form.", 1, "")
        sOutput = pGeneration.GetHeader("FunctionHeader", "@@PAINTCOMMENT", pGeneration.GetContextName(ContextNameEnum.UserInterfaceName) & "_Paint", sOutput, "This method paints the form and contains code to paint the banner.", 1, "")
        sOutput = pGeneration.GetHeader("FunctionHeader", "@@LOADCOMMENT", pGeneration.GetContextName(ContextNameEnum.UserInterfaceName) & "_Load", sOutput, "This method initialises the form.", 1, "")
        sOutput = pGeneration.GetHeader("FunctionHeader", "@@EXPORTTOEXCELCOMMENT", g_Settings.InterfaceGenerationOptions.MenuPrefix & "ExportToExcel_Click", sOutput, "This method exports the information held within the form's data object as a Microsoft Excel XML file.", 1, "")
        sOutput = pGeneration.GetHeader("FunctionHeader", "@@EXPORTTOXMLCOMMENT", g_Settings.InterfaceGenerationOptions.MenuPrefix & "ExportToXML_Click", sOutput, "This method exports the information held within the form's data object as an XML file.", 1, "")
        sOutput = pGeneration.GetHeader("FunctionHeader", "@@GETEXCELCOLUMNCOMMENT", "GetExcelColumn", sOutput, "This method sets up the information to display within a Microsoft Excel cell.", 1, "")
        sOutput = pGeneration.GetHeader("FunctionHeader", "@@GETEXCELCOLUMNSCOMMENT", "GetExcelColumns", sOutput, "This method sets up the cells within a Microsoft Excel spreadsheet.", 1, "")
        sOutput = pGeneration.GetHeader("FunctionHeader", "@@GETEXCELROWSCOMMENT", "GetExcelRows", sOutput, "This method sets up the cells within a Microsoft Excel spreadsheet for the data items within the form's data object.", 1, "")
        sOutput = pGeneration.GetHeader("FunctionHeader", "@@EDITCUTCOMMENT", g_Settings.InterfaceGenerationOptions.MenuPrefix & "EditCut_Click", sOutput, "This method handles the cut event, copies the data from the child form and then closes the child form.", 1, "")
        sOutput = pGeneration.GetHeader("FunctionHeader", "@@EDITCOPYCOMMENT", g_Settings.InterfaceGenerationOptions.MenuPrefix & "EditCopy_Click", sOutput, "This method handles the copy event and copies the data from the child form.", 1, "")
        sOutput = pGeneration.GetHeader("FunctionHeader", "@@EDITPASTECOMMENT", g_Settings.InterfaceGenerationOptions.MenuPrefix & "EditPaste_Click", sOutput, "This method handles the paste event and places the data from the clipboard in to the child form.", 1, "")
        sOutput = pGeneration.GetHeader("FunctionHeader", "@@CLEARCONTROLSCOMMENT", "ClearControls", sOutput, "This method clears the controls.", 1, "")
        sOutput = pGeneration.GetHeader("FunctionHeader", "@@PASTEDATACOMMENT", "PasteData", sOutput, "This method handles the pasting of data into a child window.", 1, "")
        sOutput = pGeneration.GetHeader("FunctionHeader", "@@CUTDATACOMMENT", "CutData", sOutput, "This method handles the copying of data from a child window.", 1, "")
        sOutput = pGeneration.GetHeader("FunctionHeader", "@@GETCOPYXMLCOMMENT", "GetCopyXML", sOutput, "This method handles extraction of data from each child control on the child window.", 1, "")
        sOutput = pGeneration.GetHeader("FunctionHeader", "@@ISXMLVALIDFORCHILDCOMMENT", "IsXMLValidForChild", sOutput, "This method validates that the supplied XML can be used within the current child window.", 1, "")
        sOutput = pGeneration.GetHeader("FunctionHeader", "@@CHILDHASCONTROLCOMMENT", "ChildHasControl", sOutput, "This method validates that the child window has a control of the same name as the supplied.  This is used as part of the XML validation process.", 1, "")
        sOutput = pGeneration.GetHeader("FunctionHeader", "@@CLEARCHILDCOMMENT", "ClearChild", sOutput, "This method clears the current child window.", 1, "")

        ' @@COMBOCODE becomes the SetComboValue method when any field is a key; otherwise the tag
        ' and its line break are removed.
        sOutput = CreateComboSetValueFunction(pGeneration, sOutput, g_UserInterfaceTemplate)

        Return (sOutput)

    End Function
#End Region

#Region "CreateExcelColumns"
    Private Function CreateExcelColumns(ByVal pGeneration As GenerationObject) As String

        '*********************************************************************
        '
        'Purpose:   This function creates a Microsoft Excel column for each 
        '           field that can be exported.
        '
        '*********************************************************************

        Dim oField As Field
        Dim sColumn As String
        Dim sOutput As New StringBuilder

        sColumn = g_UserInterfaceTemplate.GetItem("Create Excel Column")

        ' One identical column fragment is added per exported field; the fragment has no
        ' field-specific tags. Binary arrays are skipped exactly as in CountExcelColumns,
        ' CreateExcelCaptions and CreateExcelCells, so the column count and the generated columns,
        ' captions and cells stay in step.
        For Each oField In pGeneration.Fields
            If pGeneration.IsBinaryArray(oField.Type) = False Then
                sOutput.Append(sColumn)
            End If
        Next

        Return (sOutput.ToString)

    End Function
#End Region

#Region "CreateExcelCaptions"
    Private Function CreateExcelCaptions(ByVal pGeneration As GenerationObject, ByVal pTemplate As Template) As String

        '*********************************************************************
        '
        'Purpose:   This function creates the Microsoft Excel column captions.
        '
        '*********************************************************************

        Dim oField As Field
        Dim sCaption As String
        Dim sOutput As New StringBuilder

        sCaption = pTemplate.GetItem("Declare Excel Captions")

        ' Replace runs over the whole builder after each append; it only changes the new caption
        ' because every earlier caption already had @@FIELDNAME filled.
        For Each oField In pGeneration.Fields
            If pGeneration.IsBinaryArray(oField.Type) = False Then
                sOutput.Append(sCaption)
                sOutput.Replace("@@FIELDNAME", oField.Name)
            End If
        Next

        Return (sOutput.ToString)

    End Function
#End Region

#Region "CreateExcelCells"
    Private Function CreateExcelCells(ByVal pGeneration As GenerationObject, ByVal pTemplate As Template) As String

        '*********************************************************************
        '
        'Purpose:   This function creates the Microsoft Excel cells for the 
        '           data object's properties.
        '
        '*********************************************************************

        Dim oField As Field
        Dim sCell As String
        Dim sOutput As New StringBuilder

        sCell = pTemplate.GetItem("Declare Excel Cells")

        For Each oField In pGeneration.Fields
            If pGeneration.IsBinaryArray(oField.Type) = False Then
                sOutput.Append(sCell)
                ' Value types are written as Number cells and all other types as String cells,
                ' each reading the data object property named after the field.
                If pGeneration.IsValue(oField.Type) = True Then
                    sOutput.Replace("@@CELLDATATYPE", "Number")
                Else
                    sOutput.Replace("@@CELLDATATYPE", "String")
                End If
                sOutput.Replace("@@CLASSNAME", pGeneration.GetContextName(ContextNameEnum.DataObjectName))
                sOutput.Replace("@@PROPERTYNAME", oField.Name)
            End If
        Next

        Return (sOutput.ToString)

    End Function
#End Region

#Region "CountExcelColumns"
    Private Function CountExcelColumns(ByVal pGeneration As GenerationObject) As Integer

        '*********************************************************************
        '
        'Purpose:   This function counts the fields that can be exported.
        '
        '*********************************************************************

        Dim iCount As Integer = 0
        Dim oField As Field

        ' The result is written to @@COLUMNCOUNT on both the data form and the locate form.
        For Each oField In pGeneration.Fields
            If pGeneration.IsBinaryArray(oField.Type) = False Then
                iCount += 1
            End If
        Next

        Return (iCount)

    End Function
#End Region

#Region "CreateViewResx"
    Private Function CreateViewResx(ByVal pGeneration As GenerationObject) As String

        '*********************************************************************
        '
        'Purpose:   This function creates the resource file for a view form.
        '
        '*********************************************************************

        Dim sOutput As String
        Dim sControls As New StringBuilder

        sOutput = g_ResxTemplate.GetItem("Main", "XML")
        Dim sObject As String = g_ResxTemplate.GetItem("Object", "XML")

        ' The locate form's resx lists a fixed set of controls: the logo image, the Refresh,
        ' AddNew, Update and View buttons, and the grid named after the object. Each Append is
        ' followed by a Replace over the whole builder, which only finds the newly added @@CONTROL
        ' because earlier entries are already filled.
        sControls.Append(sObject)
        sControls.Replace("@@CONTROL", g_Settings.InterfaceGenerationOptions.ImagePrefix & "Logo")
        sControls.Append(sObject)
        sControls.Replace("@@CONTROL", g_Settings.InterfaceGenerationOptions.ButtonPrefix & "Refresh")
        sControls.Append(sObject)
        sControls.Replace("@@CONTROL", g_Settings.InterfaceGenerationOptions.ButtonPrefix & "AddNew")
        sControls.Append(sObject)
        sControls.Replace("@@CONTROL", g_Settings.InterfaceGenerationOptions.ButtonPrefix & "Update")
        sControls.Append(sObject)
        sControls.Replace("@@CONTROL", g_Settings.InterfaceGenerationOptions.ButtonPrefix & "View")
        sControls.Append(sObject)
        sControls.Replace("@@CONTROL", g_Settings.InterfaceGenerationOptions.GridPrefix & pGeneration.GenerationName)

        sOutput = sOutput.Replace("@@CONTROLS", sControls.ToString)

        Return (sOutput)

    End Function
#End Region

#Region "CreateExportToXML"
    Private Function CreateExportToXML(ByVal pGeneration As GenerationObject) As String

        '*********************************************************************
        '
        'Purpose:   This function creates the export to XML code.
        '
        '*********************************************************************

        Dim sOutput As New StringBuilder

        ' The template item is looked up under the name @@EXPORTTOXML, then the menu prefix and
        ' class name are filled.
        sOutput.Append(g_UserInterfaceTemplate.GetItem("@@EXPORTTOXML"))
        sOutput.Replace("@@MENUPREFIX", g_Settings.InterfaceGenerationOptions.MenuPrefix)
        sOutput.Replace("@@CLASSNAME", pGeneration.GetContextName(ContextNameEnum.DataObjectName))

        Return (sOutput.ToString)

    End Function
#End Region

#Region "CreateViewForm"
    Private Function CreateViewForm(ByVal pGeneration As GenerationObject, ByRef pDatabase As Database) As String

        '*********************************************************************
        '
        'Purpose:   This function creates the view form that lists and filters
        '           the records of an object.
        '
        '*********************************************************************

        Dim iTextWidth, iTop As Integer
        Dim iLabelWidth As Integer
        Dim sCollection As String
        Dim sOutput As New StringBuilder

        ' Label width is measured over all fields, as on the data form, so both forms of an object
        ' get the same label column.
        iLabelWidth = CalculateLabelWidth(pGeneration.Fields)

        sOutput.Append(g_ViewFormTemplate.GetItem("Class"))
        sOutput = New StringBuilder(pGeneration.ReplaceRegionTag(sOutput.ToString, "@@MEMBERVARIABLESTARTREGION", "@@MEMBERVARIABLEENDREGION", g_Settings.Regions.MemberVariableRegionName))
        sOutput = New StringBuilder(pGeneration.ReplaceRegionTag(sOutput.ToString, "@@MEMBERVARIABLESTARTREGION", "@@MEMBERVARIABLEENDREGION", g_Settings.Regions.MemberVariableRegionName))
        sOutput = New StringBuilder(pGeneration.ReplaceRegionTag(sOutput.ToString, "@@PRIVATEMEMBERSSTARTREGION", "@@PRIVATEMEMBERSENDREGION", g_Settings.Regions.MethodRegionName))
        sOutput = New StringBuilder(pGeneration.ReplaceRegionTag(sOutput.ToString, "@@EVENTHANDLERSTARTREGION", "@@EVENTHANDLERENDREGION", g_Settings.Regions.EventHandlerRegionName))
        sOutput = New StringBuilder(pGeneration.ReplaceRegionTag(sOutput.ToString, "@@PROPERTIESSTARTREGION", "@@PROPERTIESENDREGION", g_Settings.Regions.PropertiesRegionName))

        ' The remove event hook goes in only when delete is allowed; otherwise the tag and its
        ' line break are removed.
        If pGeneration.DeleteAllowed = True Then
            sOutput.Replace("@@REMOVEEVENT", g_ViewFormTemplate.GetItem("Remove Event Hook"))
        Else
            sOutput.Replace("@@REMOVEEVENT" & vbCrLf, "")
        End If

        sOutput.Replace("@@NAMESPACE", g_Settings.ProjectName & "UserInterface")
        sOutput.Replace("@@TABLENAME", pGeneration.GenerationName)

        ' Without a logo file the left border falls back to 10 and the image tags are removed;
        ' @@ADDIMAGE is removed without its line break, unlike the others.
        If System.IO.File.Exists(g_Settings.InterfaceGenerationOptions.LogoFilename) = True Then
            sOutput.Replace("@@IMAGEDECLARATION", g_ViewFormTemplate.GetItem("ImageDecleration").Replace("@@IMAGEPREFIX", g_Settings.InterfaceGenerationOptions.ImagePrefix))
            sOutput.Replace("@@IMAGESETUP", CreateLogoSetup(g_ViewFormTemplate.GetItem("ImageSetup")))
            sOutput.Replace("@@LOGOHANDLER", CreateLogoHandler(g_ViewFormTemplate.GetItem("ImageHandler")))
            sOutput.Replace("@@ADDIMAGE", g_ViewFormTemplate.GetItem("AddImage").Replace("@@IMAGEPREFIX", g_Settings.InterfaceGenerationOptions.ImagePrefix))
            sOutput.Replace("@@IMAGECREATION", g_ViewFormTemplate.GetItem("CreateImage").Replace("@@IMAGEPREFIX", g_Settings.InterfaceGenerationOptions.ImagePrefix))
            sOutput.Replace("@@IMAGEPREFIX", g_Settings.InterfaceGenerationOptions.ImagePrefix)
            sOutput.Replace("@@LEFTBORDER", g_ViewFormTemplate.GetItem("Left Border"))
        Else
            sOutput.Replace("@@IMAGEDECLARATION" & vbCrLf, "")
            sOutput.Replace("@@IMAGESETUP" & vbCrLf, "")
            sOutput.Replace("@@LOGOHANDLER" & vbCrLf, "")
            sOutput.Replace("@@ADDIMAGE", "")
            sOutput.Replace("@@LEFTBORDER", "10")
            sOutput.Replace("@@IMAGECREATION" & vbCrLf, "")
        End If

        ' A pure black setting (R, G and B all 0; alpha is not checked) is taken as unset and
        ' replaced with white for alternating grid rows. A caption colour left black is likewise
        ' replaced with blue below.
        If g_Settings.InterfaceGenerationOptions.AlternatingGridItemColour.R = 0 AndAlso g_Settings.InterfaceGenerationOptions.AlternatingGridItemColour.G = 0 AndAlso g_Settings.InterfaceGenerationOptions.AlternatingGridItemColour.B = 0 Then
            sOutput.Replace("@@ALTERNATINGBACKCOLOUR", GetColour(System.Drawing.Color.White))
        Else
            sOutput.Replace("@@ALTERNATINGBACKCOLOUR", GetColour(g_Settings.InterfaceGenerationOptions.AlternatingGridItemColour))
        End If

        If pGeneration.DeleteAllowed = True Then
            sOutput.Replace("@@DELETEBUTTONSTRING", g_ViewFormTemplate.GetItem("DeleteButtonString"))
        Else
            sOutput.Replace("@@DELETEBUTTONSTRING", "")
        End If

        If g_Settings.InterfaceGenerationOptions.GridCaptionColour.R = 0 AndAlso g_Settings.InterfaceGenerationOptions.GridCaptionColour.G = 0 AndAlso g_Settings.InterfaceGenerationOptions.GridCaptionColour.B = 0 Then
            sOutput.Replace("@@CAPTIONBACKCOLOUR", GetColour(System.Drawing.Color.Blue))
        Else
            sOutput.Replace("@@CAPTIONBACKCOLOUR", GetColour(g_Settings.InterfaceGenerationOptions.GridCaptionColour))
        End If

        sOutput.Replace("@@CONNECTIONSTRING", g_ViewFormTemplate.GetItem("DatabaseConnectionString"))
        sOutput.Replace("@@IMPORTS", CreateImports())
        sOutput.Replace("@@FACIANAME", pGeneration.GetContextName(ContextNameEnum.FaciaObjectName))
        sOutput.Replace("@@FORMNAME", g_Settings.InterfaceGenerationOptions.FormPrefix & "Locate" & pGeneration.GenerationName)
        sOutput.Replace("@@FORMTITLE", "Locate " & pGeneration.GenerationName)
        sOutput.Replace("@@DATAGRIDNAME", pGeneration.GenerationName)
        sOutput.Replace("@@COLLECTIONNAME", pGeneration.GenerationName)
        sOutput.Replace("@@CHILDFORMNAME", pGeneration.GetContextName(ContextNameEnum.UserInterfaceName))
        sOutput.Replace("@@DATASETNAME", pGeneration.GenerationName & "Data")
        sOutput.Replace("@@DATAOBJECTNAME", pGeneration.GetContextName(ContextNameEnum.DataObjectName))
        ' Each permission flag is turned into its text, True or False, and passed through
        ' GetLanguageItem, so the generated form states whether add, delete and update are
        ' enabled.
        sOutput.Replace("@@ADDNEWENABLED", pGeneration.GetLanguageItem(pGeneration.InsertAllowed.ToString))
        sOutput.Replace("@@DELETEENABLED", pGeneration.GetLanguageItem(pGeneration.DeleteAllowed.ToString))
        sOutput.Replace("@@UPDATEENABLED", pGeneration.GetLanguageItem(pGeneration.UpdateAllowed.ToString))
        sOutput.Replace("@@UPDATEALLOWED", pGeneration.GetLanguageItem(CStr(pGeneration.UpdateAllowed)).ToString)
        sOutput.Replace("@@DELETEALLOWED", pGeneration.GetLanguageItem(pGeneration.DeleteAllowed.ToString))
        ' These builders run with pInputOnly True, so only input-only fields become controls on
        ' the locate form. This CreateControls call also overwrites the Resx on
        ' UserInterfaceObject.
        sOutput.Replace("@@CONTROLS", CreateControls(pGeneration, True, pDatabase))
        sOutput.Replace("@@CONTROLCREATION", CreateControlCreation(pGeneration.Fields, True, pDatabase, pGeneration))
        sOutput.Replace("@@ADDCONTROLS", CreateControlAddition(pGeneration.Fields, True, pDatabase, pGeneration))
        ' CreateControlSetup fills iTextWidth and iTop by reference; iTop then places the grid and
        ' buttons. Example: iTop at 90 gives a grid top of 90, buttons at 90 + 269 = 359 and a
        ' form height of 90 + 297 = 387.
        sOutput.Replace("@@CONTROL_SETUP", CreateControlSetup(pGeneration, iLabelWidth, iTextWidth, iTop, pDatabase, True, m_iLogoSize))
        sOutput.Replace("@@EVENTCONTROLS", CreateControlHandlers(pGeneration, pDatabase))
        sOutput.Replace("@@DATAGRIDTOP", CStr(iTop))
        sOutput.Replace("@@FORMHEIGHT", CStr(iTop + 297))
        sOutput.Replace("@@BUTTONTOP", CStr(iTop + 269))
        sOutput.Replace("@@FILTERCRITERIA", CreateFilterCriteria(pGeneration, pDatabase))
        sOutput.Replace("@@DATABASENAME", pDatabase.Name)

        ' GetHeader works on strings, so the builder is turned into text and rebuilt after each
        ' header is filled.
        sOutput = New StringBuilder(pGeneration.GetHeader("FunctionHeader", "@@FORMLOADCOMMENT", "Locate" & pGeneration.GenerationName & "_Load", sOutput.ToString, "This method initialises the form.", 1, ""))
        sOutput = New StringBuilder(pGeneration.GetHeader("FunctionHeader", "@@VIEWBUTTONCOMMENT", g_Settings.InterfaceGenerationOptions.ButtonPrefix & "ViewButton_Click", sOutput.ToString, "This method creates a data object, opens the relevant data form and sets it's data source.", 1, ""))
        sOutput = New StringBuilder(pGeneration.GetHeader("FunctionHeader", "@@ADDNEWBUTTONCOMMENT", g_Settings.InterfaceGenerationOptions.ButtonPrefix & "AddNewButton_Click", sOutput.ToString, "This method opens the relevant data form with the save mode set to new.", 1, ""))
        sOutput = New StringBuilder(pGeneration.GetHeader("FunctionHeader", "@@UPDATEBUTTONCOMMENT", g_Settings.InterfaceGenerationOptions.ButtonPrefix & "UpdateButton_Click", sOutput.ToString, "This method creates a data object, opens the relevant data form and sets it's data source.  The data form's save mode is set to update.", 1, ""))
        sOutput = New StringBuilder(pGeneration.GetHeader("FunctionHeader", "@@REFRESHBUTTONCOMMENT", g_Settings.InterfaceGenerationOptions.ButtonPrefix & "RefreshButton_Click", sOutput.ToString, "This method refreshes the data within this form.", 1, ""))
        sOutput = New StringBuilder(pGeneration.GetHeader("FunctionHeader", "@@PAINTCOMMENT", "Locate" & pGeneration.GenerationName & "_Paint", sOutput.ToString, "This method paints the form and contains the code to paint the banner.", 1, ""))
        sOutput = New StringBuilder(pGeneration.GetHeader("FunctionHeader", "@@VIEWGRIDSELECTIONCOMMENT", "ViewGridSelection", sOutput.ToString, "This method creates a data object, opens the relevant data form and sets it's data source.", 1, ""))
        sOutput = New StringBuilder(pGeneration.GetHeader("FunctionHeader", "@@BINDDATACOMMENT", "BindData", sOutput.ToString, "This method binds the data to the grid.", 1, ""))
        sOutput = New StringBuilder(pGeneration.GetHeader("FunctionHeader", "@@REMOVEBUTTONCOMMENT", g_Settings.InterfaceGenerationOptions.ButtonPrefix & "RemoveButton_Click", sOutput.ToString, "This method deletes a record via the facia object and then calls the form's refresh method", 1, ""))
        sOutput = New StringBuilder(pGeneration.GetHeader("FunctionHeader", "@@EXPORTTOEXCELCOMMENT", g_Settings.InterfaceGenerationOptions.MenuPrefix & "ExportToExcel_Click", sOutput.ToString, "This method exports the information held within the form's data object as a Microsoft Excel XML file.", 1, ""))
        sOutput = New StringBuilder(pGeneration.GetHeader("FunctionHeader", "@@EXPORTTOXMLCOMMENT", g_Settings.InterfaceGenerationOptions.MenuPrefix & "ExportToXML_Click", sOutput.ToString, "This method exports the information held within the form's data object as an XML file.", 1, ""))
        sOutput = New StringBuilder(pGeneration.GetHeader("FunctionHeader", "@@GETEXCELCOLUMNCOMMENT", "GetExcelColumn", sOutput.ToString, "This method sets up the information to display within a Microsoft Excel cell.", 1, ""))
        sOutput = New StringBuilder(pGeneration.GetHeader("FunctionHeader", "@@GETEXCELCOLUMNSCOMMENT", "GetExcelColumns", sOutput.ToString, "This method sets up the cells within a Microsoft Excel spreadsheet.", 1, ""))
        sOutput = New StringBuilder(pGeneration.GetHeader("FunctionHeader", "@@GETEXCELROWSCOMMENT", "GetExcelRows", sOutput.ToString, "This method sets up the cells within a Microsoft Excel spreadsheet for the data items within the form's data object.", 1, ""))
        sOutput = New StringBuilder(pGeneration.GetHeader("FunctionHeader", "@@CLEARFILTERCOMMENT", g_Settings.InterfaceGenerationOptions.MenuPrefix & "ClearFilter_Click()", sOutput.ToString, "This method clears the filter criteria", 1, ""))

        ' The facia collection snippet has its own @@COLLECTIONNAME filled first, because it is
        ' inserted into @@ROWCOUNT after the collection-name pass over the form has already run.
        sCollection = g_ViewFormTemplate.GetItem("Facia Collection")
        sCollection = sCollection.Replace("@@COLLECTIONNAME", pGeneration.GetContextName(ContextNameEnum.FaciaCollectionName))

        sOutput.Replace("@@COLLECTIONNAME", pGeneration.GetContextName(ContextNameEnum.FaciaCollectionName))
        sOutput.Replace("@@CLASSNAME", pGeneration.GetContextName(ContextNameEnum.DataObjectName))
        sOutput.Replace("@@COLUMNCOUNT", CStr(CountExcelColumns(pGeneration)))
        sOutput.Replace("@@CAPTIONS", CreateExcelCaptions(pGeneration, g_ViewFormTemplate))
        sOutput.Replace("@@ROWCOUNT", sCollection)
        sOutput.Replace("@@CREATEEXCELCOLUMNS", CreateExcelColumns(pGeneration))
        sOutput.Replace("@@EXCELCELLS", CreateExcelCells(pGeneration, g_ViewFormTemplate))

        Return (sOutput.ToString)

    End Function
#End Region

#Region "CreateRelatedMenus"
    Private Sub CreateRelatedMenus(ByRef pOutput As String, ByVal pGeneration As GenerationObject, ByVal pDatabase As Database)

        '*********************************************************************
        '
        'Purpose:   This method creates the menu items that show the tables 
        '           related to the current table.
        '
        '*********************************************************************

        Dim iIndex As Integer
        Dim oRelatedField As Field
        Dim oTable As Table
        Dim oField As Field
        Dim sMenuCreation, sMenuDecleration, sMenuHandlers, sMenuRange As StringBuilder
        Dim sMe As String
        Dim sMenuSetup As StringBuilder
        Dim sAddMenuRange As String
        Dim sOutput As New StringBuilder(pOutput)

        sMenuDecleration = New StringBuilder
        sMenuCreation = New StringBuilder
        sMenuSetup = New StringBuilder
        sMenuRange = New StringBuilder
        sMenuHandlers = New StringBuilder
        iIndex = 0
        sMe = pGeneration.GetLanguageItem("Me")

        ' Related-table menus are generated only for tables; for views and stored functions every
        ' menu tag is removed together with its line break.
        If pGeneration.BaseObjectType = "Table" Then
            ' For each primary key field, each field returned by RelatedFields gets a menu
            ' declaration, a creation line, a setup line with a running index, an entry in the
            ' menu range and a click handler. The handler's description says it shows the related
            ' table's view window filtered by that related field.
            For Each oField In pGeneration.Fields
                If oField.IsPrimaryKey = True Then
                    For Each oRelatedField In pGeneration.RelatedFields(oField, pDatabase)
                        oTable = pDatabase.Tables.FindByName(oRelatedField.Table)
                        sMenuDecleration.Append(g_UserInterfaceTemplate.GetItem("MenuDecleration"))
                        sMenuDecleration.Replace("@@TABLENAME", oTable.GenerateName)
                        sMenuCreation.Append(g_UserInterfaceTemplate.GetItem("MenuCreation"))
                        sMenuCreation.Replace("@@TABLENAME", oTable.GenerateName)
                        sMenuSetup.Append(g_UserInterfaceTemplate.GetItem("MenuSetup"))
                        sMenuSetup.Replace("@@TABLENAME", oTable.GenerateName)
                        sMenuSetup.Replace("@@INDEX", CStr(iIndex))
                        sMenuRange.Append(sMe & "." & g_Settings.InterfaceGenerationOptions.MenuPrefix & "ShowRelated" & oTable.GenerateName & ", ")
                        sMenuHandlers.Append(g_UserInterfaceTemplate.GetItem("ShowRelatedTable"))
                        sMenuHandlers.Replace("@@TABLENAME", oTable.GenerateName)
                        sMenuHandlers.Replace("@@FORMNAME", oTable.GenerateName)
                        sMenuHandlers.Replace("@@TABLENAME", oTable.GenerateName)
                        ' With typed objects (and a related field other than uniqueidentifier) the
                        ' field-set code uses the related field's type class; otherwise it uses
                        ' the VB type of this table's key field.
                        If g_Settings.CodeGenerationOptions.UseTypes = True AndAlso oRelatedField.Type <> "uniqueidentifier" Then
                            sMenuHandlers.Replace("@@FIELDSET", g_UserInterfaceTemplate.GetItem("TypeFieldSet"))
                            sMenuHandlers.Replace("@@TYPE", pDatabase.Types.FindType(oRelatedField.Name, oRelatedField.Table).Name)
                        Else
                            sMenuHandlers.Replace("@@FIELDSET", g_UserInterfaceTemplate.GetItem("FieldSet"))
                            sMenuHandlers.Replace("@@TYPE", pGeneration.GetVBType(oField.Type))
                        End If
                        sMenuHandlers.Replace("@@FIELD", oRelatedField.Name)
                        sMenuHandlers.Replace("@@CONTROL", GetControlPrefix(oField, pDatabase) & oField.Name)
                        sMenuHandlers.Replace("@@VALUE", GetControlAccessor(oField, pDatabase))
                        sMenuHandlers.Replace("@@NULLVALUE", GetNullValue(oField, pDatabase))
                        ' The handler builder is rebuilt through GetHeader after each related
                        ' field, filling the newly appended @@SHOWRELATEDTABLECOMMENT before the
                        ' next handler brings in another.
                        sMenuHandlers = New StringBuilder(pGeneration.GetHeader("FunctionHeader", "@@SHOWRELATEDTABLECOMMENT", g_Settings.InterfaceGenerationOptions.MenuPrefix & "ShowRelated" & oTable.GenerateName & "_Click()", sMenuHandlers.ToString, "This method shows the " & oTable.GenerateName & " view window filtered by the current " & oRelatedField.Name, 1, ""))
                        iIndex += 1
                    Next
                End If
            Next

            ' Each range entry is the Me language item, a dot, the menu name and a trailing comma
            ' and space, so the last two characters are cut before the list goes into the
            ' AddMenuRange template. With no related fields, sAddMenuRange stays Nothing and
            ' @@ADDMENURANGE is simply removed.
            If sMenuRange.ToString.EndsWith(", ") = True Then
                sMenuRange.Remove(sMenuRange.Length - 2, 2)
                sAddMenuRange = g_UserInterfaceTemplate.GetItem("AddMenuRange")
                sAddMenuRange = sAddMenuRange.Replace("@@RELATEDMENUS", sMenuRange.ToString)
            End If

            sOutput.Replace("@@MENUDECLERATION", sMenuDecleration.ToString)
            sOutput.Replace("@@MENUCREATION", sMenuCreation.ToString)
            sOutput.Replace("@@MENUSETUP", sMenuSetup.ToString)
            sOutput.Replace("@@MENUHANDLERS", sMenuHandlers.ToString)
            sOutput.Replace("@@ADDMENURANGE", sAddMenuRange)
            sOutput.Replace("@@FINDVIEWFORM", g_UserInterfaceTemplate.GetItem("FindViewForm"))
        Else
            sOutput.Replace("@@MENUDECLERATION" & vbCrLf, "")
            sOutput.Replace("@@MENUCREATION" & vbCrLf, "")
            sOutput.Replace("@@MENUSETUP" & vbCrLf, "")
            sOutput.Replace("@@MENUHANDLERS" & vbCrLf, "")
            sOutput.Replace("@@ADDMENURANGE" & vbCrLf, "")
            sOutput.Replace("@@FINDVIEWFORM" & vbCrLf, "")
        End If

        ' The result is written back through the ByRef parameter, and the FindViewForm header is
        ' applied whether or not menus were generated.
        pOutput = sOutput.ToString
        pOutput = pGeneration.GetHeader("FunctionHeader", "@@FINDVIEWFORMCOMMENT", "FindViewForm()", pOutput, "This method finds an open window of the specified name", 1, "")

    End Sub
#End Region

#Region "GetNullValue"
    Private Function GetNullValue(ByVal pField As Field, ByVal pDatabase As Database) As String

        '*********************************************************************
        '
        'Purpose:   This function returns the empty value for the control.
        '
        '*********************************************************************

        Select Case GetControlType(pField, pDatabase)

            ' Text boxes and any other unmatched control give a two-quote string, which is an
            ' empty string literal in the generated code. Date pickers wrap the field's
            ' DefaultNullValue in Convert.ToDateTime, and check boxes give False.
            Case "System.Windows.TextBox"

                Return ("""""")

            Case "System.Windows.Forms.DateTimePicker"

                Return ("Convert.ToDateTime(" & pField.DefaultNullValue & ")")

            Case "System.Windows.Forms.CheckBox"

                Return ("False")

            Case Else

                Return ("""""")

        End Select

    End Function
#End Region

#Region "CreateLinkButtons"
    Private Sub CreateLinkButtons(ByRef pOutput As String, ByVal pGeneration As GenerationObject, ByVal pDatabase As Database)

        '*********************************************************************
        '
        'Purpose:   This method creates the buttons that open the add window
        '           of a linked table.
        '
        '*********************************************************************

        Dim oField As Field
        Dim oTable As Table
        Dim sCreation As StringBuilder
        Dim sDecleration As New StringBuilder
        sCreation = New StringBuilder
        Dim sCode, sAdd As StringBuilder
        sAdd = New StringBuilder
        sCode = New StringBuilder
        Dim sOutput As New StringBuilder(pOutput)

        ' Only tables with a foreign key get link buttons. Each key field adds a declaration, a
        ' creation line, an add-to-form line and a click handler that opens the linked table's
        ' form, named its GenerateName plus Ui. The buttons' positions come from
        ' CreateControlSetup through CreateLinkButtonSetup.
        If pGeneration.BaseObjectType = "Table" AndAlso pGeneration.TableHasFK() = True Then
            For Each oField In pGeneration.Fields
                If oField.IsKey = True Then
                    sDecleration.Append(g_UserInterfaceTemplate.GetItem("LinkButtonDecleration"))
                    sDecleration.Replace("@@FIELD", oField.Name)
                    sCreation.Append(g_UserInterfaceTemplate.GetItem("LinkButtonCreation"))
                    sCreation.Replace("@@FIELD", oField.Name)
                    sAdd.Append(g_UserInterfaceTemplate.GetItem("LinkButtonAdd"))
                    sAdd.Replace("@@FIELD", oField.Name)
                    sCode.Append(g_UserInterfaceTemplate.GetItem("LinkButtonCode"))
                    sCode.Replace("@@FIELD", oField.Name)
                    ' The linked table is looked up by the name FindLinkedTable returns with False
                    ' as its third argument, while the combo binding code in
                    ' CreateBindDataFunction passes True.
                    oTable = pDatabase.Tables.FindByName(pGeneration.FindLinkedTable(oField, pDatabase, False))
                    sCode.Replace("@@FORMNAME", oTable.GenerateName & "Ui")
                    sCode.Replace("@@TABLENAME", oTable.GenerateName)
                    sCode.Replace("@@FACIANAME", pGeneration.GetContextName(ContextNameEnum.FaciaObjectName))
                    sCode.Replace("@@DATABASENAME", pDatabase.Name)
                    sCode.Replace("@@DISPLAYMEMBER", pGeneration.FindDisplayField(pDatabase, oTable.Name))
                    sCode.Replace("@@CONVERT", pGeneration.GetVBType(oField.Type))
                    ' The handler builder is rebuilt after each key field so that field's
                    ' @@LINKBUTTONCOMMENT is filled before the next handler is appended.
                    sCode = New StringBuilder(pGeneration.GetHeader("FunctionHeader", "@@LINKBUTTONCOMMENT", g_Settings.InterfaceGenerationOptions.ButtonPrefix & "New" & oField.Name & "_Click()", sCode.ToString, "This method shows the " & oTable.GenerateName & " add window", 1, ""))
                End If
            Next
            sOutput.Replace("@@LINKBUTTONDECLERATION", sDecleration.ToString)
            sOutput.Replace("@@LINKBUTTONCREATION", sCreation.ToString)
            sOutput.Replace("@@ADDLINKBUTTONS", sAdd.ToString)
            sOutput.Replace("@@LINKBUTTONHANDLERS", sCode.ToString)
        Else
            ' Without link buttons every link tag, @@LINKBUTTONSETUP included, is cleared; the
            ' tags' line breaks stay in the text.
            sOutput.Replace("@@LINKBUTTONDECLERATION", "")
            sOutput.Replace("@@LINKBUTTONCREATION", "")
            sOutput.Replace("@@LINKBUTTONSETUP", "")
            sOutput.Replace("@@ADDLINKBUTTONS", "")
            sOutput.Replace("@@LINKBUTTONHANDLERS", "")
        End If

        pOutput = sOutput.ToString

    End Sub
#End Region

#Region "CreateLinkButtonSetup"
    ''' <summary>
    ''' Called by CreateControlSetup once for each combo box, with x at the combo's right edge plus
    ''' 40 (logo offset + label width + 40 + combo width) and y at the combo's top.
    ''' </summary>
    Private Function CreateLinkButtonSetup(ByVal pField As Field, ByVal pLocationX As String, ByVal pLocationY As String) As String

        '*********************************************************************
        '
        'Purpose:   This function positions a link button.
        '
        '*********************************************************************

        Dim sOutput As New StringBuilder

        sOutput.Append(g_UserInterfaceTemplate.GetItem("LinkButtonSetup"))
        sOutput.Replace("@@FIELD", pField.Name)
        sOutput.Replace("@@LOCATIONX", pLocationX)
        sOutput.Replace("@@LOCATIONY", pLocationY)

        Return (sOutput.ToString)

    End Function
#End Region

#Region "CreateFilterCriteria"
    Private Function CreateFilterCriteria(ByVal pGeneration As GenerationObject, ByVal pDatabase As Database) As String

        '*********************************************************************
        '
        'Purpose:   This function creates the filter criteria used by a view
        '           form.
        '
        '*********************************************************************

        Dim oField As Field
        Dim oTypeObject As TypeObject
        Dim sOutput As New StringBuilder

        For Each oField In pGeneration.Fields
            ' Only input-only fields contribute filter criteria on the locate form; binary arrays
            ' are skipped and GUIDs are kept only with ShowGUIDsinInterface.
            If oField.IsInputOnly = True AndAlso pGeneration.IsBinaryArray(oField.Type) = False AndAlso (pGeneration.FieldIsGUID(oField.Type) = False Or g_Settings.InterfaceGenerationOptions.ShowGUIDsinInterface = True) Then
                ' Untyped or uniqueidentifier fields convert the Filter template from String to
                ' the field's type; typed fields name their type class and use the Filter template
                ' as it stands. Both read the control through GetControlAccessor and use
                ' GetDefaultNullValue as the empty value.
                If g_Settings.CodeGenerationOptions.UseTypes = False OrElse oField.Type = "uniqueidentifier" Then
                    sOutput.Append(g_ViewFormTemplate.GetItem("FilterCriteria"))
                    sOutput.Replace("@@ACCESSOR", GetControlAccessor(oField, pDatabase))
                    sOutput.Replace("@@DEFAULTNULLVALUE", GetDefaultNullValue(pGeneration, oField))
                    sOutput.Replace("@@CONVERT", pGeneration.GetConverter(g_ViewFormTemplate.GetItem("Filter"), "String", oField.Type))
                Else
                    sOutput.Append(g_ViewFormTemplate.GetItem("TypeFilterCriteria"))
                    oTypeObject = pDatabase.Types.FindType(oField.Name, oField.Table)
                    sOutput.Replace("@@TYPE", oTypeObject.Name)
                    sOutput.Replace("@@ACCESSOR", GetControlAccessor(oField, pDatabase))
                    sOutput.Replace("@@CONVERT", g_ViewFormTemplate.GetItem("Filter"))
                    sOutput.Replace("@@DEFAULTNULLVALUE", GetDefaultNullValue(pGeneration, oField))
                End If
                sOutput.Replace("@@FIELD", oField.Name)
                sOutput.Replace("@@CONTROL", GetControlPrefix(oField, pDatabase) & oField.Name)
            End If
        Next

        ' The object prefix is the same for every criterion, so one pass at the end fills all of
        ' them.
        sOutput.Replace("@@OBJECTPREFIX", g_Settings.CodeGenerationOptions.ObjectPrefix)

        Return (sOutput.ToString)

    End Function
#End Region

#Region "GetDefaultNullValue"
    Private Function GetDefaultNullValue(ByVal pGeneration As GenerationObject, ByVal pField As Field) As String

        '*********************************************************************
        '
        'Purpose:   This function returns the default empty value of a field.
        '
        '*********************************************************************

        If pGeneration.FieldIsText(pField.Type) = True Then
            ' Text types and any unmatched type give the two-quote string, an empty string literal
            ' in generated code. Booleans use DefaultNullValue as written, and dates wrap it, so a
            ' DefaultNullValue of X becomes Convert.ToDateTime(X).
            Return ("""""")
        ElseIf pGeneration.FieldIsBool(pField.Type) = True Then
            Return (pField.DefaultNullValue)
        ElseIf pGeneration.FieldIsDate(pField.Type) = True Then
            Return ("Convert.ToDateTime(" & pField.DefaultNullValue & ")")
        Else
            Return ("""""")
        End If

    End Function
#End Region

#Region "GetControlAccessor"
    Private Function GetControlAccessor(ByVal pField As Field, ByVal pDatabase As Database) As String

        '*********************************************************************
        '
        'Purpose:   This function returns the property used to read the value
        '           of the control.
        '
        '*********************************************************************

        If pField.IsKey = True Then
            ' The returned text starts with a dot so templates can append it straight to a control
            ' name. Key fields read .SelectedValue; otherwise date pickers read .Value, check
            ' boxes .Checked and everything else .Text.
            Return (".SelectedValue")
        End If

        Select Case GetControlType(pField, pDatabase)

            Case "System.Windows.TextBox"

                Return (".Text")

            Case "System.Windows.Forms.DateTimePicker"

                Return (".Value")

            Case "System.Windows.Forms.CheckBox"

                Return (".Checked")

            Case Else

                Return (".Text")

        End Select

    End Function
#End Region

#Region "CreateImports"
    Private Function CreateImports() As String

        '*********************************************************************
        '
        'Purpose:   This function creates the imports of the generated forms.
        '
        '*********************************************************************

        Dim oGeneration As GenerationObject
        Dim sOutput As String = ""

        oGeneration = New GenerationObject(g_Settings)
        ' Imports the project's facia and data object namespaces, and the types namespace only
        ' when typed objects are generated, since only then do the forms name type classes.
        sOutput &= oGeneration.GetImport(g_Settings.ProjectName & "FaciaObjects", g_Settings.Namespaces.FaciaLayerNameSpace)
        sOutput &= oGeneration.GetImport(g_Settings.ProjectName & "DataObjects", g_Settings.Namespaces.DataLayerNameSpace)
        If g_Settings.CodeGenerationOptions.UseTypes = True Then
            sOutput &= oGeneration.GetImport(g_Settings.ProjectName & "Types", g_Settings.Namespaces.TypesNameSpace)
        End If

        Return (sOutput)

    End Function
#End Region

#Region "CalculateTableHeight"
    Private Function CalculateTableHeight(ByVal pTable As Table) As Integer

        ' 40 pixels plus 25 per field; a table with 4 fields gives 140.
        Return (40 + 25 * pTable.Fields.Count)

    End Function
#End Region

#Region "CreateControls"
    Private Function CreateControls(ByRef pGeneration As GenerationObject, ByVal pInputOnly As Boolean, ByVal pDatabase As Database) As String

        '*********************************************************************
        '
        'Purpose:   This function declares the controls of a form and builds
        '           the form's resource file.
        '
        '*********************************************************************

        Dim oField As Field
        Dim sOutput As New StringBuilder
        Dim sResx As String
        Dim sResxControls As New StringBuilder

        sResx = g_ResxTemplate.GetItem("Main", "XML")
        Dim sDefinition As String = g_UserInterfaceTemplate.GetItem("Control Definition")

        For Each oField In pGeneration.Fields
            ' CreateControlCreation, CreateControlAddition and CreateControlSetup use the same
            ' visibility filter and field order, so every declared control is also created,
            ' positioned and added. Fields whose IsInputOnly differs from pInputOnly belong to the
            ' other form.
            If (pGeneration.IsBinaryArray(oField.Type) = False AndAlso pGeneration.FieldIsGUID(oField.Type) = False) OrElse (pGeneration.FieldIsGUID(oField.Type) AndAlso g_Settings.InterfaceGenerationOptions.ShowGUIDsinInterface = True) Then
                If oField.IsInputOnly = pInputOnly Then
                    ' A label is declared before its control and is named label prefix + field
                    ' name + Label; it also gets its own resx entry.
                    If ControlNeedsLabel(oField, pDatabase) = True Then
                        sOutput.Append(sDefinition.Replace("@@CONTROLNAME", g_Settings.InterfaceGenerationOptions.LabelPrefix & oField.Name & "Label"))
                        sOutput.Replace("@@CONTROLTYPE", "System.Windows.Forms.Label")
                        sOutput.Append(vbCrLf)
                        sResxControls.Append(g_ResxTemplate.GetItem("Object", "XML"))
                        sResxControls.Replace("@@CONTROL", g_Settings.InterfaceGenerationOptions.LabelPrefix & oField.Name & "Label")
                    End If
                    sOutput.Append(sDefinition.Replace("@@CONTROLNAME", GetControlPrefix(oField, pDatabase) & oField.Name))
                    sOutput.Replace("@@CONTROLTYPE", GetControlType(oField, pDatabase))
                    sOutput.Append(vbCrLf)
                    sResxControls.Append(g_ResxTemplate.GetItem("Object", "XML"))
                    sResxControls.Replace("@@CONTROL", GetControlPrefix(oField, pDatabase) & oField.Name)
                End If
            End If
        Next

        sResx = sResx.Replace("@@CONTROLS", sResxControls.ToString)
        ' Side effect: the resx listing these controls is stored on the current base object's
        ' UserInterfaceObject, which must already exist when this runs.
        pGeneration.BaseObject.UserInterfaceObject.Resx = sResx

        Return (sOutput.ToString)

    End Function
#End Region

#Region "ControlNeedsLabel"
    Private Function ControlNeedsLabel(ByVal pField As Field, ByVal pDatabase As Database) As Boolean

        '*********************************************************************
        '
        'Purpose:   This function determines whether the control of a field 
        '           is given a label.
        '
        '*********************************************************************

        If GetControlType(pField, pDatabase) = "System.Windows.Forms.TextBox" OrElse GetControlType(pField, pDatabase) = "System.Windows.Forms.DateTimePicker" OrElse GetControlType(pField, pDatabase) = "System.Windows.Forms.ComboBox" Then
            ' Check boxes are the only control without a separate label; CreateControlSetup shows
            ' the field name as the check box's own text instead.
            Return True
        Else
            Return False
        End If

    End Function
#End Region

#Region "CreateControlCreation"
    Private Function CreateControlCreation(ByVal pFields As FieldCollection, ByVal pInputOnly As Boolean, ByVal pDatabase As Database, ByVal pGeneration As GenerationObject) As String

        '*********************************************************************
        '
        'Purpose:   This function creates the code that instantiates the 
        '           controls of a form.
        '
        '*********************************************************************

        Dim oField As Field
        Dim sOutput As New StringBuilder
        Dim sCreation As String = g_UserInterfaceTemplate.GetItem("Control Creation")

        ' One creation line per label and control, in the same order and with the same names as
        ' CreateControls declares them.
        For Each oField In pFields
            If (pGeneration.IsBinaryArray(oField.Type) = False AndAlso pGeneration.FieldIsGUID(oField.Type) = False) OrElse (pGeneration.FieldIsGUID(oField.Type) AndAlso g_Settings.InterfaceGenerationOptions.ShowGUIDsinInterface = True) Then
                If oField.IsInputOnly = pInputOnly Then
                    If ControlNeedsLabel(oField, pDatabase) = True Then
                        sOutput.Append(sCreation.Replace("@@CONTROLNAME", g_Settings.InterfaceGenerationOptions.LabelPrefix & oField.Name & "Label"))
                        sOutput.Replace("@@CONTROLTYPE", "System.Windows.Forms.Label")
                        sOutput.Append(vbCrLf)
                    End If
                    sOutput.Append(sCreation.Replace("@@CONTROLNAME", GetControlPrefix(oField, pDatabase) & oField.Name))
                    sOutput.Replace("@@CONTROLTYPE", GetControlType(oField, pDatabase))
                    sOutput.Append(vbCrLf)
                End If
            End If
        Next

        Return (sOutput.ToString)

    End Function
#End Region

#Region "CreateControlSetup"
    Private Function CreateControlSetup(ByRef pGeneration As GenerationObject, ByVal pLabelWidth As Integer, ByRef pTextWidth As Integer, ByRef pTop As Integer, ByVal pDatabase As Database, ByVal pInputOnly As Boolean, ByVal pLeft As Integer) As String

        '*********************************************************************
        '
        'Purpose:   This function positions and sizes the controls of a form
        '           and returns the widest control and the bottom of the last
        '           control.
        '
        '*********************************************************************

        Dim bEnabled As Boolean
        Dim iWidth, iLines, iMaxWidth, iTabIndex As Integer
        Dim oField, oLinkedField As Field
        Dim sOutput As New StringBuilder

        iTabIndex = 0
        iMaxWidth = 0
        Dim sLinkButtons As New StringBuilder
        ' Layout starts 40 pixels down; pTop and pTextWidth are handed back by reference for the
        ' form builders to size the form.
        pTop = 40
        pTextWidth = 0
        Dim sSetup As String = g_UserInterfaceTemplate.GetItem("Control Setup")
        ' Controls are enabled when the form can insert or update, and always on the locate form,
        ' where pInputOnly is True and the input-only fields feed the filter criteria.
        bEnabled = pGeneration.InsertAllowed Or pGeneration.UpdateAllowed Or pInputOnly

        For Each oField In pGeneration.Fields
            If (pGeneration.IsBinaryArray(oField.Type) = False AndAlso pGeneration.FieldIsGUID(oField.Type) = False) OrElse (pGeneration.FieldIsGUID(oField.Type) AndAlso g_Settings.InterfaceGenerationOptions.ShowGUIDsinInterface = True) Then
                If oField.IsInputOnly = pInputOnly Then
                    If ControlNeedsLabel(oField, pDatabase) = True Then
                        ' A label sits at pLeft, the logo offset, is pLabelWidth wide and 20 high,
                        ' and shares its control's tab index because the index advances only once
                        ' per field.
                        sOutput.Append(sSetup)
                        sOutput.Replace("@@MAXLENGTH" & vbCrLf, "")
                        sOutput.Replace("@@CONTROLNAME", g_Settings.InterfaceGenerationOptions.LabelPrefix & oField.Name & "Label")
                        sOutput.Replace("@@LEFT", CStr(pLeft))
                        sOutput.Replace("@@TOP", pTop.ToString)
                        sOutput.Replace("@@TABINDEX", CStr(iTabIndex))
                        sOutput.Replace("@@CONTROLTEXT", oField.Name)
                        sOutput.Replace("@@TEXTWIDTH", CStr(pLabelWidth))
                        sOutput.Replace("@@TEXTHEIGHT", CStr(20))
                        sOutput.Replace("@@ENABLED", pGeneration.GetLanguageItem("True"))
                        sOutput.Replace("@@EVENTHANDLER" & vbCrLf, "")
                        sOutput.Append(vbCrLf)
                    End If

                    sOutput.Append(sSetup.Replace("@@CONTROLNAME", GetControlPrefix(oField, pDatabase) & oField.Name))
                    ' Controls start 20 pixels right of the label column: logo offset + label
                    ' width + 20.
                    sOutput.Replace("@@LEFT", CStr(m_iLogoSize + pLabelWidth + 20))
                    sOutput.Replace("@@TOP", pTop.ToString)
                    sOutput.Replace("@@TABINDEX", CStr(iTabIndex))
                    If GetControlType(oField, pDatabase) = "System.Windows.Forms.CheckBox" Then
                        sOutput.Replace("@@CONTROLTEXT", oField.Name)
                    Else
                        sOutput.Replace("@@CONTROLTEXT", "")
                    End If

                    ' Identity columns, and uniqueidentifier fields that are not keys, get the
                    ' Locked Control lines added after their setup.
                    If oField.IsIdentity = True OrElse (oField.Type = "uniqueidentifier" AndAlso oField.IsKey = False) Then
                        sOutput.Append(g_UserInterfaceTemplate.GetItem("Locked Control").Replace("@@DATAOBJECTNAME", GetControlPrefix(oField, pDatabase) & oField.Name))
                    End If

                    ' Text boxes under 500 characters are sized by measuring sample text; longer
                    ' ones are fixed at 600 wide and 5 lines. Height is 20 per line and the next
                    ' row starts 5 pixels below. Example: a 3-line text box at top 40 is 60 high
                    ' and moves the next row to 105.
                    If GetControlType(oField, pDatabase) = "System.Windows.Forms.TextBox" Then
                        If oField.Length < 500 Then
                            iWidth = CalculateControlWidth(oField, iLines)
                        Else
                            iWidth = 600
                            iLines = 5
                        End If
                        If iWidth > pTextWidth Then
                            pTextWidth = iWidth
                        End If
                        If iWidth > iMaxWidth Then
                            iMaxWidth = iWidth
                        End If
                        sOutput.Replace("@@TEXTWIDTH", iWidth.ToString)
                        sOutput.Replace("@@MAXLENGTH", g_UserInterfaceTemplate.GetItem("SetMaxLength").Replace("@@MAXLENGTH", CStr(GetFieldLength(oField))).Replace("@@CONTROLNAME", GetControlPrefix(oField, pDatabase) & oField.Name))
                        sOutput.Replace("@@TEXTHEIGHT", CStr(iLines * 20))
                        sOutput.Replace("@@ENABLED", pGeneration.GetLanguageItem(bEnabled.ToString))
                        ' Only editable text boxes that are neither identity nor uniqueidentifier
                        ' get a Validating handler; otherwise the tag is removed with its line
                        ' break.
                        If bEnabled = True AndAlso oField.IsIdentity = False AndAlso oField.Type <> "uniqueidentifier" Then
                            sOutput.Replace("@@EVENTHANDLER", g_UserInterfaceTemplate.GetItem("Validating Event Handler").Replace("@@CONTROLNAME", GetControlPrefix(oField, pDatabase) & oField.Name))
                        Else
                            sOutput.Replace("@@EVENTHANDLER" & vbCrLf, "")
                        End If
                        If iLines > 1 Then
                            sOutput.Append(g_UserInterfaceTemplate.GetItem("MultiLine Property"))
                            sOutput.Replace("@@CONTROLNAME", GetControlPrefix(oField, pDatabase) & oField.Name)
                        End If
                        pTop += iLines * 20 + 5
                    ElseIf GetControlType(oField, pDatabase) = "System.Windows.Forms.ComboBox" Then
                        ' Combo width comes from the linked field's length. Each combo also queues
                        ' a link button 40 pixels past its right edge at the same top; the queued
                        ' buttons are appended after all controls.
                        oLinkedField = pGeneration.GetLinkedField(oField, pDatabase)
                        If oLinkedField.Length < 500 Then
                            iWidth = CalculateControlWidth(oLinkedField, iLines)
                        Else
                            iWidth = 600
                            iLines = 5
                        End If
                        If iWidth > pTextWidth Then
                            pTextWidth = iWidth
                        End If
                        If iWidth > iMaxWidth Then
                            iMaxWidth = iWidth
                        End If
                        sOutput.Replace("@@TEXTWIDTH", iWidth.ToString)
                        sOutput.Replace("@@TEXTHEIGHT", CStr(20))
                        sOutput.Replace("@@ENABLED", pGeneration.GetLanguageItem(bEnabled.ToString))
                        sOutput.Replace("@@MAXLENGTH" & vbCrLf, "")
                        sOutput.Replace("@@EVENTHANDLER", g_UserInterfaceTemplate.GetItem("Selected Index Changed Event Handler").Replace("@@CONTROLNAME", GetControlPrefix(oField, pDatabase) & oField.Name))
                        sLinkButtons.Append(CreateLinkButtonSetup(oField, CStr(m_iLogoSize + pLabelWidth + 40 + iWidth), pTop.ToString))
                        pTop += 25
                    Else
                        ' Date pickers and check boxes are measured and the measured width counts
                        ' toward pTextWidth, but the control itself is drawn at the label width.
                        ' Check boxes (bit) get no Validating handler.
                        iWidth = CalculateControlWidth(oField, iLines)
                        If iWidth > pTextWidth Then
                            pTextWidth = iWidth
                        End If
                        sOutput.Replace("@@TEXTWIDTH", CStr(pLabelWidth))
                        sOutput.Replace("@@TEXTHEIGHT", CStr(20))
                        sOutput.Replace("@@ENABLED", pGeneration.GetLanguageItem(bEnabled.ToString))
                        sOutput.Replace("@@MAXLENGTH" & vbCrLf, "")
                        If oField.Type <> "bit" Then
                            sOutput.Replace("@@EVENTHANDLER", g_UserInterfaceTemplate.GetItem("Validating Event Handler"))
                            sOutput.Replace("@@CONTROLNAME", GetControlPrefix(oField, pDatabase) & oField.Name)
                        Else
                            sOutput.Replace("@@EVENTHANDLER", "")
                        End If
                        pTop += 25
                    End If

                    sOutput.Append(vbCrLf)
                    iTabIndex += 1
                End If
            End If
        Next

        sOutput.Append(sLinkButtons.ToString)

        Return (sOutput.ToString)

    End Function
#End Region

#Region "GetFieldLength"
    Private Function GetFieldLength(ByVal pField As Field) As Integer

        '*********************************************************************
        '
        'Purpose:   This function returns the number of characters a field 
        '           can hold.
        '
        '*********************************************************************

        Select Case pField.Type

            Case "char", "varchar", "text", "nchar", "ntext", "nvarchar", "binary", "varbinary"

                Return CInt(pField.Length)

            Case "int", "smallint", "tinyint", "bigint", "money", "real", "float", "smallmoney", "decimal", "numeric"

                ' For numeric types the length is the number of characters in the MinLength or
                ' MaxLength text, whichever is longer; when both are zero it defaults to 50.
                ' Example: MinLength -9999 and MaxLength 999 give 5.
                If Val(pField.MinLength) = 0 AndAlso Val(pField.MaxLength) = 0 Then
                    Return 50
                ElseIf pField.MaxLength.Length >= pField.MinLength.Length Then
                    Return pField.MaxLength.Length
                Else
                    Return pField.MinLength.Length
                End If

            ' GUIDs get 30; any other type, such as datetime or bit, gives 0, so no sample text is
            ' measured for it.
            Case "guid", "uniqueidentifier"

                Return 30

            Case Else

                Return 0

        End Select

    End Function
#End Region

#Region "CreateSampleText"
    Private Function CreateSampleText(ByVal pLength As Integer) As String

        '*********************************************************************
        '
        'Purpose:   This function creates a text of the given length used to
        '           measure a control.
        '
        '*********************************************************************

        Dim iIndex As Integer
        Dim sOutput As New StringBuilder

        ' Repeats A pLength times, so 4 gives AAAA; zero or a negative length gives an empty
        ' string.
        If pLength > 0 Then
            For iIndex = 1 To pLength
                sOutput.Append("A")
            Next
            Return (sOutput.ToString)
        Else
            Return ("")
        End If

    End Function
#End Region

#Region "CalculateControlWidth"
    Private Function CalculateControlWidth(ByVal pField As Field, ByRef pLines As Integer) As Integer

        '*********************************************************************
        '
        'Purpose:   This function calculates the width and the number of lines
        '           of the control that displays a field.
        '
        '*********************************************************************

        Dim iCharacters, iLinesFilled As Integer
        Dim iWidth As Integer = 0
        Dim oGraphics As System.Drawing.Graphics
        Dim oLabel As New System.Windows.Forms.Label

        ' iLinesFilled starts at 2 so the sizing loop runs at least once; pLines defaults to 1
        ' line.
        iLinesFilled = 2
        Dim oSize As System.Drawing.SizeF
        oSize = New System.Drawing.SizeF
        pLines = 1

        oGraphics = oLabel.CreateGraphics()
        oSize.Width = oLabel.Width
        oSize.Height = oLabel.Height

        Dim sText As String = CreateSampleText(GetFieldLength(pField))

        ' Sample text longer than 256 characters goes straight to the 600 pixel maximum without
        ' measuring.
        If sText.Length > 256 Then
            oLabel.Width = 600
            iWidth = 600
        Else
            ' Widens a throwaway label 10 pixels at a time until the sample text fits on one line
            ' or the width passes 600. Example: if the text needs 25 pixels more than the label's
            ' starting width, three passes add 30.
            Do While iLinesFilled > 1
                oSize.Width = oLabel.Width
                oSize.Height = oLabel.Height
                oGraphics.MeasureString(sText, oLabel.Font, oSize, System.Drawing.StringFormat.GenericDefault, iCharacters, iLinesFilled)
                If iLinesFilled > 1 Then
                    oLabel.Width += 10
                End If
                If oLabel.Width > 600 Then
                    oLabel.Width = 600
                    iWidth = 600
                    Exit Do
                End If
                iWidth = oLabel.Width
            Loop
        End If

        oSize.Width = oLabel.Width
        oSize.Height = 20
        ' A second measurement at the final width with a height of 20 gives the number of lines
        ' and how many characters fit in that area.
        oGraphics.MeasureString(sText, oLabel.Font, oSize, System.Drawing.StringFormat.GenericDefault, iCharacters, pLines)

        ' More than 5 lines, or fewer characters fitting than the field's Length, gives 5 lines;
        ' otherwise the measured line count is kept.
        If pLines > 5 Then
            pLines = 5
        ElseIf iCharacters < pField.Length Then
            pLines = 5
        End If

        oSize = Nothing
        oGraphics.Dispose()
        oGraphics = Nothing
        oLabel.Dispose()
        oLabel = Nothing

        Return (iWidth)

    End Function
#End Region

#Region "CalculateLabelWidth"
    Private Function CalculateLabelWidth(ByVal pFields As FieldCollection) As Integer

        '*********************************************************************
        '
        'Purpose:   This function calculates the width of the widest label.
        '
        '*********************************************************************

        Dim iCharacters, iLines As Integer
        Dim iWidth As Integer = 0
        Dim oField As Field
        Dim oGraphics As System.Drawing.Graphics
        Dim oLabel As New System.Windows.Forms.Label

        iLines = 2

        ' One label is reused for every field and is only ever widened, so after the last field
        ' its width covers the longest name; iWidth keeps the largest width seen, which is that
        ' same value.
        For Each oField In pFields
            oGraphics = oLabel.CreateGraphics()
            ' Each name widens the label in 10 pixel steps until MeasureString reports a single
            ' line; iLines is set back to 2 afterwards to force the loop for the next field.
            Do While iLines > 1
                oGraphics.MeasureString(oField.Name, oLabel.Font, New System.Drawing.SizeF(oLabel.Width, oLabel.Height), System.Drawing.StringFormat.GenericDefault, iCharacters, iLines)
                If iLines > 1 Then
                    oLabel.Width += 10
                End If
            Loop
            If oLabel.Width > iWidth Then
                iWidth = oLabel.Width
            End If
            iLines = 2
        Next

        oGraphics.Dispose()
        oGraphics = Nothing
        oLabel.Dispose()
        oLabel = Nothing

        Return (iWidth)

    End Function
#End Region

#Region "CreateControlAddition"
    Private Function CreateControlAddition(ByVal pFields As FieldCollection, ByVal pInputOnly As Boolean, ByVal pDatabase As Database, ByVal pGeneration As GenerationObject) As String

        '*********************************************************************
        '
        'Purpose:   This function creates the code that adds the controls to
        '           a form.
        '
        '*********************************************************************

        Dim oField As Field
        Dim sOutput As New StringBuilder
        Dim sAddition As String = g_UserInterfaceTemplate.GetItem("Control Addition")

        ' Adds labels and controls to the form in the same order and with the same filter as
        ' CreateControls.
        For Each oField In pFields
            If (pGeneration.IsBinaryArray(oField.Type) = False AndAlso pGeneration.FieldIsGUID(oField.Type) = False) OrElse (pGeneration.FieldIsGUID(oField.Type) AndAlso g_Settings.InterfaceGenerationOptions.ShowGUIDsinInterface = True) Then
                If oField.IsInputOnly = pInputOnly Then
                    If ControlNeedsLabel(oField, pDatabase) = True Then
                        sOutput.Append(sAddition.Replace("@@CONTROLNAME", g_Settings.InterfaceGenerationOptions.LabelPrefix & oField.Name & "Label") & vbCrLf)
                    End If
                    sOutput.Append(sAddition.Replace("@@CONTROLNAME", GetControlPrefix(oField, pDatabase) & oField.Name) & vbCrLf)
                End If
            End If
        Next

        Return (sOutput.ToString)

    End Function
#End Region

#Region "CalculateFormHeight"
    Private Function CalculateFormHeight(ByVal pTable As Table) As Integer

        ' CalculateTableHeight plus 25; a table with 4 fields gives 40 + 100 + 25 = 165.
        Return (40 + pTable.Fields.Count * 25 + 25)

    End Function
#End Region

#Region "CreateMDIFile"
    Private Function CreateMDIFile(ByVal pServer As ServersDLL.DataLayer.Server, ByVal pObjectGeneration As GenerationObject) As Object

        '*********************************************************************
        '
        'Purpose:   This method creates the main form for an MDI window based
        '           application.
        '
        '*********************************************************************

        Dim sOutput As String

        ' The main form's class and form name are mdi followed by the project name, and its title
        ' is the project name.
        sOutput = g_MDITemplate.GetItem("Class")
        sOutput = sOutput.Replace("@@VERSION", g_Settings.ApplicationVersion.ToString)
        sOutput = pObjectGeneration.ReplaceRegionTag(sOutput, "@@PRIVATEMEMBERSSTARTREGION", "@@PRIVATEMEMBERSENDREGION", g_Settings.Regions.MethodRegionName)
        sOutput = sOutput.Replace("@@NAMESPACE", g_Settings.ProjectName & "UserInterface")
        sOutput = sOutput.Replace("@@FORMPREFIX", g_Settings.InterfaceGenerationOptions.FormPrefix)
        sOutput = sOutput.Replace("@@CLASSNAME", "mdi" & g_Settings.ProjectName)
        sOutput = sOutput.Replace("@@MAINFORMNAME", "mdi" & g_Settings.ProjectName)
        sOutput = sOutput.Replace("@@MAINFORMTITLE", g_Settings.ProjectName)
        sOutput = sOutput.Replace("@@MENUPREFIX", g_Settings.InterfaceGenerationOptions.MenuPrefix)

        ' The five menu builders walk the same databases and objects in the same order (tables,
        ' views, stored functions) with the same SelectAllowed test, so declarations, creations,
        ' setup indices, range entries and handlers line up item by item.
        sOutput = sOutput.Replace("@@DECLARE_VIEWITEMS", DeclareMenuItems(pServer))
        sOutput = sOutput.Replace("@@CREATE_VIEWITEMS", CreateMenuList(pServer))
        sOutput = sOutput.Replace("@@SETUP_VIEWITEMS", SetUpMenuItems(pServer))
        sOutput = sOutput.Replace("@@MENURANGEITEMS", CreateMenuItemRange(pServer))
        sOutput = sOutput.Replace("@@MENUEVENTHANDLERS", CreateMenuEventHandlers(pServer))

        sOutput = pObjectGeneration.GetHeader("FunctionHeader", "@@FILEEXITCOMMENT", g_Settings.InterfaceGenerationOptions.MenuPrefix & "FileExit_Click", sOutput, "This method handles the file exit event and closes the application.", 1, "")
        sOutput = pObjectGeneration.GetHeader("FunctionHeader", "@@EDITCUTCOMMENT", g_Settings.InterfaceGenerationOptions.MenuPrefix & "EditCut_Click", sOutput, "This method handles the cut event, copies the data from the child form and then closes the child form.", 1, "")
        sOutput = pObjectGeneration.GetHeader("FunctionHeader", "@@EDITCOPYCOMMENT", g_Settings.InterfaceGenerationOptions.MenuPrefix & "EditCopy_Click", sOutput, "This method handles the copy event and copies the data from the child form.", 1, "")
        sOutput = pObjectGeneration.GetHeader("FunctionHeader", "@@EDITPASTECOMMENT", g_Settings.InterfaceGenerationOptions.MenuPrefix & "EditPaste_Click", sOutput, "This method handles the paste event and places the data from the clipboard in to the child form.", 1, "")
        sOutput = pObjectGeneration.GetHeader("FunctionHeader", "@@HELPCONTENTSCOMMENT", g_Settings.InterfaceGenerationOptions.MenuPrefix & "HelpContents_Click", sOutput, "This method handles the help contents event and opens the help file.", 1, "")
        sOutput = pObjectGeneration.GetHeader("FunctionHeader", "@@HELPINDEXCOMMENT", g_Settings.InterfaceGenerationOptions.MenuPrefix & "HelpIndex_Click", sOutput, "This method handles the help index event and opens the help file.", 1, "")
        sOutput = pObjectGeneration.GetHeader("FunctionHeader", "@@HELPSEARCHCOMMENT", g_Settings.InterfaceGenerationOptions.MenuPrefix & "HelpSearch_Click", sOutput, "This method handles the help search event and opens the help file.", 1, "")
        sOutput = pObjectGeneration.GetHeader("FunctionHeader", "@@HELPABOUTCOMMENT", g_Settings.InterfaceGenerationOptions.MenuPrefix & "HelpAbout_Click", sOutput, "This method handles the help about event and opens the help about window.", 1, "")

        sOutput = pObjectGeneration.GetHeader("FunctionHeader", "@@PASTEDATACOMMENT", "PasteData", sOutput, "This method handles the pasting of data into a child window.", 1, "")
        sOutput = pObjectGeneration.GetHeader("FunctionHeader", "@@CUTDATACOMMENT", "CutData", sOutput, "This method handles the copying of data from a child window.", 1, "")
        sOutput = pObjectGeneration.GetHeader("FunctionHeader", "@@GETCOPYXMLCOMMENT", "GetCopyXML", sOutput, "This method handles extraction of data from each child control on the child window.", 1, "")
        sOutput = pObjectGeneration.GetHeader("FunctionHeader", "@@ISXMLVALIDFORCHILDCOMMENT", "IsXMLValidForChild", sOutput, "This method validates that the supplied XML can be used within the current child window.", 1, "")
        sOutput = pObjectGeneration.GetHeader("FunctionHeader", "@@CHILDHASCONTROLCOMMENT", "ChildHasControl", sOutput, "This method validates that the child window has a control of the same name as the supplied.  This is used as part of the XML validation process.", 1, "")
        sOutput = pObjectGeneration.GetHeader("FunctionHeader", "@@CLEARCHILDCOMMENT", "ClearChild", sOutput, "This method clears the current child window.", 1, "")
        sOutput = pObjectGeneration.GetHeader("FunctionHeader", "@@FINDVIEWFORMCOMMENT", "FindViewForm", sOutput, "This method attempts to find a view form within the open forms collection that has the same name as the name supplied.  This is used as part of the open view window process.", 1, "")

        ' The event handler region tags are replaced after all headers have been applied.
        sOutput = pObjectGeneration.ReplaceRegionTag(sOutput, "@@EVENTHANDLERSTARTREGION", "@@EVENTHANDLERENDREGION", g_Settings.Regions.EventHandlerRegionName)

        Return (sOutput)

    End Function
#End Region

#Region "CreateMenuEventHandlers"
    Private Function CreateMenuEventHandlers(ByVal pServer As ServersDLL.DataLayer.Server) As String

        '*********************************************************************
        '
        'Purpose:   This method creates the event handlers that handle the
        '           menu item selection.
        '
        '*********************************************************************

        Dim oDatabase As Database
        Dim oStoredFunction As StoredFunction
        Dim oGeneration As New GenerationObject(g_Settings)
        Dim oTable As Table
        Dim oView As View
        Dim sOutput As String

        ' sOutput starts as Nothing and &= treats it as empty; with no selectable object the
        ' result is Nothing, and the caller's Replace removes the tag.
        For Each oDatabase In pServer.DatabaseCollection
            For Each oTable In oDatabase.Tables
                oGeneration.BaseObject = oTable
                If oGeneration.SelectAllowed = True Then
                    sOutput &= CreateMenuEventHandler(oGeneration)
                End If
            Next
            For Each oView In oDatabase.Views
                oGeneration.BaseObject = oView
                If oGeneration.SelectAllowed = True Then
                    sOutput &= CreateMenuEventHandler(oGeneration)
                End If
            Next
            For Each oStoredFunction In oDatabase.StoredFunctions
                oGeneration.BaseObject = oStoredFunction
                If oGeneration.SelectAllowed = True Then
                    sOutput &= CreateMenuEventHandler(oGeneration)
                End If
            Next
        Next

        Return (sOutput)

    End Function
#End Region

#Region "CreateMenuEventHandler"
    Private Function CreateMenuEventHandler(ByVal pGeneration As GenerationObject) As String

        '*********************************************************************
        '
        'Purpose:   This method creates an event handler that handles the 
        '           menu item selection.
        '
        '*********************************************************************

        Dim sOutput As String

        ' Each handler opens the object's locate form, named form prefix + Locate + object name,
        ' which is the name CreateViewForm gives that form.
        sOutput = g_MDITemplate.GetItem("Menu Handler").Replace("@@OBJECTPREFIX", g_Settings.CodeGenerationOptions.ObjectPrefix)
        sOutput = sOutput.Replace("@@MENUNAME", pGeneration.GenerationName)
        sOutput = sOutput.Replace("@@FORMNAME", pGeneration.GenerationName)
        sOutput = sOutput.Replace("@@UIFORMNAME", g_Settings.InterfaceGenerationOptions.FormPrefix & "Locate" & pGeneration.GenerationName)
        sOutput = sOutput.Replace("@@DATANAME", pGeneration.GenerationName)
        sOutput = pGeneration.GetHeader("FunctionHeader", "@@MENUCLICKCOMMENT", g_Settings.InterfaceGenerationOptions.MenuPrefix & "View" & pGeneration.GenerationName & "_Click", sOutput, "This method handles the view event and opens the " & pGeneration.GenerationName & " window.", 1, "")

        Return (sOutput)

    End Function
#End Region

#Region "CreateMenuItemRange"
    Private Function CreateMenuItemRange(ByVal pServer As ServersDLL.DataLayer.Server) As String

        '*********************************************************************
        '
        'Purpose:   This method lists all of the menu items in a comma 
        '           separated list.  This is used to set the range of intrest
        '           for a multiple document windows form.
        '
        '*********************************************************************

        Dim oDatabase As Database
        Dim oStoredFunction As StoredFunction
        Dim oGeneration As New GenerationObject(g_Settings)
        Dim oTable As Table
        Dim oView As View
        Dim sOutput As String

        For Each oDatabase In pServer.DatabaseCollection
            For Each oTable In oDatabase.Tables
                oGeneration.BaseObject = oTable
                If oGeneration.SelectAllowed = True Then
                    sOutput = sOutput & CreateMenuItemName(oGeneration) & ","
                End If
            Next
            For Each oView In oDatabase.Views
                oGeneration.BaseObject = oView
                If oGeneration.SelectAllowed = True Then
                    sOutput = sOutput & CreateMenuItemName(oGeneration) & ","
                End If
            Next
            For Each oStoredFunction In oDatabase.StoredFunctions
                oGeneration.BaseObject = oStoredFunction
                If oGeneration.SelectAllowed = True Then
                    sOutput = sOutput & CreateMenuItemName(oGeneration) & ","
                End If
            Next
        Next

        ' Every item is followed by a comma, so the last one is cut. Example: items for Customers
        ' and Orders give the two Menu Range Item texts joined by a single comma.
        If sOutput.EndsWith(",") = True Then
            sOutput = sOutput.Substring(0, sOutput.Length - 1)
        End If

        Return (sOutput)

    End Function
#End Region

#Region "CreateMenuItemName"
    Private Function CreateMenuItemName(ByVal pGeneration As GenerationObject) As String

        '*********************************************************************
        '
        'Purpose:   This method creates the text of a menu range item.
        '
        '*********************************************************************

        Dim sOutput As String

        sOutput = g_MDITemplate.GetItem("Menu Range Item").Replace("@@MENUNAME", pGeneration.GenerationName)

        Return (sOutput)

    End Function
#End Region

#Region "DeclareMenuItems"
    Private Function DeclareMenuItems(ByVal pServer As ServersDLL.DataLayer.Server) As String

        '*********************************************************************
        '
        'Purpose:   This method loops through all of the objects selected on 
        '           the menu and declares the menu items.
        '
        '*********************************************************************

        Dim oDatabase As Database
        Dim oStoredFunction As StoredFunction
        Dim oGeneration As New GenerationObject(g_Settings)
        Dim oTable As Table
        Dim oView As View
        Dim sOutput As String

        ' Declares one menu item per selected object; the walk order must match the other menu
        ' builders.
        For Each oDatabase In pServer.DatabaseCollection
            For Each oTable In oDatabase.Tables
                oGeneration.BaseObject = oTable
                If oGeneration.SelectAllowed = True Then
                    sOutput &= DeclareMenuItem(oGeneration)
                End If
            Next
            For Each oView In oDatabase.Views
                oGeneration.BaseObject = oView
                If oGeneration.SelectAllowed = True Then
                    sOutput &= DeclareMenuItem(oGeneration)
                End If
            Next
            For Each oStoredFunction In oDatabase.StoredFunctions
                oGeneration.BaseObject = oStoredFunction
                If oGeneration.SelectAllowed = True Then
                    sOutput &= DeclareMenuItem(oGeneration)
                End If
            Next
        Next

        Return (sOutput)

    End Function
#End Region

#Region "CreateMenuList"
    Private Function CreateMenuList(ByVal pServer As ServersDLL.DataLayer.Server) As String

        '*********************************************************************
        '
        'Purpose:   This method creates the list of menu items.
        '
        '*********************************************************************

        Dim oDatabase As Database
        Dim oStoredFunction As StoredFunction
        Dim oGeneration As New GenerationObject(g_Settings)
        Dim oTable As Table
        Dim oView As View
        Dim sOutput As String

        For Each oDatabase In pServer.DatabaseCollection
            For Each oTable In oDatabase.Tables
                oGeneration.BaseObject = oTable
                If oGeneration.SelectAllowed = True Then
                    sOutput &= CreateMenuItem(oGeneration)
                End If
            Next
            For Each oView In oDatabase.Views
                oGeneration.BaseObject = oView
                If oGeneration.SelectAllowed = True Then
                    sOutput &= CreateMenuItem(oGeneration)
                End If
            Next
            For Each oStoredFunction In oDatabase.StoredFunctions
                oGeneration.BaseObject = oStoredFunction
                If oGeneration.SelectAllowed = True Then
                    sOutput &= CreateMenuItem(oGeneration)
                End If
            Next
        Next

        Return (sOutput)

    End Function
#End Region

#Region "DeclareMenuItem"
    Private Function DeclareMenuItem(ByVal pGeneration As GenerationObject) As String

        '*********************************************************************
        '
        'Purpose:   This method declares the menu item to be used within the
        '           application.
        '
        '*********************************************************************

        Dim sOutput As String

        sOutput = g_MDITemplate.GetItem("Declare Menu Item").Replace("@@MENUITEMNAME", pGeneration.GenerationName) & vbCrLf
        sOutput = sOutput.Replace("@@MENUPREFIX", g_Settings.InterfaceGenerationOptions.MenuPrefix)

        Return (sOutput)

    End Function
#End Region

#Region "SetUpMenuItems"
    Private Function SetUpMenuItems(ByVal pServer As ServersDLL.DataLayer.Server) As String

        '*********************************************************************
        '
        'Purpose:   This method sets up the menu items to be used within the
        '           application.
        '
        '*********************************************************************

        Dim iCount As Integer = 0
        Dim oDatabase As Database
        Dim oStoredFunction As StoredFunction
        Dim oGeneration As New GenerationObject(g_Settings)
        Dim oTable As Table
        Dim oView As View
        Dim sOutput As String

        For Each oDatabase In pServer.DatabaseCollection
            For Each oTable In oDatabase.Tables
                oGeneration.BaseObject = oTable
                If oGeneration.SelectAllowed = True Then
                    sOutput &= SetUpMenuItem(oGeneration, iCount)
                    iCount += 1
                End If
            Next
            For Each oView In oDatabase.Views
                oGeneration.BaseObject = oView
                If oGeneration.SelectAllowed = True Then
                    sOutput &= SetUpMenuItem(oGeneration, iCount)
                    iCount += 1
                End If
            Next
            For Each oStoredFunction In oDatabase.StoredFunctions
                oGeneration.BaseObject = oStoredFunction
                If oGeneration.SelectAllowed = True Then
                    sOutput &= SetUpMenuItem(oGeneration, iCount)
                    iCount += 1
                End If
            Next
        Next

        Return (sOutput)

    End Function
#End Region

#Region "CreateMenuItem"
    Private Function CreateMenuItem(ByVal pGeneration As GenerationObject) As String

        '*********************************************************************
        '
        'Purpose:   This method creates the code that instantiates a menu item.
        '
        '*********************************************************************

        Dim sOutput As String

        sOutput = g_MDITemplate.GetItem("Create Menu Item").Replace("@@MENUITEMNAME", pGeneration.GenerationName) & vbCrLf

        Return (sOutput)

    End Function
#End Region

#Region "SetUpMenuItem"
    Private Function SetUpMenuItem(ByVal pGeneration As GenerationObject, ByVal pIndex As Integer) As String

        '*********************************************************************
        '
        'Purpose:   This method sets up a menu item.
        '
        '*********************************************************************

        Dim oGeneration As New GenerationObject(g_Settings)
        Dim sFunctionOutput As String

        sFunctionOutput = g_MDITemplate.GetItem("Setup Menu Item").Replace("@@MENUITEMNAME", pGeneration.GenerationName) & vbCrLf
        ' The menu text is whatever Menus.Add returns for the object name; Menus is shared by the
        ' whole instance.
        sFunctionOutput = sFunctionOutput.Replace("@@MENUITEMTEXT", Menus.Add(pGeneration.GenerationName)) & vbCrLf
        ' Each of the three steps appends a line break, so the returned fragment ends with three
        ' of them.
        sFunctionOutput = sFunctionOutput.Replace("@@MENUITEMINDEX", pIndex) & vbCrLf

        Return (sFunctionOutput)

    End Function
#End Region

#Region "CalculateLogoSize"
    Private Sub CalculateLogoSize()

        '*********************************************************************
        '
        'Purpose:   This calculates the size of the logo to be used by an MDI
        '           window.
        '
        '*********************************************************************

        If g_Settings.InterfaceGenerationOptions.LogoFilename Is Nothing = True OrElse g_Settings.InterfaceGenerationOptions.LogoFilename.Trim = "" Then
            ' A missing, blank or non-existent logo file reserves 20 pixels; a real bitmap
            ' reserves its width plus 20. Example: a 120 pixel wide logo gives m_iLogoSize 140 and
            ' m_iLogoWidth 120.
            m_iLogoSize = 20
            m_iLogoWidth = 20
        ElseIf System.IO.File.Exists(g_Settings.InterfaceGenerationOptions.LogoFilename) = False Then
            m_iLogoSize = 20
            m_iLogoWidth = 20
        Else
            Dim Bitmap As New System.Drawing.Bitmap(g_Settings.InterfaceGenerationOptions.LogoFilename)
            m_iLogoSize = Bitmap.Width + 20
            m_iLogoWidth = Bitmap.Width
        End If

    End Sub
#End Region

#End Region

#Region "Control Setup Functions"

#Region "SetComboValue"
    Private Function CreateComboSetValueFunction(ByVal pGeneration As GenerationObject, ByVal pFunctionText As String, ByVal pTemplate As Template) As String

        '*********************************************************************
        '
        'Purpose:   This function takes the control setup function text and 
        '           inserts the text required for comboboxes.
        '
        '*********************************************************************

        Dim oField As Field

        For Each oField In pGeneration.Fields
            ' The method is inserted once, for the first key field found; further key fields add
            ' nothing more.
            If oField.IsKey = True Then
                Dim sSetValue As String = pTemplate.GetItem("Combo Set Value")
                sSetValue = pGeneration.GetHeader("FunctionHeader", "@@SETCOMBOVALUECOMMENT", "SetComboValue", sSetValue, "This method selects the correct value in the drop down list based upon values in the data object.", 1, "")
                pFunctionText = pFunctionText.Replace("@@COMBOCODE", sSetValue)
                Return (pFunctionText)
            End If
        Next

        ' Without key fields the tag and its line break are removed.
        pFunctionText = pFunctionText.Replace("@@COMBOCODE" & vbCrLf, "")

        Return (pFunctionText)

    End Function
#End Region

#Region "GetControlType"
    Private Function GetControlType(ByVal pField As Field, ByVal pDatabase As Database) As String

        '*********************************************************************
        '
        'Purpose:   This function determines which control to use for the
        '           field. 
        '
        '*********************************************************************

        If pField.IsKey = True AndAlso FieldIsOnDatabase(pField, pDatabase) = True Then
            ' Key fields become combo boxes only when FieldIsOnDatabase finds their linked table;
            ' otherwise they fall through to the type-based choice like any other field. Date
            ' types get date pickers, bit gets check boxes and every other type, listed or not,
            ' gets a text box.
            Return ("System.Windows.Forms.ComboBox")
        Else

            Select Case pField.Type

                Case "char", "varchar", "text", "nchar", "ntext", "nvarchar", "int", "smallint", "tinyint", "bigint", "money", "real", "float", "smallmoney", "decimal", "numeric", "guid", "uniqueidentifier", "binary", "varbinary"

                    Return ("System.Windows.Forms.TextBox")

                Case "datetime", "smalldatetime"

                    Return ("System.Windows.Forms.DateTimePicker")

                Case "bit"

                    Return ("System.Windows.Forms.CheckBox")

                Case Else

                    Return ("System.Windows.Forms.TextBox")

            End Select

        End If

    End Function
#End Region

#Region "FieldIsOnDatabase"
    Private Function FieldIsOnDatabase(ByVal pField As Field, ByVal pDatabase As Database) As Boolean

        '*********************************************************************
        '
        'Purpose:   This function checks to see if the table that a key field
        '           links to is in the database.
        '
        '*********************************************************************

        Dim oRelationship As Relationship

        ' Non-key fields always pass. For a key field the first relationship whose left side is
        ' that field decides: true when its right table is in the database, false when it is not;
        ' no matching relationship also gives false.
        If pField.IsKey = False Then Return True

        For Each oRelationship In pDatabase.Relationships
            If oRelationship.LeftField = pField.Name AndAlso oRelationship.LeftTable = pField.Table Then
                If pDatabase.Tables.FindByName(oRelationship.RightTable) Is Nothing = False Then
                    Return True
                Else
                    Return False
                End If
            End If
        Next

        Return False

    End Function
#End Region

#Region "GetControlPrefix"
    Private Function GetControlPrefix(ByVal pField As Field, ByVal pDatabase As Database) As String

        '*********************************************************************
        '
        'Purpose:   This function returns the prefix used by the control to 
        '           indicate the type of data it holds.
        '
        '*********************************************************************

        If GetControlType(pField, pDatabase) = "System.Windows.Forms.ComboBox" Then
            ' Follows the same branches as GetControlType, so a name built from this prefix and
            ' the field name always matches the control type that was chosen.
            Return (g_Settings.InterfaceGenerationOptions.ComboBoxPrefix)
        Else
            Select Case pField.Type

                Case "char", "varchar", "text", "nchar", "ntext", "nvarchar", "int", "smallint", "tinyint", "bigint", "money", "real", "float", "smallmoney", "decimal", "numeric", "guid", "uniqueidentifier", "binary", "varbinary"

                    Return (g_Settings.InterfaceGenerationOptions.TextBoxPrefix)

                Case "datetime", "smalldatetime"

                    Return (g_Settings.InterfaceGenerationOptions.DatePickerPrefix)

                Case "bit"

                    Return (g_Settings.InterfaceGenerationOptions.CheckBoxPrefix)

                Case Else

                    Return (g_Settings.InterfaceGenerationOptions.TextBoxPrefix)

            End Select
        End If

    End Function
#End Region

#Region "GetVBType"
    Private Function GetVBType(ByVal pFieldType As String) As String

        '*********************************************************************
        '
        'Purpose:   This method returns the VB type.
        '
        '*********************************************************************

        Select Case pFieldType

            ' Types not listed, such as guid, fall off the end of the function and return Nothing.
            Case "char", "varchar", "text", "nchar", "ntext", "nvarchar", "datetime", "smalldatetime", "uniqueidentifier"

                Return ("String")

            Case "int", "smallint", "tinyint"

                Return ("Integer")

            Case "bigint"

                Return ("Long")

            Case "bit"

                Return ("Boolean")

            Case "money", "real", "float", "smallmoney", "decimal", "numeric"

                Return ("Double")

            Case "binary", "varbinary"

                Return ("Byte()")

        End Select

    End Function
#End Region

    Private Function GetTypedReference(ByVal pType As String) As String

        ' .Value is appended for typed objects unless the type is Guid or uniqueidentifier,
        ' matching the GUID exclusions used for typed objects elsewhere.
        If g_Settings.CodeGenerationOptions.UseTypes = True AndAlso pType <> "Guid" AndAlso pType <> "uniqueidentifier" Then
            Return (".Value")
        Else
            Return ("")
        End If

    End Function

#Region "CreateLogoSetup"
    Private Function CreateLogoSetup(ByVal pLogoSetup As String) As String

        '*********************************************************************
        '
        'Purpose:   This method sets up the logo on an MDI window.
        '
        '*********************************************************************

        Dim sOutput As New StringBuilder

        sOutput.Append(pLogoSetup)
        sOutput.Replace("@@IMAGEPREFIX", g_Settings.InterfaceGenerationOptions.ImagePrefix)
        ' The logo width is the bitmap's own width; the top position of 40 is the same top at
        ' which CreateControlSetup starts its first row.
        sOutput.Replace("@@LOGOWIDTH", m_iLogoWidth)
        'We are assuming that the normal menu size is 20 
        sOutput.Replace("@@LOGOSAVELEFT", 5)
        sOutput.Replace("@@LOGOSAVETOP", 40)

        Return (sOutput.ToString)

    End Function
#End Region

#Region "CreateLogoHandler"
    Private Function CreateLogoHandler(ByVal plogohandler As String) As String

        '*********************************************************************
        '
        'Purpose:   This method adds the lines to handle the MDI logo.
        '
        '*********************************************************************

        Dim sOutput As New StringBuilder

        sOutput.Append(plogohandler)
        sOutput.Replace("@@LOGOTRANSPARENCYCOLOUR", GetColour(g_Settings.InterfaceGenerationOptions.LogoTransparencyColour))
        ' Only the logo's file name, without its folder, goes into the generated code; the
        ' transparency colour is written as source by GetColour.
        sOutput.Replace("@@LOGOFILENAME", ProcessPath(g_Settings.InterfaceGenerationOptions.LogoFilename))

        Return (sOutput.ToString)

    End Function
#End Region

#End Region

#Region "CreateControlHandlers"
    Private Function CreateControlHandlers(ByVal pObjectGeneration As GenerationObject, ByVal pDatabase As Database) As String

        '*********************************************************************
        '
        'Purpose:   This function constructs a string representing the event
        '           handlers for simple controls.
        '
        '*********************************************************************

        Dim oField As Field
        Dim oTypeObject As TypeObject
        Dim sOutput As New System.Text.StringBuilder

        For Each oField In pObjectGeneration.Fields
            ' Input-only fields that are neither boolean nor binary arrays (GUIDs only with
            ' ShowGUIDsinInterface) get a Control Event on the locate form; bit fields are left
            ' out by the boolean test.
            If oField.IsInputOnly = True AndAlso pObjectGeneration.FieldIsBool(oField.Type) = False AndAlso pObjectGeneration.IsBinaryArray(oField.Type) = False AndAlso (pObjectGeneration.FieldIsGUID(oField.Type) = False Or g_Settings.InterfaceGenerationOptions.ShowGUIDsinInterface = True) Then
                sOutput.Append(g_ViewFormTemplate.GetItem("Control Event"))
                ' Untyped or uniqueidentifier fields convert the control text from String to the
                ' field's type; typed fields use the TypeControlTextItem with the field's type
                ' class.
                If g_Settings.CodeGenerationOptions.UseTypes = False OrElse oField.Type = "uniqueidentifier" Then
                    sOutput.Replace("@@CONVERT", pObjectGeneration.GetConverter(g_ViewFormTemplate.GetItem("ControlTextItem"), "String", oField.Type))
                Else
                    sOutput.Replace("@@CONVERT", g_ViewFormTemplate.GetItem("TypeControlTextItem"))
                    oTypeObject = pDatabase.Types.FindType(oField.Name, oField.Table)
                    sOutput.Replace("@@TYPE", oTypeObject.Name)
                End If
                sOutput.Replace("@@CONTROLNAME", GetControlPrefix(oField, pDatabase) & oField.Name)
                sOutput.Replace("@@FIELD", oField.Name)
                sOutput.Replace("@@DATAOBJECT", pObjectGeneration.GetContextName(ContextNameEnum.DataObjectName))
            End If
        Next

        Return (sOutput.ToString)

    End Function
#End Region

End Class
