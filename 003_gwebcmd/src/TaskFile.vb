''' <summary>
''' Reads a text file, using the default encoding when none is given, and parses it through
''' WebDataClient.GetTextData into an array indexed (column, row) whose row 0 holds column titles,
''' so every accessor adds one to the row and RowCount is the row length minus one. Titles from
''' column 1 on fill a case-insensitive name-to-index map, where a repeated title keeps its last
''' column, and column 0 is never mapped. A missing file leaves one "No data" cell and an empty map,
''' so RowCount is 0. IntegerValue converts only Double or Integer cells, rounding doubles through
''' CInt, and returns 0 for anything else.
''' </summary>
Public Class TaskFile

    Private _FileName As String
    Private Data As Object(,) = New Object(0, 0) {}
    Private _Columns As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)

    Public ReadOnly Property FileName As String
        Get
            Return _FileName
        End Get
    End Property

    Public ReadOnly Property Columns As Dictionary(Of String, Integer)
        Get
            Return _Columns
        End Get
    End Property

    Public ReadOnly Property RowCount() As Integer
        Get
            Return Me.Data.GetLength(1) - 1
        End Get
    End Property

    Default Public ReadOnly Property Value(row As Integer, columnName As String) As Object
        Get
            Dim col As Integer

            If Not _Columns.TryGetValue(columnName, col) Then
                Return Nothing
            End If

            Return Me.Data(col, row + 1)
        End Get
    End Property

    Default Public ReadOnly Property Value(row As Integer, col As Integer) As Object
        Get
            Return Me.Data(col, row + 1)
        End Get
    End Property

    Public ReadOnly Property StringValue(row As Integer, col As Integer) As String
        Get
            Return CStr(Me.Data(col, row + 1))
        End Get
    End Property

    Public ReadOnly Property IntegerValue(row As Integer, col As Integer) As Integer
        Get
            If Me.Data(col, row + 1) Is Nothing Then
                Return 0
            End If

            If (TypeOf Me.Data(col, row + 1) Is Double OrElse TypeOf Me.Data(col, row + 1) Is Integer) Then
                Return CInt(Me.Data(col, row + 1))
            End If

            Return 0
        End Get
    End Property

    Public Sub New(fileName As String, inputEncoding As Text.Encoding)
        Dim title As String
        Dim fileText As String
        Dim statusCode As Integer

        Me.Data = New Object(0, 0) {}
        Me.Data(0, 0) = "No data"

        Me._FileName = fileName

        If Not IO.File.Exists(fileName) Then
            Return
        End If

        fileText = IO.File.ReadAllText(fileName, If(inputEncoding Is Nothing, Text.Encoding.Default, inputEncoding))

        statusCode = WebDataClient.GetTextData(fileText, Nothing, Me.Data)

        If statusCode <> 200 Then
            Return
        End If

        For col As Integer = 1 To Me.Data.GetLength(0) - 1
            title = CStr(Me.Data(col, 0))
            _Columns(title) = col
        Next
    End Sub

End Class
