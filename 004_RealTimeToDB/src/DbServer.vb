Imports System.Globalization

''' <summary>
''' What the program needs to know about one database engine: how it quotes names and the four
''' configuration queries it runs (resources named after the engine's prefix).
''' </summary>
Friend Class DbServer
    Friend ReadOnly Property ServerType As DbServerType
    ''' <summary>
    ''' Quotes one name. Examples: [{0}], `{0}`, "{0}".
    ''' </summary>
    Friend ReadOnly Property ObjectNameFormat As String
    Friend ReadOnly Property Queries As DbQueries

    Private Sub New(ByVal serverType As DbServerType, ByVal objectNameFormat As String, ByVal prefix As String)
        Me.ServerType = serverType
        Me.ObjectNameFormat = objectNameFormat
        Me.Queries = New DbQueries(prefix)
    End Sub

    ''' <summary>
    ''' Returns Nothing for NotInitialized and Unknown.
    ''' </summary>
    Friend Shared Function GetServer(ByVal serverType As DbServerType) As DbServer
        Select Case serverType
            Case DbServerType.SqlServer
                Return New DbServer(serverType, "[{0}]", "Sql")
            Case DbServerType.SqlServerCE
                Return New DbServer(serverType, "[{0}]", "SqlCe")
            Case DbServerType.Oracle
                Return New DbServer(serverType, """{0}""", "Ora")
            Case DbServerType.DB2
                Return New DbServer(serverType, """{0}""", "Db2")
            Case DbServerType.MySql
                Return New DbServer(serverType, "`{0}`", "MySql")
            Case DbServerType.NuoDB
                Return New DbServer(serverType, """{0}""", "NuoDb")
        End Select
        Return Nothing
    End Function

    ''' <summary>
    ''' Quoted schema and name joined by a dot, or the quoted name alone when the schema is empty.
    ''' Example for MySql: `rtd`.`quotes`.
    ''' </summary>
    Friend Function QualifiedName(ByVal schema As String, ByVal name As String) As String
        Dim quotedName As String = String.Format(CultureInfo.InvariantCulture, ObjectNameFormat, name)
        If String.IsNullOrEmpty(schema) Then Return quotedName
        Return String.Format(CultureInfo.InvariantCulture, ObjectNameFormat, schema) & "." & quotedName
    End Function

    ''' <summary>
    ''' The configuration queries of one engine, read from the resources &lt;Prefix&gt;GetQueryForRtdTables
    ''' and so on.
    ''' </summary>
    Friend Class DbQueries
        Private ReadOnly Prefix As String

        Friend Sub New(ByVal prefix As String)
            Me.Prefix = prefix
        End Sub

        Private Function Query(ByVal name As String) As String
            Return My.Resources.ResourceManager.GetString(Prefix & name, My.Resources.Culture)
        End Function

        Friend Function GetQueryForRtdTables() As String
            Return Query("GetQueryForRtdTables")
        End Function

        Friend Function GetRtdTables() As String
            Return Query("GetRtdTables")
        End Function

        Friend Function GetQueryForRtdFields() As String
            Return Query("GetQueryForRtdFields")
        End Function

        Friend Function GetRtdFields() As String
            Return Query("GetRtdFields")
        End Function
    End Class
End Class
