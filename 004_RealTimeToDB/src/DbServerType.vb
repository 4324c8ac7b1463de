''' <summary>
''' Database engines the program knows: each has its configuration queries in the resources and
''' its own key violation test in rdTable.
''' </summary>
Friend Enum DbServerType
    NotInitialized
    Unknown
    SqlServer
    SqlServerCE
    Oracle
    DB2
    MySql
    NuoDB
End Enum
