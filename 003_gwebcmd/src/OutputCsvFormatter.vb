''' <summary>
''' Форматирует и выводит настроенный прямоугольный массив в файл CSV.
''' </summary>
Friend Class OutputCsvFormatter

  ''' <summary>
  ''' Вид форматирования даты-времени.
  ''' </summary>
  Public Property DateTimeFormat As String

  Private _Separator As String = ";"
  ''' <summary>
  ''' Разделитель столбцов.
  ''' </summary>
  Public Property Separator As String
    Get
      Return Me._Separator
    End Get

    Set(ByVal value As String)
      ' The word "tab", in any letter case, stands for a tab character, which is hard to pass on a
      ' command line. Any other value is used as is.
      If String.Equals(Value, "tab", StringComparison.OrdinalIgnoreCase) Then
        Me._Separator = vbTab
      Else
        Me._Separator = Value
      End If
    End Set
  End Property

  ''' <summary>
  ''' Символ обрамления текста. По умолчанию - двойная кавычка.
  ''' </summary>
  Public Property QuoteChar As String = """"

  ''' <summary>
  ''' Символ, которым экранируются обрамляющие кавычки. По умолчанию - двойная кавычка.
  ''' </summary>
  Public Property EscapeChar As String = """"

  ''' <summary>
  ''' Определяет, нужно ли выводить строку заголовков столбцов. По умолчанию - заголовки выводятся.
  ''' </summary>
  Public Property NoHeaders As Boolean = False

  ''' <summary>
  ''' Определяет, нужно ли формировать поле номера строки из порядкового номера строки в выборке. По умолчанию - нет.
  ''' </summary>
  Public Property AddRowNum As Boolean = False

  ''' <summary>
  ''' Используется, когда AddRowNum = True. Определяет, есть ли среди выходных столбцов первый столбец "AddRowNum" или "AutoRowNumber".
  ''' </summary>
  Public Property HasRowNumber As Boolean

  ''' <summary>
  ''' Список столбцов, которые нужно добавить в строку вывода после конвертации выходного массива.
  ''' </summary>
  Public Property Add As String

  ''' <summary>
  ''' Добавление в файл, а не перезапись.
  ''' </summary>
  Public Property Append As Boolean = False

  Private RequiredColumnList As New List(Of String)

  Private _RequiredColumns As String
  ''' <summary>
  ''' Список столбцов, обязательных для вывода. Если хотя бы один из них отсутствует, то вывода нет. Регистр и порядок не важны.
  ''' </summary>
  Public Property RequiredColumns As String
    Get
      Return _RequiredColumns
    End Get
    Set(value As String)
      _RequiredColumns = value
      RequiredColumnList.Clear()
      If Not String.IsNullOrEmpty(value) Then
        ' Splits on the current Separator, so Separator must be set before this property, or the
        ' list is split on the old separator.
        RequiredColumnList.AddRange(value.Split(New String() {Separator}, StringSplitOptions.RemoveEmptyEntries))
      End If
    End Set
  End Property

  ''' <summary>
  ''' Раскладывет строку значений для добавляемых в вывод полей на два: заголовок и данные.
  ''' </summary>
  ''' <param name="inputFileName">Имя файла, использующееся с специальных полях.</param>
  ''' <param name="addHeader">Заголовки добавляемых в выходной файл полей, через разделитель.</param>
  ''' <param name="addData">Значения добавляемых в выходной файл полей, через разделитель.</param>
  Private Sub ParseAddedData(ByVal inputFileName As String, ByRef addHeader As String, ByRef addData As String)
    If String.IsNullOrEmpty(Me.Add) Then Return

    Dim valuesArray As String() = Me.Add.Split(New String() {Separator}, StringSplitOptions.RemoveEmptyEntries)
    ' One row per added field: column 0 holds the header and column 1 the value. An entry without
    ' "=", or ending in "=", gets a Nothing value.
    Dim arr(valuesArray.Length - 1, 1) As Object
    Dim eqpos As Integer
    For index As Integer = 0 To valuesArray.Length - 1
      eqpos = valuesArray(index).IndexOf("="c)
      If eqpos < 0 Then
        arr(index, 0) = valuesArray(index)
      ElseIf eqpos = valuesArray(index).Length - 1 Then
        arr(index, 0) = valuesArray(index).Substring(0, eqpos)
      Else
        arr(index, 0) = valuesArray(index).Substring(0, eqpos)
        arr(index, 1) = valuesArray(index).Substring(eqpos + 1)
        ' A value is replaced only when it equals one of these names exactly, ignoring case. Any
        ' other text after "=" is written literally.
        Select Case CStr(arr(index, 1)).ToUpperInvariant
          Case "UTCNOW()", "UTCDATETIME()"
            arr(index, 1) = Date.UtcNow
          Case "UTCDATE()"
            arr(index, 1) = Date.UtcNow.Date
          Case "UTCTIME()"
            arr(index, 1) = Date.UtcNow.TimeOfDay
          Case "NOW()", "DATETIME()"
            arr(index, 1) = Date.Now
          Case "DATE()"
            arr(index, 1) = Date.Now.Date
          Case "TIME()"
            arr(index, 1) = Date.Now.TimeOfDay
          Case "FILENAME()"
            If String.IsNullOrEmpty(inputFileName) Then
              arr(index, 1) = Nothing
            Else
              Try
                arr(index, 1) = IO.Path.GetFileName(inputFileName)
              Catch ex As Exception
                arr(index, 1) = Nothing
              End Try
            End If
          Case "FILENAMEWITHOUTEXTENSION()", "FILENAMEONLY()"
            If String.IsNullOrEmpty(inputFileName) Then
              arr(index, 1) = Nothing
            Else
              Try
                arr(index, 1) = IO.Path.GetFileNameWithoutExtension(inputFileName)
              Catch ex As Exception
                arr(index, 1) = Nothing
              End Try
            End If
          Case "FILENAMEWITHOUTPAGE()"
            If String.IsNullOrEmpty(inputFileName) Then
              arr(index, 1) = Nothing
            Else
              Try
                Dim nameWithoutPage As String = IO.Path.GetFileNameWithoutExtension(inputFileName)
                ' The page is the number after the last "-". For example, "report-3.csv" gives
                ' "report", while "report-x.csv" and "-3.csv" stay whole.
                Dim dashPosition As Integer = nameWithoutPage.LastIndexOf("-"c)
                Dim pageNumber As Integer
                If dashPosition > 0 AndAlso dashPosition < nameWithoutPage.Length - 1 AndAlso _
                   Integer.TryParse(nameWithoutPage.Substring(dashPosition + 1), pageNumber) Then
                  arr(index, 1) = nameWithoutPage.Substring(0, dashPosition)
                Else
                  arr(index, 1) = nameWithoutPage
                End If
              Catch ex As Exception
                arr(index, 1) = Nothing
              End Try
            End If
          Case "FILEPAGE()"
            ' Page 1 is assumed when there is no file name, no numeric suffix, or the path cannot
            ' be parsed.
            arr(index, 1) = 1
            If Not String.IsNullOrEmpty(inputFileName) Then
              Dim pageNumber As Integer
              Try
                Dim nameWithoutPage As String = IO.Path.GetFileNameWithoutExtension(inputFileName)
                Dim dashPosition As Integer = nameWithoutPage.LastIndexOf("-"c)
                If dashPosition > 0 AndAlso dashPosition < nameWithoutPage.Length - 1 AndAlso _
                   Integer.TryParse(nameWithoutPage.Substring(dashPosition + 1), pageNumber) Then
                  arr(index, 1) = pageNumber
                End If
              Catch ex As Exception
              End Try
            End If
          Case "FILEDATETIME()"
            If String.IsNullOrEmpty(inputFileName) Then
              arr(index, 1) = Nothing
            Else
              Try
                arr(index, 1) = IO.File.GetLastWriteTime(inputFileName)
              Catch ex As Exception
                arr(index, 1) = Nothing
              End Try
            End If
          Case "FILEDATE()"
            If String.IsNullOrEmpty(inputFileName) Then
              arr(index, 1) = Nothing
            Else
              Try
                arr(index, 1) = IO.File.GetLastWriteTime(inputFileName).Date
              Catch ex As Exception
                arr(index, 1) = Nothing
              End Try
            End If
          Case "FILETIME()"
            If String.IsNullOrEmpty(inputFileName) Then
              arr(index, 1) = Nothing
            Else
              Try
                arr(index, 1) = IO.File.GetLastWriteTime(inputFileName).TimeOfDay
              Catch ex As Exception
                arr(index, 1) = Nothing
              End Try
            End If
        End Select
      End If
    Next

    Dim aConverter As New ArrayToCsvConverter
    aConverter.DateTimeFormat = DateTimeFormat
    aConverter.Separator = Separator
    aConverter.QuoteChar = QuoteChar
    aConverter.EscapeChar = EscapeChar
    ' Added fields form a single data row of their own, so they get no row number column.
    aConverter.AddRowNumber = False
    Dim csvstring As String = aConverter.ConvertTransposedArrayToCsv(arr, Nothing)
    ' The converter output is a header line, CRLF, then the data line. If no CRLF is found after
    ' position 0, addHeader and addData are left untouched.
    If csvstring.IndexOf(vbCrLf, StringComparison.Ordinal) > 0 Then
      addHeader = csvstring.Substring(0, csvstring.IndexOf(vbCrLf, StringComparison.Ordinal))
      ' TrimEnd drops the trailing line break, and with it any trailing whitespace of the last
      ' value.
      addData = csvstring.Substring(csvstring.IndexOf(vbCrLf, StringComparison.Ordinal) + 2).TrimEnd()
    End If
  End Sub

  Private CurrentFileName As String
  Private CurrentOutputColumns As New List(Of String)
  ''' <summary>
  ''' Считывает первую строку из файла, разбивает на поля, очищает от кавычек и помещает в массив выходных колонок.
  ''' </summary>
  Private Sub ReadCurrentOutputColumns(ByVal fileName As String, ByVal fileEncoding As System.Text.Encoding)
    CurrentOutputColumns.Clear()
    Dim theReader As IO.StreamReader = Nothing
    Try
      theReader = New IO.StreamReader(fileName, If(fileEncoding, System.Text.Encoding.UTF8))
      Dim firstLine As String = theReader.ReadLine()
      If Not String.IsNullOrEmpty(firstLine) Then
        Dim cells As String() = firstLine.Split(New String() {Separator}, StringSplitOptions.RemoveEmptyEntries)
        For Each aCell As String In cells
          If Not String.IsNullOrEmpty(QuoteChar) Then
            ' Length > 2 leaves a bare pair of quote characters as it is. Only a quoted cell with
            ' at least one character inside is unwrapped.
            If aCell.Length > 2 AndAlso aCell.StartsWith(QuoteChar, StringComparison.Ordinal) AndAlso aCell.EndsWith(QuoteChar, StringComparison.Ordinal) Then
              aCell = aCell.Substring(1, aCell.Length - 2)
            End If
            aCell = aCell.Replace(EscapeChar & QuoteChar, QuoteChar)
          End If
          CurrentOutputColumns.Add(aCell)
        Next
      End If
    Catch ex As Exception
    Finally
      If theReader IsNot Nothing Then
        theReader.Close()
      End If
    End Try
  End Sub
  ''' <summary>
  ''' Форматирует массив в CSV и выводит в файл.
  ''' </summary>
  ''' <param name="arr">Выходной прямоугольный массив.</param>
  ''' <param name="inputFileName">Имя входного файла (используется при конвертации).</param>
  ''' <param name="outputFileName">Имя выходного файла.</param>
  ''' <returns>Удалось ли вывести массив в результирующий файл.</returns>
  Public Function PrintCSV(ByVal arr(,) As Object,
                           ByVal inputFileName As String,
                           ByVal outputFileName As String,
                           ByVal outputEncoding As System.Text.Encoding) As Boolean

    ' Nothing, or an array with no columns, writes no file and reports failure.
    If arr Is Nothing OrElse arr.GetLength(1) = 0 Then Return False

    If Me.RequiredColumnList.Count > 0 Then
      'Check if all required columns are present
      Dim columnsSet As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
      ' Column names are in column 0 of each row, so each row of arr is one output column.
      For rowIndex As Integer = 0 To arr.GetLength(0) - 1
        columnsSet.Add(CStr(arr(rowIndex, 0)))
      Next
      For Each aColumn As String In Me.RequiredColumnList
        If Not columnsSet.Contains(aColumn) Then
          ' Any missing required column suppresses the whole output, not just that column.
          Return False
        End If
      Next
    End If

    Dim aConverter As New ArrayToCsvConverter
    aConverter.DateTimeFormat = Me.DateTimeFormat
    aConverter.Separator = Me.Separator
    aConverter.QuoteChar = Me.QuoteChar
    aConverter.EscapeChar = Me.EscapeChar
    aConverter.AddRowNumber = Me.AddRowNum
    aConverter.HasRowNumber = Me.HasRowNumber
    ' Both targets are properties passed ByRef. VB copies them in and writes them back after the
    ' call, so they keep their old values when Add is empty or yields no header line.
    ParseAddedData(inputFileName, aConverter.AddHeader, aConverter.AddData)
    ' An empty file counts as absent, so headers are still written to it.
    Dim outputExists As Boolean = (IO.File.Exists(outputFileName) AndAlso New IO.FileInfo(outputFileName).Length > 0)
    ' Headers are skipped when NoHeaders is set, or when appending to a non-empty file that
    ' already has them.
    aConverter.SkipHeaderOutput = (Me.NoHeaders OrElse (Me.Append AndAlso outputExists))
    If Not outputExists Then
      ' A new or empty file has no column order to follow.
      Me.CurrentOutputColumns.Clear()
    ElseIf Not String.Equals(outputFileName, Me.CurrentFileName, StringComparison.OrdinalIgnoreCase) AndAlso
         Not WebDataDebug.DebugWebDataClient.Enabled Then
      ' The header is read again only for a file other than CurrentFileName, and never while the
      ' debug web data client is enabled.
      ReadCurrentOutputColumns(outputFileName, outputEncoding)
    End If

    ' CurrentOutputColumns passes the existing file's column order, so appended rows line up with
    ' the header already written.
    Dim csvstring As String = aConverter.ConvertTransposedArrayToCsv(arr, Me.CurrentOutputColumns)
    CommandLine.AppendAllText(outputFileName, csvstring, outputEncoding)

    Return True
  End Function

End Class
