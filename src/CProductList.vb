' Holds a list of products and answers lookups by id and by grouping key through dictionaries that
' are built from the items on first read and cached on the list. The id dictionary is checked
' against the item count on every read. The grouping dictionaries and the id list stay cached
' until the Add or Remove overloads clear them through ResetIndexes. Search chains the grouping
' lookups and then matches on text. Saving, deleting, reordering and CSV export pass the items to
' the data source, the HTTP response or a file.
Imports System.Text
Imports System.Web
Imports System.IO
Imports Framework

''' <summary>
''' List of products with lazy lookup indexes by id, type, language, parent, button, active and free
''' flags. The id index is rebuilt whenever its count no longer matches the list. The other indexes
''' are built on first use and built again after Add or Remove.
''' </summary>
<Serializable(), CLSCompliant(True)> Public Class CProductList
    Inherits List(Of CProduct)

    ''' <summary>
    ''' Cached product ids in list order. Nothing means not yet built, and ResetIndexes sets it back
    ''' to Nothing.
    ''' </summary>
    Private m_ids As List(Of Integer)
    ''' <summary>
    ''' Id lookup. It is not serialized, so a deserialized list starts with Nothing here and Index
    ''' rebuilds it on first read.
    ''' </summary>
    <NonSerialized()> Private _index As Generic.Dictionary(Of Integer, CProduct)

    ''' <summary>
    ''' Returns the list that the active-flag index holds for True, so repeated reads give the same
    ''' instance until Add or Remove clears the index.
    ''' </summary>
    Public ReadOnly Property Active() As CProductList
        Get
            Return GetByIsActive(True)
        End Get
    End Property
    Public ReadOnly Property Free() As CProductList
        Get
            Return GetByIsFree(True)
        End Get
    End Property
    Public ReadOnly Property ConferenceSets() As CProductList
        Get
            ' A type with no products yields an empty list.
            Return GetByTypeId(EProductType.ConferenceSet)
        End Get
    End Property
    Public ReadOnly Property Manuals() As CProductList
        Get
            Return GetByTypeId(EProductType.Manual)
        End Get
    End Property
    Public ReadOnly Property AudioTracks() As CProductList
        Get
            Return GetByTypeId(EProductType.AudioTrack)
        End Get
    End Property
    Public ReadOnly Property Videos() As CProductList
        Get
            Return GetByTypeId(EProductType.Video)
        End Get
    End Property
    Public ReadOnly Property Sermons() As CProductList
        Get
            Return GetByTypeId(EProductType.Sermon)
        End Get
    End Property

    ''' <summary>
    ''' Writes one line per product, each ended by AppendLine's newline. An empty list gives an
    ''' empty string.
    ''' </summary>
    Public ReadOnly Property NamesAndPrices() As String
        Get
            Dim result As New StringBuilder
            For Each item As CProduct In Me
                result.AppendLine(item.ProductNameAndPrice)
            Next
            Return result.ToString
        End Get
    End Property
    Public ReadOnly Property NameAndContents() As String
        Get
            Dim result As New StringBuilder
            For Each item As CProduct In Me
                result.AppendLine(item.ProductNameAndContents)
            Next
            Return result.ToString
        End Get
    End Property
    ''' <summary>
    ''' New Decimal starts at zero, so an empty list totals 0.
    ''' </summary>
    Public ReadOnly Property Total() As Decimal
        Get
            Dim result As New Decimal
            For Each item As CProduct In Me
                result += item.ProductPrice
            Next
            Return result
        End Get
    End Property
    ''' <summary>
    ''' Filters narrow in a fixed order: type, language, free flag, then active flag, and each step
    ''' reads the grouping index of the previous result. A typeId or languageId of 0, or a Nullable
    ''' with no value, skips that filter. With no filters and no text, the list itself is returned
    ''' rather than a copy.
    ''' </summary>
    Public Function Search(ByVal typeId As Byte, ByVal languageId As Byte, ByVal nameOrId As String, ByVal isFree As Nullable(Of Boolean), ByVal isActive As Nullable(Of Boolean)) As CProductList
        If IsNothing(nameOrId) Then nameOrId = String.Empty
        ' Lowercased once here so Match can compare it against lowercased product text; for
        ' example, " Psalm " becomes "psalm".
        nameOrId = nameOrId.Trim.ToLower
        Dim result As CProductList = Me
        If 0 <> typeId Then result = result.GetByTypeId(typeId)
        If 0 <> languageId Then result = result.GetByLanguageId(languageId)
        If isFree.HasValue Then result = result.GetByIsFree(isFree.Value)
        If isActive.HasValue Then result = result.GetByIsActive(isActive.Value)
        If Not String.IsNullOrEmpty(nameOrId) Then
            Dim id As Integer
            ' Text that parses as an integer is tried as an id first. The lookup uses the whole
            ' list, not the filtered result, so the filters do not apply to an id hit. For
            ' example, "42" returns only product 42 if it exists; otherwise "42" falls through to
            ' the text match below.
            If Integer.TryParse(nameOrId, id) Then
                Dim obj As CProduct = Me.GetById(id)
                If Not IsNothing(obj) Then
                    result = New CProductList(1)
                    result.Add(obj)
                    Return result
                End If
            End If
        End If
        If String.IsNullOrEmpty(nameOrId) Then
            Return result
        Else
            ' The text match builds a fresh list, so no matches gives an empty list, never
            ' Nothing.
            Dim listMatches As New CProductList
            For Each item As CProduct In result
                If Match(nameOrId, item) Then listMatches.Add(item)
            Next
            Return listMatches
        End If
    End Function
    ''' <summary>
    ''' Does a substring match on the product's name, its description and the names of its children,
    ''' lowercasing the product side only, so name must already be lowercase. It returns on the
    ''' first hit.
    ''' </summary>
    Private Function Match(ByVal name As String, ByVal obj As CProduct) As Boolean
        If obj.ProductName.ToLower.Contains(name) Then Return True
        If obj.ProductDescription.ToLower.Contains(name) Then Return True
        For Each item As CProduct In obj.Children
            If item.ProductName.ToLower.Contains(name) Then Return True
        Next
        Return False
    End Function
    Public Function Clone(ByVal target As CDataSrc) As CProductList
        ' A remote data source gets no transaction. Otherwise every item is cloned inside one
        ' transaction on the local connection: all clones commit together, or the failure rolls
        ' back and is rethrown. The connection is closed either way.
        If TypeOf (target) Is CDataSrcRemote Then Return Clone(target, Nothing)
        Dim cn As IDbConnection = target.Local.Connection
        Dim tx As IDbTransaction = cn.BeginTransaction
        Try
            Dim result As CProductList = Clone(target, tx)
            tx.Commit()
            Return result
        Catch
            tx.Rollback()
            Throw
        Finally
            cn.Close()
        End Try
    End Function
    ''' <summary>
    ''' Clones item by item in list order and passes the caller's transaction, or Nothing, to each
    ''' CProduct.Clone. The result is presized to this list's count.
    ''' </summary>
    Public Function Clone(ByVal target As CDataSrc, ByVal txOrNull As IDbTransaction) As CProductList
        Dim result As New CProductList(Me.Count)
        For Each item As CProduct In Me
            result.Add(item.Clone(target, txOrNull))
        Next
        Return result
    End Function
    Public Sub ExportToCsv(ByVal response As HttpResponse)
        ExportToCsv(response, "Products.csv")
    End Sub
    ''' <summary>
    ''' The writer is flushed before response.End because End stops the request, and rows still
    ''' buffered in the writer would not reach the client.
    ''' </summary>
    Public Sub ExportToCsv(ByVal response As HttpResponse, ByVal fileName As String)
        CDataSrc.ExportToCsv(response, fileName)
        Dim sw As New StreamWriter(response.OutputStream)
        ExportToCsv(sw)
        sw.Flush()
        response.End()
    End Sub
    Public Sub ExportToCsv(ByVal filePath As String)
        ' Using disposes the writer, which flushes and closes the file even when writing a row
        ' throws.
        Using sw As New StreamWriter(filePath)
            ExportToCsv(sw)
        End Using
    End Sub
    Protected Sub ExportToCsv(ByVal sw As StreamWriter)

        ' Nine header names in the same order as the values written for each row below. A column
        ' added to one array needs the same position in the other.
        Dim header As String() = New String() {"ProductId", "ProductTypeId", "ProductName", "ProductDescription", "ProductPrice", "ProductPaypalButtonId", _
"ProductIsActive", "ProductIsFree", "ProductCreated"}
        CDataSrc.ExportToCsv(header, sw)
        For Each item As CProduct In Me
            Dim line As Object() = New Object() {item.ProductId, item.ProductTypeId, item.ProductName, item.ProductDescription, item.ProductPrice, item.ProductPaypalButtonId, _
            item.ProductIsActive, item.ProductIsFree, item.ProductCreated}
            CDataSrc.ExportToCsv(line, sw)
        Next
    End Sub

    Public Sub New()
    End Sub
    Public Sub New(ByVal capacity As Integer)
        MyBase.New(capacity)
    End Sub
    Public Sub New(ByVal list As CProductList)
        MyBase.New(list)
        ' The copy gets its own copy of the source's id dictionary, so Add or Remove on either list
        ' leaves the other's index alone.
        If Not IsNothing(list._index) Then _index = New Dictionary(Of Integer, CProduct)(list._index)
    End Sub
    ''' <summary>
    ''' The loop casts each element to CProduct, so a non-product element throws
    ''' InvalidCastException. MyBase.Add skips the index upkeep, and a new list has no indexes yet.
    ''' </summary>
    Public Sub New(ByVal list As System.Collections.IList)
        MyBase.New(list.Count)
        For Each item As CProduct In list
            MyBase.Add(item)
        Next
    End Sub
    ''' <summary>
    ''' Returns this list itself when count covers every item; otherwise returns a new list holding
    ''' page 0 with a page size of count.
    ''' </summary>
    Public Function Top(ByVal count As Integer) As CProductList
        If count >= Me.Count Then Return Me
        Return New CProductList(CUtilities.Page(Me, count, 0))
    End Function


    ''' <summary>
    ''' Count is clamped to the list size, and the range ends at the last item. For example, with 10
    ''' items, Bottom(3) takes GetRange(7, 3), which is items 7 to 9, and Bottom(15) clamps to 10
    ''' and takes all of them. A negative count makes GetRange throw.
    ''' </summary>
    Public Function Bottom(ByVal count As Integer) As CProductList
        If count > Me.Count Then count = Me.Count
        Return New CProductList(GetRange(Me.Count - count, count))
    End Function
    Public Function Page(ByVal pageSize As Integer, ByVal pageIndex As Integer) As CProductList
        Return New CProductList(CUtilities.Page(Me, pageSize, pageIndex))
    End Function
    Public Function HaveSameValue(ByVal propertyName As String) As Boolean
        Return CReflection.HaveSameValue(Me, propertyName)
    End Function
    Public Sub SetSameValue(ByVal propertyName As String, ByVal value As Object)
        CReflection.SetSameValue(Me, propertyName, value)
    End Sub
    ''' <summary>
    ''' Typed wrapper so List.Sort accepts the reflection-based comparer as an IComparer(Of
    ''' CProduct). Compare defers to GenericSortBy.
    ''' </summary>
    Private Class CProductList_SortBy
        Inherits CReflection.GenericSortBy
        Implements IComparer(Of CProduct)
        Public Sub New(ByVal propertyName As String, ByVal descending As Boolean, ByVal list As IList)
            MyBase.New(propertyName, descending, list)
        End Sub
        Public Overloads Function Compare(ByVal x As CProduct, ByVal y As CProduct) As Integer Implements IComparer(Of CProduct).Compare
            Return MyBase.Compare(x, y)
        End Function
    End Class
    ''' <summary>
    ''' Sorts a copy, so this list keeps its order. An empty list returns the empty copy without
    ''' building a comparer.
    ''' </summary>
    Public Function SortBy(ByVal propertyName As String, Optional ByVal descending As Boolean = False) As CProductList
        Dim result As New CProductList(Me)
        If Count = 0 Then Return result
        result.Sort(New CProductList_SortBy(propertyName, descending, Me))
        Return result
    End Function
    ''' <summary>
    ''' The data source comes from the first item, so an empty list exits early and every item is
    ''' saved through that one source.
    ''' </summary>
    Public Sub SaveAll()
        If Count = 0 Then Exit Sub
        SaveAll(Me(0).DataSrc)
    End Sub
    Public Sub DeleteAll()
        If Count = 0 Then Exit Sub
        DeleteAll(Me(0).DataSrc)
    End Sub
    ''' <summary>
    ''' Bulk path: the whole list goes to the data source in one call.
    ''' </summary>
    Public Sub SaveAll(ByVal dataSrc As CDataSrc)
        dataSrc.BulkSave(Me)
    End Sub
    Public Sub DeleteAll(ByVal dataSrc As CDataSrc)
        dataSrc.BulkDelete(Me)
    End Sub
    ''' <summary>
    ''' Saves item by item with the given transaction, or with none when it is Nothing, in list
    ''' order.
    ''' </summary>
    Public Sub SaveAll(ByVal txOrNull As IDbTransaction)
        For Each item As CProduct In Me
            item.Save(txOrNull)
        Next
    End Sub
    Public Sub DeleteAll(ByVal txOrNull As IDbTransaction)
        For Each item As CProduct In Me
            item.Delete(txOrNull)
        Next
    End Sub
    Public Sub SaveAll(ByVal txIsolationLevel As IsolationLevel)
        If Count = 0 Then Exit Sub
        SaveAll(Me(0).DataSrc, txIsolationLevel)
    End Sub
    Public Sub DeleteAll(ByVal txIsolationLevel As IsolationLevel)
        If Count = 0 Then Exit Sub
        DeleteAll(Me(0).DataSrc, txIsolationLevel)
    End Sub
    Public Sub SaveAll(ByVal dataSrc As CDataSrc, ByVal txIsolationLevel As IsolationLevel)
        dataSrc.BulkSave(Me, txIsolationLevel)
    End Sub
    Public Sub DeleteAll(ByVal dataSrc As CDataSrc, ByVal txIsolationLevel As IsolationLevel)
        dataSrc.BulkDelete(Me, txIsolationLevel)
    End Sub
    ''' <summary>
    ''' Computed once and cached until Add or Remove drops it.
    ''' </summary>
    Public ReadOnly Property Ids() As List(Of Integer)
        Get
            If m_ids Is Nothing Then
                Dim result As New List(Of Integer)(Me.Count)
                For Each item As CProduct In Me
                    result.Add(item.ProductId)
                Next
                m_ids = result
            End If
            Return m_ids
        End Get
    End Property
    ''' <summary>
    ''' Keeps the order of ids. Ids with no product are skipped, and a repeated id adds the same
    ''' product again.
    ''' </summary>
    Public Function GetByIds(ByVal ids As List(Of Integer)) As CProductList
        Dim result As New CProductList(ids.Count)
        For Each id As Integer In ids
            If GetById(id) IsNot Nothing Then result.Add(GetById(id))
        Next
        Return result
    End Function
    ''' <summary>
    ''' When the id lookup exists, a new id is added to it, and an id already present keeps its
    ''' first product. Otherwise the lookup is left to Index, which rebuilds it whenever its count
    ''' differs from the list's.
    ''' </summary>
    Public Overloads Sub Add(ByVal item As CProduct)
        If Not IsNothing(_index) Then
            If Not _index.ContainsKey(item.ProductId) Then _index(item.ProductId) = item
        End If
        MyBase.Add(item)
        ResetIndexes()
    End Sub
    ''' <summary>
    ''' Drops the id entry by ProductId before removing the item, then clears the other caches.
    ''' </summary>
    Public Overloads Sub Remove(ByVal item As CProduct)
        If Not IsNothing(_index) Then
            If _index.ContainsKey(item.ProductId) Then _index.Remove(item.ProductId)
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
        _indexByTypeId = Nothing
        _indexByLanguageId = Nothing
        _indexByBelongsToProductId = Nothing
        _indexByPaypalButtonId = Nothing
        _indexByIsActive = Nothing
        _indexByIsFree = Nothing
    End Sub
    ''' <summary>
    ''' Each item goes through the single-item Add, so the caches are cleared once per item. They
    ''' are rebuilt only on the next read.
    ''' </summary>
    Public Overloads Sub Add(ByVal itemsToAdd As IList(Of CProduct))
        For Each item As CProduct In itemsToAdd
            Add(item)
        Next
    End Sub
    Public Overloads Sub Remove(ByVal itemsToRemove As IList(Of CProduct))
        For Each item As CProduct In itemsToRemove
            Remove(item)
        Next
    End Sub
    ''' <summary>
    ''' TryGetValue makes an unknown id return Nothing rather than throw.
    ''' </summary>
    Public Function GetById(ByVal productId As Integer) As CProduct
        Dim result As CProduct = Nothing
        Index.TryGetValue(productId, result)
        Return result
    End Function

    Private ReadOnly Property Index() As Generic.Dictionary(Of Integer, CProduct)
        Get
            ' Equal counts are taken as up to date, and a count difference also catches items that
            ' reached the list without passing through Add or Remove. When ids repeat, the
            ' dictionary has fewer entries than the list, so it is rebuilt on every read and the
            ' later item with a given id wins.
            If Not IsNothing(_index) AndAlso _index.Count = Me.Count Then Return _index
            ' Filled before it is stored, so a reader on another thread never sees a part-built index.
            Dim result As New Generic.Dictionary(Of Integer, CProduct)(Me.Count)
            For Each item As CProduct In Me
                result(item.ProductId) = item
            Next
            _index = result
            Return _index
        End Get
    End Property

    ''' <summary>
    ''' A key with no products gets an empty list stored under it, so later calls return that same
    ''' instance. The returned list is the one held in the index, not a copy.
    ''' </summary>
    Public Function GetByTypeId(ByVal typeId As Byte) As CProductList
        Dim result As CProductList = Nothing
        If Not IndexByTypeId.TryGetValue(typeId, result) Then
            result = New CProductList
            IndexByTypeId(typeId) = result
        End If
        Return result
    End Function

    <NonSerialized()> Private _indexByTypeId As Generic.Dictionary(Of Byte, CProductList)

    ''' <summary>
    ''' Groups the items by type in one pass, keeping list order within each group; for example,
    ''' types 1, 2, 1 give {1: [first, third], 2: [second]}. It stays cached until ResetIndexes
    ''' clears it.
    ''' </summary>
    Private ReadOnly Property IndexByTypeId() As Generic.Dictionary(Of Byte, CProductList)
        Get
            If IsNothing(_indexByTypeId) Then
                Dim result As New Generic.Dictionary(Of Byte, CProductList)
                Dim list As CProductList = Nothing
                For Each item As CProduct In Me
                    If Not result.TryGetValue(item.ProductTypeId, list) Then
                        list = New CProductList
                        result(item.ProductTypeId) = list
                    End If
                    list.Add(item)
                Next
                _indexByTypeId = result
            End If
            Return _indexByTypeId
        End Get
    End Property

    ''' <summary>
    ''' Same pattern as GetByTypeId, keyed by ProductLanguageId.
    ''' </summary>
    Public Function GetByLanguageId(ByVal languageId As Byte) As CProductList
        Dim result As CProductList = Nothing
        If Not IndexByLanguageId.TryGetValue(languageId, result) Then
            result = New CProductList
            IndexByLanguageId(languageId) = result
        End If
        Return result
    End Function

    <NonSerialized()> Private _indexByLanguageId As Generic.Dictionary(Of Byte, CProductList)

    Private ReadOnly Property IndexByLanguageId() As Generic.Dictionary(Of Byte, CProductList)
        Get
            If IsNothing(_indexByLanguageId) Then
                Dim result As New Generic.Dictionary(Of Byte, CProductList)
                Dim list As CProductList = Nothing
                For Each item As CProduct In Me
                    If Not result.TryGetValue(item.ProductLanguageId, list) Then
                        list = New CProductList
                        result(item.ProductLanguageId) = list
                    End If
                    list.Add(item)
                Next
                _indexByLanguageId = result
            End If
            Return _indexByLanguageId
        End Get
    End Property

    ''' <summary>
    ''' Same pattern, keyed by ProductBelongsToProductId.
    ''' </summary>
    Public Function GetByBelongsToProductId(ByVal belongsToProductId As Integer) As CProductList
        Dim result As CProductList = Nothing
        If Not IndexByBelongsToProductId.TryGetValue(belongsToProductId, result) Then
            result = New CProductList
            IndexByBelongsToProductId(belongsToProductId) = result
        End If
        Return result
    End Function

    <NonSerialized()> Private _indexByBelongsToProductId As Generic.Dictionary(Of Integer, CProductList)

    Private ReadOnly Property IndexByBelongsToProductId() As Generic.Dictionary(Of Integer, CProductList)
        Get
            If IsNothing(_indexByBelongsToProductId) Then
                Dim result As New Generic.Dictionary(Of Integer, CProductList)
                Dim list As CProductList = Nothing
                For Each item As CProduct In Me
                    If Not result.TryGetValue(item.ProductBelongsToProductId, list) Then
                        list = New CProductList
                        result(item.ProductBelongsToProductId) = list
                    End If
                    list.Add(item)
                Next
                _indexByBelongsToProductId = result
            End If
            Return _indexByBelongsToProductId
        End Get
    End Property

    ''' <summary>
    ''' Same pattern, keyed by ProductPaypalButtonId.
    ''' </summary>
    Public Function GetByPaypalButtonId(ByVal paypalButtonId As Integer) As CProductList
        Dim result As CProductList = Nothing
        If Not IndexByPaypalButtonId.TryGetValue(paypalButtonId, result) Then
            result = New CProductList
            IndexByPaypalButtonId(paypalButtonId) = result
        End If
        Return result
    End Function

    <NonSerialized()> Private _indexByPaypalButtonId As Generic.Dictionary(Of Integer, CProductList)

    Private ReadOnly Property IndexByPaypalButtonId() As Generic.Dictionary(Of Integer, CProductList)
        Get
            If IsNothing(_indexByPaypalButtonId) Then
                Dim result As New Generic.Dictionary(Of Integer, CProductList)
                Dim list As CProductList = Nothing
                For Each item As CProduct In Me
                    If Not result.TryGetValue(item.ProductPaypalButtonId, list) Then
                        list = New CProductList
                        result(item.ProductPaypalButtonId) = list
                    End If
                    list.Add(item)
                Next
                _indexByPaypalButtonId = result
            End If
            Return _indexByPaypalButtonId
        End Get
    End Property

    ''' <summary>
    ''' Boolean keys give at most two groups. A flag value that no item has gets an empty list
    ''' stored under it.
    ''' </summary>
    Public Function GetByIsActive(ByVal isActive As Boolean) As CProductList
        Dim result As CProductList = Nothing
        If Not IndexByIsActive.TryGetValue(isActive, result) Then
            result = New CProductList
            IndexByIsActive(isActive) = result
        End If
        Return result
    End Function

    <NonSerialized()> Private _indexByIsActive As Generic.Dictionary(Of Boolean, CProductList)

    Private ReadOnly Property IndexByIsActive() As Generic.Dictionary(Of Boolean, CProductList)
        Get
            If IsNothing(_indexByIsActive) Then
                Dim result As New Generic.Dictionary(Of Boolean, CProductList)
                Dim list As CProductList = Nothing
                For Each item As CProduct In Me
                    If Not result.TryGetValue(item.ProductIsActive, list) Then
                        list = New CProductList
                        result(item.ProductIsActive) = list
                    End If
                    list.Add(item)
                Next
                _indexByIsActive = result
            End If
            Return _indexByIsActive
        End Get
    End Property

    Public Function GetByIsFree(ByVal isFree As Boolean) As CProductList
        Dim result As CProductList = Nothing
        If Not IndexByIsFree.TryGetValue(isFree, result) Then
            result = New CProductList
            IndexByIsFree(isFree) = result
        End If
        Return result
    End Function

    <NonSerialized()> Private _indexByIsFree As Generic.Dictionary(Of Boolean, CProductList)

    Private ReadOnly Property IndexByIsFree() As Generic.Dictionary(Of Boolean, CProductList)
        Get
            If IsNothing(_indexByIsFree) Then
                Dim result As New Generic.Dictionary(Of Boolean, CProductList)
                Dim list As CProductList = Nothing
                For Each item As CProduct In Me
                    If Not result.TryGetValue(item.ProductIsFree, list) Then
                        list = New CProductList
                        result(item.ProductIsFree) = list
                    End If
                    list.Add(item)
                Next
                _indexByIsFree = result
            End If
            Return _indexByIsFree
        End Get
    End Property

    ''' <summary>
    ''' Up means one position toward the front of the list.
    ''' </summary>
    Public Sub MoveUp(ByVal s As CProduct)
        Move(s, -1)
    End Sub

    Public Sub MoveDown(ByVal s As CProduct)
        Move(s, 1)
    End Sub

    Public Sub SortAlphabetically()

        ' The items are numbered 0 to n-1 in name order. The change is saved and the product
        ' cache is dropped so the next load reads the new values.
        SortBy("ProductName").ResetOrdinals()
        ' SortBy renumbered the items of a sorted copy, and SaveAll runs on this list, which holds
        ' those same products, so this list's own order stays as loaded.
        SaveAll()
        CProduct.Cache = Nothing

    End Sub

    ''' <summary>
    ''' Example: with items A, B, C, MoveUp(C) gives an ordinal of 1, the copy becomes A, C, B, and
    ''' their sort orders become 0, 1, 2. MoveUp on the first item or MoveDown on the last exits
    ''' with no change. An item not in the list has an IndexOf of -1, so MoveUp exits and MoveDown
    ''' inserts it at the front of the copy.
    ''' </summary>
    Private Sub Move(ByVal s As CProduct, ByVal change As Integer)
        If IsNothing(s) Then Exit Sub
        Dim ordinal As Integer = IndexOf(s) + change
        If ordinal < 0 Then Exit Sub
        If ordinal > Count - 1 Then Exit Sub

        ' The reordering happens on a copy. Only the sort-order values on the shared items change,
        ' SaveAll below stores them, and this list keeps its sequence.
        Dim list As New CProductList(Count)
        list.AddRange(Me)
        With list
            .Remove(s)
            .Insert(ordinal, s)
            .ResetOrdinals()
        End With
        SaveAll()
        CProduct.Cache = Nothing

    End Sub

    ''' <summary>
    ''' Writes each item's position as its ProductBelongsToSortOrder, so the numbering runs from 0
    ''' to Count - 1 with no gaps.
    ''' </summary>
    Private Sub ResetOrdinals()
        For index As Integer = 0 To Count - 1
            Me(index).ProductBelongsToSortOrder = index
        Next
    End Sub


End Class
