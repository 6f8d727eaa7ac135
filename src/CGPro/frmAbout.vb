''' <summary>
''' The About box: the product's name and version.
''' </summary>
Public Class frmAbout
    Inherits System.Windows.Forms.Form

#Region " Windows Form Designer generated code "

    Public Sub New()
        MyBase.New()
        InitializeComponent()
        ' Set after InitializeComponent has created the labels; the texts come from the running
        ' application's product name and version, not from the designer.
        lblProduct.Text = Application.ProductName
        lblVersion.Text = "Version " & Application.ProductVersion
    End Sub

    Friend WithEvents lblProduct As System.Windows.Forms.Label
    Friend WithEvents lblVersion As System.Windows.Forms.Label
    Friend WithEvents btnOK As System.Windows.Forms.Button

    Private Sub InitializeComponent()
        Me.lblProduct = New System.Windows.Forms.Label
        Me.lblVersion = New System.Windows.Forms.Label
        Me.btnOK = New System.Windows.Forms.Button
        Me.SuspendLayout()
        Me.lblProduct.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Bold)
        Me.lblProduct.Location = New System.Drawing.Point(12, 12)
        Me.lblProduct.Size = New System.Drawing.Size(256, 24)
        Me.lblVersion.Location = New System.Drawing.Point(12, 42)
        Me.lblVersion.Size = New System.Drawing.Size(256, 20)
        Me.btnOK.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.btnOK.Location = New System.Drawing.Point(193, 72)
        Me.btnOK.Size = New System.Drawing.Size(75, 23)
        Me.btnOK.Text = "OK"
        Me.AcceptButton = Me.btnOK
        Me.CancelButton = Me.btnOK
        Me.ClientSize = New System.Drawing.Size(280, 107)
        Me.Controls.AddRange(New System.Windows.Forms.Control() {Me.lblProduct, Me.lblVersion, Me.btnOK})
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "About CG Pro"
        Me.ResumeLayout(False)
    End Sub

#End Region

End Class
