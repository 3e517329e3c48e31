Imports System.Net
Imports Xunit

''' <summary>Site and PayPal URLs from CConfig, with the settings in App.config.</summary>
Public Class ConfigTests
    Inherits DbTest

    ''' <summary>
    ''' Checks CConfig's URL and path helpers against one inactive conference-set product, with the
    ''' values coming from App.config.
    ''' </summary>
    <Fact>
    Public Sub SiteUrlsAndPathsComeFromTheSettings()
        Dim p As CProduct = NewProduct("Rakes & Hoes: Vol 1", EProductType.ConferenceSet, button:=NewButton("", "HB7", 12D), active:=False, image:="rakes")
        ' The expected page is the type's folder, the id, then the friendly name. For "Rakes &
        ' Hoes: Vol 1", the " & " becomes "_and_", the colon is dropped and the other spaces
        ' become underscores, giving Rakes_and_Hoes_Vol_1.
        Dim page As String = "conference_sets/" & p.ProductId & "/Rakes_and_Hoes_Vol_1.aspx"

        ' Spaces, "&" and ":" are replaced before encoding; anything else left is URL-encoded.
        Assert.Equal(page, CConfig.ProductUrl(p))
        ' Characters that the replacements do not handle are percent-encoded in lower-case hex:
        ' the accented letter becomes its two UTF-8 bytes, and "/" and "?" become single escapes.
        Assert.Equal("Caf%c3%a9%2fTea%3f", CConfig.SafeFriendlyName("Café/Tea?"))
        Assert.Equal("http://shop.test", CConfig.WebsiteUrl())
        Assert.Equal("http://shop.test/" & page, CConfig.WebsiteUrl_Product(p))
        ' Passing True inserts the mobile folder between the site root and the same page path.
        Assert.Equal("http://shop.test/mobile/" & page, CConfig.WebsiteUrl_Product(p, True))
        Assert.Equal("http://shop.test/uploads/products/rakes.jpg", CConfig.WebsiteUrl_ProductImage(p))
        ' Thumb and tiny variants add _t and _s to the product's image name, just before .jpg.
        Assert.Equal("http://shop.test/uploads/products/rakes_t.jpg", CConfig.WebsiteUrl_ProductThumb(p))
        Assert.Equal("http://shop.test/uploads/products/rakes_s.jpg", CConfig.WebsiteUrl_ProductTiny(p))
        Assert.Equal("http://shop.test/images/logo.png", CConfig.WebsiteUrl_Logo())
        Assert.Equal("http://shop.test/images/jane/audio_icon.jpg", CConfig.WebsiteUrl_AudioIcon())
        Assert.Equal("http://shop.test/images/jane/manual_icon.jpg", CConfig.WebsiteUrl_ManualIcon())

        ' The test runs outside any HTTP request, so the path helpers below are expected to give
        ' paths under the relative folder named by WebsitePath.
        Assert.Null(Web.HttpContext.Current)
        Assert.Equal("site", CConfig.WebsitePath())
        Assert.Equal("site/images/logo.png", CConfig.WebsitePath_Logo())
        Assert.Equal("site/images/jane/audio_icon.jpg", CConfig.WebsitePath_AudioIcon())
        Assert.Equal("site/images/jane/manual_icon.jpg", CConfig.WebsitePath_ManualIcon())
        Assert.Equal("site/uploads/products/rakes_t.jpg", CConfig.WebsitePath_ProductThumb(p))

        ' DropboxUrl is not set, so its default base is used.
        Assert.Equal("http://dl.dropbox.com/u/00000000/a.mp3", CConfig.DropboxUrl("a.mp3"))
    End Sub

    <Fact>
    Public Sub PaypalLinksUseTheSandboxWhenItIsNotSetAndCarryTheOrder()
        ' Sandbox is absent from App.config, so it defaults to True (the live branch is not tested).
        Assert.True(CConfig.Sandbox())
        ' With Sandbox true, the PayPal endpoint is the sandbox one.
        Assert.Equal("https://www.sandbox.paypal.com/cgi-bin/webscr", CConfig.Paypal())

        Dim p As CProduct = NewProduct("Rakes", EProductType.ConferenceSet, button:=NewButton("", "HB7", 12D), active:=False, image:="rakes")
        Dim c As CCustomer = NewCustomer("ann+x@shop.test", "Ann")

        ' An unsaved order without a customer: "orderId" in custom and an empty invoice.
        Dim o As New COrder()
        o.Product = p
        Dim base As String = "https://www.sandbox.paypal.com/cgi-bin/webscr?cmd=_s-xclick&hosted_button_id="
        ' An unsaved order has no id, so custom carries the literal text orderId. Without a
        ' customer the invoice is empty, and ipn_test=1 appears while Sandbox is true.
        Assert.Equal(base & "HB7&custom=orderId&ipn_test=1&invoice=", CConfig.BuyNow(o))
        ' Donate uses the placeholder button id from the settings instead of the product's button
        ' code HB7.
        Assert.Equal(base & "YOUR_DONATE_BUTTON_ID&custom=orderId&ipn_test=1&invoice=", CConfig.Donate(o))

        o.Customer = c
        ' Saving assigns OrderId, which then replaces the literal orderId in custom.
        o.Save()
        ' The invoice is the customer's e-mail URL-encoded, so "+" becomes %2b and "@" becomes
        ' %40.
        Dim tail As String = "&custom=" & o.OrderId & "&ipn_test=1&invoice=ann%2bx%40shop.test"
        Assert.Equal(base & "HB7" & tail, CConfig.BuyNow(o))
        Assert.Equal(base & "YOUR_DONATE_BUTTON_ID" & tail, CConfig.Donate(o))
    End Sub

    <Fact>
    Public Sub GmailClientIsBuiltFromTheSettingsWithoutSending()
        ' Gmail builds a fresh SmtpClient from the mail settings. The Using block disposes it, and
        ' nothing is ever sent.
        Using client As Mail.SmtpClient = CConfig.Gmail
            Assert.Equal("smtp.gmail.com", client.Host)
            Assert.Equal(587, client.Port)
            Assert.True(client.EnableSsl)
            Assert.False(client.UseDefaultCredentials)
            ' Assert.IsType fails unless the credentials are exactly a NetworkCredential, and it
            ' returns them typed for the checks below.
            Dim cred As NetworkCredential = Assert.IsType(Of NetworkCredential)(client.Credentials)
            Assert.Equal("shop@gmail.test", cred.UserName)
            Assert.Equal("secret", cred.Password)
        End Using
    End Sub
End Class
