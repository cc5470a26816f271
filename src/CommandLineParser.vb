''' <summary>
''' Parse a command line into options and parameters. Options are 
''' keywords.
''' </summary>
''' <remarks>
''' The / keywords for options is supported because that's what MSI support uses, or maybe that's what
''' MsiExec does.
''' </remarks>
Public Class CommandLineParser

    Private _Parameters As List(Of String) = New List(Of String)
    ''' <summary>
    ''' Keys compare ordinally and ignore case, so "/Quiet" and "/quiet" share one entry.
    ''' </summary>
    Private _OptionValues As New Generic.Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Private _Options As List(Of String) = New List(Of String)

    Public ReadOnly Property Parameters() As Generic.IList(Of String)
        Get
            Return _Parameters
        End Get
    End Property

    ''' <summary>
    ''' Returns a list of all options specified on the command line
    ''' </summary>
    Public ReadOnly Property Options() As Generic.IList(Of String)
        Get
            Return _Options
        End Get
    End Property


    Public Sub New(ByVal args() As String)
        ParseCommandLine(args)
    End Sub

    Private Sub ParseCommandLine(ByVal args() As String)
        Dim option_ As String
        Dim arg As String

        For Each arg In args
            If arg.StartsWith("/", StringComparison.Ordinal) _
               OrElse arg.StartsWith("-", StringComparison.Ordinal) _
               Then
                ' Option
                If arg.Length = 1 Then Continue For ' ignore "/"
                option_ = arg.Substring(1)
                ' Options keeps the full text after the prefix, value included, once per
                ' occurrence, in command-line order.
                Options.Add(option_)
                ' The earliest of the three characters splits the option, so "/a:b=c" gives key
                ' "a:" and value "b=c".
                Dim pos As Integer = option_.IndexOfAny(New Char() {":"c, "@"c, "="c})
                ' A trailing separator counts as no value, so "/quiet=" is stored as "quiet=" with
                ' Nothing.
                If pos < 0 OrElse pos = option_.Length - 1 Then
                    ' Not a key=value (or key:value or key@value)
                    _OptionValues(option_) = Nothing
                Else
                    ' The stored key keeps the separator, so "/lang=fr" is stored as "lang=" with
                    ' value "fr". HasOption and GetOption must therefore be given "lang=". A
                    ' repeated key keeps only its last value.
                    _OptionValues(option_.Substring(0, pos + 1)) = option_.Substring(pos + 1)
                End If
            Else
                ' Parameter
                Parameters.Add(arg)
            End If
        Next
    End Sub

    ''' <summary>
    ''' If a parameter is quoted, remove the quotes.
    ''' </summary>
    ''' <param name="value"></param>
    ''' <remarks></remarks>
    Public Shared Function UnquoteParameter(ByVal value As String) As String
        If String.IsNullOrEmpty(value) Then Return value
        ' Only a value quoted at both ends loses its outer quotes. Inner quotes stay.
        If value.Length > 1 And value.StartsWith("""", StringComparison.Ordinal) _
           And value.EndsWith("""", StringComparison.Ordinal) Then
            Return value.Substring(1, value.Length - 2)
        End If
        Return value
    End Function

    ''' <summary>
    ''' Return two quote-delimited strings separated by the separator char. 
    ''' If the separator is not a quote or a space, then look for it immediately following the closing quote.
    ''' Remove any quotes, or raises an ArgumentException if the separator
    ''' is not found.
    ''' </summary>
    ''' <param name="value"></param>
    ''' <param name="separator"></param>
    ''' <param name="first"></param>
    ''' <param name="second"></param>
    ''' <remarks></remarks>
    Public Shared Sub UnquoteTwoParameters(ByVal value As String, ByVal separator As Char, _
                                           ByRef first As String, ByRef second As String)
        ' Empty input returns without assigning first or second, so they keep the caller's values.
        If String.IsNullOrEmpty(value) Then Return

        Dim pos As Integer
        ' A quote, separator, quote sequence marks the boundary. For "a b","c" with a comma
        ' separator, the match is at 4 and pos becomes 5, so the halves unquote to a b and c.
        pos = value.IndexOf("""" & separator & """", StringComparison.Ordinal)
        If pos < 0 Then
            ' Without that sequence, the first separator anywhere is used, even one inside quotes.
            pos = value.IndexOf(separator)
            If pos < 0 Then
                Throw New ArgumentException(String.Format(Globalization.CultureInfo.InvariantCulture, _
                                                          "The parameter {0} does not contain separator {1}", _
                                                          value, separator))
            End If
        Else
            ' Point at the separator that follows the closing quote
            pos += 1
        End If
        first = UnquoteParameter(value.Substring(0, pos))
        second = UnquoteParameter(value.Substring(pos + 1))
    End Sub

    ''' <summary>
    ''' Returns a parameter value
    ''' </summary>
    ''' <param name="index"></param>
    ''' <returns>Returns Nothing if the specified index is out of range</returns>
    Public Function GetParameter(ByVal index As Integer) As String
        ' An index past the end yields Nothing instead of an exception.
        If index >= Parameters.Count Then Return Nothing
        Return Parameters(index)
    End Function

    ''' <summary>
    ''' Returns a list of option names. The keyword is the part before any :,=,or @
    ''' </summary>
    ''' <returns></returns>
    Public Function OptionNames() As String()
        ' With no options the upper bound is -1, which gives an empty array.
        Dim a(_OptionValues.Count - 1) As String
        _OptionValues.Keys.CopyTo(a, 0)
        Return a
    End Function

    Public Function HasOption(ByVal name As String) As Boolean
        Return _OptionValues.ContainsKey(name)
    End Function

    ''' <summary>
    ''' Return the value of the specified option name, or Nothing if it's not found or does not have a value.
    ''' Not case sensitive. Note that an option may be specified multiple times, but
    ''' only the last value is returned.
    ''' </summary>
    ''' <param name="name">The /:name or /=name for which to search the command line for its value</param>
    ''' <returns>Value of the keyword=value or Nothing</returns>
    Public Function GetOption(ByVal name As String) As String
        Dim value As String = Nothing
        If Not _OptionValues.TryGetValue(name, value) Then Return Nothing
        Return value
    End Function

End Class
