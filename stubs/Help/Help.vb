' Stand-in for System.Windows.Forms.Help, compiled into CGPro beside frmMain: Mono's
' Help.ShowHelpIndex is an empty stub, so Help > Index opened nothing. ShowHelp hands on to
' Mono's own Help, which starts the viewer named in MONO_HELP_VIEWER on the file; ShowHelpIndex
' opens the same file there, as the viewer shows its index beside the pages.
Imports System.Reflection

Namespace Global.System.Windows.Forms

    Friend Class Help
        Public Shared Sub ShowHelp(ByVal parent As Control, ByVal url As String)
            ShowHelp(parent, url, CStr(Nothing))
        End Sub

        Public Shared Sub ShowHelp(ByVal parent As Control, ByVal url As String, ByVal keyword As String)
            Dim oHelp As Type = GetType(Form).Assembly.GetType("System.Windows.Forms.Help")
            Try
                oHelp.GetMethod("ShowHelp", New Type() {GetType(Control), GetType(String), GetType(String)}).Invoke(Nothing, New Object() {parent, url, keyword})
            Catch ex As TargetInvocationException
                Throw ex.InnerException
            End Try
        End Sub

        Public Shared Sub ShowHelpIndex(ByVal parent As Control, ByVal url As String)
            ShowHelp(parent, url, CStr(Nothing))
        End Sub
    End Class

End Namespace
