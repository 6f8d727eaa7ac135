Partial Class frmConnection
#Region "Windows Form Designer generated code "
	'Form overrides dispose to clean up the component list.
	Protected Overloads Overrides Sub Dispose(ByVal Disposing As Boolean)
        If Disposing Then
            If Not components Is Nothing Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(Disposing)
    End Sub
	'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer
	'NOTE: The following procedure is required by the Windows Form Designer
	'It can be modified using the Windows Form Designer.
	'Do not modify it using the code editor.
	'DO NOT PUT CODE IN InitializeComponent
	Friend WithEvents grpLocation As System.Windows.Forms.GroupBox
	Friend WithEvents txtServer As System.Windows.Forms.TextBox
	Friend WithEvents txtDatabase As System.Windows.Forms.TextBox
    Friend WithEvents btnBrowse As System.Windows.Forms.Button
	Friend WithEvents grpSecurity As System.Windows.Forms.GroupBox
	Friend WithEvents radSupplied As System.Windows.Forms.RadioButton
    Friend WithEvents radTrusted As System.Windows.Forms.RadioButton
    Friend WithEvents txtUserName As System.Windows.Forms.TextBox
	Friend WithEvents txtPassword As System.Windows.Forms.TextBox
	Friend WithEvents lblServer As System.Windows.Forms.Label
	Friend WithEvents lblDatabase As System.Windows.Forms.Label
	Friend WithEvents btnOK As System.Windows.Forms.Button
	Friend WithEvents btnCancel As System.Windows.Forms.Button
	Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents cboDatabaseTypes As System.Windows.Forms.ComboBox
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
		Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(frmConnection))
        Me.grpLocation = New System.Windows.Forms.GroupBox
        Me.cboDatabaseTypes = New System.Windows.Forms.ComboBox
        Me.Label1 = New System.Windows.Forms.Label
        Me.lblDatabase = New System.Windows.Forms.Label
        Me.lblServer = New System.Windows.Forms.Label
        Me.btnBrowse = New System.Windows.Forms.Button
        Me.txtDatabase = New System.Windows.Forms.TextBox
        Me.txtServer = New System.Windows.Forms.TextBox
        Me.grpSecurity = New System.Windows.Forms.GroupBox
        Me.txtPassword = New System.Windows.Forms.TextBox
        Me.txtUserName = New System.Windows.Forms.TextBox
        Me.radTrusted = New System.Windows.Forms.RadioButton
        Me.radSupplied = New System.Windows.Forms.RadioButton
        Me.btnOK = New System.Windows.Forms.Button
        Me.btnCancel = New System.Windows.Forms.Button
        Me.grpLocation.SuspendLayout()
        Me.grpSecurity.SuspendLayout()
        Me.SuspendLayout()
        '
        'grpLocation
        '
        Me.grpLocation.Controls.Add(Me.cboDatabaseTypes)
        Me.grpLocation.Controls.Add(Me.Label1)
        Me.grpLocation.Controls.Add(Me.lblDatabase)
        Me.grpLocation.Controls.Add(Me.lblServer)
        Me.grpLocation.Controls.Add(Me.btnBrowse)
        Me.grpLocation.Controls.Add(Me.txtDatabase)
        Me.grpLocation.Controls.Add(Me.txtServer)
        Me.grpLocation.Location = New System.Drawing.Point(8, 16)
        Me.grpLocation.Name = "grpLocation"
        Me.grpLocation.Size = New System.Drawing.Size(360, 104)
        Me.grpLocation.TabIndex = 1
        Me.grpLocation.TabStop = False
        Me.grpLocation.Text = "Location"
        '
        'cboDatabaseTypes
        '
        Me.cboDatabaseTypes.Location = New System.Drawing.Point(104, 72)
        Me.cboDatabaseTypes.Name = "cboDatabaseTypes"
        Me.cboDatabaseTypes.Size = New System.Drawing.Size(160, 21)
        Me.cboDatabaseTypes.TabIndex = 7
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(8, 72)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(88, 23)
        Me.Label1.TabIndex = 6
        Me.Label1.Text = "Database Type"
        '
        'lblDatabase
        '
        Me.lblDatabase.Location = New System.Drawing.Point(8, 48)
        Me.lblDatabase.Name = "lblDatabase"
        Me.lblDatabase.Size = New System.Drawing.Size(88, 23)
        Me.lblDatabase.TabIndex = 4
        Me.lblDatabase.Text = "Database"
        '
        'lblServer
        '
        Me.lblServer.Location = New System.Drawing.Point(8, 24)
        Me.lblServer.Name = "lblServer"
        Me.lblServer.Size = New System.Drawing.Size(88, 16)
        Me.lblServer.TabIndex = 3
        Me.lblServer.Text = "Server"
        '
        'btnBrowse
        '
        Me.btnBrowse.Location = New System.Drawing.Point(272, 24)
        Me.btnBrowse.Name = "btnBrowse"
        Me.btnBrowse.TabIndex = 1
        Me.btnBrowse.Text = "Browse"
        Me.btnBrowse.Visible = False
        '
        'txtDatabase
        '
        Me.txtDatabase.Location = New System.Drawing.Point(104, 48)
        Me.txtDatabase.Name = "txtDatabase"
        Me.txtDatabase.Size = New System.Drawing.Size(160, 20)
        Me.txtDatabase.TabIndex = 2
        Me.txtDatabase.Text = ""
        '
        'txtServer
        '
        Me.txtServer.Location = New System.Drawing.Point(104, 24)
        Me.txtServer.Name = "txtServer"
        Me.txtServer.Size = New System.Drawing.Size(160, 20)
        Me.txtServer.TabIndex = 0
        Me.txtServer.Text = ""
        '
        'grpSecurity
        '
        Me.grpSecurity.Controls.Add(Me.txtPassword)
        Me.grpSecurity.Controls.Add(Me.txtUserName)
        Me.grpSecurity.Controls.Add(Me.radTrusted)
        Me.grpSecurity.Controls.Add(Me.radSupplied)
        Me.grpSecurity.Location = New System.Drawing.Point(8, 128)
        Me.grpSecurity.Name = "grpSecurity"
        Me.grpSecurity.Size = New System.Drawing.Size(360, 152)
        Me.grpSecurity.TabIndex = 2
        Me.grpSecurity.TabStop = False
        Me.grpSecurity.Text = "Security"
        '
        'txtPassword
        '
        Me.txtPassword.Enabled = False
        Me.txtPassword.Location = New System.Drawing.Point(104, 96)
        Me.txtPassword.Name = "txtPassword"
        Me.txtPassword.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.txtPassword.Size = New System.Drawing.Size(160, 20)
        Me.txtPassword.TabIndex = 8
        Me.txtPassword.Text = ""
        '
        'txtUserName
        '
        Me.txtUserName.Enabled = False
        Me.txtUserName.Location = New System.Drawing.Point(104, 72)
        Me.txtUserName.Name = "txtUserName"
        Me.txtUserName.Size = New System.Drawing.Size(160, 20)
        Me.txtUserName.TabIndex = 7
        Me.txtUserName.Text = ""
        '
        'radTrusted
        '
        Me.radTrusted.Checked = True
        Me.radTrusted.Location = New System.Drawing.Point(16, 24)
        Me.radTrusted.Name = "radTrusted"
        Me.radTrusted.TabIndex = 4
        Me.radTrusted.TabStop = True
        Me.radTrusted.Text = "Trusted"
        '
        'radSupplied
        '
        Me.radSupplied.Location = New System.Drawing.Point(16, 48)
        Me.radSupplied.Name = "radSupplied"
        Me.radSupplied.TabIndex = 5
        Me.radSupplied.Text = "Supplied"
        '
        'btnOK
        '
        Me.btnOK.Location = New System.Drawing.Point(208, 288)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.TabIndex = 3
        Me.btnOK.Text = "OK"
        '
        'btnCancel
        '
        Me.btnCancel.Location = New System.Drawing.Point(288, 288)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.TabIndex = 4
        Me.btnCancel.Text = "Cancel"
        '
        'frmConnection
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(368, 317)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.grpSecurity)
        Me.Controls.Add(Me.grpLocation)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "frmConnection"
        Me.ShowInTaskbar = False
        Me.Text = "Connection"
        Me.grpLocation.ResumeLayout(False)
        Me.grpSecurity.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
#End Region
End Class
