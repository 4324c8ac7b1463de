' Command-line entry point that checks the arguments, picks a mode, and runs one web, browser,
' text, CSV or HTML-cleaning operation through the WebCmd and IeCmd classes. Main first lets
' CanContinue reject bad input or show help. Sleep and PrintIeText then run and return at once.
' The other modes first load HTML cleaner settings and echo flags into shared static properties,
' then dispatch. The exit code is 0 on success, 1 after help, 2 for bad arguments and 3 when an
' exception is caught.
Imports System.Globalization
Imports System.Configuration

Friend Class gwebcmd

  ''' <summary>
  ''' Builds a new formatter on each call by copying every CSV-related option from the parsed
  ''' command line, so each CSV mode gets its own formatter.
  ''' </summary>
  Private Shared Function GetCsvFormatter(ByVal parameters As CommandLineParameters) As OutputCsvFormatter
    Dim formatter As OutputCsvFormatter = New OutputCsvFormatter()
    formatter.Separator = parameters.Separator
    formatter.QuoteChar = parameters.QuoteChar
    formatter.EscapeChar = parameters.EscapeChar
    formatter.DateTimeFormat = parameters.DateTimeFormat
    formatter.NoHeaders = parameters.NoHeaders
    formatter.AddRowNum = parameters.AddRowNum
    formatter.Append = parameters.Append
    formatter.Add = parameters.Add
    formatter.RequiredColumns = parameters.RequiredColumns
    Return formatter
  End Function

  Private Shared Sub LoadHtmlCleanerSettings(ByVal parameters As CommandLineParameters)
    If Not parameters.CleanHtml Then Exit Sub 'don't load settings if not needed
    WebDataClient.CleanHtml = parameters.CleanHtml
    IeCmd.CleanHtml = parameters.CleanHtml

    Dim tSingleTags, tAutoCorrectedTags, tNewLineTags, tCutTags, tCutAttributes, tCutIDs As String
    Dim tCutComments As Boolean
    ' Settings come from the application's exe configuration file; a missing key yields Nothing,
    ' or False for CutComments.
    Dim config As Configuration = ConfigurationManager.OpenExeConfiguration(ConfigurationUserLevel.None)

    tSingleTags = ConfigurationHelper.GetAppSettingsString(config, "SingleTags", Nothing)
    tAutoCorrectedTags = ConfigurationHelper.GetAppSettingsString(config, "AutoCorrectedTags", Nothing)
    tNewLineTags = ConfigurationHelper.GetAppSettingsString(config, "NewLineTags", Nothing)
    tCutTags = ConfigurationHelper.GetAppSettingsString(config, "CutTags", Nothing)
    tCutAttributes = ConfigurationHelper.GetAppSettingsString(config, "CutAttributes", Nothing)
    tCutIDs = ConfigurationHelper.GetAppSettingsString(config, "CutIDs", Nothing)
    tCutComments = ConfigurationHelper.GetAppSettingsBoolean(config, "CutComments", False)

    HtmlCleaner.CutComments = tCutComments
    ' SingleTags and NewLineTags come only from the config file, and an empty value leaves the
    ' cleaner's current setting unchanged.
    If Not String.IsNullOrEmpty(tSingleTags) Then HtmlCleaner.SetSingleTags(tSingleTags)
    If Not String.IsNullOrEmpty(tNewLineTags) Then HtmlCleaner.SetNewLineTags(tNewLineTags)
    ' For auto-corrected tags, cut tags, cut attributes and cut IDs, a non-empty command-line
    ' value overrides the config file, and the config value is used only as a fallback.
    If Not String.IsNullOrEmpty(parameters.AutoCorrectedTags) Then
      HtmlCleaner.SetAutoCorrectedTags(parameters.AutoCorrectedTags)
    ElseIf Not String.IsNullOrEmpty(tAutoCorrectedTags) Then
      HtmlCleaner.SetAutoCorrectedTags(tAutoCorrectedTags)
    End If

    If Not String.IsNullOrEmpty(parameters.CutTags) Then
      HtmlCleaner.SetCutTags(parameters.CutTags)
    ElseIf Not String.IsNullOrEmpty(tCutTags) Then
      HtmlCleaner.SetCutTags(tCutTags)
    End If

    If Not String.IsNullOrEmpty(parameters.CutAttributes) Then
      HtmlCleaner.SetCutAttributes(parameters.CutAttributes)
    ElseIf Not String.IsNullOrEmpty(tCutAttributes) Then
      HtmlCleaner.SetCutAttributes(tCutAttributes)
    End If

    If Not String.IsNullOrEmpty(parameters.CutIDs) Then
      HtmlCleaner.SetCutIDs(parameters.CutIDs)
    ElseIf Not String.IsNullOrEmpty(tCutIDs) Then
      HtmlCleaner.SetCutIDs(tCutIDs)
    End If
  End Sub
    
  ''' <summary>
  ''' Copies the echo flags into both command classes so that whichever class runs the mode sees the
  ''' same settings.
  ''' </summary>
  Private Shared Sub SetSharedProperties(ByVal parameters As CommandLineParameters)
    WebCmd.EchoUrl = parameters.EchoUrl
    WebCmd.EchoInputFileName = parameters.EchoInputFileName
    WebCmd.EchoOutputFileName = parameters.EchoOutputFileName
    IeCmd.EchoUrl = parameters.EchoUrl
    IeCmd.EchoInputFileName = parameters.EchoInputFileName
    IeCmd.EchoOutputFileName = parameters.EchoOutputFileName
  End Sub

  Private Shared Function GetVersion() As String
    Dim ver As Version = Reflection.Assembly.GetExecutingAssembly().GetName().Version
    Dim version As String = String.Format(CultureInfo.InvariantCulture, "{0}.{1}", ver.Major, ver.Minor)
    ver = Nothing

    ' A valid registered product code adds an edition suffix chosen by its product number; other
    ' numbers add nothing here.
    If DbRegRegistry.IsCodeOK() Then
      Dim pcode As PCode = New PCode(DbRegRegistry.ProductCode)
      Select Case pcode.Product
        Case 155
          version += " Express Edition"
        Case 156
          version += " Enterprise Edition"
        Case 157
          version += " Personal Edition"
      End Select
    End If
    ' Any string still shorter than ten characters gets the default suffix; for example, "2.0"
    ' (length 3) becomes "2.0 Express Edition". A suffixed string is already longer than ten, so
    ' it is never suffixed twice.
    If version.Length < 10 Then
      version += " Express Edition"
    End If
    Return version
  End Function

  Private Shared Sub ShowShortHelp()
    Console.WriteLine(My.Resources.HelpShort, GetVersion)
  End Sub

  Private Shared Sub ShowHelp()
    Console.WriteLine(My.Resources.Help, GetVersion)
  End Sub

  Private Shared Sub ShowChmHelp()
    Dim HelpFileName As String
    ' Looks for the help file next to the executable, using the configured application culture.
    HelpFileName = CommandLine.FindHelpFile(IO.Path.GetDirectoryName(Reflection.Assembly.GetExecutingAssembly().Location),
                                            "gwebcmd", ConfigurationHelper.GetAppCulture())
    If String.IsNullOrEmpty(HelpFileName) Then
      Console.WriteLine("gwebcmd.chm not found")
    Else
      CommandLine.StartProcess(HelpFileName, Nothing)
    End If
  End Sub

  Private Shared Function CanContinue(ByVal parameters As CommandLineParameters) As Boolean
    Dim unknown As String
    ' All argument errors are reported before returning, and each one sets exit code 2.
    If parameters.Count < parameters.MinParamCount() Then
      Console.WriteLine(My.Resources.NotEnoughParameters)
      Environment.ExitCode = 2
    ElseIf parameters.MaxParamCount() > 0 Then
      ' Reports every positional argument past the allowed maximum with its position; for example,
      ' with a maximum of 3 and a count of 5, it reports positions 4 and 5, which are
      ' parameters(3) and parameters(4).
      For ip As Integer = parameters.MaxParamCount() + 1 To parameters.Count
        Console.WriteLine(My.Resources.ParameterIsNotAllowed, ip, parameters(ip - 1))
        Environment.ExitCode = 2
      Next
    End If

    For Each unknown In parameters.UnknownOptions
      Console.WriteLine(My.Resources.UnknownOption, unknown)
      Environment.ExitCode = 2
    Next

    ' This relies on the exit code still being 0 at process start, so any error recorded above
    ' stops the run.
    If Environment.ExitCode <> 0 Then
      Return False
    ElseIf parameters.Count = 1 Then
      ShowShortHelp()
      Environment.ExitCode = 1
      Return False
    ElseIf parameters.Mode = CommandLineParameters.Modes.Help Then
      ' "help chm" opens the compiled help file; any other help argument prints the text help.
      If String.Equals(parameters(2), "chm", StringComparison.OrdinalIgnoreCase) Then
        ShowChmHelp()
      Else
        ShowHelp()
      End If
      Environment.ExitCode = 1
      Return False
    ElseIf parameters.Mode = CommandLineParameters.Modes.Unknown Then
      ' parameters(1) holds the mode word, which is echoed back when it is not recognized.
      Console.WriteLine(My.Resources.UnknownMode, parameters(1))
      Environment.ExitCode = 2
      Return False
    End If

    Return True
  End Function

  <STAThread()>
  Public Shared Sub Main()
    Try
      Try
        Dim parameters As CommandLineParameters
        ' Clears the previous run's log before any work starts.
        CommandLine.DeleteLogFile("gwebcmd.log")
        parameters = New CommandLineParameters(System.Environment.GetCommandLineArgs())
        If Not CanContinue(parameters) Then Exit Sub
        Select Case parameters.Mode
          Case CommandLineParameters.Modes.Sleep
            ' A non-numeric sleep argument throws here; the Catch block turns that into exit code
            ' 3.
            Dim ms As Integer = Integer.Parse(parameters(2), System.Globalization.NumberStyles.Integer, CultureInfo.InvariantCulture)
            System.Threading.Thread.Sleep(ms)
            Exit Sub
          Case CommandLineParameters.Modes.PrintIeText
            IeCmd.PrintIeText(parameters(2))
            Exit Sub
          Case CommandLineParameters.Modes.CleanHtml
            ' Forces cleaning on for this mode so that LoadHtmlCleanerSettings below actually
            ' loads the cleaner configuration.
            parameters.CleanHtml = True
        End Select
        ' Both shared-state setups must run before the dispatch below, because the WebCmd and
        ' IeCmd methods read these static properties.
        LoadHtmlCleanerSettings(parameters)
        SetSharedProperties(parameters)
        DbRegRegistry.ProductAndVersion = "gwebcmd\2.0"
        With parameters
          Select Case parameters.Mode
            Case CommandLineParameters.Modes.TextToCSV
              Dim OutputCsvFormatter As OutputCsvFormatter = GetCsvFormatter(parameters)
              ' Parameter(2) and Parameter(3) are the mode's first two positional arguments, which
              ' serve as the source and the output for the text and cleaning modes.
              WebCmd.TextToCSV(.Parameter(2), .InputEncoding, .Parameter(3), .OutputEncoding,
                               OutputCsvFormatter, .ParserParameters)

            Case CommandLineParameters.Modes.WebToText
              WebCmd.WebToText(.Parameter(2), .PostData, .Accept, .UserAgent, .Timeout, .Pages, .NoLogon, .ReLogon, .Delay,
                               .Parameter(3), .OutputEncoding)

            Case CommandLineParameters.Modes.WebToCSV
              Dim OutputCsvFormatter As OutputCsvFormatter = GetCsvFormatter(parameters)
              WebCmd.WebToCSV(.Parameter(2), .PostData, .Accept, .UserAgent, .Timeout, .Pages, .NoLogon, .ReLogon, .Delay,
                              .DownloadedFileName, .CsvFileName, .OutputEncoding, OutputCsvFormatter, .ParserParameters)

            Case CommandLineParameters.Modes.IeToText
              IeCmd.IeToText(.Parameter(2), .Parameter(3), .OutputEncoding, .Actions, .Pages, .Wait, .Delay)

            Case CommandLineParameters.Modes.IeToCSV
              Dim OutputCsvFormatter As OutputCsvFormatter = GetCsvFormatter(parameters)
              IeCmd.IeToCSV(.Parameter(2), .DownloadedFileName, .CsvFileName, .OutputEncoding, .Actions, .Pages, .Wait, .Delay,
                            OutputCsvFormatter, .ParserParameters)

            Case CommandLineParameters.Modes.CleanHtml
              WebCmd.CleanHtml(.Parameter(2), .InputEncoding, .Parameter(3), .OutputEncoding)
          End Select
        End With
      Catch ex As Exception
        ' Any failure in parsing or in a mode gives exit code 3 and prints the message, plus the
        ' stack trace when a debugger is attached.
        Environment.ExitCode = 3
        Console.WriteLine(ex.Message)
        If Diagnostics.Debugger.IsAttached Then
          Console.WriteLine(ex.StackTrace)
        End If
      End Try
    Finally
      ' The Finally block also runs after an Exit Sub, so a debug session waits for Enter before
      ' the console closes.
      If Diagnostics.Debugger.IsAttached Then
        Console.ReadLine()
      End If
    End Try
    ' Reached only when Main does not leave early through Exit Sub, so the help, sleep and
    ' PrintIeText paths skip this flush.
    Trace.Flush()
  End Sub

End Class
