' Maps one reminder row to an object that is read with order, customer and product columns
' alongside its own, but writes back only its own six columns through ColumnNameValues. The
' message body is kept as gzip-compressed UTF-8 bytes, and ReminderMessage converts it to and from
' text. BuildWhere turns a free-text term plus optional order, customer and product ids into one
' criteria list, which every SelectSearch variant and the matching SelectCount share. The Select
' and MakeList wrappers cast what CBaseDynamic returns to CReminderList, and this works because
' MakeList is overridden to create that type. Ordering is newest id first, both in ORDER_BY_COLS
' and in CompareTo.
Imports System.Xml
Imports Framework
Imports System.Text
Imports System.Data

<Global.System.SerializableAttribute(),  _
 Global.System.CLSCompliant(True)>  _
Partial Public Class CReminder
    Inherits CBaseDynamic
    Implements IComparable(Of CReminder)
#Region "Overhead"

#Region "Constructors"
	''' <summary>
	''' Delegates entirely to CBaseDynamic; no reminder-specific work happens here.
	''' </summary>
	Public Sub New()
		MyBase.New()
	End Sub
	Public Sub New(ByVal reminderId As Integer)
	   MyBase.New(reminderId)
	End Sub
	Public Sub New(ByVal dataSrc As CDataSrc)
		MyBase.New(dataSrc)
	End Sub
	Public Sub New(ByVal dataSrc As CDataSrc, ByVal reminderId As Integer)
	    MyBase.New(dataSrc, reminderId)
	End Sub
	''' <summary>
	''' Protected Friend, so only code in this assembly or a subclass can load a reminder inside an
	''' existing transaction.
	''' </summary>
	Protected Friend Sub New(ByVal dataSrc As CDataSrc, ByVal reminderId As Integer, ByVal txOrNull As IDbTransaction)
	    MyBase.New(dataSrc, reminderId, txOrNull)
	End Sub

   ''' <summary>
   ''' New reminders are stamped with the local clock (Date.Now, not UTC) rather than keeping the
   ''' Date.MinValue that InitValues_Auto assigns.
   ''' </summary>
   Protected Overrides Sub InitValues_Custom()
      m_reminderCreated = Date.Now
   End Sub

#End Region  'Constructors

#Region "Parent/child"
   ''' <summary>
   ''' Supplies the data source the base class uses when none is passed to a constructor.
   ''' </summary>
   Protected Overrides Function DefaultDataSrc As CDataSrc
      Return CDataSrc.Default
   End Function

   ''' <summary>
   ''' Not serialized, so a deserialized reminder carries only ReminderOrderId and reloads the order
   ''' on the next Order read.
   ''' </summary>
   <NonSerialized()> _
   Private m_order As COrder
   Public Property Order() As COrder
      Get
         ' Double-checked lazy load: the second test inside the lock stops two threads that both
         ' saw Nothing from each building a COrder.
         If IsNothing(m_order) Then
            SyncLock Me
               If IsNothing(m_order) Then m_order = New COrder(ReminderOrderId)
            End SyncLock
         End If
         Return m_order
      End Get
      Set(ByVal Value As COrder)
         ' Keeps the foreign key in step with the object; assigning Nothing resets the id to
         ' Int32.MinValue, the same "no value" marker used by InitValues_Auto and BuildWhere.
         m_order = Value
         If Not IsNothing(value) Then m_reminderOrderId = Value.OrderId _
         Else m_reminderOrderId = Int32.MinValue
      End Set
   End Property
#End Region  'Relationships

#Region "ClassMembers"
   Public Const TABLE_NAME As String = "tblMcm_Reminders"
   Public Const VIEW_NAME As String = "vwMcm_Reminders"
   ''' <summary>
   ''' Newest reminders first; CompareTo sorts in the same direction so in-memory sorts agree with
   ''' query order.
   ''' </summary>
   Public Const ORDER_BY_COLS As String = "ReminderId DESC"

   'Sorting Column name in Stored Procedure
   Public Const SORTING_COLUMN As String = ""

   'Primary Key
   Public Const PRIMARY_KEY_NAME As String = "ReminderId"

   'Join Expressions
   Public Shared JOIN_ORDER As String = (TABLE_NAME + (" INNER JOIN " + ("tblSyravia_Orders" + (" ON ReminderOrderId=OrderId"))))

#End Region  'Class Members
#End Region  'Overhead

   ''' <summary>
   ''' Reading gives an empty string when the bytes are Nothing or zero-length; writing null or ""
   ''' stores a zero-length array rather than Nothing, so an emptied message reads back as "".
   ''' </summary>
   Public Property ReminderMessage As String
      Get
         If IsNothing(ReminderMessageHtmlGz) OrElse ReminderMessageHtmlGz.Length = 0 Then Return String.Empty
         ' UTF-8, which reads text stored as plain ASCII the same way.
         Return System.Text.Encoding.UTF8.GetString(CBinary.Unzip(ReminderMessageHtmlGz))
      End Get
      Set(ByVal value As String)
         If System.String.IsNullOrEmpty(value) Then
            ReminderMessageHtmlGz = New Byte() {}
         Else
            ' Stored as UTF-8, so accented letters in the HTML survive a round trip.
            ReminderMessageHtmlGz = CBinary.Zip(System.Text.Encoding.UTF8.GetBytes(value))
         End If
      End Set
   End Property

#Region "util"
   ''' <summary>
   ''' Matches any reminder whose ReminderOrderId appears in the list, using a single IN criterion.
   ''' </summary>
   Public Function SelectByOrderIds(orderIds As List(Of Int32)) As CReminderList
      Return SelectWhere(New CCriteriaList("ReminderOrderId", ESign.In, orderIds))
   End Function

   ''' <summary>
   ''' Counts reminder rows, not orders, so a customer with two orders holding three reminders each
   ''' gives 6.
   ''' </summary>
   Public Function SelectCountByCustomerId(customerId As Int32) As Int32
      ' Uses JOIN_ORDER so that OrderCustomerId from tblSyravia_Orders is available to the criteria.
      Return SelectCount(New CCriteriaList("OrderCustomerId", customerId), JOIN_ORDER)
   End Function

   ''' <summary>
   ''' Every SelectSearch overload and the four-filter SelectCount pass their arguments through the
   ''' same BuildWhere, so plain, paged, transactional, count and DataSet results use an identical
   ''' filter.
   ''' </summary>
   Public Function SelectSearch(nameOrId As String, orderId As Int32, customerId As Int32, productId As Int32) As CReminderList
      Return SelectWhere(BuildWhere(nameOrId, orderId, customerId, productId))
   End Function
   Public Function SelectSearch(pi As CPagingInfo, nameOrId As String, orderId As Int32, customerId As Int32, productId As Int32) As CReminderList
      Return SelectWhere(pi, BuildWhere(nameOrId, orderId, customerId, productId))
   End Function
   Public Function SelectSearch(nameOrId As String, orderId As Int32, customerId As Int32, productId As Int32, tx As IDbTransaction) As CReminderList
      Return SelectWhere(BuildWhere(nameOrId, orderId, customerId, productId), tx)
   End Function
   ''' <summary>
   ''' Overloads is needed because the base class also declares SelectCount under this name.
   ''' </summary>
   Public Overloads Function SelectCount(nameOrId As String, orderId As Int32, customerId As Int32, productId As Int32) As Int32
      Return SelectCount(BuildWhere(nameOrId, orderId, customerId, productId))
   End Function
   Public Function SelectSearch_Dataset(nameOrId As String, orderId As Int32, customerId As Int32, productId As Int32) As DataSet
      Return SelectWhere_Dataset(BuildWhere(nameOrId, orderId, customerId, productId))
   End Function

   ''' <summary>
   ''' A term that parses as an Int32 matches ReminderId exactly, so "42" finds only reminder 42 and
   ''' no name containing 42. Any other term is ORed across three text columns. Null or empty adds
   ''' nothing, so the caller gets every row.
   ''' </summary>
   Private Function BuildWhere(nameOrId As String) As CCriteriaList
      Dim where As New CCriteriaList

      If Not System.String.IsNullOrEmpty(nameOrId) Then
         Dim grp As New CCriteriaGroup(EBoolOperator.Or)
         Dim id As Int32
         ' TryParse accepts a sign and surrounding spaces, so " -7 " is still treated as an id.
         If Int32.TryParse(nameOrId, id) Then
            grp.Add(CReminder.PRIMARY_KEY_NAME, id)
         Else
            ' The term is wrapped in % on both sides, giving a contains match; a % or _ the user
            ' types stays a LIKE wildcard.
            Dim [like] As String = "%" + nameOrId + "%"
            grp.Add("ProductName", ESign.Like, [like])
            grp.Add("CustomerName", ESign.Like, [like])
            grp.Add("CustomerEmail", ESign.Like, [like])
         End If
         ' Adds the OR group only when it has members, so an empty group never reaches the
         ' criteria.
         If grp.Group.Count > 0 Then where.Add(grp)
      End If

      Return where
   End Function

   ''' <summary>
   ''' Int32.MinValue in any id argument means "don't filter on it". For example, orderId 7 with the
   ''' other two ids at MinValue and an empty term gives only ReminderOrderId = 7.
   ''' </summary>
   Private Function BuildWhere(nameOrId As String, orderId As Int32, customerId As Int32, productId As Int32) As CCriteriaList
      Dim where As CCriteriaList = BuildWhere(nameOrId)

      If Not Int32.MinValue = orderId Then where.Add("ReminderOrderId", orderId)
      ' OrderCustomerId and OrderProductId are joined columns that ColumnNameValues never writes,
      ' so these filters need a select source that exposes them.
      If Not Int32.MinValue = customerId Then where.Add("OrderCustomerId", customerId)
      If Not Int32.MinValue = productId Then where.Add("OrderProductId", productId)

      Return where
   End Function
#End Region  'util

#Region "Implementations of abstract methods"

   ''' <summary>
   ''' Builds a copy bound to target, saves it inside txOrNull when one is given, and returns the
   ''' saved copy.
   ''' </summary>
   Public Function Clone(ByVal target As CDataSrc, ByVal txOrNull As IDbTransaction) As CReminder
      Dim reminder As New CReminder(Me, target)
      reminder.Save(txOrNull)
      Return reminder
   End Function

   ''' <summary>
   ''' Adds nothing; ToXml_Autogenerated writes all the XML fields.
   ''' </summary>
   Protected Overrides Sub ToXml_Custom(ByVal w As XmlWriter)
   End Sub

   ''' <summary>
   ''' ReminderId is not copied, so the copy keeps its own key. The joined order fields are copied
   ''' so the copy displays the same order details without a reread. The compressed message array is
   ''' assigned by reference, so both objects share one byte array.
   ''' </summary>
   Public Sub New(ByVal original As CReminder, ByVal target As CDataSrc)
      m_dataSrc = target
      m_reminderOrderId = original.ReminderOrderId
      m_reminderNumber = original.ReminderNumber
      m_reminderSubject = original.ReminderSubject
      m_reminderMessageHtmlGz = original.ReminderMessageHtmlGz
      m_reminderCreated = original.ReminderCreated
      m_orderCreated = original.OrderCreated
      m_customerName = original.CustomerName
      m_customerEmail = original.CustomerEmail
      m_orderPriceHistorical = original.OrderPriceHistorical
      m_orderCustomerId = original.OrderCustomerId
      m_orderProductId = original.OrderProductId
      m_productName = original.ProductName
   End Sub


#End Region  'Implementations of abstract methods

End Class  'CReminder : CBaseDynamic

'#############  From here on is optional.  If you would rather keep code #################
'#############  separate, then create another partial class in another #################
'#############  file for your optional/custom implementations.         #################

Partial Public Class CReminder
#Region "Constructors"
   ''' <summary>
   ''' Used by MakeFrom to build a reminder from the current reader row.
   ''' </summary>
   Protected Sub New(ByVal dataSrc As CDataSrc, ByVal dr As IDataReader)
      MyBase.New(dataSrc, dr)
   End Sub
   Protected Sub New(ByVal dataSrc As CDataSrc, ByVal dr As DataRow)
      MyBase.New(dataSrc, dr)
   End Sub
#End Region  'Constructors

#Region "Generated code"
   ''' <summary>
   ''' Int32.MinValue marks the ids as unset. ReminderNumber starts at 0, and the message starts as
   ''' Nothing, which ReminderMessage reads as "".
   ''' </summary>
   Protected Overrides Sub InitValues_Auto()
   m_reminderId = Int32.Minvalue
   m_reminderOrderId = Int32.Minvalue
   m_reminderNumber = 0
   m_reminderSubject = String.Empty
   m_reminderMessageHtmlGz = Nothing
   m_reminderCreated = Date.Minvalue
   End Sub

#Region "Private member values"
    Protected m_reminderId As Int32
    Protected m_reminderOrderId As Int32
    ''' <summary>
    ''' Byte, so the reminder number is limited to 0 through 255.
    ''' </summary>
    Protected m_reminderNumber As Byte
    Protected m_reminderSubject As String
    Protected m_reminderMessageHtmlGz() As Byte
    Protected m_reminderCreated As Date
    ''' <summary>
    ''' This field and the six after it are filled only by ReadColumns or the copy constructor; no
    ''' property setter changes them and they are never saved.
    ''' </summary>
    Protected m_orderCreated As Date
    Protected m_customerName As String
    Protected m_customerEmail As String
    Protected m_orderPriceHistorical As Decimal
    Protected m_orderCustomerId As Int32
    Protected m_orderProductId As Int32
    Protected m_productName As String
#End Region  'Private member values

#Region "Public properties"
   ''' <summary>
   ''' Read-only to callers; the base class assigns it through PrimaryKeyValue.
   ''' </summary>
   Public ReadOnly Property ReminderId() As Int32
      Get
         Return m_reminderId
      End Get
   End Property
   ''' <summary>
   ''' Assigning here leaves any cached m_order unchanged; only the Order setter updates the id and
   ''' the object together.
   ''' </summary>
   Public Property [ReminderOrderId]() As System.Int32
      Get
         Return m_reminderOrderId
      End Get
      Set(ByVal Value As System.Int32)
         m_reminderOrderId = Value
      End Set
   End Property
   Public Property [ReminderNumber]() As System.Byte
      Get
         Return m_reminderNumber
      End Get
      Set(ByVal Value As System.Byte)
         m_reminderNumber = Value
      End Set
   End Property
   Public Property [ReminderSubject]() As System.String
      Get
         Return m_reminderSubject
      End Get
      Set(ByVal Value As System.String)
         m_reminderSubject = Value
      End Set
   End Property
   ''' <summary>
   ''' Raw gzip bytes as stored; use ReminderMessage for the text.
   ''' </summary>
   Public Property [ReminderMessageHtmlGz]() As System.Byte()
      Get
         Return m_reminderMessageHtmlGz
      End Get
      Set(ByVal Value As System.Byte())
         m_reminderMessageHtmlGz = Value
      End Set
   End Property
   Public Property [ReminderCreated]() As System.DateTime
      Get
         Return m_reminderCreated
      End Get
      Set(ByVal Value As System.DateTime)
         m_reminderCreated = Value
      End Set
   End Property
   ''' <summary>
   ''' Read-only because it comes from the joined order data and ColumnNameValues does not write it.
   ''' </summary>
   Public ReadOnly Property [OrderCreated]() As System.DateTime
      Get
         Return m_orderCreated
      End Get
   End Property
   Public ReadOnly Property [CustomerName]() As System.String
      Get
         Return m_customerName
      End Get
   End Property
   Public ReadOnly Property [CustomerEmail]() As System.String
      Get
         Return m_customerEmail
      End Get
   End Property
   Public ReadOnly Property [OrderPriceHistorical]() As System.Decimal
      Get
         Return m_orderPriceHistorical
      End Get
   End Property
   Public ReadOnly Property [OrderCustomerId]() As System.Int32
      Get
         Return m_orderCustomerId
      End Get
   End Property
   Public ReadOnly Property [OrderProductId]() As System.Int32
      Get
         Return m_orderProductId
      End Get
   End Property
   Public ReadOnly Property [ProductName]() As System.String
      Get
         Return m_productName
      End Get
   End Property
#End Region  'Public properties

#Region "Implementations of abstract methods"
   Public Overrides ReadOnly Property TableName() As String
      Get
         Return TABLE_NAME
      End Get
   End Property
   Protected Overrides ReadOnly Property ViewName() As String
      Get
         Return VIEW_NAME
      End Get
   End Property
   Protected Overrides ReadOnly Property OrderByColumns() As String
      Get
         Return ORDER_BY_COLS
      End Get
   End Property
   ''' <summary>
   ''' Negates the id comparison to sort in descending order. For ids 3 and 5, 3.CompareTo(5) is -1,
   ''' which becomes 1, so 5 sorts before 3. Passing Nothing throws when other.ReminderId is read.
   ''' </summary>
   Public Function CompareTo(ByVal other As CReminder) As Integer Implements IComparable(Of CReminder).CompareTo
      Return Me.ReminderId.CompareTo(other.ReminderId) * -1
   End Function
#End Region  'Implementations of abstract methods

#Region "Implementations of abstract properties"
   Protected Overrides ReadOnly Property InsertPrimaryKey() As Boolean
      Get
         Return False
      End Get
   End Property
   Protected Overrides ReadOnly Property PrimaryKeyName() As String
      Get
         Return PRIMARY_KEY_NAME
      End Get
   End Property
   ''' <summary>
   ''' CInt converts the key object handed back by the base class; a value it cannot convert throws.
   ''' </summary>
   Protected Overrides Property PrimaryKeyValue() As Object
      Get
         Return m_reminderId
      End Get
      Set(ByVal value As Object)
         m_reminderId = CInt(value)
      End Set
   End Property
#End Region  'Implementations of abstract properties

#Region "Implementations of abstract ReadColumns methods"
   ''' <summary>
   ''' These factories let the base class create CReminder rows and CReminderList lists, which the
   ''' CType casts in the Select and MakeList wrappers depend on.
   ''' </summary>
   Protected Overrides Function MakeFrom(ByVal row As DataRow) As CBase
      Return New CReminder(DataSrc, row)
   End Function
   Protected Overrides Function MakeFrom(ByVal dr As IDataReader) As CBase
      Return New CReminder(DataSrc, dr)
   End Function
   Protected Overrides Function MakeList() As IList
      Return New CReminderList()
   End Function
   Protected Overrides Function MakeList(capacity As Int32) As IList
      Return New CReminderList(capacity)
   End Function
   ''' <summary>
   ''' Reads all thirteen columns, including the joined order, customer and product ones, so the
   ''' reader's source must supply every name. The DataRow overload below reads the same list and
   ''' must be kept identical.
   ''' </summary>
   Protected Overrides Sub ReadColumns(ByVal dr As IDataReader)
       m_reminderId = CAdoData.GetInt(dr, PRIMARY_KEY_NAME)
       m_reminderOrderId = CAdoData.GetInt(dr, "ReminderOrderId")
       m_reminderNumber = CAdoData.GetByte(dr, "ReminderNumber")
       m_reminderSubject = CAdoData.GetStr(dr, "ReminderSubject")
       m_reminderMessageHtmlGz = CAdoData.GetBytes(dr, "ReminderMessageHtmlGz")
       m_reminderCreated = CAdoData.GetDate(dr, "ReminderCreated")
       m_orderCreated = CAdoData.GetDate(dr, "OrderCreated")
       m_customerName = CAdoData.GetStr(dr, "CustomerName")
       m_customerEmail = CAdoData.GetStr(dr, "CustomerEmail")
       m_orderPriceHistorical = CAdoData.GetDec(dr, "OrderPriceHistorical")
       m_orderCustomerId = CAdoData.GetInt(dr, "OrderCustomerId")
       m_orderProductId = CAdoData.GetInt(dr, "OrderProductId")
       m_productName = CAdoData.GetStr(dr, "ProductName")
   End Sub

   Protected Overrides Sub ReadColumns(ByVal dr As DataRow)
       m_reminderId = CAdoData.GetInt(dr, PRIMARY_KEY_NAME)
       m_reminderOrderId = CAdoData.GetInt(dr, "ReminderOrderId")
       m_reminderNumber = CAdoData.GetByte(dr, "ReminderNumber")
       m_reminderSubject = CAdoData.GetStr(dr, "ReminderSubject")
       m_reminderMessageHtmlGz = CAdoData.GetBytes(dr, "ReminderMessageHtmlGz")
       m_reminderCreated = CAdoData.GetDate(dr, "ReminderCreated")
       m_orderCreated = CAdoData.GetDate(dr, "OrderCreated")
       m_customerName = CAdoData.GetStr(dr, "CustomerName")
       m_customerEmail = CAdoData.GetStr(dr, "CustomerEmail")
       m_orderPriceHistorical = CAdoData.GetDec(dr, "OrderPriceHistorical")
       m_orderCustomerId = CAdoData.GetInt(dr, "OrderCustomerId")
       m_orderProductId = CAdoData.GetInt(dr, "OrderProductId")
       m_productName = CAdoData.GetStr(dr, "ProductName")
   End Sub

#End Region  'Implementations of abstract ReadColumns methods

    ''' <summary>
    ''' Lists only the six columns this class owns; the joined fields are excluded, so a save never
    ''' writes order, customer or product data.
    ''' </summary>
    Protected Overrides Function ColumnNameValues() As CNameValueList
       Dim nvs As New CNameValueList
       nvs.Add(PRIMARY_KEY_NAME, CBaseCommon.NullVal(m_reminderId))
       nvs.Add("ReminderOrderId", CBaseCommon.NullVal(m_reminderOrderId))
       nvs.Add("ReminderNumber", CBaseCommon.NullVal(m_reminderNumber))
       nvs.Add("ReminderSubject", CBaseCommon.NullVal(m_reminderSubject))
       nvs.Add("ReminderMessageHtmlGz", CBaseCommon.NullVal(m_reminderMessageHtmlGz))
       nvs.Add("ReminderCreated", CBaseCommon.NullVal(m_reminderCreated))
       Return nvs
    End Function

#Region "Select vwMcm_Reminders[ByPk]"
   ''' <summary>
   ''' Each Shadows wrapper calls the base method of the same shape and casts the untyped list it
   ''' returns to CReminderList.
   ''' </summary>
   Public Shadows Function [SelectAll]() As CReminderList
      Return CType(MyBase.SelectAll(),CReminderList)
   End Function

   Public Shadows Function [SelectAll](ByVal orderBy As String) As CReminderList
      Return CType(MyBase.SelectAll(orderBy),CReminderList)
   End Function
   Public Shadows Function [SelectWhere](ByVal colName As System.String, ByVal sign As Framework.ESign, ByVal colValue As Object) As CReminderList
      Return CType(MyBase.SelectWhere(colName, sign, colValue),CReminderList)
   End Function
   Public Shadows Function [SelectWhere](ByVal [where] As Framework.CCriteria) As CReminderList
      Return CType(MyBase.SelectWhere([where]),CReminderList)
   End Function

   Public Shadows Function [SelectWhere](ByVal [where] As Framework.CCriteriaList) As CReminderList
      Return CType(MyBase.SelectWhere([where]),CReminderList)
   End Function

    Public Shadows Function [SelectWhere](ByVal [where] As Framework.CCriteriaList, ByVal tableNameOrJoinExpression As String) As CReminderList
        ' Adds OrderByColumns so a caller who supplies only a join still gets ReminderId DESC
        ' order.
        Return CType(MyBase.SelectWhere(where, tableNameOrJoinExpression, OrderByColumns), CReminderList)
    End Function

    Public Shadows Function [SelectWhere](ByVal [where] As Framework.CCriteriaList, ByVal tableNameOrJoinExpression As String, ByVal orderBy As String) As CReminderList
       Return CType(MyBase.SelectWhere([where], tableNameOrJoinExpression, orderBy), CReminderList)
   End Function
   ''' <summary>
   ''' Passes the raw SQL text unchanged; SelectWhere with a CCriteriaList is the parameterised
   ''' alternative.
   ''' </summary>
   <Obsolete("Arbitrary where-clause is not necessary portable or safe from sql injection attacks. Consider using the parameterised query interfaces")> _
    Public Shadows Function [SelectWhere](ByVal unsafeWhereClause As String) As CReminderList
        Return CType(MyBase.SelectWhere(unsafeWhereClause), CReminderList)
    End Function

    ''' <summary>
    ''' Returns a list, which is empty or holds one reminder, rather than a single object.
    ''' </summary>
    Public Shadows Function [SelectById](ByVal reminderId As Int32) As CReminderList
        Return CType(MyBase.SelectById(reminderId), CReminderList)
    End Function

    Public Shadows Function [SelectByIds](ByVal ids As List(Of Int32)) As CReminderList
        Return CType(MyBase.SelectByIds(ids), CReminderList)
    End Function

Public Shadows Function [SelectAll](ByVal pi As CPagingInfo) As CReminderList
      Return CType(MyBase.SelectAll(pi),CReminderList)
   End Function
   Public Shadows Function [SelectWhere](ByVal pi As CPagingInfo, ByVal colName As System.String, ByVal sign As Framework.ESign, ByVal colValue As Object) As CReminderList
      Return CType(MyBase.SelectWhere(pi, colName, sign, colValue),CReminderList)
   End Function
   Public Shadows Function [SelectWhere](ByVal pi As CPagingInfo, ByVal criteria As Framework.CCriteria) As CReminderList
      Return CType(MyBase.SelectWhere(pi, criteria),CReminderList)
   End Function

   Public Shadows Function [SelectWhere](ByVal pi As CPagingInfo, ByVal criteria As Framework.CCriteriaList) As CReminderList
      Return CType(MyBase.SelectWhere(pi, criteria),CReminderList)
   End Function

   Public Shadows Function [SelectWhere](ByVal pi As CPagingInfo, ByVal criteria As Framework.CCriteriaList, ByVal tableViewOrJoinExpr As String) As CReminderList
      Return CType(MyBase.SelectWhere(pi, criteria, tableViewOrJoinExpr),CReminderList)
   End Function

    Public Shadows Function [SelectByIds](ByVal pi As CPagingInfo, ByVal ids As List(Of Int32)) As CReminderList
        Return CType(MyBase.SelectByIds(pi, ids), CReminderList)
    End Function

    Public Shadows Function [SelectAll](ByVal tx As IDbTransaction) As CReminderList
      Return CType(MyBase.SelectAll(tx),CReminderList)
   End Function
   Public Shadows Function [SelectAll](ByVal orderBy As String, ByVal tx As IDbTransaction) As CReminderList
      Return CType(MyBase.SelectAll(orderBy, tx),CReminderList)
   End Function
   Public Shadows Function [SelectWhere](ByVal columnName As String, ByVal columnValue As Object, ByVal tx As IDbTransaction) As CReminderList
      Return CType(MyBase.SelectWhere(columnName, columnValue, tx),CReminderList)
    End Function
    Public Shadows Function [SelectWhere](ByVal columnName As String, ByVal sign As ESign, ByVal columnValue As Object, ByVal tx As IDbTransaction) As CReminderList
        Return CType(MyBase.SelectWhere(columnName, Sign, columnValue, tx), CReminderList)
    End Function
    Public Shadows Function [SelectWhere](ByVal criteria As CCriteria, ByVal tx As IDbTransaction) As CReminderList
      Return CType(MyBase.SelectWhere(criteria, tx),CReminderList)
   End Function

   Public Shadows Function [SelectWhere](ByVal criteria As CCriteriaList, ByVal tx As IDbTransaction) As CReminderList
      Return CType(MyBase.SelectWhere(criteria, tx),CReminderList)
   End Function
   Public Shadows Function [SelectWhere](ByVal criteria As CCriteriaList, ByVal tableOrJoin As String, ByVal tx As IDbTransaction) As CReminderList
      Return CType(MyBase.SelectWhere(criteria, tableOrJoin, tx),CReminderList)
   End Function
   Public Shadows Function [SelectWhere](ByVal criteria As CCriteriaList, ByVal tableOrJoin As String, ByVal orderBy As String, ByVal tx As IDbTransaction) As CReminderList
      Return CType(MyBase.SelectWhere(criteria, tableOrJoin, orderBy, tx),CReminderList)
   End Function

   Public Shadows Function [SelectById](ByVal reminderId As Int32, ByVal tx As IDbTransaction) As CReminderList
      Return CType(MyBase.SelectById(reminderId, tx),CReminderList)
   End Function

   Public Shadows Function [SelectByIds](ByVal ids As List(Of Int32), ByVal tx As IDbTransaction) As CReminderList
      Return CType(MyBase.SelectByIds(ids, tx), CReminderList)
   End Function

#End Region  'Select vwMcm_Reminders[ByPk]

#Region "MakeList"
   ''' <summary>
   ''' Runs the named stored procedure and wraps its rows as a CReminderList, inside txOrNull when
   ''' one is given.
   ''' </summary>
   Public Overloads Function [MakeList](ByVal storedProcName As System.String, ByVal txOrNull As IDbTransaction) As CReminderList
      Return CType(MyBase.MakeList(storedProcName, txOrNull),CReminderList)
   End Function

   Public Overloads Function [MakeList](ByVal storedProcName As System.String, ByVal params() As Object, ByVal txOrNull As IDbTransaction) As CReminderList
      Return CType(MyBase.MakeList(storedProcName, params, txOrNull),CReminderList)
   End Function
   Public Overloads Function [MakeList](ByVal storedProcName As System.String, ByVal params As Framework.CNameValueList, ByVal txOrNull As IDbTransaction) As CReminderList
      Return CType(MyBase.MakeList(storedProcName, params, txOrNull),CReminderList)
   End Function

   Public Overloads Function [MakeList](ByVal storedProcName As System.String, ByVal params As List(Of Object), ByVal txOrNull As IDbTransaction) As CReminderList
      Return CType(MyBase.MakeList(storedProcName, params, txOrNull),CReminderList)
   End Function
   Public Overloads Function [MakeList](ByVal storedProcName As System.String, ByVal param1 As Int32, ByVal txOrNull As IDbTransaction) As CReminderList
      Return CType(MyBase.MakeList(storedProcName, param1, txOrNull),CReminderList)
   End Function
   Public Overloads Function [MakeList](ByVal storedProcName As System.String, ByVal param1 As String, ByVal txOrNull As IDbTransaction) As CReminderList
      Return CType(MyBase.MakeList(storedProcName, param1, txOrNull),CReminderList)
   End Function

   Protected Overloads Function [MakeList](ByVal ds As DataSet) As CReminderList
      Return CType(MyBase.MakeList(ds),CReminderList)
   End Function
   Protected Overloads Function [MakeList](ByVal dt As DataTable) As CReminderList
      Return CType(MyBase.MakeList(dt),CReminderList)
    End Function
    Protected Overloads Function [MakeList](ByVal rows As DataRowCollection) As CReminderList
        Return CType(MyBase.MakeList(rows), CReminderList)
    End Function

   Protected Overloads Function [MakeList](ByVal dr As IDataReader) As CReminderList
      Return CType(MyBase.MakeList(dr),CReminderList)
   End Function
   Protected Overloads Function [MakeList](ByVal drOrDs As Object) As CReminderList
      Return CType(MyBase.MakeList(drOrDs),CReminderList)
   End Function
   ''' <summary>
   ''' Builds the list from a gzip-compressed payload handled by the base class.
   ''' </summary>
   Protected Overloads Function [MakeList](ByVal gzip() As Byte) As CReminderList
      Return CType(MyBase.MakeList(gzip),CReminderList)
   End Function

#End Region  'MakeList

#Region "Obsolete select methods"

   ''' <summary>
   ''' Exact match on a single order; SelectByOrderIds covers several orders in one query.
   ''' </summary>
   Public Function SelectByOrderId(reminderOrderId As Int32) As CReminderList
      Return SelectWhere(New CCriteriaList("ReminderOrderId", reminderOrderId))
   End Function
   Public Function SelectByOrderId(pi As CPagingInfo, reminderOrderId As Int32) As CReminderList
      Return SelectWhere(pi, New CCriteriaList("ReminderOrderId", reminderOrderId))
   End Function
   Public Function SelectCountByOrderId(reminderOrderId As Int32) As Int32
      Return SelectCount(New CCriteriaList("ReminderOrderId", reminderOrderId))
   End Function
   Public Function SelectByOrderId(reminderOrderId As Int32, tx As IDbTransaction) As CReminderList
      Return SelectWhere(New CCriteriaList("ReminderOrderId", reminderOrderId), tx)
   End Function

#End Region  'Obsolete select methods

#Region "Serialization"
   ''' <summary>
   ''' Writes the same six owned columns that ColumnNameValues saves; the message goes out as its
   ''' compressed bytes, not as text, and ReminderNumber is widened to Integer first.
   ''' </summary>
   Protected Overrides Sub ToXml_Autogenerated(ByVal w As XmlWriter)
        Store(w, PRIMARY_KEY_NAME, ReminderId)
        Store(w, "ReminderOrderId", ReminderOrderId)
        Store(w, "ReminderNumber", CInt(ReminderNumber))
        Store(w, "ReminderSubject", ReminderSubject)
        Store(w, "ReminderMessageHtmlGz", ReminderMessageHtmlGz)
        Store(w, "ReminderCreated", ReminderCreated)
    End Sub
#End Region  'Serialization

#End Region  'Generated code
End Class  'CReminder
