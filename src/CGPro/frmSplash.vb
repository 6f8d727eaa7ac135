''' <summary>
''' The start-up screen: the product's name and how many days of its licence remain ("None" for a
''' licence that never ends, which shows no count).
''' </summary>
Public Class frmSplash
    Inherits System.Windows.Forms.Form

#Region " Windows Form Designer generated code "

    Public Sub New()
        MyBase.New()
        InitializeComponent()
        ' The product name comes from the assembly's product attribute rather than a fixed string.
        lblProduct.Text = Application.ProductName
    End Sub

    Friend WithEvents lblProduct As System.Windows.Forms.Label
    Friend WithEvents lblDaysRemaining As System.Windows.Forms.Label
    Friend WithEvents btnOK As System.Windows.Forms.Button

    Private Sub InitializeComponent()
        Me.lblProduct = New System.Windows.Forms.Label
        Me.lblDaysRemaining = New System.Windows.Forms.Label
        Me.btnOK = New System.Windows.Forms.Button
        Me.SuspendLayout()
        Me.lblProduct.Font = New System.Drawing.Font("Microsoft Sans Serif", 16.0!, System.Drawing.FontStyle.Bold)
        Me.lblProduct.Location = New System.Drawing.Point(12, 20)
        Me.lblProduct.Size = New System.Drawing.Size(336, 32)
        Me.lblDaysRemaining.Location = New System.Drawing.Point(12, 64)
        Me.lblDaysRemaining.Size = New System.Drawing.Size(336, 20)
        Me.btnOK.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.btnOK.Location = New System.Drawing.Point(273, 96)
        Me.btnOK.Size = New System.Drawing.Size(75, 23)
        Me.btnOK.Text = "OK"
        Me.AcceptButton = Me.btnOK
        Me.CancelButton = Me.btnOK
        Me.ClientSize = New System.Drawing.Size(360, 131)
        Me.Controls.AddRange(New System.Windows.Forms.Control() {Me.lblProduct, Me.lblDaysRemaining, Me.btnOK})
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.ControlBox = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "CG Pro"
        Me.ResumeLayout(False)
    End Sub

#End Region

    ''' <summary>
    ''' The raw value is kept in the label's Tag, so the getter returns "None" unchanged even though
    ''' the label shows nothing for it.
    ''' </summary>
    Public Property DaysRemaining() As String
        Get
            Return CStr(lblDaysRemaining.Tag)
        End Get
        Set(ByVal Value As String)
            lblDaysRemaining.Tag = Value
            If Value = "None" Then
                lblDaysRemaining.Text = ""
            Else
                lblDaysRemaining.Text = "Days remaining: " & Value
            End If
        End Set
    End Property

End Class
