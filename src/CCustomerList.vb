' Holds a list of customers with search, paging, sorting, CSV export, bulk save and delete,
' cloning to another data source and order preloading. Lookups by id, the id list and the
' newsletter grouping are cached in fields. The single-item Add and Remove clear or patch those
' caches, and each cache is rebuilt from the current items on its next read. Items added through
' the base List members or the IList constructor bypass that upkeep; the id index only notices
' them when the counts differ.
Imports System.Data
Imports System.IO
Imports Framework
Imports System.Web

<Serializable(), CLSCompliant(True)> _
Public Class CCustomerList
	Inherits List(Of CCustomer)

	''' <summary>
	''' The query is trimmed and lowercased once, so Match only lowercases the fields. A blank or
	''' null query returns this same list instance, not a copy.
	''' </summary>
	Public Function Search(ByVal nameOrId As String) As CCustomerList
		If IsNothing(nameOrId) Then nameOrId = String.Empty
		nameOrId = nameOrId.Trim.ToLower


		If String.IsNullOrEmpty(nameOrId) Then Return Me
		Dim newList As New CCustomerList
		For Each Item As CCustomer In Me
			If Match(nameOrId, Item) Then newList.Add(Item)
		Next
		Return newList
	End Function
	''' <summary>
	''' This is a case-insensitive substring test on email or name, with null fields skipped. For
	''' example, "ann" matches the name "Joanne".
	''' </summary>
	Private Function Match(ByVal name As String, ByVal obj As CCustomer) As Boolean
		If Not String.IsNullOrEmpty(name) Then
			If Not IsNothing(obj.CustomerEmail) AndAlso obj.CustomerEmail.ToLower.Contains(name) Then Return True
			If Not IsNothing(obj.CustomerName) AndAlso obj.CustomerName.ToLower.Contains(name) Then Return True
			Return False
		Else
			Return True
		End If
	End Function


	''' <summary>
	''' A remote target is cloned without a transaction. A local target clones every item inside one
	''' transaction on its connection: it commits on success, and on any failure it rolls back and
	''' rethrows. The connection is closed in every case.
	''' </summary>
	Public Function Clone(ByVal target As CDataSrc) As CCustomerList
		If TypeOf target Is CDataSrcRemote Then
			Return Clone(target, Nothing)
		Else
			Dim conn As IDbConnection = target.Local.Connection
			Dim tx As IDbTransaction = conn.BeginTransaction
			Try
				Dim retval As CCustomerList = Clone(target, tx)
				tx.Commit()
				Return retval
			Catch
				tx.Rollback()
				Throw
			Finally
				conn.Close()
			End Try
		End If
	End Function
	Public Function Clone(ByVal target As CDataSrc, ByVal txOrNull As IDbTransaction) As CCustomerList
		' The capacity is presized to the source count. Each item clones itself into the target
		' under the same transaction, or Nothing.
		Dim retval As New CCustomerList(Me.Count)
		For Each obj In Me
			retval.Add(obj.Clone(target, txOrNull))
		Next
		Return retval
	End Function


	Public Sub ExportToCsv(ByVal response As HttpResponse)
		ExportToCsv(response, "Customers.csv")
	End Sub
	Public Sub ExportToCsv(ByVal response As HttpResponse, ByVal fileName As String)
		CDataSrc.ExportToCsv(response, fileName)
		' The writer is flushed before response.End so the buffered rows reach the output stream,
		' since nothing runs after End for this request.
		Dim sw As StreamWriter = New StreamWriter(response.OutputStream)
		Me.ExportToCsv(sw)
		sw.Flush()
		response.End()
	End Sub
	Public Sub ExportToCsv(ByVal filePath As String)
		Using sw As StreamWriter = New StreamWriter(filePath)
			Me.ExportToCsv(sw)
		End Using
	End Sub
	Protected Sub ExportToCsv(ByVal sw As StreamWriter)
		' The header order must match the value order in each row below.
		Dim header As String() = {
																"CustomerId",
																"CustomerEmail",
																"CustomerName",
																"CustomerSendMeNewsletter"
															}
		CDataSrc.ExportToCsv(header, sw)
		For Each obj In Me
			Dim row As Object() = {
																obj.CustomerId,
																obj.CustomerEmail,
																obj.CustomerName,
																obj.CustomerSendMeNewsletter
														}
			CDataSrc.ExportToCsv(row, sw)
		Next
	End Sub


	Public Sub PreloadOrders()
		' An empty list skips the query. Otherwise a single query fetches the orders for all ids,
		' and the overload below hands each customer its share.
		If Me.Count = 0 Then Exit Sub
		Me.PreloadOrders(New COrder().SelectByCustomerIds(Ids))
	End Sub
	Public Sub PreloadOrders(ByVal allOrders As COrderList)
		For Each obj In Me
			' This also sets the back-reference from each order list to its customer.
			obj.Orders = allOrders.GetByCustomerId(obj.CustomerId)
			obj.Orders.Customer = obj
		Next
	End Sub


	Public Sub New()
		MyBase.New()
	End Sub
	Public Sub New(ByVal capacity As Integer)
		MyBase.New(capacity)
	End Sub
	''' <summary>
	''' The copy gets its own copy of the source's index dictionary.
	''' </summary>
	Public Sub New(ByVal list As CCustomerList)
		MyBase.New(list)
		If Not IsNothing(list._index) Then _index = New Dictionary(Of System.Int32, CCustomer)(list._index)
	End Sub
	''' <summary>
	''' Uses MyBase.Add, so no cache is touched. Every element must be a CCustomer, or the cast in
	''' the loop throws.
	''' </summary>
	Public Sub New(ByVal list As IList)
		MyBase.New(list.Count)
		For Each Item As CCustomer In list
			MyBase.Add(Item)
		Next
	End Sub

	Public Function Top(ByVal count As Integer) As CCustomerList
		' When count covers the whole list, the same instance is returned, not a copy. Otherwise
		' the result is the first page of size count.
		If count >= Me.Count Then Return Me
		Return New CCustomerList(CUtilities.Page(Me, count, 0))
	End Function
	Public Function Bottom(ByVal count As Integer) As CCustomerList
		' The count is clamped to the list size. With 5 items and count 2, GetRange(3, 2) returns
		' the last two items.
		If count > Me.Count Then count = Me.Count
		Return New CCustomerList(Me.GetRange(Me.Count - count, count))
	End Function
	Public Function Page(ByVal pageSize As Integer, ByVal pageIndex As Integer) As CCustomerList
		Return New CCustomerList(CUtilities.Page(Me, pageSize, pageIndex))
	End Function


	Public Function HaveSameValue(ByVal propertyName As String) As Boolean
		Return CReflection.HaveSameValue(Me, propertyName)
	End Function
	Public Sub SetSameValue(ByVal propertyName As String, ByVal value As Object)
		CReflection.SetSameValue(Me, propertyName, value)
	End Sub


	''' <summary>
	''' Adapts the reflection-based comparison to IComparer(Of CCustomer) so that List.Sort can use
	''' it.
	''' </summary>
	Private Class CCustomerList_SortBy
		Inherits CReflection.GenericSortBy
		Implements IComparer(Of CCustomer)
		Public Sub New(ByVal propertyName As String, ByVal descending As Boolean, ByVal list As System.Collections.IList)
			MyBase.new(propertyName, descending, list)
		End Sub
		Public Overloads Function Compare(ByVal x As CCustomer, ByVal y As CCustomer) As Integer Implements System.Collections.Generic.IComparer(Of CCustomer).Compare
			Return MyBase.Compare(x, y)
		End Function
	End Class

	Public Function SortBy(ByVal propertyName As String, Optional ByVal descending As Boolean = False) As CCustomerList
		' Sorts a copy, so the original order is left as it was.
		Dim newList As New CCustomerList(Me)
		If Me.Count = 0 Then Return newList
		newList.Sort(New CCustomerList_SortBy(propertyName, descending, Me))
		Return newList
	End Function

	Public Sub SaveAll()
		If Me.Count = 0 Then Exit Sub
		' Every item is saved through the first item's data source. An empty list does nothing.
		SaveAll(Me(0).DataSrc)
	End Sub
	Public Sub DeleteAll()
		If Me.Count = 0 Then Exit Sub
		DeleteAll(Me(0).DataSrc)
	End Sub
	Public Sub SaveAll(ByVal dataSrc As CDataSrc)
		dataSrc.BulkSave(Me)
	End Sub
	Public Sub DeleteAll(ByVal dataSrc As CDataSrc)
		dataSrc.BulkDelete(Me)
	End Sub
	Public Sub SaveAll(ByVal txOrNull As IDbTransaction)
		' Items are saved one at a time, all under the same transaction or none.
		For Each item As CCustomer In Me
			item.Save(txOrNull)
		Next
	End Sub
	Public Sub DeleteAll(ByVal txOrNull As IDbTransaction)
		For Each item As CCustomer In Me
			item.Delete(txOrNull)
		Next
	End Sub
	Public Sub SaveAll(ByVal txIsolationLevel As IsolationLevel)
		If Me.Count = 0 Then Exit Sub
		SaveAll(Me(0).DataSrc, txIsolationLevel)
	End Sub
	Public Sub DeleteAll(ByVal txIsolationLevel As IsolationLevel)
		If Me.Count = 0 Then Exit Sub
		DeleteAll(Me(0).DataSrc, txIsolationLevel)
	End Sub
	Public Sub SaveAll(ByVal dataSrc As CDataSrc, ByVal txIsolationLevel As IsolationLevel)
		dataSrc.BulkSave(Me, txIsolationLevel)
	End Sub
	Public Sub DeleteAll(ByVal dataSrc As CDataSrc, ByVal txIsolationLevel As IsolationLevel)
		dataSrc.BulkDelete(Me, txIsolationLevel)
	End Sub


	Private m_ids As List(Of System.Int32)
	''' <summary>
	''' Computed on first read and cached until Add or Remove drops the cached ids.
	''' </summary>
	Public ReadOnly Property Ids() As List(Of System.Int32)
		Get
			If m_ids Is Nothing Then
				Dim idList As New List(Of Integer)(Me.Count)
				For Each item As CCustomer In Me
					idList.Add(item.CustomerId)
				Next
				m_ids = idList
			End If
			Return m_ids
		End Get
	End Property
	Public Function GetByIds(ByVal ids As List(Of System.Int32)) As CCustomerList
		' The result follows the order of ids and skips any id not in the list. An id that appears
		' twice yields the customer twice.
		Dim retval As New CCustomerList(ids.Count)
		For Each id In ids
			If GetById(id) IsNot Nothing Then
				retval.Add(GetById(id))
			End If
		Next
		Return retval
	End Function


	Public Shadows Sub Add(ByVal item As CCustomer)
		' The id index is patched only when it is already built and the id is new, so the first
		' customer with a given id stays indexed.
		If Not IsNothing(_index) Then
			If Not _index.ContainsKey(item.CustomerId) Then
				_index(item.CustomerId) = item
			End If
		End If
		MyBase.Add(item)
		ResetIndexes()
	End Sub
	Public Shadows Sub Remove(ByVal item As CCustomer)
		If Not IsNothing(_index) Then
			If _index.ContainsKey(item.CustomerId) Then
				_index.Remove(item.CustomerId)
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
		_indexBySendMeNewsletter = Nothing
	End Sub

	''' <summary>
	''' Each item goes through the single-item Add, so the caches are reset once per item.
	''' </summary>
	Public Shadows Sub Add(ByVal itemsToAdd As System.Collections.Generic.IList(Of CCustomer))
		For Each item As CCustomer In itemsToAdd
			Me.Add(item)
		Next
	End Sub
	Public Shadows Sub Remove(ByVal itemsToRemove As System.Collections.Generic.IList(Of CCustomer))
		For Each item As CCustomer In itemsToRemove
			Me.Remove(item)
		Next
	End Sub

	''' <summary>
	''' Returns Nothing when no customer has that id.
	''' </summary>
	Public Function GetById(ByVal customerId As System.Int32) As CCustomer
		Dim retval As CCustomer = Nothing
		Me.Index.TryGetValue(customerId, retval)
		Return retval
	End Function
	<NonSerialized()> _
	Private _index As Dictionary(Of System.Int32, CCustomer)
	Private ReadOnly Property Index() As Dictionary(Of System.Int32, CCustomer)
		Get
			If Not IsNothing(_index) Then
				' A count mismatch, for example after base-class edits, triggers a full rebuild.
				' During a rebuild, a later item with a repeated id replaces the earlier one.
				If _index.Count = Me.Count Then Return _index
			End If
			' Filled before it is stored, so a reader on another thread never sees a part-built index.
			Dim result As New Dictionary(Of System.Int32, CCustomer)(Me.Count)
			For Each item As CCustomer In Me
				result(item.CustomerId) = item
			Next
			_index = result
			Return _index
		End Get
	End Property


	<NonSerialized()> _
	Private _indexBySendMeNewsletter As Dictionary(Of Boolean, CCustomerList)
	''' <summary>
	''' A missing group is created as an empty list and stored in the cache. Later calls return that
	''' same list until Add or Remove clears the cache.
	''' </summary>
	Public Function GetBySendMeNewsletter(ByVal sendMeNewsletter As Boolean) As CCustomerList
		Dim retval As CCustomerList = Nothing
		If Not IndexBySendMeNewsletter.TryGetValue(sendMeNewsletter, retval) Then
			retval = New CCustomerList()
			IndexBySendMeNewsletter(sendMeNewsletter) = retval
		End If
		Return retval
	End Function
	''' <summary>
	''' Built from the current items, and again after Add or Remove.
	''' </summary>
	Private ReadOnly Property IndexBySendMeNewsletter() As Dictionary(Of Boolean, CCustomerList)
		Get
			If IsNothing(_indexBySendMeNewsletter) Then
				Dim index As New Dictionary(Of Boolean, CCustomerList)()
				Dim retval As CCustomerList = Nothing
				For Each item As CCustomer In Me
					' Groups are built in one pass, and each customer is appended to the list for
					' its newsletter flag. A flag that no customer has gets no entry here.
					If Not index.TryGetValue(item.CustomerSendMeNewsletter, retval) Then
						retval = new CCustomerList()
						index(item.CustomerSendMeNewsletter) = retval
					End If
					retval.Add(item)
				Next
				_indexBySendMeNewsletter = index
			End If
			Return _indexBySendMeNewsletter
		End Get
	End Property
End Class
