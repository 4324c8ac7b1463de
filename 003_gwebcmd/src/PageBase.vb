''' <summary>
''' Base of the connection wizard pages. The host sets ConnectionData, calls Reload when the page
''' is shown and Confirm on Finish; StepComplete enables Finish.
''' </summary>
Public Class PageBase
    Inherits UserControl

    Public Property ConnectionData As DbConnectionData
    Public Property HasNextStep As Boolean
    Public Event StepCompleteChanged As EventHandler
    Public Property StepComplete As Boolean
        Get
            Return _StepComplete
        End Get
        Set(value As Boolean)
            _StepComplete = value
            RaiseEvent StepCompleteChanged(Me, EventArgs.Empty)
        End Set
    End Property
    Private _StepComplete As Boolean

    Friend Overridable Sub Reload()
    End Sub
    Friend Overridable Function Confirm() As Boolean
        Return True
    End Function
    Friend Overridable Sub AutoResize()
    End Sub
End Class
