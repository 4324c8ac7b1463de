Imports System.Drawing

''' <summary>
''' Asks for a user name and a password (in place of the Windows credentials dialog).
''' </summary>
''' <remarks></remarks>
Friend NotInheritable Class CredentialsUI

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Shows a small dialog: header, user name, password, OK and Cancel.
    ''' </summary>
    ''' <param name="header">Text above the fields (site and path).</param>
    ''' <param name="userName">In: name shown; out: name entered.</param>
    ''' <param name="password">Out: password entered.</param>
    ''' <returns>Ok or Cancel.</returns>
    Friend Shared Function PromptForPassword(ByVal header As String, ByRef userName As String, ByRef password As String) As MsgBoxResult
        Using form As New Form, labelHeader As New Label, labelUserName As New Label, textUserName As New TextBox, _
            labelPassword As New Label, textPassword As New TextBox, buttonOK As New Button, buttonCancel As New Button
            form.Text = "Sign in"
            form.FormBorderStyle = FormBorderStyle.FixedDialog
            form.MinimizeBox = False
            form.MaximizeBox = False
            form.StartPosition = FormStartPosition.CenterScreen
            form.ClientSize = New Size(320, 160)
            labelHeader.SetBounds(12, 8, 296, 36)
            labelHeader.Text = header
            labelUserName.SetBounds(12, 52, 90, 20)
            labelUserName.Text = "User name"
            textUserName.Name = "TextBoxUserName"
            textUserName.SetBounds(108, 50, 200, 20)
            textUserName.Text = userName
            labelPassword.SetBounds(12, 82, 90, 20)
            labelPassword.Text = "Password"
            textPassword.Name = "TextBoxPassword"
            textPassword.SetBounds(108, 80, 200, 20)
            textPassword.UseSystemPasswordChar = True
            buttonOK.Name = "ButtonOK"
            buttonOK.Text = "OK"
            buttonOK.DialogResult = DialogResult.OK
            buttonOK.SetBounds(152, 122, 75, 25)
            buttonCancel.Name = "ButtonCancel"
            buttonCancel.Text = "Cancel"
            buttonCancel.DialogResult = DialogResult.Cancel
            buttonCancel.SetBounds(233, 122, 75, 25)
            form.Controls.AddRange(New Control() {labelHeader, labelUserName, textUserName, labelPassword, textPassword, buttonOK, buttonCancel})
            form.AcceptButton = buttonOK
            form.CancelButton = buttonCancel
            If form.ShowDialog() <> DialogResult.OK Then Return MsgBoxResult.Cancel
            userName = textUserName.Text
            password = textPassword.Text
            Return MsgBoxResult.Ok
        End Using
    End Function

End Class
