''' <summary>
''' The connection wizard window. It hosts PageConnectWeb with Finish and Cancel; this program
''' has no further page, so there is no Next. OK means connected, and the caller fetches again.
''' </summary>
Public Class FormConnect
    Inherits Form

    Public ReadOnly Property ConnectionData As New DbConnectionData
    Private WithEvents Page As New PageConnectWeb With {.Dock = DockStyle.Fill, .Visible = False}
    Private WithEvents ButtonFinish As New Button With {.Name = "ButtonFinish", .Text = "Finish", .Enabled = False}
    Private ButtonCancel As New Button With {.Name = "ButtonCancel", .Text = "Cancel", .DialogResult = DialogResult.Cancel}

    Public Sub New()
        Dim buttons As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .Height = 35, .FlowDirection = FlowDirection.RightToLeft}
        buttons.Controls.AddRange({ButtonCancel, ButtonFinish})
        Controls.Add(Page)
        Controls.Add(buttons)
        Page.ConnectionData = ConnectionData
        Text = "Connect"
        CancelButton = ButtonCancel
        MinimumSize = SizeFromClientSize(New Drawing.Size(Page.Width, Page.Height + buttons.Height))
    End Sub

    Private Sub FormConnect_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        Page.Reload()
        Page.Visible = True
    End Sub
    Private Sub Page_StepCompleteChanged(sender As Object, e As EventArgs) Handles Page.StepCompleteChanged
        ButtonFinish.Enabled = Page.StepComplete
    End Sub
    Private Sub ButtonFinish_Click(sender As Object, e As EventArgs) Handles ButtonFinish.Click
        If Page.Confirm() Then DialogResult = DialogResult.OK
    End Sub
End Class
