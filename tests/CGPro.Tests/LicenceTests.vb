Imports System.Diagnostics
Imports System.IO
Imports System.Net
Imports System.Reflection
Imports System.Windows.Forms
Imports CGPro
Imports Xunit

''' <summary>
''' The jobs a user reaches from the program's start without a licence: activation (refused by
''' the licence-server stand-in), the licence check, error reports, Help, About and Exit. Each
''' runs the program's own start, frmMain.Main, and ends it through File > Exit.
''' </summary>
Public Class LicenceTests
    ''' <summary>
    ''' The menu file sits under the machine's common application data folder, where one test plants
    ''' a non-licence file and another checks that a refused activation leaves none.
    ''' </summary>
    Private Shared ReadOnly MenuFile As String = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "/CGPro/Menu.xml"

    ''' <summary>
    ''' Matches the main window only once it is visible and at least the given number of messages
    ''' has been recorded, so each step waits for the message boxes that come before it.
    ''' </summary>
    Private Shared Function MainWindow(ByVal oForm As Form, ByVal oRun As ProgramRun, ByVal iMessages As Integer) As Boolean
        Return TypeOf oForm Is frmMain AndAlso oForm.Visible AndAlso oRun.Messages.Count >= iMessages
    End Function

    <Fact>
    Public Sub StartWithoutLicenceOpensActivationTheLicenceServerRefusesAndTheMenusStayLocked()
        Dim bLocked As Boolean
        Using oServer As New ServicesStandIn, oRun As New ProgramRun
            ' Enters a purchase number and presses Activate; the refusal comes back as a message.
            Dim fActivate As Func(Of Form, Boolean) =
                Function(f) TypeOf f Is frmActivation AndAlso ProgramRun.Type(f, "txtPurchaseNumber", "PN-1001") AndAlso ProgramRun.Click(f, "btnActivate")
            ' Cancel fires only while the message count is odd, that is after a refusal and before
            ' the menu-file message, so each activation dialog is first submitted and then
            ' cancelled.
            Dim fCancel As Func(Of Form, Boolean) =
                Function(f) TypeOf f Is frmActivation AndAlso oRun.Messages.Count Mod 2 = 1 AndAlso ProgramRun.Click(f, "btnCancel")
            ' Steps run in order against the forms as they appear: activate and cancel at start,
            ' check the locked menus and reopen activation from Help, activate and cancel again,
            ' then exit once four messages are in.
            oRun.Steps(fActivate, fCancel,
                Function(f)
                    If Not MainWindow(f, oRun, 2) Then Return False
                    ' Without a licence, Build, Project, Options and File > New Project must all
                    ' be disabled.
                    bLocked = Not (ProgramRun.Item(f, "mnuBuild").Enabled OrElse ProgramRun.Item(f, "mnuProject").Enabled OrElse
                                   ProgramRun.Item(f, "mnuOptions").Enabled OrElse ProgramRun.Item(f, "mnuFileNewProject").Enabled)
                    Return ProgramRun.Click(f, "mnuHelpActivate")
                End Function,
                fActivate, fCancel,
                Function(f) MainWindow(f, oRun, 4) AndAlso ProgramRun.Click(f, "mnuFileExit"))
            frmMain.Main()

            Assert.False(oRun.TimedOut, String.Join(" | ", oRun.Messages))
            ' Each activation yields the same pair of messages, the refusal and then the missing
            ' menu file, so the second pair repeats the first.
            Assert.StartsWith("Activation failed", oRun.Messages(0))
            Assert.Contains("purchase number is not recognised", oRun.Messages(0))
            Assert.Equal("Unable to locate menu file, please try again", oRun.Messages(1))
            Assert.Equal(oRun.Messages(0), oRun.Messages(2))
            Assert.Equal(oRun.Messages(1), oRun.Messages(3))
            Assert.True(bLocked)
            Assert.False(File.Exists(MenuFile))
        End Using
    End Sub

    <Fact>
    Public Sub StartWithAMenuFileThatIsNoLicenceDeletesItAndEnds()
        ' Plants a menu file that is not a licence; the program reports it invalid, deletes it and
        ' ends with no step given, and the Finally removes it in case it stays.
        Directory.CreateDirectory(Path.GetDirectoryName(MenuFile))
        File.WriteAllText(MenuFile, "<menu>not a licence</menu>")
        Try
            Using oRun As New ProgramRun
                frmMain.Main()

                Assert.False(oRun.TimedOut, String.Join(" | ", oRun.Messages))
                Assert.Equal("The License key is invalid", oRun.Messages(0))
                Assert.False(File.Exists(MenuFile))
            End Using
        Finally
            File.Delete(MenuFile)
        End Try
    End Sub

    <Fact>
    Public Sub ErrorsReachTheProductErrorsServiceWhileSendErrorsIsOn()
        Using oServer As New ServicesStandIn, oRun As New ProgramRun, oMain As New frmMain
            ' ErrorWebService is private and is invoked by reflection: the first report goes out
            ' with sending on, the second after SendErrorsToRFG is switched off.
            Dim oReport As MethodInfo = GetType(frmMain).GetMethod("ErrorWebService", BindingFlags.NonPublic Or BindingFlags.Instance)
            oReport.Invoke(oMain, New Object() {New IOException("Disk full while saving the project")})
            CType(GetType(frmMain).GetField("moGenerateOptions", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(oMain), GeneratorOptions.GeneratorOptions).SendErrorsToRFG = False
            oReport.Invoke(oMain, New Object() {New IOException("Not to be sent")})

            ' Both errors are shown to the user, but the service's log holds one tab-separated
            ' line, for the first error only.
            Assert.Equal(New String() {"Disk full while saving the project", "Not to be sent"}, oRun.Messages.ToArray)
            Dim aLog As String() = File.ReadAllLines(oServer.LogFile)
            Assert.Equal(1, aLog.Length)
            Assert.StartsWith("1" & vbTab & "CG Pro" & vbTab & "1.0.0.0" & vbTab & "System.IO.IOException: Disk full while saving the project", aLog(0))
        End Using
    End Sub

    <Fact>
    Public Sub HelpContentsAndIndexOpenTheHelpFileInTheViewer()
        ' The help file sits beside the program and the viewer is chosen through MONO_HELP_VIEWER;
        ' Contents and Index must each start a new xchm process showing that file.
        Dim sHelpFile As String = Application.StartupPath & "/Help/CGPro.chm"
        Dim oViewers As New List(Of Integer)
        Dim fViewer As Func(Of Form, Boolean) = Function(f) ViewerOpened(sHelpFile, oViewers)
        Environment.SetEnvironmentVariable("MONO_HELP_VIEWER", "xchm")
        Using oRun As New ProgramRun
            oRun.Steps(Function(f) TypeOf f Is frmActivation AndAlso ProgramRun.Click(f, "btnCancel"),
                       Function(f) MainWindow(f, oRun, 1) AndAlso ProgramRun.Click(f, "mnuHelpContents"), fViewer,
                       Function(f) MainWindow(f, oRun, 1) AndAlso ProgramRun.Click(f, "mnuHelpIndex"), fViewer,
                       Function(f) MainWindow(f, oRun, 1) AndAlso ProgramRun.Click(f, "mnuFileExit"))
            frmMain.Main()

            Assert.False(oRun.TimedOut, String.Join(" | ", oRun.Messages))
            Assert.Equal(2, oViewers.Count)
        End Using
    End Sub

    <Fact>
    Public Sub HelpAboutShowsTheAboutBox()
        Dim sAbout As String = ""
        Using oRun As New ProgramRun
            oRun.Steps(Function(f) TypeOf f Is frmActivation AndAlso ProgramRun.Click(f, "btnCancel"),
                       Function(f) MainWindow(f, oRun, 1) AndAlso ProgramRun.Click(f, "mnuHelpAbout"),
                       Function(f)
                           ' The About box is read before OK closes it, and its product and
                           ' version labels must end with the program assembly's version.
                           If Not TypeOf f Is frmAbout Then Return False
                           sAbout = ProgramRun.Item(f, "lblProduct").Text & " " & ProgramRun.Item(f, "lblVersion").Text
                           Return ProgramRun.Click(f, "btnOK")
                       End Function,
                       Function(f) MainWindow(f, oRun, 1) AndAlso ProgramRun.Click(f, "mnuFileExit"))
            frmMain.Main()

            Assert.False(oRun.TimedOut, String.Join(" | ", oRun.Messages))
            Assert.Matches("^\S+.* Version " & GetType(frmMain).Assembly.GetName.Version.ToString & "$", sAbout)
        End Using
    End Sub

    ''' <summary>
    ''' True once a new viewer shows the file; that viewer is then closed.
    ''' </summary>
    Private Shared Function ViewerOpened(ByVal sFile As String, ByVal oSeen As List(Of Integer)) As Boolean
        ' Lists the running xchm processes through the framework's Process type and reads each
        ' one's command line from /proc; a process already seen is skipped, so one viewer is not
        ' counted twice, and a new one showing the file is recorded and killed.
        For Each oProcess As Object In ServicesStandIn.SystemProcess.GetMethod("GetProcessesByName", New Type() {GetType(String)}).Invoke(Nothing, New Object() {"xchm"})
            If Not oSeen.Contains(oProcess.Id) AndAlso File.ReadAllText("/proc/" & oProcess.Id & "/cmdline").Contains(sFile) Then
                oSeen.Add(oProcess.Id)
                oProcess.Kill()
                Return True
            End If
        Next
        Return False
    End Function
End Class

''' <summary>
''' The web services' stand-in (bin/WebServicesStub.exe) on a free loopback port, with its own
''' log; the program's web requests reach it through the proxy setting.
''' </summary>
Friend Class ServicesStandIn
    Implements IDisposable

    ''' <summary>
    ''' The framework's Process, which stubs/Opener's System.Diagnostics.Process (public in
    ''' SolutionBuilder.dll) hides by name in this project.
    ''' </summary>
    Public Shared ReadOnly SystemProcess As Type = GetType(ProcessStartInfo).Assembly.GetType("System.Diagnostics.Process")

    ''' <summary>
    ''' GetTempFileName creates the file, and the constructor deletes it before the service starts,
    ''' so the log holds only what the service writes.
    ''' </summary>
    Public ReadOnly LogFile As String = Path.GetTempFileName()
    ''' <summary>
    ''' Held as Object, so its members are bound late; the Process type is reached only through
    ''' SystemProcess.
    ''' </summary>
    Private ReadOnly moProcess As Object
    ''' <summary>
    ''' The default proxy in place at construction, restored on Dispose.
    ''' </summary>
    Private ReadOnly moProxy As IWebProxy = WebRequest.DefaultWebProxy

    Public Sub New()
        File.Delete(LogFile)
        ' Port 0 and the log path are passed to the service; the first line it prints on standard
        ' output is read as its port and becomes the loopback proxy address.
        Dim oStart As New ProcessStartInfo("mono", """" & Application.StartupPath & "/WebServicesStub.exe"" 0 """ & LogFile & """")
        oStart.UseShellExecute = False
        oStart.RedirectStandardOutput = True
        moProcess = SystemProcess.GetMethod("Start", New Type() {GetType(ProcessStartInfo)}).Invoke(Nothing, New Object() {oStart})
        WebRequest.DefaultWebProxy = New WebProxy("http://127.0.0.1:" & CStr(moProcess.StandardOutput.ReadLine()))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The proxy is restored before the process is stopped and the log removed, so later web
        ' requests no longer go to the service.
        WebRequest.DefaultWebProxy = moProxy
        moProcess.Kill()
        moProcess.WaitForExit()
        File.Delete(LogFile)
    End Sub
End Class
