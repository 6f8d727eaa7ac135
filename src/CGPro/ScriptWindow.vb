Imports System.Text.RegularExpressions

''' <summary>
''' The window in the main form's MDI area that shows the selected object's script. The script
''' comes as the highlighter's HTML (a Pre block whose tokens are wrapped in FONT COLOR tags); each
''' token is shown in its colour.
''' </summary>
Public Class ScriptWindow
    Inherits System.Windows.Forms.Form

#Region " Windows Form Designer generated code "

    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

    Friend WithEvents rtbScript As System.Windows.Forms.RichTextBox

    Private Sub InitializeComponent()
        Me.rtbScript = New System.Windows.Forms.RichTextBox
        Me.SuspendLayout()
        Me.rtbScript.Dock = System.Windows.Forms.DockStyle.Fill
        Me.rtbScript.Font = New System.Drawing.Font(System.Drawing.FontFamily.GenericMonospace, 9.0!)
        Me.rtbScript.ReadOnly = True
        Me.rtbScript.WordWrap = False
        Me.ClientSize = New System.Drawing.Size(600, 400)
        Me.Controls.Add(Me.rtbScript)
        Me.Text = "Script"
        Me.ResumeLayout(False)
    End Sub

#End Region

    Private msScript As String = ""

    Public Property ScriptName() As String
        Get
            Return Me.Text
        End Get
        Set(ByVal Value As String)
            Me.Text = Value
        End Set
    End Property

    Public Property Script() As String
        Get
            Return msScript
        End Get
        Set(ByVal Value As String)
            msScript = Value
            rtbScript.Clear()
            ' Only the Pre block is shown, if there is one. Text outside a FONT tag keeps the box's
            ' colour; other tags are dropped.
            Dim oPre As Match = Regex.Match(If(Value, ""), "<Pre>(.*)</Pre>", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            For Each oMatch As Match In Regex.Matches(If(oPre.Success, oPre.Groups(1).Value, If(Value, "")), "<FONT COLOR=""([^""]*)"">(.*?)</FONT>|</?[A-Za-z][^<>]*>|[^<]+|<", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
                If oMatch.Groups(1).Success Then
                    AppendText(oMatch.Groups(2).Value, System.Drawing.ColorTranslator.FromHtml(oMatch.Groups(1).Value))
                ElseIf oMatch.Value = "<" OrElse Not oMatch.Value.StartsWith("<") Then
                    AppendText(oMatch.Value, rtbScript.ForeColor)
                End If
            Next
        End Set
    End Property

    Private Sub AppendText(ByVal Text As String, ByVal Colour As System.Drawing.Color)
        rtbScript.SelectionStart = rtbScript.TextLength
        rtbScript.SelectionColor = Colour
        rtbScript.AppendText(System.Net.WebUtility.HtmlDecode(Text).Replace(vbCrLf, vbLf))
    End Sub

End Class
