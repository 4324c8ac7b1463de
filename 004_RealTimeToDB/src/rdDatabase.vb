' Loads table and column configuration from the database into dictionaries the caller supplies.
' Load runs two passes, one for tables and one for fields. Each pass first runs a query that lists
' configuration objects, and LoadConfigurationObjects turns the returned rows into a single FROM
' source. That source is formatted into a second query, whose rows LoadTableConfigurations or
' LoadColumnConfigurations read. All SQL comes from ServerInfo.Queries and every name is qualified
' through ServerInfo, so the constructor must set Connect and ServerInfo before Load runs.
Imports System.Data.Common
Imports System.Data.SqlClient

Friend Class rdDatabase
    ''' <summary>
    ''' Adds the dot only when both parts are non-empty, so "srv" and "db" give "srv.db", while an
    ''' empty server gives just "db".
    ''' </summary>
    Public ReadOnly Property DatabaseName() As String
        Get
            Dim Server As String = DbNameHelper.GetServer(Connect.ConnectionString)
            Dim Database As String = DbNameHelper.GetDatabase(Connect.ConnectionString)

            Return Server + If(String.IsNullOrEmpty(Server) OrElse String.IsNullOrEmpty(Database), "", ".") + Database
        End Get
    End Property


    Public Property Connect() As dbConnect
    Public Property ServerInfo() As DbServer

    Public Sub New(ByVal providerName As String, ByVal connectionString As String, ByVal serverType As DbServerType)
        ServerInfo = DbServer.GetServer(serverType)
        Connect = New dbConnect(providerName, connectionString)
    End Sub

    ''' <summary>
    ''' Returns False at the first failed ExecuteReader, and by then the dictionaries may already be
    ''' partly filled. A pass whose object query yields no usable names skips its second query and
    ''' leaves its dictionary untouched.
    ''' </summary>
    Public Function Load(ByVal tables As Dictionary(Of String, rdTableConfiguration), ByVal tableColumns As Dictionary(Of String, List(Of rdColumn))) As Boolean
        Dim sql As String
        Dim LoadedTables As New System.Text.StringBuilder

        sql = ServerInfo.Queries.GetQueryForRtdTables()
        If Not Connect.ExecuteReader(Of System.Text.StringBuilder)(sql, False, AddressOf LoadConfigurationObjects, LoadedTables) Then
            Return False
        End If
        If LoadedTables.Length > 0 Then
            ' Rewrites each "SELECT * FROM" in the union into a fixed column list, so every
            ' unioned source supplies the same columns in the same order. With a single object the
            ' builder holds only a qualified name, and nothing is replaced.
            LoadedTables.Replace("SELECT * FROM" _
                          , "SELECT TABLE_SCHEMA, TABLE_NAME, LOAD_CODE, IS_HISTORY, TIME_ZONE, RTD_INSTANCE_NAME FROM")

            ' The built source text becomes the first format argument of the query template, with
            ' invariant culture.
            sql = String.Format(System.Globalization.CultureInfo.InvariantCulture _
              , ServerInfo.Queries.GetRtdTables() _
              , LoadedTables.ToString())

            If Not Connect.ExecuteReader(Of Dictionary(Of String, rdTableConfiguration))(sql, False, AddressOf LoadTableConfigurations, tables) Then
                Return False
            End If
            ' Emptied so the field pass starts from an empty builder instead of appending field
            ' objects after the table objects.
            LoadedTables.Clear()
        End If

        sql = ServerInfo.Queries.GetQueryForRtdFields()
        If Not Connect.ExecuteReader(Of System.Text.StringBuilder)(sql, False, AddressOf LoadConfigurationObjects, LoadedTables) Then
            Return False
        End If
        If LoadedTables.Length > 0 Then
            LoadedTables.Replace("SELECT * FROM" _
              , "SELECT TABLE_SCHEMA, TABLE_NAME, COLUMN_NAME, ORDINAL_POSITION, RTD_FORMULA, IS_PRIMARY_KEY FROM")

            sql = String.Format(System.Globalization.CultureInfo.InvariantCulture _
              , ServerInfo.Queries.GetRtdFields() _
              , LoadedTables.ToString())

            If Not Connect.ExecuteReader(Of Dictionary(Of String, List(Of rdColumn)))(sql, False, AddressOf LoadColumnConfigurations, tableColumns) Then
                Return False
            End If
            LoadedTables.Clear()
        End If
        Return True
    End Function

    ''' <summary>
    ''' Builds the FROM source from rows that carry a schema in column 0 and a name in column 1, or
    ''' only a name when the result has one column. For names A and B, the first row appends q(A).
    ''' The second row inserts "(SELECT * FROM " at the front, then appends a line break, " UNION
    ''' ALL SELECT * FROM " and q(B). The closing ")" is added at the end, so a single row stays a
    ''' bare name.
    ''' </summary>
    Private Sub LoadConfigurationObjects(Of T)(ByVal dataReader As DbDataReader, ByRef context As T)
        Dim Objects As System.Text.StringBuilder = DirectCast(CObj(context), System.Text.StringBuilder)
        Dim i As Integer = 0, FieldCount As Integer = dataReader.FieldCount

        While dataReader.Read()
            ' Rows without a name are skipped and not counted, so i counts only objects actually
            ' appended.
            If FieldCount > 1 AndAlso dataReader.IsDBNull(1) Then
                Continue While
            End If
            If FieldCount = 1 AndAlso dataReader.IsDBNull(0) Then
                Continue While
            End If
            i += 1

            If i = 2 Then
                Objects.Insert(0, "(SELECT * FROM ")
            End If

            If i > 1 Then
                Objects.Append(vbCrLf)
                Objects.Append(" UNION ALL SELECT * FROM ")
            End If

            ' Reached with a null column 0 only when there are two or more columns, and then the
            ' name is qualified without a schema.
            If dataReader.IsDBNull(0) Then
                Objects.Append(ServerInfo.QualifiedName(Nothing, CStr(dataReader.GetValue(1))))
            ElseIf FieldCount = 1 Then
                Objects.Append(ServerInfo.QualifiedName(Nothing, CStr(dataReader.GetValue(0))))
            Else
                Objects.Append(ServerInfo.QualifiedName(CStr(dataReader.GetValue(0)), CStr(dataReader.GetValue(1))))
            End If
        End While

        If i > 1 Then
            Objects.Append(")")
        End If
    End Sub

    ''' <summary>
    ''' Reads seven columns by position: schema, name, load code, history flag, disabled flag, time
    ''' zone and instance name. Entries are keyed by qualified name, and a repeated name replaces
    ''' the earlier entry.
    ''' </summary>
    Friend Sub LoadTableConfigurations(Of T)(ByVal reader As IDataReader, ByRef context As T)
        Dim tables As Dictionary(Of String, rdTableConfiguration) = DirectCast(CObj(context), Dictionary(Of String, rdTableConfiguration))

        While reader.Read()
            Dim Table As New rdTableConfiguration
            Table.TableName = ServerInfo.QualifiedName(DataReaderHelper.GetString(reader, 0), DataReaderHelper.GetString(reader, 1))
            Table.LoadCode = DataReaderHelper.GetString(reader, 2)
            Table.IsHistory = DataReaderHelper.GetBoolean(reader, 3)
            Table.IsDisabled = DataReaderHelper.GetBoolean(reader, 4)
            Table.TimeZone = DataReaderHelper.GetString(reader, 5)
            Table.InstanceName = DataReaderHelper.GetString(reader, 6)
            tables(Table.TableName) = Table
        End While
    End Sub

    ''' <summary>
    ''' Groups rows by qualified table name and appends each column in reader order. A table that is
    ''' already in the dictionary has its list extended, not replaced.
    ''' </summary>
    Friend Sub LoadColumnConfigurations(Of T)(ByVal reader As IDataReader, ByRef context As T)
        Dim tables As Dictionary(Of String, List(Of rdColumn)) = DirectCast(CObj(context), Dictionary(Of String, List(Of rdColumn)))

        Dim columns As List(Of rdColumn) = Nothing
        Dim TableName As String
        While reader.Read()
            TableName = ServerInfo.QualifiedName(DataReaderHelper.GetString(reader, 0), DataReaderHelper.GetString(reader, 1))
            If Not tables.TryGetValue(TableName, columns) Then
                columns = New List(Of rdColumn)
                tables.Add(TableName, columns)
            End If
            Dim Field As New rdColumn
            Field.Name = DataReaderHelper.GetString(reader, 2)
            Field.OrdinalPosition = DataReaderHelper.GetInteger(reader, 3)
            Field.DataType = DataReaderHelper.GetString(reader, 4)
            ' A null in column 4 still leaves DataType as whatever GetString returns for it, but
            ' marks the field as not a table field.
            Field.IsTableField = Not reader.IsDBNull(4)
            Field.IsPrimaryKey = DataReaderHelper.GetBoolean(reader, 5)
            Field.IsIdentity = DataReaderHelper.GetBoolean(reader, 6)
            Field.IsNullable = DataReaderHelper.GetBoolean(reader, 7)
            Field.Formula = DataReaderHelper.GetString(reader, 8)
            Field.IsDisabled = DataReaderHelper.GetBoolean(reader, 9)
            ' The position in the table's list, so the first column read for each table gets 0.
            Field.Index = columns.Count
            columns.Add(Field)
        End While
    End Sub
End Class
