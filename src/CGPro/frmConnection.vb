' Collects database connection details in a dialog and hands the resulting connection string
' object and type name back to the main form. Initialise must run first: it stores the parent form
' and fills the database type list. Selecting the first item fires SelectedIndexChanged, which
' resets the fields through ChangeDatabaseType. The radio handlers enable or clear the credential
' boxes. OK validates the input, builds an SQL or Access connection string, writes it and the type
' name into frmMain's properties, then closes; Cancel closes without touching the parent.
Imports ConnectionString


Public Class frmConnection
    Inherits System.Windows.Forms.Form

#Region " Windows Form Designer generated code "

    Public Sub New()
        MyBase.New()
        'This call is required by the Windows Form Designer.
        InitializeComponent()
    End Sub

#End Region

#Region "Member Variables ..."

    Private moConnectionString As ConnectionString.ConnectionString
    Private moForm As frmMain

    Private msType As String

#End Region

#Region "Public Interface ..."

    ''' <summary>
    ''' Call this before the user can click OK, because btnOK_Click writes its results through
    ''' moForm.
    ''' </summary>
    Public Sub Initialise(ByRef oParentForm As frmMain)

        'Store a reference to the parent form
        moForm = oParentForm

        cboDatabaseTypes.Items.Add("MSSQL")

        ' Setting SelectedIndex raises SelectedIndexChanged, so ChangeDatabaseType runs here and
        ' clears the server and database text boxes.
        cboDatabaseTypes.SelectedIndex = 0

    End Sub

#End Region

#Region "Event Handlers ..."

    Private Sub radTrusted_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles radTrusted.CheckedChanged

        ' Trusted authentication wipes and disables the credential boxes; choosing radSupplied
        ' again re-enables them but leaves them empty.
        If sender.Checked Then
            txtUserName.Text = ""
            txtUserName.Enabled = False
            txtPassword.Text = ""
            txtPassword.Enabled = False
        End If

    End Sub

    Private Sub radSupplied_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles radSupplied.CheckedChanged

        If sender.Checked Then
            txtUserName.Enabled = True
            txtPassword.Enabled = True
        End If

    End Sub

    ''' <summary>
    ''' The Browse button is visible only for Access, and the chosen file path goes into txtServer,
    ''' which the Access branch passes as its first argument.
    ''' </summary>
    Private Sub btnBrowse_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnBrowse.Click

        Dim oOpenFileDialog As New System.Windows.Forms.OpenFileDialog
        Dim oResult As DialogResult

        With oOpenFileDialog

            .AddExtension = True
            .CheckFileExists = True
            .CheckPathExists = True
            .DefaultExt = ".mdb"
            .DereferenceLinks = True
            .Multiselect = False

        End With

        oResult = oOpenFileDialog.ShowDialog()

        If oResult = DialogResult.OK Then
            txtServer.Text = oOpenFileDialog.FileName
        End If

    End Sub

    Private Sub btnCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnCancel.Click

        ' Only the local results are cleared; the parent's ConnectionString and ConnectionType are
        ' assigned only in btnOK_Click, so they keep their old values.
        moConnectionString = Nothing
        msType = Nothing
        Me.Close()

    End Sub

    Private Sub btnOK_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnOK.Click

        Dim eConnectionType As ConnectionString.ConnectionType

        Dim sPassword As String
        Dim sUserName As String

        ' If neither radio is checked, the type is NotSet, and the user name and password stay
        ' Nothing.
        If radTrusted.Checked = True Then
            eConnectionType = ConnectionString.ConnectionType.Trusted
        ElseIf radSupplied.Checked = True Then

            eConnectionType = ConnectionString.ConnectionType.Supplied

            ' Each failed check exits silently and leaves the dialog open with no message.
            If txtUserName.Text.Trim = "" Then Exit Sub

            sUserName = txtUserName.Text.Trim
            sPassword = txtPassword.Text.Trim

        Else
            eConnectionType = ConnectionString.ConnectionType.NotSet
        End If

        If txtServer.Text.Trim = "" Then Exit Sub

        ' Example: with MSSQL, server "srv1" and database "db", an SQLConnectionString is built
        ' and msType becomes "MSSQL"; a blank database exits before anything is assigned.
        Select Case cboDatabaseTypes.SelectedItem
            Case "MSSQL"
                If txtDatabase.Text = "" Then Exit Sub
                moConnectionString = New ConnectionString.SQLConnectionString(txtServer.Text, txtDatabase.Text, eConnectionType, sUserName, sPassword)
                msType = "MSSQL"

            Case "Access"
                moConnectionString = New ConnectionString.AccessConnectionString(txtServer.Text, eConnectionType, sUserName, sPassword)
                msType = "Access"

            Case "Else"
                msType = "Oracle"

        End Select

        ' If the selected item matches no case, both fields keep what they held before (Nothing on
        ' first use), and those values are still passed to the parent.
        moForm.ConnectionString = moConnectionString
        moForm.ConnectionType = msType

        Me.Close()

    End Sub

    Private Sub cboDatabaseTypes_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cboDatabaseTypes.SelectedIndexChanged

        ChangeDatabaseType()

    End Sub

#End Region

#Region "Private Methods ..."

    ''' <summary>
    ''' Both text boxes are always cleared, so a value entered for one database type does not carry
    ''' over to another.
    ''' </summary>
    Private Sub ChangeDatabaseType()


        If cboDatabaseTypes.SelectedItem = "Access" Then
            lblServer.Text = "Database"
            lblDatabase.Visible = False
            txtDatabase.Visible = False
            txtServer.Text = ""
            txtDatabase.Text = ""
            btnBrowse.Visible = True
        Else
            lblServer.Text = "Server"
            lblDatabase.Visible = True
            txtServer.Text = ""
            txtDatabase.Text = ""
            txtDatabase.Visible = True
            btnBrowse.Visible = False
        End If


    End Sub

    Private Sub frmConnection_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' Enter triggers OK and Escape triggers Cancel.
        Me.AcceptButton = Me.btnOK
        Me.CancelButton = Me.btnCancel

    End Sub

#End Region

End Class
