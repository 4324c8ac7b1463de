Imports System.Data.Common

''' <summary>
''' Reads the server and database names from a connection string.
''' </summary>
Friend NotInheritable Class DbNameHelper
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Data Source, Server or Host. For SQL Server CE this is the .sdf file path.
    ''' </summary>
    Friend Shared Function GetServer(ByVal connectionString As String) As String
        Return GetValue(connectionString, "Data Source", "Server", "Host")
    End Function

    ''' <summary>
    ''' Initial Catalog or Database.
    ''' </summary>
    Friend Shared Function GetDatabase(ByVal connectionString As String) As String
        Return GetValue(connectionString, "Initial Catalog", "Database")
    End Function

    ''' <summary>
    ''' The first key present wins. A missing key or an unreadable string gives an empty string.
    ''' </summary>
    Private Shared Function GetValue(ByVal connectionString As String, ByVal ParamArray keys() As String) As String
        Dim builder As New DbConnectionStringBuilder
        Try
            builder.ConnectionString = connectionString
        Catch ex As ArgumentException
            Return ""
        End Try
        Dim value As Object = Nothing
        For Each key As String In keys
            If builder.TryGetValue(key, value) Then Return CStr(value)
        Next
        Return ""
    End Function
End Class
