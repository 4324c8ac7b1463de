Imports System.Globalization
Imports System.Reflection
Imports System.Text

''' <summary>
''' Splits the command line into positional parameters and options. Index 0 is the program, index 1
''' the mode. An option is "/Name", "/Name:value" or "/Name=value", where Name is made of letters and
''' digits only; any other argument, such as the path /tmp/x.csv, is positional. An option sets the
''' public writable property of that name (any letter case); "/Name" alone sets a Boolean to True.
''' </summary>
Friend MustInherit Class CommandLine

  Private ReadOnly _Parameters As New List(Of String)
  Private ReadOnly _UnknownOptions As New List(Of String)

  Public ReadOnly Property Parameters As IList(Of String)
    Get
      Return _Parameters
    End Get
  End Property

  Public ReadOnly Property Count As Integer
    Get
      Return _Parameters.Count
    End Get
  End Property

  ''' <summary>
  ''' Nothing past the last parameter.
  ''' </summary>
  Default Public ReadOnly Property Item(ByVal index As Integer) As String
    Get
      If index < 0 OrElse index >= _Parameters.Count Then Return Nothing
      Return _Parameters(index)
    End Get
  End Property

  Public Function Parameter(ByVal index As Integer) As String
    Return Me(index)
  End Function

  Public ReadOnly Property UnknownOptions As IEnumerable(Of String)
    Get
      Return _UnknownOptions
    End Get
  End Property

  Protected Sub ParseCommandLine(ByVal args() As String)
    For Each arg As String In args
      Dim name As String = Nothing
      Dim value As String = Nothing
      If _Parameters.Count > 0 AndAlso arg.Length > 1 AndAlso arg.StartsWith("/", StringComparison.Ordinal) Then
        Dim i As Integer = arg.IndexOfAny({":"c, "="c})
        name = If(i < 0, arg.Substring(1), arg.Substring(1, i - 1))
        If i >= 0 Then value = arg.Substring(i + 1)
        If name.Length = 0 OrElse Not name.All(AddressOf Char.IsLetterOrDigit) Then name = Nothing
      End If
      If name Is Nothing Then
        _Parameters.Add(arg)
      ElseIf Not SetOption(name, value) Then
        _UnknownOptions.Add(arg)
      End If
    Next
    ' The mode is the first parameter after the program, by its name in Modes.
    Dim modeProperty As PropertyInfo = Me.GetType().GetProperty("Mode")
    Dim modeName As String = Me(1)
    If modeProperty IsNot Nothing AndAlso Not String.IsNullOrEmpty(modeName) AndAlso
       [Enum].GetNames(modeProperty.PropertyType).Contains(modeName, StringComparer.OrdinalIgnoreCase) Then
      modeProperty.SetValue(Me, [Enum].Parse(modeProperty.PropertyType, modeName, True), Nothing)
    End If
  End Sub

  ''' <summary>
  ''' False when no String, Integer or Boolean property takes the name, or the value does not convert.
  ''' </summary>
  Private Function SetOption(ByVal name As String, ByVal value As String) As Boolean
    Dim p As PropertyInfo = Me.GetType().GetProperty(name, BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.IgnoreCase)
    If p Is Nothing OrElse Not p.CanWrite Then Return False
    Dim result As Object
    If p.PropertyType Is GetType(String) Then
      result = value
    ElseIf p.PropertyType Is GetType(Boolean) Then
      Dim b As Boolean = True
      If value IsNot Nothing AndAlso Not Boolean.TryParse(value, b) Then Return False
      result = b
    ElseIf p.PropertyType Is GetType(Integer) Then
      Dim n As Integer
      If Not Integer.TryParse(value, NumberStyles.Integer, CultureInfo.InvariantCulture, n) Then Return False
      result = n
    Else
      Return False
    End If
    Try
      p.SetValue(Me, result, Nothing)
    Catch ex As TargetInvocationException
      Throw ex.InnerException
    End Try
    Return True
  End Function

  Public Function MinParamCount() As Integer
    Dim a As ParameterCountAttribute = GetModeParameterCount()
    Return If(a Is Nothing, 0, a.MinCount)
  End Function

  Public Function MaxParamCount() As Integer
    Dim a As ParameterCountAttribute = GetModeParameterCount()
    Return If(a Is Nothing, 0, a.MaxCount)
  End Function

  Private Function GetModeParameterCount() As ParameterCountAttribute
    Dim mode As Object = CallByName(Me, "Mode", CallType.Get)
    Dim field As FieldInfo = mode.GetType().GetField(mode.ToString())
    Return If(field Is Nothing, Nothing, CType(Attribute.GetCustomAttribute(field, GetType(ParameterCountAttribute)), ParameterCountAttribute))
  End Function

  ''' <summary>
  ''' Without an encoding the file's byte order mark decides, else UTF-8.
  ''' </summary>
  Public Shared Function ReadAllText(ByVal fileName As String, ByVal encoding As Encoding) As String
    If encoding Is Nothing Then Return IO.File.ReadAllText(fileName)
    Return IO.File.ReadAllText(fileName, encoding)
  End Function

  ''' <summary>
  ''' As AppendAllText, into a new file.
  ''' </summary>
  Public Shared Sub WriteAllText(ByVal fileName As String, ByVal text As String, ByVal encoding As Encoding)
    If Not String.IsNullOrEmpty(fileName) Then IO.File.Delete(fileName)
    AppendAllText(fileName, text, encoding)
  End Sub

  ''' <summary>
  ''' Without a file name the text goes to the console; without an encoding it is written as UTF-8.
  ''' </summary>
  Public Shared Sub AppendAllText(ByVal fileName As String, ByVal text As String, ByVal encoding As Encoding)
    If String.IsNullOrEmpty(fileName) Then
      Console.Write(text)
    ElseIf encoding Is Nothing Then
      IO.File.AppendAllText(fileName, text)
    Else
      IO.File.AppendAllText(fileName, text, encoding)
    End If
  End Sub

  ''' <summary>
  ''' The output name as given; when it is empty, the input name with the extension .csv (a.csv gives
  ''' a.csv.csv); a "*" in it stands for the input name without its extension (for example out/*.csv).
  ''' Without an input name the output name stays as given, so with neither the CSV goes to the console.
  ''' </summary>
  Public Shared Function GetOutputFileName(ByVal inputFileName As String, ByVal outputFileName As String) As String
    If String.IsNullOrEmpty(inputFileName) Then Return outputFileName
    If String.IsNullOrEmpty(outputFileName) Then
      outputFileName = IO.Path.ChangeExtension(inputFileName, ".csv")
      Return If(String.Equals(outputFileName, inputFileName, StringComparison.OrdinalIgnoreCase), inputFileName & ".csv", outputFileName)
    End If
    If outputFileName.Contains("*") Then Return outputFileName.Replace("*", IO.Path.GetFileNameWithoutExtension(inputFileName))
    Return outputFileName
  End Function

  ''' <summary>
  ''' Deletes the log file in the current folder, where the trace listener of gwebcmd.exe.config
  ''' writes it under Mono.
  ''' </summary>
  Public Shared Sub DeleteLogFile(ByVal name As String)
    If IO.File.Exists(name) Then IO.File.Delete(name)
  End Sub

  Public Shared Function FindHelpFile(ByVal directory As String, ByVal baseName As String, ByVal culture As CultureInfo) As String
    Return AppHelp.FindHelpFile(directory, baseName, culture)
  End Function

  ''' <summary>
  ''' Opens the file with the program the system associates with it.
  ''' </summary>
  Public Shared Sub StartProcess(ByVal fileName As String, ByVal arguments As String)
    Process.Start(New ProcessStartInfo(fileName, arguments) With {.UseShellExecute = True})
  End Sub

End Class
