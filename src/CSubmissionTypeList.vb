''' <summary>
''' Holds a list of submission types and adds name search, paging, sorting, cloning, CSV export and
''' bulk save or delete on top of List(Of CSubmissionType). The id list and the lookups by id and by
''' the allow-upload flag are built lazily from the items and cached in fields. The class's own Add
''' and Remove keep the id dictionary current and drop the other caches so they rebuild on the next
''' read. Filtering, paging and sorting return new lists, except Search with an empty term and Top
''' with a count covering the whole list, which return this same instance. Saving and deleting go
''' either through a data source's bulk calls or item by item within an optional transaction.
''' </summary>
<Serializable(), CLSCompliant(True)>
Public Class CSubmissionTypeList
    Inherits List(Of CSubmissionType)

    ''' <summary>
    ''' Cached ids in list order, built on first read of Ids and cleared by Add and Remove.
    ''' </summary>
    Private m_ids As List(Of Byte)

#Region " Search "

    'SEARCH
    Public Function Search(ByVal nameOrId As String) As CSubmissionTypeList

        ' A null term is treated as empty, so Search never fails on Nothing.
        If IsNothing(nameOrId) Then nameOrId = String.Empty

        ' The term is trimmed and lower-cased once here, and Match lower-cases each name, so
        ' matching ignores case: "  Poster " becomes "poster" and matches a name such as "Poster
        ' Session".
        nameOrId = nameOrId.Trim.ToLower


        ' An empty term returns this list itself rather than a copy, so changes to the result also
        ' change this list.
        If String.IsNullOrEmpty(nameOrId) Then Return Me

        Dim returnList As New CSubmissionTypeList

        For Each item As CSubmissionType In Me
            If Match(nameOrId, item) Then returnList.Add(item)
        Next

        Return returnList

    End Function

    ''' <summary>
    ''' Substring test against the lower-cased name; an item whose name is Nothing never matches a
    ''' non-empty term.
    ''' </summary>
    Private Function Match(ByVal name As String, ByVal obj As CSubmissionType) As Boolean
        If Not String.IsNullOrEmpty(name) Then
            If Not IsNothing(obj.SubmissionTypeName) AndAlso obj.SubmissionTypeName.ToLower.Contains(name) Then Return True
            Return False
        End If
        Return True
    End Function

#End Region

#Region " Clone "

    Public Function Clone(ByVal target As Framework.CDataSrc) As CSubmissionTypeList
        ' A remote target is cloned without a transaction; any other target gets a transaction on
        ' its local connection.
        If TypeOf target Is Framework.CDataSrcRemote Then
            Return Clone(target, Nothing)
        End If
        Dim con As IDbConnection = target.Local.Connection
        Dim tx As IDbTransaction = con.BeginTransaction
        Try
            Dim res As CSubmissionTypeList = Clone(target, tx)
            tx.Commit()
            Return res
        Catch
            tx.Rollback()
            Throw
        Finally
            con.Close()
        End Try
    End Function

    ''' <summary>
    ''' Clones each item in list order into the target, all within txOrNull when one is given.
    ''' </summary>
    Public Function Clone(ByVal target As Framework.CDataSrc, ByVal txOrNull As IDbTransaction) As CSubmissionTypeList
        Dim newList As New CSubmissionTypeList(Me.Count)
        For Each item As CSubmissionType In Me
            newList.Add(item.Clone(target, txOrNull))
        Next
        Return newList
    End Function

#End Region

#Region " ExportToCsv "

    Public Sub ExportToCsv(ByVal response As System.Web.HttpResponse)
        ExportToCsv(response, "SubmissionTypes.csv")
    End Sub

    Public Sub ExportToCsv(ByVal response As System.Web.HttpResponse, ByVal fileName As String)
        Framework.CDataSrc.ExportToCsv(response, fileName)
        ' The StreamWriter buffers its output, so the Flush below is what pushes the rows into the
        ' response before it is ended.
        Dim sw As New System.IO.StreamWriter(response.OutputStream)
        ExportToCsv(sw)
        sw.Flush()
        response.End()
    End Sub

    Public Sub ExportToCsv(ByVal filePath As String)
        Using sw As New System.IO.StreamWriter(filePath)
            ExportToCsv(sw)
        End Using
    End Sub

    ''' <summary>
    ''' Writes a header row and then one row per item, with values in the same order as the header
    ''' columns.
    ''' </summary>
    Protected Sub ExportToCsv(ByVal sw As System.IO.StreamWriter)
        Dim columns As String() = {"SubmissionTypeId", "SubmissionTypeName"}
        Framework.CDataSrc.ExportToCsv(columns, sw)
        For Each thisSubmissionType As CSubmissionType In Me
            Dim detail As Object() = {thisSubmissionType.SubmissionTypeId, thisSubmissionType.SubmissionTypeName}
            Framework.CDataSrc.ExportToCsv(detail, sw)
        Next
    End Sub

#End Region

#Region " Constructors "

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal capacity As Integer)
        MyBase.New(capacity)
    End Sub

    Public Sub New(ByVal list As CSubmissionTypeList)
        MyBase.New(list)
        ' The copy gets its own copy of the source's index dictionary, so adding to either list
        ' leaves the other's index alone.
        If Not IsNothing(list._index) Then _index = New Dictionary(Of Byte, CSubmissionType)(list._index)
    End Sub

    ''' <summary>
    ''' Each element is cast to CSubmissionType, so a list holding anything else fails here;
    ''' MyBase.Add is used because no caches exist yet on a new list.
    ''' </summary>
    Public Sub New(ByVal list As IList)
        MyBase.New(list.Count)
        For Each item As CSubmissionType In list
            MyBase.Add(item)
        Next
    End Sub

#End Region

#Region " Page "

    Public Function Top(ByVal count As Integer) As CSubmissionTypeList
        ' A count that covers the whole list returns this same instance, not a copy.
        If count >= Me.Count Then Return Me
        ' Takes page 0 with a page size of count.
        Return New CSubmissionTypeList(Framework.CUtilities.Page(Me, count, 0))
    End Function

    Public Function Bottom(ByVal count As Integer) As CSubmissionTypeList
        ' The count is capped at the list size: with 5 items, Bottom(2) takes GetRange(3, 2),
        ' positions 3 and 4, and Bottom(10) takes all 5.
        If count > Me.Count Then count = Me.Count
        Return New CSubmissionTypeList(Me.GetRange(Me.Count - count, count))
    End Function

    Public Function Page(ByVal pageSize As Integer, ByVal pageIndex As Integer) As CSubmissionTypeList
        Return New CSubmissionTypeList(Framework.CUtilities.Page(Me, pageSize, pageIndex))
    End Function

#End Region

#Region " Does same value "

    Public Function HaveSameValue(ByVal propertyName As String) As Boolean
        Return Framework.CReflection.HaveSameValue(Me, propertyName)
    End Function

    Public Sub SetSameValue(ByVal propertyName As String, ByVal value As Object)
        Framework.CReflection.SetSameValue(Me, propertyName, value)
    End Sub

#End Region

#Region " SortBy "

    Public Function SortBy(ByVal propertyName As String, Optional ByVal descending As Boolean = False) As CSubmissionTypeList
        ' Sorting works on a copy, so this list keeps its order; the copied id dictionary still
        ' holds the same items, so it stays valid after the sort.
        Dim returnList As New CSubmissionTypeList(Me)
        If Me.Count = 0 Then Return returnList
        returnList.Sort(New CSubmissionTypeList_SortBy(propertyName, descending, Me))
        Return returnList
    End Function

    Private Class CSubmissionTypeList_SortBy
        Inherits Framework.CReflection.GenericSortBy
        Implements IComparer(Of CSubmissionType)

#Region " Constructors "

        Public Sub New(ByVal propertyName As String, ByVal descending As Boolean, ByVal list As IList)
            MyBase.New(propertyName, descending, list)
        End Sub

#End Region

#Region " Compare "

        ''' <summary>
        ''' Typed IComparer wrapper that passes both items to the reflection-based base comparison.
        ''' </summary>
        Public Overloads Function Compare(ByVal x As CSubmissionType, ByVal y As CSubmissionType) As Integer Implements System.Collections.Generic.IComparer(Of CSubmissionType).Compare
            Return MyBase.Compare(x, y)
        End Function

#End Region

    End Class

#End Region

#Region " Save/Delete "

    ''' <summary>
    ''' Uses the first item's data source for the whole list; an empty list does nothing.
    ''' </summary>
    Public Sub SaveAll()
        If Me.Count = 0 Then Exit Sub
        SaveAll(Me(0).DataSrc)
    End Sub

    Public Sub DeleteAll()
        If Me.Count = 0 Then Exit Sub
        DeleteAll(Me(0).DataSrc)
    End Sub

    Public Sub SaveAll(ByVal dataSrc As Framework.CDataSrc)
        dataSrc.BulkSave(Me)
    End Sub

    Public Sub DeleteAll(ByVal dataSrc As Framework.CDataSrc)
        dataSrc.BulkDelete(Me)
    End Sub

#End Region

#Region " Save/Delete "

    ''' <summary>
    ''' Saves one item at a time in list order, all within txOrNull when one is given.
    ''' </summary>
    Public Sub SaveAll(ByVal txOrNull As IDbTransaction)
        For Each item As CSubmissionType In Me
            item.Save(txOrNull)
        Next
    End Sub

    Public Sub DeleteAll(ByVal txOrNull As IDbTransaction)
        For Each item As CSubmissionType In Me
            item.Delete(txOrNull)
        Next
    End Sub

    ''' <summary>
    ''' Uses the first item's data source with the given isolation level; an empty list does
    ''' nothing.
    ''' </summary>
    Public Sub SaveAll(ByVal txIsolationLevel As IsolationLevel)
        If Me.Count = 0 Then Exit Sub
        SaveAll(Me(0).DataSrc, txIsolationLevel)
    End Sub

    Public Sub DeleteAll(ByVal txIsolationLevel As IsolationLevel)
        If Me.Count = 0 Then Exit Sub
        DeleteAll(Me(0).DataSrc, txIsolationLevel)
    End Sub

    Public Sub SaveAll(ByVal dataSrc As Framework.CDataSrc, ByVal txIsolationLevel As IsolationLevel)
        dataSrc.BulkSave(Me, txIsolationLevel)
    End Sub

    Public Sub DeleteAll(ByVal dataSrc As Framework.CDataSrc, ByVal txIsolationLevel As IsolationLevel)
        dataSrc.BulkDelete(Me, txIsolationLevel)
    End Sub

#End Region

#Region " Index: Submission Type Id "

    ''' <summary>
    ''' Only this class's Add and Remove clear the cache; Insert, Clear or calls made through a
    ''' List(Of CSubmissionType) reference leave it as it was.
    ''' </summary>
    Public ReadOnly Property Ids() As List(Of Byte)
        Get
            If m_ids Is Nothing Then
                Dim idList As New List(Of Byte)(Me.Count)
                For Each item As CSubmissionType In Me
                    idList.Add(item.SubmissionTypeId)
                Next
                m_ids = idList
            End If
            Return m_ids
        End Get
    End Property

    Public Function GetByIds(ByVal ids As List(Of Byte)) As CSubmissionTypeList
        Dim list As New CSubmissionTypeList(ids.Count)
        ' Ids that are not found are skipped, the result follows the order of ids, and a repeated
        ' id adds its item again.
        For Each id As Byte In ids
            If GetById(id) IsNot Nothing Then list.Add(GetById(id))
        Next
        Return list
    End Function

    Public Overloads Sub Add(ByVal item As CSubmissionType)
        If Not IsNothing(_index) Then
            ' An id already in the dictionary keeps its earlier item, while a full rebuild in
            ' Index keeps the last one.
            If Not _index.ContainsKey(item.SubmissionTypeId) Then
                _index.Item(item.SubmissionTypeId) = item
            End If
        End If
        MyBase.Add(item)
        ' The id dictionary was updated in place above, so only the other caches are dropped.
        ResetIndexes()
    End Sub

    Public Overloads Sub Remove(ByVal item As CSubmissionType)
        If Not IsNothing(_index) Then
            ' The key goes even when the item is not in the list; the count then differs and Index
            ' rebuilds on its next read.
            If _index.ContainsKey(item.SubmissionTypeId) Then
                _index.Remove(item.SubmissionTypeId)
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
        _indexByAllowUpload = Nothing
    End Sub

    Public Overloads Sub Add(ByVal itemsToAdd As System.Collections.Generic.IList(Of CSubmissionType))
        For Each item As CSubmissionType In itemsToAdd
            Add(item)
        Next
    End Sub

    Public Overloads Sub Remove(ByVal itemsToRemove As System.Collections.Generic.IList(Of CSubmissionType))
        For Each item As CSubmissionType In itemsToRemove
            Remove(item)
        Next
    End Sub

    Public Function GetById(ByVal submissionTypeId As Byte) As CSubmissionType
        Dim returnObject As CSubmissionType = Nothing
        Me.Index.TryGetValue(submissionTypeId, returnObject)
        Return returnObject
    End Function

    Private ReadOnly Property Index() As Dictionary(Of Byte, CSubmissionType)
        Get
            If Not IsNothing(_index) Then
                ' The cached dictionary is reused only while its entry count matches the list;
                ' with duplicate ids it holds fewer entries, so it is rebuilt on every read.
                If _index.Count = Count Then
                    Return _index
                End If
            End If
            ' Filled before it is stored, so a reader on another thread never sees a part-built index.
            Dim result As New Dictionary(Of Byte, CSubmissionType)(Me.Count)
            For Each item As CSubmissionType In Me
                ' A later item with the same id replaces an earlier one.
                result.Item(item.SubmissionTypeId) = item
            Next
            _index = result
            Return _index
        End Get
    End Property

    ''' <summary>
    ''' Not serialized, so a deserialized list starts with Nothing and builds it on the first
    ''' lookup.
    ''' </summary>
    <NonSerialized()> Private _index As Dictionary(Of Byte, CSubmissionType)

#End Region

#Region " Index: Submission Type Allow Upload "

    Public Function GetByAllowUpload(ByVal allowUpload As Boolean) As CSubmissionTypeList
        Dim returnObject As CSubmissionTypeList = Nothing
        ' A flag value with no items gets an empty list that is stored in the lookup, so later
        ' calls return that same instance until Add or Remove resets the lookup.
        If Not Me.IndexByAllowUpload.TryGetValue(allowUpload, returnObject) Then
            returnObject = New CSubmissionTypeList
            Me.IndexByAllowUpload.Item(allowUpload) = returnObject
        End If
        Return returnObject
    End Function

    Private ReadOnly Property IndexByAllowUpload() As Dictionary(Of Boolean, CSubmissionTypeList)
        Get
            If IsNothing(_indexByAllowUpload) Then
                Dim index As New Dictionary(Of Boolean, CSubmissionTypeList)
                Dim listOrNull As CSubmissionTypeList = Nothing
                For Each item As CSubmissionType In Me
                    ' Items are grouped by their flag in list order, so each group keeps this
                    ' list's ordering.
                    If Not index.TryGetValue(item.SubmissionTypeAllowUpload, listOrNull) Then
                        listOrNull = New CSubmissionTypeList
                        index.Item(item.SubmissionTypeAllowUpload) = listOrNull
                    End If
                    listOrNull.Add(item)
                Next
                _indexByAllowUpload = index
            End If
            Return _indexByAllowUpload
        End Get
    End Property

    ''' <summary>
    ''' Not serialized, so it is rebuilt from the items after deserialization or after any Add or
    ''' Remove.
    ''' </summary>
    <NonSerialized()> Private _indexByAllowUpload As Dictionary(Of Boolean, CSubmissionTypeList)

#End Region

End Class
