Imports System.Web.Script.Serialization
Imports System.IO
''' <summary>
''' Holds one request's change set: the Add, Update and Delete tables are filled by diffing the
''' posted rows against the stored rows. Because they are only created when still Nothing, tables
''' that are preset or left from an earlier call on the same instance keep their rows and get more
''' appended.
''' </summary>
Public Class ProcessData
    Private dt_Add As DataTable
    Private dt_Update As DataTable
    Private dt_Delete As DataTable
    Private dt_Original As DataTable
    ''' <summary>
    ''' Posted JSON array of row objects, as given to the constructor; funProcessData reads it.
    ''' </summary>
    Private RequestData As String
    ''' <summary>
    ''' Passed through jalviLin.DoEncryption.GetDecryptionString, and the result is used as the path
    ''' that is both read and rewritten.
    ''' </summary>
    Private RequestTempDataFile As String
    Private m_Page As Web.UI.Page

#Region "Json Store Object"
    ''' <summary>
    ''' JavaScriptSerializer fills this type from the stored file by matching public property names.
    ''' Data holds the stored rows as deserialized objects.
    ''' </summary>
    Public Class jsonStore
        Private _success As Boolean
        Private _error As String
        Private _totalcount As Integer
        Private _singleinfo As String
        Private _tempdatafile As String
        Private _data As Object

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

        Public Property SingleInfo() As String
            Get
                Return _singleinfo
            End Get
            Set(ByVal value As String)
                _singleinfo = value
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

        ''' <summary>
        ''' Declared as Object, so a JSON array arrives as a generic array that funProcessData
        ''' converts with ConvertToType(Of Object()).
        ''' </summary>
        Public Property Data() As Object
            Get
                Return _data
            End Get
            Set(ByVal value As Object)
                _data = value
            End Set
        End Property
    End Class
#End Region

#Region "Event Handle - OnProcessOriginalData"

    ''' <summary>
    ''' Each of the four argument classes wraps one table for its event. The table can be Nothing,
    ''' for example when no row was updated or deleted.
    ''' </summary>
    Public Class ProcessOriginalDataArgs
        Private _table As DataTable
        Public Sub New(ByVal tb As DataTable)
            _table = tb
        End Sub
        Public Property Table() As DataTable
            Get
                Return _table
            End Get
            Set(ByVal value As DataTable)
                _table = value
            End Set
        End Property

    End Class
    Public Delegate Sub ProcessOriginalDataHandler(ByVal e As ProcessOriginalDataArgs)
    Public Event OnProcessOriginalData As ProcessOriginalDataHandler
#End Region

#Region "Event Handle - OnProcessAddData"

    Public Class ProcessAddDataArgs
        Private _table As DataTable
        Public Sub New(ByVal tb As DataTable)
            _table = tb
        End Sub
        Public Property Table() As DataTable
            Get
                Return _table
            End Get
            Set(ByVal value As DataTable)
                _table = value
            End Set
        End Property

    End Class
    Public Delegate Sub ProcessAddDataHandler(ByVal e As ProcessAddDataArgs)
    Public Event OnProcessAddData As ProcessAddDataHandler
#End Region

#Region "Event Handle - OnProcessUpdateData"

    Public Class ProcessUpdateDataArgs
        Private _table As DataTable
        Public Sub New(ByVal tb As DataTable)
            _table = tb
        End Sub
        Public Property Table() As DataTable
            Get
                Return _table
            End Get
            Set(ByVal value As DataTable)
                _table = value
            End Set
        End Property

    End Class
    Public Delegate Sub ProcessUpdateDataHandler(ByVal e As ProcessUpdateDataArgs)
    Public Event OnProcessUpdateData As ProcessUpdateDataHandler
#End Region

#Region "Event Handle - OnProcessDeleteData"

    Public Class ProcessDeleteDataArgs
        Private _table As DataTable
        Public Sub New(ByVal tb As DataTable)
            _table = tb
        End Sub
        Public Property Table() As DataTable
            Get
                Return _table
            End Get
            Set(ByVal value As DataTable)
                _table = value
            End Set
        End Property

    End Class
    Public Delegate Sub ProcessDeleteDataHandler(ByVal e As ProcessDeleteDataArgs)
    Public Event OnProcessDeleteData As ProcessDeleteDataHandler
#End Region

    ''' <summary>
    ''' Exposes the same field that funGetProcessData fills, so handlers and callers see one shared
    ''' table.
    ''' </summary>
    Public Property AddData() As DataTable
        Get
            Return dt_Add
        End Get
        Set(ByVal value As DataTable)
            dt_Add = value
        End Set
    End Property

    Public Property UpdateData() As DataTable
        Get
            Return dt_Update
        End Get
        Set(ByVal value As DataTable)
            dt_Update = value
        End Set
    End Property

    Public Property DeleteData() As DataTable
        Get
            Return dt_Delete
        End Get
        Set(ByVal value As DataTable)
            dt_Delete = value
        End Set
    End Property

    Public Property OriginalData() As DataTable
        Get
            Return dt_Original
        End Get
        Set(ByVal value As DataTable)
            dt_Original = value
        End Set
    End Property

    Public Property Data() As String
        Get
            Return RequestData
        End Get
        Set(ByVal value As String)
            RequestData = value
        End Set
    End Property

    Public Property TempDataFile() As String
        Get
            Return RequestTempDataFile
        End Get
        Set(ByVal value As String)
            RequestTempDataFile = value
        End Set
    End Property

    ''' <summary>
    ''' Only stores the inputs; no work is done until funProcessData is called.
    ''' </summary>
    Public Sub New(ByVal strRequestData As String, ByVal strRequestTempDataFile As String)
        RequestData = strRequestData
        RequestTempDataFile = strRequestTempDataFile
    End Sub

    ''' <summary>
    ''' Runs the whole cycle: it parses the posted rows, reads the stored rows, diffs them while
    ''' raising the events, then rewrites the stored file with the posted rows.
    ''' </summary>
    Public Sub funProcessData()
        Dim jstore As jsonStore
        Dim strResult As String = Me.RequestData
        Dim dtOriginal As DataTable
        Dim dtSave As DataTable
        Dim JavaScriptSerializer As JavaScriptSerializer
        Dim jsonArray As Object
        Dim sr As StreamReader
        Dim strJson As String
        Dim strJsonDecryptData As String
        Dim strJsonDecrypt As String
        Dim strTempDataFile As String = Me.RequestTempDataFile


        JavaScriptSerializer = New JavaScriptSerializer()
        ' Under Option Strict Off the Object result is passed late-bound to the Array parameter. A
        ' JSON array yields an array of dictionaries, one per row.
        jsonArray = JavaScriptSerializer.DeserializeObject(strResult)
        dtSave = Me.funConvertToDataTable(jsonArray)


        strJsonDecrypt = jalviLin.DoEncryption.GetDecryptionString(strTempDataFile)
        sr = New StreamReader(strJsonDecrypt)
        ' Only the first line is read. funWriteIntoTempDataFile writes the whole JSON with a
        ' single WriteLine, which keeps the two in step.
        strJsonDecryptData = sr.ReadLine()
        sr.Close()
        jstore = JavaScriptSerializer.Deserialize(Of jsonStore)(strJsonDecryptData)

        ' Data must deserialize to an array; ConvertToType turns the generic object into Object()
        ' before the table is built.
        dtOriginal = Me.funConvertToDataTable(JavaScriptSerializer.ConvertToType(Of Object())(jstore.Data))
        ' The diff must run before the write. The write replaces the stored rows, and the diff
        ' needs them as the original.
        Me.funGetProcessData(dtOriginal, dtSave)
        ' The posted rows become the new stored rows, so the next request is diffed against what
        ' was just saved.
        Me.funWriteIntoTempDataFile(jstore, dtSave)
        strJson = JavaScriptSerializer.Serialize(jstore)
    End Sub

    ''' <summary>
    ''' Builds an all-string table whose columns come from the keys of the first element only. A
    ''' later row with an extra key fails when that key is assigned, while a missing key leaves that
    ''' cell DBNull.
    ''' </summary>
    Protected Function funConvertToDataTable(ByVal objDictonaryArray As Array) As DataTable
        Dim myDr As DataRow
        Dim optionDT As DataTable
        Dim onCol As KeyValuePair(Of String, Object)
        Dim rowJObject As Object
        Dim onDic As KeyValuePair(Of String, Object)

        If objDictonaryArray Is Nothing Then
            Return Nothing
        End If
        ' An empty array gives Nothing, not an empty table. funGetProcessData treats Nothing as
        ' "no rows".
        If objDictonaryArray.Length <= 0 Then
            Return Nothing
        End If
        optionDT = New DataTable()

        If objDictonaryArray.Length > 0 Then
            Dim tmpCols As Object = objDictonaryArray(0)
            With optionDT
                For Each onCol In tmpCols
                    .Columns.Add(onCol.Key, Type.GetType("System.String"))
                Next
            End With

            ' RowNo is the key the diff matches on, so input without it is rejected as Nothing.
            If Not optionDT.Columns.Contains("RowNo") Then
                Return Nothing
            End If
        End If

        For Each rowJObject In objDictonaryArray
            myDr = optionDT.NewRow()
            For Each onDic In rowJObject
                ' Values are stored into String columns, so a number such as 3 becomes "3". Keys
                ' later match on these strings.
                myDr.Item(onDic.Key) = onDic.Value
            Next
            optionDT.Rows.Add(myDr)
        Next
        Return optionDT
    End Function

    ''' <summary>
    ''' Copies the status fields from the stored object and then emits each row as name/string
    ''' pairs, with ItemOk closing each row. The file is opened with append False, so the previous
    ''' contents are replaced.
    ''' </summary>
    Protected Sub funWriteIntoTempDataFile(ByVal jstore As jsonStore, ByVal dtSave As DataTable)
        Dim myJsonHelper As JSONHelper
        Dim myStringJSON As String
        Dim sw As StreamWriter

        myJsonHelper = New JSONHelper()
        myJsonHelper.success = jstore.Success
        myJsonHelper.TempDataFile = jstore.TempDataFile
        myJsonHelper.error = jstore.Error
        myJsonHelper.TotalCount = jstore.TotalCount

        ' When there are no saved rows, only the status fields are written.
        If dtSave IsNot Nothing AndAlso dtSave.Rows.Count > 0 Then
            For i As Integer = 0 To dtSave.Rows.Count - 1
                For j As Integer = 0 To dtSave.Columns.Count - 1
                    myJsonHelper.AddItem(dtSave.Columns(j).ColumnName, dtSave.Rows(i).Item(dtSave.Columns(j).ColumnName).ToString())
                Next
                myJsonHelper.ItemOk()
            Next

        End If
        myStringJSON = myJsonHelper.ToString()
        sw = New StreamWriter(jalviLin.DoEncryption.GetDecryptionString(RequestTempDataFile), False)
        sw.WriteLine(myStringJSON)
        sw.Close()
    End Sub

    ''' <summary>
    ''' Each posted row is classified by RowNo. For example, with stored rows 1, 2, 3 and posted
    ''' rows 1 (edited), 3 (unchanged) and 4, row 1 is imported into UpdateData, original row 2 into
    ''' DeleteData, and row 4 into AddData, while row 3 is dropped.
    ''' </summary>
    Private Sub funGetProcessData(ByVal dtOriginal As Data.DataTable, ByVal dtSave As Data.DataTable)
        ' If one side is Nothing, it is replaced with an empty clone of the other, so every stored
        ' row becomes a delete or every posted row becomes an add. These reassignments are local
        ' because the parameters are ByVal.
        If dtOriginal Is Nothing Then
            If dtSave Is Nothing Then
                Exit Sub
            Else
                dtOriginal = dtSave.Clone()
            End If
        End If

        If dtSave Is Nothing Then
            If dtOriginal Is Nothing Then
                Exit Sub
            Else
                dtSave = dtOriginal.Clone()
            End If
        End If


        Dim i As Integer
        Dim j As Integer

        ' Handlers receive the stored rows before any classification takes place.
        OriginalData = dtOriginal
        RaiseEvent OnProcessOriginalData(New ProcessOriginalDataArgs(dt_Original))

        ' Maps each posted row by RowNo. A duplicate RowNo makes Hashtable.Add throw, and an empty
        ' RowNo cell is DBNull and cannot match any stored row.
        Dim tb As New Hashtable()
        For i = 0 To dtSave.Rows.Count - 1
            tb.Add(dtSave.Rows(i)("RowNo"), dtSave.Rows(i))
        Next

        Dim found As Boolean = False
        Dim r As Data.DataRow
        Dim with_row As Data.DataRow
        For i = 0 To dtOriginal.Rows.Count - 1
            found = False
            r = dtOriginal.Rows(i)
            If tb.ContainsKey(r("RowNo")) Then
                with_row = tb(r("RowNo")) 'In postdata, we have a row in the original.

                For j = 0 To dtOriginal.Columns.Count - 1
                    ' Every column of the stored table is looked up by name in the posted row, so
                    ' the posted data must contain each stored column. Values are compared as
                    ' strings.
                    If r(j).ToString() <> with_row(dtOriginal.Columns(j).ColumnName).ToString() Then
                        found = True
                    End If
                Next

                If found Then 'We have found the row and the row's value has different on orginaldata.
                    If UpdateData Is Nothing Then
                        ' The clone gives UpdateData the stored schema. The posted row is what
                        ' gets imported, so the new values are recorded.
                        UpdateData = dtOriginal.Clone() 'Here we create a dtUpdate is to put the update data on it.
                    End If
                    With UpdateData
                        .ImportRow(with_row)
                    End With
                    ' Matched rows are removed in both branches so that, after the loop, the table
                    ' holds only RowNos absent from the stored data.
                    tb.Remove(r("RowNo")) ' Because it has been update, so we remove from the hashtable.
                Else
                    tb.Remove(r("RowNo")) 'The row has no change.
                End If

            Else 'The row is not in the postdata, so it has been deleted.
                ' For a deletion, the stored row is kept, since no posted version exists.
                with_row = dtOriginal.Rows(i)
                If DeleteData Is Nothing Then
                    DeleteData = dtOriginal.Clone() 'Need make a dataTable for put the DeleteData.
                End If
                With DeleteData
                    .ImportRow(with_row)
                End With
            End If

            ' This runs only when the stored table has rows. The check after the loop also covers
            ' the empty case.
            If AddData Is Nothing Then
                AddData = dtOriginal.Clone()
            End If
        Next
        'Raise Event about OnProcessUpdateData.
        RaiseEvent OnProcessUpdateData(New ProcessUpdateDataArgs(dt_Update))
        'Raise event about OnProcessDeleteData.
        RaiseEvent OnProcessDeleteData(New ProcessDeleteDataArgs(dt_Delete))

        ' Update and delete have already been raised by this point, with Nothing when no row fell
        ' into that group. Add is raised last, with a table that always exists, possibly empty.
        If AddData Is Nothing Then
            AddData = dtOriginal.Clone()
        End If
        With AddData
            ' Hashtable order is unspecified, so added rows are not guaranteed to follow their
            ' posted order.
            For Each ent As DictionaryEntry In tb
                .ImportRow(CType(ent.Value, DataRow))
            Next
        End With
        'Raise event about OnProcessAddData.
        RaiseEvent OnProcessAddData(New ProcessAddDataArgs(dt_Add))
    End Sub
End Class
