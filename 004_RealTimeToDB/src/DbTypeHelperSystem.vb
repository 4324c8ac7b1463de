''' <summary>
''' Maps the .NET type names a data reader reports for its columns to parameter DbType values.
''' </summary>
Friend Class DbTypeHelperSystem
    Private Shared ReadOnly DbTypes As New Dictionary(Of String, DbType) From {
        {"System.Boolean", DbType.Boolean}, {"System.Byte", DbType.Byte}, {"System.SByte", DbType.SByte},
        {"System.Int16", DbType.Int16}, {"System.Int32", DbType.Int32}, {"System.Int64", DbType.Int64},
        {"System.UInt16", DbType.UInt16}, {"System.UInt32", DbType.UInt32}, {"System.UInt64", DbType.UInt64},
        {"System.Single", DbType.Single}, {"System.Double", DbType.Double}, {"System.Decimal", DbType.Decimal},
        {"System.DateTime", DbType.DateTime}, {"System.DateTimeOffset", DbType.DateTimeOffset},
        {"System.TimeSpan", DbType.Time}, {"System.String", DbType.String}, {"System.Guid", DbType.Guid},
        {"System.Byte[]", DbType.Binary}}

    ''' <summary>
    ''' An unknown or empty name gives DbType.Object.
    ''' </summary>
    Friend Function GetDbType(ByVal typeName As String) As DbType
        Dim result As DbType
        If typeName IsNot Nothing AndAlso DbTypes.TryGetValue(typeName, result) Then Return result
        Return DbType.Object
    End Function
End Class
