Imports Xunit

Public Class CustomerTests
    Inherits DbTest

    ''' <summary>
    ''' Saves one customer and looks it up by e-mail from a fresh instance. An unknown e-mail gives
    ''' Nothing rather than an empty customer.
    ''' </summary>
    <Fact>
    Public Sub SelectByEmailFindsTheCustomerOrNothing()
        Dim c As New CCustomer()
        c.CustomerEmail = "ann@shop.test"
        c.CustomerName = "Ann"
        c.CustomerSendMeNewsletter = True
        c.Save()

        Dim found As CCustomer = New CCustomer().SelectByEmail("ann@shop.test")
        Assert.Equal(c.CustomerId, found.CustomerId)
        Assert.Equal("Ann", found.CustomerName)
        Assert.True(found.CustomerSendMeNewsletter)
        Assert.Null(New CCustomer().SelectByEmail("bob@shop.test"))
    End Sub
End Class
