Imports System.Web.Script.Serialization
''' <summary>
''' JSONHelper builds rows one name/value pair at a time and serializes them with the inherited
''' Success, Error, TotalCount and TempDataFile members into one JSON object.
''' </summary>
Public Class JSONHelper
    Inherits ProcessData.jsonStore
    Private _items As New List(Of Dictionary(Of String, Object))
    Private _item As New Dictionary(Of String, Object)

    Public Sub AddItem(ByVal name As String, ByVal value As Object)
        ' Setting by indexer means a repeated name overwrites the earlier value for the current
        ' row.
        _item(name) = value
    End Sub

    Public Sub ItemOk()
        ' The finished row is kept and a fresh dictionary is started, so later AddItem calls
        ' cannot change it; pairs added after the last ItemOk are not serialized.
        _items.Add(_item)
        _item = New Dictionary(Of String, Object)
    End Sub

    Public Overrides Function ToString() As String
        Dim store As New Dictionary(Of String, Object)
        store.Add("success", Success)
        store.Add("error", [Error])
        store.Add("totalCount", TotalCount)
        store.Add("TempDataFile", TempDataFile)
        store.Add("data", _items)
        Return New JavaScriptSerializer().Serialize(store)
    End Function
End Class
