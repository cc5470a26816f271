Imports Xunit

Public Class CommandLineParserTests

    <Fact>
    Public Sub OptionsTakeTheirValuesAndTheRestAreParameters()
        Dim parser As New CommandLineParser({"/quiet", "-lang=fr", "/log:setup.txt", "-user@host", "file.txt", "/LANG=de", "/"})
        ' Option names match without regard to case, and a flag with no separator has a Nothing
        ' value.
        Assert.True(parser.HasOption("QUIET"))
        Assert.Null(parser.GetOption("quiet"))
        ' The separator belongs to the name. The later /LANG=de replaces -lang=fr, and the bare
        ' name lang matches nothing.
        Assert.Equal("de", parser.GetOption("lang="))
        Assert.Equal("setup.txt", parser.GetOption("log:"))
        Assert.Equal("host", parser.GetOption("user@"))
        Assert.False(parser.HasOption("lang"))
        ' Only arguments without a leading slash or dash are parameters, so the lone slash is not
        ' one.
        Assert.Equal({"file.txt"}, parser.Parameters)
        Assert.Equal("file.txt", parser.GetParameter(0))
        ' Asking for a parameter past the end returns Nothing.
        Assert.Null(parser.GetParameter(1))
        Assert.Equal(5, parser.Options.Count)
        Assert.Equal(4, parser.OptionNames().Length)
    End Sub

    <Fact>
    Public Sub UnquoteParameterRemovesOnlyOuterQuotes()
        ' Only a matching pair of outer quotes is removed, so a lone leading quote stays.
        Assert.Equal("a b", CommandLineParser.UnquoteParameter("""a b"""))
        Assert.Equal("""a", CommandLineParser.UnquoteParameter("""a"))
    End Sub

    <Fact>
    Public Sub UnquoteTwoParametersSplitsAtTheSeparator()
        Dim first As String = Nothing, second As String = Nothing
        ' A separator inside quotes stays in the first value.
        CommandLineParser.UnquoteTwoParameters("""a,b"",""c""", ","c, first, second)
        Assert.Equal("a,b", first)
        Assert.Equal("c", second)

        ' The first part may be unquoted while the second is quoted.
        CommandLineParser.UnquoteTwoParameters("key=""x y""", "="c, first, second)
        Assert.Equal("key", first)
        Assert.Equal("x y", second)

        ' Text without the separator throws ArgumentException.
        Assert.Throws(Of ArgumentException)(Sub() CommandLineParser.UnquoteTwoParameters("a b", ","c, first, second))
    End Sub

End Class
