' Builds site settings from configuration: an authenticated Gmail SMTP client, public URLs and
' disk paths for products, images and icons, and PayPal checkout links. Values come from the base
' class lookups: Config with a default, ConfigOrEx and ConfigBool. Every URL helper starts from
' WebsiteUrl or WebsitePath and appends a fixed folder. The PayPal helpers share Paypal() and
' Sandbox(), so one setting switches both the host and the test flag.
Imports System.Net
Imports System.Net.Mail
Imports System.Web
Imports Framework.CConfigBase

Public Class CConfig : Inherits Framework.CConfigBase

#Region " Settings "

    Private Shared ReadOnly Property GmailUser() As String
        Get
            Return ConfigOrEx("GmailUser")
        End Get
    End Property

    Private Shared ReadOnly Property GmailPassword() As String
        Get
            Return ConfigOrEx("GmailPassword")
        End Get
    End Property

    ''' <summary>
    ''' A new client is built on every read, so credentials are fetched from configuration each time
    ''' and each caller gets its own instance; with EnableSsl on port 587 the connection is upgraded
    ''' via STARTTLS.
    ''' </summary>
    Public Shared ReadOnly Property Gmail() As System.Net.Mail.SmtpClient
        Get
            Dim client As New SmtpClient("smtp.gmail.com", 587)
            client.EnableSsl = True
            client.UseDefaultCredentials = False
            client.Credentials = New NetworkCredential(GmailUser, GmailPassword)
            Return client
        End Get
    End Property

    ''' <summary>
    ''' Concatenates with no separator, so the base URL must end in "/", as the default does.
    ''' </summary>
    Public Shared Function DropboxUrl(ByVal name As String) As String
        Return DropboxUrl() & name
    End Function

    Public Shared Function DropboxUrl() As String
        Return Config("DropboxUrl", "http://dl.dropbox.com/u/00000000/")
    End Function

    Public Shared Function ProductUrl(ByVal p As CProduct) As String
        ' Only the type segment is lowercased. For example, plural "Audio Books", id 12 and name
        ' "Tom & Jerry: Live" give "audio_books/12/Tom_and_Jerry_Live.aspx".
        Return p.ProductType.Plural.Replace(" ", "_").ToLower & "/" & p.ProductId & "/" & SafeFriendlyName(p.ProductName) & ".aspx"
    End Function

    Public Shared Function SafeFriendlyName(ByVal s As String) As String
        ' Spaces are replaced before "&", so " & " becomes "_and_"; UrlEncode then escapes
        ' whatever reserved characters remain. A null name fails on the first Replace.
        Return HttpUtility.UrlEncode(s.Replace(" ", "_").Replace("&", "and").Replace(":", ""))
    End Function

    Public Shared Function WebsiteUrl() As String
        Return Config("WebsiteUrl", "http://www.shop-site.example")
    End Function

    Public Shared Function WebsiteUrl_Product(ByVal p As CProduct, Optional ByVal mobile As Boolean = False) As String
        ' IIf returns Object, which the concatenation turns back into the "/mobile/" or "/"
        ' segment.
        Return WebsiteUrl() & IIf(mobile, "/mobile/", "/") & ProductUrl(p)
    End Function

    Public Shared Function WebsiteUrl_ProductImage(ByVal p As CProduct) As String
        Return WebsiteUrl() & "/uploads/products/" & p.ProductImageOrParent
    End Function

    Public Shared Function WebsiteUrl_ProductThumb(ByVal p As CProduct) As String
        Return WebsiteUrl() & "/uploads/products/" & p.ProductThumbOrParent
    End Function

    Public Shared Function WebsiteUrl_ProductTiny(ByVal p As CProduct) As String
        Return WebsiteUrl() & "/uploads/products/" & p.ProductTinyOrParent
    End Function

    Public Shared Function WebsiteUrl_Logo() As String
        Return WebsiteUrl() & "/images/logo.png"
    End Function

    Public Shared Function WebsiteUrl_AudioIcon() As String
        Return WebsiteUrl() & "/images/jane/audio_icon.jpg"
    End Function

    Public Shared Function WebsiteUrl_ManualIcon() As String
        Return WebsiteUrl() & "/images/jane/manual_icon.jpg"
    End Function

    Public Shared Function WebsitePath() As String
        ' Inside a web request the application root comes from MapPath; outside a request, such as
        ' in background work, the configured path is used instead.
        If Not IsNothing(HttpContext.Current) Then
            Return HttpContext.Current.Server.MapPath("~/")
        Else
            Return ConfigOrEx("WebsitePath")
        End If
    End Function

    Public Shared Function WebsitePath_Logo() As String
        Return WebsitePath() & "/images/logo.png"
    End Function

    Public Shared Function WebsitePath_AudioIcon() As String
        Return WebsitePath() & "/images/jane/audio_icon.jpg"
    End Function

    Public Shared Function WebsitePath_ManualIcon() As String
        Return WebsitePath() & "/images/jane/manual_icon.jpg"
    End Function

    Public Shared Function WebsitePath_ProductThumb(ByVal p As CProduct) As String
        Return WebsitePath() & "/uploads/products/" & p.ProductThumbOrParent
    End Function

#End Region

#Region " Paypal "

    Public Shared Function Sandbox() As Boolean
        ' Defaults to True, so a missing setting keeps payments on the PayPal sandbox.
        Return ConfigBool("Sandbox", True)
    End Function

    Public Shared Function Paypal() As String
        Return "https://www." & IIf(Sandbox(), "sandbox.", String.Empty) & "paypal.com/cgi-bin/webscr"
    End Function

    Public Shared Function BuyNow(ByVal o As COrder) As String
        ' "custom" carries the order id, or the literal "orderId" when OrderId is
        ' Integer.MinValue. With sandbox on and id 42 the tail reads
        ' "&custom=42&ipn_test=1&invoice=" followed by the encoded email.
        Return Paypal() & "?cmd=_s-xclick&hosted_button_id=" & o.Product.Button.ButtonPaypalCode & "&custom=" & IIf(Integer.MinValue = o.OrderId, "orderId", o.OrderId) & IIf(Sandbox, "&ipn_test=1", String.Empty) & "&invoice=" & Encode(o.CustomerEmail)
    End Function

    Public Shared Function Donate(ByVal o As COrder) As String
        ' Same query shape as BuyNow, but the button comes from DonateButtonCode instead of the
        ' product.
        Return Paypal() & "?cmd=_s-xclick&hosted_button_id=" & DonateButtonCode() & "&custom=" & IIf(Integer.MinValue = o.OrderId, "orderId", o.OrderId) & IIf(Sandbox, "&ipn_test=1", String.Empty) & "&invoice=" & Encode(o.CustomerEmail)
    End Function

    Public Shared Function DonateButtonCode() As String
        Return "YOUR_DONATE_BUTTON_ID"
    End Function

    Private Shared Function Encode(ByVal s As String) As String
        ' A null or empty email maps to an empty string, so the invoice parameter is still
        ' appended, just blank.
        If String.IsNullOrEmpty(s) Then
            Return String.Empty
        Else
            Return HttpUtility.UrlEncode(s)
        End If
    End Function

#End Region

End Class
