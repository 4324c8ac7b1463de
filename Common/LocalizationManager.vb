Imports System.Globalization

''' <summary>
''' Translates English texts by the file &lt;Path&gt;\&lt;prefix&gt;&lt;culture&gt;.txt (the culture's
''' full name, then its language), one "English text=translation" a line. Without a translation
''' the English text is used.
''' </summary>
Friend NotInheritable Class LocalizationManager
    Private Sub New()
    End Sub

    Private Shared ReadOnly Texts As New Dictionary(Of String, String)

    Friend Shared Property Path As String

    Friend Shared Sub Load(ByVal prefix As String, ByVal culture As CultureInfo)
        SyncLock Texts
            Texts.Clear()
            If String.IsNullOrEmpty(Path) OrElse culture Is Nothing Then Return
            For Each name As String In New String() {culture.Name, culture.TwoLetterISOLanguageName}
                Dim fileName As String = IO.Path.Combine(Path, prefix & name & ".txt")
                If name.Length = 0 OrElse Not IO.File.Exists(fileName) Then Continue For
                For Each line As String In IO.File.ReadAllLines(fileName, Text.Encoding.UTF8)
                    Dim i As Integer = line.IndexOf("="c)
                    If i > 0 Then Texts(line.Substring(0, i)) = line.Substring(i + 1)
                Next
                Return
            Next
        End SyncLock
    End Sub

    ''' <summary>
    ''' The translation of text (\r\n written as in the source stands for a line break), formatted
    ''' with args when there are any.
    ''' </summary>
    Friend Shared Function GetString(ByVal text As String, ByVal ParamArray args() As Object) As String
        Dim result As String = Nothing
        SyncLock Texts
            If text Is Nothing OrElse Not Texts.TryGetValue(text, result) Then result = text
        End SyncLock
        If result Is Nothing Then Return Nothing
        result = result.Replace("\r\n", vbCrLf)
        If args Is Nothing OrElse args.Length = 0 Then Return result
        Return String.Format(CultureInfo.CurrentCulture, result, args)
    End Function
End Class
