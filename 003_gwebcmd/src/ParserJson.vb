' Parses paged JSON responses into a two-dimensional table with a row-number column and one column
' per chosen property path. On the first ParseText call, the text is streamed once to record every
' dotted property path in ParserData. CalculateOutput then picks the root array whose objects
' become rows and numbers the output columns, and a second pass fills the array. Later calls reuse
' that layout, grow the array and append rows after StartRow. Each call also works out the next
' page URL from a "__next" property, a rel/href "next" link or a separate text scan, with date
' stepping for option-chain URLs.
Imports System.IO
Imports System.Globalization
Imports Newtonsoft.Json

Partial Friend NotInheritable Class ParserJson
    Implements IParser

    ''' <summary>
    ''' Layout and counts kept between ParseText calls, so one instance serves one sequence of
    ''' pages.
    ''' </summary>
    Private ParserData As New ParserMetadata
    ''' <summary>
    ''' Root path names, separated by semicolons or commas and matched against recorded paths
    ''' ignoring case.
    ''' </summary>
    Public Property RootPath As String
    ''' <summary>
    ''' Exclusive upper bound for the expiry dates chosen when stepping an option-chain URL.
    ''' </summary>
    Private Property MaxDate As Date
    ''' <summary>
    ''' Path suffixes, separated by semicolons or commas, whose columns are left out of the output.
    ''' </summary>
    Public Property SkippedNodes As String

    ''' <summary>
    ''' Reads the optional settings RootPath, SkippedNodes and MaxDate; absent keys leave Nothing,
    ''' Nothing and the earliest Date. CStr and CDate throw if a value can't be converted.
    ''' </summary>
    Friend Sub New(ByVal parserParameters As IDictionary(Of String, Object))
        If parserParameters IsNot Nothing Then
            Dim value As Object = Nothing
            If parserParameters.TryGetValue("RootPath", value) Then
                Me.RootPath = CStr(value)
            End If
            If parserParameters.TryGetValue("SkippedNodes", value) Then
                Me.SkippedNodes = CStr(value)
            End If
            If parserParameters.TryGetValue("MaxDate", value) Then
                Me.MaxDate = CDate(value)
            End If
        End If
    End Sub

    ''' <summary>
    ''' One entry per distinct dotted property path. ValueCount counts scalar values, nulls
    ''' included; RowCount counts objects in the latest array under the property; the counts
    ''' and LastValue are those of the page read last. An OutputColumnIndex of 0 means the
    ''' column is not written.
    ''' </summary>
    Private Class ColumnData
        Friend ColumnName As String
        Friend PropertyName As String
        Friend ValueCount As Integer
        Friend LastValue As Object
        ''' <summary>
        ''' Nesting depth when the path was first read: ObjectLevel 0 is a property of an outermost
        ''' object, and ArrayLevel counts the arrays open around it. For [{"id":1}] the path "id"
        ''' gets ObjectLevel 0 and ArrayLevel 1, which CalculateOutput uses to recognise a top-level
        ''' array.
        ''' </summary>
        Friend ObjectLevel As Integer
        Friend ArrayLevel As Integer
        Friend RowCount As Integer
        ''' <summary>
        ''' OutputColumnName is the path with its root prefix removed; paths that reduce to the same
        ''' name, ignoring case, share one OutputColumnIndex.
        ''' </summary>
        Friend OutputColumnName As String
        Friend OutputColumnIndex As Integer
    End Class

    ''' <summary>
    ''' Layout shared by every page. Only the first ParseText call fills RootColumns and
    ''' ColumnCount; later pages keep them.
    ''' </summary>
    Private Class ParserMetadata
        Friend Metadata As New Dictionary(Of String, ColumnData)
        ''' <summary>
        ''' Set when rows come from a top-level array; then each scalar of the root path counts as
        ''' one row, and every path is kept regardless of prefix.
        ''' </summary>
        Friend IsArray As Boolean
        Friend RootColumns As New HashSet(Of String)
        ''' <summary>
        ''' Path ending in "__next" that held exactly one value on the first page; its last value
        ''' becomes the next page URL.
        ''' </summary>
        Friend NextUrlColumn As String
        Friend ColumnCount As Integer
        ''' <summary>
        ''' Data rows already written; the next page's rows are numbered from StartRow + 1.
        ''' </summary>
        Friend StartRow As Integer

        ''' <summary>
        ''' Rows on the page read last, summed over root paths. For {"d":{"results":[{},{},{}]}} the
        ''' root "d.results" has RowCount 3. For [{"id":1},{"id":2}] with root "id", its ValueCount
        ''' of 2 is used instead.
        ''' </summary>
        Friend ReadOnly Property RowCount As Integer
            Get
                Dim totalRows As Integer = 0

                For Each column As String In Me.RootColumns
                    If Me.IsArray Then
                        totalRows += Me.Metadata(column).ValueCount
                    Else
                        totalRows += Me.Metadata(column).RowCount
                    End If
                Next
                Return totalRows
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Shape test on the first characters only: the text must start exactly with "{" or "[{".
    ''' Leading whitespace, "[ {" and "[]" give False, and a matching start doesn't mean the rest
    ''' parses.
    ''' </summary>
    Friend Shared Function IsJSON(ByVal text As String) As Boolean
        If String.IsNullOrEmpty(text) Then
            Return False
        End If
        If Not text.StartsWith("{", StringComparison.Ordinal) AndAlso Not text.StartsWith("[{", StringComparison.Ordinal) Then
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Debug trace of next-page candidates: the "__next" column's last value, then each collected
    ''' link. Calls are dropped unless DEBUG is defined, and it does nothing unless the debug client
    ''' is enabled.
    ''' </summary>
    <Diagnostics.Conditional("DEBUG")>
    Private Shared Sub PrintNextUrl(ByVal nextLinks As List(Of String), ByVal nextUrlColumn As String, ByVal metadata As Dictionary(Of String, ColumnData))
        If Not WebDataDebug.DebugWebDataClient.Enabled Then Return
        If Not String.IsNullOrEmpty(nextUrlColumn) Then
            WebDataDebug.DebugStringBuilder.AppendLine(CStr(metadata(nextUrlColumn).LastValue))
        End If
        For Each nextUrl As String In nextLinks
            WebDataDebug.DebugStringBuilder.AppendLine(nextUrl)
        Next
    End Sub

    ''' <summary>
    ''' Debug dump of the path table: object level, array level, row count, value count, output
    ''' index, name and last value, padded to the format widths.
    ''' </summary>
    <Diagnostics.Conditional("DEBUG")>
    Private Shared Sub PrintMetaData(ByVal metadata As Dictionary(Of String, ColumnData))
        If Not WebDataDebug.DebugWebDataClient.Enabled Then Return
        Const formatString As String = "{0,-2} {1,-2} {2,3} {3,3} {4,2} {5,-35} {6}"
        WebDataDebug.DebugStringBuilder.AppendFormat(CultureInfo.InvariantCulture,
            formatString, "OL", "AL", "RC", "VC", "#", "ColumnName", "LastValue")
        WebDataDebug.DebugStringBuilder.AppendLine()
        For Each column As ColumnData In metadata.Values
            With column
                WebDataDebug.DebugStringBuilder.AppendFormat(CultureInfo.InvariantCulture,
                    formatString, .ObjectLevel, .ArrayLevel, .RowCount, .ValueCount, .OutputColumnIndex, .ColumnName, .LastValue)
            End With
            WebDataDebug.DebugStringBuilder.AppendLine()
        Next
    End Sub

    ''' <summary>
    ''' Turns one page into rows of arr and returns the next page URL in nextUrl; the caller carries
    ''' both between calls. Empty text sets nextUrl to Nothing and leaves arr alone.
    ''' </summary>
    Friend Sub ParseText(ByVal text As String, ByRef arr As Object(,), ByRef nextUrl As String) Implements IParser.ParseText
        If String.IsNullOrEmpty(text) Then
            nextUrl = Nothing
            Return
        End If
        Dim nextLinks As New List(Of String)

        With Me.ParserData
            ' First page: a counting pass with no array, then the layout is fixed and arr is sized
            ' with row 0 for headers, column 0 for "_RowNum" and rows 1 to RowCount.
            If .Metadata.Count = 0 Then
                ReadData(text, .Metadata, Nothing, Nothing, 0, nextLinks)
                CalculateOutput(Me.ParserData, Me.RootPath, Me.SkippedNodes)
                ReDim arr(.ColumnCount, .RowCount)
                arr(0, 0) = "_RowNum"
                For Each column In .Metadata.Values
                    With column
                        ' Only columns given an index get a header; index 0 is kept for "_RowNum".
                        If .OutputColumnIndex > 0 Then
                            arr(.OutputColumnIndex, 0) = .OutputColumnName
                        End If
                    End With
                Next
            Else
                ' Later pages: the counting pass refreshes per-page counts. Paths first seen here
                ' get index 0 and are never written.
                ReadData(text, .Metadata, Nothing, Nothing, 0, nextLinks)
                ' GetLength(1) is the old upper bound plus one, so the bound grows by exactly this
                ' page's RowCount. Pages of 10 then 5 rows give bounds 10, then 11 + 5 - 1 = 15.
                ' Only the last dimension changes, as ReDim Preserve requires, since ColumnCount
                ' is fixed after the first page.
                ReDim Preserve arr(.ColumnCount, arr.GetLength(1) + .RowCount - 1)
            End If

            ' Writing pass over the same text, numbering rows from StartRow + 1; the counting pass
            ' must run first so arr already has room.
            ReadData(text, .Metadata, .RootColumns, arr, .StartRow, nextLinks)
            .StartRow += .RowCount
            nextUrl = GetNextUrl(nextLinks, .NextUrlColumn, .Metadata, text, nextUrl)
        End With
    End Sub

    ''' <summary>
    ''' Chooses the root paths whose objects become rows, preferring in turn: the RootPath setting,
    ''' "d.results" or "feed.entry", a top-level array, then the first array of objects. It then
    ''' assigns output columns. If RootPath matches nothing, or no root is found, ColumnCount stays
    ''' 0 and only "_RowNum" is output.
    ''' </summary>
    Private Shared Sub CalculateOutput(ByVal parserData As ParserMetadata, ByVal rootPath As String, ByVal skippedColumns As String)
        Dim skippedNodes As New List(Of String)
        If Not String.IsNullOrEmpty(skippedColumns) Then
            skippedNodes.AddRange(skippedColumns.Split({";"c, ","c}, StringSplitOptions.RemoveEmptyEntries))
        End If
        Dim rootNodeKeys() As String
        With parserData
            .RootColumns.Clear()
            .ColumnCount = 0
            If .Metadata.Count = 0 Then Exit Sub
            If rootPath IsNot Nothing Then
                rootNodeKeys = rootPath.Split({";"c, ","c}, StringSplitOptions.RemoveEmptyEntries)
                ' The match ignores case, but the recorded spelling is stored so later Metadata
                ' lookups succeed.
                For Each rootNodeKey In rootNodeKeys
                    For Each key As String In .Metadata.Keys
                        If String.Equals(key, rootNodeKey, StringComparison.OrdinalIgnoreCase) Then
                            .RootColumns.Add(key)
                            Exit For
                        End If
                    Next
                Next
                If .RootColumns.Count = 0 Then
                    Exit Sub
                End If
            End If

            If .RootColumns.Count = 0 Then
                rootNodeKeys = New String() {"d.results", "feed.entry"}
                For Each rootNodeKey In rootNodeKeys
                    If .Metadata.ContainsKey(rootNodeKey) Then
                        .RootColumns.Add(rootNodeKey)
                        Exit For
                    End If
                Next
            End If

            ' Top-level array of objects: the first recorded path sits at array level 1 and holds
            ' values, as "id" does in [{"id":1}].
            If .RootColumns.Count = 0 AndAlso .Metadata.Values(0).ArrayLevel = 1 AndAlso .Metadata.Values(0).ValueCount > 0 Then
                .RootColumns.Add(.Metadata.Values(0).ColumnName)
                .IsArray = True
            End If

            If .RootColumns.Count = 0 Then
                For Each column As ColumnData In .Metadata.Values
                    ' A path with objects counted under it but no scalar values of its own is an
                    ' array of objects.
                    If column.RowCount > 0 AndAlso column.ValueCount = 0 Then
                        .RootColumns.Add(column.ColumnName)
                        Exit For
                    End If
                Next
            End If
            If .RootColumns.Count = 0 Then Exit Sub

            ' The trailing dot makes "d.results" match "d.results.Name" but not "d.resultsX.Name".
            Dim rootPrefixes As New List(Of String)(.RootColumns.ToArray)
            For index As Integer = 0 To rootPrefixes.Count - 1
                rootPrefixes(index) &= "."
            Next

            Dim outputColumns As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
            Dim outputColumnIndex As Integer
            For Each column In .Metadata.Values
                With column
                    ' Checked before the filters below, so a "__next" path is found even though it
                    ' may not be output.
                    If .ValueCount = 1 AndAlso .ColumnName.EndsWith("__next", StringComparison.OrdinalIgnoreCase) Then
                        parserData.NextUrlColumn = .ColumnName
                    End If
                    ' Containers with no scalars, and paths inside a "__metadata" object below the
                    ' top level, get no column.
                    If .ValueCount = 0 OrElse .ColumnName.IndexOf("__metadata.", StringComparison.Ordinal) > 0 Then
                        Continue For
                    End If
                    ' Also skipped: paths whose last value starts with this literal, and
                    ' properties named exactly "type" or "rel" (case-sensitive).
                    If .LastValue IsNot Nothing AndAlso .LastValue.ToString.StartsWith("http://schemas.", StringComparison.OrdinalIgnoreCase) Then
                        Continue For
                    End If
                    If .PropertyName = "type" OrElse .PropertyName = "rel" Then
                        Continue For
                    End If
                    Dim parentNode As String = Nothing
                    ' Outside the array case, the first root prefix the path starts with is used
                    ' and paths outside every root are skipped. In the array case the first prefix
                    ' is taken for every path.
                    For rootIndex As Integer = 0 To rootPrefixes.Count - 1
                        If Not parserData.IsArray AndAlso Not .ColumnName.StartsWith(rootPrefixes(rootIndex), StringComparison.OrdinalIgnoreCase) Then
                            Continue For
                        End If
                        parentNode = rootPrefixes(rootIndex)
                        Exit For
                    Next
                    If String.IsNullOrEmpty(parentNode) Then
                        Continue For
                    End If
                    Dim skipNode As Boolean = False
                    For Each skippedNode In skippedNodes
                        If .ColumnName.EndsWith(skippedNode, StringComparison.OrdinalIgnoreCase) Then
                            skipNode = True
                            Exit For
                        End If
                    Next
                    If skipNode Then
                        Continue For
                    End If

                    ' Replace removes every occurrence of the prefix: "d.results.Name" with
                    ' "d.results." gives "Name".
                    .OutputColumnName = .ColumnName.Replace(parentNode, "")
                    ' Names equal ignoring case share an index; new names take 1, 2, 3 and so on
                    ' in metadata order.
                    If outputColumns.TryGetValue(.OutputColumnName, outputColumnIndex) Then
                        .OutputColumnIndex = outputColumnIndex
                    Else
                        parserData.ColumnCount += 1
                        .OutputColumnIndex = parserData.ColumnCount
                        outputColumns(.OutputColumnName) = .OutputColumnIndex
                    End If
                End With
            Next
        End With
    End Sub

    ''' <summary>
    ''' Priority: the "__next" path's last value, then the first rel "next" href collected while
    ''' reading, then a scan of the text by the GetNextUrl sub. Because url is passed by value, the
    ''' sub's result lands in the local copy that is returned, and a failed scan returns the current
    ''' URL unchanged.
    ''' </summary>
    Private Function GetNextUrl(ByVal nextLinks As List(Of String), ByVal nextUrlColumn As String,
                                ByVal metadata As Dictionary(Of String, ColumnData), ByVal text As String, ByVal url As String) As String
        If Not String.IsNullOrEmpty(nextUrlColumn) Then
            Return CStr(metadata(nextUrlColumn).LastValue)
        ElseIf nextLinks.Count > 0 Then
            Return nextLinks(0)
        Else
            GetNextUrl(text, url)
            Return url
        End If
    End Function

    ''' <summary>
    ''' Streams the tokens once, keying values by dotted paths without array positions, so all
    ''' elements of an array share one path. With arr Nothing it only counts; otherwise it also
    ''' writes each scalar to its path's column in the current row. Every call rebuilds nextLinks.
    ''' </summary>
    Private Shared Sub ReadData(ByVal text As String, ByVal metadata As Dictionary(Of String, ColumnData), ByVal rootColumns As HashSet(Of String), ByRef arr As Object(,), ByVal startRow As Integer, ByVal nextLinks As IList(Of String))
        ' Current path; it starts unnamed so a top-level array has a nameless owner.
        Dim column As New ColumnData() With {.ColumnName = Nothing}

        ' objectLevel is -1 outside any object and 0 inside the outermost one; propertyNodes holds
        ' the name read at each object level, for levels 0 to 100.
        Dim objectLevel As Integer = -1
        Dim propertyNodes(100) As String
        Dim arrayLevel As Integer = 0
        ' Per open array: arrayCount counts its direct object elements, arrayLevels holds the
        ' object level it opened at, and columns holds its owning path. Level 0 gets -2 so no
        ' object outside an array counts as a row.
        Dim arrayCount(100), arrayLevels(100) As Integer
        Dim columns(100) As ColumnData
        Dim valueCount As Integer = 0
        arrayLevels(0) = -2
        Dim outputColumnIndex As Integer = 0
        ' Row index in arr of the row being filled.
        Dim rowCount As Integer = startRow
        ' Set by a ".rel" value of "next" so the following ".href" string is collected.
        Dim isNext As Boolean = False

        nextLinks.Clear()
        ' Counts and last values start afresh on each pass, so they describe this page only.
        For Each meta As ColumnData In metadata.Values
            meta.RowCount = 0
            meta.ValueCount = 0
            meta.LastValue = Nothing
        Next
        Dim jsonTextReader As JsonTextReader = Nothing
        Using stringReader As New StringReader(text)
            Try
                jsonTextReader = New JsonTextReader(stringReader)
                While jsonTextReader.Read()
                    Select Case jsonTextReader.TokenType
                        Case JsonToken.StartObject
                            ' An object counts as an element only when it opens at the level its
                            ' innermost array opened at, i.e. directly inside that array. Each
                            ' object in "results":[{},{}] raises the owner's RowCount to 1, then
                            ' 2.
                            If arrayLevels(arrayLevel) = objectLevel Then
                                valueCount = arrayCount(arrayLevel) + 1
                                arrayCount(arrayLevel) = valueCount
                                columns(arrayLevel).RowCount = valueCount
                                If arr IsNot Nothing Then
                                    ' A new output row starts only for elements of a root array or
                                    ' an unnamed top-level array; objects in other arrays add to
                                    ' the current row.
                                    If String.IsNullOrEmpty(columns(arrayLevel).ColumnName) OrElse rootColumns.Contains(columns(arrayLevel).ColumnName) Then
                                        rowCount += 1
                                        arr(0, rowCount) = rowCount
                                    End If
                                End If
                            End If
                            objectLevel += 1
                        Case JsonToken.EndObject
                            objectLevel -= 1
                        Case JsonToken.StartArray
                            arrayLevel += 1
                            arrayCount(arrayLevel) = 0
                            ' The owner is the property just read, or the unnamed start column for
                            ' a top-level array.
                            arrayLevels(arrayLevel) = objectLevel
                            columns(arrayLevel) = column
                            valueCount = 0
                        Case JsonToken.EndArray
                            arrayLevel -= 1
                            valueCount = arrayCount(arrayLevel)
                        Case JsonToken.PropertyName
                            Dim propertyName As String = CStr(jsonTextReader.Value)
                            ' The path joins the names at outer object levels with this one. In
                            ' {"d":{"results":[{"a":1}]}} the property "a", at object level 2,
                            ' becomes "d.results.a". Its name is then stored at this level for
                            ' deeper properties.
                            Dim nodePath As String = String.Join(".", propertyNodes, 0, objectLevel)
                            Dim columnName As String = If(String.IsNullOrEmpty(nodePath), propertyName, nodePath & "." & propertyName)
                            ' Known paths reuse their output index; a path first seen now gets
                            ' index 0 and is not written.
                            If Not metadata.TryGetValue(columnName, column) Then
                                column = New ColumnData() With {
                                    .ColumnName = columnName,
                                    .PropertyName = propertyName,
                                    .ObjectLevel = objectLevel,
                                    .ArrayLevel = arrayLevel
                                }
                                metadata.Add(columnName, column)
                                outputColumnIndex = 0
                            Else
                                outputColumnIndex = column.OutputColumnIndex
                            End If
                            propertyNodes(objectLevel) = propertyName
                        ' Scalars go to the path read last. ValueCount counts nulls too, while
                        ' LastValue keeps the last non-null value. If one row gets several values
                        ' for a path, as from a scalar array, the last written stays in arr.
                        Case JsonToken.Null, JsonToken.Date, JsonToken.Integer, JsonToken.Float, JsonToken.String, JsonToken.Boolean
                            If jsonTextReader Is Nothing Then Exit Select
                            Dim value As Object = jsonTextReader.Value
                            column.ValueCount += 1
                            If value IsNot Nothing Then
                                column.LastValue = value
                            End If
                            If arr IsNot Nothing AndAlso outputColumnIndex > 0 Then
                                arr(outputColumnIndex, rowCount) = value
                            End If

                            ' The href test runs before the rel test, so only an href read after
                            ' its "next" rel is collected.
                            If jsonTextReader.TokenType = JsonToken.String Then
                                If isNext AndAlso column.ColumnName.EndsWith(".href", StringComparison.Ordinal) Then
                                    isNext = False
                                    nextLinks.Add(CStr(value))
                                End If
                                If String.Equals(CStr(value), "next", StringComparison.OrdinalIgnoreCase) AndAlso column.ColumnName.EndsWith(".rel", StringComparison.Ordinal) Then
                                    isNext = True
                                End If
                            End If
                        Case JsonToken.None 'End of the JSON data.
                        Case JsonToken.Raw 'Do Nothing
                        Case JsonToken.Bytes 'Do Nothing
                        Case JsonToken.Comment 'Do Nothing
                        Case JsonToken.StartConstructor 'Do Nothing
                        Case JsonToken.EndConstructor 'Do Nothing
                    End Select
                End While
            Finally
                ' Closes the reader even when malformed text throws; the exception still reaches
                ' the caller.
                If jsonTextReader IsNot Nothing Then
                    jsonTextReader.Close()
                    jsonTextReader = Nothing
                End If
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Scans text for a next-page link and writes it to nextUrl, leaving nextUrl unchanged if none
    ''' is found. URLs containing the option-chain pattern after their first character use date
    ''' stepping instead.
    ''' </summary>
    Friend Sub GetNextUrl(ByVal text As String, ByRef nextUrl As String) Implements IParser.GetNextUrl
        If nextUrl IsNot Nothing AndAlso nextUrl.IndexOf("google.com/finance/option_chain?", StringComparison.OrdinalIgnoreCase) > 0 Then
            GetGoogleOptionsNextLink(text, nextUrl)
            Return
        End If

        Dim jsonTextReader As JsonTextReader = Nothing
        Using stringReader As New StringReader(text)
            Try
                ' alternateNext is the latest href string read so far. inNext is cleared only when
                ' a string is read, so it survives nested property names.
                Dim alternateNext As String = Nothing
                Dim inRel As Boolean = False, isNext As Boolean = False
                Dim inHref As Boolean = False
                Dim inNext As Boolean = False

                jsonTextReader = New JsonTextReader(stringReader)
                While jsonTextReader.Read()
                    Select Case jsonTextReader.TokenType
                        Case JsonToken.EndObject
                            ' End of an object whose rel was "next": return the href read before
                            ' it, so {"href":"u","rel":"next"} gives "u".
                            If isNext AndAlso Not String.IsNullOrEmpty(alternateNext) Then
                                nextUrl = alternateNext
                                Return
                            End If
                            inRel = False
                            isNext = False
                            inHref = False
                        Case JsonToken.PropertyName
                            Dim propertyName As String = CStr(jsonTextReader.Value)
                            Select Case propertyName.ToUpperInvariant
                                Case "REL"
                                    inRel = True
                                ' A "type" property leaves the rel and href state as it is.
                                Case "TYPE"
                                    'Do Nothing
                                Case "HREF"
                                    inHref = True
                                ' A "next" property awaits a string; for {"next":{"url":...}} the
                                ' flag stays set through "url", and an absolute value there is
                                ' returned.
                                Case "NEXT"
                                    inNext = True
                                    inRel = False
                                    isNext = False
                                    inHref = False
                                ' Any other property name clears the rel and href state.
                                Case Else
                                    inRel = False
                                    isNext = False
                                    inHref = False
                            End Select
                        Case JsonToken.String
                            If (inRel OrElse inHref OrElse inNext) AndAlso jsonTextReader IsNot Nothing Then
                                Dim link As String = CStr(jsonTextReader.Value)
                                If inRel Then
                                    If Not String.Equals(link, "next", StringComparison.OrdinalIgnoreCase) Then
                                        inRel = False
                                    Else
                                        isNext = True
                                        inRel = False
                                    End If
                                ElseIf inHref Then
                                    ' An href after a "next" rel in the same object is the answer;
                                    ' otherwise it is kept as the fallback.
                                    If isNext Then
                                        nextUrl = link
                                        Return
                                    End If
                                    alternateNext = link
                                ElseIf inNext Then
                                    If link.StartsWith("http://", StringComparison.Ordinal) OrElse link.StartsWith("https://", StringComparison.Ordinal) Then
                                        nextUrl = link
                                        Return
                                    Else
                                        inNext = False
                                    End If
                                End If
                            End If
                    End Select
                End While
            Finally
                If jsonTextReader IsNot Nothing Then
                    jsonTextReader.Close()
                    jsonTextReader = Nothing
                End If
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Steps an option-chain URL to the next expiry date. GetGoogleOptionsDates fills nextDate and
    ''' the expiry list from text; if nextDate is still the default Date or the list is empty,
    ''' nextUrl becomes Nothing and paging stops.
    ''' </summary>
    Friend Sub GetGoogleOptionsNextLink(ByVal text As String, ByRef nextUrl As String)
        If String.IsNullOrEmpty(nextUrl) Then
            Return
        End If
        Dim expiryDates As New List(Of Date)
        Dim nextDate As New Date
        GetGoogleOptionsDates(text, nextDate, expiryDates)
        If nextDate = Nothing OrElse expiryDates.Count = 0 Then
            nextUrl = Nothing
            Return
        End If

        Dim pos, nextAmpersand As Integer
        ' Removes existing expy, expm and expd parameters, each from its "&" up to the next "&" or
        ' the end: "...&expy=Y&expm=M&expd=D&q=X" becomes "...&q=X". A match at position 0 is
        ' left.
        For Each expiration As String In New String() {"&expy=", "&expm=", "&expd="}
            pos = nextUrl.IndexOf(expiration, StringComparison.OrdinalIgnoreCase)
            If pos > 0 Then
                nextAmpersand = nextUrl.IndexOf("&"c, pos + 1)
                If nextAmpersand < 0 Then
                    nextUrl = nextUrl.Substring(0, pos)
                Else
                    nextUrl = nextUrl.Remove(pos, nextAmpersand - pos)
                End If
            End If
        Next

        ' After sorting, the earliest expiry strictly after nextDate and strictly before MaxDate
        ' is appended. If MaxDate was never set it holds the earliest Date, so nothing qualifies
        ' and nextUrl becomes Nothing.
        expiryDates.Sort()
        For Each expiry As Date In expiryDates
            If expiry > nextDate AndAlso expiry < MaxDate Then
                nextUrl &= String.Format(CultureInfo.InvariantCulture, "&expy={0}&expm={1}&expd={2}", expiry.Year, expiry.Month, expiry.Day)
                Return
            End If
        Next
        nextUrl = Nothing 'No new date.
    End Sub

    ''' <summary>
    ''' Writes the token stream to the console as an indented outline. A property name leaves its
    ''' line open for the scalar that follows. Object contents indent two steps and array contents
    ''' one, since StartObject raises indent twice. An object or array after a property name first
    ''' ends the open line.
    ''' </summary>
    Friend Shared Sub PrintJson(ByVal text As String)
        Dim indent As Integer = 0
        Dim newLine As Boolean = True
        Dim jsonTextReader As JsonTextReader = Nothing
        Using stringReader As New StringReader(text)
            Try
                jsonTextReader = New JsonTextReader(stringReader)
                While jsonTextReader.Read()
                    Select Case jsonTextReader.TokenType
                        Case JsonToken.StartObject
                            If Not newLine Then
                                Console.WriteLine()
                                newLine = True
                            End If
                            indent += 1
                            Console.WriteLine("{0} {1}", New String(" "c, indent * 2), jsonTextReader.TokenType.ToString)
                            indent += 1
                        Case JsonToken.EndObject
                            indent -= 1
                            Console.WriteLine("{0} {1}", New String(" "c, indent * 2), jsonTextReader.TokenType.ToString)
                            indent -= 1
                        Case JsonToken.StartArray
                            If Not newLine Then
                                Console.WriteLine()
                                newLine = True
                            End If
                            indent += 1
                            Console.WriteLine("{0} {1}", New String(" "c, indent * 2), jsonTextReader.TokenType.ToString)
                        Case JsonToken.EndArray
                            Console.WriteLine("{0} {1}", New String(" "c, indent * 2), jsonTextReader.TokenType.ToString)
                            indent -= 1
                        Case JsonToken.PropertyName
                            Console.Write("{0} {1} {2,-20}", New String(" "c, indent * 2), jsonTextReader.TokenType.ToString, jsonTextReader.Value)
                            newLine = False
                        Case JsonToken.Null
                            Console.WriteLine(" {0} {1}", jsonTextReader.TokenType.ToString, jsonTextReader.Value)
                            newLine = True
                        Case JsonToken.Date, JsonToken.Integer, JsonToken.Float, JsonToken.String, JsonToken.Boolean
                            If newLine Then
                                Console.WriteLine("{0} {1} {2,-20}", New String(" "c, indent * 2), jsonTextReader.TokenType.ToString, jsonTextReader.Value)
                            Else
                                ' A value that finishes a property line has CR LF pairs turned
                                ' into spaces so it stays on one line.
                                Console.WriteLine(" {0} {1}", jsonTextReader.TokenType.ToString, jsonTextReader.Value.ToString.Replace(ControlChars.CrLf, " "))
                                newLine = True
                            End If
                        Case JsonToken.None 'End of the JSON data.
                        Case JsonToken.Raw 'Do Nothing
                        Case JsonToken.Bytes 'Do Nothing
                        Case JsonToken.Comment 'Do Nothing
                        Case JsonToken.StartConstructor 'Do Nothing
                        Case JsonToken.EndConstructor 'Do Nothing
                    End Select
                End While
            Finally
                If jsonTextReader IsNot Nothing Then
                    jsonTextReader.Close()
                    jsonTextReader = Nothing
                End If
            End Try
        End Using
    End Sub

End Class
