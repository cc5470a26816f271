Imports System.Configuration
Imports System.IO
Imports Xunit

Public Class ConfigurationHelperTests

    ''' <summary>
    ''' Writes one appSettings entry for each case the helpers handle and opens the file as a mapped
    ''' exe configuration, so the program's own settings file plays no part.
    ''' </summary>
    Private Shared Function OpenConfig(ByVal fileName As String) As Configuration
        File.WriteAllText(fileName,
            "<?xml version=""1.0""?><configuration><appSettings>" &
            "<add key=""name"" value=""Ada"" /><add key=""empty"" value="""" />" &
            "<add key=""count"" value=""42"" /><add key=""bad"" value=""x1"" />" &
            "<add key=""one"" value=""1"" /><add key=""on"" value=""TRUE"" />" &
            "<add key=""time"" value=""1.02:30:00"" /><add key=""clock"" value=""2:30 PM"" />" &
            "</appSettings></configuration>")
        Dim map As New ExeConfigurationFileMap() With {.ExeConfigFilename = fileName}
        Return ConfigurationManager.OpenMappedExeConfiguration(map, ConfigurationUserLevel.None)
    End Function

    <Fact>
    Public Sub AConfigurationGivesItsValuesOrTheDefaults()
        Dim fileName As String = Path.GetTempFileName()
        Try
            Dim config As Configuration = OpenConfig(fileName)
            Assert.Equal("Ada", ConfigurationHelper.GetAppSettingsString(config, "name", "none"))
            ' A stored empty value comes back as is; only a missing key gives the default.
            Assert.Equal("", ConfigurationHelper.GetAppSettingsString(config, "empty", "none"))
            Assert.Equal("none", ConfigurationHelper.GetAppSettingsString(config, "missing", "none"))
            Assert.Equal(42, ConfigurationHelper.GetAppSettingsInteger(config, "count", 7))
            ' A value that is not an integer falls back to the default, like a missing key does.
            Assert.Equal(7, ConfigurationHelper.GetAppSettingsInteger(config, "bad", 7))
            Assert.Equal(7, ConfigurationHelper.GetAppSettingsInteger(config, "missing", 7))
            ' This overload counts both 1 and TRUE as true.
            Assert.True(ConfigurationHelper.GetAppSettingsBoolean(config, "one", False))
            Assert.True(ConfigurationHelper.GetAppSettingsBoolean(config, "on", False))
            ' The unparsable x1 with a default of True gives True.
            Assert.True(ConfigurationHelper.GetAppSettingsBoolean(config, "bad", True))
        Finally
            File.Delete(fileName)
        End Try
    End Sub

    <Fact>
    Public Sub ACollectionGivesItsValuesOrTheDefaults()
        Dim fileName As String = Path.GetTempFileName()
        Try
            ' The collection overloads read the same file through AppSettings.Settings instead of
            ' the Configuration object.
            Dim settings As KeyValueConfigurationCollection = OpenConfig(fileName).AppSettings.Settings
            Assert.Equal("Ada", ConfigurationHelper.GetString(settings, "name", "none"))
            Assert.Equal("none", ConfigurationHelper.GetString(settings, "missing", "none"))
            Assert.Equal(42, ConfigurationHelper.GetInteger(settings, "count", 7))
            Assert.Equal(7, ConfigurationHelper.GetInteger(settings, "bad", 7))
            Assert.True(ConfigurationHelper.GetBoolean(settings, "on", False))
            ' Unlike GetAppSettingsBoolean, GetBoolean does not read 1 as true, so "one" gives
            ' False here.
            Assert.False(ConfigurationHelper.GetBoolean(settings, "one", False))
            ' 1.02:30:00 parses as 1 day, 2 hours and 30 minutes.
            Assert.Equal(New TimeSpan(1, 2, 30, 0), ConfigurationHelper.GetTimeSpan(settings, "time", TimeSpan.Zero))
            ' A clock time also parses: 2:30 PM becomes 14 hours 30 minutes.
            Assert.Equal(New TimeSpan(14, 30, 0), ConfigurationHelper.GetTimeSpan(settings, "clock", TimeSpan.Zero))
            ' Unparsable and missing values both give the supplied default.
            Assert.Equal(TimeSpan.FromMinutes(5), ConfigurationHelper.GetTimeSpan(settings, "bad", TimeSpan.FromMinutes(5)))
            Assert.Equal(TimeSpan.FromMinutes(5), ConfigurationHelper.GetTimeSpan(settings, "missing", TimeSpan.FromMinutes(5)))
        Finally
            File.Delete(fileName)
        End Try
    End Sub

    <Fact>
    Public Sub ParseBooleanTakesWordsAndNumbers()
        ' Words and numbers both parse: any nonzero number is true (3), 0 is false, and Nothing
        ' gives the default.
        Assert.False(ConfigurationHelper.ParseBoolean("false", True))
        Assert.True(ConfigurationHelper.ParseBoolean("3", False))
        Assert.False(ConfigurationHelper.ParseBoolean("0", True))
        Assert.True(ConfigurationHelper.ParseBoolean("yes", True))
        Assert.True(ConfigurationHelper.ParseBoolean(Nothing, True))
    End Sub

End Class
