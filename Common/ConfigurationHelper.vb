Imports System.Configuration
Imports System.Globalization

''' <summary>
''' Reads &lt;appSettings&gt; values. A missing, empty or unparsable value gives the default.
''' </summary>
Friend NotInheritable Class ConfigurationHelper
    Private Sub New()
    End Sub

    ''' <summary>
    ''' This overload reads from a given Configuration object, while the overloads without one read
    ''' the application's own config through ConfigurationManager.
    ''' </summary>
    Friend Shared Function GetAppSettingsString(ByVal config As Configuration, ByVal key As String, ByVal defaultValue As String) As String
        Dim element As KeyValueConfigurationElement = config.AppSettings.Settings(key)
        ' An empty value is treated the same as a missing key.
        If element Is Nothing OrElse String.IsNullOrEmpty(element.Value) Then Return defaultValue
        Return element.Value
    End Function

    Friend Shared Function GetAppSettingsBoolean(ByVal config As Configuration, ByVal key As String, ByVal defaultValue As Boolean) As Boolean
        ' Nothing is passed as the default so that ToBoolean sees a missing value and applies the
        ' caller's default itself.
        Return ToBoolean(GetAppSettingsString(config, key, Nothing), defaultValue)
    End Function

    Friend Shared Function GetAppSettingsString(ByVal key As String, ByVal defaultValue As String) As String
        Dim value As String = ConfigurationManager.AppSettings(key)
        If String.IsNullOrEmpty(value) Then Return defaultValue
        Return value
    End Function

    Friend Shared Function GetAppSettingsBoolean(ByVal key As String, ByVal defaultValue As Boolean) As Boolean
        Return ToBoolean(GetAppSettingsString(key, Nothing), defaultValue)
    End Function

    Friend Shared Function GetAppSettingsInteger(ByVal key As String, ByVal defaultValue As Integer) As Integer
        Dim result As Integer
        ' Parsing uses the invariant culture. For example, " -42 " gives -42, while "1,000" or
        ' "abc" fail and return the default.
        If Integer.TryParse(GetAppSettingsString(key, Nothing), NumberStyles.Integer, CultureInfo.InvariantCulture, result) Then Return result
        Return defaultValue
    End Function

    ''' <summary>
    ''' The "appCulture" setting, or the current culture when it is missing or unknown.
    ''' </summary>
    Friend Shared Function GetAppCulture() As CultureInfo
        Dim name As String = GetAppSettingsString("appCulture", Nothing)
        If String.IsNullOrEmpty(name) Then Return CultureInfo.CurrentCulture
        Try
            Return CultureInfo.GetCultureInfo(name)
        Catch ex As CultureNotFoundException
            Return CultureInfo.CurrentCulture
        End Try
    End Function

    ''' <summary>
    ''' Boolean.TryParse accepts "True" or "false" in any case. Failing that, an integer is read as
    ''' nonzero-is-true: "2" gives True, "0" gives False, and "yes" gives the default.
    ''' </summary>
    Private Shared Function ToBoolean(ByVal value As String, ByVal defaultValue As Boolean) As Boolean
        If String.IsNullOrEmpty(value) Then Return defaultValue
        Dim result As Boolean
        If Boolean.TryParse(value, result) Then Return result
        Dim number As Integer
        If Integer.TryParse(value, number) Then Return number <> 0
        Return defaultValue
    End Function
End Class
