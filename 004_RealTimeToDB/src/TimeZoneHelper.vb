Imports System.Globalization
Imports System.Text.RegularExpressions

''' <summary>
''' Time zones of the table configuration (TIME_ZONE).
''' </summary>
Friend NotInheritable Class TimeZoneHelper
    Private Sub New()
    End Sub

    ''' <summary>
    ''' An empty text gives the local zone. Otherwise the text is a time zone id of the system
    ''' ("Eastern Standard Time", "America/New_York") or a UTC offset ("+03:00", "UTC-5", "GMT+5:30").
    ''' False for any other text.
    ''' </summary>
    Friend Shared Function ParseToTimeZoneInfo(ByVal text As String, ByRef zone As TimeZoneInfo) As Boolean
        If String.IsNullOrWhiteSpace(text) Then
            zone = TimeZoneInfo.Local
            Return True
        End If
        text = text.Trim()
        Try
            zone = TimeZoneInfo.FindSystemTimeZoneById(text)
            Return True
        Catch ex As TimeZoneNotFoundException
        Catch ex As InvalidTimeZoneException
        End Try
        Dim m As Match = Regex.Match(text, "^(?:UTC|GMT)?\s*([+-])\s*(\d{1,2})(?::?(\d{2}))?$", RegexOptions.IgnoreCase)
        If Not m.Success Then Return False
        Dim offset As New TimeSpan(Integer.Parse(m.Groups(2).Value, CultureInfo.InvariantCulture), If(m.Groups(3).Success, Integer.Parse(m.Groups(3).Value, CultureInfo.InvariantCulture), 0), 0)
        If m.Groups(1).Value = "-" Then offset = offset.Negate()
        If offset.Duration() > TimeSpan.FromHours(14) Then Return False
        zone = TimeZoneInfo.CreateCustomTimeZone(text, offset, text, text)
        Return True
    End Function
End Class
