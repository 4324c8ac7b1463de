Partial Public Class ParserCsv

  ''' <summary>
  ''' Reads CSV text into arr as (column, row); row 0 holds the titles. The column separator, line
  ''' separator and quote come from the first line and the text. Quoted values may hold separators,
  ''' line breaks and doubled quotes; with unquote they are returned without the quotes, else as
  ''' written. Blank lines are skipped and an empty value is Nothing. A "_RowNum" column numbered
  ''' from 0 for the first data line is put first unless the first title is already "_RowNum".
  ''' </summary>
  Friend Shared Sub ReadData(ByVal text As String, ByRef arr(,) As Object, ByVal unquote As Boolean)
    If String.IsNullOrEmpty(text) Then
      arr = Nothing
      Return
    End If
    Dim columnSeparator As Char = GetColumnSeparator(text)
    Dim lineSeparator As String = GetLineSeparator(text)
    Dim delimiter As Char = GetStringDelimiter(text, columnSeparator)
    Dim rows As New List(Of List(Of String))
    Dim value As New Text.StringBuilder
    Dim start As Integer
    Dim i As Integer = 0
    Dim state As CsvReaderState = CsvReaderState.FileStart
    Do While state <> CsvReaderState.FileEnd
      Select Case state
        Case CsvReaderState.FileStart, CsvReaderState.RowEnd
          Do While lineSeparator IsNot Nothing AndAlso String.CompareOrdinal(text, i, lineSeparator, 0, lineSeparator.Length) = 0
            i += lineSeparator.Length
          Loop
          state = If(i >= text.Length, CsvReaderState.FileEnd, CsvReaderState.RowStart)
        Case CsvReaderState.RowStart
          rows.Add(New List(Of String))
          state = CsvReaderState.ColumnStart
        Case CsvReaderState.ColumnStart
          value.Clear()
          start = i
          Dim quoted As Boolean = False
          Do While i < text.Length
            Dim c As Char = text(i)
            If quoted Then
              If c <> delimiter Then
                value.Append(c)
              ElseIf i + 1 < text.Length AndAlso text(i + 1) = delimiter Then
                value.Append(c)
                i += 1
              Else
                quoted = False
              End If
            ElseIf c = delimiter Then
              quoted = True
            ElseIf c = columnSeparator OrElse (lineSeparator IsNot Nothing AndAlso String.CompareOrdinal(text, i, lineSeparator, 0, lineSeparator.Length) = 0) Then
              Exit Do
            Else
              value.Append(c)
            End If
            i += 1
          Loop
          Dim field As String = If(unquote, value.ToString(), text.Substring(start, i - start))
          rows(rows.Count - 1).Add(If(field.Length = 0, Nothing, field))
          state = CsvReaderState.ColumnEnd
        Case CsvReaderState.ColumnEnd
          If i < text.Length AndAlso text(i) = columnSeparator Then
            i += 1
            state = CsvReaderState.ColumnStart
          Else
            state = CsvReaderState.RowEnd
          End If
      End Select
    Loop
    If rows.Count = 0 Then
      arr = Nothing
      Return
    End If

    Dim startColumn As Integer = If(String.Equals(rows(0)(0), "_RowNum", StringComparison.OrdinalIgnoreCase), 0, 1)
    ReDim arr(rows.Max(Function(r) r.Count) + startColumn - 1, rows.Count - 1)
    If startColumn = 1 Then arr(0, 0) = "_RowNum"
    For row As Integer = 0 To rows.Count - 1
      If startColumn = 1 AndAlso row > 0 Then arr(0, row) = row - 1
      For col As Integer = 0 To rows(row).Count - 1
        arr(col + startColumn, row) = rows(row)(col)
      Next
    Next
  End Sub

End Class
