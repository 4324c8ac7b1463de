''' <summary>
''' TextToCSV and CleanHtml on local files, run as a user runs gwebcmd.exe, and the rules
''' they rest on (ParserCsv.ReadData, ArrayToCsvConverter, the option-chain dates of ParserJson).
''' </summary>
Public Class TextToCsvTests
    Inherits WorkFolderTests

    ''' <summary>
    ''' Each case writes one input file, converts it and checks both the echoed row count and the
    ''' output. Output uses ";" between fields, quotes text and leaves numbers bare. "1.234,5"
    ''' becomes 1234.5 and "1 500,5" becomes 1500.5. A blank text file gives "No data" and 0 rows.
    ''' In the two-table page, the colspan row puts "w" in B and leaves C empty, and the two-cell
    ''' row s1;s2 is dropped. The second table's rows keep only A, B and C, so r is lost. That
    ''' leaves 4 rows.
    ''' </summary>
    <Theory>
    <InlineData("in.csv", "Name;Price\r\n""Pear; green"";2.5\r\n""Say """"hi"""""";3\r\n", "2", """Name"";""Price""\r\n""Pear; green"";2.5\r\n""Say """"hi"""""";3\r\n")>
    <InlineData("in.json", "{""items"":[{""id"":1,""name"":""x""},{""id"":2,""name"":""y""}]}", "2", """id"";""name""\r\n1;""x""\r\n2;""y""\r\n")>
    <InlineData("in.xml", "<root><item><id>1</id><name>x</name></item><item><id>2</id><name><![CDATA[y]]></name></item></root>", "2", """id"";""name""\r\n1;""x""\r\n2;""y""\r\n")>
    <InlineData("in.html", "<html><body><table><tr><th>A</th><th>B</th><th>C</th></tr><tr><td>1</td><td>two</td><td>x</td></tr></table></body></html>", "1", """A"";""B"";""C""\r\n1;""two"";""x""\r\n")>
    <InlineData("in.txt", "ID  NAME    QTY\n1   apple   10\n2   pear\n", "2", """ID"";""NAME"";""QTY""\r\n1;""apple"";10\r\n2;""pear"";\r\n")>
    <InlineData("in.txt", "\n\n", "0", """No data""\r\n")>
    <InlineData("in.csv", "P;Q\n1.234,5;1 500,5\n2.000;2 000\n", "2", """P"";""Q""\r\n1234.5;1500.5\r\n2000;2000\r\n")>
    <InlineData("in.html", "<html><body><table><thead><tr><th>A</th><th>B</th><th>C</th></tr></thead><tr><td>0</td><td colspan=2>w</td></tr>" &
                "<tr><td>1</td><td>x</td><td>y</td></tr><tr><td>s1</td><td>s2</td></tr><tr><td>2</td><td></td><td>z</td></tr></table>" &
                "<table><tr><th>A</th><th>B</th><th>C</th><th>D</th></tr><tr><td>3</td><td>p</td><td>q</td><td>r</td></tr></table></body></html>",
                "4", """A"";""B"";""C""\r\n0;""w"";\r\n1;""x"";""y""\r\n2;;""z""\r\n3;""p"";""q""\r\n")>
    Public Sub TextToCSV_EachInputKind(name As String, text As String, rows As String, expected As String)
        ' The case strings hold "\r\n" and "\n" as literal text, and this turns them into real
        ' line ends. "\r\n" must be replaced first; otherwise "\r\n" would become a literal "\r"
        ' followed by a line feed.
        Write(name, text.Replace("\r\n", vbCrLf).Replace("\n", vbLf))
        Dim output As String = Nothing
        Assert.Equal(0, Run(output, "TextToCSV", name, "out.csv", "/EchoInputFileName"))
        ' With /EchoInputFileName, the printed line is the input name, " - ", then the number of
        ' data rows; the title row is not counted.
        Assert.Equal(name & " - " & rows & " rows", output.Trim())
        Assert.Equal(expected.Replace("\r\n", vbCrLf), Read("out.csv"))
    End Sub

    ''' <summary>
    ''' For the XML case: /IgnoredTags:b keeps the text of b inside its parent, giving "a bold
    ''' word". /CollapsedNodes:addr joins the text of addr's children with a space, giving "Main St
    ''' Oslo". /SkippedNodes:note drops the note column. For the JSON case: /RootPath:other takes
    ''' the rows from "other" instead of "items", and z is skipped.
    ''' </summary>
    <Theory>
    <InlineData("in.xml", "<root><item><id>1</id><desc>a <b>bold</b> word</desc><addr><street>Main St</street><city>Oslo</city></addr><note>n1</note></item></root>",
                "/IgnoredTags:b", "/CollapsedNodes:addr", "/SkippedNodes:note", """id"";""desc"";""addr""\r\n1;""a bold word"";""Main St Oslo""\r\n")>
    <InlineData("in.json", "{""items"":[{""id"":1,""addr"":{""city"":""Oslo""}}],""other"":[{""k"":7,""z"":1}]}",
                "/RootPath:other", "/SkippedNodes:z", "/EchoUrl", """k""\r\n7\r\n")>
    Public Sub TextToCSV_ParserOptions(name As String, text As String, option1 As String, option2 As String, option3 As String, expected As String)
        Write(name, text)
        Dim output As String = Nothing
        Assert.Equal(0, Run(output, "TextToCSV", name, "out.csv", option1, option2, option3))
        Assert.Equal(expected.Replace("\r\n", vbCrLf), Read("out.csv"))
    End Sub

    <Fact>
    Public Sub TextToCSV_FormatOptions()
        Write("in.csv", "Name;Day" & vbCrLf & "O'Neil Café;2024-02-03" & vbCrLf)
        Dim output As String = Nothing
        ' The options give a tab separator, ' as quote and ! before a quote inside a value.
        ' 2024-02-03 is written as 03.02.2024. A _RowNum column comes first, and a column F is
        ' added holding the input's file name. Input is read as UTF-8 and output is written in
        ' code page 1252.
        Assert.Equal(0, Run(output, "TextToCSV", "in.csv", "out.csv", "/Separator:tab", "/QuoteChar:'", "/EscapeChar:!",
                            "/DateTimeFormat:dd.MM.yyyy", "/AddRowNum", "/Add:F=FILENAME()", "/InputCodePage:65001", "/OutputCodePage:1252"))
        Dim bytes() As Byte = File.ReadAllBytes(Path.Combine(folder, "out.csv"))
        Assert.Equal("'_RowNum'" & vbTab & "'Name'" & vbTab & "'Day'" & vbTab & "'F'" & vbCrLf &
                     "1" & vbTab & "'O!'Neil Café'" & vbTab & "03.02.2024" & vbTab & "'in.csv'" & vbCrLf,
                     Encoding.GetEncoding(1252).GetString(bytes))
        Assert.Equal(bytes.Length, Encoding.GetEncoding(1252).GetByteCount(Encoding.GetEncoding(1252).GetString(bytes)))
    End Sub

    <Fact>
    Public Sub TextToCSV_AppendNoHeadersRequiredColumns()
        Write("a.csv", "Name;Qty" & vbLf & "apple;1" & vbLf)
        Write("b.csv", "Qty;Name;Extra" & vbLf & "2;pear;z" & vbLf)
        Dim output As String = Nothing
        Run(output, "TextToCSV", "a.csv", "out.csv")
        ' Appended rows follow the title row of the file, without a new title row.
        Assert.Equal(0, Run(output, "TextToCSV", "b.csv", "out.csv", "/Append"))
        Assert.Equal("""Name"";""Qty""" & vbCrLf & """apple"";1" & vbCrLf & """pear"";2" & vbCrLf, Read("out.csv"))
        ' Without /Append the file is rewritten; /NoHeaders leaves out the title row and keeps
        ' b.csv's own column order.
        Run(output, "TextToCSV", "b.csv", "out.csv", "/NoHeaders")
        Assert.Equal("2;""pear"";""z""" & vbCrLf, Read("out.csv"))
        ' Zip is absent from a.csv, so nothing is written, yet the exit code is still 0.
        Assert.Equal(0, Run(output, "TextToCSV", "a.csv", "req.csv", "/RequiredColumns:name;Zip", "/EchoOutputFileName"))
        Assert.Equal("req.csv - no required columns", output.Trim())
        Assert.False(File.Exists(Path.Combine(folder, "req.csv")))
    End Sub

    <Fact>
    Public Sub TextToCSV_Wildcards_OneCsvEachOrCombined()
        Write("p1.csv", "A;B" & vbLf & "1;x" & vbLf)
        Write("p2.csv", "A;B" & vbLf & "2;y" & vbLf)
        Dim output As String = Nothing
        ' With no output name, each matching file gets its own CSV, named after it with ".csv"
        ' added. The echoed lines are sorted because the order of matches is not fixed.
        Assert.Equal(0, Run(output, "TextToCSV", "p?.csv", "/EchoOutputFileName"))
        Assert.Equal({"p1.csv.csv - 1 rows", "p2.csv.csv - 1 rows"}, output.Trim().Split({vbLf}, StringSplitOptions.None).OrderBy(Function(s) s))
        Assert.Equal("""A"";""B""" & vbCrLf & "2;""y""" & vbCrLf, Read("p2.csv.csv"))
        Assert.Equal(0, Run(output, "TextToCSV", Path.Combine(folder, "p?.csv"), "all.csv"))
        ' The Replace swaps the two data rows if p2 was read first, so the check holds for either
        ' file order; the combined file has one title row.
        Assert.Equal("""A"";""B""" & vbCrLf & "1;""x""" & vbCrLf & "2;""y""" & vbCrLf, Read("all.csv").Replace("2;""y""" & vbCrLf & "1;""x""", "1;""x""" & vbCrLf & "2;""y"""))
    End Sub

    <Fact>
    Public Sub TextToCSV_TaskFile()
        Write("j.json", "{""data"":[{""id"":1}],""other"":[{""k"":2},{""k"":3}]}")
        Write("tasks.csv", "FileName;add;csvfilename;rootpath" & vbLf & "j.json;Src=one;o1.csv;other" & vbLf & "missing.json;Src=x;o2.csv;" & vbLf)
        Dim output As String = Nothing
        ' The task file's columns supply per-row input, added column, output name and root path.
        ' The row for missing.json writes no file and echoes nothing, and the exit code stays 0.
        Assert.Equal(0, Run(output, "TextToCSV", "@tasks.csv", "/EchoInputFileName"))
        Assert.Equal("j.json - 2 rows", output.Trim())
        ' Src=one from the add column appears as a Src column on every row taken from "other".
        Assert.Equal("""k"";""Src""" & vbCrLf & "2;""one""" & vbCrLf & "3;""one""" & vbCrLf, Read("o1.csv"))
        Assert.False(File.Exists(Path.Combine(folder, "o2.csv")))

        Write("bad.csv", "Name;add" & vbLf & "j.json;x=1" & vbLf)
        ' A task file with no FileName column ends the run with exit code 3 and the message below.
        Assert.Equal(3, Run(output, "TextToCSV", "@bad.csv"))
        Assert.Equal("The task file bad.csv must have a FileName column.", output.Trim())
    End Sub

    <Fact>
    Public Sub CleanHtml_BuiltInConfigAndCommandLineLists()
        Write("p.html", "<html><head><script>x()</script></head><body><!--c--><div id=""ad"">AD</div>" &
              "<p style=""s"" class=""k"">Hi <b>b</b> <span>s</span></p></body></html>")
        Dim output As String = Nothing
        ' With no config, script elements and style attributes are cut while span stays.
        Assert.Equal(0, Run(output, "CleanHtml", "p.html", "out.html", "/EchoInputFileName"))
        Assert.Equal("p.html", output.Trim())
        Dim html As String = Read("out.html")
        Assert.DoesNotContain("script", html)
        Assert.DoesNotContain("style=", html)
        Assert.Contains("<span>s</span>", html)

        ' A copy of the program with its own gwebcmd.exe.config.
        Dim exe As String = Path.Combine(folder, "gwebcmd.exe")
        ' This copy still finds its libraries, because RunExe sets MONO_PATH to the original
        ' program folder.
        File.Copy(ExeFile, exe)
        File.WriteAllText(exe & ".config", "<configuration><appSettings><add key=""CutTags"" value=""span"" />" &
                          "<add key=""CutAttributes"" value=""class"" /><add key=""CutIDs"" value=""ad"" />" &
                          "<add key=""CutComments"" value=""true"" /></appSettings></configuration>")
        ' The config's CutTags, CutAttributes and CutIDs lists take the place of the built-in
        ' ones: script and style now stay, while span, class, the "ad" element and comments go.
        Assert.Equal(0, RunExe(exe, folder, output, "CleanHtml", "p.html", "out.html"))
        html = Read("out.html")
        Assert.Contains("<script>x()</script>", html)
        Assert.Contains("style=""s""", html)
        Assert.DoesNotContain("class=", html)
        Assert.DoesNotContain("span", html)
        Assert.DoesNotContain("AD", html)
        Assert.DoesNotContain("<!--", html)

        ' Command-line lists win over the config. /CutTags:b brings span back, and /CutIDs:none
        ' keeps the "ad" div.
        Assert.Equal(0, RunExe(exe, folder, output, "CleanHtml", "p.html", "out.html", "/CutTags:b", "/CutAttributes:style", "/CutIDs:none"))
        html = Read("out.html")
        Assert.Contains("<span>s</span>", html)
        Assert.DoesNotContain("<b>", html)
        Assert.Contains("class=""k""", html)
        Assert.Contains("AD", html)
    End Sub

    ''' <summary>An unquoted attribute is cut to its own end, also when it is the last; a page may end in "&lt;".</summary>
    <Fact>
    Public Sub CleanHtml_UnquotedAttributes_TrailingLessThan()
        ' bgcolor=f0 is cut up to the next space, and bgcolor=1 up to ">". A line break is added
        ' before each tr and before each td that follows a row start or a closing td. The lone
        ' trailing "<" is kept.
        Write("p.html", "<table><tr><td bgcolor=f0 align=left width=5>a</td><td bgcolor=1>b</td></tr></table> x <")
        Assert.Equal(0, Run(Nothing, "CleanHtml", "p.html", "out.html"))
        Assert.Equal("<table>" & vbLf & "<tr>" & vbLf & "<td align=left width=5>a</td>" & vbLf & "<td>b</td></tr></table> x <", Read("out.html"))
    End Sub

    <Fact>
    Public Sub MissingInput_Exit3()
        Dim output As String = Nothing
        Assert.Equal(3, Run(output, "CleanHtml", "nosuch.html", "out.html"))
        Assert.Contains("nosuch.html", output)
        ' A path in a missing folder gives exit code 3 and names the folder.
        Assert.Equal(3, Run(output, "TextToCSV", "/nodir/x.csv"))
        Assert.Equal("Directory /nodir not exists", output.Trim())
    End Sub

    <Fact>
    Public Sub ReadData_QuotesSeparatorsRowNum()
        Dim arr(,) As Object = Nothing
        ' The result is transposed: the first index is the column and the second is the row, with
        ' row 0 holding the title. A comma separator is found here and a tab separator below. A
        ' quoted field may hold the separator or a line break, "" becomes ", the blank line is
        ' skipped, and an empty last field becomes Nothing. True adds _RowNum, counting the data
        ' rows from 0.
        ParserCsv.ReadData("a,b" & vbCrLf & """x,1"",""two" & vbCrLf & "lines""" & vbCrLf & vbCrLf & """q""""q""," & vbCrLf, arr, True)
        Assert.Equal(New Object(,) {{"_RowNum", 0, 1}, {"a", "x,1", "q""q"}, {"b", "two" & vbCrLf & "lines", Nothing}}, arr)
        ' With False, the file's own _RowNum values are read as text ("7"), and the quotes around
        ' w are kept.
        ParserCsv.ReadData("_RowNum" & vbTab & "v" & vbLf & "7" & vbTab & """w""", arr, False)
        Assert.Equal(New Object(,) {{"_RowNum", "7"}, {"v", """w"""}}, arr)
    End Sub

    <Fact>
    Public Sub Converter_RowNumberAndOutputColumns()
        Dim arr(,) As Object = {{"_RowNum", 5, 6}, {"A", "x", Nothing}, {"B", 1.5, New Date(2024, 1, 2)}}
        Dim c As New ArrayToCsvConverter With {.AddHeader = """F""", .AddData = "1"}
        ' _RowNum is not written by default. AddHeader and AddData add column F to every row,
        ' Nothing becomes an empty field, and the date is written as yyyy-MM-dd.
        Assert.Equal("""A"";""B"";""F""" & vbCrLf & """x"";1.5;1" & vbCrLf & ";2024-01-02;1" & vbCrLf, c.ConvertTransposedArrayToCsv(arr, Nothing))
        c.AddRowNumber = True
        c.SkipHeaderOutput = True
        ' The output column list matches "b" to B. With AddRowNumber, _RowNum gives new numbers 1
        ' and 2 rather than the stored 5 and 6.
        Assert.Equal("1;1.5;1" & vbCrLf & "2;2024-01-02;1" & vbCrLf, c.ConvertTransposedArrayToCsv(arr, New List(Of String) From {"_RowNum", "b", "F"}))
        c.HasRowNumber = True
        ' With HasRowNumber, _rownum takes the stored 5 and 6, and the unknown Z yields an empty
        ' field.
        Assert.Equal(";5;1" & vbCrLf & ";6;1" & vbCrLf, c.ConvertTransposedArrayToCsv(arr, New List(Of String) From {"Z", "_rownum", "F"}))
    End Sub

    <Fact>
    Public Sub GoogleOptionChain_NextExpiry()
        Dim parser As New ParserJson(New Dictionary(Of String, Object) From {{"MaxDate", New Date(2014, 6, 1)}})
        Dim text As String = "{expiry:{y:2014,m:1,d:18},expirations:[{y:2014,m:1,d:18},{y:2014,m:3,d:22},{y:2014,m:2,d:22},{y:2015,m:1,d:17}]}"
        Dim url As String = "http://www.google.com/finance/option_chain?q=X&expy=2014&expm=1&expd=18&output=json"
        ' The next expiry after 2014-01-18 is taken in date order, not list order: 2014-02-22
        ' rather than 2014-03-22. The old expy, expm and expd are removed and the new ones
        ' appended at the end.
        parser.GetNextUrl(text, url)
        Assert.Equal("http://www.google.com/finance/option_chain?q=X&output=json&expy=2014&expm=2&expd=22", url)
        url = "http://www.google.com/finance/option_chain?q=X"
        ' After 2014-03-22 the only later date is 2015-01-17, which is past MaxDate 2014-06-01, so
        ' url becomes Nothing.
        parser.GetNextUrl(text.Replace("m:1,d:18}", "m:3,d:22}"), url)
        Assert.Null(url)
    End Sub

End Class
