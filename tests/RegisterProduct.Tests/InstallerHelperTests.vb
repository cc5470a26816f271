Imports System.IO
Imports RegisterProduct.Galtario.Helpers
Imports Xunit

Public Class InstallerHelperTests

    <Fact>
    Public Sub CreateShortcutWritesTheTargetAndLeavesAnExistingFile()
        Dim folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(folder)
        Try
            Dim link As String = Path.Combine(folder, "Register.lnk")
            Dim message As String = "old"
            Assert.True(InstallerHelper.CreateShortcut(link, "/opt/app/RegisterProduct.exe", folder, Nothing, message))
            Assert.Null(message)
            Dim lines As String() = File.ReadAllLines(link)
            Assert.Contains("TargetPath=/opt/app/RegisterProduct.exe", lines)
            Assert.Contains("WorkingDirectory=" & folder, lines)

            File.WriteAllText(link, "kept")
            Assert.True(InstallerHelper.CreateShortcut(link, "/opt/other.exe", folder, Nothing, message))
            Assert.Equal("kept", File.ReadAllText(link))

            Assert.False(InstallerHelper.CreateShortcut(Path.Combine(folder, "Empty.lnk"), "", folder, Nothing, message))
            Assert.False(File.Exists(Path.Combine(folder, "Empty.lnk")))
        Finally
            Directory.Delete(folder, True)
        End Try
    End Sub

End Class
