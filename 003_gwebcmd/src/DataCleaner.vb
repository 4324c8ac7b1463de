' Converts text cells of a two-dimensional object array in place into Double or DateTime values,
' choosing one type and one format per row. CleanArray scans up to twenty cells of each row after
' row 0, starting at column 1. It narrows per-row copies of the candidate lists from
' GetNumberFormats and GetDateFormats to the entries that parse every scanned non-empty,
' non-placeholder cell. A comma/period heuristic then drops some grouping styles, a date reading
' is preferred over a number, and the first surviving candidate is applied across the row. Rows
' with any non-string value among the scanned cells are left untouched.
Imports System.Globalization

''' <summary>
''' Holds only shared members; the private constructor keeps it from being instantiated.
''' </summary>
Friend NotInheritable Class DataCleaner

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Classification chosen for a row; CleanArray converts only rows it classifies as DateType or
    ''' DoubleType.
    ''' </summary>
    Private Enum DataType
        Unknown = 0
        StringType = 1
        DoubleType = 2
        IntegerType = 3
        DateType = 4
    End Enum

    ''' <summary>
    ''' Builds four number styles whose decimal and group separators are set explicitly below.
    ''' CleanArray keeps the surviving entries in this order and takes the first, so when styles tie
    ''' the comma-grouped English entry wins. Each call creates new objects, so callers may modify
    ''' the list freely.
    ''' </summary>
    Private Shared Function GetNumberFormats() As IList(Of CultureInfo)
        Dim numFormats As IList(Of CultureInfo)

        numFormats = New List(Of CultureInfo)()

        numFormats.Add(New CultureInfo("")) ' English
        numFormats.Add(New CultureInfo("")) ' English, different digit group separator
        numFormats.Add(New CultureInfo("")) ' German
        numFormats.Add(New CultureInfo("")) ' German, different digit group separator

        With numFormats(0).NumberFormat
            .NumberDecimalSeparator = "."
            .CurrencyDecimalSeparator = "."
            .NumberGroupSeparator = ","
            .CurrencyGroupSeparator = ","
        End With

        With numFormats(1).NumberFormat
            .NumberDecimalSeparator = "."
            .CurrencyDecimalSeparator = "."
            .NumberGroupSeparator = " "
            .CurrencyGroupSeparator = " "
        End With

        With numFormats(2).NumberFormat
            .NumberDecimalSeparator = ","
            .CurrencyDecimalSeparator = ","
            .NumberGroupSeparator = "."
            .CurrencyGroupSeparator = "."
        End With

        With numFormats(3).NumberFormat
            .NumberDecimalSeparator = ","
            .CurrencyDecimalSeparator = ","
            .NumberGroupSeparator = " "
            .CurrencyGroupSeparator = " "
        End With

        Return numFormats
    End Function

    ''' <summary>
    ''' Pairs of culture and pattern for TryParseExact. CleanArray uses the first pair that every
    ''' scanned cell of a row parses, so order breaks ties: for "3/4/2014" the en-US short date
    ''' pattern, read month first, outranks the later day-first custom pattern, unless a cell such
    ''' as "13/4/2014" eliminates it.
    ''' </summary>
    Private Shared Function GetDateFormats() As IList(Of Tuple(Of CultureInfo, String))
        Dim dateFormats As IList(Of Tuple(Of CultureInfo, String))
        Dim culture As CultureInfo

        dateFormats = New List(Of Tuple(Of CultureInfo, String))()

        ' Standard date and time format patterns (English): http://msdn.microsoft.com/en-us/library/az4se3k1.aspx
        ' Examples: http://msdn.microsoft.com/en-us/library/8kb3ddd4.aspx#ShortDate

        culture = New CultureInfo("en-US")
        dateFormats.Add(New Tuple(Of CultureInfo, String)(culture, "g"))
        dateFormats.Add(New Tuple(Of CultureInfo, String)(culture, "G"))
        dateFormats.Add(New Tuple(Of CultureInfo, String)(culture, "d"))
        dateFormats.Add(New Tuple(Of CultureInfo, String)(culture, "D"))
        dateFormats.Add(New Tuple(Of CultureInfo, String)(culture, "f"))
        dateFormats.Add(New Tuple(Of CultureInfo, String)(culture, "F"))
        dateFormats.Add(New Tuple(Of CultureInfo, String)(culture, "O"))
        dateFormats.Add(New Tuple(Of CultureInfo, String)(culture, "R"))
        dateFormats.Add(New Tuple(Of CultureInfo, String)(culture, "s"))
        dateFormats.Add(New Tuple(Of CultureInfo, String)(culture, "t"))
        dateFormats.Add(New Tuple(Of CultureInfo, String)(culture, "T"))
        dateFormats.Add(New Tuple(Of CultureInfo, String)(culture, "u"))
        dateFormats.Add(New Tuple(Of CultureInfo, String)(culture, "U"))

        ' Standard date and time format patterns (Invariant): http://msdn.microsoft.com/en-us/library/8kb3ddd4.aspx

        culture = CultureInfo.InvariantCulture
        dateFormats.Add(New Tuple(Of CultureInfo, String)(culture, "g"))
        dateFormats.Add(New Tuple(Of CultureInfo, String)(culture, "G"))
        dateFormats.Add(New Tuple(Of CultureInfo, String)(culture, "d"))
        dateFormats.Add(New Tuple(Of CultureInfo, String)(culture, "D"))
        dateFormats.Add(New Tuple(Of CultureInfo, String)(culture, "f"))
        dateFormats.Add(New Tuple(Of CultureInfo, String)(culture, "F"))
        dateFormats.Add(New Tuple(Of CultureInfo, String)(culture, "O"))
        dateFormats.Add(New Tuple(Of CultureInfo, String)(culture, "R"))
        dateFormats.Add(New Tuple(Of CultureInfo, String)(culture, "s"))
        dateFormats.Add(New Tuple(Of CultureInfo, String)(culture, "t"))
        dateFormats.Add(New Tuple(Of CultureInfo, String)(culture, "T"))
        dateFormats.Add(New Tuple(Of CultureInfo, String)(culture, "u"))
        dateFormats.Add(New Tuple(Of CultureInfo, String)(culture, "U"))

        ' Custom date and time format patterns: http://msdn.microsoft.com/en-us/library/8kb3ddd4.aspx

        dateFormats.Add(New Tuple(Of CultureInfo, String)(culture, "yyyy-MM-dd HH:mm:ss.fff"))
        dateFormats.Add(New Tuple(Of CultureInfo, String)(culture, "yyyy-MM-dd HH:mm:ss"))
        dateFormats.Add(New Tuple(Of CultureInfo, String)(culture, "yyyy-MM-dd HH:mm"))
        dateFormats.Add(New Tuple(Of CultureInfo, String)(culture, "yyyy-MM-dd"))

        dateFormats.Add(New Tuple(Of CultureInfo, String)(culture, "yyyyMMdd HH:mm:ss.fff"))
        dateFormats.Add(New Tuple(Of CultureInfo, String)(culture, "yyyyMMdd HH:mm:ss"))
        dateFormats.Add(New Tuple(Of CultureInfo, String)(culture, "yyyyMMdd HH:mm"))
        dateFormats.Add(New Tuple(Of CultureInfo, String)(culture, "yyyyMMdd"))

        ' The backslashes make '/' and '.' literal characters, so the pattern matches them
        ' whatever the culture's date separator is.
        dateFormats.Add(New Tuple(Of CultureInfo, String)(culture, "d\/M\/yyyy HH:mm:ss"))
        dateFormats.Add(New Tuple(Of CultureInfo, String)(culture, "d\/M\/yyyy HH:mm"))
        dateFormats.Add(New Tuple(Of CultureInfo, String)(culture, "d\/M\/yyyy"))

        dateFormats.Add(New Tuple(Of CultureInfo, String)(culture, "d\.M\.yyyy HH:mm:ss"))
        dateFormats.Add(New Tuple(Of CultureInfo, String)(culture, "d\.M\.yyyy HH:mm"))
        dateFormats.Add(New Tuple(Of CultureInfo, String)(culture, "d\.M\.yyyy"))

        dateFormats.Add(New Tuple(Of CultureInfo, String)(culture, "M\/d\/yyyy HH:mm:ss"))
        dateFormats.Add(New Tuple(Of CultureInfo, String)(culture, "M\/d\/yyyy HH:mm"))
        dateFormats.Add(New Tuple(Of CultureInfo, String)(culture, "M\/d\/yyyy"))

        dateFormats.Add(New Tuple(Of CultureInfo, String)(culture, "M\.d\.yyyy HH:mm:ss"))
        dateFormats.Add(New Tuple(Of CultureInfo, String)(culture, "M\.d\.yyyy HH:mm"))
        dateFormats.Add(New Tuple(Of CultureInfo, String)(culture, "M\.d\.yyyy"))

        dateFormats.Add(New Tuple(Of CultureInfo, String)(culture, "d-MMM-yyyy HH:mm:ss"))
        dateFormats.Add(New Tuple(Of CultureInfo, String)(culture, "d-MMM-yyyy HH:mm"))
        dateFormats.Add(New Tuple(Of CultureInfo, String)(culture, "d-MMM-yyyy"))

        dateFormats.Add(New Tuple(Of CultureInfo, String)(culture, "d-MMM-yy HH:mm:ss"))
        dateFormats.Add(New Tuple(Of CultureInfo, String)(culture, "d-MMM-yy HH:mm"))
        dateFormats.Add(New Tuple(Of CultureInfo, String)(culture, "d-MMM-yy"))

        dateFormats.Add(New Tuple(Of CultureInfo, String)(culture, "MMM d, yyyy HH:mm:ss"))
        dateFormats.Add(New Tuple(Of CultureInfo, String)(culture, "MMM d, yyyy HH:mm"))
        dateFormats.Add(New Tuple(Of CultureInfo, String)(culture, "MMM d, yyyy"))

        Return dateFormats
    End Function

    ''' <summary>
    ''' Rewrites dataArray in place. Row 0 is never examined or changed, and column 0 takes no part
    ''' in detecting a row's type.
    ''' </summary>
    Friend Shared Sub CleanArray(ByVal dataArray As Object(,))
        Dim numberOK As Boolean
        Dim dateOK As Boolean
        Dim dateValue As DateTime
        Dim doubleValue As Double
        Dim decimalPeriod As Boolean
        Dim thousandPeriod As Boolean
        Dim celltext As String
        Dim cell As Object
        Dim numberFormats As IList(Of CultureInfo)
        Dim rowNumberFormats As List(Of CultureInfo)
        Dim numberFormat As CultureInfo
        Dim rowType As DataType
        Dim dateFormats As IList(Of Tuple(Of CultureInfo, String))
        Dim rowDateFormats As List(Of Tuple(Of CultureInfo, String))
        Dim dateFormat As Tuple(Of CultureInfo, String)
        Dim rowAlreadyTyped As Boolean
        Dim row As Integer
        Dim index As Integer
        Dim commaIndex As Integer
        Dim periodIndex As Integer
        Dim index2 As Integer
        Dim invalidStrings As HashSet(Of String)

        ' With fewer than two columns there is no column to scan.
        If dataArray.GetLength(1) < 2 Then
            Exit Sub
        End If
        ' Placeholder texts are ignored during detection and replaced with Nothing during
        ' conversion.
        invalidStrings = New HashSet(Of String)
        invalidStrings.Add("--")
        invalidStrings.Add("-")
        invalidStrings.Add("N/A")

        ' NumberStyles.Any accepts everything except hexadecimal notation: signs, currency
        ' symbols, parentheses, exponents, separators and white space.
        Dim s As NumberStyles = NumberStyles.Any

        numberFormat = New CultureInfo("en-US")
        numberFormats = GetNumberFormats()
        dateFormats = GetDateFormats()

        dateFormat = Nothing

        ' Each row starts with fresh flags and its own copies of the candidate lists, so narrowing
        ' in one row never affects the next.
        For row = 1 To dataArray.GetLength(0) - 1
            rowAlreadyTyped = False
            rowType = DataType.Unknown
            numberOK = True
            dateOK = True
            rowNumberFormats = New List(Of CultureInfo)(numberFormats)
            rowDateFormats = New List(Of Tuple(Of CultureInfo, String))(dateFormats)
            decimalPeriod = True
            thousandPeriod = True
            ' Caps detection at column 20: with 50 columns the bound is 20, with 8 columns it is
            ' 7.
            For column = 1 To If(dataArray.GetLength(1) > 20, 20, dataArray.GetLength(1) - 1)
                cell = dataArray(row, column)
                If cell Is Nothing Then
                    Continue For
                End If
                ' A cell that already holds a non-string value marks the row as typed, and the
                ' whole row is skipped after the scan.
                If Not TypeOf cell Is String Then
                    rowAlreadyTyped = True
                    Exit For
                End If
                celltext = cell
                ' Text with leading zeros such as "007", or longer than 15 characters, rules out
                ' numbers for the rest of the row because numberOK is reset only per row; "0",
                ' "0.5" and "0,5" still pass.
                If celltext.StartsWith("0", StringComparison.Ordinal) AndAlso Not celltext.StartsWith("0.", StringComparison.Ordinal) AndAlso Not celltext.StartsWith("0,", StringComparison.Ordinal) AndAlso Not String.Equals(celltext, "0", StringComparison.Ordinal) Then
                    numberOK = False
                ElseIf celltext.Length > 15 Then
                    numberOK = False
                End If
                If rowType <> DataType.Unknown Then
                    Exit For
                End If
                ' Placeholders are skipped only after the checks above, so "N/A" removes no
                ' candidate formats.
                If invalidStrings.Contains(celltext) Then
                    Continue For
                End If
                If numberOK Then
                    ' Iterates backwards so RemoveAt never shifts entries not yet visited. Each
                    ' cell removes the styles it fails under, leaving only styles that parse every
                    ' scanned cell.
                    For index = rowNumberFormats.Count - 1 To 0 Step -1
                        If Not Double.TryParse(celltext, s, rowNumberFormats(index), doubleValue) Then
                            rowNumberFormats.RemoveAt(index)
                        End If
                    Next
                    numberOK = rowNumberFormats.Count > 0
                End If

                ' The separator heuristic runs only while more than one style still fits the row.
                If numberOK AndAlso rowNumberFormats.Count > 1 Then
                    If decimalPeriod OrElse thousandPeriod Then
                        commaIndex = celltext.IndexOf(","c)
                        periodIndex = celltext.IndexOf("."c)
                        ' Only a comma (past position 0): unless exactly three characters follow
                        ' the last comma, it cannot be a group separator. "1,5" has its last comma
                        ' at 1 against 3-4 = -1, so decimalPeriod becomes False; "1,500" has it at
                        ' 1 = 5-4 and keeps both readings. Once False, a flag stays False for the
                        ' row.
                        If commaIndex > 0 AndAlso periodIndex < 0 Then
                            If celltext.LastIndexOf(","c) <> (celltext.Length - 4) Then
                                decimalPeriod = False
                            End If
                        ElseIf periodIndex > 0 AndAlso commaIndex < 0 Then
                            If celltext.LastIndexOf("."c) <> (celltext.Length - 4) Then
                                thousandPeriod = False
                            End If
                        End If
                    End If
                End If

                If dateOK Then
                    ' Text of four characters or fewer without a colon, such as "2014" or "12.5",
                    ' cannot be a date, so date detection stops for the row; Continue For skips
                    ' the pattern checks for this cell.
                    If celltext.Length <= 4 AndAlso celltext.IndexOfAny(New Char() {":"c}) < 0 Then
                        dateOK = False
                        Continue For
                    End If
                    For index2 = rowDateFormats.Count - 1 To 0 Step -1
                        ' NoCurrentDateDefault gives time-only text such as "14:30" the date
                        ' 1/1/0001 instead of today's date.
                        If Not DateTime.TryParseExact(celltext, rowDateFormats(index2).Item2, rowDateFormats(index2).Item1, DateTimeStyles.NoCurrentDateDefault, dateValue) Then
                            rowDateFormats.RemoveAt(index2)
                        End If
                    Next
                    dateOK = rowDateFormats.Count > 0
                End If
            Next

            ' Typed rows keep their values unchanged.
            If rowAlreadyTyped Then
                Continue For
            End If

            ' Applies the heuristic: comma-grouped styles go if a comma looked decimal,
            ' period-grouped styles go if a period looked decimal. If none remain, the row is not
            ' numeric.
            If numberOK Then
                For index = rowNumberFormats.Count - 1 To 0 Step -1
                    If rowNumberFormats(index).NumberFormat.NumberGroupSeparator = "," AndAlso Not decimalPeriod Then
                        rowNumberFormats.RemoveAt(index)
                    ElseIf rowNumberFormats(index).NumberFormat.NumberGroupSeparator = "." AndAlso Not thousandPeriod Then
                        rowNumberFormats.RemoveAt(index)
                    End If
                Next
                numberOK = rowNumberFormats.Count > 0
            End If

            ' Dates win over numbers: "20140304" parses both as a number and under "yyyyMMdd", and
            ' becomes a date. A row that fits neither keeps its strings.
            If rowType = DataType.Unknown Then
                If dateOK Then
                    rowType = DataType.DateType
                    dateFormat = rowDateFormats(0)
                ElseIf numberOK Then
                    rowType = DataType.DoubleType
                    numberFormat = rowNumberFormats(0)
                End If
            End If

            ' Conversion covers every column of the row, including those beyond the 20 that were
            ' scanned.
            Select Case rowType
                Case DataType.DoubleType
                    For column = 0 To dataArray.GetLength(1) - 1
                        cell = dataArray(row, column)
                        If cell Is Nothing Then
                            Continue For
                        End If
                        celltext = cell
                        If invalidStrings.Contains(celltext) Then
                            ' Placeholders become empty cells.
                            dataArray(row, column) = Nothing
                        Else
                            ' Text with a comma after its first character is parsed with
                            ' NumberStyles.Any, other text as a plain number; both use the
                            ' separators of the detected style.
                            index = celltext.IndexOf(","c)
                            If index > 0 Then
                                ' A cell that fails under the chosen style stays as its original
                                ' string.
                                If Double.TryParse(celltext, s, numberFormat, doubleValue) Then
                                    dataArray(row, column) = doubleValue
                                End If
                            Else
                                If Double.TryParse(celltext, NumberStyles.Number, numberFormat, doubleValue) Then
                                    dataArray(row, column) = doubleValue
                                End If
                            End If
                        End If
                    Next
                Case DataType.DateType
                    For column = 0 To dataArray.GetLength(1) - 1
                        cell = dataArray(row, column)
                        If cell Is Nothing Then
                            Continue For
                        End If
                        celltext = cell
                        If invalidStrings.Contains(celltext) Then
                            dataArray(row, column) = Nothing
                        Else
                            ' Every cell uses the single pattern and culture chosen for the row;
                            ' cells that fail it stay as text.
                            If DateTime.TryParseExact(celltext, dateFormat.Item2, dateFormat.Item1, DateTimeStyles.NoCurrentDateDefault, dateValue) Then
                                dataArray(row, column) = dateValue
                            End If
                        End If
                    Next
            End Select
        Next
      End Sub
End Class
