' Holds one value of an rdTable row and turns it into something fit for a database write. Incoming
' values pass through the SetDdeValue, SetInitialDdeValue and SetInitialValue filters into the
' Value setter. The setter stores a value only when it differs from the current one, and then
' reports the change to the owning table through SetCellChanged. DbValue later converts the stored
' object to suit the column's DbType, parsing strings with the column's number format and placing
' time-only values on a day the caller supplies. When a column has an internal formula, the cell
' ignores its stored value and computes the value from the formula on each read.
Imports System.Globalization

<System.Diagnostics.DebuggerDisplay("topicID: {TopicID} topic: {Topic} item: {Item} value: {Value}")> _
Friend Class rdCell
    Implements IRDTopic

    Private _Row As Integer
    Private _Column As rdColumn
    Private _Value As Object

    Friend Property TopicID As Integer Implements IRDTopic.TopicID

    Friend ReadOnly Property Row() As Integer
        Get
            Return _Row
        End Get
    End Property

    Friend ReadOnly Property Column() As rdColumn
        Get
            Return _Column
        End Get
    End Property

    ''' <summary>
    ''' Nothing and blank strings become DBNull.Value. A value whose type has no case below reaches
    ''' the final Return unchanged, so a Double in a numeric column, or a DateTime with a real date
    ''' in a date column, passes straight through.
    ''' </summary>
    Friend Function DbValue(ByVal timeBase As Date) As Object
        ' The formula result of a calculated field is written into _Value here, so the conversions
        ' below work on the computed value and not on a stale one.
        If Me.Column.IsCalculatedField _
            Then _Value = Me.Column.InternalFormula(Me)
        If _Value Is Nothing _
            Then Return DBNull.Value
        Dim t = Me.Value.GetType().ToString

        If t = "System.String" AndAlso String.IsNullOrEmpty(CStr(_Value).Trim) _
            Then Return DBNull.Value


        Select Case _Column.DbType
            Case System.Data.DbType.Currency, _
                System.Data.DbType.Decimal, _
                System.Data.DbType.Double, _
                System.Data.DbType.Single, _
                System.Data.DbType.VarNumeric
                Select Case t
                    Case "System.String"
                        'Format and change value
                        Dim n As Double
                        Dim s As String
                        Dim f As IFormatProvider
                        Dim p As Boolean
                        s = CStr(_Value)
                        ' The provider is cached on the column after its first call, so the first
                        ' string seen decides how every later string of this column is read. A
                        ' trailing percent sign is stripped and the number scaled: "12.5 %"
                        ' becomes 12.5, then 0.125.
                        f = Column.GetNumberFormat(s)
                        p = s.EndsWith("%", StringComparison.Ordinal)
                        If p Then s = s.Substring(0, s.Length - 1).TrimEnd()
                        If Double.TryParse(s, NumberStyles.Any, f, n) Then
                            If p Then n *= 0.01
                            Return n
                        Else
                            Return DBNull.Value
                        End If
                End Select

            Case System.Data.DbType.Byte, _
                System.Data.DbType.Int16, _
                System.Data.DbType.Int32, _
                System.Data.DbType.Int64, _
                System.Data.DbType.UInt16, _
                System.Data.DbType.UInt32, _
                System.Data.DbType.UInt64
                Select Case t
                    Case "System.String"
                        'Format and change value
                        Dim n As Double
                        Dim s As String
                        Dim f As IFormatProvider
                        Dim p As Boolean
                        s = CStr(_Value)
                        f = Column.GetNumberFormat(s)
                        p = s.EndsWith("%", StringComparison.Ordinal)
                        If p Then s = s.Substring(0, s.Length - 1).TrimEnd()
                        ' Integer columns also receive a Double here. Text that fails to parse,
                        ' such as "abc", becomes DBNull.Value.
                        If Double.TryParse(s, NumberStyles.Any, f, n) Then
                            If p Then n *= 0.01
                            Return n
                        Else
                            Return DBNull.Value
                        End If
                End Select

            Case System.Data.DbType.Date, _
                System.Data.DbType.DateTime, _
                System.Data.DbType.DateTime2
                Select Case t
                    Case "System.DateTime"
                        ' A DateTime whose date part is the minimum date carries only a time, so
                        ' it is moved onto timeBase's day: 09:30 becomes 09:30 on that day. A
                        ' DateTime with a real date skips this and is returned unchanged at the
                        ' end.
                        If CDate(_Value).Date = Date.MinValue Then
                            Return timeBase.Date.Add(CDate(_Value).TimeOfDay)
                        End If
                    Case "System.TimeSpan"
                        Return timeBase.Date.Add(DirectCast(_Value, TimeSpan))
                    Case "System.String"
                        'Convert the string to date time; count on the format provider 
                        Dim d As Date
                        ' Parsing uses the invariant culture whatever the machine culture is; a
                        ' failure becomes DBNull.Value.
                        If Date.TryParse(CStr(_Value), CultureInfo.InvariantCulture, DateTimeStyles.None, d) _
                            Then Return d

                        Return DBNull.Value
                End Select

            Case System.Data.DbType.Time
                Select Case t
                    Case "System.DateTime"
                        '01/01/0001 12:00:00 + Time
                        Return CDate(_Value).TimeOfDay
                    Case "System.TimeSpan"
                        Return _Value
                    Case "System.String"
                        'Convert the string to the time span
                        Dim p As TimeSpan
                        If TimeSpan.TryParse(CStr(_Value), CultureInfo.InvariantCulture, p) _
                            Then Return p
                        Return DBNull.Value
                    Case Else
                        ' Time columns accept only DateTime, TimeSpan or parseable text; numbers
                        ' and other types become DBNull.Value.
                        Return DBNull.Value
                End Select

        End Select

        Return _Value

    End Function

    Friend Property Value() As Object Implements IRDTopic.Value
        Get
            ' The formula runs again on every read, so a calculated column never exposes its
            ' stored value.
            If Me.Column.IsCalculatedField _
                Then Return Me.Column.InternalFormula(Me)
            Return _Value
        End Get
        Set(ByVal Value As Object)
            ' Values wrapped in ErrorWrapper are dropped, which leaves the last good value in
            ' place.
            If Value IsNot Nothing AndAlso TypeOf Value Is System.Runtime.InteropServices.ErrorWrapper Then Return
            ' Object.Equals compares boxed numbers and strings by value, so receiving the same
            ' quote again does not mark the cell as changed.
            If Object.Equals(_Value, Value) = False Then
                _Value = Value
                Me.Column.Table.SetCellChanged(Me.Row, Me.Column)
            End If
        End Set
    End Property

    Friend Property Connected() As Boolean Implements IRDTopic.Connected


    ''' <summary>
    ''' The initial value is stored directly, without notifying the table.
    ''' </summary>
    Friend Sub New(ByVal row As Integer, ByVal column As rdColumn, ByVal value As Object)
        _Row = row
        _Column = column
        _Value = value
    End Sub

    Friend Property Topic() As String Implements IRDTopic.Topic

    Friend Property Item() As String Implements IRDTopic.Item


#Region " Set Value "

    Private Shared Function ClearDdeValue(ByVal value As String) As String
        ' Returns Nothing for null, blank or "N/A" (in any case). Question marks are removed
        ' unless the first one is the last character, so "1?2" becomes "12" and "12?" stays as it
        ' is.
        If String.IsNullOrEmpty(value) Then Return Nothing
        value = value.Trim()
        If String.IsNullOrEmpty(value) Then Return Nothing
        If String.Equals(value, "N/A", StringComparison.OrdinalIgnoreCase) Then Return Nothing
        If value.IndexOf("?"c) < value.Length - 1 Then value = value.Replace("?", "")
        Return value
    End Function

    Friend Sub SetDdeValue(ByVal value As String)
        value = ClearDdeValue(value)
        ' While the cell is still empty, blank and "0" updates are ignored. Once it holds a value,
        ' a blank update clears it to Nothing and "0" is stored like any other text.
        If _Value Is Nothing Then
            If String.IsNullOrEmpty(value) Then Return
            If value = "0" Then Return
        End If
        Me.Value = value
    End Sub

    Private Sub IRDTopic_SetDdeValue(ByVal value As String) Implements IRDTopic.SetDdeValue
        Me.SetDdeValue(value)
    End Sub

    Friend Sub SetInitialDdeValue(ByVal value As String)
        value = ClearDdeValue(value)
        ' Initial loads always skip blank and "0", so they never overwrite the cell with a
        ' placeholder.
        If String.IsNullOrEmpty(value) OrElse value = "0" Then Return
        Me.Value = value
    End Sub

    Private Sub IRDTopic_SetInitialDdeValue(ByVal value As String) Implements IRDTopic.SetInitialDdeValue
        Me.SetInitialDdeValue(value)
    End Sub


    Friend Sub SetInitialValue(ByVal value As Object)
        ' Nothing is ignored so that a missing initial value cannot clear the cell.
        If value Is Nothing Then Return
        Me.Value = value
    End Sub

    Private Sub IRDTopic_SetInitialValue(ByVal value As Object) Implements IRDTopic.SetInitialValue
        Me.SetInitialValue(value)
    End Sub
#End Region

End Class
