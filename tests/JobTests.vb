Imports Xunit

Public Class JobTests
    <Fact>
    Public Sub EncryptionRoundTripsTextLongerThanOneBlock()
        Dim text As String = "/tmp/grid/temp data file 0123456789.json"
        Dim token As String = DoEncryption.GetEncryptionString(text)
        Assert.NotEqual(text, token)
        Assert.Equal(48, Convert.FromBase64String(token).Length)
        Assert.Equal(text, DoEncryption.GetDecryptionString(token))
    End Sub
End Class
