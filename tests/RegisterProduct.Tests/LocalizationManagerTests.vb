Imports System.Globalization
Imports System.IO
Imports Microsoft.Office.Tools.Ribbon
Imports Xunit

''' <summary>
''' Each test reads and writes language files in a folder of its own, which LocalizationManager.Path
''' points at.
''' </summary>
Public Class LocalizationManagerTests
    Implements IDisposable

    Private ReadOnly _Folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    Private ReadOnly _OldPath As String = LocalizationManager.Path

    Public Sub New()
        Directory.CreateDirectory(_Folder)
        LocalizationManager.Path = _Folder
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' A culture with no file clears the loaded translations.
        LocalizationManager.Load("none-", New CultureInfo("en-US"))
        LocalizationManager.Path = _OldPath
        Directory.Delete(_Folder, True)
    End Sub

    Private Shared Function NewRibbon(ByVal ParamArray buttons As RibbonButtonImpl()) As Ribbon
        Dim group As New RibbonGroupImpl With {.Name = "grpData", .Label = "Data"}
        group.Items.AddRange(buttons)
        Dim tab As New RibbonTabImpl With {.Name = "tabMain", .Label = "Main"}
        tab.Groups.Add(group)
        Dim ribbon As New Ribbon With {.Name = "Ribbon1"}
        ribbon.Tabs.Add(tab)
        Return ribbon
    End Function

    <Fact>
    Public Sub SaveRibbonThenSaveWritesTheRibbonLabels()
        LocalizationManager.Load("none-", New CultureInfo("de-DE"))
        LocalizationManager.SaveRibbon(NewRibbon(New RibbonButtonImpl With {.Name = "btnSave", .Label = "Save", .ScreenTip = "Saves"}))
        LocalizationManager.Save()
        Dim lines As String() = File.ReadAllLines(Path.Combine(_Folder, "de_new.txt"))
        Assert.Contains("Ribbon1.tabMain.Label=Main", lines)
        Assert.Contains("Ribbon1.grpData.Label=Data", lines)
        Assert.Contains("Ribbon1.btnSave.Label=Save", lines)
        Assert.Contains("Ribbon1.btnSave.ScreenTip=Saves", lines)
    End Sub

    <Fact>
    Public Sub LoadRibbonTranslatesTheLabelsThatTheFileHolds()
        File.WriteAllLines(Path.Combine(_Folder, "Test-fr.txt"), {"Ribbon1.btnSave.Label=Enregistrer"})
        Dim save As New RibbonButtonImpl With {.Name = "btnSave", .Label = "Save"}
        Dim open As New RibbonButtonImpl With {.Name = "btnOpen", .Label = "Open"}
        LocalizationManager.Load("Test-", New CultureInfo("fr-FR"))
        LocalizationManager.LoadRibbon(NewRibbon(save, open))
        Assert.Equal("Enregistrer", save.Label)
        Assert.Equal("Open", open.Label)
    End Sub

End Class
