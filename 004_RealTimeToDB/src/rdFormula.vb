''' <summary>
''' Computes cell values. Every function takes an rdCell and returns a boxed Object, so all share
''' one signature. Apart from the current-clock functions, each value comes from the row's last
''' update time, read through cell.Column.Table.RowLastUpdate(cell.Row), either whole or as its date
''' or time of day. RoundSecondUp rounds values up to the next whole second, and RoundTimeUp rounds
''' them up to the next 1, 5, 10, 15, 20 or 60 minute boundary. The private constructor keeps the
''' class from being instantiated.
''' </summary>
Friend NotInheritable Class rdFormula
  Private Sub New()

  End Sub

  Friend Shared Function GetNow(cell As rdCell) As Object
    Return DateTime.Now
  End Function

  Friend Shared Function GetUtcNow(cell As rdCell) As Object
    Return DateTime.UtcNow
  End Function

  Friend Shared Function GetTableNow(cell As rdCell) As Object
    ' Converts the local clock into the table's own time zone, so the table's TimeZone must be a
    ' TimeZoneInfo here.
    Return TimeZoneInfo.ConvertTime(Date.Now, TimeZoneInfo.Local, cell.Column.Table.TimeZone)
  End Function

  Friend Shared Function GetDateTime(cell As rdCell) As Object
    Return cell.Column.Table.RowLastUpdate(cell.Row)
  End Function

  Friend Shared Function GetDateTime0(cell As rdCell) As Object
    ' Uses the DateTime overload, so 10:15:05.250 becomes 10:15:06 on the same date.
    Return RoundSecondUp(cell.Column.Table.RowLastUpdate(cell.Row))
  End Function

  Friend Shared Function GetDateTime1(cell As rdCell) As Object
    Dim value As DateTime = cell.Column.Table.RowLastUpdate(cell.Row)
    ' Rounds only the time of day and adds it back to the date's midnight. With 1 minute, 23:59:30
    ' rounds to 24:00 and so lands on the next day's midnight.
    Return value.Date.Add(rdFormula.RoundTimeUp(value.TimeOfDay, 1))
  End Function

  Friend Shared Function GetDateTime5(cell As rdCell) As Object
    Dim value As DateTime = cell.Column.Table.RowLastUpdate(cell.Row)
    Return value.Date.Add(rdFormula.RoundTimeUp(value.TimeOfDay, 5))
  End Function

  Friend Shared Function GetDateTime10(cell As rdCell) As Object
    Dim value As DateTime = cell.Column.Table.RowLastUpdate(cell.Row)
    Return value.Date.Add(rdFormula.RoundTimeUp(value.TimeOfDay, 10))
  End Function

  Friend Shared Function GetDateTime15(cell As rdCell) As Object
    Dim value As DateTime = cell.Column.Table.RowLastUpdate(cell.Row)
    Return value.Date.Add(rdFormula.RoundTimeUp(value.TimeOfDay, 15))
  End Function

  Friend Shared Function GetDateTime20(cell As rdCell) As Object
    Dim value As DateTime = cell.Column.Table.RowLastUpdate(cell.Row)
    Return value.Date.Add(rdFormula.RoundTimeUp(value.TimeOfDay, 20))
  End Function

  Friend Shared Function GetDateTime60(cell As rdCell) As Object
    Dim value As DateTime = cell.Column.Table.RowLastUpdate(cell.Row)
    Return value.Date.Add(rdFormula.RoundTimeUp(value.TimeOfDay, 60))
  End Function

  Friend Shared Function GetDate(cell As rdCell) As Object
    Return cell.Column.Table.RowLastUpdate(cell.Row).Date
  End Function

  Friend Shared Function GetTime(cell As rdCell) As Object
    Return cell.Column.Table.RowLastUpdate(cell.Row).TimeOfDay
  End Function

  Friend Shared Function GetTime0(cell As rdCell) As Object
    Dim value As TimeSpan = CType(GetTime(cell), TimeSpan)
    If value = TimeSpan.Zero Then
      Return value
    End If
    ' Rounds up to the next whole second, so 08:30:05.250 becomes 08:30:06.
    Return TimeSpan.FromSeconds(Math.Ceiling(value.TotalSeconds))
  End Function

  Friend Shared Function GetTime1(cell As rdCell) As Object
    Dim value As TimeSpan = CType(GetTime(cell), TimeSpan)
    Return rdFormula.RoundTimeUp(value, 1)
  End Function

  Friend Shared Function GetTime5(cell As rdCell) As Object
    Dim value As TimeSpan = CType(GetTime(cell), TimeSpan)
    Return rdFormula.RoundTimeUp(value, 5)
  End Function

  Friend Shared Function GetTime10(cell As rdCell) As Object
    Dim value As TimeSpan = CType(GetTime(cell), TimeSpan)
    Return rdFormula.RoundTimeUp(value, 10)
  End Function

  Friend Shared Function GetTime15(cell As rdCell) As Object
    Dim value As TimeSpan = CType(GetTime(cell), TimeSpan)
    Return rdFormula.RoundTimeUp(value, 15)
  End Function

  Friend Shared Function GetTime20(cell As rdCell) As Object
    Dim value As TimeSpan = CType(GetTime(cell), TimeSpan)
    Return rdFormula.RoundTimeUp(value, 20)
  End Function

  Friend Shared Function GetTime60(cell As rdCell) As Object
    Dim value As TimeSpan = CType(GetTime(cell), TimeSpan)
    Return rdFormula.RoundTimeUp(value, 60)
  End Function

  ''' <summary>
  ''' Rounds up to a multiple of minutes, so 10:07 with 5 gives 607 / 5 = 121.4, then 122 * 5 = 610
  ''' minutes, which is 10:10. A value already on a boundary is unchanged, and any leftover seconds
  ''' push the result up, so 10:05:01 becomes 10:10. The minutes argument must not be zero.
  ''' </summary>
  Friend Shared Function RoundTimeUp(ByVal time As TimeSpan, ByVal minutes As Byte) As TimeSpan
    Return TimeSpan.FromMinutes(minutes * Math.Ceiling(time.TotalMinutes / minutes))
  End Function

  ''' <summary>
  ''' Adds the missing ticks to reach the next whole second, so 5.250 s becomes 6 s.
  ''' </summary>
  Friend Shared Function RoundSecondUp(ByVal time As TimeSpan) As TimeSpan
    If time.Ticks Mod TimeSpan.TicksPerSecond = 0 Then
      Return time
    End If
    ' 5.250 s is 52,500,000 ticks with a remainder of 2,500,000, and adding 7,500,000 reaches
    ' 60,000,000.
    Return time.Add(TimeSpan.FromTicks(TimeSpan.TicksPerSecond - time.Ticks Mod TimeSpan.TicksPerSecond))
  End Function

  ''' <summary>
  ''' Same rounding as the TimeSpan overload, applied to the DateTime tick count, so the date
  ''' carries over at midnight.
  ''' </summary>
  Friend Shared Function RoundSecondUp(ByVal time As DateTime) As DateTime
    If time.Ticks Mod TimeSpan.TicksPerSecond = 0 Then
      Return time
    End If
    Return time.AddTicks(TimeSpan.TicksPerSecond - time.Ticks Mod TimeSpan.TicksPerSecond)
  End Function

End Class
