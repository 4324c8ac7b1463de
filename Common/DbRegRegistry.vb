Imports Microsoft.Win32

''' <summary>
''' The product code registered for this product and version, kept in the current user's registry
''' under Software\&lt;ProductAndVersion&gt;, value ProductCode.
''' </summary>
Friend NotInheritable Class DbRegRegistry
    Private Sub New()
    End Sub

    Private Shared _ProductAndVersion As String

    Friend Shared WriteOnly Property ProductAndVersion() As String
        Set(ByVal value As String)
            _ProductAndVersion = value
        End Set
    End Property

    ''' <summary>
    ''' Nothing when no code is stored.
    ''' </summary>
    Friend Shared ReadOnly Property ProductCode() As String
        Get
            If String.IsNullOrEmpty(_ProductAndVersion) Then Return Nothing
            Using key As RegistryKey = Registry.CurrentUser.OpenSubKey("Software\" & _ProductAndVersion)
                If key Is Nothing Then Return Nothing
                Return TryCast(key.GetValue("ProductCode"), String)
            End Using
        End Get
    End Property

    Friend Shared Function IsCodeOK() As Boolean
        Dim code As String = ProductCode
        If String.IsNullOrEmpty(code) Then Return False
        Return New PCode(code).VerifyCode()
    End Function
End Class
