''' <summary>
''' Parses a code of 18 characters, not counting dashes: a product number, two keys and a check
''' byte, each read as digits of a fixed alphabet. The constructor parses once and stores whether
''' the check byte matched. VerifyCode then also requires the second key to equal four bytes of a
''' SHA-1 hash over the first key and the product.
''' </summary>
Friend Class PCode
    Private _Product As Byte
    Private _Key1 As UInteger
    Private _Key2 As UInteger
    Private _CRC As Byte
    Private _IsCrcOk As Boolean
    Friend Sub New(ByVal value As String)
        _IsCrcOk = ParseCode(value)
    End Sub
    Friend ReadOnly Property IsCrcOk() As Boolean
        Get
            Return _IsCrcOk
        End Get
    End Property
    Friend ReadOnly Property Product() As Byte
        Get
            Return _Product
        End Get
    End Property
    Friend ReadOnly Property Key() As UInteger
        Get
            Return _Key1
        End Get
    End Property
    Private Function ParseCode(ByVal code As String) As Boolean
        If String.IsNullOrEmpty(Trim(code)) Then
            Return False
        End If

        ' Dashes are removed before the length check, so any grouping is accepted; what remains
        ' must be exactly 18 characters.
        code = code.Replace("-", "")
        Const codeLen As Integer = 18 '2 + 7 + 7 + 2
        If (code.Length <> codeLen) Then Return False
        Try
            _Product = Base32ToDec(code.Substring(0, 2))
            _Key1 = Base32ToDec(code.Substring(2, 7))
            _Key2 = Base32ToDec(code.Substring(9, 7))
            ' Offset 2 * 7 + 2 = 16 reads the last two characters. A value too large for a Byte
            ' field raises OverflowException, which is caught below and gives False.
            _CRC = Base32ToDec(code.Substring(2 * 7 + 2, 2))
            Dim crc As Byte = CalcCRC(code)
            Return _CRC = crc
        Catch ex As ArgumentException
        Catch ex As OverflowException
        Catch ex As NullReferenceException
        End Try
        Return False
    End Function
    Friend Function VerifyCode() As Boolean
        If Not _IsCrcOk Then Return False
        Dim bytes() As Byte = BitConverter.GetBytes(_Key1)

        ' Grows the four bytes of Key1 to five, so that index 4 can hold the product.
        ReDim Preserve bytes(4)
        bytes(4) = _Product
        Using sha1hash As New System.Security.Cryptography.SHA1CryptoServiceProvider
            Dim value As Byte() = sha1hash.ComputeHash(bytes)
            ' The confirmation value is built from hash bytes 1 to 4, not 0 to 3.
            Dim confirmationCode As UInteger = BitConverter.ToUInt32(value, 1)
            If confirmationCode <> _Key2 Then Return False
        End Using
        Return True
    End Function
    Private Shared Function CalcCRC(ByVal value As String) As Byte
        Dim result As Byte = 0
        If value Is Nothing Then Return result
        ' XORs the ASCII codes of the first 16 characters, leaving out the stored check pair.
        Dim bytes() As Byte = Text.Encoding.ASCII.GetBytes(value.Substring(0, value.Length - 2).Replace("-", ""))
        For i As Integer = 0 To bytes.Length - 1
            result = result Xor bytes(i)
        Next
        Return result
    End Function
    Private Shared Function Base32ToDec(ByVal value As String) As UInt32
        Const Alphabet As String = "2346789BCDFGHJKMPQRTVWXY"
        Dim result As UInt32 = 0
        For i As Integer = 0 To value.Length - 1
            ' Each character's position in the alphabet is one digit in base Alphabet.Length.
            result = result * Alphabet.Length
            result = result + Alphabet.IndexOf(value.Chars(i))
        Next
        Return result
    End Function
End Class
