''' <summary>
''' The number of command-line parameters a mode takes, counting the program and the mode.
''' </summary>
<AttributeUsage(AttributeTargets.Field)>
Friend NotInheritable Class ParameterCountAttribute
  Inherits Attribute

  Public Sub New(ByVal minCount As Integer, ByVal maxCount As Integer)
    Me.MinCount = minCount
    Me.MaxCount = maxCount
  End Sub

  Public ReadOnly Property MinCount As Integer
  Public ReadOnly Property MaxCount As Integer

End Class
