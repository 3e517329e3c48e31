' Extends an order record with a lazily loaded customer, lazily loaded reminder and payment lists,
' search and sales-total queries, cloning, and a create-and-email path for download orders. Every
' search overload sends its arguments through BuildWhere, which combines a text match on id,
' product name, customer name or email with optional product, customer and paid filters.
' Int32.MinValue for an id and a null isPaid mean "do not filter". Delete with a transaction
' removes reminders and payments before the order row. Create checks its input, finds or creates
' the customer, saves the order, then mails a link, logging mail failures rather than raising
' them.
#Region " Imports "
Imports System.Xml
Imports Framework
Imports SchemaAudit
#End Region

<Serializable(), CLSCompliant(True)> _
Partial Public Class COrder
    Inherits CBaseDynamic

#Region " Extensions "

    ''' <summary>
    ''' Join of the order table to the customer table on OrderCustomerId = CustomerId, built once
    ''' from TABLE_NAME when the type is initialised.
    ''' </summary>
    Public Shared JOIN_USER As String = TABLE_NAME & " INNER JOIN " & "tblSyravia_Customers" & " ON OrderCustomerId=CustomerId"


#Region " Lookup Entities "

    Public Property Product() As CProduct
        Get
            ' Reads the product from the cache by the current id on every call, so nothing is held
            ' on the order itself.
            Return CProduct.Cache.GetById(OrderProductId)
        End Get
        Set(ByVal value As CProduct)
            ' Copies the product's current price into the historical price, so the order keeps the
            ' price at the time of assignment even if the product price changes later.
            m_orderProductId = value.ProductId
            m_orderPriceHistorical = value.ProductPrice
            m_productName = value.ProductName
        End Set
    End Property

    ''' <summary>
    ''' Not serialised, so a deserialised order reloads its customer on first access.
    ''' </summary>
    <System.NonSerialized()> _
    Private m_Customer As CCustomer

    Public Property Customer() As CCustomer
        Get
            ' Double-checked lock: the outer test skips locking once the customer is loaded, and
            ' the inner test stops a thread that waited on the lock from loading it a second time.
            If IsNothing(m_Customer) Then
                SyncLock Me ' lock and check
                    If IsNothing(m_Customer) Then
                        m_Customer = New CCustomer(OrderCustomerId)
                    End If
                End SyncLock
            End If
            Return m_Customer
        End Get
        Set(ByVal _value As CCustomer)
            m_Customer = _value
            If Not IsNothing(_value) Then
                ' Keeps the id and the copied email and name in step with the assigned customer,
                ' so the view columns match without a reload.
                m_orderCustomerId = _value.CustomerId
                m_customerEmail = _value.CustomerEmail
                m_customerName = _value.CustomerName

            Else
                ' Clearing the customer sets the id to Int32.MinValue, the same value BuildWhere
                ' treats as "no customer filter"; the copied email and name are left as they were.
                m_orderCustomerId = Int32.MinValue
            End If

        End Set
    End Property

#End Region

#Region " Children "

    <System.NonSerialized()> _
    Private m_reminders As CReminderList


    Public Property Reminders() As CReminderList
        Get
            If IsNothing(m_reminders) Then
                SyncLock Me ' lock and check
                    If IsNothing(m_reminders) Then
                        ' Loaded once by OrderId and given a back-reference to this order; later
                        ' reads return the same list.
                        m_reminders = (New CReminder(DataSrc)).SelectByOrderId(OrderId)
                        m_reminders.Order = Me
                    End If
                End SyncLock
            End If
            Return m_reminders
        End Get
        Set(ByVal _value As CReminderList)
            m_reminders = _value
            ' The back-reference is set only for a non-null list; assigning Nothing makes the next
            ' read query again.
            If Not IsNothing(_value) Then m_reminders.Order = Me
        End Set
    End Property

    ''' <summary>
    ''' Always queries inside the given transaction and neither reads nor fills the cached list, so
    ''' Delete sees the rows as they stand in that transaction.
    ''' </summary>
    Friend Function Reminders_(ByVal tx As IDbTransaction) As CReminderList
        Return (New CReminder(DataSrc)).SelectByOrderId(OrderId, tx)
    End Function

    ' public, transaction-less accessor
    Public Function RemindersCount() As Integer
        ' Uses the loaded list's count when one exists, avoiding a query; otherwise runs a count
        ' query. A loaded list that was changed in memory can therefore give a different count
        ' from the database.
        If Not IsNothing(m_reminders) Then Return m_reminders.Count
        Return (New CReminder(DataSrc)).SelectCountByOrderId(OrderId)
    End Function

    <System.NonSerialized()> _
     Private m_payments As CPaymentList

    Public Property Payments() As CPaymentList
        Get
            If IsNothing(m_payments) Then
                SyncLock Me ' lock and check
                    If IsNothing(m_payments) Then
                        m_payments = (New CPayment(DataSrc)).SelectByOrderId(OrderId)
                        m_payments.Order = Me
                    End If
                End SyncLock
            End If
            Return m_payments
        End Get
        Set(ByVal _value As CPaymentList)
            m_payments = _value
            If Not IsNothing(_value) Then m_payments.Order = Me
        End Set
    End Property

    Friend Function Payments_(ByVal tx As IDbTransaction) As CPaymentList
        Return (New CPayment(DataSrc)).SelectByOrderId(OrderId, tx)
    End Function

    ' public, query
    Public Function PaymentsCount() As Integer
        ' Same rule as RemindersCount: the cached list wins over a count query.
        If Not IsNothing(m_payments) Then Return m_payments.Count
        Return (New CPayment(DataSrc)).SelectCountByOrderId(OrderId)
    End Function

#End Region

#End Region

#Region " Segment "

    ''' <summary>
    ''' Without a transaction the whole order is passed to BulkDelete; with one, the children are
    ''' removed first and then the row itself.
    ''' </summary>
    Public Overrides Sub Delete(ByVal txOrNull As IDbTransaction)
        If txOrNull Is Nothing Then
            BulkDelete(Me)
        Else
            ' Reminders and payments are deleted before the order, so no child row is left
            ' pointing at a removed order within the transaction.
            Reminders_(txOrNull).DeleteAll(txOrNull)
            Payments_(txOrNull).DeleteAll(txOrNull)
            MyBase.Delete(txOrNull)
        End If
    End Sub

    Public Function SelectByCustomerIds(ByVal CustomerIds As List(Of Integer)) As COrderList
        ' One In criterion over the whole id list, giving orders for any of the listed customers.
        Return SelectWhere(New CCriteriaList("OrderCustomerId", ESign.In_, CustomerIds))
    End Function

    Public Function SalesPaidForProduct(ByVal productId As Integer) As Decimal
        Dim criteria As New CCriteriaList(2)
        criteria.Add("OrderProductId", productId)
        criteria.Add("OrderIsPaid", True)
        ' Sums historical prices over orders for the product that are marked paid.
        Return SelectSum("OrderPriceHistorical", Nothing, criteria)
    End Function

    Public Function SalesValueForProduct(ByVal productId As Integer) As Decimal
        ' Same sum without the paid filter, so unpaid orders count too.
        Return SelectSum("OrderPriceHistorical", Nothing, New CCriteriaList("OrderProductId", productId))
    End Function

    Public Function SalesPaidForCustomer(ByVal customerId As Integer) As Decimal
        Dim criteria As New CCriteriaList(2)
        criteria.Add("OrderCustomerId", customerId)
        criteria.Add("OrderIsPaid", True)
        Return SelectSum("OrderPriceHistorical", Nothing, criteria)
    End Function

#Region " Search "

    Public Function SelectSearch(ByVal nameOrId As String, ByVal productId As Integer, ByVal CustomerId As Integer, ByVal isPaid As Nullable(Of Boolean)) As COrderList
        Return SelectWhere(BuildWhere(nameOrId, productId, CustomerId, isPaid))
    End Function

    Public Function SelectSearch(ByVal pi As CPagingInfo, ByVal nameOrId As String, ByVal productId As Integer, ByVal CustomerId As Integer, ByVal isPaid As Nullable(Of Boolean)) As COrderList
        Return SelectWhere(pi, BuildWhere(nameOrId, productId, CustomerId, isPaid))
    End Function

    Public Function SelectSearch(ByVal nameOrId As String, ByVal productId As Integer, ByVal CustomerId As Integer, ByVal isPaid As Nullable(Of Boolean), ByVal tx As IDbTransaction) As COrderList
        Return SelectWhere(BuildWhere(nameOrId, productId, CustomerId, isPaid), tx)
    End Function

    Public Overloads Function SelectCount(ByVal nameOrId As String, ByVal productId As Integer, ByVal CustomerId As Integer, ByVal isPaid As Nullable(Of Boolean)) As Integer
        Return SelectCount(BuildWhere(nameOrId, productId, CustomerId, isPaid))
    End Function

    Public Function SelectSearch_Dataset(ByVal nameOrId As String, ByVal productId As Integer, ByVal CustomerId As Integer, ByVal isPaid As Nullable(Of Boolean)) As DataSet
        Return SelectWhere_Dataset(BuildWhere(nameOrId, productId, CustomerId, isPaid))
    End Function

    Public Function SelectTotalValue(ByVal nameOrId As String, ByVal productId As Integer, ByVal CustomerId As Integer) As Decimal
        ' Passes Nothing for isPaid, so the total covers paid and unpaid orders that match the
        ' other filters.
        Return SelectSum("OrderPriceHistorical", Nothing, BuildWhere(nameOrId, productId, CustomerId, Nothing))
    End Function


    Public Function SelectTotalPaid(ByVal nameOrId As String, ByVal productId As Integer, ByVal CustomerId As Integer) As Decimal
        ' Sums the PaidAmount view column instead of the order price; SelectTotalNet does the same
        ' with PaidNet.
        Return SelectSum("PaidAmount", Nothing, BuildWhere(nameOrId, productId, CustomerId, Nothing))
    End Function

    Public Function SelectTotalNet(ByVal nameOrId As String, ByVal productId As Integer, ByVal CustomerId As Integer) As Decimal
        Return SelectSum("PaidNet", Nothing, BuildWhere(nameOrId, productId, CustomerId, Nothing))
    End Function

    Private Function BuildWhere(ByVal nameOrId As String) As CCriteriaList

        Dim where As New CCriteriaList

        ' 1. ID or name or email
        If Not String.IsNullOrEmpty(nameOrId) Then
            ' An Or group, so a row matches if any one of its terms matches.
            Dim group As New CCriteriaGroup(EBoolOperator.Or_)
            Dim id As Integer
            ' Numeric text also tries the primary key; for "42", order 42 matches, as does any
            ' name or email containing "42".
            If Integer.TryParse(nameOrId, id) Then group.Add(PRIMARY_KEY_NAME, id)
            Dim s As String = "%" & nameOrId & "%"
            group.Add("ProductName", ESign.Like, s)
            group.Add("CustomerName", ESign.Like, s)
            group.Add("CustomerEmail", ESign.Like, s)
            ' The group holds at least the three Like terms at this point, so it is added whenever
            ' the text is non-empty.
            If group.Group.Count > 0 Then where.Add(group)
        End If

        Return where
    End Function

    ''' <summary>
    ''' Starts from the text criteria and adds each other filter only when it is given; omitted
    ''' filters leave the criteria list unchanged.
    ''' </summary>
    Private Function BuildWhere(ByVal nameOrId As String, ByVal productId As Integer, ByVal CustomerId As Integer, ByVal isPaid As Nullable(Of Boolean)) As CCriteriaList
        Dim where As CCriteriaList = BuildWhere(nameOrId)

        ' 2. Other fields
        If (Int32.MinValue <> productId) Then where.Add("OrderProductId", productId)
        If (Int32.MinValue <> CustomerId) Then where.Add("OrderCustomerId", CustomerId)
        ' A null isPaid adds nothing, so both paid and unpaid orders match.
        If isPaid.HasValue Then where.Add("OrderIsPaid", isPaid)

        Return where
    End Function

#End Region

#End Region

#Region " Other "

    ''' <summary>
    ''' Builds the copy through the copy constructor for the target data source, then saves it with
    ''' the optional transaction. Reminders and payments are not copied.
    ''' </summary>
    Public Function Clone(ByVal target As CDataSrc, ByVal txOrNull As IDbTransaction) As COrder

        ' clone order as a new one
        Dim copy As New COrder(Me, target)
        copy.Save(txOrNull)

        Return copy

    End Function

#End Region

#Region " Serialising "

    ''' <summary>
    ''' Writes no extra XML beyond the base serialisation.
    ''' </summary>
    Protected Overrides Sub ToXml_Custom(ByVal w As System.Xml.XmlWriter)
    End Sub

#End Region

#Region " DownLoad Orders "

    ' create 
    Public Shared Function Create(ByVal productId As Integer, ByVal email As String, ByVal name As String, ByVal news As Boolean) As COrder
        ' The email must contain "@" before trimming; it is then trimmed and lower-cased, so
        ' lookups and defaults use the normalised form.
        If String.IsNullOrEmpty(email) OrElse Not email.Contains("@") Then Throw New Exception("Create Order: Bad email address '" & email & "'")
        email = email.Trim.ToLower
        If String.IsNullOrEmpty(name) Then name = email.Substring(0, email.IndexOf("@"))

        ' find the product
        Dim prod As CProduct = CProduct.Cache.GetById(productId)
        If IsNothing(prod) Then Throw New Exception("Create Order: Bad productId " & productId)
        ' Free products are refused, so download orders exist only for priced products.
        If prod.ProductIsFree Then Throw New Exception("Create Order: This product is free")


        ' find or create the customer (and update, if needed)
        Dim cust As CCustomer = (New CCustomer).SelectByEmail(email)
        If IsNothing(cust) Then
            cust = New CCustomer
            cust.CustomerEmail = email
            cust.CustomerName = name
            cust.CustomerSendMeNewsletter = news
            cust.Save()
        ElseIf Not String.IsNullOrEmpty(name) AndAlso cust.CustomerName <> name Then
            cust.CustomerName = name
            cust.Save()
        End If

        ' create the ord
        Dim ord As New COrder
        ' Setting Customer and Product copies the ids, names, email and current price onto the
        ' order before the save.
        ord.Customer = cust
        ord.Product = prod
        ord.Save()

        ' create the download link email
        Dim template As CEmailTemplate = CEmailTemplate.Get(EEmailTemplate.Download)
        Dim msg As New System.Net.Mail.MailMessage

        ' send the email
        Try
            With msg
                .IsBodyHtml = True

                ' recipient 
                .To.Add(New System.Net.Mail.MailAddress(email, name))

                ' subject
                .Subject = template.ProcessSubject(ord.Product, ord.Customer)

                ' body
                .Body = template.Process(ord, msg, Nothing)

                ' reply to
                .ReplyToList.Add(New System.Net.Mail.MailAddress("office@outreach.example", "Outreach Office"))

            End With
            ' send
            Using client As New System.Net.Mail.SmtpClient
                ' SmtpClient is built with no arguments, so host and credentials come from
                ' configuration.
                client.Send(msg)
            End Using

        Catch ex As Exception
            ' Failures while building or sending the mail are logged with the email and name; the
            ' order stays saved and is still returned.
            CAudit_Error.Log(ex, email, name)
        Finally
            ' The message is disposed whether sending succeeded or failed.
            msg.Dispose()
        End Try

        Return ord
    End Function


#End Region

#Region " Constructor (copy) "

    ''' <summary>
    ''' Unsaved clone with some values from an original
    ''' </summary>
    ''' <param name="original"></param>
    ''' <param name="target">New type, eg from Live to Training</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal original As COrder, ByVal target As CDataSrc)
        ' Copies field values, including view columns and aggregates, into a record bound to the
        ' target data source. No order id is copied, and the lazy customer and child lists start
        ' empty.
        m_dataSrc = target
        m_orderProductId = original.OrderProductId
        m_orderCustomerId = original.OrderCustomerId
        m_orderPriceHistorical = original.OrderPriceHistorical
        m_orderIsPaid = original.OrderIsPaid
        m_orderCreated = original.OrderCreated
        m_productName = original.ProductName
        m_customerName = original.CustomerName
        m_customerEmail = original.CustomerEmail
        m_reminderCount = original.ReminderCount
        m_paymentCount = original.PaymentCount
        m_paidAmount = original.PaidAmount
        m_paidNet = original.PaidNet
    End Sub

#End Region

#Region " Expand Columns "

#Region " View Columns "

    ''' <summary>
    ''' Row constructors pass loading entirely to the base class.
    ''' </summary>
    Protected Sub New(ByVal dataSrc As CDataSrc, ByVal dr As System.Data.IDataReader)
        MyBase.New(dataSrc, dr)
    End Sub

    Protected Sub New(ByVal dataSrc As CDataSrc, ByVal dr As System.Data.DataRow)
        MyBase.New(dataSrc, dr)
    End Sub

#End Region

#Region " Common extended columns "

    ''' <summary>
    ''' View columns filled from joined rows, from the Customer and Product setters, or from the
    ''' copy constructor; they have no setters of their own.
    ''' </summary>
    Public ReadOnly Property ProductName() As String
        Get
            Return m_productName
        End Get
    End Property
    ' customer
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
    ' aggregates
    Public ReadOnly Property ReminderCount() As Integer
        Get
            Return m_reminderCount
        End Get
    End Property
    Public ReadOnly Property PaymentCount() As Integer
        Get
            Return m_paymentCount
        End Get
    End Property
    Public ReadOnly Property PaidAmount() As Decimal
        Get
            Return m_paidAmount
        End Get
    End Property
    Public ReadOnly Property PaidNet() As Decimal
        Get
            Return m_paidNet
        End Get
    End Property

#End Region

#End Region

End Class
