Namespace Global.Evdavia.NET.Security

    Public Class StringScrambler
        ''' <summary>
        ''' XORs the UTF-8 bytes of Text with the key and writes them as upper-case hex, so the
        ''' result is printable and holds no spaces. Salted puts one random byte in front that is
        ''' also mixed into every byte, so the same text scrambles differently each time.
        ''' </summary>
        Public Shared Function Scramble(Text As String, Key As String, Salted As Boolean) As String
            Dim keyBytes() As Byte = System.Text.Encoding.UTF8.GetBytes(Key)
            Dim salt As Byte = If(Salted, CByte(New Random().Next(1, 256)), CByte(0))
            Dim result As New System.Text.StringBuilder(If(Salted, salt.ToString("X2"), ""))
            Dim textBytes() As Byte = System.Text.Encoding.UTF8.GetBytes(Text)
            For i As Integer = 0 To textBytes.Length - 1
                result.Append((textBytes(i) Xor keyBytes(i Mod keyBytes.Length) Xor salt).ToString("X2"))
            Next
            Return result.ToString()
        End Function
    End Class

    Public Class clsBlowfish
        ''' <summary>
        ''' Blowfish (ECB, PKCS7 padding) with the UTF-8 key over SaltLength random bytes followed
        ''' by the UTF-8 text. The cipher text comes back as Base64, or as upper-case hex when
        ''' Base64Output is False.
        ''' </summary>
        Public Function EncryptString(Text As String, Key As String, Base64Output As Boolean, SaltLength As Integer) As String
            Dim salt(SaltLength - 1) As Byte
            Call New Random().NextBytes(salt)
            Dim plain() As Byte = salt.Concat(System.Text.Encoding.UTF8.GetBytes(Text)).ToArray()
            Dim cipher As New Org.BouncyCastle.Crypto.Paddings.PaddedBufferedBlockCipher(New Org.BouncyCastle.Crypto.Engines.BlowfishEngine())
            cipher.Init(True, New Org.BouncyCastle.Crypto.Parameters.KeyParameter(System.Text.Encoding.UTF8.GetBytes(Key)))
            Dim encrypted() As Byte = cipher.DoFinal(plain)
            If Base64Output Then Return Convert.ToBase64String(encrypted)
            Return BitConverter.ToString(encrypted).Replace("-", "")
        End Function
    End Class

End Namespace
