Imports System.Globalization
Imports System.IO

''' <summary>
''' Responsible for finding and showing a CHM (compiled help) file.
''' </summary>
Public NotInheritable Class AppHelp

    Friend Shared Property HelpFile As String = Nothing

    Private Sub New()
    End Sub

    Public Shared Sub Load(ByVal path As String, ByVal baseFileName As String, ByVal cultureInfo As CultureInfo)
        ' This overwrites any earlier result. When no file is found, HelpFile becomes Nothing and
        ' ShowHelp does nothing.
        HelpFile = FindHelpFile(path, baseFileName, cultureInfo)
    End Sub

    ''' <summary>
    ''' Finds the best help file. It looks for help files in a help folder in the path, then in the path itself,
    ''' each in order of fallback language. If no CHM file is found, returns Nothing
    ''' </summary>
    ''' <param name="path"></param>
    ''' <param name="baseFileName"></param>
    ''' <param name="cultureInfo"></param>
    ''' <returns>The full path to the help file or Nothing if it is not found</returns>
    ''' <remarks></remarks>
    Public Shared Function FindHelpFile(ByVal path As String, ByVal baseFileName As String, _
                                        ByVal cultureInfo As CultureInfo) As String
        If String.IsNullOrEmpty(baseFileName) Then Return Nothing
        ' A missing culture falls back to en-US, so only the English names and the plain name are
        ' tried.
        If cultureInfo Is Nothing Then cultureInfo = New CultureInfo("en-US")
        ' Remove any .chm extension. Add it back in in a minute.
        If baseFileName.EndsWith(".chm", StringComparison.OrdinalIgnoreCase) Then
            ' The extension is removed so the language suffix goes before it. "Reg" and "Reg.chm"
            ' find the same files.
            baseFileName = baseFileName.Substring(0, baseFileName.Length - 4)
        End If

        Dim fallbackNames As New List(Of String)
        If cultureInfo.TwoLetterISOLanguageName <> "en" Then
            fallbackNames.AddRange(New String() {"-" & cultureInfo.TwoLetterISOLanguageName, _
                                                 "_" & cultureInfo.TwoLetterISOLanguageName})
        End If
        ' For culture fr and base Reg, each folder tries Reg-fr, Reg_fr, Reg-en, Reg_en, then Reg,
        ' all with .chm. English cultures skip the first two so those names are not tried twice.
        fallbackNames.AddRange(New String() {"-en", "_en", ""})

        ' The help subfolder is searched completely first, so help\Reg.chm wins over a language
        ' match like Reg-fr.chm in path itself.
        For Each folder In New String() {path & "\help", path}
            For Each fallback In fallbackNames
                If File.Exists(folder & "\" & baseFileName & fallback & ".chm") Then
                    Return folder & "\" & baseFileName & fallback & ".chm"
                End If
            Next
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' This shows the help file. If no help file was found, nothing happens.
    ''' </summary>
    ''' <param name="parent"></param>
    ''' <param name="command"></param>
    ''' <param name="parameter"></param>
    ''' <remarks>Parameter should be a topic file name (e.g. "page.htm" or "page.htm#anchor") if command is not 
    ''' HelpNavigator.TopicId. For HelpNavigator.TopicId, it should be a number.
    ''' </remarks>
    Public Shared Sub ShowHelp(ByVal parent As Windows.Forms.Control, ByVal command As Windows.Forms.HelpNavigator,
                               ByVal parameter As Object)
        If Not String.IsNullOrEmpty(AppHelp.HelpFile) Then
            Windows.Forms.Help.ShowHelp(parent, AppHelp.HelpFile, command, parameter)
        End If
    End Sub

End Class
