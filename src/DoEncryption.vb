Imports System
Imports System.Security
Imports System.Security.Cryptography
Imports System.IO

Public Class DoEncryption

    Private Shared mRijndael As System.Security.Cryptography.Rijndael
    Private Shared mMacKey As Byte() = New System.Security.Cryptography.HMACSHA256().Key
    Private Shared ByteConvert As System.Text.UTF8Encoding = New System.Text.UTF8Encoding()

    ''' <summary>
    ''' The keys exist only for this process, so output cannot be decrypted after a restart.
    ''' </summary>
    Shared Sub New()
        Try
            mRijndael = System.Security.Cryptography.Rijndael.Create()
        Catch ex As System.Exception
        End Try
    End Sub

    Public Shared Function GetEncryptionString(ByVal Str As String) As String

        Dim mStream As System.IO.MemoryStream = New System.IO.MemoryStream()
        Dim rmCrypto As System.Security.Cryptography.Rijndael = System.Security.Cryptography.Rijndael.Create()
        Dim encryptor As System.Security.Cryptography.ICryptoTransform = _
            rmCrypto.CreateEncryptor(mRijndael.Key, rmCrypto.IV)
        ' Each message gets its own random IV, written ahead of the ciphertext.
        mStream.Write(rmCrypto.IV, 0, rmCrypto.IV.Length)

        Dim mCrStream As System.Security.Cryptography.CryptoStream = New System.Security.Cryptography. _
            CryptoStream(mStream, encryptor, _
            System.Security.Cryptography.CryptoStreamMode.Write)

        Dim bEncrypt As Byte() = ByteConvert.GetBytes(Str)

        mCrStream.Write(bEncrypt, 0, bEncrypt.Length)
        ' Writes the padded last block, which ToArray would otherwise miss. Five bytes become one
        ' 16-byte block.
        mCrStream.FlushFinalBlock()
        ' An HMAC of the IV and ciphertext follows them, so a changed token is refused.
        Dim mac As Byte() = New System.Security.Cryptography.HMACSHA256(mMacKey).ComputeHash(mStream.ToArray())
        mStream.Write(mac, 0, mac.Length)

        Dim enc As String = Convert.ToBase64String(mStream.ToArray())

        mStream.Close()
        mCrStream.Close()

        Return enc
    End Function

    Public Shared Function GetDecryptionString(ByVal StrEncrypted As String) As String

        Dim bDecrypt As Byte() = Convert.FromBase64String(StrEncrypted)
        ' The token is IV, ciphertext and a 32-byte HMAC of both; a token whose HMAC differs is refused.
        Dim ivLength As Integer = mRijndael.IV.Length
        Dim macStart As Integer = bDecrypt.Length - 32
        Dim mac As Byte() = New System.Security.Cryptography.HMACSHA256(mMacKey).ComputeHash(bDecrypt, 0, macStart)
        Dim diff As Integer = 0
        For i As Integer = 0 To 31
            diff = diff Or (mac(i) Xor bDecrypt(macStart + i))
        Next
        If diff <> 0 Then
            Throw New System.Security.Cryptography.CryptographicException("The token has been changed.")
        End If
        Dim mStream As System.IO.MemoryStream = New System.IO.MemoryStream(bDecrypt, ivLength, macStart - ivLength)
        Dim rmCrypto As System.Security.Cryptography.Rijndael = System.Security.Cryptography.Rijndael.Create()
        Dim decryptor As System.Security.Cryptography.ICryptoTransform = _
            rmCrypto.CreateDecryptor(mRijndael.Key, bDecrypt.Take(ivLength).ToArray())

        Dim mCrStream As System.Security.Cryptography.CryptoStream = New System.Security.Cryptography. _
            CryptoStream(mStream, decryptor, _
            System.Security.Cryptography.CryptoStreamMode.Read)

        ' VB sizes the array to Length + 1, so it always exceeds the plaintext and the unused tail
        ' stays zero.
        Dim Decrypted(bDecrypt.Length) As Byte
        mCrStream.Read(Decrypted, 0, Decrypted.Length)

        Dim ret As String = ByteConvert.GetString(Decrypted)
        mStream.Close()
        mCrStream.Close()

        ' Removes that zero tail, along with any NUL characters the original text held.
        Return ret.Replace(ChrW(0), "")
    End Function

End Class
