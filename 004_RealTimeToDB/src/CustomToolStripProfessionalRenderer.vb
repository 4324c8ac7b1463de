''' <summary>
''' Professional tool strip renderer that draws square corners instead of rounded ones.
''' </summary>
Public Class CustomToolStripProfessionalRenderer
    Inherits System.Windows.Forms.ToolStripProfessionalRenderer
    Public Sub New()
        MyBase.New()
        Me.RoundedEdges = False
    End Sub
End Class
