Imports Xunit

Public Class ButtonTests
    Inherits DbTest

    <Fact>
    Public Sub ButtonsAreSavedEditedDeletedAndCachedInPriceOrder()
        Dim gold As CButton = NewButton("Gold", "GOLD1", 30D)
        Dim silver As CButton = NewButton("Silver", "SILV2", 10D)
        Assert.True(gold.ButtonId > 0 AndAlso silver.ButtonId > gold.ButtonId)
        ' The cache lists buttons by ascending price, so Silver at 10 comes ahead of Gold at 30.
        Assert.Equal(New String() {"Silver", "Gold"}, CButton.Cache.Select(Function(b) b.ButtonName).ToArray())

        silver.ButtonPrice = 50D
        ' Saving the new price of 50 reorders the cache straight away, with no reload needed.
        silver.Save()
        Assert.Equal(New String() {"Gold", "Silver"}, CButton.Cache.Select(Function(b) b.ButtonName).ToArray())

        Dim bronze As CButton = NewButton("Bronze", "BRON3", 5D)
        Assert.Equal("Bronze", CButton.Cache(0).ButtonName)
        Assert.Equal("Gold ($30.00)", gold.NameAndPrice)
        ' Search ignores case, so "silv" finds the one button, Silver.
        Assert.Equal(1, CButton.Cache.Search("silv").Count)

        gold.Delete()
        Assert.Null(CButton.Cache.GetById(gold.ButtonId))
        ' Setting the cache to Nothing makes the next read rebuild it, which shows that the
        ' deleted Gold is gone and that Silver's price of 50 was stored.
        CButton.Cache = Nothing
        Assert.Equal(New String() {"Bronze", "Silver"}, CButton.Cache.Select(Function(b) b.ButtonName).ToArray())
        Assert.Equal(50D, CButton.Cache.GetById(silver.ButtonId).ButtonPrice)
    End Sub
End Class
