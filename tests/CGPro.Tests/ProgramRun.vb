Imports System.Collections.Generic
Imports System.IO
Imports System.Reflection
Imports System.Windows.Forms

''' <summary>
''' Drives the program's windows from the test, as a user would: a timer on the test's thread
''' looks at the window in front; a message box is read and closed, any other window is handed to
''' the next step, which returns True once it has acted. The program gives up after a minute.
''' The user's folders (XDG_CONFIG_HOME, XDG_DATA_HOME) are a temporary one while it runs.
''' </summary>
Friend Class ProgramRun
    Implements IDisposable

    Public ReadOnly Messages As New List(Of String)
    Public TimedOut As Boolean

    Private ReadOnly moSteps As New Queue(Of Func(Of Form, Boolean))
    Private ReadOnly moTimer As New Timer With {.Interval = 100}
    Private ReadOnly mdStarted As DateTime = DateTime.Now
    Private ReadOnly msUser As String = Path.Combine(Path.GetTempPath(), "cgpro-run-" & Guid.NewGuid.ToString("N"))
    Private ReadOnly msProjects As String = Environment.GetFolderPath(Environment.SpecialFolder.Personal) & "/CG Pro Projects"
    Private ReadOnly mbHadProjects As Boolean = Directory.Exists(msProjects)
    Private ReadOnly maOldUser As String() = {Environment.GetEnvironmentVariable("XDG_CONFIG_HOME"), Environment.GetEnvironmentVariable("XDG_DATA_HOME")}

    Public Sub New()
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", msUser & "/config")
        Environment.SetEnvironmentVariable("XDG_DATA_HOME", msUser & "/data")
        AddHandler moTimer.Tick, AddressOf Tick
        moTimer.Start()
    End Sub

    Public Sub Steps(ByVal ParamArray aSteps As Func(Of Form, Boolean)())
        For Each fStep As Func(Of Form, Boolean) In aSteps
            moSteps.Enqueue(fStep)
        Next
    End Sub

    Private Sub Tick(ByVal sender As Object, ByVal e As EventArgs)
        If DateTime.Now - mdStarted > TimeSpan.FromMinutes(1) Then
            TimedOut = True
            moTimer.Stop()
            Application.Exit()
            Return
        End If
        If Application.OpenForms.Count = 0 Then Return
        Dim oFront As Form = Application.OpenForms(Application.OpenForms.Count - 1)
        If oFront.GetType.Name = "MessageBoxForm" Then
            Messages.Add(CStr(oFront.GetType.GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(oFront)))
            oFront.Close()
        ElseIf moSteps.Count > 0 AndAlso moSteps.Peek()(oFront) Then
            moSteps.Dequeue()
        End If
    End Sub

    ''' <summary>
    ''' A control or menu item that the form holds under this name.
    ''' </summary>
    Public Shared Function Item(ByVal oForm As Form, ByVal sName As String) As Object
        Return oForm.GetType.GetProperty(sName, BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance).GetValue(oForm, Nothing)
    End Function

    ''' <summary>
    ''' Clicks a button or menu item once the timer's tick has returned, since a click may open a
    ''' modal window whose loop runs this timer again.
    ''' </summary>
    Public Shared Function Click(ByVal oForm As Form, ByVal sName As String) As Boolean
        Dim oItem As Object = Item(oForm, sName)
        oForm.BeginInvoke(New MethodInvoker(Sub() oItem.PerformClick()))
        Return True
    End Function

    Public Shared Function Type(ByVal oForm As Form, ByVal sName As String, ByVal sText As String) As Boolean
        Item(oForm, sName).Text = sText
        Return True
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        moTimer.Dispose()
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", maOldUser(0))
        Environment.SetEnvironmentVariable("XDG_DATA_HOME", maOldUser(1))
        If Directory.Exists(msUser) Then Directory.Delete(msUser, True)
        If Not mbHadProjects AndAlso Directory.Exists(msProjects) Then Directory.Delete(msProjects, True)
    End Sub
End Class
