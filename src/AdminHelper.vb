Imports System.Security.Principal
Imports System.ComponentModel
Imports System.IO
Imports System.Windows.Forms

''' <summary>
''' Helper functions for Windows administration credentials and other responsibilities.
''' </summary>
Friend NotInheritable Class AdminHelper
    Private Sub New()
    End Sub
    ''' <summary>
    ''' Checks whether current the user has administrator credentials.
    ''' </summary>
    Friend Shared Function IsRunAsAdmin() As Boolean
        ' Under UAC this is False for an administrator whose process is not elevated.
        Dim usr As WindowsPrincipal = New WindowsPrincipal(WindowsIdentity.GetCurrent())
        Return usr.IsInRole(WindowsBuiltInRole.Administrator)
    End Function
    ''' <summary>
    ''' Checks whether an administrator is required to manually write the file.
    ''' </summary>
    Friend Shared Function IsAdminRequired(ByVal fileName As String) As Boolean
        ' A missing file returns False.
        If Not File.Exists(fileName) Then Return False
        Dim fs As FileStream = Nothing
        Try
            ' The file is opened read-write only as a probe. Any of the exceptions below,
            ' including a file locked by another process, ends in True.
            fs = File.Open(fileName, FileMode.Open, FileAccess.ReadWrite)
            Return False
        Catch ex As ArgumentException
        Catch ex As IOException
        Catch ex As UnauthorizedAccessException
        Catch ex As NotSupportedException
        Finally
            ' The probe handle is closed at once so later writes do not fail on it.
            If Not (fs Is Nothing) Then fs.Close()
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Restarts the application as administrator.
    ''' </summary>
    ''' <param name="arguments">The arguments to pass to the application.</param>
    ''' <returns>True if the restart was successful; otherwise, false.</returns>
    ''' <remarks>This method only works when UAC is enabled on Windows Vista.</remarks>
    Friend Shared Function RestartAsAdmin(ByVal arguments As String) As Boolean
        Dim psi As New ProcessStartInfo()
        ' The "runas" verb works only through the shell, so UseShellExecute must be True.
        psi.UseShellExecute = True
        psi.WorkingDirectory = Environment.CurrentDirectory
        psi.FileName = Application.ExecutablePath
        psi.Arguments = arguments
        psi.Verb = "runas"
        Try
            ' Cancelling the UAC prompt raises Win32Exception, which returns False and leaves this
            ' instance running.
            Process.Start(psi)
        Catch ex As Win32Exception
            Return False
        Catch ex As ObjectDisposedException
            Return False
        Catch ex As FileNotFoundException
            Return False
        End Try
        ' This instance exits only after the elevated one has started.
        Application.Exit()
        Return True
    End Function
End Class
