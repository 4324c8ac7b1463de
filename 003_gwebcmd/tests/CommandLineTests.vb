''' <summary>
''' gwebcmd starts, prints its help and rejects bad arguments with exit code 2.
''' </summary>
Public Class CommandLineTests
    Inherits WorkFolderTests

    <Fact>
    Public Sub NoArguments_ShortHelp_Exit1()
        ' Run returns the exit code and hands back the printed text through its first argument.
        Dim output As String = Nothing
        ' With no arguments, the short help is printed and the exit code is 1, not 0.
        Assert.Equal(1, Run(output))
        Assert.StartsWith("gwebcmd 2.0 Express Edition", output)
        Assert.Contains("gwebcmd Help", output)
    End Sub

    <Fact>
    Public Sub Help_FullHelp_Exit1()
        Dim output As String = Nothing
        Assert.Equal(1, Run(output, "help"))
        Assert.StartsWith("gwebcmd 2.0 Express Edition", output)
        Assert.Contains("/Name:value or /Name=value", output)
        Assert.Contains("{keys}", output)
    End Sub

    <Fact>
    Public Sub HelpChm_NoHelpFile_Exit1()
        Dim output As String = Nothing
        Assert.Equal(1, Run(output, "Help", "chm"))
        ' Trim drops surrounding whitespace such as a trailing line break, so the whole output
        ' must equal this one message.
        Assert.Equal("gwebcmd.chm not found", output.Trim())
    End Sub

    <Theory>
    <InlineData("Bogus", "Unknown mode: Bogus.")>
    <InlineData("Sleep|1|/Nope:2", "Unknown option: /Nope:2")>
    <InlineData("Sleep|1|/Pages:x", "Unknown option: /Pages:x")>
    <InlineData("Sleep", "Not enough parameters.")>
    <InlineData("Sleep|1|2|3", "Parameter 4 is not allowed: 2" & vbLf & "Parameter 5 is not allowed: 3")>
    Public Sub BadArguments_Message_Exit2(args As String, message As String)
        Dim output As String = Nothing
        ' Each data row packs its arguments with "|"; for example, "Sleep|1|2|3" becomes four
        ' arguments, and the extras are numbered as if the program name were parameter 1, so "2"
        ' is parameter 4.
        Assert.Equal(2, Run(output, args.Split("|"c)))
        Assert.Contains(message, output)
    End Sub

    <Fact>
    Public Sub Sleep_WaitsExit0_NotANumberExit3()
        Dim output As String = Nothing
        Dim watch As Stopwatch = Stopwatch.StartNew()
        Assert.Equal(0, Run(output, "Sleep", "300"))
        Assert.True(watch.ElapsedMilliseconds >= 300)
        Assert.Equal("", output)
        ' A non-numeric Sleep argument gives exit code 3 with the number-format message.
        Assert.Equal(3, Run(output, "Sleep", "x"))
        Assert.Contains("Input string was not in a correct format", output)
    End Sub

    <Fact>
    Public Sub Parse_OptionsSetProperties_PathsStayPositional()
        ' Options written with ":" or "=" set the property of that name, a bare "/EchoUrl" sets
        ' true, and "/Add:a=b:c" keeps everything after the first separator. "/tmp/in.csv" and
        ' "./out" stay positional, while "/tmp" and "/Mode:Help" are not recognised.
        Dim p As New CommandLineParameters({"gwebcmd.exe", "texttocsv", "/tmp/in.csv", "/Separator=,", "/Pages:3", "/EchoUrl",
                                            "/NoHeaders:false", "/Add:a=b:c", "./out", "/tmp", "/Mode:Help"})
        Assert.Equal(CommandLineParameters.Modes.TextToCSV, p.Mode)
        Assert.Equal({"gwebcmd.exe", "texttocsv", "/tmp/in.csv", "./out"}, p.Parameters)
        Assert.Equal(",", p.Separator)
        Assert.Equal(3, p.Pages)
        Assert.True(p.EchoUrl)
        Assert.False(p.NoHeaders)
        Assert.Equal("a=b:c", p.Add)
        ' "/Mode:Help" does not override the mode taken from the second argument.
        Assert.Equal({"/tmp", "/Mode:Help"}, p.UnknownOptions)
        Assert.Equal(3, p.MinParamCount())
        Assert.Equal(4, p.MaxParamCount())
        ' Indexing past the last positional parameter gives Nothing rather than an error.
        Assert.Null(p(4))
        Assert.Equal("./out", p.CsvFileName)
    End Sub

    <Fact>
    Public Sub Parse_UnknownMode_NoParameterCount()
        Dim p As New CommandLineParameters({"gwebcmd.exe", "Bogus"})
        Assert.Equal(CommandLineParameters.Modes.Unknown, p.Mode)
        Assert.Equal(0, p.MinParamCount())
        Assert.Equal(0, p.MaxParamCount())
    End Sub

    <Theory>
    <InlineData("dir/a.json", Nothing, "dir/a.csv")>
    <InlineData("dir/a.csv", "", "dir/a.csv.csv")>
    <InlineData("dir/a.json", "out/*.txt", "out/a.txt")>
    <InlineData("dir/a.json", "all.csv", "all.csv")>
    Public Sub GetOutputFileName_Rules(input As String, output As String, expected As String)
        ' For example, no output name swaps the input extension for .csv, an empty name appends
        ' .csv, "*" takes the input's base name, and any other name is used unchanged.
        Assert.Equal(expected, CommandLine.GetOutputFileName(input, output))
    End Sub

End Class
