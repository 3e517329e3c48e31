#Region " Imports "
Imports System.Xml
Imports Framework
#End Region

Partial Public Class COrder
    Implements IComparable(Of COrder)


#Region " Constants "

    ''' <summary>
    ''' Writes go to the table; reads use the view, which adds the product, customer and payment
    ''' columns ReadColumns expects.
    ''' </summary>
    Public Const TABLE_NAME As String = "tblSyravia_Orders"
    Public Const VIEW_NAME As String = "vwSyravia_Orders"
    ''' <summary>
    ''' Newest first, the same order CompareTo gives.
    ''' </summary>
    Public Const ORDER_BY_COLS As String = "OrderId DESC"
    Public Const SORTING_COLUMN As String = ""
    Public Const PRIMARY_KEY_NAME As String = "OrderId"

#End Region

#Region " Field Members "

    ''' <summary>
    ''' Int32.MinValue and Decimal.MinValue mark unset values; NullVal converts them before they
    ''' are written.
    ''' </summary>
    Protected m_orderId As Integer
    Protected m_orderProductId As Integer
    Protected m_orderCustomerId As Integer
    Protected m_orderPriceHistorical As Decimal
    Protected m_orderIsPaid As Boolean
    Protected m_orderCreated As DateTime

    ' from join
    Protected m_productName As String
    ''' <summary>
    ''' The joined and aggregate fields below are filled only by the ReadColumns overloads, from
    ''' view columns. ColumnNameValues and ToXml_Autogenerated leave them out, so changing them in
    ''' memory is never saved or serialised. InitValues_Auto does not touch them, so until a read
    ''' they hold the type defaults: Nothing for strings and zero for numbers.
    ''' </summary>
    Protected m_customerName As String
    Protected m_customerEmail As String
    Protected m_reminderCount As Integer
    Protected m_paymentCount As Integer
    ''' <summary>
    ''' m_paidAmount and m_paidNet are read from the view next to m_orderIsPaid but separately from
    ''' it. Nothing in this class keeps the stored flag and these sums in agreement.
    ''' </summary>
    Protected m_paidAmount As Decimal
    Protected m_paidNet As Decimal

#End Region

#Region " Construction & initialisation "

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' The constructors only forward their arguments. The overloads differ only in whether a data
    ''' source, an order id and a transaction reach the base class.
    ''' </summary>
    Public Sub New(ByVal orderId As Integer)
        MyBase.New(orderId)
    End Sub

    Public Sub New(ByVal dataSrc As CDataSrc)
        MyBase.New(dataSrc)
    End Sub

    Public Sub New(ByVal dataSrc As CDataSrc, ByVal orderId As Integer)
        MyBase.New(dataSrc, orderId)
    End Sub

    ''' <summary>
    ''' Protected Friend limits this transaction overload to this assembly and to subclasses. Code
    ''' outside cannot build an order inside its own transaction through it.
    ''' </summary>
    Protected Friend Sub New(ByVal dataSrc As CDataSrc, ByVal orderId As Integer, ByVal txOrNull As IDbTransaction)
        MyBase.New(dataSrc, orderId, txOrNull)
    End Sub

    Protected Overrides Sub InitValues_Custom()
        ' A new order gets the current time and empty child lists, so its Reminders and
        ' Payments getters do not query for an order not yet saved.
        m_orderCreated = Date.Now
        m_reminders = New CReminderList
        m_payments = New CPaymentList
    End Sub

    Protected Overrides Function DefaultDataSrc() As CDataSrc
        Return CDataSrc.Default
    End Function

    Protected Overrides Sub InitValues_Auto()
        ' The Int32.MinValue sentinel is what OrderId returns until ReadColumns or the
        ' PrimaryKeyValue setter replaces it.
        m_orderId = Int32.MinValue
        m_orderProductId = Int32.MinValue
        m_orderCustomerId = Int32.MinValue
        m_orderPriceHistorical = Decimal.MinValue
        ' For a Boolean, Nothing is False; for a DateTime, it is DateTime.MinValue.
        m_orderIsPaid = Nothing
        ' InitValues_Custom assigns Date.Now to the same field. A new order therefore keeps
        ' Date.Now or DateTime.MinValue depending on the order in which the base class calls the
        ' two methods.
        m_orderCreated = Nothing
    End Sub

#End Region

#Region " Properties "

    ''' <summary>
    ''' This property is read-only to callers. In this class m_orderId changes only in
    ''' InitValues_Auto, both ReadColumns overloads and the PrimaryKeyValue setter.
    ''' </summary>
    Public ReadOnly Property OrderId() As Integer
        Get
            Return m_orderId
        End Get
    End Property

    ''' <summary>
    ''' The setters store any value without checking it, including the MinValue sentinels.
    ''' ColumnNameValues then passes such a value through NullVal like any unset value.
    ''' </summary>
    Public Property OrderProductId() As Integer
        Get
            Return m_orderProductId
        End Get
        Set(ByVal value As Integer)
            m_orderProductId = value
        End Set
    End Property

    Public Property OrderCustomerId() As Integer
        Get
            Return m_orderCustomerId
        End Get
        Set(ByVal value As Integer)
            m_orderCustomerId = value
        End Set
    End Property

    Public Property OrderPriceHistorical() As Decimal
        Get
            Return m_orderPriceHistorical
        End Get
        Set(ByVal value As Decimal)
            m_orderPriceHistorical = value
        End Set
    End Property

    ''' <summary>
    ''' Boolean has no sentinel, so an unset flag and False cannot be told apart. NullVal receives
    ''' False in both cases.
    ''' </summary>
    Public Property OrderIsPaid() As Boolean
        Get
            Return m_orderIsPaid
        End Get
        Set(ByVal value As Boolean)
            m_orderIsPaid = value
        End Set
    End Property

    ''' <summary>
    ''' A new order starts with the value InitValues_Custom gives. Loading an order replaces it with
    ''' the OrderCreated column read by ReadColumns.
    ''' </summary>
    Public Property OrderCreated() As DateTime
        Get
            Return m_orderCreated
        End Get
        Set(ByVal value As DateTime)
            m_orderCreated = value
        End Set
    End Property


    Public Overrides ReadOnly Property TableName() As String
        Get
            Return TABLE_NAME
        End Get
    End Property

    ''' <summary>Database View Name</summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Overrides ReadOnly Property ViewName() As String
        Get
            Return VIEW_NAME
        End Get
    End Property

    ''' <summary>
    ''' This is also the sort used by the SelectWhere overload that takes a join expression but no
    ''' orderBy.
    ''' </summary>
    Protected Overrides ReadOnly Property OrderByColumns() As String
        Get
            Return ORDER_BY_COLS
        End Get
    End Property

#End Region

#Region " Subclass "

#End Region

#Region " Compare "

    ''' <summary>
    ''' Example: for ids 5 and 9, 5.CompareTo(9) is -1, which is negated to 1, so order 5 sorts
    ''' after order 9. Equal ids give 0.
    ''' </summary>
    Public Function CompareTo(ByVal other As COrder) As Integer Implements IComparable(Of COrder).CompareTo
        ' Int32.CompareTo returns -1, 0 or 1, so negating it cannot overflow. It gives
        ' descending ids. other must not be Nothing.
        Return OrderId.CompareTo(other.OrderId) * -1
    End Function

#End Region


#Region " Overrides "

    Protected ReadOnly Overrides Property InsertPrimaryKey() As Boolean
        Get
            Return False
        End Get
    End Property

    Protected ReadOnly Overrides Property PrimaryKeyName() As String
        Get
            Return PRIMARY_KEY_NAME
        End Get
    End Property

    ''' <summary>
    ''' The getter boxes m_orderId. An unset order therefore yields a boxed Int32.MinValue, not
    ''' Nothing.
    ''' </summary>
    Protected Overrides Property PrimaryKeyValue() As Object
        Get
            Return m_orderId
        End Get
        Set(ByVal value As Object)
            ' The value must convert to Integer; anything else throws.
            m_orderId = value
        End Set
    End Property

    Protected Overrides Function MakeFrom(ByVal row As System.Data.DataRow) As CBase
        ' Both MakeFrom overloads pass this object's DataSrc. Orders built from rows therefore
        ' share the data source of the object that made them.
        Return New COrder(DataSrc, row)
    End Function

    Protected Overrides Function MakeFrom(ByVal dr As System.Data.IDataReader) As CBase
        Return New COrder(DataSrc, dr)
    End Function

    ''' <summary>
    ''' The casts in the public MakeList overloads depend on these methods returning a COrderList.
    ''' Any other IList type would make those casts throw InvalidCastException.
    ''' </summary>
    Protected Overrides Function MakeList() As System.Collections.IList
        Return New COrderList
    End Function

    Protected Overrides Function MakeList(ByVal capacity As Integer) As System.Collections.IList
        Return New COrderList(capacity)
    End Function

    ''' <summary>
    ''' Must stay in step with the DataRow version below. A column added to one must be added to
    ''' the other, and table columns also to ColumnNameValues and ToXml_Autogenerated.
    ''' </summary>
    Protected Overrides Sub ReadColumns(ByVal dr As System.Data.IDataReader)
        ' Columns are read by name, not position, so their order in the result set does not
        ' matter. Renaming a view column breaks this line and its DataRow twin alike.
        m_orderId = CAdoData.GetInt(dr, PRIMARY_KEY_NAME)
        m_orderProductId = CAdoData.GetInt(dr, "OrderProductId")
        m_orderCustomerId = CAdoData.GetInt(dr, "OrderCustomerId")
        m_orderPriceHistorical = CAdoData.GetDec(dr, "OrderPriceHistorical")
        m_orderIsPaid = CAdoData.GetBool(dr, "OrderIsPaid")
        m_orderCreated = CAdoData.GetDate(dr, "OrderCreated")


        ' The columns from here down come from the view's joined and aggregate columns. A reader
        ' over TABLE_NAME alone, or over a join expression without them, cannot supply them.
        m_productName = CAdoData.GetStr(dr, "ProductName")
        m_customerName = CAdoData.GetStr(dr, "CustomerName")
        m_customerEmail = CAdoData.GetStr(dr, "CustomerEmail")
        m_reminderCount = CAdoData.GetInt(dr, "ReminderCount")
        m_paymentCount = CAdoData.GetInt(dr, "PaymentCount")
        m_paidAmount = CAdoData.GetDec(dr, "PaidAmount")
        m_paidNet = CAdoData.GetDec(dr, "PaidNet")
    End Sub

    ''' <summary>
    ''' Must stay in step with the IDataReader version above.
    ''' </summary>
    Protected Overrides Sub ReadColumns(ByVal dr As System.Data.DataRow)
        ' This reads the same names into the same fields as the IDataReader overload. An order
        ' therefore reads identically whether it is loaded through a reader or a DataRow.
        m_orderId = CAdoData.GetInt(dr, PRIMARY_KEY_NAME)
        m_orderProductId = CAdoData.GetInt(dr, "OrderProductId")
        m_orderCustomerId = CAdoData.GetInt(dr, "OrderCustomerId")
        m_orderPriceHistorical = CAdoData.GetDec(dr, "OrderPriceHistorical")
        m_orderIsPaid = CAdoData.GetBool(dr, "OrderIsPaid")
        m_orderCreated = CAdoData.GetDate(dr, "OrderCreated")


        m_productName = CAdoData.GetStr(dr, "ProductName")
        m_customerName = CAdoData.GetStr(dr, "CustomerName")
        m_customerEmail = CAdoData.GetStr(dr, "CustomerEmail")
        m_reminderCount = CAdoData.GetInt(dr, "ReminderCount")
        m_paymentCount = CAdoData.GetInt(dr, "PaymentCount")
        m_paidAmount = CAdoData.GetDec(dr, "PaidAmount")
        m_paidNet = CAdoData.GetDec(dr, "PaidNet")
    End Sub

    ''' <summary>
    ''' Only the six table columns are written; view-only columns are left out.
    ''' </summary>
    Protected Overrides Function ColumnNameValues() As CNameValueList
        Dim nvl As New CNameValueList
        ' NullVal is applied to every value. Example: an order that was created but never given a
        ' price still holds Decimal.MinValue, and NullVal converts it before the write instead of
        ' storing that number as the price.
        nvl.Add(PRIMARY_KEY_NAME, CBaseCommon.NullVal(m_orderId))
        nvl.Add("OrderProductId", CBaseCommon.NullVal(m_orderProductId))
        nvl.Add("OrderCustomerId", CBaseCommon.NullVal(m_orderCustomerId))
        nvl.Add("OrderPriceHistorical", CBaseCommon.NullVal(m_orderPriceHistorical))
        nvl.Add("OrderIsPaid", CBaseCommon.NullVal(m_orderIsPaid))
        nvl.Add("OrderCreated", CBaseCommon.NullVal(m_orderCreated))
        Return nvl
    End Function

#End Region

#Region " SelectAll "

    ''' <summary>
    ''' These Shadows wrappers only narrow the result to COrderList; filtering, paging and
    ''' transactions are left to the base class.
    ''' </summary>
    Public Shadows Function SelectAll() As COrderList
        Return MyBase.SelectAll
    End Function

    Public Shadows Function SelectAll(ByVal orderBy As String) As COrderList
        Return MyBase.SelectAll(orderBy)
    End Function

    Public Shadows Function SelectWhere(ByVal colName As String, ByVal sign As ESign, ByVal colValue As Object) As COrderList
        Return MyBase.SelectWhere(colName, sign, colValue)
    End Function

    Public Shadows Function SelectWhere(ByVal where As CCriteria) As COrderList
        Return MyBase.SelectWhere(where)
    End Function

    Public Shadows Function SelectWhere(ByVal where As CCriteriaList) As COrderList
        Return MyBase.SelectWhere(where)
    End Function

    Public Shadows Function SelectWhere(ByVal where As CCriteriaList, ByVal tableNameOrJoinExpression As String) As COrderList
        ' This fills in OrderByColumns as the orderBy argument. The overload therefore sorts
        ' exactly like the three-argument version called with ORDER_BY_COLS.
        Return MyBase.SelectWhere(where, tableNameOrJoinExpression, OrderByColumns)
    End Function

    Public Shadows Function SelectWhere(ByVal where As CCriteriaList, ByVal tableNameOrJoinExpression As String, ByVal orderBy As String) As COrderList
        Return MyBase.SelectWhere(where, tableNameOrJoinExpression, orderBy)
    End Function

    <Obsolete("Arbitrary where-clause is not necessary portable or safe from sql injection attacks. Consider using the parameterised query interfaces")> _
    Public Shadows Function SelectWhere(ByVal unsafeWhereClause As String) As COrderList
        Return MyBase.SelectWhere(unsafeWhereClause)
    End Function

    ''' <summary>
    ''' This returns a COrderList rather than one COrder. A caller that wants the order takes it
    ''' from the list and must handle an empty list.
    ''' </summary>
    Public Shadows Function SelectById(ByVal orderId As Integer) As COrderList
        Return MyBase.SelectById(orderId)
    End Function

    Public Shadows Function SelectByIds(ByVal ids As List(Of Integer)) As COrderList
        Return MyBase.SelectByIds(ids)
    End Function

#Region " With paginginfo "

    ''' <summary>
    ''' In the paging overloads the CPagingInfo comes first. All paging work is done by the base
    ''' class.
    ''' </summary>
    Public Shadows Function SelectAll(ByVal pi As CPagingInfo) As COrderList
        Return MyBase.SelectAll(pi)
    End Function

    Public Shadows Function SelectWhere(ByVal pi As CPagingInfo, ByVal colName As String, ByVal sign As ESign, ByVal colValue As Object) As COrderList
        Return MyBase.SelectWhere(pi, colName, sign, colValue)
    End Function

    Public Shadows Function SelectWhere(ByVal pi As CPagingInfo, ByVal criteria As CCriteria) As COrderList
        Return MyBase.SelectWhere(pi, criteria)
    End Function

    Public Shadows Function SelectWhere(ByVal pi As CPagingInfo, ByVal criteria As CCriteriaList) As COrderList
        Return MyBase.SelectWhere(pi, criteria)
    End Function

    Public Shadows Function SelectWhere(ByVal pi As CPagingInfo, ByVal criteria As CCriteriaList, ByVal tableViewOrJoinExpr As String) As COrderList
        Return MyBase.SelectWhere(pi, criteria, tableViewOrJoinExpr)
    End Function

    Public Shadows Function SelectByIds(ByVal pi As CPagingInfo, ByVal ids As List(Of Integer)) As COrderList
        Return MyBase.SelectByIds(pi, ids)
    End Function

#End Region

#Region " with Transactions "

    Public Shadows Function SelectAll(ByVal tx As IDbTransaction) As COrderList
        Return MyBase.SelectAll(tx)
    End Function

    Public Shadows Function SelectAll(ByVal orderBy As String, ByVal tx As IDbTransaction) As COrderList
        Return MyBase.SelectAll(orderBy, tx)
    End Function

    ''' <summary>
    ''' This is the only overload here that takes a column and a value without an ESign. The base
    ''' class chooses the comparison it uses.
    ''' </summary>
    Public Shadows Function SelectWhere(ByVal columnName As String, ByVal columnValue As Object, ByVal tx As IDbTransaction) As COrderList
        Return MyBase.SelectWhere(columnName, columnValue, tx)
    End Function

    Public Shadows Function SelectWhere(ByVal columnName As String, ByVal sign As ESign, ByVal columnValue As Object, ByVal tx As IDbTransaction) As COrderList
        Return MyBase.SelectWhere(columnName, sign, columnValue, tx)
    End Function

    Public Shadows Function SelectWhere(ByVal criteria As CCriteria, ByVal tx As IDbTransaction) As COrderList
        Return MyBase.SelectWhere(criteria, tx)
    End Function

    Public Shadows Function SelectWhere(ByVal criteria As CCriteriaList, ByVal tx As IDbTransaction) As COrderList
        Return MyBase.SelectWhere(criteria, tx)
    End Function

    Public Shadows Function SelectWhere(ByVal criteria As CCriteriaList, ByVal tableOrJoin As String, ByVal tx As IDbTransaction) As COrderList
        Return MyBase.SelectWhere(criteria, tableOrJoin, tx)
    End Function


    Public Shadows Function SelectWhere(ByVal criteria As CCriteriaList, ByVal tableOrJoin As String, ByVal orderBy As String, ByVal tx As IDbTransaction) As COrderList
        Return MyBase.SelectWhere(criteria, tableOrJoin, orderBy, tx)
    End Function

    ''' <summary>
    ''' The transaction overloads take tx last and pass it straight through. Committing or rolling
    ''' back stays with the caller that owns tx.
    ''' </summary>
    Public Shadows Function SelectById(ByVal orderId As Integer, ByVal tx As IDbTransaction) As COrderList
        Return MyBase.SelectById(orderId, tx)
    End Function


    Public Shadows Function SelectByIds(ByVal ids As List(Of Integer), ByVal tx As IDbTransaction) As COrderList
        Return MyBase.SelectByIds(ids, tx)
    End Function


#End Region

#Region " Make list "

    ''' <summary>
    ''' The cast requires the base to return a COrderList, which MakeList() supplies. Each row
    ''' is read by ReadColumns, so the procedure's columns must match the names it reads.
    ''' </summary>
    Public Overloads Function MakeList(ByVal storedProcName As String, ByVal txOrNull As IDbTransaction) As COrderList
        Return CType(MyBase.MakeList(storedProcName, txOrNull), COrderList)
    End Function

    Public Overloads Function MakeList(ByVal storedProcName As String, ByVal params() As Object, ByVal txOrNull As IDbTransaction) As COrderList
        Return CType(MyBase.MakeList(storedProcName, params, txOrNull), COrderList)
    End Function

    Public Overloads Function MakeList(ByVal storedProcName As String, ByVal params As CNameValueList, ByVal txOrNull As IDbTransaction) As COrderList
        Return CType(MyBase.MakeList(storedProcName, params, txOrNull), COrderList)
    End Function

    Public Overloads Function MakeList(ByVal storedProcName As String, ByVal params As List(Of Object), ByVal txOrNull As IDbTransaction) As COrderList
        Return CType(MyBase.MakeList(storedProcName, params, txOrNull), COrderList)
    End Function

    ''' <summary>
    ''' The param1 overloads pass a single parameter to the stored procedure. Its static type,
    ''' Integer or String, decides which base overload runs.
    ''' </summary>
    Public Overloads Function MakeList(ByVal storedProcName As String, ByVal param1 As Integer, ByVal txOrNull As IDbTransaction) As COrderList
        Return CType(MyBase.MakeList(storedProcName, param1, txOrNull), COrderList)
    End Function

    Public Overloads Function MakeList(ByVal storedProcName As String, ByVal param1 As String, ByVal txOrNull As IDbTransaction) As COrderList
        Return CType(MyBase.MakeList(storedProcName, param1, txOrNull), COrderList)
    End Function

    Protected Overloads Function MakeList(ByVal ds As DataSet) As COrderList
        Return CType(MyBase.MakeList(ds), COrderList)
    End Function

    Protected Overloads Function MakeList(ByVal dt As DataTable) As COrderList
        Return CType(MyBase.MakeList(dt), COrderList)
    End Function

    Protected Overloads Function MakeList(ByVal rows As DataRowCollection) As COrderList
        Return CType(MyBase.MakeList(rows), COrderList)
    End Function

    Protected Overloads Function MakeList(ByVal dr As IDataReader) As COrderList
        Return CType(MyBase.MakeList(dr), COrderList)
    End Function

    ''' <summary>
    ''' drOrDs is typed Object, so the call binds to the base overload that takes Object rather than
    ''' to the reader or DataSet versions.
    ''' </summary>
    Protected Overloads Function MakeList(ByVal drOrDs As Object) As COrderList
        Return CType(MyBase.MakeList(drOrDs), COrderList)
    End Function

    ''' <summary>
    ''' The byte array goes to the base class unchanged. The cast requires that what it yields is a
    ''' COrderList.
    ''' </summary>
    Protected Overloads Function MakeList(ByVal gzip() As Byte) As COrderList
        Return CType(MyBase.MakeList(gzip), COrderList)
    End Function

#End Region

#Region " Declared columns "

    ''' <summary>
    ''' Exact-match lookups on one column, without the search view's text matching.
    ''' </summary>
    Public Function SelectByProductId(ByVal orderProductId As Integer) As COrderList
        ' Each lookup builds a one-column CCriteriaList and reuses the SelectWhere(CCriteriaList)
        ' wrapper. The result is therefore already typed as COrderList.
        Return SelectWhere(New CCriteriaList("OrderProductId", orderProductId))
    End Function

    Public Function SelectByCustomerId(ByVal orderCustomerId As Integer) As COrderList
        Return SelectWhere(New CCriteriaList("OrderCustomerId", orderCustomerId))
    End Function

    ''' <summary>
    ''' This filters on the stored OrderIsPaid flag, not on PaidAmount or PaymentCount from the
    ''' view. An order whose payments cover its price but whose flag is still False is returned when
    ''' False is asked for.
    ''' </summary>
    Public Function SelectByIsPaid(ByVal orderIsPaid As Boolean) As COrderList
        Return SelectWhere(New CCriteriaList("OrderIsPaid", orderIsPaid))
    End Function

    Public Function SelectByProductId(ByVal pi As CPagingInfo, ByVal orderProductId As Integer) As COrderList
        Return SelectWhere(pi, New CCriteriaList("OrderProductId", orderProductId))
    End Function

    Public Function SelectByCustomerId(ByVal pi As CPagingInfo, ByVal orderCustomerId As Integer) As COrderList
        Return SelectWhere(pi, New CCriteriaList("OrderCustomerId", orderCustomerId))
    End Function

    Public Function SelectByIsPaid(ByVal pi As CPagingInfo, ByVal orderIsPaid As Boolean) As COrderList
        Return SelectWhere(pi, New CCriteriaList("OrderIsPaid", orderIsPaid))
    End Function

    ''' <summary>
    ''' SelectCount returns an Integer, so these methods give the number of matching orders without
    ''' building a COrderList.
    ''' </summary>
    Public Function SelectCountByProductId(ByVal orderProductId As Integer) As Integer
        Return SelectCount(New CCriteriaList("OrderProductId", orderProductId))
    End Function

    Public Function SelectCountByCustomerId(ByVal orderCustomerId As Integer) As Integer
        Return SelectCount(New CCriteriaList("OrderCustomerId", orderCustomerId))
    End Function

    Public Function SelectCountByIsPaid(ByVal orderIsPaid As Boolean) As Integer
        Return SelectCount(New CCriteriaList("OrderIsPaid", orderIsPaid))
    End Function

    ''' <summary>
    ''' The tx versions pass no paging information, so they return every matching order inside the
    ''' caller's transaction.
    ''' </summary>
    Public Function SelectByProductId(ByVal orderProductId As Integer, ByVal tx As IDbTransaction) As COrderList
        Return SelectWhere(New CCriteriaList("OrderProductId", orderProductId), tx)
    End Function

    Public Function SelectByCustomerId(ByVal orderCustomerId As Integer, ByVal tx As IDbTransaction) As COrderList
        Return SelectWhere(New CCriteriaList("OrderCustomerId", orderCustomerId), tx)
    End Function

    Public Function SelectByIsPaid(ByVal orderIsPaid As Boolean, ByVal tx As IDbTransaction) As COrderList
        Return SelectWhere(New CCriteriaList("OrderIsPaid", orderIsPaid), tx)
    End Function


#End Region

#End Region

#Region " Serialising "

    ''' <summary>
    ''' Only the table columns are written; joined and aggregate values are not in the XML.
    ''' </summary>
    Protected Overrides Sub ToXml_Autogenerated(ByVal w As System.Xml.XmlWriter)
        ' Values go through the property getters, so Store receives an unset order's
        ' Int32.MinValue and Decimal.MinValue as they are. ColumnNameValues is different: it
        ' applies NullVal to every value.
        Store(w, PRIMARY_KEY_NAME, OrderId)
        Store(w, "OrderProductId", OrderProductId)
        Store(w, "OrderCustomerId", OrderCustomerId)
        Store(w, "OrderPriceHistorical", OrderPriceHistorical)
        Store(w, "OrderIsPaid", OrderIsPaid)
        Store(w, "OrderCreated", OrderCreated)
    End Sub


#End Region

End Class
