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
            ' WshShortcut.Save writes Name=value lines, so the shortcut can be checked as text.
            Dim lines As String() = File.ReadAllLines(link)
            Assert.Contains("TargetPath=/opt/app/RegisterProduct.exe", lines)
            Assert.Contains("WorkingDirectory=" & folder, lines)

            File.WriteAllText(link, "kept")
            ' An existing file is left as it is, and that still counts as success.
            Assert.True(InstallerHelper.CreateShortcut(link, "/opt/other.exe", folder, Nothing, message))
            Assert.Equal("kept", File.ReadAllText(link))

            ' An empty target fails and creates no file.
            Assert.False(InstallerHelper.CreateShortcut(Path.Combine(folder, "Empty.lnk"), "", folder, Nothing, message))
            Assert.False(File.Exists(Path.Combine(folder, "Empty.lnk")))
        Finally
            Directory.Delete(folder, True)
        End Try
    End Sub

    <Fact>
    Public Sub CreateRegFileWritesBesideTheAssembly()
        Dim message As String = "old"
        ' A relative name is placed in the assembly's folder.
        Dim fileName As String = Path.Combine(InstallerHelper.GetAssemblyDirectory(), "Test.reg")
        Try
            Assert.True(InstallerHelper.CreateRegFile("Test.reg", "REGEDIT4", message))
            Assert.Null(message)
            Assert.Equal("REGEDIT4", File.ReadAllText(fileName))
        Finally
            File.Delete(fileName)
        End Try
        ' A folder that does not exist makes the write fail with a message instead of an
        ' exception.
        Assert.False(InstallerHelper.CreateRegFile("missing\Test.reg", "REGEDIT4", message))
        Assert.NotNull(message)
    End Sub

    <Fact>
    Public Sub CreateRegasmCmdWritesTheRegisterAndUnregisterScripts()
        Dim folder As String = InstallerHelper.GetAssemblyDirectory()
        ' The scripts are named Register and Unregister followed by the assembly name, and both
        ' sit beside the assembly.
        Dim register As String = Path.Combine(folder, "RegisterRegisterProduct.cmd")
        Dim unregister As String = Path.Combine(folder, "UnregisterRegisterProduct.cmd")
        Try
            Assert.True(InstallerHelper.CreateRegasmCmd(Nothing))
            Dim text As String = File.ReadAllText(register)
            Assert.StartsWith("@echo off", text)
            ' The script sets asm to the full assembly path and passes it quoted to regasm, with
            ' /codebase to register and /unregister to remove.
            Assert.Contains("set asm=" & Path.Combine(folder, "RegisterProduct.exe"), text)
            Assert.Contains("regasm.exe"" ""%asm%"" /codebase", text)
            Assert.Contains("regasm.exe"" ""%asm%"" /unregister", File.ReadAllText(unregister))
        Finally
            File.Delete(register)
            File.Delete(unregister)
        End Try
    End Sub

    <Fact>
    Public Sub ExecuteProcessRunsAProgramOrGivesTheMessage()
        Dim folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(folder)
        Try
            Dim message As String = "old"
            ' The working folder is the one given, so the relative out.txt lands there.
            Assert.True(InstallerHelper.ExecuteProcess("/bin/sh", "-c ""echo ran > out.txt""", folder, message))
            Assert.Null(message)
            Assert.Equal("ran", File.ReadAllText(Path.Combine(folder, "out.txt")).Trim())
            ' A program that cannot be started gives False with a message, not an exception.
            Assert.False(InstallerHelper.ExecuteProcess(Path.Combine(folder, "missing"), "", folder, message))
            Assert.NotNull(message)
        Finally
            Directory.Delete(folder, True)
        End Try
    End Sub

    <Fact>
    Public Sub ExecuteRegasmCommandWithoutRegAsmGivesTheMessage()
        Dim message As String = Nothing
        ' Where regasm cannot be found or run, the call fails and explains why in the message.
        Assert.False(InstallerHelper.ExecuteRegasmCommand("/codebase", message))
        Assert.NotNull(message)
    End Sub

    <Fact>
    Public Sub GetAsTextWritesEachEntryAndNestedDictionaries()
        Dim strings As New Collections.Specialized.StringDictionary()
        strings.Add("Key", "value")
        ' StringDictionary keeps its keys in lower case, so Key comes out as key. Each entry ends
        ' with CRLF.
        Assert.Equal("key=value" & vbCrLf, InstallerHelper.GetAsText(strings))
        Dim inner As New Hashtable From {{"b", 2}}
        Dim outer As New SortedList From {{"a", Nothing}, {"n", inner}}
        ' A Nothing value writes an empty value. A nested dictionary writes its key with a colon,
        ' then its own entries. SortedList orders a before n.
        Assert.Equal("a=" & vbCrLf & "n:" & vbCrLf & "b=2" & vbCrLf, InstallerHelper.GetAsText(outer))
    End Sub

    <Fact>
    Public Sub GetLocalAppDataVariableNamesTheFirstVariableThatIsSet()
        Dim local As String = Environment.GetEnvironmentVariable("LOCALAPPDATA")
        Dim roaming As String = Environment.GetEnvironmentVariable("APPDATA")
        Try
            ' LOCALAPPDATA is preferred, then APPDATA, and with neither set the result is still
            ' %LOCALAPPDATA%.
            Environment.SetEnvironmentVariable("LOCALAPPDATA", Nothing)
            Environment.SetEnvironmentVariable("APPDATA", Nothing)
            Assert.Equal("%LOCALAPPDATA%", InstallerHelper.GetLocalAppDataVariable())
            Environment.SetEnvironmentVariable("APPDATA", "/tmp")
            Assert.Equal("%APPDATA%", InstallerHelper.GetLocalAppDataVariable())
            Environment.SetEnvironmentVariable("LOCALAPPDATA", "/tmp")
            Assert.Equal("%LOCALAPPDATA%", InstallerHelper.GetLocalAppDataVariable())
        Finally
            ' Environment variables are process-wide, so the old values are restored even when an
            ' assertion fails.
            Environment.SetEnvironmentVariable("LOCALAPPDATA", local)
            Environment.SetEnvironmentVariable("APPDATA", roaming)
        End Try
    End Sub

    <Fact>
    Public Sub GetPlatformNameTellsA32BitImageFromAnyCpu()
        ' With no argument, the result for this assembly is Nothing, while the x86 build of the
        ' xunit console runner gives x86.
        Assert.Null(InstallerHelper.GetPlatformName())
        Dim x86 As String = Path.Combine(InstallerHelper.GetAssemblyDirectory(), "xunit.console.x86.exe")
        Assert.Equal("x86", InstallerHelper.GetPlatformName(Reflection.Assembly.LoadFile(x86)))
    End Sub

End Class
