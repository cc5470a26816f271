Imports System.IO
Imports Xunit

Public Class AdminHelperTests

    <Fact>
    Public Sub IsAdminRequiredOnlyForAFileThatCannotBeOpenedForWriting()
        Dim fileName As String = Path.GetTempFileName()
        Try
            ' IsAdminRequired is False for a missing file and for a writable one. It is True only
            ' while another handle holds the file open with FileShare.None.
            Assert.False(AdminHelper.IsAdminRequired(fileName & ".missing"))
            Assert.False(AdminHelper.IsAdminRequired(fileName))
            Using File.Open(fileName, FileMode.Open, FileAccess.ReadWrite, FileShare.None)
                Assert.True(AdminHelper.IsAdminRequired(fileName))
            End Using
        Finally
            File.Delete(fileName)
        End Try
    End Sub

End Class
