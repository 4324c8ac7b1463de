Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Security
Imports System.Security.Cryptography
Imports System.Text

Public NotInheritable Class WebAuthSecurity

    ''' <summary>
    ''' Extra entropy passed to every DPAPI call. Protect and Unprotect must use the same bytes, or
    ''' unprotecting fails.
    ''' </summary>
    Private Shared ReadOnly Entropy() As Byte = {&H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0}

    ''' <summary>
    ''' Sets the key-derivation inputs once per process. Salt and IV hold Base64 text that Encrypt
    ''' and Decrypt decode. A replacement must stay valid Base64, and the IV must decode to the
    ''' 8-byte TripleDES block, or those methods return Nothing or False.
    ''' </summary>
    Shared Sub New()
        DataComplete = True
        Salt = StringToSecureString("AAAAAAAAAAAA")
        Iterations = 1013
        IV = StringToSecureString("AAAAAAAAAAA=")
        Password = StringToSecureString("PASSWORD_PLACEHOLDER")
    End Sub

    Private Sub New()
    End Sub

    ''/ Public

    <Diagnostics.DebuggerStepThrough()> _
    Public Shared Function StringToSecureString(ByVal value As String) As SecureString
        ' Empty or Nothing input gives Nothing, not an empty SecureString. If appending fails, the
        ' partly built SecureString is disposed before rethrowing.
        If String.IsNullOrEmpty(value) Then Return Nothing
        Dim result As SecureString = Nothing
        Try
            result = New SecureString
            For Each ch In value
                result.AppendChar(ch)
            Next
            Return result
        Catch ex As Exception
            If result IsNot Nothing Then result.Dispose()
            Throw
        End Try
    End Function

    <Diagnostics.DebuggerStepThrough()> _
    Public Shared Function SecureStringToString(ByVal value As SecureString) As String
        If value Is Nothing Then Return Nothing
        ' The secret is copied into an unmanaged BSTR, which is zeroed and freed at once. The
        ' returned managed string is an ordinary string.
        Dim valuePtr As IntPtr = Marshal.SecureStringToBSTR(value)
        Dim result As String = Marshal.PtrToStringBSTR(valuePtr)
        Marshal.ZeroFreeBSTR(valuePtr)
        Return result
    End Function

    ''/ DPAPI

    <Diagnostics.DebuggerStepThrough()> _
    Friend Shared Function Protect(ByVal value As SecureString) As String
        If value Is Nothing OrElse value.Length = 0 Then Return Nothing
        Try
            Dim bytes() As Byte = Encoding.UTF8.GetBytes(SecureStringToString(value))
            ' CurrentUser scope means only the same Windows user can unprotect the Base64 result.
            ' The listed failures, like empty input, give Nothing instead of throwing.
            Dim encryptedBytes() As Byte = ProtectedData.Protect(bytes, Entropy, DataProtectionScope.CurrentUser)
            Return Convert.ToBase64String(encryptedBytes)
        Catch ex As FormatException
            Return Nothing
        Catch ex As CryptographicException
            Return Nothing
        Catch ex As ArgumentException
            Return Nothing
        Catch ex As NotSupportedException
            Return Nothing
        Catch ex As OutOfMemoryException
            Return Nothing
        End Try
    End Function

    <Diagnostics.DebuggerStepThrough()> _
    Friend Shared Function Unprotect(ByVal edata As String, ByRef data As SecureString) As Boolean
        If String.IsNullOrEmpty(edata) Then
            ' Empty input returns True without touching data, so a ByRef argument keeps its
            ' previous value. On a caught failure, data is also left unchanged and False is
            ' returned.
            Return True
        End If
        Try
            Dim encryptedBytes() As Byte = Convert.FromBase64String(edata)
            Dim bytes() As Byte = ProtectedData.Unprotect(encryptedBytes, Entropy, DataProtectionScope.CurrentUser)
            data = StringToSecureString(Encoding.UTF8.GetString(bytes))
            Return True
        Catch ex As FormatException
        Catch ex As CryptographicException
        Catch ex As ArgumentException
        Catch ex As NotSupportedException
        Catch ex As OutOfMemoryException
        End Try
        Return False
    End Function

    Friend Shared Property DataComplete As Boolean

    Friend Shared Property Salt As SecureString

    Friend Shared Property Iterations As Integer

    Friend Shared Property IV As SecureString

    Friend Shared Property Password As SecureString

    ''/ Rijndael

    <Diagnostics.DebuggerStepThrough()> _
    Friend Shared Function Encrypt(ByVal value As SecureString) As String
        If value Is Nothing OrElse value.Length = 0 Then Return Nothing
        Dim rfc2898 As Rfc2898DeriveBytes = Nothing
        Dim csp As TripleDESCryptoServiceProvider = Nothing
        Dim ms As MemoryStream = Nothing
        Dim cs As CryptoStream = Nothing
        Try
            ' Derives the key from Password and Salt with PBKDF2 over Iterations rounds. Decrypt
            ' derives it the same way, so changing any of Password, Salt, Iterations or IV makes
            ' earlier output undecryptable.
            rfc2898 = New Rfc2898DeriveBytes(SecureStringToString(Password), Convert.FromBase64String(SecureStringToString(Salt)), Iterations)
            csp = New TripleDESCryptoServiceProvider
            ' A 16-byte key gives two-key TripleDES. With default PKCS7 padding, "abc" becomes 3
            ' UTF-8 bytes padded to one 8-byte block, which is 12 Base64 characters.
            csp.Key = rfc2898.GetBytes(16)
            csp.IV = Convert.FromBase64String(SecureStringToString(IV))
            ms = New MemoryStream
            cs = New CryptoStream(ms, csp.CreateEncryptor, CryptoStreamMode.Write)
            Dim bytes() As Byte = Encoding.UTF8.GetBytes(SecureStringToString(value))
            cs.Write(bytes, 0, bytes.Length)
            cs.FlushFinalBlock()
            rfc2898.Reset()
            Dim encryptedBytes() As Byte = ms.ToArray
            ms.Close()
            ' Setting ms to Nothing after closing it stops the Finally block from disposing it
            ' again. The same pattern is used in Decrypt.
            ms = Nothing
            Return Convert.ToBase64String(encryptedBytes)
        Catch ex As FormatException
        Catch ex As CryptographicException
        Catch ex As ArgumentException
        Catch ex As NotSupportedException
        Finally
            If rfc2898 IsNot Nothing Then rfc2898.Dispose()
            If csp IsNot Nothing Then csp.Dispose()
            If ms IsNot Nothing Then ms.Dispose()
        End Try
        ' Reached only when one of the caught exceptions occurred.
        Return Nothing
    End Function

    <Diagnostics.DebuggerStepThrough()> _
    Friend Shared Function Decrypt(ByVal edata As String, ByRef data As SecureString) As Boolean
        If String.IsNullOrEmpty(edata) Then
            ' Empty input counts as success with data set to Nothing, unlike Unprotect, which
            ' leaves data as it was.
            data = Nothing
            Return True
        End If
        Dim rfc2898 As Rfc2898DeriveBytes = Nothing
        Dim csp As TripleDESCryptoServiceProvider = Nothing
        Dim ms As MemoryStream = Nothing
        Dim cs As CryptoStream = Nothing
        Try
            rfc2898 = New Rfc2898DeriveBytes(SecureStringToString(Password), Convert.FromBase64String(SecureStringToString(Salt)), Iterations)
            csp = New TripleDESCryptoServiceProvider
            csp.Key = rfc2898.GetBytes(16)
            csp.IV = Convert.FromBase64String(SecureStringToString(IV))
            ms = New MemoryStream
            cs = New CryptoStream(ms, csp.CreateDecryptor, CryptoStreamMode.Write)
            Dim encryptedBytes() As Byte = Convert.FromBase64String(edata)
            cs.Write(encryptedBytes, 0, encryptedBytes.Length)
            cs.FlushFinalBlock()
            rfc2898.Reset()
            ' FlushFinalBlock strips the padding, so the memory stream holds exactly the original
            ' UTF-8 bytes.
            data = StringToSecureString(Encoding.UTF8.GetString(ms.ToArray))
            ms.Close()
            ms = Nothing
            Return True
        Catch ex As FormatException
        Catch ex As CryptographicException
        Catch ex As ArgumentException
        Catch ex As NotSupportedException
        Finally
            If rfc2898 IsNot Nothing Then rfc2898.Dispose()
            If csp IsNot Nothing Then csp.Dispose()
            If ms IsNot Nothing Then ms.Dispose()
        End Try
        ' On any caught failure, data is reset to Nothing before False is returned.
        data = Nothing
        Return False
    End Function

    <Diagnostics.Conditional("DEBUG")> _
    Private Shared Sub PrintDebugEncryptionSettings()
    End Sub

End Class
