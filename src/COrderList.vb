Imports System.Web
Imports Framework

''' <remarks>
''' Acts as a strongly-typed <see cref="System.Collections.Generic.List(Of COrder)" /> as well as providing a container for more advanced fetching 
''' methods (for example, you may find some of the methods in <see cref="CCustomerList" /> interesting).
''' </remarks>
<Serializable(), CLSCompliant(True)> _
Public Class COrderList
    Inherits List(Of COrder)

#Region "DataExport methods"

    ''' <summary>
    ''' Gets all the product names of the items in the list (use productIds if you have many duplicate items in the list)
    ''' </summary>
    Public ReadOnly Property ProductNames() As List(Of String)
        Get
            ' The list has one entry per order, in list order, duplicates included.
            Dim l As New List(Of String)(Me.Count)
            For Each i As COrder In Me
                l.Add(i.ProductName)
            Next
            Return l
        End Get
    End Property

    ''' <summary>
    ''' Gets all the product names and prices (use productIds if you have many duplicate items in the list)
    ''' </summary>
    Public ReadOnly Property ProductNamesAndPrices() As List(Of String)
        Get
            Dim l As New List(Of String)(Me.Count)
            For Each i As COrder In Me
                ' Product is read once per order. Duplicate orders yield duplicate strings.
                l.Add(i.Product.ProductNameAndPriceLong)
            Next
            Return l
        End Get
    End Property

#End Region

#Region " Search "

    ''' <summary>
    ''' This should act as the "default" search through objects -- very flexible since it runs against so many columns.
    ''' </summary>
    Public Function [Search](ByVal nameOrId As String) As COrderList

        ' nulls are OK, invariant is lower (nulls != '' or ' ' here)
        If IsNothing(nameOrId) Then nameOrId = String.Empty
        ' A null term is treated as empty. The term is trimmed and lower-cased before
        ' matching.
        nameOrId = nameOrId.Trim.ToLower

        ' This is the list itself, not a copy. An empty term returns this same instance.

        ' only search if term is provided, otherwise nothing would match (remember, we Return ThisList) because Null < everything
        If (Not String.IsNullOrEmpty(nameOrId)) Then
            ' increase relevance for custom, "exact" searches (e.g. *Star Wars* (Ep. 1*)
            ' search text could be parsed for special characters (reminiscent of google); this could be provided to the user in a fancy search window in a pop-up dialog
            ' this could replace an even dumber feature that appends items to the filter (filter = '' or filter = 'xyz' ..), but the checkboxes are so simple!
        End If

        If (String.IsNullOrEmpty(nameOrId)) Then
            ' all items match (name/id was not specified)
            Return Me
        Else
            Dim results As New COrderList
            ' only some items match the filter
            For Each item As COrder In Me
                If (Me.Match(nameOrId, item)) Then
                    results.Add(item)
                End If
            Next
            Return results
        End If

    End Function

    ''' <summary>
    ''' Called once per item with the already trimmed, lower-cased term.
    ''' </summary>
    Private Function Match(ByVal name As String, ByVal obj As COrder) As Boolean

        If Not String.IsNullOrEmpty(name) Then
            Dim id As Integer
            If Integer.TryParse(name, id) AndAlso obj.OrderId = id Then Return True
            For Each s As String In New String() {obj.ProductName, obj.CustomerName, obj.CustomerEmail}
                If Not IsNothing(s) AndAlso s.ToLower.Contains(name) Then Return True
            Next
            Return False
        End If

        Return True

    End Function

#End Region

#Region " Clone "

    Public Overloads Function Clone(ByVal target As CDataSrc) As COrderList
        ' A remote target gets no local transaction, so Nothing is passed as the transaction.
        If TypeOf target Is CDataSrcRemote Then
            Return Me.Clone(target, Nothing)
        Else
            Dim cn As IDbConnection = target.Local.Connection
            ' Every item is cloned inside this one transaction. Either all clones commit or
            ' none do.
            Dim tx As IDbTransaction = cn.BeginTransaction
            Try
                ' single transaction is used for everything
                Dim result As COrderList = Me.Clone(target, tx)
                tx.Commit()
                Return result
            Catch
                tx.Rollback()
                Throw
            Finally
                ' The connection is closed after both commit and rollback.
                cn.Close()
            End Try
        End If
    End Function

    Public Overloads Function Clone(ByVal target As CDataSrc, ByVal txOrNull As IDbTransaction) As COrderList
        Dim result As New COrderList(Me.Count)
        For Each item As COrder In Me
            result.Add(item.Clone(target, txOrNull))
        Next
        Return result
    End Function

#End Region

#Region " Csv "

    Public Sub ExportToCsv(ByVal response As HttpResponse)
        Me.ExportToCsv(response, "Orders.csv")
    End Sub

    Public Sub ExportToCsv(ByVal response As HttpResponse, ByVal fileName As String)

        CDataSrc.ExportToCsv(response, fileName)
        Dim sw As New IO.StreamWriter(response.OutputStream)
        Me.ExportToCsv(sw)
        ' These Flushes/Closes fix problems with streamwriter in win2003
        sw.Flush()
        response.End()
    End Sub

    Public Sub ExportToCsv(ByVal filePath As String)
        ' Any existing file at filePath is overwritten.
        Using sw As New IO.StreamWriter(filePath)
            Me.ExportToCsv(sw)
            ' End Using closes the writer, which flushes the buffered CSV text to the file.
        End Using
    End Sub

    Protected Sub ExportToCsv(ByVal sw As IO.StreamWriter)

        ' The order of these headings must match the order of the values written for each row
        ' below.
        Dim columnNames() As String = New String() { "OrderId" _
            , "OrderProductId" _
            , "OrderCustomerId" _
            , "OrderPriceHistorical" _
            , "OrderIsPaid" _
            , "CustomerName" _
            , "CustomerEmail" _
            , "ProductName" _
            , "ReminderCount" _
            , "OrderCreated" _
            }

        CDataSrc.ExportToCsv(columnNames, sw)

        For Each obj As COrder In Me
            Dim values() As Object = New Object() { _
                obj.OrderId _
                , obj.OrderProductId _
                , obj.OrderCustomerId _
                , obj.OrderPriceHistorical _
                , obj.OrderIsPaid _
                , obj.CustomerName _
                , obj.CustomerEmail _
                , obj.ProductName _
                , obj.ReminderCount _
                , obj.OrderCreated _
            }
            CDataSrc.ExportToCsv(values, sw)
        Next

    End Sub

#End Region

#Region " Batch assign (set all objs in list to a constant value in a single property) "

    ''' <summary>
    ''' Sets the property 'Customer' to the same value for all the objects in this set.
    ''' </summary>
    ''' <param name="value">The value to set to all objects in the collection.</param>
    ''' <remarks> 
    ''' Useful only if you have some complex logic to deal with before setting the value,
    ''' just create this property setter myself and add the appropriate "if Me.HaveSameValue(""Customer"") then Me.SetSameValue()" 
    ''' to the appropriate places in the implementation file.
    ''' </remarks>
    Public WriteOnly Property Customer() As CCustomer
        Set(ByVal value As CCustomer)
            For Each item As COrder In Me
                ' The same CCustomer instance is assigned to every order.
                item.Customer = value
            Next
        End Set
    End Property

#End Region

#Region " Preload "

    Public Sub PreloadReminders()
        ' An empty list returns early, so no lookup runs with an empty id list.
        If Me.Count = 0 Then Return
        ' Reminders for all orders are loaded in one call and then handed out per order.
        Dim reminders As CReminderList = New CReminder().SelectByOrderIds(Me.Ids)

        Me.PreloadReminders(reminders)
    End Sub

    Public Sub PreloadReminders(ByVal allReminders As CReminderList)
        For Each o As COrder In Me
            o.Reminders = allReminders.GetByOrderId(o.OrderId)
            ' This sets the back-reference from each reminder list to its owning order.
            o.Reminders.Order = o
        Next
    End Sub

    Public Sub PreloadPayments()
        If Me.Count = 0 Then Return
        ' Payments for all orders are loaded in one call and then split by order id.
        Dim payments As CPaymentList = New CPayment().SelectByOrderIds(Me.Ids)

        Me.PreloadPayments(payments)
    End Sub

    Public Sub PreloadPayments(ByVal allPayments As CPaymentList)
        For Each o As COrder In Me
            o.Payments = allPayments.GetByOrderId(o.OrderId)
            ' This sets the back-reference from each payment list to its owning order.
            o.Payments.Order = o
        Next
    End Sub

#End Region

    ''' <summary>
    ''' Acts as a strongly-typed <see cref="List(Of COrder)" />.
    ''' </summary>
    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' This should only be used internally, performs much better than a loop.
    ''' </summary>
    Public Sub New(ByVal capacity As Integer)
        MyBase.New(capacity)
    End Sub

    ''' <summary>
    ''' Acts as a strongly-typed <see cref="List(Of COrder)" />.
    ''' </summary>
    Public Sub New(ByVal list As COrderList)
        MyBase.New(list)
        ' The copy gets its own copy of the source's dictionary, so adds or removes on either
        ' list leave the other's index alone.
        If Not IsNothing(list._index) Then _index = New Dictionary(Of Integer, COrder)(list._index)
    End Sub

    Public Sub New(ByVal list As IList)
        ' use explicit loop to avoid magic IList constructor
        MyBase.New(list.Count)
        ' Each element is cast to COrder, so an element of any other type throws
        ' InvalidCastException. MyBase.Add is enough here because a new list has no index yet.
        For Each item As COrder In list
            MyBase.Add(item)
        Next
    End Sub

#Region " Common Methods "

    ''' <summary>
    ''' Returns the top 'count' items only.  If count is too high, returns everything.
    ''' </summary>
    Public Function Top(ByVal count As Integer) As COrderList
        ' When count is at least the list size, this list itself is returned, not a copy.
        If count >= Me.Count Then Return Me
        ' The first page, with page size equal to count, holds the top items.
        Return New COrderList(CUtilities.Page(Me, count, 0))
    End Function

    ''' <summary>
    ''' Returns the bottom 'count' items only.  If count is too high, returns everything.
    ''' </summary>
    Public Function Bottom(ByVal count As Integer) As COrderList
        ' A count larger than the list is clamped to the list size. For example, with 10 items
        ' and count 3, GetRange(7, 3) returns items 7 to 9. A negative count makes GetRange
        ' throw.
        If count > Me.Count Then count = Me.Count
        Return New COrderList(Me.GetRange(Me.Count - count, count))
    End Function

    Public Function Page(ByVal pageSize As Integer, ByVal pageIndex As Integer) As COrderList
        Return New COrderList(CUtilities.Page(Me, pageSize, pageIndex))
    End Function

    Public Function HaveSameValue(ByVal propertyName As String) As Boolean
        Return CReflection.HaveSameValue(Me, propertyName)
    End Function

    Public Sub SetSameValue(ByVal propertyName As String, ByVal value As Object)
        CReflection.SetSameValue(Me, propertyName, value)
    End Sub

    Public Function SortBy(ByVal propertyName As String, Optional ByVal descending As Boolean = False) As COrderList

        ' The comparer receives the original list, and the copy is what gets sorted.
        Dim result As New COrderList(Me)
        If Me.Count = 0 Then Return result
        ' The list is copied first, so sorting never reorders this list.
        result.Sort(New COrderList_SortBy(propertyName, descending, Me))
        Return result

    End Function

    Private Class COrderList_SortBy : Inherits CReflection.GenericSortBy : Implements System.Collections.Generic.IComparer(Of COrder)

        Public Sub New(ByVal propertyName As String, ByVal descending As Boolean, ByVal list As IList)
            MyBase.New(propertyName, descending, list)
        End Sub

        Public Overloads Function Compare(ByVal x As COrder, ByVal y As COrder) As Integer Implements System.Collections.Generic.IComparer(Of COrder).Compare
            ' This bridges the generic IComparer to the reflection-based comparison in the
            ' base class.
            Return MyBase.Compare(x, y)
        End Function

    End Class

    ''' <summary>
    ''' Save all the objects in this list to the database
    ''' </summary>
    Public Overloads Sub SaveAll()
        If Me.Count = 0 Then Return
        ' The data source is taken from the first item, so all items are expected to share it.
        ' The early return on an empty list avoids an index error on Me(0).
        Me.SaveAll(Me(0).DataSrc)
    End Sub

    ''' <summary>
    ''' Delete all the objects in this list from the database
    ''' </summary>
    Public Overloads Sub DeleteAll()
        If Me.Count = 0 Then Return
        ' The data source comes from the first item. An empty list returns before Me(0) is
        ' read.
        Me.DeleteAll(Me(0).DataSrc)
    End Sub

    ''' <summary>
    ''' A speed-enhanced version of <see cref="SaveAll()" />; use this version if you already know the DataSrc.
    ''' </summary>
    Public Overloads Sub SaveAll(ByVal dataSrc As CDataSrc)
        dataSrc.BulkSave(Me)
    End Sub

    ''' <summary>
    ''' A speed-enhanced version of <see cref="DeleteAll()" />; use this version if you already know the DataSrc.
    ''' </summary>
    Public Overloads Sub DeleteAll(ByVal dataSrc As CDataSrc)
        dataSrc.BulkDelete(Me)
    End Sub

    ''' <summary>
    ''' You probably don't need this; instead, use the other overload which automatically determines the DataSrc
    ''' and handles easy/complex tx isolation levels more appropriately.
    ''' </summary>
    Public Overloads Sub SaveAll(ByVal txOrNull As IDbTransaction)
        ' Items are saved one by one. An exception stops the loop, and the caller decides
        ' whether to commit or roll back txOrNull.
        For Each obj As COrder In Me
            obj.Save(txOrNull)
        Next
    End Sub

    ''' <summary>
    ''' You probably don't need this; instead, use the other overload which automatically determines the DataSrc
    ''' and handles easy/complex tx isolation levels more appropriately.
    ''' </summary>
    Public Overloads Sub DeleteAll(ByVal txOrNull As IDbTransaction)
        ' Items are deleted one by one. The first failure ends the loop, and the transaction,
        ' if any, belongs to the caller.
        For Each obj As COrder In Me
            obj.Delete(txOrNull)
        Next
    End Sub

    ''' <summary>
    ''' Saves all the objects, executes within a single transaction
    ''' </summary>
    ''' <param name="txIsolationLevel">The transaction isolation level to use.</param>
    Public Overloads Sub SaveAll(ByVal txIsolationLevel As System.Data.IsolationLevel)
        If Me.Count = 0 Then Return
        ' An empty list returns early, so no transaction is begun and Me(0) is never read.
        Me.SaveAll(Me(0).DataSrc, txIsolationLevel)
    End Sub

    ''' <summary>
    ''' Deletes many objects, executes within a single transaction
    ''' </summary>
    ''' <param name="txIsolationLevel">The transaction isolation level to use.</param>
    Public Overloads Sub DeleteAll(ByVal txIsolationLevel As System.Data.IsolationLevel)
        If Me.Count = 0 Then Return
        ' An empty list returns early, so no transaction is begun and Me(0) is never read.
        Me.DeleteAll(Me(0).DataSrc, txIsolationLevel)
    End Sub

    ''' <summary>
    ''' A speed-enhanced version of <see cref="SaveAll(IsolationLevel)" />; use this version if you already know the DataSrc.
    ''' </summary>
    Public Overloads Sub SaveAll(ByVal dataSrc As CDataSrc, ByVal txIsolationLevel As System.Data.IsolationLevel)
        dataSrc.BulkSave(Me, txIsolationLevel)
    End Sub

    ''' <summary>
    ''' A speed-enhanced version of <see cref="DeleteAll(IsolationLevel)" />; use this version if you already know the DataSrc.
    ''' </summary>
    Public Overloads Sub DeleteAll(ByVal dataSrc As CDataSrc, ByVal txIsolationLevel As System.Data.IsolationLevel)
        dataSrc.BulkDelete(Me, txIsolationLevel)
    End Sub

#End Region

#Region " ID Index "

    Public ReadOnly Property Ids() As List(Of Integer)
        Get
            ' The ids are gathered on first use and kept until Add or Remove drops them.
            If m_ids Is Nothing Then
                Dim values As New List(Of Integer)(Me.Count)
                For Each item As COrder In Me
                    values.Add(item.OrderId)
                Next
                m_ids = values
            End If
            Return m_ids
        End Get
    End Property
    Private m_ids As List(Of Integer)

    Public Function GetByIds(ByVal ids As List(Of Integer)) As COrderList
        ' Results follow the order of ids. Unknown ids are skipped, and a repeated id adds the
        ' same order again.
        Dim result As New COrderList(ids.Count)
        For Each id As Integer In ids
            If Not Me.GetById(id) Is Nothing Then result.Add(Me.GetById(id))
        Next
        Return result
    End Function

#End Region

#Region " Add/Remove "

    Public Overloads Sub Add(ByVal item As COrder)
        ' only bother adding to index if it's already been initialized..
        If Not IsNothing(_index) Then
            ' The index is updated only if it has already been built. On a duplicate OrderId,
            ' the first item added stays in the index.
            If Not _index.ContainsKey(item.OrderId) Then _index(item.OrderId) = item
        End If
        MyBase.Add(item)
        ResetIndexes()
    End Sub

    Public Overloads Sub Remove(ByVal item As COrder)
        If Not IsNothing(_index) Then
            If _index.ContainsKey(item.OrderId) Then _index.Remove(item.OrderId)
        End If
        ' MyBase.Remove removes only the first item equal to item.
        MyBase.Remove(item)
        ResetIndexes()
    End Sub

    ''' <summary>
    ''' Add and Remove drop the id list and the lookups built from the items, so each is built
    ''' afresh from the current items on its next read.
    ''' </summary>
    Private Sub ResetIndexes()
        m_ids = Nothing
        _indexByProductId = Nothing
        _indexByCustomerId = Nothing
        _indexByIsPaid = Nothing
    End Sub

    Public Overloads Sub Add(ByVal itemsToAdd As IList(Of COrder))
        For Each item As COrder In itemsToAdd
            Me.Add(item)
        Next
    End Sub

    Public Overloads Sub Remove(ByVal itemsToRemove As IList(Of COrder))
        For Each item As COrder In itemsToRemove
            Me.Remove(item)
        Next
    End Sub

#End Region

#Region " Index Search "

    Public Function GetById(ByVal orderId As Integer) As COrder
        Dim obj As COrder = Nothing
        Me.Index.TryGetValue(orderId, obj)
        Return obj
    End Function

    Private ReadOnly Property Index() As Dictionary(Of Integer, COrder)
        Get
            ' The index is reused only while its entry count equals the list count. This
            ' catches items added through a List(Of COrder) reference, which skips the Add
            ' overload above. If two orders share an OrderId, the counts never match, so the
            ' index is rebuilt on every lookup.
            If Not IsNothing(_index) AndAlso _index.Count = Me.Count Then Return _index
            ' Filled before it is stored, so a reader on another thread never sees a part-built index.
            Dim result As New Dictionary(Of Integer, COrder)(Me.Count)
            For Each obj As COrder In Me
                ' On a rebuild, a later item with a duplicate OrderId replaces the earlier one
                ' in the index.
                result(obj.OrderId) = obj
            Next
            _index = result
            Return _index
        End Get
    End Property
    <NonSerialized()> _
    Private _index As Dictionary(Of Integer, COrder)

#End Region

#Region " Foreign Key Index "

    Public Function GetByProductId(ByVal productId As Integer) As COrderList
        Dim result As COrderList = Nothing
        ' A missing product id gets an empty list, and that list is stored. Repeated calls for
        ' the same id then return the same instance.
        If Not Me.IndexByProductId.TryGetValue(productId, result) Then
            result = New COrderList
            Me.IndexByProductId(productId) = result
        End If
        Return result
    End Function

    Private ReadOnly Property IndexByProductId() As Dictionary(Of Integer, COrderList)
        Get
            ' The grouping is built from the items present on first use, and again after Add or
            ' Remove.
            If IsNothing(_indexByProductId) Then
                Dim result As New Dictionary(Of Integer, COrderList)
                Dim tmpList As COrderList = Nothing
                For Each obj As COrder In Me
                    If Not result.TryGetValue(obj.OrderProductId, tmpList) Then
                        tmpList = New COrderList
                        result(obj.OrderProductId) = tmpList
                    End If
                    tmpList.Add(obj)
                Next
                _indexByProductId = result
            End If
            Return _indexByProductId
        End Get
    End Property
    <NonSerialized()> _
    Private _indexByProductId As Dictionary(Of Integer, COrderList)

    Public Function GetByCustomerId(ByVal customerId As Integer) As COrderList
        Dim result As COrderList = Nothing
        ' A missing customer id gets an empty list, and that list is stored, so later calls
        ' return the same instance.
        If Not Me.IndexByCustomerId.TryGetValue(customerId, result) Then
            result = New COrderList
            Me.IndexByCustomerId(customerId) = result
        End If
        Return result
    End Function

    Private ReadOnly Property IndexByCustomerId() As Dictionary(Of Integer, COrderList)
        Get
            If IsNothing(_indexByCustomerId) Then
                Dim result As New Dictionary(Of Integer, COrderList)
                Dim tmpList As COrderList = Nothing

                For Each obj As COrder In Me

                    If Not result.TryGetValue(obj.OrderCustomerId, tmpList) Then
                        tmpList = New COrderList
                        result(obj.OrderCustomerId) = tmpList
                    End If
                    tmpList.Add(obj)

                Next

                _indexByCustomerId = result
            End If


            Return _indexByCustomerId
        End Get
    End Property
    <NonSerialized()> _
    Private _indexByCustomerId As Dictionary(Of Integer, COrderList)

#End Region

#Region " Common Property Index "

    Public Function GetByIsPaid(ByVal isPaid As Boolean) As COrderList
        Dim result As COrderList = Nothing
        ' At most two groups exist: paid and unpaid. An absent group is created empty and
        ' stored.
        If Not Me.IndexByIsPaid.TryGetValue(isPaid, result) Then
            result = New COrderList
            Me.IndexByIsPaid(isPaid) = result
        End If
        Return result
    End Function

    Private ReadOnly Property IndexByIsPaid() As Dictionary(Of Boolean, COrderList)
        Get
            If IsNothing(_indexByIsPaid) Then
                Dim result As New Dictionary(Of Boolean, COrderList)
                Dim tmpList As COrderList = Nothing

                For Each obj As COrder In Me

                    If Not result.TryGetValue(obj.OrderIsPaid, tmpList) Then
                        tmpList = New COrderList
                        result(obj.OrderIsPaid) = tmpList
                    End If
                    tmpList.Add(obj)

                Next

                _indexByIsPaid = result
            End If


            Return _indexByIsPaid
        End Get
    End Property
    <NonSerialized()> _
    Private _indexByIsPaid As Dictionary(Of Boolean, COrderList)

#End Region

End Class
