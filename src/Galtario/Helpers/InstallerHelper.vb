' Provides shared installer routines for a VSTO add-in assembly: writing .reg and .cmd files
' beside it, running reg.exe and RegAsm.exe in the right bitness, building its manifest path,
' dumping dictionaries as text, and creating shortcuts through Windows Script Host. Most paths
' come from the executing assembly's CodeBase, either through GetAssemblyDirectory or by reading
' the URI directly. The RegAsm routines first call GetPlatformName and then choose the Framework
' or Framework64 copy of regasm.exe. The public and process routines report failure through a
' ByRef message and a Boolean result instead of throwing, though exception types they do not catch
' still propagate.
Imports System.IO
Imports System.Reflection
Imports System.Text
Imports System.Globalization
Imports System.Runtime.InteropServices
Imports System.Security

Namespace Galtario.Helpers
    Public NotInheritable Class InstallerHelper
        ''' <summary>
        ''' The private constructor blocks instantiation, so every member is used through the class
        ''' name.
        ''' </summary>
        Private Sub New()
        End Sub
        ''' <summary>
        ''' Creates a new .reg file
        ''' </summary>
        '''<param name="regFileName">cmd file name</param>
        ''' <param name="regFileText">reg file text</param>
        ''' <param name="message">Message if command failed</param>
        ''' <returns>True if succeed false otherwise.</returns> 
        Public Shared Function CreateRegFile(regFileName As String, regFileText As String, ByRef message As String) As Boolean
            ' The message is cleared first so that a caller reusing the variable never sees text
            ' from an earlier failure after a success.
            message = Nothing
            Try
                ' The file is always written into the assembly's own directory, and an existing
                ' file with the same name is overwritten.
                File.WriteAllText(String.Format(CultureInfo.InvariantCulture, "{0}\{1}", GetAssemblyDirectory(), regFileName), regFileText)
                Return True
            Catch ex As ArgumentException
                message = ex.Message
            Catch ex As IOException
                message = ex.Message
            Catch ex As UnauthorizedAccessException
                message = ex.Message
            Catch ex As SecurityException
                message = ex.Message
            Catch ex As NotSupportedException
                message = ex.Message
            End Try

            Return False
        End Function
        ''' <summary>
        ''' On a 64-bit OS the command runs twice, once through the process's default reg.exe and
        ''' once through the other bitness's copy. This lets registry changes land in both the
        ''' 32-bit and 64-bit views. The returned flag and message reflect only the last run.
        ''' </summary>
        Friend Shared Function ExecuteRegCommand(command As String, ByRef message As String) As Boolean
            Dim workingDirectory As String = GetAssemblyDirectory()
            Dim regFile As String = GetReg()
            Dim ok As Boolean = ExecuteProcess(regFile, command, workingDirectory, message)
            ' On a 32-bit OS there is a single registry view, so one run is enough.
            If Not Environment.Is64BitOperatingSystem Then Return ok
            If Environment.Is64BitProcess Then
                ' A 64-bit process reaches the 32-bit reg.exe through the SystemX86 folder
                ' (SysWOW64).
                regFile = GetReg32()
                ok = ExecuteProcess(regFile, command, workingDirectory, message)
            Else
                ' A 32-bit process on a 64-bit OS is redirected from System32 to SysWOW64. It can
                ' reach the 64-bit reg.exe only through the sysnative alias.
                regFile = GetReg64()
                ok = ExecuteProcess(regFile, command, workingDirectory, message)

            End If
            Return ok
        End Function
        Public Shared Function GetAssemblyDirectory() As String
            ' CodeBase is a file URI. LocalPath turns it back into a Windows path, which reflects
            ' where the assembly was loaded from rather than any shadow copy.
            Dim uri As New System.Uri(System.Reflection.Assembly.GetExecutingAssembly().CodeBase)
            Return System.IO.Path.GetDirectoryName(uri.LocalPath)
        End Function

        ''' <summary>
        ''' Return the path of the add-in's VSTO manifest.
        ''' </summary>
        Friend Shared Function GetAddInManifest() As String
            Dim asm = System.Reflection.Assembly.GetExecutingAssembly
            Dim ext = Path.GetExtension(asm.Location)
            Return asm.CodeBase.Substring(0, asm.CodeBase.Length - ext.Length) & ".vsto|vstolocal"
        End Function
        ''' <summary>
        ''' Return path of reg.exe in system directory.
        ''' </summary>
        Friend Shared Function GetReg() As String
            Return Environment.GetFolderPath(Environment.SpecialFolder.System) & "\reg.exe"
        End Function


        ''' <summary>
        ''' Return path of reg.exe in Syswow64 directory.
        ''' </summary>
        Friend Shared Function GetReg32() As String
            Return Environment.GetFolderPath(Environment.SpecialFolder.SystemX86) & "\reg.exe"
        End Function

        ''' <summary>
        ''' Return path of reg.exe in SysNative directory.
        ''' </summary>
        Friend Shared Function GetReg64() As String
            ' sysnative is not a real folder. It exists only for 32-bit processes on a 64-bit OS,
            ' so this path is meaningful only in that case.
            Return Environment.GetFolderPath(Environment.SpecialFolder.Windows) & "\sysnative\reg.exe"
        End Function
        ''' <summary>
        ''' Execute a process.
        ''' </summary>
        ''' <param name="fileName">Name of file to execute</param>
        ''' <param name="arguments">Command line arguemente</param>
        ''' <param name="workingDirectory">This directory will be used as working directory. This parameter can be null.</param>
        ''' <param name="message">If some exception is thrown then its message is returned in this parameter.</param>
        ''' <returns>True if process was started, false otherwise</returns>
        Public Shared Function ExecuteProcess(fileName As String, arguments As String, workingDirectory As String, ByRef message As String) As Boolean
            ' The message stays Nothing on success. It is set only for the three caught exception
            ' types, and any other exception propagates to the caller.
            message = Nothing
            Dim proc As System.Diagnostics.Process = Nothing
            Try
                proc = New System.Diagnostics.Process()
                With proc.StartInfo
                    .CreateNoWindow = True
                    .ErrorDialog = False
                    ' Disabling the shell makes Process start fileName directly as an executable.
                    ' It also leaves a null WorkingDirectory meaning the current directory.
                    .UseShellExecute = False
                    .FileName = fileName
                    .Arguments = arguments
                    .WorkingDirectory = workingDirectory
                End With
                proc.Start()
                ' The call blocks until the child exits, with no timeout. The exit code is not
                ' inspected, so True means only that the process started and finished.
                proc.WaitForExit()
                Return True
            Catch ex As System.ComponentModel.Win32Exception
                message = ex.Message
            Catch ex As ObjectDisposedException
                message = ex.Message
            Catch ex As FileNotFoundException
                message = ex.Message
            Finally
                If proc IsNot Nothing Then
                    ' Disposal runs on success and on every caught failure, releasing the process
                    ' handle in all paths.
                    proc.Dispose()
                End If
            End Try
            Return False
        End Function

        ''' <summary>
        ''' Execute RegAsm process.
        ''' </summary>
        ''' <param name="command">Command to execute.</param>
        ''' <param name="message">If some exception is thrown then its message is returned in this parameter.</param>
        ''' <returns>True if process was started, false otherwise</returns>
        Public Shared Function ExecuteRegasmCommand(command As String, ByRef message As String) As Boolean
            Dim workingDirectory As String
            Dim uri As New Uri(Assembly.GetExecutingAssembly().CodeBase)
            Dim filename As String = uri.LocalPath
            ' The assembly path is quoted so spaces survive, and the caller's switches follow it.
            ' Example: command "/codebase" yields "C:\a\Addin.dll" /codebase.
            Dim args As String = String.Format(CultureInfo.InvariantCulture, """{0}"" {1}", filename, command)
            workingDirectory = GetAssemblyDirectory()
            Dim ok As Boolean
            Select Case GetPlatformName()
                Case "x86"
                    ok = ExecuteProcess(GetRegasm86(), args, workingDirectory, message)
                Case "x64"
                    ok = ExecuteProcess(GetRegasm64(), args, workingDirectory, message)
                ' GetPlatformName returns Nothing for an AnyCPU assembly. It then registers with
                ' the 32-bit RegAsm and, on a 64-bit OS, also with the 64-bit one. In that case
                ' only the second run's result is returned.
                Case Else
                    ok = ExecuteProcess(GetRegasm86(), args, workingDirectory, message)
                    If Environment.Is64BitOperatingSystem Then
                        ok = ExecuteProcess(GetRegasm64(), args, workingDirectory, message)
                    End If
            End Select
            Return ok
        End Function

        ''' <summary>
        ''' Create a cmd file to execute RegAsm.exe
        ''' </summary>
        ''' <param name="message">If some exception is thrown then its message is returned in this parameter.</param>
        ''' <returns>True if file was writen, false otherwise</returns>
        Public Shared Function CreateRegasmCmd(ByRef message As String) As Boolean
            Dim uri As New Uri(Assembly.GetExecutingAssembly().CodeBase)
            Dim filename As String = uri.LocalPath
            ' The header lines and the set asm line are built once. They are then copied into the
            ' unregister script, so both scripts share the same prefix.
            Dim registerScript As StringBuilder = New StringBuilder()
            registerScript.AppendLine("@echo off")
            registerScript.AppendLine()
            'Use variable so each line is not too long
            registerScript.Append("set asm=")
            registerScript.AppendLine(filename)
            registerScript.AppendLine()

            ' The copy must be taken before any RegAsm lines are appended, or the unregister
            ' script would inherit the register commands.
            Dim unregisterScript As StringBuilder = New StringBuilder(registerScript.ToString())

            Select Case GetPlatformName()
                Case "x86"
                    registerScript.AppendFormat(CultureInfo.InvariantCulture, """{0}"" ""%asm%"" /codebase{1}", GetRegasm86(), vbCrLf)
                    unregisterScript.AppendFormat(CultureInfo.InvariantCulture, """{0}"" ""%asm%"" /unregister{1}", GetRegasm86(), vbCrLf)
                Case "x64"
                    registerScript.AppendFormat(CultureInfo.InvariantCulture, """{0}"" ""%asm%"" /codebase{1}", GetRegasm64(), vbCrLf)
                    unregisterScript.AppendFormat(CultureInfo.InvariantCulture, """{0}"" ""%asm%"" /unregister{1}", GetRegasm64(), vbCrLf)
                ' The AnyCPU case mirrors ExecuteRegasmCommand: a 32-bit line always, plus a
                ' 64-bit line when the OS is 64-bit.
                Case Else
                    registerScript.AppendFormat(CultureInfo.InvariantCulture, """{0}"" ""%asm%"" /codebase{1}", GetRegasm86(), vbCrLf)
                    unregisterScript.AppendFormat(CultureInfo.InvariantCulture, """{0}"" ""%asm%"" /unregister{1}", GetRegasm86(), vbCrLf)
                    If Environment.Is64BitOperatingSystem Then
                        registerScript.AppendFormat(CultureInfo.InvariantCulture, """{0}"" ""%asm%"" /codebase{1}", GetRegasm64(), vbCrLf)
                        unregisterScript.AppendFormat(CultureInfo.InvariantCulture, """{0}"" ""%asm%"" /unregister{1}", GetRegasm64(), vbCrLf)
                    End If
            End Select
            Dim workingDirectory As String = Path.GetDirectoryName(filename)
            Dim addInName As String = Path.GetFileNameWithoutExtension(filename)
            Try
                ' The script names follow the assembly name. Example: C:\a\Addin.dll produces
                ' C:\a\RegisterAddin.cmd and C:\a\UnregisterAddin.cmd, overwriting any existing
                ' copies.
                File.WriteAllText(String.Format(CultureInfo.InvariantCulture, "{0}\Register{1}.cmd", workingDirectory, addInName), registerScript.ToString())
                File.WriteAllText(String.Format(CultureInfo.InvariantCulture, "{0}\Unregister{1}.cmd", workingDirectory, addInName), unregisterScript.ToString())

                Return True
            Catch ex As ArgumentException
                message = ex.Message
            Catch ex As IOException
                message = ex.Message
            Catch ex As UnauthorizedAccessException
                message = ex.Message
            Catch ex As SecurityException
                message = ex.Message
            Catch ex As NotSupportedException
                message = ex.Message
            End Try
            Return False
        End Function

        Friend Shared Function GetRegasm86() As String
            ' The current runtime folder is mapped to the 32-bit Framework folder, then regasm.exe
            ' is appended. Example: ...\Framework64\<version>\ becomes
            ' ...\Framework\<version>\regasm.exe.
            Return RuntimeEnvironment.GetRuntimeDirectory().Replace("\Framework64\", "\Framework\") & "regasm.exe"
        End Function

        Friend Shared Function GetRegasm64() As String
            ' Built from the 32-bit path so the result is the same whether the current process is
            ' 32-bit or 64-bit.
            Return GetRegasm86().Replace("\Framework\", "\Framework64\")
        End Function
        Friend Shared Function GetPlatformName() As String
            Dim asm As Reflection.Assembly = Reflection.Assembly.GetExecutingAssembly()
            Return GetPlatformName(asm)
        End Function
        Friend Shared Function GetPlatformName(asm As Reflection.Assembly) As String
            Dim image As Reflection.ImageFileMachine
            Dim manifestModule As [Module] = asm.ManifestModule
            Dim pe As Reflection.PortableExecutableKinds

            ' GetPEKind fills both ByRef values: pe with the PE flags and image with the target
            ' machine.
            manifestModule.GetPEKind(pe, image)

            ' Only an image marked 32-bit-required and built for I386 counts as x86.
            If (pe And PortableExecutableKinds.Required32Bit) <> 0 AndAlso _
                image = ImageFileMachine.I386 Then
                Return "x86"
            End If
            If (pe And PortableExecutableKinds.PE32Plus) <> 0 AndAlso _
                image = ImageFileMachine.AMD64 Then
                Return "x64"
            End If
            ' An AnyCPU assembly (IL-only, I386 machine, no Required32Bit) and any other machine
            ' type fall through here. Callers treat Nothing as "register for both bitnesses".
            Return Nothing
        End Function

        ''' <summary>
        ''' Returns a string representation for the given dictionary.
        ''' </summary>
        ''' <param name="dic">Dictionary to serialize.</param>
        ''' <returns>String</returns>
        Friend Shared Function GetAsText(dic As Collections.Specialized.StringDictionary) As String
            Dim sb As StringBuilder = New StringBuilder()
            Dim s As String
            For Each s In dic.Keys
                ' Each entry becomes a key=value line ending in CRLF. StringDictionary stores keys
                ' in lower case, so keys appear lower-cased here. An empty dictionary yields an
                ' empty string.
                sb.AppendFormat(CultureInfo.InvariantCulture, "{0}={1}{2}", s, dic(s), vbCrLf)
            Next s

            Return sb.ToString()
        End Function

        Friend Shared Function GetAsText(dic As IDictionary) As String
            Dim sb As StringBuilder = New StringBuilder()
            Dim obj As Object
            Dim s As String
            ' Each key is converted to String for the loop variable, so keys must be strings or
            ' convertible to one.
            For Each s In dic.Keys
                obj = dic(s)
                If obj IsNot Nothing AndAlso TypeOf obj Is IDictionary Then
                    ' A nested dictionary gets a key: header line and then its own entries from
                    ' the recursive call. No indentation is added, so nesting depth is not visible
                    ' in the text.
                    sb.AppendFormat(CultureInfo.InvariantCulture, "{0}:{1}", s, vbCrLf)
                    sb.AppendFormat(CultureInfo.InvariantCulture, "{0}", GetAsText(CType(obj, IDictionary)))
                Else
                    ' A Nothing value formats as empty text, giving a line such as key=.
                    sb.AppendFormat(CultureInfo.InvariantCulture, "{0}={1}{2}", s, obj, vbCrLf)
                End If
            Next s

            Return sb.ToString()
        End Function
        ''' <summary>
        ''' Return well known environment variables to indicate the Application folder.
        ''' </summary>
        Public Shared Function GetLocalAppDataVariable() As String
            ' The tokens keep their percent signs because the result is returned as an unexpanded
            ' variable reference for later expansion, not as a resolved path.
            Dim vars() As String = New String() {"%LOCALAPPDATA%", "%APPDATA%"}
            For i As Integer = 0 To vars.Length - 1
                Dim item As String = vars(i)
                ' Percent signs are trimmed only to query the variable. LOCALAPPDATA is tried
                ' before APPDATA.
                If Not String.IsNullOrEmpty(Environment.GetEnvironmentVariable(item.Trim("%"c))) Then
                    Return item
                End If
            Next i
            ' When neither variable is set, the LOCALAPPDATA token is still returned, so the
            ' result is never empty.
            Return "%LOCALAPPDATA%"
        End Function

        ''' <summary>
        ''' Create a shortcut file using Windows Script Host. If file exists then it does nothing and returns True.
        ''' </summary>
        ''' <param name="fileName">Full qualified path of .lnk to create</param>
        ''' <param name="targetPath">Path of executable to start when shortcut is executed</param>
        ''' <param name="workingDirectory">Working directory of executable</param>
        ''' <param name="iconLocation">Path of .ico for the new .lnk</param>
        ''' <param name="message">If some exception is thrown then its message is returned in this parameter.</param>
        ''' <returns>True if .lnk was created, false otherwise</returns>
        Public Shared Function CreateShortcut(fileName As String, _
                                              targetPath As String, _
                                              workingDirectory As String, _
                                              iconLocation As String, _
                                              ByRef message As String) As Boolean
            message = Nothing
            ' An existing .lnk is left untouched and reported as success, even if its target
            ' differs from targetPath.
            If File.Exists(fileName) Then
                Return True
            End If

            ' File.Exists returns False for a null or empty name, so running the existence check
            ' first still lets these guards reject bad input. The guards return False without
            ' setting a message.
            If String.IsNullOrEmpty(fileName) Then
                Return False
            End If

            If String.IsNullOrEmpty(targetPath) Then
                Return False
            End If
            Dim shellLink As Object = Nothing
            Dim shell As Object = Nothing
            Try
                ' The WScript.Shell COM object is late-bound, so every member access below is
                ' resolved at run time. Any COM failure lands in the general catch.
                shell = CreateObject("WScript.Shell")
                shellLink = shell.CreateShortcut(fileName)
                shellLink.TargetPath = targetPath
                If Not String.IsNullOrEmpty(workingDirectory) Then
                    shellLink.WorkingDirectory = workingDirectory
                End If
                ' When no icon is given, a target whose text starts with "http" gets the icon from
                ' Url.dll. The comparison is ordinal, so "HTTP" does not match.
                If String.IsNullOrEmpty(iconLocation) AndAlso targetPath.StartsWith("http", StringComparison.Ordinal) Then
                    iconLocation = "%SystemRoot%\System32\Url.dll"
                End If
                If Not String.IsNullOrEmpty(iconLocation) Then
                    shellLink.IconLocation = iconLocation
                End If
                ' WindowStyle 1 opens the target in a normal window.
                shellLink.WindowStyle = 1
                shellLink.Save()

                ' The late-bound references are dropped before returning. The object references
                ' also go out of scope on the failure path.
                shellLink = Nothing
                shell = Nothing
                Return True
            Catch ex As Exception
                message = ex.Message
            End Try
            Return False
        End Function
        Private Shared Sub CreateDirectoryIfNotExist(path As String)
            ' Creation is skipped for an existing folder. Failures of the caught types are
            ' swallowed, so after the call the caller cannot assume the directory exists.
            If Not Directory.Exists(path) Then
                Try
                    Directory.CreateDirectory(path)
                Catch ex As IOException
                    ' Se ignora cualquier error
                Catch ex As UnauthorizedAccessException
                    'No es posible crear el directorio, no tiene permisos
                Catch ex As ArgumentException
                Catch ex As NotSupportedException
                End Try
            End If
        End Sub
    End Class
End Namespace
