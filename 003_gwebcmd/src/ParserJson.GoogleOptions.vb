Imports Newtonsoft.Json.Linq

Partial Friend NotInheritable Class ParserJson

    ''' <summary>
    ''' Reads a Google Finance option chain ({expiry:{y,m,d}, expirations:[{y,m,d}, ...], ...}):
    ''' nextDate becomes the expiry of this page and currentDate gets every listed expiry. Missing
    ''' members leave them unchanged.
    ''' </summary>
    Friend Shared Sub GetGoogleOptionsDates(ByVal text As String, ByRef nextDate As Date, ByVal currentDate As List(Of Date))
        Dim chain As JObject = JObject.Parse(text)
        If chain("expiry") IsNot Nothing Then nextDate = ToDate(chain("expiry"))
        If chain("expirations") IsNot Nothing Then
            For Each expiration As JToken In chain("expirations")
                currentDate.Add(ToDate(expiration))
            Next
        End If
    End Sub

    Private Shared Function ToDate(ByVal token As JToken) As Date
        Return New Date(CInt(token("y")), CInt(token("m")), CInt(token("d")))
    End Function

End Class
