' Keeps a list of buttons with an id lookup dictionary and a cached id list, both kept in line by
' the Add and Remove overloads. On top of the list it offers filtering by PayPal code, paging and
' property sorting into new lists, CSV export to a file or an HTTP response, and bulk save, delete
' or clone against a data source. Cloning to a local data source runs in one transaction that
' commits only if every copy saves.
Option Strict On
Option Explicit On

Imports System
Imports System.Collections.Generic
Imports System.IO
Imports System.Web
Imports CultureInfo = System.Globalization.CultureInfo
Imports Framework
Imports SchemaAudit

<Serializable()> _
<CLSCompliant(True)> _
Public Class CButtonList
    Inherits List(Of CButton)

#Region "Member Variables"

    Private m_ids As List(Of Int32)

#End Region

#Region "Public Interface"

    Public Function Search(ByVal nameOrId As String) As CButtonList
        ' Null is treated as empty; input is trimmed and lowercased, so "  AB " searches for "ab".
        If IsNothing(nameOrId) Then nameOrId = String.Empty
        nameOrId = nameOrId.Trim().ToLower()


        ' An empty search returns this same list, not a copy, so changes to the result show up
        ' here.
        If String.IsNullOrEmpty(nameOrId) Then Return Me
        Dim matches As New CButtonList()

        For Each obj As CButton In Me
            If Match(nameOrId, obj) Then matches.Add(obj)
        Next

        Return matches
    End Function

    Private Function Match(ByVal name As String, ByVal obj As CButton) As Boolean
        If String.IsNullOrEmpty(name) Then Return True
        ' Only the PayPal code is compared, case-insensitively as a substring: "ab" matches code
        ' "XABY"; name and id are never checked.
        If (Not IsNothing(obj.ButtonPaypalCode)) AndAlso obj.ButtonPaypalCode.ToLower.Contains(name) Then Return True
        Return False
    End Function

#Region "Cloners"

    Public Function Clone(ByVal target As CDataSrc) As CButtonList
        ' A remote data source gets no local transaction, so each clone is saved on its own.
        If TypeOf target Is CDataSrcRemote Then
            Return Clone(target, Nothing)
        End If

        Dim conn As IDbConnection = target.Local.Connection
        ' All clones share this transaction: if any save throws, every earlier save is rolled
        ' back, and the connection is closed on both paths.
        Dim tx As IDbTransaction = conn.BeginTransaction()
        Try
            Dim clones As CButtonList = Clone(target, tx)
            tx.Commit()

            Return clones
        Catch
            tx.Rollback()
            Throw
        Finally
            conn.Close()
        End Try
    End Function

    Public Function Clone(ByVal target As CDataSrc, ByVal txOrNull As IDbTransaction) As CButtonList
        Dim clones As CButtonList = New CButtonList(Me.Count)

        For Each obj As CButton In Me
            clones.Add(obj.Clone(target, txOrNull))
        Next

        Return clones
    End Function

#End Region

#Region "CSV Exporters"

    Public Sub ExportToCsv(ByVal response As HttpResponse)
        ExportToCsv(response, "Buttons.csv")
    End Sub

    Public Sub ExportToCsv(ByVal response As HttpResponse, ByVal fileName As String)
        ' Called before any row is written to the output stream.
        CDataSrc.ExportToCsv(response, fileName)

        Dim sw As New StreamWriter(response.OutputStream)
        ExportToCsv(sw)
        sw.Flush()

        ' Ends the response, so code after this call in the same request does not run.
        response.End()
    End Sub

    Public Sub ExportToCsv(ByVal filePath As String)
        Using sw As StreamWriter = New StreamWriter(filePath)
            ExportToCsv(sw)
        End Using
    End Sub

    Protected Sub ExportToCsv(ByVal sw As StreamWriter)
        ' ButtonName is not exported; the value array below must keep this column order.
        Dim columnNames As String() = New String() {"ButtonId", "ButtonPaypalCode", "ButtonPrice", "ButtonCreated"}
        CDataSrc.ExportToCsv(columnNames, sw)
        For Each obj As CButton In Me
            Dim values As Object() = New Object() {obj.ButtonId, obj.ButtonPaypalCode, obj.ButtonPrice, obj.ButtonCreated}
            CDataSrc.ExportToCsv(values, sw)
        Next
    End Sub
#End Region

#End Region

#Region "Constructors"

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal capacity As Integer)
        MyBase.New(capacity)
    End Sub

    Public Sub New(ByVal list As CButtonList)
        MyBase.New(list)
        ' The copy gets its own copy of the source list's index dictionary, so Add and Remove on
        ' either list leave the other's index alone.
        If Not IsNothing(list._index) Then Me._index = New Dictionary(Of Int32, CButton)(list._index)
    End Sub

    Public Sub New(ByVal list As System.Collections.IList)
        MyBase.New(list.Count)
        For Each obj As CButton In list
            MyBase.Add(obj)
        Next

    End Sub

#End Region

#Region "Methods"

    Public Function Top(ByVal count As Integer) As CButtonList
        ' Asking for at least the whole list returns this same instance, not a copy.
        If count >= Me.Count Then Return Me
        Return New CButtonList(CUtilities.Page(Me, count, 0))
    End Function

    Public Function Bottom(ByVal count As Integer) As CButtonList
        ' Count is clamped to the list size: with 5 items, Bottom(2) takes GetRange(3, 2), the
        ' last two items, and Bottom(9) takes all five.
        If count > Me.Count Then count = Me.Count
        Return New CButtonList(Me.GetRange(Me.Count - count, count))
    End Function

    Public Function Page(ByVal pageSize As Integer, ByVal pageIndex As Integer) As CButtonList
        Return New CButtonList(CUtilities.Page(Me, pageSize, pageIndex))
    End Function

    Public Function HaveSameValue(ByVal propertyName As String) As Boolean
        Return CReflection.HaveSameValue(Me, propertyName)
    End Function

    Public Sub SetSameValue(ByVal propertyName As String, ByVal value As Object)
        CReflection.SetSameValue(Me, propertyName, value)
    End Sub

    Public Function SortBy(ByVal propertyName As String, Optional ByVal descending As Boolean = False) As CButtonList
        ' Sorts a copy, so this list keeps its order; an empty list returns an empty copy.
        Dim newList As CButtonList = New CButtonList(Me)
        If Me.Count = 0 Then Return newList

        newList.Sort(New CButtonList_SortBy(propertyName, descending, Me))
        Return newList
    End Function

    Private Class CButtonList_SortBy
        Inherits CReflection.GenericSortBy
        Implements IComparer(Of CButton)

        Public Sub New(ByVal propertyName As String, _
                       ByVal descending As Boolean, _
                       ByVal list As System.Collections.IList)
            MyBase.New(propertyName, descending, list)
        End Sub

        Public Overloads Function Compare( _
            ByVal x As CButton, ByVal y As CButton) As Integer _
            Implements IComparer(Of CButton).Compare
            Return MyBase.Compare(x, y)
        End Function

    End Class

    Public Sub SaveAll()
        If Me.Count = 0 Then Return

        ' The first item's data source is used for the whole list; an empty list does nothing.
        Me.SaveAll(Me(0).DataSrc)
    End Sub

    Public Sub DeleteAll()
        If Me.Count = 0 Then Return

        Me.DeleteAll(Me(0).DataSrc)
    End Sub

    Public Sub SaveAll(ByVal dataSrc As CDataSrc)
        dataSrc.BulkSave(Me)
    End Sub

    Public Sub DeleteAll(ByVal dataSrc As CDataSrc)
        dataSrc.BulkDelete(Me)
    End Sub

    Public Sub SaveAll(ByVal txOrNull As IDbTransaction)
        ' Saves one by one in list order; an exception stops the loop and leaves earlier saves in
        ' place unless txOrNull is rolled back.
        For Each obj As CButton In Me
            obj.Save(txOrNull)
        Next
    End Sub

    Public Sub DeleteAll(ByVal txOrNull As IDbTransaction)
        For Each obj As CButton In Me
            obj.Delete(txOrNull)
        Next
    End Sub

    Public Sub SaveAll(ByVal txIsolationLevel As IsolationLevel)
        If Me.Count = 0 Then Return

        Me.SaveAll(Me(0).DataSrc, txIsolationLevel)
    End Sub

    Public Sub DeleteAll(ByVal txIsolationLevel As IsolationLevel)
        If Me.Count = 0 Then Return

        Me.DeleteAll(Me(0).DataSrc, txIsolationLevel)
    End Sub

    Public Sub SaveAll(ByVal dataSrc As CDataSrc, ByVal txIsolationLevel As IsolationLevel)
        dataSrc.BulkSave(Me, txIsolationLevel)
    End Sub

    Public Sub DeleteAll(ByVal dataSrc As CDataSrc, ByVal txIsolationLevel As IsolationLevel)
        dataSrc.BulkDelete(Me, txIsolationLevel)
    End Sub

#End Region

#Region "Properties"

    Public ReadOnly Property Ids() As List(Of Int32)
        Get
            ' Built on the first read and then returned as is until Add or Remove drops it.
            If m_ids Is Nothing Then
                Dim list As List(Of Int32) = New List(Of Int32)(Me.Count)
                For Each obj As CButton In Me
                    list.Add(obj.ButtonId)
                Next

                m_ids = list
            End If

            ' The cached list itself is returned, so changing it changes what later readers see.
            Return m_ids
        End Get
    End Property

    Public Function GetByIds(ByVal ids As System.Collections.Generic.List(Of Int32)) As CButtonList
        ' Result follows the order of ids; missing ids are skipped and repeats are kept, so ids
        ' {3, 9, 3} with no 9 gives [b3, b3].
        Dim list As CButtonList = New CButtonList(ids.Count)
        For Each id As Int32 In ids
            Dim obj As CButton = GetById(id)
            If (Not obj Is Nothing) Then list.Add(obj)
        Next

        Return list
    End Function

#Region "Index"

    Public Overloads Sub Add(ByVal item As CButton)
        If Not IsNothing(_index) Then
            ' A duplicate id keeps the first object in the index, while the list still takes the
            ' new item.
            If Not _index.ContainsKey(item.ButtonId) Then
                _index(item.ButtonId) = item
            End If
        End If

        MyBase.Add(item)
        ResetIndexes()
    End Sub

    Public Overloads Sub Remove(ByVal item As CButton)
        If Not IsNothing(_index) Then
            ' The id is dropped even when the item is not in the list; the index then has fewer
            ' entries than the list and is rebuilt on its next read.
            If _index.ContainsKey(item.ButtonId) Then
                _index.Remove(item.ButtonId)
            End If
        End If

        MyBase.Remove(item)
        ResetIndexes()
    End Sub

    ''' <summary>
    ''' Add and Remove drop the id list, so it is built
    ''' afresh from the current items on its next read.
    ''' </summary>
    Private Sub ResetIndexes()
        m_ids = Nothing
    End Sub

    Public Overloads Sub Add(ByVal itemsToAdd As IList(Of CButton))
        For Each obj As CButton In itemsToAdd
            Add(obj)
        Next
    End Sub

    Public Overloads Sub Remove(ByVal itemsToRemove As IList(Of CButton))
        For Each obj As CButton In itemsToRemove
            Remove(obj)
        Next
    End Sub

    Public Function GetById(ByVal buttonId As Int32) As CButton
        Dim item As CButton = Nothing
        ' Returns Nothing when the id is absent.
        Index.TryGetValue(buttonId, item)
        Return item
    End Function

    Private ReadOnly Property Index() As Dictionary(Of Int32, CButton)
        Get
            If Not IsNothing(_index) Then
                ' The count check also brings the index back in line after AddRange, Insert or
                ' other base List calls that skip these overloads.
                If _index.Count = Count Then Return _index
            End If

            ' Filled before it is stored, so a reader on another thread never sees a part-built index.
            Dim result As New Dictionary(Of Int32, CButton)(Count)
            For Each obj As CButton In Me
                ' With duplicate ids the later object wins, and the index stays smaller than the
                ' list, so it is rebuilt on every read: 3 items with ids {1, 2, 2} give 2 entries.
                result(obj.ButtonId) = obj
            Next

            _index = result
            Return _index
        End Get
    End Property

    ''' <summary>
    ''' Not serialized, so a deserialized list starts without an index and builds it on the first
    ''' GetById.
    ''' </summary>
    <NonSerialized()> _
    Private _index As Dictionary(Of Int32, CButton)

#End Region

#End Region
End Class
