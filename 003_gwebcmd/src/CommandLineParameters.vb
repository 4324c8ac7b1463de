' Holds the options of a command-line web tool, filled from the arguments by the inherited
' ParseCommandLine when the object is built. Positional arguments are read by index, and the
' number of them decides which slot holds the CSV file name. Encodings are stored as Encoding
' objects but can also be set and read as code page numbers. PostData may name a file whose text
' is used in its place, and the XML and Google options are bundled into a dictionary for the
' parser.
Imports System.Text

Friend Class CommandLineParameters
  Inherits CommandLine

#Region " Properties (public) - Optional arguments "

#Region " Properties (public) - Optional arguments - Web (general) "

  Public Property Mode As Modes = Modes.Unknown
  Public ReadOnly Property DownloadedFileName As String
    Get
      ' With five or more parameters, slot 3 is the downloaded file and slot 4 the CSV file; with
      ' four or fewer there is no downloaded file name.
      If Parameters.Count <= 4 Then Return Nothing
      Return Me(3)
    End Get
  End Property
  Public ReadOnly Property CsvFileName As String
    Get
      ' For example, with 4 parameters the CSV name is Me(3), and with 5 it moves to Me(4).
      If Parameters.Count <= 4 Then Return Me(3)
      Return Me(4)
    End Get
  End Property

  Friend Property InputEncoding As Encoding
  Friend Property OutputEncoding As Encoding

  Public Property InputCodePage As Integer
    Get
      ' With no encoding set, the system default code page is reported, while InputEncoding itself
      ' stays Nothing.
      If InputEncoding IsNot Nothing Then Return InputEncoding.CodePage
      Return Encoding.Default.CodePage
    End Get
    Set(value As Integer)
      ' Encoding.GetEncoding throws for a code page it does not know, so an invalid number fails
      ' at assignment.
      InputEncoding = Encoding.GetEncoding(value)
    End Set
  End Property
  Public Property OutputCodePage As Integer
    Get
      If OutputEncoding IsNot Nothing Then Return OutputEncoding.CodePage
      Return Encoding.Default.CodePage
    End Get
    Set(value As Integer)
      OutputEncoding = Encoding.GetEncoding(value)
    End Set
  End Property
  Public Property EchoUrl As Boolean
  Public Property EchoInputFileName As Boolean
  Public Property EchoOutputFileName As Boolean

#End Region

#Region " Properties (public) - Optional arguments - Web (HTTP) "

  Public Property PostData As String
    Get
      ' This check runs on every read: if the stored text is a path to an existing file, the
      ' file's contents are returned, read with InputEncoding; otherwise the text itself is
      ' returned.
      If Not String.IsNullOrEmpty(_PostData) AndAlso System.IO.File.Exists(_PostData) Then
        Return CommandLine.ReadAllText(_PostData, Me.InputEncoding)
      Else
        Return _PostData
      End If
    End Get
    Set(value As String)
      _PostData = value
    End Set
  End Property
  Private _PostData As String

  Public Property Accept As String = "application/atom+xml,application/json;odata=verbose,application/xml,text/html,text/plain"
  Public Property UserAgent As String
  Public Property Timeout As Integer
  Public Property Delay As Integer
  Public Property ReLogon As Boolean = False
  Public Property NoLogon As Boolean = False

#End Region

#Region " Properties (public) - Optional arguments - Web (browser) "

  Public Property Actions As String
  Public Property Pages As Integer = 1
  Public Property Wait As Integer = 1000

#End Region

#Region " Properties (public) - Optional arguments - Web (text) "

  Public Property CleanHtml As Boolean

  Public Property CutTags As String
  Public Property CutIDs As String
  Public Property CutAttributes As String
  Public Property CutComments As Boolean
  Public Property AutoCorrectedTags As String

#End Region

#Region " Properties (public) - Optional arguments - Web (CSV) "

  Public Property Append As Boolean = False
  Public Property Add As String
  Public Property AddRowNum As Boolean = False
  Public Property DateTimeFormat As String
  Public Property Separator As String = ";"
  ''' <summary>
  ''' Chr(34) is the double quote, so the quote and escape characters default to the same character.
  ''' </summary>
  Public Property QuoteChar As String = Chr(34)
  Public Property EscapeChar As String = Chr(34)
  Public Property NoHeaders As Boolean = False

#End Region

#Region " Properties (public) - Optional arguments - Web (XML) "

  Public Property RootPath As String
  Public Property RequiredColumns As String
  Public Property CollapsedNodes As String
  Public Property SkippedNodes As String
  Public Property IgnoredTags As String

#End Region

#Region " Properties (public) - Optional arguments - Web (Google) "

  Public Property GoogleWebSearch As Boolean

#End Region

#End Region

#Region " Properties (public) - Parser "

  Public ReadOnly Property ParserParameters As IDictionary(Of String, Object)
    Get
      ' A new case-insensitive dictionary is built on each read, so changing it leaves these
      ' properties untouched.
      Dim d As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
      d.Add("RootPath", RootPath)
      d.Add("CollapsedNodes", CollapsedNodes)
      d.Add("SkippedNodes", SkippedNodes)
      d.Add("IgnoredTags", IgnoredTags)
      d.Add("GoogleWebSearch", GoogleWebSearch)
      Return d
    End Get
  End Property

#End Region

#Region " Constructors "

  Public Sub New(ByVal args() As String)
    ' Property initializers such as Separator = ";" run before this body, so parsed arguments can
    ' override those defaults.
    ParseCommandLine(args)
  End Sub

#End Region

#Region " Methods "

  ''' <summary>
  ''' Each mode except Unknown carries a ParameterCount attribute with two numbers, for example 3
  ''' and 5 for WebToCSV.
  ''' </summary>
  Public Enum Modes
    Unknown
    <ParameterCount(2, 3)> Help
    <ParameterCount(3, 4)> WebToText
    <ParameterCount(3, 5)> WebToCSV
    <ParameterCount(3, 4)> IeToText
    <ParameterCount(3, 5)> IeToCSV
    <ParameterCount(3, 4)> TextToCSV
    <ParameterCount(3, 3)> PrintIeText
    <ParameterCount(3, 4)> CleanHtml
    <ParameterCount(3, 3)> Sleep
  End Enum

#End Region

End Class
