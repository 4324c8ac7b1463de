Imports System.Globalization
Imports System.Text

''' <summary>
''' Writes a (column, row) array as CSV: row 0 holds the titles, each further row one data line,
''' every line ending with CRLF. Text is quoted with QuoteChar (a QuoteChar inside becomes
''' EscapeChar + QuoteChar); numbers are written invariant, dates with DateTimeFormat or as
''' yyyy-MM-dd[ HH:mm:ss]. A first column titled "_RowNum" is written only with AddRowNumber,
''' numbered 1, 2, ... unless HasRowNumber says the input brought its own numbers.
''' </summary>
Friend Class ArrayToCsvConverter

  Public Property DateTimeFormat As String
  Public Property Separator As String = ";"
  Public Property QuoteChar As String = """"
  Public Property EscapeChar As String = """"
  Public Property AddRowNumber As Boolean
  Public Property HasRowNumber As Boolean
  Public Property SkipHeaderOutput As Boolean
  ''' <summary>
  ''' CSV text appended, after a Separator, to the title line and to each data line.
  ''' </summary>
  Public Property AddHeader As String
  Public Property AddData As String

  ''' <summary>
  ''' outputColumns, when it has items, are the titles of the file written to: the columns are
  ''' written in that order, an unknown title as an empty value (titles of AddHeader excepted),
  ''' and columns the file lacks are left out.
  ''' </summary>
  Public Function ConvertTransposedArrayToCsv(ByVal arr(,) As Object, ByVal outputColumns As List(Of String)) As String
    If arr Is Nothing Then Return Nothing
    Dim hasRowNumColumn As Boolean = String.Equals(CStr(arr(0, 0)), "_RowNum", StringComparison.OrdinalIgnoreCase)
    Dim columns As New List(Of Integer) ' -1 = empty value
    If outputColumns Is Nothing OrElse outputColumns.Count = 0 Then
      For col As Integer = If(hasRowNumColumn AndAlso Not AddRowNumber, 1, 0) To arr.GetLength(0) - 1
        columns.Add(col)
      Next
    Else
      Dim added As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
      If Not String.IsNullOrEmpty(AddHeader) Then
        For Each name As String In AddHeader.Split(New String() {Separator}, StringSplitOptions.None)
          added.Add(If(String.IsNullOrEmpty(QuoteChar), name, name.Trim(QuoteChar.ToCharArray())))
        Next
      End If
      For Each name As String In outputColumns
        Dim found As Integer = -1
        For col As Integer = 0 To arr.GetLength(0) - 1
          If String.Equals(CStr(arr(col, 0)), name, StringComparison.OrdinalIgnoreCase) Then found = col : Exit For
        Next
        If found >= 0 OrElse Not added.Contains(name) Then columns.Add(found)
      Next
    End If

    Dim csv As New StringBuilder
    For row As Integer = If(SkipHeaderOutput, 1, 0) To arr.GetLength(1) - 1
      Dim line As New List(Of String)
      For Each col As Integer In columns
        If col < 0 Then
          line.Add("")
        ElseIf row > 0 AndAlso col = 0 AndAlso hasRowNumColumn AndAlso Not HasRowNumber Then
          line.Add(row.ToString(CultureInfo.InvariantCulture))
        Else
          line.Add(FormatValue(arr(col, row)))
        End If
      Next
      Dim addText As String = If(row = 0, AddHeader, AddData)
      If Not String.IsNullOrEmpty(addText) Then line.Add(addText)
      csv.Append(String.Join(Separator, line)).Append(vbCrLf)
    Next
    Return csv.ToString()
  End Function

  Private Function FormatValue(ByVal value As Object) As String
    If value Is Nothing OrElse TypeOf value Is DBNull Then Return ""
    If TypeOf value Is Date Then
      Dim d As Date = CDate(value)
      If Not String.IsNullOrEmpty(DateTimeFormat) Then Return d.ToString(DateTimeFormat, CultureInfo.InvariantCulture)
      Return d.ToString(If(d.TimeOfDay = TimeSpan.Zero, "yyyy-MM-dd", "yyyy-MM-dd HH:mm:ss"), CultureInfo.InvariantCulture)
    End If
    If TypeOf value Is String Then
      If String.IsNullOrEmpty(QuoteChar) Then Return CStr(value)
      Return QuoteChar & CStr(value).Replace(QuoteChar, EscapeChar & QuoteChar) & QuoteChar
    End If
    Return Convert.ToString(value, CultureInfo.InvariantCulture)
  End Function

End Class
