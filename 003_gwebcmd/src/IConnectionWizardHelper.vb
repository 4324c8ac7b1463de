''' <summary>
''' Declares one function that returns a list of URLs as a string array.
''' </summary>
Public Interface IConnectionWizardHelper

    Function GetUrlList() As String()

End Interface
