' Holds CReminder objects as a list and adds keyword or id search, paging, sorting by property
' name, CSV export, cloning into another data source, and bulk save or delete. Lookups by reminder
' id and by order id use dictionaries built lazily from the current items. The shadowed Add and
' Remove keep the id dictionary in step, and they drop the id list and order-id groups so both are
' rebuilt on their next read. Search with no text, and Top with a count at or above the size,
' return this same instance rather than a copy, so changes to that result change this list.
Option Explicit On
Option Strict On

Imports Framework
Imports System.IO
Imports System.Web

<System.Serializable()>
<System.CLSCompliant(True)>
Public Class CReminderList
    Inherits List(Of CReminder)

#Region " Search "

    ''' <summary>
    ''' The search text is trimmed and lower-cased before matching. Nothing, empty or all-space text
    ''' returns this list itself. Any other text returns a new list holding the matching items in
    ''' their original order.
    ''' </summary>
    Public Function Search(ByVal nameOrId As String) As CReminderList

        If IsNothing(nameOrId) Then
            nameOrId = String.Empty
        End If

        'No empty spaces
        nameOrId = nameOrId.Trim()

        'ToLower
        nameOrId = nameOrId.ToLower()

        If Not String.IsNullOrEmpty(nameOrId) Then
        End If

        'No Search Conditions? Return all
        If (String.IsNullOrEmpty(nameOrId)) Then
            Return Me
        End If

        'Search by Previous Conditions
        Dim result As CReminderList = New CReminderList
        For Each obj As CReminder In Me
            If Match(nameOrId, obj) Then
                result.Add(obj)
            End If
        Next

        Return result
    End Function

    ''' <summary>
    ''' Text that parses as an integer matches only on ReminderId, so "42" finds reminder 42 and
    ''' never a product named "Model 42". Other text is matched as a substring of the lower-cased
    ''' product name, customer name or customer email, and a Nothing field is skipped. Empty text
    ''' matches every item.
    ''' </summary>
    Private Function Match(ByVal name As String, ByVal obj As CReminder) As Boolean

        If Not String.IsNullOrEmpty(name) Then
            Dim id As Integer
            If Integer.TryParse(name, id) Then Return obj.ReminderId = id
            For Each s As String In New String() {obj.ProductName, obj.CustomerName, obj.CustomerEmail}
                If Not IsNothing(s) AndAlso s.ToLower.Contains(name) Then Return True
            Next
            Return False
        End If
        Return True
    End Function

#End Region

#Region " Clone "

    ''' <summary>
    ''' For a remote data source the items are cloned with no transaction. For a local source all
    ''' clones share one transaction: every clone is committed together, or on any exception all are
    ''' rolled back and the exception is rethrown. The connection is closed in both cases.
    ''' </summary>
    Public Function Clone(ByVal target As CDataSrc) As CReminderList
        If TypeOf target Is CDataSrcRemote Then
            Return Clone(target, Nothing)
        Else
            Dim conn As IDbConnection = target.Local.Connection()
            Dim tx As IDbTransaction = conn.BeginTransaction()
            Try
                Dim objList As CReminderList = Clone(target, tx)
                tx.Commit()
                Return objList
            Catch
                tx.Rollback()
                Throw
            Finally
                conn.Close()
            End Try
        End If
    End Function

    ''' <summary>
    ''' Clones each item into target in list order using the given transaction, which may be
    ''' Nothing. The result has the same length and order as this list.
    ''' </summary>
    Public Function Clone(ByVal target As CDataSrc, ByVal txOrNull As IDbTransaction) As CReminderList
        Dim lstResult As CReminderList = New CReminderList(Me.Count)
        For Each obj As CReminder In Me
            lstResult.Add(obj.Clone(target, txOrNull))
        Next
        Return lstResult
    End Function

#End Region

#Region " ExportToCsv "

    Public Sub ExportToCsv(ByVal response As HttpResponse)
        Me.ExportToCsv(response, "Reminders.csv")
    End Sub

    ''' <summary>
    ''' The writer is flushed before response.End because End stops the request, and any text still
    ''' buffered in the writer would never reach the client.
    ''' </summary>
    Public Sub ExportToCsv(ByVal response As HttpResponse, ByVal fileName As String)
        CDataSrc.ExportToCsv(response, fileName)
        Dim writer As StreamWriter = New StreamWriter(response.OutputStream)
        ExportToCsv(writer)
        writer.Flush()
        response.End()
    End Sub

    ''' <summary>
    ''' The Using block disposes the writer, which flushes and closes the file even when writing
    ''' throws. An existing file at filePath is overwritten.
    ''' </summary>
    Public Sub ExportToCsv(ByVal filePath As String)
        Using writer As StreamWriter = New StreamWriter(filePath)
            ExportToCsv(writer)
        End Using
    End Sub

    ''' <summary>
    ''' Writes one header row, then one row per item in list order. The four header names and the
    ''' four fields must stay in the same order, or the columns are mislabelled.
    ''' </summary>
    Protected Sub ExportToCsv(ByVal sw As StreamWriter)
        Dim arrHeader() As String = New String() {"ReminderId", "ReminderOrderId", "ReminderMessageHtmlGz", "ReminderCreated"}
        CDataSrc.ExportToCsv(arrHeader, sw)
        For Each obj As CReminder In Me
            Dim arrFields() As Object = New Object() {obj.ReminderId, obj.ReminderOrderId, obj.ReminderMessageHtmlGz, obj.ReminderCreated}
            CDataSrc.ExportToCsv(arrFields, sw)
        Next
    End Sub

#End Region

#Region " Set Parent Properties "

    ''' <summary>
    ''' Assigns the same COrder to every item in the list. An empty list is left unchanged.
    ''' </summary>
    Public WriteOnly Property Order() As COrder
        Set(ByVal value As COrder)
            For Each obj As CReminder In Me
                obj.Order = value
            Next
        End Set
    End Property

#End Region

#Region " Constructors "

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal capacity As Integer)
        MyBase.New(capacity)
    End Sub

    Public Sub New(ByVal list As CReminderList)
        MyBase.New(list)
        ' The copy gets its own copy of the source's dictionary, so an Add on either list leaves
        ' the other's index alone.
        If Not IsNothing(list._index) Then _index = New Dictionary(Of Integer, CReminder)(list._index)
    End Sub

    ''' <summary>
    ''' Builds a list from any IList, such as the result of GetRange or CUtilities.Page. Each
    ''' element is cast to CReminder, so an element of another type throws. MyBase.Add bypasses the
    ''' shadowed Add, but this new list has no id dictionary or caches yet.
    ''' </summary>
    Public Sub New(ByVal list As System.Collections.IList)
        MyBase.New(list.Count)
        For Each obj As CReminder In list
            MyBase.Add(obj)
        Next
    End Sub

#End Region

#Region "Paging "

    ''' <summary>
    ''' A count at or above the size returns this list itself. A smaller count returns a new list
    ''' made from page 0 of size count from CUtilities.Page.
    ''' </summary>
    Public Function Top(ByVal count As Integer) As CReminderList
        If count >= Me.Count Then Return Me
        Return New CReminderList(CUtilities.Page(Me, count, 0))
    End Function

    ''' <summary>
    ''' Count is clamped to the size so the start index is never negative. With 10 items and a count
    ''' of 3, GetRange(7, 3) returns items 7 to 9 in a new list. A negative count makes GetRange
    ''' throw.
    ''' </summary>
    Public Function Bottom(ByVal count As Integer) As CReminderList
        If count > Me.Count Then count = Me.Count
        Return New CReminderList(Me.GetRange(Me.Count - count, count))
    End Function

    Public Function Page(ByVal pageSize As Integer, ByVal pageIndex As Integer) As CReminderList
        Return New CReminderList(CUtilities.Page(Me, pageSize, pageIndex))
    End Function

#End Region

#Region " Bulk Operations "

    ''' <summary>
    ''' Both bulk methods pass this whole list and the property name to CReflection, which resolves
    ''' the name.
    ''' </summary>
    Public Function HaveSameValue(ByVal propertyName As String) As System.Boolean
        Return CReflection.HaveSameValue(Me, propertyName)
    End Function

    Public Sub SetSameValue(ByVal propertyName As String, ByVal value As Object)
        CReflection.SetSameValue(Me, propertyName, value)
    End Sub

#End Region

#Region " Sub Classes "

    ''' <summary>
    ''' Typed wrapper that lets List.Sort use the reflection-based GenericSortBy comparison for
    ''' CReminder items.
    ''' </summary>
    Private Class CReminderList_SortBy
        Inherits CReflection.GenericSortBy
        Implements IComparer(Of CReminder)
        Public Sub New(ByVal propertyName As String, ByVal descending As Boolean, ByVal list As IList)
            MyBase.New(propertyName, descending, list)
        End Sub

        Public Function Compare(x As CReminder, y As CReminder) As Integer Implements System.Collections.Generic.IComparer(Of CReminder).Compare
            Return MyBase.Compare(x, y)
        End Function
    End Class

#End Region

#Region " Sort "

    ''' <summary>
    ''' Sorts a copy, so this list keeps its order, and the comparer is given this original list. An
    ''' empty list returns an empty copy. Items that compare equal may change their relative order,
    ''' because List.Sort is not stable.
    ''' </summary>
    Public Function SortBy(ByVal propertyName As String, Optional ByVal descending As Boolean = False) As CReminderList
        Dim lst As CReminderList = New CReminderList(Me)
        If Count = 0 Then
            Return lst
        End If
        lst.Sort(New CReminderList_SortBy(propertyName, descending, Me))
        Return lst
    End Function

#End Region

#Region " Save / Delete All "

    ''' <summary>
    ''' Uses the first item's data source for every item, and an empty list does nothing. DeleteAll
    ''' below follows the same rule.
    ''' </summary>
    Public Sub SaveAll()
        If Me.Count = 0 Then Return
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

    ''' <summary>
    ''' Saves items one at a time in list order under the given transaction, or under none if it is
    ''' Nothing. An exception stops the loop with the earlier items already saved, unless the caller
    ''' rolls the transaction back.
    ''' </summary>
    Public Sub SaveAll(ByVal txOrNull As IDbTransaction)
        For Each obj As CReminder In Me
            obj.Save(txOrNull)
        Next
    End Sub

    Public Sub DeleteAll(ByVal txOrNull As IDbTransaction)
        For Each obj As CReminder In Me
            obj.Delete(txOrNull)
        Next
    End Sub

    ''' <summary>
    ''' Follows the same first-item rule as SaveAll() and passes the isolation level to the data
    ''' source's bulk save.
    ''' </summary>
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

#Region " Getter By "

    ''' <summary>
    ''' Cache behind Ids, cleared by ResetIndexes. Callers receive this list itself, so changing it
    ''' changes what later reads see until the next Add or Remove.
    ''' </summary>
    Private m_ids As List(Of Integer)
    Public ReadOnly Property Ids() As List(Of Integer)
        Get
            ' Built on first read and returned as is until Add or Remove.
            If m_ids Is Nothing Then
                Dim lstResult As System.Collections.Generic.List(Of Integer) _
                 = New System.Collections.Generic.List(Of Integer)(Count)
                For Each obj As CReminder In Me
                    lstResult.Add(obj.ReminderId)
                Next
                m_ids = lstResult
            End If
            Return m_ids
        End Get
    End Property

    ''' <summary>
    ''' Results follow the order of ids. Ids not found in this list are skipped, and a repeated id
    ''' adds the same item again.
    ''' </summary>
    Public Function GetByIds(ByVal ids As List(Of Integer)) As CReminderList
        Dim result As CReminderList = New CReminderList(ids.Count)
        For Each id As Integer In ids
            If GetById(id) IsNot Nothing Then
                result.Add(GetById(id))
            End If
        Next
        Return result
    End Function

#End Region

#Region " Add / Remove "

    ''' <summary>
    ''' An id dictionary that is already built keeps the first item for each ReminderId, and a later
    ''' item with the same id is not entered. Because Add shadows rather than overrides, a call
    ''' through a List(Of CReminder) reference runs the base Add and skips this upkeep.
    ''' </summary>
    Public Shadows Sub Add(ByVal item As CReminder)
        If Not IsNothing(_index) Then
            If Not _index.ContainsKey(item.ReminderId) Then
                _index(item.ReminderId) = item
            End If
        End If
        MyBase.Add(item)
        ResetIndexes()
    End Sub

    ''' <summary>
    ''' When the item is not in the list but its id is in the dictionary, the id is still dropped.
    ''' The next Index read then finds the counts differ and rebuilds the dictionary.
    ''' </summary>
    Public Shadows Sub Remove(ByVal item As CReminder)
        If Not IsNothing(_index) Then
            If _index.ContainsKey(item.ReminderId) Then
                _index.Remove(item.ReminderId)
            End If
        End If
        MyBase.Remove(item)
        ResetIndexes()
    End Sub

    ''' <summary>
    ''' Add and Remove drop the id list and the lookups built from the items, so each is built
    ''' afresh from the current items on its next read.
    ''' </summary>
    Private Sub ResetIndexes()
        m_ids = Nothing
        _indexByOrderId = Nothing
    End Sub

    ''' <summary>
    ''' Adds items one at a time, so each one goes through the dictionary upkeep and the cache
    ''' reset.
    ''' </summary>
    Public Shadows Sub Add(ByVal itemsToAdd As System.Collections.Generic.IList(Of CReminder))
        For Each item As CReminder In itemsToAdd
            Add(item)
        Next
    End Sub

    Public Shadows Sub Remove(ByVal itemsToRemove As System.Collections.Generic.IList(Of CReminder))
        For Each item As CReminder In itemsToRemove
            Remove(item)
        Next
    End Sub

#End Region

#Region " Getter / Setters "

    ''' <summary>
    ''' Returns Nothing when no item has the id. When two items share an id, Add keeps the first one
    ''' and a rebuild keeps the last one.
    ''' </summary>
    Public Function GetById(ByVal reminderId As Integer) As CReminder
        Dim objResult As CReminder = Nothing
        Index.TryGetValue(reminderId, objResult)
        Return objResult
    End Function

    <NonSerialized()> _
    Private _index As Dictionary(Of Integer, CReminder)
    ''' <summary>
    ''' Reused only while its entry count equals the list's count; otherwise it is rebuilt from all
    ''' items, and a later item overwrites an earlier one with the same id. The field is not
    ''' serialized, so after deserialization it starts as Nothing and is built on first read.
    ''' </summary>
    Private ReadOnly Property Index As Dictionary(Of Integer, CReminder)
        Get
            If Not IsNothing(_index) AndAlso _index.Count = Me.Count Then Return _index
            ' Filled before it is stored, so a reader on another thread never sees a part-built index.
            Dim result As New Dictionary(Of Integer, CReminder)(Me.Count)
            For Each obj As CReminder In Me
                result(obj.ReminderId) = obj
            Next
            _index = result
            Return _index
        End Get
    End Property

    ''' <summary>
    ''' An order id with no reminders gets a new empty list stored in the index, so repeated calls
    ''' return that same instance until Add or Remove clears it. Returned lists are shared with the
    ''' index, so changing one shows up in later calls.
    ''' </summary>
    Public Function GetByOrderId(ByVal orderId As Integer) As CReminderList
        Dim result As CReminderList = Nothing
        If Not IndexByOrderId.TryGetValue(orderId, result) Then
            result = New CReminderList()
            IndexByOrderId(orderId) = result
        End If
        Return result
    End Function

    <NonSerialized()> _
    Private _indexByOrderId As Dictionary(Of Integer, CReminderList)
    ''' <summary>
    ''' Groups items by ReminderOrderId, keeping each group in list order. Items with order ids 5,
    ''' 7, 5 give {5: [first, third], 7: [second]}. It is built once and kept until ResetIndexes
    ''' clears it, with no count check.
    ''' </summary>
    Private ReadOnly Property IndexByOrderId As Dictionary(Of Integer, CReminderList)
        Get
            If IsNothing(_indexByOrderId) Then
                Dim result As New Dictionary(Of Integer, CReminderList)
                Dim list As CReminderList = Nothing
                For Each obj As CReminder In Me
                    If Not result.TryGetValue(obj.ReminderOrderId, list) Then
                        list = New CReminderList()
                        result(obj.ReminderOrderId) = list
                    End If
                    list.Add(obj)
                Next
                _indexByOrderId = result
            End If
            Return _indexByOrderId
        End Get
    End Property

#End Region

End Class
