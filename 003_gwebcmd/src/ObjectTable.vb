''' <summary>
''' Two IObjectTable views over the same kind of two-dimensional object array. ObjectTable treats
''' the first dimension as rows and the second as columns. ObjectTableTransposed swaps them, so a
''' caller can walk either layout with the same row and column loop. Bounds come from LBound and
''' UBound, so a non-zero-based array keeps its own index base. A Nothing array makes every bound
''' report -1.
''' </summary>
Public Class ObjectTable : Implements IObjectTable
  ''' <summary>
  ''' Holds the caller's array by reference, so later changes to it are seen through this table.
  ''' </summary>
  Private Values(,) As Object

  Public ReadOnly Property FirstColumn As Integer Implements IObjectTable.FirstColumn
    Get
      If Me.Values Is Nothing Then
        Return -1
      Else
        Return LBound(Me.Values, 2)
      End If
    End Get
  End Property

  Public ReadOnly Property LastColumn As Integer Implements IObjectTable.LastColumn
    Get
      If Me.Values Is Nothing Then
        Return -1
      Else
        Return UBound(Me.Values, 2)
      End If
    End Get
  End Property

  Public ReadOnly Property FirstRow As Integer Implements IObjectTable.FirstRow
    Get
      If Me.Values Is Nothing Then
        Return -1
      Else
        Return LBound(Me.Values, 1)
      End If
    End Get
  End Property

  Public ReadOnly Property LastRow As Integer Implements IObjectTable.LastRow
    Get
      If Me.Values Is Nothing Then
        Return -1
      Else
        Return UBound(Me.Values, 1)
      End If
    End Get
  End Property

  Public Function GetValue(ByVal row As Integer, ByVal column As Integer) As Object Implements IObjectTable.GetValue
    ' Indices are not checked; values outside the First/Last bounds throw on the array access.
    Return Me.Values(row, column)
  End Function

  Public Sub New(ByVal values(,) As Object)
    Me.Values = values
  End Sub
End Class


''' <summary>
''' For a 3x2 array with dimensions 0..2 and 0..1, this view has rows 0..1 and columns 0..2.
''' </summary>
Public Class ObjectTableTransposed : Implements IObjectTable
  Private Values(,) As Object

  Public ReadOnly Property FirstColumn As Integer Implements IObjectTable.FirstColumn
    Get
      If Me.Values Is Nothing Then
        Return -1
      Else
        Return LBound(Me.Values, 1)
      End If
    End Get
  End Property

  Public ReadOnly Property LastColumn As Integer Implements IObjectTable.LastColumn
    Get
      If Me.Values Is Nothing Then
        Return -1
      Else
        Return UBound(Me.Values, 1)
      End If
    End Get
  End Property

  Public ReadOnly Property FirstRow As Integer Implements IObjectTable.FirstRow
    Get
      If Me.Values Is Nothing Then
        Return -1
      Else
        Return LBound(Me.Values, 2)
      End If
    End Get
  End Property

  Public ReadOnly Property LastRow As Integer Implements IObjectTable.LastRow
    Get
      If Me.Values Is Nothing Then
        Return -1
      Else
        Return UBound(Me.Values, 2)
      End If
    End Get
  End Property

  Public Function GetValue(ByVal row As Integer, ByVal column As Integer) As Object Implements IObjectTable.GetValue
    ' Row and column are swapped here; in the 3x2 example GetValue(1, 2) reads Values(2, 1).
    Return Me.Values(column, row)
  End Function

  Public Sub New(ByVal values(,) As Object)
    Me.Values = values
  End Sub
End Class
