''' <summary>
''' The About box: logo, product name with version, copyright and an OK button.
''' </summary>
Friend Class FormAbout
    Inherits Form

    Friend Sub New()
        Dim logo As New PictureBox With {.Image = My.Resources.logo_en, .SizeMode = PictureBoxSizeMode.Zoom, .Location = New Point(12, 12), .Size = New Size(64, 64)}
        Dim info As New Label With {.Location = New Point(88, 12), .Size = New Size(280, 64), .Name = "LabelInfo",
            .Text = String.Format(Globalization.CultureInfo.InvariantCulture, "{0} {1}.{2}{3}{4}", My.Application.Info.ProductName,
                My.Application.Info.Version.Major, My.Application.Info.Version.Minor, vbCrLf, My.Application.Info.Copyright)}
        Dim ok As New Button With {.Text = "OK", .DialogResult = DialogResult.OK, .Location = New Point(293, 88)}
        Me.Controls.AddRange(New Control() {logo, info, ok})
        Me.AcceptButton = ok
        ' The same OK button serves as both accept and cancel button, so Enter and Escape both
        ' close the box with DialogResult.OK.
        Me.CancelButton = ok
        Me.Text = "About " & My.Application.Info.ProductName
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.ShowInTaskbar = False
        Me.StartPosition = FormStartPosition.CenterParent
        ' The OK button at (293, 88) with its default 75×23 size ends at (368, 111), leaving a
        ' 12-pixel margin on the right and bottom.
        Me.ClientSize = New Size(380, 123)
    End Sub
End Class
