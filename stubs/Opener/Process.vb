' Stand-in for System.Diagnostics.Process.Start of a document, as FileCreater.OpenProjectInDotNetIDE
' calls it (compiled into 015). Mono here looks the desktop's opener (xdg-open) up on PATH but never
' runs it: Process.Start of a .sln throws Win32Exception "Access denied". This starts the opener
' found on PATH with the document (its Windows path in this machine's form), as the desktop does;
' stubs/Opener/xdg-open stands in for the opener.
Namespace Global.System.Diagnostics

    Friend Class Process

        Public Shared Sub Start(ByVal fileName As String)
            Dim oStartInfo As New ProcessStartInfo("xdg-open", """" & fileName.Replace("\"c, "/"c) & """")
            oStartInfo.UseShellExecute = False
            ' The framework's Process, which this class hides inside 015.
            GetType(ProcessStartInfo).Assembly.GetType("System.Diagnostics.Process").GetMethod("Start", New Type() {GetType(ProcessStartInfo)}).Invoke(Nothing, New Object() {oStartInfo})
        End Sub
    End Class
End Namespace
