' Opens product web pages with the system's default handler, picking the site root by the current
' localization culture.
Imports System.ComponentModel

Friend NotInheritable Class DbWebPages

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Appends name to the site root and launches it through the shell. Returns False instead of
    ''' throwing when the launch fails with one of the caught errors.
    ''' </summary>
    Friend Shared Function OpenWebPage(ByVal name As String) As Boolean
        Dim url As String = GetWebsiteUrl() & name
        Try
            System.Diagnostics.Process.Start(url)
            Return True
        Catch ex As Win32Exception
            Return False
        Catch ex As ObjectDisposedException
            Return False
        Catch ex As IO.FileNotFoundException
            Return False
        End Try
    End Function

    Friend Shared Function GetWebsiteUrl() As String
        ' Only Russian gets its own site; every other language uses the default root.
        Select Case LocalizationManager.CultureInfo.TwoLetterISOLanguageName
            Case "ru"
                Return "http://ru.product.example/"
            Case Else
                Return "http://www.product.example/"
        End Select
    End Function

End Class
