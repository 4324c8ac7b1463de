''' <summary>
''' Read-only table exposing first and last row and column bounds plus GetValue(row, column).
''' </summary>
Public Interface IObjectTable

    ReadOnly Property FirstColumn() As Integer
    ReadOnly Property LastColumn() As Integer
    ReadOnly Property FirstRow() As Integer
    ReadOnly Property LastRow() As Integer
    Function GetValue(row As Integer, column As Integer) As Object

End Interface
