Imports System.IO
Imports System.Net.Mail
Imports System.Text.RegularExpressions
Imports Xunit

''' <summary>
''' COrder.Create sending the Download e-mail to the SMTP receiver, and e-mail templates.
''' Each test makes the WebsitePath folder "site" with blank placeholder images and a product thumbnail.
''' </summary>
Public Class EmailTests
    Inherits DbTest

    ''' <summary>
    ''' Port of the stub SMTP receiver. The SMTP settings that COrder.Create uses must name this
    ''' same port, because the failing-send test relies on nothing listening there.
    ''' </summary>
    Private Const Port As Integer = 25251
    ''' <summary>
    ''' Start of each sandbox PayPal button link. A button code and the order's query string follow
    ''' it.
    ''' </summary>
    Private Const Paypal As String = "https://www.sandbox.paypal.com/cgi-bin/webscr?cmd=_s-xclick&hosted_button_id="

    ''' <summary>
    ''' Runs before each test so the image files that templates attach exist. Files already there
    ''' are left alone, and empty contents are enough because only names and content ids are
    ''' checked.
    ''' </summary>
    Public Sub New()
        For Each f As String In {"images/logo.png", "images/jane/audio_icon.jpg", "images/jane/manual_icon.jpg", "uploads/products/set_thumb.jpg"}
            Dim path As String = IO.Path.Combine("site", f)
            Directory.CreateDirectory(IO.Path.GetDirectoryName(path))
            If Not File.Exists(path) Then File.WriteAllBytes(path, New Byte() {})
        Next
    End Sub

    ''' <summary>
    ''' Saves a template row named after its enum member. A subject counts as present only when it
    ''' is not empty, and typeId defaults to 0.
    ''' </summary>
    Private Shared Function NewTemplate(ByVal id As EEmailTemplate, ByVal body As String, ByVal tags As String, Optional ByVal subject As String = "",
                                       Optional ByVal typeId As Integer = 0, Optional ByVal isHtml As Boolean = True) As CEmailTemplate
        Dim t As New CEmailTemplate()
        t.TemplateId = id
        t.TemplateName = id.ToString()
        t.TemplateProductTypeId = typeId
        t.TemplateHasSubject = subject <> ""
        t.TemplateSubject = subject
        t.TemplateIsHtml = isHtml
        t.TemplateBody = body
        t.TemplateTags = tags
        t.Save()
        Return t
    End Function

    ''' <summary>
    ''' The audit table is looked up in sqlite_master first, so this returns 0 when the table does
    ''' not exist rather than failing the query.
    ''' </summary>
    Private Shared Function ErrorsLogged() As Long
        If CLng(Scalar("SELECT COUNT(*) FROM sqlite_master WHERE name = 'tblAudit_Error'")) = 0 Then Return 0
        Return CLng(Scalar("SELECT COUNT(*) FROM tblAudit_Error"))
    End Function

    <Fact>
    Public Sub CreateSavesTheOrderAndSendsTheDownloadEmail()
        ' The Download template fills three tags in the body and ProductName in the subject.
        NewTemplate(EEmailTemplate.Download, "<p>Dear [CustomerName]</p><img src=""[LogoUrl]""><p>[ProductNameAndPrice]</p>",
                    "CustomerName, LogoUrl, ProductNameAndPrice", "Your download: [ProductName]")
        Dim p As CProduct = NewProduct("Track One", EProductType.AudioTrack, price:=25D)

        Dim o As COrder
        Dim m As Stubs.SmtpMessage
        Using rx As New Stubs.SmtpReceiver(Port)
            ' The e-mail has capitals and a trailing space. The checks below show it stored
            ' trimmed and lower-cased, and the True flag stored as 1.
            o = COrder.Create(p.ProductId, "Ann@Shop.test ", "Ann", True)
            ' Waits up to 5000 ms for exactly one message before the receiver is disposed.
            Assert.True(rx.WaitFor(1, 5000))
            m = rx.Messages.Single()
        End Using

        ' The product's price, 25, is copied onto the order as its historical price.
        Assert.Equal(25D, CDec(Scalar("SELECT OrderPriceHistorical FROM tblSyravia_Orders WHERE OrderId = " & o.OrderId)))
        Assert.Equal("Ann|1", CStr(Scalar("SELECT CustomerName || '|' || CustomerSendMeNewsletter FROM tblSyravia_Customers WHERE CustomerEmail = 'ann@shop.test'")))
        Assert.Equal(New String() {"ann@shop.test"}, m.Recipients.ToArray())
        Assert.Contains("Subject: Your download: Track One", m.Data)
        ' The logo URL in the body was replaced by a cid: reference and the price renders as
        ' ($25.00). The captured id must match the Content-ID of an attached part named logo.png.
        Dim cid As Match = Regex.Match(m.Data, "<p>Dear Ann</p><img src=""cid:([^""]+)""><p>Track One \(\$25\.00\)</p>")
        Assert.True(cid.Success, m.Data)
        ' Regex.Escape stops characters in the id, such as dots, from acting as patterns, and (?i)
        ' accepts any header casing.
        Assert.Matches("(?i)content-id: <" & Regex.Escape(cid.Groups(1).Value) & ">", m.Data)
        Assert.Contains("name=logo.png", m.Data)
        ' A successful send logs no error.
        Assert.Equal(0, ErrorsLogged())
    End Sub

    <Fact>
    Public Sub CreateRefusesBadEmailUnknownOrFreeProduct()
        Dim priced As CProduct = NewProduct("Track One", EProductType.AudioTrack, price:=25D)
        Dim free As CProduct = NewProduct("Free Track", EProductType.AudioTrack)
        free.ProductIsFree = True
        free.Save()

        ' Each call must throw before anything is written. The cases are an e-mail without "@", an
        ' id that no product has, and a product marked free.
        Assert.Contains("Bad email", Assert.ThrowsAny(Of Exception)(Function() COrder.Create(priced.ProductId, "ann.shop.test", "Ann", False)).Message)
        Assert.Contains("Bad productId", Assert.ThrowsAny(Of Exception)(Function() COrder.Create(priced.ProductId + 99, "ann@shop.test", "Ann", False)).Message)
        Assert.Contains("free", Assert.ThrowsAny(Of Exception)(Function() COrder.Create(free.ProductId, "ann@shop.test", "Ann", False)).Message)
        ' The refused calls leave no order and no customer row.
        Assert.Equal(0L, CLng(Scalar("SELECT COUNT(*) FROM tblSyravia_Orders")))
        Assert.Equal(0L, CLng(Scalar("SELECT COUNT(*) FROM tblSyravia_Customers")))
    End Sub

    <Fact>
    Public Sub CreateFindsTheCustomerByEmailAndKeepsTheOrderWhenTheSendFails()
        NewTemplate(EEmailTemplate.Download, "Dear [CustomerName]", "CustomerName", "[ProductName]")
        Dim p As CProduct = NewProduct("Manual One", EProductType.Manual, price:=10D)
        ' An earlier order gives an existing customer, who then orders again using different
        ' e-mail casing and a new name.
        Dim bob As COrder = NewOrder(NewCustomer("bob@shop.test", "Bob"), p)

        ' No receiver is listening on the port, so the send fails.
        Dim o As COrder = COrder.Create(p.ProductId, "BOB@shop.test", "Robert", False)

        ' The new order gets a higher id and reuses the customer found by case-insensitive e-mail.
        ' The customer count stays 1, and the stored name becomes the one just given.
        Assert.True(o.OrderId > bob.OrderId)
        Assert.Equal(bob.OrderCustomerId, o.OrderCustomerId)
        Assert.Equal(2L, CLng(Scalar("SELECT COUNT(*) FROM tblSyravia_Orders WHERE OrderCustomerId = " & o.OrderCustomerId)))
        Assert.Equal("Robert", CStr(Scalar("SELECT CustomerName FROM tblSyravia_Customers WHERE CustomerId = " & o.OrderCustomerId)))
        Assert.Equal(1L, CLng(Scalar("SELECT COUNT(*) FROM tblSyravia_Customers")))
        ' The failed send did not throw out of Create; instead it was logged with the e-mail, the
        ' name and details mentioning SmtpException. The LIKE yields 1 when those details match.
        Assert.Equal("bob@shop.test|Robert|1", CStr(Scalar("SELECT ErrorEmail || '|' || ErrorName || '|' || (ErrorDetails LIKE '%SmtpException%') FROM tblAudit_Error")))
    End Sub

    <Fact>
    Public Sub ProcessFillsOnlyTheTagsNamedInTemplateTags()
        ' TemplateTags lists ten real tags plus NoSuchTag, which is ignored without error.
        ' ProductDescription is in the body but not in the list, so it stays as written.
        NewTemplate(EEmailTemplate.Payment_Reminder1,
                    "Dear [CustomerName] <[CustomerEmail]>, [ProductName] ([ProductNameEncoded]) costs [ProductPrice]. Pay: [PaymentUrl] Give: [DonateUrl] See: [ProductUrl] [LogoUrl] [AudioImage] [ProductDescription]",
                    "CustomerName, CustomerEmail, ProductName, ProductNameEncoded, ProductPrice, PaymentUrl, DonateUrl, ProductUrl, LogoUrl, AudioImage, NoSuchTag",
                    "[ProductName] - [ProductNameAndPrice] for [CustomerName]")
        Dim p As CProduct = NewProduct("Live Set 2", EProductType.AudioTrack, price:=1234.5D)
        Dim o As COrder = NewOrder(NewCustomer("bob@shop.test", "Bob"), p)
        ' The PayPal query this order gives: its id in custom and its customer's e-mail,
        ' URL-encoded, as invoice.
        Dim custom As String = "&custom=" & o.OrderId & "&ipn_test=1&invoice=bob%40shop.test"

        ' Traced for a price of 1234.5: ProductPrice gives SGD1,234.50, ProductNameEncoded turns
        ' spaces into "+", and PaymentUrl uses the product's button code. Passing Nothing as the
        ' message keeps images as web URLs.
        Assert.Equal("Dear Bob <bob@shop.test>, Live Set 2 (Live+Set+2) costs SGD1,234.50. Pay: " & Paypal & "CODE1234" & custom &
                     " Give: " & Paypal & "YOUR_DONATE_BUTTON_ID" & custom & " See: http://shop.test/audio_tracks/" & p.ProductId & "/Live_Set_2.aspx" &
                     " http://shop.test/images/logo.png http://shop.test/images/jane/audio_icon.jpg [ProductDescription]",
                     CEmailTemplate.Process(EEmailTemplate.Payment_Reminder1, o, Nothing))

        ' The subject fills only the product name tags, whatever TemplateTags lists; no subject gives "".
        Dim reminder As CEmailTemplate = CEmailTemplate.Get(EEmailTemplate.Payment_Reminder1)
        ' The subject fills ProductName and ProductNameAndPrice, the latter as $1,234.50, but
        ' leaves [CustomerName] even though TemplateTags lists it.
        Assert.Equal("Live Set 2 - Live Set 2 ($1,234.50) for [CustomerName]", reminder.ProcessSubject(o))
        ' Clearing the subject only in memory is enough, so ProcessSubject reads the instance, not
        ' the stored row.
        reminder.TemplateSubject = ""
        Assert.Equal("", reminder.ProcessSubject(o))
    End Sub

    <Fact>
    Public Sub ContainersNestItemsAndImagesAreAttachedOrLinked()
        ' Sets up one template per nesting level: Download holds the product info, the
        ' conference-set info holds the container, the container holds one item template per child
        ' type, and each item holds the files container and its file items.
        NewTemplate(EEmailTemplate.Download, "[ProductInfo]", "ProductInfo")
        NewTemplate(EEmailTemplate.Product_Info_ConferenceSet, "[ProductName]:[ProductImage][AudioAndManualsContainer]<img src=""[ProductThumbAttachment]"">",
                    "ProductName, ProductImage, AudioAndManualsContainer, ProductThumbAttachment")
        NewTemplate(EEmailTemplate.AudioAndManuals_Container, "<ul>[AudioAndManualsItems]</ul>", "AudioAndManualsItems")
        NewTemplate(EEmailTemplate.Item_Audio, "<li>[AudioImage] [ProductName] for [CustomerName][FilesContainer]</li>", "AudioImage, ProductName, CustomerName, FilesContainer")
        NewTemplate(EEmailTemplate.Item_Manual, "<li>[ManualImage] [ProductName][FilesContainer]</li>", "ManualImage, ProductName, FilesContainer")
        NewTemplate(EEmailTemplate.Files_Container, "<ol>[FilesItems]</ol>", "FilesItems")
        NewTemplate(EEmailTemplate.Files_Item, "<i>[FileNameAndSize] [DownloadUrl]</i>", "FileNameAndSize, DownloadUrl")
        Dim conf As CProduct = NewProduct("Camp", EProductType.ConferenceSet, price:=50D)
        conf.ProductThumb = "set_thumb.jpg"
        conf.Save()
        ' The manual comes first in the set, but items list audio tracks first.
        Dim manual As CProduct = NewProduct("Notes", EProductType.Manual, parent:=conf, sortOrder:=1)
        Dim track As CProduct = NewProduct("Talk", EProductType.AudioTrack, parent:=conf, sortOrder:=2)
        ' Each child gets one 2048-byte file, which FileNameAndSize shows as (2 KB).
        For Each f As Tuple(Of CProduct, String) In {Tuple.Create(track, "talk.mp3"), Tuple.Create(manual, "notes.pdf")}
            Dim file As New CFile()
            file.FileProductId = f.Item1.ProductId
            file.FileName = f.Item2
            file.FileSize = 2048
            file.Save()
        Next
        Dim o As COrder = NewOrder(NewCustomer("bob@shop.test", "Bob"), conf)

        ' Without a message the images are web URLs.
        Dim web As String = "Camp:<ul><li>http://shop.test/images/jane/audio_icon.jpg Talk for Bob<ol><i>talk.mp3 (2 KB) http://dl.dropbox.com/u/00000000/talk.mp3</i></ol></li>" &
                            "<li>http://shop.test/images/jane/manual_icon.jpg Notes<ol><i>notes.pdf (2 KB) http://dl.dropbox.com/u/00000000/notes.pdf</i></ol></li></ul>" &
                            "<img src=""http://shop.test/uploads/products/set_thumb.jpg"">"
        ' ProductInfo expands through the conference-set template. The track is listed before the
        ' manual even though the manual has sort order 1, and CustomerName is filled from the
        ' order inside the item template.
        Assert.Equal(web, CEmailTemplate.Process(EEmailTemplate.Download, o, Nothing))

        ' With one they are attached and referenced as cid:.
        Using msg As New MailMessage()
            ' With a MailMessage, each image is attached once in the order it is met in the body,
            ' and the body refers to it by that attachment's ContentId.
            Dim body As String = CEmailTemplate.Get(EEmailTemplate.Download).Process(o, msg)
            Assert.Equal(New String() {"audio_icon.jpg", "manual_icon.jpg", "set_thumb.jpg"}, msg.Attachments.Select(Function(a) a.Name).ToArray())
            ' Three distinct content ids, so no two images share a reference.
            Assert.Equal(3, msg.Attachments.Select(Function(a) a.ContentId).Distinct().Count())
            Assert.Equal(web.Replace("http://shop.test/images/jane/audio_icon.jpg", "cid:" & msg.Attachments(0).ContentId) _
                            .Replace("http://shop.test/images/jane/manual_icon.jpg", "cid:" & msg.Attachments(1).ContentId) _
                            .Replace("http://shop.test/uploads/products/set_thumb.jpg", "cid:" & msg.Attachments(2).ContentId), body)
        End Using

        ' An icon that cannot be attached is logged and linked instead.
        File.Delete("site/images/jane/manual_icon.jpg")
        Using msg As New MailMessage()
            ' With the manual icon deleted, its attachment fails: that image stays a web URL, only
            ' two attachments are added, and one error is logged.
            Assert.Contains("<li>http://shop.test/images/jane/manual_icon.jpg Notes", CEmailTemplate.Process(EEmailTemplate.Download, o, msg))
            Assert.Equal(2, msg.Attachments.Count)
        End Using
        Assert.Equal(1L, ErrorsLogged())
    End Sub

    <Fact>
    Public Sub TemplateForProductInfoFollowsTheProductType()
        ' The product-info template is chosen by product type. Video has no product-info template,
        ' so it throws.
        Assert.Equal(EEmailTemplate.Product_Info_Audio, CEmailTemplate.TemplateForProductInfo(NewProduct("Talk", EProductType.AudioTrack)))
        Assert.Equal(EEmailTemplate.Product_Info_Manual, CEmailTemplate.TemplateForProductInfo(NewProduct("Notes", EProductType.Manual)))
        Assert.Equal(EEmailTemplate.Product_Info_ConferenceSet, CEmailTemplate.TemplateForProductInfo(NewProduct("Camp", EProductType.ConferenceSet)))
        Assert.ThrowsAny(Of Exception)(Function() CEmailTemplate.TemplateForProductInfo(NewProduct("Film", EProductType.Video)))
    End Sub

    <Fact>
    Public Sub TemplateListLooksUpBySearchTypeSubjectAndHtml()
        ' By the results below, Download is 11, Item_Audio is 32 and Payment_Reminder1 is 51.
        NewTemplate(EEmailTemplate.Download, "Your files", "ProductName", "Download [ProductName]")
        NewTemplate(EEmailTemplate.Payment_Reminder1, "Please PAY", "PaymentUrl", "Reminder", typeId:=2, isHtml:=False)
        NewTemplate(EEmailTemplate.Item_Audio, "<li>[ProductName]</li>", "ProductName", typeId:=2)
        Dim all As CEmailTemplateList = CEmailTemplate.Cache

        ' A blank search returns the same list instance rather than a filtered copy.
        Assert.Same(all, all.Search("  "))
        ' Search ignores case and looks at more than one field. PRODUCTNAME matches the tags of 11
        ' and 32, ITEM_ the name of 32, "please" the body of 51, and "reminder" its name and
        ' subject.
        Assert.Equal({11, 32}, all.Search("PRODUCTNAME").Ids)
        Assert.Equal({32}, all.Search("ITEM_").Ids)
        Assert.Equal({51}, all.Search("please").Ids)
        Assert.Equal({51}, all.Search("reminder").Ids)
        ' Type 2 matches the two templates saved with typeId 2, and type 9 matches none, giving an
        ' empty list.
        Assert.Equal({32, 51}, all.GetByProductTypeId(2).Ids)
        Assert.Empty(all.GetByProductTypeId(9))
        Assert.Equal({11, 51}, all.GetByHasSubject(True).Ids)
        Assert.Equal({51}, all.GetByIsHtml(False).Ids)

        ' An Add after the lookups shows in the next ones.
        Dim copy As New CEmailTemplateList(all)
        ' A lookup is run before the Add and again after it, so a result kept from before the Add
        ' would show up as a wrong count.
        Assert.Equal(3, copy.Ids.Count)
        Assert.Equal(2, copy.GetByProductTypeId(2).Count)
        Dim extra As New CEmailTemplate()
        extra.TemplateProductTypeId = 2
        copy.Add(extra)
        Assert.Equal(4, copy.Ids.Count)
        Assert.Equal(3, copy.GetByProductTypeId(2).Count)
    End Sub

    <Fact>
    Public Sub ChangingTemplateIdOfASavedTemplateMovesItsRow()
        Dim t As CEmailTemplate = NewTemplate(EEmailTemplate.Payment_Reminder2, "Second", "")
        Assert.Equal("Second", CEmailTemplate.Get(EEmailTemplate.Payment_Reminder2).TemplateBody)

        ' Setting TemplateId on a saved template moves its row at once, without Save. No row is
        ' left at 52, and Get finds the template only under the new id.
        t.TemplateId = EEmailTemplate.Payment_Reminder3
        Assert.Equal(0L, CLng(Scalar("SELECT COUNT(*) FROM tblSyravia_EmailTemplates WHERE TemplateId = 52")))
        Assert.Null(CEmailTemplate.Get(EEmailTemplate.Payment_Reminder2))
        Assert.Equal("Second", CEmailTemplate.Get(EEmailTemplate.Payment_Reminder3).TemplateBody)

        t.TemplateBody = "Third"
        ' Later saves update the row under its new id, 53.
        t.Save()
        Assert.Equal("Third", CStr(Scalar("SELECT TemplateBody FROM tblSyravia_EmailTemplates WHERE TemplateId = 53")))
    End Sub
End Class
