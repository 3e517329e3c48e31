Imports Framework
Imports System.Data.SqlClient
Imports System.Data.SqlTypes

Partial Public Class CPaymentList

  ''' <summary>
  ''' Set (but not read!) this property to set the 
  ''' Order for all objects in the
  ''' list. This is useful to find all objects by 
  ''' Order.
  ''' </summary>
  ''' <value>Set to Order</value>
  Public WriteOnly Property Order() As COrder
    Set(ByVal value As COrder)
      ' Sets the order on every item; there is no getter, and an empty list does nothing.
      For Each obj As CPayment In Me
        obj.Order = value
      Next
    End Set
  End Property


  ''' <summary>
  ''' Initializes new empty list.
  ''' </summary>
  Public Sub New()
    MyBase.New()
  End Sub

  ''' <summary>
  ''' Initializes new empty list with specified capacity.
  ''' </summary>
  Public Sub New(ByVal capacity As Integer)
    MyBase.New(capacity)
  End Sub

  ''' <summary>
  ''' Initializes a copy of the original list.
  ''' </summary>
  ''' <param name="list">The original list.</param>
  Public Sub New(ByVal list As CPaymentList)
    ' The copy gets its own copy of the original list's index dictionary.
    MyBase.New(list)
    If Not IsNothing(list._index) Then _index = New Dictionary(Of Integer, CPayment)(list._index)
  End Sub

  ''' <summary>
  ''' Initializes a new list with the contents of any list.
  ''' </summary>
  ''' <param name="list">The original list.</param>
  ''' <remarks> The original list is required to contain CPayment objects.</remarks>
  Public Sub New(ByVal list As System.Collections.IList)
    ' Each element is cast to CPayment, so any other type throws. MyBase.Add bypasses the index
    ' sync done by Add.
    MyBase.New(list.Count)
    For Each obj As CPayment In list
      MyBase.Add(obj)
    Next
  End Sub

  ''' <summary>
  ''' Return top browse objects; this is generally used via a WebMethod
  ''' for a list box.
  ''' </summary>
  ''' <param name="count">maximum numbers to return</param>
  ''' <returns>a new PaymentList</returns>
  Public Function Top(ByVal count As Integer) As CPaymentList
    ' When count covers the whole list, this instance itself is returned, not a copy.
    If count >= Me.Count Then Return Me
    Return New CPaymentList(CUtilities.Page(Me, count, 0))
  End Function

  ''' <summary>
  ''' Return bottom browse objects; this is generally used via a WebMethod
  ''' for a list box.
  ''' </summary>
  ''' <param name="count">maximum numbers to return</param>
  ''' <returns>a new PaymentList</returns>
  Public Function Bottom(ByVal count As Integer) As CPaymentList
    ' A count above the list size is clamped. For example, 10 items and count 3 take GetRange(7,
    ' 3), the last three. A negative count makes GetRange throw ArgumentOutOfRangeException.
    If count > Me.Count Then count = Me.Count
    Return New CPaymentList(GetRange(Me.Count - count, count))
  End Function


  ''' <summary>
  ''' Page the underlying list and return a new PaymentListPage
  ''' object.
  ''' </summary>
  ''' <returns>a new, paged PaymentList</returns>
  Public Function Page(ByVal pageSize As Integer, ByVal pageIndex As Integer) _
   As CPaymentList
    Return New CPaymentList(CUtilities.Page(Me, pageSize, pageIndex))
  End Function

  ''' <summary>
  ''' Return true if ALL items in the list have the same value for a given property.
  ''' </summary>
  ''' <param name="propertyName">Simple or nested property name. See CReflection for more documentation.</param>
  ''' <returns>True if ALL items in the list have the same value for a given property.</returns>
  Public Function HaveSameValue(ByVal propertyName As String) As Boolean
    Return CReflection.HaveSameValue(Me, propertyName)
  End Function

  Public Sub SetSameValue(ByVal propertyName As String, ByVal value As Object)
    CReflection.SetSameValue(Me, propertyName, value)
  End Sub

  ''' <summary>Return a sorted copy of the list, sorted by a property. Sort order can be ascending or descending. </summary>    
  ''' <param name="propertyName">    Simple or nested property name. See CReflection for more documentation. </param>
  ''' <param name="descending">    Sort order; false (default) means ascending, true means descending. </param>
  ''' <returns>  Sorted a copy of the list. </returns>
  Public Function SortBy(ByVal propertyName As String, Optional ByVal descending As Boolean = False) As CPaymentList
    ' Sorting a copy leaves this list's order untouched. An empty list returns the copy without
    ' building a comparer.
    Dim result As New CPaymentList(Me)
    If Count = 0 Then
      Return result
    End If
    result.Sort(New CPaymentList_SortBy(propertyName, descending, Me))
    Return result
  End Function

  Private Class CPaymentList_SortBy
    Inherits CReflection.GenericSortBy
    Implements IComparer(Of CPayment)

    Public Sub New(ByVal propertyName As String, ByVal descending As Boolean, ByVal list As IList)
      MyBase.New(propertyName, descending, list)
    End Sub

    Public Overloads Function Compare(ByVal x As CPayment, ByVal y As CPayment) As Integer _
      Implements IComparer(Of CPayment).Compare
      Return MyBase.Compare(x, y)
    End Function

  End Class

  ''' <summary>
  ''' Save all objects in the list to their DataSrc.
  ''' </summary>
  ''' <remarks>
  ''' Transactional.
  ''' </remarks>
  Public Sub SaveAll()
    If Count = 0 Then Return
    ' The first item's DataSrc is used for the whole list; an empty list does nothing.
    SaveAll(Me(0).DataSrc)
  End Sub

  ''' <summary>
  ''' Delete all objects in the list from their DataSrc.
  ''' </summary>
  ''' <remarks>
  ''' Transactional.
  ''' </remarks>
  Public Sub DeleteAll()
    If Count = 0 Then Return
    DeleteAll(Me(0).DataSrc)
  End Sub

  ''' <summary>
  ''' Save all objects in the list to a target DataSrc.
  ''' </summary>
  ''' <remarks> Transactional. </remarks>
  Public Sub SaveAll(ByVal dataSrc As CDataSrc)
    dataSrc.BulkSave(Me)
  End Sub

  ''' <summary>
  ''' Delete all objects in the list from a target DataSrc.
  ''' </summary>
  ''' <remarks> Transactional. </remarks>
  Public Sub DeleteAll(ByVal dataSrc As CDataSrc)
    dataSrc.BulkDelete(Me)
  End Sub

  ''' <summary>
  ''' Save all objects in the list to their DataSrc. 
  ''' </summary>
  ''' <remarks>  Transactional. </remarks>    
  Public Sub SaveAll(ByVal txOrNull As IDbTransaction)
    ' No transaction is opened here. Each object saves under the caller's transaction, or none
    ' when it is Nothing.
    For Each obj As CPayment In Me
      obj.Save(txOrNull)
    Next
  End Sub

  ''' <summary>
  ''' Delete all objects in the list from their DataSrc. 
  ''' </summary>
  ''' <remarks>  Transactional. </remarks>    
  Public Sub DeleteAll(ByVal txOrNull As IDbTransaction)
    For Each obj As CPayment In Me
      obj.Delete(txOrNull)
    Next
  End Sub

  ''' <summary>
  ''' Save all objects in the list to their DataSrc. 
  ''' </summary>
  ''' <param name="txIsolationLevel"></param>
  ''' <remarks>  Transactional. </remarks>    
  Public Sub SaveAll(ByVal txIsolationLevel As System.Data.IsolationLevel)
    If Count = 0 Then Return
    SaveAll(Me(0).DataSrc, txIsolationLevel)
  End Sub

  ''' <summary>
  ''' Delete all objects in the list from their DataSrc. 
  ''' </summary>
  ''' <param name="txIsolationLevel"></param>
  ''' <remarks>  Transactional. </remarks>    
  Public Sub DeleteAll(ByVal txIsolationLevel As System.Data.IsolationLevel)
    If Count = 0 Then Return
    DeleteAll(Me(0).DataSrc, txIsolationLevel)
  End Sub

  ''' <summary>
  ''' Save all objects in the list to a target DataSrc.
  ''' </summary>
  ''' <param name="txIsolationLevel"></param>
  ''' <remarks> Transactional. </remarks>
  Public Sub SaveAll(ByVal dataSrc As CDataSrc, ByVal txIsolationLevel As System.Data.IsolationLevel)
    dataSrc.BulkSave(Me, txIsolationLevel)
  End Sub

  ''' <summary>
  ''' Delete all objects in the list from a target DataSrc.
  ''' </summary>
  ''' <param name="txIsolationLevel"></param>
  ''' <remarks> Transactional. </remarks>
  Public Sub DeleteAll(ByVal dataSrc As CDataSrc, ByVal txIsolationLevel As System.Data.IsolationLevel)
    dataSrc.BulkDelete(Me, txIsolationLevel)
  End Sub

  Public ReadOnly Property Ids() As List(Of Integer)
    Get
      ' Built on first read from the items present then, and returned as is until Add or Remove.
      If m_ids Is Nothing Then
        Dim result As New List(Of Integer)(Me.Count)
        For Each obj As CPayment In Me
          result.Add(obj.PaymentId)
        Next
        m_ids = result
      End If
      Return m_ids
    End Get
  End Property

  Public Function GetByIds(ByVal ids As List(Of Integer)) As CPaymentList
    Dim result As New CPaymentList(ids.Count)
    ' Ids not in the list are skipped. The result keeps the order of the ids given, and repeated
    ' ids give repeated items.
    For Each id As Integer In ids
      If Not GetById(id) Is Nothing Then
        result.Add(GetById(id))
      End If
    Next
    Return result
  End Function

  ''' <summary>
  ''' Add one CPayment item to the collection.
  ''' </summary>
  ''' <param name="item">item to add </param>
  ''' <remarks> No duplicates are allowed </remarks>
  Public Overloads Sub Add(ByVal item As CPayment)
    ' The index is only updated once it exists. If the id is already indexed, the first item keeps
    ' its entry, but the list still takes the new item.
    If Not IsNothing(_index) Then
      ' Synchronize the index
      If Not _index.ContainsKey(item.PaymentId) Then
        _index(item.PaymentId) = item
      End If
    End If
    MyBase.Add(item)
    ResetIndexes()
  End Sub

  ''' <summary>
  ''' Remove one CPayment item from the collection.
  ''' </summary>
  ''' <param name="item">item to remove </param>
  Public Overloads Sub Remove(ByVal item As CPayment)
    ' Synchronize the index
    If Not IsNothing(_index) AndAlso _index.ContainsKey(item.PaymentId) Then
      ' The entry is removed by id, even if another item with the same id stays in the list.
      _index.Remove(item.PaymentId)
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
    _indexByIsOk = Nothing
  End Sub

  ''' <summary>
  ''' Add a collection of CPayment items to the collection, without duplicates!
  ''' </summary>
  ''' <param name="itemsToAdd">items to add </param>
  Public Overloads Sub Add(ByVal itemsToAdd As IList(Of CPayment))
    For Each item As CPayment In itemsToAdd
      Add(item)
    Next
  End Sub

  ''' <summary>
  ''' Remove a collection of CPayment items from the collection.
  ''' </summary>
  ''' <param name="itemsToRemove">items to remove </param>
  Public Overloads Sub Remove(ByVal itemsToRemove As IList(Of CPayment))
    For Each item As CPayment In itemsToRemove
      Remove(item)
    Next
  End Sub

#Region " Private Methods "

  ''' <summary>
  ''' Return a CPayment from the list, according to the identifier.
  ''' </summary>
  ''' <param name="paymentId"> The identifier </param>
  ''' <returns> The CPayment. </returns>
  Public Function GetById(ByVal paymentId As Integer) As CPayment
    Dim obj As CPayment = Nothing
    ' Missing ids return Nothing instead of throwing.
    Index.TryGetValue(paymentId, obj)
    Return obj
  End Function

  ''' Return the index, re-create if necessary.
  ''' This method should only be called by read-only methods or
  ''' the Find method. Any other methods should call the 
  ''' Add/Remove methods to insure that the index is
  ''' syncronized.
  Private ReadOnly Property Index() As Dictionary(Of Integer, CPayment)
    Get
      ' Re-Index the list if necessary
      If Not IsNothing(_index) AndAlso _index.Count = Count Then Return _index
      ' Reached when the index is missing or its size differs from the list. If two items share a
      ' PaymentId, the index holds fewer entries than the list, so it is rebuilt on each read and
      ' the later item wins.
      ' Filled before it is stored, so a reader on another thread never sees a part-built index.
      Dim result As New Dictionary(Of Integer, CPayment)(Count)
      For Each obj As CPayment In Me
        result(obj.PaymentId) = obj
      Next
      _index = result
      Return _index
    End Get
  End Property

  ''' <summary>
  ''' Return a list of objects with a given OrderId.
  ''' </summary>
  ''' <returns> List of CPayment objects. </returns>
  Public Function GetByOrderId(ByVal orderId As Integer) As CPaymentList
    Dim result As CPaymentList = Nothing
    ' A missing order id gets a new empty list stored under it, so later calls return that same
    ' instance.
    If Not IndexByOrderId.TryGetValue(orderId, result) Then
      result = New CPaymentList
      IndexByOrderId(orderId) = result
    End If
    Return result
  End Function

  Private ReadOnly Property IndexByOrderId() As Dictionary(Of Integer, CPaymentList)
    Get
      ' Built on first use from the items present then, and again after Add or Remove.
      If IsNothing(_indexByOrderId) Then
        Dim result As New Dictionary(Of Integer, CPaymentList)
        Dim list As CPaymentList = Nothing
        For Each obj As CPayment In Me
          If Not result.TryGetValue(obj.PaymentOrderId, list) Then
            list = New CPaymentList()
            result(obj.PaymentOrderId) = list
          End If
          list.Add(obj)
        Next
        _indexByOrderId = result
      End If
      Return _indexByOrderId
    End Get
  End Property

  <NonSerialized()> _
  Private _indexByOrderId As Dictionary(Of Integer, CPaymentList)


  ''' <summary>
  ''' Return a list of objects with a given PaymentIsOk.
  ''' </summary>
  ''' <returns> List of CPayment objects. </returns>
  Public Function GetByIsOk(ByVal isOk As Boolean) As CPaymentList
    Dim result As CPaymentList = Nothing
    ' As in GetByOrderId, a missing flag value gets a stored empty list.
    If Not IndexByIsOk.TryGetValue(isOk, result) Then
      result = New CPaymentList
      IndexByIsOk(isOk) = result
    End If
    Return result
  End Function

  Private ReadOnly Property IndexByIsOk() As Dictionary(Of Boolean, CPaymentList)
    Get
      ' Built on first use, like IndexByOrderId, and holds at most two entries.
      If IsNothing(_indexByIsOk) Then
        Dim result As New Dictionary(Of Boolean, CPaymentList)
        Dim list As CPaymentList = Nothing
        For Each obj As CPayment In Me
          If Not result.TryGetValue(obj.PaymentIsOk, list) Then
            list = New CPaymentList()
            result(obj.PaymentIsOk) = list
          End If
          list.Add(obj)
        Next
        _indexByIsOk = result
      End If
      Return _indexByIsOk
    End Get
  End Property

  <NonSerialized()> _
  Private _indexByIsOk As Dictionary(Of Boolean, CPaymentList)

#End Region

End Class
