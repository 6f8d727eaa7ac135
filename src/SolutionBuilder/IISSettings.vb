' Lets the user pick an IIS web site on a named server and create a virtual directory there for a
' folder path given by the caller. The constructor stores the directory name and physical path,
' then fills the site list from the server's W3SVC entry. Leaving the server box refreshes that
' list. Create turns the chosen site description back into its numeric site ID and passes it, with
' the checkbox options, to IISManager.CreateVDir. Callers set IISTitle before the form loads and
' read DirectoryLocation after it closes; it stays empty unless creation returned a non-empty
' result.
Imports SolutionBuilder.IISMgrAddin

Public Class IISSettings

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

    ''' <summary>
    ''' Holds the last name accepted from the name box, which is restored when the box is left
    ''' blank.
    ''' </summary>
    Dim m_strVirtualDirectory As String = ""
    Dim m_strIISPath As String = ""
    Dim m_strDirectory As String = ""
    Dim m_strDirectoryLocation As String = ""
    Dim m_strTitle As String = ""


    Public ReadOnly Property DirectoryLocation() As String
        Get
            Return m_strDirectoryLocation
        End Get
    End Property

    Public WriteOnly Property IISTitle() As String
        Set(ByVal Value As String)
            m_strTitle = Value
        End Set
    End Property

    Public Sub New(ByVal VDirectory As String, ByVal Path As String)
        MyBase.New()
        InitializeComponent()

        m_strVirtualDirectory = VDirectory
        m_strIISPath = Path

        txtVirtualDirectory.Text = m_strVirtualDirectory

        PopulateSiteList(txtServer.Text)

    End Sub

    Private Sub PopulateSiteList(ByVal ServerName As String)
        Dim r As System.DirectoryServices.DirectoryEntry
        Dim d As System.DirectoryServices.DirectoryEntry
        ' Each W3SVC child with a numeric name is treated as a site. The list shows its
        ' ServerComment, so GetSiteIndex must match on that same property.
        d = New System.DirectoryServices.DirectoryEntry("IIS://" & ServerName & "/W3SVC")

        cboSite.Items.Clear()
        For Each r In d.Children
            If IsNumeric(r.Name) Then
                cboSite.Items.Add(r.Properties("ServerComment").Value)
            End If
        Next r

        ' Selecting the first entry gives SelectedItem a value when Create is pressed.
        If cboSite.Items.Count > 0 Then
            cboSite.SelectedIndex = 0
        End If

    End Sub

    Private Function GetSiteIndex(ByVal ServerName As String, ByVal SiteName As String) As Integer

        Dim oDirectory As System.DirectoryServices.DirectoryEntry
        Dim oChild As System.DirectoryServices.DirectoryEntry
        oDirectory = New System.DirectoryServices.DirectoryEntry("IIS://" & ServerName & "/W3SVC")

        ' The first site whose ServerComment equals SiteName wins, so duplicate descriptions
        ' resolve to whichever is enumerated first. For example, a child named 3 with a matching
        ' comment returns 3, and no match returns -1.
        For Each oChild In oDirectory.Children
            If IsNumeric(oChild.Name) Then
                If oChild.Properties("ServerComment").Value = SiteName Then
                    Return CInt(oChild.Name)
                End If
            End If
        Next

        Return -1
    End Function

    Private Function CreateIISFolder() As String
        Dim i As Integer
        Dim oIISManager As IISManager

        oIISManager = New IISManager(txtServer.Text)
        i = GetSiteIndex(txtServer.Text, CStr(cboSite.SelectedItem))
        ' With no matching site the function ends without a Return and yields Nothing, which VB's
        ' string = treats as equal to "", so btnCreate_Click shows its failure message.
        If i > -1 Then
            Return oIISManager.CreateVDir(CStr(cboSite.SelectedItem), m_strVirtualDirectory, m_strIISPath, chkRoot.Checked, chkRead.Checked, chkWrite.Checked, chkExecute.Checked, chkNTML.Checked, chkDefaultDoc.Checked, chkBrowsing.Checked, i, chkScript.Checked)
        End If
    End Function

    Private Sub txtServer_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtServer.LostFocus
        txtServer.Text = txtServer.Text.Trim

        ' A blank server name falls back to LocalHost.
        If txtServer.Text = "" Then
            QuickFill()
        End If

        ' A server that cannot be reached lists no sites; Create then reports the failure.
        Try
            PopulateSiteList(txtServer.Text)
        Catch ex As Exception
            cboSite.Items.Clear()
        End Try
    End Sub

    Private Sub btnCreate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCreate.Click
        Dim s As String
        Dim ex2 As Exception

        ' Enter presses this button without the name box losing focus, so its name is taken here.
        txtVirtualDirectory_LostFocus(txtVirtualDirectory, EventArgs.Empty)
        Me.Cursor = System.Windows.Forms.Cursors.WaitCursor
        ' DoEvents lets the wait cursor paint before the blocking IIS call.
        System.Windows.Forms.Application.DoEvents()

        Try
            s = CreateIISFolder()
            System.Windows.Forms.Application.DoEvents()
            ' The form closes only on a non-empty result; otherwise it stays open so the user can
            ' change settings and retry.
            If s = "" Then
                MsgBox("The virtual folder could not be created.  This may be due to your security settings on the server", MsgBoxStyle.Exclamation)
            Else
                m_strDirectoryLocation = s
                Me.Close()
            End If
        Catch ex2
            MsgBox("The virtual folder could not be created.  This may be due to your security settings on the server", MsgBoxStyle.Exclamation)
            m_strDirectoryLocation = ""
        End Try
        System.Windows.Forms.Application.DoEvents()
        Me.Cursor = System.Windows.Forms.Cursors.Default
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Me.Close()
    End Sub

    Private Sub txtVirtualDirectory_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtVirtualDirectory.LostFocus
        txtVirtualDirectory.Text = txtVirtualDirectory.Text.Trim
        ' Blanking the box restores the previously accepted name instead of leaving it empty.
        If txtVirtualDirectory.Text = "" Then
            txtVirtualDirectory.Text = m_strVirtualDirectory
        End If

        m_strVirtualDirectory = txtVirtualDirectory.Text
    End Sub

    Private Sub IISSettings_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.AcceptButton = btnCreate
        Me.CancelButton = btnCancel
        Me.Text = m_strTitle
        ' Sets the server box to LocalHost; the site list is rebuilt from it when that box loses
        ' focus.
        QuickFill()
    End Sub

    Private Sub QuickFill()
        txtServer.Text = "LocalHost"
    End Sub

End Class
