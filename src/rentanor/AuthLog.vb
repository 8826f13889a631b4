' Computes plain MD5 and keyed HMAC-MD5 digests of text and returns them as uppercase hex strings.
' Both hash methods encode their inputs as ASCII bytes, so any non-ASCII character becomes "?"
' before hashing, and then pass the raw digest to ByteArrayToString for formatting.
Namespace rentanor
    Public Class AuthLog

        Public Function getMD5Hash(ByVal sSourceData As String) As String
            Dim tmpHash As Byte()
            Dim tmpSource As Byte() = System.Text.Encoding.ASCII.GetBytes(sSourceData)
            Dim md5Provider As New System.Security.Cryptography.MD5CryptoServiceProvider
            tmpHash = md5Provider.ComputeHash(tmpSource)
            Return ByteArrayToString(tmpHash)
        End Function

        Public Function getHMACMD5(ByVal sSourceData As String, ByVal key As String) As String
            Dim tmpHash As Byte()
            Dim tmpSource As Byte() = System.Text.Encoding.ASCII.GetBytes(sSourceData)
            Dim hmac As System.Security.Cryptography.HMACMD5
            Dim keyBytes As Byte() = System.Text.Encoding.ASCII.GetBytes(key)
            hmac = New System.Security.Cryptography.HMACMD5(keyBytes)
            tmpHash = hmac.ComputeHash(tmpSource)
            Return ByteArrayToString(tmpHash)
        End Function

        Public Function ByteArrayToString(ByVal arrInput As Byte()) As String
            Dim i As Integer
            ' The capacity is only half the final length, because each byte becomes two
            ' characters: a 16-byte MD5 digest gives 32 characters.
            Dim sOutput As New System.Text.StringBuilder(arrInput.Length)
            For i = 0 To arrInput.Length - 1
                ' "X2" pads every byte to two uppercase digits, so 10 becomes "0A" and the output
                ' length is always twice the input length.
                sOutput.Append(arrInput(i).ToString("X2"))
            Next
            Return sOutput.ToString()
        End Function

    End Class
End Namespace
