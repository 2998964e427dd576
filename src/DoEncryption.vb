Imports System
Imports System.Security
Imports System.Security.Cryptography
Imports System.IO

Public Class DoEncryption

    Private Shared mRc2 As System.Security.Cryptography.Rijndael
    Private Shared ByteConvert As System.Text.ASCIIEncoding = New System.Text.ASCIIEncoding()

    ''' <summary>
    ''' The key and IV exist only for this process, so output cannot be decrypted after a restart.
    ''' </summary>
    Shared Sub New()
        Try
            mRc2 = System.Security.Cryptography.Rijndael.Create()
        Catch ex As System.Exception
        End Try
    End Sub

    Public Shared Function GetEncryptionString(ByVal Str As String) As String

        Dim mStream As System.IO.MemoryStream = New System.IO.MemoryStream()
        Dim rmCrypto As System.Security.Cryptography.Rijndael = System.Security.Cryptography.Rijndael.Create()
        Dim _
        encryptor As System.Security.Cryptography.ICryptoTransform = _
            rmCrypto.CreateEncryptor(mRc2.Key, mRc2.IV)

        Dim mCrStream As System.Security.Cryptography.CryptoStream = New System.Security.Cryptography. _
            CryptoStream(mStream, encryptor, _
            System.Security.Cryptography.CryptoStreamMode.Write)

        ' ASCII turns each non-ASCII character into "?", so such text does not round-trip.
        Dim bEncrypt As Byte() = ByteConvert.GetBytes(Str)

        mCrStream.Write(bEncrypt, 0, bEncrypt.Length)
        ' Writes the padded last block, which ToArray would otherwise miss. Five bytes become one
        ' 16-byte block, or 24 Base64 characters.
        mCrStream.FlushFinalBlock()

        Dim enc As String = Convert.ToBase64String(mStream.ToArray())

        mStream.Close()
        mCrStream.Close()

        Return enc
    End Function

    Public Shared Function GetDecryptionString(ByVal StrEncrypted As String) As String

        Dim bDecrypt As Byte() = Convert.FromBase64String(StrEncrypted)
        Dim mStream As System.IO.MemoryStream = New System.IO.MemoryStream(bDecrypt)
        Dim rmCrypto As System.Security.Cryptography.Rijndael = System.Security.Cryptography.Rijndael.Create()
        Dim _
        decryptor As System.Security.Cryptography.ICryptoTransform = _
            rmCrypto.CreateDecryptor(mRc2.Key, mRc2.IV)

        Dim mCrStream As System.Security.Cryptography.CryptoStream = New System.Security.Cryptography. _
            CryptoStream(mStream, decryptor, _
            System.Security.Cryptography.CryptoStreamMode.Read)

        ' VB sizes the array to Length + 1, so it always exceeds the plaintext and the unused tail
        ' stays zero.
        Dim Decrptd(bDecrypt.Length) As Byte
        mCrStream.Read(Decrptd, 0, Decrptd.Length)

        Dim ret As String = ByteConvert.GetString(Decrptd)
        mStream.Close()
        mCrStream.Close()

        ' Removes that zero tail, along with any NUL characters the original text held.
        Return _
            ret.Replace(ChrW(0), "")
    End Function

End Class
