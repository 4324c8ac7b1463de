''' <summary>
''' Finds the engine of a connection string entry from its provider invariant name.
''' </summary>
Friend NotInheritable Class DbServerFinder
    Private Sub New()
    End Sub

    ''' <summary>
    ''' An empty provider gives NotInitialized and an unknown one Unknown. Example:
    ''' "MySqlConnector" and "MySql.Data.MySqlClient" both give MySql.
    ''' </summary>
    Friend Shared Function GetServerType(ByVal providerName As String, ByVal connectionString As String) As DbServerType
        If String.IsNullOrEmpty(providerName) Then Return DbServerType.NotInitialized
        Dim provider As String = providerName.ToUpperInvariant()
        If provider.StartsWith("SYSTEM.DATA.SQLSERVERCE", StringComparison.Ordinal) Then Return DbServerType.SqlServerCE
        If provider.EndsWith(".SQLCLIENT", StringComparison.Ordinal) Then Return DbServerType.SqlServer
        If provider.Contains("ORACLE") Then Return DbServerType.Oracle
        If provider.StartsWith("IBM.DATA.DB2", StringComparison.Ordinal) Then Return DbServerType.DB2
        If provider.Contains("MYSQL") Then Return DbServerType.MySql
        If provider.StartsWith("NUODB", StringComparison.Ordinal) Then Return DbServerType.NuoDB
        Return DbServerType.Unknown
    End Function
End Class
