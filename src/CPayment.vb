' Represents one payment as an object that loads from and saves to a payments table, while also
' reading order, customer and product columns from a joined view. Column data comes in through the
' two ReadColumns overloads and goes out through ColumnNameValues and ToXml_Autogenerated, so
' these four lists must change together when a column is added. The many Select overloads pass
' criteria to the base class and cast the result to CPaymentList, the type the MakeList overrides
' return. Search, count and totals code share BuildWhere, where Integer.MinValue means no filter.
' The lazily built Order, Details and DetailsString values are derived from the loaded fields.
Imports Framework
Imports System.Xml
Imports System.Web

''' <summary>
''' Serializable lets the runtime serializer copy a payment. The fields declared in this class are
''' carried, except m_order, which is marked NonSerialized.
''' </summary>
<Serializable(), CLSCompliant(True)> _
Public Class CPayment
    Inherits CBaseDynamic
    Implements IComparable(Of CPayment)

    ''' <summary>
    ''' Cached related order. Serialization skips it, so after deserializing it is Nothing and the
    ''' Order getter rebuilds it from PaymentOrderId on the next read.
    ''' </summary>
    <NonSerialized()> _
    Private m_order As COrder
    ''' <summary>
    ''' Parsed form of PaymentDetails, built once by the Details getter. Later changes to
    ''' PaymentDetails do not refresh it.
    ''' </summary>
    Private m_details As Dictionary(Of String, String)
    ''' <summary>
    ''' Sorted text rendering of Details, built once by DetailsString. Like m_details, it keeps its
    ''' first value even after PaymentDetails is reassigned.
    ''' </summary>
    Private m_detailsString As String

    '
    ' Temp parameters used for populating views
    '
    ' NB: these are NOT stored in the database table
    '
    Protected m_productName As String
    ' also needed for creating new orders
    Protected m_orderProductId As Integer
    Protected m_orderCustomerId As Integer
    Protected m_customerName As String
    Protected m_customerEmail As String
    Protected m_orderCreated As DateTime
    Protected m_paymentId As Int32
    Protected m_paymentOrderId As Int32
    ''' <summary>
    ''' Starts as Decimal.MinValue in InitValues_Auto. CTotals.Net treats that same value as a
    ''' missing sum.
    ''' </summary>
    Protected m_paymentAmountSgd As Decimal
    Protected m_paymentCreated As DateTime
    Protected m_paymentIsOk As Boolean
    Protected m_paymentCode As String
    ''' <summary>
    ''' ReadColumns reads this from the view, but ColumnNameValues does not list it, so it is never
    ''' written back.
    ''' </summary>
    Protected m_reminderCount As Int32
    Protected m_paymentDetails As String
    Protected m_paymentFee As Decimal
    Protected m_paymentCurrency As String
    Protected m_paymentMemo As String
    Protected m_paymentFirstName As String
    Protected m_paymentLastName As String
    Protected m_paymentItemName As String
    Protected m_paymentTransaction As String

    Public Const TABLE_NAME As String = "tblSyravia_Payments"
    Public Const VIEW_NAME As String = "vwSyravia_Payments"
    ''' <summary>
    ''' Newest id first. CompareTo sorts in the same direction, so in-memory sorts agree with query
    ''' order.
    ''' </summary>
    Public Const ORDER_BY_COLS As String = "PaymentId DESC"


    Public Const SORTING_COLUMN As String = ""


    '
    ' Adjust this what is it is automatically populated to
    '
    Public Const PRIMARY_KEY_NAME As String = "PaymentId"

    ''' <summary>
    ''' Shared rather than Const, so it can be reassigned at run time. It holds the view name, and
    ''' the search and count overloads pass it as the source to query, because columns such as
    ''' CustomerName and ProductName are read from the view, not written to the table.
    ''' </summary>
    Public Shared JOIN_ORDER As String = "vwSyravia_Payments"

    ''' <summary>
    ''' Each constructor forwards its arguments unchanged to CBaseDynamic.
    ''' </summary>
    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal paymentId As Int32)
        MyBase.New(paymentId)
    End Sub

    Public Sub New(ByVal dataSrc As CDataSrc)
        MyBase.New(dataSrc)
    End Sub

    Public Sub New(ByVal dataSrc As CDataSrc, ByVal paymentId As Int32)
        MyBase.New(dataSrc, paymentId)
    End Sub

    ''' <summary>
    ''' Protected Friend, so code in the same assembly can load a payment inside an already open
    ''' transaction given as txOrNull.
    ''' </summary>
    Protected Friend Sub New(ByVal dataSrc As CDataSrc, ByVal paymentId As Int32, ByVal txOrNull As System.Data.IDbTransaction)
        MyBase.New(dataSrc, paymentId, txOrNull)
    End Sub

#Region "InitValues_Custom (replaces constructor)"

    ''' <summary>
    ''' Gives a new payment the current local time, not UTC, as its creation stamp.
    ''' </summary>
    Protected Overrides Sub InitValues_Custom()
        m_paymentCreated = DateTime.Now
    End Sub

    ''' <summary>
    ''' Returns the shared CDataSrc.Default, which CTotals also queries directly.
    ''' </summary>
    Protected Overrides Function DefaultDataSrc() As CDataSrc
        Return CDataSrc.Default
    End Function

#End Region

#Region "Custom Code - Add your methods here"

    ''' <summary>
    ''' Builds the related COrder from PaymentOrderId on first read, using double-checked locking on
    ''' Me. The outer test skips the lock once the order is loaded. The inner test stops a thread
    ''' that waited on the lock from building a second instance.
    ''' </summary>
    Public Property Order() As COrder
        Get
            If IsNothing(m_order) Then
                SyncLock Me
                    If IsNothing(m_order) Then
                        m_order = New COrder(PaymentOrderId)
                    End If
                End SyncLock
            End If

            Return m_order
        End Get
        Set(ByVal value As COrder)
            ' Assigning an order also rewrites PaymentOrderId, so the saved order id matches the
            ' object.
            m_order = value

            If Not IsNothing(value) Then
                m_paymentOrderId = value.OrderId
            Else
                ' Assigning Nothing resets the id to Integer.MinValue, the same marker
                ' InitValues_Auto uses for an unset id and BuildWhere treats as no filter.
                m_paymentOrderId = Integer.MinValue
            End If
        End Set
    End Property

    ''' <summary>
    ''' Parses PaymentDetails through Split on first access and caches the dictionary. Callers get
    ''' the cached dictionary itself, so editing it also changes what DetailsString renders if that
    ''' has not been built yet. This getter takes no lock, so concurrent first calls may each parse,
    ''' and the last assignment is kept.
    ''' </summary>
    Public ReadOnly Property Details() As Dictionary(Of String, String)
        Get
            If IsNothing(m_details) Then
                m_details = Split(Me.PaymentDetails)
            End If

            Return m_details
        End Get
    End Property
    ''' <summary>
    ''' Renders Details as one line per key, sorted with the default string comparer, each line
    ''' being key, tab, =, tab, value, then Environment.NewLine. For PaymentDetails b=2&amp;a=1 the
    ''' first line is a, tab, =, tab, 1, and the b line follows. It is built once under the same
    ''' double-checked lock as Order.
    ''' </summary>
    Public ReadOnly Property DetailsString() As String
        Get
            If IsNothing(m_detailsString) Then
                SyncLock Me
                    If IsNothing(m_detailsString) Then
                        Dim sb As New System.Text.StringBuilder
                        ' The keys are copied into a list because a Dictionary gives no guaranteed
                        ' key order; sorting makes the layout repeatable.
                        Dim keys As New List(Of String)(Me.Details.Keys)
                        keys.Sort()

                        ' re-format paypal details
                        For Each key As String In keys
                            sb.Append(key) _
                            .Append(vbTab) _
                            .Append("=") _
                            .Append(vbTab) _
                            .AppendLine(Me.Details(key))
                        Next key

                        m_detailsString = sb.ToString()
                    End If
                End SyncLock
            End If

            Return m_detailsString
        End Get
    End Property

    ''' <summary>
    ''' Returns payments whose PaymentOrderId is any of orderIds, through one IN criterion.
    ''' </summary>
    Public Function SelectByOrderIds(ByVal orderIds As List(Of Int32)) As CPaymentList
        Return SelectWhere(New CCriteriaList("PaymentOrderId", ESign.oIn, orderIds))
    End Function

    ''' <summary>
    ''' OrderProductId is one of the view columns filled by ReadColumns. It is not one of the table
    ''' columns listed in ColumnNameValues.
    ''' </summary>
    Public Function SelectCountByProduct(ByVal productId As Integer) As Integer
        Return SelectCount(New CCriteriaList("OrderProductId", productId))
    End Function

    ''' <summary>
    ''' Sums PaymentAmountSgd for one product, with both the product and the PaymentIsOk condition
    ''' in the same criteria list.
    ''' </summary>
    Public Function SelectSumOkByProduct(ByVal productId As Integer) As Integer
        Dim where As New CCriteriaList(2)
        where.Add("OrderProductId", productId)
        where.Add("PaymentIsOk", True)

        ' Convert.ToInt32 rounds the sum to a whole number rather than truncating it. For example
        ' 10.6 gives 11, and 10.5 gives 10 because ties go to the even number.
        Return Convert.ToInt32(SelectSum("PaymentAmountSgd", Nothing, where))
    End Function

    ''' <summary>
    ''' Counts payments for a customer through the view column OrderCustomerId.
    ''' </summary>
    Public Function SelectCountByCustomer(ByVal customerId As Integer) As Integer
        Return SelectCount(New CCriteriaList("OrderCustomerId", customerId))
    End Function

    ''' <summary>
    ''' Search for orders and payments entries
    ''' </summary>
    Public Function SelectSearch(ByVal nameOrId As String, ByVal orderId As Integer, _
                                 ByVal customerId As Integer, ByVal productId As Integer) As CPaymentList
        ' Queries JOIN_ORDER so the LIKE terms on customer, product and name columns can match. An
        ' orderId, customerId or productId of Integer.MinValue adds no filter.
        Return SelectWhere(BuildWhere(nameOrId, orderId, customerId, productId), JOIN_ORDER)
    End Function

    Public Function SelectSearch(ByVal pi As CPagingInfo, ByVal nameOrId As String, ByVal orderId As Integer, _
                        ByVal customerId As Integer, ByVal productId As Integer) As CPaymentList
        ' This sets TableName on the caller's CPagingInfo, so that object still points at the view
        ' after the call returns.
        pi.TableName = JOIN_ORDER
        Return SelectWhere(pi, BuildWhere(nameOrId, orderId, customerId, productId))
    End Function

    Public Function SelectSearch(ByVal nameOrId As String, ByVal orderId As Integer, _
                                 ByVal customerId As Integer, ByVal productId As Integer, _
                                 ByVal tx As System.Data.IDbTransaction) As CPaymentList
        ' Same search as above, run on the caller's transaction tx.
        Return SelectWhere(BuildWhere(nameOrId, orderId, customerId, productId), JOIN_ORDER, tx)
    End Function

    Public Overloads Function SelectCount(ByVal nameOrId As String, ByVal orderId As Integer, _
                                 ByVal customerId As Integer, ByVal productId As Integer) As Integer
        ' Counts the rows that SelectSearch would return for the same arguments.
        Return SelectCount(BuildWhere(nameOrId, orderId, customerId, productId), JOIN_ORDER)
    End Function

    Public Function SelectSearch_Dataset(ByVal nameOrId As String, ByVal orderId As Integer, _
                         ByVal customerId As Integer, ByVal productId As Integer) As DataSet
        ' Same search, returned as a raw DataSet instead of CPayment objects.
        Return SelectWhere_Dataset(BuildWhere(nameOrId, orderId, customerId, productId), JOIN_ORDER)
    End Function

    ''' <summary>
    ''' Builds the free-text part of a search. Nothing or empty input leaves the CCriteriaList
    ''' without conditions. Otherwise it adds one OR group that matches the text anywhere in eight
    ''' text columns, plus an exact PaymentId match when the text parses as an integer. For 42 the
    ''' group is PaymentId = 42 OR PaymentTransaction LIKE %42% OR so on through PaymentMemo.
    ''' </summary>
    Private Shared Function BuildWhere(ByVal nameOrId As String) As CCriteriaList
        Dim where As New CCriteriaList

        If Not String.IsNullOrEmpty(nameOrId) Then
            Dim cg As New CCriteriaGroup(EBoolOperator.Or)

            Dim intValue As Integer

            ' Integer.TryParse accepts surrounding spaces and a leading sign, so input such as -7
            ' also matches by id. Input such as 4x only gets the LIKE terms.
            If Integer.TryParse(nameOrId, intValue) Then
                cg.Add(PRIMARY_KEY_NAME, intValue)
            End If

            ' The text is wrapped in % unchanged, so any % or _ the caller typed also acts as a
            ' LIKE wildcard.
            Dim likeOne As String = "%" & nameOrId & "%"
            cg.Add("PaymentTransaction", ESign.oLike, likeOne)
            cg.Add("CustomerName", ESign.oLike, likeOne)
            cg.Add("CustomerEmail", ESign.oLike, likeOne)
            cg.Add("ProductName", ESign.oLike, likeOne)
            cg.Add("PaymentItemName", ESign.oLike, likeOne)
            cg.Add("PaymentFirstName", ESign.oLike, likeOne)
            cg.Add("PaymentLastName", ESign.oLike, likeOne)
            cg.Add("PaymentMemo", ESign.oLike, likeOne)

            If cg.Group.Count > 0 Then
                where.Add(cg)
            End If
        End If

        Return where
    End Function
    ''' <summary>
    ''' Adds exact-match filters to the text search, skipping each id equal to Integer.MinValue.
    ''' Note the parameter order: orderId, customerId, productId. BuildWhere with empty text,
    ''' Integer.MinValue, 7, Integer.MinValue yields only OrderCustomerId = 7. BuildWhere with abc,
    ''' 15 and two Integer.MinValue values adds PaymentOrderId = 15 next to the text group.
    ''' </summary>
    Public Shared Function BuildWhere(ByVal nameOrId As String, ByVal orderId As Integer, _
                                       ByVal customerId As Integer, ByVal productId As Integer) As CCriteriaList
        Dim where As CCriteriaList = BuildWhere(nameOrId)

        If Not Integer.MinValue = orderId Then
            where.Add("PaymentOrderId", orderId)
        End If
        If Not Integer.MinValue = customerId Then
            where.Add("OrderCustomerId", customerId)
        End If
        If Not Integer.MinValue = productId Then
            where.Add("OrderProductId", productId)
        End If
        Return where
    End Function

    ''' <summary>
    ''' Copies this payment into target and saves it there on txOrNull. The copy constructor leaves
    ''' out PaymentId, so the copy does not take the original's key.
    ''' </summary>
    Public Function Clone(ByVal target As CDataSrc, ByVal txOrNull As IDbTransaction) As CPayment
        Dim payment As New CPayment(Me, target)
        payment.Save(txOrNull)

        Return payment
    End Function

    ''' <summary>
    ''' Writes nothing beyond the columns that ToXml_Autogenerated stores.
    ''' </summary>
    Protected Overrides Sub ToXml_Custom(ByVal w As System.Xml.XmlWriter)
    End Sub
    ''' <summary>
    ''' Parses a query-string style text: entries are split on &amp;, each key from its value on =,
    ''' and values are URL-decoded, so + becomes a space. For a=1&amp;b=x%20y&amp;c the result is a
    ''' = 1, b = x y and c = empty. Empty entries, such as the one from an empty string or the
    ''' middle of a=1&amp;&amp;b=2, are skipped. A repeated key keeps its last value, and text after
    ''' a second = in one entry is not kept. s must not be Nothing, since calling Split on Nothing
    ''' throws.
    ''' </summary>
    Public Shared Function Split(ByVal s As String) As Dictionary(Of String, String)
        Dim entries As String() = s.Split("&"c)
        Dim list As New Dictionary(Of String, String)(entries.Length)

        For Each entry As String In entries
            Dim values As String() = entry.Split("="c)

            If values.Length > 1 Then
                Try
                    ' Decoding goes through the current web request. Outside a request
                    ' HttpContext.Current is Nothing, the access throws, and the Catch stores the
                    ' undecoded value, so the same text can parse differently inside and outside a
                    ' request.
                    list(values(0)) = HttpContext.Current.Server.UrlDecode(values(1))
                Catch
                    list(values(0)) = values(1)
                End Try
            ElseIf values(0).Length > 0 Then
                list(values(0)) = String.Empty
            End If
        Next entry

        Return list
    End Function

    ''' <summary>
    ''' Copy constructor used by Clone. It copies every field this class declares except m_paymentId
    ''' and the m_order, m_details and m_detailsString caches, which their getters build again from
    ''' the copied values.
    ''' </summary>
    Public Sub New(ByVal original As CPayment, ByVal target As CDataSrc)
        ' Sets the data source to target, so later saves of the copy go there.
        m_dataSrc = target

        Me.m_productName = original.ProductName
        Me.m_orderProductId = original.OrderProductId
        Me.m_orderCustomerId = original.OrderCustomerId
        Me.m_customerName = original.CustomerName
        Me.m_customerEmail = original.CustomerEmail
        Me.m_orderCreated = original.OrderCreated
        Me.m_paymentOrderId = original.PaymentOrderId
        Me.m_paymentAmountSgd = original.PaymentAmountSgd
        ' The copy keeps the original's creation time rather than a new timestamp.
        Me.m_paymentCreated = original.PaymentCreated
        Me.m_paymentIsOk = original.PaymentIsOk
        Me.m_paymentCode = original.PaymentCode
        Me.m_reminderCount = original.ReminderCount
        Me.m_paymentDetails = original.PaymentDetails
        Me.m_paymentFee = original.PaymentFee
        Me.m_paymentCurrency = original.PaymentCurrency
        Me.m_paymentMemo = original.PaymentMemo
        Me.m_paymentFirstName = original.PaymentFirstName
        Me.m_paymentLastName = original.PaymentLastName
        Me.m_paymentItemName = original.PaymentItemName
        Me.m_paymentTransaction = original.PaymentTransaction
    End Sub

    '
    ' Type-safe classes for joining tables
    '

    Public Class CTotals
        ''' <summary>
        ''' Sums of PaymentAmountSgd and PaymentFee, read from the single row of an aggregate query.
        ''' </summary>
        Public Total As Decimal
        Public Fee As Decimal
        Private Shared SELECT_COLS As String = "SUM(PaymentAmountSgd), SUM(PaymentFee)"

        ''' <summary>
        ''' Total minus Fee, for example 100.50 - 3.25 = 97.25. If either sum is Decimal.MinValue,
        ''' Net returns Decimal.MinValue so the missing value carries through. This also avoids an
        ''' overflow, since subtracting Decimal.MinValue from a positive Total would exceed the
        ''' Decimal range.
        ''' </summary>
        Public ReadOnly Property Net() As Decimal
            Get
                If 0 = Decimal.Compare(Decimal.MinValue, Total) Then
                    Return Decimal.MinValue
                End If

                If 0 = Decimal.Compare(Decimal.MinValue, Fee) Then
                    Return Decimal.MinValue
                End If

                Return Total - Fee
            End Get
        End Property

        ''' <summary>
        ''' The parameter order here is search, customerId, productId, orderId, while BuildWhere
        ''' takes orderId first; the call below maps each argument to its matching parameter.
        ''' Queries always go to CDataSrc.Default and VIEW_NAME.
        ''' </summary>
        Public Sub New(ByVal search As String, ByVal customerId As Integer, _
                        ByVal productId As Integer, ByVal orderId As Integer)
            Dim ds As DataSet = Nothing

            If String.IsNullOrEmpty(search) Then
                ' With empty search the whole view is summed, and the three ids are not applied.
                ' Only a non-empty search brings them into the criteria.
                ds = CDataSrc.Default.SelectAll_Dataset(SELECT_COLS, VIEW_NAME, Nothing)
            Else
                ds = CDataSrc.Default.SelectWhere_Dataset(SELECT_COLS, VIEW_NAME, _
                                                     Nothing, CPayment.BuildWhere(search, orderId, customerId, productId))
            End If

            ' An aggregate query without grouping returns exactly one row, so Rows(0) exists even
            ' when no payment matches; in SQL the sums are then NULL.
            Dim dr As DataRow = ds.Tables(0).Rows(0)

            Total = CAdoData.GetDec(dr, 0)
            Fee = CAdoData.GetDec(dr, 1)
        End Sub
    End Class

    '
    ' Overridden properties
    '
    Public Overrides ReadOnly Property TableName() As String
        Get
            Return TABLE_NAME
        End Get
    End Property

    ''' <summary>
    ''' TableName and ViewName give the base class separate names for the stored table and the
    ''' joined view.
    ''' </summary>
    Protected Overrides ReadOnly Property ViewName() As String
        Get
            Return VIEW_NAME
        End Get
    End Property

    ''' <summary>
    ''' Supplies PaymentId DESC to the base class and to the SelectWhere overload that passes
    ''' OrderByColumns explicitly.
    ''' </summary>
    Protected Overrides ReadOnly Property OrderByColumns() As String
        Get
            Return ORDER_BY_COLS
        End Get
    End Property

#End Region ' Custom Code

#Region "IComparable (Of CPayment)"

    ''' <summary>
    ''' Sorts by descending PaymentId to match ORDER_BY_COLS. For ids 5 and 9, 5.CompareTo(9) is -1,
    ''' negated to 1, so 9 sorts first. other must not be Nothing.
    ''' </summary>
    Public Function CompareTo(ByVal other As CPayment) As Integer Implements System.IComparable(Of CPayment).CompareTo
        Return PaymentId.CompareTo(other.PaymentId) * -1
    End Function

#End Region ' IComparable (Of CPayment)

#Region "Auto-generated code"

#Region "Constructors and InitValues_Auto"

    ''' <summary>
    ''' Called by MakeFrom to build a payment from the current reader record; the DataRow form below
    ''' does the same for dataset rows.
    ''' </summary>
    Protected Sub New(ByVal dataSrc As CDataSrc, ByVal dr As IDataReader)
        MyBase.New(dataSrc, dr)
    End Sub

    Protected Sub New(ByVal dataSrc As CDataSrc, ByVal dr As DataRow)
        MyBase.New(dataSrc, dr)
    End Sub

    ''' <summary>
    ''' Sets the unset markers for the table columns: Integer.MinValue for ids, Decimal.MinValue for
    ''' amounts, DateTime.MinValue for the creation time and empty strings for text. The view-only
    ''' fields and m_reminderCount are not set here.
    ''' </summary>
    Protected Overrides Sub InitValues_Auto()
        m_paymentId = Integer.MinValue
        m_paymentTransaction = String.Empty
        m_paymentOrderId = Integer.MinValue
        m_paymentAmountSgd = Decimal.MinValue
        m_paymentFee = Decimal.MinValue
        m_paymentCurrency = String.Empty
        m_paymentCreated = DateTime.MinValue
        m_paymentIsOk = False
        m_paymentCode = String.Empty
        m_paymentDetails = String.Empty
        m_paymentMemo = String.Empty
        m_paymentFirstName = String.Empty
        m_paymentLastName = String.Empty
        m_paymentItemName = String.Empty
    End Sub

#End Region ' Constructors and InitValues_Auto

#Region "Properties"

#Region "Column-based Properties"

    '
    ' Column-based Properties (Accessors)
    '

    '
    ' Accessor and property for DB column
    '
    Protected Overrides ReadOnly Property InsertPrimaryKey() As Boolean
        Get
            ' Returning False marks PaymentId as a key that this object does not insert itself.
            Return False
        End Get
    End Property

    Protected Overrides ReadOnly Property PrimaryKeyName() As String
        Get
            Return PRIMARY_KEY_NAME
        End Get
    End Property

    Protected Overrides Property PrimaryKeyValue() As Object
        Get
            ' Gives the base class untyped access to m_paymentId.
            Return m_paymentId
        End Get
        Set(ByVal value As Object)
            ' CInt turns Nothing into 0 and throws InvalidCastException for a value that cannot be
            ' converted to a number.
            m_paymentId = CInt(value)
        End Set
    End Property

    '
    ' Accessor and property for DB column
    '
    Public ReadOnly Property PaymentId() As Int32
        Get
            ' Read-only to callers. m_paymentId is assigned only in InitValues_Auto,
            ' PrimaryKeyValue and the ReadColumns overloads.
            Return m_paymentId
        End Get
    End Property

    Public Property PaymentTransaction() As String
        Get
            Return m_paymentTransaction
        End Get
        Set(ByVal value As String)
            m_paymentTransaction = value
        End Set
    End Property

    Public Property PaymentOrderId() As Int32
        Get
            Return m_paymentOrderId
        End Get
        Set(ByVal value As Int32)
            ' Setting the id directly does not clear m_order, so an Order already loaded stays
            ' until the Order setter replaces it.
            m_paymentOrderId = value
        End Set
    End Property

    Public Property PaymentAmountSgd() As Decimal
        Get
            Return m_paymentAmountSgd
        End Get
        Set(ByVal value As Decimal)
            m_paymentAmountSgd = value
        End Set
    End Property

    Public Property PaymentFee() As Decimal
        Get
            Return m_paymentFee
        End Get
        Set(ByVal value As Decimal)
            m_paymentFee = value
        End Set
    End Property

    Public Property PaymentCurrency() As String
        Get
            Return m_paymentCurrency
        End Get
        Set(ByVal value As String)
            m_paymentCurrency = value
        End Set
    End Property

    Public Property PaymentCreated() As DateTime
        Get
            Return m_paymentCreated
        End Get
        Set(ByVal value As DateTime)
            m_paymentCreated = value
        End Set
    End Property

    Public Property PaymentIsOk() As Boolean
        Get
            Return m_paymentIsOk
        End Get
        Set(ByVal value As Boolean)
            m_paymentIsOk = value
        End Set
    End Property

    Public Property PaymentCode() As String
        Get
            Return m_paymentCode
        End Get
        Set(ByVal value As String)
            m_paymentCode = value
        End Set
    End Property

    Public Property PaymentDetails() As String
        Get
            Return m_paymentDetails
        End Get
        Set(ByVal value As String)
            ' Assigning here does not refresh Details or DetailsString once they have been read.
            m_paymentDetails = value
        End Set
    End Property

    Public Property PaymentMemo() As String
        Get
            Return m_paymentMemo
        End Get
        Set(ByVal value As String)
            m_paymentMemo = value
        End Set
    End Property

    Public Property PaymentFirstName() As String
        Get
            Return m_paymentFirstName
        End Get
        Set(ByVal value As String)
            m_paymentFirstName = value
        End Set
    End Property

    Public Property PaymentLastName() As String
        Get
            Return m_paymentLastName
        End Get
        Set(ByVal value As String)
            m_paymentLastName = value
        End Set
    End Property


    Public Property PaymentItemName() As String
        Get
            Return m_paymentItemName
        End Get
        Set(ByVal value As String)
            m_paymentItemName = value
        End Set
    End Property

#End Region ' Column-based Properties

    '
    ' Accessors and properties for custom columns
    '

#Region "Custom Column-based Properties"
    'should all be embedded

    Public ReadOnly Property ProductName() As String
        Get
            ' The custom properties are read-only. Their values come only from ReadColumns or the
            ' copy constructor, and ColumnNameValues never writes them back.
            Return m_productName
        End Get
    End Property

    ' also needed for creating new orders
    Public ReadOnly Property OrderProductId() As Int32
        Get
            Return m_orderProductId
        End Get
    End Property

    Public ReadOnly Property OrderCustomerId() As Int32
        Get
            Return m_orderCustomerId
        End Get
    End Property

    Public ReadOnly Property CustomerName() As String
        Get
            Return m_customerName
        End Get
    End Property

    Public ReadOnly Property CustomerEmail() As String
        Get
            Return m_customerEmail
        End Get
    End Property

    Public ReadOnly Property OrderCreated() As DateTime
        Get
            Return m_orderCreated
        End Get
    End Property

    Public ReadOnly Property ReminderCount() As Int32
        Get
            Return m_reminderCount
        End Get
    End Property


#End Region ' custom columns

#End Region ' Properties

#Region "Methods"

    ' note: "CreateCopy" doesn't work since we cannot instantiate
    ' new objects from a plain CBase pointer

#Region "Abstract Factory Pattern methods"

#Region "MakeFrom"
    '
    ' Used by Clone()
    '

    Protected Overrides Function MakeFrom(ByVal row As DataRow) As CBase
        ' Each row or reader record becomes a CPayment that shares this object's DataSrc.
        Return New CPayment(DataSrc, row)
    End Function

    Protected Overrides Function MakeFrom(ByVal dr As IDataReader) As CBase
        Return New CPayment(DataSrc, dr)
    End Function

#End Region ' MakeFrom

#Region "MakeList"

    ''' <summary>
    ''' Every DirectCast to CPaymentList in this class matches the list type these overrides return.
    ''' </summary>
    Protected Overrides Function MakeList() As System.Collections.IList
        Return New CPaymentList
    End Function

    Protected Overrides Function MakeList(ByVal capacity As Int32) As System.Collections.IList
        Return New CPaymentList(capacity)
    End Function

#End Region ' MakeList

#Region "ReadColumns"

    ''' <summary>
    ''' Reads the view columns, then the table columns, by name from the current record. The DataRow
    ''' overload repeats the same list, and the two must stay identical.
    ''' </summary>
    Protected Overrides Sub ReadColumns(ByVal dr As IDataReader)
        m_productName = CAdoData.GetStr(dr, "ProductName")
        m_orderProductId = CAdoData.GetInt(dr, "OrderProductId")
        m_orderCustomerId = CAdoData.GetInt(dr, "OrderCustomerId")
        m_customerName = CAdoData.GetStr(dr, "CustomerName")
        m_customerEmail = CAdoData.GetStr(dr, "CustomerEmail")
        m_orderCreated = CAdoData.GetDate(dr, "OrderCreated")


        m_paymentId = CAdoData.GetInt(dr, PRIMARY_KEY_NAME)
        m_paymentOrderId = CAdoData.GetInt(dr, "PaymentOrderId")
        m_paymentAmountSgd = CAdoData.GetDec(dr, "PaymentAmountSgd")
        m_paymentCreated = CAdoData.GetDate(dr, "PaymentCreated")
        m_paymentIsOk = CAdoData.GetBool(dr, "PaymentIsOk")
        m_paymentCode = CAdoData.GetStr(dr, "PaymentCode")
        m_reminderCount = CAdoData.GetInt(dr, "ReminderCount")
        m_paymentDetails = CAdoData.GetStr(dr, "PaymentDetails")
        m_paymentFee = CAdoData.GetDec(dr, "PaymentFee")
        m_paymentCurrency = CAdoData.GetStr(dr, "PaymentCurrency")
        m_paymentMemo = CAdoData.GetStr(dr, "PaymentMemo")
        m_paymentFirstName = CAdoData.GetStr(dr, "PaymentFirstName")
        m_paymentLastName = CAdoData.GetStr(dr, "PaymentLastName")
        m_paymentItemName = CAdoData.GetStr(dr, "PaymentItemName")
        m_paymentTransaction = CAdoData.GetStr(dr, "PaymentTransaction")
    End Sub

    ''' <summary>
    ''' Same mapping as the reader overload, for rows of a DataSet.
    ''' </summary>
    Protected Overrides Sub ReadColumns(ByVal dr As DataRow)
        m_productName = CAdoData.GetStr(dr, "ProductName")
        m_orderProductId = CAdoData.GetInt(dr, "OrderProductId")
        m_orderCustomerId = CAdoData.GetInt(dr, "OrderCustomerId")
        m_customerName = CAdoData.GetStr(dr, "CustomerName")
        m_customerEmail = CAdoData.GetStr(dr, "CustomerEmail")
        m_orderCreated = CAdoData.GetDate(dr, "OrderCreated")


        m_paymentId = CAdoData.GetInt(dr, PRIMARY_KEY_NAME)
        m_paymentOrderId = CAdoData.GetInt(dr, "PaymentOrderId")
        m_paymentAmountSgd = CAdoData.GetDec(dr, "PaymentAmountSgd")
        m_paymentCreated = CAdoData.GetDate(dr, "PaymentCreated")
        m_paymentIsOk = CAdoData.GetBool(dr, "PaymentIsOk")
        m_paymentCode = CAdoData.GetStr(dr, "PaymentCode")
        m_reminderCount = CAdoData.GetInt(dr, "ReminderCount")
        m_paymentDetails = CAdoData.GetStr(dr, "PaymentDetails")
        m_paymentFee = CAdoData.GetDec(dr, "PaymentFee")
        m_paymentCurrency = CAdoData.GetStr(dr, "PaymentCurrency")
        m_paymentMemo = CAdoData.GetStr(dr, "PaymentMemo")
        m_paymentFirstName = CAdoData.GetStr(dr, "PaymentFirstName")
        m_paymentLastName = CAdoData.GetStr(dr, "PaymentLastName")
        m_paymentItemName = CAdoData.GetStr(dr, "PaymentItemName")
        m_paymentTransaction = CAdoData.GetStr(dr, "PaymentTransaction")
    End Sub

#End Region ' ReadColumns

#End Region ' Abstract Factory Pattern methods

#Region "ColumnNameValues (used to build SQL queries)"

    ''' <summary>
    ''' Lists only the fourteen table columns, each passed through CBaseCommon.NullVal. View columns
    ''' such as ProductName and ReminderCount are read but never written from here.
    ''' </summary>
    Protected Overrides Function ColumnNameValues() As CNameValueList
        Dim values As New CNameValueList

        values.Add(PRIMARY_KEY_NAME, CBaseCommon.NullVal(m_paymentId))
        values.Add("PaymentTransaction", CBaseCommon.NullVal(m_paymentTransaction))
        values.Add("PaymentOrderId", CBaseCommon.NullVal(m_paymentOrderId))
        values.Add("PaymentAmountSgd", CBaseCommon.NullVal(m_paymentAmountSgd))
        values.Add("PaymentFee", CBaseCommon.NullVal(m_paymentFee))
        values.Add("PaymentCurrency", CBaseCommon.NullVal(m_paymentCurrency))
        values.Add("PaymentCreated", CBaseCommon.NullVal(m_paymentCreated))
        values.Add("PaymentIsOk", CBaseCommon.NullVal(m_paymentIsOk))
        values.Add("PaymentCode", CBaseCommon.NullVal(m_paymentCode))
        values.Add("PaymentDetails", CBaseCommon.NullVal(m_paymentDetails))
        values.Add("PaymentMemo", CBaseCommon.NullVal(m_paymentMemo))
        values.Add("PaymentFirstName", CBaseCommon.NullVal(m_paymentFirstName))
        values.Add("PaymentLastName", CBaseCommon.NullVal(m_paymentLastName))
        values.Add("PaymentItemName", CBaseCommon.NullVal(m_paymentItemName))

        Return values
    End Function

#End Region ' ColumnNameValues (used to build SQL queries)

#Region "SelectAll"

    '
    ' Selects all entries in the table/view.
    '
    ' Overload #1
    '
    Public Shadows Function SelectAll() As CPaymentList
        ' Shadows the base SelectAll so callers get the typed list without casting.
        Return DirectCast(MyBase.SelectAll, CPaymentList)
    End Function

    '
    ' Selects all entries in the table/view.
    '
    ' Overload #2
    '
    Public Shadows Function SelectAll(ByVal orderBy As String) As CPaymentList
        Return DirectCast(MyBase.SelectAll(orderBy), CPaymentList)
    End Function

#End Region ' SelectAll

#Region "SelectWhere"

    Public Overloads Function SelectWhere(ByVal colName As String, ByVal sign As ESign, ByVal colValue As Object) As CPaymentList
        Return DirectCast(MyBase.SelectWhere(colName, sign, colValue), CPaymentList)
    End Function

    Public Overloads Function SelectWhere(ByVal where As CCriteria) As CPaymentList
        Return DirectCast(MyBase.SelectWhere(where), CPaymentList)
    End Function

    Public Overloads Function SelectWhere(ByVal where As CCriteriaList) As CPaymentList
        Return DirectCast(MyBase.SelectWhere(where), CPaymentList)
    End Function
    Public Overloads Function SelectWhere(ByVal where As CCriteriaList, ByVal tableNameOrJoinExpression As String) As CPaymentList
        ' Passes OrderByColumns, so searches on a join or view still come back newest first.
        Return DirectCast(MyBase.SelectWhere(where, tableNameOrJoinExpression, OrderByColumns), CPaymentList)
    End Function

    Public Overloads Function SelectWhere(ByVal where As CCriteriaList, _
                                        ByVal tableNameOrJoinExpression As String, ByVal orderBy As String) As CPaymentList
        Return DirectCast(MyBase.SelectWhere(where, tableNameOrJoinExpression, orderBy), CPaymentList)
    End Function

#Region "TO BE DEPRECATED"

    <Obsolete("Arbitrary where-clause is not necessary portable or safe from sql injection attacks. Consider using the parameterised query interfaces")> _
    Public Overloads Function SelectWhere(ByVal unsafeWhereClause As String) As CPaymentList
        Return DirectCast(MyBase.SelectWhere(unsafeWhereClause), CPaymentList)
    End Function

#End Region ' deprecate

    ''' <summary>
    ''' Returns a CPaymentList even though it selects by a single id.
    ''' </summary>
    Public Overloads Function SelectById(ByVal paymentId As Int32) As CPaymentList
        Return DirectCast(MyBase.SelectById(paymentId), CPaymentList)
    End Function

    Public Overloads Function SelectByIds(ByVal ids As List(Of Int32)) As CPaymentList
        Return DirectCast(MyBase.SelectByIds(ids), CPaymentList)
    End Function

    ' Selects all entries in the table/view.
    Public Shadows Function SelectAll(ByVal pi As CPagingInfo) As CPaymentList
        ' Paged form; the CPagingInfo sets which slice of rows comes back.
        Return DirectCast(MyBase.SelectAll(pi), CPaymentList)
    End Function
    Public Overloads Function SelectWhere(ByVal pi As CPagingInfo, ByVal colName As String, ByVal sign As ESign, ByVal colValue As Object) As CPaymentList
        Return DirectCast(MyBase.SelectWhere(pi, colName, sign, colValue), CPaymentList)
    End Function
    Public Overloads Function SelectWhere(ByVal pi As CPagingInfo, ByVal criteria As CCriteria) As CPaymentList
        Return DirectCast(MyBase.SelectWhere(pi, criteria), CPaymentList)
    End Function
    Public Overloads Function SelectWhere(ByVal pi As CPagingInfo, ByVal criteria As CCriteriaList) As CPaymentList
        Return DirectCast(MyBase.SelectWhere(pi, criteria), CPaymentList)
    End Function

    Public Overloads Function SelectWhere(ByVal pi As CPagingInfo, ByVal criteria As CCriteriaList, _
            ByVal tableViewOrJoinExpr As String) As CPaymentList
        Return DirectCast(MyBase.SelectWhere(pi, criteria, tableViewOrJoinExpr), CPaymentList)
    End Function
    Public Overloads Function SelectByIds(ByVal pi As CPagingInfo, ByVal ids As List(Of Int32)) As CPaymentList
        Return DirectCast(MyBase.SelectByIds(pi, ids), CPaymentList)
    End Function

#End Region

#Region "Methods with tx"

    '
    ' Selects all entries in the table/view.
    '
    ' Overload #1
    '
    Public Shadows Function SelectAll(ByVal tx As System.Data.IDbTransaction) As CPaymentList
        ' The transaction overloads mirror the ones above but run on tx.
        Return DirectCast(MyBase.SelectAll(tx), CPaymentList)
    End Function

    '
    ' Selects all entries in the table/view.
    '
    ' Overload #2
    '
    Public Shadows Function SelectAll(ByVal orderBy As String, ByVal tx As System.Data.IDbTransaction) As CPaymentList
        Return DirectCast(MyBase.SelectAll(orderBy, tx), CPaymentList)
    End Function

#Region "SelectWhere (with tx)"

    Public Overloads Function SelectWhere(ByVal columnName As String, ByVal columnValue As Object, _
                                        ByVal tx As System.Data.IDbTransaction) As CPaymentList
        ' Equality match on columnName, run on tx.
        Return DirectCast(MyBase.SelectWhere(columnName, columnValue, tx), CPaymentList)
    End Function

    Public Overloads Function SelectWhere(ByVal columnName As String, ByVal sign As ESign, ByVal columnValue As Object, _
                                        ByVal tx As System.Data.IDbTransaction) As CPaymentList
        Return DirectCast(MyBase.SelectWhere(columnName, sign, columnValue, tx), CPaymentList)
    End Function

    Public Overloads Function SelectWhere(ByVal criteria As CCriteria, ByVal tx As System.Data.IDbTransaction) As CPaymentList
        Return DirectCast(MyBase.SelectWhere(criteria, tx), CPaymentList)
    End Function

    Public Overloads Function SelectWhere(ByVal criteria As CCriteriaList, ByVal tx As System.Data.IDbTransaction) As CPaymentList
        Return DirectCast(MyBase.SelectWhere(criteria, tx), CPaymentList)
    End Function

    '
    ' Reads a record from the table/view
    '
    ' Overload #3
    '
    Public Overloads Function SelectWhere(ByVal criteria As CCriteriaList, _
                                        ByVal tableOrJoin As String, ByVal tx As System.Data.IDbTransaction) As CPaymentList
        Return DirectCast(MyBase.SelectWhere(criteria, tableOrJoin, tx), CPaymentList)
    End Function

    '
    ' Reads a record from the table/view
    '
    ' Overload #4
    '
    Public Overloads Function SelectWhere(ByVal criteria As CCriteriaList, _
                    ByVal tableOrJoin As String, ByVal orderBy As String, ByVal tx As System.Data.IDbTransaction) As CPaymentList
        Return DirectCast(MyBase.SelectWhere(criteria, tableOrJoin, orderBy, tx), CPaymentList)
    End Function

#End Region ' SelectWhere (with tx)

    Public Overloads Function SelectById(ByVal paymentId As Int32, ByVal tx As System.Data.IDbTransaction) As CPaymentList
        Return DirectCast(MyBase.SelectById(paymentId, tx), CPaymentList)
    End Function

    Public Overloads Function SelectByIds(ByVal ids As List(Of Int32), ByVal tx As System.Data.IDbTransaction) As CPaymentList
        Return DirectCast(MyBase.SelectByIds(ids, tx), CPaymentList)
    End Function


#End Region ' Methods with tx

#Region "MakeList"

    '
    ' Makes a list from a stored proc.
    '
    ' Overload #1
    '
    Public Overloads Function MakeList(ByVal storedProcName As String, ByVal txOrNull As System.Data.IDbTransaction) As CPaymentList
        ' Builds payments from a stored procedure's result; the overloads differ only in how
        ' parameters are supplied.
        Return DirectCast(MyBase.MakeList(storedProcName, txOrNull), CPaymentList)
    End Function

    '
    ' Makes a list from a stored proc.
    '
    ' Overload #2
    '
    Public Overloads Function MakeList(ByVal storedProcName As String, ByVal params() As Object, _
                                     ByVal txOrNull As System.Data.IDbTransaction) As CPaymentList
        Return DirectCast(MyBase.MakeList(storedProcName, params, txOrNull), CPaymentList)
    End Function

    '
    ' Makes a list from a stored proc.
    '
    ' Overload #3
    '
    Public Overloads Function MakeList(ByVal storedProcName As String, ByVal params As CNameValueList, _
                                     ByVal txOrNull As System.Data.IDbTransaction) As CPaymentList
        Return DirectCast(MyBase.MakeList(storedProcName, params, txOrNull), CPaymentList)
    End Function

    '
    ' Makes a list from a stored proc with one column returned from database
    '
    ' Overload #4
    '
    Public Overloads Function MakeList(ByVal storedProcName As String, ByVal params As List(Of Object), _
                                     ByVal txOrNull As System.Data.IDbTransaction) As CPaymentList
        Return DirectCast(MyBase.MakeList(storedProcName, params, txOrNull), CPaymentList)
    End Function

    '
    ' Makes a list from a stored proc with one column returned from database
    '
    ' Overload #5
    '
    Public Overloads Function MakeList(ByVal storedProcName As String, ByVal param1 As Int32, _
                                     ByVal txOrNull As System.Data.IDbTransaction) As CPaymentList
        Return DirectCast(MyBase.MakeList(storedProcName, param1, txOrNull), CPaymentList)
    End Function

    '
    ' Makes a list from a stored proc with one column returned from database
    '
    ' Overload #6
    '
    Public Overloads Function MakeList(ByVal storedProcName As String, ByVal param1 As String, _
                                     ByVal txOrNull As System.Data.IDbTransaction) As CPaymentList
        Return DirectCast(MyBase.MakeList(storedProcName, param1, txOrNull), CPaymentList)
    End Function


#End Region ' MakeList

#Region "MakeList (from dataset or reader)"

    ''' <summary>
    ''' Protected conversions from a DataSet, DataTable, rows, reader or gzip bytes into a typed
    ''' list.
    ''' </summary>
    Protected Overloads Function MakeList(ByVal ds As DataSet) As CPaymentList
        Return DirectCast(MyBase.MakeList(ds), CPaymentList)
    End Function

    Protected Overloads Function MakeList(ByVal dt As DataTable) As CPaymentList
        Return DirectCast(MyBase.MakeList(dt), CPaymentList)
    End Function

    Protected Overloads Function MakeList(ByVal rows As DataRowCollection) As CPaymentList
        Return DirectCast(MyBase.MakeList(rows), CPaymentList)
    End Function

    Protected Overloads Function MakeList(ByVal dr As IDataReader) As CPaymentList
        Return DirectCast(MyBase.MakeList(dr), CPaymentList)
    End Function

    Protected Overloads Function MakeList(ByVal drOrDs As Object) As CPaymentList
        Return DirectCast(MyBase.MakeList(drOrDs), CPaymentList)
    End Function

    Protected Overloads Function MakeList(ByVal gzip() As Byte) As CPaymentList
        Return DirectCast(MyBase.MakeList(gzip), CPaymentList)
    End Function

#End Region ' MakeList (from DataSet or DataReader)

#End Region ' Methods

#Region " Convenience Functions "

    ''' <summary>
    ''' Filters on a single table column. Unlike SelectSearch, these do not pass JOIN_ORDER.
    ''' </summary>
    Public Function SelectByOrderId(ByVal paymentOrderId As Int32) As CPaymentList
        Return SelectWhere(New CCriteriaList("PaymentOrderId", paymentOrderId))
    End Function

    Public Function SelectByIsOk(ByVal paymentIsOk As Boolean) As CPaymentList
        Return SelectWhere(New CCriteriaList("PaymentIsOk", paymentIsOk))
    End Function


    Public Function SelectByOrderId(ByVal pi As CPagingInfo, ByVal paymentOrderId As Int32) As CPaymentList
        Return SelectWhere(pi, New CCriteriaList("PaymentOrderId", paymentOrderId))
    End Function
    Public Function SelectByIsOk(ByVal pi As CPagingInfo, ByVal paymentIsOk As Boolean) As CPaymentList
        Return SelectWhere(pi, New CCriteriaList("PaymentIsOk", paymentIsOk))
    End Function

    ''' <summary>
    ''' Counts matching rows without loading them as objects.
    ''' </summary>
    Public Function SelectCountByOrderId(ByVal paymentOrderId As Int32) As Integer
        Return SelectCount(New CCriteriaList("PaymentOrderId", paymentOrderId))
    End Function
    Public Function SelectCountByIsOk(ByVal paymentIsOk As Boolean) As Integer
        Return SelectCount(New CCriteriaList("PaymentIsOk", paymentIsOk))
    End Function

#Region " Convenience Methods with Tx"

    ''' <summary>
    ''' Transaction forms of the filters above.
    ''' </summary>
    Public Function SelectByOrderId(ByVal paymentOrderId As Int32, ByVal tx As System.Data.IDbTransaction) As CPaymentList
        Return SelectWhere(New CCriteriaList("PaymentOrderId", paymentOrderId), tx)
    End Function
    Public Function SelectByIsOk(ByVal paymentIsOk As Boolean, ByVal tx As System.Data.IDbTransaction) As CPaymentList
        Return SelectWhere(New CCriteriaList("PaymentIsOk", paymentIsOk), tx)
    End Function

#End Region ' Convenience Methods with Tx

#End Region ' Convenience Functions

#Region "Custom XML storage routine"

    ''' <summary>
    ''' Writes the same fourteen table columns as ColumnNameValues through the base Store helper,
    ''' taking values from the public properties. View-only fields are not written.
    ''' </summary>
    Protected Overrides Sub ToXml_Autogenerated(ByVal w As System.Xml.XmlWriter)
        Store(w, PRIMARY_KEY_NAME, PaymentId)
        Store(w, "PaymentTransaction", PaymentTransaction)
        Store(w, "PaymentOrderId", PaymentOrderId)
        Store(w, "PaymentAmountSgd", PaymentAmountSgd)
        Store(w, "PaymentFee", PaymentFee)
        Store(w, "PaymentCurrency", PaymentCurrency)
        Store(w, "PaymentCreated", PaymentCreated)
        Store(w, "PaymentIsOk", PaymentIsOk)
        Store(w, "PaymentCode", PaymentCode)
        Store(w, "PaymentDetails", PaymentDetails)
        Store(w, "PaymentMemo", PaymentMemo)
        Store(w, "PaymentFirstName", PaymentFirstName)
        Store(w, "PaymentLastName", PaymentLastName)
        Store(w, "PaymentItemName", PaymentItemName)
    End Sub

#End Region ' Custom XML storage routine

#End Region ' Auto-generated code

End Class
