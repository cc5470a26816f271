Imports System.Globalization
Imports System.IO
Imports System.Windows.Forms
Imports Microsoft.Office.Tools.Ribbon
Imports Xunit

''' <summary>
''' Each test reads and writes language files in a folder of its own, which LocalizationManager.Path
''' points at.
''' </summary>
Public Class LocalizationManagerTests
    Implements IDisposable

    ''' <summary>
    ''' A random folder per test instance keeps language files from different tests apart.
    ''' </summary>
    Private ReadOnly _Folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    ''' <summary>
    ''' Path is shared, so the previous value is kept to restore in Dispose.
    ''' </summary>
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

    ''' <summary>
    ''' Builds a ribbon, one tab, one group and the buttons. Keys use the ribbon name and the
    ''' element name, not the tab and group path.
    ''' </summary>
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
        ' With no file for de-DE, Save still writes a file named after the language, de_new.txt.
        LocalizationManager.Load("none-", New CultureInfo("de-DE"))
        LocalizationManager.SaveRibbon(NewRibbon(New RibbonButtonImpl With {.Name = "btnSave", .Label = "Save", .ScreenTip = "Saves"}))
        LocalizationManager.Save()
        Dim lines As String() = File.ReadAllLines(Path.Combine(_Folder, "de_new.txt"))
        Assert.Contains("Ribbon1.tabMain.Label=Main", lines)
        Assert.Contains("Ribbon1.grpData.Label=Data", lines)
        Assert.Contains("Ribbon1.btnSave.Label=Save", lines)
        ' Tabs, groups and buttons are each recorded under Ribbon1 and their own name.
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
        ' Only labels the file holds change; others keep their text.
        Assert.Equal("Open", open.Label)
    End Sub

    <Fact>
    Public Sub LoadTakesTheCultureFileBeforeTheLanguageFile()
        ' In a value, \r\n becomes a line break. A line starting with a semicolon is skipped, and
        ' so is a line without =.
        File.WriteAllLines(Path.Combine(_Folder, "Test-fr-CA.txt"), {"String.Hello=Allo\r\nToi", ";String.Note=x", "no separator"})
        File.WriteAllLines(Path.Combine(_Folder, "Test-fr.txt"), {"String.Hello=Bonjour"})
        LocalizationManager.Load("Test-", New CultureInfo("fr-CA"))
        ' A String. key is read by GetString under the rest of its name.
        Assert.Equal("Allo" & vbCrLf & "Toi", LocalizationManager.GetString("Hello"))
        ' The culture file beats the language file for fr-CA.
        Assert.Null(LocalizationManager.GetValue(";String.Note"))
        LocalizationManager.Load("Test-", New CultureInfo("fr-FR"))
        ' With no fr-FR file, the fr file is used, yet CultureInfo still reports fr-FR.
        Assert.Equal("Bonjour", LocalizationManager.GetString("Hello"))
        Assert.Equal(New CultureInfo("fr-FR"), LocalizationManager.CultureInfo)
    End Sub

    <Fact>
    Public Sub GetStringFallsBackToTheNameAndFormatsItsArguments()
        LocalizationManager.AddString("TestGreeting", "Hello {0}")
        ' Adding a name again keeps the first text.
        LocalizationManager.AddString("TestGreeting", "Hi {0}")
        LocalizationManager.AddString("TestBroken", "Hello {x}")
        ' An unknown name comes back as itself.
        Assert.Equal("TestUnknown", LocalizationManager.GetString("TestUnknown"))
        Assert.Equal("Hello Ada", LocalizationManager.GetString("TestGreeting", "Ada"))
        ' A text that fails to format is returned without the arguments instead of throwing.
        Assert.Equal("Hello {x}", LocalizationManager.GetString("TestBroken", "Ada"))
    End Sub

    <Fact>
    Public Sub LoadFormTranslatesAndALanguageWithoutFileRestoresTheTexts()
        ' Form keys are the form name, the control name and Text. The form's own caption uses the
        ' form name twice.
        File.WriteAllLines(Path.Combine(_Folder, "Test-es.txt"), {"FormRegistration.btnRegister.Text=Registrar", "FormRegistration.FormRegistration.Text=Registro"})
        Using form As New FormRegistration()
            LocalizationManager.Load("Test-", New CultureInfo("es-ES"))
            LocalizationManager.Load(form)
            Assert.Equal("Registrar", form.btnRegister.Text)
            Assert.Equal("Registro", form.Text)
            ' Controls without an entry keep the designer text.
            Assert.Equal("Close", form.btnClose.Text)
            LocalizationManager.Load("Test-", New CultureInfo("it-IT"))
            LocalizationManager.Load(form)
            ' Loading a language without a file restores the designer texts, so the originals must
            ' be remembered across loads.
            Assert.Equal("Register", form.btnRegister.Text)
            Assert.Equal("Product Registration", form.Text)
        End Using
    End Sub

    ''' <summary>Runs the action, closing each message box that it shows; returns how many there were.</summary>
    Private Shared Function CloseMessageBoxes(ByVal action As Action) As Integer
        Dim closed As Integer = 0
        Using timer As New Timer With {.Interval = 100}
            AddHandler timer.Tick, Sub()
                                       ' The list is copied first, because closing a form changes
                                       ' OpenForms.
                                       For Each box As Form In Application.OpenForms.OfType(Of Form)().Where(Function(f) f.Modal).ToList()
                                           box.Close()
                                           closed += 1
                                       Next
                                   End Sub
            timer.Start()
            action()
        End Using
        Return closed
    End Function

    <Fact>
    Public Sub LoadFormTranslatesTheStatusBarAndPassesOverOtherToolStripItems()
        ' Status bar items are translated by name, while the unnamed label in the plain ToolStrip
        ' is passed over.
        File.WriteAllLines(Path.Combine(_Folder, "Test-es.txt"), {"FormRegistration.lblReady.Text=Listo"})
        Dim ready As New ToolStripStatusLabel("Ready") With {.Name = "lblReady"}
        Dim statusBar As New StatusStrip()
        statusBar.Items.Add(ready)
        Using form As New FormRegistration()
            form.Controls.Add(New ToolStrip(New ToolStripLabel("Label")))
            form.Controls.Add(statusBar)
            LocalizationManager.Load("Test-", New CultureInfo("es-ES"))
            ' Guards the test against any box that Load shows, so none blocks it.
            CloseMessageBoxes(Sub() LocalizationManager.Load(form))
            Assert.Equal("Listo", ready.Text)
        End Using
    End Sub

    <Fact>
    Public Sub SaveShowsAMessageWhenTheFileCannotBeWritten()
        LocalizationManager.Load("none-", New CultureInfo("de-DE"))
        ' A folder with the output file's name makes the write fail. Save then shows exactly one
        ' box instead of throwing.
        Directory.CreateDirectory(Path.Combine(_Folder, "de_new.txt"))
        Assert.Equal(1, CloseMessageBoxes(Sub() LocalizationManager.Save()))
    End Sub

    <Fact>
    Public Sub AvailableInterfaceCulturesListsTheFilesLanguagesAndEnglish()
        File.WriteAllText(Path.Combine(_Folder, "Test-fr.txt"), "")
        File.WriteAllText(Path.Combine(_Folder, "Other-de.txt"), "")
        ' Only files with the given prefix count, and English is always in the list.
        Dim names As List(Of String) = LocalizationManager.AvailableInterfaceCultures("Test-").Select(Function(c) c.Name).ToList()
        Assert.Contains("fr", names)
        Assert.Contains("en", names)
        Assert.DoesNotContain("de", names)
    End Sub

    ' The comment below the root is passed over.
    Private Const RibbonXml As String = "<?xml version=""1.0""?><customUI><!-- tabs --><ribbon><tabs>" &
        "<tab id=""x:tabMain"" label=""Main""><group id=""grpData"" label=""Data"">" &
        "<button id=""btnSave"" label=""Save"" screentip=""Saves""/><button id=""btnSaveAs"" label=""Save""/>" &
        "</group></tab></tabs></ribbon></customUI>"

    <Fact>
    Public Sub TranslateRibbonXmlTranslatesByIdAndByClone()
        ' The prefix before the colon in x:tabMain is ignored when matching. Double quotes in a
        ' translation become single quotes in the attribute.
        File.WriteAllLines(Path.Combine(_Folder, "Test-fr.txt"), {"Ribbon1.btnSave.Label=Enregistrer", "Ribbon1.tabMain.Label=""Accueil"""})
        LocalizationManager.Load("Test-", New CultureInfo("fr-FR"))
        Dim plain As String = LocalizationManager.TranslateRibbonXml("Ribbon1", RibbonXml)
        Assert.Contains("<tab id=""x:tabMain"" label=""'Accueil'"">", plain)
        ' The output is written back with a space before /> and with untranslated attributes kept.
        Assert.Contains("<button id=""btnSave"" label=""Enregistrer"" screentip=""Saves"" />", plain)
        Assert.Contains("<button id=""btnSaveAs"" label=""Save"" />", plain)
        Dim clones As New Dictionary(Of String, String) From {{"btnSaveAs", "btnSave"}}
        ' A clone entry gives btnSaveAs the label of btnSave.
        Dim cloned As String = LocalizationManager.TranslateRibbonXml("Ribbon1", RibbonXml, clones)
        Assert.Contains("<button id=""btnSaveAs"" label=""Enregistrer"" />", cloned)
        ' An empty XML string throws ArgumentNullException.
        Assert.Throws(Of ArgumentNullException)(Function() LocalizationManager.TranslateRibbonXml("Ribbon1", ""))
    End Sub

    <Fact>
    Public Sub SaveRibbonXmlTranslationRecordsTheTextsButNotTheClones()
        ' Records the XML's own texts under the lower-case attribute names, using ids without
        ' prefixes. Cloned ids are left out.
        LocalizationManager.SaveRibbonXmlTranslation("Ribbon1", RibbonXml, New Dictionary(Of String, String) From {{"btnSaveAs", "btnSave"}})
        Assert.Equal("Saves", LocalizationManager.GetValue("Ribbon1.btnSave.screentip"))
        Assert.Equal("Main", LocalizationManager.GetValue("Ribbon1.tabMain.label"))
        Assert.Null(LocalizationManager.GetValue("Ribbon1.btnSaveAs.label"))
    End Sub

End Class
