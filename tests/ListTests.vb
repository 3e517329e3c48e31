Imports System.IO
Imports System.Web
Imports Framework
Imports Xunit

''' <summary>The operations every *List class offers, shown on CButtonList; CSV export for every list class.</summary>
Public Class ListTests
    Inherits DbTest

    ''' <summary>
    ''' Builds an unsaved list of buttons in the order given, naming and coding each one from its
    ''' price.
    ''' </summary>
    Private Shared Function Buttons(ByVal ParamArray prices() As Decimal) As CButtonList
        Dim list As New CButtonList()
        For Each price As Decimal In prices
            Dim b As New CButton()
            b.ButtonName = "B" & price
            b.ButtonPaypalCode = "P" & price
            b.ButtonPrice = price
            list.Add(b)
        Next
        Return list
    End Function

    Private Shared Function Prices(ByVal list As CButtonList) As Decimal()
        ' Prices in list order, so the asserts check both the contents and their order.
        Return list.Select(Function(b) b.ButtonPrice).ToArray()
    End Function

    Private Shared Function Count() As Long
        ' Counts rows in the default database's button table.
        Return CLng(Scalar("SELECT COUNT(*) FROM tblMcm_Buttons"))
    End Function

    ''' <summary>A second SQLite database made from Schema.sql.</summary>
    Private Shared Function OtherDb() As CDataSrc
        ' Deleting the file first gives every call an empty database, which Schema.sql then fills
        ' with tables. The connection is closed whether or not the script fails.
        File.Delete("other.db")
        Dim other As New CDataSrc("Data Source=other.db")
        Dim conn As IDbConnection = other.Local.Connection
        Try
            Exec(conn, File.ReadAllText("Schema.sql"))
        Finally
            conn.Close()
        End Try
        Return other
    End Function

    <Fact>
    Public Sub ListsSaveSortPageAndDeleteTheirItemsInTransactions()
        Dim list As CButtonList = Buttons(30D, 10D, 20D, 40D)
        list.SaveAll()
        Assert.Equal(4L, Count())

        ' Sorting, Top, Bottom and Page give new lists and leave this one as it was.
        Assert.Equal({10D, 20D, 30D, 40D}, Prices(list.SortBy("ButtonPrice")))
        ' True sorts in descending order.
        Assert.Equal({40D, 30D, 20D, 10D}, Prices(list.SortBy("ButtonPrice", True)))
        ' Top and Bottom follow the list's own order, not price: the first two are 30 and 10, the
        ' last two are 20 and 40.
        Assert.Equal({30D, 10D}, Prices(list.Top(2)))
        Assert.Equal({20D, 40D}, Prices(list.Bottom(2)))
        Assert.Equal({40D}, Prices(list.Page(3, 1)))
        ' Asking for more items than exist makes Top return this same instance, while Bottom still
        ' gives all four.
        Assert.Same(list, list.Top(9))
        Assert.Equal(4, list.Bottom(9).Count)
        Assert.Equal({30D, 10D, 20D, 40D}, Prices(list))

        ' GetByIds follows the order asked for and skips unknown ids.
        Dim ids As List(Of Integer) = list.Ids
        ' ids(3) and ids(0) are the 40 and 30 buttons, returned in that order, and 999 matches
        ' nothing.
        Assert.Equal({40D, 30D}, Prices(list.GetByIds(New List(Of Integer) From {ids(3), 999, ids(0)})))

        ' A copy that swaps one button for another leaves this list's id lookups as they were.
        Dim copy As New CButtonList(list)
        copy.Remove(list(0))
        copy.Add(Buttons(50D)(0))
        Assert.Same(list(0), list.GetById(ids(0)))
        Assert.Null(list.GetById(copy(3).ButtonId))

        ' After SetSameValue each price is 5, so saving makes the stored sum 4 × 5 = 20.
        Assert.False(list.HaveSameValue("ButtonPrice"))
        list.SetSameValue("ButtonPrice", 5D)
        Assert.True(list.HaveSameValue("ButtonPrice"))
        list.SaveAll(IsolationLevel.ReadCommitted)
        Assert.Equal(20L, CLng(Scalar("SELECT SUM(ButtonPrice) FROM tblMcm_Buttons")))

        ' With the caller's transaction: rolled back, nothing is gone; committed, the rows are.
        Dim conn As IDbConnection = CDataSrc.Default.Local.Connection
        ' With a caller's transaction, DeleteAll leaves commit or rollback to the caller. Top(2)
        ' then removes the first two rows, leaving 2.
        Try
            Dim tx As IDbTransaction = conn.BeginTransaction()
            list.DeleteAll(tx)
            tx.Rollback()
            Assert.Equal(4L, Count())
            tx = conn.BeginTransaction()
            list.Top(2).DeleteAll(tx)
            tx.Commit()
        Finally
            conn.Close()
        End Try
        Assert.Equal(2L, Count())

        ' One failing delete (a row already gone) rolls back the whole list.
        Dim failing As New CButtonList(New List(Of CButton) From {list(2), list(0)})
        ' list(0) is already deleted, so its delete fails after list(2)'s. The count staying at 2
        ' shows that list(2)'s delete was undone as well.
        Assert.ThrowsAny(Of Exception)(Sub() failing.DeleteAll())
        Assert.Equal(2L, Count())

        ' Deleting the remaining two with an explicit data source and isolation level empties the
        ' table.
        list.Bottom(2).DeleteAll(CDataSrc.Default, IsolationLevel.Serializable)
        Assert.Equal(0L, Count())
    End Sub

    <Fact>
    Public Sub CloneCopiesAListToAnotherDatabaseInOneTransaction()
        Dim list As CButtonList = Buttons(10D, 20D, 30D)
        list.SaveAll(CDataSrc.Default)
        ' Deleting a saved button drops it from the cache, leaving 2. RemoveAt then drops it from
        ' the list.
        list(0).Delete()
        list.RemoveAt(0)
        Dim other As CDataSrc = OtherDb()
        Assert.Equal(2, CButton.Cache.Count)

        ' Clone inserts into the other database, where ids start again from 1, and returns new
        ' objects bound to it. The cache and the default rows are left as they were.
        Dim clones As CButtonList = list.Clone(other)
        Assert.Equal({20D, 30D}, Prices(clones))
        Assert.Equal({1, 2}, clones.Ids)
        Assert.True(clones.All(Function(b) b.DataSrc Is other))
        Assert.True(CButton.Cache.All(Function(b) b.DataSrc Is CDataSrc.Default))
        Assert.Equal(2, CButton.Cache.Count)
        Assert.Equal({20D, 30D}, Prices(New CButton(other).SelectAll()))
        Assert.Equal(2L, Count())

        ' Two templates share a TemplateId, so the second insert fails and the first is rolled back.
        Dim t As New CEmailTemplate()
        ' TemplateId is set by hand, so adding the same object twice inserts the same key twice.
        t.TemplateId = 11
        t.TemplateName = "Download"
        t.Save()
        Dim twice As New CEmailTemplateList()
        twice.Add(t)
        twice.Add(t)
        Assert.ThrowsAny(Of Exception)(Function() twice.Clone(other))
        ' The other database holds no template rows afterwards, showing the first insert was
        ' rolled back.
        Assert.Empty(New CEmailTemplate(other).SelectAll())
    End Sub

    <Fact>
    Public Sub EveryListExportsToCsvFileAndResponse()
        Dim b As New CButton()
        b.ButtonName = "Gold"
        ' A code holding a comma and quotes tests CSV quoting: the cell is wrapped in quotes and
        ' each inner quote is doubled.
        b.ButtonPaypalCode = "G, ""1"""
        b.ButtonPrice = 12.5D
        b.ButtonCreated = New Date(2024, 5, 6)
        b.Save()
        Dim csv As String = Export(CButton.Cache)
        ' ButtonName is not among the exported columns. The date uses the invariant culture, and
        ' CR characters are stripped so that only LF line ends are compared.
        Assert.Equal("ButtonId,ButtonPaypalCode,ButtonPrice,ButtonCreated" & vbLf &
                     b.ButtonId & ",""G, """"1"""""",12.5," & New Date(2024, 5, 6).ToString(System.Globalization.CultureInfo.InvariantCulture) & vbLf, csv.Replace(vbCr, ""))

        ' One row of each kind, then each list class exported the same way.
        Dim p As New CProduct() With {.ProductTypeId = 2, .ProductName = "Track", .Button = b}
        p.Save()
        Dim t As New CTopic() With {.TopicName = "Prayer"}
        t.Save()
        CProductTopic.InsertPair(p.ProductId, t.TopicId)
        Dim f As New CFile() With {.FileProductId = p.ProductId, .FileName = "a.mp3", .FileSize = 10}
        f.Save()
        Dim c As New CCustomer() With {.CustomerEmail = "ann@shop.test", .CustomerName = "Ann"}
        c.Save()
        Dim o As New COrder() With {.Customer = c, .Product = p}
        o.Save()
        Dim pay As New CPayment() With {.PaymentOrderId = o.OrderId, .PaymentAmountSgd = 12.5D, .PaymentIsOk = True}
        pay.Save()
        Dim r As New CReminder() With {.ReminderOrderId = o.OrderId, .ReminderMessage = "Please pay"}
        r.Save()
        Dim s As New CSetting() With {.SettingId = 1, .SettingName = "Rate", .SettingInteger = 3}
        s.Save()
        Dim crowd As New CCrowdSourcing() With {.CrowdSubmissionTypeId = 1, .CrowdProductId = p.ProductId, .CrowdName = "Bob"}
        crowd.Save()
        Dim tem As New CEmailTemplate() With {.TemplateId = 11, .TemplateName = "Download"}
        tem.Save()
        ' Index 7 is the reminders of the order, used below for the Base64 check.
        Dim lists As Object() = {CProduct.Cache, CTopic.Cache, CProductTopic.Cache, CFile.Cache, New CCustomerList() From {c},
            New COrder().SelectAll(), New CPayment().SelectAll(), New CReminder().SelectByOrderId(o.OrderId), CSetting.Cache,
            CCrowdSourcing.Cache, CEmailTemplate.Cache, CLanguage.Cache, CProductType.Cache, CSubmissionType.Cache}
        For Each list As Object In lists
            ' list is an Object, so Count and ExportToCsv are late-bound calls.
            Assert.True(list.Count > 0)
            Export(list)
        Next
        ' Unset markers are empty cells, bytes are Base64
        NewProduct("Free", EProductType.AudioTrack)
        Assert.DoesNotContain(Integer.MinValue.ToString(), Export(CProduct.Cache))
        ' The compressed reminder bytes appear as one whole Base64 cell between commas.
        Assert.Contains("," & Convert.ToBase64String(r.ReminderMessageHtmlGz) & ",", Export(lists(7)))
    End Sub

    ''' <summary>Exports list to a file and to a response; both give the same text, which is returned.</summary>
    Private Shared Function Export(ByVal list As Object) As String
        ' ExportToCsv is called both with a file path and with an HttpResponse.
        list.ExportToCsv("export.csv")
        Dim writer As New StringWriter()
        ' A SimpleWorkerRequest over a StringWriter gives a working HttpContext without a web
        ' server, so the response text can be read back.
        Dim context As New HttpContext(New Hosting.SimpleWorkerRequest("/", Directory.GetCurrentDirectory(), "x.aspx", "", writer))
        list.ExportToCsv(context.Response)
        Assert.Equal("text/csv", context.Response.ContentType)
        ' Flush pushes the buffered response into the writer before it is compared with the file.
        context.Response.Flush()
        Dim text As String = File.ReadAllText("export.csv")
        Assert.Equal(text, writer.ToString())
        ' Splitting on LF with empty entries removed gives one header line plus one line per item,
        ' provided no cell holds a line break.
        Assert.Equal(list.Count + 1, text.Split(New Char() {ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries).Length)
        Return text
    End Function
End Class
