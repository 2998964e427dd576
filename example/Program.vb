' The calling page's part: hands out the temp data file's path encrypted, then saves a post.
' Usage: Example.exe <temp data file> <posted rows file>
Module Program
    Sub Main(ByVal args As String())
        Dim save As New ProcessData(IO.File.ReadAllText(args(1)), DoEncryption.GetEncryptionString(IO.Path.GetFullPath(args(0))))
        AddHandler save.OnProcessOriginalData, Sub(e) Print("Original", e.Table)
        AddHandler save.OnProcessUpdateData, Sub(e) Print("Updated", e.Table)
        AddHandler save.OnProcessDeleteData, Sub(e) Print("Deleted", e.Table)
        AddHandler save.OnProcessAddData, Sub(e) Print("Added", e.Table)
        save.funProcessData()
    End Sub

    Private Sub Print(ByVal title As String, ByVal table As Data.DataTable)
        Console.WriteLine(title & ":")
        If table Is Nothing Then Return
        For Each row As Data.DataRow In table.Rows
            Console.WriteLine("  " & String.Join(", ", row.ItemArray))
        Next
    End Sub
End Module
