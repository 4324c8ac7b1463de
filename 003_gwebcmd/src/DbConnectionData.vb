''' <summary>
''' Groups a web object connection, a URL and a connection wizard helper that it creates by default.
''' </summary>
Public Class DbConnectionData
  Public ReadOnly Property Connection As New WebObjectConnection
  Public Property Url As String
  Public Property Helper As IConnectionWizardHelper = New ConnectionWizardHelper
End Class
