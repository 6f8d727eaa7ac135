Imports System.Management
Imports System.Web.Services
Imports AddinsDLL.AddIns
Imports ServersDLL.DataLayer
Imports System.IO
Imports CGSecurity
Imports System.Text
Imports ZalraNex.ZalraNex
Imports GeneratorOptions.GeneratorOptions
Imports AddinsDLL

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form
#Region " Windows Form Designer generated code "

#End Region


#Region " Variable Section "


#End Region

    Private Sub LoadMenuFromXML()
        Dim oMenu As MainMenu = New MainMenu
        Dim oButton As ToolBarButton
        Dim iMenus As Integer
        Dim iRows As Integer
        Dim iTables As Integer
        ' Starts at 5 because the three basic buttons fill image indexes 0 to 5. Each add-in
        ' button adds a pair, so the first one's images land at 6 and 7, iButtonImages becomes 7,
        ' and the button uses 6, its colour image.
        Dim iButtonImages As Integer = 5
        Dim oDataTable As DataTable
        Dim oDataRow As DataRow
        Dim aKeySplit As String()
        Dim MenuItems As MenuItem()

        Dim oBackColor As New System.Drawing.Color
        ' This colour is the transparency mask for every toolbar image, so pixels of exactly this
        ' colour are not drawn.
        oBackColor = System.Drawing.Color.FromArgb(253, 67, 176)

        Try      'Get the menu information.
            Dim MenuFile As StreamReader
            Dim oEncoder As Encoding
            Dim sReadFile As String

            moMenuDataSet = New DataSet

            tlbMain.Buttons.Clear()
            mnuBuild.MenuItems.Clear()

            ' Add toolbar buttons
            SetupBasicToolbar(Application.StartupPath & "\Icons\open.bmp", Application.StartupPath & "\Icons\opendisabled.bmp", 0, "Open a project", "openproject")
            SetupBasicToolbar(Application.StartupPath & "\Icons\save.bmp", Application.StartupPath & "\Icons\savedisabled.bmp", 2, "Save your CG Pro project", "saveproject")
            SetupBasicToolbar(Application.StartupPath & "\Icons\save all.bmp", Application.StartupPath & "\Icons\savealldisabled.bmp", 4, "Save your generated solution", "saveallprojects")

            ' Add the separator between toolbars
            oButton = New ToolBarButton
            oButton.Style = ToolBarButtonStyle.Separator
            tlbMain.Buttons.Add(oButton)

            'Get the equivalent data in the dataset.  
            If Not File.Exists(System.Environment.GetFolderPath(System.Environment.SpecialFolder.CommonApplicationData) & "\CGPro\Menu.xml") Then
                Return
            Else
                MenuFile = New StreamReader(System.Environment.GetFolderPath(System.Environment.SpecialFolder.CommonApplicationData) & "\CGPro\Menu.xml")
                sReadFile = MenuFile.ReadToEnd
                MenuFile.Close()
                Dim oActivation As Activation
                Dim oLickey As LicenseKey = Nothing

                Try
                    oLickey = New LicenseKey(sReadFile)
                Catch ex As Exception

                End Try

                oActivation = New Activation

                ' The licence is tied to this machine's processor ID and serial number. A key that
                ' failed to parse is treated the same as a mismatch.
                If oLickey Is Nothing OrElse oLickey.ProcessorID <> oActivation.ProcessorID OrElse oLickey.SerialNo <> oActivation.SerialNo Then
                    MsgBox("The License key is invalid")
                    Try
                        IO.File.Delete(System.Environment.GetFolderPath(System.Environment.SpecialFolder.CommonApplicationData) & "\CGPro\Menu.xml")
                    Catch ex As Exception

                    End Try
                    ' Application.Exit does not stop this method, so Exit Sub is still needed to
                    ' skip loading the menu. Posted, so a form still in its Load ends after it: Mono
                    ' fails to show a main form with a menu that Exit closed during its Load.
                    BeginInvoke(New MethodInvoker(AddressOf Application.Exit))
                    Exit Sub

                End If

                Dim osecurity As Security.SecurityClass = New Security.SecurityClass
                ' The menu XML is the decrypted payload of the licence key, not the raw file
                ' contents.
                sReadFile = osecurity.Decrypt(oLickey.Key)
                Dim oXMLDoc As New Xml.XmlDocument
                oXMLDoc.LoadXml(sReadFile)

                Dim sReader As New StringReader(oXMLDoc.InnerXml)
                oEncoder = New System.Text.UnicodeEncoding

                moMenuDataSet.ReadXml(sReader)
            End If

            If moMenuDataSet.Tables.Count < 1 Then
                Exit Sub
            Else
                ReDim MenuItems(moMenuDataSet.Tables.Count - 1)

                For iTables = 0 To moMenuDataSet.Tables.Count - 1
                    oDataTable = moMenuDataSet.Tables(iTables)

                    For iRows = 0 To oDataTable.Rows.Count - 1
                        oDataRow = oDataTable.Rows(iRows)
                        mnuBuild.MenuItems.Add(New MenuItem((oDataRow("MENUITEM")), AddressOf HandleMenu))

                        ' An empty KEY leaves the menu item disabled.
                        If Not oDataRow("KEY") = "" Then        '' For the instance where CGEntityInterfaces is being used as a side by side product, not as an addin or an old style addin.
                            aKeySplit = Split(oDataRow("KEY"), ",")
                            Try
                                ' Only the last comma-separated key decides whether the item is
                                ' enabled. Any failure building the licence disables it.
                                Dim oLicense As New AddinsDLL.Support(aKeySplit(aKeySplit.Length - 1), "")
                                mnuBuild.MenuItems(iRows).Enabled = Not oLicense.Expired
                            Catch ex As Exception
                                mnuBuild.MenuItems(iRows).Enabled = False
                            End Try
                        Else
                            mnuBuild.MenuItems(iRows).Enabled = False
                        End If


                        ' SHORTCUT must be a Shortcut enum name. Otherwise Parse throws, and the
                        ' outer Catch stops loading all remaining menu rows.
                        mnuBuild.MenuItems(iRows).Shortcut = DirectCast([Enum].Parse(GetType(Shortcut), oDataRow("SHORTCUT")), Shortcut)
                        mnuBuild.MenuItems(iRows).ShowShortcut = True

                        If Not oDataRow("SHOWINTOOLBAR") = False Then
                            If oDataRow("IMAGE") IsNot Nothing AndAlso Not oDataRow("IMAGE") = "" AndAlso File.Exists(oDataRow("IMAGE")) AndAlso _
                                     oDataRow("GREYIMAGE") IsNot Nothing AndAlso Not oDataRow("GREYIMAGE") = "" AndAlso File.Exists(oDataRow("GREYIMAGE")) Then
                                Dim oButtonImage As System.Drawing.Image = System.Drawing.Image.FromFile(oDataRow("IMAGE"))
                                imlMain.Images.Add(oButtonImage, oBackColor)

                                oButtonImage = System.Drawing.Image.FromFile(oDataRow("GREYIMAGE"))
                                imlMain.Images.Add(oButtonImage, oBackColor)
                                iButtonImages += 2

                                oButton = New ToolBarButton
                                oButton.ToolTipText = oDataRow("MENUITEM")
                                ' This keeps the same comma lists that HandleMenu splits, so
                                ' DLLNAME and ACTION may each hold several entries.
                                oButton.Tag = oDataRow("DLLNAME") + "," + oDataRow("ACTION")
                                ' Points at the colour image, which is the first and even entry of
                                ' the pair just added.
                                oButton.ImageIndex = iButtonImages - 1
                                tlbMain.Buttons.Add(oButton)
                            Else
                                ' Without both images the button shows its text and keeps
                                ' ImageIndex -1, so DisableButtons leaves it alone.
                                oButton = New ToolBarButton(oDataRow("MENUITEM"))
                                oButton.ToolTipText = oDataRow("MENUITEM")
                                oButton.Tag = oDataRow("DLLNAME") + "," + oDataRow("ACTION")
                                tlbMain.Buttons.Add(oButton)
                            End If
                        End If
                    Next
                Next

                tlbMain.ImageList = imlMain
            End If

        Catch ex As Exception
            ErrorWebService(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Position must equal the index the colour image gets in imlMain. The grey image goes to
    ''' Position + 1.
    ''' </summary>
    Private Sub SetupBasicToolbar(ByVal Path As String, ByVal GreyScalePath As String, ByVal Position As Integer, ByVal ToolTipText As String, ByVal TagString As String)
        Dim oBackColor As New System.Drawing.Color
        oBackColor = System.Drawing.Color.FromArgb(253, 67, 176)

        If File.Exists(Path) Then
            ' Read through a stream: Mono's Image.FromFile hands the path to libgdiplus, which
            ' does not map the backslash paths that the program's own file access maps.
            Dim oButtonImage As System.Drawing.Image = System.Drawing.Image.FromStream(File.OpenRead(Path))
            imlMain.Images.Add(oButtonImage, oBackColor)

            oButtonImage = System.Drawing.Image.FromStream(File.OpenRead(GreyScalePath))
            imlMain.Images.Add(oButtonImage, oBackColor)

            Dim oButton As ToolBarButton = New ToolBarButton
            oButton.ToolTipText = ToolTipText
            oButton.Tag = TagString
            oButton.ImageIndex = Position
            tlbMain.Buttons.Add(oButton)
        End If
    End Sub

    ''' <summary>
    ''' Images come in pairs: even indexes are normal images, odd indexes are grey. An Offset of 1
    ''' moves normal buttons to grey and -1 moves grey ones back. A button already in the target
    ''' state is skipped, so repeated calls do not drift. For example, save at 2 becomes 3, and
    ''' stays 3 on a second call.
    ''' </summary>
    Private Sub DisableButtons(ByVal Offset As Integer, ByVal LeaveOpen As Boolean)
        On Error Resume Next
        Dim oButton As ToolBarButton
        For Each oButton In tlbMain.Buttons
            If Not oButton.ImageIndex = -1 Then
                Select Case oButton.ImageIndex Mod 2 'Get the remainder
                    Case 0  'even
                        If Offset = 1 Then
                            If LeaveOpen Then
                                ' With LeaveOpen the open button is never switched, so a project
                                ' can still be opened.
                                If Not oButton.Tag = "openproject" Then
                                    oButton.ImageIndex += Offset
                                End If
                            Else
                                oButton.ImageIndex += Offset
                            End If

                        End If
                    Case Else   'odd
                        If Offset = -1 Then
                            If LeaveOpen Then
                                If Not oButton.Tag = "openproject" Then
                                    oButton.ImageIndex += Offset
                                End If
                            Else
                                oButton.ImageIndex += Offset
                            End If
                        End If
                End Select
            End If
        Next
    End Sub

    Private Sub HandleMenu(ByVal sender As Object, ByVal e As System.EventArgs)
        Try
            Dim oNextDataTable As DataTable
            Dim oNextDataRow As DataRow
            Dim oMenuItem As MenuItem
            Dim aDll As String()
            Dim aAction As String()
            Dim aKey As String()
            Dim iAction As Integer

            Try
                ' A language must be chosen before anything is disabled or generated.
                If moGenerateOptions.Language = "" Then
                    Throw New ApplicationException("No language selected")
                End If

                DisableInterface(Nothing)             'Disable the interface before we start generating
                HideOrShowMenu(False, False)

                ' Lets the disabled interface repaint before a long generation run on the UI
                ' thread.
                Application.DoEvents()

                If Not utTree.Nodes(0) Is Nothing AndAlso HasCheckedNodes(utTree.Nodes(0)) Then
                    oMenuItem = CType(sender, MenuItem)
                    ShowNag()
                    ' The first row whose MENUITEM equals the clicked text is used, so menu texts
                    ' must be unique.
                    For Each oNextDataTable In moMenuDataSet.Tables  ' Look through the tables
                        For Each oNextDataRow In oNextDataTable.Rows ' Look through the rows

                            ' If you find a row that matches the menu item selected

                            If oNextDataRow("MENUITEM") = oMenuItem.Text Then
                                '** At a minimum you need both the DLL and the Action to be pointing to something

                                aDll = Split(oNextDataRow("DLLNAME"), ",")
                                aAction = Split(oNextDataRow("ACTION"), ",")
                                aKey = Split(oNextDataRow("KEY"), ",")

                                ' DLLNAME, ACTION and KEY are parallel lists. If their lengths
                                ' differ, nothing is generated.
                                If Not aDll.Length = aAction.Length OrElse Not aDll.Length = aKey.Length Then 'all actions need dlls 
                                    ' Exit For leaves only the row loop. The table loop still goes
                                    ' on to later tables.
                                    Exit For        '' The three arrays need to be the same length
                                Else
                                    moWorkingServers = Nothing
                                    ' Keeps a copy of the options as they were when this run
                                    ' started.
                                    moSavingOptions = moGenerateOptions.Clone()

                                    For iAction = 0 To aDll.Length - 1 'the same as length of aAction

                                        ' Each ACTION entry must convert to Integer, or the Catch
                                        ' below reports it. A False result stops the remaining
                                        ' actions.
                                        If Not Generate(aDll(iAction), CType(aAction(iAction), Integer), aKey(iAction)) Then            'Generate
                                            ' The Finally block still runs, so the interface is
                                            ' re-enabled.
                                            Exit Sub
                                        End If
                                    Next
                                    Exit For        '' Once completed all actions in the dll we are generating 
                                End If
                            End If
                        Next
                    Next
                Else
                    MsgBox("You have not selected any object to use when generating code.  Please select at least one database object before proceeding", MsgBoxStyle.Information)
                End If
            Catch ex As ApplicationException
                ErrorWebService(ex)
            Catch ex As Exception
                ErrorWebService(ex)
            End Try

        Finally

            HideOrShowMenu(True, False)
            EnableInterface(Nothing)                'Enable the interface on failure or success
            Application.DoEvents()
        End Try

    End Sub


    ''' <summary>
    ''' Binds handlers by method name. Each of the five names must exist here with a signature
    ''' matching the add-in's event type. If one is missing or differs, the Catch leaves the events
    ''' after it unbound.
    ''' </summary>
    Private Sub CreateHandlers(ByVal oTypeObject As System.Type)
        Try
            ' Return info for the ReportMessage event.
            ReportMessageInfo = oTypeObject.GetEvent("ReportMessage")

            ' Bind the ReportMessageHandler method to the ReportMessage event
            ' of the addin object that the user selected from the menu.
            RMHandler = [Delegate].CreateDelegate(ReportMessageInfo.EventHandlerType, _
                Me, "ReportMessageHandler")

            ' Register the event handler with the addin object.
            ReportMessageInfo.AddEventHandler(oAddin, RMHandler)

            ' Return info for the ReportProgress event.
            ReportProgressInfo = oTypeObject.GetEvent("ReportProgress")

            ' Create an event handler and bind the ReportProgressHandler method
            ' to the ReportProgress event of the addin object.
            RPHandler = [Delegate].CreateDelegate(ReportProgressInfo.EventHandlerType, _
                Me, "ReportProgressHandler")

            ' Register the event handler with the addin object.
            ReportProgressInfo.AddEventHandler(oAddin, RPHandler)

            ' Create an event handler and bind the ShowWindowHandler method
            ' to the ShowWindow event of the addin object.
            ShowWindowInfo = oTypeObject.GetEvent("ShowWindow")

            SWHandler = [Delegate].CreateDelegate(ShowWindowInfo.EventHandlerType, _
                Me, "ShowWindowHandler")

            ' Register the event handler with the addin object.
            ShowWindowInfo.AddEventHandler(oAddin, SWHandler)


            ' Create an event handler and bind the FinishedHandler method
            ' to the Finished event of the addin object.
            FinishedInfo = oTypeObject.GetEvent("Finished")

            FinHandler = [Delegate].CreateDelegate(FinishedInfo.EventHandlerType, _
                Me, "FinishedHandler")

            ' Register the event handler with the addin object.
            FinishedInfo.AddEventHandler(oAddin, FinHandler)

            ' Create an event handler and bind the ReportErrorHandler method
            ' to the ReportError event of the addin object.
            ErrorInfo = oTypeObject.GetEvent("ReportError")

            ErrorHandler = [Delegate].CreateDelegate(ErrorInfo.EventHandlerType, _
                Me, "ReportErrorHandler")

            ' Register the event handler with the addin object.
            ErrorInfo.AddEventHandler(oAddin, ErrorHandler)
        Catch ex As Exception
            ErrorWebService(ex)
        End Try
    End Sub

    Private Sub ReportProgressHandler(ByVal pCurrent As Integer)
        pgbProgress.Visible = True
        ' pCurrent must lie within the progress bar's minimum and maximum.
        pgbProgress.Value = pCurrent
        ' Events arrive during a long run on the UI thread, so the progress bar and label repaint
        ' only through DoEvents.
        Application.DoEvents()
    End Sub

    Private Sub ReportMessageHandler(ByVal pMessage As String)
        lblMessage.Text = pMessage
        Application.DoEvents()
    End Sub

    Private Sub ReportErrorHandler(ByVal ex As Exception)
        ErrorWebService(ex)
    End Sub

    ''' <summary>
    ''' oServers must be a ServerCollection. If the cast fails, the Catch skips removing the
    ''' handlers.
    ''' </summary>
    Private Sub FinishedHandler(ByVal oServers As Object)
        Try
            lblMessage.Text = "Finished Processing"
            moWorkingServers = CType(oServers, ServerCollection)

            pgbProgress.Visible = False

            ' Must run before oAddin is cleared, because removal needs the same add-in instance.
            RemoveHandlers()

            oAddin = Nothing
        Catch ex As Exception
            ErrorWebService(ex)
        End Try
    End Sub

    Private Sub ShowWindowHandler(ByVal pForm As Form)
        Try
            ' Requires this form to be an MDI container.
            pForm.MdiParent = Me
            pForm.Show()
            pForm.Top = 0
            pForm.Left = 0
            pForm.WindowState = FormWindowState.Maximized
        Catch ex As Exception
            ErrorWebService(ex)
        End Try
    End Sub

    Private Sub RemoveHandlers()
        ' Keeps going after a failed removal, for example when an event was never bound, so the
        ' remaining handlers are still detached.
        On Error Resume Next
        ReportMessageInfo.RemoveEventHandler(oAddin, RMHandler)

        ReportProgressInfo.RemoveEventHandler(oAddin, RPHandler)

        ShowWindowInfo.RemoveEventHandler(oAddin, SWHandler)

        FinishedInfo.RemoveEventHandler(oAddin, FinHandler)

        ErrorInfo.RemoveEventHandler(oAddin, ErrorHandler)
    End Sub

    ''' <summary>
    ''' A checked node is added as a whole and its children are not searched. Only the subtrees of
    ''' unchecked nodes are searched for checked descendants.
    ''' </summary>
    Private Sub AddCheckedNodes(ByVal oNode As Infragistics.Win.UltraWinTree.UltraTreeNode)
        Dim oChild As Infragistics.Win.UltraWinTree.UltraTreeNode
        With oNode
            If .CheckedState = CheckState.Checked Then
                AddToCollection(oNode)
            Else
                Dim Enumerator As Infragistics.Win.UltraWinTree.NodeEnumerator = oNode.Nodes.GetEnumerator
                While Enumerator.MoveNext()
                    oChild = Enumerator.Current
                    AddCheckedNodes(oChild)
                End While
            End If
        End With
    End Sub
  
End Class
