Imports System.Security.Principal

''' <summary>
''' Elevation: whether this process runs as administrator, and starting it again elevated.
''' </summary>
Friend NotInheritable Class AdminHelper
    Private Sub New()
    End Sub

    Friend Shared Function IsRunAsAdmin() As Boolean
        Using identity As WindowsIdentity = WindowsIdentity.GetCurrent()
            Return New WindowsPrincipal(identity).IsInRole(WindowsBuiltInRole.Administrator)
        End Using
    End Function

    ''' <summary>
    ''' Starts this program elevated ("runas") with the arguments and closes this instance. False when
    ''' the user refuses elevation or the start fails.
    ''' </summary>
    Friend Shared Function RestartAsAdmin(ByVal arguments As String) As Boolean
        Dim info As New ProcessStartInfo(Reflection.Assembly.GetExecutingAssembly.Location, arguments)
        info.UseShellExecute = True
        info.Verb = "runas"
        Try
            Process.Start(info)
        Catch ex As ComponentModel.Win32Exception
            Return False
        End Try
        Application.Exit()
        Return True
    End Function
End Class
