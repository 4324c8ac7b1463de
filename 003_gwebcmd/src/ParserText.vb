Option Explicit On
Option Strict On

Public Class ParserText
    Implements IParser


    '**************************************************************************************
    'ParserText()
    'Creeert een ParserText object
    '**************************************************************************************
    Friend Sub New(ByVal parserParameters As IDictionary(Of String, Object))
        '-- do nothing
    End Sub

    '**************************************************************************************
    'IsText()
    'Controleert of de tekst niet leeg is
    '**************************************************************************************
    Friend Shared Function IsText(ByVal text As String) As Boolean
        If String.IsNullOrEmpty(text) Then Return False
        Return True
    End Function

    '**************************************************************************************
    'ParseText()
    'Parst de tekst naar een 2-dimensionale array
    '**************************************************************************************
    Friend Sub ParseText(ByVal text As String, ByRef arr(,) As Object, ByRef nextUrl As String) Implements IParser.ParseText
        '-- read data into array
        ReadData(text, arr)

        ' Plain text has no next page.
        nextUrl = Nothing
    End Sub

    '**************************************************************************************
    'ReadData()
    'Leest de data van een text naar een 2-dimensionale array
    '**************************************************************************************
    Friend Shared Sub ReadData(ByVal text As String, ByRef arr(,) As Object)
        If String.IsNullOrEmpty(text) Then
            arr = Nothing
            Exit Sub
        End If

        ' Splitting on CR and LF separately with empty entries removed keeps a CRLF pair from
        ' making blank rows. Blank lines in the data are dropped too. The first remaining line is
        ' the header.
        Dim lines As String() = text.Split(Environment.NewLine.ToCharArray, StringSplitOptions.RemoveEmptyEntries)
        ' Text of line breaks only has no header line; arr is left as it was.
        If lines.Length = 0 Then Exit Sub
        ' Shorter lines, e.g. with trailing spaces trimmed, are padded to the header's length.
        lines = Array.ConvertAll(lines, Function(l) l.PadRight(lines(0).Length))

        Dim line As String
        Dim spaces As New HashSet(Of Integer)
        '-- vind alle lege kolommen, dat zijn kolommen die enkel uit spaties bestaan
        line = lines(0)
        For i = 0 To line.Length - 1
            If CStr(line(i)) = " " Then spaces.Add(i)
        Next i
        ' A position stays a column separator only if it holds a space in every line, not just in
        ' the header.
        For Each line2 In lines.Skip(1)
            For Each i In spaces.ToArray
                If CStr(line2(i)) <> " " Then spaces.Remove(i)
            Next i
        Next line2
        '-- bouw de kolommen op
        Dim nexti As Integer = 0
        Dim i2 As Integer
        Dim columns As New List(Of TextColumn)
        Dim name As String
        Dim column As TextColumn
        Dim spaceslist As New List(Of Integer)(spaces.ToArray)
        spaceslist.Sort()
        '-- verwijder spaties erna 
        For i2 = spaceslist.Count - 1 To 0 Step -1
            If spaceslist(i2) > lines(0).Length Then
                spaceslist.RemoveAt(i2)
            End If
        Next i2
        '-- voeg einde toe als additionele kolom
        spaceslist.Add(lines(0).Length)
        For Each i2 In spaceslist
            ' Adjacent separator positions produce no empty column. For example, header "ID  NAME"
            ' gives ID (start 0, length 2) and NAME (start 3, length 5, trimmed).
            If i2 > nexti Then
                name = lines(0).Substring(nexti, i2 - nexti).Trim
                column = New TextColumn
                column.Name = name
                column.Start = nexti
                column.Length = i2 - nexti
                columns.Add(column)
                nexti = i2 + 1
            End If
        Next i2
        '-- voeg kolommen zonder naam samen met de vorige kolom
        For i2 = columns.Count - 1 To 1 Step -1
            column = columns(i2)
            If String.IsNullOrEmpty(column.Name) Then
                columns(i2 - 1).Length += column.Length + 1 'spatie
                columns.RemoveAt(i2)
            End If
        Next i2
        '-- laatste kolom tegen het einde opvullen
        columns(columns.Count - 1).Length = 0

        '-- bepaal of een _RowNum kolom moet worden toegevoegd
        Dim startColumn As Integer = If(String.Equals(columns(0).Name, "_RowNum", StringComparison.OrdinalIgnoreCase), 0, 1)

        Dim rows As Integer = lines.Count

        ' The array is indexed (column, row), and row 0 holds the header names.
        ReDim arr(columns.Count + startColumn - 1, rows - 1)
        Dim row As Integer = 0
        Dim col As Integer = startColumn - 1

        If startColumn = 1 Then
            arr(0, 0) = "_RowNum"
        End If

        '-- vul de kolomnamen in
        For Each column In columns
            col += 1
            arr(col, row) = column.Name
        Next column

        '-- vul de data in
        For Each line2 In lines.Skip(1)
            row += 1
            col = startColumn - 1
            ' The added row numbers start at 0 for the first data line.
            If startColumn = 1 Then arr(0, row) = row - 1         '# overslaan van header verwerkt
            For Each column In columns
                col += 1
                Dim value As String = If(column.Length = 0, line2.Substring(column.Start), line2.Substring(column.Start, column.Length)).Trim
                ' An empty field is Nothing, as in ParserCsv, so a number column stays numeric.
                arr(col, row) = If(value.Length = 0, Nothing, value)
            Next column
        Next line2

    End Sub

    '**************************************************************************************
    'GetNextUrl()
    'Afleiden van URL voor volgende pagina, indien bestaande
    '**************************************************************************************
    Friend Sub GetNextUrl(ByVal text As String, ByRef nextUrl As String) Implements IParser.GetNextUrl
        nextUrl = Nothing
    End Sub

    '**************************************************************************************
    'TextColumn
    'Private class
    '**************************************************************************************
    Private Class TextColumn
        Public Property Name As String
        Public Property Start As Integer
        Public Property Length As Integer

        Public Sub New()
            '-- do nothing
        End Sub
    End Class

End Class
