''' <summary>
''' Implements IConnectionWizardHelper without a URL list: GetUrlList returns Nothing.
''' </summary>
Friend Class ConnectionWizardHelper

  Implements IConnectionWizardHelper

  Public Function GetUrlList() As String() Implements IConnectionWizardHelper.GetUrlList
    Return Nothing
  End Function

End Class
