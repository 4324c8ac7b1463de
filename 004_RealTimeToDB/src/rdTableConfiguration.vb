''' <summary>
''' One table's row of the table configuration (rdDatabase.LoadTableConfigurations).
''' </summary>
Friend Class rdTableConfiguration
    Friend Property TableName As String
    Friend Property LoadCode As String
    Friend Property IsHistory As Boolean
    Friend Property IsDisabled As Boolean
    Friend Property TimeZone As String
    Friend Property InstanceName As String

    ''' <summary>
    ''' The table name for messages, without quoting characters: [dbo].[Prices] gives dbo.Prices.
    ''' </summary>
    Friend ReadOnly Property Table As String
        Get
            Return TableName.Replace("""", "").Replace("[", "").Replace("]", "").Replace("`", "")
        End Get
    End Property
End Class
