Imports System.Globalization

''' <summary>
''' Reads configuration values whatever numeric or text type the engine returns them as.
''' </summary>
Friend NotInheritable Class DataReaderHelper
    Private Sub New()
    End Sub

    ''' <summary>
    ''' NULL gives Nothing.
    ''' </summary>
    Friend Shared Function GetString(ByVal reader As IDataReader, ByVal i As Integer) As String
        If reader.IsDBNull(i) Then Return Nothing
        Return Convert.ToString(reader.GetValue(i), CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' NULL gives False; any non-zero number gives True.
    ''' </summary>
    Friend Shared Function GetBoolean(ByVal reader As IDataReader, ByVal i As Integer) As Boolean
        If reader.IsDBNull(i) Then Return False
        Return Convert.ToBoolean(reader.GetValue(i), CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' NULL gives 0.
    ''' </summary>
    Friend Shared Function GetInteger(ByVal reader As IDataReader, ByVal i As Integer) As Integer
        If reader.IsDBNull(i) Then Return 0
        Return Convert.ToInt32(reader.GetValue(i), CultureInfo.InvariantCulture)
    End Function
End Class
