Imports System.Configuration
Imports System.Globalization
Imports System.IO
Imports System.Security.Permissions

''' <summary>
''' Helper functions for configuration, i.e. .config files.
''' </summary>
Friend NotInheritable Class ConfigurationHelper
    Private Sub New()
    End Sub
    ''' <summary>
    ''' Gets the configuration for the current executing assembly.
    ''' </summary>
    Friend Shared Function GetAssemblyConfiguration() As Configuration
        Dim uri As New Uri(System.Reflection.Assembly.GetExecutingAssembly().CodeBase)
        Dim map As New ExeConfigurationFileMap()
        map.ExeConfigFilename = uri.LocalPath & ".config"
        ' With ConfigurationUserLevel.None, no per-user config files are merged in.
        Return ConfigurationManager.OpenMappedExeConfiguration(map, ConfigurationUserLevel.None)
    End Function
    ''' <summary>
    ''' Gets the appSettings value.
    ''' </summary>
    ''' <param name="name">The setting name</param>
    ''' <returns>The value on a string.</returns>
    ''' <remarks>
    ''' It uses the current executing assembly.  If the configuration is linked,
    ''' then use the GetString overloaded overload with Configuration parameter.
    ''' </remarks>
    Friend Shared Function GetAssemblySettingsString(ByVal name As String, ByVal defaultValue As String) As String
        Dim config As Configuration = GetAssemblyConfiguration()
        Return GetAppSettingsString(config, name, defaultValue)
    End Function
    ''' <summary>
    ''' Gets the appSettings value.
    ''' </summary>
    ''' <param name="name">The setting name</param>
    ''' <returns>The value on an integer.</returns>
    ''' <remarks>
    ''' It uses the current executing assembly.  If the configuration is linked,
    ''' then use the GetString overloaded overload with Configuration parameter.
    ''' </remarks>
    Friend Shared Function GetAssemblySettingsInteger(ByVal name As String, ByVal defaultValue As Integer) As Integer
        ' Nothing is passed so that a missing key reaches the parser, which then falls back to the
        ' typed default.
        Dim s As String = GetAssemblySettingsString(name, Nothing)
        Return ParseInteger(s, defaultValue)
    End Function
    ''' <summary>
    ''' Gets the appSettings value.
    ''' </summary>
    ''' <param name="name">The setting name</param>
    ''' <returns>The value as a boolean.</returns>
    ''' <remarks>
    ''' It uses the current executing assembly.  If the configuration is linked,
    ''' then use the GetString overloaded overload with Configuration parameter.
    ''' </remarks>
    Friend Shared Function GetAssemblySettingsBoolean(ByVal name As String, ByVal defaultValue As Boolean) As Boolean
        Dim s As String = GetAssemblySettingsString(name, Nothing)
        Return ParseBoolean(s, defaultValue)
    End Function
    ''' <summary>
    ''' Parses an integer value.
    ''' </summary>
    Private Shared Function ParseInteger(ByVal s As String, ByVal defaultValue As Integer) As Integer
        If s Is Nothing Then Return defaultValue
        Dim result As Integer
        ' The default number style allows a sign and surrounding spaces but no group separators,
        ' so "1,000" returns the default.
        If Integer.TryParse(s, result) Then Return result
        Return defaultValue
    End Function
    ''' <summary>
    ''' Parses a boolean value.
    ''' </summary>
    ''' <param name="s">The string value.</param>
    ''' <returns>An integer greater than 0 will return true.</returns>
    Friend Shared Function ParseBoolean(ByVal s As String, ByVal defaultValue As Boolean) As Boolean
        If s Is Nothing Then Return defaultValue
        Dim result As Boolean
        ' "true" and "FALSE" match in any case. Text such as "yes" fails both parses and returns
        ' the default.
        If Boolean.TryParse(s, result) Then Return result
        ' Allows any value greater than 0 for true and 0 or less for false.
        Dim number As Integer
        ' "1" gives True, while "0" and "-3" give False.
        If Integer.TryParse(s, number) Then Return number > 0
        Return defaultValue
    End Function
    ''' <summary>
    ''' Gets the appSettings value.
    ''' </summary>
    ''' <param name="config">The Configuration object.</param>
    ''' <param name="name">The setting name</param>
    ''' <returns>The value on a string.</returns>
    ''' <remarks>
    ''' Remember that if configuration file is linked, then ConfigurationManager
    ''' must be used to obtain the Configuration object.
    ''' </remarks>
    Friend Shared Function GetAppSettingsString(ByVal config As Configuration, ByVal name As String, ByVal defaultValue As String) As String
        Dim section As System.Configuration.AppSettingsSection = config.AppSettings
        Dim element As KeyValueConfigurationElement = section.Settings.Item(name)
        ' An empty value attribute is returned as "", not as the default. The integer and boolean
        ' readers then fail to parse it and use their default.
        If element Is Nothing OrElse element.Value Is Nothing Then Return defaultValue
        Return element.Value
    End Function
    ''' <summary>
    ''' Gets the appSettings value.
    ''' </summary>
    ''' <param name="name">The setting name</param>
    ''' <returns>The value on a string.</returns>
    ''' <remarks>
    ''' It uses the current executing assembly. If configuration is linked, then use
    ''' the GetString overloaded overload that takes a Configuration parameter.
    ''' </remarks>
    Friend Shared Function GetAppSettingsString(ByVal name As String, ByVal defaultValue As String) As String
        ' This opens the running program's config, not this assembly's. The two differ when this
        ' code is in a DLL. The file is reopened on every call, so edits on disk show up on the
        ' next read.
        Dim config As Configuration = ConfigurationManager.OpenExeConfiguration(ConfigurationUserLevel.None)
        Return GetAppSettingsString(config, name, defaultValue)
    End Function
    ''' <summary>
    ''' Gets the appSettings value.
    ''' </summary>
    ''' <param name="config">The Configuration object.</param>
    ''' <param name="name">The seting name.</param>
    ''' <returns>The value as an integer.</returns>
    ''' <remarks>
    ''' Remember that if configuration file is linked, then ConfigurationManager
    ''' must be used to obtain the Configuration object.
    ''' </remarks>
    Friend Shared Function GetAppSettingsInteger(ByVal config As Configuration, ByVal name As String, ByVal defaultValue As Integer) As Integer
        Dim s As String = GetAppSettingsString(config, name, Nothing)
        Return ParseInteger(s, defaultValue)
    End Function
    ''' <summary>
    ''' Gets the appSettings value.
    ''' </summary>
    ''' <param name="name">The setting name</param>
    ''' <returns>The value as an integer.</returns>
    ''' <remarks>
    ''' It uses the current executing assembly. If configuration is linked, then use
    ''' the GetInteger overloaded overload that takes a Configuration parameter.
    ''' </remarks>
    Friend Shared Function GetAppSettingsInteger(ByVal name As String, ByVal defaultValue As Integer) As Integer
        Dim s As String = GetAppSettingsString(name, Nothing)
        Return ParseInteger(s, defaultValue)
    End Function
    ''' <summary>
    ''' Gets the appSettings value.
    ''' </summary>
    ''' <param name="config">The Configuration object.</param>
    ''' <param name="name">The setting name</param>
    ''' <returns>The value as a boolean.</returns>
    ''' <remarks>
    ''' Remember that if configuration file is linked, then ConfigurationManager
    ''' must be used to obtain the Configuration object.
    ''' </remarks>
    Friend Shared Function GetAppSettingsBoolean(ByVal config As Configuration, ByVal name As String, ByVal defaultValue As Boolean) As Boolean
        Dim s As String = GetAppSettingsString(config, name, Nothing)
        Return ParseBoolean(s, defaultValue)
    End Function
    ''' <summary>
    ''' Gets the appSettings value.
    ''' </summary>
    ''' <param name="name">The setting name</param>
    ''' <param name="defaultValue">The default boolean value.</param>
    ''' <returns>The value as a boolean.</returns>
    ''' <remarks>
    ''' It uses the current executing assembly. If configuration is linked, then use
    ''' the GetBoolean overloaded overload that takes a Configuration parameter.
    ''' </remarks>
    Friend Shared Function GetAppSettingsBoolean(ByVal name As String, ByVal defaultValue As Boolean) As Boolean
        Dim s As String = GetAppSettingsString(name, Nothing)
        Return ParseBoolean(s, defaultValue)
    End Function
    ''' <summary>
    ''' Gets a string value from the KeyValueConfigurationCollection.
    ''' </summary>
    ''' <param name="settings">The collection.</param>
    ''' <param name="name">The key.</param>
    ''' <param name="defaultValue">The default value.</param>
    ''' <returns>The value associated to the key.</returns>
    Friend Shared Function GetString(ByVal settings As KeyValueConfigurationCollection, ByVal name As String, ByVal defaultValue As String) As String
        Try
            ' The indexer returns Nothing for a missing key. An empty value is returned as "".
            Dim element As KeyValueConfigurationElement = settings(name)
            If element Is Nothing Then
                Return defaultValue
            Else
                Return element.Value
            End If
        Catch ex As FormatException
            Return defaultValue
        End Try
    End Function
    ''' <summary>
    ''' Gets an integer value from the KeyValueConfigurationCollection.
    ''' </summary>
    ''' <param name="settings">The collection.</param>
    ''' <param name="name">The key.</param>
    ''' <param name="defaultValue">The default value.</param>
    ''' <returns>The value associated to the key.</returns>
    Friend Shared Function GetInteger(ByVal settings As KeyValueConfigurationCollection, ByVal name As String, ByVal defaultValue As Integer) As Integer
        Try
            Dim element As KeyValueConfigurationElement = settings(name)
            If element Is Nothing Then
                Return defaultValue
            Else
                ' Invariant culture keeps the result the same on every machine. A value outside
                ' Int32 range, such as "3000000000", gives the default.
                Return Convert.ToInt32(element.Value, CultureInfo.InvariantCulture)
            End If
        Catch ex As FormatException
            Return defaultValue
        Catch ex As OverflowException
            Return defaultValue
        End Try
    End Function
    ''' <summary>
    ''' Gets a boolean value from the KeyValueConfigurationCollection.
    ''' </summary>
    ''' <param name="settings">The collection.</param>
    ''' <param name="name">The key.</param>
    ''' <param name="defaultValue">The default value.</param>
    ''' <returns>The value associated to the key.</returns>
    Friend Shared Function GetBoolean(ByVal settings As KeyValueConfigurationCollection, ByVal name As String, ByVal defaultValue As Boolean) As Boolean
        Try
            Dim element As KeyValueConfigurationElement = settings(name)
            If element Is Nothing Then
                Return defaultValue
            Else
                ' Only "True" or "False" in any case is accepted here. "1" raises FormatException
                ' and gives the default, unlike ParseBoolean.
                Return Convert.ToBoolean(element.Value, CultureInfo.InvariantCulture)
            End If
        Catch ex As FormatException
            Return defaultValue
        End Try
    End Function
    ''' <summary>
    ''' Gets a time value from the KeyValueConfigurationCollection.
    ''' </summary>
    ''' <param name="settings">The collection.</param>
    ''' <param name="name">The key.</param>
    ''' <param name="defaultValue">The default value.</param>
    ''' <returns>The value associated to the key.</returns>
    Friend Shared Function GetTimeSpan(ByVal settings As KeyValueConfigurationCollection, ByVal name As String, ByVal defaultValue As TimeSpan) As TimeSpan
        Dim element As KeyValueConfigurationElement = Nothing
        Try
            element = settings(name)
            If element Is Nothing OrElse element.Value Is Nothing Then
                Return defaultValue
            End If
            Dim interval As TimeSpan
            ' "01:30" gives 1 hour 30 minutes, and "1.02:00:00" gives 1 day 2 hours.
            If TimeSpan.TryParse(element.Value, CultureInfo.InvariantCulture, interval) Then
                Return interval
            End If
            Dim clockTime As DateTime
            ' Clock text that TimeSpan rejects, such as "2:30 PM", parses as a time of day, giving
            ' 14:30. Any date part is dropped.
            If DateTime.TryParse(element.Value, CultureInfo.InvariantCulture, DateTimeStyles.None, clockTime) Then
                Return clockTime.TimeOfDay
            End If
            Return defaultValue
        Catch ex As FormatException
            Return defaultValue
        End Try
    End Function
    ''' <summary>
    ''' Gets the application culture.
    ''' </summary>
    Friend Shared Function GetAppCulture() As CultureInfo
        ' The "appCulture" key is read from the running program's config. If it is missing or
        ' empty, the current culture is used.
        Dim culture As String = GetAppSettingsString("appCulture", Nothing)
        If String.IsNullOrEmpty(culture) Then Return CultureInfo.CurrentCulture
        Try
            ' An unknown culture name raises CultureNotFoundException, which also falls back to
            ' the current culture.
            Return CultureInfo.GetCultureInfo(culture)
        Catch ex As CultureNotFoundException
            Return CultureInfo.CurrentCulture
        End Try
    End Function
    ''' <summary>
    ''' Gets the Local Configuration File pathname.
    ''' </summary>
    ''' <returns>The Local Configuration File.</returns>
    ''' <remarks>This is for the same directory from where the program started.</remarks>
    Friend Shared Function GetLocalConfigurationFileName() As String
        ' The folder is the working directory, not the program's folder. They differ when the
        ' program is started from elsewhere. RestartAsAdmin passes this same directory to the
        ' elevated process.
        Return Path.Combine(Environment.CurrentDirectory, Path.GetFileName(System.Reflection.Assembly.GetExecutingAssembly.Location) & ".config")
    End Function
    ''' <summary>
    ''' Gets the Configuration File pathname.
    ''' </summary>
    ''' <returns>The Configuration File.</returns>
    Friend Shared Function GetConfigurationFileName() As String
        ' This uses Location, not CodeBase as GetAssemblyConfiguration does. With shadow copying,
        ' Location points at the cached copy.
        Return System.Reflection.Assembly.GetExecutingAssembly.Location & ".config"
    End Function
    ''' <summary>
    ''' Gets the User Configuration File pathname.
    ''' </summary>
    ''' <param name="appRoot">The application root in User profile.</param>
    ''' <returns>The User Configuration File.</returns>
    ''' <example>Configuration.GetUserConfigurationFileName("MyAppFolder")</example>
    Friend Shared Function GetUserConfigurationFileName(ByVal appRoot As String) As String
        ' The appRoot is joined to the file name with no separator, so it must end in a backslash.
        ' "MyAppFolder\" gives "%LOCALAPPDATA%\MyAppFolder\Tool.exe.config".
        Return Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\" & appRoot & Path.GetFileName(System.Reflection.Assembly.GetExecutingAssembly.Location) & ".config"
    End Function
End Class
