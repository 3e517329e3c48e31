' A list of product-topic links that caches several views built from its items: the linked
' products and topics, their id lists, a lookup by the pair of ids, and groupings by product id
' and by topic id. Each view is built on first read and stored in a field, and this class's Add
' and Remove overloads clear them all through ResetIndexes so the next read rebuilds them. Changes
' made through the inherited List methods such as Insert or Clear do not clear them. The list can
' also clone itself into another data source, write CSV, page, sort by a property name, and save
' or delete its items.
Option Strict On
Option Explicit On

Imports System.Collections.Generic
Imports System.Data
Imports System.Web

Imports Framework
Imports CDAO = Framework.CDataAccessObjects

<Global.System.CLSCompliant(True)> _
<Global.System.Serializable()> _
Public Class CProductTopicList
    Inherits List(Of SchemaWelreVo.CProductTopic)

#Region "Special Relationships"

#Region "Products"

    ''' <summary>
    ''' Cached result of Products, cleared by ResetIndexes.
    ''' </summary>
    Private m_products As CProductList
    Public ReadOnly Property Products() As CProductList
        Get
            ' Double-checked locking on the list itself: the outer test skips the lock once the
            ' cache is set, and the inner test stops a second thread that waited on the lock from
            ' building it again.
            If (m_products Is Nothing) Then
                SyncLock Me
                    If (m_products Is Nothing) Then
                        ' Filled and sorted before it is stored, so no reader sees a part-built list.
                        Dim result As New Global.SchemaWelreVo.CProductList(Me.Count)
                        For Each item As CProductTopic In Me
                            ' Links whose Product is Nothing are skipped, so the result can hold
                            ' fewer entries than the list. Nothing here removes repeats, so a
                            ' product reached through two links is added once for each link.
                            If (IsNothing(item.Product)) Then
                                ' skip nothing
                            Else
                                result.Add(item.Product)
                            End If
                        Next
                        result.Sort()
                        m_products = result
                    End If
                End SyncLock
            End If
            Return m_products
        End Get
    End Property
    ''' <summary>
    ''' Runs the filtered search over the product cache, then takes out the products already linked
    ''' here. For example, if the search finds products A, B and C and this list links to B, the
    ''' result is A and C.
    ''' </summary>
    Public Function RemainingProducts( _
        ByVal typeId As Byte, _
        ByVal languageId As Byte, _
        ByVal search As String, _
        ByVal isFree As Boolean?, _
        ByVal isActive As Boolean?) As CProductList

        ' This allows me to identify products that haven't yet been selected
        Dim list As New CProductList( _
            CProduct.Cache.Search( _
            typeId, _
            languageId, _
            search, _
            isFree, _
            isActive))
        ' Reading Products here builds and caches it if it was not yet built.
        list.Remove(Products)
        Return list
    End Function

#End Region

#Region "Topics"

    Private m_topics As CTopicList
    Public ReadOnly Property Topics() As CTopicList
        Get
            If (m_topics Is Nothing) Then
                SyncLock Me
                    If (m_topics Is Nothing) Then
                        ' Filled and sorted before it is stored, so no reader sees a part-built list.
                        Dim result As New Global.SchemaWelreVo.CTopicList(Me.Count)
                        For Each item As CProductTopic In Me
                            If (IsNothing(item.Topic)) Then
                                ' skip nothing
                            Else
                                result.Add(item.Topic)
                            End If
                        Next
                        result.Sort()
                        m_topics = result
                    End If
                End SyncLock
            End If
            Return m_topics
        End Get
    End Property
    ''' <summary>
    ''' Same as RemainingProducts, but for topics, filtered only by the search text.
    ''' </summary>
    Public Function RemainingTopics( _
        ByVal search As String) As CTopicList

        ' This allows me to identify topics that haven't yet been selected
        Dim list As New CTopicList( _
            CTopic.Cache.Search( _
            search _
            ))
        list.Remove(Topics)
        Return list
    End Function

#End Region

#End Region

#Region "ProductIds"

    ''' <summary>
    ''' Cached result of ProductIds, cleared by ResetIndexes.
    ''' </summary>
    Private m_productIds As System.Collections.Generic.List(Of Integer)
    Public ReadOnly Property ProductIds() As System.Collections.Generic.List(Of Integer)
        Get
            If (IsNothing(m_productIds)) Then
                SyncLock Me
                    If (IsNothing(m_productIds)) Then
                        ' One id per link, in list order and unsorted, with repeats kept. Links
                        ' whose Product is Nothing still give their id here, unlike in Products.
                        Dim result As New System.Collections.Generic.List(Of Integer)(Me.Count)
                        For Each item As SchemaWelreVo.CProductTopic In Me
                            result.Add(item.PTProductId)
                        Next
                        m_productIds = result
                    End If
                End SyncLock
            End If
            Return m_productIds
        End Get
    End Property

#End Region

#Region "TopicIds"

    Private m_topicIds As System.Collections.Generic.List(Of Integer)
    ''' <summary>
    ''' Built the same way as ProductIds, taking PTTopicId from each link.
    ''' </summary>
    Public ReadOnly Property TopicIds() As System.Collections.Generic.List(Of Integer)
        Get
            If (IsNothing(m_topicIds)) Then
                SyncLock Me
                    If (IsNothing(m_topicIds)) Then
                        Dim result As New System.Collections.Generic.List(Of Integer)(Me.Count)
                        For Each item As SchemaWelreVo.CProductTopic In Me
                            result.Add(item.PTTopicId)
                        Next
                        m_topicIds = result
                    End If
                End SyncLock
            End If
            Return m_topicIds
        End Get
    End Property

#End Region

#Region "Clone"

    ''' <summary>
    ''' A remote target is cloned with no transaction. For a local target, every item is cloned
    ''' inside one transaction on the target's connection, so either all clones are committed or
    ''' none are. The connection is closed afterwards in every case. BeginTransaction needs that
    ''' connection to be open already.
    ''' </summary>
    Public Shadows Function Clone(ByVal target As Global.Framework.CDataSrc) As CProductTopicList

        If (TypeOf target Is Global.Framework.CDataSrcRemote) Then
            Return Clone(target, Nothing)
        End If

        Dim conn As IDbConnection = target.Local.Connection
        Dim tx As IDbTransaction = conn.BeginTransaction
        Try
            Dim clonedList As CProductTopicList = Clone(target, tx)
            tx.Commit()
            Return clonedList
        Catch
            ' The rollback runs before the rethrow, and the bare Throw passes the original
            ' exception on with its stack trace.
            tx.Rollback()
            Throw
        Finally
            conn.Close()
        End Try

    End Function
    ''' <summary>
    ''' Clones each item in order into a new list of the same size. txOrNull is handed to every
    ''' item's Clone.
    ''' </summary>
    Public Shadows Function Clone(ByVal target As Global.Framework.CDataSrc, ByVal txOrNull As IDbTransaction) As CProductTopicList
        Dim clonedList As New CProductTopicList(Me.Count)
        For Each item As CProductTopic In Me
            clonedList.Add(item.Clone(target, txOrNull))
        Next
        Return clonedList
    End Function

#End Region

#Region "ExportToCsv"

    ''' <summary>
    ''' Uses "ProductTopics.csv" as the download name.
    ''' </summary>
    Public Shadows Sub ExportToCsv(ByVal response As HttpResponse)
        ExportToCsv(response, "ProductTopics.csv")
    End Sub
    ''' <summary>
    ''' The framework helper prepares the response first, then the rows are written to its output
    ''' stream. Flush must come before response.End, because End stops the request and any data
    ''' still held in the writer would be lost.
    ''' </summary>
    Public Shadows Sub ExportToCsv(ByVal response As HttpResponse, ByVal fileName As String)
        Framework.CDataSrc.ExportToCsv(response, fileName)
        Dim sw As New System.IO.StreamWriter(response.OutputStream)
        ExportToCsv(sw)
        sw.Flush()
        response.End()
    End Sub

    Public Shadows Sub ExportToCsv(ByVal filePath As String)
        ' StreamWriter replaces any existing file at filePath, and Using closes it even when
        ' writing fails.
        Using sw As New System.IO.StreamWriter(filePath)
            ExportToCsv(sw)
        End Using
    End Sub

    ''' <summary>
    ''' Writes one header row, then one row for each link. For example, a link with product id 5 and
    ''' topic id 9 gives a row holding 5 and 9.
    ''' </summary>
    Protected Shadows Sub ExportToCsv(ByVal sw As System.IO.StreamWriter)

        Dim columns() As String = New String() {"PTProductId", "PTTopicId"}
        Framework.CDataSrc.ExportToCsv(columns, sw)
        For Each item As CProductTopic In Me
            Dim values() As Object = New Object() {item.PTProductId, item.PTTopicId}
            Framework.CDataSrc.ExportToCsv(values, sw)
        Next

    End Sub

#End Region

#Region "Constructors"

    Public Sub New()
        MyBase.New()
    End Sub
    Public Sub New(ByVal capacity As Integer)
        MyBase.New(capacity)
    End Sub
    ''' <summary>
    ''' The copy gets its own copy of the source's lookup dictionary. The cached views are not
    ''' copied and are built again when first read.
    ''' </summary>
    Public Sub New(ByVal list As CProductTopicList)
        MyBase.New(list)
        ' The copy gets its own copy of the source list's index dictionary.
        If Not IsNothing(list._index) Then _index = New Dictionary(Of String, CProductTopic)(list._index)
    End Sub
    ''' <summary>
    ''' Every element must be a CProductTopic, or the cast in the loop throws. Items go straight to
    ''' the base Add, so no lookup is updated while they are added.
    ''' </summary>
    Public Sub New(ByVal list As System.Collections.IList)
        MyBase.New(list.Count)
        For Each item As SchemaWelreVo.CProductTopic In list
            MyBase.Add(item)
        Next
    End Sub

#End Region

#Region "Top/Bottom/Page"
    Public Overloads Function Top(ByVal count As Integer) As CProductTopicList
        ' When count is at least the size of the list, the list itself is returned and not a copy,
        ' so later changes to the result also change this list.
        If (count >= Me.Count) Then Return Me
        Return New Global.SchemaWelreVo.CProductTopicList( _
            CUtilities.Page( _
            Me, _
            count, _
            0) _
            )
    End Function
    ''' <summary>
    ''' Count is capped at the list size. With 10 items and count 3, GetRange(7, 3) returns items 7
    ''' to 9. A negative count makes GetRange throw.
    ''' </summary>
    Public Overloads Function Bottom(ByVal count As Integer) As CProductTopicList
        If (count > Me.Count) Then count = Me.Count
        Return New Global.SchemaWelreVo.CProductTopicList(Me.GetRange(Me.Count - count, count))
    End Function
    ''' <summary>
    ''' The slicing is left to CUtilities.Page, and the selected items are wrapped in a new list.
    ''' </summary>
    Public Overloads Function Page(ByVal pageSize As Integer, ByVal pageIndex As Integer) As CProductTopicList
        Return New Global.SchemaWelreVo.CProductTopicList( _
            CUtilities.Page( _
            Me, _
            pageSize, _
            pageIndex) _
            )
    End Function
#End Region

#Region "HaveSameValue"
    Public Function HaveSameValue(ByVal propertyName As String) As Boolean
        Return CReflection.HaveSameValue(Me, propertyName)
    End Function
#End Region

#Region "SetSameValue"
    Public Sub SetSameValue(ByVal propertyName As String, ByVal value As Object)
        CReflection.SetSameValue(Me, propertyName, value)
    End Sub
#End Region

#Region "SortBy"

    ''' <summary>
    ''' Lets the reflection-based comparer serve as the typed comparer that List.Sort needs.
    ''' </summary>
    Private Class CProductTopicList_SortBy
        Inherits CReflection.GenericSortBy
        Implements System.Collections.Generic.IComparer(Of CProductTopic)
        Public Sub New(ByVal propertyName As String, ByVal descending As Boolean, ByVal list As IList)
            MyBase.New(propertyName, descending, list)
        End Sub
        Public Overloads Function Compare(ByVal x As CProductTopic, ByVal y As CProductTopic) As Integer Implements System.Collections.Generic.IComparer(Of CProductTopic).Compare
            Return MyBase.Compare(x, y)
        End Function
    End Class

    ''' <summary>
    ''' Sorts a copy, so this list keeps its order. An empty list returns an empty copy without
    ''' building a comparer.
    ''' </summary>
    Public Function SortBy(ByVal propertyName As String, Optional ByVal descending As Boolean = False) As CProductTopicList
        Dim list As New CProductTopicList(Me)
        If (Me.Count = 0) Then Return list
        list.Sort(New CProductTopicList_SortBy(propertyName, descending, Me))
        Return list
    End Function

#End Region

#Region "SaveAll Overloads"

    ''' <summary>
    ''' The data source of the first item is used for the whole list. An empty list does nothing.
    ''' </summary>
    Public Shadows Sub SaveAll()
        If (Me.Count = 0) Then Exit Sub
        SaveAll(Me.Item(0).DataSrc)
    End Sub
    Public Shadows Sub DeleteAll()
        If (Me.Count = 0) Then Exit Sub
        DeleteAll(Me.Item(0).DataSrc)
    End Sub
    Public Shadows Sub SaveAll(ByVal dataSrc As CDataSrc)
        dataSrc.BulkSave(Me)
    End Sub
    Public Shadows Sub DeleteAll(ByVal dataSrc As CDataSrc)
        dataSrc.BulkDelete(Me)
    End Sub
    ''' <summary>
    ''' Saves items one at a time in the given transaction instead of using the data source's bulk
    ''' save.
    ''' </summary>
    Public Shadows Sub SaveAll(ByVal txOrNull As IDbTransaction)
        For Each item As CProductTopic In Me
            item.Save(txOrNull)
        Next
    End Sub
    Public Shadows Sub DeleteAll(ByVal txOrNull As IDbTransaction)
        For Each item As CProductTopic In Me
            item.Delete(txOrNull)
        Next
    End Sub

#End Region

#Region "SaveAll Overloads"

    ''' <summary>
    ''' Like the overloads above, but the bulk operation runs at the given isolation level. An empty
    ''' list again does nothing.
    ''' </summary>
    Public Shadows Sub SaveAll(ByVal txIsolationLevel As System.Data.IsolationLevel)
        If (Me.Count = 0) Then Exit Sub
        SaveAll(Me.Item(0).DataSrc, txIsolationLevel)
    End Sub
    Public Shadows Sub DeleteAll(ByVal txIsolationLevel As System.Data.IsolationLevel)
        If (Me.Count = 0) Then Exit Sub
        DeleteAll(Me.Item(0).DataSrc, txIsolationLevel)
    End Sub
    Public Shadows Sub SaveAll(ByVal dataSrc As CDataSrc, ByVal txIsolationLevel As System.Data.IsolationLevel)
        dataSrc.BulkSave(Me, txIsolationLevel)
    End Sub
    Public Shadows Sub DeleteAll(ByVal dataSrc As CDataSrc, ByVal txIsolationLevel As System.Data.IsolationLevel)
        dataSrc.BulkDelete(Me, txIsolationLevel)
    End Sub

#End Region

#Region "Add/Remove"

    ''' <summary>
    ''' If the lookup exists, the new key is added only when absent, so an earlier link with the
    ''' same ids stays in it. Two links for ids 5 and 9 leave the lookup with one entry against a
    ''' list count of 2. The next Index read sees the mismatch and rebuilds, and then the later link
    ''' wins.
    ''' </summary>
    Public Overloads Sub Add(ByVal item As CProductTopic)
        Dim itemKey As String
        If Not IsNothing(_index) Then
            itemKey = Me.Key(item.PTProductId, item.PTTopicId)
            If Not _index.ContainsKey(itemKey) Then
                _index(itemKey) = item
            End If
        End If
        MyBase.Add(item)
        ResetIndexes()
    End Sub
    ''' <summary>
    ''' The key is dropped from the lookup even if another link with the same ids is still in the
    ''' list. MyBase.Remove removes only the first matching item, and does nothing if the item is
    ''' not there.
    ''' </summary>
    Public Overloads Sub Remove(ByVal item As CProductTopic)
        Dim itemKey As String
        If Not IsNothing(_index) Then
            itemKey = Me.Key(item.PTProductId, item.PTTopicId)
            If _index.ContainsKey(itemKey) Then
                _index.Remove(itemKey)
            End If
        End If
        MyBase.Remove(item)
        ResetIndexes()
    End Sub

    ''' <summary>
    ''' Add and Remove drop the product and topic lists, their id lists and the lookups built from
    ''' the items, so each is built afresh from the current items on its next read.
    ''' </summary>
    Private Sub ResetIndexes()
        m_products = Nothing
        m_topics = Nothing
        m_productIds = Nothing
        m_topicIds = Nothing
        _indexByProductId = Nothing
        _indexByTopicId = Nothing
    End Sub

#End Region

#Region "Add/Remove List"

    Public Overloads Sub Add(ByVal itemsToAdd As System.Collections.Generic.IList(Of CProductTopic))
        For Each item As CProductTopic In itemsToAdd
            Add(item)
        Next
    End Sub
    Public Overloads Sub Remove(ByVal itemsToRemove As System.Collections.Generic.IList(Of CProductTopic))
        For Each item As CProductTopic In itemsToRemove
            Remove(item)
        Next
    End Sub

#End Region

#Region "GetBy/Index"

    ''' <summary>
    ''' Returns Nothing when no link has this pair of ids.
    ''' </summary>
    Default Public Overloads ReadOnly Property Item(ByVal pTProductId As Integer, ByVal pTTopicId As Integer) As CProductTopic
        Get
            Return GetById(pTProductId, pTTopicId)
        End Get
    End Property
    ''' <summary>
    ''' Joins the two ids with an underscore, so ids 12 and 3 give "12_3". Integers never contain an
    ''' underscore, so different pairs give different keys, negative ids included.
    ''' </summary>
    Public Shared Function Key(ByVal pTProductId As Integer, ByVal pTTopicId As Integer) As String
        Return pTProductId.ToString() + "_" + pTTopicId.ToString()
    End Function
    ''' <summary>
    ''' TryGetValue leaves item as Nothing when the key is missing.
    ''' </summary>
    Public Function GetById(ByVal pTProductId As Integer, ByVal pTTopicId As Integer) As SchemaWelreVo.CProductTopic
        Dim item As CProductTopic = Nothing
        Dim itemKey As String = CProductTopicList.Key(pTProductId, pTTopicId)
        Me.Index.TryGetValue(itemKey, item)
        Return item
    End Function

    ''' <summary>
    ''' Not serialized, so after deserialization this starts as Nothing and Index rebuilds it on
    ''' first use.
    ''' </summary>
    <NonSerialized()> _
    Private _index As Dictionary(Of String, CProductTopic)
    Private ReadOnly Property Index() As Dictionary(Of String, CProductTopic)
        Get
            ' Staleness is judged only by comparing counts. A change that keeps the count the
            ' same, such as replacing an item through the base indexer, is not detected. This
            ' getter takes no lock, so two threads may each build a full dictionary, and the last
            ' one stored is kept.
            If Not IsNothing(_index) _
            AndAlso _index.Count = Me.Count Then
                Return _index
            End If
            ' Filled before it is stored, so a reader on another thread never sees a part-built index.
            Dim result As New Dictionary(Of String, CProductTopic)(Me.Count)
            For Each item As CProductTopic In Me
                ' When two links share ids, the later one overwrites the earlier one.
                result(CProductTopicList.Key(item.PTProductId, item.PTTopicId)) = item
            Next
            _index = result
            Return _index
        End Get
    End Property

#End Region

#Region "GetBy/IndexByProductId"

    ''' <summary>
    ''' An id with no links gets a new empty list, which is stored in the grouping so later calls
    ''' return the same list. Adding to that list does not add to this one.
    ''' </summary>
    Public Function GetByProductId(ByVal productId As Integer) As CProductTopicList
        Dim list As CProductTopicList = Nothing
        If Not IndexByProductId.TryGetValue(productId, list) Then
            list = New CProductTopicList
            IndexByProductId(productId) = list
        End If
        Return list
    End Function

    <NonSerialized()> _
    Private _indexByProductId As Dictionary(Of Integer, CProductTopicList)
    ''' <summary>
    ''' Built on first use and kept until Add or Remove drops it, so unlike Index it does not follow
    ''' changes made through the base List methods.
    ''' </summary>
    Private ReadOnly Property IndexByProductId() As Dictionary(Of Integer, CProductTopicList)
        Get
            ' Built without a lock. Within each group, links keep their order from the list.
            If IsNothing(_indexByProductId) Then

                Dim d As New Dictionary(Of Integer, CProductTopicList)
                Dim value As CProductTopicList = Nothing
                For Each item As CProductTopic In Me
                    If Not d.TryGetValue(item.PTProductId, value) Then
                        value = New CProductTopicList
                        d(item.PTProductId) = value
                    End If
                    value.Add(item)
                Next
                _indexByProductId = d

            End If
            Return _indexByProductId
        End Get
    End Property

#End Region

#Region "GetBy/IndexByTopicId"

    Public Function GetByTopicId(ByVal topicId As Integer) As CProductTopicList
        Dim list As CProductTopicList = Nothing
        If Not IndexByTopicId.TryGetValue(topicId, list) Then
            list = New CProductTopicList
            IndexByTopicId(topicId) = list
        End If
        Return list
    End Function

    <NonSerialized()> _
    Private _indexByTopicId As Dictionary(Of Integer, CProductTopicList)
    ''' <summary>
    ''' Built the same way as IndexByProductId, grouping by PTTopicId, and dropped by the same
    ''' ResetIndexes call.
    ''' </summary>
    Private ReadOnly Property IndexByTopicId() As Dictionary(Of Integer, CProductTopicList)
        Get
            If IsNothing(_indexByTopicId) Then

                Dim d As New Dictionary(Of Integer, CProductTopicList)
                Dim value As CProductTopicList = Nothing
                For Each item As CProductTopic In Me
                    If Not d.TryGetValue(item.PTTopicId, value) Then
                        value = New CProductTopicList
                        d(item.PTTopicId) = value
                    End If
                    value.Add(item)
                Next
                _indexByTopicId = d

            End If
            Return _indexByTopicId
        End Get
    End Property

#End Region

End Class
