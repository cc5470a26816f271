' Keeps the interface translations of a Windows Forms application and an Office ribbon add-in as
' case-insensitive key/value text, and applies them to live controls and ribbon XML. Load(prefix,
' culture) fills the loaded table from a "key=value" text file, then Load(form), LoadRibbon and
' TranslateRibbonXml walk controls or XML nodes and set captions from it. On first overwrite each
' original caption goes into a second, default table, so a later language that lacks a key puts
' the original caption back. Save(form), SaveRibbon and SaveRibbonXmlTranslation go the other way
' and collect current captions into the loaded table, which Save() writes out. GetString reads
' "String."-prefixed keys for messages built in code, with AddString registering their built-in
' defaults.
Imports System.IO
Imports System.Globalization
Imports System.Text

''' <summary>
''' Static class which holds the current culture and the loaded translations of the interface.
''' </summary>
''' <remarks></remarks>
Public NotInheritable Class LocalizationManager
    ''' <summary>
    ''' Private constructor, so the class cannot be created; every member is Shared and all callers
    ''' share one set of tables.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Built-in captions: the value a control had before a translation first replaced it, plus
    ''' texts registered through AddString. Load(prefix, culture) never clears this table, so
    ''' originals survive a language switch.
    ''' </summary>
    Private Shared dicDefault As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Translations read from the current language file, or captions gathered by the Save methods.
    ''' Both tables ignore case, so "Ribbon1.btnSave.label" and "Ribbon1.btnSave.Label" are the same
    ''' key.
    ''' </summary>
    Private Shared dicLoaded As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' Current culture for string and number format and the main direction
    ''' </summary>
    Public Shared Property CultureInfo As CultureInfo = New CultureInfo("EN-US")

    ''' <summary>
    ''' Path to translations
    ''' </summary>
    Public Shared Property Path As String = Application.StartupPath

    ' Name of ribbon
    Private Shared _RibbonName As String = Nothing

    ' Dictionary with the clones id values
    Private Shared _CloneIDList As IDictionary(Of String, String) = Nothing

    ''' <summary>
    ''' Looking for the culture info programatically
    ''' </summary>
    ''' <param name="name">Name of required culture info</param>
    ''' <returns>Culture info</returns>
    ''' <remarks>If name is empty or it is not a valid culture name
    '''  then the function returns the defaultCultureInfo (at the moment the code is ready to run other language
    '''   than U.S. English)</remarks>
    Public Shared Function GetCultureInfoByName(name As String, defaultCultureInfo As CultureInfo) As CultureInfo
        ' A name that is not a valid culture raises CultureNotFoundException, which is swallowed
        ' so that the fallback below is used instead.
        Try
            If Not String.IsNullOrEmpty(name) Then Return New CultureInfo(name)
        Catch ex As System.Globalization.CultureNotFoundException
        Catch ex As System.ArgumentNullException
        End Try

        ' Fallback order: the caller's default culture, then "en-US" when the caller passes
        ' Nothing.
        If defaultCultureInfo IsNot Nothing Then
            Return defaultCultureInfo
        Else
            Return New CultureInfo("en-US")
        End If
    End Function
    ''' <summary>
    ''' Search in translation for a pattern file name a get the available cultures.
    ''' It searches the last country file and neutral files. 
    ''' </summary>
    ''' <param name="prefix">Prefix of translation file.</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function AvailableInterfaceCultures(prefix As String) As IList(Of CultureInfo)
        Dim ret As New List(Of CultureInfo)
        ' File names are compared without case, matching how file names are found on the file
        ' system.
        Dim names As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Dim di As New DirectoryInfo(Path)
        ' For prefix "lang_" this gathers names such as "lang_de.txt" from the translation folder.
        For Each fi As FileInfo In di.GetFiles(prefix & "*.txt")
            names.Add(fi.Name)
        Next

        ' Only neutral cultures are tested, against prefix+Name and prefix+two-letter code. A
        ' country file alone such as "lang_de-DE.txt" therefore does not make German appear here.
        ' English is always offered whether or not a file exists.
        For Each cult As CultureInfo In CultureInfo.GetCultures(CultureTypes.NeutralCultures)
            If Not names.Contains(prefix & cult.Name & ".txt") AndAlso _
               Not names.Contains(prefix & cult.TwoLetterISOLanguageName & ".txt") AndAlso _
               cult.TwoLetterISOLanguageName <> "en" Then Continue For
            If Not ret.Contains(cult) Then ret.Add(cult)
        Next

        Return ret
    End Function

    Public Shared Function InstalledCultures() As IList(Of CultureInfo)
        Dim Ret As New List(Of CultureInfo)

        ' Several input languages can share one culture, so duplicates are dropped.
        For Each input As InputLanguage In InputLanguage.InstalledInputLanguages
            If Not Ret.Contains(input.Culture) Then Ret.Add(input.Culture)
        Next
        Return Ret
    End Function

    Public Shared Sub Load(prefix As String, ByVal cultureInfo As CultureInfo)
        ' The culture is stored even when no file is found below; Save() later takes its file name
        ' from it.
        LocalizationManager.CultureInfo = cultureInfo

        ' Old translations are removed first, so a language without a file leaves only the
        ' defaults, and ApplyFormLoad then restores original captions.
        dicLoaded.Clear()

        Dim sep = New Char(0) {"="c}
        ' Create file name
        Dim filename As String
        ' Lookup order for prefix "lang_" and culture de-DE: "lang_de-DE.txt" first, then
        ' "lang_de.txt"; if neither exists the method returns with an empty loaded table.
        If File.Exists(Path & "\" & prefix & cultureInfo.Name & ".txt") Then
            filename = Path & "\" & prefix & cultureInfo.Name & ".txt"
        ElseIf File.Exists(Path & "\" & prefix & cultureInfo.TwoLetterISOLanguageName & ".txt") Then
            filename = Path & "\" & prefix & cultureInfo.TwoLetterISOLanguageName & ".txt"
        Else
            Return
        End If

        Dim matrix As String() = Nothing

        Try

            ' Process file
            Using sr = New StreamReader(filename, Encoding.UTF8, True)

                While sr.Peek() >= 0
                    ' Split at the first "=" only, so values may contain "=":
                    ' "frmMain.lblA.Text=x=y" gives key "frmMain.lblA.Text" and value "x=y".
                    matrix = sr.ReadLine().Split(sep, 2)
                    ' Lines without "=" and lines whose key starts with ";" are skipped. For a
                    ' repeated key the later line wins.
                    If matrix.Length > 1 And Not matrix(0).StartsWith(";", StringComparison.Ordinal) Then
                        ' The file stores line breaks as the two-character text \r\n; they become
                        ' real CR LF here.
                        dicLoaded(matrix(0)) = matrix(1).Replace("\r\n", vbCrLf)
                    End If

                End While
            End Using

        Catch ex As IOException
        End Try


    End Sub

    ''' <summary>
    ''' Writes one line per non-empty entry, with loaded values taking precedence over defaults.
    ''' Real line breaks of any kind (CR LF, lone CR, lone LF) are written as the text \r\n so each
    ''' entry stays on one line and Load can read it back.
    ''' </summary>
    Public Shared Sub Save()
        Dim thefile As New List(Of String)
        For Each kvp As KeyValuePair(Of String, String) In dicLoaded
            If Not String.IsNullOrEmpty(kvp.Value) Then thefile.Add(String.Format(CultureInfo.InvariantCulture,
                                                                                   "{0}={1}",
                                                                                   kvp.Key,
                        kvp.Value.Replace(ControlChars.CrLf, "\r\n").Replace(ControlChars.Cr, "\r\n").Replace(ControlChars.Lf, "\r\n")))
        Next
        ' Defaults only fill keys that the loaded table lacks, so a partial translation is saved
        ' together with the original captions for the rest.
        For Each kvp As KeyValuePair(Of String, String) In dicDefault
            If Not dicLoaded.ContainsKey(kvp.Key) AndAlso Not String.IsNullOrEmpty(kvp.Value) Then _
                thefile.Add(String.Format(CultureInfo.InvariantCulture,
                                          "{0}={1}",
                                          kvp.Key,
                        kvp.Value.Replace(ControlChars.CrLf, "\r\n").Replace(ControlChars.Cr, "\r\n").Replace(ControlChars.Lf, "\r\n")))
        Next
        thefile.Sort()

        ' The name uses the culture last given to Load, not the prefix: for German it is
        ' "de_new.txt" in the translation folder.
        Dim filename = Path & "\" & CultureInfo.TwoLetterISOLanguageName & "_new.txt"

        Try
            File.WriteAllLines(filename,
                               thefile,
                               Encoding.UTF8)
        Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is UnauthorizedAccessException
            ' The message is registered as a default string only; the box shows the exception
            ' message itself.
            AddString("SaveLanguageFileError", "It is an error due the saving of the language file\r\n{0}")
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "SaveLanguageFile")
        End Try

    End Sub

    ''' <summary>
    ''' Callback that reads or writes one property of one control; ApplyFormLoad and ApplyFormSave
    ''' are the two implementations.
    ''' </summary>
    Private Delegate Sub ApplyFormFunc(formName As String, control As Object, propertyName As String)
    ''' <summary>
    ''' Walks a control tree and calls func for each text property it knows. The first Select picks
    ''' properties by exact type name, so a subclass of a listed type falls to Case Else; the second
    ''' Select recurses into child items or controls. The calls are late bound, because controls
    ''' arrive as Object.
    ''' </summary>
    Private Shared Sub ApplyForm(formName As String, control As Object, func As ApplyFormFunc)
        Select Case control.GetType.ToString
            Case "System.Windows.Forms.Button", "System.Windows.Forms.CheckBox", "System.Windows.Forms.RadioButton",
                    "System.Windows.Forms.Label", "System.Windows.Forms.GroupBox",
                    "System.Windows.Forms.TabPage", "System.Windows.Forms.LinkLabel",
                    "System.Windows.Forms.ToolStripMenuItem", "System.Windows.Forms.ToolStripButton",
                    "System.Windows.Forms.ToolStripStatusLabel"
                ' Only the Text property is translated for these simple controls.
                For Each name As String In {"Text"}
                    func.Invoke(formName, control, name)
                Next

            Case "System.Windows.Forms.ListView"
                Dim lv = CType(control, Windows.Forms.ListView)
                ' List views return early: only their column headers are visited, and there is no
                ' recursion into child controls.
                For Each column In lv.Columns
                    ApplyForm(formName, column, func)
                Next
                Return

            Case "System.Windows.Forms.ColumnHeader"
                For Each name As String In {"Text"}
                    func.Invoke(formName, control, name)
                Next
                Return

            Case "System.Windows.Forms.DataGridView"
                Dim dgv = CType(control, Windows.Forms.DataGridView)
                ' Grid columns are visited one by one, and each is matched by its own type below.
                For Each col In dgv.Columns
                    ApplyForm(formName, col, func)
                Next
                Return
            Case "System.Windows.Forms.DataGridViewButtonColumn", "System.Windows.Forms.DataGridViewCheckBoxColumn",
              "System.Windows.Forms.DataGridViewComboBoxColumn", "System.Windows.Forms.DataGridViewImageColumn",
              "System.Windows.Forms.DataGridViewLinkColumn", "System.Windows.Forms.DataGridViewTextBoxColumn",
              "SaveToDB.Forms.DataGridViewComboBoxColumnEdit"
                ' Grid columns carry their caption in HeaderText rather than Text.
                For Each name As String In {"HeaderText"}
                    func.Invoke(formName, control, name)
                Next

                Return
            Case "System.Windows.Forms.Panel", "System.Windows.Forms.FlowLayoutPanel", "System.Windows.Forms.TextBox"
                ' nop
            Case "System.Windows.Forms.MaskedTextBox", "System.Windows.Forms.DataGridView", "System.Windows.Forms.ComboBox",
                 "System.Windows.Forms.ListBox", "System.Windows.Forms.MonthCalendar", "System.Windows.Forms.TabControl",
                 "System.Windows.Forms.SplitContainer", "System.Windows.Forms.SplitterPanel", "System.Windows.Forms.VScrollBar",
                 "System.Windows.Forms.HScrollBar", "System.Windows.Forms.TableLayoutPanel", "System.Windows.Forms.PictureBox",
                 "System.Windows.Forms.TrackBar", "System.Windows.Forms.WebBrowser", "System.Windows.Forms.MenuStrip",
                 "System.Windows.Forms.ToolStrip", "System.Windows.Forms.ToolStripContainer", "System.Windows.Forms.ToolStripContentPanel",
                 "System.Windows.Forms.ToolStripComboBox", "System.Windows.Forms.ToolStripPanel", "System.Windows.Forms.ToolStripSeparator",
                 "System.Windows.Forms.StatusStrip", "Microsoft.VisualBasic.PowerPacks.ShapeContainer"
                ' not have the text value
            Case Else
                ' Only types whose direct base is Form are treated as forms here; a form derived
                ' from another form goes on to the UserControl test and then to the message box.
                If control.GetType.BaseType.ToString = "System.Windows.Forms.Form" Then
                    For Each name As String In {"Text"}
                        func.Invoke(formName, control, name)
                    Next
                ElseIf TypeOf control Is Windows.Forms.UserControl Then
                    For Each name As String In {"Text"}
                        func.Invoke(formName, control, name)
                    Next
                Else
                    Try
                        ' Unknown control types are shown in a message box naming the form and the
                        ' type. Control.Name is read late bound, so objects without a Name fall to
                        ' the Catch and are shown without one.
                        MsgBox(formName & " " & control.Name & " " & control.GetType.ToString, MsgBoxStyle.Exclamation)
                    Catch ex As Exception
                        MsgBox(formName & " " & control.GetType.ToString, MsgBoxStyle.Exclamation)
                    End Try

                End If
        End Select


        Select Case control.GetType.ToString
            Case "System.Windows.Forms.MenuStrip", "System.Windows.Forms.ToolStrip", "System.Windows.Forms.StatusStrip"
                ' Strips keep their buttons and menu items in Items, not in Controls.
                For Each menuItem In control.Items
                    ApplyForm(formName, menuItem, func)
                Next
            Case "System.Windows.Forms.ToolStripMenuItem"
                ' Sub-menus are reached through DropDownItems, so nested menus of any depth are
                ' visited.
                For Each menuItem In control.DropDownItems
                    ApplyForm(formName, menuItem, func)
                Next
            Case "System.Windows.Forms.ToolStripButton", "System.Windows.Forms.ToolStripStatusLabel", "System.Windows.Forms.ToolStripSeparator",
                 "System.Windows.Forms.ToolStripComboBox"
                ' nop
            Case Else
                ' Tool strip items of the types not listed above have no Controls collection.
                If TypeOf control Is ToolStripItem Then Return
                ' Every other control, including the types skipped above such as Panel and
                ' TabControl, is searched through its Controls collection.
                For Each obj In control.Controls
                    ApplyForm(formName, obj, func)
                Next

        End Select

    End Sub

    Private Shared Sub ApplyFormLoad(formName As String, control As Object, propertyName As String)
        Dim name As String = control.Name
        If name.Contains("Copyright") Then Return

        ' Key example: form "frmMain", control "btnOk", property "Text" gives
        ' "frmMain.btnOk.Text".
        Dim key As String = formName & "." & name & "." & propertyName

        If String.IsNullOrEmpty(name) Then
            Select Case control.GetType.ToString
                Case "System.Windows.Forms.ColumnHeader"
                    ' Unnamed column headers are keyed by their current text instead: header text
                    ' "Name" gives "frmMain.ColumnHeaderName.Text". The key therefore depends on
                    ' the text at the time of the call.
                    key = formName & ".ColumnHeader" & control.Text & "." & propertyName
            End Select
        End If

        Dim Ret As String = Nothing
        If dicLoaded.TryGetValue(key, Ret) Then
            ' The original caption is captured only once, before the first overwrite, so repeated
            ' loads keep the true built-in value and not an earlier translation.
            If Not dicDefault.ContainsKey(key) Then
                Dim val = CallByName(control, propertyName, CallType.Get)
                dicDefault(key) = val.ToString
            End If
            CallByName(control, propertyName, CallType.Set, Ret)
        ElseIf dicDefault.TryGetValue(key, Ret) Then
            CallByName(control, propertyName, CallType.Set, Ret)

        End If
    End Sub

    ''' <summary>
    ''' Builds the same key as ApplyFormLoad, so a saved file loads back onto the same controls.
    ''' </summary>
    Private Shared Sub ApplyFormSave(formName As String, control As Object, propertyName As String)
        Dim name As String = control.Name
        If name.Contains("Copyright") Then Return
        Dim key As String = formName & "." & name & "." & propertyName

        If String.IsNullOrEmpty(name) Then
            Select Case control.GetType.ToString
                Case "System.Windows.Forms.ColumnHeader"
                    key = formName & ".ColumnHeader" & control.Text & "." & propertyName
            End Select
        End If

        ' Existing entries are kept, so captions already translated in the loaded table are not
        ' overwritten by what the control currently shows.
        If Not dicLoaded.ContainsKey(key) Then

            Dim val = CallByName(control, propertyName, CallType.Get)
            ' Only CR LF is escaped here; Save() later escapes lone CR and LF as well.
            dicLoaded(key) = val.ToString.Replace(ControlChars.CrLf, "\r\n")
        End If
    End Sub

    Public Shared Sub Load(ByVal form As Form)
        If form Is Nothing Then Return

        ' The form itself is processed first (its title bar Text, then its child controls through
        ' ApplyForm's recursion).
        ApplyForm(form.Name,
                  form,
                  AddressOf ApplyFormLoad)

        ' Each top-level control is then passed to ApplyForm as well.
        For Each control As Object In form.Controls
            ApplyForm(form.Name, control, AddressOf ApplyFormLoad)
        Next
    End Sub

    Public Shared Sub Save(ByVal form As Form)
        If form Is Nothing Then Return

        ' Same traversal as Load(form), with ApplyFormSave recording values instead of setting
        ' them.
        ApplyForm(form.Name, form, AddressOf ApplyFormSave)
        For Each control As Object In form.Controls
            ApplyForm(form.Name, control, AddressOf ApplyFormSave)
        Next
    End Sub

    ''' <summary>
    ''' Ribbon callback; name is passed separately because drop-down items do not use their own Name
    ''' in the key.
    ''' </summary>
    Private Delegate Sub ApplyRibbonFunc(ribbonName As String, control As Object, name As String, propertyName As String)
    Private Shared Sub ApplyRibbon(ribbonName As String, control As Object, func As ApplyRibbonFunc)
        ' Translate level 1
        Select Case control.GetType.ToString
            ' Matching is on the Office ribbon runtime's implementation type names. Interactive
            ' items get Label, ScreenTip and SuperTip.
            Case "Microsoft.Office.Tools.Ribbon.RibbonButtonImpl", "Microsoft.Office.Tools.Ribbon.RibbonCheckBoxImpl",
                    "Microsoft.Office.Tools.Ribbon.RibbonComboBoxImpl", "Microsoft.Office.Tools.Ribbon.RibbonDropDownImpl",
                    "Microsoft.Office.Tools.Ribbon.RibbonEditBoxImpl", "Microsoft.Office.Tools.Ribbon.RibbonGalleryImpl",
                    "Microsoft.Office.Tools.Ribbon.RibbonMenuImpl", "Microsoft.Office.Tools.Ribbon.RibbonSplitButtonImpl",
                    "Microsoft.Office.Tools.Ribbon.RibbonToggleButtonImpl"

                For Each propertyName In {"Label", "ScreenTip", "SuperTip"}
                    func.Invoke(ribbonName, control, control.Name, propertyName)
                Next

            Case "Microsoft.Office.Tools.Ribbon.RibbonLabelImpl",
                 "Microsoft.Office.Tools.Ribbon.RibbonTabImpl", "Microsoft.Office.Tools.Ribbon.RibbonGroupImpl"
                ' Labels, tabs and groups only carry a Label.
                For Each propertyName In {"Label"}
                    func.Invoke(ribbonName, control, control.Name, propertyName)
                Next
            Case "Microsoft.Office.Tools.Ribbon.RibbonDropDownItemImpl"
                For Each propertyName In {"Label", "ScreenTip", "SuperTip"}
                    ' Drop-down items are keyed by parent name and Tag: parent "ddFormat" with Tag
                    ' "1" gives name "ddFormat.1".
                    func.Invoke(ribbonName, control, control.Parent.Name & "." & control.Tag, propertyName)
                Next
            Case "Microsoft.Office.Tools.Ribbon.RibbonSeparatorImpl"
            Case "Microsoft.Office.Tools.Ribbon.RibbonButtonGroupImpl"
                ' Nop
            Case Else
                ' Unknown ribbon types are reported in a message box rather than skipped silently.
                MsgBox(ribbonName & " " & control.Name & " " & control.GetType.ToString, MsgBoxStyle.Exclamation)
        End Select
    End Sub
    Private Shared Sub ApplyRibbonLoad(ribbonName As String, control As Object, name As String, propertyName As String)
        If name.Contains("Copyright") Then Return

        ' Key example: ribbon "Ribbon1", control "btnSave", property "Label" gives
        ' "Ribbon1.btnSave.Label".
        Dim key As String = ribbonName & "." & name & "." & propertyName

        ' Find old value
        Dim Ret As String = Nothing
        ' Same capture-once and restore logic as ApplyFormLoad.
        If dicLoaded.TryGetValue(key, Ret) Then
            If Not dicDefault.ContainsKey(key) Then
                Dim val = CallByName(control, propertyName, CallType.Get)

                dicDefault(key) = val.ToString
            End If
            CallByName(control, propertyName, CallType.Set, Ret)
        ElseIf dicDefault.TryGetValue(key, Ret) Then
            CallByName(control, propertyName, CallType.Set, Ret)

        End If

    End Sub
    Private Shared Sub ApplyRibbonSave(ribbonName As String, control As Object, name As String, propertyName As String)
        If name.Contains("Copyright") Then Return

        Dim key As String = ribbonName & "." & name & "." & propertyName

        ' Existing entries win, as in ApplyFormSave; ribbon values are stored without escaping
        ' line breaks.
        If Not dicLoaded.ContainsKey(key) Then
            Dim val = CallByName(control, propertyName, CallType.Get)
            dicLoaded(key) = val.ToString
        End If

    End Sub

    ''' <summary>
    ''' Walks tabs, their groups and the groups' items. Button groups and galleries are searched one
    ''' level further down, a gallery through both its Buttons and its Items. Other containers are
    ''' not descended into.
    ''' </summary>
    Public Shared Sub LoadRibbon(ribbon As Object)
        ' Translate Tabs
        For Each tab As Object In ribbon.Tabs
            ApplyRibbon(ribbon.Name, tab, AddressOf ApplyRibbonLoad)
            For Each group In tab.Groups
                ApplyRibbon(ribbon.Name, group, AddressOf ApplyRibbonLoad)
                For Each item In group.Items
                    ApplyRibbon(ribbon.Name, item, AddressOf ApplyRibbonLoad)
                    If item.GetType.ToString = "Microsoft.Office.Tools.Ribbon.RibbonButtonGroupImpl" Then
                        For Each button In item.Items
                            ApplyRibbon(ribbon.Name, button, AddressOf ApplyRibbonLoad)
                        Next
                    End If
                    If item.GetType.ToString = "Microsoft.Office.Tools.Ribbon.RibbonGalleryImpl" Then
                        For Each button In item.Buttons
                            ApplyRibbon(ribbon.Name, button, AddressOf ApplyRibbonLoad)
                        Next
                        For Each button In item.Items
                            ApplyRibbon(ribbon.Name, button, AddressOf ApplyRibbonLoad)
                        Next
                    End If
                Next
            Next
        Next
    End Sub

    ''' <summary>
    ''' Same traversal as LoadRibbon, recording captions with ApplyRibbonSave.
    ''' </summary>
    Public Shared Sub SaveRibbon(ribbon As Object)
        ' Translate Tabs
        For Each tab As Object In ribbon.Tabs
            ApplyRibbon(ribbon.Name, tab, AddressOf ApplyRibbonSave)
            For Each group In tab.Groups
                ApplyRibbon(ribbon.Name, group, AddressOf ApplyRibbonSave)
                For Each item In group.Items
                    ApplyRibbon(ribbon.Name, item, AddressOf ApplyRibbonSave)
                    If item.GetType.ToString = "Microsoft.Office.Tools.Ribbon.RibbonButtonGroupImpl" Then
                        For Each button In item.Items
                            ApplyRibbon(ribbon.Name, button, AddressOf ApplyRibbonSave)
                        Next
                    End If
                    If item.GetType.ToString = "Microsoft.Office.Tools.Ribbon.RibbonGalleryImpl" Then
                        For Each button In item.Buttons
                            ApplyRibbon(ribbon.Name, button, AddressOf ApplyRibbonSave)
                        Next
                        For Each button In item.Items
                            ApplyRibbon(ribbon.Name, button, AddressOf ApplyRibbonSave)
                        Next
                    End If
                Next
            Next
        Next
    End Sub

    ''' <summary>
    ''' Looks in the loaded table first, then the defaults, and returns Nothing when neither has the
    ''' key, so callers can leave the original attribute as it is.
    ''' </summary>
    Friend Shared Function GetValue(name As String) As Object
        Dim Ret As String = Nothing
        If dicLoaded.TryGetValue(name, Ret) Then
        ElseIf dicDefault.TryGetValue(name, Ret) Then
        Else
            Return Nothing
        End If
        ' Prepares the text for a ribbon XML attribute: the stored "\r\n" escape becomes the
        ' character reference "&#13;" and double quotes become single quotes.
        Return Ret.Replace("\r\n", "&#13;").Replace("""", "'")
    End Function

    ''' <summary>
    ''' Recursively replaces label, screentip and supertip attribute values in ribbon XML. It uses
    ''' the ribbon name and clone list stored in the shared fields by TranslateRibbonXml.
    ''' </summary>
    Private Shared Sub TranslateNode(root As Xml.XmlNode)
        ' Comments and text nodes have no attributes.
        If root.Attributes Is Nothing Then Return
        ' Built-in Office controls are referenced by idQ instead of id, so both are accepted.
        Dim attributeNode = root.Attributes("id")
        If attributeNode Is Nothing Then
            attributeNode = root.Attributes("idQ")
        End If

        If attributeNode IsNot Nothing Then
            Dim id = attributeNode.Value
            If id.Contains(":") Then
                ' InStr is 1-based and Substring 0-based, so this keeps the text after the first
                ' colon: "x:btnSave" gives InStr 2 and Substring(2) = "btnSave".
                id = id.Substring(InStr(id, ":"))
            End If

            ' Clone button
            Dim idClone As String = Nothing
            If _CloneIDList Is Nothing Then
                'nop
            ElseIf _CloneIDList.TryGetValue(id, idClone) Then
                ' A cloned control takes the translation stored under the id it maps to.
                id = idClone
            End If

            For Each item In {"label", "screentip", "supertip"}
                attributeNode = root.Attributes(item)
                If attributeNode IsNot Nothing Then
                    ' Attribute names stay lowercase ("Ribbon1.btnSave.label"); the tables ignore
                    ' case, so this matches keys saved by SaveRibbon with "Label".
                    Dim key = String.Format(CultureInfo.InvariantCulture, "{0}.{1}.{2}", _RibbonName, id, item)

                    Dim val = GetValue(key)
                    If val IsNot Nothing Then attributeNode.Value = CStr(val).Replace("""", "&quot;")
                End If
            Next

        End If

        If root.HasChildNodes Then
            ' Children are visited by index, which recurses through the whole tree below the start
            ' node.
            For i As Integer = 0 To root.ChildNodes.Count - 1
                TranslateNode(root.ChildNodes(i))
            Next
        End If
    End Sub

    ''' <summary>
    ''' Overload that translates without a clone list.
    ''' </summary>
    Public Shared Function TranslateRibbonXml(ribbonName As String, xml As String) As String
        Return TranslateRibbonXml(ribbonName, xml, Nothing)
    End Function

    Public Shared Function TranslateRibbonXml(ribbonName As String, xml As String, cloneIdList As IDictionary(Of String, String)) As String
        ' Nothing and "" are both rejected before any shared state is changed.
        If String.IsNullOrEmpty(xml) Then Throw New ArgumentNullException("xml")

        ' TranslateNode reads these shared fields instead of taking parameters, so two
        ' translations must not run at the same time.
        _RibbonName = ribbonName
        _CloneIDList = cloneIdList

        Dim xmlDoc As New Xml.XmlDocument()
        ' With no resolver, external entities and DTDs are not fetched while parsing.
        xmlDoc.XmlResolver = Nothing
        xmlDoc.LoadXml(xml)
        ' Starts at the node after the document's first child, which is the root element when the
        ' text begins with an XML declaration.
        TranslateNode(xmlDoc.FirstChild.NextSibling)

        ' The shared fields are cleared again so that later calls do not see this ribbon's name or
        ' clone list.
        _RibbonName = Nothing
        _CloneIDList = Nothing

        Return xmlDoc.OuterXml


    End Function

    ''' <summary>
    ''' Reverse of TranslateRibbonXml: reads the captions out of ribbon XML into the loaded table,
    ''' so Save() can write them as a language file.
    ''' </summary>
    Public Shared Sub SaveRibbonXmlTranslation(ribbonName As String, xml As String, cloneIdList As IDictionary(Of String, String))
        Dim xmlDoc As New Xml.XmlDocument()
        xmlDoc.XmlResolver = Nothing
        xmlDoc.LoadXml(xml)
        SaveNodeTranslation(ribbonName, xmlDoc.FirstChild.NextSibling, cloneIdList)
    End Sub

    ''' <summary>
    ''' Visits nodes in the same way as TranslateNode but takes its ribbon name and clone list as
    ''' parameters, so it uses no shared fields.
    ''' </summary>
    Private Shared Sub SaveNodeTranslation(ribbonName As String, root As Xml.XmlNode, cloneIDList As IDictionary(Of String, String))

        ' Comments and text nodes have no attributes.
        If root.Attributes Is Nothing Then Return
        Dim attributeNode = root.Attributes("id")
        If attributeNode Is Nothing Then
            attributeNode = root.Attributes("idQ")
        End If

        ' Clone button
        If attributeNode IsNot Nothing Then
            Dim id = attributeNode.Value
            If id.Contains(":") Then
                id = id.Substring(InStr(id, ":"))
            End If

            ' Ids listed as clones are skipped, because their text comes from the id they map to.
            If cloneIDList Is Nothing OrElse Not cloneIDList.ContainsKey(id) Then
                For Each item In {"label", "screentip", "supertip"}
                    attributeNode = root.Attributes(item)
                    If attributeNode IsNot Nothing Then
                        Dim key = String.Format(CultureInfo.InvariantCulture, "{0}.{1}.{2}", ribbonName, id, item)

                        ' Unlike ApplyRibbonSave, this overwrites existing entries, so the XML's
                        ' current text replaces any loaded translation.
                        dicLoaded(key) = attributeNode.Value
                    End If
                Next
            End If

        End If

        If root.HasChildNodes Then
            For i As Integer = 0 To root.ChildNodes.Count - 1
                SaveNodeTranslation(ribbonName, root.ChildNodes(i), cloneIDList)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Looks up "String."+name in the loaded table, then the defaults. If both miss, the name
    ''' itself is returned, so GetString("Ready") yields "Ready".
    ''' </summary>
    Public Shared Function GetString(name As String) As String
        Dim key As String = "String." & name
        Dim Ret As String = Nothing
        If dicLoaded.TryGetValue(key, Ret) Then
            'nop
        ElseIf dicDefault.TryGetValue(key, Ret) Then
            'nop
        Else
            Ret = name
        End If

        ' Reached when name is Nothing or a stored value is Nothing.
        If Ret Is Nothing Then Return Nothing

        ' Stored \r\n text becomes a real CR LF, as in Load.
        Return Ret.Replace("\r\n", ControlChars.CrLf)
    End Function

    ''' <summary>
    ''' Formats with the invariant culture. A malformed pattern or a Nothing argument array returns
    ''' the unformatted text instead of throwing.
    ''' </summary>
    Public Shared Function GetString(name As String, ParamArray args() As Object) As String
        Dim key As String = GetString(name)
        Try
            Return String.Format(CultureInfo.InvariantCulture, key, args)
        Catch ex As ArgumentNullException
        Catch ex As FormatException
        End Try
        Return key
    End Function

    ''' <summary>
    ''' Registers a built-in text only if none exists, so the first registration wins. Loaded
    ''' translations still take precedence in GetString, and Save() writes the default when no
    ''' translation exists.
    ''' </summary>
    Public Shared Sub AddString(name As String, value As String)
        Dim key As String = "String." & name
        If Not dicDefault.ContainsKey(key) Then dicDefault.Add(key, value)
    End Sub


End Class
