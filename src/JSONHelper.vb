Imports System.Web.Script.Serialization
Public Class JSONHelper
    Private _success As Boolean
    Private _error As String
    Private _totalcount As Integer
    Private _tempdatafile As String
    Private _items As New List(Of Dictionary(Of String, Object))
    Private _item As New Dictionary(Of String, Object)

    Public Property Success() As Boolean
        Get
            Return _success
        End Get
        Set(ByVal value As Boolean)
            _success = value
        End Set
    End Property

    Public Property [Error]() As String
        Get
            Return _error
        End Get
        Set(ByVal value As String)
            _error = value
        End Set
    End Property

    Public Property TotalCount() As Integer
        Get
            Return _totalcount
        End Get
        Set(ByVal value As Integer)
            _totalcount = value
        End Set
    End Property

    Public Property TempDataFile() As String
        Get
            Return _tempdatafile
        End Get
        Set(ByVal value As String)
            _tempdatafile = value
        End Set
    End Property

    Public Sub AddItem(ByVal name As String, ByVal value As Object)
        _item(name) = value
    End Sub

    Public Sub ItemOk()
        _items.Add(_item)
        _item = New Dictionary(Of String, Object)
    End Sub

    Public Overrides Function ToString() As String
        Dim store As New Dictionary(Of String, Object)
        store.Add("success", _success)
        store.Add("error", _error)
        store.Add("totalCount", _totalcount)
        store.Add("TempDataFile", _tempdatafile)
        store.Add("data", _items)
        Return New JavaScriptSerializer().Serialize(store)
    End Function
End Class
