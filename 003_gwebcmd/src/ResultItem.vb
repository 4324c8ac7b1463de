''' <summary>
''' Holds one parsed search result and formats it as a delimited row. ToCsv writes AdWordsPosition
''' and Position unquoted. It then writes Title, Url, DisplayUrl and Description, each wrapped in
''' double quotes with embedded quotes doubled. A null value gives an empty quoted field, and
''' Description also has CRLF pairs turned into spaces. The field order matches the header written
''' by PrintFile.
''' </summary>
Friend Class ResultItem
    Public Property AdWordsPosition As String
    Public Property Position As Integer
    Public Property WebsiteUrl As String
    Public Property Url As String
    Public Property DisplayUrl As String
    Public Property Title As String
    Public Property Description As String

    Public Function ToCsv(separator As Char) As String
        Dim sb As System.Text.StringBuilder

        Dim mark As Char = """"c

        sb = New System.Text.StringBuilder()
        sb.Append(AdWordsPosition)
        sb.Append(separator)
        sb.Append(Position)
        sb.Append(separator)
        sb.Append(mark)
        If Title IsNot Nothing Then
            sb.Append(Title.Replace("""", """"""))
        End If
        sb.Append(mark)
        sb.Append(separator)
        sb.Append(mark)
        If Url IsNot Nothing Then
            sb.Append(Url.Replace("""", """"""))
        End If
        sb.Append(mark)
        sb.Append(separator)
        sb.Append(mark)
        If DisplayUrl IsNot Nothing Then
            sb.Append(DisplayUrl.Replace("""", """"""))
        End If
        sb.Append(mark)
        sb.Append(separator)
        sb.Append(mark)
        If Description IsNot Nothing Then
            sb.Append(Description.Replace("""", """""").Replace(vbCrLf, " "))
        End If
        sb.Append(mark)
        Return sb.ToString()
    End Function
End Class
