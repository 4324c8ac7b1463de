''' <summary>
''' Six ordered CSV reading states, numbered from FileStart (0) to FileEnd (5).
''' </summary>
Public Enum CsvReaderState
    FileStart = 0
    RowStart = 1
    ColumnStart = 2
    ColumnEnd = 3
    RowEnd = 4
    FileEnd = 5
End Enum
