Imports System.Data.Common

''' <summary>
''' Runs SQL through the ADO.NET provider named in the connection string entry. The provider is
''' resolved with DbProviderFactories, so it must be registered in machine.config or in the
''' system.data section of the program's configuration file.
''' </summary>
Friend Class dbConnect
    Friend Delegate Sub ReaderAction(Of T)(ByVal reader As DbDataReader, ByRef context As T)
    Friend Delegate Sub CommandAction(Of T)(ByVal command As DbCommand, ByRef context As T)

    ''' <summary>
    ''' Seconds; -1 keeps the provider default.
    ''' </summary>
    Friend Shared Property ConnectionTimeout As Integer = -1
    Friend Shared Property CommandTimeout As Integer = -1

    Friend ReadOnly Property ProviderName As String
    Friend ReadOnly Property ConnectionString As String
    ''' <summary>
    ''' The error of the last Execute call, Nothing after a successful one.
    ''' </summary>
    Friend Property LastMessage As String
    ''' <summary>
    ''' Parameter placeholder in SQL text. Example: @P{0} gives @P0, @P1, ...
    ''' </summary>
    Friend ReadOnly Property ParameterNameFormat As String

    Friend Sub New(ByVal providerName As String, ByVal connectionString As String)
        Me.ProviderName = providerName
        Me.ConnectionString = connectionString
        Select Case DbServerFinder.GetServerType(providerName, connectionString)
            Case DbServerType.Oracle
                ParameterNameFormat = ":P{0}"
            Case DbServerType.NuoDB
                ParameterNameFormat = "?"
            Case Else
                ParameterNameFormat = "@P{0}"
        End Select
    End Sub

    ''' <summary>
    ''' Replaces |DataDirectory| with the application domain's DataDirectory, or with the
    ''' application folder when none is set.
    ''' </summary>
    Friend Shared Function ExpandConnectionString(ByVal connectionString As String) As String
        If connectionString Is Nothing Then Return Nothing
        Dim dataDirectory As String = TryCast(AppDomain.CurrentDomain.GetData("DataDirectory"), String)
        If String.IsNullOrEmpty(dataDirectory) Then dataDirectory = AppDomain.CurrentDomain.BaseDirectory
        Return connectionString.Replace("|DataDirectory|", dataDirectory.TrimEnd("\"c, "/"c) & IO.Path.DirectorySeparatorChar)
    End Function

    ''' <summary>
    ''' A new command on the same connection and transaction, for the same context.
    ''' </summary>
    Friend Shared Function CloneCommand(ByVal command As DbCommand) As DbCommand
        Dim clone As DbCommand = command.Connection.CreateCommand()
        clone.Transaction = command.Transaction
        clone.CommandTimeout = command.CommandTimeout
        Return clone
    End Function

    ''' <summary>
    ''' Opens a connection, runs the query and hands the reader to action. Errors give False and
    ''' LastMessage.
    ''' </summary>
    Friend Function ExecuteReader(Of T)(ByVal sql As String, ByVal flag As Boolean, ByVal action As ReaderAction(Of T), ByRef context As T) As Boolean
        Return ExecuteCommand(sql, flag, Sub(command As DbCommand, ByRef value As T)
                                             Using reader As DbDataReader = command.ExecuteReader()
                                                 action(reader, value)
                                             End Using
                                         End Sub, context)
    End Function

    ''' <summary>
    ''' Opens a connection and hands action a command with the given text, which action fills
    ''' with parameters and runs as often as it needs. Errors give False and LastMessage.
    ''' </summary>
    Friend Function ExecuteCommand(Of T)(ByVal sql As String, ByVal flag As Boolean, ByVal action As CommandAction(Of T), ByRef context As T) As Boolean
        Dim value As T = context
        Dim result As Boolean = Execute(sql, Sub(command As DbCommand) action(command, value))
        context = value
        Return result
    End Function

    Private Function Execute(ByVal sql As String, ByVal action As Action(Of DbCommand)) As Boolean
        LastMessage = Nothing
        Try
            Dim factory As DbProviderFactory = DbProviderFactories.GetFactory(ProviderName)
            Using connection As DbConnection = factory.CreateConnection()
                Dim builder As DbConnectionStringBuilder = If(factory.CreateConnectionStringBuilder(), New DbConnectionStringBuilder())
                builder.ConnectionString = ExpandConnectionString(ConnectionString)
                If ConnectionTimeout >= 0 Then builder("Connection Timeout") = ConnectionTimeout
                connection.ConnectionString = builder.ConnectionString
                connection.Open()
                Using command As DbCommand = connection.CreateCommand()
                    command.CommandText = sql
                    If CommandTimeout >= 0 Then command.CommandTimeout = CommandTimeout
                    action(command)
                End Using
            End Using
            Return True
        Catch ex As Exception
            LastMessage = ex.Message
            Return False
        End Try
    End Function
End Class
