Partial Public Class IISSettings
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    Friend WithEvents txtServer As System.Windows.Forms.TextBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents cboSite As System.Windows.Forms.ComboBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents grpProperties As System.Windows.Forms.GroupBox
    Friend WithEvents chkScript As System.Windows.Forms.CheckBox
    Friend WithEvents chkRead As System.Windows.Forms.CheckBox
    Friend WithEvents chkWrite As System.Windows.Forms.CheckBox
    Friend WithEvents chkBrowsing As System.Windows.Forms.CheckBox
    Friend WithEvents chkDefaultDoc As System.Windows.Forms.CheckBox
    Friend WithEvents chkNTML As System.Windows.Forms.CheckBox
    Friend WithEvents btnCreate As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents chkRoot As System.Windows.Forms.CheckBox
    Friend WithEvents chkExecute As System.Windows.Forms.CheckBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents txtVirtualDirectory As System.Windows.Forms.TextBox

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.txtServer = New System.Windows.Forms.TextBox
        Me.Label1 = New System.Windows.Forms.Label
        Me.cboSite = New System.Windows.Forms.ComboBox
        Me.Label2 = New System.Windows.Forms.Label
        Me.grpProperties = New System.Windows.Forms.GroupBox
        Me.chkExecute = New System.Windows.Forms.CheckBox
        Me.chkRoot = New System.Windows.Forms.CheckBox
        Me.chkNTML = New System.Windows.Forms.CheckBox
        Me.chkDefaultDoc = New System.Windows.Forms.CheckBox
        Me.chkBrowsing = New System.Windows.Forms.CheckBox
        Me.chkWrite = New System.Windows.Forms.CheckBox
        Me.chkRead = New System.Windows.Forms.CheckBox
        Me.chkScript = New System.Windows.Forms.CheckBox
        Me.btnCreate = New System.Windows.Forms.Button
        Me.btnCancel = New System.Windows.Forms.Button
        Me.Label3 = New System.Windows.Forms.Label
        Me.txtVirtualDirectory = New System.Windows.Forms.TextBox
        Me.grpProperties.SuspendLayout()
        Me.SuspendLayout()
        '
        'txtServer
        '
        Me.txtServer.Location = New System.Drawing.Point(96, 16)
        Me.txtServer.Name = "txtServer"
        Me.txtServer.Size = New System.Drawing.Size(120, 20)
        Me.txtServer.TabIndex = 0
        Me.txtServer.Text = "LocalHost"
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(56, 16)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(40, 16)
        Me.Label1.TabIndex = 1
        Me.Label1.Text = "Server"
        '
        'cboSite
        '
        Me.cboSite.Location = New System.Drawing.Point(96, 48)
        Me.cboSite.Name = "cboSite"
        Me.cboSite.Size = New System.Drawing.Size(121, 21)
        Me.cboSite.TabIndex = 1
        '
        'Label2
        '
        Me.Label2.Location = New System.Drawing.Point(64, 48)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(32, 16)
        Me.Label2.TabIndex = 3
        Me.Label2.Text = "Site"
        '
        'grpProperties
        '
        Me.grpProperties.Controls.Add(Me.chkExecute)
        Me.grpProperties.Controls.Add(Me.chkRoot)
        Me.grpProperties.Controls.Add(Me.chkNTML)
        Me.grpProperties.Controls.Add(Me.chkDefaultDoc)
        Me.grpProperties.Controls.Add(Me.chkBrowsing)
        Me.grpProperties.Controls.Add(Me.chkWrite)
        Me.grpProperties.Controls.Add(Me.chkRead)
        Me.grpProperties.Controls.Add(Me.chkScript)
        Me.grpProperties.Location = New System.Drawing.Point(8, 120)
        Me.grpProperties.Name = "grpProperties"
        Me.grpProperties.Size = New System.Drawing.Size(328, 120)
        Me.grpProperties.TabIndex = 3
        Me.grpProperties.TabStop = False
        Me.grpProperties.Text = "Directory Properties"
        '
        'chkExecute
        '
        Me.chkExecute.Location = New System.Drawing.Point(8, 88)
        Me.chkExecute.Name = "chkExecute"
        Me.chkExecute.TabIndex = 3
        Me.chkExecute.Text = "Execute"
        '
        'chkRoot
        '
        Me.chkRoot.Location = New System.Drawing.Point(160, 88)
        Me.chkRoot.Name = "chkRoot"
        Me.chkRoot.Size = New System.Drawing.Size(128, 24)
        Me.chkRoot.TabIndex = 7
        Me.chkRoot.Text = "Use Root Directory"
        '
        'chkNTML
        '
        Me.chkNTML.Checked = True
        Me.chkNTML.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkNTML.Location = New System.Drawing.Point(160, 64)
        Me.chkNTML.Name = "chkNTML"
        Me.chkNTML.Size = New System.Drawing.Size(144, 24)
        Me.chkNTML.TabIndex = 6
        Me.chkNTML.Text = "Integrated Security"
        '
        'chkDefaultDoc
        '
        Me.chkDefaultDoc.Checked = True
        Me.chkDefaultDoc.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkDefaultDoc.Location = New System.Drawing.Point(160, 40)
        Me.chkDefaultDoc.Name = "chkDefaultDoc"
        Me.chkDefaultDoc.Size = New System.Drawing.Size(152, 24)
        Me.chkDefaultDoc.TabIndex = 5
        Me.chkDefaultDoc.Text = "Enable Default Document"
        '
        'chkBrowsing
        '
        Me.chkBrowsing.Location = New System.Drawing.Point(160, 16)
        Me.chkBrowsing.Name = "chkBrowsing"
        Me.chkBrowsing.Size = New System.Drawing.Size(128, 24)
        Me.chkBrowsing.TabIndex = 4
        Me.chkBrowsing.Text = "Directory Browsing"
        '
        'chkWrite
        '
        Me.chkWrite.Location = New System.Drawing.Point(8, 64)
        Me.chkWrite.Name = "chkWrite"
        Me.chkWrite.TabIndex = 2
        Me.chkWrite.Text = "Write"
        '
        'chkRead
        '
        Me.chkRead.Checked = True
        Me.chkRead.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkRead.Location = New System.Drawing.Point(8, 40)
        Me.chkRead.Name = "chkRead"
        Me.chkRead.TabIndex = 1
        Me.chkRead.Text = "Read"
        '
        'chkScript
        '
        Me.chkScript.Location = New System.Drawing.Point(8, 16)
        Me.chkScript.Name = "chkScript"
        Me.chkScript.Size = New System.Drawing.Size(128, 24)
        Me.chkScript.TabIndex = 0
        Me.chkScript.Text = "Script source access"
        '
        'btnCreate
        '
        Me.btnCreate.Location = New System.Drawing.Point(8, 248)
        Me.btnCreate.Name = "btnCreate"
        Me.btnCreate.TabIndex = 4
        Me.btnCreate.Text = "&Create"
        '
        'btnCancel
        '
        Me.btnCancel.Location = New System.Drawing.Point(264, 248)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.TabIndex = 5
        Me.btnCancel.Text = "C&ancel"
        '
        'Label3
        '
        Me.Label3.Location = New System.Drawing.Point(8, 80)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(88, 24)
        Me.Label3.TabIndex = 7
        Me.Label3.Text = "Virtual Directory"
        '
        'txtVirtualDirectory
        '
        Me.txtVirtualDirectory.Location = New System.Drawing.Point(96, 80)
        Me.txtVirtualDirectory.Name = "txtVirtualDirectory"
        Me.txtVirtualDirectory.Size = New System.Drawing.Size(120, 20)
        Me.txtVirtualDirectory.TabIndex = 2
        Me.txtVirtualDirectory.Text = ""
        '
        'IISSettings
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(344, 271)
        Me.Controls.Add(Me.txtVirtualDirectory)
        Me.Controls.Add(Me.txtServer)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnCreate)
        Me.Controls.Add(Me.grpProperties)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.cboSite)
        Me.Controls.Add(Me.Label1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Name = "IISSettings"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "IIS Settings"
        Me.grpProperties.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

End Class
