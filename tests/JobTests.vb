Imports Xunit

Public Class JobTests
    ''' <summary>
    ''' Three stored rows keyed by RowNo; each test compares a posted list against these rows.
    ''' </summary>
    Private Const Store As String = "{""success"":true,""error"":"""",""totalCount"":3,""TempDataFile"":""t"",""data"":[{""RowNo"":""1"",""Name"":""Ann""},{""RowNo"":""2"",""Name"":""Bob""},{""RowNo"":""3"",""Name"":""Cid""}]}"

    ' Writes the store into a temp data file and returns the token a page would hand out.
    Private Shared Function TempDataToken(ByVal storeLine As String) As String
        Dim path As String = IO.Path.GetTempFileName()
        IO.File.WriteAllText(path, storeLine & vbLf)
        ' The returned token names the temp file; it is the second argument ProcessData is given.
        Return DoEncryption.GetEncryptionString(path)
    End Function

    ' Runs a save and returns each event's rows as sorted "RowNo=Name" lists (adds come from a Hashtable).
    Private Shared Function Save(ByVal posted As String, ByVal token As String) As Dictionary(Of String, String)
        Dim seen As New Dictionary(Of String, String)
        ' Sorting the "RowNo=Name" pairs makes the result independent of row order; an event
        ' raised with no table gives "".
        Dim rows = Function(t As DataTable) If(t Is Nothing, "", String.Join(";", t.Rows.Cast(Of DataRow)().Select(Function(r) r("RowNo") & "=" & r("Name")).OrderBy(Function(s) s)))
        Dim p As New ProcessData(posted, token)
        ' Each handler overwrites its key, so an event that never fires leaves its key missing and
        ' reading it in a test throws.
        AddHandler p.OnProcessOriginalData, Sub(e) seen("original") = rows(e.Table)
        AddHandler p.OnProcessUpdateData, Sub(e) seen("update") = rows(e.Table)
        AddHandler p.OnProcessDeleteData, Sub(e) seen("delete") = rows(e.Table)
        AddHandler p.OnProcessAddData, Sub(e) seen("add") = rows(e.Table)
        p.funProcessData()
        Return seen
    End Function

    <Fact>
    Public Sub EncryptionRoundTripsTextLongerThanOneBlock()
        Dim text As String = "/tmp/grid/temp data file José 0123456789.json"
        Dim token As String = DoEncryption.GetEncryptionString(text)
        Assert.NotEqual(text, token)
        ' The decoded token must be 16 + 48 + 32 bytes; the 45-character text is 46 bytes in UTF-8
        ' because é takes two, and it must fill the 48 middle bytes.
        Assert.Equal(16 + 48 + 32, Convert.FromBase64String(token).Length)
        Assert.Equal(text, DoEncryption.GetDecryptionString(token))

        ' Each token has its own IV, and a changed token is refused.
        Assert.NotEqual(token, DoEncryption.GetEncryptionString(text))
        ' Swapping the first Base64 character alters the token's first byte, which lies in its
        ' leading 16 bytes.
        Dim changed As String = If(token(0) = "A"c, "B", "A") & token.Substring(1)
        Assert.Throws(Of Security.Cryptography.CryptographicException)(Function() DoEncryption.GetDecryptionString(changed))
    End Sub

    <Fact>
    Public Sub SaveSortsPostedRowsIntoUpdatedDeletedAndAdded()
        ' Row 1 changed becomes an update, row 2 missing a delete, row 3 identical nothing, and
        ' row 4 new an add.
        Dim seen = Save("[{""RowNo"":""1"",""Name"":""Anna""},{""RowNo"":""3"",""Name"":""Cid""},{""RowNo"":""4"",""Name"":""Dee""}]", TempDataToken(Store))
        Assert.Equal("1=Ann;2=Bob;3=Cid", seen("original"))
        Assert.Equal("1=Anna", seen("update"))
        Assert.Equal("2=Bob", seen("delete"))
        Assert.Equal("4=Dee", seen("add"))

        ' A cell posted as null is compared as empty.
        seen = Save("[{""RowNo"":""1"",""Name"":null}]", TempDataToken(Store))
        ' A null Name differs from "Ann", so row 1 is updated as "1="; rows 2 and 3 were not
        ' posted and are deleted.
        Assert.Equal("1=", seen("update"))
        Assert.Equal("2=Bob;3=Cid", seen("delete"))
    End Sub

    <Fact>
    Public Sub SecondPostIsComparedWithTheFirstPostsRows()
        Dim token As String = TempDataToken(Store)
        ' The same token is reused, so this first save's rows, including the escaped quotes and
        ' backslash, become the stored rows for the next save.
        Save("[{""RowNo"":""1"",""Name"":""Say \""hi\"" C:\\x""},{""RowNo"":""2"",""Name"":""Bob""}]", token)
        Dim seen = Save("[{""RowNo"":""1"",""Name"":""Say \""hi\"" C:\\x""},{""RowNo"":""5"",""Name"":""Eve""}]", token)
        Assert.Equal("1=Say ""hi"" C:\x;2=Bob", seen("original"))
        Assert.Equal("", seen("update"))
        Assert.Equal("2=Bob", seen("delete"))
        Assert.Equal("5=Eve", seen("add"))
    End Sub

    <Fact>
    Public Sub EmptyStoreAddsEveryRowAndPostWithoutRowNoDeletesEveryRow()
        ' Cutting Store at its first "[", which opens the data array, and appending "[]}" gives a
        ' store with no rows.
        Dim seen = Save("[{""RowNo"":""1"",""Name"":""Ann""},{""RowNo"":""2"",""Name"":""Bob""}]", TempDataToken(Store.Substring(0, Store.IndexOf("[")) & "[]}"))
        Assert.Equal("1=Ann;2=Bob", seen("add"))
        Assert.Equal("", seen("delete"))

        ' A row without RowNo matches no stored row, so all three stored rows are deleted, and it
        ' is not reported as added.
        seen = Save("[{""Name"":""Ann""}]", TempDataToken(Store))
        Assert.Equal("1=Ann;2=Bob;3=Cid", seen("delete"))
        Assert.Equal("", seen("add"))
    End Sub
End Class
