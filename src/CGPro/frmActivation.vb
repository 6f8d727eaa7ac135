Imports System.IO

''' <summary>
''' Product activation: shows this machine's processor ID and serial number, takes the purchase
''' number and asks the activation service for a licence. A licence that comes back is written
''' to CommonApplicationData\CGPro\Menu.xml, where frmMain looks for it; a refusal is shown and
''' nothing is written.
''' </summary>
Public Class frmActivation
    Inherits System.Windows.Forms.Form

#Region " Windows Form Designer generated code "

    Public Sub New()
        MyBase.New()
        InitializeComponent()

        ' The machine identity is read once here and shown read-only; these same texts are what
        ' btnActivate_Click sends, so the licence names exactly the values frmMain later compares
        ' against a fresh Activation.
        Dim oActivation As New CGSecurity.Activation
        txtProcessorID.Text = oActivation.ProcessorID
        txtSerialNo.Text = oActivation.SerialNo
        Me.ActiveControl = txtPurchaseNumber
    End Sub

    Friend WithEvents lblProcessorID As System.Windows.Forms.Label
    Friend WithEvents txtProcessorID As System.Windows.Forms.TextBox
    Friend WithEvents lblSerialNo As System.Windows.Forms.Label
    Friend WithEvents txtSerialNo As System.Windows.Forms.TextBox
    Friend WithEvents lblPurchaseNumber As System.Windows.Forms.Label
    Friend WithEvents txtPurchaseNumber As System.Windows.Forms.TextBox
    Friend WithEvents btnActivate As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button

    Private Sub InitializeComponent()
        Me.lblProcessorID = New System.Windows.Forms.Label
        Me.txtProcessorID = New System.Windows.Forms.TextBox
        Me.lblSerialNo = New System.Windows.Forms.Label
        Me.txtSerialNo = New System.Windows.Forms.TextBox
        Me.lblPurchaseNumber = New System.Windows.Forms.Label
        Me.txtPurchaseNumber = New System.Windows.Forms.TextBox
        Me.btnActivate = New System.Windows.Forms.Button
        Me.btnCancel = New System.Windows.Forms.Button
        Me.SuspendLayout()
        Me.lblProcessorID.Location = New System.Drawing.Point(12, 15)
        Me.lblProcessorID.Size = New System.Drawing.Size(110, 20)
        Me.lblProcessorID.Text = "Processor ID"
        Me.txtProcessorID.Location = New System.Drawing.Point(128, 12)
        Me.txtProcessorID.Size = New System.Drawing.Size(220, 20)
        Me.txtProcessorID.ReadOnly = True
        Me.lblSerialNo.Location = New System.Drawing.Point(12, 41)
        Me.lblSerialNo.Size = New System.Drawing.Size(110, 20)
        Me.lblSerialNo.Text = "Serial number"
        Me.txtSerialNo.Location = New System.Drawing.Point(128, 38)
        Me.txtSerialNo.Size = New System.Drawing.Size(220, 20)
        Me.txtSerialNo.ReadOnly = True
        Me.lblPurchaseNumber.Location = New System.Drawing.Point(12, 67)
        Me.lblPurchaseNumber.Size = New System.Drawing.Size(110, 20)
        Me.lblPurchaseNumber.Text = "Purchase number"
        Me.txtPurchaseNumber.Location = New System.Drawing.Point(128, 64)
        Me.txtPurchaseNumber.Size = New System.Drawing.Size(220, 20)
        Me.btnActivate.Location = New System.Drawing.Point(192, 96)
        Me.btnActivate.Size = New System.Drawing.Size(75, 23)
        Me.btnActivate.Text = "&Activate"
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Location = New System.Drawing.Point(273, 96)
        Me.btnCancel.Size = New System.Drawing.Size(75, 23)
        Me.btnCancel.Text = "&Cancel"
        Me.AcceptButton = Me.btnActivate
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New System.Drawing.Size(360, 131)
        Me.Controls.AddRange(New System.Windows.Forms.Control() {Me.lblProcessorID, Me.txtProcessorID, Me.lblSerialNo, Me.txtSerialNo, Me.lblPurchaseNumber, Me.txtPurchaseNumber, Me.btnActivate, Me.btnCancel})
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Activate CG Pro"
        Me.ResumeLayout(False)
    End Sub

#End Region

    Private Sub btnActivate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnActivate.Click
        Dim sLicense As String

        If txtPurchaseNumber.Text.Trim = "" Then
            MsgBox("Please enter your purchase number", MsgBoxStyle.Exclamation)
            Exit Sub
        End If

        Try
            Dim oService As New ActivationWS.Activation
            ' Any exception from creating the proxy or making the call is caught below and shown,
            ' and nothing is written.
            sLicense = oService.Insert(txtProcessorID.Text, txtSerialNo.Text, txtPurchaseNumber.Text.Trim)
        Catch ex As Exception
            MsgBox("Activation failed : " & ex.Message, MsgBoxStyle.Exclamation)
            Exit Sub
        End Try

        If sLicense Is Nothing OrElse sLicense.Trim = "" Then
            MsgBox("Activation failed : no licence was issued for this purchase number", MsgBoxStyle.Exclamation)
            Exit Sub
        End If

        ' CreateDirectory does nothing when the folder already exists, and WriteAllText replaces
        ' any earlier licence file.
        Dim sFolder As String = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\CGPro"
        Directory.CreateDirectory(sFolder)
        File.WriteAllText(sFolder & "\Menu.xml", sLicense)
        ' DialogResult OK tells the caller that a licence was saved; the Cancel button returns
        ' Cancel instead.
        Me.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub
End Class
