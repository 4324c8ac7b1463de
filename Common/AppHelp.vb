Imports System.Globalization

''' <summary>
''' The application's help file: &lt;baseName&gt;.&lt;culture&gt;.chm, &lt;baseName&gt;.&lt;language&gt;.chm or
''' &lt;baseName&gt;.chm in the given folder.
''' </summary>
Friend NotInheritable Class AppHelp
    Private Sub New()
    End Sub

    ''' <summary>
    ''' This is set by Load. It stays Nothing until Load runs or when no help file exists, and
    ''' ShowHelp checks for that.
    ''' </summary>
    Private Shared _HelpFile As String

    Friend Shared Sub Load(ByVal directory As String, ByVal baseName As String, ByVal culture As CultureInfo)
        _HelpFile = FindHelpFile(directory, baseName, culture)
    End Sub

    ''' <summary>
    ''' Nothing when there is no help file.
    ''' </summary>
    Friend Shared Function FindHelpFile(ByVal directory As String, ByVal baseName As String, ByVal culture As CultureInfo) As String
        ' The most specific name is tried first. For example, base "RealTimeToDB" with culture
        ' de-DE tries RealTimeToDB.de-DE.chm, then RealTimeToDB.de.chm, then RealTimeToDB.chm, and
        ' the first one that exists wins.
        Dim names As New List(Of String)
        ' With no culture, only the plain base name is tried.
        If culture IsNot Nothing Then
            names.Add(baseName & "." & culture.Name & ".chm")
            names.Add(baseName & "." & culture.TwoLetterISOLanguageName & ".chm")
        End If
        names.Add(baseName & ".chm")
        For Each name As String In names
            Dim fileName As String = IO.Path.Combine(directory, name)
            If IO.File.Exists(fileName) Then Return fileName
        Next
        Return Nothing
    End Function

    Friend Shared Sub ShowHelp(ByVal parent As Control, ByVal command As HelpNavigator, ByVal parameter As Object)
        ' Without a help file, the user gets an information message instead of an attempt to open
        ' a missing file.
        If _HelpFile Is Nothing Then
            MessageBox.Show(parent, "Help file not found.", Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Information)
        Else
            Help.ShowHelp(parent, _HelpFile, command, parameter)
        End If
    End Sub
End Class
