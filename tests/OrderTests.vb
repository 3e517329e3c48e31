Imports Framework
Imports Xunit

''' <summary>
''' Customers, orders admin, payments and reminders. Orders are made as
''' COrder.Create makes them, without its e-mail: customer and product set, then saved.
''' </summary>
Public Class OrderTests
    Inherits DbTest

    ''' <summary>
    ''' Passed for any id filter a search should ignore; Int32.MinValue is also what the library
    ''' reports for unset integers, as the CrowdProductId and SettingInteger assertions in the
    ''' settings tests show.
    ''' </summary>
    Private Const None As Integer = Int32.MinValue

    ''' <summary>
    ''' Copies the transaction id and PayPal names out of the query-string style details, so each
    ''' details string given here must hold txn_id, first_name, last_name and item_name, or the
    ''' dictionary lookup throws KeyNotFoundException.
    ''' </summary>
    Private Shared Function NewPayment(ByVal ord As COrder, ByVal amount As Decimal, ByVal fee As Decimal, ByVal ok As Boolean, ByVal details As String) As CPayment
        Dim d As Dictionary(Of String, String) = CPayment.Split(details)
        Dim p As New CPayment()
        p.Order = ord
        p.PaymentAmountSgd = amount
        p.PaymentFee = fee
        p.PaymentIsOk = ok
        p.PaymentCurrency = "SGD"
        p.PaymentDetails = details
        p.PaymentTransaction = d("txn_id")
        p.PaymentFirstName = d("first_name")
        p.PaymentLastName = d("last_name")
        p.PaymentItemName = d("item_name")
        p.Save()
        Return p
    End Function

    ''' <summary>
    ''' Every reminder made here is number 1 with the subject "Payment due"; only the order and HTML
    ''' body vary.
    ''' </summary>
    Private Shared Function NewReminder(ByVal ord As COrder, ByVal message As String) As CReminder
        Dim r As New CReminder()
        r.Order = ord
        r.ReminderNumber = 1
        r.ReminderSubject = "Payment due"
        r.ReminderMessage = message
        r.Save()
        Return r
    End Function

    ' Ann orders Healing (paid, one good and one failed payment) and Prayer (one reminder);
    ' Bob orders Healing (one good payment).
    Private ann, bob As CCustomer
    Private healing, prayer As CProduct
    ''' <summary>
    ''' The assertions expect order lists newest first, so the creation order in MakeShop (o1, then
    ''' o2, then o3) fixes sequences such as {o2, o1} for Ann and {o3, o2, o1} for all orders.
    ''' </summary>
    Private o1, o2, o3 As COrder

    ''' <summary>
    ''' Only o1 is flagged paid. Yet o3 has an OK payment and o1 also has a failed one, so the tests
    ''' can tell the paid flag, OK payments and all payments apart.
    ''' </summary>
    Private Sub MakeShop()
        healing = NewProduct("Healing Conference", EProductType.AudioTrack, price:=20.5D)
        prayer = NewProduct("Prayer Manual", EProductType.AudioTrack, price:=10D)
        ann = NewCustomer("ann@shop.test", "Ann Lee", True)
        bob = NewCustomer("bob@mail.test", "Bob Tan", False)
        o1 = NewOrder(ann, healing, True)
        o2 = NewOrder(ann, prayer)
        o3 = NewOrder(bob, healing)
        ' OK payment of 20.5 with fee 1.25, so o1's net paid is 20.5 - 1.25 = 19.25.
        NewPayment(o1, 20.5D, 1.25D, True, "txn_id=TX1&first_name=Ann&last_name=Lee&item_name=Healing")
        ' Failed payment: it counts toward payment counts and CTotals but not toward paid amounts.
        NewPayment(o1, 5D, 0D, False, "txn_id=TX2&first_name=Ann&last_name=Lee&item_name=Healing")
        ' The PayPal first name "Robert" differs from the customer name "Bob Tan", so searches can
        ' show which of the two they match.
        NewPayment(o3, 10.25D, 0.5D, True, "txn_id=TX3&first_name=Robert&last_name=Tan&item_name=Healing")
        ' The accented character checks that the gzipped message keeps non-ASCII text.
        NewReminder(o2, "<p>Please pay, René</p>")
    End Sub

    ''' <summary>
    ''' Projects ids in list order, so Assert.Equal checks both membership and order.
    ''' </summary>
    Private Shared Function OrderIds(ByVal list As COrderList) As Integer()
        Return list.Select(Function(o) o.OrderId).ToArray()
    End Function

    <Fact>
    Public Sub CustomersAreFoundListedAndPreloadedWithTheirOrders()
        MakeShop()
        Dim cy As CCustomer = NewCustomer("cy@shop.test", "Cy", True)
        Dim found As CCustomer = New CCustomer().SelectByEmail("ann@shop.test")
        ' The orders load newest first and carry the joined product name.
        Assert.Equal(New Integer() {o2.OrderId, o1.OrderId}, OrderIds(found.Orders))
        Assert.Equal("Prayer Manual", found.Orders(0).ProductName)
        ' Each loaded order points back to the same customer instance, not a reloaded copy.
        Assert.Same(found, found.Orders(0).Customer)
        Assert.Equal(1, New CCustomer(bob.CustomerId).Orders.Count)

        Dim list As New CCustomerList()
        list.Add(New CCustomer().SelectByEmail("ann@shop.test"))
        list.Add(New CCustomer().SelectByEmail("bob@mail.test"))
        list.Add(cy)
        ' Search trims the term and ignores case. Here it matches on the name, and on the next
        ' line on the e-mail domain.
        Assert.Equal("Ann Lee", list.Search("  ann ").Single().CustomerName)
        Assert.Equal("Bob Tan", list.Search("MAIL.TEST").Single().CustomerName)
        Assert.Empty(list.Search("zed"))
        ' A Nothing term returns the very list instance, not a filtered copy.
        Assert.Same(list, list.Search(Nothing))
        Assert.Equal(New String() {"Ann Lee", "Cy"}, list.GetBySendMeNewsletter(True).Select(Function(c) c.CustomerName).ToArray())
        Assert.Equal("Bob Tan", list.GetBySendMeNewsletter(False).Single().CustomerName)

        ' After one preload call each customer's Orders is filled. Cy, who has no orders, gets an
        ' empty list, and back-references are again the list's own customers.
        list.PreloadOrders()
        Assert.Equal(New Integer() {o2.OrderId, o1.OrderId}, OrderIds(list(0).Orders))
        Assert.Equal(New Integer() {o3.OrderId}, OrderIds(list(1).Orders))
        Assert.Empty(list(2).Orders)
        Assert.Same(list(1), list(1).Orders(0).Customer)
    End Sub

    <Fact>
    Public Sub OrdersAreSearchedCountedAndTotalled()
        MakeShop()
        Dim q As New COrder()
        ' Text matches the product name. Both Healing orders come back newest first.
        Assert.Equal(New Integer() {o3.OrderId, o1.OrderId}, OrderIds(q.SelectSearch("healing", None, None, Nothing)))
        Assert.Equal(New Integer() {o3.OrderId}, OrderIds(q.SelectSearch("BOB@", None, None, Nothing)))
        Dim lee As COrderList = q.SelectSearch("lee", None, None, Nothing)
        Assert.Equal(New Integer() {o2.OrderId, o1.OrderId}, OrderIds(lee))
        ' PaidAmount sums only OK payments: o2 has none (0), and o1's failed 5 is left out (20.5).
        Assert.Equal(New Decimal() {0D, 20.5D}, lee.Select(Function(o) o.PaidAmount).ToArray())
        ' A term equal to an order id finds that order.
        Assert.Equal(New Integer() {o2.OrderId}, OrderIds(q.SelectSearch(o2.OrderId.ToString(), None, None, Nothing)))
        ' An empty term applies no text filter, so only the product and customer ids narrow the
        ' result.
        Assert.Equal(New Integer() {o1.OrderId}, OrderIds(q.SelectSearch("", healing.ProductId, ann.CustomerId, Nothing)))
        ' The last argument filters on the paid flag; False keeps the unpaid o3 and o2, while
        ' Nothing keeps all.
        Assert.Equal(New Integer() {o3.OrderId, o2.OrderId}, OrderIds(q.SelectSearch(Nothing, None, None, False)))
        ' Consistent with page size 2 and zero-based page 1: of {o3, o2, o1}, the second page
        ' holds only o1.
        Assert.Equal(New Integer() {o1.OrderId}, OrderIds(q.SelectSearch(New CPagingInfo(2, 1), "", None, None, Nothing)))
        Assert.Equal(New Integer() {o3.OrderId}, OrderIds(q.SelectSearch(New CPagingInfo(1), "healing", None, None, False)))
        Assert.Equal(2, q.SelectCount("healing", None, None, Nothing))
        Assert.Equal(1, q.SelectCount("", prayer.ProductId, None, Nothing))
        Assert.Equal(0, q.SelectCount("zed", None, None, Nothing))
        Dim ds As DataSet = q.SelectSearch_Dataset("", None, ann.CustomerId, True)
        Assert.Equal(o1.OrderId, Convert.ToInt32(ds.Tables(0).Rows.Cast(Of DataRow).Single()("OrderId")))

        ' Order prices 20.5 + 10 + 20.5 = 51; OK payments 20.5 + 10.25 = 30.75; net 30.75 - 1.25 -
        ' 0.5 = 29.
        Assert.Equal(51D, q.SelectTotalValue("", None, None))
        Assert.Equal(30.75D, q.SelectTotalPaid("", None, None))
        Assert.Equal(29D, q.SelectTotalNet("", None, None))
        Assert.Equal(10.25D, q.SelectTotalPaid("bob", None, None))
        ' The customer filter alone: Bob's single order priced 20.5.
        Assert.Equal(20.5D, q.SelectTotalValue("", None, bob.CustomerId))
        ' These per-product and per-customer sales sum the prices of orders flagged paid, not
        ' payment amounts. Only o1 is flagged, giving 20.5 here, 20.5 for Ann and 0 for Bob
        ' despite his 10.25 payment, while the value over both Healing orders is 41.
        Assert.Equal(20.5D, q.SalesPaidForProduct(healing.ProductId))
        Assert.Equal(41D, q.SalesValueForProduct(healing.ProductId))
        Assert.Equal(20.5D, q.SalesPaidForCustomer(ann.CustomerId))
        Assert.Equal(0D, q.SalesPaidForCustomer(bob.CustomerId))

        ' The view columns of a stored order.
        Dim paid As New COrder(o1.OrderId)
        Assert.Equal("Healing Conference", paid.ProductName)
        Assert.Equal("Ann Lee", paid.CustomerName)
        Assert.Equal("ann@shop.test", paid.CustomerEmail)
        Assert.Equal(20.5D, paid.OrderPriceHistorical)
        Assert.Equal(20.5D, paid.PaidAmount)
        Assert.Equal(19.25D, paid.PaidNet)
        ' PaymentCount includes the failed payment.
        Assert.Equal(2, paid.PaymentCount)
        Assert.Equal(0, paid.ReminderCount)
        Assert.Equal(1, New COrder(o2.OrderId).ReminderCount)
        Assert.Equal(0D, New COrder(o2.OrderId).PaidAmount)
    End Sub

    <Fact>
    Public Sub AnOrdersPaymentsAndRemindersAreLoadedCountedAndPreloaded()
        MakeShop()
        Dim paid As New COrder(o1.OrderId)
        Assert.Equal(2, paid.PaymentsCount())
        Assert.Equal(0, paid.RemindersCount())
        ' Payments load newest first: the failed 5 (TX2) before the 20.5 (TX1).
        Assert.Equal(New Decimal() {5D, 20.5D}, paid.Payments.Select(Function(p) p.PaymentAmountSgd).ToArray())
        Assert.Same(paid, paid.Payments(0).Order)
        Assert.Equal("Payment due", New COrder(o2.OrderId).Reminders.Single().ReminderSubject)

        Dim list As COrderList = New COrder().SelectAll()
        list.PreloadPayments()
        list.PreloadReminders()
        ' SelectAll returns {o3, o2, o1}. After one preload call each, the child counts line up
        ' with that order.
        Assert.Equal(New Integer() {1, 0, 2}, list.Select(Function(o) o.Payments.Count).ToArray())
        Assert.Equal(New Integer() {0, 1, 0}, list.Select(Function(o) o.Reminders.Count).ToArray())
        Assert.Equal(1, list(1).RemindersCount())
        Assert.Same(list(1), list(1).Reminders(0).Order)
        Assert.Same(list(2), list(2).Payments(1).Order)

        ' A new order has empty child lists and asks the database nothing.
        Assert.Empty(New COrder().Payments)
        Assert.Equal(0, New COrder().RemindersCount())
    End Sub

    <Fact>
    Public Sub DeletingAnOrderRemovesItsPaymentsAndRemindersOnly()
        MakeShop()
        ' Gives o1 a reminder too, so the delete must remove rows from both child tables.
        NewReminder(o1, "late")
        o1.Delete()
        Assert.Equal(0L, CLng(Scalar("SELECT COUNT(*) FROM tblSyravia_Orders WHERE OrderId=" & o1.OrderId)))
        Assert.Equal(0L, CLng(Scalar("SELECT COUNT(*) FROM tblSyravia_Payments WHERE PaymentOrderId=" & o1.OrderId)))
        Assert.Equal(0L, CLng(Scalar("SELECT COUNT(*) FROM tblMcm_Reminders WHERE ReminderOrderId=" & o1.OrderId)))
        ' What remains belongs to other orders: o3's payment and o2's reminder.
        Assert.Equal(1L, CLng(Scalar("SELECT COUNT(*) FROM tblSyravia_Payments")))
        Assert.Equal(1L, CLng(Scalar("SELECT COUNT(*) FROM tblMcm_Reminders")))
        Assert.Equal(2, New COrder().SelectAll().Count)
    End Sub

    <Fact>
    Public Sub PaymentsAreRecordedWithTheirPaypalDetailsSearchedAndSummed()
        MakeShop()
        ' A term equal to a transaction id finds that payment.
        Dim p As CPayment = New CPayment().SelectSearch("TX3", None, None, None).Single()
        Assert.Equal(o3.OrderId, p.PaymentOrderId)
        ' CustomerName comes from the customer record ("Bob Tan"), while Details still holds
        ' PayPal's "Robert".
        Assert.Equal("Bob Tan", p.CustomerName)
        Assert.Equal("Healing Conference", p.ProductName)
        Assert.Equal(10.25D, p.PaymentAmountSgd)
        Assert.Equal("Robert", p.Details("first_name"))
        Dim nl As String = Environment.NewLine
        ' DetailsString lists keys alphabetically, each as key, tab, "=", tab, value, then a
        ' newline.
        Assert.Equal("first_name" & vbTab & "=" & vbTab & "Robert" & nl & "item_name" & vbTab & "=" & vbTab & "Healing" & nl &
                     "last_name" & vbTab & "=" & vbTab & "Tan" & nl & "txn_id" & vbTab & "=" & vbTab & "TX3" & nl, p.DetailsString)

        Dim q As New CPayment()
        Assert.Equal(2, q.SelectSearch("ann", None, None, None).Count)
        Assert.Equal(2, q.SelectSearch("", o1.OrderId, None, None).Count)
        Assert.Equal(1, q.SelectSearch("", None, bob.CustomerId, None).Count)
        ' Prayer has no payments, only a reminder.
        Assert.Equal(0, q.SelectSearch("", None, None, prayer.ProductId).Count)
        ' Newest first the Healing payments are TX3, TX2, TX1. With page size 1 and page index 1
        ' that leaves TX2.
        Assert.Equal("TX2", q.SelectSearch(New CPagingInfo(1, 1), "healing", None, None, None).Single().PaymentTransaction)
        ' "robert" is found through the PayPal first name in the details.
        Assert.Equal(1, q.SelectCount("robert", None, None, healing.ProductId))
        Assert.Equal(3, q.SelectCount(Nothing, None, None, None))
        ' Counts include the failed payment: TX1, TX2 and TX3 are all Healing.
        Assert.Equal(3, q.SelectCountByProduct(healing.ProductId))
        Assert.Equal(2, q.SelectCountByCustomer(ann.CustomerId))
        ' The OK Healing payments sum to 30.75 and the expected whole number is 31.
        Assert.Equal(31, q.SelectSumOkByProduct(healing.ProductId))
        Assert.Equal(0, q.SelectSumOkByProduct(prayer.ProductId))
        Assert.Equal("TX2", q.SelectByIsOk(False).Single().PaymentTransaction)

        ' Totals over every payment, and over those the search text finds; cents are kept.
        Dim all As New CPayment.CTotals("", None, None, None)
        ' CTotals counts every payment, the failed one included: 20.5 + 5 + 10.25 = 35.75, fees
        ' 1.25 + 0 + 0.5 = 1.75, net 34.
        Assert.Equal(35.75D, all.Total)
        Assert.Equal(1.75D, all.Fee)
        Assert.Equal(34D, all.Net)
        Dim bobs As New CPayment.CTotals("bob", None, None, None)
        Assert.Equal(10.25D, bobs.Total)
        Assert.Equal(9.75D, bobs.Net)
        Dim nothingFound As New CPayment.CTotals("zed", None, None, None)
        ' With no matching payment the totals are Decimal.MinValue rather than 0.
        Assert.Equal(Decimal.MinValue, nothingFound.Total)
        Assert.Equal(Decimal.MinValue, nothingFound.Net)
    End Sub

    <Fact>
    Public Sub PaypalDetailsSplitIntoPairs()
        ' A repeated key keeps its last value ("2"), values are not URL-decoded, a bare key maps
        ' to "", and in "k=v=w" the text after the second "=" is dropped.
        Dim d As Dictionary(Of String, String) = CPayment.Split("a=1&b=x%20y&c&k=v=w&a=2")
        Assert.Equal("2", d("a"))
        Assert.Equal("x%20y", d("b"))
        Assert.Equal("", d("c"))
        Assert.Equal("v", d("k"))
        Assert.Empty(CPayment.Split(""))
        ' Nothing is not treated as empty.
        Assert.Throws(Of NullReferenceException)(Function() CPayment.Split(Nothing))
    End Sub

    <Fact>
    Public Sub RemindersAreStoredGzippedAndSearched()
        MakeShop()
        Dim r2 As CReminder = NewReminder(o3, "")
        ' Reloads by id so the message is read back from the stored column, not from the object
        ' that wrote it.
        Dim r1 As New CReminder(New CReminder().SelectByOrderIds(New List(Of Integer) From {o2.OrderId}).Single().ReminderId)
        Assert.Equal("<p>Please pay, René</p>", r1.ReminderMessage)
        ' The stored column starts with bytes 1F 8B, the gzip header, so the HTML is kept
        ' compressed.
        Assert.Equal("1F8B", CStr(Scalar("SELECT hex(substr(ReminderMessageHtmlGz, 1, 2)) FROM tblMcm_Reminders WHERE ReminderId=" & r1.ReminderId)))
        Assert.Equal("Prayer Manual", r1.ProductName)
        Assert.Equal(ann.CustomerId, r1.OrderCustomerId)
        Assert.Equal(CByte(1), r1.ReminderNumber)
        ' An empty message round-trips as "", not Nothing.
        Assert.Equal("", New CReminder(r2.ReminderId).ReminderMessage)

        Dim q As New CReminder()
        Assert.Equal(r1.ReminderId, q.SelectSearch("LEE", None, None, None).Single().ReminderId)
        ' A term equal to a reminder id finds that reminder.
        Assert.Equal(r2.ReminderId, q.SelectSearch(r2.ReminderId.ToString(), None, None, None).Single().ReminderId)
        Assert.Equal(r2.ReminderId, q.SelectSearch("", o3.OrderId, None, None).Single().ReminderId)
        Assert.Equal(2, q.SelectSearch("", None, None, None).Count)
        Assert.Equal(1, q.SelectSearch(New CPagingInfo(1, 1), "", None, None, None).Count)
        Assert.Equal(1, q.SelectCount("", None, None, prayer.ProductId))
        ' Filters combine: Bob has no Prayer reminder.
        Assert.Equal(0, q.SelectCount("", None, bob.CustomerId, prayer.ProductId))
        Assert.Equal(1, q.SelectCountByCustomerId(bob.CustomerId))
        Assert.Equal(0, q.SelectCountByCustomerId(NewCustomer("cy@shop.test", "Cy", False).CustomerId))
        ' o1 has no reminder in this test, so three order ids yield two reminders.
        Assert.Equal(2, q.SelectByOrderIds(New List(Of Integer) From {o1.OrderId, o2.OrderId, o3.OrderId}).Count)
    End Sub

    ''' <summary>Each list's Search finds in memory what its class's SelectSearch finds in the database.</summary>
    <Fact>
    Public Sub ListSearchMatchesWhatTheDatabaseSearchMatches()
        MakeShop()
        NewReminder(o3, "second")
        Dim orders As COrderList = New COrder().SelectAll()
        Dim payments As CPaymentList = New CPayment().SelectAll()
        Dim reminders As CReminderList = New CReminder().SelectAll()
        ' The padded term and the bare digits check trimming and matching of ids as well as text.
        For Each term As String In New String() {"healing", " LEE ", "bob@", "tx2", "robert", "1", "2", "zed"}
            ' The database search gets the trimmed term while each list's Search gets the raw one,
            ' so the list search has to trim for the results to agree.
            Dim t As String = term.Trim()
            Assert.Equal(OrderIds(New COrder().SelectSearch(t, None, None, Nothing)), OrderIds(orders.Search(term)))
            Assert.Equal(New CPayment().SelectSearch(t, None, None, None).Ids, payments.Search(term).Ids)
            Assert.Equal(New CReminder().SelectSearch(t, None, None, None).Ids, reminders.Search(term).Ids)
        Next
        ' A whitespace-only term counts as no term and returns the same list instance.
        Assert.Same(reminders, reminders.Search("  "))
    End Sub

End Class
