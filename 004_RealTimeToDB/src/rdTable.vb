' Loads one database table into an in-memory grid of cells, subscribes each cell to a real-time
' (RTD or DDE) server, and writes changed rows back to the table. A single background worker runs
' every phase: DoWork saves pending rows and rotates subscriptions first, then loads, reconnects
' or terminates according to State. LoadAsync, SaveAsync, ReconnectAsync and TerminateAsync only
' set State and start the worker. WorkCompleted then moves State to its finished value and reports
' to the parent. Cells report changes through SetCellChanged into RowsToUpdate, and
' DoSaveTableData drains that set with UPDATE or INSERT commands built by PrepareInsertUpdate.
Imports System.ComponentModel
Imports System.Globalization
Imports System.Data
Imports System.Data.Common

Imports GaltarioRTD
Imports System.Text

<DebuggerDisplay("{TableName}")> Public Class rdTable
    Implements INotifyPropertyChanged, IDisposable, IRDDataRow

    Public ReadOnly Property ServerName As String
        Get
            Return DbNameHelper.GetServer(connect.ConnectionString)
        End Get
    End Property
    Public ReadOnly Property DatabaseName As String
        Get
            Return DbNameHelper.GetDatabase(connect.ConnectionString)
        End Get
    End Property
    Public ReadOnly Property Table As String
        Get
            ' Strips double quotes, square brackets and backticks from the quoted TableName, so a
            ' name such as "[dbo].[Quotes]" reads dbo.Quotes for display.
            Return TableName.Replace("""", "").Replace("[", "").Replace("]", "").Replace("`", "")
        End Get
    End Property
    Public ReadOnly Property ProgID As String
        Get
            Return Server.ProgID
        End Get
    End Property

    ''' <summary>
    ''' Guards _TopicCount, which the connect and disconnect helpers change on the worker thread
    ''' while TopicCount is read elsewhere.
    ''' </summary>
    Private TopicCountLock As New Object
    Private _TopicCount As Integer
    Private Sub ResetTopicCount()
        SyncLock TopicCountLock
            _TopicCount = 0
        End SyncLock
    End Sub
    Private Sub IncTopicCount()
        SyncLock TopicCountLock
            _TopicCount += 1
        End SyncLock
    End Sub
    Private Sub DecTopicCount()
        SyncLock TopicCountLock
            _TopicCount -= 1
        End SyncLock
    End Sub
    ''' <summary>
    ''' Returned as an invariant-culture string, so the count shows without group separators
    ''' whatever the user's culture.
    ''' </summary>
    Public ReadOnly Property TopicCount As String
        Get
            Return _TopicCount.ToString("G", CultureInfo.InvariantCulture)
        End Get
    End Property
    ''' <summary>
    ''' Counts rows marked by SetCellChanged and not yet taken by a save pass.
    ''' </summary>
    Public ReadOnly Property PendingRowCount As Integer
        Get
            Return RowsToUpdate.Count
        End Get
    End Property

    Private _LastTopicCount As Integer
    Public Property LastTopicCount As Integer
        Get
            Return _LastTopicCount
        End Get
        Set(value As Integer)
            _LastTopicCount = value
            NotifyPropertyChanged("LastTopicCount")
        End Set
    End Property

    Private _Status As String
    Public Property Status As String
        Get
            ' Checks run in priority order: a stopped server wins over any stored message, and a
            ' stored message wins over the row-count check. "OK" appears only when the server
            ' runs, no message is set and at least one row is loaded.
            If (Not IsDDE) AndAlso (Not Server.IsOperational) Then
                Return "RTD server is not running"
            End If
            If IsDDE AndAlso (Not Server.IsOperational) Then
                Return "DDE server is not running"
            End If
            If (_Status IsNot Nothing) Then
                Return _Status
            End If
            If (RowCount = 0) Then
                Return "No loaded rows"
            End If

            Return "OK"
        End Get
        Set(ByVal value As String)
            ' Ordinal comparison skips the change notification when the same message is assigned
            ' again after each save cycle.
            If String.Equals(_Status, value, StringComparison.Ordinal) Then Return
            _Status = value
            NotifyPropertyChanged("Status")
        End Set
    End Property
    Public ReadOnly Property LastNotify As String
        Get
            ' Comparing a DateTime with Nothing tests for DateTime.MinValue, so a time that was
            ' never set shows as empty rather than 00:00:00.000.
            If LastNotifyTime = Nothing Then Return Nothing
            Return LastNotifyTime.ToString("HH:mm:ss.fff", CultureInfo.InvariantCulture)
        End Get
    End Property
    Public ReadOnly Property LastRefresh As String
        Get
            If LastStartRefreshTime = Nothing Then Return Nothing
            Return LastStartRefreshTime.ToString("HH:mm:ss.fff", CultureInfo.InvariantCulture)
        End Get
    End Property
    Public ReadOnly Property LastSave As String
        Get
            If _LastSaveFinishTime = Nothing Then Return Nothing
            Return _LastSaveFinishTime.ToString("HH:mm:ss.fff", CultureInfo.InvariantCulture)
        End Get
    End Property
    Public ReadOnly Property IsOperational As Boolean
        Get
            Return Server.IsOperational
        End Get
    End Property

    Friend Property LastNotifyTime As DateTime
        Get
            Return _LastNotifyTime
        End Get
        Set(ByVal value As DateTime)
            _LastNotifyTime = value
            NotifyPropertyChanged("LastNotify")
        End Set
    End Property
    Private _LastNotifyTime As DateTime
    Friend Property LastStartRefreshTime As DateTime
        Get
            Return _LastStartRefreshTime
        End Get
        Set(ByVal value As DateTime)
            _LastStartRefreshTime = value
            NotifyPropertyChanged("LastRefresh")
        End Set
    End Property
    Private _LastStartRefreshTime As DateTime
    Public Property LastSaveStartTime As DateTime
        Get
            Return _LastSaveStartTime
        End Get
        Private Set(ByVal value As DateTime)
            If DateTime.Compare(Me._LastSaveStartTime, value) = 0 Then Return
            Me._LastSaveStartTime = value
        End Set
    End Property
    Private _LastSaveStartTime As DateTime
    Public Property LastSaveFinishTime As DateTime
        Get
            Return _LastSaveFinishTime
        End Get
        Private Set(ByVal value As DateTime)
            If DateTime.Compare(Me._LastSaveFinishTime, value) = 0 Then Return
            Me._LastSaveFinishTime = value
        End Set
    End Property
    Private _LastSaveFinishTime As DateTime
    Public Property MaxDelay As Integer
        Get
            Return _MaxDelay
        End Get
        Set(value As Integer)
            _MaxDelay = value
        End Set
    End Property
    Private _MaxDelay As Integer
    Private TotalSaveRowCount As Integer
    Private TotalSaveRowTime As Double
    ''' <summary>
    ''' TotalSaveRowTime adds the milliseconds of each whole save call, and TotalSaveRowCount adds
    ''' one per row handled, so this is milliseconds per row. For example, 30 ms over 4 rows gives
    ''' 7.5, which the implicit Integer conversion rounds to 8.
    ''' </summary>
    Public ReadOnly Property AvgSaveRowTime As Integer
        Get
            If TotalSaveRowCount = 0 Then Return 0
            Return TotalSaveRowTime / TotalSaveRowCount
        End Get
    End Property

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Protected Sub NotifyPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Friend Property Connect As dbConnect
    Friend Property Database As rdDatabase
    Friend Property TableName As String
    Friend Property TimeZone As TimeZoneInfo
    ''' <summary>
    ''' Only the columns this table keeps after the constructor's filtering, cloned so that each has
    ''' its own Table and Index. Index equals the position in this list.
    ''' </summary>
    Private Columns As IList(Of rdColumn)
    ''' <summary>
    ''' Maps a column name, case-insensitively, to its position in Columns and in the first
    ''' dimension of Cells.
    ''' </summary>
    Private ColumnIndexes As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
    Friend Server As IRDServer
    Friend IsHistory As Boolean
    Private ParentWorkCompleted As Action(Of Object)

    Friend ReadOnly Property IsDDE As Boolean
        Get
            Return Server.IsDDE
        End Get
    End Property

    ''' <summary>
    ''' Shared across all tables. LoadTableData stops reading once this many rows are loaded.
    ''' </summary>
    Private Shared _LicensedRowCount As Integer = 20
    Friend Shared Property LicensedRowCount As Integer
        Get
            Return _LicensedRowCount
        End Get
        Set(value As Integer)
            _LicensedRowCount = value
        End Set
    End Property
    Private _State As TableState = TableState.NotInitialized
    Public Property State As TableState
        Get
            Return _State
        End Get
        Protected Set(value As TableState)
            _State = value
        End Set
    End Property
    ''' <summary>
    ''' Row used by the IRDDataRow indexer. DoSaveTableData sets it before handing this table to
    ''' DataProcessor, so the processor reads and writes the row being saved.
    ''' </summary>
    Private CurrentRow As Integer = 0

    Private LoadCommandText As String
    Private SelectCommandText As String
    Private UpdateCommandText As String
    ''' <summary>
    ''' Each entry is a position in Columns, in the order of the command's parameter placeholders.
    ''' The SET columns come first, then the primary key columns of the WHERE clause.
    ''' </summary>
    Private UpdateParameters As New List(Of Integer)
    Private UpdateColumns As New List(Of Integer)
    Private InsertCommandText As String
    Private InsertParameters As New List(Of Integer)
    Private InsertColumns As New List(Of Integer)

    ''' <summary>
    ''' Indexed as (column, row). The first dimension matches Columns, and the second is the loaded
    ''' row count, which RowCount reads.
    ''' </summary>
    Private Cells As rdCell(,)
    ''' <summary>
    ''' These per-row arrays are sized to RowCount by DoLoadTable and indexed by the same row
    ''' numbers as Cells.
    ''' </summary>
    Private _RowPrimaryKeyChanges() As Boolean
    Private _RowLastUpdateTime() As DateTime
    Private _RowConnectionTimes() As DateTime

    ''' <summary>
    ''' Rotation state, used when the server allows fewer updating rows than are loaded. ActiveRows
    ''' holds the subscribed rows, PendingRows holds the rows waiting for a turn, and RowsToUpdate
    ''' holds the rows changed since the last save.
    ''' </summary>
    Private ActiveRows As New HashSet(Of Integer)
    Private PendingRows As New Queue(Of Integer)
    Private RowsToUpdate As New HashSet(Of Integer)

    Private Worker As rdBackground
    ''' <summary>
    ''' Counts consecutive SaveAsync calls that found nothing to save. It drives
    ''' rdTrace.SavingStopped.
    ''' </summary>
    Private NoDataCycleCount As Integer = 0

    Friend Sub New(ByVal database As rdDatabase, ByVal tableName As String, _
            ByVal columns As IList(Of rdColumn), ByVal loadCommandText As String, _
            ByVal isHistory As Boolean, ByVal server As IRDServer, _
            ByVal workCompletedAction As Action(Of Object))

        Me.Database = database
        Me.TableName = tableName
        Me.IsHistory = isHistory
        Me.Server = server
        Me.LoadCommandText = loadCommandText

        ' Uses its own dbConnect built from the database's provider and connection string, so this
        ' table's commands and LastMessage are kept apart from the database object's.
        Me.Connect = New dbConnect(database.Connect.ProviderName, database.Connect.ConnectionString)
        Me.ParentWorkCompleted = workCompletedAction

        ' First pass picks the names to keep. A primary key is always kept, even when disabled.
        ' Any other enabled column is kept when its ProgID matches the server and its DDE/RTD kind
        ' matches the server's, or when it is calculated. GetSourceColumns then adds the names
        ' each kept column depends on.
        Dim fieldNames As New HashSet(Of String)
        For i As Integer = 0 To columns.Count - 1
            Dim c As rdColumn = columns(i)
            If c.IsDisabled AndAlso (Not c.IsPrimaryKey) Then Continue For
            If Not c.IsPrimaryKey Then
                If c.ProgID = server.ProgID Then
                    If c.IsDdeField = server.IsDDE Then GoTo AddField
                    If c.IsRtdField = (Not server.IsDDE) Then GoTo AddField
                End If
                If Not c.IsCalculatedField Then Continue For
            End If
AddField:
            fieldNames.Add(c.Name)
            c.GetSourceColumns(fieldNames)
        Next

        ' Second pass walks the original list so the kept columns stay in source order. Each clone
        ' gets a consecutive Index, so Index equals its list position.
        Me.Columns = New List(Of rdColumn)
        For i As Integer = 0 To columns.Count - 1
            If Not fieldNames.Contains(columns(i).Name) Then Continue For
            Dim c As rdColumn = columns(i).Clone
            With c
                .Table = Me
                .Index = Me.Columns.Count
                Me.ColumnIndexes(.Name) = .Index
            End With
            Me.Columns.Add(c)
        Next

        PrepareSelect()

        ' The worker calls DoWork in the background and WorkCompleted when it finishes. All table
        ' phases run through this one worker.
        Me.Worker = New rdBackground(AddressOf DoWork, AddressOf WorkCompleted)
    End Sub

    Friend Shared Property DataProcessor As IRDDataProcessor

    ''' <summary>
    ''' Reads or writes the cell of CurrentRow. An unknown column name reads as Nothing and ignores
    ''' writes instead of throwing.
    ''' </summary>
    Private Property IRDDataRow_Item(ByVal columnName As String) As Object Implements IRDDataRow.Item
        Get
            Dim columnIndex As Integer = 0
            If Not ColumnIndexes.TryGetValue(columnName, columnIndex) Then Return Nothing
            Return Cells(columnIndex, CurrentRow).Value
        End Get
        Set(ByVal value As Object)
            Dim columnIndex As Integer = 0
            If Not ColumnIndexes.TryGetValue(columnName, columnIndex) Then Return
            Cells(columnIndex, CurrentRow).Value = value
        End Set
    End Property

    ''' <summary>
    ''' Builds the SELECT over table fields only, quoting each name with the server's
    ''' ObjectNameFormat. With a LoadCommandText, the first primary key column gets a WHERE ... IS
    ''' NULL filter. That narrows the query to rows with no key, since it then only serves to read
    ''' column types, and the data comes from LoadCommandText.
    ''' </summary>
    Public Sub PrepareSelect()

        Dim columnList As New System.Text.StringBuilder
        Dim primaryKeyColumn As String = Nothing
        Dim objectNameFormat As String = Database.ServerInfo.ObjectNameFormat

        For i As Integer = 0 To Columns.Count - 1
            Dim column As rdColumn = Columns(i)
            If Not column.IsTableField Then Continue For
            If columnList.Length > 0 Then
                columnList.Append(",")
            End If
            columnList.AppendFormat(CultureInfo.InvariantCulture, objectNameFormat, column.Name)
            If column.IsPrimaryKey AndAlso String.IsNullOrEmpty(primaryKeyColumn) Then
                primaryKeyColumn = column.Name
            End If
        Next
        If String.IsNullOrEmpty(LoadCommandText) Then
            primaryKeyColumn = Nothing
        Else
            primaryKeyColumn = " WHERE " + _
                String.Format(CultureInfo.InvariantCulture, objectNameFormat, primaryKeyColumn) + _
                " IS NULL"
        End If

        Me.SelectCommandText = String.Format(CultureInfo.InvariantCulture, _
            "SELECT {0} FROM {1}{2}", columnList.ToString, TableName, primaryKeyColumn)

    End Sub
    ''' <summary>
    ''' Builds the INSERT and UPDATE texts together with the column order of their parameters. For
    ''' example, with columns Id (key, insertable) and Price (insertable, updateable), INSERT gets
    ''' placeholders 0 and 1 for Id and Price. UPDATE gets SET Price = placeholder 0 and WHERE Id =
    ''' placeholder 1.
    ''' </summary>
    Public Sub PrepareInsertUpdate()

        Dim insertColumnList As New System.Text.StringBuilder
        Dim insertValueList As New System.Text.StringBuilder
        Dim updateColumnList As New System.Text.StringBuilder
        Dim updateWhereList As New System.Text.StringBuilder
        Dim objectNameFormat As String = Database.ServerInfo.ObjectNameFormat
        Dim parameterNameFormat As String = Connect.ParameterNameFormat

        InsertParameters.Clear()
        UpdateParameters.Clear()
        For i As Integer = 0 To Columns.Count - 1
            Dim c As rdColumn = Columns(i)
            If c.IsInsertable Then
                If insertColumnList.Length > 0 Then
                    insertColumnList.Append(", ")
                    insertValueList.Append(", ")
                End If
                insertColumnList.AppendFormat(CultureInfo.InvariantCulture, objectNameFormat, c.Name)
                insertValueList.AppendFormat(CultureInfo.InvariantCulture, parameterNameFormat, InsertParameters.Count)
                InsertParameters.Add(i)
            End If
            If c.IsUpdateable Then
                If updateColumnList.Length > 0 Then updateColumnList.Append(", ")
                updateColumnList.AppendFormat(CultureInfo.InvariantCulture, objectNameFormat, c.Name)
                updateColumnList.Append(" = ")
                updateColumnList.AppendFormat(CultureInfo.InvariantCulture, parameterNameFormat, UpdateParameters.Count)
                UpdateParameters.Add(i)
            End If
        Next
        ' Key columns are appended after the SET columns, and their placeholder numbers continue
        ' from UpdateParameters.Count, so one list serves both clauses in order.
        For i As Integer = 0 To Columns.Count - 1
            Dim c As rdColumn = Columns(i)
            If c.IsPrimaryKey Then
                If updateWhereList.Length > 0 Then
                    updateWhereList.Append(" AND ")
                End If
                updateWhereList.AppendFormat(CultureInfo.InvariantCulture, objectNameFormat, c.Name)
                updateWhereList.Append(" = ")
                updateWhereList.AppendFormat(CultureInfo.InvariantCulture, parameterNameFormat, UpdateParameters.Count)
                UpdateParameters.Add(i)
            End If
        Next

        ' Maps parameter positions to cell column indexes. Because Index equals list position,
        ' these lists repeat the parameter lists. They are appended to, not cleared, on each call.
        For i As Integer = 0 To InsertParameters.Count - 1
            InsertColumns.Add(Columns(InsertParameters(i)).Index)
        Next
        For i As Integer = 0 To UpdateParameters.Count - 1
            UpdateColumns.Add(Columns(UpdateParameters(i)).Index)
        Next

        Me.InsertCommandText = String.Format(CultureInfo.InvariantCulture, "INSERT INTO {0} ({1}) VALUES ({2})", _
            TableName, insertColumnList.ToString, insertValueList.ToString)
        Me.UpdateCommandText = String.Format(CultureInfo.InvariantCulture, "UPDATE {0} SET {1} WHERE {2}", _
            TableName, updateColumnList.ToString, updateWhereList.ToString)

    End Sub

    ''' <summary>
    ''' Taken from the second dimension of Cells. It is 0 until a load produced rows.
    ''' </summary>
    Public ReadOnly Property RowCount As Integer
        Get
            If Cells Is Nothing Then Return 0
            Return Cells.GetLength(1)
        End Get
    End Property

    Public ReadOnly Property ColumnCount As Integer
        Get
            If Cells Is Nothing Then Return 0
            Return Columns.Count
        End Get
    End Property

    Public Function RowLastUpdate(ByVal row As Integer) As DateTime
        Return _RowLastUpdateTime(row)
    End Function

    ''' <summary>
    ''' Rotates one subscription. For example, with MaxUpdateRows = 2 and 5 rows, active is {0,1}
    ''' and pending is 2,3,4. Swapping row 0 disconnects it, queues it as 2,3,4,0, and connects row
    ''' 2, so active becomes {1,2}.
    ''' </summary>
    Private Sub SwapRow(ByVal row As Integer)
        If PendingRows.Count = 0 Then Return

        'Disconnect row from updates
        DoDisconnectRow(row)
        ' The old row is queued before dequeuing, so with a single pending row the two rows trade
        ' places instead of leaving the queue empty.
        PendingRows.Enqueue(row)

        'Connect one of pending rows
        Dim newRow As Integer = PendingRows.Dequeue
        DoConnectRow(newRow)

        rdTrace.WriteLine("rdTable.SwapRow {0} {1} {2}", TableName, row, newRow)
    End Sub
    Private Sub SwapRows()
        If ActiveRows.Count <= 0 Then Return
        Dim c As Integer = ActiveRows.Count
        Dim activeItems(c - 1) As Integer
        ActiveRows.CopyTo(activeItems, 0, c)
        For i As Integer = 0 To activeItems.Count - 1
            ' Whole seconds since the row was connected are compared with Server.MaxUpdateTime.
            ' The loop walks a copy of ActiveRows because SwapRow changes the set.
            If DateDiff(DateInterval.Second, _RowConnectionTimes(activeItems(i)), Now) > Server.MaxUpdateTime Then
                SwapRow(activeItems(i))
            End If
        Next
    End Sub

    ''' <summary>
    ''' Called when a cell value changes. It marks the row for the next save under the RowsToUpdate
    ''' lock, because DoSaveTableData takes and removes rows from the same set.
    ''' </summary>
    Friend Sub SetCellChanged(ByVal row As Integer, ByVal column As rdColumn)
        If rdTrace.TraceSaving.Enabled AndAlso rdTrace.SavingStopped Then
            rdTrace.WriteLine("rdTable.SetCellChanged {0} {1} {2}", TableName, column.Name, row)
        End If
        SyncLock RowsToUpdate
            RowsToUpdate.Add(row)
        End SyncLock
        ' A changed key makes the next save try INSERT first, since an UPDATE keyed on the new
        ' values would not find the row.
        If column.IsPrimaryKey Then _RowPrimaryKeyChanges(row) = True
        ' The row's modification time is stored in the table's TimeZone, converted from local
        ' time.
        Me._RowLastUpdateTime(row) = TimeZoneInfo.ConvertTime(DateTime.Now, TimeZoneInfo.Local, TimeZone)
    End Sub

    ''' <summary>
    ''' Expands column references in one column's topic strings for one row. Each "[Name]" is
    ''' replaced by that row's cell value for Name, so "X[Code]Y" with Code = AB becomes "XABY".
    ''' Strings without a bracket pair keep the caller's copy, and unknown names are left as
    ''' written.
    ''' </summary>
    Private Sub UpdateCellStrings(ByVal row As Integer, ByVal col As Integer, ByRef strings() As Object)
        For i As Integer = 0 To strings.GetLength(0) - 1
            If Columns(col).Strings.GetValue(i) Is Nothing Then Continue For
            Dim s As String = Columns(col).Strings.GetValue(i)
            Dim p1 As Integer = s.IndexOf("["c)
            Dim p2 As Integer = s.IndexOf("]"c)

            If (p1 < 0) OrElse (p2 <= p1) Then Continue For
            ' Resets the entry to the template before replacing. The caller reuses one array for
            ' every row, so the previous row's values would otherwise remain.
            strings(i) = s
            Do
                Dim columnName As String = s.Substring(p1 + 1, p2 - p1 - 1)
                Dim columnIndex As Integer
                If ColumnIndexes.TryGetValue(columnName, columnIndex) Then
                    strings.SetValue(CType(strings.GetValue(i), String).Replace(s.Substring(p1, p2 - p1 + 1), Cells(columnIndex, row).Value), i)
                End If
                ' Brackets are searched in the template s, while replacements go into strings(i),
                ' so inserted values are never scanned again.
                p1 = s.IndexOf("["c, p2 + 1)
                p2 = s.IndexOf("]"c, p2 + 1)
            Loop While (p1 >= 0) AndAlso (p2 > p1)
        Next
    End Sub

    ''' <summary>
    ''' Subscribes the cells of the first connectRowCount rows for every column that has topic
    ''' strings. Each accepted subscription adds to the topic count, and the loop returns early if
    ''' the server stops during the loop.
    ''' </summary>
    Private Sub DoConnectTable()
        If Not Server.IsOperational Then Return
        If Cells Is Nothing Then Return

        ResetTopicCount()
        ' Without a row limit, or with a limit at or above RowCount, every row connects. With a
        ' limit of 50 and 200 rows, only rows 0 to 49 connect, and the rest wait in PendingRows.
        Dim connectRowCount As Integer = If(Server.MaxUpdateRows > 0 AndAlso Server.MaxUpdateRows < RowCount, Server.MaxUpdateRows, RowCount)
        For col As Integer = 0 To ColumnCount - 1
            If Columns(col).Strings Is Nothing Then Continue For
            Dim s(Columns(col).Strings.Length - 1) As Object
            Columns(col).Strings.CopyTo(s, 0)
            For row As Integer = 0 To connectRowCount - 1
                With Cells(col, row)
                    UpdateCellStrings(row, col, s)
                    If Server.ConnectData(Cells(col, row), s) Then
                        IncTopicCount()
                        ' Only the first successful cell of a row stamps its connection time,
                        ' which SwapRows ages against MaxUpdateTime.
                        If _RowConnectionTimes(row) = Nothing Then
                            _RowConnectionTimes(row) = Now
                        End If
                    ElseIf Not Server.IsOperational Then
                        Return
                    End If
                End With
            Next
        Next

        ' ActiveRows is filled only when rotation is in use. In SwapRows and DoDisconnectRow, a
        ' nonempty ActiveRows is what marks rotation as active.
        If Server.MaxUpdateRows > 0 AndAlso Server.MaxUpdateRows < RowCount Then
            ' A reconnect starts the rotation again, so rows of the last one are not kept.
            ActiveRows.Clear()
            PendingRows.Clear()
            For row As Integer = 0 To Server.MaxUpdateRows - 1
                ActiveRows.Add(row)
            Next
            For row As Integer = Server.MaxUpdateRows To RowCount - 1
                PendingRows.Enqueue(row)
            Next
        End If
    End Sub
    ''' <summary>
    ''' Unsubscribes every existing cell and clears the rotation state and connection times. It is
    ''' skipped when nothing is counted as connected or the server is down.
    ''' </summary>
    Private Sub DoDisconnectTable()
        If Not Server.IsOperational Then Return
        If _TopicCount = 0 Then Return
        PendingRows.Clear()
        ActiveRows.Clear()
        For row As Integer = 0 To RowCount - 1
            _RowConnectionTimes(row) = Nothing
            For col As Integer = 0 To ColumnCount - 1
                If Cells(col, row) Is Nothing Then Continue For
                Server.DisconnectData(Cells(col, row))
            Next
        Next
        ResetTopicCount()
    End Sub
    ''' <summary>
    ''' Subscribes one row's cells, as DoConnectTable does for a whole table. SwapRow uses it to
    ''' bring a pending row into rotation.
    ''' </summary>
    Private Sub DoConnectRow(ByVal row As Integer)
        For col As Integer = 0 To ColumnCount - 1
            If Columns(col).Strings Is Nothing Then Continue For
            Dim s(Columns(col).Strings.Length - 1) As Object
            Columns(col).Strings.CopyTo(s, 0)
            With Cells(col, row)
                UpdateCellStrings(row, col, s)
                If Server.ConnectData(Cells(col, row), s) Then
                    IncTopicCount()
                End If
            End With
        Next
        If _RowConnectionTimes(row) = Nothing Then
            _RowConnectionTimes(row) = Now
        End If
        ' Rows are tracked only while rotation is active. With one allowed row, the swap has just
        ' emptied ActiveRows, so the server's limit is tested and not the set.
        If Server.MaxUpdateRows > 0 AndAlso Server.MaxUpdateRows < RowCount Then
            ActiveRows.Add(row)
        End If
    End Sub
    ''' <summary>
    ''' Unlike DoDisconnectTable, this checks Connected, so the topic count drops only for cells
    ''' that were subscribed.
    ''' </summary>
    Private Sub DoDisconnectRow(ByVal row As Integer)
        For col As Integer = 0 To ColumnCount - 1
            If Cells(col, row) Is Nothing Then Continue For
            If Not Cells(col, row).Connected Then Continue For
            Server.DisconnectData(Cells(col, row))
            DecTopicCount()
        Next
        _RowConnectionTimes(row) = Nothing
        If ActiveRows.Count > 0 Then
            ActiveRows.Remove(row)
        End If
    End Sub

    ''' <summary>
    ''' Runs the SELECT and then the optional load command, and stops with False on a server that is
    ''' down (for RTD) or on a failed query. After reading, it builds the save commands and sizes
    ''' the per-row arrays to RowCount. With no rows read, Cells stays Nothing and the arrays are
    ''' empty.
    ''' </summary>
    Friend Function DoLoadTable() As Boolean
        If (Not IsDDE) AndAlso (Not Server.IsOperational) Then Return False
        Dim context As Object = Nothing
        If Not Connect.ExecuteReader(Of Object)(SelectCommandText, False, AddressOf LoadTableData(Of Object), context) Then Return False
        If Not String.IsNullOrEmpty(LoadCommandText) Then
            If Not Connect.ExecuteReader(Of Object)(LoadCommandText, False, AddressOf LoadTableTask(Of Object), context) Then Return False
        End If
        PrepareInsertUpdate()
        ReDim Me._RowPrimaryKeyChanges(RowCount - 1)
        ReDim Me._RowLastUpdateTime(RowCount - 1)
        ReDim Me._RowConnectionTimes(RowCount - 1)
        Return True
    End Function
    Private Sub LoadTableData(Of T)(ByVal reader As IDataReader, ByRef context As T)
        LoadTableData(reader, False)
    End Sub
    Private Sub LoadTableTask(Of T)(ByVal reader As IDataReader, ByRef context As T)
        LoadTableData(reader, True)
    End Sub
    ''' <summary>
    ''' Matches the reader's schema to Columns by name and records each column's type and field
    ''' position. Fields with no matching column are skipped, and columns with no field load as
    ''' Nothing. When no field matches at all, nothing is loaded.
    ''' </summary>
    Private Sub LoadTableData(ByVal reader As IDataReader, ByVal isTask As Boolean)
        Dim columnIndex As Integer
        Dim fieldIndexes((Columns.Count - 1)) As Integer
        Dim fieldIndex As Integer
        Dim schema As DataTable
        Dim OK As Boolean

        For columnIndex = 0 To Columns.Count - 1
            fieldIndexes(columnIndex) = -1
        Next
        fieldIndex = 0
        schema = reader.GetSchemaTable()
        OK = False
        For Each row As DataRow In schema.Rows
            If ColumnIndexes.TryGetValue(row("ColumnName"), columnIndex) Then
                Columns(columnIndex).ColumnType = If(TypeOf row("DataType") Is Type, _
                    (CType(row("DataType"), Type)).FullName, row("DataType"))
                If isTask Then
                    ' Columns returned by the load command are flagged as having a default value.
                    Columns(columnIndex).HasDefaultValue = True
                End If
                fieldIndexes(columnIndex) = fieldIndex
                OK = True
            End If
            fieldIndex += 1
        Next
        If Not OK Then Return

        ' When a load command exists, the plain SELECT only supplies types, so its rows are not
        ' read.
        If (Not isTask) AndAlso (Not String.IsNullOrEmpty(LoadCommandText)) Then Return

        Dim cellsCapacity As Integer = 0
        Dim rowIndex As Integer = -1
        Dim lastValue As Object

        Do While reader.Read()
            rowIndex += 1
            ' With the default limit of 20, reading a 21st row makes rowIndex 20. The loop backs
            ' it off to 19 and stops, leaving 20 rows.
            If rowIndex >= rdTable.LicensedRowCount Then
                rowIndex -= 1
                Exit Do
            End If
            ' Capacity grows in steps of 1000 rows, so ReDim Preserve, which can only resize the
            ' last dimension, runs once per thousand rows, not once per row.
            If rowIndex = cellsCapacity Then
                cellsCapacity += 1000
                If rowIndex = 0 Then
                    ReDim Cells(Columns.Count - 1, cellsCapacity - 1)
                Else
                    ReDim Preserve Cells(Columns.Count - 1, cellsCapacity - 1)
                End If
            End If
            For columnIndex = 0 To Columns.Count - 1
                fieldIndex = fieldIndexes(columnIndex)
                If fieldIndex < 0 Then
                    lastValue = Nothing
                ElseIf reader.IsDBNull(fieldIndex) Then
                    lastValue = Nothing
                Else
                    lastValue = reader.GetValue(fieldIndex)
                End If
                Cells(columnIndex, rowIndex) = New rdCell(rowIndex, Columns(columnIndex), lastValue)
            Next
        Loop
        ' Trims the unused capacity. For 20 rows in a 1000-row buffer, the second dimension
        ' becomes 0 to 19, so RowCount reports 20.
        If rowIndex < cellsCapacity - 1 Then
            ReDim Preserve Cells(Columns.Count - 1, rowIndex)
        End If
    End Sub
    Private Sub PrepareInsertCommand(ByVal command As DbCommand)
        Dim sqlClient As Boolean = TypeOf command Is Data.SqlClient.SqlCommand
        Dim parameter As DbParameter
        Dim parameterDbType As DbType

        command.CommandType = CommandType.Text
        command.CommandText = InsertCommandText
        For i As Integer = 0 To InsertParameters.Count - 1
            parameter = command.CreateParameter
            parameter.Direction = ParameterDirection.Input
            parameter.ParameterName = String.Format(CultureInfo.InvariantCulture, "@P{0}", i)
            parameterDbType = Columns(InsertParameters(i)).DbType
            parameter.DbType = parameterDbType
            ' If the provider did not keep DbType.Time and the command is a SqlClient command, the
            ' parameter's SqlDbType is set to Time directly.
            If parameter.DbType <> parameterDbType AndAlso _
                    parameterDbType = DbType.Time AndAlso _
                    sqlClient Then _
                CType(parameter, Data.SqlClient.SqlParameter).SqlDbType = SqlDbType.Time
            command.Parameters.Add(parameter)
        Next
    End Sub
    ''' <summary>
    ''' Same as PrepareInsertCommand, but for the UPDATE text. The first parameters feed SET and the
    ''' last ones feed the key WHERE clause.
    ''' </summary>
    Private Sub PrepareUpdateCommand(ByVal command As DbCommand)
        Dim sqlClient As Boolean = TypeOf command Is Data.SqlClient.SqlCommand
        Dim parameter As DbParameter
        Dim parameterDbType As DbType

        command.CommandType = CommandType.Text
        command.CommandText = UpdateCommandText
        For i As Integer = 0 To UpdateParameters.Count - 1
            parameter = command.CreateParameter
            parameter.Direction = ParameterDirection.Input
            parameter.ParameterName = String.Format(CultureInfo.InvariantCulture, "@P{0}", i)
            parameterDbType = Columns(UpdateParameters(i)).DbType
            parameter.DbType = parameterDbType
            If parameter.DbType <> parameterDbType AndAlso _
                    parameterDbType = DbType.Time AndAlso _
                    sqlClient Then _
                CType(parameter, Data.SqlClient.SqlParameter).SqlDbType = SqlDbType.Time
            command.Parameters.Add(parameter)
        Next
    End Sub

    ''' <summary>
    ''' Does nothing when no row is pending. Otherwise ExecuteCommand supplies an update command to
    ''' DoSaveTableData, and the elapsed time is added to the total behind AvgSaveRowTime.
    ''' </summary>
    Private Sub DoSaveTable()
        If RowsToUpdate.Count = 0 Then Return

        LastSaveStartTime = DateTime.Now
        Connect.ExecuteCommand(Of Object)(UpdateCommandText, False, AddressOf DoSaveTableData(Of Object), Me)
        LastSaveFinishTime = DateTime.Now
        TotalSaveRowTime += CInt((LastSaveFinishTime - LastSaveStartTime).TotalMilliseconds)
    End Sub
    ''' <summary>
    ''' Saves rows in passes over a snapshot of RowsToUpdate. Each row is removed from the set
    ''' before it is written, so a change arriving during the write marks it again. While State
    ''' stays Saving, up to 10 passes run, each picking up rows marked in the meantime.
    ''' </summary>
    Private Sub DoSaveTableData(Of T)(ByVal updateCommand As DbCommand, ByRef context As T)
        Dim insertCommand As DbCommand = Nothing

        PrepareUpdateCommand(updateCommand)

        Try

            Dim passCount As Integer
            Dim executeResult As Integer
            Dim executeMessages As New ExecuteMessages

            passCount = 0
            Dim rows() As Integer
            ' The snapshot is taken under the lock shared with SetCellChanged, so the set is not
            ' enumerated while a cell is adding to it.
            SyncLock RowsToUpdate
                rows = RowsToUpdate.ToArray
            End SyncLock
            Do While rows.Length > 0
                For i As Integer = 0 To rows.Length - 1
                    TotalSaveRowCount += 1
                    Dim row As Integer = rows(i)
                    SyncLock RowsToUpdate
                        RowsToUpdate.Remove(row)
                    End SyncLock

                    CurrentRow = row
                    If DataProcessor IsNot Nothing Then
                        Try
                            ' A processor returning False skips the row, which is already removed
                            ' from the pending set. An exception from the processor is ignored,
                            ' and the row is saved.
                            If Not DataProcessor.ProcessRow(Me) Then Continue For
                        Catch ex As Exception
                        End Try
                    End If
                    Dim success As Boolean = False
                    ' History tables and rows with a changed key try INSERT first. The insert
                    ' command is cloned from the update command on first use, so it shares its
                    ' connection, and it is disposed in Finally.
                    If IsHistory OrElse _RowPrimaryKeyChanges(row) Then
                        If insertCommand Is Nothing Then
                            insertCommand = dbConnect.CloneCommand(updateCommand)
                            PrepareInsertCommand(insertCommand)
                        End If
                        executeResult = DoSaveTableDataCommand(insertCommand, InsertParameters, _
                            InsertColumns, row, executeMessages)
                        If executeResult <> 0 Then success = True
                    End If
                    ' Otherwise UPDATE runs, and only a result of 0 (no row matched, or a key
                    ' violation) falls back to INSERT. The results -1 (a required value is null)
                    ' and -2 (a logged error) do not.
                    If Not success Then
                        executeResult = DoSaveTableDataCommand(updateCommand, UpdateParameters, _
                            UpdateColumns, row, executeMessages)
                        If executeResult = 0 Then
                            If insertCommand Is Nothing Then
                                insertCommand = dbConnect.CloneCommand(updateCommand)
                                PrepareInsertCommand(insertCommand)
                            End If
                            executeResult = DoSaveTableDataCommand(insertCommand, InsertParameters, _
                                InsertColumns, row, executeMessages)
                        End If
                    End If
                Next

                ' A state change such as Loading or Terminating ends the passes after the current
                ' one, so the worker can move on.
                If Not State = TableState.Saving Then Exit Do
                passCount += 1
                If (passCount = 10) Then Exit Do
                SyncLock RowsToUpdate
                    rows = RowsToUpdate.ToArray
                End SyncLock
            Loop

            ' Errors gathered during all passes are appended to Connect.LastMessage, which
            ' WorkCompleted shows as Status.
            If executeMessages.HasMessage Then Connect.LastMessage += executeMessages.Message
        Finally
            If insertCommand IsNot Nothing Then insertCommand.Dispose()
        End Try
    End Sub
    ''' <summary>
    ''' Collects error reports for one save call. Each report gives the exception message and the
    ''' parameter values, and a command text is written only the first time it appears.
    ''' </summary>
    Private Class ExecuteMessages
        Private sb As New StringBuilder
        Private PrintedCommands As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        Friend Sub ProcessException(ByVal tableName As String, ByVal command As DbCommand, ByVal ex As Exception)
            sb.AppendLine()
            sb.Append("Table ")
            sb.Append(tableName)
            sb.Append(" Exception: ")
            sb.AppendLine(ex.Message)
            If Not PrintedCommands.Contains(command.CommandText) Then
                PrintedCommands.Add(command.CommandText)
                sb.Append("Command: ")
                sb.AppendLine(command.CommandText)
            End If
            sb.AppendLine("Parameters:")
            Dim value As Object
            For i As Integer = 0 To command.Parameters.Count - 1
                ' Reading a parameter value can itself throw. The error text is then logged in
                ' place of the value.
                Try
                    value = command.Parameters(i).Value
                Catch exValue As Exception
                    value = exValue.Message
                End Try
                ' Each parameter is written as a DECLARE line with its name, DbType and value,
                ' with database nulls shown as NULL.
                sb.AppendFormat(CultureInfo.InvariantCulture, "DECLARE {0} AS {1} = {2}", _
                    command.Parameters(i).ParameterName, _
                    command.Parameters(i).DbType.ToString, _
                    If(IsDBNull(value), "NULL", value.ToString))
                sb.AppendLine()
            Next
            sb.AppendLine()
        End Sub
        Friend ReadOnly Property Message As String
            Get
                Return sb.ToString
            End Get
        End Property
        Friend ReadOnly Property HasMessage As Boolean
            Get
                Return (sb.Length > 0)
            End Get
        End Property
    End Class
    ''' <summary>
    ''' Fills the parameters from the row's cells and runs the command. It returns 1 when rows were
    ''' affected, 0 when none were or the key already existed, -1 when a non-nullable column has no
    ''' value (the command is not run), and -2 for any other error, which is logged.
    ''' </summary>
    Private Function DoSaveTableDataCommand(ByVal command As DbCommand, ByVal parameters As List(Of Integer), _
            ByVal columns As List(Of Integer), ByVal row As Integer, ByVal messageBuilder As ExecuteMessages) As Integer
        Dim value As Object
        Dim modified As DateTime = RowLastUpdate(row)
        For i As Integer = 0 To parameters.Count - 1
            ' The row's last update time is passed to each cell's DbValue. Once a parameter yields
            ' a DateTime, that value becomes the time passed to the columns after it.
            value = Cells(columns(i), row).DbValue(modified)
            If (Not Me.Columns(columns(i)).IsNullable) AndAlso IsDBNull(value) Then Return -1
            If TypeOf value Is DateTime Then modified = CDate(value)
            command.Parameters(i).Value = value
        Next
        Try
            Dim result As Integer = command.ExecuteNonQuery()
            ' A successful write clears the row's key-change flag, so later saves go back to
            ' UPDATE first.
            If result > 0 Then
                _RowPrimaryKeyChanges(row) = False
                Return 1
            End If
            Return 0
        Catch ex As Exception
            ' A duplicate key counts as "no row written", so the caller's update-then-insert
            ' fallback treats it as a miss instead of an error.
            If IsPrimaryKeyViolation(ex) Then Return 0
            messageBuilder.ProcessException(TableName, command, ex)
            Return -2
        End Try
    End Function
    ''' <summary>
    ''' Decides by server type whether an exception reports a duplicate key. Error numbers are read
    ''' through late-bound CallByName on provider-specific properties, and message substrings are
    ''' used where the code matches text. Each branch returns True only for the one code or text
    ''' listed.
    ''' </summary>
    Private Function IsPrimaryKeyViolation(ByVal ex As Exception) As Boolean
        ' Overflow errors come from converting values, not from the server, so they never count as
        ' key violations.
        If TypeOf ex Is OverflowException Then Return False
        Dim exCode As Integer = 0
        Select Case Database.ServerInfo.ServerType
            Case DbServerType.SqlServer
                Try
                    ' An exception without this property makes CallByName throw ArgumentException,
                    ' which is answered with False.
                    exCode = CallByName(ex, "Number", CallType.Get)
                Catch exArgument As ArgumentException
                    Return False
                End Try
                Select Case exCode
                    Case 2627
                        Return True
                End Select
            Case DbServerType.SqlServerCE
                Try
                    exCode = CallByName(ex, "NativeError", CallType.Get)
                Catch exArgument As ArgumentException
                    Return False
                End Try
                Select Case exCode
                    Case 25016
                        Return True
                End Select
            Case DbServerType.Oracle
                ' Returning Nothing from a Boolean function yields False.
                If ex.Message Is Nothing Then Return Nothing
                If ex.Message.IndexOf("ORA-00001:", StringComparison.OrdinalIgnoreCase) >= 0 Then
                    Return True
                End If
            Case DbServerType.DB2
                If ex.Message Is Nothing Then Return Nothing
                If ex.Message.IndexOf(" SQL0803N ", StringComparison.OrdinalIgnoreCase) >= 0 Then
                    Return True
                End If
            Case DbServerType.MySql
                Try
                    exCode = CallByName(ex, "Number", CallType.Get)
                Catch exArgument As ArgumentException
                    Return False
                End Try
                Select Case exCode
                    Case 1062
                        Return True
                End Select
            Case DbServerType.NuoDB
                Dim exType As String = ex.GetType.ToString
                If exType = "NuoDb.Data.Client.NuoDbSqlException" Then
                    Dim exNested As Object
                    ' This provider nests its error code: the exception's Code property returns an
                    ' object whose own Code holds the number. When the type or code does not
                    ' match, the message text is checked instead.
                    exNested = CallByName(ex, "Code", CallType.Get)
                    If exNested IsNot Nothing Then
                        exCode = CallByName(exNested, "Code", CallType.Get)
                    End If
                    Select Case exCode
                        Case -27
                            Return True
                    End Select
                End If
                If ex.Message Is Nothing Then Return Nothing
                If ex.Message.IndexOf("duplicate value in unique index ", StringComparison.OrdinalIgnoreCase) >= 0 Then
                    Return True
                End If
        End Select
        Return False
    End Function

    Friend ReadOnly Property IsBusy As Boolean
        Get
            Return Worker.IsBusy
        End Get
    End Property
    ''' <summary>
    ''' Sets State first, so a worker that is already running picks up the reconnect when it reads
    ''' State. A new run starts only when the worker is idle.
    ''' </summary>
    Friend Sub ReconnectAsync()
        State = TableState.Reconnecting
        AppMessage.Add(Me, "Table {0} reconnecting...", Table)
        If rdTrace.TraceSaving.Enabled Then rdTrace.WriteLine("Table {0} reconnecting...", TableName)
        If Worker.IsBusy Then Return
        Worker.Start(Me)
    End Sub
    ''' <summary>
    ''' A repeated call during loading is ignored. Otherwise, as with the other async calls, a busy
    ''' worker sees the new State instead of a second run being started.
    ''' </summary>
    Friend Sub LoadAsync()
        If State = TableState.Loading Then Return

        State = TableState.Loading
        AppMessage.Add(Me, "Table {0} loading...", Table)
        If rdTrace.TraceSaving.Enabled Then rdTrace.WriteLine("Table {0} loading...", TableName)
        If Worker.IsBusy Then Return
        Worker.Start(Me)
    End Sub
    ''' <summary>
    ''' Called on each save cycle. After more than 5 consecutive cycles with nothing pending,
    ''' rdTrace.SavingStopped is set, which turns on the detailed trace lines below and in DoWork.
    ''' The first cycle with pending rows resets both.
    ''' </summary>
    Friend Sub SaveAsync()
        If RowsToUpdate.Count = 0 Then
            NoDataCycleCount += 1
            If (NoDataCycleCount > 5) AndAlso (Not rdTrace.SavingStopped) Then
                rdTrace.SavingStopped = True
            End If
            If rdTrace.TraceSaving.Enabled AndAlso rdTrace.SavingStopped Then
                rdTrace.WriteLine("rdTable.SaveAsync {0} RowsToUpdate.Count = 0", TableName)
            End If
        Else
            NoDataCycleCount = 0
            rdTrace.SavingStopped = False
        End If
        ' Loading, reconnecting and terminating take precedence, so a save request does not
        ' overwrite those states.
        If State = TableState.Loading OrElse State = TableState.Reconnecting OrElse State = TableState.Terminating Then
            If rdTrace.TraceSaving.Enabled AndAlso rdTrace.SavingStopped Then
                rdTrace.WriteLine("rdTable.SaveAsync {0} State {1}", TableName, State)
            End If
            Return
        End If

        ' State is set to Saving even when the worker is busy, so a running DoSaveTableData keeps
        ' making passes instead of stopping after one.
        State = TableState.Saving
        NotifyPropertyChanged("PendingRowCount")
        If Worker.IsBusy Then
            If rdTrace.TraceSaving.Enabled AndAlso rdTrace.SavingStopped Then
                rdTrace.WriteLine("rdTable.SaveAsync {0} Worker.IsBusy", TableName)
            End If
            Return
        End If
        Worker.Start(Me)
    End Sub
    ''' <summary>
    ''' Setting Terminating also ends any running save passes, since DoSaveTableData leaves once
    ''' State is not Saving.
    ''' </summary>
    Friend Sub TerminateAsync()
        If State = TableState.Terminating Then Return

        State = TableState.Terminating
        AppMessage.Add(Me, "Table {0} stopping...", Table)
        If Worker.IsBusy Then Return
        Worker.Start(Me)
    End Sub

    ''' <summary>
    ''' Runs on the worker. Pending rows are always saved and stale subscriptions rotated before
    ''' State is acted on, so a load or shutdown does not drop changes already marked.
    ''' </summary>
    Private Function DoWork(ByVal value As Object) As Object
        Dim trace As Boolean = False
        If rdTrace.TraceSaving.Enabled AndAlso rdTrace.SavingStopped Then
            rdTrace.WriteLine("rdTable.DoWork {0} started", CType(value, rdTable).TableName)
            trace = True
        End If

        DoSaveTable()
        SwapRows()
        If State = TableState.Loading Then
            DoDisconnectTable()
            ' Cells is cleared before reloading so that LoadTableData starts a new grid and
            ' RowCount reads 0 if nothing loads. The table is connected only after a successful
            ' load.
            Cells = Nothing
            If DoLoadTable() Then DoConnectTable()
        ElseIf State = TableState.Terminating Then
            DoDisconnectTable()
            Cells = Nothing
        ElseIf State = TableState.Reconnecting Then
            DoConnectTable()
        End If

        If trace Then
            rdTrace.WriteLine("rdTable.DoWork {0} finished", CType(value, rdTable).TableName)
        End If
        Return value
    End Function
    ''' <summary>
    ''' Runs when the worker finishes. It refreshes the bound properties, publishes
    ''' Connect.LastMessage as Status, and moves State to its finished value (Loading and
    ''' Reconnecting to Loaded, Saving to Saved, Terminating to Terminated) before calling the
    ''' parent's callback.
    ''' </summary>
    Private Sub WorkCompleted(ByVal result As Object)
        Dim trace As Boolean = False
        If rdTrace.TraceSaving.Enabled AndAlso rdTrace.SavingStopped Then
            rdTrace.WriteLine("rdTable.WorkCompleted {0} started", TableName)
            trace = True
        End If

        Try
            NotifyPropertyChanged("PendingRowCount")
            NotifyPropertyChanged("LastSave")
            NotifyPropertyChanged("AvgSaveRowTime")
            ' Connect.LastMessage is used as-is. When it is Nothing, the Status getter falls back
            ' to the server and row checks.
            Status = Connect.LastMessage
            If Connect.LastMessage IsNot Nothing Then AppMessage.Add(Me, Connect.LastMessage)
            Select Case State
                Case TableState.Loading
                    NotifyPropertyChanged("RowCount")
                    NotifyPropertyChanged("ColumnCount")
                    NotifyPropertyChanged("TopicCount")
                    State = TableState.Loaded
                    AppMessage.Add(Me, "Table {0} loaded", Table)
                    If rdTrace.TraceSaving.Enabled Then rdTrace.WriteLine("Table {0} loaded", TableName)
                Case TableState.Saving
                    NotifyPropertyChanged("TopicCount")
                    State = TableState.Saved
                Case TableState.Reconnecting
                    NotifyPropertyChanged("TopicCount")
                    State = TableState.Loaded
                    AppMessage.Add(Me, "Table {0} reconnected", Table)
                    If rdTrace.TraceSaving.Enabled Then rdTrace.WriteLine("Table {0} reconnected", TableName)
                Case TableState.Terminating
                    State = TableState.Terminated
            End Select
            NotifyPropertyChanged("Status")
            ParentWorkCompleted.Invoke(result)
        Catch ex As Exception
            AppMessage.Add(Me, ex.Message)
            rdTrace.WriteLine("rdTable.WorkCompleted {0} exception: {1}", TableName, ex.Message)
        End Try

        If trace Then
            rdTrace.WriteLine("rdTable.WorkCompleted {0} finished", TableName)
        End If
    End Sub

#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' Only the worker is released, and only on an explicit Dispose. The flag makes later calls
        ' do nothing.
        If Not Me.disposedValue Then
            If disposing Then
                If Worker IsNot Nothing Then Worker.Dispose()
            End If
        End If
        Me.disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        ' The class has no finalizer, so suppressing finalization here only follows the standard
        ' pattern.
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
