Imports System.IO
Imports System.Windows.Forms

Public Class StartupOperations
    'Processes any functions that need to be performed each time the application is loaded
    Public Sub ProcessStartup()
        'Check the User Folder exists
        If Not Directory.Exists(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments) & "\CG Pro Projects\") Then
            Try
                Directory.CreateDirectory(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments) & "\CG Pro Projects\")
            Catch ex As Exception
                Throw
            End Try
        End If
        'Check the Options file exists
        If Not File.Exists(Application.UserAppDataPath & "\Options.xml") Then
            Try
                File.Copy(Application.StartupPath & "\Defaults\Options.xml", Application.UserAppDataPath & "\Options.xml")

            Catch ex As Exception
                Throw
            End Try
        End If
    End Sub

End Class
