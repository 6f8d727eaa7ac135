Imports System.IO

''' <summary>
''' The open project's properties: its name, folder and file, and when the file was created and
''' last saved.
''' </summary>
Public Class frmProperties
    Inherits System.Windows.Forms.Form

#Region " Windows Form Designer generated code "

    ''' <summary>
    ''' ProjectDirectory is joined to ProjectFile by plain concatenation, so it must end with a
    ''' backslash.
    ''' </summary>
    Public Sub New(ByVal ProjectDirectory As String, ByVal ProjectFile As String)
        MyBase.New()
        InitializeComponent()

        ' The directory and extension are dropped: "Orders.xml" gives "Orders".
        AddProperty("Project name", Path.GetFileNameWithoutExtension(ProjectFile))
        AddProperty("Project folder", ProjectDirectory)
        AddProperty("Project file", ProjectFile)
        ' The two date rows are added only when a file exists at the joined path.
        If File.Exists(ProjectDirectory & ProjectFile) Then
            AddProperty("Created", File.GetCreationTime(ProjectDirectory & ProjectFile).ToString)
            AddProperty("Last saved", File.GetLastWriteTime(ProjectDirectory & ProjectFile).ToString)
        End If
    End Sub

    Friend WithEvents lvwProperties As System.Windows.Forms.ListView
    Friend WithEvents btnOK As System.Windows.Forms.Button

    Private Sub InitializeComponent()
        Me.lvwProperties = New System.Windows.Forms.ListView
        Me.btnOK = New System.Windows.Forms.Button
        Me.SuspendLayout()
        Me.lvwProperties.Columns.Add("Property", 110)
        Me.lvwProperties.Columns.Add("Value", 330)
        Me.lvwProperties.FullRowSelect = True
        Me.lvwProperties.Location = New System.Drawing.Point(12, 12)
        Me.lvwProperties.Size = New System.Drawing.Size(456, 130)
        Me.lvwProperties.View = System.Windows.Forms.View.Details
        Me.btnOK.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.btnOK.Location = New System.Drawing.Point(393, 150)
        Me.btnOK.Size = New System.Drawing.Size(75, 23)
        Me.btnOK.Text = "OK"
        Me.AcceptButton = Me.btnOK
        Me.CancelButton = Me.btnOK
        Me.ClientSize = New System.Drawing.Size(480, 185)
        Me.Controls.AddRange(New System.Windows.Forms.Control() {Me.lvwProperties, Me.btnOK})
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Project Properties"
        Me.ResumeLayout(False)
    End Sub

#End Region

    ''' <summary>
    ''' Each call adds one row, with Name in the Property column and Value in the Value column.
    ''' </summary>
    Private Sub AddProperty(ByVal Name As String, ByVal Value As String)
        lvwProperties.Items.Add(New System.Windows.Forms.ListViewItem(New String() {Name, Value}))
    End Sub

End Class
