' Stand-in for Windows Script Host's "WScript.Shell" COM object, which this machine lacks. It holds
' only the members that InstallerHelper.CreateShortcut calls; Save writes the shortcut's fields to
' the file as plain "Name=value" lines instead of a binary .lnk file.
Imports System.IO
Imports System.Runtime.InteropServices

<ProgId("WScript.Shell")>
Public Class WshShell

    Public Function CreateShortcut(ByVal pathLink As String) As WshShortcut
        Return New WshShortcut(pathLink)
    End Function

End Class

Public Class WshShortcut

    Private ReadOnly _FullName As String

    Public Sub New(ByVal fullName As String)
        _FullName = fullName
    End Sub

    Public Property TargetPath As String = ""
    Public Property WorkingDirectory As String = ""
    Public Property IconLocation As String = ""
    Public Property WindowStyle As Integer = 1

    Public Sub Save()
        File.WriteAllLines(_FullName, New String() {
            "TargetPath=" & TargetPath,
            "WorkingDirectory=" & WorkingDirectory,
            "IconLocation=" & IconLocation,
            "WindowStyle=" & WindowStyle.ToString(Globalization.CultureInfo.InvariantCulture)})
    End Sub

End Class
