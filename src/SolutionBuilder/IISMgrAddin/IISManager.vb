Imports System.DirectoryServices

Namespace IISMgrAddin

    '================================================================================================
    '  CLASS IISManager
    '================================================================================================
    Public Class IISManager
        Private m_ServerName As String
        ''' <summary>
        ''' Schema class passed to Children.Add when a new non-root directory is created.
        ''' </summary>
        Private m_VirDirSchemaName As String = "IIsWebVirtualDir"

        ''' <summary>
        ''' Leaves the server name Nothing, so ServerName must be assigned before CreateVDir, since
        ''' every ADSI path embeds it.
        ''' </summary>
        Public Sub New()

        End Sub

        Public Sub New(ByVal pServerName As String)
            Me.m_ServerName = pServerName
        End Sub

        Property ServerName() As String
            Get
                Return Me.m_ServerName
            End Get
            Set(ByVal Value As String)
                Me.m_ServerName = Value
            End Set
        End Property

        Property VirDirSchemaName() As String
            Get
                Return Me.m_VirDirSchemaName
            End Get
            Set(ByVal Value As String)
                Me.m_VirDirSchemaName = Value
            End Set
        End Property

        Public Function CreateVDir(ByVal WebSite As String, ByVal VDirName As String, ByVal Path As String, ByVal RootDir _
            As Boolean, ByVal Read As Boolean, ByVal Write As Boolean, ByVal Execute As Boolean, ByVal Auth As Boolean, _
            ByVal DefaultDoc As Boolean, ByVal Browsing As Boolean, ByVal webSiteNum As Integer, ByVal Script As Boolean) As String

            Dim strReturnMessage As String = String.Empty
            Dim sUrlHost As String
            Dim newDir As DirectoryEntry = Nothing
            Dim vdir As DirectoryEntry
            Dim url As String
            Dim supportsIsolated As Boolean

            If WebSite = "Default Web Site" Then
                sUrlHost = Me.m_ServerName
            Else
                sUrlHost = WebSite
            End If

            Dim appIsolatedEntry As DirectoryEntry = New DirectoryEntry("IIS://" & Me.m_ServerName & _
                "/Schema/AppIsolated")
            ' The Syntax of AppIsolated decides whether AppCreate later gets a Boolean or an
            ' Integer argument, and whether parent paths are enabled.
            If (appIsolatedEntry.Properties("Syntax").Value.ToString().ToUpper() = "BOOLEAN") Then
                supportsIsolated = True
            Else
                supportsIsolated = False
            End If
            appIsolatedEntry.Dispose()

            Dim objVirtualDir As DirectoryEntry = New DirectoryEntry("IIS://" & Me.m_ServerName & _
                "/W3SVC/" & webSiteNum & "/Root")
            Try

            If RootDir = False Then
                ' Each enumerated child is disposed by Using once its name has been compared.
                For Each Dir As DirectoryEntry In objVirtualDir.Children
                    Using Dir
                    If Dir.Name = VDirName Then
                        Dim choice As Integer = MsgBox("A virtual directory with the same name already " & _
                            "exists, do you wish to overwrite it?", MsgBoxStyle.YesNo Or MsgBoxStyle.Question, Nothing)
                        If choice = MsgBoxResult.Yes Then
                            Try
                                ' Delete takes the child's schema class and name, and it is
                                ' committed at once so that the later Children.Add does not find
                                ' an existing entry.
                                objVirtualDir.Invoke("Delete", New String() {Dir.SchemaClassName, VDirName})
                                objVirtualDir.CommitChanges()
                            Catch ex As Exception
                                Throw New Exception("Unable to overwrite virtual directory", ex)
                            End Try
                        Else
                            ' Declining the overwrite returns an empty string, and the Finally
                            ' block still disposes Root because newDir is still Nothing.
                            Return ""
                        End If
                    End If
                    End Using
                Next
                newDir = objVirtualDir.Children.Add(VDirName, m_VirDirSchemaName)
                strReturnMessage = "http://" & sUrlHost & "/" & VDirName & "/"
            Else
                ' In the root case the settings below are written to the site's Root node itself.
                newDir = objVirtualDir
                strReturnMessage = "http://" & sUrlHost & "/"
            End If

            newDir.Properties("AccessRead")(0) = Read
            ' Scripts always run; Execute adds executables. The Script argument is the
            ' "Script source access" box, so it controls AccessSource.
            If Execute Then
                newDir.Properties("AccessExecute")(0) = True
            Else
                newDir.Properties("AccessExecute")(0) = False
            End If
            newDir.Properties("AccessScript")(0) = True
            newDir.Properties("AccessSource")(0) = Script
            newDir.Properties("AccessWrite")(0) = Write
            newDir.Properties("AuthNTLM")(0) = Auth
            newDir.Properties("EnableDefaultDoc")(0) = DefaultDoc
            newDir.Properties("EnableDirBrowsing")(0) = Browsing
            newDir.Properties("Path")(0) = Path

            ' Parent paths are enabled only when AppIsolated is not Boolean-typed.
            If supportsIsolated = False Then
                newDir.Properties("AspEnableParentPaths")(0) = True
            End If

            If (supportsIsolated = True) Then
                ' Passes false in whichever form the schema's syntax expects.
                newDir.Invoke("AppCreate", New Object() {False})
            Else
                newDir.Invoke("AppCreate", New Object() {0})
            End If
            newDir.Properties("AppFriendlyName")(0) = VDirName
            newDir.Properties("AppAllowDebugging")(0) = True
            newDir.Properties("AppAllowClientDebug")(0) = True
            ' The property values assigned above are written to the metabase by this single
            ' commit.
            newDir.CommitChanges()

            Return strReturnMessage
            Finally
                ' Runs on success, on a declined overwrite and on any exception, releasing both
                ' ADSI entries.
                If newDir IsNot Nothing Then newDir.Dispose()
                objVirtualDir.Dispose()
            End Try
        End Function
    End Class
End Namespace
