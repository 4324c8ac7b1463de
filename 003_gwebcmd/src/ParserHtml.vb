' Turns an HTML page into a two-dimensional Object array of table cells, with column 0 holding a
' row number and row 0 holding column names. ParseText reads each page twice through ReadData. The
' first pass, with no array, records every table under its nesting path, along with its counts and
' the first row's texts as column names. CalculateOutput or CalculateAddOutput then picks the
' output tables, maps their columns onto shared output columns and sizes the array, and a second
' pass over the same text writes the cells. ParserData keeps its state between calls, so a later
' page appends rows under the columns chosen on the first page. The tag reader inside
' ParserMetadata walks table, row and cell tags in text order and infers end tags the markup
' leaves out.
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Globalization

Public Class ParserHtml
    Implements IParser

    ''' <summary>
    ''' Shared across ParseText calls: once its OutputColumnIndexes is filled, later calls take the
    ''' append path instead of choosing a new output table.
    ''' </summary>
    Private ParserData As New ParserMetadata
    Private _RootPath As String
    Private _AsGoogleWebSearch As Boolean
    ''' <summary>
    ''' Exclusive upper bound on the option dates GetYahooOptionsNextLink may move to; it keeps
    ''' Date's default when the parameter is absent.
    ''' </summary>
    Private _MaxDate As Date

    ''' <summary>
    ''' One table of the page, keyed by its path. RowIndex, ColumnIndex and TableIndex are running
    ''' counters during a ReadData pass. After the first pass, RowIndex and TableIndex become
    ''' RowCount and TableCount, ColumnCount is taken from the number of column names, and the
    ''' counters go back to 0 for the second pass.
    ''' </summary>
    Private Class TableData
        Private _Path As String
        Private _Level As Integer

        Private _RowIndex As Integer
        Private _ColumnIndex As Integer
        Private _TableIndex As Integer

        Private _RowCount As Integer
        Private _ColumnCount As Integer
        Private _TableCount As Integer

        ''' <summary>
        ''' Rows counted in the first pass that ended with fewer cells than the table has column
        ''' names; OutSkippedRows set means such rows are kept in the output rather than withdrawn.
        ''' </summary>
        Private _SkippedRows As Integer
        Private _OutSkippedRows As Boolean

        ''' <summary>
        ''' Keyed by 1-based column position from the table's first row, with a colspan filling the
        ''' extra positions with F-names; its Count is the width a row must reach so that it is not
        ''' counted as short.
        ''' </summary>
        Private _ColumnNames As New Dictionary(Of Integer, String)
        ''' <summary>
        ''' Maps a column position of this table to a column of the output array; cells at positions
        ''' missing here are not written.
        ''' </summary>
        Private _OutputColumnIndexes As New Dictionary(Of Integer, Integer)

        ''' <summary>
        ''' Set for the chosen table and for tables whose column names match the output set; the
        ''' second pass writes cells only for these.
        ''' </summary>
        Private _IsOutput As Boolean
        Private _HasHeaderRow As Boolean

        ''' <summary>
        ''' True for every output table after the first, so their header rows are not written again
        ''' as data.
        ''' </summary>
        Private _SkipFirstRow As Boolean

        Friend Property Path() As String
            Set(ByVal value As String)
                _Path = value
            End Set
            Get
                Return _Path
            End Get
        End Property

        Friend Property Level() As Integer
            Set(ByVal value As Integer)
                _Level = value
            End Set
            Get
                Return _Level
            End Get
        End Property

        Friend Property RowIndex() As Integer
            Set(ByVal value As Integer)
                _RowIndex = value
            End Set
            Get
                Return _RowIndex
            End Get
        End Property

        Friend Property ColumnIndex() As Integer
            Set(ByVal value As Integer)
                _ColumnIndex = value
            End Set
            Get
                Return _ColumnIndex
            End Get
        End Property

        Friend Property TableIndex() As Integer
            Set(ByVal value As Integer)
                _TableIndex = value
            End Set
            Get
                Return _TableIndex
            End Get
        End Property

        Friend Property RowCount() As Integer
            Set(ByVal value As Integer)
                _RowCount = value
            End Set
            Get
                Return _RowCount
            End Get
        End Property

        Friend Property ColumnCount() As Integer
            Set(ByVal value As Integer)
                _ColumnCount = value
            End Set
            Get
                Return _ColumnCount
            End Get
        End Property

        Friend Property TableCount() As Integer
            Set(ByVal value As Integer)
                _TableCount = value
            End Set
            Get
                Return _TableCount
            End Get
        End Property

        Friend Property SkippedRows() As Integer
            Set(ByVal value As Integer)
                _SkippedRows = value
            End Set
            Get
                Return _SkippedRows
            End Get
        End Property

        Friend Property OutSkippedRows() As Boolean
            Set(ByVal value As Boolean)
                _OutSkippedRows = value
            End Set
            Get
                Return _OutSkippedRows
            End Get
        End Property

        Friend ReadOnly Property ColumnNames() As Dictionary(Of Integer, String)
            Get
                Return _ColumnNames
            End Get
        End Property

        Friend ReadOnly Property OutputColumnIndexes() As Dictionary(Of Integer, Integer)
            Get
                Return _OutputColumnIndexes
            End Get
        End Property

        Friend Property IsOutput() As Boolean
            Set(ByVal value As Boolean)
                _IsOutput = value
            End Set
            Get
                Return _IsOutput
            End Get
        End Property

        Friend Property HasHeaderRow() As Boolean
            Set(ByVal value As Boolean)
                _HasHeaderRow = value
            End Set
            Get
                Return _HasHeaderRow
            End Get
        End Property

        Friend Property SkipFirstRow() As Boolean
            Set(ByVal value As Boolean)
                _SkipFirstRow = value
            End Set
            Get
                Return _SkipFirstRow
            End Get
        End Property
    End Class

    Private Enum TagType
        None
        TableStart
        RowStart
        HeaderStart
        HeaderEnd
        ColumnStart
        ColumnEnd
        RowEnd
        TableEnd
    End Enum

    Private Class ParserMetadata

        Private _Tables As New Dictionary(Of String, TableData)
        ''' <summary>
        ''' Output column name to array column, compared without case, so equal names from different
        ''' tables or pages land in one column; _RowNum holds column 0.
        ''' </summary>
        Private _OutputColumnIndexes As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)

        Friend ReadOnly Property Tables() As Dictionary(Of String, TableData)
            Get
                Return _Tables
            End Get
        End Property

        Friend ReadOnly Property OutputColumnIndexes() As Dictionary(Of String, Integer)
            Get
                Return _OutputColumnIndexes
            End Get
        End Property

        ''' <summary>
        ''' Row of the output array being written; 0 is the header row, and the value carries over
        ''' between pages so that later pages append.
        ''' </summary>
        Friend Property OutputRowIndex() As Integer

        ''' <summary>
        ''' Total rows the output array must hold, header included, summed over pages by
        ''' CalculateOutputRows.
        ''' </summary>
        Friend Property RowCount() As Integer

        Friend Property ColumnCount() As Integer

#Region "Parsing"
        ''' <summary>
        ''' The page being scanned; Read, Value and ColSpan index into it by character position.
        ''' </summary>
        Dim Text As String

        ' character position of the current tag
        Private _CurrentPosition As Integer
        ' character position of the previously parsed tag
        Private _PreviousPosition As Integer

        Private _CurrentTag As TagType
        Private _PreviousTag As TagType

        ''' <summary>
        ''' Opening text of each tag kind; IndexOfTag matches it ignoring case and only when no
        ''' letter or digit follows.
        ''' </summary>
        Dim Tags As New Dictionary(Of TagType, String)
        ''' <summary>
        ''' For each tag kind, the position of its next unread occurrence, keyed by that position.
        ''' The dictionary is sorted, so the first key is the nearest tag. No two tag texts can
        ''' start at one position, so keys do not collide.
        ''' </summary>
        Dim Positions As New SortedDictionary(Of Integer, TagType)
        ''' <summary>
        ''' Maps the end kind to the start kind for the two cell kinds only; ColSpan and Value give
        ''' their defaults for any other current tag.
        ''' </summary>
        Dim OpenTags As New Dictionary(Of TagType, TagType)

        Friend Sub New()
            Tags.Add(TagType.TableStart, "<table")
            Tags.Add(TagType.TableEnd, "</table")
            Tags.Add(TagType.RowStart, "<tr")
            Tags.Add(TagType.RowEnd, "</tr")
            Tags.Add(TagType.ColumnStart, "<td")
            Tags.Add(TagType.ColumnEnd, "</td")
            Tags.Add(TagType.HeaderStart, "<th")
            Tags.Add(TagType.HeaderEnd, "</th")

            OpenTags.Add(TagType.ColumnEnd, TagType.ColumnStart)
            OpenTags.Add(TagType.HeaderEnd, TagType.HeaderStart)
        End Sub

        ''' <summary>
        ''' Resets the reader for a new page and seeds Positions with the first occurrence of each
        ''' of the eight tag kinds; kinds absent from the text never get an entry.
        ''' </summary>
        Friend Sub Start(ByVal text As String)
            CurrentPosition = -1
            CurrentTag = TagType.None
            PreviousPosition = -1
            PreviousTag = TagType.None

            Positions.Clear()
            ' Set before the empty check, so Read ends at once on an empty first page.
            Me.Text = If(text, String.Empty)
            If String.IsNullOrEmpty(text) Then Return

            For Each kvp As KeyValuePair(Of TagType, String) In Tags
                Dim i As Integer = IndexOfTag(kvp.Value, 0)
                If i >= 0 Then Positions.Add(i, kvp.Key)
            Next
        End Sub

        ''' <summary>
        ''' Advances to the nearest tag and reports it in CurrentTag, returning False once none
        ''' remain. When a cell start, row start or table end arrives while a cell or row is still
        ''' open, it reports the missing end instead. The real tag stays in Positions, so the next
        ''' call sees it again with the inferred end as PreviousTag.
        ''' </summary>
        Friend Function Read() As Boolean
            PreviousPosition = CurrentPosition
            PreviousTag = CurrentTag

            ' no more tags
            If Positions.Count = 0 Then
                CurrentPosition = Text.Length
                CurrentTag = TagType.None
                Return False
            End If

            ' current tag
            CurrentPosition = Positions.Keys(0)
            CurrentTag = Positions.Values(0)

            ' Example: "<table><tr><td>a<td>b</table>" reads TableStart, RowStart, ColumnStart,
            ' ColumnEnd (inferred at the second <td), ColumnStart, ColumnEnd and RowEnd (both
            ' inferred at </table>), then TableEnd. An inferred end takes the position of the tag
            ' that implied it, so Value reads the cell text up to that tag.
            Select Case CurrentTag
                Case TagType.HeaderStart
                    If PreviousTag = TagType.HeaderStart Then
                        CurrentTag = TagType.HeaderEnd
                        Return True
                    End If

                Case TagType.ColumnStart
                    If PreviousTag = TagType.ColumnStart Then
                        CurrentTag = TagType.ColumnEnd
                        Return True
                    End If

                Case TagType.RowStart
                    Select Case PreviousTag
                        Case TagType.HeaderStart
                            CurrentTag = TagType.HeaderEnd
                            Return True

                        Case TagType.ColumnStart
                            CurrentTag = TagType.ColumnEnd
                            Return True

                        Case TagType.HeaderEnd, TagType.ColumnEnd
                            CurrentTag = TagType.RowEnd
                            Return True
                    End Select

                Case TagType.TableEnd
                    Select Case PreviousTag
                        Case TagType.HeaderStart
                            CurrentTag = TagType.HeaderEnd
                            Return True

                        Case TagType.ColumnStart
                            CurrentTag = TagType.ColumnEnd
                            Return True

                        Case TagType.HeaderEnd, TagType.ColumnEnd
                            CurrentTag = TagType.RowEnd
                            Return True
                    End Select
            End Select

            ' remove current tag from list and search next tag
            Positions.Remove(CurrentPosition)
            ' Only the consumed kind is searched again, from one past its position, so each kind
            ' keeps at most one pending entry.
            Dim searchText As String = Tags(CurrentTag)
            Dim i As Integer = IndexOfTag(searchText, CurrentPosition + 1)
            If i >= 0 Then Positions.Add(i, CurrentTag)
            Return True
        End Function

        ''' <summary>
        ''' The next tag from startIndex whose name ends where searchText does, so "&lt;th" does
        ''' not find "&lt;thead" nor "&lt;/th" find "&lt;/thead".
        ''' </summary>
        Private Function IndexOfTag(ByVal searchText As String, ByVal startIndex As Integer) As Integer
            Dim i As Integer = Text.IndexOf(searchText, startIndex, StringComparison.OrdinalIgnoreCase)
            ' A match at the very end of the text is accepted, as there is no following character
            ' to test.
            Do While i >= 0 AndAlso i + searchText.Length < Text.Length AndAlso Char.IsLetterOrDigit(Text(i + searchText.Length))
                i = Text.IndexOf(searchText, i + 1, StringComparison.OrdinalIgnoreCase)
            Loop
            Return i
        End Function

        ''' <summary>
        ''' Gives a span other than 1 only when the current tag is a cell end read right after its
        ''' own start. The attribute is looked up in the start tag's text, from its '&lt;' through
        ''' the first '&gt;'. A missing or unparsable value gives 1, while a parsed 0 or negative
        ''' value is returned as is, and the callers' loops from 2 then add nothing.
        ''' </summary>
        Friend Function ColSpan() As Integer
            Dim spanValue As Integer

            Dim openTag As TagType = TagType.None
            If Not OpenTags.TryGetValue(CurrentTag, openTag) Then Return 1
            If PreviousTag <> openTag Then Return 1

            Dim i As Integer = Text.IndexOf(">"c, PreviousPosition) + 1
            If i = 0 Then Return 1

            Dim s As String = GetAttributeValue(Text.Substring(PreviousPosition, i - PreviousPosition), "colspan")
            If s Is Nothing Then Return 1
            If Integer.TryParse(s, NumberStyles.Integer, CultureInfo.InvariantCulture, spanValue) Then Return spanValue
            Return 1
        End Function

        ''' <summary>
        ''' Returns the value after name=, quoted or not, so colspan="3" and colspan=3 give "3".
        ''' The name is matched case-sensitively, and when it is not followed by '=' the search
        ''' restarts after it.
        ''' </summary>
        Private Shared Function GetAttributeValue(ByVal text As String, ByVal name As String) As String
            If String.IsNullOrEmpty(text) Then Return Nothing
            Dim i As Integer = text.IndexOf(name)
            If i < 0 Then Return Nothing

            Dim foundEquals As Boolean = False
            Dim foundDelimiter As Char = ControlChars.NullChar
            ' Skips spaces and '=' after the name. A quote sets the closing delimiter and the
            ' value starts after it; any other character starts an unquoted value. Example: in
            ' "class=colspanned colspan=2>" the first hit lies inside "colspanned", and 'n' ends
            ' the scan with no '='. The search restarts on "ned colspan=2>", where '=' and then
            ' '2' give "2".
            For j As Integer = (i + name.Length) To (text.Length - 1)
                i = j + 1
                Select Case text(j)
                    Case " "c
                        ' continue
                    Case "="c
                        foundEquals = True
                    Case "'"c, """"c
                        foundDelimiter = text(j)
                        Exit For
                    Case Else
                        i = j
                        Exit For
                End Select
            Next
            If i > text.Length Then Return Nothing
            If Not foundEquals Then Return GetAttributeValue(text.Substring(i), name)

            ' An unquoted value ends at a space or '>', a quoted one only at its matching quote,
            ' so a value with no closing quote gives Nothing.
            If foundDelimiter = ControlChars.NullChar Then foundDelimiter = " "c
            For j As Integer = i To (text.Length - 1)
                If text(j) = foundDelimiter OrElse (foundDelimiter = " "c AndAlso text(j) = ">"c) Then
                    Return text.Substring(i, j - i)
                End If
            Next
            Return Nothing
        End Function

        ''' <summary>
        ''' Raw markup between the end of the cell's start tag and the position of its end tag, real
        ''' or inferred; Nothing unless the current tag is a cell end read right after its start.
        ''' </summary>
        Private Function Value() As String
            Dim openTag As TagType = TagType.None
            If Not OpenTags.TryGetValue(CurrentTag, openTag) Then Return Nothing
            If PreviousTag <> openTag Then Return Nothing

            Dim i As Integer = Text.IndexOf(">"c, PreviousPosition) + 1
            If i = 0 Then Return Nothing

            Return Text.Substring(i, CurrentPosition - i)
        End Function

        Friend Function TextValue() As String
            Return GetTextValue(Value())
        End Function

        ''' <summary>
        ''' Keeps only the text outside '&lt;...&gt;' spans, then decodes four entities. Example:
        ''' "a&lt;b&gt;c&lt;/b&gt;d" appends "a", then "c" between the tags, then "d" after the last
        ''' '&gt;', giving "acd". A '&lt;' with no later '&gt;' ends the scan, and the text from
        ''' that '&lt;' on is dropped.
        ''' </summary>
        Private Shared Function GetTextValue(ByVal s As String) As String
            If String.IsNullOrEmpty(s) Then Return s

            Dim i As Integer = s.IndexOf("<"c)
            If i < 0 Then
                If s.IndexOf("&"c) >= 0 Then
                    ' &amp; is decoded last so "&amp;lt;" becomes "&lt;" rather than "<".
                    Return s.Replace("&nbsp;", " ").Replace("&gt;", ">").Replace("&lt;", "<").Replace("&amp;", "&")
                Else
                    Return s
                End If
            End If

            Dim result As New StringBuilder
            Dim x As Integer = -1
            Do While (i >= 0)
                If (x + 1) < i Then
                    result.Append(s.Substring(x + 1, i - x - 1))
                End If
                x = s.IndexOf(">"c, i)
                If x > 0 Then
                    i = s.IndexOf("<"c, x)
                Else
                    i = -1
                End If
            Loop
            If (x >= 0) AndAlso (x < s.Length) Then
                result.Append(s.Substring(x + 1))
            End If
            If s.IndexOf("&"c) >= 0 Then
                Return result.ToString().Replace("&nbsp;", " ").Replace("&gt;", ">").Replace("&lt;", "<").Replace("&amp;", "&")
            Else
                Return result.ToString()
            End If
        End Function

        Friend Property CurrentPosition() As Integer
            Private Set(ByVal value As Integer)
                _CurrentPosition = value
            End Set
            Get
                Return _CurrentPosition
            End Get
        End Property

        Friend Property PreviousPosition() As Integer
            Private Set(ByVal value As Integer)
                _PreviousPosition = value
            End Set
            Get
                Return _PreviousPosition
            End Get
        End Property

        Friend Property CurrentTag() As TagType
            Private Set(ByVal value As TagType)
                _CurrentTag = value
            End Set
            Get
                Return _CurrentTag
            End Get
        End Property

        Friend Property PreviousTag() As TagType
            Private Set(ByVal value As TagType)
                _PreviousTag = value
            End Set
            Get
                Return _PreviousTag
            End Get
        End Property

#End Region

    End Class

    ''' <summary>
    ''' Reads the optional RootPath, GoogleWebSearch and MaxDate entries through CStr, CBool and
    ''' CDate; absent keys or a Nothing dictionary leave the field defaults.
    ''' </summary>
    Friend Sub New(ByVal parserParameters As System.Collections.Generic.IDictionary(Of String, Object))

        If (parserParameters Is Nothing) = False Then
            Dim o As Object = Nothing
            If parserParameters.TryGetValue("RootPath", o) Then
                RootPath = CStr(o)
            End If
            If parserParameters.TryGetValue("GoogleWebSearch", o) Then
                AsGoogleWebSearch = CBool(o)
            End If
            If parserParameters.TryGetValue("MaxDate", o) Then
                MaxDate = CDate(o)
            End If
        End If
    End Sub

    ''' <summary>
    ''' When it parses as a non-negative integer below the table count, CalculateOutput uses the
    ''' table at that place in Tables' enumeration instead of the largest one.
    ''' </summary>
    Public Property RootPath() As String
        Set(ByVal value As String)
            _RootPath = value
        End Set
        Get
            Return _RootPath
        End Get
    End Property

    Public Property AsGoogleWebSearch() As Boolean
        Set(ByVal value As Boolean)
            _AsGoogleWebSearch = value
        End Set
        Get
            Return _AsGoogleWebSearch
        End Get
    End Property

    Private Property MaxDate() As Date
        Set(ByVal value As Date)
            _MaxDate = value
        End Set
        Get
            Return _MaxDate
        End Get
    End Property

    ''' <summary>
    ''' Recognizes a page by an all-lowercase or all-uppercase "&lt;html" together with a "&lt;body"
    ''' past the first character, or by the "&lt;style " … "&lt;/div&gt;" shape that
    ''' PrepareYahooAddressBook also handles; mixed-case tags are not matched.
    ''' </summary>
    Friend Shared Function IsHtml(ByVal text As String) As Boolean
        If (String.IsNullOrEmpty(text)) Then Return False
        If ((text.IndexOf("<html", StringComparison.Ordinal) >= 0) OrElse (text.IndexOf("<HTML", StringComparison.Ordinal) >= 0)) Then
            ' found <html, must also contain <body
            If ((text.IndexOf("<body", StringComparison.Ordinal) > 0) OrElse (text.IndexOf("<BODY", StringComparison.Ordinal) > 0)) Then
                Return True
            End If
        End If
        If ((text.StartsWith("<style ", StringComparison.Ordinal) AndAlso text.EndsWith("</div>", StringComparison.Ordinal))) Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Debug listing with one line per table: level, path, row, column and nested-table counts, and
    ''' Y for output tables. Calls are compiled only when DEBUG is defined, and it returns at once
    ''' unless debug output is enabled.
    ''' </summary>
    <System.Diagnostics.Conditional("DEBUG")> _
    Private Shared Sub PrintTables(ByVal parserData As ParserMetadata)
        If (WebDataDebug.DebugWebDataClient.Enabled = False) Then Return

        Dim line As String = "{0} {1,-28} {2, 3} {3,2} {4,2} {5}"
        WebDataDebug.DebugStringBuilder.AppendFormat(CultureInfo.InvariantCulture, line, "L", "Path", " RC", "CC", "TC", "O")
        WebDataDebug.DebugStringBuilder.AppendLine()

        For Each td As TableData In parserData.Tables.Values
            With td
                WebDataDebug.DebugStringBuilder.AppendFormat(CultureInfo.InvariantCulture, line, .Level, .Path, .RowCount, .ColumnCount, .TableCount, If(.IsOutput, "Y", ""))
            End With
            WebDataDebug.DebugStringBuilder.AppendLine()
        Next
    End Sub

    ''' <summary>
    ''' Lists the column names of each table whose ColumnCount equals its name count, which holds
    ''' once CalculateOutput has set ColumnCount.
    ''' </summary>
    <System.Diagnostics.Conditional("DEBUG")> _
    Private Shared Sub PrintTableColumns(ByVal parserData As ParserMetadata)
        If (WebDataDebug.DebugWebDataClient.Enabled = False) Then Return

        For Each td As TableData In parserData.Tables.Values
            With td
                If (.ColumnCount = .ColumnNames.Count) Then
                    WebDataDebug.DebugStringBuilder.AppendLine(.Path)
                    For Each kvp As KeyValuePair(Of Integer, String) In .ColumnNames
                        WebDataDebug.DebugStringBuilder.AppendFormat(CultureInfo.InvariantCulture, "  {0,2} {1}", kvp.Key, kvp.Value)
                        WebDataDebug.DebugStringBuilder.AppendLine()
                    Next
                End If
            End With
        Next
    End Sub

    ''' <summary>
    ''' Rewrites a recognized address-book page into a plain table under a name/email header, so the
    ''' generic table reader can parse it; otherwise it returns False and leaves text unchanged. In
    ''' the phead form each match copies the inner markup of a header row and of the next plain row,
    ''' cells included. In the style/div form the two captures are wrapped in cells.
    ''' </summary>
    Friend Shared Function PrepareYahooAddressBook(ByRef text As String) As Boolean
        If (String.IsNullOrEmpty(text)) Then Return False
        If ((text.Contains("Yahoo! Address Book") = False) AndAlso (text.Contains("Yahoo Address Book") = False)) Then Return False

        Dim useDiv As Boolean
        Dim regexText As String
        If (text.Contains("<tr class=""phead""")) Then
            regexText = "<tr class=\""phead\""[^>]*>(.*?)</tr>.*?<tr>(.*?)</tr>"
        ElseIf ((text.StartsWith("<style ", StringComparison.Ordinal) AndAlso text.EndsWith("</div>", StringComparison.Ordinal))) Then
            regexText = "<span.*?<b>(.*?)</b>.*?</span>.*?</div>.*?<br>.*?<div.*?<div.*?<div.*?<div.?>(.*?)</div>"
            useDiv = True
        Else
            Return False
        End If

        Dim regex As New Regex(regexText)

        Dim builder As New StringBuilder
        builder.AppendLine("<html><body><table>")
        builder.AppendLine("<tr><td>name</td><td>email</td></tr>")

        ' Line breaks become spaces because '.' in these patterns does not match a newline without
        ' the Singleline option.
        For Each m As Match In regex.Matches(text.Replace(vbCr, " ").Replace(vbLf, " "))
            builder.Append("<tr>")
            If (useDiv) Then builder.Append("<td>")
            builder.Append(NormalizeString(m.Groups(1).Value))
            If (useDiv) Then builder.Append("</td><td>")
            builder.Append(NormalizeString(m.Groups(2).Value))
            If (useDiv) Then builder.Append("</td>")
            builder.AppendLine("</tr>")
        Next

        builder.AppendLine("</table></body></html>")
        text = builder.ToString()
        Return True
    End Function

    Private Shared Function NormalizeString(ByVal value As String) As String
        ' "&nbsp;" is replaced before "&nbsp" so no ';' is left behind. Doubled spaces are
        ' halved once, so four spaces become two.
        Return value.Replace("&nbsp;", " ").Replace("&nbsp", " ").Replace("  ", " ").Trim()
    End Function

    Friend Sub ParseText(ByVal text As String, ByRef arr(,) As Object, ByRef nextUrl As String) Implements IParser.ParseText
        nextUrl = Nothing
        ' Search result pages bypass the table reader entirely.
        If (AsGoogleWebSearch) Then
            HtmlGoogleSearchParser.ParsePage(text, arr)
            Return
        End If

        ' First page: choose the output table and columns. Later pages, with the mapping already
        ' set, keep the columns and array width, re-read only the table metadata and grow the row
        ' dimension.
        If (ParserData.OutputColumnIndexes.Count = 0) Then
            PrepareYahooAddressBook(text)
            ReadData(text, ParserData, Nothing)
            CalculateOutput(ParserData, RootPath)

            ' When CalculateOutput returned early for lack of tables, OutputColumnIndexes is still
            ' empty, so the next page is treated as a first page again.
            If (ParserData.ColumnCount = 0) OrElse (ParserData.RowCount <= 0) Then
                ReDim arr(0, 0)
                arr(0, 0) = "_RowNum"
                Return
            End If

            ' Width is the number of output column names, including _RowNum; RowCount includes the
            ' header row, which the data pass writes at index 0.
            ReDim arr(ParserData.ColumnCount - 1, ParserData.RowCount - 1)
            arr(0, 0) = "_RowNum"
        Else
            ' Entries from the previous page are dropped, so paths are rebuilt and only tables
            ' matching the existing column names become output.
            ParserData.Tables.Clear()
            ReadData(text, ParserData, Nothing)
            CalculateAddOutput(ParserData)
            ' ReDim Preserve may change only the last dimension, the row dimension here; RowCount
            ' already includes earlier pages, so existing rows keep their places.
            ReDim Preserve arr(arr.GetLength(0) - 1, ParserData.RowCount - 1)
        End If

        ' Second pass over the same text: the counters were reset, so paths repeat exactly and
        ' each table finds its metadata and mapping.
        ReadData(text, ParserData, arr)

        nextUrl = Nothing
    End Sub

    ''' <summary>
    ''' Chooses the output table after the first pass and builds the shared column mapping. With
    ''' fewer than two tables, meaning only the page root, it does nothing, and ColumnCount stays 0.
    ''' </summary>
    Private Shared Sub CalculateOutput(ByVal parserData As ParserMetadata, ByVal rootPath As String)
        If (parserData.Tables.Count < 2) Then Return
        ' _RowNum takes output column 0, so table columns start at 1.
        If (parserData.OutputColumnIndexes.Count = 0) Then parserData.OutputColumnIndexes("_RowNum") = 0

        ' find output table
        Dim outputTable As TableData = parserData.Tables(String.Empty)
        ' Freezes the first-pass counters into counts and resets them to 0, which the second pass
        ' needs to rebuild identical paths.
        For Each td As TableData In parserData.Tables.Values
            With td
                .RowCount = .RowIndex
                .ColumnCount = .ColumnNames.Count
                .TableCount = .TableIndex

                .RowIndex = 0
                .ColumnIndex = 0
                .TableIndex = 0
            End With
        Next

        ' Picks the table without nested tables that has the largest column-by-row product; a tie
        ' keeps the first one met, and if none beats 0 the page root stays selected. Example: 3
        ' columns by 10 rows (30) wins over 5 by 4 (20).
        Dim max As Integer = 0
        For Each td As TableData In parserData.Tables.Values
            With td
                If (.TableCount = 0) AndAlso (.ColumnCount * .RowCount > max) Then
                    max = .ColumnCount * .RowCount
                    outputTable = td
                End If
            End With
        Next

        ' overwrite selected output table
        Dim i As Integer
        ' A numeric RootPath in range overrides the choice, counted by position in Tables'
        ' enumeration.
        If (Not String.IsNullOrEmpty(rootPath) AndAlso Int32.TryParse(rootPath, i) AndAlso (i >= 0) AndAlso (parserData.Tables.Count > i)) Then
            outputTable = parserData.Tables.Values(i)
        End If

        With outputTable
            .IsOutput = True
            ' More short rows than full ones means short rows are the table's usual form, so they
            ' are kept rather than withdrawn. Example: 12 rows with 7 short gives 7 > 5.
            If (.SkippedRows > (.RowCount - .SkippedRows)) Then
                .OutSkippedRows = True
            End If
        End With

        ' output columns
        Dim k As Integer = 0
        ' Each new name gets the next free output index, and a name already present, ignoring
        ' case, reuses its index. Example: names Name, Price, name map to 1, 2, 1.
        For Each kvp As KeyValuePair(Of Integer, String) In outputTable.ColumnNames
            If (Not outputTable.OutputColumnIndexes.ContainsKey(kvp.Key)) Then
                If (Not parserData.OutputColumnIndexes.TryGetValue(kvp.Value, k)) Then
                    k = parserData.OutputColumnIndexes.Count
                    parserData.OutputColumnIndexes(kvp.Value) = k
                End If
                outputTable.OutputColumnIndexes(kvp.Key) = k
            End If
        Next

        ' add
        CalculateAddTables(parserData)
        ' The first output table keeps its first row, which becomes header row 0 of the array.
        CalculateOutputRows(parserData, skipFirstRow:=False)
        parserData.ColumnCount = parserData.OutputColumnIndexes.Count
    End Sub

    ''' <summary>
    ''' Marks as output each table whose count of column names found in the output set equals that
    ''' set's size less one, for _RowNum. Extra columns are ignored because they get no mapping.
    ''' Example: with _RowNum, Name and Price, a table named Name, Price, Qty matches 2 = 3 - 1 and
    ''' is added.
    ''' </summary>
    Private Shared Sub CalculateAddTables(ByVal parserData As ParserMetadata)
        For Each td As TableData In parserData.Tables.Values
            Dim matchedColumns As Integer = 0
            For Each kvp As KeyValuePair(Of Integer, String) In td.ColumnNames
                If (parserData.OutputColumnIndexes.ContainsKey(kvp.Value)) Then matchedColumns += 1
            Next

            If matchedColumns = (parserData.OutputColumnIndexes.Count - 1) Then
                ' all columns added
                td.IsOutput = True
                Dim k As Integer
                For Each kvp As KeyValuePair(Of Integer, String) In td.ColumnNames
                    If (parserData.OutputColumnIndexes.TryGetValue(kvp.Value, k)) Then
                        td.OutputColumnIndexes(kvp.Key) = k
                    End If
                Next
            End If
        Next
    End Sub

    ''' <summary>
    ''' Adds each output table's rows to the running total. The first output table met takes the
    ''' given skipFirstRow, and every later one skips its header. Short rows are subtracted unless
    ''' OutSkippedRows keeps them. Example: 11 rows with 2 short and the header kept adds 11 - 0 - 2
    ''' = 9.
    ''' </summary>
    Private Shared Sub CalculateOutputRows(ByVal parserData As ParserMetadata, ByVal skipFirstRow As Boolean)
        For Each td As TableData In parserData.Tables.Values
            With td
                If (.IsOutput = False) Then Continue For

                .SkipFirstRow = skipFirstRow
                skipFirstRow = True

                parserData.RowCount = parserData.RowCount + .RowCount - If(.SkipFirstRow, 1, 0)
                parserData.RowCount -= If(.OutSkippedRows, 0, .SkippedRows)
            End With
        Next
    End Sub

    ''' <summary>
    ''' Counterpart of CalculateOutput for later pages: it freezes counts the same way but selects
    ''' no new table and adds no columns, and every output table skips its first row because the
    ''' header is already row 0.
    ''' </summary>
    Private Shared Sub CalculateAddOutput(ByVal parserData As ParserMetadata)
        For Each td As TableData In parserData.Tables.Values
            With td
                If (.IsOutput) Then Continue For
                .RowCount = .RowIndex
                .ColumnCount = .ColumnNames.Count
                .TableCount = .TableIndex

                .RowIndex = 0
                .ColumnIndex = 0
                .TableIndex = 0
            End With
        Next

        ' add
        CalculateAddTables(parserData)
        CalculateOutputRows(parserData, skipFirstRow:=True)
    End Sub

    ''' <summary>
    ''' Walks the tags once in one of two modes. With arr Nothing it fills TableData entries: column
    ''' names, row counts and short-row counts. With an array it writes the cells of output tables
    ''' and advances OutputRowIndex. Both modes keep the same counters, so a table gets the same
    ''' path in each.
    ''' </summary>
    Private Shared Sub ReadData(ByVal text As String, ByVal parserData As ParserMetadata, ByRef arr(,) As Object)
        Dim currentPath As String = String.Empty
        Dim tableData As TableData = Nothing
        ' Path "" stands for the page outside any table; its counters give top-level tables their
        ' paths.
        If Not parserData.Tables.TryGetValue(currentPath, tableData) Then
            tableData = New TableData
            tableData.Path = currentPath
            parserData.Tables.Add(tableData.Path, tableData)
        End If

        Dim tableLevel As Integer = 0
        ' Stack of open tables by nesting level, holding levels 0 to 100.
        Dim prevTables(100) As TableData
        prevTables(tableLevel) = tableData

        parserData.Start(text)
        While parserData.Read()
            Select Case parserData.CurrentTag
                Case TagType.TableStart
                    With tableData
                        .TableIndex += 1
                        ' The path is the parent's path plus the parent's current row, column and
                        ' nested-table number. Example: the first top-level table is "(0,0,1)",
                        ' and the first table opened in its row 2, column 3 is "(0,0,1)(2,3,1)".
                        currentPath = String.Format(CultureInfo.InvariantCulture, "{0}({1},{2},{3})", .Path, .RowIndex, .ColumnIndex, .TableIndex)
                    End With

                    tableLevel += 1
                    If Not parserData.Tables.TryGetValue(currentPath, tableData) Then
                        tableData = New TableData
                        tableData.Level = tableLevel
                        tableData.Path = currentPath
                        parserData.Tables.Add(tableData.Path, tableData)
                    End If
                    prevTables(tableLevel) = tableData

                Case TagType.TableEnd
                    ' An unmatched end tag at level 0 keeps the page root current.
                    If tableLevel > 0 Then
                        tableLevel -= 1
                    End If
                    tableData = prevTables(tableLevel)

                Case TagType.RowStart
                    tableData.RowIndex += 1
                    tableData.ColumnIndex = 0

                Case TagType.RowEnd
                    If arr Is Nothing Then
                        ' no table data
                        If (tableData.ColumnIndex < tableData.ColumnNames.Count) Then
                            tableData.SkippedRows += 1
                        End If
                    Else
                        ' table data
                        If tableData.IsOutput = False Then Continue While
                        If tableData.OutSkippedRows Then Continue While
                        ' Row 0, the header, is never withdrawn.
                        If (parserData.OutputRowIndex = 0) Then Continue While

                        ' A row with fewer cells than column names is withdrawn by stepping
                        ' OutputRowIndex back, so the next row reuses its slot after the clearing
                        ' loop below empties it.
                        If tableData.ColumnIndex < tableData.ColumnNames.Count Then
                            ' normal row
                            parserData.OutputRowIndex -= 1

                        Else
                            ' ignore the last rows with only 1 column
                            ' usually contains "next page" link
                            Dim columnCount As Integer = 0
                            For i As Integer = 1 To Math.Min(tableData.ColumnIndex, arr.GetLength(0) - 1)
                                ' This reads output columns 1 to ColumnIndex, at most the last
                                ' output column, of the row just written; fewer than two filled
                                ' cells withdraws the row.
                                If Not String.IsNullOrEmpty(CStr(arr(i, parserData.OutputRowIndex))) Then columnCount += 1
                            Next
                            If (columnCount < 2) Then parserData.OutputRowIndex -= 1
                        End If
                    End If

                Case TagType.HeaderStart
                    tableData.HasHeaderRow = True
                    tableData.ColumnIndex += 1

                Case TagType.ColumnStart
                    tableData.ColumnIndex += 1

                Case TagType.HeaderEnd, TagType.ColumnEnd
                    If arr Is Nothing Then
                        ' no table data
                        If tableData.RowIndex = 1 Then
                            ' Cells of row 1 name the columns, and an empty name becomes F plus
                            ' its position, such as F3.
                            Dim columnName As String = GetDataValue(parserData.TextValue())
                            If String.IsNullOrEmpty(columnName) Then
                                columnName = "F" & tableData.ColumnIndex.ToString("G", CultureInfo.InvariantCulture)
                            End If

                            tableData.ColumnNames(tableData.ColumnIndex) = columnName.Trim()
                            ' Extra positions covered by a colspan get F-names. Example: a first
                            ' row of <td colspan=2>Price</td><td></td> gives 1 Price, 2 F2, 3 F3.
                            Dim colSpan As Integer = parserData.ColSpan()
                            For i As Integer = 2 To colSpan
                                tableData.ColumnIndex += 1
                                tableData.ColumnNames(tableData.ColumnIndex) = "F" & tableData.ColumnIndex.ToString("G", CultureInfo.InvariantCulture)
                            Next
                        Else
                            ' In later rows a colspan only moves the position on, so the following
                            ' cells keep their columns.
                            Dim colSpan As Integer = parserData.ColSpan()
                            For i As Integer = 2 To colSpan
                                tableData.ColumnIndex += 1
                            Next
                        End If

                    Else
                        ' table data
                        If (tableData.IsOutput = False) Then Continue While
                        ' Header rows of tables after the first are not written.
                        If ((tableData.RowIndex = 1) AndAlso tableData.SkipFirstRow) Then Continue While

                        Dim colSpan As Integer = parserData.ColSpan()
                        Dim i As Integer = 0
                        If tableData.OutputColumnIndexes.TryGetValue(tableData.ColumnIndex, i) Then
                            ' A new output row begins only on a mapped column 1 of a row after the
                            ' first. Column 0 gets OutputRowIndex - 1, so the first data row is
                            ' numbered 0 and numbering continues across pages.
                            If (tableData.ColumnIndex = 1) AndAlso (tableData.RowIndex > 1) Then
                                ' first row column, adds "RowNumber"
                                parserData.OutputRowIndex += 1

                                ' Rows past the end of the array are counted but not stored.
                                If parserData.OutputRowIndex < arr.GetLength(1) Then
                                    arr(0, parserData.OutputRowIndex) = parserData.OutputRowIndex - 1
                                    ' A slot left by a withdrawn row is cleared before it is reused.
                                    For j As Integer = 1 To arr.GetLength(0) - 1
                                        arr(j, parserData.OutputRowIndex) = Nothing
                                    Next
                                End If
                            End If

                            ' Empty values are not written, so that cell stays Nothing; written
                            ' values are trimmed.
                            Dim value As String = GetDataValue(parserData.TextValue())
                            If (Not String.IsNullOrEmpty(value)) AndAlso (parserData.OutputRowIndex < arr.GetLength(1)) AndAlso (parserData.OutputRowIndex >= 0) Then
                                arr(i, parserData.OutputRowIndex) = value.Trim
                            End If
                        End If

                        ' col span
                        For j As Integer = 2 To colSpan
                            tableData.ColumnIndex += 1
                        Next
                    End If

            End Select
        End While

        ' resize the output table to the rows that were read
        If (arr IsNot Nothing) Then
            ' Shrinks the row dimension so its last index is the last row kept, dropping any
            ' withdrawn rows at the end; the array is never grown here.
            If (parserData.OutputRowIndex < arr.GetLength(1)) Then
                ReDim Preserve arr(arr.GetLength(0) - 1, parserData.OutputRowIndex)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Cuts the value at the earliest of three listed character references, then trims; each cut
    ''' runs on what the previous ones left.
    ''' </summary>
    Private Shared Function GetDataValue(ByVal value As String) As String
        If String.IsNullOrEmpty(value) Then Return value

        For Each s As String In New String() {"&#xe004;", "&#xe002;", "&#10005;"}
            Dim j As Integer = value.IndexOf(s, StringComparison.OrdinalIgnoreCase)
            If (j >= 0) Then value = value.Substring(0, j)
        Next
        Return value.Trim()
    End Function

    ''' <summary>
    ''' Does nothing when nextUrl is Nothing. Option-chain URLs of that finance site go to
    ''' GetYahooOptionsNextLink, and all others go to HtmlNextPage with nextUrl passed for both URL
    ''' arguments.
    ''' </summary>
    Friend Sub GetNextUrl(ByVal text As String, ByRef nextUrl As String) Implements IParser.GetNextUrl
        If Not (nextUrl Is Nothing) Then
            If (nextUrl.IndexOf("finance.yahoo.com/q/op?", StringComparison.OrdinalIgnoreCase) > 0) Then
                GetYahooOptionsNextLink(text, nextUrl)
            Else
                HtmlNextPage.GetNextLink(text, nextUrl, nextUrl)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Moves nextUrl on to a later date code listed in the page, or sets it to Nothing when none
    ''' qualifies.
    ''' </summary>
    Friend Sub GetYahooOptionsNextLink(ByVal text As String, ByRef nextUrl As String)
        Dim dateCodes As New List(Of Tuple(Of String, Date))
        GetYahooDateCodes(text, dateCodes)

        ' add the date code
        Dim dateParameter As String = "&date="
        ' With one code or none there is nothing to step to, and a URL without the date parameter
        ' gets the second code listed, at index 1.
        If (dateCodes.Count <= 1) Then
            nextUrl = Nothing
        ElseIf (nextUrl.IndexOf(dateParameter, StringComparison.OrdinalIgnoreCase) < 0) Then
            nextUrl = nextUrl & dateParameter & dateCodes(1).Item1
        Else
            ' The prefix through "&date=" is kept and each code is tried in page order. The first
            ' whose URL compares greater as text and whose date precedes MaxDate is taken. With
            ' MaxDate at Date's default no date passes. Example: at code 1400, with codes 1300,
            ' 1400 and 1500 all dated before MaxDate, only 1500 compares greater.
            Dim currentUrlLink As String = nextUrl.Substring(0, nextUrl.IndexOf(dateParameter, StringComparison.OrdinalIgnoreCase) + dateParameter.Length)

            ' find the next url
            For Each t As Tuple(Of String, Date) In dateCodes
                If ((currentUrlLink & t.Item1) > nextUrl) AndAlso (t.Item2 < MaxDate) Then
                    nextUrl = currentUrlLink & t.Item1
                    Return
                End If
            Next
            nextUrl = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Collects (code, date) pairs from &lt;option&gt; elements whose markup contains "/q/op?s=,
    ''' taking the code from value="…" and parsing the option text as a date with the current
    ''' culture. An option at position 0 is not read, since the loop needs index &gt; 0.
    ''' </summary>
    Friend Shared Sub GetYahooDateCodes(ByVal text As String, ByVal dateCodes As IList(Of Tuple(Of String, Date)))
        Dim index As Integer = text.IndexOf("<option", StringComparison.Ordinal)
        Do While (index > 0)
            Dim endIndex As Integer = text.IndexOf("</option>", index, StringComparison.Ordinal)
            Dim optionTag As String = text.Substring(index, endIndex - index + "</option>".Length)

            Dim i As Integer = text.IndexOf(">"c, index + 1)
            Dim d As Date
            ' The text between the first '>' after the option start and its closing tag must parse
            ' as a date, or the option is skipped.
            If (optionTag.IndexOf("""/q/op?s=", StringComparison.Ordinal) > 0) AndAlso (i > 0) AndAlso Date.TryParse(text.Substring(i + 1, endIndex - i - 1), d) Then
                i = optionTag.IndexOf("""/q/op?s=", StringComparison.Ordinal)
                ' 9 is the length of the quoted "/q/op?s= marker, so sym starts right after it and
                ' runs to the next '&'.
                Dim sym As String = optionTag.Substring(i + 9)
                sym = sym.Substring(0, sym.IndexOf("&"c))

                i = optionTag.IndexOf("value=""", StringComparison.Ordinal)
                If (i > 0) Then
                    Dim dateCode As String = optionTag.Substring(i + "value=""".Length)
                    dateCode = dateCode.Substring(0, dateCode.IndexOf(""""c))

                    dateCodes.Add(New Tuple(Of String, Date)(dateCode, d))
                End If
            End If

            ' The search resumes after the whole option element.
            index = text.IndexOf("<option", index + optionTag.Length, StringComparison.Ordinal)
        Loop
    End Sub
End Class
