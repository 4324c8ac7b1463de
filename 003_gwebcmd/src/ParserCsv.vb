' Parses CSV text for the IParser interface. The shared helpers sniff the text to decide whether
' it is CSV and to guess its column separator, line separator and string delimiter. ParseText
' passes the text and the Unquote setting to ReadData. It always reports no next URL, as does
' GetNextUrl.
Partial Public Class ParserCsv : Implements IParser
  Public Property Unquote As Boolean = True

  Public Shared Function HasRowNum(ByVal text As String) As Boolean
    If String.IsNullOrEmpty(text) Then
      Return False
    End If
    ' Only the first 15 characters are examined, with quotes removed, so a quoted "_RowNum" header
    ' still matches.
    Dim firstValue = text.Substring(0, If(text.Length > 15, 15, text.Length)).Trim.Replace("""", "")
    Return firstValue.StartsWith("_RowNum", StringComparison.OrdinalIgnoreCase)
  End Function

  ''' <summary>
  ''' The parser parameters are ignored.
  ''' </summary>
  Friend Sub New(ByVal parserParameters As IDictionary(Of String, Object))

  End Sub

  Friend Shared Function IsCSV(ByVal text As String) As Boolean
    If String.IsNullOrEmpty(text) Then
      Return False
    End If

    ' Text counts as CSV when a separator is found, since the no-separator result is the null
    ' character.
    Return Not GetColumnSeparator(text) = ControlChars.NullChar
  End Function

  ''' <summary>
  ''' Counts commas, semicolons and tabs in the first line only, and a strict maximum wins. On a tie
  ''' a semicolon is returned if any is present: "a,b;c" gives ";". A comma-tab tie with no
  ''' semicolon gives the null character.
  ''' </summary>
  Public Shared Function GetColumnSeparator(ByVal text As String) As Char
    If String.IsNullOrEmpty(text) Then
      ' Nothing converts to ControlChars.NullChar for a Char return.
      Return Nothing
    End If

    Dim firstLineIndex As Integer = text.IndexOfAny({ControlChars.Cr, ControlChars.Lf})
    Dim firstLine As String
    If firstLineIndex < 0 Then
      firstLine = text
    Else
      firstLine = text.Substring(0, firstLineIndex)
    End If

    Dim countComma = firstLine.Length - firstLine.Replace(",", "").Length
    Dim countSemicolon = firstLine.Length - firstLine.Replace(";", "").Length
    Dim countTab = firstLine.Length - firstLine.Replace(ControlChars.Tab, "").Length

    If countSemicolon > countComma AndAlso countSemicolon > countTab Then
      'semicolon
      Return ";"
    ElseIf countComma > countSemicolon AndAlso countComma > countTab Then
      'Comma
      Return ","
    ElseIf countTab > countSemicolon AndAlso countTab > countComma Then
      'Tab
      Return ControlChars.Tab
    ElseIf countSemicolon > 0 Then
      Return ";"
    Else
      Return Nothing
    End If
  End Function

  Public Shared Function GetLineSeparator(ByVal text As String) As String
    If String.IsNullOrEmpty(text) Then
      Return Nothing
    End If

    ' CrLf is tried before vbCr so CRLF text is not reported as CR. A match at index 0 does not
    ' count.
    For Each item In New String() {ControlChars.CrLf, vbCr, vbLf}
      If text.IndexOf(item, StringComparison.Ordinal) > 0 Then
        Return item
      End If
    Next
    Return Nothing
  End Function

  ''' <summary>
  ''' Returns a double quote for every input; the separator argument is not used.
  ''' </summary>
  Public Shared Function GetStringDelimiter(ByVal text As String, ByVal columnSeparator As Char) As Char
    If String.IsNullOrEmpty(text) Then
      Return """"
    End If

    Return """"
  End Function

  Friend Sub ParseText(ByVal text As String, ByRef arr(,) As Object, ByRef nextUrl As String) Implements IParser.ParseText
    ' The Unquote property, True by default, decides whether ReadData strips quotes.
    ReadData(text, arr, Me.Unquote)
    nextUrl = Nothing
  End Sub

  Friend Sub GetNextUrl(ByVal text As String, ByRef nextUrl As String) Implements IParser.GetNextUrl

    nextUrl = Nothing
  End Sub
End Class
