Imports System.IO
Imports System.Threading
Imports Framework
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Each test gets a fresh SQLite file made from Schema.sql and empty caches; the library's own
''' CDataSrc.Default (from App.config) points at that file.
''' </summary>
Public MustInherit Class DbTest
    ''' <summary>
    ''' Under Mono the first use of HttpRuntime hands ConfigurationManager over to the web
    ''' configuration, which outside a web host reads machine.config only, losing the appSettings
    ''' and mailSettings of App.config. The client configuration is put back.
    ''' </summary>
    Shared Sub New()
        Dim field As Reflection.FieldInfo = GetType(Configuration.ConfigurationManager).GetField("configSystem", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static)
        Dim client As Object = field.GetValue(Nothing)
        Dim cache As Web.Caching.Cache = Web.HttpRuntime.Cache
        field.SetValue(Nothing, client)
    End Sub

    Protected Sub New()
        Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("en-US")
        File.Delete("tests.db")
        Dim conn As IDbConnection = CDataSrc.Default.Local.Connection
        Try
            Exec(conn, File.ReadAllText("Schema.sql"))
        Finally
            conn.Close()
        End Try
        For Each entry As Collections.DictionaryEntry In Web.HttpRuntime.Cache
            Web.HttpRuntime.Cache.Remove(CStr(entry.Key))
        Next
    End Sub

    Protected Shared Function Exec(ByVal conn As IDbConnection, ByVal sql As String) As Object
        Using cmd As IDbCommand = conn.CreateCommand()
            cmd.CommandText = sql
            Return cmd.ExecuteScalar()
        End Using
    End Function

    ''' <summary>One value read straight from the test database.</summary>
    Protected Shared Function Scalar(ByVal sql As String) As Object
        Dim conn As IDbConnection = CDataSrc.Default.Local.Connection
        Try
            Return Exec(conn, sql)
        Finally
            conn.Close()
        End Try
    End Function

    Protected Shared Function NewButton(ByVal name As String, ByVal code As String, ByVal price As Decimal) As CButton
        Dim b As New CButton()
        b.ButtonName = name
        b.ButtonPaypalCode = code
        b.ButtonPrice = price
        b.Save()
        Return b
    End Function

    ''' <summary>
    ''' A saved product. Without a button, a price above 0 gets a new button named after the product with
    ''' PayPal code "CODE" and the whole price. An image "x" sets x.jpg, x_t.jpg and x_s.jpg.
    ''' </summary>
    Protected Shared Function NewProduct(ByVal name As String, ByVal type As EProductType, Optional ByVal parent As CProduct = Nothing,
                                         Optional ByVal button As CButton = Nothing, Optional ByVal price As Decimal = 0D,
                                         Optional ByVal language As ELanguage = ELanguage.English, Optional ByVal active As Boolean = True,
                                         Optional ByVal sortOrder As Integer = 0, Optional ByVal image As String = Nothing) As CProduct
        Dim p As New CProduct()
        p.ProductName = name
        p.ProductTypeId_ = type
        p.ProductLanguageId = CByte(language)
        p.ProductIsActive = active
        p.ProductBelongsToSortOrder = sortOrder
        If image IsNot Nothing Then p.ProductImage = image & ".jpg" : p.ProductThumb = image & "_t.jpg" : p.ProductTiny = image & "_s.jpg"
        If button Is Nothing AndAlso price > 0D Then button = NewButton(name, "CODE" & CInt(price), price)
        p.Button = button
        If parent IsNot Nothing Then p.ProductBelongsToProductId = parent.ProductId
        p.Save()
        Return p
    End Function

    Protected Shared Function NewCustomer(ByVal email As String, ByVal name As String, Optional ByVal news As Boolean = False) As CCustomer
        Dim c As New CCustomer()
        c.CustomerEmail = email
        c.CustomerName = name
        c.CustomerSendMeNewsletter = news
        c.Save()
        Return c
    End Function

    Protected Shared Function NewOrder(ByVal cust As CCustomer, ByVal prod As CProduct, Optional ByVal paid As Boolean = False) As COrder
        Dim o As New COrder()
        o.Customer = cust
        o.Product = prod
        o.OrderIsPaid = paid
        o.Save()
        Return o
    End Function
End Class
