Imports System.Globalization
Imports System.IO
Imports Xunit

Public Class AppHelpTests

    <Fact>
    Public Sub FindHelpFileTakesTheHelpFolderThenTheLanguageThenEnglishThenThePlainName()
        Dim folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(Path.Combine(folder, "help"))
        Dim french As New CultureInfo("fr-FR")
        Try
            ' With no help file anywhere, the result is Nothing.
            Assert.Null(AppHelp.FindHelpFile(folder, "Reg", french))
            File.WriteAllText(Path.Combine(folder, "Reg.chm"), "")
            ' A name given with its .chm extension finds the plain file.
            Assert.Equal(folder & "\Reg.chm", AppHelp.FindHelpFile(folder, "Reg.chm", french))
            File.WriteAllText(Path.Combine(folder, "Reg_en.chm"), "")
            ' With no French file, the English one is taken.
            Assert.Equal(folder & "\Reg_en.chm", AppHelp.FindHelpFile(folder, "Reg", french))
            File.WriteAllText(Path.Combine(folder, "Reg-en.chm"), "")
            ' A dash before the language beats an underscore, and a Nothing culture goes straight
            ' to English.
            Assert.Equal(folder & "\Reg-en.chm", AppHelp.FindHelpFile(folder, "Reg", Nothing))
            File.WriteAllText(Path.Combine(folder, "Reg_fr.chm"), "")
            ' The requested language beats English once its file exists.
            Assert.Equal(folder & "\Reg_fr.chm", AppHelp.FindHelpFile(folder, "Reg", french))
            File.WriteAllText(Path.Combine(folder, "Reg-fr.chm"), "")
            ' The extension is matched without regard to case.
            Assert.Equal(folder & "\Reg-fr.chm", AppHelp.FindHelpFile(folder, "Reg.CHM", french))
            File.WriteAllText(Path.Combine(folder, "help", "Reg.chm"), "")
            ' A file in the help subfolder beats every file in the folder itself.
            Assert.Equal(folder & "\help\Reg.chm", AppHelp.FindHelpFile(folder, "Reg", french))
        Finally
            Directory.Delete(folder, True)
        End Try
    End Sub

End Class
