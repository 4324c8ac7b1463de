' Turns XML text into a two-dimensional table: row 0 holds column headers, column 0 holds row
' numbers, and each repeating record becomes one row. Each ParseText call reads the text twice
' through ReadData. The first pass only collects per-path statistics into ParserData.Metadata.
' CalculateOutput and CalculateRowCount then choose the record element, the output columns and an
' estimated row count. The second pass writes the cells. ParserData persists between calls, so
' later pages reuse the first page's column layout and append rows to the same array. GetNextUrl
' finds the paging link, taken from elements whose rel attribute is "next".
Imports System.IO
Imports System.Globalization
Imports System.Xml
Imports System.Diagnostics

Friend Class ParserXml
    Implements IParser
    ''' <summary>
    ''' State that lives across ParseText calls. StartRow is the index of the last row written so
    ''' far, and ColumnCount is the highest output column index.
    ''' </summary>
    Private Class ParserMetadata
        Friend Metadata As New Dictionary(Of String, ColumnData)
        Friend NextUrlColumn As String
        Friend ColumnCount As Integer
        Friend RowCount As Integer
        Friend StartRow As Integer
    End Class
    Private Enum ColumnDataType
        Unknown
        StringType
        DateTimeType
    End Enum
    ''' <summary>
    ''' Statistics for one distinct element or attribute path. One instance is shared by every
    ''' occurrence of that path in the text.
    ''' </summary>
    Private Class ColumnData
        ''' <summary>
        ''' ColumnName is the dotted path from the root, for example ".feed.entry.title".
        ''' PropertyName is the element's local name, or the attribute's full name. ValueParentName
        ''' names the column whose cell receives this column's values.
        ''' </summary>
        Friend ColumnName As String, PropertyName As String, ParentName As String, ValueParentName As String
        Friend IsValueParentColumn As Boolean, IsSkippedColumn As Boolean
        ''' <summary>
        ''' ValueCount counts text, CDATA and attribute values seen in the latest pass. ReadData
        ''' resets it, together with RowCount, at the start of every pass after the first.
        ''' </summary>
        Friend ValueCount As Integer
        Friend LastValue As Object
        ''' <summary>
        ''' FirstChildName is the name of the first child ever seen under this path. Each later
        ''' occurrence of that child marks the start of another record and is counted in RowCount.
        ''' </summary>
        Friend FirstChildName As String, LastChildName As String
        Friend Prefix As String = String.Empty
        Friend IsAttribute As Boolean
        ''' <summary>
        ''' ObjectLevel is the depth below the unnamed root column, where ".feed" is 1. ArrayLevel
        ''' is set to ObjectLevel once this path holds more than one record.
        ''' </summary>
        Friend ObjectLevel As Integer, ArrayLevel As Integer
        Friend RowCount As Integer
        ''' <summary>
        ''' An OutputColumnIndex of 0 means the column is not written to the table.
        ''' </summary>
        Friend OutputColumnName As String, OutputColumnIndex As Integer
        ''' <summary>
        ''' Decided from the first value written. ReadValue can downgrade it to StringType if a
        ''' later value fails to parse.
        ''' </summary>
        Friend DataType As ColumnDataType = ColumnDataType.Unknown
    End Class
    ''' <summary>
    ''' Built on the first ParseText call and reused by later calls. Paths that first appear on
    ''' later pages keep OutputColumnIndex 0 and are therefore not output.
    ''' </summary>
    Private ParserData As New ParserMetadata()

    Property RootPath As String
    Property CollapsedNodes As String
    Property SkippedNodes As String
    Property IgnoredTags As String

    ''' <summary>
    ''' Each of the four keys is optional. A missing key leaves its property Nothing, which turns
    ''' off that step in CalculateOutput.
    ''' </summary>
    Friend Sub New(ByVal parserParameters As IDictionary(Of String, Object))
        If parserParameters IsNot Nothing Then
            Dim value As Object = Nothing
            If parserParameters.TryGetValue("RootPath", value) Then RootPath = CStr(value)
            If parserParameters.TryGetValue("CollapsedNodes", value) Then CollapsedNodes = CStr(value)
            If parserParameters.TryGetValue("SkippedNodes", value) Then SkippedNodes = CStr(value)
            If parserParameters.TryGetValue("IgnoredTags", value) Then IgnoredTags = CStr(value)
        End If
    End Sub

    ''' <summary>
    ''' Cheap check that the text looks like XML, without parsing it. Example: "&lt;feed
    ''' a='1'&gt;…&lt;/feed&gt;" gives the tag "&lt;feed", which is rewritten as "&lt;/feed". That
    ''' closing tag is found after the first '&gt;', so the result is True.
    ''' </summary>
    Friend Shared Function IsXML(ByVal text As String) As Boolean
        If String.IsNullOrEmpty(text) Then Return False
        text = text.Trim()
        If Not text.StartsWith("<", StringComparison.OrdinalIgnoreCase) Then Return False
        If text.StartsWith("<?xml", StringComparison.OrdinalIgnoreCase) Then Return True
        Dim index As Integer = text.IndexOfAny(New Char() {" "c, ">"c})
        ' Rejects input such as "<>" or "< x", where no tag name precedes the first space or '>'.
        If index < 2 Then Return False

        Dim s As String = text.Substring(0, index).Insert(1, "/")
        index = text.IndexOf(s, StringComparison.Ordinal)
        Return (index > 0 AndAlso text.IndexOf(">", StringComparison.Ordinal) < index)
    End Function

    ''' <summary>
    ''' Because of the Conditional attribute, calls to this method are compiled only in DEBUG
    ''' builds. Output is written only while the debug client is enabled.
    ''' </summary>
    <Conditional("DEBUG")> _
    Private Shared Sub PrintNextUrl(ByVal nextLinks As List(Of String), ByVal nextUrlColumn As String, ByVal metadata As Dictionary(Of String, ColumnData))
        If Not WebDataDebug.DebugWebDataClient.Enabled Then Return
        If Not String.IsNullOrEmpty(nextUrlColumn) Then WebDataDebug.DebugStringBuilder.AppendLine(CStr(metadata(nextUrlColumn).LastValue))
        For i As Integer = 0 To nextLinks.Count - 1 Step 1
            WebDataDebug.DebugStringBuilder.AppendLine(nextLinks(i))
        Next
    End Sub

    <Conditional("DEBUG")> _
    Private Shared Sub PrintMetaData(ByVal metadata As Dictionary(Of String, ColumnData))
        If Not WebDataDebug.DebugWebDataClient.Enabled Then Return
        ' Column headers abbreviate ObjectLevel, ArrayLevel, RowCount, ValueCount and
        ' OutputColumnIndex, in the order of the arguments on the lines below.
        Dim s As String = "{0,-2} {1,-2} {2,3} {3,3} {4,2} {5,-35} {6}"
        WebDataDebug.DebugStringBuilder.AppendFormat(CultureInfo.InvariantCulture, s, "OL", "AL", "RC", "VC", "#", "ColumnName", "LastValue")
        WebDataDebug.DebugStringBuilder.AppendLine()
        For Each column As ColumnData In metadata.Values
            With column
                WebDataDebug.DebugStringBuilder.AppendFormat(CultureInfo.InvariantCulture, s, .ObjectLevel, .ArrayLevel, .RowCount, .ValueCount, .OutputColumnIndex, .ColumnName, .LastValue)
            End With
            WebDataDebug.DebugStringBuilder.AppendLine()
        Next
    End Sub

    ''' <summary>
    ''' The caller must pass back the same array on later calls, because rows for the next page are
    ''' appended to it. On the first call, the metadata pass and the layout calculation run before
    ''' the array is sized.
    ''' </summary>
    Friend Sub ParseText(ByVal text As String, ByRef arr As Object(,), ByRef nextUrl As String) Implements IParser.ParseText
        If String.IsNullOrEmpty(text) Then
            nextUrl = Nothing
            Return
        End If
        Dim nextLinks As New List(Of String)
        With Me.ParserData
            If .Metadata.Count = 0 Then
                ReadData(text, .Metadata, Nothing, 0, nextLinks)
                CalculateOutput(Me.ParserData, Me.RootPath, Me.CollapsedNodes, Me.SkippedNodes, Me.IgnoredTags)
                CalculateRowCount(Me.ParserData)
                ' With no rows or no output columns, the method returns without sizing arr or
                ' assigning nextUrl.
                If .RowCount = 0 Then Return
                If .ColumnCount = 0 Then Return
                ' Bounds are inclusive: index 0 of each dimension is the header row or the
                ' row-number column. For example, 4 columns and 3 rows give a 5-by-4 array.
                ReDim arr(.ColumnCount, .RowCount)
                arr(0, 0) = "_RowNum"
                For Each column As ColumnData In .Metadata.Values
                    With column
                        If .OutputColumnIndex > 0 Then arr(.OutputColumnIndex, 0) = .OutputColumnName
                    End With
                Next
            Else
                ' Later pages rerun only the counting pass. Output columns stay as chosen on the
                ' first page.
                ReadData(text, .Metadata, Nothing, 0, nextLinks)
                CalculateRowCount(Me.ParserData)
                ' Adds RowCount rows after the last existing row. GetLength(1) is the last index
                ' plus one, hence the -1.
                ReDim Preserve arr(.ColumnCount, arr.GetLength(1) + .RowCount - 1)
            End If
            ReadData(text, .Metadata, arr, .StartRow, nextLinks)
            ' ReadData trims the array to the rows it actually wrote, so this is the index of the
            ' last filled row. The next page starts numbering after it.
            .StartRow = arr.GetLength(1) - 1
            nextUrl = GetNextUrl(nextLinks, .NextUrlColumn, .Metadata)
        End With
    End Sub

    ''' <summary>
    ''' Works in stages. Flags skipped columns, then folds collapsed columns and ignored tags into
    ''' parent cells. It then picks the record column (valueColumn), by explicit root path, the
    ''' ".feed.entry" default, or a heuristic. Finally it numbers every output descendant of that
    ''' column. Lists in the parameters may be separated by ';' or ','.
    ''' </summary>
    Private Shared Sub CalculateOutput(ByVal parserInfo As ParserMetadata, ByVal rootNodePath As String, ByVal collapsedColumns As String, ByVal skippedColumns As String, ByVal ignoredTagList As String)
        Dim valueColumn As ColumnData = Nothing
        If Not String.IsNullOrEmpty(skippedColumns) Then
            Dim skippedColumnNames As String() = skippedColumns.Split(New Char() {";"c, ","c}, StringSplitOptions.RemoveEmptyEntries)
            For Each column As ColumnData In parserInfo.Metadata.Values
                ' The unnamed root and its direct child have an empty ParentName and are never
                ' skipped, collapsed or ignored.
                If String.IsNullOrEmpty(column.ParentName) Then Continue For
                Dim parentColumnData As ColumnData = parserInfo.Metadata.Item(column.ParentName)
                ' Skipping is inherited from the parent. This relies on each parent being visited
                ' before its children; ReadData always adds a parent to the dictionary before any
                ' child.
                If parentColumnData.IsSkippedColumn Then
                    column.IsSkippedColumn = True
                Else
                    For Each skippedColumn As String In skippedColumnNames
                        If column.ColumnName.EndsWith(skippedColumn, StringComparison.OrdinalIgnoreCase) Then
                            column.IsSkippedColumn = True
                        End If
                    Next
                End If
            Next
        End If
        If Not String.IsNullOrEmpty(collapsedColumns) Then
            Dim collapsedColumnNames As String() = collapsedColumns.Split(New Char() {";"c, ","c}, StringSplitOptions.RemoveEmptyEntries)
            For Each column As ColumnData In parserInfo.Metadata.Values
                If String.IsNullOrEmpty(column.ParentName) Then Continue For
                If column.IsSkippedColumn Then Continue For
                Dim parentColumnData As ColumnData = parserInfo.Metadata.Item(column.ParentName)
                ' Only direct children of a collapsed column fold into it. Their values are
                ' concatenated into the collapsed column's cell by ReadValue.
                If parentColumnData.IsValueParentColumn Then
                    column.ValueParentName = column.ParentName
                Else
                    For Each collapsedColumn As String In collapsedColumnNames
                        If column.ColumnName.EndsWith(collapsedColumn, StringComparison.OrdinalIgnoreCase) Then
                            column.IsValueParentColumn = True
                        End If
                    Next
                End If
            Next
        End If
        If Not String.IsNullOrEmpty(ignoredTagList) Then
            Dim ignoredTagNames As String() = ignoredTagList.Split(New Char() {";"c, ","c}, StringSplitOptions.RemoveEmptyEntries)
            For Each column As ColumnData In parserInfo.Metadata.Values
                If String.IsNullOrEmpty(column.ParentName) Then Continue For
                If column.IsSkippedColumn Then Continue For
                ' A matching tag folds into its parent's cell, which becomes a collapsed column.
                ' For example, ignoring "b" makes the text of ".html.p.b" join the cell of
                ' ".html.p". If the parent is itself folded, the tag goes to the same target as
                ' the parent.
                For Each ignoredTag As String In ignoredTagNames
                    If String.Equals(column.PropertyName, ignoredTag, StringComparison.OrdinalIgnoreCase) Then
                        Dim parentColumnData As ColumnData = parserInfo.Metadata.Item(column.ParentName)
                        If String.IsNullOrEmpty(parentColumnData.ValueParentName) Then
                            parentColumnData.IsValueParentColumn = True
                            column.ValueParentName = column.ParentName
                        Else
                            column.ValueParentName = parentColumnData.ValueParentName
                        End If
                    End If
                Next
            Next
        End If

        If Not String.IsNullOrEmpty(rootNodePath) Then
            ' A path such as "feed.entry" is normalized to ".feed.entry" to match stored column
            ' names. A path of "." selects the first column enumerated.
            If Not rootNodePath.StartsWith(".", StringComparison.Ordinal) Then rootNodePath = "." & rootNodePath
            For Each column As ColumnData In parserInfo.Metadata.Values
                If rootNodePath = "." Then
                    valueColumn = column
                    Exit For
                End If
                If column.ColumnName = rootNodePath Then
                    valueColumn = column
                    Exit For
                End If
            Next
            ' With no exact match, the first column whose path ends with the given path is used,
            ' ignoring case.
            If valueColumn Is Nothing Then
                For Each column As ColumnData In parserInfo.Metadata.Values
                    If column.ColumnName.EndsWith(rootNodePath, StringComparison.OrdinalIgnoreCase) Then
                        valueColumn = column
                        Exit For
                    End If
                Next
            End If
        End If
        For Each columnName As String In New String() {".feed.entry"}
            If parserInfo.Metadata.ContainsKey(columnName) AndAlso valueColumn Is Nothing Then
                Dim entryColumn As ColumnData = parserInfo.Metadata.Item(columnName)
                With entryColumn
                    ' The default is used only if entries have recorded child records (RowCount >
                    ' 0) and no direct text of their own.
                    If .RowCount > 0 AndAlso .ValueCount = 0 AndAlso .ParentName IsNot Nothing Then
                        valueColumn = entryColumn
                        Exit For
                    End If
                End With
            End If
        Next
        ' Heuristic choice: find a column whose value count equals its parent's record count, so
        ' each record supplies one value. The parent becomes the record column. Example: three
        ' entries each with one id give ValueCount 3, matching ".feed.entry" RowCount 3. Because
        ' that parent repeats at level 2, the search stops there.
        If valueColumn Is Nothing Then
            Dim maxValueCount As Integer = 0
            For Each column As ColumnData In parserInfo.Metadata.Values
                ' Columns with no values, including the root whose ParentName is Nothing, are
                ' skipped before the parent lookup.
                If column.ValueCount <= maxValueCount Then Continue For
                Dim parentColumnData As ColumnData = parserInfo.Metadata.Item(column.ParentName)
                If parentColumnData.RowCount <> column.ValueCount Then Continue For
                valueColumn = parentColumnData
                maxValueCount = valueColumn.RowCount
                If (maxValueCount > 1 AndAlso valueColumn.ArrayLevel >= 2) Then Exit For
            Next
        End If
        If valueColumn Is Nothing Then Return
        With parserInfo
            ' Only descendants of the record column become output columns. They are numbered 1, 2,
            ' … in dictionary enumeration order.
            Dim prefix As String = valueColumn.ColumnName & "."
            .ColumnCount = 0
            For Each column As ColumnData In .Metadata.Values
                With column
                    If Not .ColumnName.StartsWith(prefix, StringComparison.OrdinalIgnoreCase) Then Continue For
                    If column IsNot valueColumn AndAlso Not IsOutputColumn(column) Then Continue For
                    parserInfo.ColumnCount = parserInfo.ColumnCount + 1
                    .OutputColumnIndex = parserInfo.ColumnCount
                    .OutputColumnName = .ColumnName.Substring(prefix.Length)
                    ' Example: ".feed.entry.content.m:properties.d:Name" with prefix "d" becomes
                    ' "content.m:properties.Name" and then "content.Name".
                    If Not String.IsNullOrEmpty(.Prefix) Then .OutputColumnName = .OutputColumnName.Replace(.Prefix & ":", "")
                    .OutputColumnName = .OutputColumnName.Replace(".m:properties.", ".")
                End With
            Next
        End With
    End Sub

    ''' <summary>
    ''' Estimates rows before the array is sized. arrayColumnData is the parent of the first output
    ''' column. Record counts of its child containers are summed, and the result is raised to the
    ''' largest ValueCount of any output column. An exact count is not required, because ReadValue
    ''' enlarges the array as rows are added and ReadData trims it afterwards.
    ''' </summary>
    Private Shared Sub CalculateRowCount(ByVal parserInfo As ParserMetadata)
        Dim arrayColumnData As ColumnData = Nothing
        Dim maxValueCount As Integer = 0
        parserInfo.RowCount = 0
        For Each column As ColumnData In parserInfo.Metadata.Values
            With column
                ' Only columns enumerated after arrayColumnData has been set contribute to the
                ' sum.
                If arrayColumnData IsNot Nothing AndAlso arrayColumnData.ColumnName = .ParentName AndAlso .RowCount > 0 Then parserInfo.RowCount = parserInfo.RowCount + .RowCount
                If .OutputColumnIndex = 0 Then Continue For
                If arrayColumnData Is Nothing Then arrayColumnData = parserInfo.Metadata(.ParentName)
                If maxValueCount < .ValueCount Then maxValueCount = .ValueCount
            End With
        Next
        If parserInfo.RowCount < maxValueCount Then parserInfo.RowCount = maxValueCount
    End Sub

    ''' <summary>
    ''' Decides whether a non-record column gets an output index. Skipped and folded columns are
    ''' excluded, collapsed columns are always included, and the fixed lists remove feed
    ''' housekeeping values. Anything left is output only if it received at least one value.
    ''' </summary>
    Private Shared Function IsOutputColumn(ByVal column As ColumnData) As Boolean
        With column
            If .IsSkippedColumn Then Return False
            If Not String.IsNullOrEmpty(.ValueParentName) Then Return False
            If .IsValueParentColumn Then Return True
            For Each columnName As String In New String() {".feed.entry.category.term", ".feed.title.type", ".feed.subtitle.type"}
                If String.Equals(.ColumnName, columnName, StringComparison.OrdinalIgnoreCase) Then Return False
            Next
            For Each propertyName As String In New String() {"rel", "m:type", "m:null"}
                If String.Equals(.PropertyName, propertyName, StringComparison.OrdinalIgnoreCase) Then Return False
            Next
            For Each subColumnName As String In New String() {".link.title", ".link.type", ".title.type", ".content.type", ".rights.type"}
                If .ColumnName.EndsWith(subColumnName, StringComparison.OrdinalIgnoreCase) Then Return False
            Next
            For Each subColumnName As String In New String() {".feed.xmlns"}
                If .ColumnName.StartsWith(subColumnName, StringComparison.OrdinalIgnoreCase) Then Return False
            Next
            ' Columns whose last value starts with the listed schema prefix are identifier values,
            ' not data, and are dropped.
            If .LastValue IsNot Nothing Then
                For Each subColumnValue As String In New String() {"http://schemas."}
                    If (CStr(.LastValue).StartsWith(subColumnValue, StringComparison.OrdinalIgnoreCase)) Then Return False
                Next
            End If
            If .ColumnName.EndsWith(".link.href", StringComparison.OrdinalIgnoreCase) Then
                If Not .LastValue.ToString.StartsWith("http", StringComparison.OrdinalIgnoreCase) Then Return False
            End If
            If .ValueCount > 0 Then Return True
            Return False
        End With
    End Function

    ''' <summary>
    ''' A configured NextUrlColumn takes precedence. Otherwise the first rel="next" link in document
    ''' order is used, and if there is none the result is Nothing.
    ''' </summary>
    Private Shared Function GetNextUrl(ByVal nextLinks As List(Of String), ByVal nextUrlColumn As String, ByVal metadata As Dictionary(Of String, ColumnData)) As String
        If Not String.IsNullOrEmpty(nextUrlColumn) Then Return CStr(metadata(nextUrlColumn).LastValue)
        If nextLinks.Count > 0 Then Return nextLinks(0)
        Return Nothing
    End Function

    ''' <summary>
    ''' Only the first value of a column decides its type. Values of up to four characters without a
    ''' colon, such as "2020", stay strings. Values that parse but fall before the OLE Automation
    ''' base date returned by FromOADate(0) also stay strings.
    ''' </summary>
    Private Shared Sub DetectColumnDataType(ByVal value As String, ByRef dataType As ColumnDataType)
        If dataType <> ColumnDataType.Unknown Then Return
        If value.Length <= 4 AndAlso value.IndexOfAny(New Char() {":"c}) < 0 Then
            dataType = ColumnDataType.StringType
            Return
        End If
        Try
            Dim parsedDate As Date = XmlConvert.ToDateTime(value, XmlDateTimeSerializationMode.RoundtripKind)
            If parsedDate < DateTime.FromOADate(0) Then
                dataType = ColumnDataType.StringType
                Return
            End If
            dataType = ColumnDataType.DateTimeType
        Catch e As FormatException
            dataType = ColumnDataType.StringType
        End Try
    End Sub

    ''' <summary>
    ''' Serves both passes. With arr Nothing it only updates the metadata tree and counters. With an
    ''' array it also writes cells starting after startRow. The variable column tracks the current
    ''' element path and moves down on each Element node and back up on each EndElement.
    ''' </summary>
    Private Shared Sub ReadData(ByVal text As String, ByVal metadata As Dictionary(Of String, ColumnData), ByRef arr As Object(,), ByVal startRow As Integer, ByVal nextLinks As IList(Of String))
        Dim column As ColumnData
        ' The root column is keyed by the empty string and has no parent. Every path is built by
        ' appending to it, so the root element "feed" becomes ".feed".
        If metadata.Count = 0 Then
            column = New ColumnData
            With column
                .ColumnName = String.Empty
                .PropertyName = String.Empty
            End With
            metadata.Add(column.ColumnName, column)
        Else
            For Each meta As ColumnData In metadata.Values
                meta.RowCount = 0
                meta.ValueCount = 0
            Next
            column = metadata(String.Empty)
        End If
        Dim outputRowIndex As Integer = startRow
        ' Starting at 1 ensures the first value written opens a new row, at startRow + 1.
        Dim outputColIndex As Integer = 1
        Dim parentColumnData As ColumnData = Nothing
        Dim previousColumnData As ColumnData = Nothing
        Const leafSeparator As String = "."
        nextLinks.Clear()
        Dim textReader As StringReader = Nothing
        Dim reader As XmlReader = Nothing
        Try
            textReader = New StringReader(text)
            Dim textXmlReader As New XmlTextReader(textReader)
            ' With no resolver, external DTDs and entities are not fetched while reading.
            textXmlReader.XmlResolver = Nothing
            reader = textXmlReader
            Dim parentColumnName As String
            Dim columnName As String, value As String
            Do While reader.Read
                Select Case reader.NodeType
                    Case XmlNodeType.Element
                        parentColumnData = column
                        parentColumnName = column.ColumnName
                        columnName = (parentColumnName & leafSeparator & reader.Name)
                        If Not metadata.TryGetValue(columnName, column) Then
                            column = New ColumnData
                            With column
                                .ColumnName = columnName
                                .PropertyName = reader.LocalName
                                .Prefix = reader.Prefix
                                .ParentName = parentColumnData.ColumnName
                                .ObjectLevel = parentColumnData.ObjectLevel + 1
                            End With
                            metadata.Add(columnName, column)
                            If parentColumnData.FirstChildName Is Nothing Then parentColumnData.FirstChildName = column.PropertyName
                        End If
                        If Not String.Equals(parentColumnData.LastChildName, column.PropertyName, StringComparison.Ordinal) Then parentColumnData.LastChildName = column.PropertyName
                        ' A record boundary is each reappearance of the parent's first-ever child.
                        ' For example, three entries each starting with id give ".feed.entry" a
                        ' RowCount of 3, and its ArrayLevel becomes 2.
                        If String.Equals(parentColumnData.FirstChildName, column.PropertyName, StringComparison.Ordinal) Then
                            parentColumnData.RowCount = parentColumnData.RowCount + 1
                            If (parentColumnData.RowCount > 1) Then parentColumnData.ArrayLevel = parentColumnData.ObjectLevel
                        End If
                        ' Captured before moving onto attributes, because afterwards the reader is
                        ' positioned on an attribute node rather than the element.
                        Dim isEmptyElement As Boolean = reader.IsEmptyElement
                        Dim attributeColumnData As ColumnData = Nothing
                        Dim attributeHref As String = Nothing
                        Dim attributeRel As String = Nothing
                        For i As Integer = 0 To reader.AttributeCount - 1 Step 1
                            reader.MoveToAttribute(i)
                            With reader
                                ' Attributes become child columns of the element, for example
                                ' ".feed.entry.link.href". Their values go through the same
                                ' ReadValue path as text.
                                columnName = column.ColumnName & leafSeparator & .Name
                                If Not metadata.TryGetValue(columnName, attributeColumnData) Then
                                    attributeColumnData = New ColumnData
                                    With attributeColumnData
                                        .ColumnName = columnName
                                        .PropertyName = reader.Name
                                        .ParentName = column.ColumnName
                                        .ObjectLevel = column.ObjectLevel + 1
                                        .IsAttribute = True
                                    End With
                                    metadata.Add(columnName, attributeColumnData)
                                End If
                                value = .Value
                                ReadValue(metadata, attributeColumnData, previousColumnData, value, arr, outputRowIndex, outputColIndex)
                                Select Case .Name.ToUpperInvariant
                                    Case "HREF"
                                        attributeHref = value
                                    Case "REL"
                                        attributeRel = value
                                End Select
                            End With
                        Next
                        If Not String.IsNullOrEmpty(attributeRel) AndAlso Not String.IsNullOrEmpty(attributeHref) AndAlso String.Equals(attributeRel, "next", StringComparison.OrdinalIgnoreCase) Then nextLinks.Add(attributeHref)
                        ' An empty element produces no EndElement, so the method returns to the
                        ' parent here. This happens after the attributes, because their paths were
                        ' built from the element's path.
                        If isEmptyElement Then column = metadata(column.ParentName)
                    Case XmlNodeType.EndElement
                        column = metadata(column.ParentName)
                    Case XmlNodeType.Text, XmlNodeType.CDATA
                        value = reader.Value()
                        ReadValue(metadata, column, previousColumnData, value, arr, outputRowIndex, outputColIndex)
                End Select
            Loop
        Finally
            ' Disposing the XmlReader is preferred. The StringReader is closed directly only when
            ' the XmlReader was never created.
            If reader IsNot Nothing Then
                reader.Close()
                reader = Nothing
            ElseIf textReader IsNot Nothing Then
                textReader.Close()
                textReader = Nothing
            End If
        End Try
        ' Shrinks the array to the last row actually written. This removes spare rows left by
        ' CalculateRowCount's estimate.
        If arr IsNot Nothing AndAlso outputRowIndex < arr.GetLength(1) Then ReDim Preserve arr(arr.GetLength(0) - 1, outputRowIndex)
    End Sub

    ''' <summary>
    ''' Writes one value into the table and decides when a new row starts. The rule is: a value for
    ''' the same column as the previous value is appended to that cell. A value for a column at or
    ''' left of the previous one starts a new row. A value further right fills the current row.
    ''' </summary>
    Private Shared Sub ReadValue(ByVal metadata As Dictionary(Of String, ColumnData), ByVal column As ColumnData, ByRef previousColumnData As ColumnData, ByVal value As String, ByRef arr As Object(,), ByRef outputRowIndex As Integer, ByRef outputColIndex As Integer)
        If value IsNot Nothing Then
            column.ValueCount = column.ValueCount + 1
            column.LastValue = value
        End If
        If arr Is Nothing Then Return
        Dim valueColumnData As ColumnData = column
        ' Folded columns write into the cell of their collapsed parent instead of their own.
        If Not String.IsNullOrEmpty(column.ValueParentName) Then valueColumnData = metadata(column.ValueParentName)
        If valueColumnData.OutputColumnIndex = 0 Then Return
        ' Column 1 is excluded, so a repeat of the first column always starts a new record rather
        ' than joining the previous one.
        If (valueColumnData.OutputColumnIndex = outputColIndex) AndAlso (outputColIndex > 1) Then
            arr(outputColIndex, outputRowIndex) = Concatenate(CStr(arr(outputColIndex, outputRowIndex)), value)
            Return
        End If
        If valueColumnData.OutputColumnIndex <= outputColIndex Then
            ' An element's text follows its own attributes in the reader. This keeps that text in
            ' the same row even though its column lies to the left of those attributes.
            If previousColumnData IsNot Nothing AndAlso previousColumnData.IsAttribute AndAlso Not column.IsAttribute AndAlso previousColumnData.ParentName = column.ColumnName Then
            Else
                outputRowIndex = outputRowIndex + 1
                If outputRowIndex >= arr.GetLength(1) Then ReDim Preserve arr(arr.GetLength(0) - 1, outputRowIndex)
                arr(0, outputRowIndex) = outputRowIndex
                ' Carries forward the cells left of the new value from the previous row, so rows
                ' keep shared context. Example: a new row starting at column 3 copies cells 1 and
                ' 2.
                For i As Integer = 1 To valueColumnData.OutputColumnIndex - 1
                    arr(i, outputRowIndex) = arr(i, outputRowIndex - 1)
                Next
            End If
        End If
        previousColumnData = column
        outputColIndex = valueColumnData.OutputColumnIndex
        If value Is Nothing Then Return
        If valueColumnData.DataType = ColumnDataType.Unknown Then
            ' Collapsed columns hold concatenated text, so they are always treated as strings.
            If valueColumnData.IsValueParentColumn Then
                valueColumnData.DataType = ColumnDataType.StringType
            Else
                DetectColumnDataType(value, valueColumnData.DataType)
            End If
        End If
        Select Case (valueColumnData.DataType)
            Case ColumnDataType.StringType
                arr(outputColIndex, outputRowIndex) = value
            Case ColumnDataType.DateTimeType
                Try
                    arr(outputColIndex, outputRowIndex) = XmlConvert.ToDateTime(value, XmlDateTimeSerializationMode.RoundtripKind)
                Catch e As FormatException
                    ' A value that no longer parses as a date is stored as text, and the column is
                    ' treated as string from then on.
                    arr(outputColIndex, outputRowIndex) = value
                    valueColumnData.DataType = ColumnDataType.StringType
                End Try
        End Select
    End Sub

    ''' <summary>
    ''' Joins pieces of a collapsed cell. "Hello" and ", world" become "Hello, world". "Hello " and
    ''' " there" become "Hello there".
    ''' </summary>
    Private Shared Function Concatenate(ByVal value1 As String, ByVal value2 As String) As String
        If String.IsNullOrEmpty(value2) Then Return value1
        If String.IsNullOrEmpty(value1) Then Return value2
        If value2.IndexOfAny(New Char() {"."c, ","c}) = 0 Then Return value1 & value2
        Return (value1.TrimEnd() & " " & value2.Trim())
    End Function

    ''' <summary>
    ''' Lighter scan than ParseText, used only to find paging. It returns the href of the first
    ''' element whose rel is "next" and leaves nextUrl unchanged if there is none.
    ''' </summary>
    Friend Sub GetNextUrl(ByVal text As String, ByRef nextUrl As String) Implements IParser.GetNextUrl
        Dim textReader As StringReader = Nothing
        Dim reader As XmlReader = Nothing
        Try
            textReader = New StringReader(text)
            Dim textXmlReader As New XmlTextReader(textReader)
            textXmlReader.XmlResolver = Nothing
            reader = textXmlReader
            Dim href As String, rel As String
            Do While reader.Read
                Select Case reader.NodeType
                    Case XmlNodeType.Element
                        href = Nothing
                        rel = Nothing
                        For i As Integer = 0 To reader.AttributeCount - 1 Step 1
                            reader.MoveToAttribute(i)
                            Select Case reader.Name.ToUpperInvariant
                                Case "HREF"
                                    href = reader.Value
                                Case "REL"
                                    rel = reader.Value
                            End Select
                        Next
                        If Not String.IsNullOrEmpty(rel) AndAlso Not String.IsNullOrEmpty(href) AndAlso String.Equals(rel, "next", StringComparison.OrdinalIgnoreCase) Then
                            nextUrl = href
                            Return
                        End If
                End Select
            Loop
        Finally
            If reader IsNot Nothing Then
                reader.Close()
                reader = Nothing
            ElseIf textReader IsNot Nothing Then
                textReader.Close()
                textReader = Nothing
            End If
        End Try
    End Sub
End Class
